' Drives LicenceClient.CheckLicence through three refusals: no file, a file that cannot be parsed,
' and a well-formed token whose signature does not verify. Each test inherits TempLocalAppData, so
' the licence folder is created under a per-test temporary root. WriteLicenceFile must run before
' CheckLicence for the file to be seen.
Imports System.Security.Cryptography
Imports Microsoft.IdentityModel.JsonWebTokens
Imports Microsoft.IdentityModel.Tokens

''' <summary>
''' CheckLicence's refusal branches, each with the licence folder under a fresh temporary
''' LocalApplicationData (XDG_DATA_HOME on Linux, LOCALAPPDATA on Windows).
''' </summary>
Public Class LicenceClientTests
    Inherits TempLocalAppData

    ''' <summary>Writes FENNELIO.lic where CheckLicence looks for it.</summary>
    Private Sub WriteLicenceFile(content As String)
        ' The folder is resolved after the base constructor has redirected the environment
        ' variables, so it lands inside the temporary root.
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GalneLia\Licences")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "FENNELIO.lic"), content)
    End Sub

    <Fact>
    Public Sub NoLicenceFileIsRefused()
        Dim result = LicenceClient.CheckLicence("FENNELIO")

        Assert.False(result.IsLicensed)
        Assert.Equal("FENNELIO", result.ProductCode)
        Assert.Equal("No licence file found.", result.FailReason)
    End Sub

    <Fact>
    Public Sub UnreadableFileIsRefused()
        WriteLicenceFile("this is not a licence")

        ' The code is passed in lower case here; only the refusal and its reason are asserted, not
        ' the product code echoed back.
        Dim result = LicenceClient.CheckLicence("fennelio")

        Assert.False(result.IsLicensed)
        Assert.Equal("Licence file is empty or unreadable.", result.FailReason)
    End Sub

    <Fact>
    Public Sub TokenSignedWithAnotherKeyIsRefused()
        ' Every claim is what CheckLicence wants; only the signing key is not the licence server's.
        Using otherKey = RSA.Create(2048)
            ' A freshly made 2048-bit key signs with RS256, and the expiry 30 days ahead keeps the
            ' token's lifetime from being the reason for refusal.
            Dim jwt = New JsonWebTokenHandler().CreateToken(New SecurityTokenDescriptor With {
                .Issuer = "LicenceServer",
                .Audience = "LicenceClients",
                .Expires = DateTime.UtcNow.AddDays(30),
                .Claims = New Dictionary(Of String, Object) From {
                    {"machine", LicenceClient.GetMachineHash()}, {"prod", "FENNELIO"},
                    {"cust", "Someone"}, {"lic", "AAAA-BBBB-CCCC-DDDD"}},
                .SigningCredentials = New SigningCredentials(New RsaSecurityKey(otherKey), SecurityAlgorithms.RsaSha256)
            })
            ' Wrapped as JSON with a JwtToken property, so the file parses and the refusal comes
            ' from validation, with a different message from the unreadable case.
            WriteLicenceFile("{""JwtToken"": """ & jwt & """}")

            Dim result = LicenceClient.CheckLicence("FENNELIO")

            Assert.False(result.IsLicensed)
            Assert.Equal("Licence is invalid or has been tampered with.", result.FailReason)
            ' The customer claim must not reach the result when the signature fails; the name
            ' stays an empty string, not Nothing.
            Assert.Equal(String.Empty, result.CustomerName)
        End Using
    End Sub
End Class
