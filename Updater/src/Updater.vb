Imports Microsoft.Win32

Public Class Updater
    Private tempfolder As String = ""
    Private Sub Updater_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim name As String = Process.GetCurrentProcess().ProcessName
        Dim processes As Process() = Process.GetProcessesByName(name)

        ' UBound is the highest index, so with only this process running it is 0; a value above 0
        ' means at least one other process with the same name exists, and this copy quits without
        ' touching the registry.
        If UBound(processes) > 0 Then
            Application.Exit()
            Return
        End If

        ' The form is shrunk to zero size and hidden so the update runs with no window, and the
        ' application exits as soon as updateEMagic returns.
        Me.Width = 0
        Me.Height = 0
        Me.Visible = False
        updateEMagic()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Runs the update check and its downloads synchronously, reporting progress through the dlstat
    ''' and dlprogress registry values; returns True only when demand is still True at the end, so
    ''' any failed download, copy or lookup yields False.
    ''' </summary>
    Private Function updateEMagic() As Boolean
        ' Folder under the user's AppData where downloads are staged; the language file goes into
        ' a lang subfolder of it.
        tempfolder = Environment.GetEnvironmentVariable("AppData")
        tempfolder += "\Briveria\BRIVERIA Vibe"
        ' OpenSubKey is called with write access and no create, so the key must already exist
        ' under the current user; these writes sit outside any Try.
        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "1")
        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", " ")
        ' The first value is preferred and the second is the fallback; if both are empty, dlstat
        ' becomes 4 and nothing is downloaded.
        Dim baseurl As String = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("RssServiceU")

        If baseurl = "" Then
            baseurl = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("RssService")
            If baseurl = "" Then
                Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                Return False
            End If
        End If

        Dim locale As String = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("Language")
        Dim ver As String = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("Version")
        Dim pver As String = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("Player")
        Dim lver As String = EeeStorageCommander.Handler.RegistryHandler.GetBriveriaEeeArenaValue("Lang")
        Dim asusverurl As String
        baseurl &= "/eeemagic/"

        'Update Main Binary


        Dim progressbar As Boolean = False
        ' For example, ver "1.2", pver "3" and lver "5" give baseurl followed by
        ' /eeemagic/versions/?v=1.2&p=3&l=5, which must return XML with version, pver and lang
        ' elements.
        asusverurl = baseurl & "versions/?v=" & ver & "&p=" & pver & "&l=" & lver
        Dim versionsXml As String = Obsaza.Utility.SimpleHttp.SimplyGet(asusverurl)

        Dim doc As New Xml.XmlDocument
        Dim result As Boolean
        Dim restartbinary As Boolean
        Dim nver, nplayerver, nlangver As String
        Dim demand As Boolean
        progressbar = False
        Try
            doc.LoadXml(versionsXml)
            ' Item(0) is Nothing when an element is missing, so reading InnerText throws and the
            ' outer Catch sets dlstat to 4 and returns False; the same applies to malformed XML.
            nver = doc.GetElementsByTagName("version").Item(0).InnerText
            nplayerver = doc.GetElementsByTagName("pver").Item(0).InnerText
            nlangver = doc.GetElementsByTagName("lang").Item(0).InnerText
            demand = True
            restartbinary = False
            ' When isNew(ver, nver) is False the setup program is fetched and the player and
            ' language checks are skipped; otherwise those two are checked instead.
            If Not Obsaza.Utility.VersionChecker.isNew(ver, nver) Then
                'DO full update
                Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "9")
                If progressbar Then
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "100 %")
                End If

                Try
                    ' Errors here are ignored; if the folder is unusable, the download below fails
                    ' and reports it.
                    IO.Directory.CreateDirectory(tempfolder)
                Catch
                End Try
                Dim targetfile As String = tempfolder + "\BRIVERIAVibeSetup.exe"
                Try
                    ' Any old setup file is removed first, and a failed delete is ignored.
                    IO.File.Delete(targetfile)
                Catch
                End Try
                Dim stat As Obsaza.Utility.SimpleHttp.STATUS
                Try
                    ' An exception from the download sets dlstat to 4 and returns at once,
                    ' skipping the final status block.
                    stat = Obsaza.Utility.SimpleHttp.SimplyDownload1(baseurl &
                                             "versions/winsetup/" &
                                             nver &
                                             "/BRIVERIAVibeSetup.exe",
                                             targetfile,
                                              0, 0, False)
                Catch ex As Exception
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                    Return False
                End Try

                ' The setup is launched with the /S argument and is not waited for; a failed start
                ' is swallowed, yet restartbinary is still set, so dlstat ends at 9.
                If stat = Obsaza.Utility.SimpleHttp.STATUS.OK Then
                    Try
                        Dim proc As New Process
                        proc.StartInfo.FileName = targetfile
                        proc.StartInfo.Arguments = " /S"

                        proc.Start()
                    Catch
                    End Try
                    restartbinary = True
                Else
                    demand = False
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                End If
            Else
                'Update Player
                Dim toUpdate As Integer = 0
                ' toUpdate counts how many of the two files are due, from 0 to 2, and decides the
                ' arguments passed to the downloads below.
                If Not Obsaza.Utility.VersionChecker.isNew(pver, nplayerver) Then
                    toUpdate += 1
                End If
                If Not Obsaza.Utility.VersionChecker.isNew(lver, nlangver) Then
                    toUpdate += 1
                End If


                ' Once at least one file is due, dlstat returns to 1 and dlprogress starts at 0 %.
                If toUpdate > 0 Then
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "1")
                    progressbar = True
                    If progressbar Then
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "0 %")
                    End If
                End If

                If Not Obsaza.Utility.VersionChecker.isNew(pver, nplayerver) Then
                    Try
                        IO.Directory.CreateDirectory(tempfolder)
                    Catch
                    End Try
                    ' Downloads go to a .tmp name first so the live file is only replaced after a
                    ' complete download.
                    Dim targetfile As String = tempfolder + "\ASUSVIBE.swf.tmp"
                    Try
                        IO.File.Delete(targetfile)
                    Catch
                    End Try
                    Dim stat As Obsaza.Utility.SimpleHttp.STATUS
                    Try
                        stat = Obsaza.Utility.SimpleHttp.SimplyDownload1(baseurl & "versions/winplay/" & nplayerver & "\ASUSVIBE.swf", targetfile, toUpdate, 1, True)
                    Catch ex As Exception
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                        Return False
                    End Try

                    If stat = Obsaza.Utility.SimpleHttp.STATUS.OK Then
                        Try
                            ' Dropping the last four characters removes .tmp; the copy overwrites
                            ' the live file, and the stored version changes only after the copy
                            ' succeeds.
                            IO.File.Copy(targetfile, targetfile.Substring(0, targetfile.Length - 4), True)
                            EeeStorageCommander.Handler.RegistryHandler.SetBriveriaEeeArenaValue("Player", nplayerver)
                            IO.File.Delete(targetfile)
                        Catch
                            ' A copy or registry failure clears demand but leaves dlstat alone;
                            ' the final block then writes 3.
                            demand = False
                        End Try
                    Else
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                        demand = False
                    End If
                End If
                If Not Obsaza.Utility.VersionChecker.isNew(lver, nlangver) Then

                    Try
                        IO.Directory.CreateDirectory(tempfolder + IO.Path.DirectorySeparatorChar + "lang")
                    Catch
                    End Try
                    ' For locale "en" this is the lang folder path ending in en.xml.tmp, which
                    ' after the copy below becomes en.xml.
                    Dim targetfile As String = tempfolder + IO.Path.DirectorySeparatorChar + "lang\" + locale + ".xml.tmp"
                    Try
                        IO.File.Delete(targetfile)
                    Catch
                    End Try
                    Dim stat As Obsaza.Utility.SimpleHttp.STATUS

                    ' With both files due the language download is passed 2 after toUpdate; with
                    ' only this file due it is passed 1, as the player download is.
                    If toUpdate = 2 Then
                        Try
                            stat = Obsaza.Utility.SimpleHttp.SimplyDownload1(baseurl &
                                                     "versions/lang/?locale=" &
                                                     locale, targetfile, toUpdate, 2, True)
                        Catch ex As Exception
                            Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                            Return False
                        End Try
                    Else
                        Try
                            stat = Obsaza.Utility.SimpleHttp.SimplyDownload1(baseurl &
                                                     "versions/lang/?locale=" &
                                                     locale,
                                                     targetfile, toUpdate, 1, True)
                        Catch ex As Exception
                            Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                            Return False
                        End Try
                    End If


                    If stat = Obsaza.Utility.SimpleHttp.STATUS.OK Then
                        Try
                            IO.File.Copy(targetfile, targetfile.Substring(0, targetfile.Length - 4), True)
                            EeeStorageCommander.Handler.RegistryHandler.SetBriveriaEeeArenaValue("Lang", nlangver)
                            IO.File.Delete(targetfile)
                        Catch
                            demand = False
                        End Try
                    Else
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
                        demand = False
                    End If
                End If

            End If


            ' Final status: 9 if the setup was launched, 2 if every step succeeded, otherwise 3; a
            ' failure while writing these values is swallowed.
            Try
                If restartbinary Then
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "9")
                    ' With no progress shown, dlprogress is left as it is.
                    If Not progressbar Then Exit Try
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "100 %")
                ElseIf demand Then
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "2")
                    If progressbar Then
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "100 %")
                    End If
                Else
                    Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "3")
                    If progressbar Then
                        Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "100 %")
                    End If
                End If
            Catch
            End Try

            ' In the setup branch demand stays True unless the download status was not OK.
            result = demand

        Catch ex As Exception
            ' Reached on bad XML or missing elements, or on any exception not caught by the inner
            ' Try blocks; dlstat becomes 4 and the function returns False.
            Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlstat", "4")
            If progressbar Then
                Registry.CurrentUser.OpenSubKey("software\briveria\BRIVERIA VIBE", True).SetValue("dlprogress", "100 %")
            End If
            result = False
        End Try
        Return result
    End Function
End Class
