Namespace Obsaza.Utility

    Public Class SimpleHttp

        ' HTTP status codes; a download answers with the one the server sent.
        Public Enum STATUS
            OK = 200
        End Enum

        ' The body of a GET, or "" when the request fails.
        Public Shared Function SimplyGet(ByVal url As String) As String
            Try
                Using client As New WebClient()
                    client.Encoding = Text.Encoding.UTF8
                    Return client.DownloadString(url)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ' Saves the body of url into file and returns the status of the answer. With progress, it
        ' reports this download, number index of count, as its share of all of them in dlprogress.
        Public Shared Function SimplyDownload1(ByVal url As String, ByVal file As String, ByVal count As Integer, ByVal index As Integer, ByVal progress As Boolean) As STATUS
            Dim response As HttpWebResponse
            Try
                response = WebRequest.Create(url).GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                Return CType(ex.Response, HttpWebResponse).StatusCode
            End Try
            Using response
                Using body As Stream = response.GetResponseStream(), fs As New FileStream(file, FileMode.Create)
                    Dim buffer(8191) As Byte
                    Dim done As Long = 0
                    Dim read As Integer = body.Read(buffer, 0, buffer.Length)
                    Do While read > 0
                        fs.Write(buffer, 0, read)
                        done += read
                        If progress AndAlso response.ContentLength > 0 Then
                            Dim percent As Integer = (index - 1 + done / response.ContentLength) / count * 100
                            Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", percent & " %")
                        End If
                        read = body.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
                Return response.StatusCode
            End Using
        End Function

    End Class

End Namespace
