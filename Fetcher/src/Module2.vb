' Downloads one file over HTTP to a path, both read from a per-user registry key, and reports on
' the run through values under that key: dlmsg holds error text, dlstat a state code, dlprogress a
' percentage and dlTotalLen the full size. Another process can set dlstat to "4" to cancel, and
' the partial file is then deleted. After a failure the transfer restarts with a Range request
' from the bytes already on disk. The total saved from the first full response is reused on later
' attempts, so progress stays measured against the whole file.
Imports System.Net
Imports System.IO
Imports Microsoft.Win32
Module Module2

    ''' <summary>
    ''' Set once per attempt from the response or the registry, and used as the divisor for the
    ''' progress percentage.
    ''' </summary>
    Private TotalLen As Long = 0
    Private NowLen As Long = 0

    Sub Main(ByVal args As String())
        Dim dlurl As String = ""
        Dim dlfile As String = ""
        Try
            ' Creates the key path so later opens find it. If it still can't be opened, the reads
            ' below throw, and the empty values end the run.
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", True).CreateSubKey("briveria")
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria", True).CreateSubKey("BRIVERIA VIBE")
        Catch ex As Exception

        End Try


        Try
            dlurl = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlurl", "")
        Catch ex As Exception

        End Try
        ' A missing or empty dlurl ends the run, with the reason left in dlmsg.
        If dlurl = "" Then
            Try
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "args No URL")
            Catch ex As Exception

            End Try
            Exit Sub
        End If

        Try
            dlfile = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlfile", "")
        Catch ex As Exception

        End Try
        If dlfile = "" Then
            Try
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "args No SavePath")
            Catch ex As Exception

            End Try
            Exit Sub
        End If


        ' The folder part is everything before the last backslash, so "C:\data\x.bin" gives
        ' "C:\data", while "C:\x.bin" gives "C:". A bare drive ends with a colon, so no directory
        ' is created for it.
        Dim fpath As String = dlfile.Substring(0, dlfile.LastIndexOf("\"))
        If fpath.EndsWith(":") Then
        Else
            If Directory.Exists(fpath) = False Then
                Directory.CreateDirectory(fpath)
            End If
        End If

        Try
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "")
        Catch ex As Exception

        End Try
        ' A file left from an earlier run is removed, so resuming only builds on bytes written by
        ' this run's own attempts.
        If System.IO.File.Exists(dlfile) Then
            System.IO.File.Delete(dlfile)
        End If

        Try
            ' Clears any leftover state, including a "4", so an old cancel doesn't stop this run
            ' at once.
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "")
        Catch ex As Exception

        End Try
' Every error of the transfer except one whose message contains "404" jumps back here and resumes
' from the bytes already on disk. The cancel check runs before each attempt.
req:

        Try
            If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlstat", "") = "4" Then
                If System.IO.File.Exists(dlfile) Then
                    System.IO.File.Delete(dlfile)
                End If
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        ' count is set again on each attempt from the file length below.
        Dim count As Long = 0
        Dim htmlStream As Stream
        Dim myWebRequet As HttpWebRequest
        Dim myWebResponse As WebResponse = Nothing
        Dim lenSum As Long = 0
        Dim lenCurrent As Long = 0


        Dim fs As System.IO.FileStream = Nothing

        Try
            If System.IO.File.Exists(dlfile) Then
                fs = System.IO.File.OpenWrite(dlfile)
                count = fs.Length
                ' OpenWrite starts at offset 0, so seeking by the length moves to the end; with
                ' 1,000 bytes on disk, new data is written from offset 1000.
                fs.Seek(count, SeekOrigin.Current)
            Else
                fs = New System.IO.FileStream(dlfile, System.IO.FileMode.Create)
                count = 0

            End If
        Catch ex As Exception
            ' A file that can't be opened ends the download with its error, as a 404 does.
            Try
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "Error:" & ex.Message)
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "3")
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try
        Dim st As Boolean = True
        Try

            myWebRequet = WebRequest.Create(dlurl)
            If count > 0 Then
                ' Asks the server for the bytes from count to the end of the file.
                myWebRequet.AddRange(CInt(count))
            End If

            myWebResponse = myWebRequet.GetResponse()
            ' A server that ignores the Range sends the whole file, which then replaces the partial
            ' data.
            If count > 0 AndAlso CType(myWebResponse, HttpWebResponse).StatusCode <> HttpStatusCode.PartialContent Then
                fs.SetLength(0)
                count = 0
            End If

            Try
                ' A resumed response's ContentLength covers only the remaining bytes, so the total
                ' is read back from the registry. This response's length is used only if no total
                ' was stored.
                If count = 0 Then
                    TotalLen = myWebResponse.ContentLength
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlTotalLen", TotalLen)
                Else
                    TotalLen = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlTotalLen", myWebResponse.ContentLength)
                End If
            Catch ex As Exception

            End Try


            htmlStream = myWebResponse.GetResponseStream()
            ' In VB the bound 512 gives 513 elements, but each read fills at most 512.
            Dim myDataBuffer As Byte() = New Byte(512) {}
            lenCurrent = htmlStream.Read(myDataBuffer, 0, 512)
            Dim pert As Integer = 0
            Do While lenCurrent > 0
                fs.Write(myDataBuffer, 0, lenCurrent)
                count += lenCurrent
                lenCurrent = htmlStream.Read(myDataBuffer, 0, 512)


                ' On a cancel the loop ends, the file is closed, and the check after the Try
                ' deletes it.
                If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlstat", "") = "4" Then
                    Exit Do
                End If

                Try
                    ' Written for every chunk, which also clears the "3" and error text left by a
                    ' failed attempt once data flows again.
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "1")
                    st = True
                Catch ex As Exception

                End Try

                Try
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "")
                Catch ex As Exception

                End Try

                Try
                    ' The division is floating point and rounds on assignment: 250,000 of
                    ' 1,000,000 gives 25. A TotalLen of 0 makes the conversion fail, and 0 is
                    ' shown instead.
                    pert = (count / TotalLen) * 100
                Catch ex As Exception
                    pert = 0
                End Try
                Try
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", pert & " %")
                Catch ex As Exception

                End Try

            Loop

            fs.Close()
            htmlStream.Close()
        Catch ex As Exception
            Try
                ' The file is closed first so the next attempt can reopen it; myWebResponse is
                ' Nothing if GetResponse failed, and that throw is caught here.
                fs.Close()
                myWebResponse.Close()
            Catch ex2 As Exception
            End Try
            Try
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlmsg", "Error:" & ex.Message)
            Catch ex3 As Exception

            End Try
            Try
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "3")
                st = False
            Catch ex4 As Exception

            End Try
            ' A 404 stops the retries and falls through with st False, so dlstat stays "3". Any
            ' other error starts another attempt, and the attempts go on until one succeeds, is
            ' cancelled or gets a 404.
            If ex.Message.IndexOf("404") >= 0 Then

            Else
                GoTo req
            End If

        End Try

        Try
            ' A cancel during the last attempt deletes the file. Otherwise "2" is written only
            ' when the last attempt did not fail.
            If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", False).GetValue("dlstat", "") = "4" Then
                If System.IO.File.Exists(dlfile) Then
                    System.IO.File.Delete(dlfile)
                End If
                Exit Sub
            Else
                If st = True Then
                    Try
                        Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "2")
                    Catch ex As Exception

                    End Try

                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

End Module
