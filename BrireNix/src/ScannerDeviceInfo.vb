''' <summary>
''' One scanner that a scanner service can reach, by the name that its scans take.
''' </summary>
Public Class ScannerDeviceInfo
    Public Property Name As String
End Class
