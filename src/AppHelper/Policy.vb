Imports GalmelioUpdater.API
Imports Services

Namespace Global.AppHelper
''' <summary>
''' What the update may do for one app, from its installed version (the manifest in its folder), its
''' online version and its licence.
''' </summary>
Public Class Policy
    Private ReadOnly _app As AppItem

    Public Sub New(app As AppItem)
        _app = app
    End Sub

    ''' <summary>
    ''' The major number of the installed version; 0 when the app's folder has no manifest.
    ''' </summary>
    Public Function GetLocalMajorVersion() As Integer
        Return MajorOf(InstalledVersion())
    End Function

    ''' <summary>
    ''' True when the online version is newer than the installed one and the licence lets it be
    ''' downloaded.
    ''' </summary>
    Public ReadOnly Property CanBeTransfered As Boolean
        Get
            Dim online = MyXML.Web.Load(_app).Assembly
            Dim installed = InstalledVersion()
            If Utils.GetVersion(online) <= Utils.GetVersion(installed) Then Return False
            Return New TimerTick().CanDownload(_app, MajorOf(installed), MajorOf(online))
        End Get
    End Property

    Private Function InstalledVersion() As String
        Dim item = New MyXML.Config.Pathes().LoadAsList().Find(Function(x) x.App = _app)
        If item Is Nothing OrElse item.AppPath = "" Then Return ""
        Return AppManifest.Get(_app, item.AppPath).Version
    End Function

    Private Shared Function MajorOf(version As String) As Integer
        Dim major As Integer
        Integer.TryParse(version.Split("."c)(0), major)
        Return major
    End Function
End Class
End Namespace
