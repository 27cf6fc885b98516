Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.Shared
Imports System.IO

Public Class BuildXmlsLog
    Implements LocalTasks.ImLocalTasks

    Private ReadOnly LOGS_PATH As String = Path.Combine(C.Config.ArchivePath, "Logs")

    Private Sub Build()
        If Not System.IO.Directory.Exists(LOGS_PATH) Then
            System.IO.Directory.CreateDirectory(LOGS_PATH)
        End If

        MoveFromDBToDisk()

        CompressDateFolders()
    End Sub


    Private Sub MoveFromDBToDisk()
        Dim toRemove As List(Of DTO), inList As String

        ' When nothing in this process loaded the connection strings yet, look SyncGeneric's up.
        If SQL.GetConnectionString(BdItem.SyncGeneric) = "" Then SQL.SetConnectionString(BdItem.SyncGeneric, MSSQL.ConnectionString.GetToBdItem()(BdItem.SyncGeneric))

        'Do it in blocks of 1000
        Do
            'Get the files to move
            Using dt = SQL.Q(BdItem.SyncGeneric, "select top 1000 * from Log order by CreatedOn", SQL.EmptyParam)
                toRemove = New List(Of DTO)

                'Oldest first: stop at the first log that is not old enough
                For Each dr As DataRow In dt.Rows
                    Dim logItem As New DTO(dr)

                    'Lets do it at 2 months 
                    If logItem.CreatedOnDate > Now.AddMonths(-2) Then Exit For

                    toRemove.Add(logItem)
                Next

                'ATÉ Mais Velozes e Furiosos!
                If toRemove.Count = 0 Then Exit Do

                'Prepare a list for the delete
                inList = String.Join(",", (From item In toRemove Select item.PK))

                'Write the logs keeping the date structure
                toRemove.ForEach(Sub(l) SaveSingleLog(l))

                'Remove the logs
                SQL.X(BdItem.SyncGeneric, $"delete Log where PK_Log in ({inList})", SQL.EmptyParam)

                ' Keep on moving 1000+
                If toRemove.Count < 1000 Then Exit Do
            End Using
        Loop
    End Sub

    Private Sub SaveSingleLog(ByVal data As DTO)
        Dim targetFolder As String = Path.Combine(LOGS_PATH, data.CreatedOnDate.To_yyyymmdd_ZeroPadded)
        Dim targetFile As String = Path.Combine(targetFolder, "{0}.xml".FormatWith(data.PK))

        'Folder exists?
        If Not Directory.Exists(targetFolder) Then Directory.CreateDirectory(targetFolder)

        'Save to disk
        System.IO.File.WriteAllText(targetFile, data.Context, System.Text.Encoding.UTF8)
    End Sub

    Private Sub CompressDateFolders()
        Dim qty As Integer = 50

        'Zipping folders by day; no a folder each...
        For Each d In Directory.GetDirectories(LOGS_PATH)

            'Zip
            MyZip.CompressDirectory(d, d & ".7z")

            'Lets give the fs some time to process
            Threading.Thread.Sleep(1000)

            'Remove to avoid recursive subfolders bye-pass
            Directory.Delete(d, True)

            'Really heavy?
            qty -= 1
            If qty = 0 Then Exit For
        Next
    End Sub

    Private Class DTO
        Public Property PK As Integer

        Public Property CreatedOnDate As Date

        Public Property Context As String

        Public Sub New(row As DataRow)
            PK = row.Try("PK_Log", 0)
            CreatedOnDate = row.Try("CreatedOn", Now)
            Context = row.ToTabSeparated
        End Sub
    End Class

#Region "ImLocalTasks"
    Public ReadOnly Property HourToRun As Integer Implements LocalTasks.ImLocalTasks.HourToRun
        Get
            Return 5
        End Get
    End Property

    Public Function Run() As Boolean Implements LocalTasks.ImLocalTasks.Run
        'Build the files
        Build()

        'Done
        Return True
    End Function

    Public ReadOnly Property RunOnlyOnce As Boolean Implements LocalTasks.ImLocalTasks.RunOnlyOnce
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property TaskID As String Implements LocalTasks.ImLocalTasks.TaskID
        Get
            Return "81BC4E1F-DCAB-4372-8979-E7C709EE6B1C"
        End Get
    End Property
#End Region
End Class
