Imports Services.MyXML

''' <summary>
''' Update servers, version lists and downloads.
''' </summary>
Public Class WebTests
    Public Sub New()
        World.Enter()
    End Sub

    <Fact>
    Public Sub VersionListIsReadFromTheFirstServerThatHasIt()
        ' Publishes a forced-update release of InovarASE, the only app in versao64.xml.
        Dim archive = World.Publish(AppItem.InovarASE, "2.1.0.3", World.MakeRelease("2.1.0.3"), UpdateType.Forcada)
        ' The server list comes from root_urls.dat in the world folder, which names the test
        ' server.
        Assert.Equal({World.ServerUrl}, C.Config.URLs().Select(Function(s) s.URL))
        Dim uri = Utils.Get_URLXMLVersionsPath()
        ' The version list path is the first server's root plus inovarupdater/versao64.xml.
        Assert.Equal(World.ServerUrl & "inovarupdater/versao64.xml", uri)

        Dim list = Web.Load(uri)
        Assert.True(Web.CanRead())
        Assert.Equal(AppItem.InovarASE, list.Keys.Single())
        ' Loading by app afterwards gives that app's entry from the list just read. An unlisted
        ' app gives version 0.0.0.0.
        Dim item = Web.Load(AppItem.InovarASE)
        Assert.Equal("2.1.0.3", item.Assembly)
        Assert.Equal(archive, item.File)
        Assert.Equal(UpdateType.Forcada, item.UpdateStatus)
        ' Publish writes the day as yyyy-MM-dd, so it reads back as today at midnight.
        Assert.Equal(Now.Date, item.Day)
        Assert.Equal("0.0.0.0", Web.Load(AppItem.InovarEFA).Assembly)

        ' A missing list (HTTP 404) turns CanRead to False.
        Web.Load(World.ServerUrl & "none.xml")
        Assert.False(Web.CanRead())
    End Sub

    <Fact>
    Public Sub SavedItemsReadBack()
        Dim file = Path.Combine(World.NewFolder(), "versions.xml")
        ' Starts from a file with an empty InovarEFA entry and a Skipped element.
        Call <root><InovarEFA value="8"><Assembly/><Day/><File/><UpdateStatus/></InovarEFA><Skipped value="-3"><Assembly>9.9.9.9</Assembly></Skipped></root>.Save(file)
        Dim day = New Date(2026, 2, 3, 4, 5, 6)
        Web.Save(file, AppItem.InovarEFA, New Web.WebItem("3.0.0.1", day, "efa.7z", UpdateType.Forcada, AppItem.InovarEFA))
        Web.Save(file, AppItem.InovarASE, New Web.WebItem("9.0.0.0", day, "x.7z", UpdateType.Normal, AppItem.InovarASE))
        ' After both saves, Load yields only the InovarEFA key, with the saved day (time included)
        ' and status.
        Dim list = Web.Load(file)
        Assert.Equal(AppItem.InovarEFA, list.Keys.Single())
        Assert.Equal(day, list(AppItem.InovarEFA).Day)
        Assert.Equal(UpdateType.Forcada, list(AppItem.InovarEFA).UpdateStatus)
    End Sub

    <Fact>
    Public Sub UpdaterVersionAndFilesDownload()
        Directory.CreateDirectory(Path.Combine(World.WebRoot, "inovarupdater"))
        ' version.xml gives the updater version as an attribute and the beta flag as 1.
        File.WriteAllText(Path.Combine(World.WebRoot, "inovarupdater", "version.xml"), "<root><Assembly version=""3.2.1.0""/><Beta>1</Beta></root>")
        File.WriteAllText(Path.Combine(World.WebRoot, "inovarupdater", "tool.txt"), "tool")
        File.WriteAllText(Path.Combine(World.WebRoot, "root.txt"), "root")
        Dim updater = New WebUpdater().Load()
        Assert.True(updater.CanRead)
        Assert.Equal("3.2.1.0", updater.Assembly)
        Assert.True(updater.Beta)
        ' A missing version file makes CanRead false.
        Assert.False(New WebUpdater().Load(World.ServerUrl & "none.xml").CanRead)

        Dim downloader As New WebFileDownloader()
        Dim folder = World.NewFolder()
        ' DownloadByUpdater fetches from inovarupdater/ and DownloadByRoot from the server root. A
        ' 404 gives False.
        Assert.True(downloader.DownloadByUpdater("tool.txt", Path.Combine(folder, "tool.txt")))
        Assert.True(downloader.DownloadByRoot("root.txt", Path.Combine(folder, "root.txt")))
        Assert.Equal("root", File.ReadAllText(Path.Combine(folder, "root.txt")))
        Assert.False(downloader.DownloadByRoot("none.txt", Path.Combine(folder, "none.txt")))
        Assert.False(downloader.CanDownloadFile(World.ServerUrl & "none.txt"))
        ' GetURLRootFolder joins the root URL and the name. GetURLUpdaterFolder gives an empty
        ' string here, where root.txt exists only at the root.
        Assert.Equal(World.ServerUrl & "root.txt", downloader.GetURLRootFolder("root.txt"))
        Assert.Equal("", downloader.GetURLUpdaterFolder("root.txt"))
    End Sub

    <Fact>
    Public Sub ArchivesAlreadyInTheTempFolderAreNotFetchedAgain()
        Dim name = Guid.NewGuid().ToString("N") & ".7z"
        File.WriteAllText(Path.Combine(World.WebRoot, name), "served")
        Dim downloader As New WebFileDownloader()
        Dim folder = World.NewFolder()
        ' The target path goes through a/.. and ends in the served file's name.
        Assert.True(downloader.Download(World.ServerUrl & name, Path.Combine(folder, "a" & Path.DirectorySeparatorChar & ".." & Path.DirectorySeparatorChar & name)))
        File.WriteAllText(Path.Combine(World.WebRoot, name), "changed")
        Dim again = Path.Combine(World.NewFolder(), name)
        ' The server's file has changed, yet the second download still yields the first content,
        ' from the copy kept in the system temp folder under the same name.
        Assert.True(downloader.Download(World.ServerUrl & name, again))
        Assert.Equal("served", File.ReadAllText(again))
        ' Removes that temp copy so later runs fetch afresh.
        File.Delete(Path.Combine(Path.GetTempPath(), name))
    End Sub
End Class
