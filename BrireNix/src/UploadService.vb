Imports System
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class UploadService
    Private ReadOnly _apiBaseUrl As String
    Private ReadOnly _uploadEndpoint As String

    Public Sub New(apiBaseUrl As String, uploadEndpoint As String)
        _apiBaseUrl = apiBaseUrl.TrimEnd("/"c)
        _uploadEndpoint = uploadEndpoint
    End Sub

    Public Function UploadStudentDocument(request As ScanRequestDto, pdfBytes As Byte()) As Integer?
        ' Use apiBaseUrl and uploadEndpoint from the client payload; both are required.
        Dim baseUrl As String = If(Not String.IsNullOrWhiteSpace(request.apiBaseUrl), request.apiBaseUrl.TrimEnd("/"c), String.Empty)
        Dim endpoint As String = If(Not String.IsNullOrWhiteSpace(request.uploadEndpoint), request.uploadEndpoint, String.Empty)

        If String.IsNullOrEmpty(baseUrl) OrElse String.IsNullOrEmpty(endpoint) Then
            Throw New Exception("Missing apiBaseUrl or uploadEndpoint from client.")
        End If

        Using client As New HttpClient()
            client.BaseAddress = New Uri(baseUrl)

            If Not String.IsNullOrEmpty(request.authToken) Then
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", request.authToken)
            End If

            If Not String.IsNullOrWhiteSpace(request.sn) Then
                client.DefaultRequestHeaders.Add("X-SN", request.sn)
            End If

            ' If the server has not provided any metadataJson, fall back to
            ' the original multipart/form-data shape using the flattened
            ' fields on ScanRequestDto.
            If String.IsNullOrEmpty(request.metadataJson) Then
                Using content As New MultipartFormDataContent()
                    content.Add(New StringContent(If(request.documentType, String.Empty)), "documentType")
                    content.Add(New StringContent(If(request.description, String.Empty)), "description")
                    content.Add(New StringContent(If(request.sn, String.Empty)), "sn")
                    content.Add(New StringContent(request.studentId.ToString()), "studentId")
                    content.Add(New StringContent(request.mergeFiles.ToString().ToLowerInvariant()), "mergeFiles")

                    Dim fileContent As New ByteArrayContent(pdfBytes)
                    fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse("application/pdf")
                    content.Add(fileContent, "files", $"scan_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")

                    Dim response = client.PostAsync(endpoint, content).Result
                    response.EnsureSuccessStatusCode()
                    ' Backend upload currently does not return a document id
                    Return Nothing
                End Using
            End If

            ' Newer path: server-provided metadataJson. We forward metadataJson
            ' as the metadata part and the scanned bytes as the file part.
            Using content As New MultipartFormDataContent()
                content.Add(New StringContent(request.metadataJson), "metadata")

                Dim fileContent As New ByteArrayContent(pdfBytes)
                fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse("application/pdf")
                content.Add(fileContent, "file", $"scan_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")

                Dim response = client.PostAsync(endpoint, content).Result
                response.EnsureSuccessStatusCode()
                ' Backend upload currently does not return a document id
                Return Nothing
            End Using
        End Using
    End Function
End Class
