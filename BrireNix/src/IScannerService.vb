Partial Public Interface IScannerService
    Function GetScannerDevices() As IList(Of ScannerDeviceInfo)

    Function ScanPhoto(scannerName As String, settings As ScanSettingsDto) As ScanPhotoResult

    ''' <summary>
    ''' twoSides defaults to False, so a call giving only documentType asks for a one-sided scan.
    ''' </summary>
    Function ScanDocument(documentType As String, Optional twoSides As Boolean = False) As ScanResultInfo

End Interface
