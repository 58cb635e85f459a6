Imports System.Windows.Forms
Imports TwainScanning

''' <summary>
''' Implements IScannerService by trying a TWAIN backend first and turning to a WIA backend only
''' when TWAIN throws; a TWAIN call that returns normally, even with an empty result, is final.
''' </summary>
Public Class HybridScannerService
    Implements IScannerService

    Private ReadOnly _twain As TwainScannerService
    ''' <summary>
    ''' Supplied by the caller rather than created here; it is only reached after the TWAIN call has
    ''' thrown.
    ''' </summary>
    Private ReadOnly _wia As WiaScannerService

    ''' <summary>
    ''' Raised with the outcome of each attempt; with no handler attached the messages are simply
    ''' lost.
    ''' </summary>
    Public Event Log(message As String)
    ''' <summary>
    ''' Raised only by the two-argument ScanToPdf, with tech set to "TWAIN" or "WIA"; operations
    ''' routed through TwainThenWia log but never raise it.
    ''' </summary>
    Public Event TechnologyChosen(scannerName As String, tech As String)

    Public Sub New(owner As Form, wiaService As WiaScannerService)
        _twain = New TwainScannerService(owner)
        _wia = wiaService
    End Sub

    Public Function ScanToPdf(scannerName As String) As Byte() Implements IScannerService.ScanToPdf
        ' Default to Batch mode for backward compatibility
        Return ScanToPdf(scannerName, ScanMode.Batch)
    End Function

    Public Function ScanToPdf(scannerName As String, mode As ScanMode) As Byte()
        ' A blank name fails here before either backend runs, so no Log or TechnologyChosen event
        ' is raised for it.
        If String.IsNullOrWhiteSpace(scannerName) Then
            Throw New ArgumentException("Scanner name is required.", "scannerName")
        End If

        ' 1) Try TWAIN first
        Try
            Dim twainBytes = _twain.ScanToPdf(scannerName, mode)
            RaiseEvent Log($"Scan via TWAIN on '{scannerName}' succeeded.")
            RaiseEvent TechnologyChosen(scannerName, "TWAIN")
            Return twainBytes
        Catch ex As Exception
            ' Only the message of the TWAIN exception survives, in the log; if WIA also fails, the
            ' caller sees the WIA exception alone.
            RaiseEvent Log($"TWAIN scan failed for '{scannerName}': {ex.Message}. Will try WIA fallback.")
        End Try

        ' 2) Fallback to WIA
        Try
            Dim wiaBytes = _wia.ScanToPdf(scannerName, mode)
            RaiseEvent Log($"Scan via WIA on '{scannerName}' succeeded.")
            RaiseEvent TechnologyChosen(scannerName, "WIA")
            Return wiaBytes
        Catch ex As Exception
            RaiseEvent Log($"WIA scan failed for '{scannerName}': {ex.Message}.")
            Throw
        End Try
    End Function

    Public Function GetScannerDevices() As IList(Of ScannerDeviceInfo) Implements IScannerService.GetScannerDevices
        ' If TWAIN lists zero sources without throwing, that empty list is returned and WIA is
        ' never asked.
        Return TwainThenWia("Listing scanners", Function() _twain.GetScannerDevices(), Function() _wia.GetScannerDevices())
    End Function

    ''' <summary>
    ''' The scanner name is not checked here, unlike ScanToPdf, so a blank name goes to both
    ''' backends.
    ''' </summary>
    Public Function ScanPhoto(scannerName As String, settings As ScanSettingsDto) As ScanPhotoResult Implements IScannerService.ScanPhoto
        Return TwainThenWia($"Photo scan on '{scannerName}'",
                            Function() _twain.ScanPhoto(scannerName, settings),
                            Function() _wia.ScanPhoto(scannerName, settings))
    End Function

    Public Function ScanDocument(documentType As String, Optional twoSides As Boolean = False) As ScanResultInfo Implements IScannerService.ScanDocument
        Return TwainThenWia("Document scan",
                            Function() _twain.ScanDocument(documentType, twoSides),
                            Function() _wia.ScanDocument(documentType, twoSides))
    End Function

    ''' <summary>
    ''' TWAIN first; when it throws, WIA, whose failure is thrown on, as ScanToPdf does.
    ''' </summary>
    Private Function TwainThenWia(Of T)(what As String, twainCall As Func(Of T), wiaCall As Func(Of T)) As T
        Try
            Dim result = twainCall()
            RaiseEvent Log($"{what} via TWAIN succeeded.")
            Return result
        Catch ex As Exception
            RaiseEvent Log($"{what} via TWAIN failed: {ex.Message}. Will try WIA fallback.")
        End Try

        Try
            Dim result = wiaCall()
            RaiseEvent Log($"{what} via WIA succeeded.")
            Return result
        Catch ex As Exception
            RaiseEvent Log($"{what} via WIA failed: {ex.Message}.")
            Throw
        End Try
    End Function
End Class
