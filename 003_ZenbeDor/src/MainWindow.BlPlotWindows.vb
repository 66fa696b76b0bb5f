Imports System.Dynamic
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ExcelDataReader
Imports Microsoft.Win32
Imports FenneLio.Data
Imports ZenbeDor.MainWindow

Partial Public Class MainWindow
    Inherits Window




#Region "Plots (B Profile)"

    ''' <summary>
    ''' The arrays declared here are captured by the refresh closure below, so every later redraw of
    ''' this window reads and refills these same four variables.
    ''' </summary>
    Private Sub ShowBProfileWindow(designData As DesignTabData)
        Dim winXs As Double() = Nothing, winBs As Double() = Nothing
        Dim femXs As Double() = Nothing, femBs As Double() = Nothing
        ' When no profile is available, the method returns before any window is built, so no
        ' refresh hook is ever registered for a failed open.
        If Not TryGetActiveBProfile(designData, winXs, winBs, femXs, femBs) Then
            MessageBox.Show("Run a calculation first (click Refresh).", "B Profile", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim win As New Window() With {
            .Title = "B Field Profile",
            .Width = 700, .Height = 520,
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Background = Brushes.White}
        ' Owning the chart by the main window keeps it in front of that window and lets WPF close
        ' it along with the main window.
        win.Owner = Me

        Dim rootGrid As New Grid()
        ' The rows are the header (auto height), the plot (takes all remaining height) and the
        ' legend (auto height), which keeps the title and key visible while the plot stretches.
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim header As New TextBlock() With {
            .Text = "B Field Profile — Gap Axial Position",
            .FontSize = HEADER_FONT_SIZE,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(header, 0)
        rootGrid.Children.Add(header)

        ' ClipToBounds keeps any line drawn outside the canvas from painting over the header or
        ' legend rows.
        Dim plotCanvas As New Canvas() With {
            .Background = Brushes.White,
            .Margin = New Thickness(20, 5, 20, 5),
            .ClipToBounds = True}

        Dim frame As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(10, 0, 10, 0),
            .Child = plotCanvas}
        Grid.SetRow(frame, 1)
        rootGrid.Children.Add(frame)

        Dim legend As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 4, 0, 10)}
        legend.Children.Add(New Rectangle() With {.Width = 24, .Height = 3, .Fill = Brushes.Red, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 5, 0)})
        legend.Children.Add(New TextBlock() With {.Text = "BH Iteration", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 20, 0)})
        ' The legend is built only once, so the FEMM entry appears only if FEMM data existed when
        ' the window opened; later refreshes redraw the curves but never rebuild this key.
        If femXs IsNot Nothing Then
            legend.Children.Add(New Rectangle() With {.Width = 24, .Height = 3, .Fill = Brushes.Blue, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 5, 0)})
            legend.Children.Add(New TextBlock() With {.Text = "FEMM", .VerticalAlignment = VerticalAlignment.Center})
        End If
        Grid.SetRow(legend, 2)
        rootGrid.Children.Add(legend)

        win.Content = rootGrid
        ' The window is shown before the first draw, so the canvas is already part of a displayed
        ' window when it is painted.
        win.Show()
        ' A fixed 640 by 400 size is set just before the first draw, so the drawing gets explicit
        ' dimensions at once instead of waiting for a layout pass to size the canvas.
        plotCanvas.Width = 640
        plotCanvas.Height = 400
        DrawBProfileArrays(plotCanvas, winXs, winBs, femXs, femBs)

        ' The closure reuses the captured arrays and the same canvas. It refills the arrays from
        ' the design and then redraws, so each recalculation replaces the picture in the open
        ' window.
        Dim refreshAction As Action = Sub()
                                          TryGetActiveBProfile(designData, winXs, winBs, femXs, femBs)
                                          DrawBProfileArrays(plotCanvas, winXs, winBs, femXs, femBs)
                                      End Sub
        ' The design's refresh list holds this closure, and through it the canvas, until it is
        ' removed. That is why the Closed handler takes it out: a closed window then stops being
        ' redrawn on recalculation.
        designData.LiveChartRefresh.Add(refreshAction)
        AddHandler win.Closed, Sub(s, ev) designData.LiveChartRefresh.Remove(refreshAction)
    End Sub

