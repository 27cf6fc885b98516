Imports System.IO
Imports GalmelioMais.Core.Shared

''' <summary>
''' A task of InovarProfissional: notes in ran.txt, beside its assembly, the SyncGeneric connection
''' it was given.
''' </summary>
Public Class MarkTask
    Implements ITaskGalmelio

    Private _connections As Dictionary(Of BdItem, String)

    Public ReadOnly Property Application As AppItem Implements ITaskGalmelio.Application
        Get
            Return AppItem.InovarProfissional
        End Get
    End Property

    Public Sub SetupDataConnections(connections As Dictionary(Of BdItem, String)) Implements ITaskGalmelio.SetupDataConnections
        _connections = connections
    End Sub

    Public Sub Run() Implements ITaskGalmelio.Run
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(GetType(MarkTask).Assembly.Location), "ran.txt"), _connections(BdItem.SyncGeneric) & vbLf)
    End Sub
End Class

''' <summary>
''' Run as the updater's new AutoUpdate.exe: leaves autoupdate.txt in the current folder.
''' </summary>
Public Module AutoUpdate
    Public Sub Main()
        File.WriteAllText("autoupdate.txt", "ran")
    End Sub
End Module

Namespace Global
    ''' <summary>
    ''' An after-update step: its constructor gets the app's folder and leaves afterupdate.txt there.
    ''' </summary>
    Public Class AfterUpdate
        Public Sub New(folder As String)
            File.WriteAllText(Path.Combine(folder, "afterupdate.txt"), "ran")
        End Sub
    End Class

    ''' <summary>
    ''' The updater's before-update step: leaves beforeupdate.txt in the folder it is given.
    ''' </summary>
    Public Class BeforeUpdate
        Public Sub New(folder As String)
            File.AppendAllText(Path.Combine(folder, "beforeupdate.txt"), "ran" & vbLf)
        End Sub
    End Class
End Namespace
