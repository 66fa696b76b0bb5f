''' <summary>
''' Starts stubs/ServerStub (answering /api/version with 9.0.0) and writes the appsettings.json
''' that FeedbackConfig reads beside the program, before it first loads.
''' </summary>
Public Class FeedbackServer
    Inherits ServerStubProcess

    Public Const ServedVersion As String = "9.0.0"

    Public Sub New()
        MyBase.New({"--version", ServedVersion, "--api-key", "test-key"})
        File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "appsettings.json"),
            "{""Feedback"": {""BaseUrl"": ""http://127.0.0.1:" & Port & "/"", ""ApiKey"": ""test-key""}}")
    End Sub
End Class
