' Data-transfer objects that Newtonsoft.Json maps to and from the licensing server's JSON bodies,
' with each property bound to an exact camel-case key by its attribute. The registration token
' appears in the register response, in both email-verification messages and in the activate
' request, so the caller carries it from one step's response into the next step's request.
' ActivateResponse returns the signed token and the licence details, and ApiError holds an error
' body's technical and user-facing messages.
Imports Newtonsoft.Json

''' <summary>API DTOs matching the licensing server contract.</summary>

' --- Step 1: Register ---

Public Class RegisterRequest
    <JsonProperty("firstName")> Public Property FirstName As String
    <JsonProperty("lastName")> Public Property LastName As String
    <JsonProperty("email")> Public Property Email As String
    <JsonProperty("companyName")> Public Property CompanyName As String
    <JsonProperty("phone")> Public Property Phone As String
    <JsonProperty("country")> Public Property Country As String
    <JsonProperty("stateProvince")> Public Property StateProvince As String
End Class

Public Class RegisterResponse
    <JsonProperty("registrationToken")> Public Property RegistrationToken As String
    <JsonProperty("emailMasked")> Public Property EmailMasked As String
End Class

' --- Step 2: Verify Email ---

Public Class VerifyEmailRequest
    <JsonProperty("registrationToken")> Public Property RegistrationToken As String
    <JsonProperty("verificationCode")> Public Property VerificationCode As String
End Class

Public Class VerifyEmailResponse
    <JsonProperty("registrationToken")> Public Property RegistrationToken As String
End Class

' --- Step 3: Activate ---

Public Class ActivateRequest
    ''' <summary>
    ''' The key is spelled "licenceKey", and it must match the server's spelling exactly or the
    ''' value will not bind.
    ''' </summary>
    <JsonProperty("licenceKey")> Public Property LicenceKey As String
    <JsonProperty("machineHash")> Public Property MachineHash As String
    <JsonProperty("productCode")> Public Property ProductCode As String
    <JsonProperty("appVersion")> Public Property AppVersion As String
    <JsonProperty("osInfo")> Public Property OsInfo As String
    <JsonProperty("registrationToken")> Public Property RegistrationToken As String
End Class

Public Class ActivateResponse
    <JsonProperty("jwt")> Public Property Jwt As String
    <JsonProperty("customerName")> Public Property CustomerName As String
    ''' <summary>
    ''' Starts as an empty list, so the property is not Nothing when the response has no "features"
    ''' key.
    ''' </summary>
    <JsonProperty("features")> Public Property Features As New List(Of String)()
    ''' <summary>
    ''' Nullable, so a missing or null expiry stays Nothing instead of becoming DateTime.MinValue.
    ''' </summary>
    <JsonProperty("expiryDate")> Public Property ExpiryDate As DateTime?
    ''' <summary>
    ''' Both counts read 0 when the server leaves them out.
    ''' </summary>
    <JsonProperty("activationsUsed")> Public Property ActivationsUsed As Integer
    <JsonProperty("maxActivations")> Public Property MaxActivations As Integer
End Class

' --- Common ---

Public Class ApiError
    <JsonProperty("message")> Public Property Message As String
    <JsonProperty("displayMessage")> Public Property DisplayMessage As String
End Class
