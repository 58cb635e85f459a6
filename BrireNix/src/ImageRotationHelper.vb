Imports System.IO

''' <summary>
''' The page editor's operations on a scanned document: each page is an image file, and the page
''' list holds their paths in page order.
''' </summary>
Public Module ImageRotationHelper

    ''' <summary>Copies the page's file and puts the copy right after it.</summary>
    Public Sub DuplicatePage(pagePath As String, pages As List(Of String), index As Integer)
        Dim copyPath = Path.Combine(Path.GetDirectoryName(pagePath),
                                    Path.GetFileNameWithoutExtension(pagePath) & "_copy_" & Guid.NewGuid().ToString("N") & Path.GetExtension(pagePath))
        File.Copy(pagePath, copyPath)
        pages.Insert(index + 1, copyPath)
    End Sub

    ''' <summary>Takes the page out of the document and deletes its file.</summary>
    Public Sub DeletePage(pagePath As String, pages As List(Of String))
        pages.Remove(pagePath)
        File.Delete(pagePath)
    End Sub

    Public Sub RotateClockwise(pagePath As String)
        Rotate(pagePath, RotateFlipType.Rotate90FlipNone)
    End Sub

    Public Sub RotateCounterClockwise(pagePath As String)
        Rotate(pagePath, RotateFlipType.Rotate270FlipNone)
    End Sub

    ''' <summary>Swaps the page with the one before it; index follows the page.</summary>
    Public Sub MoveUp(pagePath As String, pages As List(Of String), ByRef index As Integer)
        pages(index) = pages(index - 1)
        pages(index - 1) = pagePath
        index -= 1
    End Sub

    ''' <summary>Swaps the page with the one after it; index follows the page.</summary>
    Public Sub MoveDown(pagePath As String, pages As List(Of String), ByRef index As Integer)
        pages(index) = pages(index + 1)
        pages(index + 1) = pagePath
        index += 1
    End Sub

    ''' <summary>Rewrites the file turned, in its own image format.</summary>
    Private Sub Rotate(pagePath As String, turn As RotateFlipType)
        Dim page As Bitmap
        Dim format As Imaging.ImageFormat
        Using original = Image.FromFile(pagePath)
            format = original.RawFormat
            page = New Bitmap(original)
            page.SetResolution(original.HorizontalResolution, original.VerticalResolution)
        End Using
        Using page
            page.RotateFlip(turn)
            page.Save(pagePath, format)
        End Using
    End Sub

End Module
