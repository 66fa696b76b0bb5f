Imports ZenbeDor.Physics
Imports FenneLio.Data.Models
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class EdgeDesignControl
    Inherits UserControl


    ' =========================================================================
    '  LOAD EXAMPLE  populate all inputs from EdgeParams
    ' =========================================================================
    Private Sub LoadEdgeExample(ByVal p As EdgeParams)
        ' Returns before any control is touched when _initialized is False. _suppress stays set
        ' for every write below, and the Finally block clears it even if a setter throws.
        If Not _initialized Then Return
        _asmDirty = False
        _suppress = True
        Try
            SetEdgeTypeCombo(p.Type)
            ' Index 0 means the first roll goes up and index 1 means it goes down; the same flag
            ' picks the sign of the roll and pleat shapes in SurroundSectionWorld.
            cbFirstRoll.SelectedIndex = If(p.FirstRollUp, 0, 1)

            ' The text boxes hold rounded values, and later reads parse this text back. For
            ' example, an ID of 165.27 is shown and read back as 165.3.
            tbID.Text = p.ID.ToString("F1")
            tbOD.Text = p.OD.ToString("F1")
            tbInnerLip.Text = p.InnerLip.ToString("F1")
            tbOuterLip.Text = p.OuterLip.ToString("F1")

            tbSafetyPct.Text = p.SafetyPct.ToString("F0")
            ' The text box and the slider get the same value, so both show the example's safety
            ' percentage.
            slSafetyPct.Value = p.SafetyPct

            SetNPleatCountCombo(p.N_pleats)
            tbR2Rad.Text = p.R2Rad.ToString("F2")
            tbR2Ctr.Text = p.R2Ctr.ToString("F2")
            tbTriHpp.Text = p.H_pp.ToString("F2")

            tbT.Text = p.T.ToString("F2")
            tbE.Text = p.E.ToString("F2")
            tbEta.Text = p.Eta.ToString("F3")
            tbNu.Text = p.Nu.ToString("F2")
            tbRho.Text = p.Rho.ToString("F0")

            tbCbrkPos.Text = p.C_break_pos.ToString("F3")
            tbCbrkNeg.Text = p.C_break_neg.ToString("F3")
            tbK2Scale.Text = p.K2_scale.ToString("F2")

            SetNRollCountCombo(p.N_rolls)
            tbCenterFlat.Text = p.CenterFlat.ToString()
            ' Any PleatProfile or NRollProfile other than 1 falls back to index 0.
            If cbPleatProfile IsNot Nothing Then cbPleatProfile.SelectedIndex = If(p.PleatProfile = 1, 1, 0)
            If cbNRollProfile IsNot Nothing Then cbNRollProfile.SelectedIndex = If(p.NRollProfile = 1, 1, 0)

            ' Row visibility and material availability are set after the values, from the
            ' example's type, so only the rows for that type stay visible.
            UpdateRowVisibility(p.Type)
            SyncMaterialCombo(p)
            UpdateMaterialAvailability(p.Type)
        Finally
            _suppress = False
        End Try
        ' Sits outside the Try, so it runs only if every step above succeeded, and it runs once
        ' with _suppress already cleared.
        CalculateAll()
    End Sub

    ' =========================================================================
    '  SHOW / HIDE INPUT ROWS BASED ON TYPE
    ' =========================================================================
    Private Sub UpdateRowVisibility(ByVal t As Integer)
        ' Each row is switched by the surround type alone: 3 shows the pleat rows and first-roll
        ' choice, 6 shows the roll count, 5 and 6 show the centre-flat row, and 4 shows the
        ' tri-radius inputs.
        If Not _initialized Then Return
        rowFirstRoll.Visibility = If(t = 3, Visibility.Visible, Visibility.Collapsed)
        ' The first-roll combo is also disabled outside type 3, not only hidden.
        cbFirstRoll.IsEnabled = (t = 3)
        rowPleats.Visibility = If(t = 3, Visibility.Visible, Visibility.Collapsed)
        If rowPleatProfile IsNot Nothing Then rowPleatProfile.Visibility = If(t = 3, Visibility.Visible, Visibility.Collapsed)
        rowNRolls.Visibility = If(t = 6, Visibility.Visible, Visibility.Collapsed)
        rowNRollProfile.Visibility = Visibility.Collapsed   ' revision: no curvature UI for N-roll
        rowCF.Visibility = If(t = 5 OrElse t = 6, Visibility.Visible, Visibility.Collapsed)
        ' The peak height is hidden for types 2 and 4 because SurroundSectionWorld builds type 2
        ' as a flat line and type 4 from arc radii, so neither reads Hpp.
        borderHpp.Visibility = If(t = 2 OrElse t = 4, Visibility.Collapsed, Visibility.Visible)
        borderTriRadius.Visibility = If(t = 4, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub DrawAll(ByVal x_disp As Double)
        If Not _initialized Then Return
        ' Mode 1 draws the whole assembly on the main canvas. Any other mode draws the surround
        ' twice: at rest on the static canvas and at x_disp on the main canvas.
        If _designMode = 1 Then
            ' In a single-line If, both colon-separated statements depend on the Nothing check, so
            ' the clear and the draw are skipped together.
            If MainDrawCanvas IsNot Nothing Then MainDrawCanvas.Children.Clear() : DrawAssembly(MainDrawCanvas, x_disp, True)
            Refresh3DWindow(x_disp)
        Else
            If StaticDrawCanvas IsNot Nothing Then StaticDrawCanvas.Children.Clear() : DrawEdge(StaticDrawCanvas, 0, True)
            If MainDrawCanvas IsNot Nothing Then MainDrawCanvas.Children.Clear() : DrawEdge(MainDrawCanvas, x_disp, False)
            Refresh3DWindow(x_disp)
        End If
    End Sub

    Private Sub Section_Changed(s As Object, e As RoutedEventArgs)
        ' Uses IsLoaded rather than _initialized, so clicks that arrive before the control is
        ' loaded are ignored.
        If Not IsLoaded Then Return
        ' An unchecked box or a missing secFull both give a half section.
        _sectionFull = (secFull IsNot Nothing AndAlso secFull.IsChecked.GetValueOrDefault())
        ' Only the assembly view uses this flag, so the edge view is not redrawn here.
        If _designMode = 1 Then DrawAll(0)
    End Sub

    ' =========================================================================
    '  DRAW CONE
    ' =========================================================================
    Private Sub DrawCone(ByVal cvs As Canvas, ByVal staticMode As Boolean)
        Dim W As Double = cvs.ActualWidth
        Dim H As Double = cvs.ActualHeight
        ' Canvases smaller than 40 px on either side get nothing drawn.
        If W < 40 OrElse H < 40 Then Return

        Dim OD As Double = ParseSafe(tbID, 165)              ' hole: the ID of the joint from the edge to the rim
        Dim VcId As Double = ParseSafe(tbConeVCID, 38)
        ' With an empty or unreadable depth box, the depth defaults to a quarter of the diameter.
        Dim H_from_ID As Double = ParseSafe(tbConeDepth, OD / 4)
        Dim Curv As Double = If(slConeCurv IsNot Nothing, slConeCurv.Value, 0)
        Dim cProf As Integer = If(cbConeProfile IsNot Nothing, cbConeProfile.SelectedIndex, 0)

        ' A hole no larger than the voice coil leaves no cone slope, so nothing is drawn.
        If OD <= VcId Then Return
        Dim radOut As Double = OD / 2
        Dim radIn As Double = VcId / 2
        Dim pad As Double = 40
        ' The scale is the smaller of the width fit for the radius and the height fit for the
        ' depth. For example, W 400, H 300, OD 165 and depth 41.25 give 320/82.5 = 3.88 and
        ' 220/41.25 = 5.33, so 3.88 is used.
        Dim sc As Double = (W - 2 * pad) / radOut
        sc = Math.Min(sc, (H - 2 * pad) / Math.Max(H_from_ID, 1))
        ' The axis sits at the left padding and depth 0 sits at the bottom padding, so only one
        ' half of the cone is drawn, growing rightward and upward.
        Dim lx As Double = pad
        Dim ly As Double = H - pad

        ' Cone as (rAxis, depth below ID)
        Dim pts As New PointCollection()
        Const N As Integer = 40
        For ri = 0 To N
            Dim t As Double = CDbl(ri) / CDbl(N)
            Dim rad As Double = radIn + (radOut - radIn) * t
            ' The straight cone falls linearly from full depth at the voice coil (t = 0) to 0 at
            ' the rim (t = 1).
            Dim dpB As Double = H_from_ID * (1 - t)
            Dim dp As Double = dpB
            Select Case cProf
                Case 1   ' Parabolically curved
                    ' A sine bulge, zero at both ends, is added to the straight line; its peak at
                    ' t = 0.5 is 0.4·Curv·depth.
                    dp = dpB + Curv * H_from_ID * 0.4 * Math.Sin(Math.PI * t)
                Case 2   ' Elliptically curved
                    ' The exponent is 1/(1+3·Curv), with negative Curv treated as 0. Curv 0 gives
                    ' the straight line, while Curv 1 gives t^0.25, so at t = 0.5 the depth is
                    ' only 0.16 of full.
                    dp = H_from_ID * (1 - Math.Pow(t, 1 / (1 + 3 * Math.Max(0, Curv))))
            End Select
            Dim px As Double = lx + rad * sc
            ' Canvas y grows downward, so depth is subtracted from the baseline.
            Dim py As Double = ly - dp * sc
            pts.Add(New Point(px, py))
        Next
        Dim pl As New Shapes.Polyline() With {.Points = pts}
        pl.Stroke = New SolidColorBrush(Color.FromRgb(&H1A, &H56, &HA0))
        pl.StrokeThickness = 2
        cvs.Children.Add(pl)

        ' Center axis
        Dim axL As New Shapes.Line()
        axL.X1 = lx : axL.Y1 = pad * 0.5 : axL.X2 = lx : axL.Y2 = H - pad * 0.5
        axL.Stroke = New SolidColorBrush(Color.FromRgb(&HC0, &HCC, &HDC))
        axL.StrokeThickness = 1
        axL.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        cvs.Children.Add(axL)

        ' The dust cap is drawn only in static mode. It runs from the voice coil radius (height
        ' depth + DustH) out to rDust (height depth), and rDust is capped at the cone radius.
        If staticMode AndAlso tbDustDia IsNot Nothing Then
            Dim DustDia As Double = ParseSafe(tbDustDia, 42)
            Dim DustH As Double = ParseSafe(tbDustHeight, 8)
            Dim rDust As Double = Math.Min(DustDia / 2, radOut)
            Dim dpTop As Double = H_from_ID
            Dim DS As New PointCollection()
            For ri = 0 To 20
                Dim s As Double = ri / 20
                Dim rad As Double = radIn + (rDust - radIn) * s
                Dim dp As Double = dpTop + DustH * Math.Sin((Math.PI / 2) * (1.0 - s))
                DS.Add(New Point(lx + rad * sc, ly - dp * sc))
            Next
            Dim plD As New Shapes.Polyline() With {.Points = DS}
            plD.Stroke = New SolidColorBrush(Color.FromRgb(&H8A, &H6A, &H1A))
            plD.StrokeThickness = 1.5
            cvs.Children.Add(plD)
        End If

        If staticMode Then
            Dim tb As New TextBlock() With {.Text = $"Cone OD {OD:F0}   VC {VcId:F0}   Depth {H_from_ID:F0} mm",
                .FontSize = 11, .Foreground = New SolidColorBrush(Color.FromRgb(&H55, &H66, &H77))}
            Canvas.SetLeft(tb, lx)
            Canvas.SetTop(tb, H - 20)
            cvs.Children.Add(tb)
        End If
    End Sub

    ' The surround section at the centreline, x from 0 to the roll width aw.
    ' Used for both the FEA field and the mass.
    Private Function SurroundSectionWorld(ByVal p As EdgeParams, ByVal aw As Double, ByVal Hpp As Double) As List(Of Point)
        Dim pts As New List(Of Point)()
        Select Case p.Type
            Case 2
                ' Type 2 is a flat strip from 0 to aw.
                pts.Add(New Point(0, 0))
                pts.Add(New Point(aw, 0))
            Case 4
                ' Type 4 relies on the tri-radius geometry kept in _edgeResult from the last
                ' calculation. Without a valid result it falls back to the flat strip.
                If _edgeResult IsNot Nothing AndAlso _edgeResult.TR.IsValid Then
                    Dim tr As TriRadiusGeometry = _edgeResult.TR
                    pts.Add(New Point(0, 0))
                    Dim arcs As New List(Of List(Of Point))()
                    arcs.Add(SampleArcCW(tr.C1x, tr.C1y, tr.R1, 0, 0, tr.J1x, tr.J1y, 60))
                    ' The middle arc takes its radius from p.R2Rad, while the outer two take R1
                    ' and R3 from the stored geometry.
                    arcs.Add(SampleArcCW(tr.C2x, tr.C2y, p.R2Rad, tr.J1x, tr.J1y, tr.J2x, tr.J2y, 60))
                    arcs.Add(SampleArcCW(tr.C3x, tr.C3y, tr.R3, tr.J2x, tr.J2y, aw, 0, 60))
                    ' Each arc begins at the previous arc's end point, so its first sample is
                    ' skipped to avoid duplicate points.
                    For Each arc As List(Of Point) In arcs
                        For i = 1 To arc.Count - 1
                            pts.Add(arc(i))
                        Next
                    Next
                Else
                    pts.Add(New Point(0, 0))
                    pts.Add(New Point(aw, 0))
                End If
            Case 5, 6
                ' Type 6 uses at least 2 rolls and type 5 always uses 2; a negative centre flat is
                ' treated as 0.
                pts = MultiRollSection(If(p.Type = 6, Math.Max(2, p.N_rolls), 2), aw, Math.Max(0, p.CenterFlat), Hpp)
            Case 3
                Dim nP As Integer = Math.Max(1, p.N_pleats)
                Dim hh As Double = Hpp / 2
                Dim sgn As Double = If(p.FirstRollUp, 1.0, -1.0)
                ' Each pleat takes aw/nP of the width, and successive pleats alternate in sign.
                ' For example, aw 20, two pleats and Hpp 4 with the first roll up give (0,0) (5,2)
                ' (10,0) (15,-2) (20,0).
                Dim pitch As Double = aw / nP
                pts.Add(New Point(0, 0))
                If p.PleatProfile = 1 AndAlso hh > 0.01 Then
                    Dim half As Double = pitch / 2
                    ' This is the radius of the circle through both pleat ends that rises hh at
                    ' mid-pitch. For example, half 5 and hh 2 give (25+4)/4 = 7.25. The hh > 0.01
                    ' guard keeps the division from blowing up.
                    Dim rArc As Double = (half * half + hh * hh) / (2 * hh)
                    Dim a0 As Double = Math.Atan2(rArc - hh, half)
                    Dim a1 As Double = Math.PI - a0
                    For k = 0 To nP - 1
                        Dim alt As Double = If((k And 1) = 0, 1.0, -1.0)
                        For j = 1 To 16
                            ' The angle sweeps from a1 to a0, so x runs from the pleat start to
                            ' its end and y peaks at hh at π/2. j starts at 1 because the start
                            ' point is already in the list.
                            Dim ang As Double = a1 + (a0 - a1) * j / 16
                            pts.Add(New Point(k * pitch + half + rArc * Math.Cos(ang), sgn * alt * (hh - rArc + rArc * Math.Sin(ang))))
                        Next
                    Next
                Else
                    For k = 0 To nP - 1
                        Dim alt As Double = If((k And 1) = 0, 1.0, -1.0)
                        pts.Add(New Point(k * pitch + pitch / 2, sgn * alt * hh))
                        pts.Add(New Point((k + 1) * pitch, 0))
                    Next
                End If
            Case Else
                ' Type 1 always bows downward; other types follow the first-roll choice.
                Dim sgn As Double = If(p.Type = 1 OrElse Not p.FirstRollUp, -1.0, 1.0)
                For i = 0 To 80
                    Dim x As Double = aw * i / 80
                    pts.Add(New Point(x, sgn * ArcHalfWave(x, aw, Hpp) * Hpp))
                Next
        End Select
        Return pts
    End Function

    ' =========================================================================
    '  ASSEMBLY SECTIONS  cone, surround and dust cap in world coordinates (mm)
    ' =========================================================================
    Private Function BuildAssemblySections(ByVal xd As Double, ByVal dyn As Boolean) As AsmSections
        Dim prof As New ArcProfile()
        Dim sec As New AsmSections()
        ' BuildParams may return Nothing, and then no section is built.
        Dim p As EdgeParams = BuildParams()
        If p Is Nothing Then Return Nothing
        sec.EdgeParameters = p
        ' The roll width is half the OD-ID difference. For example, OD 200 and ID 165 give 17.5
        ' mm; a width of zero or less aborts.
        Dim aw As Double = (p.OD - p.ID) / 2
        If aw <= 0 Then Return Nothing

        ' The peak height comes from the last edge result, or 10 mm when none exists.
        sec.HighPassPoint = If(_edgeResult IsNot Nothing, _edgeResult.H_pp, 10.0)
        Dim Hpp As Double = sec.HighPassPoint
        ' The cone's outer diameter is taken to be the surround's ID, so the cone ends where the
        ' surround begins.
        Dim coneOD As Double = p.ID
        Dim vcID As Double = ParseSafe(tbConeVCID, 38)
        prof.Amplitude = ParseSafe(tbConeDepth, coneOD / 4)
        Dim neckH As Double = ParseSafe(tbNeckH, 2)
        prof.Thickness = ParseSafe(tbConeT, 0.5)
        prof.Shape = If(slConeCurv IsNot Nothing, slConeCurv.Value, 0)
        prof.Mode = If(cbConeProfile IsNot Nothing, cbConeProfile.SelectedIndex, 0)
        Dim dProf As Integer = If(cbDustProfile IsNot Nothing, cbDustProfile.SelectedIndex, 1)
        ' With an empty or unreadable dust box, the dust cap diameter defaults to twice the voice
        ' coil ID.
        Dim dustDia As Double = ParseSafe(tbDustDia, 2 * vcID)
        Dim dustH As Double = ParseSafe(tbDustHeight, 8)
        Dim dustT As Double = ParseSafe(tbDustT, 0.3)
        Dim dustLip As Double = ParseSafe(tbDustLip, 2)
        Dim sandwich As Boolean = chkSandwich IsNot Nothing AndAlso chkSandwich.IsChecked.GetValueOrDefault()
        Dim backT As Double = ParseSafe(tbDustBackT, 3)

        sec.ConeOD = coneOD
        sec.VoiceCoilInnerDiameter = vcID
        sec.Depth = prof.Amplitude
        sec.ConeT = prof.Thickness
        sec.NeckH = neckH
        sec.DustDia = dustDia
        sec.DustH = dustH
        sec.DustT = dustT
        sec.BackT = backT
        sec.DProf = dProf
        sec.Sandwich = sandwich

        prof.RangeStart = vcID / 2
        prof.RangeEnd = coneOD / 2
        Dim rOut As Double = p.OD / 2
        If prof.RangeEnd <= prof.RangeStart Then Return Nothing

        ' Only the dynamic build moves parts by xd; the static build ignores it.
        Dim shift As Double = If(dyn, xd, 0)
        prof.Curve = AddressOf prof.Evaluate
        Dim offset As Func(Of Double, Double, Point) = AddressOf prof.OffsetPoint

        ' Cone: neck, then the cone profile from the voice coil to the rim
        sec.ConeCl.Add(New Point(prof.RangeStart, -prof.Amplitude - neckH + shift))
        sec.ConeCl.Add(New Point(prof.RangeStart, -prof.Amplitude + shift))
        Const nCone As Integer = 48
        For i = 0 To nCone
            Dim r As Double = prof.RangeStart + (prof.RangeEnd - prof.RangeStart) * i / nCone
            sec.ConeCl.Add(New Point(r, prof.Curve(r) + shift))
        Next

        ' The rim angle is the slope over the last 2% of the cone span. Only the sandwich back
        ' plate of a flat cap uses it.
        Dim dr As Double = (prof.RangeEnd - prof.RangeStart) * 0.02
        Dim yNear As Double = prof.Curve(prof.RangeEnd - dr)
        Dim edgeAng As Double = Math.Atan2(prof.Curve(prof.RangeEnd) - yNear, dr)

        ' Inner lip: follows the cone inwards for the lip length
        Dim rStart As Double = Math.Min(prof.RangeEnd, rOut - 2)
        Dim lipLen As Double = p.InnerLip
        Dim lip As New List(Of Point)()
        Dim rr As Double = rStart
        Dim acc As Double = 0
        ' The step is 1/200 of the cone span, but never below 0.05 mm.
        Dim stepR As Double = Math.Max((prof.RangeEnd - prof.RangeStart) / 200, 0.05)
        lip.Add(offset(rr, p.T / 2))
        ' Walks inward along the cone, adding arc length, until the lip length is reached or the
        ' next step would pass the voice coil radius. Each point is offset half the surround
        ' thickness from the cone.
        While acc < lipLen AndAlso rr - stepR > prof.RangeStart
            Dim rNext As Double = rr - stepR
            Dim dy As Double = prof.Curve(rNext) - prof.Curve(rr)
            acc += Math.Sqrt(stepR * stepR + dy * dy)
            rr = rNext
            lip.Add(offset(rr, p.T / 2))
        End While
        ' The lip is added in reverse, so SurrRest runs outward: lip points first, then roll
        ' points, then one outer-lip point. ComputeAssemblyMasses slices SurrRest on that layout.
        For i = lip.Count - 1 To 0 Step -1
            sec.SurrRest.Add(lip(i))
        Next
        Dim lipCount As Integer = lip.Count
        sec.LipCountRest = lipCount
        Dim y0 As Double = lip(0).Y
        Dim x0 As Double = lip(0).X

        ' Roll: stretched from the lip end to the outer radius
        Dim surr As List(Of Point) = SurroundSectionWorld(p, aw, Hpp)
        For i = 1 To surr.Count - 1
            Dim f As Double = surr(i).X / aw
            ' The roll's x is stretched from [0, aw] onto [x0, rOut]. Its y gets the lip height y0
            ' added, tapering to 0 at the outer edge. For example, at f = 0.5 the point is halfway
            ' across and raised by y0/2. Index 0 is skipped because it coincides with lip(0).
            sec.SurrRest.Add(New Point(x0 + (rOut - x0) * f, surr(i).Y + y0 * (1 - f)))
        Next
        sec.NSmRest = surr.Count - 1
        ' The outer lip is a flat segment at height 0 from rOut out to rOut plus OuterLip.
        sec.SurrRest.Add(New Point(rOut + p.OuterLip, 0))

        sec.FeaSucceeded = False
        Dim fx As Double() = Nothing
        Dim fy As Double() = Nothing
        Dim fs As Double() = Nothing
        ' FEA is tried only in dynamic mode with a valid edge result that has an FEA field. When
        ' Section_FEA returns True, fx, fy and fs are read below as the section heights and
        ' stresses.
        If dyn AndAlso _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid AndAlso EdgeGeometry.HasFEAField(p, _edgeResult) AndAlso EdgeGeometry.Section_FEA(xd, _edgeResult, p, fx, fy, fs) Then
            sec.FeaSucceeded = True
            sec.SScale = EdgeGeometry.StressScale_FEA(xd, _edgeResult, p)
            ' A NaN or non-positive stress scale becomes 1, so the division below stays finite.
            If Double.IsNaN(sec.SScale) OrElse sec.SScale <= 0 Then sec.SScale = 1
        End If

        If sec.FeaSucceeded Then
            ' Lip points move rigidly with the cone shift and carry zero stress.
            For i = 0 To lipCount - 1
                sec.SurrCl.Add(New Point(sec.SurrRest(i).X, sec.SurrRest(i).Y + shift))
                sec.SurrS.Add(0)
            Next
            sec.LipCount = lipCount
            ' Roll points are spaced evenly by index across x0 to rOut; only fy and fs are taken
            ' from the FEA arrays.
            Dim nSeg As Double = Math.Max(1, fx.Length - 1)
            For i = 1 To fx.Length - 1
                Dim f As Double = i / nSeg
                sec.SurrCl.Add(New Point(x0 + f * (rOut - x0), fy(i) + y0 * (1 - f)))
                ' Stress is divided by the scale and clamped to 0..1. For example, fs 3 with a
                ' scale of 2 gives 1.
                sec.SurrS.Add(Math.Max(0, Math.Min(1, fs(i) / sec.SScale)))
            Next
            sec.SurrCl.Add(New Point(rOut + p.OuterLip, 0))
            sec.SurrS.Add(0)
        Else
            sec.LipCount = lipCount
            ' Without FEA, the rest shape is shifted as a whole and every stress is 0.
            For Each pt As Point In sec.SurrRest
                sec.SurrCl.Add(New Point(pt.X, pt.Y + shift))
                sec.SurrS.Add(0)
            Next
        End If

        ' Dust cap
        Dim rDust As Double = Math.Min(dustDia / 2, prof.RangeEnd - 0.5)
        sec.RDust = rDust
        ' The cap starts at the cone height under its rim, plus any shift.
        Dim yCap As Double = prof.Curve(rDust) + shift
        Select Case dProf
            Case 0
                For i = 0 To 30
                    Dim u As Double = i / 30
                    Dim x As Double = rDust * (1 - u)
                    ' A parabola runs from the rim (x = rDust, height yCap) to the axis, where it
                    ' is dustH below yCap.
                    sec.CapCl.Add(New Point(x, yCap - dustH * (1 - x / rDust * (x / rDust))))
                Next
            Case 2
                sec.CapCl.Add(New Point(rDust, yCap))
                sec.CapCl.Add(New Point(0, yCap))
                If sandwich Then
                    ' The back plate sits half the cap thickness plus half its own thickness below
                    ' the cap. Its outer end is pulled in by backT·|tan(edgeAng)|; for example, 3
                    ' mm at a 30° rim gives 1.73 mm.
                    sec.CapBackCl = New List(Of Point) From {
                        New Point(rDust - backT * Math.Abs(Math.Tan(edgeAng)), yCap - dustT / 2 - backT / 2),
                        New Point(0, yCap - dustT / 2 - backT / 2)}
                End If
            Case Else
                Dim cap As New List(Of Point)()
                Dim rc As Double = rDust
                Dim accCap As Double = 0
                Dim stepC As Double = Math.Max((prof.RangeEnd - prof.RangeStart) / 200, 0.05)
                cap.Add(offset(rc, dustT / 2))
                ' The glue lip walks outward along the cone from the cap radius until dustLip of
                ' arc length is covered, stopping before the cone rim. Its points are offset half
                ' the cap thickness.
                While accCap < dustLip AndAlso rc + stepC < prof.RangeEnd
                    Dim rNext As Double = rc + stepC
                    Dim dy As Double = prof.Curve(rNext) - prof.Curve(rc)
                    accCap += Math.Sqrt(stepC * stepC + dy * dy)
                    rc = rNext
                    cap.Add(offset(rc, dustT / 2))
                End While
                If shift <> 0 Then
                    For i = 0 To cap.Count - 1
                        cap(i) = New Point(cap(i).X, cap(i).Y + shift)
                    Next
                End If
                Dim xe As Double = cap(0).X
                Dim ye As Double = cap(0).Y
                ' The dome is a sphere through the lip's inner point (xe, ye) that rises hd at the
                ' axis. Clamping hd to at most xe keeps d0 ≥ 0, so the dome is never more than a
                ' hemisphere. For example, xe 20 and hd 8 give d0 21 and a radius of 29.
                Dim hd As Double = Math.Max(0.1, Math.Min(dustH, xe))
                Dim d0 As Double = (xe * xe - hd * hd) / (2 * hd)
                Dim rSph As Double = d0 + hd
                Dim yc As Double = ye - d0
                ' The lip is added outer to inner, then the dome from xe toward the axis; i starts
                ' at 1 because x = xe is already in the list.
                For i = cap.Count - 1 To 0 Step -1
                    sec.CapCl.Add(cap(i))
                Next
                For i = 1 To 30
                    Dim x As Double = xe * (1 - i / 30)
                    sec.CapCl.Add(New Point(x, yc + Math.Sqrt(Math.Max(0, rSph * rSph - x * x))))
                Next
        End Select
        Return sec
    End Function

    Private Function ComputeAssemblyMasses(ByVal sec As AsmSections) As AsmMasses
        If sec Is Nothing OrElse sec.EdgeParameters Is Nothing Then Return Nothing
        If sec.SurrRest Is Nothing OrElse sec.SurrRest.Count < 2 Then Return Nothing
        Dim p As EdgeParams = sec.EdgeParameters

        ' Mass in grams of a polyline shell rotated about the axis (mm, kg/m3)
        Dim shellMass = Function(cl As List(Of Point), tmm As Double, rho As Double) As Double
                            If cl Is Nothing Then Return 0
                            Dim sum As Double = 0
                            For i = 0 To cl.Count - 2
                                Dim rMid As Double = (cl(i).X + cl(i + 1).X) / 2
                                Dim len As Double = Math.Sqrt((cl(i + 1).X - cl(i).X) ^ 2 + (cl(i + 1).Y - cl(i).Y) ^ 2)
                                sum += 2 * Math.PI * rMid * len * tmm * rho
                            Next
                            Return sum * 0.000000001 * 1000
                        End Function

        Dim m As New AsmMasses()
        Dim rhoCone As Double = ParseSafe(tbConeRho, 450)
        Dim rhoDust As Double = ParseSafe(tbDustRho, 450)
        Dim rhoBack As Double = ParseSafe(tbDustBackRho, 48)
        m.MCone = shellMass(sec.ConeCl, sec.ConeT, rhoCone)
        m.MDust = shellMass(sec.CapCl, sec.DustT, rhoDust)
        If sec.DProf = 2 AndAlso sec.Sandwich Then
            ' Only radii and length count for the mass, so the back plate is taken as a flat disc
            ' at height 0 from the cap radius to the axis.
            Dim back As New List(Of Point) From {New Point(sec.RDust, 0), New Point(0, 0)}
            m.MDust += shellMass(back, sec.BackT, rhoBack)
        End If
        ' The roll slice starts at the last lip point and ends at the point at rOut, so the joint
        ' segment is counted once, in the roll.
        Dim roll As New List(Of Point)(sec.SurrRest.GetRange(sec.LipCountRest - 1, sec.NSmRest + 1))
        m.MRoll = shellMass(roll, p.T, p.Rho)
        Dim lipIn As New List(Of Point)(sec.SurrRest.GetRange(0, sec.LipCountRest))
        ' The last two points of SurrRest form the outer lip.
        Dim lipOut As New List(Of Point) From {sec.SurrRest(sec.SurrRest.Count - 2), sec.SurrRest(sec.SurrRest.Count - 1)}
        m.InnerLipMass = shellMass(lipIn, p.T, p.Rho)
        m.MLipOut = shellMass(lipOut, p.T, p.Rho)
        m.MSurr = m.MRoll + m.InnerLipMass + m.MLipOut
        ' The surround mass is also kept in _lastSurrMassG for use outside this function.
        _lastSurrMassG = m.MSurr
        m.VoiceCoilMass = ParseSafe(tbVCMass, 2.5)
        ' Half the roll counts toward the moving mass. The outer lip is left out, and MDust is
        ' kept out of the diaphragm mass but counts in mms.
        m.MDiaphragm = m.MCone + m.InnerLipMass + 0.5 * m.MRoll
        Dim mms As Double = m.MCone + m.VoiceCoilMass + m.InnerLipMass + 0.5 * m.MRoll + m.MDust
        ' FoHz is set only when there is a valid result with positive Kms and mms above 0.001. It
        ' grows with the square root of Kms/mms, so four times Kms doubles it.
        If _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid AndAlso _edgeResult.Kms > 0 AndAlso mms > 0.001 Then
            m.FoHz = 159.155 * Math.Sqrt(_edgeResult.Kms / mms)
        End If
        Return m
    End Function

    Private Function MakeFeed(ByVal mm As AsmMasses) As EdgeFeedData
        Dim fd As New EdgeFeedData()
        ' A Nothing mass record yields an empty feed.
        If mm Is Nothing Then Return fd
        fd.DiaphragmMassG = mm.MDiaphragm
        fd.DustCapMassG = mm.MDust
        Dim sm As SurroundMaterial = SelectedSurroundMaterial()
        ' Each material field is filled only when a material is selected.
        If sm IsNot Nothing Then fd.SurroundFamily = CardFamily(sm.Nu, sm.E)
        Dim cm As ConeMaterial = SelectedPartMaterial(cbConeMaterial)
        If cm IsNot Nothing Then fd.ConeClass = cm.Category
        Dim dm As ConeMaterial = SelectedPartMaterial(cbDustMaterial)
        If dm IsNot Nothing Then fd.DustCapClass = dm.Category
        fd.FoHz = mm.FoHz
        ' The feed counts as valid only when a resonance was computed.
        fd.Valid = mm.FoHz > 0
        Return fd
    End Function

    Private Sub RaiseAssemblyFeed()
        If Not _initialized Then Return
        Try
            ' The rest geometry (no shift, no FEA) is used, so the masses passed on do not depend
            ' on the current displacement.
            Dim sec As AsmSections = BuildAssemblySections(0, False)
            If sec Is Nothing Then Return
            Dim mm As AsmMasses = ComputeAssemblyMasses(sec)
            If mm Is Nothing Then Return
            ' The event is raised only when both the sections and the masses exist. Any exception
            ' is caught and discarded, so in that case no event is raised.
            RaiseEvent DesignComputed(MakeFeed(mm))
        Catch ex As Exception
        End Try
    End Sub
End Class