#End Region

#Region "Plots (Bl Curve)"

    ''' <summary>
    ''' The Bl(x) window has only a header and a plot row and no legend. The symmetry offset is
    ''' shown as a label inside the plot instead.
    ''' </summary>
    Private Sub ShowBLCurveWindow(designData As DesignTabData)
        Dim polyXs As Double() = Nothing, polyBLs As Double() = Nothing
        If Not TryGetActiveBLCurves(designData, polyXs, polyBLs) Then
            MessageBox.Show("Run a calculation first (click Refresh on the Motor page).", "Bl(x)", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim win As New Window() With {
            .Title = "Bl(x) — T·m",
            .Width = 700, .Height = 520,
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Background = Brushes.White}
        win.Owner = Me

        Dim rootGrid As New Grid()
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim header As New TextBlock() With {
            .Text = "Bl(x)  —  T·m vs displacement (mm)",
            .FontSize = HEADER_FONT_SIZE,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(header, 0)
        rootGrid.Children.Add(header)

        ' Unlike the B-profile canvas, this one gets its 640 by 400 size in its initializer,
        ' before the window is shown.
        Dim plotCanvas As New Canvas() With {
            .Width = 640, .Height = 400,
            .Background = Brushes.White,
            .ClipToBounds = True}

        Dim frame As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(20, 5, 20, 15),
            .Child = plotCanvas}
        Grid.SetRow(frame, 1)
        rootGrid.Children.Add(frame)

        win.Content = rootGrid
        win.Show()

        ' Symmetry offset for the "Xsym" label
        Dim symAbs As Double = ComputeBLSymmetryOffset(polyXs, polyBLs)
        ' The plus sign is added only for values of zero or more, because ToString already writes
        ' the minus sign. For example, 0.5 gives "Xsym +0.50 mm", -1.234 gives "Xsym -1.23 mm" and
        ' 0 gives "Xsym +0.00 mm".
        Dim symLabel As String = "Xsym " & If(symAbs >= 0, "+", "") &
                                 symAbs.ToString("F2") & " mm"
        ' The offset is passed both as a number and as its formatted label text, so both must come
        ' from the same ComputeBLSymmetryOffset result.
        DrawNLCurve(plotCanvas, polyXs, polyBLs, "T·m",
                    Colors.SteelBlue, Nothing, Nothing,
                    Nothing, False, symAbs, symLabel,
                    "x (mm)", Nothing, Nothing, Nothing, Nothing)

        ' Each refresh fetches fresh arrays and recomputes the offset and label from them. If
        ' fetching fails, it returns without drawing, so the chart keeps its last picture.
        Dim refreshAction As Action = Sub()
                                          Dim xs As Double() = Nothing, bls As Double() = Nothing
                                          If Not TryGetActiveBLCurves(designData, xs, bls) Then Return
                                          Dim offset As Double = ComputeBLSymmetryOffset(xs, bls)
                                          DrawNLCurve(plotCanvas, xs, bls, "T·m",
                                                      Colors.SteelBlue, Nothing, Nothing,
                                                      Nothing, False, offset,
                                                      "Xsym " & If(offset >= 0, "+", "") & offset.ToString("F2") & " mm",
                                                      "x (mm)", Nothing, Nothing, Nothing, Nothing)
                                      End Sub
        designData.LiveChartRefresh.Add(refreshAction)
        AddHandler win.Closed, Sub(s, ev) designData.LiveChartRefresh.Remove(refreshAction)
    End Sub

    ' ===== BL Symmetry plot: Bl(x) overlaid with mirrored Bl(-x) =====
    'Shows the asymmetry of the BL curve around x=0.  A coil that is
    'perfectly symmetric in the gap would give a Bl(-x) identical to Bl(x),
    'so the overlay makes any asymmetry immediately visible.
    Private Sub ShowBLSymmetryWindow(designData As DesignTabData)
        ' This window uses the same availability check as the Bl(x) window, so both refuse to open
        ' under the same conditions.
        Dim polyXs As Double() = Nothing, polyBLs As Double() = Nothing
        If Not TryGetActiveBLCurves(designData, polyXs, polyBLs) Then
            MessageBox.Show("Run a calculation first (click Refresh on the Motor page).", "BL Symmetry", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim win As New Window() With {
            .Title = "BL Symmetry — Bl(x) vs Bl(-x)",
            .Width = 700, .Height = 560,
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Background = Brushes.White}
        win.Owner = Me

        Dim rootGrid As New Grid()
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim header As New TextBlock() With {
            .Text = "BL Symmetry  —  Bl(x) overlaid with Bl(-x) mirror",
            .FontSize = HEADER_FONT_SIZE,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(header, 0)
        rootGrid.Children.Add(header)

        Dim plotCanvas As New Canvas() With {
            .Width = 640, .Height = 420,
            .Background = Brushes.White,
            .ClipToBounds = True}
        Dim frame As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(20, 5, 20, 5),
            .Child = plotCanvas}
        Grid.SetRow(frame, 1)
        rootGrid.Children.Add(frame)

        Dim legend As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 6, 0, 10)}
        legend.Children.Add(New Rectangle() With {.Width = 24, .Height = 3,
                                                  .Fill = Brushes.SteelBlue,
                                                  .VerticalAlignment = VerticalAlignment.Center,
                                                  .Margin = New Thickness(0, 0, 5, 0)})
        legend.Children.Add(New TextBlock() With {.Text = "Bl(x)",
                                                  .VerticalAlignment = VerticalAlignment.Center,
                                                  .Margin = New Thickness(0, 0, 18, 0)})
        ' The crimson dashed key matches the mirrored curve, while the steel-blue key matches the
        ' unmirrored Bl(x).
        legend.Children.Add(New Rectangle() With {.Width = 24, .Height = 3,
                                                  .Fill = Brushes.Crimson,
                                                  .VerticalAlignment = VerticalAlignment.Center,
                                                  .Margin = New Thickness(0, 0, 5, 0),
                                                  .StrokeDashArray = New DoubleCollection({5, 3})})
        legend.Children.Add(New TextBlock() With {.Text = "Bl(-x) mirror",
                                                  .VerticalAlignment = VerticalAlignment.Center,
                                                  .Margin = New Thickness(0, 0, 18, 0)})
        ' This label starts empty and is placed in the legend row. The BlCurveRenderer below
        ' writes it on every draw, and is the only code given a reference to it.
        Dim asymLabel As New TextBlock() With {.Text = "",
                                               .VerticalAlignment = VerticalAlignment.Center,
                                               .FontWeight = FontWeights.SemiBold,
                                               .Foreground = New SolidColorBrush(Color.FromRgb(120, 30, 30))}
        legend.Children.Add(asymLabel)
        Grid.SetRow(legend, 2)
        rootGrid.Children.Add(legend)

        ' Binding the canvas and label into one delegate means the first draw and every refresh go
        ' through the identical call, so the two cannot drift apart.
        Dim renderer As New BlCurveRenderer(Nothing) With {.Window = Me, .Host = designData, .PlotCanvas = plotCanvas, .OffsetText = asymLabel}
        Dim drawAction As Action(Of Double(), Double()) = AddressOf renderer.RenderCurve
        win.Content = rootGrid
        win.Show()
        ' The first draw happens after Show, using the arrays already fetched for the availability
        ' check.
        drawAction(polyXs, polyBLs)

        Dim refreshAction As Action = Sub()
                                          Dim xs As Double() = Nothing, bls As Double() = Nothing
                                          ' A failed fetch skips the draw, leaving both the
                                          ' previous curves and the previous asymmetry text in
                                          ' place.
                                          If TryGetActiveBLCurves(designData, xs, bls) Then drawAction(xs, bls)
                                      End Sub
        designData.LiveChartRefresh.Add(refreshAction)
        AddHandler win.Closed, Sub(s, ev) designData.LiveChartRefresh.Remove(refreshAction)
    End Sub

