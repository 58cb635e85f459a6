Imports System

''' <summary>
''' Batch transfers pages without the scanner dialog; Interactive opens the scanner's own
''' dialog.
''' </summary>
Public Enum ScanMode
    Batch = 0
    Interactive = 1
End Enum

Partial Public Interface IScannerService
    ''' <summary>
    ''' Legacy method: scans via WIA if possible and returns a PDF.
    ''' </summary>
    Function ScanToPdf(scannerName As String) As Byte()

End Interface
