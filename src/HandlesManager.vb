' Frees the .exe and .dll files under a folder. For each binary, it asks an external handle tool
' which processes hold the file open and closes each reported handle with the same tool. It then
' kills any running process whose main module is that exact file. Hosted instances skip all of
' this. The first exception is logged, stops the scan of the remaining files and makes Release
' return False.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO

Friend Class HandlesManager

    Friend Shared Function Release(root As String) As Boolean
        If (C.Config.HostedByGalmelio()) Then Return True

        Try
            'recupera todos os binários da pasta e verifica se algum está em uso
            Dim pattern As Func(Of String, Boolean) = Function(x) {".exe", ".dll"}.Contains(Path.GetExtension(x))
            For Each filePath In Utils.GetFilesRecursive(root, "*.*").Where(pattern)
                For Each handle In HandlesManager.CheckHandles(filePath)
                    ' Each listing line is split on spaces with empty tokens dropped; token 2 is
                    ' taken as the process id and token 5, with its colon removed, as the handle
                    ' id.
                    Dim elements = Split(handle, " ").ToList
                    elements.RemoveAll(Function(x) String.IsNullOrWhiteSpace(x))
                    Dim pid = elements(2)
                    Dim idHandle = Replace(elements(5), ":", "")
                    HandlesManager.CloseHandle(pid, idHandle)
                Next handle
                ' Runs after the handle loop whether or not any handle was reported.
                HandlesManager.CloseProcess(filePath)
            Next filePath

            Return True
        Catch ex As Exception
            Log.Write(ex, "ReleaseHandles")
            Return False
        End Try
    End Function

    Private Shared Sub CloseProcess(filePath As String)
        If (File.Exists(filePath) = False) Then Exit Sub

        Dim Name = Path.GetFileNameWithoutExtension(filePath)
        ' The name lookup only finds candidates; the full-path comparison below leaves same-named
        ' programs from other paths running.
        Dim list = Process.GetProcessesByName(Name)
        For Each proc In list
            Try
                ' MainModule throws Win32Exception for processes it cannot inspect; those are
                ' logged and left running, but still closed and disposed.
                Dim f = proc.MainModule.FileName
                If (f = filePath) Then
                    proc.Kill()
                    ' Kill only requests termination; waiting lets the process release the file
                    ' before the next file is handled.
                    proc.WaitForExit() 'important step
                End If
            Catch ex As Win32Exception
                Log.Write(ex, "CloseProcess")
            End Try

            proc.Close()
            proc.Dispose()
        Next proc
    End Sub

    Private Shared Sub CloseHandle(pid As String, handle As String)
        Dim args = $"-c {handle} -y -p {pid}"
        ' The process and handle ids come straight from the parsed listing line, and the call
        ' blocks until the tool exits.
        Using pr = HandlesManager.StartHandleProcess(args)
            pr.WaitForExit()
        End Using
    End Sub


    Private Shared Function CheckHandles(filePath As String) As List(Of String)

        Using pr = HandlesManager.StartHandleProcess("""" & filePath & """")
            Using str = pr.StandardOutput
                ' Output is split on carriage returns, so pieces keep a leading line feed, which
                ' stays attached to the first token that Release does not use.
                Dim list = Split(str.ReadToEnd(), vbCr).ToList

                If (list.Count < 5) Then Return list


                ' The first four pieces are dropped as the tool's header; a "No matching handles
                ' found." line leaves the list empty.
                list.RemoveRange(0, 4)
                list.RemoveAll(Function(x) String.IsNullOrWhiteSpace(x))
                list.RemoveAll(Function(x) x.Contains("No matching handles found."))

                Return list
            End Using
        End Using

    End Function

    ''' <summary>
    ''' The caller owns the returned, already started process and disposes it; output is redirected
    ''' so CheckHandles can read it, and /accepteula is appended to every call.
    ''' </summary>
    Private Shared Function StartHandleProcess(arg As String) As Process
        Dim mainProcess As New Process

        With mainProcess.StartInfo
            .FileName = "handle.exe"
            .Arguments = arg & " /accepteula"
            .CreateNoWindow = True
            .ErrorDialog = False
            .UseShellExecute = False
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
            mainProcess.Start()
        End With

        Return mainProcess
    End Function


End Class
