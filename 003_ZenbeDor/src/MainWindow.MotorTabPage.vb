Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window
    ''' <summary>
    ''' Builds the whole motor tab for one design and returns its root grid without attaching it
    ''' anywhere. Along the way it stores the temperature box, several buttons and the chart canvas
    ''' in designData.Controls under string keys, so a second call for the same designData assigns
    ''' fresh controls to those same keys. Every button is wired to a MainWindow method, so all tabs
    ''' built by this function share one handler per action.
    ''' </summary>
    Private Function CreateMotorTabPage(designData As DesignTabData) As UIElement
        ' Main container with grid layout
        Dim container As New Grid With {
            .Margin = New Thickness(10),
            .VerticalAlignment = VerticalAlignment.Stretch,
            .HorizontalAlignment = HorizontalAlignment.Stretch
        }

        ' The title row sizes to its text and the star row takes all remaining height. That
        ' bounded height is what lets the ScrollViewer in the content grid show a vertical scroll
        ' bar instead of growing to fit the whole table.
        container.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        container.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        ' Title
        Dim title As New TextBlock With {
            .Text = "Motor Calculation Comparison: B-H Iteration | FEMM FEA",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Segoe UI"),
            .Margin = New Thickness(0, 0, 0, 10)
        }
        Grid.SetRow(title, 0)
        container.Children.Add(title)

        ' Content grid
        Dim contentGrid As New Grid
        ' The table column is fixed at 610 px and the chart column takes the rest. For example,
        ' 1180 px of inner width leaves 570 px for the chart, so a narrower window shrinks only
        ' the chart side.
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(610)})
        contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Grid.SetRow(contentGrid, 1)
        container.Children.Add(contentGrid)

        ' Left panel (table) with scroll wrapper
        Dim leftScroll As New ScrollViewer With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .Margin = New Thickness(0, 0, 10, 0)
        }
        ' The ScrollViewer's 10 px right margin leaves 600 px inside the 610 px column. Its
        ' horizontal scroll bar stays at the WPF default of disabled, so the table is measured
        ' against that width rather than scrolled sideways.
        Grid.SetColumn(leftScroll, 0)
        contentGrid.Children.Add(leftScroll)

        Dim leftPanel As New Grid()

        ' The five fixed widths add up to 445 px (160 + 75 + 75 + 80 + 55), well inside the 600 px
        ' available. Changing any of them changes that total and every span that covers all five
        ' columns, including the button strip below.
        leftPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(160)}) ' Parameter
        leftPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(75)})  ' B-H
        leftPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(75)})  ' FEMM
        leftPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(80)})  ' Measured
        leftPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(55)})  ' Diff%

        ' One running row index serves every helper call. Each helper receives the current index
        ' and this method advances it afterwards, so the order of the calls below is the order of
        ' the rows on screen. Adding a row needs a new call plus its own increment.
        Dim row As Integer = 0

        ' Header
        AddMotorCompHeader(leftPanel, row, "Parameter", 0)
        ' All five header cells share one row index and differ only by their column argument; the
        ' index advances once, after the last of them.
        AddMotorCompHeader(leftPanel, row, "B-H Iter", 1)
        AddMotorCompHeader(leftPanel, row, "FEMM", 2)
        AddMotorCompHeader(leftPanel, row, "Measured", 3)
        AddMotorCompHeader(leftPanel, row, "Diff %", 4)
        row += 1

        ' Separators and section headers consume a row index of their own, just like data rows, so
        ' each section takes two rows before its first value.
        AddMotorTabSeparator(leftPanel, row) : row += 1
        AddMotorCompSectionHeader(leftPanel, row, "Key Outputs") : row += 1
        ' Each comparison row receives designData, a short key ("Bg" here) and a display label.
        ' The key is the identifier, not the label: renaming a label only changes the text, while
        ' changing a key changes which entry the row is tied to.
        AddMotorCompRow(leftPanel, designData, row, "Bg", "Gap Flux Density (Gauss)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "IntB", "Integrated Coil B (T)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BL", "BL Product (T·m)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BLDirect", "BL Direct JxB (T·m)") : row += 1
        ' FEMM-vs-closed-form Xmax outputs.
        AddMotorCompRow(leftPanel, designData, row, "Xmax82", "Xmax @ 82% BL (mm)") : row += 1
        ' The two Xmax rows differ only in the BL fraction in their keys and labels, 82 % and 70
        ' %. The 82 % figure is also the one named in the chart legend further down.
        AddMotorCompRow(leftPanel, designData, row, "Xmax70", "Xmax @ 70% BL (mm)") : row += 1

        AddMotorTabSeparator(leftPanel, row) : row += 1
        AddMotorCompSectionHeader(leftPanel, row, "Saturation Analysis") : row += 1
        ' Saturation comes first as percentages per steel part, then as peak |B| in tesla. The
        ' perimeter vent ring has a percentage row but no peak row.
        AddMotorCompRow(leftPanel, designData, row, "FPSat", "Frontplate Sat. %") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BPSat", "Backplate Sat. %") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "PoleSat", "Pole Sat. %") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "PerimVentSat", "Perim Vent Ring Sat. %") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "FPPeakB", "FP Peak |B| (T)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BPPeakB", "BP Peak |B| (T)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "PolePeakB", "Pole Peak |B| (T)") : row += 1

        AddMotorTabSeparator(leftPanel, row) : row += 1
        AddMotorCompSectionHeader(leftPanel, row, "Geometry (Input)") : row += 1
        ' The geometry section shows design inputs, not computed results, yet uses the same
        ' five-column row helper as the outputs.
        AddMotorCompRow(leftPanel, designData, row, "FPTH", "FP Thickness (mm)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "GapWidth", "Gap Width (mm)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MagWt", "Magnet Weight (g)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MinBP", "Min BP Thickness (mm)") : row += 1

        ' --- B-H Method Materials ---
        AddMotorTabSeparator(leftPanel, row) : row += 1
        AddMotorCompSectionHeader(leftPanel, row, "B-H Method Materials") : row += 1
        ' Text-valued rows (the two material names) and the iteration count and convergence flag
        ' go through the same row helper as the numeric values, keyed SteelMat, MagMat, BHIter and
        ' BHConv.
        AddMotorCompRow(leftPanel, designData, row, "SteelMat", "Steel Type") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MagMat", "Magnet Type") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BHIter", "Iterations") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BHConv", "Converged") : row += 1

        AddMotorTabSeparator(leftPanel, row) : row += 1
        AddMotorCompSectionHeader(leftPanel, row, "BH Diagnostics") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "BrUsed", "Br Used (T)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "SigT", "SigT (leakage)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "SigP", "SigP (pole circ.)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "EffF", "Eff. F factor") : row += 1
        ' The MMF rows list gap, frontplate, pole and backplate in that order, then the total and
        ' the magnet row. The on-screen order follows these calls, so the total sits directly
        ' above the magnet figure it is compared with.
        AddMotorCompRow(leftPanel, designData, row, "MMFGap", "MMF Gap (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MMFFP", "MMF Frontplate (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MMFPole", "MMF Pole (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MMFBP", "MMF Backplate (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MMFTotal", "MMF Total (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "MMFMagnet", "MMF Magnet (A)") : row += 1
        AddMotorCompRow(leftPanel, designData, row, "LinearFB", "Linear Fallback") : row += 1

        ' A closing separator ends the table before the button strip.
        AddMotorTabSeparator(leftPanel, row) : row += 1

        ' This Auto row lets the strip's height follow its content, so the row grows by a line
        ' each time the WrapPanel wraps.
        leftPanel.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ' Wrap panel so FEMM buttons wrap to two rows on narrow windows.
        ' Grid spans all 5 columns so it isn't squeezed into the 160px Parameter column.
        Dim femmHeader As New WrapPanel With {
            .Orientation = Orientation.Horizontal,
            .Background = New SolidColorBrush(Color.FromRgb(&HD2, &HF0, &HD7))
        }
        ' Row and column are set before the panel is added. The span covers columns 0 to 4, whose
        ' fixed widths total 445 px, and the panel wraps its children at that width.
        Grid.SetRow(femmHeader, row)
        Grid.SetColumn(femmHeader, 0)
        Grid.SetColumnSpan(femmHeader, 5)
        leftPanel.Children.Add(femmHeader)
        Dim femmButtons As New ButtonHandlers(Nothing) With {.Owner = Me, .DesignSheet = designData}

        ' The label and the "Temp °C:" caption sit in the same wrap flow as the buttons, so they
        ' move onto another line along with them when space runs out.
        femmHeader.Children.Add(New TextBlock With {
            .Text = "FEMM FEA",
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 10,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H14, &H64, &H28)),
            .Padding = New Thickness(5, 5, 10, 2),
            .VerticalAlignment = VerticalAlignment.Center
        })

        femmHeader.Children.Add(New TextBlock With {
            .Text = "Temp °C:",
            .FontSize = 10,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 4, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H14, &H64, &H28))
        })
        ' The temperature box holds plain text with a default of 20. Nothing here limits input to
        ' numbers, so any reader of this control gets whatever text was typed.
        Dim femmTempTextBox As New TextBox With {
            .Text = "20",
            .Width = 40,
            .FontSize = 10,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 2, 8, 2),
            .Padding = New Thickness(3, 1, 3, 1)
        }
        femmHeader.Children.Add(femmTempTextBox)
        ' Registered under FemmTemperature because the local variable is gone once this method
        ' returns; the Controls entry is then the only handle to the box outside this method.
        designData.Controls("FemmTemperature") = femmTempTextBox

        ' Every button repeats the same style block. Only Content, left margin, background,
        ' tooltip and handler differ. This first button alone has a zero left margin because the
        ' text box before it already supplies an 8 px right margin.
        Dim runFemmButton As New Button With {
            .Content = "▶ Run FEMM",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(0, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H22, &H8B, &H3C)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler runFemmButton.Click, AddressOf femmButtons.OnSimulateClick
        femmHeader.Children.Add(runFemmButton)
        ' The run, geometry-check, coil-check, baseline and import buttons are stored under their
        ' own keys. The test, Le, sweep and fringe buttons are not stored, so nothing can reach
        ' them by key after this method returns.
        designData.Controls("RunFemmButton") = runFemmButton

        Dim checkGeomButton As New Button With {
            .Content = "🔍 Check Geometry",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler checkGeomButton.Click, AddressOf femmButtons.OnSimulateAltClick
        femmHeader.Children.Add(checkGeomButton)
        designData.Controls("CheckGeomButton") = checkGeomButton

        Dim checkCoilGeomButton As New Button With {
            .Content = "🔍 Check Coil Geometry",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H47, &H55, &H69)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler checkCoilGeomButton.Click, AddressOf femmButtons.SimulateInFemmClick
        femmHeader.Children.Add(checkCoilGeomButton)
        designData.Controls("CheckCoilGeomButton") = checkCoilGeomButton

        Dim testFemmButton As New Button With {
            .Content = "🧪 Test FEMM",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        ' The handler name differs from the button text, so the wiring here, not the caption,
        ' decides which action runs.
        AddHandler testFemmButton.Click, AddressOf femmButtons.TestFemmClick
        femmHeader.Children.Add(testFemmButton)

        Dim leAcButton As New Button With {
            .Content = "Le AC",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H1E, &H40, &H5A)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler leAcButton.Click, AddressOf femmButtons.LeAcTestClick
        femmHeader.Children.Add(leAcButton)

        Dim leXfButton As New Button With {
            .Content = "Le(x,f)",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H16, &H4E, &H63)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler leXfButton.Click, AddressOf femmButtons.OnLeXfSweepClick
        femmHeader.Children.Add(leXfButton)

        ' The Le(I) button reuses the Test FEMM background and carries a tooltip. Its click goes
        ' to ButtonHandlers.OnLeISweepClick.
        Dim leIBiasButton As New Button With {
            .Content = "Le(I)",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand,
            .ToolTip = "Incremental Le(I,f) at x=0: one magnetostatic solve per SIGNED bias current, then incremental-permeability AC solves at each frequency about that operating point. Requires FEMM 4.2 build 01Nov2015 or later. CSV to Diagnostic Files."
        }
        AddHandler leIBiasButton.Click, AddressOf femmButtons.OnLeISweepClick
        femmHeader.Children.Add(leIBiasButton)

        Dim leXfSweepButton As New Button With {
            .Content = "Le(x,f) Sweep",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&HC, &H4A, &H6E)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler leXfSweepButton.Click, AddressOf femmButtons.OnLeXfSweepClick2
        femmHeader.Children.Add(leXfSweepButton)

        Dim baselineConfigSweepButton As New Button With {
            .Content = "🧰 8-Cfg Baseline",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H5B, &H21, &HB6)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand,
            .ToolTip = "Iterates the Cup Configuration dropdown through all 8 values at current canonical CYoke geometry, runs FEMM for each, and writes one CSV row per config to Diagnostic Files. Captures both derived geometry flags and FEMM leakage/saturation results. ~1–2 min per config × 8 configs = ~10–15 min unattended. CYoke-only."
        }
        AddHandler baselineConfigSweepButton.Click, AddressOf femmButtons.Run8ConfigClick
        femmHeader.Children.Add(baselineConfigSweepButton)
        ' Of the two sweep buttons, only the baseline one is kept in Controls, under
        ' BaselineButton.
        designData.Controls("BaselineButton") = baselineConfigSweepButton

        Dim validateFringeButton As New Button With {
            .Content = "🧪 Validate Fringe Profiles",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H50, &H28, &H78)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler validateFringeButton.Click, AddressOf femmButtons.ValidateFringeClick
        femmHeader.Children.Add(validateFringeButton)

        Dim importExcelButton As New Button With {
            .Content = "📂 Import Excel",
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(8, 2, 8, 2),
            .Margin = New Thickness(6, 2, 0, 2),
            .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&H1E, &H50, &HA0)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        AddHandler importExcelButton.Click, AddressOf femmButtons.ImportExcelClick
        femmHeader.Children.Add(importExcelButton)
        ' The import button is stored under ImportExcelButton, the last key this method adds for
        ' the table side.
        designData.Controls("ImportExcelButton") = importExcelButton
        femmButtons.LeXfSweepButton = testFemmButton : femmButtons.SimulateButton = leAcButton : femmButtons.SimulateAltButton = leXfButton
        femmButtons.LeISweepButton = leIBiasButton : femmButtons.ResetButton = baselineConfigSweepButton : femmButtons.ExportButton = validateFringeButton

        row += 1

        ' The filled table becomes the ScrollViewer's content here. The ScrollViewer already sits
        ' in column 0, so its column and margin apply to the finished table.
        leftScroll.Content = leftPanel

        ' Right panel: B-H Curve Canvas
        Dim rightPanel As New Border With {
            .BorderBrush = Brushes.Gray,
            .BorderThickness = New Thickness(1),
            .Background = Brushes.White,
            .Margin = New Thickness(5)
        }
        ' The chart box takes column 1, the star column, with a 1 px gray border and a 5 px margin
        ' on every side.
        Grid.SetColumn(rightPanel, 1)
        contentGrid.Children.Add(rightPanel)

        Dim rightPanelGrid As New Grid()
        ' Title and legend rows size to their contents, and the star row between them gives the
        ' canvas all leftover height.
        rightPanelGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rightPanelGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        rightPanelGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rightPanel.Child = rightPanelGrid

        Dim canvasTitle As New TextBlock With {
            .Text = "B Field Profile Comparison",
            .FontSize = 12,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5)
        }
        Grid.SetRow(canvasTitle, 0)
        rightPanelGrid.Children.Add(canvasTitle)

        ' A Canvas does not size itself to its children, so its drawing area is exactly what the
        ' star row and its 10 px margin leave. It is returned empty, and the BCurveCanvas entry is
        ' the only handle to it outside this method.
        Dim bCurveCanvas As New Canvas With {
            .Background = Brushes.White,
            .Margin = New Thickness(10)
        }
        Grid.SetRow(bCurveCanvas, 1)
        rightPanelGrid.Children.Add(bCurveCanvas)
        designData.Controls("BCurveCanvas") = bCurveCanvas

        ' The legend uses solid 20×3 rectangles for the two calculation series and dashed 20 px
        ' lines for the coil and Xmax82 entries. A 20 px right margin on each caption spaces the
        ' entries apart.
        Dim legendPanel As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5)
        }
        Grid.SetRow(legendPanel, 2)
        rightPanelGrid.Children.Add(legendPanel)

        ' Each swatch is a fixed 20×3 rectangle, centred vertically so it lines up with the middle
        ' of its caption.
        Dim legendLine1 As New System.Windows.Shapes.Rectangle With {.Width = 20, .Height = 3}
        legendLine1.Fill = Brushes.Red
        legendLine1.Margin = New Thickness(5, 0, 5, 0)
        legendLine1.VerticalAlignment = VerticalAlignment.Center
        legendPanel.Children.Add(legendLine1)

        legendPanel.Children.Add(New TextBlock With {
            .Text = "B-H Iteration",
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 20, 0),
            .Foreground = New SolidColorBrush(DarkTextMuted)
        })

        Dim legendLine2 As New System.Windows.Shapes.Rectangle With {.Width = 20, .Height = 3}
        legendLine2.Fill = Brushes.Green
        legendLine2.Margin = New Thickness(5, 0, 5, 0)
        legendLine2.VerticalAlignment = VerticalAlignment.Center
        legendPanel.Children.Add(legendLine2)

        legendPanel.Children.Add(New TextBlock With {
            .Text = "FEMM FEA",
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(0, 0, 20, 0)
        })

        ' A WPF Line scales StrokeDashArray by StrokeThickness, so {4, 3} at 1.5 gives 6 px dashes
        ' and 4.5 px gaps. The line runs along y = 4 inside its own box, and VerticalAlignment
        ' centres that box against the caption.
        Dim legendLine3 As New System.Windows.Shapes.Line With {
            .X1 = 0,
            .Y1 = 4,
            .X2 = 20,
            .Y2 = 4,
            .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection(New Double() {4, 3}),
            .Margin = New Thickness(5, 0, 5, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        ' Stroke is assigned after the initializer; a Line draws nothing until it has a Stroke
        ' brush.
        legendLine3.Stroke = New SolidColorBrush(Color.FromRgb(&HFF, &HCC, &H0))
        legendPanel.Children.Add(legendLine3)

        legendPanel.Children.Add(New TextBlock With {
            .Text = "Coil",
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(0, 0, 20, 0)
        })

        ' With {6, 3} at the same 1.5 thickness, dashes are 9 px and gaps 4.5 px. These dashes are
        ' longer than the coil entry's 6 px, which tells the two dashed entries apart.
        Dim legendLine4 As New System.Windows.Shapes.Line With {
            .X1 = 0,
            .Y1 = 4,
            .X2 = 20,
            .Y2 = 4,
            .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection(New Double() {6, 3}),
            .Margin = New Thickness(5, 0, 5, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        legendLine4.Stroke = New SolidColorBrush(Color.FromRgb(&HFF, &H66, &H0))
        legendPanel.Children.Add(legendLine4)

        ' The last caption has no right margin, so the centred legend has no trailing gap after
        ' its final entry.
        legendPanel.Children.Add(New TextBlock With {
            .Text = "Xmax82 (FEMM)",
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        })

        ' The returned grid is built but not yet part of any visual tree, so layout, and with it
        ' the canvas size, is only computed once the caller attaches it.
        Return container
    End Function

    ''' <summary>
    ''' Comparison-table helpers. Each puts its cells in the given row, adding Auto rows to the grid as
    ''' needed. A data row registers its B-H, FEMM, Measured and Diff cells in MotorTabOutputs under
    ''' key & "_BH" / "_FEMM" / "_Meas" / "_Diff", and its B-H cell in OutputLabels as "MotorBH_" & key,
    ''' where UpdateMotorTabValues finds it by the "_" & key suffix.
    ''' </summary>
    Private Shared Function AddMotorCompCell(grid As Grid, row As Integer, col As Integer, text As String, background As Brush) As TextBlock
        While grid.RowDefinitions.Count <= row
            grid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        End While
        Dim tb As New TextBlock With {.Text = text, .FontSize = 11, .Padding = New Thickness(5, 2, 5, 2),
            .HorizontalAlignment = If(col = 0, HorizontalAlignment.Left, HorizontalAlignment.Right)}
        Dim cell As New Border With {.Background = background, .Child = tb}
        Grid.SetRow(cell, row) : Grid.SetColumn(cell, col)
        grid.Children.Add(cell)
        Return tb
    End Function

    Private Sub AddMotorCompHeader(grid As Grid, row As Integer, text As String, col As Integer)
        AddMotorCompCell(grid, row, col, text, New SolidColorBrush(Color.FromRgb(&HE2, &HE8, &HF0))).FontWeight = FontWeights.Bold
    End Sub

    Private Sub AddMotorCompSectionHeader(grid As Grid, row As Integer, text As String)
        Dim tb = AddMotorCompCell(grid, row, 0, text, Brushes.Transparent)
        tb.FontWeight = FontWeights.SemiBold
        Grid.SetColumnSpan(CType(tb.Parent, Border), 5)
    End Sub

    Private Sub AddMotorTabSeparator(grid As Grid, row As Integer)
        Dim sep = CType(AddMotorCompCell(grid, row, 0, "", Brushes.Transparent).Parent, Border)
        sep.Child = Nothing
        sep.Height = 1 : sep.Margin = New Thickness(0, 3, 0, 3) : sep.Background = Brushes.LightGray
        Grid.SetColumnSpan(sep, 5)
    End Sub

    Private Sub AddMotorCompRow(grid As Grid, designData As DesignTabData, row As Integer, key As String, label As String)
        Dim shade As Brush = If(row Mod 2 = 0, Brushes.White, New SolidColorBrush(Color.FromRgb(&HF5, &HF7, &HFA)))
        AddMotorCompCell(grid, row, 0, label, shade)
        Dim suffixes = {"_BH", "_FEMM", "_Meas", "_Diff"}
        For i = 0 To 3
            designData.MotorTabOutputs(key & suffixes(i)) = AddMotorCompCell(grid, row, i + 1, "-", shade)
        Next
        designData.OutputLabels("MotorBH_" & key) = designData.MotorTabOutputs(key & "_BH")
    End Sub


End Class
