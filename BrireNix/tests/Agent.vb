Imports System.Drawing.Imaging

''' <summary>
''' Runs the agent's own form in the test's thread: scanners are stand-in folders in
''' SCANNER_STUB_DIR, and the test pumps the form's messages while it waits.
''' </summary>
Friend Module Agent
    Friend ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(2)}

    ''' <summary>Makes a scanner folder per "name=sheets" entry and points SCANNER_STUB_DIR at them.</summary>
    Friend Function Scanners(ParamArray specs As String()) As String
        Dim root = Path.Combine(Path.GetTempPath(), "scanners-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        For Each spec In specs
            Dim parts = spec.Split("="c)
            Dim folder = Directory.CreateDirectory(Path.Combine(root, parts(0))).FullName
            For i = 1 To CInt(parts(1))
                Using sheet As New Bitmap(40, 60)
                    Using g = Graphics.FromImage(sheet)
                        g.Clear(Color.FromArgb(200, 30 + i, 40))
                        g.FillRectangle(Brushes.Black, 0, 0, 12, 12)
                    End Using
                    sheet.Save(Path.Combine(folder, $"sheet{i:000}.png"), ImageFormat.Png)
                End Using
            Next
        Next
        Environment.SetEnvironmentVariable("SCANNER_STUB_DIR", root)
        Return root
    End Function

    Friend Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not done()
            If DateTime.Now > until Then Throw New TimeoutException("The agent did not get there in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Friend Function OpenAgent() As MainForm
        Dim form As New MainForm()
        form.Show()
        Return form
    End Function

    Friend Sub CloseAgent(form As MainForm)
        form.AllowClose = True
        form.Close()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Hands every open form to the handler, every 30 ms while the returned timer runs, so that a
    ''' test can answer the dialogs that the agent shows.
    ''' </summary>
    Friend Function OnOpenForms(handle As Action(Of Form)) As Timer
        Dim watching As New Timer() With {.Interval = 30}
        AddHandler watching.Tick, Sub() Application.OpenForms.Cast(Of Form)().ToList().ForEach(handle)
        watching.Start()
        Return watching
    End Function

    ''' <summary>
    ''' Answers every message box that the agent shows with the given button, and collects their
    ''' texts, while the returned timer runs.
    ''' </summary>
    Friend Function AnswerMessageBoxes(answer As DialogResult, texts As List(Of String)) As Timer
        Return OnOpenForms(Sub(box)
                               If box.GetType().Name <> "MessageBoxForm" Then Return
                               texts.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                               box.DialogResult = answer
                           End Sub)
    End Function

    Friend Function Post(path As String, json As String) As Task(Of HttpResponseMessage)
        Return Http.PostAsync("http://127.0.0.1:7888" & path, New StringContent(json))
    End Function

    Friend Function Body(reply As Task(Of HttpResponseMessage)) As String
        Return reply.Result.Content.ReadAsStringAsync().Result
    End Function

    Friend Function PdfPages(pdf As Byte()) As Integer
        Using stream As New MemoryStream(pdf)
            Return PdfSharp.Pdf.IO.PdfReader.Open(stream, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount
        End Using
    End Function
End Module
