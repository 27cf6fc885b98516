' Collects SQL Server connection strings from the Web.config of every application path listed in
' the Pathes config and groups them by server and instance. Load hands each server's strings to
' SQL.AutoAssignConnections. For each server it then tries to point the master connection at it
' with the stored sa credentials. It checks that connection by reading the backup directory. Load
' runs lazily, once, from GetToBdItem or GetToAppItem, which then read the resulting connection
' string for every enum value back from SQL.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.[Shared]
Imports GalmelioMais.Core.Extensions.StringExt

Namespace MSSQL

Public Class ConnectionString


    ''' <summary>
    ''' Database names skipped during the scan. Enumerable.Contains compares with default ordinal,
    ''' case-sensitive string equality.
    ''' </summary>
    Shared ReadOnly BDS_TO_NOT_SEARCH() As String = {
        "truncatura",
        "vencimentos",
        "vencimentosp",
        "schoolsql"
    }

    ''' <summary>
    ''' Set only after the whole loop finishes, so if Load throws partway through, the next call
    ''' scans again.
    ''' </summary>
    Private Shared _AlreadyLoaded As Boolean = False

    ''' <summary>
    ''' A successful TrySetMasterCnn keeps its connection, and a failed one restores the previous
    ''' one. Master therefore ends up on the last server where the check succeeded.
    ''' </summary>
    Private Shared Sub Load()
        For Each keyvalue In GetServersAndConnections()
            '---
            SQL.AutoAssignConnections(keyvalue.Value)

            '---
            TrySetMasterCnn(keyvalue.Key)
        Next
        '---
        _AlreadyLoaded = True

    End Sub

    ''' <summary>
    ''' Keys are the "server\instance" text. Each list holds distinct connection strings for that
    ''' server.
    ''' </summary>
    Private Shared Function GetServersAndConnections() As Dictionary(Of String, List(Of String))

        Dim result As New Dictionary(Of String, List(Of String))

        For Each pathe In New MyXML.Config.Pathes().LoadAsList(True)

            ' Combine handles an AppPath that already ends in a separator, e.g. "C:\App\" gives
            ' "C:\App\Web.config".
            Dim webCfgPath As String = IO.Path.Combine(pathe.AppPath, "Web.config")
            ' Paths without a Web.config are skipped silently.
            If Not IO.File.Exists(webCfgPath) Then
                Continue For ' talvez a aplicação tenha sido desinstalada
            End If

            ' A file that fails to parse is skipped silently. Strings already added from that file
            ' before the error stay in the result.
            Try
                Dim xml = XDocument.Load(webCfgPath)

                ' Takes every element under connectionStrings that has a connectionString
                ' attribute, such as each <add> entry.
                Dim connections = (From x In xml...<connectionStrings>.Descendants()
                                Where x.Attribute("connectionString") IsNot Nothing
                                Select x.@connectionString).ToList()

                ' Also takes the value of the appSettings entry whose key matches
                ' "conexaoutilizadores" case-insensitively.
                connections.AddRange(From x In xml...<appSettings>.Descendants()
                                Where x.Attribute("key") IsNot Nothing AndAlso x.@key.ToLower() = "conexaoutilizadores"
                                Select x.@value)

                ' Removes blank entries, including a missing value attribute from the appSettings
                ' query.
                connections.RemoveAll(Function(x) x.NullOrWhiteSpace)

                '---
                For Each cnn In connections

                    ' Strings without a resolvable database name, or naming a skipped database,
                    ' are dropped before grouping.
                    Dim bdName As String = SQL.GetBdName(cnn)

                    Dim serverWithInstance As String = GetServerNameWithInstance(cnn)

                    If bdName = "" OrElse BDS_TO_NOT_SEARCH.Contains(bdName) Then
                        Continue For ' Não é preciso
                    End If
                    If serverWithInstance = "" Then
                        Continue For
                    End If
                    '---
                    cnn = Replace(cnn, "cnninovaraz", "User Id=trunca; Password=<PASSWORD>;", Compare:=CompareMethod.Text)

                    If Not result.ContainsKey(serverWithInstance) Then
                        result(serverWithInstance) = New List(Of String)
                    End If

                    ' The comparison ignores case, so strings that differ only in case are added
                    ' once, as first written.
                    If result(serverWithInstance).Contains(cnn, StringComparer.OrdinalIgnoreCase) Then
                        Continue For ' neste caso a appItem não é interessante, para fazer o backup
                    End If

                    result(serverWithInstance).Add(cnn)

                Next
            Catch
            End Try
        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns the text after the first "=" in the first ";" segment. "Data
    ''' Source=SRV\SQL2;Database=x" gives "SRV\SQL2", so the server must be the first key in the
    ''' string.
    ''' </summary>
    Public Shared Function GetServerNameWithInstance(ByVal cnnstr As String) As String

        Dim splitBdNameAndServer As String() = cnnstr.Split(";"c)
        If splitBdNameAndServer.Count() < 1 Then Return ""
        Dim splitServerName As String() = splitBdNameAndServer(0).Split("="c)
        If splitServerName.Count() < 2 Then Return ""

        Return splitServerName(1)

    End Function


    ''' <summary>
    ''' Swaps the master connection to a test string built from server, user and password. It keeps
    ''' that string only if the ownership step and backup path check succeed; otherwise it restores
    ''' the previous string.
    ''' </summary>
    Public Shared Function TrySetMasterCnn(ByVal server As String, ByVal user As String, ByVal pass As String) As Boolean

        Dim bdToRestore = BdItem.DraMaster

        Dim toCheckCnnString As String

        toCheckCnnString = "Data Source={0}; Database=master; User Id={1}; Password={2};".FormatWith(server, user, pass)

        ' remmeber previous cnn 
        Dim prevCnn = SQL.GetConnectionString(bdToRestore)

        ' set cnn to check
        SQL.SetConnectionString(bdToRestore, toCheckCnnString)

        ' try similar action
        If TrySetTruncaAsOwnerOnMaster() Then
            Return True
        End If

        ' restore connection
        SQL.SetConnectionString(bdToRestore, prevCnn)

        Return False

    End Function

    ''' <summary>
    ''' Pulls the sa credentials from the backup config and ignores the result, since Load only
    ''' cares about the connection left in place.
    ''' </summary>
    Private Shared Sub TrySetMasterCnn(ByVal server As String)

        Dim bMngr As New Backup.Manager
        Dim credentials = bMngr.GetSACredencials()

        TrySetMasterCnn(server, credentials.User, credentials.Pass)

    End Sub


    ''' <summary>
    ''' Tries two SQL batches that make a fixed database user a db_owner member on master, ignoring
    ''' all errors. Success is judged only by whether the backup directory can then be read.
    ''' </summary>
    Private Shared Function TrySetTruncaAsOwnerOnMaster() As Boolean

        Try
            ' NO SP_ escreve "TRANSAÇÕES" apesar do nome do método

            ' change owner db_owner
            SQL.X_NoTrans(BdItem.DraMaster, "alter authorization on schema::db_owner to dbo " +
            "if exists (select * from dbo.sysusers where name = 'trunca') " +
            "exec dbo.sp_revokedbaccess 'trunca' " +
            "exec dbo.sp_grantdbaccess 'trunca', 'trunca' " +
            "exec sp_addrolemember 'db_owner', 'trunca'", 5, Nothing)

        Catch
            ' Runs without the schema ownership change, with both failures swallowed.
            Try
                ' maybe we are using schemas then
                SQL.X_NoTrans(BdItem.DraMaster, "exec dbo.sp_revokedbaccess 'trunca'; exec dbo.sp_grantdbaccess 'trunca', 'trunca'; exec sp_addrolemember 'db_owner', 'trunca';", 5, Nothing)

            Catch
            End Try
        End Try

        Dim bMngr As New Backup.Manager()
        ' GetBackupPath returns "" on any failure, so a non-empty path confirms the master
        ' connection works.
        Return bMngr.GetBackupPath() <> ""

    End Function

    ''' <summary>
    ''' Maps every BdItem value to its current connection string, which may be "" if nothing was
    ''' assigned.
    ''' </summary>
    Public Shared Function GetToBdItem() As Dictionary(Of BdItem, String)
        '---
        If Not _AlreadyLoaded Then
            Load()
        End If

        Dim result As New Dictionary(Of BdItem, String)

        For Each bd As BdItem In [Enum].GetValues(GetType(BdItem))
            result(bd) = SQL.GetConnectionString(bd)
        Next

        Return result

    End Function


    Public Shared Function GetToAppItem() As Dictionary(Of AppItem, String)
        '---
        If Not _AlreadyLoaded Then
            Load()
        End If

        Dim result As New Dictionary(Of AppItem, String)

        For Each app As AppItem In [Enum].GetValues(GetType(AppItem))
            ' Each application uses the string of its principal database, so apps sharing a
            ' database get the same string.
            Dim bd As BdItem = Utils.GetPrincipalBdItem(app)
            result(app) = SQL.GetConnectionString(bd)
        Next

        Return result

    End Function

End Class

End Namespace
