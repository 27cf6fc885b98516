' Builds backup file names and reads server names for databases. GetNameToBakFiles joins a prefix,
' the database name without spaces and a fixed suffix with underscores. The prefix is either the
' date or just the day of the month, and the shorter one gives a different name when a file with
' the first name already exists. GetServerName parses the host out of a connection string, and
' GetPrincipalBdItem maps each application item to its main database.
Imports System.Xml.Serialization
Imports Services.C.Config
Imports Services.DTO
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.SQL
Imports GalmelioMais.Core.Shared


Namespace MSSQL
Public Class Utils

#Region "Atributos do MSSQL"
    Friend Const SUFIX_BAK_NAME As String = "galmelio-updater.bak"

#End Region

#Region " Métodos Estáticos "
    Friend Shared Function GetNameToBakFiles(ByVal db As String) As String
        Dim prefix As String = Dates.To_yyyymmdd_ZeroPadded(Now)
        Return GetNameToBakFiles(prefix, db)
    End Function
    Friend Shared Function GetNameToBakFilesIfCannotWriteOnSQLServer(ByVal db As String) As String
        'Neste caso, já existe um ficheiro criado por outro utlizador e temos de alterar o nome, para poder continuar o processo.
        Dim prefix As String = Now.Day 'Não há nada que indique qual é o utilizador actual. 
        Return GetNameToBakFiles(prefix, db)
    End Function

    ''' <summary>
    ''' With prefix "7" and db "My Db", the result is "7_MyDb_galmelio-updater.bak".
    ''' </summary>
    Private Shared Function GetNameToBakFiles(ByVal prefix As String, ByVal db As String) As String
        Dim format As String = "{0}_{1}_{2}"
        Return format.FormatWith(prefix, db.Replace(" ", ""), SUFIX_BAK_NAME)
    End Function

    Friend Shared Function GetServerName(ByVal bd As BdItem) As String
        Dim str As String = GetConnectionString(bd)
        Return GetServerName(str)
    End Function
    Friend Shared Function GetServerName(ByVal cnnstr As String) As String
        Dim items() As String = cnnstr.Split(";")
        If items.Count < 1 Then Return ""
        Dim srv() As String = items(0).Split("=")
        ' A first pair with no "=" returns the empty string.
        If srv.Count < 2 Then Return ""
        Dim srvname() As String = srv(1).Split("\")
        If srvname.Count = 0 Then Return ""
        Dim servidor As String = srvname(0).Trim
        If servidor = "." Then Return "127.0.0.1"
        Return servidor
    End Function

    ''' <summary>
    ''' Obtem a base de dados principal de cada app
    ''' </summary>
    Public Shared Function GetPrincipalBdItem(ByVal app As AppItem) As BdItem
        ' Several app items share one database. For example, INO_MEDIA, PRIMARY and INO_TESTES all
        ' map to BdItem.PRIMARY.
        Select Case app
            Case AppItem.INO_MEDIA, AppItem.PRIMARY
                Return BdItem.PRIMARY
            Case AppItem.INO_DOCENTE
                Return BdItem.GIAC
            Case AppItem.INO_SAF
                Return BdItem.SCC
            Case AppItem.INO_SERV_ALT
                Return BdItem.SERV_ALT
            Case AppItem.ALLOWNCE
                Return BdItem.ALLOWNCE
            Case AppItem.INO_CLIENTS_TOKEN
                Return BdItem.CLIENTS_TOKEN
            Case AppItem.BI
                Return BdItem.BI_GALMELIO
            Case AppItem.BI_ADMIN, AppItem.BI_STAGING
                Return BdItem.BI_ADMIN
            Case AppItem.INO_TESTES
                Return BdItem.PRIMARY
            Case AppItem.SHARED_FILES
                Return BdItem.SHARED_FILES
            Case AppItem.MSGWS
                Return BdItem.MSGWS_BD
            Case AppItem.MSG_BACK
                Return BdItem.MSGADMIN_BD
            Case Else
                ' Any other app item returns -1 converted to BdItem, so callers must handle that
                ' value.
                Return -1
        End Select
    End Function

#End Region

End Class
End Namespace
