Imports System.Security.Cryptography
Imports Microsoft.IdentityModel.JsonWebTokens
Imports Microsoft.IdentityModel.Tokens

''' <summary>
''' CheckLicence's refusal branches, each with the licence folder under a fresh temporary
''' LocalApplicationData (XDG_DATA_HOME on Linux, LOCALAPPDATA on Windows).
''' </summary>
Public Class LicenceClientTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "galnelia-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldXdg As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private ReadOnly _oldLocal As String = Environment.GetEnvironmentVariable("LOCALAPPDATA")

    Public Sub New()
        Directory.CreateDirectory(_root)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _root)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _oldXdg)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _oldLocal)
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>Writes FENNELIO.lic where CheckLicence looks for it.</summary>
    Private Sub WriteLicenceFile(content As String)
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

        Dim result = LicenceClient.CheckLicence("fennelio")

        Assert.False(result.IsLicensed)
        Assert.Equal("Licence file is empty or unreadable.", result.FailReason)
    End Sub

    <Fact>
    Public Sub TokenSignedWithAnotherKeyIsRefused()
        ' Every claim is what CheckLicence wants; only the signing key is not the licence server's.
        Using otherKey = RSA.Create(2048)
            Dim jwt = New JsonWebTokenHandler().CreateToken(New SecurityTokenDescriptor With {
                .Issuer = "LicenceServer",
                .Audience = "LicenceClients",
                .Expires = DateTime.UtcNow.AddDays(30),
                .Claims = New Dictionary(Of String, Object) From {
                    {"machine", LicenceClient.GetMachineHash()}, {"prod", "FENNELIO"},
                    {"cust", "Someone"}, {"lic", "AAAA-BBBB-CCCC-DDDD"}},
                .SigningCredentials = New SigningCredentials(New RsaSecurityKey(otherKey), SecurityAlgorithms.RsaSha256)
            })
            WriteLicenceFile("{""JwtToken"": """ & jwt & """}")

            Dim result = LicenceClient.CheckLicence("FENNELIO")

            Assert.False(result.IsLicensed)
            Assert.Equal("Licence is invalid or has been tampered with.", result.FailReason)
            Assert.Equal(String.Empty, result.CustomerName)
        End Using
    End Sub
End Class
