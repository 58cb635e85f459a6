''' <summary>
''' JSON reply for /scan and /scan-return; lowercase property names become the JSON keys as written.
''' </summary>
Public Class ScanResponseDto
    Public Property success As Boolean
    Public Property message As String
    Public Property uploadedDocumentId As Integer?
    Public Property pdfBase64 As String
    Public Property imageBase64 As String
End Class
