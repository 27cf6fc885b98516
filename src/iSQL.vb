' Runs SQL text through the core helpers so that blank input skips the call and any error is
' logged with the query text rather than thrown. Readers then get an empty table, so a failed
' query and one with no rows look alike. S and the schema probes build on Q.
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports System.Data.SqlClient

Public Class iSQL
    Public Shared Function Q(query As String, cnn As String) As DataTable
        Try
            ' A Nothing argument fails on Trim inside the Try and is logged like any other error.
            If cnn.Trim <> "" AndAlso query.Trim <> "" Then
                Return GalmelioMais.Core.SQL.Q(cnn, query, GalmelioMais.Core.SQL.EmptyParam)
            End If
        Catch ex As Exception
            Log.Write(ex, "query:'{0}'".FormatWith(query))
        End Try
        Return New DataTable
    End Function

    Public Shared Sub X(query As String, cnn As String)
        Try
            If query.Trim <> "" AndAlso cnn.Trim <> "" Then
                GalmelioMais.Core.SQL.X(cnn, query, C.Config.QUERY_TIMEOUT, {GalmelioMais.Core.SQL.EmptyParam})
            End If
        Catch ex As Exception
            Log.Write(ex, "query:'{0}'".FormatWith(query))
        End Try
    End Sub

    Public Shared Function S(Of T)(sql As String, cnn As String, ifCant As T) As T
        Using dd = Q(sql, cnn)
            Return dd.FirstCell(Of T)(ifCant)
        End Using
    End Function

    Public Shared Function TableExists(table As String, cnn As String) As Boolean
        ' Checks user tables only (type 'U'); quotes in the name are doubled.
        Dim qr = "select name from sysobjects where type='U' and name = '{0}'".FormatWith(Replace(table, "'", "''"))
        Return Not S(qr, cnn, "").NullOrEmpty
    End Function

    Public Shared Function FieldExists(table As String, field As String, cnn As String) As Boolean
        ' Returns true when any column of that name exists in a table of that name, whatever its
        ' schema.
        Dim qr = "SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(table, "'", "''") & "' AND COLUMN_NAME = '" & Replace(field, "'", "''") & "'"

        Using dt = Q(qr, cnn)
            Return dt.Rows.Count > 0
        End Using
    End Function

End Class
