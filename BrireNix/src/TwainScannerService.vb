Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports TwainScanning

''' <summary>
''' Implements IScannerService with the TwainScanning library; every call opens its own
''' DataSourceManager on the owner form and disposes it before returning, so no scanner session
''' outlives a call.
''' </summary>
Public Class TwainScannerService
    Implements IScannerService

    Private ReadOnly _owner As Form

    Public Sub New(owner As Form)
        _owner = owner
    End Sub

    Public Function ScanToPdf(scannerName As String) As Byte() Implements IScannerService.ScanToPdf
        ' Default to Batch mode for backward compatibility
        Return ScanToPdf(scannerName, ScanMode.Batch)
    End Function

    ''' <summary>
    ''' Scans into a temporary PDF and returns its bytes; the file is removed in Finally whatever
    ''' happens.
    ''' </summary>
    Public Function ScanToPdf(scannerName As String, mode As ScanMode) As Byte()
        If String.IsNullOrWhiteSpace(scannerName) Then
            Throw New ArgumentException("Scanner name is required for TWAIN scanning.", "scannerName")
        End If

        ' Temp output PDF file path
        Dim tempFilePath = Path.Combine(
            Path.GetTempPath(),
            "velveriascan_" & Guid.NewGuid().ToString("N") & ".pdf")

        Try
            ' Use DataSourceManager to select and open the TWAIN source
            Using manager As New DataSourceManager(_owner, Nothing)
                Using ds = manager.OpenSource(scannerName)
                    ' Each capability has its own empty Catch, so a source rejecting 200 dpi, the
                    ' feeder or duplex still scans, and one rejection does not skip the next.
                    Try
                        ds.Resolution.Value = 200.0F
                    Catch
                    End Try

                    ' Prefer ADF with duplex when the source supports it
                    Try
                        ds.UseFeeder.Value = True
                    Catch
                    End Try

                    Try
                        ds.UseDuplex.Value = True
                    Catch
                    End Try

                    ' PDF collector
                    Using pdfCollector As New TwainScanning.Collectors.ImageCollectorPdf(
                    tempFilePath,
                    80,
                    Nothing)

                        ' True only for Interactive; Batch and every other mode scan without the
                        ' driver UI.
                        Dim uiEnabled As Boolean = mode = ScanMode.Interactive

                        ' Acquire: show the driver UI for Interactive, hide it for others
                        ds.Acquire(pdfCollector, uiEnabled, True, TwainScanning.NativeStructs.TwSX.Native, -1)
                    End Using
                End Using
            End Using

            If Not File.Exists(tempFilePath) Then
                Throw New System.Exception("Scan completed but no PDF file was created by the TWAIN driver.")
            End If

            Return File.ReadAllBytes(tempFilePath)
        Catch ex As System.Exception
            ' Wraps every failure inside the Try as the inner exception; the blank-name
            ' ArgumentException comes before the Try and reaches the caller unwrapped.
            Throw New System.Exception("Error during TWAIN scanning: " & ex.Message, ex)
        Finally
            ' Runs after the bytes have been read, on success or failure; delete errors are
            ' swallowed so they cannot replace the result or the scan's own exception.
            Try
                If File.Exists(tempFilePath) Then
                    File.Delete(tempFilePath)
                End If
            Catch
                ' ignore cleanup errors
            End Try
        End Try
    End Function

    Public Function GetScannerDevices() As IList(Of ScannerDeviceInfo) Implements IScannerService.GetScannerDevices
        Using manager As New DataSourceManager(_owner, Nothing)
            ' ToList runs the lazy Select while the manager is still open, before Using disposes
            ' it.
            Return manager.AvailableSources().Select(Function(s) New ScannerDeviceInfo With {.Name = s.ProductName}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' One sheet from the flatbed with the request's resolution and colour mode, as JPEG bytes and
    ''' a one-page PDF.
    ''' </summary>
    Public Function ScanPhoto(scannerName As String, settings As ScanSettingsDto) As ScanPhotoResult Implements IScannerService.ScanPhoto
        Dim pages = AcquirePages(scannerName, False, False, settings)
        Try
            If pages.Count = 0 Then
                Throw New System.Exception("Scan was cancelled or returned no image.")
            End If
            ' ImageBytes holds the first page only, while the PDF is built from every acquired
            ' page.
            Return New ScanPhotoResult With {
                .ImageBytes = File.ReadAllBytes(pages(0)),
                .PdfBytes = PdfHelper.CreatePdfFromImages(pages)
            }
        Finally
            ' Deleting in Finally removes the temporary JPEGs whether PDF creation succeeds or
            ' throws; with zero pages the list is empty and nothing is deleted.
            pages.ForEach(AddressOf File.Delete)
        End Try
    End Function

    ''' <summary>
    ''' Scans the default source (TWAIN's first) through its feeder, one side or both; its pages
    ''' stay as image files for the caller.
    ''' </summary>
    Public Function ScanDocument(documentType As String, Optional twoSides As Boolean = False) As ScanResultInfo Implements IScannerService.ScanDocument
        ' Nothing as the name makes AcquirePages use the first TWAIN source, and Nothing settings
        ' keep the source's own resolution and colour mode.
        Dim pages = AcquirePages(Nothing, True, twoSides, Nothing)
        If pages.Count = 0 Then
            Throw New System.Exception("TWAIN scanning did not return any pages.")
        End If
        ' The page files are not deleted here, so removing them falls to whoever receives the
        ' result.
        Return New ScanResultInfo With {.DocumentType = documentType, .PagePaths = pages}
    End Function

    Private Function AcquirePages(scannerName As String, useFeeder As Boolean, duplex As Boolean, settings As ScanSettingsDto) As List(Of String)
        Using manager As New DataSourceManager(_owner, Nothing)
            If scannerName Is Nothing Then
                Dim sources = manager.AvailableSources()
                If sources.Count = 0 Then
                    Throw New System.Exception("No TWAIN scanner found.")
                End If
                scannerName = sources(0).ProductName
            End If

            Using ds = manager.OpenSource(scannerName)
                ' Unlike ScanToPdf, these are not guarded, so a source without feeder or duplex
                ' support throws here and the whole acquisition fails.
                ds.UseFeeder.Value = useFeeder
                ds.UseDuplex.Value = duplex
                If settings IsNot Nothing Then
                    If settings.resolution.HasValue Then ds.Resolution.Value = settings.resolution.Value
                    ' Matching ignores case, so "Color" maps to RGB; a null, empty or unknown
                    ' value such as "rgb" leaves the colour mode unchanged.
                    Select Case If(settings.colorMode, String.Empty).ToLowerInvariant()
                        Case "gray"
                            ds.ColorMode.Value = TwainScanning.NativeStructs.TwPixelType.Gray
                        Case "bw"
                            ds.ColorMode.Value = TwainScanning.NativeStructs.TwPixelType.BW
                        Case "color"
                            ds.ColorMode.Value = TwainScanning.NativeStructs.TwPixelType.RGB
                    End Select
                End If

                Using collector As New ImageCollector()
                    ds.Acquire(collector, False, True, TwainScanning.NativeStructs.TwSX.Native, -1)
                    ' One new GUID-named temp path per collected image; zero images yields an
                    ' empty list, which the callers turn into an exception.
                    Dim paths = Enumerable.Range(0, collector.Count).Select(
                        Function(i) Path.Combine(Path.GetTempPath(), "velveriascan_page_" & Guid.NewGuid().ToString("N") & ".jpg")).ToList()
                    collector.SaveAllToJpegs(paths, 80)
                    Return paths
                End Using
            End Using
        End Using
    End Function
End Class
