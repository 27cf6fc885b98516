' Installs a new version of an application from a zip file, with progress and tracing along the
' way. Start backs up the app folder and databases, takes the site offline and stops its pool,
' then inside a TransactionScope deletes the old files and extracts the zip. After the scope it
' patches Web.config, runs after-update tasks, moves database backups and compresses and prunes
' old backups. Its Finally block restores the pool pipeline and brings the site back online on
' success and failure alike. UpdateID must be set before the first SetTrace, because it names the
' per-run trace file.
Imports System.IO
Imports System.Data.SqlClient
Imports ChinhDo.Transactions
Imports GalmelioUpdater.API
Imports System.Xml.Linq
Imports System.Linq
Imports System.Transactions
Imports GalmelioMais.Core.Extensions

Public Class Update

    ''' <summary>
    ''' Upper bound for the progress counter; a successful run calls RaiseDescription ten times, so
    ''' progress ends at 10/11.
    ''' </summary>
    Private Const MAX_ACTIONS_COUNT = 11
    ''' <summary>
    ''' Passed to Utils.DeleteDirectory inside the TransactionScope, so the old-file deletions go
    ''' through this transactional manager.
    ''' </summary>
    Private pFileMngr As New TxFileManager
    Private pLastError As String
    ''' <summary>
    ''' Set at the start of Start; names both the temp backup folder and the debug trace file.
    ''' </summary>
    Private UpdateID As String
    ''' <summary>
    ''' Both reset for each run by ResetRunnedTasks.
    ''' </summary>
    Private tasksRunned As Integer
    Private fileStackPath As String

    Public Event ActionChanged(ByVal action As String, ByVal raise As RaiseType)

    Enum RaiseType
        DetailMessage
        ErrorMessage
    End Enum

    Function GetLastError() As String
        Return pLastError
    End Function

    Public Function Start(app As GalmelioMais.Core.Shared.AppItem, ByVal zipVersionFile As String) As Boolean

        RaiseEvent ActionChanged("A preparar ficheiros (potencialmente demorado)", RaiseType.DetailMessage)

        ' The id is the zip name plus a timestamp down to milliseconds, so two runs on the same
        ' zip get different temp folders and trace files.
        UpdateID = "{0}_{1}".FormatWith(zipVersionFile, Now.ToString("yyyyMMddHHmmssfff"))

        pLastError = ""
        ' Must run before the first SetTrace: the empty fileStackPath makes SetTrace build a new
        ' trace path from the fresh UpdateID.
        ResetRunnedTasks()

        SetTrace("install app " + app.GetDescription())

        SetTrace("load cnnstr")
        Dim cfg As New MyXML.Config.Pathes()
        ' This lookup sits outside the Try, so an unknown app throws out of Start instead of
        ' returning False, and the Finally does not run.
        Dim appPath As MyXML.Config.Pathes.ItemPath = cfg.LoadAsDictionary()(app)

        Dim tmpFolder As String = Path.Combine(Path.GetTempPath(), "i9", UpdateID)

        ' May be Nothing; the offline and online steps then skip the app pool and only handle the
        ' offline marker.
        Dim iisApp As IIS.App = IIS.App.Find(appPath.AppPath)

        ' Decides in the Finally whether the temp backup folder is deleted; it becomes True only
        ' after every step has finished.
        Dim backupDone As Boolean = False

        AppManifest.Refresh(appPath.AppPath)

        Try

            StreamsManager.ClearStreamsOn(appPath.AppPath)

            ' The backup runs before the site goes offline. If it fails, the Catch and Finally
            ' still try to bring the app online and remove the partial temp copy.
            BackupApp(appPath.AppPath, tmpFolder)

            SetAppOffline(appPath.AppPath, iisApp)

            ' Any failure inside BackupDataBases is swallowed, so a failed database backup does
            ' not stop the update.
            BackupDataBases(app)

            SetReadOnlyFilesToFalse(appPath.AppPath)

            SetTrace("start transaction")

            Dim timeout As TimeSpan = System.TimeSpan.FromMinutes(New MyXML.Config.Configs().IoTxTimeoutMinutes)

            SetTrace("handle release")

            HandlesManager.Release(appPath.AppPath)

            ' Required joins an ambient transaction or starts a new one, with a timeout taken from
            ' the IoTxTimeoutMinutes setting.
            Using scope = New TransactionScope(TransactionScopeOption.Required, timeout)

                SetTrace("extract manifest.update for new version")
                ' Placed before ReleaseAppFiles so the manifest lookup there runs against a folder
                ' that already holds the new manifest.update.
                MyZip.TryExtractFile(zipVersionFile, appPath.AppPath, "manifest.update")

                SetTrace("scoped file deletion")
                ReleaseAppFiles(appPath.AppPath, app)

                SetNewFiles(appPath.AppPath, zipVersionFile)

                SetTrace("finish transaction")
                ' Without Complete, disposing the scope rolls back the enlisted work.
                scope.Complete()

            End Using

            StreamsManager.ClearStreamsOn(appPath.AppPath)

            SetCompilationPathWebConfig(appPath.AppPath)

            RunAfterUpdate(appPath.AppPath)

            MoveBackupDataBases(tmpFolder)

            ManageAppBackupFiles(tmpFolder, app)

            ' From here on the Finally keeps tmpFolder, because ManageAppBackupFiles has already
            ' compressed or removed it.
            backupDone = True

        Catch ex As Exception

            pLastError = ex.Message

            Dim text As String = ex.ToString

            If ex.Data IsNot Nothing Then

                ' Appends each Data entry as a tab-prefixed "key: value" pair after the stack
                ' text, so the trace file keeps the extra context.
                text += vbCrLf

                Dim key As Object

                For Each key In ex.Data.Keys

                    text += vbTab + key.ToString() + ": " + ex.Data(key).ToString()

                Next

            End If

            SetTrace("ex:" & text)

            RaiseEvent ActionChanged(pLastError, RaiseType.ErrorMessage)

            Log.Write(ex, "Update.Start")

            ' The Finally still runs after this Return, so a failed update still tries to bring
            ' the site back online.
            Return False

        Finally

            ' The pipeline mode is set before the pool is started again in SetAppOnline.
            SetAppPoolPipeline(appPath.AppPath, iisApp)

            SetAppOnline(appPath.AppPath, iisApp)

            If Not (backupDone) Then

                Try

                    ' Only on failure; errors while deleting are ignored.
                    Directory.Delete(tmpFolder, True)

                Catch
                End Try

            End If

        End Try

        Return True

    End Function

    Private Sub BackupDataBases(ByVal app As GalmelioMais.Core.Shared.AppItem)

        SetTrace("backup db")

        RaiseDescription("A fazer cópia de segurança das base de dados")

        Try

            Dim svc As New Service
            ' Every exception from the service is swallowed here.
            svc.Backup(app)

        Catch
        End Try

    End Sub

    Private Sub MoveBackupDataBases(ByVal tmpFolder As String)

        SetTrace("move bak files")

        RaiseDescription("A mover as cópias de segurança das base de dados")

        Try

            Dim m As New MSSQL.Backup.Manager
            ' Passes the current time and the BD subfolder of the temp backup, so the moved files
            ' are later compressed or deleted with that folder.
            m.MoveBakFiles(Now, System.IO.Path.Combine(tmpFolder, "BD"))

        Catch
        End Try

    End Sub

    Private Sub SetReadOnlyFilesToFalse(ByVal appFolder As String)

        SetTrace("clean attribute read only")

        RaiseDescription("A permitir substituição dos ficheiros")

        Try

            For Each filename In Utils.GetFilesRecursive(appFolder, "*.*")

                ' Guards against files that vanish between listing and the loop; any other
                ' exception ends the loop silently.
                If File.Exists(filename) Then

                    Dim fi As New FileInfo(filename)
                    fi.IsReadOnly = False

                End If

            Next

        Catch
        End Try

    End Sub

    Private Sub BackupApp(ByVal appFolder As String, ByVal tmpFolder As String)

        SetTrace("create temp dir")

        Directory.CreateDirectory(tmpFolder)

        SetTrace("backup app files")

        RaiseDescription("A fazer cópia de segurança dos ficheiros")

        'se não apagar a pasta de temporários clonada para todo o lado, naõ copia
        Dim tempFolder As String = Path.Combine(appFolder, "Temp")
        If Directory.Exists(tempFolder) Then
            My.Computer.FileSystem.DeleteDirectory(tempFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        ' Copies the whole app folder, overwriting existing files, into the temp backup folder.
        My.Computer.FileSystem.CopyDirectory(appFolder, tmpFolder, True)

    End Sub

    Private Sub SetAppOffline(ByVal appPath As String, ByVal app As IIS.App)

        SetTrace("set offline app")

        RaiseDescription("A colocar aplicação offline")

        App_Offline.Save(appPath)

        If app IsNot Nothing Then

            SetTrace("stop app pool " + app.AppPoolName)

            app.StopAppPool()

            ' A 5-second pause after stopping the pool, before the database backup and file
            ' changes begin.
            Threading.Thread.Sleep(5000)

        End If

    End Sub

    Private Sub ReleaseAppFiles(ByVal appFolder As String, app As GalmelioMais.Core.Shared.AppItem)

        SetTrace("clean app folder")

        RaiseDescription("A eliminar ficheiros antigos")

        ' Files in the manifest's ToKeep list survive; everything else goes through the
        ' transactional manager.
        Utils.DeleteDirectory(pFileMngr, appFolder, AppManifest.Get(app, appFolder).Files.ToKeep)

    End Sub


    Private Sub SetNewFiles(ByVal appFolder As String, ByVal zipVersionFile As String)

        SetTrace("install new app version")

        RaiseDescription("Atualizar aplicação")

        MyZip.ExtractArchive(zipVersionFile, appFolder)

        ' A 2.5-second pause after extraction before the zip is removed with a plain File.Delete.
        Threading.Thread.Sleep(2500)

        File.Delete(zipVersionFile)

    End Sub

    Private Sub SetCompilationPathWebConfig(ByVal appPath As String)

        Try

            ' Trimming the trailing separator makes GetParent return the real parent:
            ' "D:\sites\app\" becomes "D:\sites\app", its parent is "D:\sites", and compilation
            ' goes to "D:\sites\_compilation".
            Dim hostPath As String = appPath.TrimEnd(IO.Path.DirectorySeparatorChar)

            ' Only applies to web apps that have both Web.config and a bin folder.
            If IO.File.Exists(IO.Path.Combine(hostPath, "Web.config")) = False Then Exit Sub

            If IO.Directory.Exists(IO.Path.Combine(hostPath, "bin")) = False Then Exit Sub

            Dim currDirectory As IO.DirectoryInfo = IO.Directory.GetParent(hostPath)

            Dim configFilename As String = IO.Path.Combine(hostPath, "Web.config")

            Dim compilationPath As String = IO.Path.Combine(currDirectory.FullName, "_compilation")

            Dim configDoc As XDocument = XDocument.Load(configFilename)

            ' First throws if there is no compilation element; the Catch then leaves Web.config
            ' unchanged.
            Dim compilation As XElement = configDoc.Descendants("compilation").First()

            ' SetAttributeValue adds tempDirectory or replaces its current value.
            compilation.SetAttributeValue("tempDirectory", compilationPath)

            configDoc.Save(configFilename)

        Catch
        End Try

    End Sub

    Private Sub RunAfterUpdate(ByVal appFolder As String)

        SetTrace("run afterupdate")

        RaiseDescription("A executar tarefas auxiliares")

        Dim tmpRunner As String = Path.Combine(appFolder, "RunNewAfterUpdate.exe")
        Dim tmpAfterUpdate As String = Path.Combine(appFolder, "AfterUpdate.dll")

        ' The runner takes precedence; the DLL path is used only when no runner exists.
        If File.Exists(tmpRunner) Then

            Using proc As Diagnostics.Process = Process.Start(tmpRunner)
                ' Waits at most 20 seconds; a runner still running then is left in place.
                If proc.WaitForExit(20000) Then File.Delete(tmpRunner)
            End Using

        ElseIf File.Exists(tmpAfterUpdate) Then

            ' An exception here propagates to Start's Catch; otherwise the DLL is deleted
            ' afterwards.
            Utils.ShadowExecute(tmpAfterUpdate, "AfterUpdate", appFolder)
            File.Delete(tmpAfterUpdate)

        End If

    End Sub

    Private Sub SetAppPoolPipeline(ByVal appPath As String, ByVal app As IIS.App)

        Log.Write(appPath, "Update.SetAppPoolPipeline")
        ' The null-conditional lets the log call proceed when no IIS app was found.
        Log.Write(app?.AppPoolName, "Update.SetAppPoolPipeline")

        Try

            Dim hostPath As String = appPath.TrimEnd(IO.Path.DirectorySeparatorChar)

            'validar caminhos para setapppool pipeline
            Dim configFilename As String = IO.Path.Combine(hostPath, "Web.config")

            If IO.File.Exists(configFilename) = False Then Exit Sub

            If IO.Directory.Exists(IO.Path.Combine(hostPath, "bin")) = False Then Exit Sub

            Dim configDoc As XDocument = XDocument.Load(configFilename)

            Log.Write(configDoc?.BaseUri, "Update.SetAppPoolPipeline")

            ' First throws when the element is missing; the Catch below only logs it.
            Dim system_webServer As XElement = configDoc.Descendants("system.webServer").First()

            Log.Write(system_webServer?.BaseUri, "Update.SetAppPoolPipeline")

            ' Used only for the log line below.
            Dim count = (From element In system_webServer.Descendants("handlers").First().Descendants() Select element)?.Count

            Log.Write(count, "Update.SetAppPoolPipeline")

            ' Searches all descendants of the first handlers element. Only exact values count: a
            ' handler with path "*.wgx" and preCondition "integratedMode" switches the pool to
            ' integrated mode, but "integratedMode,runtimeVersionv4.0" would not.
            For Each element In (From elem In system_webServer.Descendants("handlers").First().Descendants() Select elem).ToList()

                'verificar se há schedule de gestão de warehouse, só assim precisa de modo integrado
                'convém fazer uma organização pelo handler mais do que por aqui
                'sem isto, não vai ao bd consultar wgx, que foi migrado

                Dim isWgxEquivalent As Boolean = False
                Dim isIntegratedMode As Boolean = False

                For Each attr As XAttribute In element.Attributes()

                    If attr.Name = "path" Then
                        If attr.Value = "*.wgx" Then
                            isWgxEquivalent = True
                        End If
                    End If

                    If attr.Name = "preCondition" Then
                        If attr.Value = "integratedMode" Then
                            isIntegratedMode = True
                        End If
                    End If

                Next

                If isWgxEquivalent AndAlso isIntegratedMode Then
                    app.SetAppPoolIntegrated()
                End If

            Next

        Catch ex As Exception
            Log.Write(ex, "Update.SetAppPoolPipeline")
        End Try

    End Sub

    Private Sub SetAppOnline(ByVal appPath As String, ByVal app As IIS.App)

        SetTrace("set online app")

        RaiseDescription("A colocar aplicação online")

        Try

            If app IsNot Nothing Then

                SetTrace("start app pool " + app.AppPoolName)
                ' The pool is started before app_offline is removed; failures are only traced, so
                ' Finally never throws from here.
                app.StartAppPool()

            End If

            App_Offline.Delete(appPath)

        Catch ex As Exception

            SetTrace("ex:" + ex.ToString)

        End Try

    End Sub

    Public Sub ManageAppBackupFiles(ByVal tmpFolder As String, ByVal app As GalmelioMais.Core.Shared.AppItem)

        SetTrace("compressing temp files")

        RaiseDescription("A compactar cópias de segurança")

        Try

            Dim KeepBackups As Integer = 0
            Dim appBackupPath As String = Path.Combine(C.Config.TmpPath, app.GetName)

            If Not C.Config.HostedByGalmelio() Then

                ' comprimir a cópia de segurança para o dia de hoje em formato 7z
                Dim tmpZipBackupFilename = "{0}.7z".FormatWith(DateTime.Now.To_yyyymmdd_ZeroPadded())
                Dim tmpZipBackupFile As String = Path.Combine(appBackupPath, tmpZipBackupFilename)

                SetTrace("compress tmp folder")

                ' When hosted, KeepBackups stays 0 and every existing .7z is deleted below;
                ' otherwise the three newest are kept.
                KeepBackups = 3

                MyZip.CompressDirectory(tmpFolder, tmpZipBackupFile)
                Threading.Thread.Sleep(2500)

            End If

            SetTrace("remove old backups and tmp folder")

            ' File names come from a zero-padded yyyymmdd stamp, so descending name order is
            ' newest first.
            Dim bakFiles = Directory.GetFiles(appBackupPath, "*.7z").OrderByDescending(Function(x) x).Skip(KeepBackups).ToList()
            bakFiles.ForEach(Sub(f) SafeFileDelete(f))

            Dim zipFiles = Directory.GetFiles(appBackupPath, "*.zip").ToList()
            zipFiles.ForEach(Sub(f) SafeFileDelete(f))

            ' Keeps the ten trace files that come last in name order.
            Dim txtStackFiles = Directory.GetFiles(appBackupPath, "*.txt").OrderByDescending(Function(x) x).Skip(10).ToList()
            txtStackFiles.ForEach(Sub(f) SafeFileDelete(f))

            ' Removes every subfolder of the app's backup path.
            Dim notbakFolders = Directory.GetDirectories(appBackupPath).ToList()
            notbakFolders.ForEach(Sub(d) SafeDirectoryDelete(d))

            SafeDirectoryDelete(tmpFolder)

        Catch ex As Exception

            SetTrace("ex compressing:" + ex.ToString)
            Log.Write(ex, "Update.CompressThisWorkASync")

        End Try

    End Sub

    Private Shared Sub SafeFileDelete(ByVal path As String)
        Try : IO.File.Delete(path) : Catch : End Try
    End Sub

    Private Shared Sub SafeDirectoryDelete(ByVal path As String)
        Try : IO.Directory.Delete(path, True) : Catch : End Try
    End Sub

    Private Sub ResetRunnedTasks()
        tasksRunned = 0
        fileStackPath = ""
    End Sub

    Private Sub RaiseDescription(ByVal text As String)

        tasksRunned += 1
        If tasksRunned > MAX_ACTIONS_COUNT Then tasksRunned = MAX_ACTIONS_COUNT
        ' The clamp keeps the display at "n/11" even if more steps report than expected.
        RaiseEvent ActionChanged("{0} ({1}/{2})".FormatWith(text, tasksRunned, MAX_ACTIONS_COUNT), RaiseType.DetailMessage)

    End Sub

    Private Sub SetTrace(ByVal trace As String)

        ' Built on first use per run: Log.GetPath()\debug\<UpdateID>.txt, creating the debug
        ' folder if needed.
        If fileStackPath = "" Then
            Dim tmpFolder As String = Path.Combine(Log.GetPath(), "debug")
            If Not Directory.Exists(tmpFolder) Then Directory.CreateDirectory(tmpFolder)
            fileStackPath = Path.Combine(tmpFolder, UpdateID + ".txt")
        End If

        ' Each call opens, appends one line with the current time and the trace text, and closes
        ' the file.
        File.AppendAllLines(fileStackPath, {String.Join(" ", Now, trace)})

    End Sub

End Class
