' Handles SQL Server backups for the application's databases and keeps the settings they depend
' on. The SQL instance's default backup directory is read from the registry through the master
' connection. That directory is turned into an administrative UNC share on the server and paired
' with UNC credentials kept encrypted in the SQLServer XML config. BackupDataBase uses that share
' to choose where the .bak file goes and then runs BACKUP DATABASE outside any transaction.
' MoveBakFiles later copies the dated files out to another folder. The sa credentials and the
' per-database copy schedule are read and written in the same config, and each setter reloads it,
' changes its fields and saves it.
Imports System.IO
Imports System.Threading
Imports GalmelioMais.Core
Imports GalmelioMais.Core.[Shared]
Imports GalmelioMais.Core.Extensions
Imports Services.MSSQL.DTO
Imports Services.MSSQL.DTO.SA
Imports Services.MSSQL.DTO.SCHEDULE
Imports Services.MSSQL.DTO.UNC

Namespace MSSQL.Backup

Public Class Manager
    Implements Contracts.ISQLServerBackup

#Region "Contração para o type = Backup"

    ''' <summary>
    ''' Public entry point for the registry lookup. ConnectionString.TrySetTruncaAsOwnerOnMaster
    ''' treats a non-empty result as proof that the master connection works.
    ''' </summary>
    Public Function GetBackupPath() As String Implements Contracts.ISQLServerBackup.GetBackupPath
        Return GetDefaultBackupPath()
    End Function

    Private Function GetDefaultBackupPath() As String
        Try
            ' xp_instance_regread resolves the key for the current named instance and returns one
            ' row, whose "Data" column holds the directory.
            Using table = SQL.Q(BdItem.DraMaster, "EXEC master.dbo.xp_instance_regread 'HKEY_LOCAL_MACHINE', 'Software\Microsoft\MSSQLServer\MSSQLServer', 'BackupDirectory'", SQL.EmptyParam)

                ' No row means the value is not set, reported as "" like every other failure here.
                If table.Rows.Count = 0 Then Return ""

                Return GalmelioMais.Core.Extensions.Data.DataRows.Try(table.Rows(0), "Data")

            End Using

        Catch
            ' Any error, such as no master connection or no permission for the extended procedure,
            ' is swallowed. Callers must treat "" as "unknown".
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The password is stored encrypted, so it must be decrypted with the same CrypTool used by
    ''' SetUNCCredencials.
    ''' </summary>
    Public Function GetUNCCredencials() As UNC.Credencial Implements Contracts.ISQLServerBackup.GetUNCCredencials
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()

        Dim crypt As New CrypTool()
        '---
        Return New UNC.Credencial With {
            .Domain = Config.Domain, .User = Config.User, .Pass = crypt.Decrypt(Config.Pass)
        }
    End Function

    Public Sub SetUNCCredencials(data As UNC.Credencial) Implements Contracts.ISQLServerBackup.SetUNCCredencials
        SetUNCCredencials(data.Domain, data.User, data.Pass)
    End Sub

    ''' <summary>
    ''' An empty domain is stored as "local", so a later GetUNCCredencials never returns an empty
    ''' domain after this setter runs.
    ''' </summary>
    Public Sub SetUNCCredencials(domain As String, user As String, password As String) Implements Contracts.ISQLServerBackup.SetUNCCredencials
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()
        '----
        Dim crypt As New CrypTool()
        '---
        Config.Domain = If(domain = "", "local", domain)
        Config.User = user
        ' Only the password is encrypted; the domain and user stay readable in the config.
        Config.Pass = crypt.Encrypt(password)
        '---
        Config.Save()
    End Sub

    ''' <summary>
    ''' Bundles the stored credentials with the computed share path. Callers may overwrite Path, as
    ''' MoveBakFiles does for local access.
    ''' </summary>
    Public Function GetNetworkAccess() As UNC.Access
        '---
        Dim Credencial = GetUNCCredencials()
        '---
        Return New UNC.Access With {
             .Domain = Credencial.Domain,
             .Pass = Credencial.Pass,
             .User = Credencial.User,
             .Path = GetUNCPath()
        }
    End Function

    ''' <summary>
    ''' For example, server "SRV01" with backup directory "D:\SQLBackups" gives
    ''' "\\SRV01\D$\SQLBackups". An empty backup path yields just "\\SRV01\".
    ''' </summary>
    Public Function GetUNCPath() As String Implements Contracts.ISQLServerBackup.GetUNCPath
        ' Ex: \\local\c$\Backup
        Dim path = GetBackupPath()
        '---
        Dim server = Utils.GetServerName(BdItem.DraMaster)
        '---
        Return "\\{0}\{1}".FormatWith(server, path.Replace(":", "$"))
    End Function

    ''' <summary>
    ''' Returns the full path of the written .bak file, or "" after logging if anything fails.
    ''' </summary>
    Public Function BackupDataBase(ByVal bd As BdItem) As String
        Try
            ' Se não tivermos a connection string da bd, procuramos
            If SQL.GetConnectionString(bd) = "" Then
                ' Fills a missing connection string from the map built out of the installed
                ' Web.config files. The first call here triggers that scan.
                SQL.SetConnectionString(bd, ConnectionString.GetToBdItem()(bd))
            End If

            Dim bdName As String
            bdName = SQL.GetBdName(bd)

            Dim fileName As String

            ' Starts from the fallback file name. It is replaced only if a network session to the
            ' share can be opened with the stored credentials.
            fileName = Utils.GetNameToBakFilesIfCannotWriteOnSQLServer(bdName)

            ' The session exists only to test access and is closed by End Using before BACKUP
            ' runs, since SQL Server itself writes the file.
            Using unc As New UNCAccessWithCredentials()
                '---
                Dim Credencial = GetNetworkAccess()
                '---
                If unc.NetUseWithCredentials(Credencial.Path, Credencial.User, Credencial.Domain, Credencial.Pass) Then
                    fileName = Utils.GetNameToBakFiles(bdName)
                End If
            End Using

            ' O SQLServer tem de ter acesso de escrita sobre o ficheiro
            ' CUIDADO!!! A script do backup NÃO pode estar numa usingTransaction (N_Trans)
            SQL.X_NoTrans(bd, String.Format("BACKUP DATABASE [{0}] TO DISK = '{1}' WITH FORMAT;", bdName.Replace("]", "]]"), fileName.EscapeToSql()), C.Config.QUERY_TIMEOUT, New System.Data.SqlClient.SqlParameter() {SQL.EmptyParam})

            ' Records the time per database only after BACKUP succeeded, because any exception
            ' jumps straight to the Catch.
            Dim sqlLastBAK = New MyXML.AppState.SQLLastBAK().Load()

            sqlLastBAK.LastCopy(bd) = Now

            sqlLastBAK.Save()

            '---
            Return fileName

        Catch ex As Exception
            ' Logs with the database description and falls through to return "".
            Log.Write(ex, "BackupDataBase - " + bd.GetDescription())
        End Try
        '---
        Return ""

    End Function

    ''' <summary>
    ''' Moves backup files whose names start with the date and end with "galmelio-updater.bak" into
    ''' toFolder. Without stored user and password, it reads the local backup directory directly.
    ''' </summary>
    Public Function MoveBakFiles(ByVal fromDate As DateTime, ByVal toFolder As String) As Boolean

        ' The network session stays open through the whole copy loop, so file access below runs
        ' with the share credentials.
        Using unc As New UNCAccessWithCredentials()

            '---
            Dim Credencial = GetNetworkAccess()

            ' Impersonate the user (if user credentials are provided)
            ' Must do this as user having the writing folder permission (otherwise IOExceptionDirectoryNotFound)

            If Credencial.User.Trim() = "" AndAlso Credencial.Pass.Trim() = "" Then
                ' O sql tem acesso 
                ' vamos buscar o path corrente
                Credencial.Path = GetDefaultBackupPath()

            ElseIf Not unc.NetUseWithCredentials(Credencial.Path, Credencial.User, Credencial.Domain, Credencial.Pass) Then
                Log.Write("http://msdn.microsoft.com/en-us/library/windows/desktop/ms681383(v=vs.85).aspx" & vbCrLf & unc.LastError, "MoveBakFiles - LastError")
                Return False
            End If

            ' Files are matched by this zero-padded date prefix, so only backups from fromDate's
            ' day are moved.
            Dim yyyymmdd = fromDate.To_yyyymmdd_ZeroPadded()

            ' Example: "<yyyymmdd>_sales_galmelio-updater.bak" becomes "sales.bak". Underscores
            ' inside the database name are removed too.
            Dim searchPattern = "{0}*{1}".FormatWith(yyyymmdd, Utils.SUFIX_BAK_NAME)

            ' As strings "_" existentes no nome do ficheiro são "espaços" (não se user _ por causa do Like '%_', wwhick is whildcard
            Try

                ' Creates the target folder while the network session is open.
                If Not Directory.Exists(toFolder) Then
                    ' Tenta cria a directoria a partir de um wrapper (eventos impersonificados pelo user)
                    Directory.CreateDirectory(toFolder)
                End If

                ' With local access this lists the registry backup directory; otherwise it lists
                ' the UNC share.
                For Each sourceFilePath In IO.Directory.GetFiles(Credencial.Path, searchPattern)
                    '---
                    Dim fileName = Path.GetFileName(sourceFilePath).Replace("_", "") ' removem-se todos os "_"
                    ' Removes the date prefix after underscores are gone, leaving the database
                    ' name followed by the suffix.
                    fileName = fileName.Replace(yyyymmdd, "")
                    ' Turns the fixed suffix into a plain ".bak", giving "<database>.bak".
                    fileName = fileName.Replace(Utils.SUFIX_BAK_NAME, ".bak")
                    ' O ficheiro fica tal como é em SQL.Net
                    Try
                        ' Overwrite is True, so a file with the same database name already in
                        ' toFolder is replaced.
                        File.Copy(sourceFilePath, Path.Combine(toFolder, fileName), True)
                        ' Waits 5 seconds per file before deleting the source, so moving four
                        ' files takes at least 20 seconds.
                        Thread.Sleep(5000)
                        File.Delete(sourceFilePath)
                    Catch ex2 As Exception
                        ' A failure on one file is logged and the loop continues. The function
                        ' still returns True if only per-file errors occurred.
                        Log.Write(ex2, "MoveBakFiles - Copy - Delete")
                    End Try

                Next

            Catch ex As IO.DirectoryNotFoundException
                ' An unreachable source or target folder returns False. Files already moved before
                ' the error stay moved.
                Log.Write(ex, "MoveBakFiles")
                Return False
            Catch ex As Exception
                Log.Write(ex, "MoveBakFiles")
                Return False
            End Try
            '---
            Return True

        End Using


    End Function

    ''' <summary>
    ''' { get;set } SQL Credencials of user sa
    ''' </summary>
    Public Function GetSACredencials() As SA.SQLSA Implements Contracts.ISQLServerBackup.GetSACredencials
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()

        ' Mirrors GetUNCCredencials: the sa password is decrypted, and the user is read as stored.
        Dim crypt As New CrypTool()
        '---
        Return New SA.SQLSA With {
            .User = Config.SAUser, .Pass = crypt.Decrypt(Config.SAPass)
        }
    End Function

    Public Sub SetSACredencials(credencials As SA.SQLSA) Implements Contracts.ISQLServerBackup.SetSACredencials
        SetSACredencials(credencials.User, credencials.Pass)
    End Sub

    ''' <summary>
    ''' { get;set } SQL Credencials of user sa
    ''' </summary>
    Public Sub SetSACredencials(ByVal user As String, password As String) Implements Contracts.ISQLServerBackup.SetSACredencials
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()
        '----
        Dim crypt As New CrypTool()
        '---
        Config.SAUser = user
        ' Only the password is encrypted before saving.
        Config.SAPass = crypt.Encrypt(password)
        '---
        Config.Save()
    End Sub

    ''' <summary>
    ''' Builds one ItemBD per entry in the config's CopyDays, carrying its interval and the database
    ''' name resolved through SQL.GetBdName.
    ''' </summary>
    Public Function GetScheduleBDsToBackup() As Schedule.Backup Implements Contracts.ISQLServerBackup.GetScheduleBDsToBackup
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()
        '---
        Dim scheduler As New Schedule.Backup With {.Hour = Config.CopyHour, .BDs = New List(Of Schedule.ItemBD)}
        '---
        For Each keyValue In Config.CopyDays
            scheduler.BDs.Add(New Schedule.ItemBD With {.BD = keyValue.Key, .DaysInterval = keyValue.Value.DaysOfInterval, .BDName = SQL.GetBdName(keyValue.Key)})
        Next
        '---
        Return scheduler
    End Function

    ''' <summary>
    ''' Updates only the hour and the DaysOfInterval of the listed databases. CopyDays entries not
    ''' in the schedule keep their current interval.
    ''' </summary>
    Public Sub SetScheduleBdsToBackup(schedule As Schedule.Backup) Implements Contracts.ISQLServerBackup.SetScheduleBdsToBackup
        '---
        Dim Config = New MyXML.Config.SQLServer().Load()
        '---
        Config.CopyHour = schedule.Hour
        '---
        Dim copyDays = Config.CopyDays
        '---
        For Each db In schedule.BDs
            copyDays(db.BD).DaysOfInterval = db.DaysInterval
        Next
        ' Assigns the collection back through the property before Save so the config object stores
        ' the changed intervals.
        Config.CopyDays = copyDays
        '---
        Config.Save()
    End Sub

#End Region


End Class
End Namespace
