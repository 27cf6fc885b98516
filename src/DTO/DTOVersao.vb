' Describes one version entry with its assembly, date, file name, update status and app item. The
' app name stays private and is used only by Log, which looks up a path ending in /log.txt under
' that name.
Namespace DTO
''' <summary>
''' DTO para gerir versões.
''' </summary>
Public Class DTOVersao
    Private _App As String

    Public Sub New(ByVal version As String, ByVal assembly As String, ByVal data As String, ByVal file As String, ByVal versaoapp As String, ByVal updateStatus As String, ByVal app As String, ByVal appitem As GalmelioMais.Core.Shared.AppItem)
        Me.Version = version
        Me.Assembly = assembly
        Me.Data = data
        Me.VersaoApp = versaoapp
        Me.File = file
        Me.UpdateStatus = updateStatus
        Me._App = app
        Me.AppItem = appitem
    End Sub

    Public Property Version As String
    Public Property Assembly As String
    Public Property Data As String
    Public Property VersaoApp As String
    Public Property File As String 'O nome do ficheiro 
    Public Property UpdateStatus As String 'Para gravar o estado da actualização

    Public Property AppItem As GalmelioMais.Core.Shared.AppItem
    Public ReadOnly Property Log As String
        Get
            ' Each read of Log creates a new downloader and performs the lookup again. Nothing is
            ' cached.
            Dim client As New WebFileDownloader
            Return client.GetURLRootFolder(Me._App & "/log.txt")

        End Get
    End Property
End Class
End Namespace
