' Sends notification emails built from the stored school configuration. UpdatedApps tells the
' school's responsible addresses which of the given apps were updated, with each app's assembly
' version and change-log link. LicencaAExpirar warns both the client and the general address from
' configuration that a licence ends on a given date. A state check gates it and the send time is
' recorded, so the warning is not repeated on every run.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Enums
Imports GalmelioMais.Core.Extensions
Imports Services.MyXML

Public Class WarningUs
    Public Sub UpdatedApps(ParamArray apps() As AppItem)

        Dim config = New MyXML.Config.Escola().Load
        ' Nothing is sent when no apps were passed or the school has opted out of notices. The
        ' configuration is loaded before these checks.
        If apps.Count = 0 Then Exit Sub
        If Not config.RecebeAvisos Then Exit Sub

        'Uma versão do Assembly
        Dim info = String.Format("" & vbCrLf &
           "{0} ({1})" & vbCrLf & vbCrLf &
           "Para ler o registo das alterações, clique no endereço." & vbCrLf, config.Nome, config.NIF)

        ' Only apps that have a configured path are listed, so an updated app without a path entry
        ' is silently left out. The email is still sent even if no line is added.
        For Each path In New Config.Pathes().LoadAsList
            If path.App = AppItem.Nenhum Then Continue For
            If Not apps.Contains(path.App) Then Continue For

            Dim webCfg = Web.Load(path.App)

            info &= String.Format(vbCrLf & "- {0}: {1} ({2})", GetDescription(path.App), webCfg.Assembly, webCfg.Log)

        Next

        ' The recipients are all the school's responsible addresses.
        Email.Send(config.EmailsResp, "Galmelio +AZ - Aplicações Atualizadas", info, Nothing)

    End Sub

    Public Sub LicencaAExpirar(app As String, data As Date)

        'pode enviar?
        If Not MyXML.AppStateHelper.CheckIfCanSendWarningLicence Then Exit Sub

        ' The first message goes to the client and the second to the general address. Each uses
        ' different name fields from the same configuration.
        Dim config = New MyXML.Config.Escola().Load

        'Cliente
        Dim message As String = String.Format("" & vbCrLf & _
          "{0} ({1})" & vbCrLf & _
          "               " & vbCrLf & _
          "Esta é uma mensagem automática enviada pelo serviço de atualizações Galmelio{2}." & vbCrLf & _
          "Na data de {3} termina o Contrato de Serviço de Continuidade ou a Licença Anual para o módulo {4}." & vbCrLf & _
          "Sugerimos que entre em contacto com a GALMELIO, no sentido de validar a situação." & vbCrLf & vbCrLf & _
          "Agradecemos a vossa disponibilidade," & vbCrLf & _
          "Serviço Update",
          config.Nome, config.NIF, If(Services.C.Config.HostedByGalmelio, "", ", instalado no vosso servidor)"), data.To_ddmmyyyy_ZeroPadded, app)

        ' The installed-on-your-server suffix is added only when HostedByGalmelio is false.
        Email.Send(config.EmailsResp, "Galmelio +AZ - Licença", message, Nothing)

        'Galmelio
        message = String.Format("" & vbCrLf & _
          "Contrato de Serviço de Continuidade ou a Licença Anual a terminar." & _
          vbCrLf & vbCrLf & _
          "Nome: {0}" & vbCrLf & _
          "NIF: {1}" & vbCrLf & _
          "Contacto: {2}" & vbCrLf & _
          "Aplicação: {3}" & vbCrLf & _
          "Data limite: {4}",
          config.NomeImpressao, config.NIF, String.Join("; ", config.EmailsResp), app, data.To_ddmmyyyy_ZeroPadded)

        ' The general address comes from configuration, not from the school data.
        Email.Send({C.Config.EMAIL_Geral}, "Galmelio +AZ - Licença", message, Nothing)

        ' Runs only after both Send calls return. The check at the top relies on this timestamp to
        ' throttle later warnings.
        AppStateHelper.UpdateLastLicenceWarning()
    End Sub

End Class