#End Region

#Region "Plots (BL Symmetry Range)"

    ''' <summary>
    ''' This window needs at least five Bl points, both when opening and on every refresh. With
    ''' fewer points the open is refused and refreshes are skipped.
    ''' </summary>
    Private Sub ShowBLSymRangeWindow(designData As DesignTabData)
        Dim polyXs As Double() = Nothing, polyBLs As Double() = Nothing
        ' OrElse short-circuits, so polyXs.Length is read only after the fetch succeeded. If the
        ' fetch fails, the array may still be Nothing and is never touched.
        If Not TryGetActiveBLCurves(designData, polyXs, polyBLs) OrElse polyXs.Length < 5 Then
            MessageBox.Show("Run a calculation first (click Refresh on the Motor page).", "BL Sym Range", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim win As New Window() With {
            .Title = "BL Symmetry Range",
            .Width = 760, .Height = 580,
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Background = Brushes.White}
        win.Owner = Me

        Dim rootGrid As New Grid()
        ' Unlike the other windows, the legend sits above the canvas. Because of that, the canvas
        ' lands in row 2.
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})      'header
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})      'legend
        rootGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) 'canvas

        '-- Header --------------------------------------------------------------
        Dim header As New TextBlock() With {
            .Text = "BL Symmetry Range",
            .FontSize = HEADER_FONT_SIZE,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 4)}
        Grid.SetRow(header, 0)
        rootGrid.Children.Add(header)

        '-- Legend row: two symbols + text ---------------------------------------
        Dim legend As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 0, 0, 8)}
        legend.Children.Add(New Rectangle() With {.Width = 16, .Height = 10,
                                                  .Fill = New SolidColorBrush(Color.FromRgb(220, 80, 30)),
                                                  .Margin = New Thickness(0, 0, 6, 0),
                                                  .VerticalAlignment = VerticalAlignment.Center})
        legend.Children.Add(New TextBlock() With {.Text = "Symmetry Point",
                                                  .Margin = New Thickness(0, 0, 22, 0),
                                                  .VerticalAlignment = VerticalAlignment.Center})
        legend.Children.Add(New Rectangle() With {.Width = 16, .Height = 10,
                                                  .Fill = New SolidColorBrush(Color.FromRgb(220, 220, 220)),
                                                  .Stroke = New SolidColorBrush(Color.FromRgb(170, 170, 170)),
                                                  .StrokeThickness = 0.8,
                                                  .Margin = New Thickness(0, 0, 6, 0),
                                                  .VerticalAlignment = VerticalAlignment.Center})
        ' The 5% text matches the default thresholdPct of ComputeBLSymRange.
        legend.Children.Add(New TextBlock() With {.Text = "Asymmetry < 5%",
                                                  .VerticalAlignment = VerticalAlignment.Center})
        Grid.SetRow(legend, 1)
        rootGrid.Children.Add(legend)

        '-- Main canvas --------------------------------------------------------
        Dim plotCanvas As New Canvas() With {
            .Width = 720, .Height = 460,
            .Background = Brushes.White,
            .ClipToBounds = True}
        Dim bd As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(20, 0, 20, 15),
            .Child = plotCanvas}
        Grid.SetRow(bd, 2)
        rootGrid.Children.Add(bd)

        win.Content = rootGrid
        win.Show()

        ' Drawing is done by DrawBLSymRangeOnCanvas, and the same call is repeated on each refresh
        ' that passes the five-point check.
        DrawBLSymRangeOnCanvas(plotCanvas, polyXs, polyBLs)

        Dim refreshAction As Action = Sub()
                                          Dim xs As Double() = Nothing, bls As Double() = Nothing
                                          ' AndAlso repeats the opening guard: a refresh with no
                                          ' curve or fewer than five points leaves the previous
                                          ' drawing unchanged.
                                          If TryGetActiveBLCurves(designData, xs, bls) AndAlso xs.Length >= 5 Then
                                              DrawBLSymRangeOnCanvas(plotCanvas, xs, bls)
                                          End If
                                      End Sub
        designData.LiveChartRefresh.Add(refreshAction)
        AddHandler win.Closed, Sub(s, ev) designData.LiveChartRefresh.Remove(refreshAction)
    End Sub

    'Computes per-amplitude symmetry range: the coil-center range where
    'Bl(x) and Bl(-x) agree within the threshold.  For each amplitude the
    'coil-center candidates are scanned; cOpt is the candidate with the
    'minimum asymmetry, cMin and cMax are the first and last candidates
    'under the threshold (falling back to cOpt when none qualifies).
    Private Sub ComputeBLSymRange(xs As Double(), bls As Double(),
                          amplitudes As Double(),
                          ByRef cMin As Double(), ByRef cMax As Double(),
                          ByRef cOpt As Double(),
                          Optional thresholdPct As Double = 5)
        ' The three outputs are reallocated to one slot per amplitude before any input check.
        ' Because of that, the caller always gets arrays of the right length, zero-filled when the
        ' curve cannot be scanned. An empty amplitudes array yields three empty arrays.
        Dim n As Integer = amplitudes.Length
        ReDim cMin(n - 1)
        ReDim cMax(n - 1)
        ReDim cOpt(n - 1)
        ' Without at least two curve points, the method leaves every result at zero.
        If xs Is Nothing OrElse xs.Length < 2 Then Exit Sub

        ' The first and last samples are taken as the ends of the curve, so xs is expected to be
        ' in ascending order.
        Dim xMin As Double = xs(0)
        Dim xMax As Double = xs(xs.Length - 1)
        ' The scan is limited to the side of zero that the curve covers less. For example, xs from
        ' -8 to 10 gives maxPossible 8, so coil centres from -8 to 8 are tried.
        Dim maxPossible As Double = Math.Min(Math.Abs(xMin), Math.Abs(xMax))

        'Scan from -maxPossible to +maxPossible
        Dim step1 As Integer = 401
        Dim scanMin As Double = -maxPossible
        Dim scanSpan As Double = 2.0 * maxPossible
        Dim scanStep As Double = scanSpan / (step1 - 1)

        For i As Integer = 0 To n - 1
            Dim amp As Double = amplitudes(i)
            ' bestCoil starts at 0, so an amplitude with no usable candidate reports 0 for all
            ' three results.
            Dim bestAsym As Double = Double.PositiveInfinity
            Dim bestCoil As Double = 0.0
            ' NaN marks "no candidate under the threshold yet", which the checks after the scan
            ' use to choose the fallback.
            Dim firstOk As Double = Double.NaN, lastOk As Double = Double.NaN

            For si As Integer = 0 To step1 - 1
                Dim coilX As Double = scanMin + si * scanStep
                'skip if either x+amp or x-amp falls outside the curve range
                If coilX + amp > xMax OrElse coilX - amp < xMin Then Continue For

                ' blPos and blNeg are Bl at the two ends of an excursion of size amp around coilX,
                ' looked up by InterpBL on the curve.
                Dim blPos As Double = InterpBL(xs, bls, coilX + amp)
                Dim blNeg As Double = InterpBL(xs, bls, coilX - amp)
                Dim avg As Double = (blPos + blNeg) / 2.0
                ' Skipping a zero or negative average avoids dividing by zero. It also avoids
                ' percentages that would invert sign.
                If avg <= 0 Then Continue For
                ' The asymmetry is the difference relative to the mean, as a percentage. For
                ' example, blPos 5.0 and blNeg 4.6 give a mean of 4.8 and 0.4/4.8 = 8.33%, which
                ' is over a 5% threshold. blNeg 4.8 gives 0.2/4.9 = 4.08%, which is under it.
                Dim asym As Double = Math.Abs(blPos - blNeg) / avg * 100.0

                ' The strict comparison keeps the earliest candidate, the lowest coilX, when
                ' several candidates tie for the minimum.
                If asym < bestAsym Then
                    bestAsym = asym
                    bestCoil = coilX
                End If

                ' firstOk and lastOk record the outermost qualifying candidates in scan order.
                ' Qualifying candidates need not be contiguous, so the reported range can span
                ' candidates that were over the threshold.
                If asym < thresholdPct Then
                    If Double.IsNaN(firstOk) Then firstOk = coilX
                    lastOk = coilX
                End If
            Next

            ' cOpt is the lowest-asymmetry centre even when that asymmetry is above the threshold.
            cOpt(i) = bestCoil
            ' When nothing qualified, cMin and cMax both collapse onto cOpt, so the range has zero
            ' width rather than being undefined.
            cMin(i) = If(Double.IsNaN(firstOk), bestCoil, firstOk)
            cMax(i) = If(Double.IsNaN(lastOk), bestCoil, lastOk)
        Next
    End Sub


#End Region

End Class
