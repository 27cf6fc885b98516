' Keeps each licensed application's key in a database table in step with a licence web service.
' The first public call builds the app-to-table map and then refreshes every mapped app. For each
' app, the key fetched online is compared with the stored one from GetKey and written back through
' SetKey, which inserts or updates. GetKeyFromWebService returns only keys that LicenseWeb judges
' valid, so a failed lookup yields an empty string and the stored keys stay. CheckLicenceDate
' separately compares versions and warns when expiry is near.
Imports AppHelper
Imports Services.GalmelioLicensesWS
Imports System.ServiceModel

Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Collections
Imports MSSQLCNNSTR = Services.MSSQL.ConnectionString

Public Class Licence
    Private Class LicenceStructure
        Public Property TABLE As String
        Public Property [Value] As String
        Public Property Versao As String
    End Class
    ''' <summary>
    ''' Maps each app to its table, key column and optional version column; it is Nothing until
    ''' EnsureStructure runs, and an app absent from it counts as unlicensed.
    ''' </summary>
    Private Shared gAllLicenceTables As Dictionary(Of AppItem, LicenceStructure)

    Private Shared Sub InicializeLicenceTables()
        gAllLicenceTables = New Dictionary(Of AppItem, Licence.LicenceStructure)()
        gAllLicenceTables(AppItem.InovarAlunos) = New LicenceStructure() With {.[TABLE] = "D_LicencaWeb", .[Value] = "Licenca"}
        gAllLicenceTables(AppItem.InovarProfissional) = New LicenceStructure() With {.[TABLE] = "D_LicencaWeb", .[Value] = "Licenca", .Versao = "Versao"}
        gAllLicenceTables(AppItem.InovarPAA) = New LicenceStructure() With {.[TABLE] = "PAA_Licenca", .[Value] = "LicencaValue", .Versao = "Versao"}
    End Sub

    ''' <summary>
    ''' The map is assigned before refreshing because the refresh calls GetKey and SetKey, which
    ''' re-enter here; with the field already set, that nested call returns at once instead of
    ''' recursing.
    ''' </summary>
    Private Shared Sub EnsureStructure()
        If gAllLicenceTables IsNot Nothing Then
            Return
        End If
        InicializeLicenceTables()
        RefreshAllLicenses()
    End Sub
    Private Shared Sub RefreshAllLicenses()
        Try
            Dim e = New MyXML.Config.Escola().Load()
            For Each _appItem As AppItem In gAllLicenceTables.Keys
                Dim v = New AppHelper.Policy(_appItem).GetLocalMajorVersion

                Dim value = IIf(_appItem = AppItem.InovarProfissional, e.NomeImpressaoProfissional, e.NomeImpressao)

                Dim key = GetKeyFromWebService(_appItem, value, e.NIF, v)

                Dim currKey = GetKey(_appItem, v)

                Try
                    ' A blank key from the service is discarded by SetKey, so a failed lookup
                    ' keeps the stored key; write errors are ignored so the remaining apps still
                    ' refresh.
                    If currKey <> key Then
                        SetKey(_appItem, v, key)
                    End If
                Catch
                End Try
            Next

        Catch ex As Exception
            Log.Write(ex, "Licence.RefreshAllLicenses")
        End Try


    End Sub

    Public Shared Function GetIfAppHasLicence(app As AppItem) As Boolean
        EnsureStructure()
        Return gAllLicenceTables.ContainsKey(app)
    End Function

    Public Shared Function GetKey(app As AppItem, majorVersion As Integer) As String
        If Not GetIfAppHasLicence(app) Then
            Return ""
        End If
        Dim landstructure = gAllLicenceTables(app)
        ' Example: InovarAlunos gives "select top 1 Licenca from D_LicencaWeb"; InovarProfissional
        ' with majorVersion 5 appends " where cast(Versao as int) >= 5 order by Versao", picking
        ' the lowest stored version not below 5.
        Dim sql = "select top 1 {0} from {1}".FormatWith(landstructure.[Value], landstructure.TABLE)
        If Not landstructure.Versao.NullOrEmpty Then
            sql &= " where cast({0} as int) >= {1} order by {0}".FormatWith(landstructure.Versao, majorVersion)
        End If
        Return iSQL.S(sql, MSSQLCNNSTR.GetToAppItem()(app), "")
    End Function

    Public Shared Sub SetKey(app As AppItem, majorVersion As Integer, key As String)
        If key.NullOrWhiteSpace Then
            Return
        End If

        If Not GetIfAppHasLicence(app) Then
            Return
        End If

        Dim landstructure = gAllLicenceTables(app)

        Dim dValues = New Dictionary(Of String, String)

        If Not landstructure.[Value].NullOrEmpty Then
            dValues(landstructure.[Value]) = "'{0}'".FormatWith(Replace(key, "'", "''"))
        End If
        If Not landstructure.Versao.NullOrEmpty Then
            dValues(landstructure.Versao) = "'{0}'".FormatWith(majorVersion)
        End If


        Dim cnn = MSSQLCNNSTR.GetToAppItem()(app)

        ' The row for this version decides the path: none found means insert with creation stamps,
        ' otherwise update the row holding the current key with modification stamps.
        Dim currkey = GetKey(app, majorVersion)

        If currkey.NullOrEmpty Then
            dValues("CreatedBy") = "'InovarUpdater'"
            dValues("CreatedOn") = "getdate()"


            ' Keys and Values enumerate in matching order, so columns and literals line up, e.g.
            ' InovarPAA, version 3, key abc inserts into PAA_Licenca (LicencaValue, Versao,
            ' CreatedBy, CreatedOn) values ('abc', '3', ..., getdate()).
            iSQL.X("insert into {0} ({1}) values ({2})".FormatWith(landstructure.TABLE, dValues.Keys.ToCsv, dValues.Values.ToCsv), cnn)
        Else
            dValues("ModifiedBy") = "'InovarUpdater'"
            dValues("ModifiedOn") = "getdate()"
            iSQL.X("update {0} set {1} where cast({2} as varchar(8000)) = '{3}'".FormatWith(landstructure.TABLE, dValues.Select(Function(x) "{0} = {1}".FormatWith(x.Key, x.Value)).ToCsv, landstructure.[Value], Replace(currkey, "'", "''")), cnn)
        End If

    End Sub

    Public Shared Function GetKeyFromWebService(app As AppItem, escola As String, nif As String, majorVersion As Integer) As String
        Try
            Dim ws = New LicensesSoapClient()
            ws.Endpoint.Address = New System.ServiceModel.EndpointAddress(LicenseWeb.ServiceUrl)
            ' The cast assumes the configured binding is a BasicHttpBinding; Transport mode needs
            ' an https endpoint address.
            CType(ws.Endpoint.Binding, BasicHttpBinding).Security.Mode = BasicHttpSecurityMode.Transport
            Dim key = ws.GetLicenseData(CInt(app), escola, nif, majorVersion)
            Dim lic = New LicenseWeb(key)
            If lic.LicenseState = LicenseWeb.State.Valid Then
                Return key
            End If
        Catch ex As Exception
            Log.Write(ex, "GetKeyFromWebService")
        End Try
        Return ""
    End Function

    Public Shared Sub SetKeyToBDByWebService(app As AppItem, escola As String, nif As String, majorVersion As Integer)
        Try
            Dim lKey = GetKeyFromWebService(app, escola, nif, majorVersion)
            If lKey = "" Then
                Return
            End If

            ' Stores the key under the version carried by the licence itself, not under the
            ' requested majorVersion.
            Dim lic = New LicenseWeb(lKey)
            SetKey(app, lic.Version, lKey)

        Catch ex As Exception
            Log.Write(ex, "SetLicenseToBDByWebService")
        End Try
    End Sub


    Public Shared Function CheckLicenceDate(majorOnlineAppVersion As Integer, majorLicenceVersion As Integer, endDate As Date, app As AppItem) As Boolean
        ' Zero means the licence names no version, so the comparison below passes.
        If majorLicenceVersion = 0 Then
            majorLicenceVersion = majorOnlineAppVersion
        End If
        Dim __resp = majorOnlineAppVersion >= majorLicenceVersion

        ' Example: an end date ten days ahead gives 10 and shows the warning; a past date is
        ' negative and one three weeks out exceeds 15, so neither warns. The warning never alters
        ' the returned result.
        Dim days As Long = DateDiff(DateInterval.Day, Now, endDate)

        Dim __showw = days >= 0 AndAlso days <= 15

        If __showw Then
            Dim w As New WarningUs()
            w.LicencaAExpirar(app.GetDescription, endDate)
        End If


        Return __resp
    End Function


End Class
