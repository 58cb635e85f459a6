Public Class ScanSettingsDto
    Public Property resolution As Integer?
    Public Property colorMode As String  ' "color" / "gray" / "bw"
    Public Property format As String     ' "pdf" / "jpg" / "png"
End Class
