' Runs the main window of a background scanning agent. On load it registers the TWAIN license,
' creates the WIA and hybrid scanner services, starts a local HTTP bridge that receives this form,
' and fills the scanner combo box. Scan requests arrive through EnqueueScanRequest and are held in
' a single pending slot until the user presses Connect & Scan. That button scans to PDF, uploads
' the file, reports the result back through the HTTP bridge and clears the slot. Log text goes to
' the memo; LogMessage and OnServerLog move calls from other threads onto the UI thread. Closing
' only hides the window unless AllowClose is set, in which case the bridge is stopped.
Imports TwainScanning
Imports DevExpress.XtraEditors

Partial Public Class MainForm
    Inherits XtraForm

    ' --- Services ---
    Private _scannerService As HybridScannerService
    ''' <summary>
    ''' Created in MainForm_Load together with the hybrid service. It is passed into that service
    ''' and is also queried directly by TestAnyWiaDevice.
    ''' </summary>
    Private _wiaService As WiaScannerService
    ''' <summary>
    ''' These stay Nothing when service creation fails in MainForm_Load, because Load exits before
    ''' reaching them. For that reason the scan and close paths check _httpServer before using it.
    ''' </summary>
    Private _httpServer As LocalHttpServer
    Private _uploadService As UploadService

    ' Last scan request received from the web app
    Private _pendingScanRequest As ScanRequestDto

    ''' <summary>
    ''' FormClosing reads this flag. While it is False, any close attempt only hides the form, so
    ''' exit code must set it to True before closing or the process keeps running.
    ''' </summary>
    Public Property AllowClose As Boolean = False

    ' Event for notifications (balloon tips)
    Public Event ShowNotification(title As String, message As String, icon As ToolTipIcon)

    '--------------------- constructor
    Public Sub New()
        InitializeComponent()
        InitializePageEditor()
    End Sub

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it calls itself again through a synchronous
    ''' Invoke, so the memo is only changed on the UI thread. Each message becomes one appended
    ''' line.
    ''' </summary>
    Public Sub LogMessage(message As String)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf LogMessage), message)
        Else
            memoLog.Text &= message & Environment.NewLine
        End If
    End Sub

    ''' <summary>
    ''' The order matters: license first, then the scanner services, then the upload service and
    ''' HTTP bridge, then the scanner list. An early exit on service failure skips everything after
    ''' it.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' ✅ Set TWAIN license - this must be done BEFORE any TWAIN object is used
        If TwainScanning.GlobalConfig.SetLicenseKey("Example Licensee Co.",
                                                "YOUR-TWAIN-LICENSE-KEY") Then
            ' A False result from SetLicenseKey does not stop startup; it only logs that TWAIN
            ' runs in demo mode.
            memoLog.Text &= "✔ TWAIN license activated successfully." & Environment.NewLine
        Else
            memoLog.Text &= "❌ TWAIN license NOT valid! Running in DEMO mode." & Environment.NewLine
        End If

        ' Create scanner services
        Try
            _wiaService = New WiaScannerService()
            ' If either constructor throws, the Catch logs the error and leaves Load. No HTTP
            ' bridge is started, no scanner list is filled, and _uploadService stays Nothing.
            _scannerService = New HybridScannerService(Me, _wiaService)

            memoLog.Text &= "✔ TwainScannerService initialized." & Environment.NewLine
        Catch ex As Exception
            memoLog.Text &= "❌ Failed to initialize TWAIN: " & ex.Message & Environment.NewLine
            lblStatus.Text = "Status: TWAIN init failed."
            Exit Sub
        End Try

        ' Upload service
        _uploadService = New UploadService("", "")


        ' 🔥 START LOCAL HTTP SERVER
        _httpServer = New LocalHttpServer(Me, _scannerService, _uploadService)
        ' If the server raises Log from another thread, OnServerLog moves the message onto the UI
        ' thread.
        AddHandler _httpServer.Log, AddressOf OnServerLog


        ' Start reports failure through its Boolean result rather than an exception. The port
        ' number in the messages below is written into the text and not read from the server.
        Dim started = _httpServer.Start()
        If Not started Then
            ' Inform user
            LogMessage("⚠ Could not start local HTTP bridge on port 7888. Another program may be using this port.")
            lblStatus.Text = "Status: HTTP bridge not running."
            RaiseEvent ShowNotification(
                "Scanner Agent - Port in use",
                "Cannot listen on port 7888. Another program may be using this port. Scanning from browser will not work until this is resolved.",
                ToolTipIcon.Error
            )
        Else
            lblStatus.Text = "Status: VelveRia Scanner Agent started. HTTP bridge listening on port 7888."
        End If

        ' The scanner list is filled whether or not the bridge started.
        RefreshScannerList()

        If started Then
            ' Replaces the earlier status text with the full loopback address, after the list has
            ' loaded.
            lblStatus.Text = "Status: VelveRia Scanner Agent started. HTTP bridge listening on http://127.0.0.1:7888/"
        End If

        ' The logo, the scanner list, logging and the signed-in user.
        LoadLogoAndSession(sender, e)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not AllowClose Then
            ' User clicked the X – don't really close the app
            e.Cancel = True
            ' Hiding keeps the process and the HTTP bridge alive, so the web app can still send
            ' requests. ShowForScanRequest can bring the window back.
            Me.Hide()
        Else
            ' We are really exiting the app (from the tray menu Exit)
            If _httpServer IsNot Nothing Then
                _httpServer.Stop()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Follows the same thread rule as LogMessage: calls from another thread are re-invoked
    ''' synchronously on the UI thread before the memo is changed.
    ''' </summary>
    Private Sub OnServerLog(message As String)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf OnServerLog), message)
        Else
            memoLog.Text &= message & Environment.NewLine
        End If
    End Sub

    '=========================================================================================

    Public Sub EnqueueScanRequest(req As ScanRequestDto)
        ' Only one request is held at a time. A new request replaces any earlier pending one, and
        ' the earlier one is never reported as completed.
        _pendingScanRequest = req
        ' Writes to controls directly, with no thread check, so callers must already be on the UI
        ' thread.
        memoLog.Text &= $"Pending scan set for student {req.studentId}, sn={req.sn}, docType={req.documentType}." & Environment.NewLine
        lblStatus.Text = "Status: Scan request pending. Select scanner and click 'Connect & Scan'."
        RaiseEvent ShowNotification("Scan request received",
                                    $"Scan requested for student {req.studentId} ({req.documentType}).",
                                    ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Lists every TWAIN source without filtering and writes straight to the memo. The Finally
    ''' block disposes the manager even when it exits early because no sources were found.
    ''' </summary>
    Private Sub RefreshScannerListX()
        cboScanners.Properties.Items.Clear()
        Dim ds As DataSourceManager = Nothing
        Try
            ds = New DataSourceManager(Me, Nothing)


            Dim scanners As List(Of NativeStructs.TwIdentity) = ds.AvailableSources()


            If scanners Is Nothing OrElse scanners.Count = 0 Then
                memoLog.Text &= "⚠ No TWAIN scanners found on this machine." & Environment.NewLine
                Exit Sub
            End If

            ' Add each scanner name to the combo
            For Each s In scanners
                cboScanners.Properties.Items.Add(s.ProductName.ToString())
            Next

            memoLog.Text &= $"✔ Found {cboScanners.Properties.Items.Count} scanner(s)." & Environment.NewLine

            ' Select the first one by default
            If cboScanners.Properties.Items.Count > 0 Then
                cboScanners.SelectedIndex = 0
            End If

        Catch ex As Exception
            memoLog.Text &= "❌ Error while listing scanners: " & ex.Message & Environment.NewLine
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Refresh the list of TWAIN scanners in the combo box.
    ''' </summary>
    Private Sub RefreshScannerList()
        ' Clearing first means a failed enumeration leaves the combo empty instead of showing
        ' stale names.
        cboScanners.Properties.Items.Clear()

        Try
            ' The manager exists only for this enumeration; Using disposes it even if
            ' AvailableSources throws.
            Using ds As New DataSourceManager(Me, Nothing)
                ' Get list of sources (TWAIN for now)
                Dim sources As List(Of NativeStructs.TwIdentity) = ds.AvailableSources()

                For Each s In sources
                    Dim name As String = s.ProductName

                    ' Hide "WIA-" pseudo sources
                    If Not String.IsNullOrEmpty(name) AndAlso
                       name.StartsWith("WIA-", StringComparison.OrdinalIgnoreCase) Then
                        LogMessage($"Skipping pseudo WIA/TWAIN source: {name}")
                        Continue For
                    End If

                    cboScanners.Properties.Items.Add(name)
                Next

                LogMessage($"Found {cboScanners.Properties.Items.Count} TWAIN scanners (filtered).")
            End Using
        Catch ex As Exception
            LogMessage("Error enumerating TWAIN scanners: " & ex.Message)
        End Try

        ' This selection runs after the Try, so names added before an exception still get a
        ' default selection.
        If cboScanners.Properties.Items.Count > 0 Then
            cboScanners.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnRefreshScanners_Click(sender As Object, e As EventArgs) Handles btnRefreshScanners.Click
        RefreshScannerList()
    End Sub

    Private Sub cboScanners_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboScanners.SelectedIndexChanged
    End Sub

    Private Sub btnConnectAndScan_Click(sender As Object, e As EventArgs) Handles btnConnectAndScan.Click
        ' The guards run in this order: service present, request pending, scanner chosen. Each
        ' failure returns before the status text changes.
        If _scannerService Is Nothing Then
            memoLog.Text &= "❌ Cannot scan: TwainScannerService not initialized." & Environment.NewLine
            Return
        End If

        If _pendingScanRequest Is Nothing Then
            memoLog.Text &= "⚠ No pending scan request. Trigger scan from the web app first." & Environment.NewLine
            Return
        End If

        ' An EditValue of Nothing becomes an empty string, which the next check treats as no
        ' selection.
        Dim selectedName As String = If(cboScanners.EditValue, String.Empty).ToString()
        If String.IsNullOrWhiteSpace(selectedName) Then
            LogMessage("No scanner selected.")
            RaiseEvent ShowNotification("Scan", "Please select a scanner.", ToolTipIcon.Warning)
            Return
        End If

        Dim scanMode As ScanMode = If(chkInteractiveMode.Checked, ScanMode.Interactive, ScanMode.Batch)

        Me.lblStatus.Text = "Status: Scanning..."
        memoLog.Text &= "Starting scan for pending request..." & Environment.NewLine
        ' DoEvents lets the new status and log text repaint before the scan call blocks the UI
        ' thread.
        Application.DoEvents()

        ' 1) Scan (primary path)
        Try
            ' Nothing or an empty array from ScanToPdf is treated as a cancelled scan, not an
            ' error. Only a non-empty result is uploaded.
            Dim pdfBytes As Byte() = _scannerService.ScanToPdf(selectedName, scanMode)

            LogMessage($"✔ Scan via '{selectedName}' completed using primary path.")

            If pdfBytes Is Nothing OrElse pdfBytes.Length = 0 Then
                Dim msg As String = "Scan was cancelled or no pages were scanned. No document uploaded."
                memoLog.Text &= "⚠ " & msg & Environment.NewLine
                Me.lblStatus.Text = "Status: Scan cancelled."

                If _httpServer IsNot Nothing Then
                    _httpServer.NotifyJobCompleted(False, msg)
                End If

                _pendingScanRequest = Nothing
                RaiseEvent ShowNotification("Scan cancelled", msg, ToolTipIcon.Warning)
            Else
                'UPLOAD...
                memoLog.Text &= "✔ Scan completed. Uploading document to API..." & Environment.NewLine
                ' An exception from the upload ends up in the same Catch as a scan error, so the
                ' web app is told the job failed.
                _uploadService.UploadStudentDocument(_pendingScanRequest, pdfBytes)
                memoLog.Text &= "✔ Upload completed." & Environment.NewLine
                Me.lblStatus.Text = "Status: Scan & upload completed."

                If _httpServer IsNot Nothing Then
                    _httpServer.NotifyJobCompleted(True, "Scanned and uploaded successfully.")
                End If

                ' The pending request is cleared on every outcome: cancelled, uploaded or failed.
                ' The same request is therefore never scanned twice.
                _pendingScanRequest = Nothing
                RaiseEvent ShowNotification("Scan completed",
                                            "Document scanned and uploaded successfully.",
                                            ToolTipIcon.Info)

                ' After a successful upload the window minimizes and hides, leaving the agent in
                ' the background.
                Me.WindowState = FormWindowState.Minimized
                Me.Hide()

            End If
        Catch ex As Exception
            ' 2) Scan failed

            LogMessage($"❌ Primary scan via '{selectedName}' failed: {ex.Message}")
            Dim msg2 As String = "Error during scan: " & ex.Message
            memoLog.Text &= "❌ " & msg2 & Environment.NewLine
            Me.lblStatus.Text = "Status: Scan failed."

            ' Notify the web app about failure
            If _httpServer IsNot Nothing Then
                _httpServer.NotifyJobCompleted(False, msg2)
            End If

            ' We won't keep using the same request forever; mark it done.
            _pendingScanRequest = Nothing
            RaiseEvent ShowNotification("Scan failed", msg2, ToolTipIcon.Error)
        End Try
    End Sub

    Private Sub btnOpenSettings_Click(sender As Object, e As EventArgs) Handles btnOpenSettings.Click
        ' Using disposes the settings dialog once ShowDialog returns.
        Using dlg As New SettingsForm()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '------------------------- show this form
    Public Sub ShowForScanRequest()
        ' Ensure UI work happens on UI thread
        If Me.InvokeRequired Then
            ' Invoke runs this method again on the UI thread, and the Return stops the caller's
            ' thread from running the body a second time.
            Me.Invoke(New Action(AddressOf ShowForScanRequest))
            Return
        End If

        ' Guards against a request that arrives after the form has been disposed, which would make
        ' Show fail.
        If Me.IsDisposed Then Return

        ' Bring the window to the front over other apps
        Me.Show()

        ' A minimized window is restored before being brought forward; Show alone would leave it
        ' minimized.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If

        Me.BringToFront()
        Me.Activate()
    End Sub

    Private Sub btnTestScanner_Click(sender As Object, e As EventArgs) Handles btnConnectAndScan.Click
    End Sub


    ''' <summary>
    ''' Opens the named source and reads its resolution as a live check. Any exception from opening
    ''' or reading counts as failure. The nested Using blocks close the source and the manager even
    ''' on the early Return.
    ''' </summary>
    Private Function TestTwainByName(scannerName As String) As Boolean
        Try

            Using dsm As New DataSourceManager(Me, Nothing)
                Using ds As DataSource = dsm.OpenSource(scannerName)

                    ' If we can read basic capabilities, TWAIN is alive.
                    Dim res = ds.Resolution.Value
                    LogMessage($"TWAIN test OK for '{scannerName}'.")
                    Return True
                End Using
            End Using

        Catch ex As Exception
            LogMessage($"TWAIN test FAILED for '{scannerName}': {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when WIA has any device at all, whatever its name.
    ''' </summary>
    Private Function TestAnyWiaDevice() As Boolean
        Try
            ' An exception from the device query gives False instead of reaching the caller.
            Dim count = _wiaService.GetScannerDevices().Count
            LogMessage($"WIA test: {count} device(s) found.")
            Return count > 0
        Catch ex As Exception
            LogMessage("WIA test FAILED: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub btnTestDevice_Click(sender As Object, e As EventArgs) Handles btnTestDevice.Click
        Dim selectedName As String = If(cboScanners.EditValue, String.Empty).ToString()

        If String.IsNullOrWhiteSpace(selectedName) Then
            LogMessage("⚠ No scanner selected.")
            RaiseEvent ShowNotification("Scanner Test",
                                    "Please select a scanner to test.",
                                    ToolTipIcon.Warning)
            Return
        End If

        ' Both tests always run, one after the other. The four combinations of their results
        ' decide which message and icon are shown.
        LogMessage($"Starting scanner test for selection: '{selectedName}'")

        ' 1) First: try TWAIN by that exact name.
        Dim twainOk As Boolean = TestTwainByName(selectedName)

        ' 2) Then: see if WIA actually has ANY device at all.
        Dim wiaAnyOk As Boolean = TestAnyWiaDevice()

        ' 3) Build a friendly summary for the user.
        If twainOk AndAlso wiaAnyOk Then
            LogMessage($"✔ Scanner '{selectedName}' is available via BOTH TWAIN and WIA.")
            RaiseEvent ShowNotification("Scanner Test",
                                    $"'{selectedName}' is available via TWAIN and WIA.",
                                    ToolTipIcon.Info)
        ElseIf twainOk AndAlso Not wiaAnyOk Then
            LogMessage($"✔ Scanner '{selectedName}' is available via TWAIN only.")
            RaiseEvent ShowNotification("Scanner Test",
                                    $"'{selectedName}' is available via TWAIN.",
                                    ToolTipIcon.Info)
        ElseIf Not twainOk AndAlso wiaAnyOk Then
            ' This branch applies when TWAIN failed but WIA found any device at all, even one that
            ' has nothing to do with the selected name.
            LogMessage($"✔ Scanner '{selectedName}' is available via WIA only (TWAIN failed).")
            RaiseEvent ShowNotification("Scanner Test",
                                    $"'{selectedName}' is available via WIA (fallback mode).",
                                    ToolTipIcon.Info)
        Else
            LogMessage($"❌ Scanner '{selectedName}' is NOT available via TWAIN or WIA.")
            RaiseEvent ShowNotification("Scanner Test",
                                    $"'{selectedName}' could not be opened via TWAIN or WIA." &
                                    " Check power, cables, and make sure the driver is correctly installed.",
                                    ToolTipIcon.Error)
        End If
    End Sub

    Public Function GetSelectedScannerName() As String
        ' Returns Nothing rather than an empty string when the combo has no value, so callers must
        ' check for Nothing.
        Return If(cboScanners.EditValue IsNot Nothing, cboScanners.EditValue.ToString(), Nothing)
    End Function


End Class
