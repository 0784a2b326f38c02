' Fetcher.Module2 (key BRIVERIA VIBE) and Fetcher.Module1 (key Eee Arena), each run in this process
' as the suite would start it, against the stand-in server.
Public Class FetcherTests
    Implements IClassFixture(Of Server)

    Private ReadOnly server As Server
    Private ReadOnly vibe As RegistryKey = Server.Key("BRIVERIA VIBE")
    Private Shared ReadOnly arena As RegistryKey = Server.Key("Eee Arena")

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
    Public Sub Module2EndsOnA404OrAFileItCannotOpenWithAnError()
        Hand(server.Url & "/files/missing.bin")

        Fetcher.Module2.Main(New String() {})

        Assert.Equal("3", vibe.GetValue("dlstat"))
        Assert.Contains("404", vibe.GetValue("dlmsg").ToString())

        server.Serve("files/a.bin", 1000)
        Directory.CreateDirectory(Hand(server.Url & "/files/a.bin"))
        Assert.True(Server.Start(Sub() Fetcher.Module2.Main(New String() {})).Join(10000))
        Assert.Equal("3", vibe.GetValue("dlstat"))
        Assert.StartsWith("Error:", vibe.GetValue("dlmsg").ToString())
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

    ' Module1 keeps its state in module fields, set as its process starts: this sets them afresh,
    ' hands it dlurl and dlfile, as the suite does, and runs its Main.
    Private Shared Function StartModule1(ByVal url As String, ByVal file As String) As Thread
        GetType(Fetcher.Module1).TypeInitializer.Invoke(Nothing, Nothing)
        arena.SetValue("dlurl", url)
        arena.SetValue("dlfile", file)
        arena.SetValue("dlstat", "")
        Return Server.Start(Sub() Fetcher.Module1.Main(New String() {}))
    End Function

    ' Waits until Module1 has ended its download with dlstat, then asks it to stop.
    Private Shared Sub StopModule1(ByVal runner As Thread, ByVal dlstat As String)
        Server.WaitFor(Function() arena.GetValue("dlstat").Equals(dlstat))
        Assert.True(runner.IsAlive)
        arena.SetValue("dlstat", "4")
        Assert.True(runner.Join(10000))
    End Sub

    <Fact>
    Public Sub Module1DownloadsTheFileAndRunsUntilAStop()
        Dim data As Byte() = server.Serve("files/b.bin", 20000)
        Dim file As String = Path.Combine(server.Folder, "b.saved")
        IO.File.WriteAllText(file, "an earlier download")

        StopModule1(StartModule1(server.Url & "/files/b.bin", file), "2")
        Assert.Equal(data, IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub Module1ReportsABadAddressAFileItCannotWriteAndAShortAnswer()
        Assert.True(StartModule1("no address", "b.saved").Join(10000))
        Assert.Equal("3", arena.GetValue("dlstat"))
        Assert.StartsWith("Main:", arena.GetValue("dlmsg").ToString())

        server.Serve("files/b.bin", 20000)
        StopModule1(StartModule1(server.Url & "/files/b.bin", Path.Combine(server.Folder, "missing", "b.saved")), "3")

        Dim file As String = Path.Combine(server.Folder, "short.saved")
        StopModule1(StartModule1(BreakOnce(New Byte(99999) {}, False, True, New List(Of String)), file), "3")
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub Module1ResendsFromTheBytesReceivedAfterAFailedRead()
        For Each ranged As Boolean In {True, False}
            Dim data(99999) As Byte
            Call New Random().NextBytes(data)
            Dim file As String = Path.Combine(server.Folder, "resent.saved")

            StopModule1(StartModule1(BreakOnce(data, True, ranged, New List(Of String)), file), "2")
            Assert.Equal(data, IO.File.ReadAllBytes(file))
            Assert.Equal("100 %", arena.GetValue("dlprogress"))
        Next
    End Sub

    ' Serves data on a port of its own. The first answer breaks off halfway: a chunked one (Mono
    ' reports the break) is followed by a second, with the rest from the Range asked for, or all of
    ' data again where ranged is False; one that announced its Content-Length (Mono takes it for a
    ' whole one) is the only one. The Range header of each request goes into asked.
    Private Shared Function BreakOnce(ByVal data As Byte(), ByVal chunked As Boolean, ByVal ranged As Boolean, ByVal asked As List(Of String)) As String
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim url As String = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/broken.bin"
        Server.Start(
            Sub()
                For attempt As Integer = 1 To If(chunked, 2, 1)
                    Using client As Sockets.TcpClient = listener.AcceptTcpClient()
                        Dim request As String = ""
                        Do Until request.EndsWith(vbCrLf & vbCrLf)
                            request &= ChrW(client.GetStream().ReadByte())
                        Loop
                        Dim range As Match = Regex.Match(request, "Range: bytes=(\d+)-")
                        asked.Add(range.Value)
                        Dim from As Integer = If(range.Success AndAlso ranged, CInt(range.Groups(1).Value), 0)
                        Dim head As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & data.Length & vbCrLf & vbCrLf
                        Dim length As Integer = data.Length \ 2
                        If attempt = 2 Then
                            head = If(from > 0, "HTTP/1.1 206 Partial Content", "HTTP/1.1 200 OK") & vbCrLf & "Content-Length: " & (data.Length - from) & vbCrLf & vbCrLf
                            length = data.Length - from
                        ElseIf chunked Then
                            head = "HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & Hex(data.Length) & vbCrLf
                        End If
                        client.GetStream().Write(Text.Encoding.ASCII.GetBytes(head), 0, head.Length)
                        client.GetStream().Write(data, from, length)
                    End Using
                Next
                listener.Stop()
            End Sub)
        Return url
    End Function

    ' The resent request asks for the bytes from those on disk: a Range from any other byte would
    ' leave a file that differs from data, and so would a whole answer (ranged False) written after
    ' them.
    <Fact>
    Public Sub Module2ResumesFromTheBytesOnDiskAfterTheConnectionBreaks()
        For Each ranged As Boolean In {True, False}
            Dim data(99999) As Byte
            Call New Random().NextBytes(data)
            Dim asked As New List(Of String)
            Dim file As String = Hand(BreakOnce(data, True, ranged, asked))

            Fetcher.Module2.Main(New String() {})

            Assert.Equal(data, IO.File.ReadAllBytes(file))
            Assert.Equal("2", vibe.GetValue("dlstat"))
            Assert.Equal("", asked(0))
            Assert.Matches("^Range: bytes=[1-9]\d*-$", asked(1))
        Next
    End Sub

End Class
