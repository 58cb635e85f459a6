Imports System.Collections.Generic
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

''' <summary>
''' Builds a PDF in memory with one page per readable image file, each page sized to its image.
''' </summary>
Public Module PdfHelper

    ''' <summary>
    ''' יוצר קובץ PDF מרשימת תמונות על סמך מסלולי הקבצים שלהן (imagePaths).
    ''' </summary>
    Public Function CreatePdfFromImages(imagePaths As IList(Of String)) As Byte()
        ' A null or empty list throws before any document is created.
        If imagePaths Is Nothing OrElse imagePaths.Count = 0 Then
            Throw New ArgumentException("No images provided for PDF creation.")
        End If

        Dim pdf As New PdfDocument()
        Try
            For Each path In imagePaths
                ' Paths that do not exist are skipped silently, so the PDF can have fewer pages
                ' than paths.
                If Not File.Exists(path) Then Continue For

                Using img As XImage = XImage.FromFile(path)
                    Dim pointWidth = img.PointWidth
                    Dim pointHeight = img.PointHeight

                    Dim page = pdf.AddPage()
                    ' Page size equals the image's size in points (pixels × 72 / DPI), so a
                    ' 2550×3300 pixel image at 300 DPI gives a 612×792 point page that the draw at
                    ' 0,0 fills exactly.
                    page.Width = XUnit.FromPoint(pointWidth)
                    page.Height = XUnit.FromPoint(pointHeight)

                    Using g = XGraphics.FromPdfPage(page)
                        g.DrawImage(img, 0.0, 0.0, pointWidth, pointHeight)
                    End Using
                End Using
            Next

            Using ms As New MemoryStream()
                ' False leaves the MemoryStream open so ToArray can read it afterwards.
                pdf.Save(ms, False)
                Return ms.ToArray()
            End Using
        Finally
            pdf.Close()
        End Try
    End Function

End Module
