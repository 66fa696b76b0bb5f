Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts stubs/ServerStub on a free 127.0.0.1 port for the tests of one class and points
''' LicenceApiService at it through LICENCE_SERVER_URL; keeps what the stub writes to its console.
''' </summary>
Public Class ServerStubProcess
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Lines As New ConcurrentQueue(Of String)
    Public ReadOnly BaseUrl As String
    Private ReadOnly _dataFolder As String

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BaseUrl = $"http://127.0.0.1:{port}"
        _dataFolder = Path.Combine(Path.GetTempPath(), "serverstub-tests-" & Guid.NewGuid().ToString("N"))

        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        For Each arg In {Path.Combine(AppContext.BaseDirectory, "ServerStub.dll"), "--port", port.ToString(),
                         "--data", _dataFolder}
            info.ArgumentList.Add(arg)
        Next
        Dim started As New TaskCompletionSource()
        _process = New Process With {.StartInfo = info}
        AddHandler _process.OutputDataReceived,
            Sub(s, e)
                If e.Data Is Nothing Then Return
                Lines.Enqueue(e.Data)
                If e.Data.Contains("listening") Then started.TrySetResult()
            End Sub
        _process.Start()
        _process.BeginOutputReadLine()
        If Not started.Task.Wait(TimeSpan.FromSeconds(30)) Then Throw New TimeoutException("ServerStub did not start.")

        Environment.SetEnvironmentVariable("LICENCE_SERVER_URL", BaseUrl)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
        _process.Dispose()
        Directory.Delete(_dataFolder, True)
    End Sub
End Class
