Imports Services.MyXML

''' <summary>
''' The settings file configs.xml, created and upgraded in steps.
''' </summary>
Public Class ConfigTests
    Public Sub New()
        World.EnterNewFolder()
    End Sub

    <Fact>
    Public Sub NewFileIsBuiltInStepsAndReadBack()
        ' Loading from nothing builds configs.xml through every upgrade step, up to Version 8. It
        ' fills the default numeric ids for the app paths, a 15-day Contabilidade interval and a
        ' 10-minute timeout, with no error recorded.
        Dim escola = New Config.Escola().Load()
        Assert.Equal("", escola.Erro)
        Dim doc = XDocument.Load("configs.xml")
        Assert.Equal("8", doc.Root.Element("Version").Value)
        Dim pathes = doc.Root.Element("Pathes")
        Assert.Equal("1", pathes.Element("InovarProfissional").@value)
        Assert.Equal("6", pathes.Element("InovarPessoal_RH").@value)
        Assert.Equal("19", pathes.Element("InovarPAA").@value)
        Assert.Equal("15", doc.Root.Element("SQLServer").Element("Copia").Element("Contabilidade").Value)
        Assert.Equal("10", doc.Root.Element("Configs").Element("IoTxTimeoutMinutes").Value)

        escola.Nome = "Escola" : escola.NomeImpressao = "E" : escola.Cod_Cliente = "1" : escola.Email = "a@b.example"
        ' EmailResp holds several addresses separated by "; ". EmailsResp splits that text, and
        ' the spaces are gone, giving exactly two entries.
        escola.EmailResp = "x@b.example; y@b.example" : escola.RecebeAvisos = True : escola.NomeImpressaoProfissional = "EP" : escola.NIF = "500"
        Assert.True(escola.Save())
        Dim again = New Config.Escola().Load()
        Assert.Equal({"x@b.example", "y@b.example"}, again.EmailsResp)
        Assert.True(again.RecebeAvisos)

        Dim configs = New Config.Configs().Load()
        configs.Frequencia = 1 : configs.Caminho = "/tmp/x/"
        configs.Save()
        Assert.Equal(1, New Config.Configs().Load().Frequencia)

        Dim paths = New Config.Pathes().Load()
        paths.InovarAlunos = "/srv/alunos/"
        paths.Save()
        ' Only InovarAlunos has been given a path, and with True the list is expected to hold just
        ' that one app.
        Assert.Equal(AppItem.InovarAlunos, New Config.Pathes().LoadAsList(True).Single().App)
        Assert.Equal("/srv/alunos/", New Config.Pathes().LoadAsDictionary()(AppItem.InovarAlunos).AppPath)
        ' Lookup by path ignores case, so "/SRV/Alunos/" still finds InovarAlunos. A path that no
        ' app has gives AppItem.Nenhum.
        Assert.Equal(AppItem.InovarAlunos, New Config.Pathes().TryGetAppItemByPath("/SRV/Alunos/"))
        Assert.Equal(AppItem.Nenhum, New Config.Pathes().TryGetAppItemByPath("/srv/other/"))

        Dim sql = New Config.SQLServer().Load()
        sql.CopyHour = 4 : sql.CopyDays(BdItem.Imagens).DaysOfInterval = 7
        sql.Save()
        Dim sqlAgain = New Config.SQLServer().Load()
        Assert.Equal(4, sqlAgain.CopyHour)
        Assert.Equal(7, sqlAgain.CopyDays(BdItem.Imagens).DaysOfInterval)

        Assert.Contains("<Pathes>", New Config().AsString())
    End Sub

    <Fact>
    Public Sub OldFileRunsOnlyTheLaterStepsAndKeepsItsValues()
        ' A file at version 5 should run only the steps after 5. Its school name and path survive,
        ' and the timeout setting appears. No Copia section is added under SQLServer, because the
        ' step that adds it is expected to have been skipped.
        File.WriteAllText("configs.xml",
            "<root><Version>5</Version><Escola><Nome>Old</Nome></Escola><Configs><Frequencia>2</Frequencia></Configs>" &
            "<Pathes><InovarProfissional value=""1"">/srv/p/</InovarProfissional></Pathes><SQLServer/></root>")
        Dim paths = New Config.Pathes().LoadAsList()
        Dim doc = XDocument.Load("configs.xml")
        Assert.Equal("8", doc.Root.Element("Version").Value)
        Assert.Equal("Old", doc.Root.Element("Escola").Element("Nome").Value)
        Assert.Equal("10", doc.Root.Element("Configs").Element("IoTxTimeoutMinutes").Value)
        Assert.Null(doc.Root.Element("SQLServer").Element("Copia"))
        ' The app paths come back in this order. The first one keeps the path that the old file
        ' gave it.
        Assert.Equal({"InovarProfissional", "InovarPAA", "InovarPessoal_RH"}, paths.Select(Function(p) p.AppName))
        Assert.Equal("/srv/p/", paths(0).AppPath)
    End Sub

    <Fact>
    Public Sub SchoolDataKeepsThePrintNameOfTheMainWebAppApart()
        Dim escola = New Config.Escola().Load()
        escola.EmailResp = "" : escola.NomeImpressao = "" : escola.NomeImpressaoProfissional = ""
        escola.Save()
        ' For Web_Principal, the print name goes to NomeImpressaoProfissional and NomeImpressao
        ' stays empty. For any other app it goes to NomeImpressao. The NIF is saved in both cases.
        Utils.SaveSchoolData(AppItem.Web_Principal, "Escola", "Impressa", "501", "C1", "e@x.example")
        Dim saved = New Config.Escola().Load()
        Assert.Equal("Impressa", saved.NomeImpressaoProfissional)
        Assert.Equal("", saved.NomeImpressao)
        Utils.SaveSchoolData(AppItem.InovarAlunos, "Escola", "Outra", "501", "C1", "e@x.example")
        Assert.Equal("Outra", New Config.Escola().Load().NomeImpressao)
        Assert.Equal("501", New Config.Escola().Load().NIF)
    End Sub
End Class
