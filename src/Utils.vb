' Provides shared helpers used around updates: walking, listing and deleting directory trees,
' comparing paths, converting version strings, formatting file sizes, running an update assembly
' in a throw-away AppDomain or as a sibling executable, saving school settings and restarting a
' web application. Most methods stand alone. The two DeleteDirectory overloads share one
' traversal, and both use NormDirectory to match paths against the root and the ignore list. The
' TxFileManager overload deletes nothing itself; it marks entries for deletion inside the ChinhDo
' transaction the caller owns, so the caller decides when those deletions are committed or rolled
' back.
Imports System.Runtime.CompilerServices
Imports GalmelioMais.Core
Imports System.ServiceProcess
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Shared
Imports ChinhDo.Transactions

Public Class Utils

    ''' <summary>
    ''' Walks the tree depth-first with an explicit stack instead of recursion. Each folder's own
    ''' files are added before any of its subfolders are visited. Sibling folders come out in
    ''' reverse of the order GetDirectories returned them, so callers must not rely on the order of
    ''' the list.
    ''' </summary>
    Public Shared Function GetFilesRecursive(path As String, Optional searchPattern As String = "*.*") As List(Of String)
        Dim result As New List(Of String)
        Dim stack As Stack(Of String)

        ' A missing root gives an empty list rather than an exception.
        If Not My.Computer.FileSystem.DirectoryExists(path) Then Return result

        ' Continue looping while there are folders to be processed
        stack = New Stack(Of String)
        stack.Push(path)
        While stack.Count > 0
            ' Get top folder string
            Dim dir = stack.Pop
            ' Add all immediate file paths
            result.AddRange(IO.Directory.GetFiles(dir, searchPattern))

            ' Loop through all subfolders and push on the stack.
            For Each directoryName In IO.Directory.GetDirectories(dir)
                stack.Push(directoryName)
            Next
        End While
        Return result
    End Function

    ''' <summary>
    ''' The root folder itself is never removed. Its files are always deleted, but its subfolders
    ''' are removed, with all their contents, only when recursive is True.
    ''' </summary>
    Public Shared Sub DeleteDirectoryKeepingTheRoot(path As String, recursive As Boolean)
        If Not IO.Directory.Exists(path) Then Exit Sub

        If recursive Then
            For Each d In IO.Directory.GetDirectories(path)
                IO.Directory.Delete(d, True)
            Next
        End If

        For Each f In System.IO.Directory.GetFiles(path)
            IO.File.Delete(f)
        Next

    End Sub

    'Em windows deparece caso as pastas/ficheiros estejam abertas
    Public Shared Sub DeleteDirectory(path As String, toIgnore As IEnumerable(Of String))
        ' Empties path but keeps the root folder. Only the root is ever expanded: each child
        ' folder popped from the stack is deleted whole, so the stack never holds more than the
        ' root and its direct children. An ignore entry therefore protects only the root, a direct
        ' child folder, or a file directly in the root. Anything deeper is deleted along with its
        ' parent folder.
        If Not IO.Directory.Exists(path) Then Exit Sub

        Dim myStack = New Stack(Of String)
        myStack.Push(path)

        While myStack.Count > 0
            Dim Current = myStack.Pop

            ' Paths are compared through NormDirectory, so differences in case, surrounding spaces
            ' and separator characters do not stop a match.
            If toIgnore.Any(Function(x) NormDirectory(x) = NormDirectory(Current)) Then Continue While

            ' This branch is taken only for the root. The root falls through and its children are
            ' queued, while every other folder is deleted in the Else branch and never expanded.
            If Utils.NormDirectory(Current) = Utils.NormDirectory(path) Then
                'So subpastas e ficheiros
            Else
                'Apaga pasta propriamente dita
                Try
                    ' Only TransactionException is wrapped with the path in the message. IO and
                    ' access errors from a locked entry propagate unchanged.
                    IO.Directory.Delete(Current, True)
                Catch ex As System.Transactions.TransactionException
                    Throw New Exception("Erro a remover a pasta " & Current, ex)
                End Try
                Continue While
            End If

            For Each d In IO.Directory.GetDirectories(Current)
                myStack.Push(d)
            Next

            For Each f In System.IO.Directory.GetFiles(Current)
                ' Files are matched against the ignore list with the same normalisation as
                ' folders, so an ignored file in the root survives.
                If toIgnore.Any(Function(x) NormDirectory(x) = NormDirectory(f)) Then Continue For

                Try
                    IO.File.Delete(f)
                Catch ex As System.Transactions.TransactionException
                    Throw New Exception("Erro a remover o ficheiro " & f, ex)
                End Try
            Next
        End While
    End Sub

    'Com ChinhDo libertamos os locks (que simulam as transações)
    Public Shared Sub DeleteDirectory(ByRef fMgr As TxFileManager, path As String, toIgnore As IEnumerable(Of String))
        ' Follows the same one-level traversal as the overload above, but hands every deletion to
        ' the transaction manager. Nothing disappears until the caller's transaction commits, and
        ' a rollback restores the entries.
        If Not IO.Directory.Exists(path) Then Exit Sub

        Dim myStack = New Stack(Of String)
        myStack.Push(path)

        While myStack.Count > 0
            Dim Current = myStack.Pop

            If toIgnore.Any(Function(x) NormDirectory(x) = NormDirectory(Current)) Then Continue While

            If Utils.NormDirectory(Current) = Utils.NormDirectory(path) Then
                'So subpastas e ficheiros
            Else
                'Apaga pasta propriamente dita
                Try
                    ' Folders are still enumerated with System.IO, so the listing reflects the
                    ' disk as it is, not deletions already queued in the transaction.
                    fMgr.DeleteDirectory(Current)
                Catch ex As System.Transactions.TransactionException
                    Throw New Exception("Erro ChinhDo a marcar a pasta " & Current & " para remoção", ex)
                End Try
                Continue While
            End If

            For Each d In System.IO.Directory.GetDirectories(Current)
                myStack.Push(d)
            Next

            For Each f In System.IO.Directory.GetFiles(Current)
                If toIgnore.Any(Function(x) NormDirectory(x) = NormDirectory(f)) Then Continue For

                Try
                    fMgr.Delete(f)
                Catch ex As System.Transactions.TransactionException
                    Throw New Exception("Erro ChinhDo a marcar o ficheiro " & f & " para remoção", ex)
                End Try
            Next
        End While
    End Sub


    ''' <summary>
    ''' Produces a comparison key only, not a usable path: the result is trimmed and lower-cased,
    ''' and the directory and volume separator characters are handed to RemovePieces.
    ''' </summary>
    Public Shared Function NormDirectory(path As String) As String
        Dim ret = path.Trim.ToLower()
        Return ret.RemovePieces({CStr(System.IO.Path.DirectorySeparatorChar), CStr(System.IO.Path.VolumeSeparatorChar)})
    End Function

    ''' <summary>
    ''' Finds the enum member by a linear scan over its names. When no name matches, -1 is returned
    ''' converted to AppItem, so callers must test for that value rather than Nothing.
    ''' </summary>
    Public Shared Function GetValueAppItem(name As String) As AppItem
        For Each v In [Enum].GetValues(GetType(AppItem))
            If name <> GetAppName(v) Then Continue For
            Return v
        Next
        Return -1
    End Function

    Public Shared Function GetAppName(app As AppItem) As String
        Return [Enum].GetName(GetType(AppItem), app)
    End Function

    Public Shared Function GetVersion(assembly As String) As Double

        If assembly Is Nothing Then Return 0.0
        Dim seg = assembly.Split(".")
        If seg.Length < 4 Then Return 0.0

        Dim major = seg(0)
        Dim minor = seg(1).PadLeft(3, "0")
        Dim build = seg(2).PadLeft(3, "0")
        Dim revision = seg(3).PadLeft(3, "0")

        Dim ver = major & minor & build & revision
        Return CDbl(ver)
    End Function
    Public Shared Function GetVersionToAssembly(version As String) As String
        Dim ver(3) As Integer

        Dim seg = version.Split(".")
        For i As Integer = 0 To seg.Count - 1
            Dim item = seg(i)
            If Not IsNumeric(item) Then Continue For
            If i > ver.Length - 1 Then Exit For
            ver(i) = CInt(item)
        Next
        Return String.Join(".", ver)
    End Function

    ''' <summary>
    ''' Resolves the URL of the versions file named in configuration through the web downloader.
    ''' </summary>
    Public Shared Function Get_URLXMLVersionsPath() As String
        Dim w As New WebFileDownloader
        Return w.GetURLUpdaterFolder(C.Config.WEB_VersionsFile)
    End Function


    ''' <summary>
    ''' Uses binary units with thresholds of 1024, 1048576 and 1073741824. For example, 2099 bytes
    ''' is below 1048576, so it gives 2099 / 1024, about 2.05 KB. The "N" format uses the current
    ''' culture's separators and two decimals.
    ''' </summary>
    Public Shared Function FormatFileSize(ByVal size As Long) As String
        Dim tamanho As String

        'Um dia alguém criou esta função.... 
        'Suponho que foi porque os clientes queriam ver ficheiros de tamanhos muito grandes em
        'formatos superiores a Megabyte. (ex: 2099 bytes -> Megabyte)
        'A ideia da função parecer genérica existe, pois permite passar tanto Kilobytes, 
        'ou Megabytes, ou mesmo Terabytes mas para isto bastava usar ByVal size As Double (em vez de Long)
        Dim KILOBYTE As Integer = 1024
        Dim MEGABYTE = KILOBYTE ^ 2
        Dim GIGABYTE As Double = 1073741824

        Try
            If size < KILOBYTE Then
                tamanho = size.ToString("D") & " bytes"
            ElseIf size < MEGABYTE Then
                tamanho = (size / KILOBYTE).ToString("N") & " KB"
            ElseIf size < GIGABYTE Then
                tamanho = (size / MEGABYTE).ToString("N") & " MB"
            Else
                tamanho = (size / GIGABYTE).ToString("N") & " GB"
            End If
        Catch ex As Exception
            ' If formatting fails, the raw byte count is returned with no unit.
            tamanho = size.ToString()
        End Try

        Return tamanho
    End Function


    Public Shared Sub ShadowExecute(file As String, type As String, arg As String)
        ' A sibling executable, found by replacing ".dll" in the path, takes priority over loading
        ' the assembly. This branch passes neither type nor arg to the process.
        If IO.File.Exists(file.Replace(".dll", ".exe")) Then
            Dim exe As String

            exe = file.Replace(".dll", ".exe")

            Try
                Using p As New Process()
                    With p.StartInfo
                        .FileName = exe
                        .CreateNoWindow = True
                        .ErrorDialog = False
                        .UseShellExecute = False
                        .RedirectStandardInput = True
                        .RedirectStandardOutput = True
                    End With
                    p.Start()

                    ' Blocks until the process ends, so the executable can be deleted straight
                    ' afterwards.
                    p.WaitForExit()

                    IO.File.Delete(exe)
                End Using
            Catch ex As Exception
                ' Failures are only logged. In that case the Delete above was skipped, so the
                ' executable may remain on disk.
                Log.Write(ex, "exe shadow execute type: " & file)
            End Try

            Exit Sub
        End If

        ' Sits outside the Try, so a missing file or an invalid assembly propagates to the caller
        ' instead of being logged.
        Dim assembly = Reflection.AssemblyName.GetAssemblyName(file)

        Dim appdomain As AppDomain = Nothing

        Try
            ' Shadow copying makes the domain load a copy of the assembly, so the file on disk
            ' stays unlocked and can be replaced while or after it runs. DynamicBase is set to
            ' arg.
            appdomain = AppDomain.CreateDomain("GalmelioUpdaterShadowAppDomain",
                            AppDomain.CurrentDomain.Evidence,
                            New AppDomainSetup() With {.ApplicationName = "nao interessa",
                                                       .DynamicBase = arg,
                                                       .ShadowCopyFiles = "true"}
            )

            ' All the work happens in the constructor of type, which receives arg as its only
            ' argument. The returned object is not used.
            appdomain.CreateInstanceFrom(file, type, True, Reflection.BindingFlags.Default, Nothing, New Object() {arg}, Nothing, Nothing).Unwrap()

        Catch ex As Exception
            Log.Write(ex, "ShadowExecute type: " & type)
        Finally
            ' Unloading the domain releases every assembly it loaded, whether or not the
            ' constructor succeeded.
            If appdomain IsNot Nothing Then
                AppDomain.Unload(appdomain)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored school configuration, overwrites the identifying fields, and saves it back.
    ''' </summary>
    Public Shared Sub SaveSchoolData(app As AppItem, nome As String, imp As String, nif As String, cod As String, email As String)

        Dim MyConfig As Services.MyXML.Config.Escola
        MyConfig = New MyXML.Config.Escola
        MyConfig = MyConfig.Load()

        MyConfig.Nome = nome
        MyConfig.NIF = nif
        MyConfig.Cod_Cliente = cod
        MyConfig.Email = email

        ' The print name goes to a separate field for Web_Principal; every other app uses
        ' NomeImpressao.
        If app = AppItem.Web_Principal Then
            MyConfig.NomeImpressaoProfissional = imp
        Else
            MyConfig.NomeImpressao = imp
        End If

        MyConfig.Save()
    End Sub

    ''' <summary>
    ''' Forces an ASP.NET application restart by briefly taking its Web.config away and then
    ''' restoring it. AppPath is concatenated directly, so it must end with a separator. An app with
    ''' no configured path is ignored.
    ''' </summary>
    Public Shared Sub ResetApp(app As AppItem)
        Dim apps = New MyXML.Config.Pathes().LoadAsList
        Dim pathApp = apps.Find(Function(x) x.App = app)

        If pathApp Is Nothing Then Exit Sub

        My.Computer.FileSystem.RenameFile(pathApp.AppPath & "Web.config", "Web_.config")
        ' Blocks the calling thread for five seconds between the two renames.
        System.Threading.Thread.Sleep(5000)
        My.Computer.FileSystem.RenameFile(pathApp.AppPath & "Web_.config", "Web.config")

    End Sub

    ''' <summary>
    ''' Holds the four numeric file-version parts. They all default to 0.
    ''' </summary>
    Friend Class InfoVersion
        Public Property Major As Integer
        Public Property Minor As Integer
        Public Property Build As Integer
        Public Property Revision As Integer
    End Class

    ''' <summary>
    ''' Verifica a versão do GalmelioUpdater
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Caso este nao exista é retornado uma nova instancia de <see cref="Utils.InfoVersion"/>, sem 0</remarks>
    Friend Shared Function GetGUIVersion() As InfoVersion

        ' Reads the file version of the updater executable in the application folder. A missing
        ' executable yields all four parts as 0.
        Dim path = IO.Path.Combine(C.Config.AppPath(), "GalmelioUpdater.exe")


        If Not IO.File.Exists(path) Then Return New InfoVersion()
        Dim info = FileVersionInfo.GetVersionInfo(path)
        Return New InfoVersion With {
            .Major = info.FileMajorPart,
            .Minor = info.FileMinorPart,
            .Build = info.FileBuildPart,
            .Revision = info.FilePrivatePart}
    End Function


End Class
