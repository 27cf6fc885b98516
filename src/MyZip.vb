' Wraps the SevenZip library to pack a directory or a file list into a 7z archive and to unpack
' whole archives or single entries. Compression shares one lock, so only one archive is built at a
' time, while extraction runs unlocked. The directory and extraction methods return quietly when
' their source is missing.
Imports SevenZip
Imports System.IO

Public Class MyZip
    Private Shared _Semaforo As New Object

    Public Shared Sub CompressDirectory(directory As String, archiveName As String)
        If Not IO.Directory.Exists(directory) Then
            Return
        End If
        SyncLock _Semaforo
            Dim c As SevenZipCompressor = GetCompressor()
            c.CompressDirectory(directory, archiveName, True)
        End SyncLock

    End Sub


    Public Shared Sub CompressFiles(archiveName As String, fileFullNames As IEnumerable(Of String))
        'http://www.7-zip.org/
        'http://sevenzipsharp.codeplex.com/
        SyncLock _Semaforo
            Dim c As SevenZipCompressor = GetCompressor()
            c.CompressFiles(archiveName, fileFullNames.ToArray())
        End SyncLock

    End Sub

    Public Shared Sub ExtractArchive(archiveFullName As String, directory As String)
        If Not File.Exists(archiveFullName) Then
            Return
        End If

        Using extr = New SevenZipExtractor(archiveFullName)
            extr.ExtractArchive(directory)
        End Using

    End Sub

    Public Shared Sub TryExtractFile(archiveFullName As String, directory As String, fileName As String)
        If Not File.Exists(archiveFullName) Then
            Return
        End If

        Using extr = New SevenZipExtractor(archiveFullName)
            ' The name must match an archive entry exactly; if it doesn't, nothing is created in
            ' the target directory.
            If Not extr.ArchiveFileNames.Contains(fileName) Then
                Return
            End If
            ' Create empties an existing file before the entry is written.
            Using f = File.Create(Path.Combine(directory, fileName))
                extr.ExtractFile(fileName, f)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' A fresh compressor is built per call, set to 7z format with fast LZMA2, so no settings carry
    ''' over between archives.
    ''' </summary>
    Private Shared Function GetCompressor() As SevenZipCompressor
        Dim c As SevenZipCompressor = New SevenZipCompressor()
        c.ArchiveFormat = OutArchiveFormat.SevenZip
        c.CompressionLevel = CompressionLevel.Fast
        c.CompressionMethod = CompressionMethod.Lzma2
        Return c
    End Function
End Class
