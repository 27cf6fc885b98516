''' <summary>
''' Installing a new version of an app from its archive.
''' </summary>
Public Class UpdateTests
    ''' <summary>
    ''' The installed app's folder: old.txt, bin/old.dll, App_Data/data.txt and a manifest, each
    ''' containing "old".
    ''' </summary>
    Private ReadOnly _site As String
    ''' <summary>
    ''' The new version's files before packing. Its manifest keeps App_Data.
    ''' </summary>
    Private ReadOnly _release As String

    Public Sub New()
        World.Enter()
        Dim folder = World.NewFolder()
        _site = Path.Combine(folder, "site")
        _release = Path.Combine(folder, "release")
        For Each f In {"old.txt", Path.Combine("bin", "old.dll"), Path.Combine("App_Data", "data.txt"), "manifest.update"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(_site, f)))
            File.WriteAllText(Path.Combine(_site, f), "old")
        Next
        World.InstallApp(AppItem.InovarAlunos, _site)
        Directory.CreateDirectory(Path.Combine(_release, "bin"))
        File.WriteAllText(Path.Combine(_release, "manifest.update"), "version: 2.0.0.0" & vbLf & "keep: App_Data" & vbLf)
        File.WriteAllText(Path.Combine(_release, "new.txt"), "new")
        File.WriteAllText(Path.Combine(_release, "bin", "new.dll"), "new")
        ' A Web.config whose compilation element has no tempDirectory. The update adds one.
        File.WriteAllText(Path.Combine(_release, "Web.config"), "<configuration><system.web><compilation debug=""false""/></system.web></configuration>")
        ' The plug-in exe copied as AfterUpdate.dll. Its AfterUpdate class writes afterupdate.txt
        ' into the folder it is given.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalmelioTasks.exe"), Path.Combine(_release, "AfterUpdate.dll"))
    End Sub

    Private Function Pack() As String
        ' The archive sits beside the site and release folders, in the fixture's own folder.
        Dim archive = Path.Combine(Path.GetDirectoryName(_release), "release.7z")
        MyZip.CompressDirectory(_release, archive)
        Return archive
    End Function

    Private Function Files() As String()
        ' Lists every file under the site, relative to it, with forward slashes and in ordinal
        ' order, so comparisons read the same on any platform.
        Return Utils.GetFilesRecursive(_site).Select(Function(f) f.Substring(_site.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub NewVersionReplacesTheOldFilesButTheKeptOnes()
        Dim archive = Pack()
        Dim update As New Update()
        Dim steps As New List(Of String)
        AddHandler update.ActionChanged, Sub(action, raise) steps.Add(action)

        ' The last error is the assertion's message, so a failed start shows why.
        Assert.True(update.Start(AppItem.InovarAlunos, archive), update.GetLastError())

        Assert.Equal("", update.GetLastError())
        ' Old files are gone, App_Data is kept, and the release's files are in place. The
        ' after-update step ran, and bin/old.dll was removed even though bin exists in both
        ' versions.
        Assert.Equal({"App_Data/data.txt", "Web.config", "afterupdate.txt", "bin/new.dll", "manifest.update", "new.txt"}, Files())
        ' tempDirectory points to _compilation beside the site folder.
        Assert.Equal(Path.Combine(Path.GetDirectoryName(_site), "_compilation"),
                     XDocument.Load(Path.Combine(_site, "Web.config")).Descendants("compilation").Single().@tempDirectory)
        ' The archive is deleted once installed, and a dated backup of the old site is made under
        ' TmpPath/InovarAlunos.
        Assert.False(File.Exists(archive))
        ' Steps are numbered out of 11, and taking the site offline is step 2.
        Assert.Contains("A colocar aplicação offline (2/11)", steps)
        Assert.True(File.Exists(Path.Combine(C.Config.TmpPath, "InovarAlunos", Now.ToString("yyyyMMdd") & ".7z")))
    End Sub

    <Fact>
    Public Sub FailedExtractionPutsTheOldFilesBack()
        ' A file where the kept App_Data folder stands can't be extracted.
        File.WriteAllText(Path.Combine(_release, "App_Data"), "not a folder")
        Dim update As New Update()
        Dim errors As New List(Of String)
        ' Only messages raised as errors are collected, and the single one must equal the last
        ' error.
        AddHandler update.ActionChanged, Sub(action, raise) If raise = Update.RaiseType.ErrorMessage Then errors.Add(action)

        Assert.False(update.Start(AppItem.InovarAlunos, Pack()))

        Assert.NotEqual("", update.GetLastError())
        Assert.Equal({update.GetLastError()}, errors)
        ' The intersection with old and new names shows the old files back and bin/new.dll absent.
        Assert.Equal({"App_Data/data.txt", "bin/old.dll", "old.txt"}, Files().Intersect({"App_Data/data.txt", "bin/old.dll", "old.txt", "bin/new.dll"}))
        Assert.Equal("old", File.ReadAllText(Path.Combine(_site, "old.txt")))
        ' The offline page put up for the update is removed after the rollback.
        Assert.False(File.Exists(Path.Combine(_site, "app_offline.htm")))
    End Sub

    <Fact>
    Public Sub OfflinePageComesAndGoes()
        App_Offline.Save(_site)
        Assert.Contains("Application Offline", File.ReadAllText(Path.Combine(_site, "app_offline.htm")))
        App_Offline.Delete(_site)
        ' The second delete checks that a missing page raises no error.
        App_Offline.Delete(_site)
        Assert.False(File.Exists(Path.Combine(_site, "app_offline.htm")))
    End Sub

    <Fact>
    Public Sub OnlyTheThreeNewestBackupsAreKept()
        Dim backups = Path.Combine(C.Config.TmpPath, "InovarPAA")
        ' A subfolder and a non-7z file sit among four dated backups.
        Directory.CreateDirectory(Path.Combine(backups, "leftover"))
        For Each name In {"20260101.7z", "20260102.7z", "20260103.7z", "20260104.7z", "old.zip"}
            File.WriteAllText(Path.Combine(backups, name), "")
        Next
        Dim tmpFolder = World.NewFolder()
        File.WriteAllText(Path.Combine(tmpFolder, "copy.txt"), "x")
        Call New Update().ManageAppBackupFiles(tmpFolder, AppItem.InovarPAA)
        ' The two newest old backups survive beside today's, three in all. The subfolder and
        ' old.zip are removed, and the temp folder, packed as today's backup, is deleted.
        Assert.Equal({"20260103.7z", "20260104.7z", Now.ToString("yyyyMMdd") & ".7z"},
                     Directory.GetFileSystemEntries(backups).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
        Assert.False(Directory.Exists(tmpFolder))
    End Sub
End Class
