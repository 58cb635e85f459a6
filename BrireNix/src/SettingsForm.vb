Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Public Class SettingsForm

    Private Sub SettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Show defaults
        If String.IsNullOrEmpty(txtApiBaseUrl.Text) Then
            txtApiBaseUrl.Text = "https://app.scanportal.example"
        End If

        If String.IsNullOrEmpty(txtUploadEndpoint.Text) Then
            txtUploadEndpoint.Text = "/api/upload/student/document"
        End If

        ' Initialize "Run at startup" checkbox from current registry state
        chkRunAtStartup.Checked = StartupHelper.IsRunAtStartupEnabled()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Persist startup preference immediately
        Try
            If chkRunAtStartup.Checked Then
                StartupHelper.EnableRunAtStartup()
            Else
                StartupHelper.DisableRunAtStartup()
            End If
        Catch ex As Exception
            XtraMessageBox.Show(Me, "Unable to update startup setting: " & ex.Message, "Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If this fails, we still allow the settings form to close as before
        End Try

        ' Close the form with OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
