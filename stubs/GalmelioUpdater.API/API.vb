' Stand-in for the updater's own API assembly (GalmelioUpdater.API), which no registry serves.
Imports System.IO

Namespace GalmelioUpdater.API

    Public Module C
        ''' <summary>
        ''' The maker's update servers, used when root_urls.dat names none. They can't be had here:
        ''' this is a placeholder address.
        ''' </summary>
        Public ReadOnly CanonicalRootUrls As String() = {"https://updates.vendor.example/"}
    End Module

    ''' <summary>
    ''' manifest.update, shipped in each version's archive: a line "version: a.b.c.d", then a line
    ''' "keep: path" for each path, relative to the app's folder, that the clean-up keeps.
    ''' </summary>
    Public Class AppManifest
        Public Const FileName As String = "manifest.update"

        Public Class FileList
            Public Property ToKeep As IEnumerable(Of String)
        End Class

        Public Property Version As String = ""
        Public Property Files As New FileList With {.ToKeep = New List(Of String)}

        ''' <summary>
        ''' Removes the app folder's manifest, so that the next version's one is written afresh.
        ''' </summary>
        Public Shared Sub Refresh(appPath As String)
            File.Delete(Path.Combine(appPath, FileName))
        End Sub

        ''' <summary>
        ''' The app folder's manifest, with the kept paths in full; an empty one when there is none.
        ''' </summary>
        Public Shared Function [Get](app As GalmelioMais.Core.Shared.AppItem, appPath As String) As AppManifest
            Dim manifest As New AppManifest
            Dim file = Path.Combine(appPath, FileName)
            If Not IO.File.Exists(file) Then Return manifest

            Dim keep As New List(Of String)
            For Each line In IO.File.ReadAllLines(file)
                Dim colon = line.IndexOf(":"c)
                If colon < 0 Then Continue For
                Dim value = line.Substring(colon + 1).Trim()
                Select Case line.Substring(0, colon).Trim().ToLowerInvariant()
                    Case "version" : manifest.Version = value
                    Case "keep" : If value <> "" Then keep.Add(Path.Combine(appPath, value))
                End Select
            Next
            manifest.Files.ToKeep = keep
            Return manifest
        End Function
    End Class

    ''' <summary>
    ''' What the apps show of the update server.
    ''' </summary>
    Public Class Server
        Public Const FileName As String = "online_version.txt"

        ''' <summary>
        ''' Records the online version and its change-log address in the app's folder: one line each.
        ''' </summary>
        Public Sub SetAppVersion(major As String, minor As String, build As String, revision As String, log As String, appPath As String)
            File.WriteAllLines(Path.Combine(appPath, FileName), {String.Join(".", major, minor, build, revision), log})
        End Sub
    End Class

End Namespace

Namespace GalmelioUpdater.API.IIS

    ''' <summary>
    ''' Stand-in for an IIS application and its pool: there is no IIS here, so no app folder is found
    ''' in it.
    ''' </summary>
    Public Class App
        Public Property AppPoolName As String = ""

        Public Shared Function Find(appPath As String) As App
            Return Nothing
        End Function

        Public Sub StopAppPool()
        End Sub

        Public Sub StartAppPool()
        End Sub

        Public Sub SetAppPoolIntegrated()
        End Sub
    End Class

End Namespace
