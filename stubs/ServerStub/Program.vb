''' <summary>
''' ServerStub: a stand-in for the licence and feedback/update server, which cannot be had here.
''' One small HTTP server on 127.0.0.1 serving what 002's LicenceApiService and 003's FeedbackClient call:
'''   POST /api/registration/register       registrationToken and emailMasked; the verification code it
'''                                         would e-mail is written to the console instead
'''   POST /api/registration/verify-email   a new registrationToken once the code is checked
'''   POST /api/licence/activate, /refresh  always refused (403, {"message","displayMessage"}): it grants no licence
'''   POST /api/feedback                    needs header X-FenneLio-Key; stores the report as {id}.json, returns {"ok","id"}
'''   GET  /api/version                     {"latestVersion",...} from the version given on the command line
'''   GET  /board                           the stored reports as an HTML list (003's Help > Known Issues)
''' Usage: ServerStub [--port 5080] [--version 1.0.0] [--min-version V] [--download-url U] [--message M]
'''                   [--api-key YOUR_API_KEY] [--data folder-for-feedback]
''' </summary>
Module Program

    Private _apiKey As String = "YOUR_API_KEY"
    Private _dataFolder As String = Path.Combine(Environment.CurrentDirectory, "feedback")
    Private _version As String
    Private _minVersion As String = String.Empty
    Private _downloadUrl As String = String.Empty
    Private _message As String = String.Empty

    ' Registrations waiting for their code (token -> e-mail and code) and those verified (token -> e-mail).
    Private ReadOnly _pending As New Dictionary(Of String, (Email As String, Code As String))
    Private ReadOnly _verified As New Dictionary(Of String, String)

    Function Main(args As String()) As Integer
        Dim port As Integer = 5080
        For i As Integer = 0 To args.Length - 2 Step 2
            Dim value As String = args(i + 1)
            Select Case args(i).ToLowerInvariant()
                Case "--port" : port = Integer.Parse(value)
                Case "--version" : _version = value
                Case "--min-version" : _minVersion = value
                Case "--download-url" : _downloadUrl = value
                Case "--message" : _message = value
                Case "--api-key" : _apiKey = value
                Case "--data" : _dataFolder = Path.GetFullPath(value)
                Case Else
                    Console.Error.WriteLine("Unknown option " & args(i))
                    Return 2
            End Select
        Next
        Directory.CreateDirectory(_dataFolder)

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"ServerStub listening on http://127.0.0.1:{port}/ (feedback stored in {_dataFolder})")

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Reply(ctx, 500, New With {.message = ex.Message, .displayMessage = "Server error."})
            End Try
        Loop
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim method As String = ctx.Request.HttpMethod
        Dim route As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        Console.WriteLine($"{method} {route}")

        If method = "GET" AndAlso route = "/api/version" Then
            If String.IsNullOrWhiteSpace(_version) Then
                Reply(ctx, 404, New With {.error = "No version was given to this server."})
            Else
                Reply(ctx, 200, New With {.latestVersion = _version, .downloadUrl = _downloadUrl,
                                          .minSupportedVersion = _minVersion, .message = _message})
            End If
            Return
        End If

        If method = "GET" AndAlso route = "/board" Then
            ShowBoard(ctx)
            Return
        End If

        If method <> "POST" Then
            Reply(ctx, 404, New With {.message = "Not found", .displayMessage = "Unknown request."})
            Return
        End If

        Dim body As String
        Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using

        Select Case route
            Case "/api/registration/register" : Register(ctx, body)
            Case "/api/registration/verify-email" : VerifyEmail(ctx, body)
            Case "/api/licence/activate", "/api/licence/refresh"
                Reply(ctx, 403, New With {
                    .message = "Licence refused",
                    .displayMessage = "This licence could not be activated. This server issues no licences."})
            Case "/api/feedback" : StoreFeedback(ctx, body)
            Case Else
                Reply(ctx, 404, New With {.message = "Not found", .displayMessage = "Unknown request."})
        End Select
    End Sub

    Private Sub Register(ctx As HttpListenerContext, body As String)
        Dim fields = If(ReadFields(body), New Dictionary(Of String, String))
        Dim email As String = fields.GetValueOrDefault("email", "")
        If {"firstName", "lastName", "email", "country"}.Any(Function(k) String.IsNullOrWhiteSpace(fields.GetValueOrDefault(k))) _
           OrElse Not email.Contains("@"c) Then
            Reply(ctx, 400, New With {.message = "Missing fields",
                                      .displayMessage = "Please give first name, last name, a valid e-mail address and country."})
            Return
        End If

        Dim code As String = RandomNumberGenerator.GetInt32(0, 1000000).ToString("D6")
        Dim token As String = Guid.NewGuid().ToString("N")
        _pending(token) = (email, code)
        Console.WriteLine($"Verification code for {email}: {code}")

        Dim at As Integer = email.IndexOf("@"c)
        Dim masked As String = email.Substring(0, 1) & "***" & email.Substring(at)
        Reply(ctx, 200, New With {.registrationToken = token, .emailMasked = masked})
    End Sub

    Private Sub VerifyEmail(ctx As HttpListenerContext, body As String)
        Dim fields = If(ReadFields(body), New Dictionary(Of String, String))
        Dim token As String = fields.GetValueOrDefault("registrationToken", "")
        Dim entry As (Email As String, Code As String) = Nothing
        If Not _pending.TryGetValue(token, entry) Then
            Reply(ctx, 400, New With {.message = "Unknown registration token",
                                      .displayMessage = "Registration not found. Please register again."})
            Return
        End If
        If fields.GetValueOrDefault("verificationCode", "").Trim() <> entry.Code Then
            Reply(ctx, 400, New With {.message = "Wrong verification code",
                                      .displayMessage = "The verification code is not correct."})
            Return
        End If

        _pending.Remove(token)
        Dim verifiedToken As String = Guid.NewGuid().ToString("N")
        _verified(verifiedToken) = entry.Email
        Console.WriteLine($"E-mail verified: {entry.Email}")
        Reply(ctx, 200, New With {.registrationToken = verifiedToken})
    End Sub

    Private Sub StoreFeedback(ctx As HttpListenerContext, body As String)
        If ctx.Request.Headers("X-FenneLio-Key") <> _apiKey Then
            Reply(ctx, 401, New With {.ok = False, .error = "Missing or wrong X-FenneLio-Key."})
            Return
        End If
        Try
            Using doc As JsonDocument = JsonDocument.Parse(body)
                If doc.RootElement.ValueKind <> JsonValueKind.Object Then Throw New JsonException()
            End Using
        Catch ex As JsonException
            Reply(ctx, 400, New With {.ok = False, .error = "The report is not a JSON object."})
            Return
        End Try

        Dim id As String = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim file As String = Path.Combine(_dataFolder, id & ".json")
        IO.File.WriteAllText(file, body, Encoding.UTF8)
        Console.WriteLine($"Feedback stored: {file}")
        Reply(ctx, 200, New With {.ok = True, .id = id})
    End Sub

    ''' <summary>The issues board that 003's Help ▸ Known Issues opens: the stored reports, newest first.</summary>
    Private Sub ShowBoard(ctx As HttpListenerContext)
        Dim html As New StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Known issues</title></head><body><h1>Known issues</h1><ul>")
        For Each file As String In Directory.GetFiles(_dataFolder, "*.json").OrderByDescending(Function(f) f)
            Dim fields = If(ReadFields(IO.File.ReadAllText(file)), New Dictionary(Of String, String))
            html.Append($"<li>[{WebUtility.HtmlEncode(fields.GetValueOrDefault("type", ""))}] " &
                        $"{WebUtility.HtmlEncode(fields.GetValueOrDefault("title", ""))} ({Path.GetFileNameWithoutExtension(file)})</li>")
        Next
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(html.Append("</ul></body></html>").ToString())
        ctx.Response.StatusCode = 200
        ctx.Response.ContentType = "text/html; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>The string-valued members of a JSON object body, or Nothing when the body is no JSON object.</summary>
    Private Function ReadFields(body As String) As Dictionary(Of String, String)
        Try
            Using doc As JsonDocument = JsonDocument.Parse(body)
                Return doc.RootElement.EnumerateObject().
                    Where(Function(p) p.Value.ValueKind = JsonValueKind.String).
                    ToDictionary(Function(p) p.Name, Function(p) p.Value.GetString())
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, payload As Object)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(payload))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
