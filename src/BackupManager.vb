Imports GalmelioMais.Core.Extensions

''' <summary>
''' Once every 30 days, packs the text logs into a dated archive under C.Config.ArchivePath and
''' removes them.
''' </summary>
Public Class BackupManager

    Public Sub Run()
        If Not MyXML.AppStateHelper.CheckIfCanWorkOnBackups() Then Exit Sub
        Try
            Dim logs = Utils.GetFilesRecursive(Log.GetPath(), "*.txt")
            If logs.Count > 0 Then
                Dim folder = IO.Path.Combine(C.Config.ArchivePath, "TextLogs")
                IO.Directory.CreateDirectory(folder)
                MyZip.CompressFiles(IO.Path.Combine(folder, Now.To_yyyymmdd_ZeroPadded() & ".7z"), logs)
                logs.ForEach(Sub(f) IO.File.Delete(f))
            End If
            MyXML.AppStateHelper.BackupManagerWorked()
        Catch ex As Exception
            Log.Write(ex, "BackupManager.Run")
        End Try
    End Sub

End Class
