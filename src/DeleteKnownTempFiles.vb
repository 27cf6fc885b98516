Imports System.IO

''' <summary>
''' Deletes leftover temporary files and extraction folders. The constructor builds the ToDelete
''' list once, and Run walks it, removing only items older than each entry's MaxAgeInMin.
''' </summary>
Class DeleteKnownTempFiles
    Implements LocalTasks.ImLocalTasks

    ''' <summary>
    ''' Filled only during construction; Run reads it and never changes it.
    ''' </summary>
    Private ReadOnly ToDelete As New List(Of KnownFile)

    Public ReadOnly Property HourToRun As Integer Implements LocalTasks.ImLocalTasks.HourToRun
        Get
            ' LocalTasks.Run compares this with Now.Hour, so the task is attempted only during the
            ' 5 o'clock hour.
            Return 5
        End Get
    End Property

    Public ReadOnly Property RunOnlyOnce As Boolean Implements LocalTasks.ImLocalTasks.RunOnlyOnce
        Get
            ' False means the runner never checks whether the task already ran, so it runs on
            ' every call within that hour.
            Return False
        End Get
    End Property

    Public ReadOnly Property TaskID As String Implements LocalTasks.ImLocalTasks.TaskID
        Get
            Return "7A97B52B-667D-40BA-A8F9-75EA2B92CC5F"
        End Get
    End Property

    Public Function Run() As Boolean Implements LocalTasks.ImLocalTasks.Run
        ' Stays True only if no entry threw; a failure in one entry does not stop the remaining
        ' entries.
        Dim done As Boolean = True
        For Each f In ToDelete
            'Nothing to do with no directory...
            If Not Directory.Exists(f.Directory) Then Continue For

            Try
                ' A blank pattern marks the entry as a whole folder to remove rather than files to
                ' match.
                If f.SearchPattern.Trim = "" Then
                    'Delete the directory

                    'Zero min validation?
                    If DateDiff(DateInterval.Minute, (New DirectoryInfo(f.Directory)).LastWriteTime, Now) <= f.MaxAgeInMin Then Continue For

                    ' Reached only when the folder's own LastWriteTime is more than MaxAgeInMin
                    ' whole minutes old; with the default 10, a folder written 8 minutes ago was
                    ' skipped and one written 11 minutes ago gets here.
                    If f.KeepRootFolder Then
                        Utils.DeleteDirectoryKeepingTheRoot(f.Directory, f.Recursive)
                    Else
                        ' Without Recursive, Directory.Delete throws on a non-empty folder, and
                        ' the Catch turns that into a False result.
                        Directory.Delete(f.Directory, f.Recursive)
                    End If

                    'Done
                    Continue For
                Else
                    Dim list As IEnumerable(Of String)

                    If f.Recursive Then
                        ' Recursive entries match files in subfolders too; the other branch
                        ' searches only the top folder.
                        list = Utils.GetFilesRecursive(f.Directory, f.SearchPattern)
                    Else
                        list = Directory.GetFiles(f.Directory, f.SearchPattern)
                    End If

                    For Each strFile In list
                        'Nothing to do with no target...
                        If Not File.Exists(strFile) Then Continue For

                        'Zero min validation?
                        If DateDiff(DateInterval.Minute, (New FileInfo(strFile)).LastWriteTime, Now) <= f.MaxAgeInMin Then Continue For

                        ' A file reaches here only when its last write is more than MaxAgeInMin
                        ' minutes old, so recently written files are left alone.
                        File.Delete(strFile)
                    Next
                End If
            Catch ex As Exception
                ' An exception ends only the current entry, so its remaining files are not
                ' attempted in this run.
                done = False
            End Try
        Next
        Return done
    End Function

    ''' <summary>
    ''' Path.GetPathRoot on the system directory plus a trailing separator yields the drive root,
    ''' such as C:\ when the system folder is on drive C.
    ''' </summary>
    Public Sub New()
        '*** Crystal Temp Files
        '    %SystemDrive%\Windows\Temp\*.rpt
        '    %SystemDrive%\Temp\*.rpt
        '    %temp%\*.rpt

        '*** IIS Bots Temp Folders
        '    %SystemDrive%\Windows\Microsoft.NET\Framework\v4.0.30319\Temporary ASP.NET Files\*.rpt

        '*** DotNetZip (Ionic.Zip.dll) LIB leftovers
        '    %temp%\*Extract

        Dim sDrvLetter As String = Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar)

        AddRPT(sDrvLetter)
        AddIonicZipdllTempFolders(sDrvLetter)
    End Sub


    Private Sub AddRPT(sysDirLetter As String)
        Dim path As String = IO.Path.Combine(sysDirLetter, "Windows", "Microsoft.NET", "Framework", "v4.0.30319", "Temporary ASP.NET Files")
        Dim targets As String = "*.rpt"

        ' Adds one non-recursive *.rpt entry per temp folder; the ASP.NET entry below is
        ' recursive.
        For Each p In GetTempPathes(sysDirLetter)
            ToDelete.Add(New KnownFile() With {.Directory = p, .SearchPattern = targets, .Recursive = False})
        Next

        ToDelete.Add(New KnownFile() With {.Directory = path, .SearchPattern = targets, .Recursive = True})
    End Sub


    Private Sub AddIonicZipdllTempFolders(sysDirLetter As String)
        For Each p In GetTempPathes(sysDirLetter)
            ' Extract folders are found now, at construction, so folders created later are not in
            ' this instance's list.
            If Not Directory.Exists(p) Then Continue For

            For Each d In Directory.GetDirectories(p, "*Extract")
                ' An empty pattern with KeepRootFolder False makes Run delete each whole folder
                ' along with its contents.
                ToDelete.Add(New KnownFile() With {.Directory = d, .SearchPattern = "", .Recursive = True, .KeepRootFolder = False})
            Next
        Next
    End Sub


    Private Function GetTempPathes(sysDirLetter As String) As List(Of String)
        ' Distinct drops only exact duplicate strings; paths that differ in case or trailing
        ' separator stay as separate entries.
        Return ({
            Path.Combine(sysDirLetter, "Windows", "Temp"),
            Path.Combine(sysDirLetter, "Temp"),
            Path.GetTempPath(),
            My.Computer.FileSystem.SpecialDirectories.Temp
        }).Distinct.ToList
    End Function


    Private Class KnownFile
        Public Property Directory As String

        Public Property SearchPattern As String

        Public Property Recursive As Boolean

        ''' <summary>
        ''' Run reads this only for folder entries.
        ''' </summary>
        Public Property KeepRootFolder As Boolean = True

        ''' <summary>
        ''' The number of minutes since the last write that an item must exceed before Run deletes
        ''' it.
        ''' </summary>
        Public Property MaxAgeInMin As Integer = 10
    End Class
End Class
