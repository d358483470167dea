' Stand-in for the online translation service (the host the add-in names): answers
' GET /translate?i=<text> with XML whose last CDATA section holds the translation, made word by word
' (words split by spaces) from the Chinese-English list words.txt beside it, either way; an unknown
' word stays as it is. Start: mono Translator.exe PORT, then point http_proxy at http://127.0.0.1:PORT.
Public Module TranslationService
    Sub Main(args() As String)
        Start(CInt(args(0)))
        Console.WriteLine("Translation service stand-in on port " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Listens at the port on every address, so proxy-form requests are taken, and answers in the background.</summary>
    Public Function Start(port As Integer) As Net.HttpListener
        Dim words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "words.txt"))
            Dim pair = line.Split({" "c}, 2)
            words(pair(0)) = pair(1)
            words(pair(1)) = pair(0)
        Next
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim serving As New Threading.Thread(Sub() Serve(listener, words)) With {.IsBackground = True}
        serving.Start()
        Return listener
    End Function

    Private Sub Serve(listener As Net.HttpListener, words As Dictionary(Of String, String))
        Do
            Dim context As Net.HttpListenerContext
            Try
                context = listener.GetContext()
            Catch When Not listener.IsListening
                Return
            End Try
            Dim answer = ""
            If context.Request.Url.AbsolutePath = "/translate" Then
                Dim text = If(context.Request.QueryString("i"), "")
                Dim translation = String.Join(" ", text.Split(" "c).Select(Function(word) If(words.ContainsKey(word), words(word), word)))
                answer = "<?xml version=""1.0"" encoding=""UTF-8""?><response><input><![CDATA[" & text &
                         "]]></input><translation><![CDATA[" & translation & "]]></translation></response>"
                context.Response.ContentType = "text/xml; charset=utf-8"
            Else
                context.Response.StatusCode = 404
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
