Imports System.Transactions
Imports ChinhDo.Transactions

''' <summary>
''' Archives and the file and version helpers.
''' </summary>
Public Class FileTests
    Private ReadOnly _folder As String

    Public Sub New()
        World.Enter()
        ' Each test builds its files in a new folder of its own.
        _folder = World.NewFolder()
    End Sub

    ''' <summary>
    ''' app/ with a.txt, web.config, keep/k.txt and sub/deep/d.txt.
    ''' </summary>
    Private Function MakeTree() As String
        Dim app = Path.Combine(_folder, "app")
        Directory.CreateDirectory(Path.Combine(app, "keep"))
        Directory.CreateDirectory(Path.Combine(app, "sub", "deep"))
        File.WriteAllText(Path.Combine(app, "a.txt"), "a")
        File.WriteAllText(Path.Combine(app, "web.config"), "<configuration/>")
        File.WriteAllText(Path.Combine(app, "keep", "k.txt"), "k")
        File.WriteAllText(Path.Combine(app, "sub", "deep", "d.txt"), "d")
        Return app
    End Function

    ''' <summary>
    ''' File paths are made relative to the root by cutting the root and one separator, then sorted
    ''' so trees can be compared in any order.
    ''' </summary>
    Private Function Relative(root As String) As String()
        Return Utils.GetFilesRecursive(root).Select(Function(f) f.Substring(root.Length + 1)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub ArchivesGiveBackWhatTheyPacked()
        Dim app = MakeTree()
        Dim archive = Path.Combine(_folder, "app.7z")
        MyZip.CompressDirectory(app, archive)
        Dim out = Path.Combine(_folder, "out")
        MyZip.ExtractArchive(archive, out)
        Assert.Equal(Relative(app), Relative(out))
        Assert.Equal("d", File.ReadAllText(Path.Combine(out, "sub", "deep", "d.txt")))

        Dim files = Path.Combine(_folder, "files.7z")
        ' CompressFiles stores each file under its bare name, so keep/k.txt is stored as k.txt.
        MyZip.CompressFiles(files, {Path.Combine(app, "a.txt"), Path.Combine(app, "keep", "k.txt")})
        Dim oneFile = Path.Combine(_folder, "oneFile")
        Directory.CreateDirectory(oneFile)
        File.WriteAllText(Path.Combine(oneFile, "k.txt"), "longer text")
        ' Extracting over a longer file replaces it completely. A missing entry or a missing
        ' archive leaves the folder as it was and throws nothing.
        MyZip.TryExtractFile(files, oneFile, "k.txt")
        MyZip.TryExtractFile(files, oneFile, "missing.txt")
        MyZip.TryExtractFile(Path.Combine(_folder, "none.7z"), oneFile, "k.txt")
        Assert.Equal({"k.txt"}, Relative(oneFile))
        ' The entry replaces the longer file that stood there.
        Assert.Equal("k", File.ReadAllText(Path.Combine(oneFile, "k.txt")))

        ' Compressing a folder that does not exist is expected to create no archive.
        MyZip.CompressDirectory(Path.Combine(_folder, "none"), Path.Combine(_folder, "none.7z"))
        Assert.False(File.Exists(Path.Combine(_folder, "none.7z")))
    End Sub

    <Fact>
    Public Sub DeletionKeepsTheRootAndTheIgnoredPaths()
        Dim app = MakeTree()
        ' Ignored paths match regardless of case and trailing spaces, so "WEB.CONFIG " keeps
        ' web.config. The kept folder keeps its contents, and every other file and folder goes.
        Utils.DeleteDirectory(app, {Path.Combine(app, "keep"), Path.Combine(app, "WEB.CONFIG ")})
        Assert.Equal({"keep" & Path.DirectorySeparatorChar & "k.txt", "web.config"}, Relative(app))
        Assert.False(Directory.Exists(Path.Combine(app, "sub")))

        ' With False, only the root's own files are deleted, so web.config goes and keep/k.txt
        ' stays. With True, subfolders go too, and only the empty root remains.
        Utils.DeleteDirectoryKeepingTheRoot(app, False)
        Assert.Equal({"keep" & Path.DirectorySeparatorChar & "k.txt"}, Relative(app))
        Utils.DeleteDirectoryKeepingTheRoot(app, True)
        Assert.True(Directory.Exists(app))
        Assert.Empty(Directory.GetFileSystemEntries(app))
    End Sub

    <Fact>
    Public Sub TransactionalDeletionIsUndoneUnlessCompleted()
        Dim app = MakeTree()
        Dim before = Relative(app)
        Dim keep = {Path.Combine(app, "keep"), Path.Combine(app, "web.config")}
        Using scope As New TransactionScope()
            Utils.DeleteDirectory(New TxFileManager(), app, keep)
            Assert.False(File.Exists(Path.Combine(app, "a.txt")))
        End Using
        Assert.Equal(before, Relative(app))
        Assert.Equal(before.Length, Utils.GetFilesRecursive(_folder).Count)

        ' Once the scope completes, the deletions stay and the folder holds only app.
        Using scope As New TransactionScope()
            Utils.DeleteDirectory(New TxFileManager(), app, keep)
            scope.Complete()
        End Using
        Assert.Equal({"keep" & Path.DirectorySeparatorChar & "k.txt", "web.config"}, Relative(app))
        Assert.Equal({"app"}, Directory.GetFileSystemEntries(_folder).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub FilesAreFoundInEveryFolderByPattern()
        Dim app = MakeTree()
        ' There are four files in all, three of them .txt. A missing folder gives an empty result.
        Assert.Equal(4, Utils.GetFilesRecursive(app).Count)
        Assert.Equal(3, Utils.GetFilesRecursive(app, "*.txt").Count)
        Assert.Empty(Utils.GetFilesRecursive(Path.Combine(app, "none")))
    End Sub

    <Fact>
    Public Sub VersionsAndNamesConvert()
        Assert.Equal(2001005000.0, Utils.GetVersion("2.1.5.0"))
        Assert.True(Utils.GetVersion("2.10.0.0") > Utils.GetVersion("2.9.99.0"))
        Assert.True(Utils.GetVersion("1.0.1.1") > Utils.GetVersion("1.0.0.10"))
        Assert.Equal(0.0, Utils.GetVersion("2.1"))
        Assert.Equal(0.0, Utils.GetVersion(Nothing))
        ' A part that is not a number becomes 0, and parts after the fourth are dropped.
        Assert.Equal("1.2.0.4", Utils.GetVersionToAssembly("1.2.x.4.5"))
        Assert.Equal(AppItem.InovarPAA, Utils.GetValueAppItem("InovarPAA"))
        ' App names match only with exact case; an unknown name gives -1.
        Assert.Equal(CType(-1, AppItem), Utils.GetValueAppItem("inovarpaa"))
        ' NormDirectory trims, lowercases and removes the separators.
        Assert.Equal("inovarapp", Utils.NormDirectory(" Inovar" & Path.DirectorySeparatorChar & "App "))
    End Sub

    <Fact>
    Public Sub SizesAreShownInTheirUnit()
        ' Below 1024, the size is shown in bytes. 2621440 is 2.5 times 1048576, so it shows 2.5
        ' MB. Numbers use the "N" format of the current culture.
        Assert.Equal("1023 bytes", Utils.FormatFileSize(1023))
        Assert.Equal((2.0).ToString("N") & " KB", Utils.FormatFileSize(2048))
        Assert.Equal((2.5).ToString("N") & " MB", Utils.FormatFileSize(2621440))
        Assert.Equal((3.0).ToString("N") & " GB", Utils.FormatFileSize(3L * 1073741824))
    End Sub

    <Fact>
    Public Sub AfterUpdateStepRunsInItsOwnDomainWithTheFolder()
        Dim dll = Path.Combine(_folder, "AfterUpdate.dll")
        ' The tasks executable is copied as the assembly to load. Running its AfterUpdate type
        ' with the folder writes "ran" there, and a type name it does not have is written to the
        ' log.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalmelioTasks.exe"), dll)
        Utils.ShadowExecute(dll, "AfterUpdate", _folder)
        Assert.Equal("ran", File.ReadAllText(Path.Combine(_folder, "afterupdate.txt")))
        ' A type that is not there is logged.
        Utils.ShadowExecute(dll, "Plugin.Nothing", _folder)
        Assert.Contains("ShadowExecute type: Plugin.Nothing", File.ReadAllText(Path.Combine(Log.GetPath(), "log.txt")))
    End Sub

    <Fact>
    Public Sub WindowsToolsRunWithoutComplaint()
        Dim app = MakeTree()
        File.WriteAllText(Path.Combine(app, "x.dll"), "")
        ' On this platform, both tools must finish without error and write no log.
        StreamsManager.ClearStreamsOn(app)
        Assert.True(HandlesManager.Release(app))
        Assert.False(File.Exists(Path.Combine(Log.GetPath(), "log.txt")))
    End Sub

    <Fact>
    Public Sub ResetAppRestoresWebConfig()
        Dim app = MakeTree()
        ' The file is renamed to Web.config and the app path is given a trailing separator.
        ' Resetting must keep Web.config and leave no Web_.config behind.
        File.Move(Path.Combine(app, "web.config"), Path.Combine(app, "Web.config"))
        World.InstallApp(AppItem.InovarAlunos, app & Path.DirectorySeparatorChar)
        Utils.ResetApp(AppItem.InovarAlunos)
        Assert.True(File.Exists(Path.Combine(app, "Web.config")))
        Assert.False(File.Exists(Path.Combine(app, "Web_.config")))
    End Sub
End Class
