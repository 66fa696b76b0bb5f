Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects

''' <summary>
''' Reads licences from the credential store and rebuilds the cards and Account fields on load,
''' after the wizard closes, and in RefreshAndShow; it is hidden rather than closed during first-run
''' onboarding, because closing it ends the application.
''' </summary>
Class MainWindow

    Private ReadOnly _store As CredentialStore = New CredentialStore()
    ''' <summary>
    ''' The hash is computed once when the window is built and reused for the header and the Account
    ''' tab.
    ''' </summary>
    Private ReadOnly _machineHash As String = MachineFingerprint.GetMachineHash()

    ' ── Startup ───────────────────────────────────────────────────────
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' First run or no licences: go straight to onboarding wizard
        If Not _store.HasAnyCredentials() Then
            ' Hide is used instead of Close because Window_Closing would shut the application
            ' down; the wizard receives this window in its constructor, and returning skips
            ' filling a list that would be empty.
            Hide()
            Dim wizard As WizardWindow = New WizardWindow(Me)
            ' Closed without activating, the wizard leaves this window hidden: show it then.
            AddHandler wizard.Closed, Sub(s, ev) If Not IsVisible Then RefreshAndShow()
            wizard.Show()
            Return
        End If

        ' The header shows only the first 16 characters followed by an ellipsis; the full hash
        ' appears on the Account tab.
        TxtMachineId.Text = "Machine ID: " & _machineHash.Substring(0, 16) & "..."
        LoadLicences()
        ShowTab("Licences")
    End Sub

    ''' <summary>
    ''' Repeats the loaded path for a window that was hidden, then makes it visible; it is public so
    ''' another window can bring this one back.
    ''' </summary>
    Public Sub RefreshAndShow()
        TxtMachineId.Text = "Machine ID: " & _machineHash.Substring(0, 16) & "..."
        LoadLicences()
        ShowTab("Licences")
        Show()
    End Sub

    ' ── Licences tab ─────────────────────────────────────────────────
    Private Sub LoadLicences()
        Dim licences As List(Of LicenceInfo) = _store.GetAllLicences()
        ' Clearing first keeps repeated loads, such as after an activation, from duplicating
        ' cards.
        LicenceList.Items.Clear()

        ' With no licences the placeholder is shown and the method returns before the Account
        ' fields are written, so they keep whatever they held before.
        If licences.Count = 0 Then
            TxtNoLicences.Visibility = Visibility.Visible
            Return
        End If

        TxtNoLicences.Visibility = Visibility.Collapsed

        For Each lic As LicenceInfo In licences
            LicenceList.Items.Add(BuildLicenceCard(lic))
        Next

        ' Populate Account tab
        Dim first As LicenceInfo = licences(0)
        ' Account details come from the first licence in the order the store returns them.
        TxtAccountName.Text = first.CustomerName
        TxtAccountDetail.Text = "Activated " & first.ActivatedDate.ToLocalTime().ToString("MMM d, yyyy")
        TxtAccountMachineId.Text = _machineHash
    End Sub

    ''' <summary>
    ''' Each card is a two-column grid: the text stack sits in the star column and fills the width,
    ''' and the status badge sits in the auto column sized to its text.
    ''' </summary>
    Private Function BuildLicenceCard(ByVal lic As LicenceInfo) As Border
        Dim card As Border = New Border() With {
            .Background = Brushes.White,
            .CornerRadius = New System.Windows.CornerRadius(6),
            .Padding = New Thickness(16)
        }
        card.Margin = New Thickness(0, 0, 0, 10)
        card.Effect = New DropShadowEffect() With {
            .BlurRadius = 4,
            .ShadowDepth = 1,
            .Opacity = 0.1
        }

        Dim cardGrid As Grid = New Grid()
        cardGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        cardGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim leftPanel As StackPanel = New StackPanel()

        leftPanel.Children.Add(New TextBlock() With {
            .Text = GetProductName(lic.ProductCode),
            .FontSize = 15,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(31, 78, 121))
        })

        leftPanel.Children.Add(New TextBlock() With {
            .Text = lic.LicenceKey,
            .FontFamily = New System.Windows.Media.FontFamily("Courier New"),
            .FontSize = 12,
            .Foreground = Brushes.Gray,
            .Margin = New Thickness(0, 3, 0, 6)
        })

        ' The features line is left out entirely when the list is empty.
        If lic.Features.Count > 0 Then
            leftPanel.Children.Add(New TextBlock() With {
                .Text = "Features: " & String.Join(", ", lic.Features),
                .FontSize = 11,
                .Foreground = Brushes.DimGray,
                .Margin = New Thickness(0, 0, 0, 4)
            })
        End If

        leftPanel.Children.Add(New TextBlock() With {
            .Text = lic.ExpiryDisplay,
            .FontSize = 11,
            .Foreground = If(lic.IsExpired, Brushes.Red, Brushes.DimGray)
        })

        Dim badgeColor As System.Windows.Media.Color = If(lic.IsExpired,
            System.Windows.Media.Color.FromRgb(192, 57, 43),
            System.Windows.Media.Color.FromRgb(39, 174, 96))
        ' The badge background uses the same colour as the badge text at alpha 34 of 255, about 13
        ' percent, which gives a light tint of the status colour.
        Dim badgeBg As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(34, badgeColor.R, badgeColor.G, badgeColor.B)

        Dim badge As Border = New Border() With {
            .Background = New SolidColorBrush(badgeBg),
            .CornerRadius = New System.Windows.CornerRadius(10),
            .Padding = New Thickness(10, 4, 10, 4),
            .VerticalAlignment = VerticalAlignment.Top,
            .Child = New TextBlock() With {
                .Text = If(lic.IsExpired, "Expired", "Active"),
                .FontSize = 11,
                .FontWeight = FontWeights.Bold,
                .Foreground = New SolidColorBrush(badgeColor)
            }
        }

        Grid.SetColumn(leftPanel, 0)
        Grid.SetColumn(badge, 1)
        cardGrid.Children.Add(leftPanel)
        cardGrid.Children.Add(badge)
        card.Child = cardGrid
        Return card
    End Function

    ' ── Tab switching ─────────────────────────────────────────────────
    Private Sub ShowTab(ByVal tabName As String)
        ' Exactly one panel is visible for a known name; a name that matches none collapses all
        ' four.
        PanelLicences.Visibility = If(tabName = "Licences", Visibility.Visible, Visibility.Collapsed)
        PanelActivate.Visibility = If(tabName = "Activate", Visibility.Visible, Visibility.Collapsed)
        PanelAccount.Visibility = If(tabName = "Account", Visibility.Visible, Visibility.Collapsed)
        PanelSupport.Visibility = If(tabName = "Support", Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub Tab_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing Then Return

        ' The Activate tab opens the wizard rather than switching panels, so the Activate panel is
        ' never shown through the tabs.
        If btn.Tag.ToString() = "Activate" Then
            BtnActivate_Click(sender, e)
        Else
            ShowTab(btn.Tag.ToString())
        End If
    End Sub

    ' ── Activate tab ──────────────────────────────────────────────────
    Private Sub BtnActivate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim wizard As WizardWindow = New WizardWindow(Me)
        ' ShowDialog blocks until the wizard closes, so the reload that follows picks up any
        ' licence stored during activation.
        wizard.ShowDialog()
        LoadLicences()
    End Sub

    ' ── Support links ─────────────────────────────────────────────────
    Private Sub EmailLink_Click(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' UseShellExecute must be True on .NET 8 so the shell passes the mailto or web address to
        ' the default handler; otherwise it would be started as an executable and fail.
        Dim emailInfo As ProcessStartInfo = New ProcessStartInfo("mailto:support@vendor.example") With {
            .UseShellExecute = True
        }
        Process.Start(emailInfo)
    End Sub

    Private Sub WebLink_Click(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim browserInfo As ProcessStartInfo = New ProcessStartInfo("https://www.vendor.example") With {
            .UseShellExecute = True
        }
        Process.Start(browserInfo)
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' Closing this window ends the whole application, including a wizard that is still open.
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Shared Function GetProductName(ByVal code As String) As String
        ' ToUpper makes the match case-insensitive, so a code in any letter case maps to its
        ' display name; unknown codes are returned unchanged.
        Select Case code.ToUpper()
            Case "ROOMSCULPT"
                Return "RoomSculpt"
            Case "FENNELIO"
                Return "FenneLio"
            Case Else
                Return code
        End Select
    End Function
End Class
