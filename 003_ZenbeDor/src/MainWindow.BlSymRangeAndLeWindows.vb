Imports FenneLioBrand = FenneLio.Pdf.FenneLioBranding

Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Shapes

Imports System.Windows.Documents
Imports System.Linq
Imports System.Collections.Generic
Imports ZenbeDor.Calculations

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ' ------------------------------------------------
    '  BL SYMMETRY RANGE CHART
    ' ------------------------------------------------
    Private Sub DrawBLSymRangeOnCanvas(cv As Canvas, xs() As Double, ys() As Double)
        ' Clearing first lets the chart be redrawn onto the same canvas. The brand stamp goes on
        ' before the data check, so rejected or missing data still leaves a stamped, otherwise
        ' empty canvas.
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        ' Missing arrays or fewer than five samples stop after the stamp, so no grid or axes are
        ' drawn.
        If xs Is Nothing OrElse ys Is Nothing OrElse xs.Length < 5 Then
            Return
        End If

        ' The first and last samples are taken as the two ends of the travel, and the smaller of
        ' their magnitudes sets the reach. For example, xs running from -8 to 6 gives Xmax 6. A
        ' dataset starting or ending at 0 gives 0 and aborts below.
        Dim Xmax As Double = Math.Min(Math.Abs(xs(0)), Math.Abs(xs(xs.Length - 1)))
        If Xmax <= 0 Then Return
        ' The amplitude axis stops at 95% of the shared reach, so Xmax 6 gives RangeMaxX 5.7.
        Dim RangeMaxX As Double = Xmax * 0.95

        Dim N As Integer = 60
        Dim xG(N - 1) As Double
        For r = 0 To N - 1
            ' The grid starts at one step rather than at zero and ends exactly at RangeMaxX. With
            ' RangeMaxX 5.7 and N 60, xG runs 0.095, 0.19, … 5.7.
            xG(r) = RangeMaxX * (r + 1) / N
        Next
        Dim leftY() As Double = Nothing, rightY() As Double = Nothing, midY() As Double = Nothing
        ' ComputeBLSymRange fills the three output arrays for the points in xG. The band and the
        ' dashed line below index them from 0 to N-1, so each must hold at least N values.
        ComputeBLSymRange(xs, ys, xG, leftY, rightY, midY, 5.0)

        ' ---- Grid + axes ----
        Dim PlotWidth As Double = cv.Width
        ' Pixel mapping reads the canvas's Width and Height, so the canvas needs explicit sizes.
        ' In WPF an unset Width is NaN, which would make every coordinate NaN.
        Dim PlotHeight As Double = cv.Height
        Dim LeftMargin As Double = 60
        Dim RightMargin As Double = 20
        Dim TopMargin As Double = 14
        Dim BottomMargin As Double = 44

        ' The offset axis spans ±Xmax (not the 95% value), so offsets are drawn against the full
        ' shared travel.
        Dim RangeMaxY As Double = Xmax

        ' Maps amplitude 0..RangeMaxX onto the horizontal span between the left and right margins.
        Dim sx = Function(x As Double) LeftMargin + x / RangeMaxX * (PlotWidth - LeftMargin - RightMargin)
        ' Maps -RangeMaxY to the bottom of the plot area and +RangeMaxY to the top, so positive
        ' offsets rise. For a 400-high canvas, offset 0 lands at 400-44-0.5*(400-14-44) = 185.
        Dim syM = Function(y As Double) PlotHeight - BottomMargin - (y + RangeMaxY) / (2 * RangeMaxY) * (PlotHeight - TopMargin - BottomMargin)

        ' horizontal grid + labels
        Dim voffset = 2 * RangeMaxY / 8.0
        ' Lines are drawn every quarter of RangeMaxY, giving nine from -RangeMaxY to +RangeMaxY.
        ' The 0.001 tolerance keeps floating-point drift in the repeated addition from dropping
        ' the top line.
        Dim k As Double = -RangeMaxY
        Do While k <= RangeMaxY + 0.001
            Dim yy As Double = syM(k)
            cv.Children.Add(New Line With {
                .X1 = LeftMargin, .Y1 = yy, .X2 = PlotWidth - RightMargin, .Y2 = yy,
                .Stroke = New SolidColorBrush(Color.FromRgb(230, 230, 230)), .StrokeThickness = 0.6})
            ' Labels are whole millimetres, so when the step is under 1 mm some labels show
            ' rounded values.
            Dim lbl As New TextBlock With {.Text = k.ToString("F0"), .FontSize = 9, .Foreground = Brushes.DimGray}
            Canvas.SetLeft(lbl, LeftMargin - 25) : Canvas.SetTop(lbl, yy - 7)
            cv.Children.Add(lbl)
            k += voffset
        Loop

        ' vertical grid + labels
        For i = 0 To 7
            ' Eight vertical lines at sevenths of RangeMaxX, from 0 to the axis end, each labelled
            ' to one decimal.
            Dim xVal As Double = RangeMaxX * i / 7.0
            Dim xPix As Double = sx(xVal)
            cv.Children.Add(New Line With {
                .X1 = xPix, .Y1 = TopMargin, .X2 = xPix, .Y2 = PlotHeight - BottomMargin,
                .Stroke = New SolidColorBrush(Color.FromRgb(240, 240, 240)), .StrokeThickness = 0.5})
            Dim lbl As New TextBlock With {.Text = xVal.ToString("F1"), .FontSize = 9, .Foreground = Brushes.DimGray}
            Canvas.SetLeft(lbl, xPix - 10) : Canvas.SetTop(lbl, PlotHeight - BottomMargin + 5)
            cv.Children.Add(lbl)
        Next

        ' ---- Shaded band: design range ----
        Dim bandPoly As New Polygon With {
            .Fill = New SolidColorBrush(Color.FromRgb(218, 218, 218)),
            .Stroke = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .StrokeThickness = 0.6,
            .Points = New PointCollection()}
        ' The polygon runs out along the rightY curve and then back along leftY. Reversing the
        ' second pass keeps the outline continuous, so the fill covers the region between the
        ' curves instead of crossing itself.
        For i = 0 To N - 1
            bandPoly.Points.Add(New Point(sx(xG(i)), syM(rightY(i))))
        Next
        For i = N - 1 To 0 Step -1
            bandPoly.Points.Add(New Point(sx(xG(i)), syM(leftY(i))))
        Next
        ' Children added later paint over earlier ones, so the band covers the grid. The zero
        ' line, the dashed centre line and the axes are added afterwards so they stay visible on
        ' top of it.
        cv.Children.Add(bandPoly)

        ' ---- Zero line (boldest) ----
        cv.Children.Add(New Line With {
            .X1 = LeftMargin, .Y1 = syM(0), .X2 = PlotWidth - RightMargin, .Y2 = syM(0),
            .Stroke = Brushes.Black, .StrokeThickness = 2.2})

        ' ---- Voice-coil center line (lighter, dashed — where coil sits in air gap) ----
        Dim gap As New Polyline With {
            .Stroke = New SolidColorBrush(Color.FromRgb(220, 80, 30)),
            .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection({4, 3}),
            .Points = New PointCollection()}
        For i = 0 To N - 1
            ' The dashed line follows midY at the same amplitude grid points as the band.
            gap.Points.Add(New Point(sx(xG(i)), syM(midY(i))))
        Next
        cv.Children.Add(gap)

        ' ---- Axes ----
        cv.Children.Add(New Line With {
            .X1 = LeftMargin, .Y1 = TopMargin, .X2 = LeftMargin, .Y2 = PlotHeight - BottomMargin,
            .Stroke = Brushes.Black, .StrokeThickness = 1})
        cv.Children.Add(New Line With {
            .X1 = LeftMargin, .Y1 = PlotHeight - BottomMargin, .X2 = PlotWidth - RightMargin, .Y2 = PlotHeight - BottomMargin,
            .Stroke = Brushes.Black, .StrokeThickness = 1})

        ' ---- X-axis label ----
        Dim xLabel As New TextBlock With {
            .Text = "Amplitude (mm)", .FontSize = 11, .Foreground = Brushes.Black}
        ' Subtracting 40 pixels is a fixed allowance for half the text width; the text is not
        ' measured.
        Canvas.SetLeft(xLabel, (LeftMargin + PlotWidth - RightMargin) / 2 - 40)
        Canvas.SetTop(xLabel, PlotHeight - 18)
        cv.Children.Add(xLabel)

        ' ---- Y-axis label (rotated 90): cross-section shifted downward ----
        Dim yLabel As New TextBlock With {
            .Text = "Offset (mm)  —  Coil out ↑  /  ↓ Coil in", .FontSize = 10, .Foreground = Brushes.Black,
            .RenderTransform = New RotateTransform(-90)}
        Canvas.SetLeft(yLabel, 6)
        ' RotateTransform(-90) turns the label about its top-left corner, so the text runs upward
        ' from its anchor. Placing the anchor 110 pixels below the plot's vertical middle makes
        ' the rotated text extend up through the middle.
        Canvas.SetTop(yLabel, (TopMargin + PlotHeight - BottomMargin) / 2 + 110)
        cv.Children.Add(yLabel)
    End Sub

    '======================================================
    '  Le(x) plot  — displacement-dependent inductance (mH)
    '======================================================
    Private Sub ShowLeCurveWindow(designData As DesignTabData)
        ' CYoke motors go to their own window, which re-solves Le each time instead of reading a
        ' stored result.
        If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
            ShowLeCurveWindowCYoke(designData)
            Exit Sub
        End If
        ' Other geometries read LeAnalyticalResult as computed elsewhere. Fewer than two samples
        ' cannot form a curve, so the user is told to calculate first.
        Dim lr = designData.LeAnalyticalResult
        If lr Is Nothing OrElse lr.Le_H Is Nothing OrElse lr.Le_H.Length < 2 Then
            MessageBox.Show("Run a calculation first (click Refresh on the Motor page).", "Le(x)",
                            MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' The window is owned by the main window and opened without blocking, so several Le(x)
        ' windows can be open at once, each with its own refresh action.
        Dim w As New System.Windows.Window With {.Title = "Le(x) — mH"}
        w.Width = 700 : w.Height = 520
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.Background = System.Windows.Media.Brushes.White
        w.Owner = Me

        Dim mainGrid As New Grid()
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim hdr As New TextBlock With {
            .Text = "Le(x,i=0) Voice Coil Inductance  —  mH vs displacement (mm)   (slice-permeance model)",
            .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(hdr, 0)
        mainGrid.Children.Add(hdr)

        Dim PlotCanvas As New System.Windows.Controls.Canvas() With {
            .Width = 640, .Height = 400, .Background = Brushes.White, .ClipToBounds = True}
        Dim borderC As New System.Windows.Controls.Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1), .Margin = New Thickness(20, 5, 20, 5)}
        borderC.Child = PlotCanvas
        Grid.SetRow(borderC, 1)
        mainGrid.Children.Add(borderC)

        Dim noteTxt As New TextBlock With {
            .Text = "Shape from slice-permeance model. Amplitude rescaled to v4-calibrated Le.",
            .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(80, 100, 80)),
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Center, .Margin = New Thickness(0, 0, 0, 10)}
        Grid.SetRow(noteTxt, 2)
        mainGrid.Children.Add(noteTxt)

        w.Content = mainGrid
        ' The window is shown before the first draw. The canvas is a fixed 640x400, so its size is
        ' already known at that point.
        w.Show()

        ' Convert H → mH
        Dim leMH(lr.Le_H.Length - 1) As Double
        ' Le_H is in henries and scaling by 1000 gives millihenries; for example 0.00125 H becomes
        ' 1.25 mH.
        For i = 0 To lr.Le_H.Length - 1 : leMH(i) = lr.Le_H(i) * 1000.0 : Next

        DrawNLCurve(PlotCanvas, lr.X_mm, leMH, "mH", Colors.DarkGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, Nothing, Nothing)

        ' Each run re-reads designData.LeAnalyticalResult, so the plot follows the latest
        ' calculation. An unusable result exits early and leaves the previous curve on the canvas.
        Dim RefreshAction As Action = Sub()
                                          If PlotCanvas Is Nothing Then Exit Sub
                                          Dim lrr = designData.LeAnalyticalResult
                                          If lrr Is Nothing OrElse lrr.Le_H Is Nothing OrElse lrr.Le_H.Length < 2 Then Exit Sub
                                          Dim v(lrr.Le_H.Length - 1) As Double
                                          For j = 0 To lrr.Le_H.Length - 1 : v(j) = lrr.Le_H(j) * 1000.0 : Next
                                          DrawNLCurve(PlotCanvas, lrr.X_mm, v, "mH", Colors.DarkGreen, xLabel:="x (mm)")
                                      End Sub
        ' The action joins the shared LiveChartRefresh list on designData, and that list is where
        ' redraws are triggered from.
        designData.LiveChartRefresh.Add(RefreshAction)
        ' Closing removes this exact delegate instance, so a closed window is no longer redrawn
        ' and the list stops referencing its canvas. Clearing the variable makes any repeat of the
        ' handler a no-op.
        AddHandler w.Closed, Sub()
                                 If RefreshAction IsNot Nothing Then
                                     designData.LiveChartRefresh.Remove(RefreshAction)
                                     RefreshAction = Nothing
                                 End If
                             End Sub
    End Sub

    '======================================================
    '  Le(x) plot — CYoke path: sync-Le via MCBH_CY
    '======================================================
    Private Sub ShowLeCurveWindowCYoke(designData As DesignTabData)
        ' Le(x) uses PERMEABLE-FP for the Home shape (good in-band slope); the Free shape is
        ' re-anchored to the calibrated free M Le0, so the live Le0 swings ~2 mH (out of band).
        ' The Free value (like the home b13/b23) belongs on Flux vs Displacement (the steep
        ' collapse where Le(dFlux/di) is also wrong). Everywhere else: permeable geometry.
        Dim bhCY = designData.LastBHCYokeResult
        ' The CYoke path depends on a converged BH result; without one the window is not opened.
        If bhCY Is Nothing OrElse Not bhCY.Converged Then
            MessageBox.Show("Run a calculation first (change any input on the Motor page).", "Le(x)",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' These five values fill CYokeLeCurveContext's fields of the same names, which
        ' ComputeLeCYoke hands on by position (top-disk TH, magnet H, floor TH, wall TH, winding H).
        Dim InnerRadius = GetNumericValue(designData, "FPTH")
        Dim WindingHeight = GetNumericValue(designData, "MGTH")
        Dim PoleWidth = GetNumericValue(designData, "BPTH")
        Dim YokeThickness = GetNumericValue(designData, "WallTH")
        Dim Clearance = GetDoubleValue(designData, "Winding_Height", 0.0)

        ' The fringe-profile solve of CYokeLeCurveContext, run again on every refresh.
        Dim leCtx As New CYokeLeCurveContext(Nothing) With {.Window = Me, .Host = designData, .InnerRadius = InnerRadius, .WindingHeight = WindingHeight, .PoleWidth = PoleWidth, .YokeThickness = YokeThickness, .Clearance = Clearance}
        Dim ComputeLe = Function() leCtx.ComputeLeCYoke()
        Dim lr = ComputeLe()
        If lr Is Nothing OrElse lr.Le_H Is Nothing OrElse lr.Le_H.Length < 2 Then
            ' When the solver returns a DiagnosticStatus, that message is shown in place of the
            ' generic one.
            MessageBox.Show(
                If(lr IsNot Nothing AndAlso Not String.IsNullOrEmpty(lr.DiagnosticStatus),
                   lr.DiagnosticStatus,
                   "CYoke Le(x) unavailable — fringe-profile DB not loaded or no profile for this geometry."),
                "Le(x)",
                MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim w As New System.Windows.Window With {.Title = "Le(x) — mH  (CYoke)"}
        w.Width = 700 : w.Height = 520
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.Background = System.Windows.Media.Brushes.White
        w.Owner = Me

        Dim mainGrid As New Grid()
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim hdr As New TextBlock With {
            .Text = "Le(x)  —  mH vs displacement (mm)   (CYoke fringe-profile model)",
            .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(hdr, 0)
        mainGrid.Children.Add(hdr)

        Dim PlotCanvas As New System.Windows.Controls.Canvas() With {
            .Width = 640, .Height = 400, .Background = Brushes.White, .ClipToBounds = True}
        Dim borderC As New System.Windows.Controls.Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1), .Margin = New Thickness(20, 5, 20, 5)}
        borderC.Child = PlotCanvas
        Grid.SetRow(borderC, 1)
        mainGrid.Children.Add(borderC)

        Dim noteTxt As New TextBlock With {
            .Text = "Shape from CYoke fringe-profile integral. Amplitude anchored to pooled Stage A Le(0) regression.",
            .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(80, 100, 80)),
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Center, .Margin = New Thickness(0, 0, 0, 10)}
        Grid.SetRow(noteTxt, 2)
        mainGrid.Children.Add(noteTxt)

        w.Content = mainGrid
        w.Show()

        ' Converts henries to millihenries, as in the non-CYoke window.
        Dim leMH(lr.Le_H.Length - 1) As Double
        For i = 0 To lr.Le_H.Length - 1 : leMH(i) = lr.Le_H(i) * 1000.0 : Next

        DrawNLCurve(PlotCanvas, lr.X_mm, leMH, "mH", Colors.DarkGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, Nothing, Nothing)

        Dim RefreshAction As Action = Sub()
            If PlotCanvas Is Nothing Then Exit Sub
            ' This refresh runs the full permeable-FP solve again on every call, instead of
            ' reading a stored result.
            Dim lrr = ComputeLe()
            If lrr Is Nothing OrElse lrr.Le_H Is Nothing OrElse lrr.Le_H.Length < 2 Then Exit Sub
            Dim v(lrr.Le_H.Length - 1) As Double
            For j = 0 To lrr.Le_H.Length - 1 : v(j) = lrr.Le_H(j) * 1000.0 : Next
            DrawNLCurve(PlotCanvas, lrr.X_mm, v, "mH", Colors.DarkGreen, xLabel:="x (mm)")
        End Sub
        ' Registration and removal follow the same pattern as the non-CYoke window.
        designData.LiveChartRefresh.Add(RefreshAction)
        AddHandler w.Closed, Sub()
            If RefreshAction IsNot Nothing Then
                designData.LiveChartRefresh.Remove(RefreshAction)
                RefreshAction = Nothing
            End If
        End Sub
    End Sub

    ''' <summary>
    ''' Brute-force search for the centre about which the BL curve is most nearly mirror-symmetric.
    ''' For each of 201 evenly spaced candidate offsets, it compares BL at off+dx and off-dx at 40
    ''' distances and takes the mean squared difference, then returns the candidate with the
    ''' smallest error. Returns 0 for missing, mismatched or too-short input.
    ''' </summary>
    Private Function ComputeBLSymmetryOffset(xs() As Double, bls() As Double) As Double
        If xs Is Nothing OrElse bls Is Nothing OrElse xs.Length < 5 Then Return 0.0
        ' Equal lengths are required because InterpBL indexes both arrays with the same positions.
        If bls.Length <> xs.Length Then Return 0.0

        Dim xMin As Double = xs(0)
        Dim xMax As Double = xs(xs.Length - 1)
        Dim XmaxAbs As Double = Math.Min(Math.Abs(xMin), Math.Abs(xMax))
        If XmaxAbs <= 0 Then Return 0.0

        ' Center-search window: allow up to a third of the amplitude
        Dim maxOffset As Double = XmaxAbs / 3.0
        Dim candidates As Integer = 201
        Dim probeSamples As Integer = 40

        Dim bestOff As Double = 0.0
        Dim bestErr As Double = Double.PositiveInfinity

        For c = 0 To candidates - 1
            Dim off As Double = -maxOffset + (2.0 * maxOffset * c) / (candidates - 1)
            ' The probe half-range shrinks as the candidate moves off centre, so off±dx stays
            ' within ±XmaxAbs. For example, off 2 with XmaxAbs 6 gives halfR 4, so probes reach 6
            ' and -2. Because |off| is at most a third of XmaxAbs, halfR never drops below two
            ' thirds of it, so the skip below never triggers.
            Dim halfR As Double = XmaxAbs - Math.Abs(off)
            If halfR <= 0 Then Continue For

            Dim sumErr As Double = 0.0
            Dim count As Integer = 0
            For k = 1 To probeSamples
                ' dx starts at halfR/40, so the candidate point itself is never compared with
                ' itself.
                Dim dx As Double = halfR * k / probeSamples
                Dim vp As Double = InterpBL(xs, bls, off + dx)
                Dim vn As Double = InterpBL(xs, bls, off - dx)
                sumErr += (vp - vn) * (vp - vn)
                count += 1
            Next
            ' Averaging lets candidates with different half-ranges be compared on the same
            ' footing.
            If count > 0 Then sumErr /= count

            ' The strict comparison keeps the earliest of equal errors. A perfectly flat BL
            ' therefore returns -maxOffset, and NaN errors never win; if every error is NaN the
            ' result stays 0.
            If sumErr < bestErr Then
                bestErr = sumErr
                bestOff = off
            End If
        Next
        Return bestOff
    End Function

    ' Piecewise-linear interpolation over (xs, bls).
    Private Function InterpBL(xs() As Double, bls() As Double, x As Double) As Double
        If xs Is Nothing OrElse bls Is Nothing OrElse xs.Length = 0 Then Return 0.0
        If x <= xs(0) Then Return bls(0)
        Dim last As Integer = xs.Length - 1
        If x >= xs(last) Then Return bls(last)
        For i = 0 To last - 1
            If xs(i + 1) >= x Then
                Dim dx As Double = xs(i + 1) - xs(i)
                ' A zero-width segment (a repeated x) returns its left value instead of dividing
                ' by zero.
                If dx <= 0 Then Return bls(i)
                Dim t As Double = (x - xs(i)) / dx
                Return bls(i) + (bls(i + 1) - bls(i)) * t
            End If
        Next
        ' Reached only when no segment matched, such as for a NaN x, and returns the last value.
        Return bls(last)
    End Function

End Class
