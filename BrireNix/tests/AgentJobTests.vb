Imports System.Net
Imports System.Reflection
Imports System.Text.Json
Imports Microsoft.Win32
Imports UploadServer

''' <summary>The agent's jobs, run through ScanAgentContext and MainForm as the program joins them.</summary>
Public Class AgentJobTests
    ''' <summary>
    ''' Shared body for the scan tests. apiBaseUrl points at the UploadApi that the upload test
    ''' starts on port 5081, and sn, authToken and documentType come back in that test's upload
    ''' assertions as X-SN, the Bearer token and documentType.txt.
    ''' </summary>
    Private Const ScanJson As String = "{""studentId"":7,""sn"":""SN-1"",""documentType"":""passport"",""description"":""front"",""authToken"":""tok"",""apiBaseUrl"":""http://127.0.0.1:5081/"",""uploadEndpoint"":""/api/upload""}"

    <Fact>
    Public Sub SecondStartSaysAlreadyRunning()
        Dim shown As String = Nothing
        ' Taking the named mutex with initial ownership, before Main runs, makes Main find another
        ' instance already holding it.
        Using running As New Threading.Mutex(True, "BrireNix_Mutex"),
              answering = OnOpenForms(Sub(box)
                                          If box.Text <> "Already Running" Then Return
                                          shown = box.Text
                                          box.Close()
                                      End Sub)
            ' Main runs on the test thread. The WinForms timer behind OnOpenForms still ticks
            ' while the box is up, because a modal dialog runs its own message loop, and closing
            ' the box lets Main return.
            Program.Main()
        End Using
        Assert.Equal("Already Running", shown)
    End Sub

    <Fact>
    Public Sub TrayStartsHiddenOpensSettingsAndExits()
        Scanners("Alpha=1")
        ' ScanAgentContext keeps its form and tray icon in private fields, reached here by
        ' reflection, so these field names must match the class exactly.
        Dim context As New ScanAgentContext()
        Dim form = CType(GetType(ScanAgentContext).GetField("_mainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(context), MainForm)
        Dim icon = CType(GetType(ScanAgentContext).GetField("_notifyIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(context), NotifyIcon)
        Dim menu = icon.ContextMenuStrip.Items
        Assert.False(form.Visible)
        ' The third item is the separator with empty text. The menu indexes used below (0 open, 1
        ' settings, 3 exit) depend on this order.
        Assert.Equal({"Open VelveRia Scanner Agent", "Settings...", "", "Exit"}, menu.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
        Assert.Contains("Tray agent started. Waiting for scan requests...", form.memoLog.Text)

        menu(0).PerformClick()
        Assert.True(form.Visible)
        ' Without AllowClose set, closing only hides the form and keeps it alive. CloseAgent sets
        ' AllowClose first so that the form really closes.
        form.Close()
        Assert.False(form.Visible)
        Assert.False(form.IsDisposed)

        Dim settingsShown = False
        ' The watcher cancels the settings dialog while it is open. The Using disposes the timer
        ' once the click has returned.
        Using OnOpenForms(Sub(dlg)
                              If Not TypeOf dlg Is SettingsForm Then Return
                              settingsShown = True
                              CType(dlg, SettingsForm).btnCancel.PerformClick()
                          End Sub)
            menu(1).PerformClick()
        End Using
        Assert.True(settingsShown)

        ' Exit disposes the form and stops the HTTP bridge, so a later ping to port 7888 must
        ' fail.
        menu(3).PerformClick()
        Assert.True(form.IsDisposed)
        Assert.ThrowsAny(Of Exception)(Function() Http.GetStringAsync("http://127.0.0.1:7888/ping").Result)
    End Sub

    <Fact>
    Public Sub LoadListsTwainScannersWithoutWiaPseudoSources()
        ' Folders named with a WIA- prefix act as WIA pseudo sources that the list leaves out.
        ' Empty, with zero sheets, is still listed.
        Scanners("Alpha=1", "Empty=0", "WIA-Alpha=1")
        Dim form = OpenAgent()
        Try
            Assert.Contains("❌ TWAIN license NOT valid! Running in DEMO mode.", form.memoLog.Text)
            Assert.Contains("Skipping pseudo WIA/TWAIN source: WIA-Alpha", form.memoLog.Text)
            Assert.Equal({"Alpha", "Empty"}, form.cboScanners.Properties.Items.Cast(Of String)())
            Assert.Equal("Alpha", form.GetSelectedScannerName())
            Assert.Equal("Status: VelveRia Scanner Agent started. HTTP bridge listening on http://127.0.0.1:7888/", form.lblStatus.Text)

            ' Scanners makes a new root and repoints SCANNER_STUB_DIR at it, so the refresh
            ' replaces the list instead of adding to it.
            Scanners("Beta=1", "WIA-Beta=1")
            form.btnRefreshScanners.PerformClick()
            Assert.Equal({"Beta"}, form.cboScanners.Properties.Items.Cast(Of String)())
        Finally
            CloseAgent(form)
        End Try
    End Sub

    <Fact>
    Public Sub BusyPortGivesTheWarning()
        Scanners("Alpha=1")
        Dim balloon As String = Nothing
        Using busy As New HttpListener()
            busy.Prefixes.Add("http://127.0.0.1:7888/")
            busy.Start()
            Dim form As New MainForm()
            ' The handler is attached before Show, because the bridge has started and the warning
            ' has been raised by the time Show returns. Only the balloon title is kept.
            AddHandler form.ShowNotification, Sub(title, message, icon) balloon = title
            form.Show()
            Try
                Assert.Contains("⚠ Could not start local HTTP bridge on port 7888.", form.memoLog.Text)
                Assert.Equal("Status: HTTP bridge not running.", form.lblStatus.Text)
                Assert.Equal("Scanner Agent - Port in use", balloon)
            Finally
                CloseAgent(form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BridgeAnswersPingOptionsAndNotFoundAndRefusesOtherSites()
        Scanners("Alpha=1")
        Dim form = OpenAgent()
        Try
            Dim ping = Http.GetAsync("http://127.0.0.1:7888/ping")
            ' The agent's form lives on this thread, so Pump keeps its messages flowing while the
            ' HTTP reply is awaited. Every bridge call in these tests waits this way.
            Pump(Function() ping.IsCompleted)
            Assert.Equal("{""status"":""ok""}", Body(ping))

            ' A preflight from an allowed origin gets 204, with the origin echoed back and
            ' private-network access granted.
            Dim preflight As New HttpRequestMessage(HttpMethod.Options, "http://127.0.0.1:7888/scan")
            preflight.Headers.Add("Origin", "https://app.scanportal.example")
            Dim options = Http.SendAsync(preflight)
            Pump(Function() options.IsCompleted)
            Assert.Equal(HttpStatusCode.NoContent, options.Result.StatusCode)
            Assert.Equal("https://app.scanportal.example", options.Result.Headers.GetValues("Access-Control-Allow-Origin").Single())
            Assert.Equal("true", options.Result.Headers.GetValues("Access-Control-Allow-Private-Network").Single())

            ' A POST from an origin not in AllowedOrigins gets 403 with no CORS header, and the
            ' log shows that it never reached the scan handler.
            Dim foreign As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:7888/scan") With {.Content = New StringContent(ScanJson)}
            foreign.Headers.Add("Origin", "https://other.example")
            Dim refused = Http.SendAsync(foreign)
            Pump(Function() refused.IsCompleted)
            Assert.Equal(HttpStatusCode.Forbidden, refused.Result.StatusCode)
            Assert.False(refused.Result.Headers.Contains("Access-Control-Allow-Origin"))
            Assert.DoesNotContain("Scan request received", form.memoLog.Text)

            Dim missing = Http.GetAsync("http://127.0.0.1:7888/other")
            Pump(Function() missing.IsCompleted)
            Assert.Equal(HttpStatusCode.NotFound, missing.Result.StatusCode)
        Finally
            CloseAgent(form)
        End Try
    End Sub

    <Fact>
    Public Sub ScanRequestIsScannedAndUploaded()
        ' Three sheets on Alpha become one PDF of three pages, as checked below.
        Scanners("Alpha=3")
        Dim uploads = Path.Combine(Path.GetTempPath(), "uploads-" & Guid.NewGuid().ToString("N"))
        ' UploadApi listens on 5081, matching apiBaseUrl in ScanJson, and stores each upload in
        ' its own subfolder of the uploads folder.
        Dim api As New UploadApi(5081, uploads)
        api.Start()
        Dim form = OpenAgent()
        Try
            ' The form is hidden so the test can check that a scan request brings it up and that a
            ' finished upload hides it again.
            form.Hide()
            ' This reply stays open until the user scans, so the test waits only for the log line
            ' that shows the pending request.
            Dim reply = Post("/scan", ScanJson)
            Pump(Function() form.memoLog.Text.Contains("Pending scan set for student 7, sn=SN-1, docType=passport."))
            Assert.True(form.Visible)

            ' An unreadable request meanwhile gets its error and leaves the pending request waiting.
            Dim unreadable = Post("/scan", "")
            Pump(Function() unreadable.IsCompleted)
            Assert.Equal(HttpStatusCode.InternalServerError, unreadable.Result.StatusCode)

            ' Connect-and-scan scans the pending request, uploads it and then answers the /scan
            ' reply that has been waiting.
            form.btnConnectAndScan.PerformClick()
            Pump(Function() reply.IsCompleted)
            Assert.Equal(HttpStatusCode.OK, reply.Result.StatusCode)
            Assert.Equal("Scanned and uploaded successfully.", JsonDocument.Parse(Body(reply)).RootElement.GetProperty("message").GetString())

            ' Single asserts that exactly one upload has arrived so far. The second case below
            ' finds its own folder as the one that is not this one.
            Dim upload = Directory.GetDirectories(uploads).Single()
            Dim request = File.ReadAllText(Path.Combine(upload, "request.txt"))
            Assert.StartsWith("POST /api/upload", request)
            Assert.Contains("Authorization: Bearer tok", request)
            Assert.Contains("X-SN: SN-1", request)
            Assert.Equal("passport", File.ReadAllText(Path.Combine(upload, "documentType.txt")))
            Assert.Equal("7", File.ReadAllText(Path.Combine(upload, "studentId.txt")))
            Assert.Equal("false", File.ReadAllText(Path.Combine(upload, "mergeFiles.txt")))
            ' The PDF is counted with PdfSharp, giving one page for each of Alpha's three sheets.
            Assert.Equal(3, PdfPages(File.ReadAllBytes(Directory.GetFiles(upload, "scan_*.pdf").Single())))
            Assert.False(form.Visible)

            ' Without the optional sn and description the fields go up empty.
            Dim plain = Post("/scan", "{""studentId"":8,""documentType"":""passport"",""apiBaseUrl"":""http://127.0.0.1:5081/"",""uploadEndpoint"":""/api/upload""}")
            Pump(Function() form.memoLog.Text.Contains("Pending scan set for student 8"))
            form.btnConnectAndScan.PerformClick()
            Pump(Function() plain.IsCompleted)
            Assert.Equal(HttpStatusCode.OK, plain.Result.StatusCode)
            Assert.Equal("", File.ReadAllText(Path.Combine(Directory.GetDirectories(uploads).Single(Function(d) d <> upload), "description.txt")))
        Finally
            CloseAgent(form)
            api.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Three outcomes are checked: a scanner with zero sheets, no scanner selected, and a request
    ''' that lacks apiBaseUrl.
    ''' </summary>
    <Theory>
    <InlineData("Empty", ScanJson, "Error during scan: Error during WIA scanning: WIA scanning did not return any images.")>
    <InlineData("", ScanJson, Nothing)>
    <InlineData("Alpha", "{""studentId"":7,""uploadEndpoint"":""/api/upload""}", "Error during scan: Missing apiBaseUrl or uploadEndpoint from client.")>
    Public Sub ScanFailuresAnswerTheMessage(scanner As String, json As String, expected As String)
        ' WIA-Empty gives Empty a WIA source with zero sheets, which yields the first case's "did
        ' not return any images" message.
        Scanners("Alpha=1", "Empty=0", "WIA-Empty=0")
        Dim form = OpenAgent()
        Try
            Dim reply = Post("/scan", json)
            Pump(Function() form.memoLog.Text.Contains("Pending scan set"))
            ' The scanner is chosen only after the request is pending, so the click uses this
            ' selection.
            form.cboScanners.EditValue = scanner
            form.btnConnectAndScan.PerformClick()
            ' With no scanner selected, the click only logs, and the reply stays open. The test
            ' returns without waiting for it and leaves the cleanup to CloseAgent.
            If expected Is Nothing Then
                Assert.Contains("No scanner selected.", form.memoLog.Text)
                Assert.False(reply.IsCompleted)
                Return
            End If
            Pump(Function() reply.IsCompleted)
            Assert.Equal(HttpStatusCode.InternalServerError, reply.Result.StatusCode)
            Assert.Equal(expected, JsonDocument.Parse(Body(reply)).RootElement.GetProperty("message").GetString())
        Finally
            CloseAgent(form)
        End Try
    End Sub

    <Fact>
    Public Sub ScanReturnAnswersThePhotoOrTheError()
        ' The photo endpoint needs no pending request and answers at once with base64 image and
        ' PDF fields.
        Scanners("Alpha=2", "WIA-Alpha=2", "Other=1")
        Dim form = OpenAgent()
        Try
            Dim reply = Post("/scan-return", "{""settings"":{""resolution"":150,""colorMode"":""gray""}}")
            Pump(Function() reply.IsCompleted)
            Assert.Equal(HttpStatusCode.OK, reply.Result.StatusCode)
            Dim answer = JsonDocument.Parse(Body(reply)).RootElement
            Using photo As New Bitmap(New MemoryStream(Convert.FromBase64String(answer.GetProperty("imageBase64").GetString())))
                ' 40 by 60 is the sheet size that Scanners draws, so the photo keeps the sheet's
                ' size.
                Assert.Equal(New Size(40, 60), photo.Size)
                Dim pixel = photo.GetPixel(20, 30)
                ' The sheets are drawn around RGB (200, 31, 40), so R and B differ by about 160.
                ' Gray mode must bring them within 8. Pixel (20, 30) lies outside the black 12 by
                ' 12 corner square.
                Assert.True(Math.Abs(CInt(pixel.R) - pixel.B) < 8, "gray colour mode gives a gray photo")
            End Using
            ' The PDF holds one page even though Alpha has two sheets.
            Assert.Equal(1, PdfPages(Convert.FromBase64String(answer.GetProperty("pdfBase64").GetString())))

            ' Other has no WIA- folder, so the photo scan finds no WIA scanner and the reply
            ' carries that error.
            form.cboScanners.EditValue = "Other"
            Dim failed = Post("/scan-return", "{}")
            Pump(Function() failed.IsCompleted)
            Assert.Equal(HttpStatusCode.InternalServerError, failed.Result.StatusCode)
            Assert.Equal("Error: WIA scanner not found for photo scan.", JsonDocument.Parse(Body(failed)).RootElement.GetProperty("message").GetString())
        Finally
            CloseAgent(form)
        End Try
    End Sub

    <Fact>
    Public Sub DeviceTestGivesItsFourOutcomes()
        Scanners("Alpha=1", "WIA-Alpha=1")
        Dim form = OpenAgent()
        Try
            ' The helper selects a scanner, runs the device test and returns the last non-empty
            ' log line as the outcome.
            Dim outcome = Function(scanner As String) As String
                              form.cboScanners.EditValue = scanner
                              form.btnTestDevice.PerformClick()
                              Return form.memoLog.Lines.Last(Function(l) l.Length > 0)
                          End Function
            Assert.Equal("✔ Scanner 'Alpha' is available via BOTH TWAIN and WIA.", outcome("Alpha"))
            Assert.Equal("✔ Scanner 'Nope' is available via WIA only (TWAIN failed).", outcome("Nope"))
            ' A fresh root without WIA-Alpha removes the WIA source. Alpha then drops to TWAIN
            ' only, and Nope to neither.
            Scanners("Alpha=1")
            Assert.Equal("✔ Scanner 'Alpha' is available via TWAIN only.", outcome("Alpha"))
            Assert.Equal("❌ Scanner 'Nope' is NOT available via TWAIN or WIA.", outcome("Nope"))
        Finally
            CloseAgent(form)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsDialogSavesRunAtStartup()
        ' CreateSubKey makes sure the Run key exists before the helper touches it. Disabling first
        ' gives a known unchecked start.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").Dispose()
        StartupHelper.DisableRunAtStartup()
        ' Each pass expects the box to start at the value the previous pass saved: unchecked, then
        ' checked.
        For Each wanted In {True, False}
            Using dlg As New SettingsForm()
                dlg.Show()
                Assert.Equal("https://app.scanportal.example", dlg.txtApiBaseUrl.Text)
                Assert.Equal("/api/upload/student/document", dlg.txtUploadEndpoint.Text)
                Assert.Equal(Not wanted, dlg.chkRunAtStartup.Checked)
                dlg.chkRunAtStartup.Checked = wanted
                dlg.btnSave.PerformClick()
                Assert.Equal(DialogResult.OK, dlg.DialogResult)
            End Using
            ' The registry must reflect what the dialog saved.
            Assert.Equal(wanted, StartupHelper.IsRunAtStartupEnabled())
        Next
    End Sub
End Class
