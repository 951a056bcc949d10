Imports DorleTra

''' <summary>The product's licence facts: the latest product version as the licence web service (address in My.Settings) reports it.</summary>
Public Class MELRADEXLicense
    Implements IDisposable

    Private ReadOnly cMELRADEX As MELRADEXCommon
    Private LicService As MELRADEXLicServ.MELRADEXLicenseService

    Public Sub New(Common As MELRADEXCommon)
        cMELRADEX = Common
        LicService = New MELRADEXLicServ.MELRADEXLicenseService()
    End Sub

    ''' <summary>
    ''' Asks the licence web service for the latest version of this product. NewVersionAvailable tells whether
    ''' it is newer than ProductVersion. Returns the service's answer; with OnlyIfNewer, "" while ProductVersion
    ''' is current. A service that can't be reached or refuses throws.
    ''' </summary>
    Public Function ReportOnLatestVersion(ByRef NewVersionAvailable As Boolean, ProductVersion As String, OnlyIfNewer As Boolean) As String
        Dim Info As ProductVersionInfo = LicService.GetProductVersionInfo(cMELRADEX.MELRADEX_ProductId)
        Dim Mine As String() = (ProductVersion & ".0.0.0").Split("."c)
        NewVersionAvailable = New Version(Info.MajorVersion, Info.MinorVersion, Info.CurrentVersion, Info.CurrentRelease) >
            New Version(CInt(Mine(0)), CInt(Mine(1)), CInt(Mine(2)), CInt(Mine(3)))
        If OnlyIfNewer AndAlso Not NewVersionAvailable Then Return ""
        Return Info.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If LicService IsNot Nothing Then LicService.Dispose()
        LicService = Nothing
    End Sub

    ''' <summary>One machine holding an activation of a licence, as a licence update carries it.</summary>
    <Runtime.Serialization.DataContract()> Public Class MELRADEX_ActiveMachine
        <Runtime.Serialization.DataMember(Order:=1)> Public Property ActivationId As Guid
        <Runtime.Serialization.DataMember(Order:=2)> Public Property MachineName As String
        <Runtime.Serialization.DataMember(Order:=3)> Public Property Expiration As Date

        Public Overrides Function ToString() As String
            Return String.Format("MELRADEX_ActiveMachine ActivationId={0}, MachineName={1}, Expiration={2:d}", ActivationId, MachineName, Expiration)
        End Function
    End Class
End Class
