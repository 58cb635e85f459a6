Imports System.Windows.Forms
Imports TwainScanning

Public Class HybridScannerService
    Implements IScannerService

    Private ReadOnly _twain As TwainScannerService
    Private ReadOnly _wia As WiaScannerService

    Public Event Log(message As String)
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
End Class
