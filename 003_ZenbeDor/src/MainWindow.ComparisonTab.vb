Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Opens at most one plot window per design tab, or brings back the one already open. The
    ''' window and its canvas are kept on designData so a later call can find them. The drawing
    ''' itself is left to DrawLeFreqPlot. Any failure while building the window is reported in a
    ''' message box, not thrown.
    ''' </summary>
    Private Sub ShowLeFreqPlotWindow(designData As DesignTabData)
        Try
            ' IsLoaded also catches a window object that was created but is no longer live. In
            ' that case a fresh window is built instead of calling Activate on it. Each reuse also
            ' redraws, so the plot follows the current design data.
            If designData.LeFreqPlotWindow IsNot Nothing AndAlso designData.LeFreqPlotWindow.IsLoaded Then
                designData.LeFreqPlotWindow.Activate()
                DrawLeFreqPlot(designData)
                Exit Sub
            End If
            ' Owner plus CenterOwner centres the window over the main window and keeps it above
            ' it. ShowInTaskbar still gives it its own taskbar entry.
            Dim win As New Window With {
                .Title = "Le(f) at x = 0 — FEMM (blue) vs Analytical (orange)",
                .Width = 720,
                .Height = 720,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Owner = Me,
                .ResizeMode = ResizeMode.CanResize,
                .ShowInTaskbar = True
            }
            Dim stack As New StackPanel With {.Margin = New Thickness(10)}
            stack.Children.Add(New TextBlock With {
                .Text = "Le(f) at x = 0 — FEMM (blue) vs Analytical (orange)",
                .FontSize = HEADER_FONT_SIZE,
                .FontWeight = FontWeights.SemiBold,
                .Foreground = New SolidColorBrush(Color.FromRgb(&H1F, &H29, &H37)),
                .Margin = New Thickness(0, 0, 0, 8)
            })
            Dim plotBorder As New Border With {
                .Background = New SolidColorBrush(Color.FromRgb(&HFD, &HFD, &HFD)),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(&HD0, &HD0, &HD8)),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .Padding = New Thickness(8, 8, 8, 8)
            }
            ' The canvas has a fixed size of 660 by 580. Resizing the window does not rescale it,
            ' and whatever draws on it can rely on those dimensions. It is stored on designData
            ' because DrawLeFreqPlot receives only designData.
            designData.LeFreqPlotCanvas = New Canvas With {
                .Width = 660, .Height = 580,
                .Background = Brushes.White,
                .SnapsToDevicePixels = True
            }
            plotBorder.Child = designData.LeFreqPlotCanvas
            stack.Children.Add(plotBorder)
            stack.Children.Add(New TextBlock With {
                .Text = "Top: L_eff (mH) vs frequency, log X.   Bottom: R_L (Ω) vs frequency, log X, log Y.",
                .FontSize = 10,
                .Foreground = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B)),
                .Margin = New Thickness(0, 8, 0, 0)
            })
            win.Content = stack
            ' Clearing both references when the window closes makes the next call take the create
            ' path. Without this, the check above would find a closed window and the redraw would
            ' target a canvas no longer on screen.
            AddHandler win.Closed, Sub()
                                       designData.LeFreqPlotWindow = Nothing
                                       designData.LeFreqPlotCanvas = Nothing
                                   End Sub
            ' The window is stored before Show and before the first draw, so designData already
            ' points at the new window and canvas while drawing runs.
            designData.LeFreqPlotWindow = win
            win.Show()
            DrawLeFreqPlot(designData)
        Catch ex As Exception
            MessageBox.Show($"Failed to open plot window: {ex.Message}", "Show Le(f) Plot",
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Returns an estimated run time in seconds for one case as a linear formula of the three
    ''' inputs. Topology picks one of two coefficient sets. A match on "TPole" ignores case; any
    ''' other value, null included, takes the second set. Example: TPole with fpth 8, mgth 5 and
    ''' ppex 3 gives 2075.6 + 1005.6 + 49.15 + 218.4 = 3348.75.
    ''' </summary>
    Private Function EstimateMatrixFreqCaseSec(topology As String,
                                           fpth As Double,
                                           mgth As Double,
                                           ppex As Double) As Double
        Dim t As Double
        If String.Equals(topology, "TPole", StringComparison.OrdinalIgnoreCase) Then
            t = 2075.6 +
                125.7 * fpth +
                9.83 * mgth +
                72.8 * ppex
        Else
            ' The fpth and ppex coefficients match the TPole branch, while the constant and the
            ' mgth slope differ.
            Dim C0_joint As Double = 919.7
            Dim k_fpth_joint As Double = 125.7
            Dim k_ppex_joint As Double = 72.8
            Dim k_mgth_joint As Double = 76.67

            ' fpth and ppex are measured from 8 and 3, so at those values only the constant and
            ' the mgth term remain. Example: fpth 8, ppex 3 and mgth 5 give 919.7 + 383.35 =
            ' 1303.05. Values below 8 or 3 make their terms negative.
            t = C0_joint + k_mgth_joint * mgth + k_fpth_joint * (fpth - 8.0) + k_ppex_joint * (ppex - 3.0)
        End If

        ' A 600-second floor keeps low inputs from giving small or negative estimates. Example:
        ' second branch with fpth 4, ppex 3 and mgth 0 gives 919.7 − 502.8 = 416.9, which is
        ' returned as 600.
        Return Math.Max(t, 600.0)
    End Function

    ''' <summary>
    ''' Reads the diagnostic CSV files from one fixed folder and writes a single timestamped report
    ''' to another. Progress and the result go to the design tab's status label and to message
    ''' boxes. Every failure inside the Try is caught, shown in the label and in a dialog, and not
    ''' rethrown.
    ''' </summary>
    Private Async Sub RunBatchBhAnalysis(designData As DesignTabData)
        Dim inputDir As String =
            "C:\Projects\FenneLioSolution\Diagnostic Files\Le_Validation"
        Dim outputDir As String =
            "C:\Projects\FenneLioSolution\Diagnostic Files\Phase3_Calibration"

        Try
            ' A missing input folder is a warning, not an error, and nothing is created or
            ' written.
            If Not IO.Directory.Exists(inputDir) Then
                MessageBox.Show($"Input directory not found:{vbCrLf}{inputDir}",
                            "Phase 3 Batch BH", MessageBoxButton.OK,
                            MessageBoxImage.Warning)
                Exit Sub
            End If

            ' The output folder is created on demand, so only the input folder has to exist
            ' beforehand.
            If Not IO.Directory.Exists(outputDir) Then
                IO.Directory.CreateDirectory(outputDir)
            End If

            ' The pattern only matches files directly in the input folder, not in subfolders. The
            ' count here is just for the checks and messages below. The batch call gets the folder
            ' path, not this array.
            Dim diagFiles() As String =
            IO.Directory.GetFiles(inputDir, "LeDiag_*.csv")
            ' The batch is never started with zero files. The report file is not created in that
            ' case.
            If diagFiles.Length = 0 Then
                MessageBox.Show($"No LeDiag_*.csv files found in:{vbCrLf}{inputDir}",
                            "Phase 3 Batch BH", MessageBoxButton.OK,
                            MessageBoxImage.Warning)
                Exit Sub
            End If

            ' The second-resolution timestamp gives each run its own report file name. Two runs
            ' within the same second would produce the same path.
            Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim outputPath As String = IO.Path.Combine(outputDir, $"Joint_Pole_sat_Analysis_{timestamp}.csv")

            designData.LeSweepStatusLabel.Text =
                $"Phase 3 batch BH: processing {diagFiles.Length} files…"

            ' Runs on a worker thread while the window stays responsive, and the dialog below
            ' appears only after it returns. Its return value is shown as the rows written.
            Dim rowsWritten As Integer =
            Await Task.Run(Function() Calculations.LeCalibrationBatch.ProcessLeDiagDirectory(
                inputDir,
                outputPath,
                _dbContext
                ))

            ' Shows rows written against files scanned, for example 12/15, so files that gave no
            ' row can be seen from the label alone.
            designData.LeSweepStatusLabel.Text =
            $"Phase 3 batch complete: {rowsWritten}/{diagFiles.Length} cases written to {IO.Path.GetFileName(outputPath)}"

            Dim msg As String =
            $"Phase 3 batch BH analysis complete.{vbCrLf}{vbCrLf}" &
            $"Files scanned: {diagFiles.Length}{vbCrLf}" &
            $"Rows written:  {rowsWritten}{vbCrLf}{vbCrLf}" &
            $"Output:{vbCrLf}{outputPath}{vbCrLf}{vbCrLf}" &
            "Open output folder?"

            ' Explorer is started only when the user answers Yes; otherwise the method just ends.
            If MessageBox.Show(msg, "Phase 3 Batch BH",
                           MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                Try
                    ' The folder path is quoted so paths with spaces reach explorer as one
                    ' argument. The empty Catch keeps a failed launch from reaching the outer
                    ' handler after the report has already been written.
                    Process.Start(New ProcessStartInfo("explorer.exe", $"""{outputDir}""") With {.UseShellExecute = True})
                Catch
                End Try
            End If

        Catch ex As Exception
            ' The label keeps the error text until the next run overwrites it.
            designData.LeSweepStatusLabel.Text =
                $"Phase 3 batch error: {ex.Message}"
            MessageBox.Show(
            $"Phase 3 batch BH analysis failed:{vbCrLf}{vbCrLf}{ex.Message}",
            "Phase 3 Batch BH", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the comparison page: a bold header above a tab control with two inner tabs, each
    ''' filled by its own builder. Both builders get the same designData.
    ''' </summary>
    Private Function CreateComparisonTabPage(designData As DesignTabData) As UIElement
        Dim root As New Grid With {.Margin = New Thickness(8)}
        ' The Auto row fits the header, and the star row gives the tab control all remaining
        ' height.
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim header As New TextBlock With {
        .Text = "Comparison Tools",
        .FontSize = 16,
        .FontWeight = FontWeights.Bold,
        .FontFamily = New FontFamily("Segoe UI"),
        .Foreground = New SolidColorBrush(ComparisonAccent),
        .Margin = New Thickness(0, 0, 0, 8)
    }
        Grid.SetRow(header, 0)
        root.Children.Add(header)

        Dim subTabContainer As New TabControl With {
        .Background = New SolidColorBrush(DarkBackground),
        .BorderThickness = New Thickness(1),
        .BorderBrush = New SolidColorBrush(DarkBorder)
    }
        Grid.SetRow(subTabContainer, 1)
        root.Children.Add(subTabContainer)

        ' One style object is built and shared by both inner tabs, so changing BuildSubTabStyle
        ' restyles both.
        Dim innerTabStyle As Style = BuildSubTabStyle()

        Dim spdTab As New TabItem() With {.Header = "  SPD Legacy Converter  ",
        .Style = innerTabStyle}
        spdTab.Content = CreateSpdConverterTab(designData)
        subTabContainer.Items.Add(spdTab)

        Dim excelTab As New TabItem() With {.Header = "  Excel Comparison  ",
        .Style = innerTabStyle}
        excelTab.Content = CreateExcelComparisonTab(designData)
        subTabContainer.Items.Add(excelTab)

        Return root
    End Function

    ''' <summary>
    ''' Creates a TabItem style that sets font size, colours, border brush and padding through
    ''' setters. Local values set on a tab still override it.
    ''' </summary>
    Private Function BuildSubTabStyle() As Style
        Dim s As New Style(GetType(TabItem))
        s.Setters.Add(New Setter(Control.FontSizeProperty, 12.0))
        s.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(&HCB, &HD5, &HE1))))
        s.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B))))
        s.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(DarkBorder)))
        s.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(12, 6, 12, 6)))
        Return s
    End Function

    ''' <summary>
    ''' Builds the legacy-converter page and registers each control a handler needs in
    ''' designData.Controls under a "Cmp_Spd" key. These keys are the only link from the handlers
    ''' back to the controls. Renaming one here without changing its reader would break that lookup.
    ''' </summary>
    Private Function CreateSpdConverterTab(designData As DesignTabData) As UIElement
        Dim scroll As New ScrollViewer With {
        .Background = New SolidColorBrush(DarkBackground),
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
        .CanContentScroll = False
        }

        Dim root As New StackPanel With {.Margin = New Thickness(12)}

        Dim btnBar As New StackPanel With {.Orientation = Orientation.Horizontal,
                                       .Margin = New Thickness(0, 0, 0, 10)}

        Dim loadBtn As New Button With {
            .Content = "  Load .SPD File",
            .Padding = New Thickness(14, 7, 14, 7),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 10, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H3B, &H82, &HF6)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        designData.Controls("Cmp_SpdLoadBtn") = loadBtn
        btnBar.Children.Add(loadBtn)

        ' Starts disabled, so it cannot be clicked until something later enables it.
        Dim pushBtn As New Button With {
            .Content = "  Load into Main Window",
            .Padding = New Thickness(14, 7, 14, 7),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 10, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H10, &HB9, &H81)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand,
            .IsEnabled = False
        }
        designData.Controls("Cmp_SpdPushBtn") = pushBtn
        btnBar.Children.Add(pushBtn)

        root.Children.Add(btnBar)

        Dim pathBorder As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(&H33, &H41, &H55)),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10, 6, 10, 6),
            .Margin = New Thickness(0, 0, 0, 10)
        }
        Dim pathText As New TextBlock With {
            .Text = "No file loaded",
            .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)),
            .FontStyle = FontStyles.Italic
        }
        designData.Controls("Cmp_SpdPath") = pathText
        pathBorder.Child = pathText
        root.Children.Add(pathBorder)

        ' Collapsed, so the status area takes no space until it is made visible. Both the bar and
        ' its text are registered, so visibility and message can be changed separately.
        Dim statusBar As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(&H78, &H35, &H00)),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10, 6, 10, 6),
            .Margin = New Thickness(0, 0, 0, 10),
            .Visibility = Visibility.Collapsed
        }
        Dim statusText As New TextBlock With {
            .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(&HFD, &HBA, &H74)),
            .TextWrapping = TextWrapping.Wrap
        }
        designData.Controls("Cmp_SpdStatus") = statusText
        designData.Controls("Cmp_SpdStatusBar") = statusBar
        statusBar.Child = statusText
        root.Children.Add(statusBar)

        ' Holds all four result sections and starts collapsed, so the headers and empty grids stay
        ' hidden until it is shown.
        Dim resultHolder As New StackPanel With {.Visibility = Visibility.Collapsed}
        designData.Controls("Cmp_SpdResultHolder") = resultHolder

        ' Each section is a header followed by an empty two-column grid. The grids are registered
        ' so rows can be added to them later.
        resultHolder.Children.Add(BuildSpdSectionHeader("Design Identity", ComparisonAccent))
        Dim identGrid = BuildTwoColGrid()
        designData.Controls("Cmp_SpdIdentityGrid") = identGrid
        resultHolder.Children.Add(identGrid)

        resultHolder.Children.Add(BuildSpdSectionHeader("Voice Coil & Wire", ComparisonAccent))
        Dim wireGrid = BuildTwoColGrid()
        designData.Controls("Cmp_SpdWireGrid") = wireGrid
        resultHolder.Children.Add(wireGrid)

        resultHolder.Children.Add(BuildSpdSectionHeader("Motor Geometry (mm)", ComparisonAccent))
        Dim motorGrid = BuildTwoColGrid()
        designData.Controls("Cmp_SpdMotorGrid") = motorGrid
        resultHolder.Children.Add(motorGrid)

        ' This section alone gets its own accent colour, not ComparisonAccent.
        resultHolder.Children.Add(BuildSpdSectionHeader("VB6 Reference Results", Color.FromRgb(&HF9, &H7C, &H16)))
        Dim vb6Grid = BuildTwoColGrid()
        designData.Controls("Cmp_SpdVb6Grid") = vb6Grid
        resultHolder.Children.Add(vb6Grid)

        root.Children.Add(resultHolder)

        scroll.Content = root

        ' Exceptions not caught inside the load and push methods are not seen by this builder.
        AddHandler loadBtn.Click, Sub() OnSpdLoadClick(designData)
        AddHandler pushBtn.Click, Sub() OnSpdPushClick(designData)

        Return scroll
    End Function

    ''' <summary>
    ''' Draws a section title with an accent bar on the left only. The corners are rounded on the
    ''' right side only, so the flat left edge meets the bar.
    ''' </summary>
    Private Function BuildSpdSectionHeader(text As String, accent As Color) As Border
        Dim hdr As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(&H2D, &H3B, &H50)),
            .BorderBrush = New SolidColorBrush(accent),
            .BorderThickness = New Thickness(3, 0, 0, 0),
            .Padding = New Thickness(8, 5, 8, 5),
            .Margin = New Thickness(0, 12, 0, 4),
            .CornerRadius = New CornerRadius(0, 4, 4, 0)
        }
        hdr.Child = New TextBlock With {
            .Text = text,
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(accent)
        }
        Return hdr
    End Function

    ''' <summary>
    ''' Gives a fixed 190-unit label column and a value column that takes the rest of the width.
    ''' There are no rows yet, since AddSpdRow adds one per call.
    ''' </summary>
    Private Function BuildTwoColGrid() As Grid
        Dim g As New Grid()
        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(190)})
        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Return g
    End Function

    ''' <summary>
    ''' Adds one label/value line at the bottom of targetGrid. valueColor left as Nothing falls back
    ''' to the default value colour, and bold switches the value to a bold weight.
    ''' </summary>
    Private Sub AddSpdRow(targetGrid As Grid, labelText As String, value As String,
                      Optional valueColor As Color? = Nothing,
                      Optional bold As Boolean = False)
        ' The count is read before the row is added, so r is the new row's zero-based index. For
        ' example, an empty grid gives r = 0, and the third call gives r = 2.
        Dim r = targetGrid.RowDefinitions.Count
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim lbl As New TextBlock With {
            .Text = labelText, .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)),
            .Margin = New Thickness(4, 2, 4, 2), .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetRow(lbl, r) : Grid.SetColumn(lbl, 0) : targetGrid.Children.Add(lbl)

        ' The value wraps inside the star column, so long text makes the row taller instead of
        ' being cut off.
        Dim val As New TextBlock With {
            .Text = value, .FontSize = 11,
            .FontWeight = If(bold, FontWeights.Bold, FontWeights.Normal),
            .Foreground = New SolidColorBrush(If(valueColor, Color.FromRgb(&HE2, &HE8, &HF0))),
            .Margin = New Thickness(4, 2, 4, 2), .VerticalAlignment = VerticalAlignment.Center,
            .TextWrapping = TextWrapping.Wrap
        }
        Grid.SetRow(val, r) : Grid.SetColumn(val, 1) : targetGrid.Children.Add(val)
    End Sub

End Class
