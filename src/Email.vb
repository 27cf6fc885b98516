' Sends a message to each recipient over SMTP, after first posting the subject and text as a
' notification to a REST endpoint with the NIF from the school config. SMTP settings sit in shared
' fields that EnsureEmailServerSetup fills from the first database that has them, so Send calls it
' before building any client. A failed notification or a failed recipient is logged through
' WriteError and does not stop the remaining recipients. A signature built once when the class is
' first used is appended to every SMTP body.
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports RestSharp
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data

Public Class Email

    ''' <summary>
    ''' These fields are shared by all sends and by WriteError, which reports them; they stay at
    ''' Nothing, 0 and False until EnsureEmailServerSetup finds a configuration row.
    ''' </summary>
    Private Shared SMTP_Server As String
    Private Shared SMTP_Login As String
    Private Shared SMTP_Pass As String
    Private Shared SMTP_Port As Integer
    Private Shared SMTP_SSL As Boolean

    ''' <summary>
    ''' Set before the lookup runs, so the database search happens once for the life of the class
    ''' even when no source returns a row.
    ''' </summary>
    Private Shared SetupTried As Boolean = False

    ''' <summary>
    ''' Built once, when the class is first used. It is empty when hosted by Galmelio; otherwise it
    ''' carries the machine name and its addresses.
    ''' </summary>
    Private Shared LocalIpSignature As String = Email.GetLocalIpSignature()

    Public Shared Sub Send(para As IEnumerable(Of String), assunto As String, texto As String, Optional anexos As IEnumerable(Of String) = Nothing)

        'envio de mensagem para os clientes
        Try
            ' Loading the config inside this Try means a config failure, like a failed post, is
            ' logged while the SMTP sends below still go ahead.
            Dim nif As String = (New MyXML.Config.Escola()).Load().NIF
            ' The notification text is the subject, a blank line, then the body; subject "A" with
            ' body "B" gives "A", CRLF, CRLF, "B".
            Dim clientes As New ClientesMessageDTO With {
                .NIF = nif,
                .Message = assunto & vbCrLf & vbCrLf & texto
            }
            clientes.Notificar()
        Catch ex As Exception
            Email.WriteError(ex, assunto, texto, para)
        End Try

        ' Must run before the loop, because the client settings and the From address read the
        ' fields it fills.
        Email.EnsureEmailServerSetup()

        ' One client and one message per recipient, so a bad address or refused send skips only
        ' that recipient; the logged error still lists the whole recipient list.
        For Each destino In para
            Try
                Using client As New SmtpClient(SMTP_Server),
                      message As New MailMessage

                    client.EnableSsl = SMTP_SSL
                    client.Port = SMTP_Port
                    client.Credentials = New NetworkCredential(SMTP_Login, SMTP_Pass)

                    ' The login doubles as the sender address, so a login that is not a valid
                    ' address throws here and that recipient is logged and skipped.
                    message.From = New MailAddress(Email.SMTP_Login)
                    message.To.Add(destino)
                    message.Subject = assunto
                    ' The signature goes only into the SMTP body, not into the notification.
                    message.Body = texto & LocalIpSignature

                    If (anexos IsNot Nothing) Then
                        For Each anexo As String In anexos
                            ' Each path is opened as a file attachment, so a missing file throws
                            ' and skips this recipient.
                            message.Attachments.Add(New Attachment(anexo))
                        Next anexo
                    End If

                    client.Send(message)
                End Using
            Catch ex As Exception
                Email.WriteError(ex, assunto, texto, para)
            End Try
        Next destino
    End Sub


    ''' <summary>
    ''' Three databases are tried in this order: EmailData, BoltGalmelio, BoltAdmin. The first one
    ''' that returns a row with a non-empty SMTP wins. Connection and query errors are ignored so
    ''' that the next source is tried.
    ''' </summary>
    Private Shared Sub EnsureEmailServerSetup()

        If Email.SetupTried Then Exit Sub
        Email.SetupTried = True

        Dim dataServer As New DataTable

        Try
            Dim conStr As String = SQL.GetConnectionString([Shared].BdItem.EmailData)
            If (conStr.NullOrWhiteSpace()) = False Then
                dataServer = SQL.Q(conStr, "
select top 1 SMTP I, LoginSMTP II, PasswSMTP III, PortaSMTP IV, SMTPEnableSSL V 
from D_Configuracao 
where isnull(SMTP, '') <> ''")
            End If
        Catch
        End Try

        If (dataServer.Rows.Count = 0) Then
            Try
                Dim conStr As String = SQL.GetConnectionString([Shared].BdItem.BoltGalmelio)
                If (conStr.NullOrWhiteSpace()) = False Then
                    dataServer = SQL.Q(conStr, "
select top 1 SMTP I, LoginContaMail II, PasswContaMail III, PortaSMTP IV, AutenticacaoMail V 
from Config 
where isnull(SMTP, '') <> ''")
                End If
            Catch
            End Try
        End If

        If (dataServer.Rows.Count = 0) Then
            Try
                Dim conStr As String = SQL.GetConnectionString([Shared].BdItem.BoltAdmin)
                If (conStr.NullOrWhiteSpace()) = False Then
                    dataServer = SQL.Q(conStr, "
select top 1 SMTP I, LoginSMTP II, PasswordSMTP III, PortaSMTP IV, SMTPEnableSSL V 
from D_Configuracao 
where isnull(SMTP, '') <> ''")
                End If
            Catch
            End Try
        End If

        ' When no source matched, the fields keep the values they already had.
        If (dataServer.Rows.Count = 0) Then Exit Sub


        Email.SMTP_Server = dataServer.Rows(0).Try("I")
        Email.SMTP_Login = dataServer.Rows(0).Try("II")
        Email.SMTP_Pass = dataServer.Rows(0).Try("III")
        Email.SMTP_Port = dataServer.Rows(0).Try("IV", 0)
        ' SSL is on only when column V reads as 1; a value of 0 turns it off.
        Email.SMTP_SSL = dataServer.Rows(0).Try("V", 1) = 1

    End Sub

    ''' <summary>
    ''' Reports the server, port, SSL flag and sender as they stand at the moment of failure, which
    ''' on a first call is before setup has run, and joins all recipients with "; ".
    ''' </summary>
    Private Shared Sub WriteError(ex As Exception, subject As String, body As String, para As IEnumerable(Of String))
        Log.Write(ex, String.Format(vbCrLf &
"Erro ao tentar enviar um email com os dados:
    Servidor: {0}:{1}:SSL={2}
    De: {3}
    Para: {4}
    Assunto: {5}
    Corpo: 
{6})",
            Email.SMTP_Server, Email.SMTP_Port, Email.SMTP_SSL, Email.SMTP_Login, String.Join("; ", para), subject, body))
    End Sub

    Private Shared Function GetLocalIpSignature() As String
        ' Hosted instances get an empty signature, so their bodies go out unchanged.
        If (C.Config.HostedByGalmelio() = True) Then
            Return ""
        End If
        ' Loopback addresses are dropped, while other IPv4 and IPv6 addresses remain.
        Dim availableAddresses = Dns.GetHostAddresses(Dns.GetHostName()).Where(Function(ip) Not IPAddress.IsLoopback(ip))

        ' Two newlines separate the body from a line with the machine name and its addresses,
        ' followed by a tab and the application version.
        Return $"{Environment.NewLine}{Environment.NewLine}
Enviado do servidor {My.Computer.Name} com IP(s) {String.Join(", ", availableAddresses)}.
{vbTab}Galmelio Updater v{My.Application.Info.Version.ToString}"
    End Function

    ''' <summary>
    ''' The object itself is the JSON body, so its public NIF and Message properties become the
    ''' posted fields while the private constants are not serialised.
    ''' </summary>
    Friend Class ClientesMessageDTO

        Private Const header As String = "apikey"
        Private Const apikey As String = "YOUR_API_KEY"
        Private Const rootUrl As String = "https://notifications.example"
        Private Const actionUrl As String = "api/notificacao/"

        Public Property NIF As String
        Public Property Message As String

        Friend Sub Notificar()
            Dim client = New RestClient(Email.ClientesMessageDTO.rootUrl)
            Dim req = New RestRequest(Email.ClientesMessageDTO.actionUrl, Method.POST)
            ' The key travels as a request header, not in the body.
            req.AddHeader(Email.ClientesMessageDTO.header, Email.ClientesMessageDTO.apikey)
            req.AddJsonBody(Me)
            client.Execute(req)
        End Sub

    End Class

End Class
