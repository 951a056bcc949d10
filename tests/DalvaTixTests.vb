Imports DalvaTix
Imports Xunit

Public Class DalvaTixTests

    ''' <summary>Starts the licence service's stand-in and puts its address (a free port on this machine) into DalvaTix's settings.</summary>
    Private Shared Function StartLicenceService() As LicenseService.LicenseServiceStandIn
        Dim StandIn As New LicenseService.LicenseServiceStandIn()
        ' DalvaTix's My.MySettings is generated as Friend in its assembly, so it is reached by
        ' reflection; Default is Shared, hence GetValue(Nothing).
        Dim Settings = CType(GetType(MELRADEXLicense).Assembly.GetType("DalvaTix.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.SettingsBase)
        Settings("DalvaTix_MELRADEXLicServ_MELRADEXLicenseService") = StandIn.Url
        Return StandIn
    End Function

    <Fact> Public Sub ProductLeadsToItsLicencesAndActivations()
        Dim Db As New DBLicense()
        Dim Now As Date = Date.Now
        ' The product row gets fixed sample values; only its ProductId is used below.
        Dim Product = Db.Products.AddProductsRow(Guid.NewGuid(), 11, "P", "Product", "PN", 30, True, False, False, False, True, 0, "", "", "", "me", Now, "me", Now)
        Dim Licence = Db.Licenses.AddLicensesRow(Guid.NewGuid(), Product, 2, 5)
        ' The activation hangs on the licence, which hangs on the product, so the three rows form
        ' a chain that the asserts walk in both directions.
        Dim Activation = Db.Activations.AddActivationsRow(Guid.NewGuid(), Licence, True, 1, 2, 0, 0, 0, 0, 0, "HOST", "", "", "", "", 0D, 0D, 0D, Now, Now.AddYears(1), 0, "me", "me", Now)
        Assert.Same(Product, Db.Products.FindByProductId(Product.ProductId))
        Assert.Same(Licence, Db.Licenses.FindByLicenseId(Licence.LicenseId))
        ' Going down from the product finds exactly one licence and one activation, the ones just
        ' added.
        Assert.Same(Activation, Db.Products.FindByProductId(Product.ProductId).GetLicensesRows().Single().GetActivationsRows().Single())
        Assert.Same(Product, Activation.LicensesRow.ProductsRow)
        ' Copy keeps both rows and relations: the copied licence still has its single activation.
        Assert.Single(CType(Db.Copy(), DBLicense).Licenses.FindByLicenseId(Licence.LicenseId).GetActivationsRows())
    End Sub

    <Fact> Public Sub LatestVersionIsRefusedByTheLicenceService()
        Using StandIn As LicenseService.LicenseServiceStandIn = StartLicenceService(),
              Licence As New MELRADEXLicense(TestCommon.Instance)
            Dim NewVersionAvailable As Boolean
            ' The call is expected to end in a SoapException, and NewVersionAvailable must still
            ' be False after it.
            Assert.Throws(Of Web.Services.Protocols.SoapException)(Function() Licence.ReportOnLatestVersion(NewVersionAvailable, "1.0", False))
            Assert.False(NewVersionAvailable)
        End Using
    End Sub

    <Fact> Public Sub StoredRegisterDecrypts()
        ' The same stored text is read once with 1 and once with 2 as the second argument; only 1
        ' gives the plain text, while 2 ends in a cryptographic exception.
        Assert.Equal("sa", MELRADEXCrypto.Symmetric.TranslateFrom("AAECAwQFBgcICQoLDA0OD2UrLJfEi24dBNkvJGM8VnI=", 1))
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() MELRADEXCrypto.Symmetric.TranslateFrom("AAECAwQFBgcICQoLDA0OD2UrLJfEi24dBNkvJGM8VnI=", 2))
    End Sub

    <Fact> Public Sub VersionAnswerTravels()
        Dim Info As New ProductVersionInfo With {.MajorVersion = 5, .MinorVersion = 1, .CurrentVersionString = "5.1", .Flags = ProductVersionInfo.ProductVersionInfo_Flags.InternalBuild}
        Dim Serializer As New Runtime.Serialization.DataContractSerializer(GetType(ProductVersionInfo))
        Using Stream As New IO.MemoryStream()
            Serializer.WriteObject(Stream, Info)
            ' Position goes back to 0 so ReadObject reads from the start; the two objects are
            ' compared through their ToString text.
            Stream.Position = 0
            Assert.Equal(Info.ToString(), Serializer.ReadObject(Stream).ToString())
        End Using
    End Sub
End Class
