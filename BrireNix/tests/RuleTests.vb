Imports Microsoft.Win32
Imports UploadServer

Public Class ScannerRuleTests
    <Fact>
    Public Sub HybridFallsBackFromTwainToWia()
        ' TWAIN's "Empty" source holds no sheets, so any page must come from WIA's device Beta
        ' with its two sheets.
        Scanners("Empty=0", "WIA-Beta=2")
        Dim lines As New List(Of String)()
        Using owner As New Form()
            Dim hybrid As New HybridScannerService(owner, New WiaScannerService())
            ' Log lines are kept in order, so lines(0) is the TWAIN failure and lines(1) is the
            ' WIA result.
            AddHandler hybrid.Log, AddressOf lines.Add

            Assert.Equal(2, PdfPages(hybrid.ScanToPdf("Beta", ScanMode.Batch)))
            Assert.StartsWith("TWAIN scan failed for 'Beta'", lines(0))
            Assert.Equal("Scan via WIA on 'Beta' succeeded.", lines(1))

            lines.Clear()
            ' Document scanning names no device and falls back in the same order.
            Dim document = hybrid.ScanDocument("passport", True)
            Assert.Equal(2, document.PagePaths.Count)
            Assert.StartsWith("Document scan via TWAIN failed: TWAIN scanning did not return any pages.", lines(0))
            Assert.Equal("Document scan via WIA succeeded.", lines(1))
        End Using
    End Sub

    <Fact>
    Public Sub WiaFeederStopsWhenEmptyAndAtFiftySheets()
        Scanners("WIA-Few=3", "WIA-Many=60")
        Dim wia As New WiaScannerService()
        ' The feeder gives what it holds, up to 50 sheets: all 3 of Few, but only 50 of Many's 60;
        ' Interactive takes a single sheet.
        Assert.Equal(3, PdfPages(wia.ScanToPdf("Few")))
        Assert.Equal(50, PdfPages(wia.ScanToPdf("Many")))
        Assert.Equal(1, PdfPages(wia.ScanToPdf("Many", ScanMode.Interactive)))
    End Sub

    <Fact>
    Public Sub TwainScansTheFirstSourceAndThePhotoOfTheNamedOne()
        Scanners("Alpha=2", "Beta=1")
        Using owner As New Form()
            Dim twain As New TwainScannerService(owner)
            ' ScanDocument takes the first listed source, Alpha with two sheets, while ScanPhoto
            ' uses the named source and gives one page.
            Assert.Equal({"Alpha", "Beta"}, twain.GetScannerDevices().Select(Function(d) d.Name))
            Dim document = twain.ScanDocument("id")
            Assert.Equal(2, document.PagePaths.Count)
            Assert.All(document.PagePaths, Sub(p) Assert.True(File.Exists(p)))
            Assert.Equal(1, PdfPages(twain.ScanPhoto("Beta", New ScanSettingsDto With {.resolution = 300}).PdfBytes))
            ' An unknown source name throws rather than falling back to another source.
            Assert.ThrowsAny(Of Exception)(Function() twain.ScanPhoto("Nope", Nothing))
        End Using
    End Sub
End Class

Public Class UploadAndStartupRuleTests
    <Fact>
    Public Sub UploadSendsMetadataFormOrFailsWithoutUrl()
        ' A fresh folder for each run, so that Single() finds only this test's upload.
        Dim uploads = Path.Combine(Path.GetTempPath(), "uploads-" & Guid.NewGuid().ToString("N"))
        Dim api As New UploadApi(5082, uploads)
        api.Start()
        Try
            ' Both constructor arguments are empty, yet the upload reaches the address and
            ' endpoint given in the request.
            Dim service As New UploadService("", "")
            Dim request As New ScanRequestDto With {
                .apiBaseUrl = "http://127.0.0.1:5082", .uploadEndpoint = "/docs", .metadataJson = "{""a"":1}", .authToken = "t"}
            ' UploadApi stores each field as <name>.txt and the headers in request.txt, so the
            ' checks below show that the metadata and the PDF are sent, while no documentType
            ' field and no X-SN header are sent.
            service.UploadStudentDocument(request, {1, 2, 3})
            Dim upload = Directory.GetDirectories(uploads).Single()
            Assert.Equal("{""a"":1}", File.ReadAllText(Path.Combine(upload, "metadata.txt")))
            Assert.Equal({1, 2, 3}, File.ReadAllBytes(Directory.GetFiles(upload, "scan_*.pdf").Single()).Select(Function(b) CInt(b)))
            Assert.False(File.Exists(Path.Combine(upload, "documentType.txt")))
            Assert.DoesNotContain("X-SN", File.ReadAllText(Path.Combine(upload, "request.txt")))

            ' An endpoint made only of blanks counts as missing.
            request.uploadEndpoint = " "
            Assert.Equal("Missing apiBaseUrl or uploadEndpoint from client.",
                         Assert.ThrowsAny(Of Exception)(Function() service.UploadStudentDocument(request, {1})).Message)
        Finally
            ' Closing the listener frees port 5082 even when an assertion above fails.
            api.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StartupValueIsTheQuotedExePath()
        ' Makes sure the Run key exists, so that OpenSubKey below returns a key rather than
        ' Nothing.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").Dispose()
        StartupHelper.EnableRunAtStartup()
        Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
            Assert.Equal("""" & GetType(StartupHelper).Assembly.Location & """", key.GetValue("BrireNix"))
        End Using
        ' Disabling twice shows that removing a value that is already gone does not throw.
        StartupHelper.DisableRunAtStartup()
        StartupHelper.DisableRunAtStartup()
        Assert.False(StartupHelper.IsRunAtStartupEnabled())
    End Sub
End Class
