Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports ZenbeDor.Physics

Partial Public Class SpiderDesignControl
    Inherits UserControl
    Implements IComponentConnector

    '------------------- Static Profile -------------------
    ''' <summary>Builds a WPF PointCollection for the half cross-section profile.
    ''' Y increases upward in profile space but downward in WPF pixels, so Z is negated.</summary>
    Private Function BuildProfilePoints(disp As Double, scaleR As Double,
                                        cyMid As Double, scaleZ As Double,
                                        mL As Double) As PointCollection
        ' Output runs from the axis (r = 0) outward to R_outer, with x = mL + r·scaleR and y =
        ' cyMid − z·scaleZ.
        Dim r = _result
        Dim pts As New PointCollection

        ' Neck: 61 pts from center to inner
        For i = 0 To 60
            ' 61 evenly spaced radii, from i = 0 (the axis) to i = 60 (exactly R_inner).
            Dim ri = r.R_inner * i / 60.0
            Dim zi = SpiderGeometry.Z_full(ri, disp, r)
            pts.Add(New Point(mL + ri * scaleR, cyMid - zi * scaleZ))
        Next

        ' Neck height at R_inner, reused as the fillet's flat height and as the start height of
        ' the roll blend.
        Dim z_inner = SpiderGeometry.Z_full(r.R_inner, disp, r)

        ' Fillet: 12 pts inner→roll_start
        If r.FilletR > 0 Then
            ' j starts at 1 so the neck's last point at R_inner is not added twice; the fillet is
            ' drawn flat at z_inner.
            For j = 1 To 12
                Dim rf = r.R_inner + (r.R_roll_start - r.R_inner) * j / 12.0
                pts.Add(New Point(mL + rf * scaleR, cyMid - z_inner * scaleZ))
            Next
        End If

        ' altAmp is the height gap between the fillet end and the roll function at R_roll_start,
        ' with its sign kept.
        Dim z_rs = SpiderGeometry.Z_full(r.R_roll_start, disp, r)
        Dim altAmp = z_inner - z_rs       ' sign-aware alternating amplitude
        ' The 0.001 floor keeps the fade division finite when Pitch is zero or negative.
        Dim divL = Math.Max(0.001, r.Pitch)

        ' Roll surface: 240 pts, with the alternating offset fading out over one pitch.
        For k = 0 To 239
            Dim rk = r.R_roll_start + (r.R_rolls_outer - r.R_roll_start) * k / 240.0
            Dim zk = SpiderGeometry.Z_full(rk, disp, r)
            ' The offset equals altAmp at the roll start and so joins the fillet, then falls
            ' linearly to zero one pitch out. Example: altAmp = 2, Pitch = 5, rk 2.5 mm past the
            ' start gives 2·(1 − 0.5) = 1.
            Dim altOffset = altAmp * Math.Max(0.0, 1.0 - (rk - r.R_roll_start) / divL)
            pts.Add(New Point(mL + rk * scaleR, cyMid - (zk + altOffset) * scaleZ))
        Next

        ' Cup: down to z_lip_bot, then flat out to R_outer.
        Dim z_lip_bot = r.LipZ - r.CupHeight
        ' With no cup, the line steps to LipZ at the rolls' edge and runs flat to R_outer.
        If r.CupHeight > 0 Then
            ' A radial extent of 0.001 or less counts as none and gives the stepped vertical-wall
            ' cup.
            If r.CupRadialExtent > 0.001 Then
                ' Explicit distance: single straight line from rolls edge to cup rim
                Dim r_flat_end = r.R_rolls_outer + r.CupRadialExtent
                pts.Add(New Point(mL + r_flat_end * scaleR, cyMid - z_lip_bot * scaleZ))
            Else
                ' No distance: original rectangular cup shape
                pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - r.LipZ * scaleZ))
                pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - z_lip_bot * scaleZ))
            End If
            ' Every cup variant ends with the flat at z_lip_bot reaching R_outer.
            pts.Add(New Point(mL + r.R_outer * scaleR, cyMid - z_lip_bot * scaleZ))
        Else
            pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - r.LipZ * scaleZ))
            pts.Add(New Point(mL + r.R_outer * scaleR, cyMid - r.LipZ * scaleZ))
        End If

        Return pts
    End Function

    Private Sub DrawStaticCrossSection()
        Dim cv = StaticCSCanvas
        ' Returning here leaves the canvas's previous children in place.
        If cv Is Nothing OrElse Not _result.Valid Then Return

        ' The canvas is cleared and stamped before the size check, so a canvas under 40 px in
        ' either dimension keeps only what Stamp adds.
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)

        Dim cw = cv.ActualWidth, ch = cv.ActualHeight
        If cw < 40 OrElse ch < 40 Then Return

        Dim r = _result
        ' The 80 px right margin leaves room for the height dimension and Xmax text. The 46 px
        ' bottom margin holds the four label rows set up below.
        Dim ml As Double = 12, mr As Double = 80
        Dim mt As Double = 18, mb As Double = 46

        Dim avW = cw - ml - mr
        Dim avH = ch - mt - mb


        ' Radial pixels per mm, chosen so that R_outer spans the available width.
        Dim actual_scale = avW / r.R_outer

        ' The result scales Z, not R. Example: avW 400, R_outer 50 gives 8 px/mm; avH 200, H_eff 2
        ' gives a cap of 43. Actual scale uses min(8, 43) = 8 and exaggerated uses min(32, 43) =
        ' 32. The 0.43 cap keeps ±H_eff within 86% of avH, and the 0.01 floor avoids dividing by
        ' zero.
        Dim scaleR = If(_actualScale,
            Math.Min(actual_scale, avH * 0.43 / Math.Max(0.01, r.H_eff)),
            Math.Min(actual_scale * 4, avH * 0.43 / Math.Max(0.01, r.H_eff)))

        ' Expose for barrel view so both panels share the same Z mm→px scale
        _sharedScaleZ = scaleR


        If tbStaticPanelLabel IsNot Nothing Then
            tbStaticPanelLabel.Text = If(_actualScale,
                        "Cross-Section — Static  (radial half · annotated · actual scale)",
                        "Cross-Section — Static  (radial half · annotated · vert. scale exaggerated)")
        End If

        ' The datum sits at 52% of the available height. It moves down 7% for LipNeckPos 2 and up
        ' 5% for 1.
        Dim cyNeck As Double
        If r.LipNeckPos = 2 Then
            cyNeck = mt + avH * 0.52 + avH * 0.07
        ElseIf r.LipNeckPos = 1 Then
            cyNeck = mt + avH * 0.52 - avH * 0.05
        Else
            cyNeck = mt + avH * 0.52
        End If


        ' Half-height of the tinted zone bands: 80% of the largest peak-to-peak height, in pixels.
        Dim y_offset = (r.H_pp_max * scaleR) * 0.8

        ' Neck, roll and lip bands in turn, placed with the radial scale: 0–R_inner, R_inner over
        ' W_rolls, and R_rolls_outer over LipWidth.
        ZoneBand(cv, ml, cyNeck - y_offset, r.R_inner * actual_scale, y_offset * 2,
                 Color.FromArgb(10, 80, 120, 220))
        ZoneBand(cv, ml + r.R_inner * actual_scale, cyNeck - y_offset, r.W_rolls * actual_scale, y_offset * 2,
                 Color.FromArgb(8, 0, 160, 0))
        ZoneBand(cv, ml + r.R_rolls_outer * actual_scale, cyNeck - y_offset, r.LipWidth * actual_scale, y_offset * 2,
                 Color.FromArgb(14, 120, 90, 0))

        ' Faint guides at ±H_eff across the roll span.
        For Each hh In {r.H_eff, -r.H_eff}
            Dim dist = MkLine(ml + r.R_inner * actual_scale, cyNeck - hh * scaleR, ml + r.R_rolls_outer * actual_scale, cyNeck - hh * scaleR,
                              Nothing, 1, Nothing)
            dist.Stroke = New SolidColorBrush(Color.FromArgb(25, 80, 80, 80))
            dist.StrokeThickness = 1
            cv.Children.Add(dist)
        Next

        ' Datum line
        Dim cx = cyNeck, xDash As Double = ml, dashL As Double = 18, gapL As Double = 5, gapW As Double = 4
        ' Draws a dash-dot line: an 18 px dash, a 4 px space, a 5 px dash, a 4 px space, clipped
        ' at the right margin. The early exit stops a short dash starting past the end.
        While xDash < cw - mr
            Dim xe = Math.Min(xDash + dashL, cw - mr)
            Dim ld = MkLine(xDash, cx, xe, cx, New SolidColorBrush(Color.FromArgb(150, 60, 60, 60)), 1, Nothing)
            cv.Children.Add(ld)
            xDash = xe + gapW
            If xDash >= cw - mr Then Exit While
            Dim xe2 = Math.Min(xDash + gapL, cw - mr)
            Dim lg = MkLine(xDash, cx, xe2, cx, New SolidColorBrush(Color.FromArgb(150, 60, 60, 60)), 1, Nothing)
            cv.Children.Add(lg)
            xDash = xe2 + gapW
        End While
        Lbl(cv, "CL", 2, cx - 8, 9, Brushes.Gray, False)

        ' NECK GEOMETRY

        Dim neckAngRad = r.NeckAngle * Math.PI / 180.0
        ' Clamping tan at 0.01 keeps the division below finite; near 0° the lip radius goes far
        ' negative and is then clamped to 0.
        Dim tanNeck = Math.Max(0.01, Math.Tan(neckAngRad))   ' never zero

        ' r_lip: where the neck angle line reaches the height _zTop
        Dim _zTop = If(r.NeckType = 2, r.H_eff * 1.2, r.H_eff * 0.5)

        Dim _rTopW_cs = If(r.NeckType = 2, Math.Max(0.0, r.R_inner - r.TroughWidth), r.R_inner)
        ' Radius where a line of that slope rising _zTop ends at _rTopW_cs. Example: R_inner 20,
        ' H_eff 2, NeckType 0 gives _zTop 1, and at 45° rLip = 19.
        Dim rLip As Double = Math.Max(0.0, _rTopW_cs - _zTop / tanNeck)


        ' Neck curve — from center (r=0) to r_lip, using NeckZ_neutral.
        If rLip > 0 Then
            Dim ptsLA As New PointCollection
            For i As Integer = 0 To 30
                Dim rv As Double = rLip * i / 30   ' 31 pts is enough for this short curve
                Dim tv = SpiderGeometry.NeckZ_neutral(rv, r)
                ptsLA.Add(New Point(ml + rv * actual_scale, cyNeck - tv * scaleR))
            Next
            cv.Children.Add(MkPolyline(ptsLA, Color.FromRgb(25, 80, 195), 1.5,
                                      New DoubleCollection({8.0, 4.0})))
        End If

        ' Flat rise — SAME for all neck types: from r_lip to r_inner.
        Dim pFlat = New PointCollection
        ' Drawn solid for every neck type from rLip to R_inner; when rLip is 0 it covers the whole
        ' neck.
        For i As Integer = 0 To 20
            Dim r_fl = rLip + (r.R_inner - rLip) * i / 20.0
            Dim z_ft = SpiderGeometry.NeckZ_neutral(r_fl, r)
            pFlat.Add(New Point(ml + r_fl * actual_scale, cyNeck - z_ft * scaleR))
        Next
        cv.Children.Add(MkPolyline(pFlat, Color.FromRgb(25, 80, 195), 2, Nothing))

        ' Roll surface
        Dim crownPts = BuildRollPoints(0, actual_scale, cyNeck, scaleR, ml)
        cv.Children.Add(MkPolyline(crownPts, Color.FromRgb(25, 80, 195), 2, Nothing))

        ' Rows below the plot: ID dimension at +5, OD text at +20, and odd/even pitch labels at
        ' +32 and +40.
        Dim ryTop = ch - mb + 5
        Dim ryPitch = ch - mb + 20
        Dim rNT = ch - mb + 32
        Dim rPP = ch - mb + 40

        ' Taper envelope
        If r.TaperPct > 0 Then
            ' The two envelopes are mirror images about the datum. The sign only decides which
            ' collection holds the upper one.
            Dim sign = If(r.FirstRollUp, 1.0, -1.0)
            Dim ptsT = New PointCollection, ptsB = New PointCollection
            For i As Integer = 0 To 120
                Dim br As Double = r.R_roll_start + (r.R_rolls_outer - r.R_roll_start) * i / 120.0
                Dim hl = SpiderGeometry.H_eff_at(br, r)
                ptsT.Add(New Point(ml + br * actual_scale, cyNeck - sign * hl * scaleR))
                ptsB.Add(New Point(ml + br * actual_scale, cyNeck + sign * hl * scaleR))
            Next
            Dim tC = Color.FromArgb(140, 180, 80, 0)
            Dim tP = New DoubleCollection({6.0, 3.0})
            cv.Children.Add(MkPolyline(ptsT, tC, 1.2, tP))
            cv.Children.Add(MkPolyline(ptsB, tC, 1.2, tP))
            Lbl(cv, $"H_od={r.H_outer:F2}  H_id={r.H_inner:F2}  Taper={r.TaperPct:F0}%",
                ml, mt - 5, 10, New SolidColorBrush(Color.FromArgb(200, 160, 70, 0)), False)
        End If
        ' Assumes RollStarts and RollPitches hold at least N_total entries.
        If r.VariablePitch AndAlso r.RollStarts IsNot Nothing Then

            Dim ppCol = Color.FromArgb(120, 100, 60, 180)
            Dim ppBr As New SolidColorBrush(ppCol)
            Dim ppOffset = (r.H_pp_max * scaleR) * 0.8
            For k = 0 To r.N_total - 1
                Dim xs = ml + r.RollStarts(k) * actual_scale
                cv.Children.Add(MkLine(xs, cyNeck - ppOffset, xs, cyNeck + ppOffset, ppBr, 0.8, New DoubleCollection({3.0, 3.0})))
                ' Alternating rows keep the labels of neighbouring narrow pitches from
                ' overlapping.
                Dim ry = If(k Mod 2 = 0, rNT, rPP)
                ' Each label is centred over its pitch, shifted 14 px left for the text width.
                Dim xlbl = xs + r.RollPitches(k) * actual_scale / 2.0
                Lbl(cv, $"P{k + 1}={r.RollPitches(k):F2}", xlbl - 14, ry, 8,
                    New SolidColorBrush(Color.FromArgb(180, 80, 50, 160)), False)
            Next
            ' Closing marker at the rolls' outer edge, since the loop only marks roll starts.
            Dim xLastPP = ml + r.R_rolls_outer * actual_scale
            cv.Children.Add(MkLine(xLastPP, cyNeck - ppOffset, xLastPP, cyNeck + ppOffset, ppBr, 0.8, New DoubleCollection({3.0, 3.0})))
        End If
        Dim zRinner = SpiderGeometry.NeckZ_neutral(r.R_inner, r)
        Dim dot = New Shapes.Ellipse With {.Width = 7, .Height = 7, .Fill = New SolidColorBrush(Color.FromRgb(25, 80, 195)), .Stroke = Brushes.White, .StrokeThickness = 1.5}
        ' The 3.5 px shift centres the 7 px dot on the neck height at R_inner.
        Canvas.SetLeft(dot, ml + r.R_inner * actual_scale - 3.5)
        Canvas.SetTop(dot, cyNeck - zRinner * scaleR - 3.5)
        cv.Children.Add(dot)

        ' Neck angle arc, sized against neck-to-ID distance (r_inner - r_lip).

        Dim neckAngleRad = r.NeckAngle * Math.PI / 180
        Dim tanAlpha = Math.Max(0.01, Math.Tan(neckAngleRad))
        Dim zTop = If(r.NeckType = 2, r.H_eff * 1.2, r.H_eff * 0.5)
        Dim neckDir = If(r.NeckType = 1, -1.0, 1.0)
        ' Measured from R_inner without the trough reduction, so for NeckType 2 the arc origin can
        ' differ from rLip above.
        Dim rLipNeck As Double = Math.Max(0.0, r.R_inner - zTop / tanAlpha)
        Dim cxArc As Double = ml + rLipNeck * actual_scale   ' arc center = neck angle line origin
        Dim cyArc As Double = cyNeck - neckDir * zTop * scaleR
        ' Radius is capped at 12 px and at half the neck line's pixel length; arcs of 4 px or less
        ' are skipped.
        Dim arcR As Double = Math.Min(12, (r.R_inner - rLipNeck) * actual_scale * 0.5)
        If arcR > 4 Then
            Dim arcPC = New PointCollection
            ' The sweep runs from 0 to the neck angle minus 90°. For 60° it is −30°, traced in 11
            ' points. neckDir mirrors it vertically for NeckType 1.
            Dim arcAmpNeck = (neckAngleRad - Math.PI / 2)
            For arcI As Integer = 0 To 10
                Dim arcAng As Double = arcAmpNeck * arcI / 10.0
                arcPC.Add(New Point(cxArc + arcR * Math.Cos(arcAng), cyArc - arcR * Math.Sin(arcAng) * neckDir))
            Next
            cv.Children.Add(MkPolyline(arcPC, Color.FromArgb(130, 80, 80, 80), 1, Nothing))
            Lbl(cv, $"{r.NeckAngle:F0}°", cxArc + arcR + 2, cyArc - 12 * neckDir, 9, Brushes.DimGray, False)
        End If

        Lbl(cv, "Neck", ml + r.R_inner * actual_scale * 0.3, mt + 2, 9, New SolidColorBrush(Color.FromArgb(150, 60, 80, 180)), False)
        Lbl(cv, "Rolls", ml + (r.R_inner + r.W_rolls * 0.3) * actual_scale, mt + 2, 9, New SolidColorBrush(Color.FromArgb(150, 0, 110, 0)), False)
        ' The lip label appears only for lips wider than 2 mm; the OD text adds the lip width
        ' above 1 mm.
        If r.LipWidth > 2 Then Lbl(cv, "Lip", ml + (r.R_rolls_outer + r.LipWidth * 0.2) * actual_scale, mt + 2, 9, New SolidColorBrush(Color.FromArgb(150, 110, 80, 0)), False)
        HorizDim(cv, ml, ml + r.R_inner * actual_scale, ryTop, $"ID/2={r.R_inner:F1}mm")
        Dim odDimLbl = $"OD={r.R_outer * 2:F0}mm"
        If r.LipWidth > 1 Then odDimLbl &= $"  Lip={r.LipWidth:F1}mm"
        Lbl(cv, odDimLbl, ml + r.R_rolls_outer * actual_scale - 2, ryPitch, 9, Brushes.DimGray, False)
        Dim xHE = ml + r.R_outer * actual_scale
        Dim dimPX = xHE + 12
        ' Vertical dimension 12 px right of R_outer, spanning ±H_eff at the vertical scale.
        VertDim(cv, dimPX, cyNeck - r.H_eff * scaleR, cyNeck + r.H_eff * scaleR, $"H_pp={r.H_pp:F2}mm")
        Dim xMaxY_phys = PlotXmax(r)
        Dim xMaxY = cyNeck - xMaxY_phys * scaleR
        ' Green tick on the dimension line at the height PlotXmax returns.
        Dim tipM = MkLine(dimPX - 5, xMaxY, dimPX + 5, xMaxY, Nothing, 1, Nothing)
        tipM.Stroke = New SolidColorBrush(Color.FromArgb(180, 0, 140, 0))
        tipM.StrokeThickness = 1.5
        cv.Children.Add(tipM)

        Dim xtT = $"Xmax ↑{XValidPos(r):F1}/↓{XValidNeg(r):F1}"
        Lbl(cv, xtT, dimPX + 6, xMaxY - 13, 8, New SolidColorBrush(Color.FromArgb(180, 0, 120, 0)), False)
        Dim ntT = If(r.NeckType = 0, "Neck Up", If(r.NeckType = 1, "Neck Down", "Up+Trough"))
        ' NeckType values other than 0 or 1 read "Up+Trough", and ProfileType values above 3 read
        ' "Tri".
        Dim proT = If(r.ProfileType = 0, "Sin", If(r.ProfileType = 1, "Arc", If(r.ProfileType = 2, "ArcLines", If(r.ProfileType = 3, "SineLines", "Tri"))))
        ' Summary line at the top, above the taper text.
        Lbl(cv, $"N={r.N_total}  {If(r.FirstRollUp, "First↑", "First↓")}  {If(r.LastRollUp, "Last↑", "Last↓")}  {proT}  {ntT}  Aspect={r.AspectRatio:F3}", ml, mt - 16, 10, New SolidColorBrush(Color.FromArgb(200, 40, 40, 80)), False)
    End Sub


End Class
