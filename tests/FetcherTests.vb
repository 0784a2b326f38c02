' Fetcher.Module2 (key BRIVERIA VIBE) and Fetcher.Module1 (key Eee Arena), each run in this process
' as the suite would start it, against the stand-in server.
Public Class FetcherTests
    Implements IClassFixture(Of Server)

    Private ReadOnly server As Server
    Private ReadOnly vibe As RegistryKey = Server.Key("BRIVERIA VIBE")

    Public Sub New(ByVal server As Server)
        Me.server = server
    End Sub

    ' Hands Module2 dlurl and dlfile, as the suite does, and returns the file it is to write.
    Private Function Hand(ByVal url As String) As String
        Dim file As String = server.Folder & "\saved\" & Path.GetRandomFileName()
        vibe.SetValue("dlurl", url)
        vibe.SetValue("dlfile", file)
        vibe.SetValue("dlstat", "")
        Return file
    End Function

    <Fact>
    Public Sub Module2DownloadsTheFileWholeAndReportsIt()
        Dim data As Byte() = server.Serve("files/a.bin", 1000)
        Dim file As String = Hand(server.Url & "/files/a.bin")

        Fetcher.Module2.Main(New String() {})

        Assert.Equal(data, IO.File.ReadAllBytes(file))
        Assert.Equal("2", vibe.GetValue("dlstat"))
        Assert.Equal("100 %", vibe.GetValue("dlprogress"))
        Assert.Equal("1000", vibe.GetValue("dlTotalLen").ToString())
    End Sub

    <Fact>
    Public Sub Module2EndsWithoutUrlOrFile()
        vibe.SetValue("dlurl", "")
        vibe.SetValue("dlmsg", "")
        Fetcher.Module2.Main(New String() {})
        Assert.Equal("args No URL", vibe.GetValue("dlmsg"))

        Hand(server.Url & "/files/a.bin")
        vibe.SetValue("dlfile", "")
        Fetcher.Module2.Main(New String() {})
        Assert.Equal("args No SavePath", vibe.GetValue("dlmsg"))
    End Sub

    <Fact>
    Public Sub Module2EndsOnA404WithAnError()
        Hand(server.Url & "/files/missing.bin")

        Fetcher.Module2.Main(New String() {})

        Assert.Equal("3", vibe.GetValue("dlstat"))
        Assert.Contains("404", vibe.GetValue("dlmsg").ToString())
    End Sub

    <Fact>
    Public Sub Module2StopsOnRequestAndDeletesThePartialFile()
        server.Serve("files/large.bin", 20000000)
        Dim file As String = Hand(server.Url & "/files/large.bin")

        Dim runner As Thread = Server.Start(Sub() Fetcher.Module2.Main(New String() {}))
        Server.WaitFor(Function() vibe.GetValue("dlstat").Equals("1"))
        ' Module2 writes dlstat 1 after each chunk, so the request is repeated until it is seen.
        Do
            vibe.SetValue("dlstat", "4")
        Loop Until runner.Join(20)

        Assert.False(IO.File.Exists(file))
    End Sub

    ' Module1 keeps its state in module fields, so this is its one run in this process.
    <Fact>
    Public Sub Module1DownloadsTheFileAndRunsUntilAStop()
        Dim arena As RegistryKey = Server.Key("Eee Arena")
        Dim data As Byte() = server.Serve("files/b.bin", 20000)
        Dim file As String = Path.Combine(server.Folder, "b.saved")
        arena.SetValue("dlurl", server.Url & "/files/b.bin")
        arena.SetValue("dlfile", file)
        arena.SetValue("dlstat", "")

        Dim runner As Thread = Server.Start(Sub() Fetcher.Module1.Main(New String() {}))
        Server.WaitFor(Function() arena.GetValue("dlstat").Equals("2"))
        Assert.Equal(data, IO.File.ReadAllBytes(file))
        Assert.True(runner.IsAlive)

        arena.SetValue("dlstat", "4")
        Assert.True(runner.Join(10000))
    End Sub

    <Fact>
    Public Sub Module2ResumesFromTheBytesOnDiskAfterTheConnectionBreaks()
        Dim data(99999) As Byte
        Call New Random().NextBytes(data)
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim file As String = Hand("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/resumed.bin")
        Dim ranges As New List(Of String)
        Dim onDisk As Long
        ' The first answer breaks off in the middle of its chunk (Mono takes a Content-Length
        ' answer cut short for a whole one); the second sends the rest from the Range asked for.
        Server.Start(
            Sub()
                For attempt As Integer = 1 To 2
                    Using client As Sockets.TcpClient = listener.AcceptTcpClient()
                        Dim request As String = ""
                        Do Until request.EndsWith(vbCrLf & vbCrLf)
                            request &= ChrW(client.GetStream().ReadByte())
                        Loop
                        Dim range As Match = Regex.Match(request, "Range: bytes=(\d+)-")
                        ranges.Add(range.Value)
                        Dim from As Integer = If(range.Success, CInt(range.Groups(1).Value), 0)
                        Dim head As String
                        Dim length As Integer
                        If attempt = 1 Then
                            head = "HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & Hex(data.Length) & vbCrLf
                            length = data.Length \ 2
                        Else
                            onDisk = New FileInfo(file).Length
                            head = "HTTP/1.1 206 Partial Content" & vbCrLf & "Content-Length: " & (data.Length - from) & vbCrLf & vbCrLf
                            length = data.Length - from
                        End If
                        client.GetStream().Write(Text.Encoding.ASCII.GetBytes(head), 0, head.Length)
                        client.GetStream().Write(data, from, length)
                    End Using
                Next
            End Sub)

        Fetcher.Module2.Main(New String() {})

        listener.Stop()
        Assert.Equal(data, IO.File.ReadAllBytes(file))
        Assert.Equal("2", vibe.GetValue("dlstat"))
        Assert.Equal(New String() {"", "Range: bytes=" & onDisk & "-"}, ranges)
        Assert.NotEqual(0, onDisk)
    End Sub

End Class
