Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports ZenbeDor.Physics

Partial Public Class SpiderDesignControl
    Inherits System.Windows.Controls.UserControl

    ' ── Live solution ─────────────────────────────────────────────────────────

    ' ── Dynamic cross-section drawing ───────────────────────────────────────
    Private Sub DrawDynamicCrossSection(disp As Double)
        ' Each call rebuilds the whole picture for one displacement: guide marks, the ghost rest
        ' profile, the live neck, then either the FEA spine or the per-segment stress-coloured
        ' line, then the lip, markers and readout. Children are cleared first, so nothing from an
        ' earlier disp survives.
        Dim cv = DynamicCSCanvas
        If cv Is Nothing Then Return
        If Not _result.Valid Then Return
        ' Clearing and stamping happen before the size check, so a canvas under 40 px in either
        ' direction is left showing only the stamp.
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)

        Dim W As Double = cv.ActualWidth
        Dim H As Double = cv.ActualHeight
        If W < 40 Or H < 40 Then Return

        ' Reserve right margin for live readout label (~110px wide)
        Dim labelW As Double = 110
        Dim mL As Double = 12, mT As Double = 16, mB As Double = 18
        Dim r = _result
        Dim plotH As Double = H - mT - mB
        ' The horizontal scale fits R_outer into the width left after the left margin and the
        ' readout column. For example, W = 600 and R_outer = 50 gives (600 − 12 − 110) / 50 = 9.56
        ' px per unit.
        Dim sX As Double = (W - mL - labelW) / r.R_outer
        ' The vertical scale is taken from _sharedScaleZ rather than fitted to plotH, so Z is not
        ' scaled by this canvas's height.
        Dim sZ As Double = _sharedScaleZ

        ' φ=0 neutral at plot centre (with roll offset)
        Dim rollOff As Double = If(r.LipNeckPos = 2, plotH * 0.07,
                                If(r.LipNeckPos = 1, -plotH * 0.05, 0.0))
        Dim yN As Double = mT + plotH * 0.5 + rollOff

        ' Excursion limit band (both directions)
        Dim xHalf As Double = PlotXmax(r)

        ' The translucent green band starts at R_inner, spans W_rolls radially and covers ±xHalf
        ' vertically around the neutral line.
        ZoneBand(cv, mL + r.R_inner * sX, yN - (xHalf * sZ), r.W_rolls * sX, xHalf * 2 * sZ, Color.FromArgb(20, 0, &HB4, 0))

        ' Region boundary lines
        For Each boundaryZ As Double In {xHalf, -xHalf}
            Dim yy = yN - boundaryZ * sZ
            ' A limit line that would land above the top margin or below the bottom margin is
            ' skipped rather than clipped.
            If yy < mT Or yy > H - mB Then Continue For
            Dim bl = MkLine(mL, yy, W - labelW, yy, Nothing, 1, Nothing)
            bl.Stroke = New SolidColorBrush(Color.FromArgb(100, 0, &HA0, 0))
            bl.StrokeDashArray = New DoubleCollection(New Double() {6, 3}) : bl.StrokeThickness = 1
            cv.Children.Add(bl)
        Next

        ' This draws the neutral axis as a dash-dot line: a 14 px dash, a 3 px gap, a 4 px dot and
        ' another 3 px gap, repeated and cut off at the readout column.
        Dim p As Double = mL
        While p < W - labelW
            Dim p2 = Math.Min(p + 14, W - labelW)
            cv.Children.Add(MkLine(p, yN, p2, yN, New SolidColorBrush(Color.FromArgb(100, 80, 80, 80)), 1, Nothing))
            p = p2 + 3
            If p >= W - labelW Then Exit While
            Dim p3 = Math.Min(p + 4, W - labelW)
            cv.Children.Add(MkLine(p, yN, p3, yN, New SolidColorBrush(Color.FromArgb(100, 80, 80, 80)), 1, Nothing))
            p = p3 + 3
        End While

        ' Lip
        Dim xL As Double = mL + r.R_outer * sX
        ' The lip clamp is drawn at the cup floor height (LipZ − CupHeight), not at LipZ, and it
        ' does not move with disp.
        Dim yLn As Double = yN - (r.LipZ - r.CupHeight) * sZ
        cv.Children.Add(MkLine(xL, yLn - 14, xL, yLn + 14, New SolidColorBrush(Color.FromRgb(30, 30, 30)), 3, Nothing))
        ' Five hatch ticks spaced 6 px apart run down the clamp and slant outward.
        For k As Integer = 0 To 4
            Dim kYk As Double = yLn - 12 + k * 6
            cv.Children.Add(MkLine(xL, kYk, xL + 8, kYk + 5, New SolidColorBrush(Color.FromArgb(140, 50, 50, 50)), 1, Nothing))
        Next

        ' Ghost profiles (static reference)
        Dim gNeck As PointCollection = BuildNeckPoints(0.0, sX, yN, sZ, mL)
        ' Ghost neck and roll are built at zero displacement, so they show the rest shape behind
        ' the live profile.
        cv.Children.Add(MkPolyline(gNeck, Color.FromArgb(70, 150, 150, 150), 1.2, New DoubleCollection(New Double() {5, 3})))
        Dim gRoll As PointCollection = BuildRollPoints(0.0, sX, yN, sZ, mL)
        cv.Children.Add(MkPolyline(gRoll, Color.FromArgb(70, 150, 150, 150), 1.2, New DoubleCollection(New Double() {5, 3})))

        ' Live profiles
        Dim sevCol As Color = SevColor(If(xHalf > 0, Math.Abs(disp) / xHalf, 0.0))

        ' Neck: dashed inner part up to the start of the sloped section, solid sloped section
        Dim neckRad As Double = r.NeckAngle * Math.PI / 180
        ' The tangent is floored at 0.01 so that a 0° neck angle does not divide by zero in
        ' neckStartR.
        Dim neckTan As Double = Math.Max(0.01, Math.Tan(neckRad))
        Dim neckRise As Double = If(r.NeckType = 2, r.H_eff * 1.2, r.H_eff * 0.5)
        Dim neckRef As Double = If(r.NeckType = 2, Math.Max(0.0, r.R_inner - r.TroughWidth), r.R_inner)
        ' The sloped neck begins where a rise of neckRise at the neck angle would reach neckRef.
        ' For example, 45°, H_eff = 2, NeckType 1 and R_inner = 10 give 10 − 1/1 = 9. The result
        ' is clamped at 0.
        Dim neckStartR As Double = Math.Max(0.0, neckRef - neckRise / neckTan)
        ' The dashed inner part, from r = 0 to neckStartR in 31 samples, is drawn only when the
        ' slope does not reach the axis.
        If neckStartR > 0 Then
            Dim neckH As New PointCollection()
            For ni As Integer = 0 To 30
                Dim rN As Double = neckStartR * ni / 30.0
                Dim zN As Double = SpiderGeometry.NeckZ_neutral(rN, r) + disp
                neckH.Add(New Point(mL + rN * sX, yN - zN * sZ))
            Next
            cv.Children.Add(MkPolyline(neckH, Color.FromArgb(220, sevCol.R, sevCol.G, sevCol.B), 1.5, New DoubleCollection(New Double() {8, 4})))
        End If
        ' The solid sloped neck uses 21 samples from neckStartR to R_inner, shifted by disp.
        Dim neckLive As New PointCollection()
        For ni As Integer = 0 To 20
            Dim rN As Double = neckStartR + (r.R_inner - neckStartR) * ni / 20.0
            Dim zN As Double = SpiderGeometry.NeckZ_neutral(rN, r) + disp
            neckLive.Add(New Point(mL + rN * sX, yN - zN * sZ))
        Next
        cv.Children.Add(MkPolyline(neckLive, sevCol, 2.0, Nothing))
        ' The displaced roll profile is built here but only drawn in the FEA branch, as a dashed
        ' grey reference under the FEA spine.
        Dim rollH As PointCollection = BuildRollPoints(disp, sX, yN, sZ, mL)

        ' ── FEA frame selection ──────────────────────────────────────────
        Dim feaFrame As FEAResult = Nothing
        ' FEA overlay is only considered when the checkbox is on. Otherwise feaFrame stays Nothing
        ' and the analytical stress line is drawn.
        If _feaEnabled Then
            ' Animation cache path (primary)
            Dim animReady As Boolean = _feaAnimCache IsNot Nothing AndAlso _feaAnimCache.Valid
            If animReady Then
                Dim nearest = _feaAnimCache.NearestFrame(disp)
                ' A cached animation frame is accepted only if its displacement is within 0.15 of
                ' disp, so sliding between sweep points drops back to the analytical drawing.
                If nearest IsNot Nothing AndAlso Math.Abs(nearest.Displacement - disp) < 0.15 Then feaFrame = nearest
            End If
            ' Fallback: single-frame path
            If feaFrame Is Nothing AndAlso _feaResult IsNot Nothing AndAlso _feaResult.Valid Then
                Dim gap As Double = Math.Abs(_feaResult.Displacement - disp)
                ' The single-result fallback is much stricter and is used only when its
                ' displacement matches disp to within 0.01.
                If gap < 0.01 Then feaFrame = _feaResult
            End If
        End If
        ' Sanity gate: if FEA Kms > Kms_analytical * 50, skip FEA path.
        If feaFrame IsNot Nothing AndAlso _result.Kms > 0 AndAlso
            feaFrame.Kms_FEA > _result.Kms * 50 Then
            ' The frame is rejected when its stiffness exceeds 50 times the analytical Kms, for
            ' example analytical 2.0 against FEA 120. Without a positive analytical Kms, this
            ' check is skipped.
            feaFrame = Nothing
        End If

        If feaFrame IsNot Nothing Then
            ' Draw FEA-coloured spider on top of live ghost
            Dim rS As Double = _result.R_roll_start
            Dim rO As Double = _result.R_rolls_outer
            Dim buckleTolerance As Double = _params.T * 0.55
            Dim nFeaPts As Integer = feaFrame.ReferenceR.Length
            ' Deflection is DeformedZ minus ReferenceZ only when both arrays have the same length.
            ' Otherwise DeformedZ is used as the deflection directly.
            Dim hasReferenceZ As Boolean = nFeaPts > 0 AndAlso feaFrame.ReferenceZ.Length = nFeaPts

            ' Nodes are grouped by radius into buckets, keyed by the first radius that opened each
            ' bucket. The summed deflection and count are kept per bucket so that nodes stacked
            ' through the thickness collapse to one averaged spine point.
            Dim buckleBuckets As New SortedDictionary(Of Double, (defZSum As Double, n As Integer))()
            For ri As Integer = 0 To nFeaPts - 1
                Dim rIC As Double = feaFrame.ReferenceR(ri)
                ' Only nodes within 0.2 of the roll span [R_roll_start, R_rolls_outer] contribute.
                If rIC < rS - 0.2 OrElse rIC > rO + 0.2 Then Continue For
                Dim defZIC As Double = If(hasReferenceZ,
                                        feaFrame.DeformedZ(ri) - feaFrame.ReferenceZ(ri),
                                        feaFrame.DeformedZ(ri))
                Dim placed As Boolean = False
                ' The keys are copied into a list because assigning to an existing key while
                ' enumerating the SortedDictionary's Keys would throw. A node joins the first
                ' bucket whose key lies within 0.55·T, for example T = 0.4 lets r = 10.2 join the
                ' 10.0 bucket but not r = 10.3.
                For Each bk In New List(Of Double)(buckleBuckets.Keys)
                    If Math.Abs(bk - rIC) <= buckleTolerance Then
                        Dim ex = buckleBuckets(bk)
                        buckleBuckets(bk) = (ex.defZSum + defZIC, ex.n + 1)
                        placed = True : Exit For
                    End If
                Next
                If Not placed Then buckleBuckets(rIC) = (defZIC, 1)
            Next

            Dim feaSpine As New PointCollection()
            ' Buckets whose averaged deflection exceeds 4 × X_break_pos are dropped from the
            ' spine.
            Dim maxDefZ As Double = _result.X_break_pos * 4
            Dim yNeckInner As Double = SpiderGeometry.NeckZ_neutral(_result.R_inner, _result) + disp
            ' With a fillet, seven flat points at the displaced neck height bridge R_inner to
            ' R_roll_start before the roll buckets.
            If _result.FilletR > 0 Then
                For fk As Integer = 0 To 6
                    Dim rF As Double = _result.R_inner + (_result.R_roll_start - _result.R_inner) * fk / 6.0
                    feaSpine.Add(New Point(mL + rF * sX, yN - yNeckInner * sZ))
                Next
            End If
            Dim zRollStart As Double = SpiderGeometry.Z_full(_result.R_roll_start, disp, _result)
            ' neckOffset is the vertical gap between the displaced neck end and the formula roll
            ' shape at R_roll_start. It is blended out so that the spine starts at the neck.
            Dim neckOffset As Double = yNeckInner - zRollStart
            Dim pitchSafe As Double = Math.Max(0.001, _result.Pitch)
            ' Averaged FEA deflection is added with its sign flipped when the first roll points
            ' down.
            Dim rollSign As Double = If(_result.FirstRollUp, 1.0, -1.0)

            ' Rest roll shape + bucketed FEA deflection + neck offset decaying over one pitch
            For Each bk In buckleBuckets
                Dim avgDefZ As Double = bk.Value.defZSum / bk.Value.n
                If Math.Abs(avgDefZ) > maxDefZ Then Continue For
                Dim zRest As Double = SpiderGeometry.Z_rolls(bk.Key, 0.0, _result)
                ' The offset fades linearly to zero over one pitch. With Pitch = 4, a bucket 2
                ' beyond R_roll_start receives half of neckOffset. Pitch is floored at 0.001 to
                ' keep the division finite.
                Dim decayOff As Double = neckOffset * Math.Max(0.0, 1.0 - (bk.Key - _result.R_roll_start) / pitchSafe)
                Dim zSpine As Double = zRest + rollSign * avgDefZ + decayOff
                feaSpine.Add(New Point(mL + bk.Key * sX, yN - zSpine * sZ))
            Next

            ' Color by average stress scaled to frame max
            Dim feaCol As Color
            If feaFrame.ElementStress.Length > 0 Then
                Dim totalStress As Double = 0.0
                For si As Integer = 0 To feaFrame.ElementStress.Length - 1 : totalStress += feaFrame.ElementStress(si) : Next
                Dim avgStress As Double = totalStress / feaFrame.ElementStress.Length
                ' The reference stress is at least 1, and the ratio is capped at 1. The colour
                ' runs from blue (0, 40, 200) at no stress toward red (220, 40, 0). For example,
                ' stressT = 0.5 gives (110, 40, 100).
                Dim sigmaRef As Double = Math.Max(1.0, feaFrame.MaxStress)
                Dim stressT As Double = Math.Min(1.0, avgStress / sigmaRef)
                Dim sR0 As Byte = CByte(Math.Min(255, CInt(stressT * 220)))
                Dim sB0 As Byte = CByte(Math.Max(0, CInt((1.0 - stressT) * 200)))
                feaCol = Color.FromRgb(sR0, 40, sB0)
            Else
                ' A frame without element stresses takes the severity colour instead.
                feaCol = sevCol
            End If

            If feaSpine.Count > 1 Then cv.Children.Add(MkPolyline(feaSpine, feaCol, 2.5, Nothing))
            cv.Children.Add(MkPolyline(rollH, Color.FromArgb(80, 100, 100, 100), 1.0, New DoubleCollection(New Double() {4, 3})))
        Else
            ' When SpiderGeometry reports an FEA field for this result, stress and possibly shape
            ' come from that field. Otherwise both come from the closed-form Z_full path below.
            Dim useGeomStarS As Boolean = SpiderGeometry.HasFEAField(_result, _params)
            ' The FEA-field shape is used only when the lip-neck position is 0, the first roll
            ' points up and there is a fillet. All other cases keep the formula shape, even with
            ' field stress.
            Dim useLip3Buckle As Boolean = useGeomStarS AndAlso _result.LipNeckPos = 0 AndAlso
                                              _result.FirstRollUp AndAlso _result.FilletR > 0
            ' Stress scale for colour normalisation; falls back to 1 when unavailable.
            Dim ssScale As Double = If(useGeomStarS, SpiderGeometry.StressScale_FEA(disp, _result, _params), 1.0)
            ' A NaN or non-positive scale would make the normalised stress meaningless, so it is
            ' replaced by 1.
            If Double.IsNaN(ssScale) OrElse ssScale <= 0 Then ssScale = 1.0

            ' Sampling starts at R_inner rather than R_roll_start, so the first samples cover the
            ' fillet and neck join.
            Dim rS As Double = _result.R_inner      ' roll axis starts at neck inner end
            Dim rO As Double = _result.R_rolls_outer

            ' World-Z at neck inner end (r=R_inner) in the current displaced state
            Dim yNeckInner As Double = SpiderGeometry.NeckZ_neutral(_result.R_inner, _result) + disp

            ' 221 nodes for line segments.
            Dim linePts(220) As Point
            ' 221 nodes give 220 drawn segments. Node li sits at rS + (rO − rS)·li/220, so with rS
            ' = 10 and rO = 32, node 110 lies at r = 21.
            Dim lineSevs(220) As Double   ' per-node stress 0-1 for colouring

            For li As Integer = 0 To 220
                Dim rPos As Double = rS + (rO - rS) * li / 220.0
                Dim yW As Double = Double.NaN
                Dim ssV As Double = 0.0
                Dim sev As Double = Double.NaN

                ' Inside R_roll_start the line stays flat at the displaced neck height and carries
                ' zero stress.
                If rPos <= _result.R_roll_start Then
                    ' Neck section follows the displaced neck inner end.
                    yW = yNeckInner
                    ssV = 0.0
                Else
                    If useGeomStarS Then
                        sev = SpiderGeometry.Stress_FEA(rPos, disp, _result, _params)
                        If Not Double.IsNaN(sev) Then ssV = Math.Min(1.0, sev / ssScale)

                        If useLip3Buckle Then
                            ' FEA-field shape, offset so it meets the neck at R_roll_start.
                            Dim z3f As Double = SpiderGeometry.Z_FEA(rPos, disp, _result, _params)
                            If Not Double.IsNaN(z3f) Then
                                Dim z3ref As Double = SpiderGeometry.Z_FEA(_result.R_roll_start, disp, _result, _params)
                                If Not Double.IsNaN(z3ref) Then
                                    ' The field shape is shifted so that it meets yNeckInner at
                                    ' R_roll_start, with the shift fading over one pitch, matching
                                    ' the FEA spine blend above.
                                    z3f += (yNeckInner - z3ref) * Math.Max(0.0, 1.0 - (rPos - _result.R_roll_start) / Math.Max(0.001, _result.Pitch))
                                End If
                                ' If Z_FEA returns NaN at rPos, yW stays NaN and the formula
                                ' fallback below supplies the point.
                                yW = z3f
                            End If
                        End If
                    End If

                    ' Standard fallback: formula shape with decaying neck offset.
                    ' yWAdj = yWp + (yNeckInner - yWp@R_roll_start) * decay
                    If Double.IsNaN(yW) Then
                        Dim yWp As Double = SpiderGeometry.Z_full(rPos, disp, _result)
                        ' Z_full is evaluated at R_roll_start with the same disp, so the offset
                        ' equals the gap at the join and vanishes one pitch further out.
                        Dim yWp_R_rs As Double = SpiderGeometry.Z_full(_result.R_roll_start, disp, _result)
                        Dim rOffAdj As Double = (yNeckInner - yWp_R_rs) * Math.Max(0.0, 1.0 - (rPos - _result.R_roll_start) / Math.Max(0.001, _result.Pitch))
                        yW = yWp + rOffAdj
                        ' Height-based fallback for stress when geometry path didn't produce it.
                        If Double.IsNaN(sev) Then
                            Dim hEff_r As Double = SpiderGeometry.H_eff_at(rPos, _result)
                            Dim z_r_0 As Double = SpiderGeometry.Z_full(rPos, 0.0, _result)
                            ' Without a field stress, the colour value is how far the point moved
                            ' from its rest height relative to the local H_eff, clamped to 1, with
                            ' the height floored at 0.001.
                            ssV = Math.Min(1.0, Math.Abs(yWp - z_r_0) / Math.Max(0.001, hEff_r))
                        End If
                    End If
                End If

                linePts(li) = New Point(mL + rPos * sX, yN - (yW * sZ))
                lineSevs(li) = ssV
            Next

            ' 3-tap smooth the stress.
            Dim lineSmooth(220) As Double
            For li As Integer = 0 To 220
                ' Indices are clamped at the ends, so node 0 averages itself twice with node 1,
                ' and node 220 averages itself twice with node 219.
                Dim p0 As Integer = Math.Max(0, li - 1) : Dim p2 As Integer = Math.Min(220, li + 1)
                lineSmooth(li) = (lineSevs(p0) + lineSevs(li) + lineSevs(p2)) / 3.0
            Next

            ' Draw per-segment line with JetColormap on smoothed stress.
            For li As Integer = 0 To 219
                ' Each segment is coloured by the mean of its two end nodes' smoothed stress.
                Dim smooth As Double = (lineSmooth(li) + lineSmooth(li + 1)) * 0.5
                Dim segCol As Color = JetColormap(smooth)
                cv.Children.Add(MkLine(linePts(li).X, linePts(li).Y,
                                        linePts(li + 1).X, linePts(li + 1).Y,
                                        New SolidColorBrush(segCol), 2.5, Nothing))
            Next
        End If

        ' ── Lip / cup profile ─────────────────────────────────────────────
        Dim lipPts As New PointCollection()
        ' The lip profile starts at the displaced outer end of the rolls and runs to R_outer.
        Dim zRollsOuter As Double = SpiderGeometry.Z_full(r.R_rolls_outer, disp, r)
        lipPts.Add(New Point(mL + r.R_rolls_outer * sX, yN - zRollsOuter * sZ))
        Dim yFlat As Double = r.LipZ - r.CupHeight
        If r.CupHeight > 0 Then
            ' A positive radial extent makes one slanted line out to the cup floor. Otherwise the
            ' cup is drawn as a vertical drop from LipZ at R_rolls_outer.
            If r.CupRadialExtent > 0.001 Then
                Dim cupOuterR As Double = r.R_rolls_outer + r.CupRadialExtent
                lipPts.Add(New Point(mL + cupOuterR * sX, yN - yFlat * sZ))
            Else
                lipPts.Add(New Point(mL + r.R_rolls_outer * sX, yN - r.LipZ * sZ))
                lipPts.Add(New Point(mL + r.R_rolls_outer * sX, yN - yFlat * sZ))
            End If

            lipPts.Add(New Point(mL + r.R_outer * sX, yN - yFlat * sZ))
        Else
            ' Without a cup, the lip runs flat at LipZ out to R_outer.
            lipPts.Add(New Point(mL + r.R_rolls_outer * sX, yN - r.LipZ * sZ))
            lipPts.Add(New Point(mL + r.R_outer * sX, yN - r.LipZ * sZ))
        End If
        cv.Children.Add(MkPolyline(lipPts, sevCol, 2.0, Nothing))

        ' ── Live neck inner tip marker ─────────────────────────────────────────
        Dim yNt As Double = yN - (SpiderGeometry.NeckZ_neutral(r.R_inner, r) + disp) * sZ
        Dim tipEl As New Ellipse() With {.Width = 8, .Height = 8, .Fill = New SolidColorBrush(Color.FromArgb(220, sevCol.R, sevCol.G, sevCol.B)), .Stroke = Brushes.White, .StrokeThickness = 1.5}
        Canvas.SetLeft(tipEl, mL + r.R_inner * sX - 4) : Canvas.SetTop(tipEl, yNt - 4)
        cv.Children.Add(tipEl)

        ' ── Live readout in right margin ──────────────────────────────────────
        Dim rdX As Double = W - labelW + 8, rdY As Double = mT
        Lbl(cv, "NOW", rdX, rdY, 10, Brushes.DimGray, True)
        ' The readout values are evaluated analytically at the current disp, even when an FEA
        ' frame is drawn.
        Dim kN_mm As Double = SpiderGeometry.Kms_at(disp, r, _params)
        Dim FN_now As Double = SpiderGeometry.F_at(disp, r, _params)
        Lbl(cv, $"x  = {disp:+0.00;-0.00} mm", rdX, rdY + 13, 10, Brushes.DimGray, False)
        Lbl(cv, $"F  = {FN_now:F4} N", rdX, rdY + 26, 10, Brushes.DimGray, False)
        Lbl(cv, $"Kms= {kN_mm:F4} N/mm", rdX, rdY + 39, 10, Brushes.DimGray, False)

        ' The small marker left of the plot shows the displacement alone at yN − disp·sZ, labelled
        ' to one decimal place.
        Dim yRef As Double = yN - (disp * sZ)
        Dim ref As New Ellipse() With {.Width = 6, .Height = 6, .Fill = New SolidColorBrush(Color.FromArgb(200, sevCol.R, sevCol.G, sevCol.B))}
        Canvas.SetLeft(ref, mL - 5) : Canvas.SetTop(ref, yRef - 3)
        cv.Children.Add(ref)
        Lbl(cv, $"{disp:+0.0;-0.0}", 2, yRef - 7, 8, New SolidColorBrush(sevCol), False)
    End Sub

