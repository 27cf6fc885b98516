Imports Services.MyXML

''' <summary>
''' The hourly tick and "update now", from the update server to the app's folder.
''' </summary>
Public Class TickTests
    Public Sub New()
        World.Enter()
    End Sub

    ''' <summary>
    ''' Writes the update settings: frequency, day code, hour and download folder. It also writes a
    ''' school record whose contact address receives the warning mails. Tests load first, so other
    ''' saved values stay as they are.
    ''' </summary>
    Private Shared Sub Schedule(frequencia As Integer, dias As Integer, horas As Integer, Optional caminho As String = "")
        Dim configs = New Config.Configs().Load()
        configs.Frequencia = frequencia : configs.Dias = dias : configs.Horas = horas : configs.Caminho = caminho
        configs.Save()
        Dim escola = New Config.Escola().Load()
        escola.Nome = "Escola" : escola.NomeImpressao = "E" : escola.Cod_Cliente = "" : escola.Email = ""
        escola.EmailResp = "dir@school.example" : escola.RecebeAvisos = True : escola.NomeImpressaoProfissional = "" : escola.NIF = "500"
        escola.Save()
    End Sub

    ''' <summary>
    ''' Runs the example, the service's stand-in, in the folder: one tick.
    ''' </summary>
    Private Shared Function RunService(folder As String, ParamArray args() As String) As String
        ' The example executable, its libraries and install.bat are copied in with overwrite, so
        ' one folder can host several runs.
        For Each f In {"Example.exe", "Example.exe.config", "Services.dll", "Stubs.dll", "RestSharp.dll", "install.bat"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(folder, f), True)
        Next
        ' The example runs under mono with the given folder as working directory. Standard output
        ' and error are read and returned together, so callers can search them for "Tick done."
        Dim info As New ProcessStartInfo("mono", "Example.exe " & String.Join(" ", args)) With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub ScheduledTickInstallsTheNewVersionOnce()
        ' The service runs in its own new folder, whose root_urls.dat names the test server.
        Dim service = World.EnterNewFolder()
        File.WriteAllText("root_urls.dat", World.ServerUrl)
        Dim site = World.MakeSite("1.0.0.0")
        World.InstallApp(AppItem.InovarASE, site)
        Schedule(0, Now.DayOfWeek + 1, -1)
        Dim archive = World.Publish(AppItem.InovarASE, "2.0.0.0", World.MakeRelease("2.0.0.0"))

        Assert.Contains("Tick done.", RunService(service))

        ' After the update the site holds the release's files, the kept App_Data and Web.config,
        ' and online_version.txt. old.txt is gone.
        Assert.Equal({"App_Data", "Web.config", "manifest.update", "new.txt", "online_version.txt"},
                     Directory.GetFileSystemEntries(site).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal("data", File.ReadAllText(Path.Combine(site, "App_Data", "data.txt")))
        Assert.StartsWith("2.0.0.0", File.ReadAllText(Path.Combine(site, "online_version.txt")))
        ' The old site is backed up under Tmp/InovarASE in the service folder, named by today's
        ' date.
        Assert.True(File.Exists(Path.Combine(service, "Tmp", "InovarASE", Now.ToString("yyyyMMdd") & ".7z")))
        Dim mail = World.MailsSent().Single()
        Assert.Contains("- InovarASE: 2.0.0.0", mail)

        ' A forced second run finds the version already installed. It sends no second mail, and
        ' the archive is requested only once overall.
        Assert.Contains("Tick done.", RunService(service, "--force"))
        Assert.Single(World.MailsSent())
        SyncLock World.Requests
            Assert.Single(World.Requests.Where(Function(r) r.StartsWith("GET") AndAlso r.EndsWith(archive)))
        End SyncLock
    End Sub

    <Fact>
    Public Sub TickOutsideTheScheduleOrNeverCheckingInstallsNothing()
        Dim site = World.MakeSite("1.0.0.0")
        World.InstallApp(AppItem.InovarASE, site)
        World.Publish(AppItem.InovarASE, "2.0.0.0", World.MakeRelease("2.0.0.0"))
        ' This gives tomorrow's day code. For example, Saturday (6) gives 7 Mod 7 + 1 = 1, Sunday,
        ' so the schedule never matches today.
        Schedule(0, (Now.DayOfWeek + 1) Mod 7 + 1, -1)
        Call New TimerTick().Work(False)
        ' old.txt still present means nothing was installed.
        Assert.True(File.Exists(Path.Combine(site, "old.txt")))
        Assert.Empty(World.MailsSent())

        ' Frequency 3. Requests are cleared first so the check below sees only this tick's
        ' traffic, in which the version list is never requested.
        Schedule(3, 0, -1)
        SyncLock World.Requests
            World.Requests.Clear()
        End SyncLock
        Call New TimerTick().Work(False)
        Assert.True(File.Exists(Path.Combine(site, "old.txt")))
        SyncLock World.Requests
            Assert.DoesNotContain(World.Requests, Function(r) r.EndsWith("versao64.xml"))
        End SyncLock
    End Sub

    <Fact>
    Public Sub UpdateNowDownloadsIntoTheFolderAndWarns()
        Dim site = World.MakeSite("1.0.0.0")
        World.InstallApp(AppItem.InovarASE, site)
        Dim archive = World.Publish(AppItem.InovarASE, "2.0.0.0", World.MakeRelease("2.0.0.0"))
        Dim downloads = World.NewFolder() & Path.DirectorySeparatorChar
        ' Frequency 1 with a download folder. "Update now" only downloads the archive there and
        ' mails a warning naming that folder, leaving the site untouched.
        Schedule(1, 0, -1, downloads)

        Call New TimerTick().WorkByApp(AppItem.InovarASE)

        Assert.True(File.Exists(Path.Combine(downloads, archive)))
        Assert.True(File.Exists(Path.Combine(site, "old.txt")))
        Dim mail = World.MailsSent().Single()
        Assert.Contains("Há novas versões disponíveis", mail)
        Assert.Contains(downloads, mail)

        ' Frequency 2 sends another mail, but this one does not say the file was downloaded.
        Schedule(2, 0, -1, downloads)
        Call New TimerTick().WorkByApp(AppItem.InovarASE)
        Assert.Equal(2, World.MailsSent().Count)
        Assert.DoesNotContain("descarregado", World.MailsSent()(1))
    End Sub

    <Fact>
    Public Sub LicensedAppStaysBehindItsLicence()
        Dim unlicensed = World.MakeSite("1.0.0.0")
        World.InstallApp(AppItem.InovarASE, unlicensed)
        Dim licensed = World.MakeSite("1.0.0.0")
        World.InstallApp(AppItem.InovarProfissional, licensed)
        World.Publish(AppItem.InovarASE, "2.0.0.0", World.MakeRelease("2.0.0.0"))
        Dim list = XDocument.Load(Path.Combine(World.WebRoot, "inovarupdater", "versao64.xml"))
        list.Root.Add(<InovarProfissional value="1"><Assembly>2.0.0.0</Assembly><File>p.7z</File></InovarProfissional>)
        list.Save(Path.Combine(World.WebRoot, "inovarupdater", "versao64.xml"))

        Dim found = New TimerTick().CheckForNewVersionsAndUpdateCache()

        Assert.Equal({unlicensed}, found.Keys)
        ' The found URL joins the server root, the app name and the archive name from the list.
        Assert.Equal(World.ServerUrl & "/InovarASE/" & Web.Load(AppItem.InovarASE).File, found(unlicensed).Single())
        Assert.False(New AppHelper.Policy(AppItem.InovarProfissional).CanBeTransfered)
        Assert.Equal(1, New AppHelper.Policy(AppItem.InovarProfissional).GetLocalMajorVersion())
        Assert.Equal(0, New AppHelper.Policy(AppItem.InovarAlunos).GetLocalMajorVersion())
    End Sub

    <Fact>
    Public Sub NewerUpdaterReplacesItselfAndEndsTheTick()
        Dim updater = Path.Combine(World.WebRoot, "inovarupdater")
        Directory.CreateDirectory(updater)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalmelioTasks.exe"), Path.Combine(updater, "BeforeUpdate.dll"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalmelioTasks.exe"), Path.Combine(updater, "AutoUpdate.exe"))
        File.WriteAllText(Path.Combine(updater, "version.xml"), "<root><Assembly version=""9.0.0.0""/><Beta>1</Beta></root>")
        Dim folder = World.EnterNewFolder()
        ' Frequency 3, so no app version list is fetched during these ticks.
        Schedule(3, 0, -1)

        File.WriteAllText("root_urls.dat", World.ServerUrl)

        ' A beta is taken only when the settings ask for betas.
        Assert.Contains("Tick done.", RunService(folder))
        Assert.False(File.Exists("AutoUpdate.exe"))
        ' beforeupdate.txt has one line, so the step ran once even though the beta was refused,
        ' and its dll is not left in the folder.
        Assert.Equal({"ran"}, File.ReadAllLines("beforeupdate.txt"))
        Assert.False(File.Exists("BeforeUpdate.dll"))

        File.WriteAllText(Path.Combine(updater, "version.xml"), "<root><Assembly version=""9.0.0.0""/><Beta>0</Beta></root>")
        Assert.Contains("Tick done.", RunService(folder))
        ' Once the release is no longer a beta, the app state's Update flag becomes S and the new
        ' AutoUpdate.exe is started. It writes autoupdate.txt on its own, so the test polls for up
        ' to about ten seconds.
        Assert.Equal("S", New AppState.App().Load().Update)
        For i = 1 To 100
            If File.Exists("autoupdate.txt") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(Path.Combine(folder, "autoupdate.txt")))
        ' The before-update step ran once for its version.
        Assert.Equal({"ran"}, File.ReadAllLines("beforeupdate.txt"))
    End Sub

    <Fact>
    Public Sub LogsAreArchivedEvery30Days()
        ' A new appstate: the first run archives.
        Log.Write("an entry")
        ' With a fresh appstate, the first run packs the logs into today's 7z under TextLogs and
        ' empties the log folder.
        Call New BackupManager().Run()
        Assert.Empty(Directory.GetFiles(Log.GetPath()))
        Dim archive = Path.Combine(C.Config.ArchivePath, "TextLogs", Now.ToString("yyyyMMdd") & ".7z")
        Dim out = World.NewFolder()
        MyZip.ExtractArchive(archive, out)
        Assert.Contains("an entry", File.ReadAllText(Path.Combine(out, "log.txt")))

        Log.Write("a later entry")
        ' A second run soon after keeps the new log. Moving BackupManagerWorked 31 days back makes
        ' the next run archive again.
        Call New BackupManager().Run()
        Assert.True(File.Exists(Path.Combine(Log.GetPath(), "log.txt")))
        Dim app = New AppState.App().Load()
        app.BackupManagerWorked = Now.AddDays(-31)
        app.Save()
        Call New BackupManager().Run()
        Assert.Empty(Directory.GetFiles(Log.GetPath()))
    End Sub

    <Fact>
    Public Sub DueDatabaseCopiesAreArchivedByTheTick()
        Schedule(3, 0, -1)
        ' At minute 59 the test waits into the next hour so that CopyHour, set to the current
        ' hour, still matches when the tick runs. For example, at 59:20 it waits 41 seconds and
        ' resumes at minute 0, second 1.
        If Now.Minute = 59 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
        Dim sql = New Config.SQLServer().Load()
        sql.CopyHour = Now.Hour
        ' An interval of one day makes the syncgeneric copy due.
        sql.CopyDays(BdItem.SyncGeneric).DaysOfInterval = 1
        sql.Save()
        World.Database("syncgeneric", "create table T (a int)")

        Call New TimerTick().Work(False)

        Dim folder = Path.Combine(C.Config.ArchivePath, "BD")
        ' The tick leaves a single dated archive in BD holding syncgeneric.bak. Afterwards the
        ' copy is reported as no longer due.
        Assert.Equal({Now.ToString("yyyyMMdd") & ".7z"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName))
        Dim out = World.NewFolder()
        MyZip.ExtractArchive(Path.Combine(folder, Now.ToString("yyyyMMdd") & ".7z"), out)
        Assert.Equal({"syncgeneric.bak"}, Directory.GetFiles(out).Select(AddressOf Path.GetFileName))
        Assert.False(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.SyncGeneric, False))
    End Sub
End Class
