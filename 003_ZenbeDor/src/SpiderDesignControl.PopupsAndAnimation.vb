Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Physics

Partial Public Class SpiderDesignControl
    Inherits System.Windows.Controls.UserControl

    ' ── Contrôles ─────────────────────────────────────────────────────────────

    ' ── Animation de dimension X ─────────────────────────────────────────────

    ' ── Champs partagés ──────────────────────────────────────────────────────

    ' ─── CONSTANTES LOCALES ───────────────────────────────────────────────────

    ' ─── FEA — ÉTAT ────────────────────────────────────────────────────────────

    ' ── Dessin Fx (force radiale) ─────────────────────────────────────────────
    Private Sub DrawFxPopup(cv As Canvas)
        ' The canvas is cleared before anything is added, so each call is a full redraw rather
        ' than an overlay on the previous frame.
        If cv Is Nothing OrElse Not _result.Valid Then Return
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        Dim W = cv.ActualWidth, H = cv.ActualHeight
        ' The brand stamp is already in place, so a canvas under 40 px in either direction shows
        ' only the stamp.
        If W < 40 Or H < 40 Then Return

        Dim r As Physics.SpiderResult = _result
        ' Both values are used as positive magnitudes, and the negative-side boundary is always
        ' placed at -xC50neg.
        Dim xC50pos = Me.XC50Pos(r), xC50neg = Me.XC50Neg(r)

        ' These are the pixel margins around the plot area; the 52 px on the left leaves room for
        ' the force labels.
        Dim PL = 52.0, PT = 16.0, PR = 14.0, PB = 30.0
        Dim cxw = W - PL - PR, cxh = H - PT - PB
        ' The horizontal span runs 15% past each boundary, with at least 0.1 mm per side; for
        ' example, xC50pos = 4 gives X_hi_x = 4.6.
        Dim X_hi_x = Math.Max(0.1, xC50pos * 1.15)
        Dim X_lo_x = -Math.Max(0.1, xC50neg * 1.15)
        ' The force range is symmetric: it takes the larger |F| at the two axis ends plus 10%,
        ' with a floor of 0.001 so the sY denominator can never be zero.
        Dim F_hi_x = Math.Max(0.001, Math.Max(Math.Abs(Physics.SpiderGeometry.F_at(X_hi_x, r, _params)), Math.Abs(Physics.SpiderGeometry.F_at(X_lo_x, r, _params))) * 1.1)
        Dim F_lo_x = -F_hi_x

        ' sX maps X_lo_x..X_hi_x linearly onto PL..PL+cxw, while sY is inverted so F_hi_x lands on
        ' PT and larger forces sit higher.
        Dim sX = Function(xv As Double) PL + CSng((xv - X_lo_x) / (X_hi_x - X_lo_x) * cxw)
        Dim sY = Function(fVal As Double) PT + CSng((F_hi_x - fVal) / (F_hi_x - F_lo_x) * cxh)

        ' Three bands are drawn: left of -xC50neg, between the boundaries, and right of xC50pos;
        ' Math.Max(0, …) stops a band from getting a negative width.
        Dim xDZ = sX(X_lo_x), xC50neg_px = sX(-xC50neg), xC50pos_px = sX(xC50pos), xDZmax = sX(X_hi_x)
        ZoneBand(cv, xDZ, PT, Math.Max(0, xC50neg_px - xDZ), cxh, Color.FromArgb(18, 200, 40, 40))
        ZoneBand(cv, xC50neg_px, PT, Math.Max(0, xC50pos_px - xC50neg_px), cxh, Color.FromArgb(22, 20, 180, 20))
        ZoneBand(cv, xC50pos_px, PT, Math.Max(0, xDZmax - xC50pos_px), cxh, Color.FromArgb(18, 200, 40, 40))

        ' Because the force range is symmetric, the zero-force axis always sits at the vertical
        ' middle of the plot.
        cv.Children.Add(MkLine(PL, sY(0), W - PR, sY(0), Brushes.DarkGray, 1, Nothing))
        cv.Children.Add(MkLine(sX(0), PT, sX(0), H - PB, Brushes.DarkGray, 1, Nothing))
        Lbl(cv, "Displacement (mm)", W / 2 - PL, H - PB + 8, 10, Brushes.DarkGray, False)
        Lbl(cv, "Force (N)", 2, PT + cxh / 2 - 20, 10, Brushes.DimGray, False)

        ' The tick step is about a tenth of the span, rounded to 0.1 mm (a span of 9.2 gives 0.9),
        ' and the first tick is the first multiple at or above X_lo_x.
        Dim xStep = Math.Round((X_hi_x - X_lo_x) / 10, 1)
        If xStep < 0.1 Then xStep = 0.1
        Dim x = Math.Ceiling(X_lo_x / xStep) * xStep
        ' The 0.001 slack keeps accumulated floating-point error from dropping the last tick.
        Do While x <= X_hi_x + 0.001
            Dim px = sX(x)
            cv.Children.Add(MkLine(px, sY(0) - 3, px, sY(0) + 3, Brushes.Gray, 1, Nothing))
            Lbl(cv, $"{x:F1}", px - 10, sY(0) + 5, 9, Brushes.Gray, False)
            x += xStep
        Loop

        ' Force ticks climb from -F_hi_x in quarter steps of F_hi_x rounded to two decimals; for
        ' example, F_hi_x = 3.0 gives a step of 0.75 and nine labels.
        Dim fStep = Math.Round(F_hi_x / 4, 2)
        ' If F_hi_x is small enough that the rounded step falls under 0.001, the step is forced to
        ' 0.01 so the loop still advances.
        If fStep < 0.001 Then fStep = 0.01
        Dim fv = -F_hi_x
        Do While fv <= F_hi_x + 0.001
            Dim py = sY(fv)
            cv.Children.Add(MkLine(PL - 3, py, PL + 3, py, Brushes.Gray, 1, Nothing))
            Lbl(cv, $"{fv:F2}", 2, py - 7, 9, Brushes.Gray, False)
            fv += fStep
        Loop

        ' The result's two point lists hold (x, F) pairs; only horizontal clipping is applied to
        ' them, and both are drawn as faint dashed lines.
        Dim loop3d = Physics.SpiderGeometry.Build_Hysteresis(xC50pos, 300, r, _params)
        Dim ptsPos = New System.Windows.Media.PointCollection()
        Dim ptsNeg = New System.Windows.Media.PointCollection()

        For Each hp In loop3d.Item1
            Dim px = sX(hp.Item1)
            If px >= PL AndAlso px <= W - PR Then ptsPos.Add(New System.Windows.Point(px, sY(hp.Item2)))
        Next
        For Each hp In loop3d.Item2
            Dim px = sX(hp.Item1)
            If px >= PL AndAlso px <= W - PR Then ptsNeg.Add(New System.Windows.Point(px, sY(hp.Item2)))
        Next
        cv.Children.Add(MkPolyline(ptsPos, Color.FromArgb(100, 200, 140, 0), 1.5, New System.Windows.Media.DoubleCollection({3, 2})))
        cv.Children.Add(MkPolyline(ptsNeg, Color.FromArgb(100, 200, 140, 0), 1.5, New System.Windows.Media.DoubleCollection({3, 2})))

        ' ── Pente tangente Kms0 ──────────────────────────────────────────────
        cv.Children.Add(MkPolyline(New System.Windows.Media.PointCollection From {
    New System.Windows.Point(sX(-xC50neg), sY(-r.Kms * xC50neg)),
    New System.Windows.Point(sX(xC50pos), sY(r.Kms * xC50pos))
}, Color.FromArgb(80, 140, 140, 220), 1.5, New System.Windows.Media.DoubleCollection({5, 3})))

        ' ── Verticales xC50± ─────────────────────────────────────────────────
        For Each xv In {xC50pos, -xC50neg}
            ' The boundary verticals are skipped when they fall on or beyond the plot edges.
            Dim px = sX(xv)
            If px > PL AndAlso px < W - PR Then
                cv.Children.Add(MkLine(px, PT, px, H - PB, New System.Windows.Media.SolidColorBrush(Color.FromArgb(120, 0, 160, 0)), 1.5, New System.Windows.Media.DoubleCollection({6, 3})))
            End If
        Next

        ' ── Courbe F(X) ──────────────────────────────────────────────────────
        Dim ptsCurveRive = New System.Windows.Media.PointCollection()
        ' 600 samples across the whole axis are split by the boundaries into three series;
        ' ptsCurveNeg takes the middle section, drawn green, and the two outer ones are drawn red.
        Dim ptsCurvePos = New System.Windows.Media.PointCollection()
        Dim ptsCurveNeg = New System.Windows.Media.PointCollection()
        Const cN = 599
        For i As Integer = 0 To cN
            Dim xs = X_lo_x + (X_hi_x - X_lo_x) * i / cN
            Dim fs = Physics.SpiderGeometry.F_at(xs, r, _params)
            ' py is clamped into the plot so that forces outside the range flatten along the edge
            ' instead of spilling past it.
            Dim px = sX(xs), py = Math.Max(PT, Math.Min(PT + cxh, sY(fs)))
            Dim cpt = New System.Windows.Point(px, py)
            If xs < -xC50neg Then
                ptsCurveRive.Add(cpt)
            ElseIf xs <= xC50pos Then
                ptsCurveNeg.Add(cpt)
            Else
                ptsCurvePos.Add(cpt)
            End If
        Next
        ' A series is drawn only with at least two points, because a one-point polyline has
        ' nothing to show.
        If ptsCurveRive.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurveRive, Color.FromRgb(200, 40, 40), 2.5))
        If ptsCurvePos.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurvePos, Color.FromRgb(200, 40, 40), 2.5))
        If ptsCurveNeg.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurveNeg, Color.FromRgb(20, 160, 60), 2.5))

        ' The label repeats r.Kms, the same slope used for the dashed tangent line drawn from
        ' -xC50neg to xC50pos.
        Lbl(cv, $"Kms0 = {r.Kms:F4} N/mm", PL + 4, PT + 2, 10, New SolidColorBrush(Color.FromArgb(200, 60, 40, 80)), False)
    End Sub

    ' ── Dessin Kms (raideur sécante) ──────────────────────────────────────────
    Private Sub DrawKmsPopup(cv As Canvas)
        ' The guards and setup match DrawFxPopup; only the vertical quantity and its range differ.
        If cv Is Nothing OrElse Not _result.Valid Then Return
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        Dim W = cv.ActualWidth, H = cv.ActualHeight
        If W < 40 Or H < 40 Then Return

        Dim r As Physics.SpiderResult = _result
        Dim xC50pos = Me.XC50Pos(r), xC50neg = Me.XC50Neg(r)

        ' The wider 56 px left margin fits the three-decimal stiffness labels.
        Dim PL = 56.0, PT = 16.0, PR = 14.0, PB = 30.0
        Dim chW = W - PL - PR, chH = H - PT - PB
        Dim X_hi_k = Math.Max(0.1, xC50pos * 1.15)
        Dim X_lo_k = -Math.Max(0.1, xC50neg * 1.15)

        ' The upper range is sampled at 95% of each axis end, so values right at the ends can
        ' exceed K_hi and are then clamped to the top edge.
        Dim kmsRange = Math.Max(
            Physics.SpiderGeometry.Kms_at(X_hi_k * 0.95, r, _params),
            Physics.SpiderGeometry.Kms_at(X_lo_k * 0.95, r, _params))
        ' The range always includes r.Kms plus 10%, and its floor is fixed at 85% of r.Kms; with
        ' Kms = 2, values below 1.7 are pinned to the bottom edge.
        Dim K_hi = Math.Max(kmsRange, r.Kms) * 1.1
        Dim K_lo = r.Kms * 0.85

        ' Both-sign toggle: only active when FEA is enabled
        Dim showBothSigns = If(Not _feaEnabled, True, CBool(chkFEAShowBoth IsNot Nothing AndAlso chkFEAShowBoth.IsChecked))

        ' Extend K_hi to cover the FEA curve peak so it doesn't get clipped
        If _feaEnabled AndAlso _feaKmsCurve IsNot Nothing AndAlso _feaKmsCurve.Valid Then
            ' This scans the whole FEA curve, including points outside the horizontal range, so
            ' the scale can grow for peaks that are never drawn.
            Dim feaKmsMax = 0.0
            For fi As Integer = 0 To _feaKmsCurve.Count - 1
                If _feaKmsCurve.Kms(fi) > feaKmsMax Then feaKmsMax = _feaKmsCurve.Kms(fi)
            Next
            K_hi = Math.Max(K_hi, feaKmsMax * 1.05)
        End If

        ' Unlike the force plot, the vertical mapping is not centred on zero; K_lo sits at the
        ' bottom and K_hi at the top.
        Dim sX = Function(xv As Double) PL + CSng((xv - X_lo_k) / (X_hi_k - X_lo_k) * chW)
        Dim sY = Function(kVal As Double) PT + CSng((K_hi - kVal) / (K_hi - K_lo) * chH)

        Dim xDZ = sX(X_lo_k), xC50neg_px = sX(-xC50neg), xC50pos_px = sX(xC50pos), xDZmax = sX(X_hi_k)
        ZoneBand(cv, xDZ, PT, Math.Max(0, xC50neg_px - xDZ), chH, Color.FromArgb(18, 200, 40, 40))
        ZoneBand(cv, xC50neg_px, PT, Math.Max(0, xC50pos_px - xC50neg_px), chH, Color.FromArgb(22, 20, 180, 20))
        ZoneBand(cv, xC50pos_px, PT, Math.Max(0, xDZmax - xC50pos_px), chH, Color.FromArgb(18, 200, 40, 40))

        ' ── Kms0 ─────────────────────────────────────────────────────────────
        cv.Children.Add(MkLine(PL, sY(r.Kms), W - PR, sY(r.Kms), New SolidColorBrush(Color.FromArgb(60, 0, 0, 0)), 1, New System.Windows.Media.DoubleCollection({6, 3})))
        ' Centre line (vertical) — rendered on top of Kms0 horizontal line
        cv.Children.Add(MkLine(sX(0), PT, sX(0), H - PB, Brushes.DarkGray, 1, Nothing))

        ' The axis titles sit in the bottom and left margins, outside the plot area.
        Lbl(cv, "Displacement (mm)", W / 2 - 52, H - PB + 8, 10, Brushes.DarkGray, False)
        Lbl(cv, "Kms (N/mm)", 2, PT + chH / 2 - 20, 10, Brushes.DimGray, False)

        ' The horizontal ticks sit on the bottom edge rather than on a zero line, since the
        ' vertical range starts at K_lo.
        Dim xStep = Math.Round((X_hi_k - X_lo_k) / 10, 1)
        If xStep < 0.1 Then xStep = 0.1
        Dim x = Math.Ceiling(X_lo_k / xStep) * xStep
        Do While x <= X_hi_k + 0.001
            Dim px = sX(x)
            cv.Children.Add(MkLine(px, H - PB - 3, px, H - PB + 3, Brushes.Gray, 1, Nothing))
            Lbl(cv, $"{x:F1}", px - 10, H - PB + 5, 9, Brushes.Gray, False)
            x += xStep
        Loop

        ' Stiffness ticks climb from K_lo in quarter steps of the range rounded to three decimals;
        ' for example, K_lo = 1.7 and K_hi = 2.5 give a step of 0.2.
        Dim kStep = Math.Round((K_hi - K_lo) / 4, 3)
        If kStep < 0.0001 Then kStep = 0.001
        Dim kv = K_lo
        Do While kv <= K_hi + 0.0001
            Dim py = sY(kv)
            cv.Children.Add(MkLine(PL - 3, py, PL + 3, py, Brushes.Gray, 1, Nothing))
            Lbl(cv, $"{kv:F3}", 2, py - 7, 9, Brushes.Gray, False)
            kv += kStep
        Loop

        For Each xv In {xC50pos, -xC50neg}
            Dim px = sX(xv)
            If px > PL AndAlso px < W - PR Then
                cv.Children.Add(MkLine(px, PT, px, H - PB, New System.Windows.Media.SolidColorBrush(Color.FromArgb(120, 0, 160, 0)), 1.5, New System.Windows.Media.DoubleCollection({6, 3})))
            End If
        Next

        ' ── FEA curve (purple) ────────────────────────────────────────────────
        If _feaEnabled AndAlso _feaKmsCurve IsNot Nothing AndAlso _feaKmsCurve.Valid Then
            ' FEA points are filtered horizontally only, and the "— FEA" label appears whenever
            ' the curve is valid, even if fewer than two points survive.
            Dim ptsFea = New System.Windows.Media.PointCollection()
            For fi As Integer = 0 To _feaKmsCurve.Count - 1
                Dim fpx = sX(_feaKmsCurve.X(fi))
                Dim fpy = sY(_feaKmsCurve.Kms(fi))
                If fpx >= PL AndAlso fpx <= W - PR Then
                    ptsFea.Add(New System.Windows.Point(fpx, fpy))
                End If
            Next
            If ptsFea.Count > 1 Then cv.Children.Add(MkPolyline(ptsFea, Color.FromRgb(180, 60, 200), 2, Nothing))
            Lbl(cv, "— FEA", W - PR - 52, PT + 2, 9, New SolidColorBrush(Color.FromRgb(160, 40, 180)), False)
        End If

        ' ── Kms model curve ──────────────────────────────────────────────────
        If showBothSigns Then
            ' The model curve and the break dots appear only when showBothSigns is True, which is
            ' always the case while FEA is off; with FEA on and the box unchecked, only the FEA
            ' curve is left.
            Dim ptsCurveRive = New System.Windows.Media.PointCollection()
            Dim ptsCurvePos = New System.Windows.Media.PointCollection()
            Dim ptsCurveNeg = New System.Windows.Media.PointCollection()
            Const cN = 599
            For i As Integer = 0 To cN
                Dim xs = X_lo_k + (X_hi_k - X_lo_k) * i / cN
                Dim ks = Physics.SpiderGeometry.Kms_at(xs, r, _params)
                Dim px = sX(xs), py = Math.Max(PT, Math.Min(PT + chH, sY(ks)))
                Dim cpt = New System.Windows.Point(px, py)
                If xs < -xC50neg Then
                    ptsCurveRive.Add(cpt)
                ElseIf xs <= xC50pos Then
                    ptsCurveNeg.Add(cpt)
                Else
                    ptsCurvePos.Add(cpt)
                End If
            Next
            If ptsCurveRive.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurveRive, Color.FromRgb(200, 40, 40), 2.5))
            If ptsCurvePos.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurvePos, Color.FromRgb(200, 40, 40), 2.5))
            If ptsCurveNeg.Count > 1 Then cv.Children.Add(MkSmoothPolyline(ptsCurveNeg, Color.FromRgb(20, 160, 60), 2.5))

            ' ── Break peak dots ─────────────────────────────────────────────────
            For Each xv In {r.X_break_pos, -r.X_break_neg}
                ' The stiffness for each dot is chosen by sign, so -X_break_neg takes
                ' Kms_at_break_neg; an xv of exactly 0 also takes the negative-side value.
                Dim kv2 As Double = If(xv > 0, r.Kms_at_break_pos, r.Kms_at_break_neg)
                Dim dot = New System.Windows.Shapes.Ellipse With {.Width = 8, .Height = 8}
                dot.Fill = New SolidColorBrush(Color.FromArgb(230, 200, 80, 0))
                dot.Stroke = Brushes.White
                dot.StrokeThickness = 1.5
                Canvas.SetLeft(dot, sX(xv) - 4)
                Canvas.SetTop(dot, sY(kv2) - 4)
                cv.Children.Add(dot)
            Next
        End If

        ' The Kms0 label is drawn last, so it stays above the curves in the top-left corner.
        Lbl(cv, $"Kms0 = {r.Kms:F4} N/mm", PL + 4, PT + 2, 10, New SolidColorBrush(Color.FromArgb(200, 60, 40, 80)), False)
    End Sub

    ' ─── Bouton Play ──────────────────────────────────────────────────────────
    Private Sub OnAnimTick(s As Object, e As EventArgs)
        ' The sweep runs between the slider's own limits, so it follows whatever range the slider
        ' was given.
        Dim xMax = slDisplacement.Maximum
        Dim xMin = slDisplacement.Minimum
        Dim xAmp = Math.Max(xMax, -xMin)
        ' The step per tick is 0.06 × speed × amplitude / 6, so a ±6 mm range at speed 1 moves
        ' 0.06 mm per tick; scaling by amplitude keeps the sweep time the same for any range.
        _animX += _animDir * 0.06 * slSpeed.Value * (xAmp / 6.0)
        ' At each end the position is clamped to the limit and the direction is flipped, so the
        ' sweep bounces back and forth.
        If _animX >= xMax Then
            _animX = xMax
            _animDir = -1
        ElseIf _animX <= xMin Then
            _animX = xMin
            _animDir = 1
        End If
        ' Setting Value raises slDisplacement_ValueChanged, which does all the redrawing, so the
        ' tick itself draws nothing.
        slDisplacement.Value = _animX
    End Sub

    Private Sub btnPlay_Click(s As Object, e As RoutedEventArgs)
        ' Play resumes from the current _animX rather than from zero.
        _animTimer.Start()
    End Sub
    Private Sub btnPause_Click(s As Object, e As RoutedEventArgs)
        _animTimer.Stop()
    End Sub
    Private Sub btnRewind_Click(s As Object, e As RoutedEventArgs)
        ' Rewind stops the timer before zeroing, so a pending tick cannot move the slider away
        ' from zero again.
        _animTimer.Stop()
        _animX = 0
        slDisplacement.Value = 0
    End Sub

    '  Animation EVENTS
    Private Sub slDisplacement_ValueChanged(s As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        ' The readouts are updated even without a valid result, in which case the force shows as
        ' 0.
        Dim xNow = slDisplacement.Value
        Dim fNow As Double = If(_result.Valid, Physics.SpiderGeometry.F_at(xNow, _result, _params), 0)
        tbDisplValue.Text = $" {xNow:+0.00;-0.00} mm"
        tbFvalue.Text = $"F = {fNow:F4} N"
        If Not _result.Valid Then Return
        ' The cross-sections and the 3D view are redrawn on every move, whether it comes from the
        ' user or from the animation.
        DrawStaticCrossSection()
        DrawDynamicCrossSection(xNow)
        Refresh3DWindow(xNow)
        If _feaEnabled Then
            ' Stopping before starting restarts the interval, which is what makes the timer act as
            ' a debounce.
            _feaDebounceTimer.Stop()
            _feaDebounceTimer.Start()
        End If
    End Sub

    Private Sub slDisplacement_MouseDoubleClick(s As Object, e As System.Windows.Input.MouseButtonEventArgs)
        slDisplacement.Value = 0
    End Sub

    ' ── FEA debounce ──────────────────────────────────────────────────────────────
    Private Sub OnFEADebounce(s As Object, e As EventArgs)
        ' The timer stops itself, so it fires once per pause.
        _feaDebounceTimer.Stop()
        If Not _feaEnabled OrElse Not _result.Valid OrElse _feaBusy Then Return
        Dim xFEA = slDisplacement.Value
        ' Use geometry cache if available and a frame exists within tolerance
        If _feaAnimCache IsNot Nothing AndAlso _feaAnimCache.Valid Then
            Dim frame = _feaAnimCache.NearestFrame(xFEA)
            If frame IsNot Nothing AndAlso Math.Abs(frame.Displacement - xFEA) < 0.15 Then
                _feaResult = frame
                UpdateFEAStatus()
                DrawDynamicCrossSection(xFEA)
                Return
            End If
        End If
        ' No cached frame near here: solve this displacement alone; FeaCompletion applies it.
        _feaBusy = True
        FEARunner.SolveFrame(New DesignContext(Me, _params, _result, xFEA))
    End Sub

    ' ── Connector-angle slider mode ──────────────────────────────────────────
    Private Function IsAngleSliderMode() As Boolean
        ' This is True whenever any profile is selected, so the percentage mode applies only when
        ' nothing is selected.
        Return cbProfile IsNot Nothing AndAlso cbProfile.SelectedIndex >= 0
    End Function

    ''' <summary>
    ''' Indices 0 and 3 cap the angle at 45°, 1 and 2 at 71°, and all others at 90°.
    ''' </summary>
    Private Function MaxAngleForProfile() As Double
        If cbProfile Is Nothing Then Return 90
        Select Case cbProfile.SelectedIndex
            Case 0, 3 : Return 45.0
            Case 1, 2 : Return 71.0
            Case Else : Return 90.0
        End Select
    End Function

    Private Sub ConfigureHeightSlider()
        ' Toggle slider/angle mode
        If slSafetyPct Is Nothing OrElse tbSafetyPct Is Nothing Then Exit Sub
        ' The previous flag is saved and restored rather than cleared, so calling this from inside
        ' a suppressed block does not end the suppression early.
        Dim wasSuppressed = _suppress : _suppress = True
        If IsAngleSliderMode() Then
            If lblPctLabel IsNot Nothing Then lblPctLabel.Text = "Conn angle"
            If lblPctUnit IsNot Nothing Then lblPctUnit.Text = "°"
            If chkHoldPct IsNot Nothing Then chkHoldPct.Visibility = System.Windows.Visibility.Collapsed
            Dim maxA = MaxAngleForProfile()
            slSafetyPct.Minimum = 10 : slSafetyPct.Maximum = maxA
            ' The angle is clamped to 10..maxA, so 60 under profile 0 becomes 45; both text boxes
            ' are then rewritten, one with whole degrees and one with a single decimal.
            Dim clamp = Math.Max(10, Math.Min(maxA, ParseDouble(tbConnectorAngle, 45)))
            slSafetyPct.Value = clamp : tbSafetyPct.Text = $"{clamp:F0}"
            If tbConnectorAngle IsNot Nothing Then tbConnectorAngle.Text = $"{clamp:F1}"
        Else
            If lblPctLabel IsNot Nothing Then lblPctLabel.Text = "% of max"
            If lblPctUnit IsNot Nothing Then lblPctUnit.Text = "%"
            If chkHoldPct IsNot Nothing Then chkHoldPct.Visibility = System.Windows.Visibility.Visible
            slSafetyPct.Minimum = 1 : slSafetyPct.Maximum = 100
            ' The box value is clamped to 1..100, with 75 passed as the fallback.
            Dim pct = Math.Max(1, Math.Min(100, ParseDouble(tbSafetyPct, 75)))
            slSafetyPct.Value = pct
        End If
        _suppress = wasSuppressed
    End Sub

    ' pct de sécurité remis à la valeur par défaut du profil
    Private Sub ResetSafetyPct()
        ' A reset happens only in percentage mode and only when "hold" is not ticked.
        If tbSafetyPct Is Nothing OrElse slSafetyPct Is Nothing OrElse IsAngleSliderMode() Then
            Exit Sub
        End If

        If chkHoldPct?.IsChecked = True Then Exit Sub ' keep user's custom value

        ' Profiles 1 to 3 default to 84%, and every other index defaults to 75%.
        Dim pctDefault As Integer
        If cbProfile IsNot Nothing AndAlso
           (cbProfile.SelectedIndex = 1 OrElse cbProfile.SelectedIndex = 2 OrElse cbProfile.SelectedIndex = 3) Then
            pctDefault = 84
        Else
            pctDefault = 75
        End If

        ' Suppression keeps the writes below from re-entering Input_Changed; the flag is then set
        ' to False rather than restored.
        _suppress = True
        tbSafetyPct.Text = $"{pctDefault}"
        slSafetyPct.Value = pctDefault
        _suppress = False
    End Sub

    Private Sub Input_Changed(s As Object, e As EventArgs)
        If _suppress Then Exit Sub
        ' Edits to these dimension and material boxes reset the percentage first, so the following
        ' recalculation uses the profile default.
        If New Control() {tbID, tbOD, tbLipWidth, tbN, tbT, tbE}.Contains(CType(s, Control)) Then
            ResetSafetyPct()
        End If
        ' n goes through the constraint check unless the lip/neck position is the first one
        If s Is tbN AndAlso cbLipNeckPos IsNot Nothing AndAlso cbLipNeckPos.SelectedIndex <> 0 Then
            ' EnforceConstraints receives the name "n" and runs in place of CalculateAll for this
            ' case.
            EnforceConstraints("n")
        Else
            CalculateAll()
        End If
        ' Sync connector angle slider when user edits the angle box in angle mode
        If IsAngleSliderMode() AndAlso s Is tbConnectorAngle AndAlso
           slSafetyPct IsNot Nothing Then
            ' This runs after the recalculation and clamps the angle the same way as
            ' ConfigureHeightSlider, under suppression so the slider write causes no second pass.
            Dim ang = Math.Max(10.0, Math.Min(MaxAngleForProfile(), ParseDouble(tbConnectorAngle, 45)))
            _suppress = True
            slSafetyPct.Value = ang
            tbSafetyPct.Text = $"{ang:F0}"
            _suppress = False
        End If
    End Sub

    Private Sub Profile_Changed(s As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Only indices 2 and 3 show the straight-length row, while the connector-angle row is
        ' always made visible.
        Dim isCatOrImp = cbProfile.SelectedIndex = 2 OrElse cbProfile.SelectedIndex = 3
        If rowStraightLength IsNot Nothing Then rowStraightLength.Visibility = If(isCatOrImp, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        If rowConnectorAngle IsNot Nothing Then rowConnectorAngle.Visibility = System.Windows.Visibility.Visible
        ConfigureHeightSlider()
        ' In a single-line If, every statement after Then is conditional, so both the reset and
        ' the recalculation are skipped while suppressed.
        If Not _suppress Then ResetSafetyPct() : CalculateAll()
    End Sub

End Class
