Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Dates
Imports GalmelioMais.Core.Shared
Imports Services.MyXML
Imports Services.MyXML.Web
Imports System.Transactions
Imports GalmelioUpdater.API
Imports Services.MyXML.Config
Imports System.ServiceProcess
Imports System.IO
Imports Services.MyXML.Config.Pathes

''' <summary>
''' Drives one update cycle per call: Work runs the whole maintenance sequence and WorkByApp runs
''' the check-and-install path for a single application. The application map that
''' CheckForNewVersionsAndUpdateCache builds is later read by InstalaNovasVersoes.
''' </summary>
Public Class TimerTick

    ''' <summary>
    ''' The lock is Shared, so Work and WorkByApp never overlap, even when they are called on
    ''' different TimerTick instances.
    ''' </summary>
    Private Shared _lockObj As New Object
    Public Sub Work(force As Boolean)
        SyncLock _lockObj
            ' The BeforeUpdate step runs first, so it comes ahead of any updater replacement or
            ' application install in the same cycle.
            RunUpdaterBeforeUpdate()

            ' When UpdateUpdater has replaced AutoUpdate.exe and started it, it returns True and
            ' the rest of this cycle is skipped.
            If UpdateUpdater() Then Exit Sub
            RunLogsBackupManager()

            ' SQL backups run only when the configuration does not mark the installation as
            ' hosted.
            If Not C.Config.HostedByGalmelio Then
                'For now, do not do it on the hosted service
                RunSQLBackups()
            End If

            UpdateApplications(force)

            Using iso As New Isolated(Of TaskUtilities)
                Dim utilities As TaskUtilities = iso.Instance
                ' Passes the current hour (0-23), so only the tasks that match this tick's hour
                ' are executed.
                utilities.ExecuteInstalledAndSchedulledTasksByName(DateAndTime.Now.Hour)
            End Using

            TaskUrlsFile.CallAllUrls()

            RunLocalTasks()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Backs up each configured database, moves the .bak files into ArchivePath\BD\, then packs
    ''' every .bak under that folder into one dated .7z and deletes the originals.
    ''' </summary>
    Private Sub RunSQLBackups()
        Dim sqlConfig As New MyXML.Config.SQLServer
        sqlConfig = sqlConfig.Load()

        Dim sqlManager As New MSSQL.Backup.Manager
        Dim backupPath = C.Config.ArchivePath & "BD" & IO.Path.DirectorySeparatorChar

        ' Iterates every BdItem value. A database is backed up only if CopyDays has a key for it
        ' and AppStateHelper allows a backup now.
        For Each dbToBackup As BdItem In [Enum].GetValues(GetType(BdItem))
            If Not sqlConfig.CopyDays.ContainsKey(dbToBackup) Then Continue For

            If Not AppStateHelper.CheckIfCanMakeSQLBak(dbToBackup, False) Then Continue For

            sqlManager.BackupDataBase(dbToBackup)
            sqlManager.MoveBakFiles(DateAndTime.Now, backupPath)
        Next
        Try
            ' The search is recursive, so .bak files left in subfolders by earlier runs go into
            ' today's archive too.
            Dim bakFiles = Utils.GetFilesRecursive(backupPath, "*.bak")
            ' If no .bak files are found, the method returns here and no empty archive is created.
            If bakFiles.Count = 0 Then Exit Sub

            Threading.Thread.Sleep(3000)
            ' The archive is named after today's zero-padded date plus ".7z".
            MyZip.CompressFiles(backupPath & DateAndTime.Now.To_yyyymmdd_ZeroPadded & ".7z", bakFiles)

            Threading.Thread.Sleep(3000)
            ' The .bak files are deleted only after CompressFiles returns. Any exception is logged
            ' instead of propagating out of Work.
            bakFiles.ForEach(Sub(x) File.Delete(x))
        Catch ex As Exception
            Log.Write(ex, "TimerTick.RunSQLBackups()")
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the given application. Frequencia 0 installs whatever the check returned without
    ''' asking. Any other value sends a notice, and only Frequencia 1 supplies a download folder.
    ''' </summary>
    Public Sub WorkByApp(appToUpdate As AppItem)
        SyncLock _lockObj
            Dim newVersions = CheckForNewVersionsAndUpdateCache(appToUpdate)
            Dim onlineCfgs As New MyXML.Config.Configs
            onlineCfgs = onlineCfgs.Load
            Select Case onlineCfgs.Frequencia
                Case 0
                    'Never Ask => Install silently
                    InstalaNovasVersoes(newVersions, False)
                Case Else
                    If newVersions.Count > 0 Then
                        Dim emailPath As String
                        'Inform via email or by GUI
                        emailPath = If(onlineCfgs.Frequencia = 1, onlineCfgs.Caminho, "")
                        AvisaHaNovasVersoes(emailPath, newVersions)
                    End If
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Downloads BeforeUpdate.dll next to the application and runs its "BeforeUpdate" entry only if
    ''' AppStateHelper allows this file version. The DLL is deleted afterwards either way.
    ''' </summary>
    Private Sub RunUpdaterBeforeUpdate()
        Dim FileName As String = "BeforeUpdate.dll"
        Dim filePath As String = Path.Combine(C.Config.AppPath, FileName)

        Dim wfd As New WebFileDownloader
        ' If the download fails, the method returns before the delete, so only a downloaded DLL is
        ' ever cleaned up.
        If Not wfd.DownloadByUpdater(FileName, filePath) Then Exit Sub
        Dim rVersion As String = FileVersionInfo.GetVersionInfo(filePath).FileVersion

        If AppStateHelper.CheckIfCanRunBeforeUpdate(rVersion) Then
            Utils.ShadowExecute(filePath, "BeforeUpdate", C.Config.AppPath)
            ' Marks this version as run through AppStateHelper, once the DLL has been executed.
            AppStateHelper.BeforeUpdateRunned(rVersion)
        End If
        File.Delete(filePath)
    End Sub

    Private Sub RunLogsBackupManager()
        Dim logsBackupManager As New BackupManager
        logsBackupManager.Run()
    End Sub

    ''' <summary>
    ''' Compares the remote updater version with the local GalmelioUpdater.exe. If the remote one is
    ''' newer (and not a beta that the configuration refuses), it replaces AutoUpdate.exe and starts
    ''' it, returning True.
    ''' </summary>
    Private Function UpdateUpdater() As Boolean
        Dim webUpdaterInfo As New MyXML.WebUpdater
        webUpdaterInfo = webUpdaterInfo.Load

        If Not webUpdaterInfo.CanRead Then Return False

        Dim webUpdaterFileName = webUpdaterInfo.Assembly
        ' Both versions are turned into Doubles by Utils.GetVersion so they can be compared with
        ' ">".
        Dim wVersion As Double = Utils.GetVersion(webUpdaterFileName)


        Dim lUpdaterFile = C.Config.AppPath & "GalmelioUpdater.exe"
        ' Stays empty when the local updater file does not exist.
        Dim lUpdaterVersion As String = ""
        If File.Exists(lUpdaterFile) Then
            Dim pVI = FileVersionInfo.GetVersionInfo(lUpdaterFile)
            lUpdaterVersion = pVI.FileVersion
        End If
        Dim lVersion As Double = Utils.GetVersion(lUpdaterVersion)

        Dim wfd As New WebFileDownloader

        Dim cfg = New MyXML.Config.Configs().Load()

        If wVersion > lVersion Then
            If webUpdaterInfo.Beta AndAlso Not cfg.DownloadBetasVersion Then
                Return False
            End If

            ' AutoUpdate.exe está em uso. O update tem de ser feito por outra aplicação:
            Dim AutoUpdateExe = Path.Combine(C.Config.AppPath(), "AutoUpdate.exe")

            ' Download da nova versão do updater
            Dim tmp = AutoUpdateExe & "_"
            ' The download goes to a sibling file ending in "_", so the existing AutoUpdate.exe is
            ' replaced only after a successful download.
            If Not wfd.DownloadByUpdater("AutoUpdate.exe", tmp) Then
                Return False
            End If

            File.Delete(AutoUpdateExe)
            File.Move(tmp, AutoUpdateExe)

            ' Está auto atualizado: Marca o motivo:
            AppStateHelper.SetIsBeenUpdated(AutoUpdaterCalled.S)

            ' Preparar o motivo como argumento do processo:
            Dim psi As New ProcessStartInfo(AutoUpdateExe)
            psi.UseShellExecute = False
            psi.RedirectStandardError = True
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            psi.CreateNoWindow = True
            psi.ErrorDialog = False
            psi.WindowStyle = ProcessWindowStyle.Hidden

            ' E corre-o:
            System.Diagnostics.Process.Start(psi)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Installs forced updates straight away. The remaining updates are handled only on the
    ''' configured weekday and hour, and are either installed silently or announced.
    ''' </summary>
    Private Sub UpdateApplications(force As Boolean)
        Dim onlineCfgs As New MyXML.Config.Configs
        onlineCfgs = onlineCfgs.Load

        ' Frequencia 3 turns off this whole routine.
        If onlineCfgs.Frequencia = 3 Then Exit Sub

        Dim newVersions = CheckForNewVersionsAndUpdateCache
        If newVersions.Count = 0 Then
            Exit Sub
        End If


        InstalaNovasVersoes(newVersions, True)
        ' With force, every pending app is installed immediately, not only the forced ones. The
        ' schedule checks below can then still act on the same list.
        If force Then
            InstalaNovasVersoes(newVersions, False)
        End If


        Dim h As Integer = DateAndTime.Now.Hour
        ' On hosted installations between 01:00 and 07:59, Horas is overwritten with the current
        ' hour, so the hour check below always passes at those times.
        If C.Config.HostedByGalmelio And h > 0 And h < 8 Then onlineCfgs.Horas = h
        ' DayOfWeek counts Sunday as 0, so Dias uses 1-7. On a Monday (DayOfWeek 1) only Dias 0 or
        ' 2 go on.
        If Not (onlineCfgs.Dias = 0 OrElse onlineCfgs.Dias = DateAndTime.Now.DayOfWeek + 1) Then Exit Sub
        ' Horas -1 means any hour. Otherwise it must equal the current hour.
        If Not (onlineCfgs.Horas = -1 OrElse onlineCfgs.Horas = h) Then Exit Sub

        If onlineCfgs.Frequencia = 0 Then
            'Atualiza silenciosamente
            InstalaNovasVersoes(newVersions, False)
        Else
            Dim emailPath As String
            'Inform via email or by GUI
            emailPath = If(onlineCfgs.Frequencia = 1, onlineCfgs.Caminho, "")
            AvisaHaNovasVersoes(emailPath, newVersions)
        End If
    End Sub

    ''' <summary>
    ''' Maps each app path to its AppItem. It is rebuilt by CheckForNewVersionsAndUpdateCache and
    ''' read by InstalaNovasVersoes, so the check must run before any install.
    ''' </summary>
    Private _appbypath As Dictionary(Of String, AppItem)

    ''' <summary>
    ''' Returns, for each app that passes the filters, its path mapped to one download URL per
    ''' configured server. An app gets an entry whenever its policy allows transfer, and no version
    ''' comparison happens in this method.
    ''' </summary>
    Public Function CheckForNewVersionsAndUpdateCache(Optional appToUpdate As AppItem = AppItem.UNDEFINED) As Dictionary(Of String, List(Of String))

        Dim d As New Dictionary(Of String, List(Of String))
        '                     AppPath    AvailableMirrors
        _appbypath = New Dictionary(Of String, AppItem)
        Dim webVersions = Web.Load(Utils.Get_URLXMLVersionsPath())
        ' Returns an empty map (and leaves _appbypath empty) when the remote version data cannot
        ' be read.
        If Not CanRead() Then Return d

        For Each appInfo As Pathes.ItemPath In New Pathes().LoadAsList(True)
            ' Apps with negative enum values are skipped.
            If CInt(appInfo.App) < 0 Then Continue For
            If appToUpdate <> AppItem.UNDEFINED AndAlso appToUpdate <> appInfo.App Then Continue For

            SetCurrentRemoteVersionOnLocalApp(appInfo)

            Dim p As New AppHelper.Policy(appInfo.App)
            If Not p.CanBeTransfered Then Continue For

            Dim localVersion As WebItem = Web.Load(appInfo.App)

            ' Example: servers "s1" and "s2", AppName "X" and File "x.zip" give ["s1/X/x.zip",
            ' "s2/X/x.zip"]. The list order is the order in which mirrors are tried.
            d(appInfo.AppPath) = (From server In C.Config.URLs() Select String.Join("/", {server.URL, appInfo.AppName, localVersion.File})).ToList
            _appbypath(appInfo.AppPath) = appInfo.App
        Next

        Return d
    End Function

    Private Sub SetCurrentRemoteVersionOnLocalApp(appInfo As Pathes.ItemPath)
        Dim wI As WebItem = Web.Load(appInfo.App)

        Dim p = wI.Assembly.Split(".")
        If p.Count <> 4 Then Exit Sub
        Dim uS As New Server
        uS.SetAppVersion(p(0), p(1), p(2), p(3), wI.Log, appInfo.AppPath)
    End Sub

    ''' <summary>
    ''' Optionally downloads each app's file into downloadPath, then sends a single notice email
    ''' saying whether files were downloaded.
    ''' </summary>
    Private Sub AvisaHaNovasVersoes(downloadPath As String, data As Dictionary(Of String, List(Of String)))
        If data.Count = 0 Then Exit Sub

        Dim downloaded As Boolean = False

        If downloadPath <> "" Then
            If Not Directory.Exists(downloadPath) Then Directory.CreateDirectory(downloadPath)

            Dim wfd As New WebFileDownloader
            For Each item In data
                ' Mirrors are tried in order. After the first successful download for an app, the
                ' remaining mirrors for that app are skipped.
                For Each iUrl In item.Value.Where(Function(x) x <> "")
                    Dim l = downloadPath
                    Dim a = iUrl.Split("/")
                    ' The local file name is the last URL segment appended to downloadPath, so
                    ' downloadPath needs its trailing separator.
                    If a.Length > 0 Then l &= a(a.Length - 1)
                    Try
                        File.Delete(l)
                    Catch
                    End Try
                    If wfd.Download(iUrl, l) Then
                        downloaded = True
                        Exit For
                    End If
                Next
            Next
        End If

        Dim m As String = "Há novas versões disponíveis"
        If downloaded Then m &= vbCrLf & "Ficheiro(s) descarregado(s) para: '" & downloadPath & "'."

        SendEmail(m)
    End Sub

    ''' <summary>
    ''' For each app, downloads its package into TmpPath\&lt;app name&gt;\ from the first mirror
    ''' that works and hands it to Update.Start. Failures are reported by email, and successes are
    ''' passed to WarningUs.
    ''' </summary>
    Private Sub InstalaNovasVersoes(data As Dictionary(Of String, List(Of String)), updateOnlyIfForced As Boolean)
        If data.Count = 0 Then Exit Sub
        Dim warningUs As New WarningUs
        Dim localVersion As Utils.InfoVersion
        Dim downloaded = False
        Dim wfd As New WebFileDownloader
        Dim successfulApps As New List(Of AppItem)
        For Each item In data
            Dim currApp = _appbypath(item.Key)
            ' With updateOnlyIfForced, apps whose remote UpdateStatus is not Forcada are skipped.
            If updateOnlyIfForced AndAlso Not Web.Load(currApp).UpdateStatus = UpdateType.Forcada Then Continue For
            downloaded = True
            Dim tmp As String = C.Config.TmpPath & currApp.GetName() & IO.Path.DirectorySeparatorChar
            Dim pcFile = ""
            If Not Directory.Exists(tmp) Then Directory.CreateDirectory(tmp)
            For Each iUrl In item.Value.Where(Function(x) x <> "")
                ' pcFile keeps the last attempted path, so if every mirror fails, Start is given
                ' the last mirror's file name.
                pcFile = tmp & iUrl.Split("/").Last

                Try
                    File.Delete(pcFile)
                Catch ex As Exception
                    Log.Write(ex)
                End Try

                If wfd.Download(iUrl, pcFile) Then
                    Exit For
                End If
            Next
            Dim UpdateRegistered = New Update
            If Not UpdateRegistered.Start(currApp, pcFile) Then
                SendErrorEmail(item.Key, pcFile, UpdateRegistered.GetLastError())
            Else
                successfulApps.Add(currApp)
            End If
        Next

        ' downloaded becomes True as soon as any app passes the filter, whether or not its
        ' download succeeded.
        If downloaded Then
            'await for everything be updated, and then start new version
            CheckForNewVersionsAndUpdateCache()
            ' Show GUI if everything is officialy updated
            localVersion = Utils.GetGUIVersion()
            warningUs.UpdatedApps(successfulApps.ToArray)
        End If
    End Sub

    Private Sub SendErrorEmail(app As String, fileName As String, erro As String)
        Dim escola As New MyXML.Config.Escola
        escola = escola.Load
        Dim m As String = String.Format(vbCrLf & _
                                        "Não foi possível instalar a nova versão para: '{0}'." & vbCrLf & _
                                        "Pedimos desculpa pelo incómodo, mas terá de o fazer manualmente." & vbCrLf & _
                                        "O ficheiro descarregado encontra-se em: '{1}'" & vbCrLf & vbCrLf & _
                                        "Mensagem: {2}", app, fileName, erro)
        ' Hosted installations always send errors to a fixed support address. Otherwise an email
        ' goes out only if the school has opted into warnings, and it goes to the school's
        ' responsible contacts.
        If C.Config.HostedByGalmelio Then
            ' Se estiver hospedado, mandar email para:
            Email.Send(New String() {"updater@mail.example"}, "Galmelio Atualizador", m, Nothing)
        ElseIf escola.RecebeAvisos Then
            ' Se estiver na Escola e quiser avisos, mandar email para
            Email.Send(escola.EmailsResp, "Galmelio Atualizador", m, Nothing)
        End If
    End Sub

    Private Sub SendEmail(msg As String)
        Dim escola As New MyXML.Config.Escola
        escola = escola.Load
        If escola.RecebeAvisos Then
            Email.Send(escola.EmailsResp, "Galmelio Atualizador", msg, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Apps without a licence can always be downloaded. For licensed apps the answer depends on the
    ''' web licence state, and every state except Invalid also re-registers the key through the web
    ''' service.
    ''' </summary>
    Friend Function CanDownload(app As AppItem, Version As Integer, majorOnlineVersion As Integer) As Boolean
        If Not Licence.GetIfAppHasLicence(app) Then
            Return True
        End If

        Dim allow As Boolean = False
        Dim licensedToMe As New LicenseWeb(Licence.GetKey(app, Version))
        Dim myEscola = (New MyXML.Config.Escola).Load
        Dim name = myEscola.NomeImpressao
        If app = AppItem.ProMove Then
            ' ProMove licences are matched against the professional print name, not the ordinary
            ' one.
            name = myEscola.NomeImpressaoProfissional
        End If

        Select Case licensedToMe.LicenseState
            Case LicenseWeb.State.TemporallyValid
                Dim currentDate As Date = DateAndTime.Now
                ' A temporary licence whose end date has already passed is refused before the date
                ' check is reached.
                If licensedToMe.StateEndDate <= currentDate Then
                    allow = False
                Else
                    allow = Licence.CheckLicenceDate(majorOnlineVersion, licensedToMe.Version, licensedToMe.StateEndDate, app)
                End If
                Licence.SetKeyToBDByWebService(app, name, myEscola.NIF, majorOnlineVersion)

            Case LicenseWeb.State.Invalid
                allow = False

            Case LicenseWeb.State.Valid
                ' A Valid licence also has to match the installed version, the school's NIF and
                ' the print name, in addition to passing the date check.
                allow = licensedToMe.Version = Version AndAlso licensedToMe.NIFEscola = myEscola.NIF AndAlso licensedToMe.SchoolName = name AndAlso
                        Licence.CheckLicenceDate(majorOnlineVersion, licensedToMe.Version, licensedToMe.StateEndDate, app)
                Licence.SetKeyToBDByWebService(app, name, myEscola.NIF, majorOnlineVersion)

            Case LicenseWeb.State.NotVerifyable
                allow = False
                Licence.SetKeyToBDByWebService(app, name, myEscola.NIF, majorOnlineVersion)
        End Select

        Return allow
    End Function

    Private Sub RunLocalTasks()
        Dim r As New LocalTasks
        r.Run()
    End Sub
End Class