#Region " FEA integration "
    Private Sub FEA_Changed(s As Object, e As RoutedEventArgs)
        ' _suppress lets code set the checkbox without running the FEA toggle logic.
        If _suppress Then Return
        _feaEnabled = chkFEA IsNot Nothing AndAlso chkFEA.IsChecked
        ' The show-both option can only be used while FEA mode is on.
        If chkFEAShowBoth IsNot Nothing Then chkFEAShowBoth.IsEnabled = _feaEnabled
        ' Re-run FEA whenever mode toggles to keep _feaResult current
        If _feaEnabled AndAlso _result.Valid Then
            ' The triangulation self-test runs every time FEA is switched on. Its text is shown in
            ' green when it starts with "OK" and in red otherwise.
            Dim triStatus As String = TriangleInterop.SelfTest()
            If tbFEAStatus IsNot Nothing Then
                tbFEAStatus.Text = $"Triangle self-test: {triStatus}"
                tbFEAStatus.Foreground = New SolidColorBrush(If(triStatus.StartsWith("OK"), Color.FromRgb(0, 160, 0), Color.FromRgb(180, 20, 20)))
            End If
            ' The sweep is started only after a passing self-test. RunFEA itself returns at once
            ' if a curve is already cached.
            If triStatus.StartsWith("OK") Then RunFEA(slDisplacement.Value)
        Else
            ' Disabling FEA mode: clear stale cache so live path renders cleanly
            _feaResult = Nothing
            ' Clearing the curve as well as the frames means that switching FEA back on starts a
            ' fresh sweep instead of hitting RunFEA's cached-curve guard.
            _feaKmsCurve = Nothing
            _feaAnimCache = Nothing
            If tbFEAStatus IsNot Nothing Then tbFEAStatus.Text = ""
            RedrawAll(slDisplacement.Value)
            RefreshPopups()
        End If
    End Sub

    Private Sub FEAOverlay_Changed(s As Object, e As RoutedEventArgs)
        ' Repaint Kms window with updated overlay checkboxes without triggering a full FEA re-run.
        If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then
            ' Only the Kms chart is repainted; the cached FEA data is reused as it stands.
            DrawKmsPopup(TryCast(_kmsWindow.Content, Canvas))
        End If
    End Sub

    Private Sub RunFEA(disp As Double)
        If Not _result.Valid Then Return
        ' Guard: already running or Kms curve already warm
        If _feaBusy OrElse _feaKmsCurve IsNot Nothing Then Return
        _feaBusy = True
        If tbFEAStatus IsNot Nothing Then
            tbFEAStatus.Text = "FEA sweep running..."
            tbFEAStatus.Foreground = New SolidColorBrush(Color.FromRgb(0, 100, 180))
        End If
        ' Params and result are read into locals before Task.Run, so the background lambda reads
        ' these locals rather than the fields.
        Dim pL = _params, rL = _result
        ' For example, X_break_pos = 5 gives a sweep from −6 to +6.
        Dim DL As Double = rL.X_break_pos * 1.2 ' sweep range: 120% of X_break_pos
        Task.Run(Sub()
                     ' ── Kms curve sweep (also produces displacement animation cache) ─
                     Dim kmsCurve As FEAKmsCurve = Nothing
                     Dim animCache As FEAAnimCache = Nothing
                     Dim kmsCurveValid As Boolean = False
                     Try
                         ' 30 half-steps = 61 disps, covers ±DL.
                         Dim halfSteps As Integer = 30
                         Dim dList = FEARunner.SweepDisp(pL, rL, DL, halfSteps)
                         ' RunFEACurveWithAnim returns the curve and fills animCache through its
                         ' ByRef argument.
                         kmsCurve = RunFEACurveWithAnim(pL, rL, dList, animCache, kmsCurveValid)
                     Catch
                         ' Any exception in the sweep is swallowed and leaves both results
                         ' Nothing, so the UI sees the same state as an empty sweep.
                         kmsCurve = Nothing : animCache = Nothing
                     End Try
                     ' Fields and controls are only touched back on the UI thread. _feaBusy is
                     ' cleared there even when the sweep failed.
                     Dispatcher.Invoke(Sub()
                                           _feaBusy = False
                                           _feaKmsCurve = kmsCurve
                                           _feaAnimCache = animCache
                                           ' The single-frame result is taken from the cache at
                                           ' the slider position at completion time, not at the
                                           ' disp passed to RunFEA.
                                           If animCache IsNot Nothing Then _feaResult = animCache.NearestFrame(slDisplacement.Value)
                                           UpdateFEAStatus()
                                           ' A sweep that ends without a valid curve shows the curve's error.
                                           If kmsCurve IsNot Nothing AndAlso Not kmsCurve.Valid AndAlso tbFEAStatus IsNot Nothing Then
                                               tbFEAStatus.Text = kmsCurve.ErrorMessage
                                               tbFEAStatus.Foreground = New SolidColorBrush(Color.FromRgb(180, 20, 20))
                                           End If
                                           RefreshPopups()
                                       End Sub)

                 End Sub)
    End Sub

    Private Sub UpdateFEAStatus()
        ' The status is updated only when a valid single-frame result exists.
        If tbFEAStatus Is Nothing OrElse _feaResult Is Nothing OrElse Not _feaResult.Valid Then Return
        ' Kms delta vs analytical
        Dim kmsDevPct As Double = If(_result.Kms > 0, (_feaResult.Kms_FEA - _result.Kms) / _result.Kms * 100, 0)
        ' The suffix prefers a valid animation cache, then a valid curve, and otherwise reports
        ' the sweep as still running.
        Dim kmsCurveStatus As String = If(_feaAnimCache IsNot Nothing AndAlso _feaAnimCache.Valid, "  curve ✓  anim ready",
                                                If(_feaKmsCurve IsNot Nothing AndAlso _feaKmsCurve.Valid, "  curve ✓", "  sweep running..."))
        tbFEAStatus.Text = $"Kms_FEA={_feaResult.Kms_FEA:F4} N/mm ({kmsDevPct:+0.0;-0.0}%){kmsCurveStatus}"
        tbFEAStatus.Foreground = New SolidColorBrush(If(Math.Abs(kmsDevPct) < 10, Color.FromRgb(0, 120, 0), Color.FromRgb(180, 80, 0)))
    End Sub

    Private Sub ShowFx_Click(s As Object, e As RoutedEventArgs)
        ' An open chart window is brought to the front instead of being duplicated. A closed
        ' window is no longer loaded, so a new one replaces it.
        If _fxWindow IsNot Nothing AndAlso _fxWindow.IsLoaded Then _fxWindow.Activate() : Return
        _fxWindow = New Window() With {.Title = "Spider — Force vs Deflection", .Width = 620, .Height = 440, .Background = New SolidColorBrush(Colors.White)}
        Dim fc As New Canvas() With {.Background = New SolidColorBrush(Colors.White), .ClipToBounds = True}
        _fxWindow.Content = fc
        ' Redrawing on both Loaded and SizeChanged makes the chart follow the window size, since
        ' drawing needs the canvas's actual dimensions.
        AddHandler _fxWindow.SizeChanged, Sub(ss, ee) DrawFxPopup(fc)
        AddHandler _fxWindow.Loaded, Sub(ss, ee) DrawFxPopup(fc)

        _fxWindow.Show()
    End Sub

    Private Sub ShowKms_Click(s As Object, e As RoutedEventArgs)
        If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then _kmsWindow.Activate() : Return
        _kmsWindow = New Window() With {.Title = "Spider — Kms(x) Stiffness vs Displacement", .Width = 620, .Height = 440, .Background = New SolidColorBrush(Colors.White)}
        Dim kc As New Canvas() With {.Background = New SolidColorBrush(Colors.White), .ClipToBounds = True}
        _kmsWindow.Content = kc
        AddHandler _kmsWindow.SizeChanged, Sub(ss, ee) DrawKmsPopup(kc)
        AddHandler _kmsWindow.Loaded, Sub(ss, ee) DrawKmsPopup(kc)
        _kmsWindow.Show()
    End Sub

    Private Sub RefreshPopups()
        If _fxWindow IsNot Nothing AndAlso _fxWindow.IsLoaded Then DrawFxPopup(TryCast(_fxWindow.Content, Canvas))
        If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then DrawKmsPopup(TryCast(_kmsWindow.Content, Canvas))
        ' The cached _surfaceMesh is discarded before Refresh3DWindow is called for the preview,
        ' so the preview is refreshed without the mesh it held before.
        If _previewWindow IsNot Nothing AndAlso _previewWindow.IsLoaded Then _surfaceMesh = Nothing : Refresh3DWindow(slDisplacement.Value)
    End Sub

#End Region

End Class
