' Stand-in for the SQL Server helper of the maker's core library (GalmelioMais.Core). These
' machines have no SQL Server: a connection string's Data Source names a folder on this machine that
' stands for the server, and each database is the SQLite file <database>.db in it (names in lower
' case), run through Mono.Data.Sqlite. The T-SQL forms that the library sends and SQLite lacks are
' rewritten; BACKUP DATABASE copies the database file, by default into the folder's Backup folder.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports GalmelioMais.Core.Shared
Imports Mono.Data.Sqlite

Namespace GalmelioMais.Core

    Public Class SQL

        ''' <summary>
        ''' Stands for "no parameter" in a parameter list.
        ''' </summary>
        Public Shared ReadOnly EmptyParam As New SqlParameter()

        Private Shared ReadOnly Connections As New Dictionary(Of BdItem, String)

        Public Shared Function GetConnectionString(bd As BdItem) As String
            SyncLock Connections
                Dim cnn As String = Nothing
                Return If(Connections.TryGetValue(bd, cnn), cnn, "")
            End SyncLock
        End Function

        Public Shared Sub SetConnectionString(bd As BdItem, cnn As String)
            SyncLock Connections
                Connections(bd) = cnn
            End SyncLock
        End Sub

        Public Shared Function GetBdName(bd As BdItem) As String
            Return GetBdName(GetConnectionString(bd))
        End Function

        ''' <summary>
        ''' The database that a connection string names; "" when it names none.
        ''' </summary>
        Public Shared Function GetBdName(cnn As String) As String
            Return Part(cnn, "Database", "Initial Catalog")
        End Function

        ''' <summary>
        ''' Gives each connection string to the database item of the same name.
        ''' </summary>
        Public Shared Sub AutoAssignConnections(cnns As IEnumerable(Of String))
            For Each cnn In cnns
                Dim name = GetBdName(cnn)
                For Each bd As BdItem In [Enum].GetValues(GetType(BdItem))
                    If String.Equals(bd.ToString(), name, StringComparison.OrdinalIgnoreCase) Then SetConnectionString(bd, cnn)
                Next
            Next
        End Sub

        Public Shared Function Q(bd As BdItem, query As String, ParamArray params() As SqlParameter) As DataTable
            Return Q(GetConnectionString(bd), query, params)
        End Function

        Public Shared Function Q(cnn As String, query As String, ParamArray params() As SqlParameter) As DataTable
            Return Run(cnn, query, True, params)
        End Function

        Public Shared Sub X(bd As BdItem, query As String, ParamArray params() As SqlParameter)
            Run(GetConnectionString(bd), query, True, params)
        End Sub

        Public Shared Sub X(cnn As String, query As String, timeout As Integer, ParamArray params() As SqlParameter)
            Run(cnn, query, True, params)
        End Sub

        ''' <summary>
        ''' Runs the statement outside a transaction, as BACKUP DATABASE needs.
        ''' </summary>
        Public Shared Sub X_NoTrans(bd As BdItem, query As String, timeout As Integer, ParamArray params() As SqlParameter)
            Run(GetConnectionString(bd), query, False, params)
        End Sub

        Private Shared Function Part(cnn As String, ParamArray keys() As String) As String
            Dim builder As New DbConnectionStringBuilder()
            Try
                builder.ConnectionString = If(cnn, "")
            Catch
                Return ""
            End Try
            For Each key In keys
                Dim value As Object = Nothing
                If builder.TryGetValue(key, value) Then Return CStr(value).Trim()
            Next
            Return ""
        End Function

        Private Shared Function ServerFolder(cnn As String) As String
            Dim folder = Part(cnn, "Data Source", "Server", "Address").Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim found = If(folder = "", Nothing, OnDisk(IO.Path.GetFullPath(folder)))
            If found Is Nothing OrElse Not IO.Directory.Exists(found) Then
                Throw New InvalidOperationException("A network-related error occurred: the server '" & folder & "' was not found.")
            End If
            Return found
        End Function

        ''' <summary>
        ''' The path as it stands on disk, each part matched ignoring case, as SQL Server's server and
        ''' database names are; Nothing when there is none.
        ''' </summary>
        Private Shared Function OnDisk(path As String) As String
            If path = "" OrElse IO.File.Exists(path) OrElse IO.Directory.Exists(path) Then Return path
            Dim parent = OnDisk(IO.Path.GetDirectoryName(path))
            If parent Is Nothing OrElse Not IO.Directory.Exists(parent) Then Return Nothing
            Return IO.Directory.GetFileSystemEntries(parent).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), IO.Path.GetFileName(path), StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function BackupFolder(server As String) As String
            Return IO.Path.Combine(server, "Backup")
        End Function

        Private Shared Function Run(cnn As String, query As String, inTransaction As Boolean, params() As SqlParameter) As DataTable
            Dim server = ServerFolder(cnn)
            Dim result As New DataTable()

            If Regex.IsMatch(query, "\bxp_instance_regread\b.*'BackupDirectory'", RegexOptions.IgnoreCase) Then
                IO.Directory.CreateDirectory(BackupFolder(server))
                result.Columns.Add("Value")
                result.Columns.Add("Data")
                result.Rows.Add("BackupDirectory", BackupFolder(server))
                Return result
            End If

            Dim backup = Regex.Match(query, "^\s*BACKUP\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+TO\s+DISK\s*=\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            If backup.Success Then
                Dim source = DatabaseFile(server, backup.Groups(1).Value.Replace("]]", "]"))
                Dim target = IO.Path.Combine(BackupFolder(server), backup.Groups(2).Value.Replace("''", "'").Replace("\"c, IO.Path.DirectorySeparatorChar))
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                IO.File.Copy(source, target, True)
                Return result
            End If

            Using connection As New SqliteConnection("Data Source=" & DatabaseFile(server, GetBdName(cnn)) & ";Version=3;FailIfMissing=True")
                connection.Open()
                Using transaction = If(inTransaction, connection.BeginTransaction(), Nothing),
                      command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = ToSqlite(query)
                    For Each p In If(params, {})
                        If p Is Nothing OrElse p Is EmptyParam Then Continue For
                        command.Parameters.Add(New SqliteParameter(p.ParameterName, If(p.Value, DBNull.Value)))
                    Next
                    Using reader = command.ExecuteReader()
                        For i = 0 To reader.FieldCount - 1
                            result.Columns.Add(reader.GetName(i), GetType(Object))
                        Next
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            result.Rows.Add(values)
                        End While
                    End Using
                    If transaction IsNot Nothing Then transaction.Commit()
                End Using
            End Using
            Return result
        End Function

        Private Shared Function DatabaseFile(server As String, database As String) As String
            Dim file = OnDisk(IO.Path.Combine(server, database & ".db"))
            If database = "" OrElse Not IO.File.Exists(file) Then
                Throw New InvalidOperationException("Cannot open database """ & database & """ requested by the login.")
            End If
            Return file
        End Function

        ''' <summary>
        ''' The T-SQL forms that the library sends, in SQLite's words.
        ''' </summary>
        Private Shared Function ToSqlite(query As String) As String
            Dim sql = query
            Dim top = Regex.Match(sql, "\bselect\s+top\s+(\d+)\b", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = sql.Substring(0, top.Index) & "select" & sql.Substring(top.Index + top.Length)
                sql = sql.TrimEnd().TrimEnd(";"c) & " limit " & top.Groups(1).Value
            End If
            sql = Regex.Replace(sql, "^\s*delete\s+(?!from\b)", "delete from ", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b(dbo\.)?sysobjects\b", "(select name, 'U' as type from sqlite_master where type = 'table')", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\.COLUMNS\b", "(select m.name as TABLE_NAME, p.name as COLUMN_NAME from sqlite_master m join pragma_table_info(m.name) p where m.type = 'table')", RegexOptions.IgnoreCase)
            Return sql
        End Function

    End Class

End Namespace
