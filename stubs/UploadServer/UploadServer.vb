' Stand-in for the web app's upload API: it listens on a loopback port and stores each multipart
' upload it gets in its own numbered folder (request.txt with the method, path and headers; one
' <name>.txt per field; each file under its file name), then answers 200.
Imports System.Net
Imports System.Net.Http

Public Class UploadApi
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _folder As String
    Private _count As Integer

    Public Sub New(port As Integer, folder As String)
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _folder = folder
    End Sub

    Public Sub Start()
        Directory.CreateDirectory(_folder)
        _listener.Start()
        _listener.BeginGetContext(AddressOf OnContext, Nothing)
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub OnContext(ar As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = _listener.EndGetContext(ar)
            _listener.BeginGetContext(AddressOf OnContext, Nothing)
        Catch ex As ObjectDisposedException
            Return
        End Try

        Dim request = context.Request
        Try
            Dim upload = Path.Combine(_folder, "upload-" & Threading.Interlocked.Increment(_count).ToString("000"))
            Directory.CreateDirectory(upload)
            File.WriteAllLines(Path.Combine(upload, "request.txt"),
                {request.HttpMethod & " " & request.Url.AbsolutePath}.Concat(
                    request.Headers.AllKeys.Select(Function(k) k & ": " & request.Headers(k))))

            Dim content As New StreamContent(request.InputStream)
            content.Headers.TryAddWithoutValidation("Content-Type", request.ContentType)
            For Each part In content.ReadAsMultipartAsync().Result.Contents
                Dim name = part.Headers.ContentDisposition.Name.Trim(""""c)
                Dim fileName = part.Headers.ContentDisposition.FileName
                Dim target = If(fileName Is Nothing, name & ".txt", Path.GetFileName(fileName.Trim(""""c)))
                File.WriteAllBytes(Path.Combine(upload, target), part.ReadAsByteArrayAsync().Result)
            Next
            context.Response.StatusCode = 200
        Catch ex As Exception
            Console.Error.WriteLine("Upload not stored: " & ex.Message)
            context.Response.StatusCode = 400
        End Try
        context.Response.Close()
    End Sub
End Class

Module Program
    ''' <summary>UploadServer.exe [port] [folder]: 5080 and ./uploads when not given.</summary>
    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 5080)
        Dim folder = Path.GetFullPath(If(args.Length > 1, args(1), "uploads"))
        Dim api As New UploadApi(port, folder)
        api.Start()
        Console.WriteLine($"Upload stand-in on http://127.0.0.1:{port}/, storing uploads in {folder}. Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
