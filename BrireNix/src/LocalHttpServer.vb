Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.IO

''' <summary>
''' Runs a local HTTP bridge on port 7888 that answers /ping, /scan and /scan-return. /scan hands
''' the request to the UI and blocks until NotifyJobCompleted reports the result or ten minutes
''' pass. /scan-return performs a photo scan on the request thread and returns the bytes as Base64.
''' </summary>
Public Class LocalHttpServer
    Private ReadOnly _listener As HttpListener
    Private ReadOnly _scannerService As IScannerService
    Private ReadOnly _uploadService As UploadService
    Private ReadOnly _mainForm As MainForm

    ''' <summary>
    ''' Gates the accept loop: OnContext re-arms BeginGetContext only while this is True.
    ''' </summary>
    Private _running As Boolean
    ''' <summary>
    ''' Single slot for the /scan job that NotifyJobCompleted will complete; read and written only
    ''' under _jobLock.
    ''' </summary>
    Private _currentJob As ScanJobInfo
    Private ReadOnly _jobLock As New Object()

    ''' <summary>
    ''' Raised from thread-pool threads as well as the caller's thread, so handlers that touch
    ''' controls must marshal to the UI thread themselves.
    ''' </summary>
    Public Event Log(message As String)

    Public Sub New(mainForm As MainForm, scannerService As IScannerService, uploadService As UploadService)
        _listener = New HttpListener()
        _listener.Prefixes.Add("http://127.0.0.1:7888/")
        _listener.Prefixes.Add("http://localhost:7888/")

        _mainForm = mainForm
        _scannerService = scannerService
        _uploadService = uploadService
    End Sub

    Public Function Start() As Boolean
        ' Calling Start again while running returns True without touching the listener.
        If _running Then Return True

        Try
            _listener.Start()
            _running = True
            RaiseEvent Log("Local HTTP server started on http://127.0.0.1:7888/")
            ' Exactly one accept is pending at a time; OnContext issues the next one.
            _listener.BeginGetContext(AddressOf OnContext, Nothing)
            Return True
        Catch ex As HttpListenerException
            ' A failure to bind is reported through Log and the False return rather than thrown to
            ' the caller.
            RaiseEvent Log("❌ Could not start local HTTP server on port 7888: " & ex.Message)
            Return False
        Catch ex As Exception
            RaiseEvent Log("❌ Unexpected error starting HTTP server: " & ex.Message)
            Return False
        End Try
    End Function

    Public Sub [Stop]()
        ' _running is cleared before the listener stops, so the OnContext callback that fires for
        ' the aborted accept does not start a new one.
        _running = False

        If _listener.IsListening Then
            _listener.Stop()
        End If

        RaiseEvent Log("Local HTTP server stopped.")
    End Sub

    Private Sub OnContext(ar As IAsyncResult)
        If Not _running Then Return

        Dim context As HttpListenerContext = Nothing
        Try
            ' EndGetContext throws once the listener has been stopped or closed, which leaves
            ' context as Nothing.
            context = _listener.EndGetContext(ar)
        Catch
            ' Server is shutting down or context failed; ignore
        Finally
            ' The next accept is queued before this request is handled, so new connections are
            ' taken while a long /scan is still waiting.
            If _running Then
                _listener.BeginGetContext(AddressOf OnContext, Nothing)
            End If
        End Try

        If context Is Nothing Then Return

        ' Handling runs on the thread pool because /scan can block for up to ten minutes and must
        ' not stall the accept loop.
        Task.Run(Sub() HandleRequest(context))
    End Sub

    Private Sub HandleRequest(context As HttpListenerContext)
        Try
            Dim request = context.Request
            Dim response = context.Response

            ' Only the web app's own pages may call the bridge; requests without an Origin come
            ' from local programs, not from a browser page.
            Dim origin = request.Headers("Origin")
            If origin IsNot Nothing Then
                ' AllowedOrigins is a comma-separated setting; each entry is trimmed and compared
                ' case-insensitively, so an entry written with a leading space or different letter
                ' case still matches the browser's Origin header.
                If Not My.Settings.AllowedOrigins.Split(","c).Any(Function(allowed) allowed.Trim().Equals(origin, StringComparison.OrdinalIgnoreCase)) Then
                    response.StatusCode = 403
                    response.Close()
                    Return
                End If
                response.AddHeader("Access-Control-Allow-Origin", origin)
                response.AddHeader("Vary", "Origin")
            End If
            ' These headers are sent on every response that passes the origin check, including
            ' requests that carry no Origin header.
            response.AddHeader("Access-Control-Allow-Methods", "*")
            response.AddHeader("Access-Control-Allow-Headers", "*")
            response.AddHeader("Access-Control-Allow-Private-Network", "true")

            ' CORS preflight gets 204 with no body and is never routed to a handler.
            If request.HttpMethod = "OPTIONS" Then
                response.StatusCode = 204
                response.Close()
                Return
            End If

            If request.HttpMethod = "POST" AndAlso
           request.Url.AbsolutePath.Equals("/scan", StringComparison.OrdinalIgnoreCase) Then
                HandleScanRequest(request, response)
            ElseIf request.HttpMethod = "POST" AndAlso
               request.Url.AbsolutePath.Equals("/scan-return", StringComparison.OrdinalIgnoreCase) Then
                HandleScanAndReturnRequest(request, response)

            ElseIf request.HttpMethod = "GET" AndAlso
               request.Url.AbsolutePath.Equals("/ping", StringComparison.OrdinalIgnoreCase) Then
                ' Fixed liveness reply that lets a page check whether the bridge is running.
                Dim pingJson = "{""status"":""ok""}"
                Dim buf = Encoding.UTF8.GetBytes(pingJson)
                response.ContentType = "application/json"
                response.OutputStream.Write(buf, 0, buf.Length)
                response.Close()
            Else
                response.StatusCode = 404
                response.Close()
            End If
        Catch ex As Exception
            ' Exceptions are only logged here; no status code is set by this handler.
            RaiseEvent Log("Error handling request: " & ex.Message)
        End Try
    End Sub

    Private Sub HandleScanRequest(request As HttpListenerRequest, response As HttpListenerResponse)
        Dim dto As New ScanResponseDto()
        Dim job As ScanJobInfo = Nothing

        Try
            Using reader As New StreamReader(request.InputStream, request.ContentEncoding)
                Dim body = reader.ReadToEnd()
                ' Property names bind case-insensitively, so "StudentId" and "studentId" both fill
                ' the same field. A body of "null" yields Nothing, and the following Log line then
                ' throws and is reported as a 500.
                Dim scanRequest = JsonSerializer.Deserialize(Of ScanRequestDto)(
                body,
                New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})

                RaiseEvent Log($"Scan request received for student {scanRequest.studentId}, sn={scanRequest.sn}")

                ' Job object with completion signal
                job = New ScanJobInfo() With {
                .Request = scanRequest,
                .CompletedEvent = New ManualResetEventSlim(False),
                .Success = False,
                .ErrorMessage = Nothing
            }

                ' Register current job so NotifyJobCompleted() can find it
                SyncLock _jobLock
                    ' The slot holds one job; a later /scan replaces it, so a completion
                    ' notification goes to the most recently registered job.
                    _currentJob = job
                End SyncLock

                ' Tell UI to handle this request (queue it / show it)
                If _mainForm IsNot Nothing Then
                    ' BeginInvoke posts to the UI thread without waiting, so this thread goes
                    ' straight on to block on the completion event.
                    _mainForm.BeginInvoke(Sub()
                                              _mainForm.EnqueueScanRequest(scanRequest)
                                              _mainForm.ShowForScanRequest()
                                          End Sub)
                End If

                RaiseEvent Log("Waiting for scan job to complete...")

                ' Wait up to 10 minutes for job completion
                If Not job.CompletedEvent.Wait(TimeSpan.FromMinutes(10)) Then
                    ' Timed out
                    dto.success = False
                    ' On timeout the job's Success and ErrorMessage are not read.
                    dto.message = "Scan timed out. Please try again."
                    RaiseEvent Log("Scan job timed out.")
                Else
                    dto.success = job.Success
                    ' A non-empty ErrorMessage wins even on success: Success=True with
                    ' ErrorMessage "" gives "Scanned and uploaded successfully."; Success=False
                    ' with "Paper jam" gives "Paper jam".
                    dto.message = If(String.IsNullOrEmpty(job.ErrorMessage),
                                 If(job.Success, "Scanned and uploaded successfully.", "Scan failed."),
                                 job.ErrorMessage)
                    RaiseEvent Log("Scan job completed. Success=" & job.Success.ToString())
                End If
            End Using
        Catch ex As Exception
            dto.success = False
            dto.message = "Error: " & ex.Message
            RaiseEvent Log("Error in HandleScanRequest: " & ex.Message)
        Finally
            If job IsNot Nothing AndAlso job.CompletedEvent IsNot Nothing Then
                ' The event is disposed on every path: completion, timeout or exception.
                job.CompletedEvent.Dispose()
            End If
            ' A later request may hold the slot by now; only this request's own job is cleared.
            SyncLock _jobLock
                If _currentJob Is job Then _currentJob = Nothing
            End SyncLock
        End Try

        Dim json = JsonSerializer.Serialize(dto)
        Dim buffer = Encoding.UTF8.GetBytes(json)

        response.ContentType = "application/json"
        ' Timeouts and failures still get a JSON body with the message, only with status 500.
        response.StatusCode = If(dto.success, 200, 500)
        response.OutputStream.Write(buffer, 0, buffer.Length)
        response.Close()
    End Sub

    ''' <summary>
    ''' Scans directly on the request thread with its own WiaScannerService instance and never uses
    ''' the job slot, so NotifyJobCompleted has no effect on this route.
    ''' </summary>
    Private Sub HandleScanAndReturnRequest(request As HttpListenerRequest, response As HttpListenerResponse)
        Dim dto As New ScanResponseDto()
        Try
            Using reader As New StreamReader(request.InputStream, request.ContentEncoding)
                Dim body = reader.ReadToEnd()
                Dim scanRequest = JsonSerializer.Deserialize(Of ScanRequestDto)(
                body,
                New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})

                RaiseEvent Log($"[scan-return] Photo scan request received. sn={scanRequest.sn}, studentId={scanRequest.studentId}")

                ' בקש מה-UI להציג את החלון
                If _mainForm IsNot Nothing Then
                    ' Only brings the window forward; nothing is enqueued because the scan happens
                    ' here.
                    _mainForm.BeginInvoke(Sub() _mainForm.ShowForScanRequest())
                End If

                ' קבל את שם הסורק הפעיל
                Dim scannerName = _mainForm.GetSelectedScannerName()

                ' קרא ל-ScanPhoto של שירות ה-WIA עם הגדרות הסריקה
                Dim wiaService As New WiaScannerService()
                ' The scanner is the one currently selected in the form, and the scan settings
                ' come from the request body.
                Dim result = wiaService.ScanPhoto(scannerName, scanRequest.settings)

                ' A missing or empty image becomes an exception, which the Catch turns into a 500
                ' with "Error: Photo scan returned no data."
                If result Is Nothing OrElse result.ImageBytes Is Nothing OrElse result.ImageBytes.Length = 0 Then
                    Throw New Exception("Photo scan returned no data.")
                End If

                ' ממיר את התמונה ואת ה-PDF ל-Base64
                dto.imageBase64 = Convert.ToBase64String(result.ImageBytes)
                ' When no PDF comes back, pdfBase64 stays Nothing and the response still reports
                ' success with the image.
                If result.PdfBytes IsNot Nothing AndAlso result.PdfBytes.Length > 0 Then
                    dto.pdfBase64 = Convert.ToBase64String(result.PdfBytes)
                End If
                dto.success = True
                dto.message = "Photo scan completed. Returning image and PDF as Base64."

                ' The empty-array fallback lets the log show 0 PDF bytes instead of failing when
                ' PdfBytes is Nothing.
                RaiseEvent Log($"[scan-return] Photo scan completed. Image bytes={result.ImageBytes.Length}, Pdf bytes={(If(result.PdfBytes, New Byte() {})).Length}.")
            End Using
        Catch ex As Exception
            dto.success = False
            dto.message = "Error: " & ex.Message
            RaiseEvent Log("[scan-return] Error: " & ex.Message)
        End Try

        Dim json = JsonSerializer.Serialize(dto)
        Dim buffer = Encoding.UTF8.GetBytes(json)
        response.ContentType = "application/json"
        response.StatusCode = If(dto.success, 200, 500)
        response.OutputStream.Write(buffer, 0, buffer.Length)
        response.Close()
    End Sub

    ''' <summary>
    ''' Called by MainForm when a scan-and-upload job has finished (success or failure).
    ''' This unblocks the HTTP request waiting in HandleScanRequest.
    ''' </summary>
    Public Sub NotifyJobCompleted(success As Boolean, message As String)
        ' Success and ErrorMessage are written before Set, so the thread woken in
        ' HandleScanRequest reads the final values; the lock keeps this consistent with the slot
        ' being replaced or cleared.
        SyncLock _jobLock
            If _currentJob IsNot Nothing AndAlso _currentJob.CompletedEvent IsNot Nothing Then
                _currentJob.Success = success
                _currentJob.ErrorMessage = message
                _currentJob.CompletedEvent.Set()
            End If
        End SyncLock

        ' Logged even when no job was pending and nothing was signalled.
        RaiseEvent Log("Job completion notified: " & message)
    End Sub
End Class
