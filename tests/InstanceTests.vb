''' <summary>
''' The service's instance name and path in install.bat, and running it.
''' </summary>
Public Class InstanceTests
    ''' <summary>
    ''' The folder each test starts in, made current by EnterNewFolder. install.bat is copied into
    ''' it, so every script edit the tests look at lands in this copy.
    ''' </summary>
    Private ReadOnly _folder As String

    Public Sub New()
        World.Enter()
        _folder = World.EnterNewFolder()
        ' Copying install.bat from the test binaries' folder gives each test its own script. The
        ' third test deletes it to check what happens without one.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "install.bat"), "install.bat")
    End Sub

    <Fact>
    Public Sub NameAndPathAreKeptInTheInstallScript()
        Assert.Equal("Galmelio Mais - Update Service", Instance.FullName())
        Assert.Equal("", Instance.Name())
        Instance.SetName("Escola1")
        Assert.Equal("Galmelio Mais - Update Service - Escola1", Instance.FullName())
        Assert.Equal("Escola1", Instance.Name())
        ' The full name is written, quoted, into the script's ninth line (index 8).
        Assert.Equal("set svcName=""Galmelio Mais - Update Service - Escola1""", File.ReadAllLines("install.bat")(8))
        Instance.SetName("")
        Assert.Equal("", Instance.Name())

        Instance.SetPath(_folder)
        Assert.Equal(_folder & "\GalmelioUpdater.Service.exe", Instance.Path())
        Assert.StartsWith("set svcFullPath=", File.ReadAllLines("install.bat")(9))
    End Sub

    <Fact>
    Public Sub InstallAndUninstallRunTheScript()
        Dim exited = False
        Instance.Install(Sub() exited = True)
        Instance.Uninstall()
        ' Each line of install.log is cut at its first colon, so only the script name and its
        ' switch are compared, in the order install then uninstall.
        Assert.Equal({"install.bat /i", "install.bat /u"}, File.ReadAllLines("install.log").Select(Function(l) l.Split(":"c)(0)))
        Assert.True(exited)
    End Sub

    <Fact>
    Public Sub WithoutTheScriptTheNameIsTheBarePrefix()
        File.Delete("install.bat")
        Assert.Equal("Galmelio Mais - Update Service", Instance.FullName())
        Assert.Equal("", Instance.Name())
        Instance.SetName("X")
        ' With no script present, SetName leaves it absent instead of creating one.
        Assert.False(File.Exists("install.bat"))
    End Sub
End Class
