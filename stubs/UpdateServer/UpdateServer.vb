' Stand-in for the update and download server that Updater and the fetchers ask, which can't be had
' here: it serves a folder over HTTP on 127.0.0.1. Usage: UpdateServer.exe <folder> <port>
'   /a/b.bin           the file a/b.bin under the folder (a "Range: bytes=N-" header gives 206 and
'                      the bytes from N on)
'   /a/?v=..           the index.xml of the folder a (the versions answer)
'   /a/?locale=xx      the xx.xml of the folder a (a language file)
'   a missing file     404
Module UpdateServer

    Sub Main(ByVal args As String())
        Dim folder As String = Path.GetFullPath(args(0))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Serving " & folder & " on http://127.0.0.1:" & args(1) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context, folder)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext, ByVal folder As String)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Dim file As String = folder & Uri.UnescapeDataString(request.Url.AbsolutePath)
        Dim locale As String = request.QueryString("locale")
        If locale IsNot Nothing Then
            file = Path.Combine(file, locale & ".xml")
        ElseIf file.EndsWith("/") Then
            file &= "index.xml"
        End If
        Dim range As String = request.Headers("Range")
        Console.WriteLine(request.HttpMethod & " " & request.RawUrl & " " & range)
        If Not IO.File.Exists(file) Then
            response.StatusCode = 404
            response.ContentLength64 = 0
            Return
        End If
        Dim data As Byte() = IO.File.ReadAllBytes(file)
        Dim start As Integer = 0
        If range IsNot Nothing AndAlso range.StartsWith("bytes=") Then
            start = CInt(range.Substring(6).TrimEnd("-"c))
            response.StatusCode = 206
            response.AddHeader("Content-Range", "bytes " & start & "-" & (data.Length - 1) & "/" & data.Length)
        End If
        response.ContentLength64 = data.Length - start
        response.OutputStream.Write(data, start, data.Length - start)
    End Sub

End Module
