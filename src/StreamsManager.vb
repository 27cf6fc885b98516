' Passes a folder, quoted, to an external streams.exe run with -s -d, waiting up to one second for
' it. Failures to start are logged, not rethrown.
Imports System.Diagnostics
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions

Public Class StreamsManager

    Public Shared Sub ClearStreamsOn(folder As String)
        Try

            ' Quotes are added only where missing, so "C:\A B" reaches the tool as one argument
            ' and an already quoted path is not doubled.
            If (folder.StartsWith("""") = False) Then folder = """" & folder
            If (folder.EndsWith("""") = False) Then folder = folder & """"

            Using mainProcess As New Process()
                With mainProcess.StartInfo
                    .FileName = "streams.exe"
                    .Arguments = "-s -d {0} /accepteula".FormatWith(folder)
                    .CreateNoWindow = True
                    .ErrorDialog = False
                    .UseShellExecute = False
                    .RedirectStandardInput = True
                    .RedirectStandardOutput = True
                    mainProcess.Start()
                    ' After one second the method returns even if the tool is still running, and
                    ' disposing the Process object does not stop it.
                    mainProcess.WaitForExit(1000)
                End With
            End Using
        Catch ex As Exception
            Log.Write(ex, "StreamsManager.ClearStreamsOn")
        End Try
    End Sub

End Class
