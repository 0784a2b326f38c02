<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the stand-in update server on a free port, serving a temporary folder that the tests fill.
Public Class Server
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Url As String
    Private ReadOnly process As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateServer.exe"), """" & Folder & """ " & port)
        start.UseShellExecute = False
        process = Diagnostics.Process.Start(start)
        WaitFor(Function()
                    Try
                        Using client As New WebClient()
                            client.DownloadString(Url & "/")
                        End Using
                    Catch ex As WebException When ex.Response IsNot Nothing
                        Return True
                    Catch ex As WebException
                    End Try
                    Return False
                End Function)
    End Sub

    ' Writes random bytes into the file at relative under the folder and returns them.
    Public Function Serve(ByVal relative As String, ByVal length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Call New Random().NextBytes(data)
        Write(relative, data)
        Return data
    End Function

    Public Sub Write(ByVal relative As String, ByVal data As Byte())
        Dim file As String = Path.Combine(Folder, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllBytes(file, data)
    End Sub

    Public Shared Function Key(ByVal name As String) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("software\briveria\" & name)
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > limit Then
                Throw New TimeoutException()
            End If
            Thread.Sleep(20)
        Loop
    End Sub

    ' Runs entry on a thread of its own, as the suite runs a program; one that never ends fails its
    ' test without holding up the run.
    Public Shared Function Start(ByVal entry As ThreadStart) As Thread
        Dim runner As New Thread(entry)
        runner.IsBackground = True
        runner.SetApartmentState(ApartmentState.STA)
        runner.Start()
        Return runner
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        Directory.Delete(Folder, True)
    End Sub

End Class
