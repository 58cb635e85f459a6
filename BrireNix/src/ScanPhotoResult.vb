''' <summary>
''' Image bytes and optional PDF bytes produced by one photo scan.
''' </summary>
Public Class ScanPhotoResult
    Public Property ImageBytes As Byte()
    Public Property PdfBytes As Byte()
End Class
