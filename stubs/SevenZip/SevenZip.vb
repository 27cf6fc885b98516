' Stand-in for SevenZipSharp (namespace SevenZip), which no registry serves: the members the library
' calls, handing the work on to the 7z command (Debian's p7zip-full).
Imports System.Collections.ObjectModel
Imports System.IO

Namespace SevenZip

    Public Enum OutArchiveFormat
        SevenZip
    End Enum

    Public Enum CompressionLevel
        Fast
    End Enum

    Public Enum CompressionMethod
        Lzma2
    End Enum

    Friend Module SevenZipCommand
        ''' <summary>
        ''' Runs 7z with the arguments, quoted, and gives its standard output.
        ''' </summary>
        Function Run(workingDirectory As String, output As Stream, ParamArray args() As String) As String
            Dim info As New ProcessStartInfo("7z", String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
                .WorkingDirectory = If(workingDirectory, "")}
            Using p = Process.Start(info)
                Dim text = ""
                Dim errors = p.StandardError.ReadToEndAsync()
                If output Is Nothing Then text = p.StandardOutput.ReadToEnd() Else p.StandardOutput.BaseStream.CopyTo(output)
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New IOException("7z " & String.Join(" ", args) & ": " & errors.Result & text)
                Return text
            End Using
        End Function

        ''' <summary>
        ''' A path as the 7z command takes it (paths may be written with backslashes).
        ''' </summary>
        Function Native(path As String) As String
            Return IO.Path.GetFullPath(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function
    End Module

    Public Class SevenZipCompressor
        Public Property ArchiveFormat As OutArchiveFormat = OutArchiveFormat.SevenZip
        Public Property CompressionLevel As CompressionLevel = CompressionLevel.Fast
        Public Property CompressionMethod As CompressionMethod = CompressionMethod.Lzma2

        ''' <summary>
        ''' 7z's options, and a new archive in place of one of the same name (7z a would add to it).
        ''' </summary>
        Private Function Options(archiveName As String) As String()
            File.Delete(Native(archiveName))
            Return {"-t7z", "-m0=lzma2", "-mx=1", "-y", Native(archiveName), "--"}
        End Function

        ''' <summary>
        ''' Packs the folder's contents, with paths relative to it; its sub-folders only with recursion.
        ''' </summary>
        Public Sub CompressDirectory(directory As String, archiveName As String, recursion As Boolean)
            Dim folder = Native(directory)
            Dim entries = If(recursion, IO.Directory.GetFileSystemEntries(folder), IO.Directory.GetFiles(folder))
            If entries.Length = 0 Then Return
            Run(folder, Nothing, {"a"}.Concat(Options(archiveName)).Concat(entries.Select(Function(e) IO.Path.GetFileName(e))).ToArray())
        End Sub

        ''' <summary>
        ''' Packs the files under their own names.
        ''' </summary>
        Public Sub CompressFiles(archiveName As String, ParamArray fileFullNames() As String)
            Run(Nothing, Nothing, {"a"}.Concat(Options(archiveName)).Concat(fileFullNames.Select(AddressOf Native)).ToArray())
        End Sub
    End Class

    Public Class SevenZipExtractor
        Implements IDisposable

        Private ReadOnly _archive As String

        Public Sub New(archiveFullName As String)
            _archive = Native(archiveFullName)
            If Not File.Exists(_archive) Then Throw New FileNotFoundException("The archive does not exist.", archiveFullName)
        End Sub

        ''' <summary>
        ''' The archive's entries, files and folders, as paths relative to its root.
        ''' </summary>
        Public ReadOnly Property ArchiveFileNames As ReadOnlyCollection(Of String)
            Get
                Dim listing = Run(Nothing, Nothing, "l", "-slt", "-ba", _archive)
                Return (From line In listing.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                        Where line.StartsWith("Path = ")
                        Select line.Substring(7)).ToList().AsReadOnly()
            End Get
        End Property

        Public Sub ExtractArchive(directory As String)
            Run(Nothing, Nothing, "x", "-y", "-o" & Native(directory), _archive)
        End Sub

        Public Sub ExtractFile(fileName As String, stream As Stream)
            Run(Nothing, stream, "e", "-so", _archive, fileName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
