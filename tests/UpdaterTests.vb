' Updater, started as the program starts it (its form's Load does the work), against the stand-in
' server.
Public Class UpdaterTests
    Implements IClassFixture(Of Server)

    ''' <summary>
    ''' One Server per test class, shared by every test in it; tests run one at a time, so the
    ''' registry values and files they write don't race.
    ''' </summary>
    Private ReadOnly server As Server
    ''' <summary>
    ''' Updater's status (dlstat, dlprogress) is read back from this key.
    ''' </summary>
    Private ReadOnly vibe As RegistryKey = Server.Key("BRIVERIA VIBE")
    Private ReadOnly arena As RegistryKey = Server.Key("Eee Arena")

    Public Sub New(ByVal server As Server)
        Me.server = server
    End Sub

    ' Hands Updater the installed version, player and language, and the server that offers the
    ' given ones, and returns the folder that it saves into.
    Private Function Offer(ByVal installed As String(), ByVal offered As String()) As String
        ' String.Format takes offered as its arguments in order, so {"1.0", "2.0", "5"} gives
        ' <version>1.0</version><pver>2.0</pver><lang>5</lang>, the file the server answers for
        ' /eeemagic/versions/.
        server.Write("eeemagic/versions/index.xml", Text.Encoding.UTF8.GetBytes(String.Format("<versions><version>{0}</version><pver>{1}</pver><lang>{2}</lang></versions>", offered)))
        ' Registry values outlive each test, so every value Updater reads is written afresh here.
        arena.SetValue("RssServiceU", "")
        arena.SetValue("RssService", server.Url)
        arena.SetValue("Version", installed(0))
        arena.SetValue("Player", installed(1))
        arena.SetValue("Lang", installed(2))
        arena.SetValue("Language", "en")
        ' A fresh AppData under the server's folder gives each run an empty save folder, deleted
        ' with the folder when the fixture is disposed.
        Dim appData As String = Path.Combine(server.Folder, Path.GetRandomFileName())
        Environment.SetEnvironmentVariable("AppData", appData)
        Return Path.Combine(appData, "Briveria", "BRIVERIA Vibe")
    End Function

    ' Offers them and runs Updater.
    Private Function Update(ByVal installed As String(), ByVal offered As String()) As String
        Dim folder As String = Offer(installed, offered)
        Run()
        Return folder
    End Function

    Private Shared Sub Run()
        ' Updater runs in this process, so it sees the AppData just set; Join has no limit, so a
        ' run that never ends holds up the test.
        Server.Start(Sub() Updater.My.MyApplication.Main(New String() {})).Join()
    End Sub

    <Fact>
    Public Sub DownloadsANewerPlayerAndLanguage()
        Dim player As Byte() = server.Serve("eeemagic/versions/winplay/2.0/ASUSVIBE.swf", 30000)
        Dim language As Byte() = server.Serve("eeemagic/versions/lang/en.xml", 100)

        ' Installed Version, Player, Lang against the offer: only the player (1.0 to 2.0) and
        ' language (4 to 5) are newer, so no setup is fetched.
        Dim folder As String = Update({"1.0", "1.0", "4"}, {"1.0", "2.0", "5"})

        Assert.Equal(player, IO.File.ReadAllBytes(Path.Combine(folder, "ASUSVIBE.swf")))
        Assert.Equal(language, IO.File.ReadAllBytes(Path.Combine(folder, "lang", "en.xml")))
        Assert.Empty(Directory.GetFiles(folder, "*.tmp", SearchOption.AllDirectories))
        Assert.Equal("2.0", arena.GetValue("Player"))
        Assert.Equal("5", arena.GetValue("Lang"))
        ' 100 % is the share of both downloads, not just the last.
        Assert.Equal("100 %", vibe.GetValue("dlprogress"))
        Assert.Equal("2", vibe.GetValue("dlstat"))
    End Sub

    <Fact>
    Public Sub DownloadsTheSetupOfANewerVersion()
        Dim setup As Byte() = server.Serve("eeemagic/versions/winsetup/3.0/BRIVERIAVibeSetup.exe", 1000)

        ' 2.9 is below 3.0, so the setup is fetched and dlstat ends at 9 rather than 2.
        Dim folder As String = Update({"2.9", "1.0", "4"}, {"3.0", "1.0", "4"})

        Assert.Equal(setup, IO.File.ReadAllBytes(Path.Combine(folder, "BRIVERIAVibeSetup.exe")))
        Assert.Equal("9", vibe.GetValue("dlstat"))
    End Sub

    <Fact>
    Public Sub DownloadsNothingWhenUpToDate()
        ' Compared as numbers, installed 1.10 is past the offered 1.9, so nothing is saved and the
        ' folder is never made.
        Dim folder As String = Update({"1.10", "2.0", "5"}, {"1.9", "2.0", "5"})

        Assert.False(Directory.Exists(folder))
        Assert.Equal("2", vibe.GetValue("dlstat"))
    End Sub

    <Fact>
    Public Sub ReportsAMissingDownloadOrServerAnswer()
        ' Player 7.0 is offered but not served, so its download gets a 404.
        Update({"1.0", "1.0", "4"}, {"1.0", "7.0", "4"})
        Assert.Equal("3", vibe.GetValue("dlstat"))

        ' Neither a path with no index.xml nor an empty address yields a versions answer; both end
        ' in dlstat 4.
        arena.SetValue("RssService", server.Url & "/nowhere")
        Run()
        Assert.Equal("4", vibe.GetValue("dlstat"))

        arena.SetValue("RssService", "")
        Run()
        Assert.Equal("4", vibe.GetValue("dlstat"))
    End Sub

    ' Files held open, as the running player holds its own, can't be replaced: their versions stay
    ' and the update ends in dlstat 3.
    <Fact>
    Public Sub KeepsTheVersionsOfFilesItCannotReplace()
        server.Serve("eeemagic/versions/winplay/2.0/ASUSVIBE.swf", 30000)
        server.Serve("eeemagic/versions/lang/en.xml", 100)
        ' The files are opened with FileShare.None before Updater runs and stay open until it
        ' ends.
        Dim folder As String = Offer({"1.0", "1.0", "4"}, {"1.0", "2.0", "5"})
        Directory.CreateDirectory(Path.Combine(folder, "lang"))
        Using player As New FileStream(Path.Combine(folder, "ASUSVIBE.swf"), FileMode.Create, FileAccess.Write, FileShare.None),
              language As New FileStream(Path.Combine(folder, "lang", "en.xml"), FileMode.Create, FileAccess.Write, FileShare.None)
            Run()
        End Using

        Assert.Equal("1.0", arena.GetValue("Player"))
        Assert.Equal("4", arena.GetValue("Lang"))
        Assert.Equal("3", vibe.GetValue("dlstat"))
    End Sub

    <Fact>
    Public Sub ComparesVersionsPartByPartAsNumbers()
        Assert.True(Updater.Obsaza.Utility.VersionChecker.isNew("1.10", "1.9"))
        Assert.False(Updater.Obsaza.Utility.VersionChecker.isNew("1.9", "1.10"))
        ' Equal versions count as new, so an equal installed version needs no update.
        Assert.True(Updater.Obsaza.Utility.VersionChecker.isNew("2.0", "2.0"))
    End Sub

    <Fact>
    Public Sub ReportsEachDownloadAsItsShareOfAll()
        server.Serve("files/c.bin", 5000)
        Dim file As String = Path.Combine(server.Folder, "c.saved")

        ' Download 1 of 2 reports (0 + 5000/5000) / 2 * 100 = 50 %, the second (1 + 1) / 2 * 100 =
        ' 100 %.
        Assert.Equal(200, Updater.Obsaza.Utility.SimpleHttp.SimplyDownload1(server.Url & "/files/c.bin", file, 2, 1, True))
        Assert.Equal("50 %", vibe.GetValue("dlprogress"))
        Updater.Obsaza.Utility.SimpleHttp.SimplyDownload1(server.Url & "/files/c.bin", file, 2, 2, True)
        Assert.Equal("100 %", vibe.GetValue("dlprogress"))
    End Sub

End Class
