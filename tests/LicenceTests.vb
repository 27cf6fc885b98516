''' <summary>
''' Licence keys, kept per version in the app's database; the licence service refuses them all.
''' </summary>
Public Class LicenceTests
    Public Sub New()
        World.Enter()
        ' Each test gets a fresh escola database holding only the licence table, which is where
        ' Licence reads and writes keys.
        World.Database("escola", "create table D_LicencaWeb (Licenca text, Versao text, CreatedBy text, CreatedOn datetime, ModifiedBy text, ModifiedOn datetime)")
    End Sub

    <Fact>
    Public Sub KeyIsStoredForItsVersionAndReplacedInPlace()
        ' The apostrophe in the key checks that it survives storage and reading back unchanged.
        Licence.SetKey(AppItem.InovarProfissional, 7, "KEY'7")
        Assert.Equal("KEY'7", Licence.GetKey(AppItem.InovarProfissional, 7))
        ' Asking for a lower version still finds the key stored for version 7, while version 8
        ' gets an empty string.
        Assert.Equal("KEY'7", Licence.GetKey(AppItem.InovarProfissional, 6))
        Assert.Equal("", Licence.GetKey(AppItem.InovarProfissional, 8))

        Licence.SetKey(AppItem.InovarProfissional, 7, "KEY-7b")
        ' The first call replaces the key in the same row. The blank key leaves it alone, so the
        ' table still holds a single row with KEY-7b and the same user in both audit columns.
        Licence.SetKey(AppItem.InovarProfissional, 7, " ")
        Dim rows = iSQL.Q("select Licenca, Versao, CreatedBy, ModifiedBy from D_LicencaWeb", World.ConnectionStringOf("escola"))
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal({"KEY-7b", "7", "InovarUpdater", "InovarUpdater"}, rows.Rows(0).ItemArray.Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Public Sub OnlyLicensedAppsHaveKeysAndTheServiceRefusesEveryOne()
        Assert.True(Licence.GetIfAppHasLicence(AppItem.InovarPAA))
        Assert.False(Licence.GetIfAppHasLicence(AppItem.InovarASE))
        Licence.SetKey(AppItem.InovarASE, 1, "K")
        ' For an app without a licence, SetKey stores nothing, so its key reads back empty.
        Assert.Equal("", Licence.GetKey(AppItem.InovarASE, 1))
        Assert.Equal("", Licence.GetKeyFromWebService(AppItem.InovarProfissional, "Escola", "500", 7))
        Licence.SetKeyToBDByWebService(AppItem.InovarProfissional, "Escola", "500", 7)
        ' The web service answers with an empty key, so storing from it leaves no key to read.
        Assert.Equal("", Licence.GetKey(AppItem.InovarProfissional, 0))
    End Sub

    <Fact>
    Public Sub OnlineVersionMustReachTheLicencedOne()
        ' These checks pass when the licensed version (second argument) is 0 or not above the
        ' online one. With 6 against 7 the check fails, and no warning mail goes out in any case.
        Assert.True(Licence.CheckLicenceDate(7, 0, Now.AddDays(100), AppItem.InovarProfissional))
        Assert.True(Licence.CheckLicenceDate(8, 7, Now.AddDays(100), AppItem.InovarProfissional))
        Assert.False(Licence.CheckLicenceDate(6, 7, Now.AddDays(100), AppItem.InovarProfissional))
        Assert.Empty(World.MailsSent())
    End Sub
End Class
