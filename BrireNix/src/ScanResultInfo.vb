''' <summary>
''' A scanned document: its pages as image files, in scan order.
''' </summary>
Public Class ScanResultInfo
    Public Property DocumentType As String
    Public Property PagePaths As List(Of String)
End Class
