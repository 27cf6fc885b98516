Imports Services.MyXML

''' <summary>
''' The state file appstate and its timing rules.
''' </summary>
Public Class AppStateTests
    ''' <summary>
    ''' Each test starts in a folder from World.EnterNewFolder, and the appstate and settings files
    ''' are opened there by relative name, so every test expects to begin with them as the code
    ''' first creates them.
    ''' </summary>
    Public Sub New()
        World.EnterNewFolder()
    End Sub

    <Fact>
    Public Sub LogsAreSentEvery30Days()
        ' A newly created state file does not make logs due yet. Moving the last send back exactly
        ' 30 days makes them due. SendedLogs then stamps today's date, which closes the window
        ' again.
        Assert.False(AppStateHelper.CheckIfCanSendLogs())
        Dim log = New AppState.Log().Load()
        log.UltimoEnvio = Now.AddDays(-30)
        log.Save()
        Assert.True(AppStateHelper.CheckIfCanSendLogs())
        AppStateHelper.SendedLogs()
        Assert.False(AppStateHelper.CheckIfCanSendLogs())
        Assert.Equal(Now.Date, New AppState.Log().Load().UltimoEnvio.Date)
    End Sub

    <Fact>
    Public Sub LicenceWarningOnceADay()
        ' Only one licence warning is allowed per day: recording it with UpdateLastLicenceWarning
        ' makes the next check fail.
        Assert.True(AppStateHelper.CheckIfCanSendWarningLicence())
        AppStateHelper.UpdateLastLicenceWarning()
        Assert.False(AppStateHelper.CheckIfCanSendWarningLicence())
    End Sub

    <Fact>
    Public Sub BeforeUpdateRunsOnceForEachNewerVersion()
        Assert.True(AppStateHelper.CheckIfCanRunBeforeUpdate("1.0.0.1"))
        AppStateHelper.BeforeUpdateRunned("1.0.0.1")
        Assert.False(AppStateHelper.CheckIfCanRunBeforeUpdate("1.0.0.1"))
        Assert.True(AppStateHelper.CheckIfCanRunBeforeUpdate("1.0.0.2"))
        Assert.False(AppStateHelper.CheckIfCanRunBeforeUpdate("v2"))
        AppStateHelper.BeforeUpdateRunned("2.10.0.0")
        Assert.True(AppStateHelper.CheckIfCanRunBeforeUpdate("3.0.0.0"))
    End Sub

    <Fact>
    Public Sub SqlCopyIsDueByIntervalAtTheCopyHour()
        Dim sql = New Config.SQLServer().Load()
        ' Setting the copy hour to the current hour leaves the interval as the only thing that
        ' decides.
        sql.CopyHour = Now.Hour
        sql.Save()
        ' Contabilidade: every 15 days; its last copy, yesterday.
        Assert.False(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.Contabilidade, False))
        Dim last = New AppState.SQLLastBAK().Load()
        ' Fifteen days back matches Contabilidade's default 15-day interval, so a copy becomes
        ' due.
        last.LastCopy(BdItem.Contabilidade) = Now.AddDays(-15)
        last.Save()
        Assert.True(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.Contabilidade, False))
        ' Interval 0: only when an app has a new version.
        Assert.False(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.Imagens, False))
        Assert.True(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.Imagens, True))
        ' SyncGeneric: every 3 days, with no copy on record.
        sql.CopyDays(BdItem.SyncGeneric).DaysOfInterval = 3
        sql.Save()
        ' The SyncGeneric record is deleted straight from the XML to simulate a database never
        ' copied; with no record, a copy is due.
        Dim state = XDocument.Load("appstate")
        state.Root.Element("SQLLastBAK").Element("SyncGeneric").Remove()
        state.Save("appstate")
        Assert.True(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.SyncGeneric, False))

        ' The copy hour moves one hour ahead, with Mod 24 wrapping 23 to 0. Even though the
        ' interval has passed, the copy is then no longer due.
        sql.CopyHour = (Now.Hour + 1) Mod 24
        sql.Save()
        Assert.False(AppStateHelper.CheckIfCanMakeSQLBak(BdItem.Contabilidade, False))
    End Sub

    <Fact>
    Public Sub LocalTasksRememberWhenTheyRan()
        Dim tasks As New AppState.LocalTasks()
        Assert.False(tasks.TaskAsRunned("t1"))
        tasks.SetLastRunned("t1", New Date(2026, 3, 4, 5, 6, 7))
        Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), tasks.GetLastRunned("t1"))
        Assert.True(tasks.TaskAsRunned("t1"))
        ' The date is written under one culture and read under another, and it must still
        ' round-trip. Finally restores the thread's culture so that later tests are not affected.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-PT")
            tasks.SetLastRunned("t2", New Date(2026, 3, 4, 5, 6, 7))
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), tasks.GetLastRunned("t2"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' After these writes, the state file's Version element is expected to be 6.
        Assert.Equal("6", XDocument.Load("appstate").Root.Element("Version").Value)
    End Sub
End Class
