' Reads the .NET Framework 4.x release number from the registry and maps it to a version string.
' When that string does not start with "4.8", it downloads the web installer next to the entry
' assembly, runs it without a window, waits for it and deletes it. An absent, unreadable or
' too-low release gives "Unknown version" and so also triggers the install.
Imports System.Net
Imports System.Reflection
Imports System.IO
Imports System.Diagnostics
Imports Microsoft.Win32

Public Class FrameworkChecker

    ''' <summary>
    ''' verifica se .net 4.8 está instalado e instala caso não esteja
    ''' </summary>
    Public Shared Sub EnsureDotNet48()
        ' StartsWith lets both "4.8" and "4.8.1" skip the download.
        If (FrameworkChecker.GetDotNetVersion().StartsWith("4.8") = True) Then Exit Sub

        Dim URL As String = "https://go.microsoft.com/fwlink/?LinkId=2085155"
        ' The installer is saved beside the entry assembly, so that folder must be writable, and
        ' an existing file of the same name is overwritten.
        Dim filename As String = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), "ndp48-web.exe")

        Using client As New WebClient()
            client.DownloadFile(URL, filename)
        End Using

        Using installer As New Process() With {
            .StartInfo = New ProcessStartInfo() With {
                .FileName = filename,
                .Arguments = "/passive /norestart",
                .UseShellExecute = False,
                .CreateNoWindow = True
            }
        }

            installer.Start()
            ' Waiting is required before the delete below, which would fail while the installer
            ' still holds its file.
            installer.WaitForExit()
        End Using
        File.Delete(filename)
    End Sub

    Private Shared Function GetDotNetVersion() As String
        Dim versionKey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"

        Dim releaseKey As Integer = 0

        Using ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey(versionKey)
            If (ndpKey Is Nothing) Then Return "Unknown version"

            If (ndpKey.GetValue("Release") Is Nothing) Then Return "Unknown version"
            ' The value goes through CStr and TryParse, so a non-numeric value returns "Unknown
            ' version" instead of throwing.
            If (Integer.TryParse(CStr(ndpKey.GetValue("Release")), releaseKey) = False) Then Return "Unknown version"
        End Using

        ' Thresholds run from highest down and the first match wins; a release of 528049 fails
        ' 533320, passes 528040 and gives "4.8".
        If (releaseKey >= 533320) Then
            Return "4.8.1"
        ElseIf (releaseKey >= 528040) Then
            Return "4.8"
        ElseIf (releaseKey >= 461808) Then
            Return "4.7.2"
        ElseIf (releaseKey >= 461308) Then
            Return "4.7.1"
        ElseIf (releaseKey >= 460798) Then
            Return "4.7"
        ElseIf (releaseKey >= 394802) Then
            Return "4.6.2"
        ElseIf (releaseKey >= 394254) Then
            Return "4.6.1"
        ElseIf (releaseKey >= 393295) Then
            Return "4.6"
        ElseIf (releaseKey >= 379893) Then
            Return "4.5.2"
        ElseIf (releaseKey >= 378675) Then
            Return "4.5.1"
        ElseIf (releaseKey >= 378389) Then
            Return "4.5"
        Else
            Return "Unknown version"
        End If
    End Function

End Class
