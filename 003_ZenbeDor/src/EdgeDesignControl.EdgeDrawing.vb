Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
  Inherits UserControl

  ''' <summary>
  ''' Draws one frame of the edge preview into cvs in millimetre-to-pixel scale, appending shapes
  ''' without removing any. x_disp is the deflection in mm, positive upward on screen. staticMode
  ''' selects the dimensioned rest view, which exits early; otherwise the deflected view is drawn
  ''' over a dashed rest outline.
  ''' </summary>
  Private Sub DrawEdge(cvs As Canvas, x_disp As Double, staticMode As Boolean)
    Dim cw = cvs.ActualWidth, ch = cvs.ActualHeight
    ' Canvases narrower or shorter than 40 px are skipped, which also covers the zero
    ' ActualWidth/ActualHeight of a control that has not been laid out yet.
    If cw < 40 OrElse ch < 40 Then Exit Sub

    Dim pm = BuildParams() : If pm Is Nothing Then Exit Sub
    ' Active roll width is half the diameter difference, e.g. OD 120 and ID 80 give 20 mm; a
    ' zero or negative width draws nothing.
    Dim awMM = (pm.OD - pm.ID) / 2.0
    If awMM <= 0 Then Exit Sub

    ' Horizontal extent in mm that must fit: inner lip, active roll and outer lip laid end to
    ' end.
    Dim totalMM = pm.InnerLip + awMM + pm.OuterLip
    Dim siH = MaxArchHeight(pm, awMM)

    ' ── Scale: leaves 70 px on left for the displacement gauge ────────────
    Const gaugeW As Double = 70
    Const marginR As Double = 80 ' room for dim at Right
    Const marginT As Double = 30
    Const marginB As Double = 36
    Dim availW = cw - gaugeW - marginR
    Dim availH = ch - marginT - marginB
    ' Vertical room in mm for the arch above and below the baseline plus 4 mm spare, e.g. siH 5
    ' gives 15 mm.
    Dim needH = siH * 2.2 + 4.0

    ' Both axes use one scale, the smaller one, so the profile keeps its aspect ratio. E.g. cw
    ' 600 gives availW 450; totalMM 30 gives scX 15; ch 300 gives availH 234; needH 15 gives scY
    ' 15.6; so sc = 15. Math.Max keeps the divisors at 1 mm and 4 mm or more.
    Dim scX = availW / Math.Max(totalMM, 1)
    Dim scY = availH / Math.Max(needH, 4)
    Dim sc = Math.Min(scX, scY)
    If sc <= 0 Then Exit Sub

    Dim totalPx = totalMM * sc
    ' Left end of the profile, centred in the space between the gauge strip and the right
    ' margin.
    Dim sx = gaugeW + (availW - totalPx) / 2
    ' Baseline y: the top margin plus the full arch height in px plus 8 px, so an upward arch at
    ' rest stays below the top margin.
    Dim cy = marginT + siH * sc + 8

    ' ── Brushes ───────────────────────────────────────────────────────────
    Dim brOrig = New SolidColorBrush(Color.FromRgb(&HC8, &HC8, &HC8))
    Dim brBody = New SolidColorBrush(Color.FromRgb(&H70, &H90, &HA8))
    Dim brDim = New SolidColorBrush(Color.FromRgb(&H99, &HAA, &HBB))
    Dim brBrkPos = New SolidColorBrush(Color.FromArgb(&H80, &HFF, &HAA, &H0))
    Dim brXmaxDash = New SolidColorBrush(Color.FromArgb(&H80, &HFF, &H44, &H44))

    Dim brDeform As Brush
    ' With a valid result the deformed profile is coloured by how far |x_disp| is toward the
    ' break limits; without one it is drawn in fixed green.
    If _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid Then
      brDeform = SeverityBrush(Math.Abs(x_disp), _edgeResult.X_break_pos, _edgeResult.X_break_neg)
    Else
      brDeform = New SolidColorBrush(Color.FromRgb(&H40, &HC8, &H60))
    End If

    ' ── X-positions ───────────────────────────────────────────────────────
    Dim xInnIn As Double = sx
    ' Left to right: xInnIn is the free end of the inner lip, xInnArc and xInnOut bound the
    ' active roll, and xOutIn is the end of the outer lip.
    Dim xInnArc As Double = sx + pm.InnerLip * sc
    Dim xInnOut As Double = xInnArc + awMM * sc
    Dim xOutIn As Double = xInnOut + pm.OuterLip * sc

    If staticMode Then
      ' ── Original roll body at x = 0 ────────────────────────────────────
      Dim brGray = New SolidColorBrush(Color.FromRgb(&H30, &H60, &HA0))
      ' The inner lip is drawn as a stub tilted by −30°. Because the sine is negative it runs
      ' down-left from xInnArc: with iw = 30 px, iLpX = xInnArc − 25.98 and iLpY = cy + 15.
      Dim stubAng As Double = -Math.PI / 6
      Dim iw As Double = pm.InnerLip * sc
      Dim iLpX As Double = xInnArc - iw * Math.Cos(stubAng)
      Dim iLpY As Double = cy - iw * Math.Sin(stubAng)
      cvs.Children.Add(MkLine(iLpX, iLpY, xInnArc, cy, brGray, 2))
      DrawRollBody(cvs, pm, xInnArc, cy, awMM * sc, sc, brGray, 2, False)
      cvs.Children.Add(MkLine(xInnOut, cy, xOutIn, cy, brGray, 2))
      cvs.Children.Add(MkLine(xInnArc, cy - 4, xInnArc, cy + 4, brDim, 1))
      cvs.Children.Add(MkLine(xInnOut, cy - 4, xInnOut, cy + 4, brDim, 1))
      ' Thick vertical bars mark the two clamped ends: the free end of the inner stub and the
      ' end of the outer lip.
      cvs.Children.Add(MkLine(iLpX - 3, iLpY - 20, iLpX - 3, iLpY + 16, brBody, 3.5))
      cvs.Children.Add(MkLine(xOutIn + 3, cy - 20, xOutIn + 3, cy + 16, brBody, 3.5))

      ' Splits H_pp into the parts above (hpp) and below (hdn) the baseline. Type 1 hangs fully
      ' below, and type 3 pleats split evenly, e.g. H_pp 4 gives 2 and 2. Every other type rises
      ' fully above.
      Dim hpp = If(_edgeResult IsNot Nothing, _edgeResult.H_pp, 0)
      Dim hdn = 0.0
      If pm.Type = 1 Then hdn = hpp : hpp = 0
      If pm.Type = 3 Then hdn = hpp / 2 : hpp /= 2

      ' The width dimension sits under the lowest drawn point, at least 28 px below the
      ' baseline.
      Dim dimY As Double = cy + Math.Max(28, hdn * sc + 18)
      Dim brDimText As Brush = brDim

      cvs.Children.Add(MkLine(xInnArc, dimY, xInnOut, dimY, brDimText, 0.8))
      cvs.Children.Add(MkLine(xInnArc, dimY - 4, xInnArc, dimY + 4, brDimText, 0.8))
      cvs.Children.Add(MkLine(xInnOut, dimY - 4, xInnOut, dimY + 4, brDimText, 0.8))
      AddLabel(cvs, $"ID = {pm.ID:F1}   OD = {pm.OD:F1}   ActiveW = {awMM:F2} mm",
               (xInnArc + xInnOut) / 2, dimY + 5, brDimText, 12, True)
      AddLabel(cvs, $"InnerLip = {pm.InnerLip:F1}   OuterLip = {pm.OuterLip:F1}",
               (xInnArc + xInnOut) / 2, dimY + 22, brDimText, 12, True)

      ' The vertical H_pp dimension is placed 32 px right of the outer lip. It spans from cy +
      ' hdn to cy − hpp, so it matches the split above.
      If _edgeResult IsNot Nothing AndAlso _edgeResult.H_pp > 0.01 Then
        Dim vDimX As Double = xOutIn + 32
        Dim vDimY_top As Double = cy - hpp * sc
        Dim vDimY_bot As Double = cy + hdn * sc
        cvs.Children.Add(MkLine(vDimX, vDimY_bot, vDimX, vDimY_top, brDimText, 0.8))
        cvs.Children.Add(MkLine(vDimX - 4, vDimY_bot, vDimX + 4, vDimY_bot, brDimText, 0.8))
        cvs.Children.Add(MkLine(vDimX - 4, vDimY_top, vDimX + 4, vDimY_top, brDimText, 0.8))
        AddLabel(cvs, $"H_pp {_edgeResult.H_pp:F2}", vDimX + 6, (vDimY_top + vDimY_bot) / 2 - 6, brDimText, 9, False)
      End If

      ' Center flat dimension for BestFlat (5) and MultiRoll (6)
      If pm.Type = 5 OrElse pm.Type = 6 Then
        If pm.CenterFlat > 0.05 Then
          ' Type 5 always has two arcs; type 6 uses N_rolls with a minimum of 2. accL is the
          ' width of one arc once the n−1 flats are removed, e.g. awMM 20, CF 2 and n 2 give 9
          ' mm.
          Dim nFlats As Integer = If(pm.Type = 5, 2, Math.Max(2, pm.N_rolls))
          Dim accL As Double = (awMM - (nFlats - 1) * pm.CenterFlat) / nFlats
          ' Only the first flat is dimensioned, starting one arc width past xInnArc. It is
          ' skipped when the flats use up the active width.
          If accL > 0.1 Then
            Dim flatSX As Double = xInnArc + accL * sc
            Dim flatEX As Double = flatSX + pm.CenterFlat * sc
            Dim flatDimY As Double = cy + 10
            cvs.Children.Add(MkLine(flatSX, flatDimY, flatEX, flatDimY, brDimText, 0.8))
            cvs.Children.Add(MkLine(flatSX, flatDimY - 4, flatSX, flatDimY + 4, brDimText, 0.8))
            cvs.Children.Add(MkLine(flatEX, flatDimY - 4, flatEX, flatDimY + 4, brDimText, 0.8))
            AddLabel(cvs, $"CF = {pm.CenterFlat:F1}", (flatSX + flatEX) / 2, flatDimY + 4, brDimText, 9, True)
          End If
        End If
      End If

      ' Junction points J1 and J2 are in mm relative to the roll start with y upward, so screen
      ' y subtracts them from cy.
      If pm.Type = 4 AndAlso _edgeResult IsNot Nothing AndAlso _edgeResult.TR.IsValid Then
        Dim tr = _edgeResult.TR
        Dim t1x As Double = xInnArc + tr.J1x * sc, t1y As Double = cy - tr.J1y * sc
        Dim t2x As Double = xInnArc + tr.J2x * sc, t2y As Double = cy - tr.J2y * sc
        Dim brT As Brush = New SolidColorBrush(Color.FromRgb(&HC0, &H40, &H20))
        Dim markers = {Tuple.Create(t1x, t1y, "T1"), Tuple.Create(t2x, t2y, "T2")}
        For Each t In markers
          Dim dot = New System.Windows.Shapes.Ellipse() With {.Width = 6, .Height = 6}
          dot.Fill = brT : dot.Stroke = Nothing
          Canvas.SetLeft(dot, t.Item1 - 3) : Canvas.SetTop(dot, t.Item2 - 3)
          cvs.Children.Add(dot)
        Next
        ' Leader lines rise 34 px above the higher junction, using the smaller screen y. The two
        ' coordinate labels are stacked above that point.
        Dim midY As Double = Math.Min(t1y, t2y) - 34
        cvs.Children.Add(MkLine(t1x, t1y, t1x, midY, brT, 0.8))
        cvs.Children.Add(MkLine(t2x, t2y, t2x, midY, brT, 0.8))
        Dim midX As Double = (t1x + t2x) / 2
        AddLabel(cvs, $"T1 ({tr.J1x:F1}, {tr.J1y:F1})", midX, midY - 26, brT, 9, True)
        AddLabel(cvs, $"T2 ({tr.J2x:F1}, {tr.J2y:F1})", midX, midY - 12, brT, 9, True)
        ' R1 is labelled at the midpoint from the origin to J1 and shifted 36 px left. R3 is
        ' labelled at the midpoint from J2 to ActiveW and shifted 36 px right. R2 is labelled
        ' above the middle arc at x R2Ctr, level with the top of the arch.
        Dim c1lx As Double = xInnArc + tr.J1x / 2 * sc
        Dim c1ly As Double = cy - tr.J1y / 2 * sc
        Dim c3lx As Double = xInnArc + (tr.J2x + _edgeResult.ActiveW) / 2 * sc
        Dim c3ly As Double = cy - tr.J2y / 2 * sc
        Dim c2ly As Double = cy - _edgeResult.H_pp * sc
        AddLabel(cvs, $"R1={tr.R1:F2}", c1lx - 36, c1ly - 4, brT, 9, True)
        AddLabel(cvs, $"R2={pm.R2Rad:F2}", xInnArc + pm.R2Ctr * sc, c2ly - 4, brT, 9, True)
        AddLabel(cvs, $"R3={tr.R3:F2}", c3lx + 36, c3ly - 4, brT, 9, True)
      End If

      Dim lbl = If(cbEdgeType.SelectedItem IsNot Nothing, CType(cbEdgeType.SelectedItem, ComboBoxItem).Content.ToString(), "")
      ' With no result, the ?. operator yields Nothing and the percentage prints as empty text.
      AddLabel(cvs, $"{lbl}  —  {_edgeResult?.EffSafetyPct:F0}% of max", 8, 6,
               New SolidColorBrush(Color.FromRgb(&H22, &H66, &HAA)), 10, False)
      ' Static mode ends here, so none of the deflection drawing below runs.
      Exit Sub
    End If

    ' ── DEFLECTION MODE ───────────────────────────────────────────────────
    Dim cyAx As Double = cy - x_disp * sc
    Dim stub As Double = -Math.PI / 6
    Dim iwDef As Double = pm.InnerLip * sc
    Dim iLpX2 As Double = xInnArc - iwDef * Math.Cos(stub)
    Dim iLpY2 As Double = cy - iwDef * Math.Sin(stub)
    ' The rest geometry is redrawn dashed in light grey as a reference, using the same stub
    ' angle and roll shape as static mode.
    cvs.Children.Add(MkDash(iLpX2, iLpY2, xInnArc, cy, brOrig, 1.2))
    DrawRollBody(cvs, pm, xInnArc, cy, awMM * sc, sc, brOrig, 1.2, True)
    cvs.Children.Add(MkDash(xInnOut, cy, xOutIn, cy, brOrig, 1.2))

    ' ── Deformed geometry ─────────────────────────────────────────────────
    Dim fea_on As Boolean = _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid AndAlso
                           EdgeGeometry.HasFEAField(pm, _edgeResult)
    ' The inner stub keeps its −30° slant but hangs from the raised cyAx instead of cy.
    Dim xRaiseIn As Double = xInnArc - iwDef * Math.Cos(stub)
    Dim yRaiseIn As Double = cyAx - iwDef * Math.Sin(stub)
    cvs.Children.Add(MkLine(xRaiseIn, yRaiseIn, xInnArc, cyAx, brDeform, 2.5))

    ' Arc: skip if FEA field is available
    If Not fea_on Then
      ' Analytic arc from cyAx to cy
      DrawRollBody(cvs, pm, xInnArc, cyAx, awMM * sc, sc, brDeform, 2.5, False, cy)
    End If
    ' Outer lip: arc ends AT y=cy (undeflected terminal), lip ends AT y=cy (fixed)
    cvs.Children.Add(MkLine(xInnOut, cy, xOutIn, cy, brDeform, 2.5))


    cvs.Children.Add(MkLine(xInnArc, cy - 4, xInnArc, cy + 4, brDim, 1))
    cvs.Children.Add(MkLine(xInnOut, cy - 4, xInnOut, cy + 4, brDim, 1))
    ' The inner clamp bar follows the raised stub end; the outer bar stays at cy.
    cvs.Children.Add(MkLine(xRaiseIn - 3, yRaiseIn - 20, xRaiseIn - 3, yRaiseIn + 16, brBody, 3.5))
    cvs.Children.Add(MkLine(xOutIn + 3, cy - 20, xOutIn + 3, cy + 16, brBody, 3.5))

    If _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid Then
      ' X_break_neg is a positive magnitude added downward, so the two break lines sit above and
      ' below cy. Both run across the full width from xInnIn to xOutIn.
      Dim plY As Double = cy - _edgeResult.X_break_pos * sc
      Dim nlY As Double = cy + _edgeResult.X_break_neg * sc
      cvs.Children.Add(MkDash(xInnIn, plY, xOutIn, plY, brBrkPos, 0.9))
      cvs.Children.Add(MkDash(xInnIn, nlY, xOutIn, nlY, brBrkPos, 0.9))
      ' Xmax lines are drawn only for positive limits, so a zero value hides its line.
      If _edgeResult.Xmax_pos > 0 Then
        cvs.Children.Add(MkDash(xInnIn, cy - _edgeResult.Xmax_pos * sc, xOutIn, cy - _edgeResult.Xmax_pos * sc, brXmaxDash, 0.9))
      End If
      If _edgeResult.Xmax_neg > 0 Then
        cvs.Children.Add(MkDash(xInnIn, cy + _edgeResult.Xmax_neg * sc, xOutIn, cy + _edgeResult.Xmax_neg * sc, brXmaxDash, 0.9))
      End If
      Dim labelX = xOutIn + 6
      AddLabel(cvs, $"+Xbrk {_edgeResult.X_break_pos:F1}", labelX, plY - 7, brBrkPos, 9, False)
      AddLabel(cvs, $"-Xbrk {_edgeResult.X_break_neg:F1}", labelX, nlY - 7, brBrkPos, 9, False)
    End If

    ' A valid result shows the zone for |x_disp|. An invalid one shows its validation message
    ' instead, and a missing one shows nothing.
    Dim zLbl = If(_edgeResult IsNot Nothing AndAlso _edgeResult.IsValid,
                  ZoneLabel(Math.Abs(x_disp), _edgeResult.X_break_pos, _edgeResult.X_break_neg),
                  If(_edgeResult IsNot Nothing, _edgeResult.ValidationMessage, ""))
    AddLabel(cvs, $"x = {x_disp:F2} mm   {zLbl}", 8, 6,
             New SolidColorBrush(Color.FromRgb(&H22, &H66, &HAA)), 10, False)

    ' ── FEA section-state polyline (bend + shift along the roll) ─────────
    If fea_on Then
      ' These arrays are read only after Section_FEA returns True.
      Dim xs As Double() = Nothing, ys As Double() = Nothing, es As Double() = Nothing
      If EdgeGeometry.Section_FEA(x_disp, _edgeResult, pm, xs, ys, es) Then
        Dim stressScale As Double = EdgeGeometry.StressScale_FEA(x_disp, _edgeResult, pm)
        ' A NaN or non-positive scale is replaced by 1, so the stress division further down
        ' always has a usable divisor.
        If Double.IsNaN(stressScale) OrElse stressScale <= 0 Then stressScale = 1.0
        Dim nMax As Double = xs.Length - 1
        ' The longitudinal parameter t in [0, 1] is gauged to the original
        ' roll (x = 0), so the drawing keeps the coordinate system of the
        ' original roll body drawn above.
        Dim xs0 As Double() = Nothing, ys0 As Double() = Nothing, es0 As Double() = Nothing
        ' The rest section at x = 0 gives fixed horizontal stations. Index k is read from both
        ' xs0 and xs, so each deflected point is paired with the rest point of the same index.
        Dim baselineOk As Boolean = EdgeGeometry.Section_FEA(0.0, _edgeResult, pm, xs0, ys0, es0)
        Dim span0 As Double = 0.0
        If baselineOk Then span0 = xs0(xs0.Length - 1) - xs0(0)
        ' A span of 1e-3 or less counts as degenerate; the stations then fall back to even
        ' spacing k/nMax.
        Dim haveStableWindow As Boolean = baselineOk AndAlso Math.Abs(span0) > 1.0e-3
        For k = 0 To xs.Length - 2
          ' t is the point's share of the rest span, e.g. rest xs0 of 0, 5 and 10 gives t = 0,
          ' 0.5 and 1.
          Dim tA As Double = If(haveStableWindow, (xs0(k) - xs0(0)) / span0, k / nMax)
          Dim tB As Double = If(haveStableWindow, (xs0(k + 1) - xs0(0)) / span0, (k + 1) / nMax)
          ' Horizontal position comes only from t over the active width. The deflected xs supply
          ' only the point count, and ys moves the points vertically.
          Dim xa As Double = xInnArc + tA * awMM * sc
          Dim ya As Double = cy - ys(k) * sc
          Dim xb As Double = xInnArc + tB * awMM * sc
          Dim yb As Double = cy - ys(k + 1) * sc
          ' Each segment is coloured by the mean of its two endpoint values divided by
          ' stressScale, e.g. 0.4 and 0.6 with scale 1 give 0.5. Each segment gets its own
          ' brush.
          Dim avgE As Double = (es(k) + es(k + 1)) * 0.5 / stressScale
          cvs.Children.Add(MkLine(xa, ya, xb, yb, New SolidColorBrush(JetColormap(avgE)), 3.0))
        Next
      End If
    End If
  End Sub

  ' ── Draw the curved roll profile into canvas ──────────────────────────────
  Private Sub DrawRollBody(cvs As Canvas, p As EdgeParams,
                           startX As Double, startY As Double,
                           rollWidthPx As Double, sc As Double,
                           br As Brush, thick As Double, dashed As Boolean,
                           Optional endY As Double = Double.NaN)
    ' ud is fixed at 1, so side is always +1 and the type 0 half-wave always rises.
    Dim ud As Integer = 1
    Dim yStart As Double = startY
    Dim endX As Double = startX + rollWidthPx
    ' With endY omitted the baseline is flat at startY; otherwise lerpY tilts it from startY at
    ' u = 0 to endY at u = 1.
    Dim yEnd As Double = If(Not Double.IsNaN(endY), endY, yStart)
    Dim lerpY = Function(t As Double) yStart + (yEnd - yStart) * t
    ' Profile height in px, 0 without a result, so pleats then collapse to the baseline.
    Dim hpp_sc As Double = If(_edgeResult IsNot Nothing, _edgeResult.H_pp * sc, 0.0)

    ' Types 0–6 each draw one profile; any other value draws nothing.
    Select Case p.Type
      Case 0 ' half-wave, upwards
        Dim side As Double = If(ud <> 0, 1.0, -1.0)
        Dim pts As New PointCollection()
        ' Samples 81 points across the width. The ArcHalfWave value is scaled by H_pp and sc and
        ' subtracted so the arch rises on screen.
        Dim NT As Integer = 80
        Dim hw As Double = (p.OD - p.ID) / 2.0
        Dim hpp_mm As Double = If(_edgeResult IsNot Nothing, _edgeResult.H_pp, 0.0)
        For ii As Integer = 0 To NT
          Dim u As Double = ii / CDbl(NT)
          Dim a As Double = ArcHalfWave(u * hw, hw, hpp_mm)
          Dim x As Double = startX + u * rollWidthPx
          Dim y As Double = lerpY(u) - side * a * hpp_mm * sc
          pts.Add(New Point(x, y))
        Next
        Dim ann = New Polyline() With {.Stroke = br, .StrokeThickness = thick, .Fill = Nothing}
        ann.Points = pts
        If dashed Then ann.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(ann)

      Case 1 ' half-wave, downwards
        Dim pts As New PointCollection()
        Dim NT As Integer = 80
        Dim hw As Double = (p.OD - p.ID) / 2.0
        Dim hpp_mm As Double = If(_edgeResult IsNot Nothing, _edgeResult.H_pp, 0.0)
        For ii As Integer = 0 To NT
          Dim u As Double = ii / CDbl(NT)
          Dim a As Double = ArcHalfWave(u * hw, hw, hpp_mm)
          Dim x As Double = startX + u * rollWidthPx
          ' Adding the offset instead of subtracting it makes type 1 hang below the baseline.
          Dim y As Double = lerpY(u) + a * hpp_mm * sc
          pts.Add(New Point(x, y))
        Next
        Dim curl = New Polyline() With {.Stroke = br, .StrokeThickness = thick, .Fill = Nothing}
        curl.Points = pts
        If dashed Then curl.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(curl)

      Case 2 ' straight line
        Dim ln = New Line() With {.X1 = startX, .Y1 = yStart, .X2 = endX, .Y2 = yEnd}
        ln.Stroke = br : ln.StrokeThickness = thick
        If dashed Then ln.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(ln)

      Case 3 ' pleat pattern
        Dim nPleats As Integer = Math.Max(1, p.N_pleats)
        ' Pleats swing half of H_pp each way, matching the even split the static dimension uses
        ' for type 3.
        Dim amp As Double = hpp_sc / 2.0      ' pleat amp in screen px
        Dim firstSign As Double = If(p.FirstRollUp, 1.0, -1.0)

        Dim pts As New PointCollection()
        ' Round pleats are drawn only when PleatProfile is 1 and amp > 0.01. The threshold keeps
        ' the radius formula from dividing by a near-zero height.
        If p.PleatProfile = 1 AndAlso amp > 0.01 Then
          ' ── Arc pleats: arcs filling the bounding box ──
          ' Each arc spans one pleat section width with equal radius and
          ' peak height, creating visually round hills.  The apex of each
          ' arc sits at the pleat peak; junctions drop to y=0 (flat line).
          Dim secW As Double = rollWidthPx / nPleats
          Dim halfSecW As Double = secW / 2.0
          ' Circle radius: chord = secW, height = amp → R = (c²/4 + h²)/(2h)
          Dim R As Double = (halfSecW * halfSecW + amp * amp) / (2.0 * amp)
          ' Continuing, arcStart = atan2(10.5, 10) ≈ 0.810 rad and arcEnd ≈ 2.332 rad. Sweeping
          ' from arcEnd to arcStart runs lx from 0 to secW with ly = 0 at both ends and ly = amp
          ' at π/2.
          Dim arcStart As Double = Math.Atan2(R - amp, halfSecW)
          Dim arcEnd As Double = Math.PI - arcStart
          Dim segs As Integer = 16
          For i As Integer = 0 To nPleats - 1
            ' Alternate pleats flip up and down, and firstSign flips the whole pattern when the
            ' first roll is down.
            Dim sign As Double = If((i And 1) = 0, 1.0, -1.0)
            Dim sxP As Double = i * secW
            ' Pleats after the first skip k = 0 because their start point equals the end of the
            ' previous pleat.
            For k As Integer = If(i = 0, 0, 1) To segs
              Dim angle As Double = arcEnd + (arcStart - arcEnd) * k / segs
              Dim lx As Double = halfSecW + R * Math.Cos(angle)
              Dim ly As Double = (amp - R) + R * Math.Sin(angle)
              Dim bx As Double = sxP + lx
              pts.Add(New Point(startX + bx, lerpY(bx / rollWidthPx) - firstSign * sign * ly))
            Next
          Next
        Else
          ' ── Triangular pleats: for small amp or other profiles ──
          Dim nSamp As Integer = 4 * nPleats
          For i As Integer = 0 To nSamp
            Dim u As Double = i / CDbl(nSamp) * nPleats
            Dim cells As Long = CLng(Math.Floor(u))
            Dim frac As Double = u - Math.Floor(u)
            Dim shape As Double = 1.0 - Math.Abs(1.0 - 2.0 * frac)
            Dim sign As Double = If((cells And 1L) = 0, shape, -shape)
            Dim vn As Double = u / nPleats
            Dim x As Double = startX + vn * rollWidthPx
            Dim y As Double = lerpY(vn) - firstSign * sign * amp
            pts.Add(New Point(x, y))
          Next
        End If
        Dim bucket = New Polyline() With {.Stroke = br, .StrokeThickness = thick, .Fill = Nothing}
        bucket.Points = pts
        If dashed Then bucket.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(bucket)

      Case 4 ' three tangent arcs
        ' Without valid tangent-arc data, only a dashed straight chord is drawn.
        If _edgeResult IsNot Nothing AndAlso _edgeResult.TR.IsValid Then
          Dim hw = (p.OD - p.ID) / 2.0
          Dim tr = _edgeResult.TR

          Dim prof As New Polyline()
          prof.Stroke = br : prof.StrokeThickness = thick
          If dashed Then prof.StrokeDashArray = New DoubleCollection(New Double() {4, 3})

          Dim NT As Integer = 100
          Dim arcs = New List(Of List(Of Point))()
          ' The three arcs chain in mm with y upward: origin to J1 on R1, J1 to J2 on p.R2Rad,
          ' and J2 to (hw, 0) on R3, each sampled with 100 steps.
          arcs.Add(SampleArcCW(tr.C1x, tr.C1y, tr.R1, 0.0, 0.0, tr.J1x, tr.J1y, NT))
          arcs.Add(SampleArcCW(tr.C2x, tr.C2y, p.R2Rad, tr.J1x, tr.J1y, tr.J2x, tr.J2y, NT))
          arcs.Add(SampleArcCW(tr.C3x, tr.C3y, tr.R3, tr.J2x, tr.J2y, hw, 0.0, NT))

          ' Start at the edge start
          prof.Points.Add(New Point(startX, yStart))

          ' Append all arcs (skip first point of each seg; it's the junction)
          For ai As Integer = 0 To 2
            For pi As Integer = 1 To arcs(ai).Count - 1
              Dim pt = arcs(ai)(pi)
              ' mm are mapped to screen by the share x/hw of the active width, and y is flipped
              ' and scaled by sc.
              Dim u As Double = pt.X / hw
              Dim sx As Double = startX + u * rollWidthPx
              Dim sy As Double = lerpY(u) - pt.Y * sc
              prof.Points.Add(New Point(sx, sy))
            Next
          Next
          cvs.Children.Add(prof)
        Else
          cvs.Children.Add(MkDash(startX, yStart, endX, yEnd, br, thick))
        End If

      Case 5, 6 ' best-flat / multi-flat
        ' Type 5 always uses two rolls; type 6 uses N_rolls, but at least 2.
        Dim nRic As Integer = If(p.Type = 6, Math.Max(2, p.N_rolls), 2)
        Dim hw As Double = (p.OD - p.ID) / 2.0
        Dim cf = Math.Max(0.0, p.CenterFlat)
        Dim Hmm As Double = If(_edgeResult IsNot Nothing, _edgeResult.H_pp, 0.0)
        Dim pts2 As New PointCollection()
        ' The section comes back in mm from (0,0) to (hw,0) and is mapped to screen the same way
        ' as the tangent arcs.
        For Each v In MultiRollSection(nRic, hw, cf, Hmm)
          Dim sx As Double = startX + v.X / hw * rollWidthPx
          Dim sy As Double = lerpY(v.X / hw) - v.Y * sc
          pts2.Add(New Point(sx, sy))
        Next
        Dim mr = New Polyline() With {.Stroke = br, .StrokeThickness = thick, .Fill = Nothing}
        mr.Points = pts2
        If dashed Then mr.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(mr)
    End Select
  End Sub

  ' ── Compute multi-radius (multi-roll) edge section ──────────────────────
  '
  ' Each roller contributes one circular arc of height Hmm; between rollers
  ' a transition arc spans the centre flat (CF).
  ' Returns polyline starting at (0,0) and ending at (awMM,0), in mm.
  Private Shared Function MultiRollSection(nRolls As Integer, awMM As Double,
                                           cfMM As Double,
                                           Hmm As Double) As List(Of Point)
    Dim pts As New List(Of Point)
    ' Fewer than two rolls, and negative flat widths, are clamped here.
    Dim nR As Integer = Math.Max(2, nRolls)
    Dim cfV As Double = Math.Max(0.0, cfMM)
    ' Width of one roll arc once the n−1 flats are removed, at least 0.5 mm, e.g. awMM 20, n 2
    ' and CF 2 give 9 mm.
    Dim accW As Double = Math.Max(0.5, (awMM - (nR - 1) * cfV) / nR)
    Dim Hk As Double = Hmm

    pts.Add(New Point(0.0, 0.0))
    ' A height or width of 0.01 mm or less yields just the flat chord from (0,0) to (awMM,0).
    If Hk <= 0.01 OrElse awMM <= 0.01 Then
      pts.Add(New Point(awMM, 0.0))
      Return pts
    End If

    ' Circle: chord = accW, sagitta = Hk
    Dim gH As Double = accW / 2.0
    ' Worked with gH 4.5 and Hk 3: R = (20.25 + 9) / 6 = 4.875, and the centre sits at cy = 3 −
    ' 4.875 = −1.875.
    Dim R As Double = (gH * gH + Hk * Hk) / (2.0 * Hk)
    Dim cy As Double = Hk - R
    ' Half the swept angle, ≈ 1.176 rad in the example. When Hk exceeds gH, R − Hk is negative
    ' and halfAng passes π/2, giving an arc larger than a semicircle that gets 48 points instead
    ' of 32.
    Dim halfAng As Double = Math.PI / 2 - Math.Atan2(R - Hk, gH)
    Dim isSC As Boolean = halfAng > Math.PI / 2
    Dim nPts As Integer = If(isSC, 48, 32)

    Dim cx As Double = 0.0
    For k As Integer = 0 To nR - 1
      For j As Integer = 1 To nPts
        ' The angle falls from π/2 + halfAng to π/2 − halfAng, running from (cx, 0) through the
        ' peak (cx + gH, Hk) to (cx + accW, 0). j starts at 1 because the start point is already
        ' in the list.
        Dim ang As Double = Math.PI / 2 + halfAng - 2.0 * halfAng * (j / CDbl(nPts))
        pts.Add(New Point(cx + gH + R * Math.Cos(ang), cy + R * Math.Sin(ang)))
      Next
      cx += accW
      If k < nR - 1 AndAlso cfV > 0.0 Then
        ' Transition arc across the centre flat
        Dim g45 As Double = 0.20711 * cfV
        ' Same chord and sagitta formula with chord cfV, e.g. cfV 2 gives g45 ≈ 0.414 and R2 ≈
        ' 1.414.
        Dim R2 As Double = (cfV * cfV / 4.0 + g45 * g45) / (2.0 * g45)
        Dim sl As Double = cx + cfV / 2.0
        ' The centre lies R2 − g45 above the baseline. satMid and satEnd are the angles of the
        ' flat's start (cx, 0) and end (cx + cfV, 0), so the sweep between them passes −π/2 and
        ' dips to −g45 mid-flat.
        Dim syc As Double = R2 - g45
        Dim satMid As Double = Math.Atan2(-(R2 - g45), -cfV / 2.0)
        Dim satEnd As Double = Math.Atan2(-(R2 - g45), cfV / 2.0)
        ' Twelve steps, again skipping the start point already added by the preceding roll arc.
        For j As Integer = 1 To 12
          Dim sang As Double = satMid + (satEnd - satMid) * (j / 12.0)
          pts.Add(New Point(sl + R2 * Math.Cos(sang), syc + R2 * Math.Sin(sang)))
        Next
        cx += cfV
      End If
    Next
    ' The list always ends exactly at (awMM, 0).
    pts.Add(New Point(awMM, 0.0))
    Return pts
  End Function

End Class
