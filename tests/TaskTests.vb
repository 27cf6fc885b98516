Imports GalmelioMais.Core

''' <summary>
''' The apps' task plug-ins, URL tasks, local tasks, the .NET 4.8 check.
''' </summary>
Public Class TaskTests
    ''' <summary>
    ''' The main app's bin folder, where the plug-in assembly is put so LoadInstalledTasks finds its
    ''' task.
    ''' </summary>
    Private ReadOnly _bin As String = Path.Combine(World.MainApp, "bin")

    Public Sub New()
        World.Enter()
        World.InstallApp(AppItem.InovarProfissional, World.MainApp)
        Directory.CreateDirectory(_bin)
        ' The plug-in exe is copied in as a dll, overwriting any earlier copy. ran.txt is deleted
        ' so a test starts with no trace of an earlier run.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalmelioTasks.exe"), Path.Combine(_bin, "GalmelioTasks.dll"), True)
        File.Delete(Path.Combine(_bin, "ran.txt"))
    End Sub

    <Fact>
    Public Sub AppTasksRunInTheirOwnDomainAtTheirHours()
        Assert.Equal({Tuple.Create(AppItem.InovarProfissional, "Plugin.MarkTask")},
                     TaskUtilities.LoadInstalledTasks().Select(Function(t) Tuple.Create(t.Item1, t.Item2.FullName)))

        Using iso As New Isolated(Of TaskUtilities)
            ' With no schedule.dat, a call at hour 5 writes a default schedule with hour 4 for the
            ' task and runs nothing.
            iso.Instance.ExecuteInstalledAndSchedulledTasksByName(5)
        End Using
        Assert.Equal({"Plugin.MarkTask:4"}, File.ReadAllLines("schedule.dat"))
        Assert.False(File.Exists(Path.Combine(_bin, "ran.txt")))

        ' Here the schedule has one line for hour 15 and one malformed line. At hour 5 the task
        ' still does not run, and the bad line raises no error.
        File.WriteAllText("schedule.dat", "Plugin.MarkTask:15" & vbLf & "bad line" & vbLf)
        Using iso As New Isolated(Of TaskUtilities)
            iso.Instance.ExecuteInstalledAndSchedulledTasksByName(5)
        End Using
        Assert.False(File.Exists(Path.Combine(_bin, "ran.txt")))

        ' A comma-separated hour list that includes 5 makes the task run. The task receives the
        ' syncgeneric connection string named in the main app's Web.config.
        File.WriteAllText("schedule.dat", "Plugin.MarkTask:3,5,15" & vbLf)
        Using iso As New Isolated(Of TaskUtilities)
            iso.Instance.ExecuteInstalledAndSchedulledTasksByName(5)
        End Using
        Assert.Equal(World.ConnectionStringOf("syncgeneric"), File.ReadAllText(Path.Combine(_bin, "ran.txt")).Trim())
    End Sub

    <Fact>
    Public Sub ScheduleFileSkipsIncompleteLines()
        ' Only a:1 and a:3:4 have both a name and an hour. The later a line wins, and its value is
        ' the text between the first and second colon, 3.
        File.WriteAllText("schedule.dat", "a:1" & vbLf & ":2" & vbLf & "b:" & vbLf & "c" & vbLf & "a:3:4" & vbLf)
        Dim schedules = New TaskSchedulesFileDictionary().LoadDictionary()
        Assert.Equal({"a"}, schedules.Keys)
        Assert.Equal("3", schedules("a"))
    End Sub

    <Fact>
    Public Sub UrlTasksKeepValidAddressesAndAreCalled()
        Dim url = World.ServerUrl & "task-" & Guid.NewGuid().ToString("N")
        ' Duplicates, an ftp address and a non-URL go in, and only one copy of the http URL is
        ' kept.
        TaskUrlsFile.Persist(New List(Of String) From {url, url, "ftp://x.example/", "not a url"})
        Assert.Equal({url}, TaskUrlsFile.Load())
        TaskUrlsFile.CallAllUrls()
        Dim called = False
        ' The request may reach the server after CallAllUrls returns, so the server's log is
        ' polled for up to about five seconds.
        For i = 1 To 50
            SyncLock World.Requests
                called = World.Requests.Contains("GET " & New Uri(url).AbsolutePath)
            End SyncLock
            If called Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(called)
    End Sub

    <Fact>
    Public Sub LocalTasksRunAtTheirHourOnly()
        Call New LocalTasks().Run()
        ' The local task is marked as run only when this happens during hour 5, so the expected
        ' value depends on the clock.
        Assert.Equal(Now.Hour = 5, New MyXML.AppState.LocalTasks().TaskAsRunned("7A97B52B-667D-40BA-A8F9-75EA2B92CC5F"))
    End Sub

    <Fact>
    Public Sub DotNet48IsFoundInTheRegistry()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
            ' Writes the release value that EnsureDotNet48 reads. The test passes as long as the
            ' check throws nothing.
            key.SetValue("Release", 528040)
        End Using
        FrameworkChecker.EnsureDotNet48()
    End Sub
End Class
