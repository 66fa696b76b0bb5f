Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports FenneLio.Data
Imports System.Text.Json
Imports System.ComponentModel

Partial Public Class MainWindow
    Inherits Window

    ' Panel: header + scrollable grid body
    Private Function CreateSweepResultPanel(designData As DesignTabData, rs As SweepResultSet) As UIElement
        ' Builds the whole panel in one pass. It stores references on rs (SummaryLabel, ExportBtn,
        ' HeaderBorder, BodyPanel, NormalizeBtn, CaseBtns, CaseBtnPanel, ChartCanvas) and a
        ' TextBlock per cell in each case's RowCells. UpdateSweepCaseRow and DrawSweepBProfileChart reach
        ' the controls only through those references, so this method must run before either can
        ' change anything.
        Dim root As New StackPanel() With {.Orientation = Orientation.Vertical}
        ' ── Collapsible header ───────────────────────────────────────────────
        Dim hdrBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(255, 247, 237)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(8, 5, 8, 5),
            .Cursor = Cursors.Hand
        }
        ' Three header columns: auto, star and auto. The title group spans the first two, so the
        ' summary and CSV controls are pushed to the right edge.
        Dim hdrGrid As New Grid()
        hdrGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        hdrGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        hdrGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        ' The arrow starts as "▼" because the body starts visible. The header click handler swaps
        ' it for "▶" when the body collapses.
        Dim arrowTxt As New TextBlock() With {
            .Text = "▼", .FontSize = 9, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 6, 0), .Foreground = New SolidColorBrush(SweepAmber)
        }
        Grid.SetColumn(arrowTxt, 0)
        ' The match is an exact string compare, so only "Standard" gets the blue badge. Any other
        ' topology name, including a different case spelling, gets the violet one.
        Dim topoCol = If(rs.Topology = "Standard", Color.FromRgb(24, 95, 165), Color.FromRgb(83, 74, 183))
        Dim topoBadge As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(230, 241, 251)),
            .BorderBrush = New SolidColorBrush(topoCol),
            .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(6, 1, 6, 1), .Margin = New Thickness(0, 0, 8, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Child = New TextBlock() With {.Text = rs.Topology, .FontSize = 10, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(topoCol)}
        }
        Dim titleTxt As New TextBlock() With {.FontSize = 11, .FontWeight = FontWeights.SemiBold, .VerticalAlignment = VerticalAlignment.Center}
        ' Numbers use fixed formats. For example, WindHMin 3.456 and WindHMax 12 print as
        ' "3.46–12.00", and PPEX 4.25 prints as "4.3 mm". The timestamp shows only hours, minutes
        ' and seconds.
        titleTxt.Text = $"[{rs.SweepMode}]  {rs.Col1Header} {rs.WindHMin:F2}–{rs.WindHMax:F2}  •  {rs.CaseCount} cases  •  PPEX {rs.PPEX:F1} mm  •  FPTH {rs.FPTH:F1} mm  •  {rs.RunTimestamp:HH:mm:ss}"
        Dim leftPnl As New StackPanel() With {.Orientation = Orientation.Horizontal}
        leftPnl.Children.Add(arrowTxt) : leftPnl.Children.Add(topoBadge) : leftPnl.Children.Add(titleTxt)
        Grid.SetColumn(leftPnl, 0) : Grid.SetColumnSpan(leftPnl, 2)
        Dim sumTxt As New TextBlock() With {.FontSize = 10, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0)}
        ' The summary text starts empty and is filled from outside through rs.SummaryLabel.
        rs.SummaryLabel = sumTxt
        Grid.SetColumn(sumTxt, 2)
        ' The button is created disabled, so its Click handler can only fire after something
        ' enables it through rs.ExportBtn.
        Dim csvBtn As New Button() With {.Content = "↓ CSV", .FontSize = 10, .Padding = New Thickness(6, 2, 6, 2),
            .Background = New SolidColorBrush(Color.FromRgb(24, 95, 165)),
            .Foreground = Brushes.White, .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand,
            .IsEnabled = False, .VerticalAlignment = VerticalAlignment.Center}
        rs.ExportBtn = csvBtn
        ' Exports this result card's cases (BH and FEMM columns) to a CSV the user picks.
        AddHandler csvBtn.Click, Sub(s, ev) ExportSweepCsv(designData, rs)
        Dim btnsPnl As New StackPanel() With {.Orientation = Orientation.Horizontal}
        btnsPnl.Children.Add(sumTxt) : btnsPnl.Children.Add(csvBtn)
        Grid.SetColumn(btnsPnl, 2)
        hdrGrid.Children.Add(leftPnl) : hdrGrid.Children.Add(btnsPnl)
        hdrBorder.Child = hdrGrid
        rs.HeaderBorder = hdrBorder   ' store ref for toggle

        ' ── Body (grid table) ────────────────────────────────────────────────
        Dim bodyPanel As New StackPanel() With {.Margin = New Thickness(0)} : bodyPanel.Background = Brushes.White
        ' BodyPanel holds the table and the chart together, so collapsing it hides both while the
        ' header stays visible.
        rs.BodyPanel = bodyPanel

        ' Table border
        Dim tblBorder As New Border() With {.BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)), .BorderThickness = New Thickness(1), .Background = Brushes.White, .Margin = New Thickness(0, 0, 0, 0)}
        ' Vertical scrolling is disabled, so the grid grows to its full row count. Only the wide
        ' table scrolls sideways inside the panel.
        Dim scrv As New ScrollViewer() With {.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled} : scrv.Background = Brushes.White

        ' Grid with column widths: # | WindH | Z | Turns | BH_IntB | FM_IntB | R | BH_BL | FM_BL | R | BH_Bg | FM_Bg | R | Shape | CWPE | K_neg | K_Res% | BH_FP | FM_FP | BH_BP | FM_BP | BH_PS | FM_PS | FP Pk | BP Pk | P Pk | Status
        Dim resGrid As New Grid() : resGrid.Background = Brushes.White
        ' There are 27 fixed pixel widths, one per entry in colHdrs below. The group bands also
        ' cover exactly columns 0–26 (4+3+3+3+4+6+3+1 = 27). Adding a column means changing all
        ' three together, plus the mkCell indices.
        Dim colW() As Integer = {30, 58, 48, 52, 70, 70, 62, 68, 68, 62, 62, 62, 58, 48, 48, 50, 52, 44, 44, 44, 44, 44, 44, 54, 54, 54, 52}
        For Each w In colW : resGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(w)}) : Next
        ' Column header row
        Dim colHdrs() As String = {"#", rs.Col1Header, rs.Col2Header, "Turns", "BH IntB", "FM IntB", "IntB F/BH", "BH BL", "FM BL", "BL F/BH", "BH Bg", "FM Bg", "Bg F/BH",
            "Shape", "CWPE%", "K_neg", "K_Res%", "BH FPSat", "FM FPSat", "BH BPSat", "FM BPSat", "BH PSat",
            "FM PSat", "FP Pk(T)", "BP Pk(T)", "P Pk(T)", "Status"}
        ' Adds one merged group label to row 0 starting at column startC and spanning spanC
        ' columns. Each band has a top, right and bottom border, so neighbouring bands share a
        ' single divider.
        Dim hBand As New Action(Of Integer, Integer, String, Color)(Sub(startC As Integer, spanC As Integer, label As String, bg As Color)
                                                                        Dim bl As New Border() With {
                                                                            .Background = New SolidColorBrush(bg),
                                                                            .BorderBrush = New SolidColorBrush(Color.FromRgb(224, 200, 160)),
                                                                            .BorderThickness = New Thickness(0, 1, 1, 1),
                                                                            .Padding = New Thickness(4, 2, 4, 2)}
                                                                        bl.Child = New TextBlock() With {.Text = label, .FontSize = 9, .FontWeight = FontWeights.Bold,
                                                                                                          .Foreground = New SolidColorBrush(Color.FromRgb(68, 68, 68)), .HorizontalAlignment = HorizontalAlignment.Center}
                                                                        Grid.SetRow(bl, 0) : Grid.SetColumn(bl, startC) : Grid.SetColumnSpan(bl, spanC)
                                                                        resGrid.Children.Add(bl)
                                                                    End Sub)
        ' Row 0 holds the group bands and row 1 the column headers. Data rows are placed below
        ' them by case number.
        resGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        hBand.Invoke(0, 4, "Input", Color.FromRgb(240, 240, 240))
        hBand.Invoke(4, 3, "Integrated Coil B", Color.FromRgb(232, 244, 255))
        hBand.Invoke(7, 3, "BL Product", Color.FromRgb(232, 255, 236))
        hBand.Invoke(10, 3, "Gap Bg", Color.FromRgb(255, 248, 232))
        hBand.Invoke(13, 4, "Profile Shape", Color.FromRgb(232, 240, 255))
        hBand.Invoke(17, 6, "Saturation %", Color.FromRgb(248, 236, 255))
        hBand.Invoke(23, 3, "FEMM Peak |B|", Color.FromRgb(255, 240, 224))
        ' An empty band over the Status column keeps row 0 bordered and coloured across the full
        ' table width.
        hBand.Invoke(26, 1, "", Color.FromRgb(240, 240, 240))
        resGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        For ci = 0 To colHdrs.Length - 1
            Dim hdr As New Border() With {.Background = New SolidColorBrush(Color.FromRgb(255, 234, 204)), .BorderBrush = New SolidColorBrush(Color.FromRgb(224, 200, 160)), .BorderThickness = New Thickness(0, 0, 1, 1), .Padding = New Thickness(4, 3, 4, 3)}
            ' The first four columns (#, the two input columns and Turns) are left-aligned as
            ' labels. All result columns are right-aligned so decimal digits line up.
            hdr.Child = New TextBlock() With {.Text = colHdrs(ci), .FontSize = 10, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(Color.FromRgb(120, 53, 15)), .HorizontalAlignment = If(ci <= 3, HorizontalAlignment.Left, HorizontalAlignment.Right)}
            Grid.SetRow(hdr, 1) : Grid.SetColumn(hdr, ci) : resGrid.Children.Add(hdr)
        Next
        ' Build data rows
        For Each sc In rs.Cases
            ' One RowDefinition is added per case, but a cell's row is taken from its CaseNumber,
            ' not its position in rs.Cases. Rows therefore line up only when the case numbers run
            ' 1, 2, 3… in list order.
            resGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            ' Even case numbers get a cream background and odd ones white, giving a striped table.
            Dim rowBg = If(sc.CaseNumber Mod 2 = 0, Color.FromRgb(255, 253, 245), Colors.White)
            ' For example, case 1 goes to grid row 2, directly under the two header rows, and case
            ' 5 goes to row 6.
            Dim dataRow = sc.CaseNumber + 1 ' row 0 = group band, row 1 = col headers
            ' Helper to make a table cell
            Dim mkCell As New Func(Of Integer, String, TextBlock)(Function(colIdx As Integer, txt As String) As TextBlock
                                                                      Dim tb As New TextBlock() With {.Text = txt, .FontSize = 10, .VerticalAlignment = VerticalAlignment.Center}
                                                                      Dim bd As New Border() With {.Background = New SolidColorBrush(rowBg), .BorderBrush = New SolidColorBrush(Color.FromRgb(224, 200, 160)), .BorderThickness = New Thickness(0, 0, 1, 1), .Padding = New Thickness(4, 2, 4, 2), .Child = tb}
                                                                      Grid.SetRow(bd, dataRow) : Grid.SetColumn(bd, colIdx) : resGrid.Children.Add(bd)
                                                                      Return tb
                                                                  End Function)
            ' The RowCells keys are the contract with UpdateSweepCaseRow, which looks cells up by
            ' these exact strings. Only the number and the two input values are known at build
            ' time; every result shows "—" until the case is updated.
            sc.RowCells("Num") = mkCell(0, sc.CaseNumber.ToString())
            sc.RowCells("WindH") = mkCell(1, sc.WindH.ToString("F1"))
            sc.RowCells("Z") = mkCell(2, sc.OverhangZ.ToString("F2"))
            sc.RowCells("Turns") = mkCell(3, "—")
            sc.RowCells("BH_IntB") = mkCell(4, "—")
            sc.RowCells("FM_IntB") = mkCell(5, "—")
            sc.RowCells("IntB_R") = mkCell(6, "—")
            sc.RowCells("BH_BL") = mkCell(7, "—")
            sc.RowCells("FM_BL") = mkCell(8, "—")
            sc.RowCells("BL_R") = mkCell(9, "—")
            sc.RowCells("BH_Bg") = mkCell(10, "—")
            sc.RowCells("FM_Bg") = mkCell(11, "—")
            sc.RowCells("Bg_R") = mkCell(12, "—")
            sc.RowCells("Shape") = mkCell(13, "—")
            sc.RowCells("CWPE") = mkCell(14, "—")
            sc.RowCells("NegK") = mkCell(15, "—")
            sc.RowCells("NegRes") = mkCell(16, "—")
            sc.RowCells("BH_FP") = mkCell(17, "—")
            sc.RowCells("FM_FP") = mkCell(18, "—")
            sc.RowCells("BH_BP") = mkCell(19, "—")
            sc.RowCells("FM_BP") = mkCell(20, "—")
            sc.RowCells("BH_PS") = mkCell(21, "—")
            sc.RowCells("FM_PS") = mkCell(22, "—")
            sc.RowCells("FP_Pk") = mkCell(23, "—")
            sc.RowCells("BP_Pk") = mkCell(24, "—")
            sc.RowCells("P_Pk") = mkCell(25, "—")
            ' "pending" is not one of the statuses UpdateSweepCaseRow recognises, so this text
            ' stays until the case reaches Done, "ot conv", Error or Running.
            sc.RowCells("Status") = mkCell(26, "pending")
        Next
        scrv.Content = resGrid
        tblBorder.Child = scrv
        bodyPanel.Children.Add(tblBorder)

        ' ── Accumulated traces chart + case visibility toolbar ──────────────────
        Dim chartBorder As New Border() With {.BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)), .BorderThickness = New Thickness(1, 0, 1, 1), .Padding = New Thickness(10, 8, 10, 8), .Background = Brushes.White}
        Dim chartPanel As New StackPanel() : chartPanel.Background = Brushes.White

        ' The "Show:" toolbar holds only the label and the Normalize button. The per-case toggles
        ' go in a separate WrapPanel below it.
        Dim caseToolbar As New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 4)}
        Dim showLbl = New TextBlock() With {.Text = "Show:", .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center, .Foreground = New SolidColorBrush(Color.FromRgb(120, 53, 15)), .Margin = New Thickness(0, 0, 8, 0)}
        caseToolbar.Children.Add(showLbl)

        ' ─── Button 1: Normalize B ───────────────────────────────────────────
        rs.NormalizeBtn = New Button() With {.Content = "Normalize B", .FontSize = 11,
                .Padding = New Thickness(12, 3, 12, 3), .Margin = New Thickness(0, 0, 16, 0),
                .Cursor = Cursors.Hand, .BorderThickness = New Thickness(1),
                .Background = New SolidColorBrush(Color.FromRgb(245, 245, 245)),
                .Foreground = New SolidColorBrush(Color.FromRgb(51, 51, 51)),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(204, 204, 204))}
        ' Flips IsNormalized, shows the new state through the button colours (blue when on, grey
        ' when off), then redraws. rs.ChartCanvas is only set further down, but the handler runs
        ' on a click after this method has returned, so the canvas already exists by then.
        AddHandler rs.NormalizeBtn.Click, Sub(s, ev)
                                              rs.IsNormalized = Not rs.IsNormalized
                                              If rs.IsNormalized Then
                                                  rs.NormalizeBtn.Background = New SolidColorBrush(Color.FromRgb(24, 95, 165))
                                                  rs.NormalizeBtn.Foreground = Brushes.White
                                              Else
                                                  rs.NormalizeBtn.Background = New SolidColorBrush(Color.FromRgb(245, 245, 245))
                                                  rs.NormalizeBtn.Foreground = New SolidColorBrush(Color.FromRgb(51, 51, 51))
                                              End If
                                              DrawSweepBProfileChart(rs)
                                          End Sub
        caseToolbar.Children.Add(rs.NormalizeBtn)
        chartPanel.Children.Add(caseToolbar)

        ' ─── Button 2+: per-case toggles (built from rs.Cases) ───────────────
        Dim caseBtnPanel As New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 6)}

        ' "All" button first — resets all cases to visible
        Dim allBtn As New Button() With {.Content = "All overlaid", .FontSize = 11,
                .Padding = New Thickness(12, 3, 12, 3), .Margin = New Thickness(0, 0, 4, 0),
                .Cursor = Cursors.Hand, .BorderThickness = New Thickness(1),
                .Background = New SolidColorBrush(SweepAmber), .Foreground = Brushes.White,
                .BorderBrush = New SolidColorBrush(Color.FromRgb(204, 204, 204))}
        rs.CaseBtns("All") = allBtn
        AddHandler allBtn.Click, Sub(s, ev)
                                     ' Makes every case visible again, then restyles the buttons:
                                     ' "All" gets solid amber, and each other button keeps its own
                                     ' border and text colours. Its background becomes a faint
                                     ' wash of its border colour at alpha 15 out of 255. The casts
                                     ' require every CaseBtns value to be a Button whose
                                     ' BorderBrush and Foreground are SolidColorBrushes.
                                     rs.CurrentCaseIdx = -1
                                     For Each kvp In rs.CaseBtns
                                         If kvp.Key = "All" Then
                                             CType(kvp.Value, Button).Background = New SolidColorBrush(SweepAmber)
                                             CType(kvp.Value, Button).Foreground = Brushes.White
                                             CType(kvp.Value, Button).BorderBrush = New SolidColorBrush(Color.FromRgb(204, 204, 204))
                                         Else
                                             Dim bc = New SolidColorBrush(CType(CType(kvp.Value, Button).BorderBrush, SolidColorBrush).Color)
                                             Dim cc = CType(CType(kvp.Value, Button).Foreground, SolidColorBrush).Color
                                             CType(kvp.Value, Button).Background = New SolidColorBrush(Color.FromArgb(15, bc.Color.R, bc.Color.G, bc.Color.B))
                                             CType(kvp.Value, Button).Foreground = New SolidColorBrush(cc)
                                         End If
                                     Next
                                     ' The redraw comes after CurrentCaseIdx is reset, so the chart
                                     ' reflects the reset.
                                     DrawSweepBProfileChart(rs)
                                 End Sub
        caseBtnPanel.Children.Add(allBtn)
        ' Kept on rs so per-case toggles can be added to this panel after the All button.
        rs.CaseBtnPanel = caseBtnPanel
        chartPanel.Children.Add(caseBtnPanel)
        ' The canvas has a fixed height of 260 and stretches to the available width, so its drawn
        ' size depends on layout.
        Dim chartCanvas As New Canvas() With {.Height = 260, .Background = Brushes.White, .HorizontalAlignment = HorizontalAlignment.Stretch}
        rs.ChartCanvas = chartCanvas
        ' Drawing runs on SizeChanged, so the first trace is drawn once layout gives the canvas a
        ' real size, and redrawn whenever the width changes.
        AddHandler chartCanvas.SizeChanged, Sub(s, ev) DrawSweepBProfileChart(rs)
        chartPanel.Children.Add(chartCanvas)
        chartBorder.Child = chartPanel
        bodyPanel.Children.Add(chartBorder)

        ' Toggle collapse
        AddHandler hdrBorder.MouseLeftButtonUp, Sub(s, ev)
                                                    Dim vis As Visibility = If(bodyPanel.Visibility = Visibility.Collapsed, Visibility.Visible, Visibility.Collapsed)
                                                    bodyPanel.Visibility = vis
                                                    arrowTxt.Text = If(vis = Visibility.Visible, "▼", "▶")
                                                End Sub
        root.Children.Add(hdrBorder)
        root.Children.Add(bodyPanel)

        ' The header always stays visible above the body; only bodyPanel collapses.
        Return root
    End Function
    ''' <summary>
    ''' Asks for a file name and writes the result card's cases as CSV (invariant culture): the swept
    ''' value, Z, status, the B-H and FEMM figures side by side, their ratios, CWPE and the fitted
    ''' multiplier with its residual. Reports the outcome on the card's summary line.
    ''' </summary>
    Private Sub ExportSweepCsv(designData As DesignTabData, rs As SweepResultSet)
        Dim dlg As New Microsoft.Win32.SaveFileDialog With {
            .Filter = "CSV files (*.csv)|*.csv", .DefaultExt = ".csv",
            .FileName = $"MotorTestSeries_{rs.SweepMode}_{rs.RunTimestamp:yyyyMMdd_HHmmss}.csv"}
        If dlg.ShowDialog() <> True Then Return
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine($"# {rs.Topology} sweep of {rs.SweepMode}, {rs.RunTimestamp:yyyy-MM-dd HH:mm:ss}, PPEX={rs.PPEX.ToString(inv)}, FPTH={rs.FPTH.ToString(inv)}, MGTH={rs.MGTH.ToString(inv)}")
        sb.AppendLine($"Case,{rs.Col1Header},{rs.Col2Header},Status,BH_IntCoilB,FM_IntCoilB,IntCoilB_Ratio,BH_BL,FM_BL,BL_Ratio,BH_Bg,FM_Bg,Bg_Ratio," &
                      "BH_FPSat,FM_FPSat,BH_BPSat,FM_BPSat,BH_PoleSat,FM_PoleSat,FM_FPPeakB,FM_BPPeakB,FM_PolePeakB,CWPE,NegMultK,NegMultRes")
        For Each c In rs.Cases
            Dim vals = {c.CaseNumber, c.WindH, c.OverhangZ}.Select(Function(v) CDbl(v).ToString(inv)).ToList()
            vals.Add(c.Status)
            vals.AddRange({c.BH_IntCoilB, c.FM_IntCoilB, c.IntCoilB_Ratio, c.BH_BL, c.FM_BL, c.BL_Ratio, c.BH_Bg, c.FM_Bg, c.Bg_Ratio,
                           c.BH_FPSat, c.FM_FPSat, c.BH_BPSat, c.FM_BPSat, c.BH_PoleSat, c.FM_PoleSat, c.FM_FPPeakB, c.FM_BPPeakB,
                           c.FM_PolePeakB, c.CWPE, c.NegMultK, c.NegMultRes}.Select(Function(v) v.ToString("G6", inv)))
            sb.AppendLine(String.Join(",", vals))
        Next
        Try
            IO.File.WriteAllText(dlg.FileName, sb.ToString())
            lblStatus.Text = $"Test series exported: {dlg.FileName}"
        Catch ex As Exception
            MessageBox.Show($"CSV export failed:{vbCrLf}{ex.Message}", "Export CSV", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills one case's table row from its current values and is safe to call repeatedly as a case
    ''' progresses. Each call overwrites text and colours from scratch. It returns quietly when the
    ''' row cells have not been built yet.
    ''' </summary>
    Private Sub UpdateSweepCaseRow(rs As SweepResultSet, sc As SweepCase)
        Dim cells = sc.RowCells
        If cells Is Nothing OrElse cells.Count = 0 Then Return
        ' Writes only to keys that exist, so a missing cell is skipped rather than raising.
        Dim SetCell = Sub(key As String, val As String)
                          If cells.ContainsKey(key) Then cells(key).Text = val
                      End Sub
        SetCell("Turns", sc.Turns.ToString("F0"))
        SetCell("BH_IntB", sc.BH_IntCoilB.ToString("F4"))
        ' FEMM columns treat zero or negative as "no result" and show "—". Analytic (BH) values
        ' are always printed, even at zero. The decimal places differ by quantity: F4 for
        ' integrated B, F3 for BL and peaks, F0 for Bg, F1 for saturation percentages.
        SetCell("FM_IntB", If(sc.FM_IntCoilB > 0, sc.FM_IntCoilB.ToString("F4"), "—"))
        SetCell("BH_BL", sc.BH_BL.ToString("F3"))
        SetCell("FM_BL", If(sc.FM_BL > 0, sc.FM_BL.ToString("F3"), "—"))
        SetCell("BH_Bg", sc.BH_Bg.ToString("F0"))
        SetCell("FM_Bg", If(sc.FM_Bg > 0, sc.FM_Bg.ToString("F0"), "—"))
        SetCell("BH_FP", sc.BH_FPSat.ToString("F1"))
        SetCell("FM_FP", If(sc.FM_FPSat > 0, sc.FM_FPSat.ToString("F1"), "—"))
        SetCell("BH_BP", sc.BH_BPSat.ToString("F1"))
        SetCell("FM_BP", If(sc.FM_BPSat > 0, sc.FM_BPSat.ToString("F1"), "—"))
        SetCell("BH_PS", sc.BH_PoleSat.ToString("F1"))
        SetCell("FM_PS", If(sc.FM_PoleSat > 0, sc.FM_PoleSat.ToString("F1"), "—"))
        SetCell("FP_Pk", If(sc.FM_FPPeakB > 0, sc.FM_FPPeakB.ToString("F3"), "—"))
        SetCell("BP_Pk", If(sc.FM_BPPeakB > 0, sc.FM_BPPeakB.ToString("F3"), "—"))
        SetCell("P_Pk", If(sc.FM_PolePeakB > 0, sc.FM_PolePeakB.ToString("F3"), "—"))
        ' Ratio columns with colour
        Dim SetRatio = Sub(key As String, v As Double)
                           If cells.ContainsKey(key) Then
                               cells(key).Text = v.ToString("F4")
                               cells(key).FontWeight = FontWeights.SemiBold
                               Dim rCols = SweepRatioColor(v)
                               cells(key).Foreground = New SolidColorBrush(rCols.Item1)
                               Dim rBorder = TryCast(cells(key).Parent, Border)
                               If rBorder IsNot Nothing Then rBorder.Background = New SolidColorBrush(rCols.Item2)
                           End If
                       End Sub
        SetRatio("IntB_R", sc.IntCoilB_Ratio)
        SetRatio("BL_R", sc.BL_Ratio)
        SetRatio("Bg_R", sc.Bg_Ratio)
        ' Shape is the integrated-B ratio divided by the gap ratio. For example, 1.0200 / 0.9800
        ' gives 1.0408. When Bg_Ratio is zero or negative the shape is set to 0.0 instead, which
        ' avoids an infinite or NaN value, and that 0.0 is still coloured.
        Dim shpV = If(sc.Bg_Ratio > 0, sc.IntCoilB_Ratio / sc.Bg_Ratio, 0.0)
        SetRatio("Shape", shpV)
        ' CWPE ratio — colour by threshold: ≤2%=green, 2–5%=amber, >5%=red
        If cells.ContainsKey("CWPE") Then
            Dim ct = cells("CWPE")
            If sc.CWPE > 0 Then
                ct.Text = sc.CWPE.ToString("F1")
                ct.FontWeight = FontWeights.SemiBold
                Dim cwpeColor, cwpeBg As Color
                ' The thresholds are inclusive on the green and amber sides. For example, 2.0 is
                ' green, 3.4 is amber, 5.0 is amber and 5.1 is red.
                If sc.CWPE <= 2.0 Then
                    cwpeColor = SweepGreen : cwpeBg = SweepBgGrn
                ElseIf sc.CWPE <= 5.0 Then
                    cwpeColor = SweepAmber : cwpeBg = SweepBgAmb
                Else
                    cwpeColor = SweepRed : cwpeBg = SweepBgRed
                End If
                ct.Foreground = New SolidColorBrush(cwpeColor)
                Dim parent = TryCast(ct.Parent, Border)
                If parent IsNot Nothing Then parent.Background = New SolidColorBrush(cwpeBg)
            Else
                ct.Text = "—"
            End If
        End If
        ' Negative multiplier K — colour by colormap like other ratio columns
        If cells.ContainsKey("NegK") Then
            Dim kt = cells("NegK")
            ' K is shown and coloured like the other ratios only when positive. Otherwise the cell
            ' shows a grey "—".
            If sc.NegMultK > 0 Then
                kt.Text = sc.NegMultK.ToString("F3")
                kt.FontWeight = FontWeights.SemiBold
                Dim kCols = SweepRatioColor(sc.NegMultK)
                kt.Foreground = New SolidColorBrush(kCols.Item1)
                Dim kParent = TryCast(kt.Parent, Border)
                If kParent IsNot Nothing Then kParent.Background = New SolidColorBrush(kCols.Item2)
            Else
                kt.Text = "—"
                kt.Foreground = New SolidColorBrush(Color.FromRgb(&H80, &H80, &H80))
            End If
        End If
        ' Negative multiplier Res% — absolute threshold: ≤3%=green, 3–8%=amber, >8%=red
        If cells.ContainsKey("NegRes") Then
            Dim rt = cells("NegRes")
            ' Res% is gated on NegMultK rather than on NegMultRes itself. With a positive K, a
            ' residual of 0 still prints "0.0" in green. With no K, any residual is hidden behind
            ' a grey "—".
            If sc.NegMultK > 0 Then
                rt.Text = sc.NegMultRes.ToString("F1")
                rt.FontWeight = FontWeights.SemiBold
                Dim resColor, resBg As Color
                ' For example, a residual of 3.0 is green, 8.0 is amber and 8.01 is red.
                If sc.NegMultRes <= 3.0 Then
                    resColor = SweepGreen : resBg = SweepBgGrn
                ElseIf sc.NegMultRes <= 8.0 Then
                    resColor = SweepAmber : resBg = SweepBgAmb
                Else
                    resColor = SweepRed : resBg = SweepBgRed
                End If
                rt.Foreground = New SolidColorBrush(resColor)
                Dim rParent = TryCast(rt.Parent, Border)
                If rParent IsNot Nothing Then rParent.Background = New SolidColorBrush(resBg)
            Else
                rt.Text = "—"
                rt.Foreground = New SolidColorBrush(Color.FromRgb(&H80, &H80, &H80))
            End If
        End If
        ' Status
        Dim stTxt = cells("Status")
        Dim stBorder = TryCast(stTxt.Parent, Border)
        ' Only four statuses change the cell. Any other value leaves the previous text and colours
        ' in place, so an unknown status keeps showing whatever was there before.
        Select Case sc.Status
            Case "Done"
                stTxt.Text = "✓" : stTxt.Foreground = New SolidColorBrush(SweepGreen) : stTxt.FontWeight = FontWeights.SemiBold
                If stBorder IsNot Nothing Then stBorder.Background = New SolidColorBrush(SweepBgGrn)
            Case "ot conv"
                stTxt.Text = "ot conv" : stTxt.Foreground = New SolidColorBrush(SweepAmber) : stTxt.FontWeight = FontWeights.Normal
                If stBorder IsNot Nothing Then stBorder.Background = New SolidColorBrush(SweepBgAmb)
            Case "Error"
                ' Error messages are cut to their first 12 characters. For example, a 30-character
                ' message shows as "✗ " followed by its first 12 characters; messages of 12
                ' characters or fewer are shown whole.
                stTxt.Text = "✗ " & If(sc.ErrorMsg.Length > 12, sc.ErrorMsg.Substring(0, 12), sc.ErrorMsg)
                stTxt.Foreground = New SolidColorBrush(SweepRed)
                If stBorder IsNot Nothing Then stBorder.Background = New SolidColorBrush(SweepBgRed)
            Case "Running"
                stTxt.Text = "⌛" : stTxt.Foreground = New SolidColorBrush(SweepAmber)
                If stBorder IsNot Nothing Then stBorder.Background = New SolidColorBrush(SweepBgAmb)
        End Select
    End Sub

End Class
