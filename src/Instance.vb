' Manages this instance's Windows service through an install.bat script in the current directory.
' The service name and executable path are kept as set commands at indexes 8 and 9 of the script's
' lines; FullName and Path read them, and SetName and SetPath rewrite them. Install and Uninstall
' run the script with /i or /u and block until it exits. Renaming uninstalls first, edits the
' script, then installs again, so the order of those calls matters.
Imports Microsoft.Win32
Imports System.IO
Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Text

Public Class Instance

    ''' <summary>
    ''' FullName falls back to this prefix when the script cannot be read, and Name treats it as an
    ''' instance with no suffix.
    ''' </summary>
    Const SERVICE_NAME_PREFIX = "Galmelio Mais - Update Service"
    Const SERVICE_EXE As String = "GalmelioUpdater.Service.exe"
    Const INSTALL_NAME As String = "install.bat"

    ''' <summary>
    ''' Every read and every write reopens the whole file as UTF-8, written without a byte order
    ''' mark, which would spoil the script's first line.
    ''' </summary>
    Private Shared Property FileText() As String()
        Get
            Return File.ReadAllLines(INSTALL_NAME, System.Text.Encoding.UTF8)
        End Get
        Set(ByVal value As String())
            File.WriteAllLines(INSTALL_NAME, value, New System.Text.UTF8Encoding(False))
        End Set
    End Property

    Public Shared Function FullName() As String
        Try
            ' Index 8 must hold a line like set svcName="..."; the prefix and all quotes are
            ' stripped, and a script with fewer than nine lines throws and yields the prefix.
            Dim value As String = Instance.FileText(8)
            Return Replace(Replace(value, "set svcName=", ""), """", "")
        Catch ex As Exception
            Log.Write(ex, "Instance.Name")
            Return Instance.SERVICE_NAME_PREFIX
        End Try
    End Function

    Public Shared Function Name() As String
        Dim full = Instance.FullName
        If (full = Instance.SERVICE_NAME_PREFIX) Then Return ""

        ' For example, "Galmelio Mais - Update Service - Escola1" gives "Escola1".
        Dim semPrefixo = Replace(full, "Galmelio Mais - Update Service - ", "")
        If (semPrefixo = Instance.SERVICE_NAME_PREFIX) Then Return ""

        Return semPrefixo

    End Function

    Private Shared Function BuildName(srvName As String) As String
        ' An empty name gives the bare prefix; otherwise the suffix is cut to 200 characters.
        If (srvName = "") Then Return SERVICE_NAME_PREFIX

        Return "Galmelio Mais - Update Service - " & Left(srvName, 200)
    End Function

    Public Shared Sub SetName(srvName As String)
        Try
            Dim value As String = Instance.BuildName(srvName)

            Dim lines As String() = Instance.FileText
            ' Only index 8 changes, and the value is wrapped in quotes that FullName strips again.
            lines(8) = "set svcName=""" & value & """"
            Instance.FileText = lines
        Catch ex As Exception
            Log.Write(ex, "Instance.SetName")
        End Try
    End Sub

    Public Shared Sub SetName(srvName As String, action As Action)
        ' Uninstall runs before the script is edited, so it works with the name the script held
        ' until now; the action goes only to the final install.
        Instance.Uninstall()
        Instance.SetName(srvName)
        Instance.Install(action)
    End Sub


    ''' <summary>
    ''' busca se algum serviço já existente pertence a uma instancia diferente
    ''' </summary>
    ''' <param name="parcialSrvName"></param>
    Public Shared Function BelongToOther(parcialSrvName As String) As Boolean
        'pega primeiro serviço com nome idêntico
        Dim srv = Array.Find(
            ServiceController.GetServices,
            Function(x) x.ServiceName = Instance.BuildName(parcialSrvName)
        )
        ' BuildName runs inside the predicate, so an empty argument looks for the bare-prefix
        ' service.
        If (srv Is Nothing) Then Return False

        'abre a chave do registro
        Dim regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services")
        If (regKey Is Nothing) Then Return False

        ' ImagePath is stripped of quotes before its folder is taken; a folder different from this
        ' application's means the service belongs to another instance.
        Dim srvPath = regKey.OpenSubKey(srv.ServiceName).GetValue("ImagePath")
        Dim dirSrv = IO.Path.GetDirectoryName(Replace(CStr(srvPath), """", ""))
        Dim dirInstancia = IO.Path.GetDirectoryName(C.Config.AppPath())

        Return dirSrv <> dirInstancia
    End Function

    Public Shared Function Installed() As Boolean
        ' The comparison uses the exact name now in the script, so a name written but not yet
        ' installed reads as not installed.
        Dim srvFullName As String = Instance.FullName()
        Dim result As IEnumerable(Of ServiceController) = From x In ServiceController.GetServices()
                                                          Where x.ServiceName = srvFullName
        Return result.Count > 0
    End Function

    Public Shared Sub Install(Optional action As Action = Nothing)
        If (C.Config.HostedByGalmelio() = True) Then Exit Sub
        ' The path line is rewritten to this application's folder before the script runs, so it
        ' installs the executable next to the running application.
        Instance.SetPath(C.Config.AppPath())
        Instance.Install(q:="i", action:=action)
    End Sub

    Public Shared Sub Uninstall(Optional action As Action = Nothing)
        Instance.Install(q:="u", action:=action)
    End Sub

    Private Shared Sub Install(q As String, Optional action As Action = Nothing)
        Dim installProcess As New Process
        installProcess.StartInfo.FileName = INSTALL_NAME
        installProcess.StartInfo.Arguments = "/" & q

        If (action Is Nothing) Then
            installProcess.EnableRaisingEvents = False
        Else
            ' Exited is raised only when EnableRaisingEvents is set, so the action runs once the
            ' script exits.
            installProcess.EnableRaisingEvents = True
            AddHandler installProcess.Exited, Sub(a, b) action.Invoke()
        End If

        ' The script is started by bare file name, so it must be reachable from the current
        ' directory; WaitForExit makes both Install and Uninstall block.
        installProcess.Start()
        installProcess.WaitForExit()
    End Sub

    Public Shared Function Path() As String
        Try
            ' Index 9 holds set svcFullPath="..."; when it cannot be read, the path this
            ' application would use is rebuilt instead.
            Dim value As String = Instance.FileText(9)
            Return Replace(Replace(value, "set svcFullPath=", ""), """", "")
        Catch ex As Exception
            Log.Write(ex, "Instance.Path")
            Return Instance.BuildPath(C.Config.AppPath())
        End Try
    End Function

    Public Shared Sub SetPath(directory As String)
        Try
            Dim value As String = Instance.BuildPath(directory)
            Dim lines As String() = Instance.FileText
            ' Only index 9 changes, and the quotes are stripped again by Path.
            lines(9) = "set svcFullPath=""" & value & """"
            Instance.FileText = lines
        Catch ex As Exception
            Log.Write(ex, "Instance.SetPath")
        End Try
    End Sub

    Private Shared Function BuildPath(directory As String) As String
        If (IO.Directory.Exists(directory)) Then
            ' A doubled backslash is collapsed, so "C:\App\" gives
            ' "C:\App\GalmelioUpdater.Service.exe".
            Return Replace(directory & "\" & SERVICE_EXE, "\\", "\")
        Else
            ' A directory that does not exist falls back to this application's own path.
            Return Replace(C.Config.AppPath() & "\" & SERVICE_EXE, "\\", "\")
        End If
    End Function

End Class
