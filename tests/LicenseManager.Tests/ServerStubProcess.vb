Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts stubs/ServerStub on a free 127.0.0.1 port for the tests of one class and points
''' LicenceApiService at it through LICENCE_SERVER_URL; keeps what the stub writes to its console.
''' ZenbeDor.Tests links this file and starts the stub with its own arguments (FeedbackServer).
''' </summary>
Public Class ServerStubProcess
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Lines As New ConcurrentQueue(Of String)
    Public ReadOnly Port As Integer
    Public ReadOnly BaseUrl As String
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "serverstub-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Me.New(Array.Empty(Of String)())
        Environment.SetEnvironmentVariable("LICENCE_SERVER_URL", BaseUrl)
    End Sub

    Protected Sub New(extraArgs As String())
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BaseUrl = $"http://127.0.0.1:{Port}"

        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        For Each arg In {Path.Combine(AppContext.BaseDirectory, "ServerStub.dll"), "--port", Port.ToString(),
                         "--data", DataFolder}.Concat(extraArgs)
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
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
        _process.Dispose()
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
    End Sub
End Class
