' Reports the installed database version of each application. A lazily built map ties every
' AppItem to the table and columns that record its version. GetVersion looks that table up, reads
' every row through the app's SQL connection string, and returns the highest version with its
' creation date formatted as day/month/year. Whenever there is nothing to read, a TheVersion with
' "n\a" in both fields is returned instead of throwing: an unmapped app, an empty schema, a
' missing table, or no rows.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Collections
Imports GalmelioMais.Core.Extensions.Data

Public Class Version

    ''' <summary>
    ''' Stays Nothing until the first GetTableName call fills it. Entries built with a bare New
    ''' TableSchema mean the app has no version table.
    ''' </summary>
    Private Shared gAllVersionTables As Dictionary(Of AppItem, TableSchema)

    Private Shared Sub InicializeVersionTables()

        gAllVersionTables = New Dictionary(Of AppItem, TableSchema)
        gAllVersionTables(AppItem.Instalador_Caderneta) = New TableSchema With {.Version = "Versao", .Table = "D_VersaoCaderneta", .CreatedOn = "CreatedOn"}
        ' These empty schemas have Table = "", which GetVersion treats as having no version.
        gAllVersionTables(AppItem.Instalador_BasicoSecundario) = New TableSchema
        gAllVersionTables(AppItem.Instalador_Pre_Escolar) = New TableSchema
        gAllVersionTables(AppItem.Instalador_Nivel_Elementar) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Instalador_Formador_Tec) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Instalador_Atec) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Sonae_Profij) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Sonae_BasicoSecundario) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Sonae_Pre_Escolar) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Sonae_Formador_Tec) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Sonae_SNCP_OLD) = New TableSchema With {.Version = "Ver", .Table = "Versao", .CreatedOn = "Hora"}
        gAllVersionTables(AppItem.Sinc_Sonae_Nivel_Elementar) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Sinc_Profij) = New TableSchema With {.Version = "Versao", .Table = "D_VersaoProfij", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Web_Principal) = New TableSchema With {.Version = "Versao", .Table = "D_VersaoWeb", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Web_Secundario) = New TableSchema With {.Version = "Versao", .Table = "D_VersaoWeb", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.AccessUpgrade) = New TableSchema With {.Version = "VersaoBD", .Table = "Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.Galmelio_AD) = New TableSchema With {.Version = "Versao", .Table = "D_Versao", .CreatedOn = "CreatedOn"}
        gAllVersionTables(AppItem.WebPE) = New TableSchema
    End Sub

    ''' <summary>
    ''' Apps absent from the map get a fresh empty TableSchema instead of a KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetTableName(app As AppItem) As TableSchema
        If gAllVersionTables Is Nothing Then InicializeVersionTables()
        Return gAllVersionTables.Try(app, New TableSchema)
    End Function


    Public Shared Function GetVersion(app As AppItem) As TheVersion
        Dim tbl = GetTableName(app)
        ' Checks run from cheapest to dearest: the schema first, then whether the table exists,
        ' and only then the query.
        If tbl.Table = "" Then Return New TheVersion()

        Dim conStr = MSSQL.ConnectionString.GetToAppItem()(app)
        If Not iSQL.TableExists(tbl.Table, conStr) Then Return New TheVersion()

        Dim existsCreatedOn = tbl.CreatedOn <> ""
        ' Every row is read, and the highest version is picked below.
        Dim Query = "SELECT " &
            "{0} MajorDotMinor, " &
            "{2} CreatedOnDate FROM {1}"

        ' For example, Instalador_Caderneta gives "SELECT Versao MajorDotMinor, CreatedOn
        ' CreatedOnDate FROM D_VersaoCaderneta". With no CreatedOn column, GETDATE() stands in, so
        ' CreatedOnDate is the current server time.
        Query = Query.FormatWith(tbl.Version,
                                 tbl.Table,
                                 If(existsCreatedOn, tbl.CreatedOn, "GETDATE()"))


#Disable Warning
        Using dt = iSQL.Q(Query, conStr)
#Enable Warning
            If dt.Rows.Count = 0 Then Return New TheVersion()
            ' Versions compare part by part as numbers: "2.0" ranks above "1.10", and "1.10" above
            ' "1.9". NULL versions rank lowest.
            Dim row = dt.Rows.Cast(Of DataRow).OrderByDescending(Function(r) String.Join(".", r.Try("MajorDotMinor").Split("."c).Select(Function(p) p.PadLeft(10, "0"c)))).First()

            Dim CreatedOn As Object = row.Item("CreatedOnDate")
            Dim dat As String = "n\a"
            ' A NULL date leaves the placeholder "n\a" in place.
            If Not CreatedOn Is DBNull.Value Then
                dat = Extensions.Dates.To_ddmmyyyy_ZeroPadded(CDate(CreatedOn))
            End If

            Return New TheVersion With {.Version = row.Try("MajorDotMinor"),
                                        .CreatedOn = dat}
        End Using
    End Function

    ''' <summary>
    ''' Both properties default to "n\a", so any early return shows that placeholder.
    ''' </summary>
    Public Class TheVersion
        Public Property Version As String = "n\a"
        Public Property CreatedOn As String = "n\a"
    End Class
    ''' <summary>
    ''' Holds SQL identifiers that are inserted unquoted into the query text. An empty Table means
    ''' there is no version to read.
    ''' </summary>
    Public Class TableSchema
        Public Property Table As String = ""
        Public Property Version As String = ""
        Public Property CreatedOn As String = ""
    End Class
End Class
