Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

#Region "Calibration Suite page"
    ' All canned presets and steel materials are surfaced as checkboxes;
    ' Validate then Start runs the selected combinations.

    ' Widgets shared by the page's handlers.

    ''' <summary>
    ''' Builds a fresh control tree on each call, but reuses the shared libraries and result
    ''' collection, and repoints every widget field at the new controls so the handlers act on the
    ''' latest page.
    ''' </summary>
    Private Function CreateCalibrationSuitePage(designData As DesignTabData) As UIElement
        ' Load the built-in preset and material lists on first use.
        If _calSuitePresetLibrary Is Nothing Then
            ' Loaded lazily, so the library calls run at most once per window rather than on every
            ' rebuild.
            _calSuitePresetLibrary = Calibration.PresetLibrary.GetBuiltInPresets()
        End If
        If _calSuiteMaterialLibrary Is Nothing Then
            _calSuiteMaterialLibrary = Calibration.PresetLibrary.GetBuiltInSteelMaterials()
        End If
        If _calSuiteResults Is Nothing Then
            _calSuiteResults = New Collections.ObjectModel.ObservableCollection(Of Calibration.CalibrationResult)()
        End If
        ' Replaced rather than cleared, so checkboxes from a previous build drop out of the maps
        ' while still living in that old tree.
        _calSuitePresetChecks = New Dictionary(Of String, CheckBox)()
        _calSuiteMaterialChecks = New Dictionary(Of String, CheckBox)()

        ' Outer grid — six rows: header | configuration | run controls | validation | results | footer.
        Dim outer As New Grid()
        outer.Margin = New Thickness(10)
        outer.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        outer.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        outer.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        outer.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        ' Only the results row is star-sized, so the grid takes all leftover height and the other
        ' five rows size to their content.
        outer.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        outer.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim header As New TextBlock With {
            .Text = "Calibration Suite — Batch BH vs FEMM Verification",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .Margin = New Thickness(0, 0, 0, 10)
        }
        Grid.SetRow(header, 0)
        outer.Children.Add(header)

        ' Top control band — preset checks + material checks side by side.
        Dim configGrid As New Grid()
        configGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        configGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        configGrid.Margin = New Thickness(0, 0, 0, 10)
        Grid.SetRow(configGrid, 1)
        outer.Children.Add(configGrid)

        ' Preset column.
        Dim presetPanel As New StackPanel()
        Grid.SetColumn(presetPanel, 0)
        configGrid.Children.Add(presetPanel)
        Dim presetHeader As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 4)}
        presetPanel.Children.Add(presetHeader)
        presetHeader.Children.Add(New TextBlock With {
            .Text = "Presets to test:",
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .VerticalAlignment = VerticalAlignment.Center
        })
        Dim selectAllBtn As New Button With {
            .Content = "All", .MinWidth = 50, .Margin = New Thickness(12, 0, 4, 0),
            .Background = New SolidColorBrush(Color.FromRgb(71, 85, 105)), .Foreground = Brushes.White,
            .FontWeight = FontWeights.SemiBold, .Cursor = Cursors.Hand
        }
        selectAllBtn.Style = BuildFlatButtonStyle()
        ' Setting IsChecked already fires each checkbox's own count handler on a change; the call
        ' after the loop also refreshes the label when nothing changed state.
        AddHandler selectAllBtn.Click, Sub(s, e)
                                           For Each cb As CheckBox In _calSuitePresetChecks.Values
                                               cb.IsChecked = True
                                           Next
                                           UpdatePresetCountLabel()
                                       End Sub
        presetHeader.Children.Add(selectAllBtn)

        Dim selectNoneBtn As New Button With {
            .Content = "None", .MinWidth = 50, .Margin = New Thickness(0, 0, 0, 0),
            .Background = New SolidColorBrush(Color.FromRgb(71, 85, 105)), .Foreground = Brushes.White,
            .FontWeight = FontWeights.SemiBold, .Cursor = Cursors.Hand
        }
        selectNoneBtn.Style = BuildFlatButtonStyle()
        ' Mirrors the All button, clearing every preset in the current map.
        AddHandler selectNoneBtn.Click, Sub(s, e)
                                            For Each cb As CheckBox In _calSuitePresetChecks.Values
                                                cb.IsChecked = False
                                            Next
                                            UpdatePresetCountLabel()
                                        End Sub
        presetHeader.Children.Add(selectNoneBtn)
        ' Created before the preset checkboxes, so the count handlers attached below always find a
        ' label to write to.
        _calSuitePresetCountLabel = New TextBlock With {
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(12, 0, 0, 0)
        }
        presetHeader.Children.Add(_calSuitePresetCountLabel)

        ' The scrollbar stays visible and height is capped at 240, so a long preset list scrolls
        ' instead of pushing the run controls and results down.
        Dim presetScroll As New ScrollViewer With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Visible,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            .MaxHeight = 240,
            .Margin = New Thickness(0, 0, 10, 0)
        }
        presetPanel.Children.Add(presetScroll)
        Dim presetStack As New StackPanel()
        presetScroll.Content = presetStack
        For Each preset As Calibration.GeometryPreset In _calSuitePresetLibrary
            ' Every preset starts checked; the initializer sets IsChecked before the handlers are
            ' attached, so no Checked event reaches them during construction.
            Dim presetCb As New CheckBox With {
                .Content = $"{preset.Name}  —  {preset.Description}",
                .IsChecked = True,
                .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
                .Margin = New Thickness(8, 2, 0, 2)
            }
            AddHandler presetCb.Checked, Sub(s, e) UpdatePresetCountLabel()
            AddHandler presetCb.Unchecked, Sub(s, e) UpdatePresetCountLabel()
            ' Keyed by preset name; two presets with the same name would both be shown, but only
            ' the later checkbox would stay in the map and be counted or toggled by All/None.
            _calSuitePresetChecks(preset.Name) = presetCb
            presetStack.Children.Add(presetCb)
        Next
        ' Needed for the initial text because construction raised no Checked events; with 5
        ' presets all checked it reads "5 of 5 selected".
        UpdatePresetCountLabel()

        ' Material column.
        Dim materialPanel As New StackPanel()
        Grid.SetColumn(materialPanel, 1)
        configGrid.Children.Add(materialPanel)
        materialPanel.Children.Add(New TextBlock With {
            .Text = "Steel materials:",
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .Margin = New Thickness(0, 0, 0, 4)
        })
        For Each materialName As String In _calSuiteMaterialLibrary
            ' Only an exact, case-sensitive match on "1006 Steel" starts checked; if the library
            ' has no such name, every material starts unchecked.
            Dim defaultChecked As Boolean = (materialName = "1006 Steel")
            Dim materialCb As New CheckBox With {
                .Content = materialName,
                .IsChecked = defaultChecked,
                .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
                .Margin = New Thickness(8, 2, 0, 2)
            }
            ' Unlike presets, material checkboxes have no count label or bulk buttons, so their
            ' state is only read from this map.
            _calSuiteMaterialChecks(materialName) = materialCb
            materialPanel.Children.Add(materialCb)
        Next

        ' Run / cancel control bar.
        Dim runControlGrid As New Grid()
        runControlGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        runControlGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        runControlGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        runControlGrid.Margin = New Thickness(0, 0, 0, 10)
        Grid.SetRow(runControlGrid, 2)
        outer.Children.Add(runControlGrid)

        ' Row 0 of the control band holds Validate, Start and Cancel left to right.
        Dim buttonStack As New StackPanel With {.Orientation = Orientation.Horizontal}
        Grid.SetRow(buttonStack, 0)
        runControlGrid.Children.Add(buttonStack)

        ' Validate is the only run button enabled at build time, so a run can only be started
        ' after whatever OnCalSuiteValidate does.
        _calSuiteValidateButton = MakeButton("Validate Plan", New SolidColorBrush(Color.FromRgb(86, 117, 224)))
        AddHandler _calSuiteValidateButton.Click, AddressOf OnCalSuiteValidate
        buttonStack.Children.Add(_calSuiteValidateButton)

        _calSuiteStartButton = MakeButton("Start Run", New SolidColorBrush(Color.FromRgb(34, 197, 94)))
        ' Starts disabled; nothing in this method enables it.
        _calSuiteStartButton.IsEnabled = False
        AddHandler _calSuiteStartButton.Click, AddressOf OnCalSuiteStart
        buttonStack.Children.Add(_calSuiteStartButton)

        _calSuiteCancelButton = MakeButton("Cancel", New SolidColorBrush(Color.FromRgb(239, 68, 68)))
        ' Also disabled at build time, since no run is in progress on a freshly built page.
        _calSuiteCancelButton.IsEnabled = False
        AddHandler _calSuiteCancelButton.Click, AddressOf OnCalSuiteCancel
        buttonStack.Children.Add(_calSuiteCancelButton)

        ' Progress band.
        Dim progressGrid As New Grid()
        progressGrid.Margin = New Thickness(0, 8, 0, 4)
        progressGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        progressGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        Grid.SetRow(progressGrid, 1)
        runControlGrid.Children.Add(progressGrid)

        ' Range is fixed at 0–100, so whatever drives it must scale progress to that range rather
        ' than to the case count.
        _calSuiteProgressBar = New ProgressBar With {.Height = 16, .Minimum = 0, .Maximum = 100, .Value = 0, .Foreground = New SolidColorBrush(Color.FromRgb(59, 130, 246))}
        Grid.SetColumn(_calSuiteProgressBar, 0)
        progressGrid.Children.Add(_calSuiteProgressBar)

        ' Auto-sized column to the right of the star-sized bar; starts at "0 / 0" before any run.
        _calSuiteProgressLabel = New TextBlock With {
            .Text = "0 / 0",
            .Foreground = New SolidColorBrush(Color.FromRgb(203, 213, 225)),
            .Margin = New Thickness(10, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(_calSuiteProgressLabel, 1)
        progressGrid.Children.Add(_calSuiteProgressLabel)

        Dim statusPanel As New StackPanel()
        Grid.SetRow(statusPanel, 2)
        runControlGrid.Children.Add(statusPanel)
        ' Two small lines under the progress bar: the first starts as "Idle.", the second empty.
        _calSuiteCurrentTestLabel = New TextBlock With {.Text = "Idle.", .Foreground = New SolidColorBrush(Color.FromRgb(148, 163, 184)), .FontSize = 11}
        statusPanel.Children.Add(_calSuiteCurrentTestLabel)
        _calSuiteStatusLabel = New TextBlock With {.Text = "", .Foreground = New SolidColorBrush(Color.FromRgb(148, 163, 184)), .FontSize = 11}
        statusPanel.Children.Add(_calSuiteStatusLabel)

        ' Validation result strip (hidden until Validate is clicked).
        Dim validationBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(30, 41, 59)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(51, 65, 85)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(4),
            .Padding = New Thickness(8),
            .Margin = New Thickness(0, 0, 0, 10),
            .Visibility = Visibility.Collapsed
        }
        Grid.SetRow(validationBorder, 3)
        outer.Children.Add(validationBorder)
        _calSuiteValidationBorder = validationBorder
        ' Caps the validation text at 200 pixels high with wrapping, so long validation output
        ' scrolls inside the strip.
        Dim validationScroll As New ScrollViewer With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            .MaxHeight = 200
        }
        validationBorder.Child = validationScroll
        _calSuiteValidationBox = New TextBlock With {
            .FontFamily = New FontFamily("Consolas"),
            .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .TextWrapping = TextWrapping.Wrap
        }
        validationScroll.Content = _calSuiteValidationBox
        ' The Tag is only set here and is not read by the code shown.
        validationBorder.Tag = "validationBorder"

        ' Results DataGrid.
        _calSuiteResultGrid = New DataGrid With {
            .AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False,
            .CanUserResizeRows = False, .IsReadOnly = True,
            .HeadersVisibility = DataGridHeadersVisibility.Column,
            .GridLinesVisibility = DataGridGridLinesVisibility.Horizontal,
            .Background = New SolidColorBrush(Color.FromRgb(30, 41, 59)),
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240)),
            .RowBackground = New SolidColorBrush(Color.FromRgb(30, 41, 59)),
            .AlternatingRowBackground = New SolidColorBrush(Color.FromRgb(38, 48, 64))
        }
        ' The header style uses a light background with black text, so it contrasts with the dark
        ' row backgrounds set above.
        Dim hdrStyle As New Style(GetType(Primitives.DataGridColumnHeader))
        hdrStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(229, 231, 235))))
        hdrStyle.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.Black))
        hdrStyle.Setters.Add(New Setter(Control.FontWeightProperty, FontWeights.SemiBold))
        hdrStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(6, 4, 6, 4)))
        hdrStyle.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(176, 182, 192))))
        hdrStyle.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 1, 1)))
        _calSuiteResultGrid.ColumnHeaderStyle = hdrStyle
        ' Each column binds by property path on CalibrationResult; a misspelled path fails binding
        ' quietly and leaves the cells blank rather than throwing.
        AddCalGridTextColumn(_calSuiteResultGrid, "Preset", "PresetName", 100)
        AddCalGridTextColumn(_calSuiteResultGrid, "Steel", "SteelMaterial", 150)
        AddCalGridTextColumn(_calSuiteResultGrid, "Status", "Status", 110)
        ' The format strings set decimals per column: F1 for Bg and elapsed time, F4 for the
        ' integral and BL values, F2 for every difference column.
        AddCalGridNumericColumn(_calSuiteResultGrid, "Bg BH", "BH_Bg", "F1", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "Bg FEMM", "FEMM_Bg", "F1", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "Bg Δ%", "Diff_Bg", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "IntB BH", "BH_IntCoilB", "F4", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "IntB FEMM", "FEMM_IntCoilB", "F4", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "IntB Δ%", "Diff_IntCoilB", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "BL BH", "BH_BL", "F4", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "BL FEMM", "FEMM_BL", "F4", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "BL Δ%", "Diff_BL", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "BL Direct", "FEMM_BLDirect", "F4", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "Direct Δ%", "Diff_BLDirect", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "FP Δ pts", "Diff_FPSat", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "BP Δ pts", "Diff_BPSat", "F2", 60)
        AddCalGridNumericColumn(_calSuiteResultGrid, "Pole Δ pts", "Diff_PoleSat", "F2", 70)
        AddCalGridNumericColumn(_calSuiteResultGrid, "Elapsed s", "ElapsedSeconds", "F1", 60)
        ' Bound to the shared collection rather than a copy, so results survive page rebuilds and
        ' a new grid shows the existing rows.
        _calSuiteResultGrid.ItemsSource = _calSuiteResults
        ' Row 4 is the star row, so the grid gets the page's spare height.
        Grid.SetRow(_calSuiteResultGrid, 4)
        outer.Children.Add(_calSuiteResultGrid)

        ' Footer — export / open-log.
        Dim footer As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 8, 0, 0)}
        Grid.SetRow(footer, 5)
        outer.Children.Add(footer)
        ' Both footer buttons start disabled; nothing in this method enables them.
        _calSuiteExportButton = MakeButton("Open CSV", New SolidColorBrush(Color.FromRgb(100, 116, 139)))
        _calSuiteExportButton.IsEnabled = False
        AddHandler _calSuiteExportButton.Click, AddressOf OnCalSuiteOpenCsv
        footer.Children.Add(_calSuiteExportButton)
        _calSuiteOpenLogButton = MakeButton("Open Log", New SolidColorBrush(Color.FromRgb(100, 116, 139)))
        _calSuiteOpenLogButton.IsEnabled = False
        AddHandler _calSuiteOpenLogButton.Click, AddressOf OnCalSuiteOpenLog
        footer.Children.Add(_calSuiteOpenLogButton)

        ' The caller hosts the returned grid; the fields set above stay pointed at its controls
        ' until the next build.
        Return outer
    End Function

    ''' <summary>
    ''' Recounts checked presets each time instead of keeping a running total, so it stays correct
    ''' however the checkboxes change.
    ''' </summary>
    Private Sub UpdatePresetCountLabel()
        ' Returns early when the page has not been built yet, so it can be called at any time.
        If _calSuitePresetCountLabel Is Nothing OrElse _calSuitePresetChecks Is Nothing Then Return
        Dim total As Integer = _calSuitePresetChecks.Count
        Dim selected As Integer = 0
        For Each cb As CheckBox In _calSuitePresetChecks.Values
            ' IsChecked is a nullable Boolean; comparing to True treats both unchecked and
            ' indeterminate as not selected.
            If cb.IsChecked = True Then selected += 1
        Next
        ' For example, 3 checked out of 5 gives "3 of 5 selected"; an empty library gives "0 of 0
        ' selected".
        _calSuitePresetCountLabel.Text = $"{selected} of {total} selected"
    End Sub

#End Region

End Class
