Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Public Class LicenceApiService

    ''' <summary>
    ''' One client is shared by every call in the class; the relative paths below resolve against
    ''' BaseAddress, and a request that runs past 15 seconds is cancelled, which reaches the methods
    ''' as a TaskCanceledException. The environment variable LICENCE_SERVER_URL, when set, replaces
    ''' the default server address (for example http://127.0.0.1:5080 for the stand-in in stubs/).
    ''' </summary>
    Private Shared ReadOnly _client As HttpClient = New HttpClient() With {
        .BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("LICENCE_SERVER_URL"), "https://licence.example")),
        .Timeout = TimeSpan.FromSeconds(15)
    }

    Shared Sub New()
        ' The shared constructor runs before the client is first used, so every request asks for a
        ' JSON reply without each method setting the header.
        _client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    ' ── Registration ───────────────────────────────────────────

    Public Async Function RegisterAsync(request As RegisterRequest) _
        As Task(Of (Success As Boolean, Response As RegisterResponse, ErrorMessage As String))

        ' No exception leaves this method: every outcome becomes a tuple in which Success is True
        ' only for a 2xx status, Response is set only then, and ErrorMessage is empty only then.
        Try
            Dim json = JsonConvert.SerializeObject(request)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await _client.PostAsync("/api/registration/register", content)
            Dim body = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                ' Deserialising sits inside the Try, so a success body that is not valid JSON ends
                ' in the general Exception branch instead of escaping.
                Return (True, JsonConvert.DeserializeObject(Of RegisterResponse)(body), String.Empty)
            End If

            ' A non-2xx status raises nothing here; TryParseError turns the body into a message
            ' the customer can read.
            Return (False, Nothing, TryParseError(body))

        Catch ex As TaskCanceledException
            ' Catch clauses are tried in order, so the timeout and connection cases must stay
            ' above the general Exception clause, which would otherwise take them.
            Return (False, Nothing, "Connection timed out. Please check your internet and try again.")
        Catch ex As HttpRequestException
            Return (False, Nothing, "Cannot connect to licence server. Please check your internet connection.")
        Catch ex As Exception
            Return (False, Nothing, "Unexpected error: " & ex.Message)
        End Try

    End Function

    Public Async Function VerifyEmailAsync(request As VerifyEmailRequest) _
        As Task(Of (Success As Boolean, Response As VerifyEmailResponse, ErrorMessage As String))

        ' Same request, response and error flow as RegisterAsync, sent to the e-mail verification
        ' endpoint.
        Try
            Dim json = JsonConvert.SerializeObject(request)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await _client.PostAsync("/api/registration/verify-email", content)
            Dim body = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Return (True, JsonConvert.DeserializeObject(Of VerifyEmailResponse)(body), String.Empty)
            End If

            Return (False, Nothing, TryParseError(body))

        Catch ex As TaskCanceledException
            Return (False, Nothing, "Connection timed out. Please check your internet and try again.")
        Catch ex As HttpRequestException
            Return (False, Nothing, "Cannot connect to licence server. Please check your internet connection.")
        Catch ex As Exception
            Return (False, Nothing, "Unexpected error: " & ex.Message)
        End Try

    End Function

    ' ── Activation & Refresh ───────────────────────────────────

    Public Async Function ActivateAsync(request As ActivateRequest) _
        As Task(Of (Success As Boolean, Response As ActivateResponse, ErrorMessage As String))

        Try
            Dim json = JsonConvert.SerializeObject(request)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await _client.PostAsync("/api/licence/activate", content)
            Dim body = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Return (True, JsonConvert.DeserializeObject(Of ActivateResponse)(body), String.Empty)
            End If

            Return (False, Nothing, TryParseError(body))

        Catch ex As TaskCanceledException
            Return (False, Nothing, "Connection timed out. Please check your internet and try again.")
        Catch ex As HttpRequestException
            Return (False, Nothing, "Cannot connect to licence server. Please check your internet connection.")
        Catch ex As Exception
            Return (False, Nothing, "Unexpected error: " & ex.Message)
        End Try

    End Function

    Public Async Function RefreshAsync(licenceKey As String, machineHash As String, productCode As String) _
        As Task(Of (Success As Boolean, Jwt As String, ErrorMessage As String))

        Try
            ' The anonymous type's members are serialised under the names as declared, so the JSON
            ' keys are licenceKey, machineHash and productCode in that casing.
            Dim payload = New With {.licenceKey = licenceKey, .machineHash = machineHash, .productCode = productCode}
            Dim json = JsonConvert.SerializeObject(payload)
            Dim content = New StringContent(json, Encoding.UTF8, "application/json")
            Dim response = Await _client.PostAsync("/api/licence/refresh", content)
            Dim body = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                ' A successful refresh is read with the ActivateResponse shape, and only its Jwt
                ' is passed on.
                Dim result = JsonConvert.DeserializeObject(Of ActivateResponse)(body)
                Return (True, result.Jwt, String.Empty)
            End If

            ' On failure Jwt is String.Empty rather than Nothing, and the catch messages below are
            ' shorter than those of the other methods.
            Return (False, String.Empty, TryParseError(body))

        Catch ex As TaskCanceledException
            Return (False, String.Empty, "Connection timed out.")
        Catch ex As HttpRequestException
            Return (False, String.Empty, "Cannot connect to licence server.")
        Catch ex As Exception
            Return (False, String.Empty, "Unexpected error: " & ex.Message)
        End Try

    End Function

    ' ── Helpers ────────────────────────────────────────────────

    Private Shared Function TryParseError(body As String) As String
        ' Falls back in three steps: the server's DisplayMessage if the body parses and it is not
        ' blank, else the raw body if non-blank and under 300 characters, else a fixed message; a
        ' parse error is swallowed so the later steps still run.
        Try
            Dim err = JsonConvert.DeserializeObject(Of ApiError)(body)
            If err IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(err.DisplayMessage) Then
                Return err.DisplayMessage
            End If
        Catch
        End Try

        ' For example, a plain-text body of 9 characters is shown as it is, while a
        ' 2,000-character page or an empty body gets the fixed message.
        If Not String.IsNullOrWhiteSpace(body) AndAlso body.Length < 300 Then
            Return body
        End If

        Return "Server returned an error. Please try again."
    End Function

End Class
