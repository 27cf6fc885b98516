Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The machine the tests run on, made once for the whole run: a working folder (the library keeps its
''' files in the current folder), an update server (HTTP on 127.0.0.1) serving WebRoot and named in
''' root_urls.dat, an SMTP listener on 127.0.0.1 whose messages land in Mails, and a folder that
''' stands for the SQL Server. An installed app, InovarProfissional in Apps/main, names its databases
''' in its Web.config, which the library reads once for the whole run; the e-mail database gives the
''' SMTP listener's address. Apps that the library maps to no database (-1) read the "escola" one.
''' </summary>
Friend Module World
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "services-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly WebRoot As String = Path.Combine(Root, "web")
    Public ReadOnly SqlServer As String = Path.Combine(Root, "sqlserver")
    Public ReadOnly MainApp As String = Path.Combine(Root, "apps", "main")
    Public ReadOnly Databases As String() = {"inovarprofissional", "inovarmaisfinance", "cadernetaalunoinovar", "syncgeneric", "emaildata"}
    Public ReadOnly Mails As New List(Of String)
    Public ReadOnly Requests As New List(Of String)
    Public ServerUrl As String
    Public SmtpPort As Integer

    Sub New()
        Directory.CreateDirectory(WebRoot)
        Directory.CreateDirectory(SqlServer)
        Environment.CurrentDirectory = Root
        StartWebServer()
        StartSmtpListener()
        File.WriteAllText("root_urls.dat", ServerUrl)
        C.Config.URLs()
        For Each name In Databases
            Database(name)
        Next
        Database("emaildata", "create table D_Configuracao (SMTP text, LoginSMTP text, PasswSMTP text, PortaSMTP int, SMTPEnableSSL int)")
        Insert("emaildata", "D_Configuracao", "127.0.0.1", "updater@school.example", "", SmtpPort, 0)
        Database("escola")
        GalmelioMais.Core.SQL.SetConnectionString(CType(-1, BdItem), ConnectionStringOf("escola"))

        Directory.CreateDirectory(MainApp)
        Dim config = <configuration><connectionStrings><%= From name In Databases Select <add name=<%= name %> connectionString=<%= ConnectionStringOf(name) %>/> %></connectionStrings></configuration>
        config.Save(Path.Combine(MainApp, "Web.config"))
        InstallApp(AppItem.InovarProfissional, MainApp)
        MSSQL.ConnectionString.GetToBdItem()
    End Sub

    ''' <summary>
    ''' Lists the app's folder in the current folder's configs.xml.
    ''' </summary>
    Public Sub InstallApp(app As AppItem, folder As String)
        Dim configPath = "configs.xml"
        Call New MyXML.Config.Pathes().Load() ' makes configs.xml when there is none
        Dim doc = XDocument.Load(configPath)
        doc.Root.Element("Pathes").Elements().First(Function(e) e.@value = CInt(app).ToString()).Value = folder
        doc.Save(configPath)
    End Sub

    ''' <summary>
    ''' Back in the world's folder, with fresh settings and state files and an empty backup folder on the server.
    ''' </summary>
    Public Sub Enter()
        Environment.CurrentDirectory = Root
        For Each f In {"configs.xml", "appstate", "schedule.dat", "taskurls.dat"}
            File.Delete(f)
        Next
        If Directory.Exists("Logs") Then Directory.Delete("Logs", True)
        If Directory.Exists(Path.Combine(SqlServer, "Backup")) Then Directory.Delete(Path.Combine(SqlServer, "Backup"), True)
        For Each f In {"version.xml", "BeforeUpdate.dll", "AutoUpdate.exe"}
            File.Delete(Path.Combine(WebRoot, "inovarupdater", f))
        Next
        SyncLock Mails
            Mails.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A new empty folder below the world's.
    ''' </summary>
    Public Function NewFolder() As String
        Dim folder = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A new empty folder below the world's, made the current folder.
    ''' </summary>
    Public Function EnterNewFolder() As String
        Dim folder = NewFolder()
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Public Function ConnectionStringOf(database As String) As String
        Return "Data Source=" & SqlServer & ";Database=" & database & ";User Id=sa;Password=x;"
    End Function

    ''' <summary>
    ''' A database of the SQL Server stand-in, made anew with these statements.
    ''' </summary>
    Public Sub Database(name As String, ParamArray statements() As String)
        Dim file = Path.Combine(SqlServer, name & ".db")
        IO.File.WriteAllBytes(file, {})
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            connection.Open()
            For Each statement In statements
                Using command = connection.CreateCommand()
                    command.CommandText = statement
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A row in a table of a database of the SQL Server stand-in, its values as parameters.
    ''' </summary>
    Public Sub Insert(name As String, table As String, ParamArray values() As Object)
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(SqlServer, name & ".db")), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "insert into " & table & " values (" & String.Join(", ", values.Select(Function(v, i) "@p" & i)) & ")"
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Puts the release folder on the update server as the app's new version, the only one that
    ''' inovarupdater/versao64.xml lists, and gives the archive's name.
    ''' </summary>
    Public Function Publish(app As AppItem, version As String, release As String, Optional status As UpdateType = UpdateType.Normal) As String
        Dim name = app.ToString() & "_" & Guid.NewGuid().ToString("N") & ".7z"
        Directory.CreateDirectory(Path.Combine(WebRoot, app.ToString()))
        MyZip.CompressDirectory(release, Path.Combine(WebRoot, app.ToString(), name))
        Directory.CreateDirectory(Path.Combine(WebRoot, "inovarupdater"))
        Dim list = <root>
                       <<%= app.ToString() %> value=<%= CInt(app) %>>
                           <Assembly><%= version %></Assembly>
                           <Day><%= Now.ToString("yyyy-MM-dd") %></Day>
                           <File><%= name %></File>
                           <UpdateStatus><%= CInt(status) %></UpdateStatus>
                       </>
                   </root>
        list.Save(Path.Combine(WebRoot, "inovarupdater", "versao64.xml"))
        Return name
    End Function

    ''' <summary>
    ''' An app's folder with its Web.config (naming the e-mail database), old.txt, App_Data/data.txt
    ''' and the manifest of the installed version.
    ''' </summary>
    Public Function MakeSite(installedVersion As String) As String
        Dim site = Path.Combine(NewFolder(), "site")
        Directory.CreateDirectory(Path.Combine(site, "App_Data"))
        File.WriteAllText(Path.Combine(site, "App_Data", "data.txt"), "data")
        File.WriteAllText(Path.Combine(site, "old.txt"), "old")
        File.WriteAllText(Path.Combine(site, "manifest.update"), "version: " & installedVersion & vbLf)
        Call <configuration><connectionStrings><add name="mail" connectionString=<%= ConnectionStringOf("emaildata") %>/></connectionStrings></configuration>.Save(Path.Combine(site, "Web.config"))
        Return site
    End Function

    ''' <summary>
    ''' A release of an app: its manifest (keeping App_Data and Web.config) and new.txt.
    ''' </summary>
    Public Function MakeRelease(version As String) As String
        Dim release = NewFolder()
        File.WriteAllText(Path.Combine(release, "manifest.update"), "version: " & version & vbLf & "keep: App_Data" & vbLf & "keep: Web.config" & vbLf)
        File.WriteAllText(Path.Combine(release, "new.txt"), version)
        Return release
    End Function

    Public Function MailsSent() As List(Of String)
        SyncLock Mails
            Return Mails.ToList()
        End SyncLock
    End Function

    Private Sub StartWebServer()
        Dim port = FreePort()
        ServerUrl = "http://127.0.0.1:" & port & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(ServerUrl)
        listener.Start()
        Dim thread As New Thread(
            Sub()
                While True
                    Dim context = listener.GetContext()
                    SyncLock Requests
                        Requests.Add(context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath)
                    End SyncLock
                    Dim file = Path.Combine(WebRoot, Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart("/"c)))
                    If IO.File.Exists(file) Then
                        Dim body = IO.File.ReadAllBytes(file)
                        context.Response.ContentLength64 = body.Length
                        If context.Request.HttpMethod <> "HEAD" Then context.Response.OutputStream.Write(body, 0, body.Length)
                    Else
                        context.Response.StatusCode = 404
                    End If
                    context.Response.Close()
                End While
            End Sub) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub StartSmtpListener()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        SmtpPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim thread As New Thread(
            Sub()
                While True
                    Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                          reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        writer.WriteLine("220 localhost SMTP")
                        Dim message As New Text.StringBuilder
                        Dim line = reader.ReadLine()
                        While line IsNot Nothing
                            If line.ToUpperInvariant() = "DATA" Then
                                writer.WriteLine("354 go on")
                                line = reader.ReadLine()
                                While line <> "."
                                    message.Append(line).Append(vbCrLf)
                                    line = reader.ReadLine()
                                End While
                                SyncLock Mails
                                    Mails.Add(Decoded(message.ToString()))
                                End SyncLock
                                writer.WriteLine("250 queued")
                            ElseIf line.ToUpperInvariant() = "QUIT" Then
                                writer.WriteLine("221 bye")
                                Exit While
                            Else
                                writer.WriteLine("250 ok")
                            End If
                            line = reader.ReadLine()
                        End While
                    End Using
                End While
            End Sub) With {.IsBackground = True}
        thread.Start()
    End Sub

    ''' <summary>
    ''' The message with its body decoded from base 64, as SmtpClient sends non-ASCII text.
    ''' </summary>
    Private Function Decoded(message As String) As String
        Dim body = message.IndexOf(vbCrLf & vbCrLf)
        If body < 0 OrElse Not message.Contains("Content-Transfer-Encoding: base64") Then Return message
        Return message.Substring(0, body + 4) & Text.Encoding.UTF8.GetString(Convert.FromBase64String(message.Substring(body).Trim()))
    End Function

    Private Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function
End Module
