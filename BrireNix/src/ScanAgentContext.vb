Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text.Json
Imports System.Windows.Forms

''' <summary>
''' Ties the process to the tray icon: the main form is not the context's MainForm, so hiding or
''' closing it leaves the message loop running until ExitThread.
''' </summary>
Public Class ScanAgentContext
    Inherits ApplicationContext

    Private ReadOnly _notifyIcon As NotifyIcon
    ''' <summary>
    ''' Not ReadOnly because OnOpen replaces the form once it has been disposed.
    ''' </summary>
    Private _mainForm As MainForm

    Public Sub New()
        ' Initialize main window but keep it hidden
        _mainForm = New MainForm()
        _mainForm.AllowClose = False ' when user clicks the X, just hide it

        _mainForm.Show()               ' show once so the form initializes
        _mainForm.WindowState = FormWindowState.Minimized
        _mainForm.Hide()

        ' Toast/balloon notifications from MainForm -> tray balloon tip
        AddHandler _mainForm.ShowNotification, AddressOf OnShowNotification

        _notifyIcon = New NotifyIcon()
        _notifyIcon.Icon = My.Resources.AppIcon
        _notifyIcon.Visible = True
        _notifyIcon.Text = "VelveRia Scanner Agent"

        ' Open and the tray double-click share OnOpen, so both paths restore or recreate the same
        ' form.
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Open VelveRia Scanner Agent", Nothing, AddressOf OnOpen)
        menu.Items.Add("Settings...", Nothing, AddressOf OnSettings)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Exit", Nothing, AddressOf OnExit)

        _notifyIcon.ContextMenuStrip = menu

        ' Double-click tray icon to open the main form
        AddHandler _notifyIcon.DoubleClick, AddressOf OnOpen

        _mainForm.LogMessage("Tray agent started. Waiting for scan requests...")
    End Sub

    Private Sub OnOpen(sender As Object, e As EventArgs)
        ' A disposed form cannot be shown again, so a new one is created and the notification
        ' handler attached to it afresh.
        If _mainForm Is Nothing OrElse _mainForm.IsDisposed Then
            _mainForm = New MainForm()
            AddHandler _mainForm.ShowNotification, AddressOf OnShowNotification
        End If

        _mainForm.Show()
        ' The constructor left the form minimized, so it is restored before being raised.
        If _mainForm.WindowState = FormWindowState.Minimized Then
            _mainForm.WindowState = FormWindowState.Normal
        End If

        _mainForm.BringToFront()
        _mainForm.Activate()
    End Sub

    Private Sub OnSettings(sender As Object, e As EventArgs)
        Using dlg As New SettingsForm()
            dlg.ShowDialog(_mainForm)
        End Using
    End Sub

    Private Sub OnExit(sender As Object, e As EventArgs)
        ' AllowClose is set before Close so the close really ends the form instead of being turned
        ' into a hide.
        If Not _mainForm Is Nothing AndAlso Not _mainForm.IsDisposed Then
            _mainForm.AllowClose = True
            _mainForm.Close()
        End If

        _notifyIcon.Visible = False
        _notifyIcon.Dispose()
        ExitThread()
    End Sub

    Private Sub OnShowNotification(title As String, message As String, icon As ToolTipIcon)
        ' The handler is attached before the icon is created in the constructor, so a notification
        ' in that window would find no icon.
        If _notifyIcon Is Nothing Then Return
        _notifyIcon.BalloonTipTitle = title
        _notifyIcon.BalloonTipText = message
        _notifyIcon.BalloonTipIcon = icon
        _notifyIcon.ShowBalloonTip(3000)
    End Sub
End Class
