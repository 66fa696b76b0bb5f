''' <summary>
''' Tests FeedbackClient against the FeedbackServer fixture, which xUnit builds once for the class
''' and passes to the constructor. The fixture's appsettings.json points the client at the local
''' server. One test submits a report and finds its stored JSON under DataFolder by the returned id.
''' The other test checks that the served version is read back as-is.
''' </summary>
Public Class FeedbackTests
    Implements IClassFixture(Of FeedbackServer)

    Private ReadOnly _server As FeedbackServer

    Public Sub New(server As FeedbackServer)
        _server = server
    End Sub

    <Fact>
    Public Async Function SubmitStoresTheReportOnTheServer() As Task
        Dim req As New FeedbackRequest With {
            .Title = "Crash on Save", .Description = "Steps...", .Severity = "High",
            .AppVersion = FeedbackEnvironment.AppVersion(), .ImageCount = 0}
        Dim resp = Await FeedbackClient.SubmitAsync(req)

        Assert.True(resp.Ok, resp.Error)
        Assert.False(String.IsNullOrEmpty(resp.Id))
        Dim stored = File.ReadAllText(Path.Combine(_server.DataFolder, resp.Id & ".json"))
        Assert.Contains("Crash on Save", stored)
    End Function

    <Fact>
    Public Async Function VersionCheckSeesTheNewerServedVersion() As Task
        Dim info = Await FeedbackClient.GetVersionAsync()

        Assert.NotNull(info)
        Assert.Equal(FeedbackServer.ServedVersion, info.LatestVersion)
        ' The assertion needs the app's own version to compare as older than the served 9.0.0.
        Assert.True(VersionCompare.IsOlder(FeedbackEnvironment.AppVersion(), info.LatestVersion))
    End Function

End Class
