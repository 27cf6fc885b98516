Imports Services.MyXML

''' <summary>
''' E-mail warnings, through the SMTP server that the e-mail database names.
''' </summary>
Public Class EmailTests
    Public Sub New()
        ' Each test has InovarProfissional installed, so that there is an app to report on when
        ' warnings are sent.
        World.Enter()
        World.InstallApp(AppItem.InovarProfissional, World.MainApp)
    End Sub

    Private Sub SetWarnings(receive As Boolean)
        Dim escola = New Config.Escola().Load()
        ' Fills the school data that the warnings use. The flag chooses whether the school
        ' receives warnings at all.
        escola.Nome = "Escola Um" : escola.NomeImpressao = "E1" : escola.Cod_Cliente = "" : escola.Email = ""
        escola.EmailResp = "dir@school.example" : escola.RecebeAvisos = receive : escola.NomeImpressaoProfissional = "" : escola.NIF = "500"
        escola.Save()
    End Sub

    <Fact>
    Public Sub EachRecipientGetsTheMessage()
        ' Every recipient gets a separate message with the same body and a fixed sender.
        Email.Send({"a@school.example", "b@school.example"}, "Assunto", "Texto do aviso")
        Dim mails = World.MailsSent()
        Assert.Equal(2, mails.Count)
        Assert.All(mails, Sub(m) Assert.Contains("Texto do aviso", m))
        Assert.Contains("To: a@school.example", mails(0))
        Assert.Contains("From: updater@school.example", mails(0))
    End Sub

    <Fact>
    Public Sub UpdatedAppsAreReportedOnlyWhenWarningsAreOn()
        SetWarnings(False)
        ' With warnings off, nothing is sent even when an app is named.
        Call New WarningUs().UpdatedApps(AppItem.InovarProfissional)
        Assert.Empty(World.MailsSent())

        SetWarnings(True)
        ' When no apps are passed, nothing is sent.
        Call New WarningUs().UpdatedApps()
        Assert.Empty(World.MailsSent())
        ' BI is not installed here, so only InovarProfissional is listed. The message names the
        ' school followed by its NIF in parentheses.
        Call New WarningUs().UpdatedApps(AppItem.InovarProfissional, AppItem.BI)
        Dim mail = World.MailsSent().Single()
        Assert.Contains("To: dir@school.example", mail)
        Assert.Contains("Escola Um (500)", mail)
        Assert.Contains("- InovarProfissional: ", mail)
        Assert.DoesNotContain("- BI", mail)
    End Sub

    <Fact>
    Public Sub LicenceExpiryWarnsSchoolAndMakerOnceADay()
        SetWarnings(True)
        ' An expiry 10 days away triggers a warning to the school, showing the date, and another
        ' to the maker. Because the licence warning is limited to once a day, the second call the
        ' same day sends nothing.
        Assert.True(Licence.CheckLicenceDate(7, 7, Now.AddDays(10), AppItem.InovarProfissional))
        Dim mails = World.MailsSent()
        Assert.Equal(2, mails.Count)
        Assert.Contains("To: dir@school.example", mails(0))
        Assert.Contains(Now.AddDays(10).ToString("dd-MM-yyyy"), mails(0))
        Assert.Contains("To: geral@empresa.example", mails(1))
        Licence.CheckLicenceDate(7, 7, Now.AddDays(10), AppItem.InovarProfissional)
        Assert.Equal(2, World.MailsSent().Count)
    End Sub
End Class
