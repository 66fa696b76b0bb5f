Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' ── Background update check (shows UpdateNoticeWindow when needed) ──

    Private Async Sub RunUpdateCheck()

        ' Every early exit and every exception ends the method quietly; being Async Sub, its
        ' caller can neither await it nor observe a failure.
        Try
            Dim info As VersionInfo = Await FeedbackClient.GetVersionAsync()

            ' Without a latest version nothing is compared, even if a message or minimum version
            ' came back.
            If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.LatestVersion) Then
                Exit Try
            End If

            Dim current As String = FeedbackEnvironment.AppVersion()

            Dim isOlder As Boolean = VersionCompare.IsOlder(current, info.LatestVersion)
            Dim isDeprecated As Boolean = VersionCompare.IsOlder(current, info.MinSupportedVersion)

            Dim hasMessage As Boolean = Not String.IsNullOrWhiteSpace(info.Message)

            ' For example, with the same version as the latest, no minimum breach and a blank
            ' message, nothing is shown.
            If Not (isOlder OrElse isDeprecated OrElse hasMessage) Then
                Exit Try
            End If

            ' The await can finish after the main window has closed, so the notice is skipped
            ' then.
            If Not Me.IsLoaded Then Exit Try

            Me._updateNotice = New UpdateNoticeWindow(info, current, isOlder, isDeprecated) With {
                .Owner = Me
            }

            ' The handler is attached before Show, so it covers the notice's whole lifetime.
            AddHandler Me._updateNotice.Closed, AddressOf OnUpdateNoticeClosed
            Me._updateNotice.Show()

        Catch
            ' Silent: no network, server down, malformed response.
        End Try

    End Sub

End Class
