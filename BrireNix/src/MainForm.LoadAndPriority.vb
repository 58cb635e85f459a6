Imports System.Net.Http

Partial Public Class MainForm

    ' שרת HTTP מקומי

    ' ריבוב עבודות סריקה
    Private ReadOnly _scanQueue As New System.Collections.Concurrent.ConcurrentQueue(Of ScanRequestDto)()
    Private ReadOnly _workerLock As New Object()
    Private _workerRunning As Boolean = False

    Private _queueTimer As System.Threading.Timer
    Private _currentScanner As String

    ' לכתוב ללוג הבוקס
    Private Sub LogInfo(message As String)
        ' Returns at once when the log box is missing or disposed, so log calls made during
        ' teardown are dropped instead of throwing.
        If memoLog Is Nothing OrElse memoLog.IsDisposed Then Return

        ' The timestamp is taken on the calling thread before any marshalling, so it records when
        ' the message was logged rather than when the UI thread got to append it.
        Dim line As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {message}"

        If memoLog.InvokeRequired Then
            ' BeginInvoke only posts the append to the UI thread, so a background caller does not
            ' wait for it, unlike LogMessage, which uses Invoke.
            memoLog.BeginInvoke(Sub()
                                    memoLog.AppendText(line & Environment.NewLine)
                                    memoLog.ScrollToCaret()
                                End Sub)
        Else
            ' On the UI thread the line is appended directly; ScrollToCaret keeps the newest line
            ' in view.
            memoLog.AppendText(line & Environment.NewLine)
            memoLog.ScrollToCaret()
        End If
    End Sub

    ' =========================================================
    '   מצב עדיפות סריקה   (_priorityMode)
    ' =========================================================
    Private _priorityMode As Boolean = False

    ' תור עבודות סריקה
    Private ReadOnly _normalQueue As New System.Collections.Concurrent.ConcurrentQueue(Of ScanRequestDto)()
    Private ReadOnly _priorityQueue As New System.Collections.Concurrent.ConcurrentQueue(Of ScanRequestDto)()

    ' משתנה שמצביע האם מישהו כרגע גולל ידנית את רשימת המסמכים
    Private _isUserScrollingDocs As Boolean = False
    ' ניקויי זיכרון מיותר
    Private Sub ForceCleanup()
        Try
            ' The second Collect reclaims objects whose finalizers ran during
            ' WaitForPendingFinalizers; any error from the sequence is swallowed.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
        Catch
        End Try
    End Sub

    ' ===========================
    ' Form load / teardown
    ' ===========================
    Private Sub LoadLogoAndSession(sender As Object, e As EventArgs)

        ' טעינת לוגו
        Try
            ' The logo is looked for in an Assets folder beside the executable; a missing file is
            ' skipped silently.
            Dim logoPath As String =
            IO.Path.Combine(Application.StartupPath, "Assets", "Logo.png")

            If IO.File.Exists(logoPath) Then
                Dim img As Image = Image.FromFile(logoPath)
                If _logoPictureBox IsNot Nothing Then
                    ' The field is typed Object, so StaticImage is resolved at run time; if that
                    ' fails, the Catch below logs it.
                    _logoPictureBox.StaticImage = img
                End If
            End If
        Catch ex As Exception
            ' A logo failure is only logged, and loading carries on with the scanner list and
            ' session.
            LogInfo("Failed to load logo: " & ex.Message)
        End Try

        ' Each of these two calls catches or checks its own failure cases, so neither stops the
        ' user line from being set below.
        InitializeScannerList()
        InitializeLogging()

        Dim info As String = UserSessionInfo.BuildDisplayString()
        LogInfo("UserLoginInfo after MainForm_Load: " & info)

        ' The label is filled only for a signed-in user; otherwise it keeps whatever text it had.
        If UserSessionInfo.IsLoggedIn Then
            _userInfoLabel.Text = info
        End If

        If _uploadService Is Nothing OrElse _scannerService Is Nothing Then
            LogInfo("Error: Services not initialized")
            Return
        End If

        If memoLog Is Nothing Then
            LogInfo("Error: memoLog was not initialized in InitializeComponent")
            Return
        End If

    End Sub

    Private Sub InitializeScannerList()
        ' Returns when there is no list box, before the scanner service is asked for devices.
        If _scannerListBox Is Nothing Then
            Return
        End If

        ' Cleared first, so running this again does not add each name twice.
        _scannerListBox.Items.Clear()

        Try
            ' An enumeration error is caught below and logged, leaving the list empty.
            Dim devices = _scannerService.GetScannerDevices()

            For Each dev As ScannerDeviceInfo In devices
                ' Only the device name is stored, so a selection maps back to a scanner by its
                ' name string.
                _scannerListBox.Items.Add(dev.Name)
            Next

            If _scannerListBox.Items.Count > 0 Then
                _scannerListBox.SelectedIndex = 0
                LogInfo("Found " & _scannerListBox.Items.Count & " scanner(s).")
            Else
                LogInfo("No scanners found.")
            End If
        Catch ex As Exception
            LogInfo("Error loading scanners: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same timestamping and thread marshalling as LogInfo, for lines that come from the HTTP side.
    ''' </summary>
    Private Sub OnHttpLog(message As String)
        If memoLog Is Nothing OrElse memoLog.IsDisposed Then Return

        Dim line As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {message}"

        If memoLog.InvokeRequired Then
            memoLog.BeginInvoke(Sub()
                                    memoLog.AppendText(line & Environment.NewLine)
                                    memoLog.ScrollToCaret()
                                End Sub)
        Else
            memoLog.AppendText(line & Environment.NewLine)
            memoLog.ScrollToCaret()
        End If
    End Sub

    ' Priority mode toggled by user (only admin allowed)
    Private Sub _btnPriorityMode_Click(sender As Object, e As EventArgs)

        ' Changing mode needs a session that exists and is signed in.
        If UserSessionInfo Is Nothing OrElse Not UserSessionInfo.IsLoggedIn Then
            MessageBox.Show(Me, "You must be logged in to change scan mode.",
                        "Not logged in",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
            Return
        End If

        ' Only a UserType that is present and whose text is not "15" is refused; a Nothing
        ' UserType passes on to the toggle.
        If UserSessionInfo.UserType IsNot Nothing AndAlso UserSessionInfo.UserType.ToString <> "15" Then
            MessageBox.Show(Me, "Only admin users can change scan mode.",
                        "Permission denied",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
            Return
        End If

        ' Toggle priority mode
        _priorityMode = Not _priorityMode

        ' Each click flips the mode, so two clicks by an allowed user return to normal mode.
        If _priorityMode Then
            ' Switching to Priority ON
            _btnPriorityMode.Text = " Priority ON "
            _btnPriorityMode.ForeColor = Color.White
            ' Tints the whole form so the mode is visible at a glance.
            Me.BackColor = Color.FromArgb(255, 240, 240)  ' Red background

            'CHANGE COLOR OF ALL BUTTONS TO RED
            SetButtonPriorityColor(True)

            ' Turning priority on hides both the settings panel and the overlay; turning it off
            ' hides only the settings panel.
            _settingsPanel.Visible = False
            _popupOverlay.Visible = False
            LogInfo("Priority scan mode is now ON (only priority commands accepted). User: " & UserSessionInfo.DisplayName)
        Else
            ' Switching to Priority OFF
            _btnPriorityMode.Text = " Priority OFF "
            ' The same blue as the buttons in normal mode and the selected thumbnail's frame.
            _btnPriorityMode.ForeColor = Color.FromArgb(43, 87, 154)
            Me.BackColor = Color.White

            'CHANGE COLOR OF ALL BUTTONS TO BLUE
            SetButtonPriorityColor(False)

            _settingsPanel.Visible = False
            LogInfo("Priority scan mode is now OFF. User: " & UserSessionInfo.DisplayName)
        End If

    End Sub
    ' Helper function to set color of all buttons
    Private Sub SetButtonPriorityColor(isRed As Boolean)
        ' Set color on all main buttons
        Dim buttons = {
        _scanButton, _singleSidePopup, _doubleSidePopup, _singleSheet,
        _multiMulti, _idBookletBtn, _photoCenterBtn, _PhoneLineRockets, _SmartLineRockets,
        _SmartTechLineRockets, _HalalDeaL, _UploadFiles,
        _btnDuplicatePage, _btnDeletePage, _btnRotateClockwise, _btnRotateCounterClockwise,
        _btnMovePageUp, _btnMovePageDown
    }

        ' Entries for buttons this form never created are Nothing and are skipped in both loops.
        If isRed Then
            ' RED color for priority mode
            For Each btn In buttons
                If btn IsNot Nothing Then
                    btn.BackColor = Color.FromArgb(180, 60, 60)
                End If
            Next
        Else
            ' BLUE color for normal mode
            For Each btn In buttons
                If btn IsNot Nothing Then
                    btn.BackColor = Color.FromArgb(43, 87, 154)
                End If
            Next
        End If

    End Sub
End Class
