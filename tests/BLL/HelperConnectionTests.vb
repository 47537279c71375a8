Imports VelriRen.MyobLiveIntegration.BLL

Namespace BLL
    <Collection("Environment")>
    Public Class HelperConnectionTests
        Inherits BllEnvironment

        ''' <summary>
        ''' An empty string is the success result; a wrong password gives a message that begins with
        ''' the HTTP status the service answered, 401 here.
        ''' </summary>
        <Fact>
        Public Sub TestVelriRenConnection_EmptyWithGoodCredentials_TheErrorWithWrongOnes()
            Assert.Equal("", Helper.TestVelriRenConnection("ann", "pw1", PsaSite, "acme", "", "", "", ""))
            Assert.StartsWith("VelriRen answered 401", Helper.TestVelriRenConnection("ann", "wrong", PsaSite, "acme", "", "", "", ""))
        End Sub

        ''' <summary>
        ''' The first failing check decides the message: empty settings first, then a refused
        ''' sign-in, then a company ID that no library file carries.
        ''' </summary>
        <Fact>
        Public Sub TestMYOBConfiguration_ChecksSettingsThenConnectionThenLicence()
            Assert.Equal("MYOB Settings are empty or incomplete.", Helper.TestMYOBConfiguration(New Configuration, True).ErrorMessage)
            Assert.Equal("The MYOB user name or password is not accepted by company file 'Clearwater'.",
                         Helper.TestMYOBConfiguration(Settings("wrong"), True).ErrorMessage)
            Dim elsewhere = Settings()
            ' A fresh GUID matches no company file, so only the lookup fails while the credentials
            ' stay good.
            elsewhere.SelectedCompanyID = Guid.NewGuid().ToString()
            Assert.Equal("Company file 'Clearwater' was not found in the MYOB library.", Helper.TestMYOBConfiguration(elsewhere, True).ErrorMessage)

            ' Connected and the serial number read: the licence stand-in refuses.
            Dim result = Helper.TestMYOBConfiguration(Settings(), True)
            ' A passing connection leaves ErrorMessage empty; the licence verdict is reported
            ' separately through MyobLicenseValidationEntity.
            Assert.Equal("", result.ErrorMessage)
            Assert.False(result.MyobLicenseValidationEntity.IsValid)
        End Sub
    End Class
End Namespace
