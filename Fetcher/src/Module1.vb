' Downloads one file over HTTP, taking the address and target path from the values dlurl and
' dlfile under a fixed current-user registry key, and reports back through the same key. Main
' starts an asynchronous request, and RespCallback opens the response and starts a chain of
' ReadCallBack calls, each of which appends one buffer to the file. The three routines share
' module fields: NowLen and TotalLen for progress, fs for the open file, and the flags
' HasRespCallback, ConnEnd and HasError. allDone is set when a transfer ends. dlstat records the
' outcome ("1" started, "2" complete, "3" failed), dlmsg holds the last error text, and a dlstat
' of "4" written by another program stops the download.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Windows.Forms
Imports Microsoft.Win32

Module Module1
    ''' <summary>
    ''' Carries one request, its response stream and the read buffer from one callback to the next
    ''' through AsyncState; each attempt in Main gets a new instance.
    ''' </summary>
    Public Class RequestState
        ''' <summary>
        ''' An upper bound of BUFFER_SIZE gives one byte more, so each read of BUFFER_SIZE bytes fits.
        ''' </summary>
        Public BufferRead(BUFFER_SIZE) As Byte
        ''' <summary>
        ''' Set by Main before BeginGetResponse so that RespCallback can call EndGetResponse on it.
        ''' </summary>
        Public Request As HttpWebRequest = Nothing
        ''' <summary>
        ''' Set by RespCallback and used by every ReadCallBack for EndRead, the next BeginRead and
        ''' Close.
        ''' </summary>
        Public ResponseStream As Stream = Nothing
    End Class

    ''' <summary>
    ''' Bytes asked for in each BeginRead.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 1024

    Dim URL As String = ""
    Dim SavePath As String = ""

    ''' <summary>
    ''' Set by ReadCallBack when a transfer ends, stops or fails; RespCallback and Main wait on it.
    ''' </summary>
    Dim allDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Expected size of the whole file, set in RespCallback and used for the percentage and the
    ''' completeness test.
    ''' </summary>
    Dim TotalLen As Int64 = 0
    ''' <summary>
    ''' Bytes written to the file so far; it is also the start offset of the Range request used to
    ''' resume.
    ''' </summary>
    Dim NowLen As Int64 = 0
    ''' <summary>
    ''' Set when RespCallback fails, so that neither RespCallback nor Main waits on allDone for a
    ''' read chain that never started.
    ''' </summary>
    Dim HasError As Boolean = False
    ''' <summary>
    ''' Kept open across ReadCallBack calls and set back to Nothing once it is closed, so its state
    ''' shows whether the file is open.
    ''' </summary>
    Dim fs As System.IO.FileStream = Nothing

    ''' <summary>
    ''' True once a request has been sent; the later loop in Main runs only while it stays True.
    ''' </summary>
    Dim StartRun As Boolean = False
    ''' <summary>
    ''' Set by ReadCallBack after a stop or a read error; Main answers it with a new request that
    ''' resumes at NowLen.
    ''' </summary>
    Dim ConnEnd As Boolean = False
    ''' <summary>
    ''' Lets Main know that BeginGetResponse has led to a callback.
    ''' </summary>
    Dim HasRespCallback As Boolean = False

    Sub Main(ByVal args() As String)


        URL = ""
        SavePath = ""

        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            ' Marks the download as started before anything else is read.
            regKey = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
            regKey.SetValue("dlstat", "1")
        Catch ex As Exception
        End Try

        Dim regKey2 As Microsoft.Win32.RegistryKey
        regKey2 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
        ' The False argument means no exception is raised when there is no earlier dlmsg to clear.
        regKey2.DeleteValue("dlmsg", False)

        Dim StrArgs As String = ""

        Try
            Dim regKey3 As Microsoft.Win32.RegistryKey
            regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", False)
            ' A missing value or a missing key both leave URL empty, and the check below then ends
            ' the run.
            URL = regKey3.GetValue("dlurl", "")

        Catch ex As Exception
        End Try

        ' With no URL the program records why in dlmsg and ends without setting a failed dlstat.
        If URL = "" Then
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlmsg", "args No URL")
            Catch ex As Exception
            End Try
            Exit Sub
        End If


        Try
            Dim regKey3 As Microsoft.Win32.RegistryKey
            regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", False)
            SavePath = regKey3.GetValue("dlfile", "")

        Catch ex As Exception
        End Try

        If SavePath = "" Then
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlmsg", "args No SavePath")
            Catch ex As Exception
            End Try
            Exit Sub
        End If

        Try
            Dim uriAddress As New Uri(URL)
            Dim httpRequest As HttpWebRequest = HttpWebRequest.Create(uriAddress)
            Dim state As New RequestState()


            state.Request = httpRequest


            ' Returns at once; RespCallback runs later on a pool thread. StartRun is set only if
            ' the request was started without an exception.
            Dim iar As IAsyncResult = httpRequest.BeginGetResponse(New AsyncCallback(AddressOf RespCallback), state)
            StartRun = True
        Catch ex As Exception
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlmsg", "Main:" & ex.Message)
            Catch ex2 As Exception
            End Try
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlstat", "3")
            Catch ex3 As Exception
            End Try
        Finally
            ' Waits until RespCallback has started, keeping the message pump running meanwhile.
            ' HasRespCallback is set as the callback's first step; a request that was never sent
            ' (StartRun False) has no callback to wait for.
            While (HasRespCallback = False AndAlso StartRun = True)
                Thread.Sleep(10)
                Application.DoEvents()
            End While
        End Try

        ' Runs until the program exits. It polls the registry for the stop value and, whenever
        ' ConnEnd is set, sends a new request for the rest of the file.
        While StartRun = True
            Dim statKey As Microsoft.Win32.RegistryKey
            statKey = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", False)
            If statKey.GetValue("dlstat", "") = "4" Then
                Exit Sub
            End If


            If ConnEnd = True Then
                ' Cleared first, so that a single ConnEnd leads to only one new request.
                ConnEnd = False
                Try
                    Dim uriAddress As New Uri(URL)
                    Dim httpRequest As HttpWebRequest = HttpWebRequest.Create(uriAddress)
                    Dim state As New RequestState()


                    state.Request = httpRequest
                    ' Asks for the bytes from NowLen onward, so that the answer can be appended to
                    ' what is already saved. If the server answers 200 instead of 206,
                    ' RespCallback starts the file over.
                    state.Request.AddRange(CInt(NowLen))

                    Dim iar As IAsyncResult = httpRequest.BeginGetResponse(New AsyncCallback(AddressOf RespCallback), state)
                    StartRun = True
                Catch ex As Exception
                    Try
                        Dim regKey3 As Microsoft.Win32.RegistryKey
                        regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                        regKey3.SetValue("dlmsg", "Main:" & ex.Message)
                    Catch ex2 As Exception
                    End Try
                    Try
                        Dim regKey3 As Microsoft.Win32.RegistryKey
                        regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                        regKey3.SetValue("dlstat", "3")
                    Catch ex3 As Exception
                    End Try
                Finally
                    ' HasRespCallback stays True after the first callback, so on a restart this
                    ' loop ends at once.
                    While (HasRespCallback = False)
                        Thread.Sleep(10)
                        Application.DoEvents()
                    End While
                    If HasError = True Then

                    Else
                        ' Blocks this loop until the resumed transfer ends, stops or fails.
                        allDone.WaitOne()
                    End If
                End Try
            End If

        End While

    End Sub

    Private Sub RespCallback(ByVal ar As IAsyncResult)
        ' Set before anything that could throw, so that Main's wait ends even when the response
        ' fails.
        HasRespCallback = True
        Try
            Dim state As RequestState = CType(ar.AsyncState, RequestState)
            Dim httpRequest As HttpWebRequest = state.Request
            ' Throws for a failed connection and for HTTP error statuses, which leads to the catch
            ' below and a dlstat of "3".
            Dim response As HttpWebResponse = httpRequest.EndGetResponse(ar)


            ' A whole answer (the first one, or one to a Range that the server ignored) is written
            ' from the start of the file, in place of an earlier file or the bytes already saved.
            If response.StatusCode <> HttpStatusCode.PartialContent Then
                NowLen = 0
                If (fs Is Nothing) = False Then
                    ' An open file from an earlier attempt is emptied in place. Otherwise any old
                    ' file is deleted, because ReadCallBack opens it for Append.
                    fs.SetLength(0)
                ElseIf System.IO.File.Exists(SavePath) Then
                    System.IO.File.Delete(SavePath)
                End If
            End If

            ' TotalLen is the length of the whole file: the bytes already saved and the length the
            ' server reports for this response. ContentLength is -1 when none is sent.
            TotalLen = NowLen + response.ContentLength

            Dim respStream As Stream = response.GetResponseStream()
            state.ResponseStream = respStream


            ' Starts the read chain; each ReadCallBack starts the next read until the stream is
            ' exhausted.
            Dim iar As IAsyncResult = respStream.BeginRead(state.BufferRead, 0, BUFFER_SIZE, AddressOf ReadCallBack, state)
        Catch ex As Exception
            HasError = True
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlmsg", "RespCallback:" & ex.Message)
            Catch ex2 As Exception
            End Try
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlstat", "3")
            Catch ex3 As Exception
            End Try
        Finally
            If HasError = True Then

            Else
                ' Holds this callback thread until ReadCallBack signals end, stop or a failed
                ' read. allDone is never reset, so once it is set, every later WaitOne returns at
                ' once.
                allDone.WaitOne()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Handles one finished read: it writes the bytes, reports progress and starts the next read.
    ''' The chain ends on a 0-byte read, on a stop request or on an exception.
    ''' </summary>
    Private Sub ReadCallBack(ByVal asyncResult As IAsyncResult)


        Try
            Dim regKey3 As Microsoft.Win32.RegistryKey
            regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", False)
            ' The stop request is checked before EndRead, so the bytes of this read are not
            ' written when the download is stopped.
            If regKey3.GetValue("dlstat", "") = "4" Then

                Dim state As RequestState = CType(asyncResult.AsyncState, RequestState)
                Dim respStream As Stream = state.ResponseStream
                respStream.Close()
                Try
                    If (fs Is Nothing) = False Then
                        fs.Flush()
                        fs.Close()
                        fs = Nothing
                    End If
                Catch ex4 As Exception
                End Try
                ' Setting allDone lets the waiting callback finish; Main sees dlstat "4" at the
                ' top of its loop and exits.
                ConnEnd = True
                allDone.Set()

                Exit Sub
            End If
        Catch ex As Exception
        End Try


        Try

            Dim state As RequestState = CType(asyncResult.AsyncState, RequestState)
            Dim respStream As Stream = state.ResponseStream
            ' Returns the number of bytes that arrived in BufferRead, or 0 at the end of the
            ' stream.
            Dim read As Integer = respStream.EndRead(asyncResult)
            If read > 0 Then



                ' The write below must finish before the next BeginRead refills BufferRead.

                Thread.Sleep(10)
                Application.DoEvents()

                Try
                    Try
                        If (fs Is Nothing) = True Then

                            ' Append creates the file if it is missing and writes after any bytes
                            ' already there, which is how a resumed Range response continues the
                            ' file. FileShare.None keeps other writers out while the file is open.
                            fs = System.IO.File.Open(SavePath, FileMode.Append, FileAccess.Write, FileShare.None)
                        End If
                    Catch ex3 As Exception

                    End Try
                    Try
                        fs.Write(state.BufferRead, 0, read)
                    Catch ex2 As Exception
                        ' A failed write is not counted, so the download ends short of TotalLen
                        ' and is reported as failed; it carries on to the next buffer.
                        GoTo NextStep

                    End Try
                Catch ex As Exception

                End Try
                ' Only bytes that were actually written are counted.
                NowLen += read
NextStep:
                Dim Percent As Integer = Nothing
                Try
                    ' NowLen / TotalLen is a Double division. For example, 512 of 2048 gives 0.25
                    ' * 100 = 25. When TotalLen is 0, the NaN result cannot be converted to
                    ' Integer, and the catch sets the percentage to 0.
                    Percent = (NowLen / TotalLen) * 100
                Catch ex As Exception
                    Percent = 0
                End Try
                Try
                    Dim regKey3 As Microsoft.Win32.RegistryKey
                    regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                    ' Stored as text such as "25 %".
                    regKey3.SetValue("dlprogress", Percent & " %")
                Catch ex2 As Exception
                End Try

                ' Reuses the same buffer and state; the write above has already finished with
                ' BufferRead.
                Dim iar As IAsyncResult = respStream.BeginRead(state.BufferRead, 0, BUFFER_SIZE, AddressOf ReadCallBack, state)
                Thread.Sleep(10)
                Application.DoEvents()
            Else
                ' A read of 0 bytes marks the end of the stream. The file is closed first, so that
                ' it can be deleted. The download counts as complete only if at least TotalLen
                ' bytes arrived; otherwise the partial file is deleted.
                Try
                    If (fs Is Nothing) = False Then
                        fs.Flush()
                        fs.Close()
                        fs = Nothing
                    End If
                Catch ex4 As Exception
                End Try
                ' For example, with TotalLen 2048, a NowLen of 2048 writes "2", while a NowLen of
                ' 1500 writes "3" and deletes the file.
                If NowLen >= TotalLen Then
                    Try
                        Dim regKey3 As Microsoft.Win32.RegistryKey
                        regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                        regKey3.SetValue("dlstat", "2")
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        Dim regKey3 As Microsoft.Win32.RegistryKey
                        regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                        regKey3.SetValue("dlstat", "3")
                    Catch ex As Exception
                    End Try
                    If System.IO.File.Exists(SavePath) Then
                        System.IO.File.Delete(SavePath)
                    End If
                End If
                ' Setting allDone lets RespCallback return and lets Main's wait end.
                respStream.Close()
                allDone.Set()
            End If

        Catch ex2 As Exception
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlmsg", "ReadCallBack:" & ex2.Message)
            Catch ex As Exception
            End Try
            Try
                Dim regKey3 As Microsoft.Win32.RegistryKey
                regKey3 = Registry.CurrentUser.OpenSubKey("software\briveria\Eee Arena", True)
                regKey3.SetValue("dlstat", "3")
            Catch ex As Exception
            End Try
            ' The broken response is closed, and the threads that wait for this transfer are let go.
            Try
                CType(asyncResult.AsyncState, RequestState).ResponseStream.Close()
            Catch ex As Exception
            End Try
            ' Asks Main to send a new request that resumes from NowLen, so a broken read leads to
            ' a resumed download, not a fresh one.
            ConnEnd = True
            allDone.Set()
        Finally
        End Try
    End Sub

End Module
