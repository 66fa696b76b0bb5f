Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Small non-intrusive notice that compares the installed build with the
''' latest published build and points the user at the download page.
''' </summary>
Public Class UpdateNoticeWindow
    Inherits Window

    ''' <summary>
    ''' Never Nothing: it is an empty string when info or its DownloadUrl is missing. Both the
    ''' Download button's enabled state and the click handler test it.
    ''' </summary>
    Private ReadOnly _downloadUrl As String
    Private ReadOnly _txtTitle As TextBlock
    Private ReadOnly _txtBody As TextBlock
    Private ReadOnly _txtMessage As TextBlock
    Private ReadOnly _btnDownload As Button
    Private ReadOnly _btnDismiss As Button

    ''' <summary>
    ''' unsupported takes precedence over behindLatest. Those two branches read info's members
    ''' without a null check, so callers must pass a non-Nothing info whenever either flag is set.
    ''' </summary>
    Public Sub New(info As VersionInfo, currentVersion As String,
                   behindLatest As Boolean, unsupported As Boolean)
        _downloadUrl = If(info?.DownloadUrl, String.Empty)

        Title = "FenneLio Beta"
        Width = 380
        ' Width stays fixed at 380 while height follows the wrapped text, so the final ActualWidth
        ' is known when Loaded fires for positioning.
        SizeToContent = SizeToContent.Height
        ' WPF only accepts AllowsTransparency when WindowStyle is None. Together with the
        ' transparent background, this makes the rounded Border card the window's visible shape.
        WindowStyle = WindowStyle.None
        AllowsTransparency = True
        Background = Brushes.Transparent
        ShowInTaskbar = False
        ' The notice appears without taking focus away from the window the user is working in.
        ShowActivated = False
        Topmost = False
        FontFamily = New FontFamily("Segoe UI")
        FontSize = 12

        ' There are four Auto rows: title, body, optional message and buttons. Each row collapses
        ' to its content.
        Dim root As New Grid()
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' The title text and the close button share one cell. The 24 right margin on the text
        ' keeps a wrapped title clear of the 20-wide button at the top right.
        Dim titleRow As New Grid()
        _txtTitle = New TextBlock() With {
            .Foreground = MakeBrush("#f1f5f9"),
            .FontSize = 13,
            .FontWeight = FontWeights.SemiBold,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 24, 0)
        }
        Dim btnClose As New Button() With {
            .Content = ChrW(&H2715),
            .HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Top,
            .Width = 20, .Height = 20,
            .Padding = New Thickness(0),
            .BorderThickness = New Thickness(0),
            .Background = Brushes.Transparent,
            .Foreground = MakeBrush("#94a3b8")
        }
        AddHandler btnClose.Click, AddressOf OnCloseClick
        titleRow.Children.Add(_txtTitle)
        titleRow.Children.Add(btnClose)
        Grid.SetRow(titleRow, 0)
        root.Children.Add(titleRow)

        _txtBody = New TextBlock() With {
            .Foreground = MakeBrush("#cbd5e1"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 6, 0, 0)
        }
        Grid.SetRow(_txtBody, 1)
        root.Children.Add(_txtBody)

        ' This row starts Collapsed so it takes no space. It is shown only when info carries a
        ' non-blank Message.
        _txtMessage = New TextBlock() With {
            .Foreground = MakeBrush("#fbbf24"),
            .TextWrapping = TextWrapping.Wrap,
            .FontSize = 11,
            .Margin = New Thickness(0, 8, 0, 0),
            .Visibility = Visibility.Collapsed
        }
        Grid.SetRow(_txtMessage, 2)
        root.Children.Add(_txtMessage)

        Dim buttons As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 12, 0, 0)
        }
        ' The Later button and the title-bar button share OnCloseClick, so both simply close the
        ' window.
        _btnDismiss = New Button() With {.Content = "Later", .Padding = New Thickness(12, 4, 12, 4), .MinWidth = 72}
        AddHandler _btnDismiss.Click, AddressOf OnCloseClick
        _btnDownload = New Button() With {
            .Content = "Download",
            .Padding = New Thickness(12, 4, 12, 4),
            .MinWidth = 92,
            .Margin = New Thickness(8, 0, 0, 0)
        }
        AddHandler _btnDownload.Click, AddressOf OnDownloadClick
        buttons.Children.Add(_btnDismiss)
        buttons.Children.Add(_btnDownload)
        Grid.SetRow(buttons, 3)
        root.Children.Add(buttons)

        Dim card As New Border() With {
            .Background = MakeBrush("#0f172a"),
            .BorderBrush = MakeBrush("#3b82f6"),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(14, 12, 14, 12),
            .Child = root
        }
        Content = card

        ' If both flags are True, the out-of-date wording wins, and the body names
        ' MinSupportedVersion and LatestVersion.
        If unsupported Then
            _txtTitle.Text = "This beta build is out of date"
            _txtBody.Text =
                $"You are running {currentVersion}. Builds below " &
                $"{info.MinSupportedVersion} are no longer supported and may report " &
                "issues that have already been fixed. The latest build is " &
                $"{info.LatestVersion}."
        ElseIf behindLatest Then
            _txtTitle.Text = "A newer beta build is available"
            _txtBody.Text = $"You are running {currentVersion}. The latest build is {info.LatestVersion}."
        Else
            _txtTitle.Text = "FenneLio beta"
            _txtBody.Text = $"You are running {currentVersion}, which is current."
        End If

        If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.Message) Then
            _txtMessage.Text = info.Message
            _txtMessage.Visibility = Visibility.Visible
        End If

        ' When a flag is set but the URL is blank, the Download button stays visible but disabled.
        _btnDownload.IsEnabled = Not String.IsNullOrWhiteSpace(_downloadUrl)
        ' When the build is current there is nothing to fetch. The Download button is hidden and
        ' Later becomes Close.
        If Not behindLatest AndAlso Not unsupported Then
            _btnDownload.Visibility = Visibility.Collapsed
            _btnDismiss.Content = "Close"
        End If

        ' Placement is deferred to Loaded because ActualWidth is still zero before the first
        ' layout pass.
        AddHandler Loaded, AddressOf OnLoadedPosition
    End Sub

    ''' <summary>
    ''' Parses a "#rrggbb" string into a new brush. ColorConverter throws on a malformed string.
    ''' </summary>
    Private Shared Function MakeBrush(value As String) As SolidColorBrush
        Return New SolidColorBrush(CType(ColorConverter.ConvertFromString(value), Color))
    End Function

    ''' <summary>
    ''' Docks the notice near the top-right corner, 24 in from the right edge and 72 down. Example:
    ''' owner Left 100, width 1200 and a notice 380 wide give Left = 100 + 1200 − 380 − 24 = 896.
    ''' With no owner or a minimized owner, the work area is used instead. Any exception is
    ''' swallowed, leaving the default position.
    ''' </summary>
    Private Sub OnLoadedPosition(sender As Object, e As RoutedEventArgs)
        Try
            If Owner IsNot Nothing AndAlso Owner.WindowState <> WindowState.Minimized Then
                Left = Owner.Left + Owner.ActualWidth - ActualWidth - 24
                Top = Owner.Top + 72
            Else
                Dim area As Rect = SystemParameters.WorkArea
                Left = area.Right - ActualWidth - 24
                Top = area.Top + 72
            End If
        Catch
        End Try
    End Sub

    Private Sub OnCloseClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' UseShellExecute lets the shell open the URL in the default handler; on .NET 8 it defaults to
    ''' False. A failure shows a warning owned by this window, and the window closes either way.
    ''' </summary>
    Private Sub OnDownloadClick(sender As Object, e As RoutedEventArgs)
        Try
            If Not String.IsNullOrWhiteSpace(_downloadUrl) Then
                Process.Start(New ProcessStartInfo(_downloadUrl) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            MessageBox.Show(Me,
                            $"Could not open the download page:{vbLf}{ex.Message}",
                            "FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        Close()
    End Sub
End Class
