Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts stubs/ServerStub on a free 127.0.0.1 port (answering /api/version with 9.0.0) and writes
''' the appsettings.json that FeedbackConfig reads beside the program, before it first loads.
''' </summary>
Public Class FeedbackServer
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "zd-feedback-" & Guid.NewGuid().ToString("N"))
    Public Const ServedVersion As String = "9.0.0"

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "appsettings.json"),
            "{""Feedback"": {""BaseUrl"": ""http://127.0.0.1:" & port & "/"", ""ApiKey"": ""test-key""}}")

        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        For Each arg In {Path.Combine(AppContext.BaseDirectory, "ServerStub.dll"), "--port", port.ToString(),
                         "--version", ServedVersion, "--api-key", "test-key", "--data", DataFolder}
            info.ArgumentList.Add(arg)
        Next
        Dim started As New TaskCompletionSource()
        _process = New Process With {.StartInfo = info}
        AddHandler _process.OutputDataReceived,
            Sub(s, e)
                If e.Data IsNot Nothing AndAlso e.Data.Contains("listening") Then started.TrySetResult()
            End Sub
        _process.Start()
        _process.BeginOutputReadLine()
        If Not started.Task.Wait(TimeSpan.FromSeconds(30)) Then Throw New TimeoutException("ServerStub did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
        _process.Dispose()
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
    End Sub
End Class
