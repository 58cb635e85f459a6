<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblStatus = New DevExpress.XtraEditors.LabelControl()
        Me.btnConnectAndScan = New DevExpress.XtraEditors.SimpleButton()
        Me.btnOpenSettings = New DevExpress.XtraEditors.SimpleButton()
        Me.memoLog = New DevExpress.XtraEditors.MemoEdit()
        Me.lblScannerCaption = New DevExpress.XtraEditors.LabelControl()
        Me.cboScanners = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.btnRefreshScanners = New DevExpress.XtraEditors.SimpleButton()
        Me.btnTestDevice = New DevExpress.XtraEditors.SimpleButton()
        Me.chkInteractiveMode = New DevExpress.XtraEditors.CheckEdit()
        CType(Me.memoLog.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboScanners.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkInteractiveMode.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(11, 12)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(124, 13)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "Status: Not started yet..."
        '
        'btnConnectAndScan
        '
        Me.btnConnectAndScan.Location = New System.Drawing.Point(11, 80)
        Me.btnConnectAndScan.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.btnConnectAndScan.Name = "btnConnectAndScan"
        Me.btnConnectAndScan.Size = New System.Drawing.Size(119, 30)
        Me.btnConnectAndScan.TabIndex = 3
        Me.btnConnectAndScan.Text = "Connect && Scan"
        '
        'btnOpenSettings
        '
        Me.btnOpenSettings.Location = New System.Drawing.Point(137, 80)
        Me.btnOpenSettings.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.btnOpenSettings.Name = "btnOpenSettings"
        Me.btnOpenSettings.Size = New System.Drawing.Size(119, 30)
        Me.btnOpenSettings.TabIndex = 4
        Me.btnOpenSettings.Text = "Settings..."
        '
        'memoLog
        '
        Me.memoLog.Location = New System.Drawing.Point(11, 120)
        Me.memoLog.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.memoLog.Name = "memoLog"
        Me.memoLog.Size = New System.Drawing.Size(559, 230)
        Me.memoLog.TabIndex = 5
        '
        'lblScannerCaption
        '
        Me.lblScannerCaption.Location = New System.Drawing.Point(11, 40)
        Me.lblScannerCaption.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.lblScannerCaption.Name = "lblScannerCaption"
        Me.lblScannerCaption.Size = New System.Drawing.Size(43, 13)
        Me.lblScannerCaption.TabIndex = 1
        Me.lblScannerCaption.Text = "Scanner:"
        '
        'cboScanners
        '
        Me.cboScanners.Location = New System.Drawing.Point(70, 37)
        Me.cboScanners.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cboScanners.Name = "cboScanners"
        Me.cboScanners.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboScanners.Size = New System.Drawing.Size(340, 20)
        Me.cboScanners.TabIndex = 2
        '
        'btnRefreshScanners
        '
        Me.btnRefreshScanners.Location = New System.Drawing.Point(415, 35)
        Me.btnRefreshScanners.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.btnRefreshScanners.Name = "btnRefreshScanners"
        Me.btnRefreshScanners.Size = New System.Drawing.Size(74, 24)
        Me.btnRefreshScanners.TabIndex = 6
        Me.btnRefreshScanners.Text = "Refresh"
        '
        'btnTestDevice
        '
        Me.btnTestDevice.Location = New System.Drawing.Point(497, 35)
        Me.btnTestDevice.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.btnTestDevice.Name = "btnTestDevice"
        Me.btnTestDevice.Size = New System.Drawing.Size(74, 24)
        Me.btnTestDevice.TabIndex = 0
        Me.btnTestDevice.Text = "Test"
        '
        'chkInteractiveMode
        '
        Me.chkInteractiveMode.Location = New System.Drawing.Point(262, 85)
        Me.chkInteractiveMode.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chkInteractiveMode.Name = "chkInteractiveMode"
        Me.chkInteractiveMode.Properties.Caption = "Interactive (show scanner UI)"
        Me.chkInteractiveMode.Size = New System.Drawing.Size(264, 20)
        Me.chkInteractiveMode.TabIndex = 4
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(583, 361)
        Me.Controls.Add(Me.chkInteractiveMode)
        Me.Controls.Add(Me.btnTestDevice)
        Me.Controls.Add(Me.btnRefreshScanners)
        Me.Controls.Add(Me.cboScanners)
        Me.Controls.Add(Me.lblScannerCaption)
        Me.Controls.Add(Me.memoLog)
        Me.Controls.Add(Me.btnOpenSettings)
        Me.Controls.Add(Me.btnConnectAndScan)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VelveRia Scanner Agent"
        CType(Me.memoLog.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboScanners.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkInteractiveMode.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStatus As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnConnectAndScan As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnOpenSettings As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents memoLog As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents lblScannerCaption As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cboScanners As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents btnRefreshScanners As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnTestDevice As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents chkInteractiveMode As DevExpress.XtraEditors.CheckEdit
End Class
