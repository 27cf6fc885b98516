Imports GalmelioMais.Core
Imports Services.MSSQL

''' <summary>
''' Database backups, connection strings and DB versions, the Log table's archive, over
''' the SQL Server stand-in.
''' </summary>
Public Class DatabaseTests
    Public Sub New()
        World.Enter()
    End Sub

    <Fact>
    Public Sub AppBackupWritesTodaysBakFilesThatMoveToTheirFolder()
        Dim backupFolder = Path.Combine(World.SqlServer, "Backup")
        ' Creates the inovarprofissional database with one row holding 42. That lets the moved
        ' .bak be opened as SQLite to confirm its contents.
        World.Database("inovarprofissional", "create table T (a int)", "insert into T values (42)")

        ' Backing up the app is expected to write one .bak for each of its three databases, named
        ' with today's date, the database name and a fixed suffix.
        Call New Service().Backup(AppItem.InovarProfissional)

        Dim today = Now.ToString("yyyyMMdd")
        Assert.Equal({today & "_cadernetaalunoinovar_galmelio-updater.bak", today & "_inovarmaisfinance_galmelio-updater.bak", today & "_inovarprofissional_galmelio-updater.bak"},
                     Directory.GetFiles(backupFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
        Dim target = Path.Combine(World.NewFolder(), "BD")
        ' MoveBakFiles empties the backup folder and puts each file in the target under just its
        ' database name plus ".bak".
        Assert.True(New Backup.Manager().MoveBakFiles(Now, target))
        Assert.Empty(Directory.GetFiles(backupFolder))
        Dim moved = Path.Combine(target, "inovarprofissional.bak")
        Assert.True(File.Exists(moved))
        Using copy As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & moved), command = copy.CreateCommand()
            copy.Open()
            command.CommandText = "select a from T"
            Assert.Equal(42L, command.ExecuteScalar())
        End Using
        ' The backup must also record a last-copy time within the past minute.
        Assert.True(New MyXML.AppState.SQLLastBAK().Load().LastCopy(BdItem.InovarProfissional) > Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub BackupOfAMissingDatabaseFailsAndIsNotRecorded()
        Dim manager As New Backup.Manager()
        ' GIAC has no database, so BackupDataBase gives an empty string and no copy dated today is
        ' recorded.
        Assert.Equal("", manager.BackupDataBase(BdItem.GIAC))
        Assert.NotEqual(Now.Date, New MyXML.AppState.SQLLastBAK().Load().LastCopy(BdItem.GIAC).Date)
    End Sub

    <Fact>
    Public Sub SharesCredentialsAndScheduleAreKeptEncrypted()
        Dim manager As New Backup.Manager()
        ' The UNC path joins "\\" and the server name with the full local path of the backup
        ' folder.
        Assert.Equal("\\" & World.SqlServer & "\" & Path.Combine(World.SqlServer, "Backup"), manager.GetUNCPath())

        ' An empty domain is stored as "local". Passwords never appear in plain text in
        ' configs.xml, yet the getters give them back as they were set.
        manager.SetUNCCredencials("", "backup", "s3cret")
        manager.SetSACredencials("sa", "p@ss")
        Dim stored = XDocument.Load("configs.xml").Root.Element("SQLServer")
        Assert.Equal("local", stored.Element("Domain").Value)
        Assert.DoesNotContain("s3cret", stored.ToString())
        Assert.Equal("s3cret", manager.GetUNCCredencials().Pass)
        Assert.Equal("p@ss", manager.GetSACredencials().Pass)

        ' The schedule lists each database with its name. Changing the hour and the SyncGeneric
        ' interval and saving it writes both into the SQLServer settings.
        Dim schedule = manager.GetScheduleBDsToBackup()
        Assert.Equal("inovarprofissional", schedule.BDs.Single(Function(b) b.BD = BdItem.InovarProfissional).BDName)
        schedule.Hour = 2
        schedule.BDs.Single(Function(b) b.BD = BdItem.SyncGeneric).DaysInterval = 3
        manager.SetScheduleBdsToBackup(schedule)
        Assert.Equal(3, New MyXML.Config.SQLServer().Load().CopyDays(BdItem.SyncGeneric).DaysOfInterval)
        Assert.Equal(2, manager.GetScheduleBDsToBackup().Hour)
    End Sub

    <Fact>
    Public Sub ConnectionStringsComeFromTheAppsWebConfig()
        ' Each BdItem maps to the connection string taken from the installed app's web.config.
        ' GIAC, which has none, maps to an empty string.
        Dim byBd = ConnectionString.GetToBdItem()
        Assert.Equal(World.ConnectionStringOf("syncgeneric"), byBd(BdItem.SyncGeneric))
        Assert.Equal("", byBd(BdItem.GIAC))
        Assert.Equal("master", SQL.GetBdName(BdItem.DraMaster))
        Assert.Equal(World.SqlServer, ConnectionString.GetServerNameWithInstance(byBd(BdItem.SyncGeneric)))
        ' The server name includes any instance part after the backslash. A string with no server
        ' key gives an empty string.
        Assert.Equal("srv\inst", ConnectionString.GetServerNameWithInstance("Server=srv\inst;Database=x"))
        Assert.Equal("", ConnectionString.GetServerNameWithInstance("Database"))
    End Sub

    <Fact>
    Public Sub QueriesRunThroughTheStandIn()
        Dim cnn = World.ConnectionStringOf("syncgeneric")
        World.Database("syncgeneric")
        ' X runs statements and Q returns a table. S returns the first value, or the given default
        ' (here -1) when there is no row.
        iSQL.X("create table Pessoa (Id int, Nome varchar(50))", cnn)
        iSQL.X("insert into Pessoa values (1, 'Ana'); insert into Pessoa values (2, null)", cnn)
        Assert.Equal(2, iSQL.Q("select * from Pessoa", cnn).Rows.Count)
        Assert.Equal("Ana", iSQL.S("select top 1 Nome from Pessoa order by Id", cnn, ""))
        Assert.Equal("?", iSQL.S("select top 1 isnull(Nome, '?') from Pessoa order by Id desc", cnn, ""))
        Assert.Equal(-1, iSQL.S("select Id from Pessoa where Id = 9", cnn, -1))
        Assert.True(iSQL.TableExists("Pessoa", cnn))
        Assert.False(iSQL.TableExists("Ninguem", cnn))
        Assert.True(iSQL.FieldExists("Pessoa", "Nome", cnn))
        Assert.False(iSQL.FieldExists("Pessoa", "Idade", cnn))
        ' A failing statement is logged, and gives an empty table.
        Assert.Equal(0, iSQL.Q("select * from Ninguem", cnn).Rows.Count)
        Assert.Contains("Ninguem", File.ReadAllText(Path.Combine(Log.GetPath(), "log.txt")))
        iSQL.X("delete Pessoa where Id = 1", cnn)
        Assert.Equal(1, iSQL.Q("select * from Pessoa", cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub AppVersionIsTheHighestRowOfItsTable()
        ' The highest version is expected to be 2.0, with its CreatedOn shown as day-month-year
        ' with dashes. The row with nulls is ignored. Apps that have no version table give "n\a".
        World.Database("escola", "create table D_VersaoWeb (Versao varchar(20), CreatedOn datetime)",
                       "insert into D_VersaoWeb values ('1.9', '2026-01-02 03:04:05')",
                       "insert into D_VersaoWeb values ('1.10', '2026-05-06 07:08:09')",
                       "insert into D_VersaoWeb values ('2.0', '2026-07-08 09:10:11')",
                       "insert into D_VersaoWeb values (null, null)")
        Dim version = Services.Version.GetVersion(AppItem.Web_Principal)
        Assert.Equal("2.0", version.Version)
        Assert.Equal("08-07-2026", version.CreatedOn)
        Assert.Equal("n\a", Services.Version.GetVersion(AppItem.WebPE).Version)
        Assert.Equal("n\a", Services.Version.GetVersion(AppItem.Instalador_Caderneta).Version)
        Assert.Equal("Ver", Services.Version.GetTableName(AppItem.Sinc_Sonae_SNCP_OLD).Version)
    End Sub

    <Fact>
    Public Sub OldLogRowsMoveToDatedArchives()
        ' Two rows are three months old and one is current. Only the two old rows should leave the
        ' table.
        Dim old = Now.AddMonths(-3)
        World.Database("syncgeneric", "create table Log (PK_Log integer, CreatedOn datetime, Message text)")
        World.Insert("syncgeneric", "Log", 3, Now.ToString("yyyy-MM-dd HH:mm:ss"), "new")
        World.Insert("syncgeneric", "Log", 1, old.ToString("yyyy-MM-dd HH:mm:ss"), "old one")
        World.Insert("syncgeneric", "Log", 2, old.ToString("yyyy-MM-dd HH:mm:ss"), "old two")
        ' As in a process where nothing loaded the connection strings yet, with the app that names the database.
        World.InstallApp(AppItem.InovarProfissional, World.MainApp)
        ' Clears the cached SyncGeneric connection string and resets the private _AlreadyLoaded
        ' flag through reflection. That forces the task to reload the strings from the app just
        ' installed.
        SQL.SetConnectionString(BdItem.SyncGeneric, "")
        GetType(ConnectionString).GetField("_AlreadyLoaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        Dim task As New BuildXmlsLog()
        Assert.Equal(5, task.HourToRun)
        Assert.True(task.Run())

        ' The old rows are packed into an archive named after their day, in yyyyMMdd form, under
        ' ArchivePath/Logs. The staging folder of the same name is removed afterwards.
        Dim archive = Path.Combine(C.Config.ArchivePath, "Logs", old.ToString("yyyyMMdd") & ".7z")
        Assert.True(File.Exists(archive))
        Assert.False(Directory.Exists(Path.ChangeExtension(archive, Nothing).TrimEnd("."c)))
        Dim extracted = World.NewFolder()
        MyZip.ExtractArchive(archive, extracted)
        ' Each archived row becomes a file named after its PK_Log value, so row 2's message is in
        ' 2.xml. Only row 3 stays in the database.
        Assert.Contains("old two", File.ReadAllText(Path.Combine(extracted, "2.xml")))
        Assert.Equal({3L}, iSQL.Q("select PK_Log from Log", World.ConnectionStringOf("syncgeneric")).Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Sub
End Class
