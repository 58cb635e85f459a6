<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SettingsForm
    Inherits DevExpress.XtraEditors.XtraForm

    Friend WithEvents lblApiBaseUrl As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtApiBaseUrl As DevExpress.XtraEditors.TextEdit

    Friend WithEvents lblUploadEndpoint As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUploadEndpoint As DevExpress.XtraEditors.TextEdit

    Friend WithEvents chkRunAtStartup As DevExpress.XtraEditors.CheckEdit

    Friend WithEvents btnSave As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnCancel As DevExpress.XtraEditors.SimpleButton

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblApiBaseUrl = New DevExpress.XtraEditors.LabelControl()
        Me.txtApiBaseUrl = New DevExpress.XtraEditors.TextEdit()
        Me.lblUploadEndpoint = New DevExpress.XtraEditors.LabelControl()
        Me.txtUploadEndpoint = New DevExpress.XtraEditors.TextEdit()
        Me.chkRunAtStartup = New DevExpress.XtraEditors.CheckEdit()
        Me.btnSave = New DevExpress.XtraEditors.SimpleButton()
        Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.txtApiBaseUrl.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUploadEndpoint.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkRunAtStartup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblApiBaseUrl
        '
        Me.lblApiBaseUrl.Location = New System.Drawing.Point(12, 15)
        Me.lblApiBaseUrl.Name = "lblApiBaseUrl"
        Me.lblApiBaseUrl.Size = New System.Drawing.Size(60, 13)
        Me.lblApiBaseUrl.TabIndex = 0
        Me.lblApiBaseUrl.Text = "API Base Url"
        '
        'txtApiBaseUrl
        '
        Me.txtApiBaseUrl.Location = New System.Drawing.Point(120, 12)
        Me.txtApiBaseUrl.Name = "txtApiBaseUrl"
        Me.txtApiBaseUrl.Properties.ReadOnly = True
        Me.txtApiBaseUrl.Size = New System.Drawing.Size(320, 20)
        Me.txtApiBaseUrl.TabIndex = 1
        '
        'lblUploadEndpoint
        '
        Me.lblUploadEndpoint.Location = New System.Drawing.Point(12, 50)
        Me.lblUploadEndpoint.Name = "lblUploadEndpoint"
        Me.lblUploadEndpoint.Size = New System.Drawing.Size(83, 13)
        Me.lblUploadEndpoint.TabIndex = 2
        Me.lblUploadEndpoint.Text = "Upload Endpoint"
        '
        'txtUploadEndpoint
        '
        Me.txtUploadEndpoint.Location = New System.Drawing.Point(120, 47)
        Me.txtUploadEndpoint.Name = "txtUploadEndpoint"
        Me.txtUploadEndpoint.Properties.ReadOnly = True
        Me.txtUploadEndpoint.Size = New System.Drawing.Size(320, 20)
        Me.txtUploadEndpoint.TabIndex = 3
        '
        'chkRunAtStartup
        '
        Me.chkRunAtStartup.Location = New System.Drawing.Point(120, 80)
        Me.chkRunAtStartup.Name = "chkRunAtStartup"
        Me.chkRunAtStartup.Properties.Caption = "Run VelveRia Scanner Agent when I sign in to Windows"
        Me.chkRunAtStartup.Size = New System.Drawing.Size(320, 20)
        Me.chkRunAtStartup.TabIndex = 4
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(284, 115)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 28)
        Me.btnSave.TabIndex = 5
        Me.btnSave.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(365, 115)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 28)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'SettingsForm
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(452, 155)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.chkRunAtStartup)
        Me.Controls.Add(Me.txtUploadEndpoint)
        Me.Controls.Add(Me.lblUploadEndpoint)
        Me.Controls.Add(Me.txtApiBaseUrl)
        Me.Controls.Add(Me.lblApiBaseUrl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "VelveRia Scanner Agent - Settings"
        CType(Me.txtApiBaseUrl.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUploadEndpoint.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkRunAtStartup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
