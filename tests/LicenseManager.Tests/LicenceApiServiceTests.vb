''' <summary>The activation wizard's three calls, made through LicenceApiService against the stand-in server.</summary>
Public Class LicenceApiServiceTests
    Implements IClassFixture(Of ServerStubProcess)

    ''' <summary>
    ''' One process serves every test in the class through IClassFixture, so its captured console
    ''' lines outlive a single test.
    ''' </summary>
    Private ReadOnly _server As ServerStubProcess

    Public Sub New(server As ServerStubProcess)
        _server = server
    End Sub

    <Fact>
    Public Async Function RegisterAndVerifySucceedThenActivationIsRefused() As Task
        Dim api As New LicenceApiService()

        Dim registered = Await api.RegisterAsync(New RegisterRequest With {
            .FirstName = "Ada", .LastName = "Test", .Email = "ada@example.invalid",
            .CompanyName = "", .Phone = "", .Country = "Nowhere", .StateProvince = ""})
        ' ErrorMessage is the assertion's message, so a failed call shows the server's reason.
        Assert.True(registered.Success, registered.ErrorMessage)
        ' The masked form keeps the first character of the local part, stars the rest and keeps
        ' the whole domain.
        Assert.Equal("a***@example.invalid", registered.Response.EmailMasked)

        ' The code the server would e-mail is on its console.
        Dim codeLine = _server.Lines.Last(Function(l) l.StartsWith("Verification code for ada@example.invalid: "))
        ' The code is the last six characters of the most recent matching console line; Last
        ' throws if none was printed.
        Dim verified = Await api.VerifyEmailAsync(New VerifyEmailRequest With {
            .RegistrationToken = registered.Response.RegistrationToken,
            .VerificationCode = codeLine.Substring(codeLine.Length - 6)})
        Assert.True(verified.Success, verified.ErrorMessage)
        Assert.False(String.IsNullOrEmpty(verified.Response.RegistrationToken))
        ' Verification issues a new registration token, and that new one, not the first, is what
        ' activation takes.
        Assert.NotEqual(registered.Response.RegistrationToken, verified.Response.RegistrationToken)

        Dim activated = Await api.ActivateAsync(New ActivateRequest With {
            .LicenceKey = "AAAA-BBBB-CCCC-DDDD", .MachineHash = MachineFingerprint.GetMachineHash(),
            .ProductCode = "FENNELIO", .AppVersion = "1.0", .OsInfo = "test",
            .RegistrationToken = verified.Response.RegistrationToken})
        ' A refusal carries no response object, only the message checked below.
        Assert.False(activated.Success)
        Assert.Null(activated.Response)
        ' The wizard shows the server's displayMessage as the step's error.
        Assert.Equal("This licence could not be activated. This server issues no licences.", activated.ErrorMessage)
    End Function
End Class
