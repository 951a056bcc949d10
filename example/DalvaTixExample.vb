Imports DalvaTix
Imports DorleTra

Module DalvaTixExample
  ''' <summary>A licence database in memory, a stored register decrypted, the latest version asked of the licence service's stand-in.</summary>
  Sub Run(Common As MELRADEXCommon)
    Dim Db As New DBLicense()
    Dim Product = Db.Products.AddProductsRow(Guid.NewGuid(), 11, "P", "Product", "PN", 30, True, False, False, False, True, 0, "", "", "", "me", Date.Now, "me", Date.Now)
    Db.Licenses.AddLicensesRow(Guid.NewGuid(), Product, 2, 5)
    Console.WriteLine("Licences of the product: " & Product.GetLicensesRows().Length)
    Console.WriteLine("Register 1: " & MELRADEXCrypto.Symmetric.TranslateFrom("AAECAwQFBgcICQoLDA0OD2UrLJfEi24dBNkvJGM8VnI=", 1))
    Using StandIn As New LicenseService.LicenseServiceStandIn()
      ' The licence service address in DalvaTix's settings is the stand-in's (a free port on this machine).
      Dim Settings = CType(GetType(MELRADEXLicense).Assembly.GetType("DalvaTix.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.SettingsBase)
      Settings("DalvaTix_MELRADEXLicServ_MELRADEXLicenseService") = StandIn.Url
      Using Licence As New MELRADEXLicense(Common)
        Try
          Console.WriteLine(Licence.ReportOnLatestVersion(False, Common.ProductVersion, False))
        Catch ex As Web.Services.Protocols.SoapException
          Console.WriteLine("Licence service: " & ex.Message)
        End Try
      End Using
    End Using
  End Sub
End Module
