Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports TwainScanning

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
            Throw New System.Exception("Error during TWAIN scanning: " & ex.Message, ex)
        Finally
            Try
                If File.Exists(tempFilePath) Then
                    File.Delete(tempFilePath)
                End If
            Catch
                ' ignore cleanup errors
            End Try
        End Try
    End Function
End Class
