Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports Microsoft.Win32
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' ===== DESIGN MANAGEMENT STATE =====


    ' -------------------------------------------------------------------------
    ' CREATE: Add a new design tab with full "Initial Design" overview
    ' -------------------------------------------------------------------------
    Private Sub AddNewDesignTab()
        ' Bumped before use, so the first design is Design1 and its color index is 1.
        _designCounter += 1

        Dim designData As New DesignTabData()
        designData.DesignName = $"Design{_designCounter}"
        ' The tab color comes from the running counter, not from the number of open designs.
        designData.BackgroundColor = GetDesignTabColor(_designCounter)

        Dim designTab As New TabItem()
        designTab.Style = TryCast(FindResource("DesignTabStyle"), Style)

        Dim headerPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim lblTab As New TextBlock With {
            .Text = designData.DesignName,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 5, 0)
        }
        Dim btnClose As New Button With {
            .Content = "×", .Width = 16, .Height = 16, .FontSize = 10, .FontWeight = FontWeights.Bold,
            .Padding = New Thickness(0), .Margin = New Thickness(2, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center, .Background = Brushes.Transparent,
            .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand, .ToolTip = "Close this design"
        }
        ' The lambda captures this designData, so the button closes its own design whichever tab
        ' is selected.
        AddHandler btnClose.Click, Sub(s, e) CloseDesignTab(designData)
        headerPanel.Children.Add(lblTab)
        headerPanel.Children.Add(btnClose)
        designTab.Header = headerPanel
        ' The TabItem is stored on the design so CloseDesignTab can later remove exactly this tab
        ' from DesignTabs.
        designData.TabItem = designTab
        WireDesignRename(designData, headerPanel, lblTab)

        ' Two columns: column 0 stretches to hold the pages, column 1 sizes to the navigation
        ' column.
        Dim contentGrid As New Grid()
        contentGrid.Background = New SolidColorBrush(DarkBackground)
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})

        Dim pageContainer As New Grid With {.Margin = New Thickness(5, 5, 0, 5), .MinWidth = 1020, .MinHeight = 710}
        Grid.SetColumn(pageContainer, 0)
        ' Parts of the layout are registered in designData.Controls under fixed keys so other
        ' methods can find them by name.
        designData.Controls("ContentContainer") = pageContainer

        Dim buttonContainer As New Grid With {.Margin = New Thickness(4, 12, 4, 2)}
        Grid.SetColumn(buttonContainer, 1)
        designData.Controls("NavPanelContainer") = buttonContainer

        ' The top padding equals the header font size (14) so the first button sits below the
        ' "Overview" label that overlaps the border's top edge.
        Dim buttonPanelBorder As New Border With {
            .Background = New SolidColorBrush(DarkPanel),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(5, 14, 5, 5),
            .VerticalAlignment = VerticalAlignment.Top,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .Height = 700
        }
        buttonContainer.Children.Add(buttonPanelBorder)

        ' Added to the same grid cell after the panel border, so it draws on top; the -8 top
        ' margin lifts it over the border line, and its DarkPanel background hides the line behind
        ' the text.
        Dim overviewLabelBorder As New Border With {
            .Background = New SolidColorBrush(DarkPanel),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(12, -8, 0, 0),
            .Padding = New Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }
        Dim overviewLabel As New TextBlock With {
            .Text = "Overview", .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold, .FontSize = HEADER_FONT_SIZE,
            .Foreground = New SolidColorBrush(OverviewAccent)
        }
        overviewLabelBorder.Child = overviewLabel
        buttonContainer.Children.Add(overviewLabelBorder)

        designData.Controls("PagePanelBorder") = buttonPanelBorder

        Dim pageButtonsStack As New StackPanel With {.Margin = New Thickness(0), .HorizontalAlignment = HorizontalAlignment.Left}
        ' This order sets the button order, and the content loop below relies on its first three
        ' entries being Initial Design, Voice Coil and Motor.
        Dim pageNames As String() = {
            "Initial Design",
            "Voice Coil",
            "Motor",
            "Spider",
            "Diaphragm",
            "Assembly Drawing",
            "Thermal",
            "Specifications",
            "Nonlinear Curves",
            "Reverse FenneLio",
            "Non-Linear FEA",
            "Dynamic FEA",
            "FEA Results",
            "Motor Calibration",
            "Motor Test Series",
            "Motor Le(x) Sweep",
            "L(x,F,I) Sweep",
            "Calibration Suite",
            "Comparison Validation",
            "Fringe Profile Sweep",
            "CYoke Sweep"
        }
        ' SelectPage rebuilds the same set; both lists must name the same pages or selected and
        ' unselected styles will disagree.
        Dim diagnosticTabNames As New HashSet(Of String) From {
            "Motor Calibration",
            "Motor Test Series",
            "Motor Le(x) Sweep",
            "L(x,F,I) Sweep",
            "Calibration Suite",
            "Comparison Validation",
            "Fringe Profile Sweep",
            "CYoke Sweep"
        }
        Dim feaTabNames As New HashSet(Of String) From {
            "Non-Linear FEA",
            "Dynamic FEA",
            "FEA Results"
        }
        For Each pageName In pageNames
            ' Motor Calibration is the first diagnostic page, so the separator line goes in only
            ' once, just before it, and only when diagnostics are shown.
            If pageName = "Motor Calibration" Then
                If Not _showDiagnosticTabs Then Continue For
                Dim separator As New Rectangle With {
                    .Height = 1,
                    .Fill = New SolidColorBrush(Color.FromRgb(100, 116, 139)),
                    .Margin = New Thickness(8, 8, 8, 4)
                }
                pageButtonsStack.Children.Add(separator)
            ElseIf pageName = "Motor Test Series" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "Motor Le(x) Sweep" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "L(x,F,I) Sweep" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "Calibration Suite" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "Comparison Validation" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "Fringe Profile Sweep" AndAlso Not _showDiagnosticTabs Then
                Continue For
            ElseIf pageName = "CYoke Sweep" AndAlso Not _showDiagnosticTabs Then
                Continue For
            End If
            ' Hides only the FEA buttons; the pages themselves are still created further down.
            If feaTabNames.Contains(pageName) AndAlso Not _showFeaTabs Then Continue For
            Dim btn As New Button With {.Content = pageName, .Tag = pageName}
            ' Diagnostic pages get the Rd style family; Initial Design starts in the selected
            ' style because its panel is the only one left visible.
            If diagnosticTabNames.Contains(pageName) Then
                btn.Style = TryCast(FindResource("PageButtonRdStyle"), Style)
            ElseIf pageName = "Initial Design" Then
                btn.Style = TryCast(FindResource("PageButtonSelectedStyle"), Style)
            Else
                btn.Style = TryCast(FindResource("PageButtonStyle"), Style)
            End If
            ' In VB each For Each pass gives the lambda its own pageName, so every button selects
            ' its own page.
            AddHandler btn.Click, Sub(s, ev) SelectPage(designData, pageName)
            ' Only pages that got a button are in PageButtons, so SelectPage restyles just those.
            designData.PageButtons(pageName) = btn
            pageButtonsStack.Children.Add(btn)
        Next

        ' The overview panel is the one page not collapsed, matching the pre-selected Initial
        ' Design button.
        Dim overviewPanel As UIElement = CreateDesignOverviewPanel(designData)
        designData.ContentPanels("Initial Design") = overviewPanel
        pageContainer.Children.Add(overviewPanel)

        WireUpCoilCalculationEvents(designData)

        ' Every other page is added collapsed; SelectPage later shows one at a time by name.
        Dim voiceCoilPage As UIElement = CreateVoiceCoilTabPage(designData)
        voiceCoilPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Voice Coil") = voiceCoilPage
        pageContainer.Children.Add(voiceCoilPage)

        Dim motorPage As UIElement = CreateMotorDisplayPage(designData)
        motorPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Motor") = motorPage
        pageContainer.Children.Add(motorPage)

        Dim imagePages As New Dictionary(Of String, String) From {
            {"Diaphragm", "Resources\ScreenCaps\ConeEdgeCap_Screen.png"},
            {"Spider", "Resources\ScreenCaps\Spider_Screen.png"}
        }
        ' Starts at index 3 because Initial Design, Voice Coil and Motor were built above.
        For pageIndex = 3 To pageNames.Length - 1
            Dim pageName = pageNames(pageIndex)
            ' Diagnostic pages are skipped here and built after this loop with their own factory
            ' methods.
            If diagnosticTabNames.Contains(pageName) Then Continue For
            If pageName = "Thermal" Then
                Dim thermalPage As UIElement = CreateThermalPage(designData)
                thermalPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = thermalPage
                pageContainer.Children.Add(thermalPage)
                Continue For
            End If
            If pageName = "Non-Linear FEA" Then
                Dim nonlinearPage As UIElement = CreateNonLinearPage(designData)
                nonlinearPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = nonlinearPage
                pageContainer.Children.Add(nonlinearPage)
                Continue For
            End If
            If pageName = "Nonlinear Curves" Then
                Dim nonlinearCurvesPage As UIElement = CreateNonlinearCurvesPage(designData)
                nonlinearCurvesPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = nonlinearCurvesPage
                pageContainer.Children.Add(nonlinearCurvesPage)
                Continue For
            End If
            If pageName = "Specifications" Then
                Dim specificationsPage As UIElement = CreateSpecificationsPage(designData)
                specificationsPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = specificationsPage
                pageContainer.Children.Add(specificationsPage)
                Continue For
            End If
            If pageName = "Spider" Then
                Dim spiderPage As UIElement = CreateSpiderTabPage(designData)
                spiderPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = spiderPage
                pageContainer.Children.Add(spiderPage)
                Continue For
            End If
            If pageName = "Diaphragm" Then
                Dim diaphragmPage As UIElement = CreateDiaphragmTabPage(designData)
                diaphragmPage.Visibility = Visibility.Collapsed
                designData.ContentPanels(pageName) = diaphragmPage
                pageContainer.Children.Add(diaphragmPage)
                Continue For
            End If
            If pageName = "Reverse FenneLio" Then
                ' The Reverse FenneLio page is a control created directly and stretched to fill the
                ' page area, not produced by a factory method.
                Dim reversePage As New ReverseFenneLioControl With {
                    .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .VerticalAlignment = VerticalAlignment.Stretch,
                    .Visibility = Visibility.Collapsed
                }
                designData.ContentPanels(pageName) = reversePage
                pageContainer.Children.Add(reversePage)
                Continue For
            End If
            Dim contentElement As UIElement
            If imagePages.ContainsKey(pageName) Then
                Dim imagePath As String = $"pack://application:,,,/ZenbeDor;component/{imagePages(pageName).Replace("\", "/")}"
                Dim imageScrollViewer As New ScrollViewer With {
                    .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                    .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                    .Background = Brushes.White
                }
                Try
                    Dim bitmap As New System.Windows.Media.Imaging.BitmapImage()
                    bitmap.BeginInit()
                    bitmap.UriSource = New Uri(imagePath, UriKind.Absolute)
                    bitmap.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bitmap.EndInit()
                    Dim displayImage As New Image With {
                        .Source = bitmap, .Stretch = Stretch.Uniform,
                        .HorizontalAlignment = HorizontalAlignment.Left,
                        .VerticalAlignment = VerticalAlignment.Top,
                        .Margin = New Thickness(10)
                    }
                    imageScrollViewer.Content = displayImage
                Catch ex As Exception
                    imageScrollViewer.Content = New TextBlock With {
                        .Text = $"{pageName} — could not load image:{vbCrLf}{imagePath}{vbCrLf}{ex.Message}",
                        .FontSize = 12, .Margin = New Thickness(20),
                        .Foreground = New SolidColorBrush(Colors.OrangeRed), .TextWrapping = TextWrapping.Wrap
                    }
                End Try
                contentElement = imageScrollViewer
            Else
                ' Pages with no dedicated branch above (Assembly Drawing, Dynamic FEA, FEA
                ' Results) get a placeholder text.
                contentElement = New TextBlock With {.Text = $"{pageName} - Coming soon", .FontSize = HEADER_FONT_SIZE, .Margin = New Thickness(20)}
            End If
            contentElement.Visibility = Visibility.Collapsed
            designData.ContentPanels(pageName) = contentElement
            pageContainer.Children.Add(contentElement)
        Next

        ' All eight diagnostic pages are built even when _showDiagnosticTabs is False; they are
        ' then reachable only through code that calls SelectPage with their names.
        Dim motorTabPage As UIElement = CreateMotorTabPage(designData)
        motorTabPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Motor Calibration") = motorTabPage
        pageContainer.Children.Add(motorTabPage)

        Dim motorTestSeriesPage As UIElement = CreateMotorTestSeriesPage(designData)
        motorTestSeriesPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Motor Test Series") = motorTestSeriesPage
        pageContainer.Children.Add(motorTestSeriesPage)

        Dim leXSweepPage As UIElement = CreateLeFemmSweepPage(designData)
        leXSweepPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Motor Le(x) Sweep") = leXSweepPage
        pageContainer.Children.Add(leXSweepPage)

        Dim lxFISweepPage As UIElement = CreateLxFISweepPage(designData)
        lxFISweepPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("L(x,F,I) Sweep") = lxFISweepPage
        pageContainer.Children.Add(lxFISweepPage)

        Dim calibrationSuitePage As UIElement = CreateCalibrationSuitePage(designData)
        calibrationSuitePage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Calibration Suite") = calibrationSuitePage
        pageContainer.Children.Add(calibrationSuitePage)

        Dim comparisonPage As UIElement = CreateComparisonTabPage(designData)
        comparisonPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Comparison Validation") = comparisonPage
        pageContainer.Children.Add(comparisonPage)

        Dim fringeProfilePage As UIElement = CreateFringeProfileSweepPage(designData)
        fringeProfilePage.Visibility = Visibility.Collapsed
        designData.ContentPanels("Fringe Profile Sweep") = fringeProfilePage
        pageContainer.Children.Add(fringeProfilePage)

        Dim cYokeSweepPage As UIElement = CreateCYokeSweepPage(designData)
        cYokeSweepPage.Visibility = Visibility.Collapsed
        designData.ContentPanels("CYoke Sweep") = cYokeSweepPage
        pageContainer.Children.Add(cYokeSweepPage)

        contentGrid.Children.Add(pageContainer)
        ' The button stack becomes the border's child only after all buttons were added to it.
        buttonPanelBorder.Child = pageButtonsStack
        contentGrid.Children.Add(buttonContainer)
        designTab.Content = contentGrid

        ' The design is in _designs before Insert and SelectedItem change the TabControl.
        _designs.Add(designData)

        ' Defaults to appending; with a plus tab present the new tab goes just before it, e.g.
        ' items [Design1, +] give plusIndex 1 and the result [Design1, Design2, +].
        Dim insertIndex As Integer = DesignTabs.Items.Count
        If _plusTab IsNot Nothing Then
            Dim plusIndex = DesignTabs.Items.IndexOf(_plusTab)
            If plusIndex >= 0 Then
                insertIndex = plusIndex
            End If
        End If
        DesignTabs.Items.Insert(insertIndex, designTab)
        ' Puts the plus tab back at the end if it was not in the item list.
        If _plusTab IsNot Nothing AndAlso Not DesignTabs.Items.Contains(_plusTab) Then
            DesignTabs.Items.Add(_plusTab)
        End If
        DesignTabs.SelectedItem = designTab
        ' Despite its name, this only writes the active design's name to the status bar.
        UpdateWindowBackground(designData)
        ' UpdateTabBackgrounds runs on Loaded, once the new tab is part of the visual tree, and
        ' again whenever WPF raises Loaded for it.
        AddHandler designTab.Loaded,
            Sub(s As Object, ev As RoutedEventArgs)
                UpdateTabBackgrounds()
            End Sub
    End Sub

    Private Sub CloseDesignTab(designData As DesignTabData)
        ' Clean designs close without a prompt.
        If designData.IsDirty Then
            Dim review = MessageBox.Show(
                $"'{designData.DesignName}' has unsaved changes. Do you want to save before closing?",
                "Save Changes?",
                MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            ' Cancel stops the close; Yes saves first (a cancelled dialog or a failed save keeps the
            ' tab open); No closes without saving.
            If review = MessageBoxResult.Cancel Then Return
            If review = MessageBoxResult.Yes Then
                Dim savePath As String = designData.FilePath
                If String.IsNullOrEmpty(savePath) Then
                    Dim dlg As New Microsoft.Win32.SaveFileDialog With {
                        .Title = "Save Design As",
                        .FileName = FileIO.DesignFileNaming.SafeFileStem(designData.DesignName) & ".FenneLioDesign",
                        .Filter = "FenneLio Design (*.FenneLioDesign)|*.FenneLioDesign|All Files (*.*)|*.*",
                        .DefaultExt = ".FenneLioDesign",
                        .AddExtension = True
                    }
                    If dlg.ShowDialog() <> True Then Return
                    savePath = dlg.FileName
                End If
                If Not SaveDesignToPath(designData, savePath, "Save Changes?") Then Return
                designData.FilePath = savePath
            End If
        End If
        ' Popup windows owned by the spider and diaphragm pages are closed before the tab goes
        ' away.
        Dim spiderControl = TryGetSpiderDesignControl(designData)
        If spiderControl IsNot Nothing Then spiderControl.ClosePopupWindows()
        Dim diaphragmControl = TryGetDiaphragmDesignControl(designData)
        If diaphragmControl IsNot Nothing Then diaphragmControl.ClosePopupWindows()
        ' The index is read before Remove, since afterwards the design is no longer in the list.
        Dim closeIndex As Integer = _designs.IndexOf(designData)
        _designs.Remove(designData)
        _suppressPlusTab = True
        Try
            DesignTabs.Items.Remove(designData.TabItem)
            If _designs.Count > 0 Then
                ' Selects the design that slid into the closed slot, or the new last one: closing
                ' index 2 of three leaves two, and Min(2, 1) selects index 1.
                Dim nextIndex As Integer = Math.Min(closeIndex, _designs.Count - 1)
                DesignTabs.SelectedIndex = nextIndex
            Else
                ' With no designs left nothing is selected, even if the plus tab remains.
                DesignTabs.SelectedIndex = -1
                lblStatus.Text = "No designs open"
            End If
        Finally
            _suppressPlusTab = False
        End Try
    End Sub

    Private Sub UpdateWindowBackground(designData As DesignTabData)
        ' A Nothing design leaves the status text unchanged.
        If designData Is Nothing Then Return
        Me.lblStatus.Text = $"Active: {designData.DesignName}"
    End Sub

    Private Sub SelectPage(designData As DesignTabData, pageName As String)
        Dim diagnosticTabNames As New HashSet(Of String) From {
            "Motor Calibration",
            "Motor Test Series",
            "Motor Le(x) Sweep",
            "L(x,F,I) Sweep",
            "Calibration Suite",
            "Comparison Validation",
            "Fringe Profile Sweep",
            "CYoke Sweep"
        }
        ' Restyles every button, so exactly one shows as selected; a page with no button leaves
        ' all buttons unselected.
        For Each kvp In designData.PageButtons
            If kvp.Key = pageName Then
                kvp.Value.Style = TryCast(FindResource(If(diagnosticTabNames.Contains(kvp.Key), "PageButtonRdSelectedStyle", "PageButtonSelectedStyle")), Style)
            Else
                kvp.Value.Style = TryCast(FindResource(If(diagnosticTabNames.Contains(kvp.Key), "PageButtonRdStyle", "PageButtonStyle")), Style)
            End If
        Next
        ' Shows only the panel whose key matches; an unknown page name collapses every panel.
        For Each kvp In designData.ContentPanels
            kvp.Value.Visibility = If(kvp.Key = pageName, Visibility.Visible, Visibility.Collapsed)
        Next
        designData.CurrentPage = pageName
        ' These three pages are refreshed each time they are shown, so they reflect the design's
        ' current state.
        If pageName = "Voice Coil" Then
            UpdateVoiceCoilTabDisplays(designData)
        ElseIf pageName = "Nonlinear Curves" Then
            RefreshNonlinearCurvesTab(designData)
        ElseIf pageName = "Specifications" Then
            RefreshSpecificationsTab(designData)
        End If
    End Sub

End Class
