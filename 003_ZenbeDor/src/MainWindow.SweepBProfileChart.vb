Option Strict Off
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ExcelDataReader
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Draw B-field axial profile chart, optionally normalized to peak (B_pk = 1.0).
    ''' Works for both design mode and FEMM sweep results.
    ''' Shows the BH-curve profile and the FEMM profile overlaid.
    ''' </summary>
    Private Sub DrawSweepBProfileChart(rs As SweepResultSet)
        ' Each call rebuilds the whole chart from scratch, so it must be called again whenever the
        ' case selection, normalisation flag or canvas width changes.
        Dim cv = rs.ChartCanvas
        If cv Is Nothing Then Return
        cv.Children.Clear()
        cv.Background = System.Windows.Media.Brushes.White

        ' Before WPF lays out the canvas its ActualWidth is 0, so anything up to 50 px falls back
        ' to a 700 px drawing width; the height is fixed at 250 below.
        Dim cw As Double = If(cv.ActualWidth > 50, cv.ActualWidth, 700)

        '--- Select which cases to draw ---
        Dim showCases As List(Of SweepCase)
        ' A CurrentCaseIdx of -1 overlays every finished case; any other value draws at most the
        ' one case at that list position.
        If rs.CurrentCaseIdx = -1 Then
            showCases = rs.Cases.Where(Function(c) c.Status = "Done" OrElse c.Status = "ot conv").ToList()
        Else
            ' Position is found with IndexOf, so the index must refer to the case's place in
            ' rs.Cases; a case whose status is not one of the two accepted values yields an empty
            ' list and the placeholder text.
            showCases = rs.Cases.Where(Function(c) rs.Cases.IndexOf(c) = rs.CurrentCaseIdx AndAlso (c.Status = "Done" OrElse c.Status = "ot conv")).ToList()
        End If
        ' At least one accepted case must have two or more points in either curve, otherwise only
        ' the placeholder message is drawn.
        If showCases.Count = 0 OrElse Not showCases.Any(Function(c) (c.BH_ProfileX IsNot Nothing AndAlso c.BH_ProfileX.Length > 1) OrElse (c.FM_ProfilePos IsNot Nothing AndAlso c.FM_ProfilePos.Length > 1)) Then
            cv.Children.Add(New TextBlock With {.Text = "No profile data yet — run sweep first", .FontSize = 12, .Foreground = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)), .Margin = New Thickness(20, 20, 0, 0)})
            Return
        End If

        ' With the 700 px fallback the plot area is 700 - 54 - 20 = 626 px wide and 250 - 24 - 36
        ' = 190 px tall; the left margin holds the B tick labels and the bottom one the position
        ' labels.
        Dim ch As Double = 250
        Dim mL As Double = 54, mR As Double = 20, mT As Double = 24, mB As Double = 36
        Dim pW As Double = cw - mL - mR
        Dim pH As Double = ch - mT - mB

        '--- Peak B inside the winding window (+2 mm), used for normalization ---
        Dim peakOf = Function(xArr As Double(), yArr As Double(), halfWH As Double) As Double
                         ' Returning 1.0 rather than 0 keeps every later division by the peak
                         ' finite.
                         If xArr Is Nothing OrElse yArr Is Nothing Then Return 1.0
                         Dim pkVal As Double = 0
                         For idx As Integer = 0 To xArr.Length - 1
                             ' Only points within half the winding height plus 2 mm count, so for
                             ' WindH = 10 the peak is searched over |x| <= 7 mm and larger values
                             ' outside that band are ignored.
                             If Math.Abs(xArr(idx)) <= halfWH + 2 AndAlso yArr(idx) > pkVal Then
                                 pkVal = yArr(idx)
                             End If
                         Next
                         ' If no positive value lies in the band the divisor stays 1.0 and the
                         ' curve is drawn unscaled.
                         Return If(pkVal > 0, pkVal, 1.0)
                     End Function

        ' In normalised mode each curve is divided by its own peak, so the BH and FEMM curves of a
        ' case each top out at 1.0 and only their shapes are compared.
        Dim isNormalized As Boolean = rs.IsNormalized
        Dim allX As New List(Of Double)
        Dim allY As New List(Of Double)

        For Each sc In showCases
            Dim halfH As Double = sc.WindH / 2
            ' The same peaks are computed again when each curve is drawn, so the y-range gathered
            ' here matches the plotted values.
            Dim bhPk As Double = If(isNormalized, peakOf(sc.BH_ProfileX, sc.BH_ProfileY, halfH), 1.0)
            Dim fmPk As Double = If(isNormalized, peakOf(sc.FM_ProfilePos, sc.FM_ProfileB, halfH), 1.0)
            If sc.BH_ProfileX IsNot Nothing Then allX.AddRange(sc.BH_ProfileX)
            If sc.FM_ProfilePos IsNot Nothing Then allX.AddRange(sc.FM_ProfilePos)
            If sc.BH_ProfileY IsNot Nothing Then
                ' Negative B values are left out of the y-range, which always starts at 0.
                allY.AddRange(sc.BH_ProfileY.Where(Function(v) v >= 0).Select(Function(v) v / bhPk))
            End If
            If sc.FM_ProfileB IsNot Nothing Then
                allY.AddRange(sc.FM_ProfileB.Where(Function(v) v >= 0).Select(Function(v) v / fmPk))
            End If
        Next
        If allX.Count = 0 Then Return

        '--- Axis ranges ---
        Dim xMin As Double = Math.Min(-25.0, allX.Min() - 2)
        Dim xMax As Double = Math.Max(25.0, allX.Max() + 2)
        Dim yMin As Double = 0.0
        ' Normalised charts always span 0 to 1.08; absolute charts take 8 % headroom over the
        ' largest value but never less than 0.8 T, so a 1.2 T peak gives a top of 1.296.
        Dim yMax As Double = If(isNormalized, 1.08, Math.Max(0.8, allY.Max() * 1.08))

        '--- Coordinate functions ---
        Dim toX As Func(Of Double, Double) = Function(v) mL + (v - xMin) / (xMax - xMin) * pW
        ' Canvas y grows downward, so yMin maps to the plot bottom mT + pH and yMax to mT.
        Dim toY As Func(Of Double, Double) = Function(v) mT + pH - (v - yMin) / (yMax - yMin) * pH

        '--- Gridlines ---
        Dim gridColor As New SolidColorBrush(Color.FromRgb(&HEE, &HEE, &HEE))
        ' Ticks above yMax are skipped by the loop, so only the ones that fit are drawn.
        Dim ticks As Double() = If(isNormalized, New Double() {0.1, 0.2, 0.3, 0.4, 0.5, 0.6, 0.7, 0.8, 0.9, 1.0}, New Double() {0.1, 0.2, 0.3, 0.4, 0.5, 0.6, 0.7, 0.8, 0.9, 1.0, 1.1})
        For Each bt In ticks
            If bt <= yMax Then
                Dim yy = toY(bt)
                ' In normalised mode the 1.0 line is drawn twice as thick to mark the peak level.
                cv.Children.Add(New Line With {.X1 = mL, .Y1 = yy, .X2 = mL + pW, .Y2 = yy, .Stroke = gridColor, .StrokeThickness = If(isNormalized AndAlso bt = 1.0, 1.0, 0.5)})
                Dim tickLabel As New TextBlock With {.Text = bt.ToString("F1"), .FontSize = 10, .Foreground = New SolidColorBrush(If(isNormalized AndAlso bt = 1.0, Color.FromRgb(&H53, &H4A, &HB7), Color.FromRgb(&H80, &H80, &H80)))}
                Canvas.SetLeft(tickLabel, 2)
                Canvas.SetTop(tickLabel, yy - 8)
                cv.Children.Add(tickLabel)
            End If
        Next
        ' Vertical gridlines every 5 mm are limited to -30..30 and to the visible range, so
        ' positions outside ±30 mm get no gridline.
        For xv = -30 To 30 Step 5
            If xv >= xMin AndAlso xv <= xMax Then
                Dim xx = toX(CDbl(xv))
                cv.Children.Add(New Line With {.X1 = xx, .Y1 = mT, .X2 = xx, .Y2 = mT + pH, .Stroke = gridColor, .StrokeThickness = 0.5})
                cv.Children.Add(New TextBlock With {.Text = xv.ToString(), .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(&H80, &H80, &H80))})
                ' The label was just appended, so the last child is the one being positioned; the
                ' same pattern is used for every later label.
                Canvas.SetLeft(cv.Children(cv.Children.Count - 1), xx - 8)
                Canvas.SetTop(cv.Children(cv.Children.Count - 1), mT + pH + 5)
            End If
        Next
        ' The dashed vertical line marks position 0, the gap centre.
        cv.Children.Add(New Line With {.X1 = toX(0), .Y1 = mT, .X2 = toX(0), .Y2 = mT + pH, .Stroke = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)), .StrokeThickness = 0.8, .StrokeDashArray = New DoubleCollection({4.0, 3.0})})

        '--- Axis lines ---
        Dim axisBrush As New SolidColorBrush(Color.FromRgb(&H60, &H60, &H60))
        cv.Children.Add(New Line With {.X1 = mL, .Y1 = mT, .X2 = mL, .Y2 = mT + pH, .Stroke = axisBrush, .StrokeThickness = 1})
        cv.Children.Add(New Line With {.X1 = mL, .Y1 = mT + pH, .X2 = mL + pW, .Y2 = mT + pH, .Stroke = axisBrush, .StrokeThickness = 1})

        '--- Draw profiles ---
        Dim nCases As Integer = Math.Max(1, showCases.Count)
        ' Sorting by winding height ascending makes the colour index below run from the smallest
        ' to the largest WindH.
        Dim sortedCases = showCases.OrderBy(Function(c) c.WindH).ToList()

        For si As Integer = 0 To sortedCases.Count - 1
            Dim sc = sortedCases(si)
            ' t spreads the sorted cases evenly from 0 to 1, so three cases get 0, 0.5 and 1; a
            ' single case gets 0.5.
            Dim t As Double = If(nCases > 1, CDbl(si) / (nCases - 1), 0.5)

            ' BH color: red-dark for large H, red-light for small H
            Dim rbh = CByte(220 - t * 100)
            ' At t = 0 the BH colour is (220, 80, 80) and at t = 1 it is (120, 20, 80), so larger
            ' winding heights are drawn darker.
            Dim gbh = CByte(80 - t * 60)
            Dim bbh As Byte = 80
            Dim bhColor = Color.FromRgb(rbh, gbh, bbh)

            ' FEMM color: green-dark for large H, green-light for small H
            Dim gf = CByte(60)
            ' The red channel is fixed at 60 and the green channel runs from 160 at t = 0 to 80 at
            ' t = 1, with blue from 80 to 30, giving darker greens for larger WindH.
            Dim rf = CByte(160 - t * 80)
            Dim bfe = CByte(80 - t * 50)
            Dim femColor = Color.FromRgb(gf, rf, bfe)

            '--- Shaded winding window ---
            If rs.SweepMode <> "GapWidth" AndAlso rs.SweepMode <> "MagOD" AndAlso rs.SweepMode <> "PlateOD" AndAlso rs.SweepMode <> "MGTH" Then
                Dim halfW As Double = sc.WindH / 2
                Dim wx0 As Double = toX(-halfW)
                Dim wx1 As Double = toX(halfW)
                Dim bandW As Double = Math.Max(0, wx1 - wx0)
                ' Alpha 12 of 255 keeps the bands faint, so overlapping bands from several cases
                ' stay readable.
                Dim band As New Rectangle With {.Width = bandW, .Height = pH, .Fill = New SolidColorBrush(Color.FromArgb(12, 200, 200, 255))}
                Canvas.SetLeft(band, wx0)
                Canvas.SetTop(band, mT)
                cv.Children.Add(band)
            End If

            '--- BH profile (solid line) ---
            If sc.BH_ProfileX IsNot Nothing AndAlso sc.BH_ProfileX.Length > 1 Then
                ' This repeats the peak search from the range pass, so the plotted curve and the
                ' axis range use the same divisor.
                Dim bhYScale As Double = If(isNormalized, peakOf(sc.BH_ProfileX, sc.BH_ProfileY, sc.WindH / 2), 1.0)
                Dim pts As New PointCollection
                For k = 0 To sc.BH_ProfileX.Length - 1
                    ' The Y array is indexed by the X array's length, so it must be at least as
                    ' long as the X array.
                    Dim yv = sc.BH_ProfileY(k) / bhYScale
                    pts.Add(New Point(toX(sc.BH_ProfileX(k)), toY(yv)))
                Next
                cv.Children.Add(New Polyline With {.Points = pts, .Stroke = New SolidColorBrush(bhColor), .StrokeThickness = 1.5})
            End If

            '--- FEMM profile (dashed line) ---
            If sc.FM_ProfilePos IsNot Nothing AndAlso sc.FM_ProfilePos.Length > 1 Then
                Dim femmYScale As Double = If(isNormalized, peakOf(sc.FM_ProfilePos, sc.FM_ProfileB, sc.WindH / 2), 1.0)
                Dim pt2 As New PointCollection
                For k = 0 To sc.FM_ProfilePos.Length - 1
                    Dim yv = sc.FM_ProfileB(k) / femmYScale
                    pt2.Add(New Point(toX(sc.FM_ProfilePos(k)), toY(yv)))
                Next
                cv.Children.Add(New Polyline With {.Points = pt2, .Stroke = New SolidColorBrush(femColor), .StrokeThickness = 1.5, .StrokeDashArray = New DoubleCollection({5.0, 2.0})})
            End If

            '--- Inline label with W value at the right edge ---
            Dim labX As Double = mL + pW + 2
            ' Labels are stacked by t: the smallest WindH sits 0.8·pH below the plot top and the
            ' largest at the top.
            Dim labY As Double = mT + (1.0 - t) * pH * 0.8
            cv.Children.Add(New TextBlock With {.Text = $"W={sc.WindH:F0}", .FontSize = 9, .Foreground = New SolidColorBrush(bhColor)})
            ' labX equals cw - 18, so the clamp always yields cw - 30 and the label sits 12 px
            ' inside the plot's right edge.
            Canvas.SetLeft(cv.Children(cv.Children.Count - 1), Math.Min(labX, cw - 30))
            Canvas.SetTop(cv.Children(cv.Children.Count - 1), labY)
        Next

        '--- Draw legend ---
        Dim lx As Double = mL + 8
        ' The legend samples use fixed mid-range colours rather than any one case's colour.
        Dim ly As Double = mT + 6
        ' BH solid sample
        cv.Children.Add(New Line With {.X1 = lx, .Y1 = ly + 5, .X2 = lx + 20, .Y2 = ly + 5, .Stroke = New SolidColorBrush(Color.FromRgb(&HC8, &H32, &H32)), .StrokeThickness = 2})
        cv.Children.Add(New TextBlock With {.Text = "BH  (solid)", .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(&HA0, &H28, &H28))})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), lx + 24)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), ly)
        ' FEMM dashed sample
        Dim lx2 As Double = lx + 110
        cv.Children.Add(New Line With {.X1 = lx2, .Y1 = ly + 5, .X2 = lx2 + 20, .Y2 = ly + 5, .Stroke = New SolidColorBrush(Color.FromRgb(&H1E, &H8C, &H3C)), .StrokeThickness = 2, .StrokeDashArray = New DoubleCollection({5.0, 2.0})})
        cv.Children.Add(New TextBlock With {.Text = "FEMM  (dashed)", .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(&H14, &H6E, &H32))})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), lx2 + 24)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), ly)

        '--- Axis labels ---
        cv.Children.Add(New TextBlock With {.Text = If(isNormalized, "B / B_peak", "B (T)"), .FontSize = 10, .Foreground = axisBrush})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), 2)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), mT - 2)
        cv.Children.Add(New TextBlock With {.Text = "Axial position (mm, 0 = gap centre)", .FontSize = 10, .Foreground = axisBrush})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), mL + pW / 2 - 90)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), mT + pH + 20)

        '--- Title ---
        Dim caseStr As String
        ' Single-case titles show the raw CurrentCaseIdx, which counts from 0.
        caseStr = If(rs.CurrentCaseIdx = -1, $"all {showCases.Count} cases overlaid", $"case {rs.CurrentCaseIdx}")
        Dim normTag As String = If(isNormalized, "  |  NORMALIZED to peak B", "")
        cv.Children.Add(New TextBlock With {.Text = $"B-field axial profile  —  {caseStr}  |  darker = higher {rs.Col1Header}{normTag}", .FontSize = 11, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(If(isNormalized, Color.FromRgb(&H53, &H4A, &HB7), Color.FromRgb(&H40, &H40, &H40)))})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), mL)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), 4)

    End Sub

    ' =====================================================================
    '  CWPE Objective Function
    ' =====================================================================
    Private Shared Function ComputeCWPE(sc As SweepCase, windingHeight As Double) As Double
        ' A return of 0 means either perfect agreement or no usable data, since every early exit
        ' also returns 0.
        If sc.BH_ProfileX Is Nothing OrElse sc.BH_ProfileY Is Nothing Then Return 0.0
        If sc.FM_ProfilePos Is Nothing OrElse sc.FM_ProfileB Is Nothing Then Return 0.0
        If sc.FM_ProfilePos.Length < 2 OrElse sc.BH_ProfileX.Length < 2 Then Return 0.0
        If windingHeight <= 0 Then Return 0.0

        ' Only BH sample positions inside the winding window ±WH/2 are scored, and FEMM is sampled
        ' at those same positions by interpolation.
        Dim halfWH = windingHeight / 2.0
        Dim xMin = -halfWH
        Dim xMax = halfWH

        Dim famDiffSumSq As Double = 0.0
        Dim famFemmSumSq As Double = 0.0

        For k As Integer = 0 To sc.BH_ProfileX.Length - 1
            Dim x = sc.BH_ProfileX(k)
            If x < xMin OrElse x > xMax Then Continue For

            Dim yBH = sc.BH_ProfileY(k)
            Dim yFemm = InterpolateProfile(sc.FM_ProfilePos, sc.FM_ProfileB, x)
            If Double.IsNaN(yFemm) Then Continue For

            Dim absF = Math.Abs(yFemm)
            ' Points where FEMM is almost zero are skipped because they carry almost no weight in
            ' the score.
            If absF < 0.001 Then Continue For

            ' Each absolute error is weighted by |FEMM|, so errors near the peak dominate.
            famDiffSumSq += Math.Abs(yBH - yFemm) * absF
            famFemmSumSq += yFemm * yFemm
        Next

        If famFemmSumSq < 0.0001 Then Return 0.0
        ' The score is Σ|BH-FEMM|·|FEMM| / ΣFEMM² × 100; one point with BH = 0.9 and FEMM = 1.0
        ' gives 0.1·1.0 / 1.0 × 100 = 10.
        Return (famDiffSumSq / famFemmSumSq) * 100.0
    End Function

    ' =====================================================================
    '  Interpolate FEMM B-field profile at a given BH-evaluated position
    ' =====================================================================
    Private Shared Function InterpolateProfile(posArr As Double(), bArr As Double(), targetPos As Double) As Double
        ' posArr must be sorted ascending for the search below, and bArr must be at least as long
        ' as posArr.
        If posArr Is Nothing OrElse bArr Is Nothing OrElse posArr.Length < 2 Then Return Double.NaN

        ' Positions outside the sampled range are clamped to the end values rather than
        ' extrapolated.
        If targetPos <= posArr(0) Then Return bArr(0)
        If targetPos >= posArr(posArr.Length - 1) Then Return bArr(posArr.Length - 1)

        ' The binary search keeps posArr(lo) <= targetPos < posArr(hi) until the two indices are
        ' adjacent.
        Dim lo As Integer = 0, hi As Integer = posArr.Length - 1
        Do While hi - lo > 1
            Dim mid = (lo + hi) \ 2
            If posArr(mid) <= targetPos Then
                lo = mid
            Else
                hi = mid
            End If
        Loop

        ' A near-zero span, from duplicate positions, returns the lower sample to avoid dividing
        ' by zero.
        Dim span = posArr(hi) - posArr(lo)
        If span < 0.0001 Then Return bArr(lo)
        ' For positions {0, 1, 2}, B {0, 10, 20} and target 1.5, lo = 1, hi = 2, t = 0.5 and the
        ' result is 15.
        Dim t = (targetPos - posArr(lo)) / span
        Return bArr(lo) + t * (bArr(hi) - bArr(lo))
    End Function

    ' =====================================================================
    '  Least-squares multiplier of BH vs FEMM below the front plate,
    '  returned with the weighted RMS residual in percent
    ' =====================================================================
    Private Shared Function ComputeNegMultiplier(sc As SweepCase, fpth As Double, bpth As Double) As (K As Double, R As Double)
        If sc.BH_ProfileX Is Nothing OrElse sc.BH_ProfileY Is Nothing Then Return (0.0, 0.0)
        If sc.FM_ProfilePos Is Nothing OrElse sc.FM_ProfileB Is Nothing Then Return (0.0, 0.0)
        If sc.BH_ProfileX.Length < 2 OrElse sc.FM_ProfilePos.Length < 2 Then Return (0.0, 0.0)
        If fpth <= 0 Then Return (0.0, 0.0)

        ' The fit window runs from fpth below the gap centre down to zBottom.
        Dim zTop As Double = -fpth
        Dim zBottom As Double = bpth + 1.0 - sc.GapCenterZ
        ' When GapCenterZ is not positive the lower bound becomes three plate thicknesses below
        ' centre, so fpth = 6 gives the window -18..-6.
        If sc.GapCenterZ <= 0 Then
            zBottom = -3.0 * fpth
        End If
        ' An empty or inverted window returns (0, 0), which is also the result for missing data.
        If zTop <= zBottom Then Return (0.0, 0.0)

        Dim sumBF As Double = 0.0
        Dim sumBB As Double = 0.0
        Dim sumFF As Double = 0.0
        Dim nPts As Integer = 0

        For k As Integer = 0 To sc.BH_ProfileX.Length - 1
            Dim x = sc.BH_ProfileX(k)
            If x > zTop OrElse x < zBottom Then Continue For
            Dim yBH = sc.BH_ProfileY(k)
            If yBH <= 0.0001 Then Continue For
            Dim yFemm = InterpolateProfile(sc.FM_ProfilePos, sc.FM_ProfileB, x)
            If Double.IsNaN(yFemm) OrElse yFemm <= 0.0001 Then Continue For
            ' Weighting by FEMM² makes the points with strong field dominate the fit.
            Dim w = yFemm * yFemm
            sumBF += yBH * yFemm * w
            sumBB += yBH * yBH * w
            sumFF += yFemm * yFemm * w
            nPts += 1
        Next

        ' Fewer than three usable points, or BH values that are all tiny, give (0, 0) instead of
        ' an unstable ratio.
        If nPts < 3 OrElse sumBB < 1.0E-12 Then Return (0.0, 0.0)

        ' Minimising Σw(m·BH - FEMM)² gives m = ΣwBH·FEMM / ΣwBH²; if FEMM is 1.1 × BH everywhere,
        ' m = 1.1 and the residual is 0.
        Dim mult As Double = sumBF / sumBB
        Dim sumRes As Double = 0.0
        ' The second pass uses exactly the same filters, so the residual covers the same points
        ' the multiplier was fitted on.
        For k As Integer = 0 To sc.BH_ProfileX.Length - 1
            Dim x = sc.BH_ProfileX(k)
            If x > zTop OrElse x < zBottom Then Continue For
            Dim yBH = sc.BH_ProfileY(k)
            If yBH <= 0.0001 Then Continue For
            Dim yFemm = InterpolateProfile(sc.FM_ProfilePos, sc.FM_ProfileB, x)
            If Double.IsNaN(yFemm) OrElse yFemm <= 0.0001 Then Continue For
            Dim w = yFemm * yFemm
            Dim r = mult * yBH - yFemm
            sumRes += r * r * w
        Next

        ' The error is the square root of the weighted residual over ΣwFEMM² (that is ΣFEMM⁴), as
        ' a percentage.
        Dim errPct As Double = If(sumFF > 1.0E-12, Math.Sqrt(sumRes / sumFF) * 100.0, 0.0)
        Return (mult, errPct)
    End Function

End Class
