' Holds shared constants and cached paths for the updater. AppPath works out the folder of the
' entry executable and caches it. The ReadOnly path fields are built from that folder when the
' module is first initialized, and ArchivePath builds on TmpPath. URLs reads absolute URLs from
' root_urls.dat beside the executable, falls back to the canonical URLs, and caches the result.
Imports Services.DTO
Imports System.IO
Imports GalmelioUpdater.API

Namespace C
''' <summary>
''' Constantes e configurações que são partilhadas por todos os utilizadores do serviço.
''' </summary>
Public Module Config
#Region "Definições Gerais"
    Public Const APPLICATION_NAME As String = "GalmelioUpdater"
    Public Const WEB_VersionsFile As String = "versao64.xml"
    Public Const WEB_MyVersionFile As String = "version.xml"
    Public Const QUERY_TIMEOUT As Integer = 1000
    Public Const EMAIL_Geral As String = "geral@empresa.example"
#End Region

#Region "Ficheiros"
    Public Const ConfFileName As String = "configs.xml"
    Public Const File As String = "GalmelioActualizador.zip"
#End Region

#Region "Caminhos e Paths"
    ''' <summary>
    ''' This cache is filled by the first call to URLs. Once it holds entries, the file is not read
    ''' again for the rest of the process.
    ''' </summary>
    Private RootUrls As New List(Of DTOServer)
    Private _AppPath As String = ""
    Public Function URLs() As List(Of DTOServer)
        If RootUrls.Count > 0 Then
            Return RootUrls
        End If
        ' se existir ficheiro com urls, usar todas, caso contrario, usar as canonicas
        Dim urlsFile As String = IO.Path.Combine(AppPath(), "root_urls.dat")
        If IO.File.Exists(urlsFile) Then
            ' Lines that are not well-formed absolute URIs are dropped. If none remain, the
            ' canonical list below is used instead.
            RootUrls = IO.File.ReadAllLines(urlsFile).Where(Function(u) Uri.IsWellFormedUriString(u, UriKind.Absolute)).Select(Function(u) New DTOServer(u)).ToList
        End If
        If RootUrls.Count = 0 Then
            For Each canonicalurl As String In GalmelioUpdater.API.C.CanonicalRootUrls
                RootUrls.Add(New DTOServer(canonicalurl))
            Next
        End If
        Return RootUrls
    End Function
    Public Function AppPath() As String
        If _AppPath = "" Then
            Try
                Dim entryAssembly As String = Reflection.Assembly.GetEntryAssembly.Location
                Dim s() As String = Split(entryAssembly, IO.Path.DirectorySeparatorChar)
                Dim ExeName As String = s(s.Count - 1)
                ' This strips the executable name from its full path and keeps the trailing
                ' separator, e.g. C:\App\Upd.exe gives C:\App\.
                _AppPath = Replace(entryAssembly, ExeName, "")
            Catch ex As Exception
                ' On failure the empty string is returned and nothing is cached, so the next call
                ' tries again.
                Return ""
            End Try
        End If
        Return _AppPath
    End Function
    ''' <summary>
    ''' AppPath ends with a separator, so plain concatenation yields a path inside the application
    ''' folder.
    ''' </summary>
    Public ReadOnly ConfPath As String = String.Concat(AppPath(), ConfFileName)
    Public ReadOnly TmpPath As String = String.Concat(AppPath(), "Tmp", IO.Path.DirectorySeparatorChar)
    Public ReadOnly StatePath As String = String.Concat(AppPath(), "appstate")
    Public ReadOnly ArchivePath As String = String.Concat(TmpPath, "Archive", IO.Path.DirectorySeparatorChar)
    Public Function HostedByGalmelio() As Boolean
        ' The check is case-insensitive and matches only backslash separators.
        Return ConfPath.ToLower.Contains("\clientes\c")
    End Function
#End Region

#Region "Tempo e Inatividade"
    Public Const TickTime As Integer = 3600000 '1hora
    Public Const MinDaysToStartWarningEndLicence As Integer = 15
#End Region

End Module
End Namespace
