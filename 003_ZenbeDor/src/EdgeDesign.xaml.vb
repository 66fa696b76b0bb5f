Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Media3D
Imports ZenbeDor.Physics
Imports FenneLio.Data.Models  ' contains SurroundMaterial

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ' ─────────────────────────────────────────────────────────────────────────
    '  FIELDS
    ' ─────────────────────────────────────────────────────────────────────────
    Private _edgeResult As EdgeResult

    ''' <summary>
    ''' Re-entrancy guard. Handlers that write to other controls set it first, so the change events
    ''' those writes raise return early instead of recalculating part way through an update.
    ''' </summary>
    Private _suppress As Boolean
    ''' <summary>
    ''' While this is false, the input, selection and resize handlers return at once, so nothing is
    ''' calculated or drawn before the panel is ready.
    ''' </summary>
    Private _initialized As Boolean
    Private _designMode As Integer   ' 0 = empirical, 1 = DataDriven
    ''' <summary>
    ''' EdgeType_Changed clears this flag because a change of edge type always re-sizes the layout.
    ''' </summary>
    Private _asmDirty As Boolean   ' true = layout changed, spacing not yet redispersed

    ''' <summary>
    ''' Double-clicking the displacement slider stops this timer before resetting, so a running
    ''' animation can't immediately overwrite the zero position.
    ''' </summary>
    Private _animTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Current displacement in mm used for drawing. A canvas resize redraws at this value so the
    ''' shown position survives the re-layout.
    ''' </summary>
    Private _animX As Double

    Private Const AngularSegmentCount As Integer = 80
    Private Const CardRubberNuGate As Double = 0.45


    ' ─────────────────────────────────────────────────────────────────────────
    '  DISPLACEMENT LIMIT HELPERS
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Displacement at which F = 50% Fhp, taking into account any measured hysteresis data.
    ''' </summary>
    Private Function XC50Pos(r As EdgeResult) As Double
        ' With measured data, the push-side curve decides the limit. A non-positive result from
        ' XCfromCurve falls through to the computed values below.
        If r.UsingData AndAlso r.PushKms IsNot Nothing Then
            Dim x As Double = EdgeGeometry.XCfromCurve(r.PushKms, 0.5, False)
            If x > 0 Then Return x
        End If
        ' XC50 is one value shared by both sides; only the fallback differs. For example, XC50 = 0
        ' with Xmax_pos = 3.2 gives 3.2.
        Return If(r.XC50 > 0, r.XC50, r.Xmax_pos)
    End Function

    ''' <summary>XC50 on negative (pull) side.</summary>
    Private Function XC50Neg(r As EdgeResult) As Double
        ' Mirror of XC50Pos using the pull curve. The value returned is a positive magnitude, so
        ' callers negate it to place it on the axis.
        If r.UsingData AndAlso r.PullKms IsNot Nothing Then
            Dim x As Double = EdgeGeometry.XCfromCurve(r.PullKms, 0.5, False)
            If x > 0 Then Return x
        End If
        Return If(r.XC50 > 0, r.XC50, r.Xmax_neg)
    End Function

    ''' <summary>
    ''' Builds a fresh functional linear-map closure pair (mx, my) from the
    ''' canvas working rectangle and the data ranges.
    ''' mx maps displacement → pixel X.  my maps force → pixel Y.
    ''' </summary>
    Private Sub PopupFrame(cv As Canvas, xLo As Double, xHi As Double, yLo As Double, yHi As Double, yLabel As String, yFmt As String, ByRef mx As Func(Of Double, Double), ByRef my As Func(Of Double, Double))
        ' Callers must keep XMax > XMin and YMax > YMin or the maps divide by zero. The draw
        ' routines guarantee this: the x bounds are at least 0.5 mm from zero or a positive data
        ' extent, and the y ranges are padded away from zero.
        Dim cw As Double = cv.ActualWidth
        Dim ch As Double = cv.ActualHeight

        ' Plot margins are 56 px left for tick labels, 14 right, 16 top and 30 bottom for the axis
        ' title. All hard-coded positions below (53/59 tick stubs, ch - 30 verticals) depend on
        ' these.
        Dim PlotWidth As Double = cw - 56 - 14
        Dim PlotHeight As Double = ch - 16 - 30
        Dim XMin As Double = xLo : Dim XMax As Double = xHi
        Dim YMin As Double = yLo : Dim YMax As Double = yHi

        ' The maps are returned ByRef so callers draw their curves in the same coordinates as the
        ' frame. Example: cw = 400 gives PlotWidth 330; with XMin -5 and XMax 5, mx(0) = 0.5 × 330
        ' + 56 = 221. my inverts Y, so YMax maps to 16 and YMin to 16 + PlotHeight.
        mx = Function(xv As Double) (xv - XMin) / (XMax - XMin) * PlotWidth + 56
        my = Function(yv As Double) 16 + PlotHeight - (yv - YMin) / (YMax - YMin) * PlotHeight

        ' ── Linear deflection zone band and result-force breakpoints ─────────
        Dim rC = _edgeResult
        ' The band reads the _edgeResult field rather than a parameter, so callers must have
        ' checked it is non-null and valid.
        Dim xc50p = XC50Pos(rC)
        Dim xc50n = XC50Neg(rC)
        ' Band edges are clamped to the plotted domain. If XC50 lies outside the domain, the outer
        ' red band on that side gets zero width and the green band fills to the edge.
        Dim bandXLo = mx(Math.Max(XMin, -xc50n))
        Dim bandXHi = mx(Math.Min(XMax, xc50p))
        ZoneBand(cv, mx(XMin), 16, bandXLo - mx(XMin), PlotHeight,
                 Color.FromArgb(&H12, &HC8, &H28, &H28))        ' inelastic left
        ZoneBand(cv, bandXLo, 16, bandXHi - bandXLo, PlotHeight,
                 Color.FromArgb(&H16, &H14, &HB4, &H14))        ' linear band
        ZoneBand(cv, bandXHi, 16, mx(XMax) - bandXHi, PlotHeight,
                 Color.FromArgb(&H12, &HC8, &H28, &H28))        ' inelastic right

        ' Zero-force line
        Dim y0 As Double = Math.Max(YMin, Math.Min(YMax, 0.0))
        ' y0 is zero clamped into the y range, so when the range doesn't cross zero the horizontal
        ' axis and its tick marks sit on the nearest edge instead of off-canvas.
        cv.Children.Add(MkLine(56, my(y0), cw - 14, my(y0), Brushes.DarkGray, 1))

        ' X-axis zero
        If XMin < 0 AndAlso XMax > 0 Then
            cv.Children.Add(MkLine(mx(0), 16, mx(0), ch - 30, Brushes.DarkGray, 1))
        End If

        ' Axis labels
        AddLabel(cv, "Displacement (mm)", cw / 2 - 52, ch - 18, Brushes.DarkGray, 10, False)
        AddLabel(cv, yLabel, 4, 16, Brushes.DimGray, 10, False)

        ' X ticks
        Dim tX As Double = Math.Max(0.5, Math.Round((XMax - XMin) / 10, 1))
        ' Tick spacing is a tenth of the span rounded to 0.1 mm, but never below 0.5 mm. A 10 mm
        ' span gives 1 mm ticks; a 3 mm span rounds to 0.3 and is raised to 0.5. The first tick is
        ' the first multiple at or above XMin, and the 0.001 slack keeps a tick landing exactly on
        ' XMax despite float drift.
        Dim tXv As Double = Math.Ceiling(XMin / tX) * tX
        While tXv <= XMax + 0.001
            cv.Children.Add(MkLine(mx(tXv), my(y0) - 3, mx(tXv), my(y0) + 3, Brushes.Gray, 1))
            AddLabel(cv, $"{tXv:F1}", mx(tXv) - 10, my(y0) + 5, Brushes.Gray, 9, False)
            tXv += tX
        End While

        ' Y ticks
        Dim tY As Double = Math.Max(0.000001, (YMax - YMin) / 6)
        ' Six equal steps from YMin. The 1% tolerance lets accumulated rounding still draw the top
        ' tick, and the 1e-6 floor stops a zero step from looping forever.
        Dim tYv As Double = YMin
        While tYv <= YMax + tY * 0.01
            cv.Children.Add(MkLine(53, my(tYv), 59, my(tYv), Brushes.Gray, 1))
            ' The caller's format specifier is spliced into the composite format, e.g. "F2"
            ' becomes "{0:F2}".
            AddLabel(cv, String.Format("{0:" & yFmt & "}", tYv), 4, my(tYv) - 7, Brushes.Gray, 9, False)
            tYv += tY
        End While

        ' XC50 verticals (light green dashed)
        For Each xc In New Double() {xc50p, -xc50n}
            ' Strict comparisons skip markers that fall on or beyond the domain edge, so no line
            ' is drawn over the frame border.
            If xc > XMin AndAlso xc < XMax Then
                cv.Children.Add(MkDash(mx(xc), 16, mx(xc), ch - 30,
                                       New SolidColorBrush(Color.FromArgb(&H82, 0, &HA0, 0)), 1.5))
            End If
        Next

        ' Result-force breakpoints (orange dashed)
        For Each xb In New Double() {rC.X_break_pos, -rC.X_break_neg}
            If xb > XMin AndAlso xb < XMax Then
                cv.Children.Add(MkDash(mx(xb), 16, mx(xb), ch - 30,
                                       New SolidColorBrush(Color.FromArgb(&H6E, &HDC, &H82, 0)), 1.2))
            End If
        Next
    End Sub

    Private Sub DrawFxPopup(cv As Canvas)
        If cv Is Nothing Then Return
        ' An invalid or missing result replaces the whole plot with a message, so no stale curve
        ' from an earlier geometry remains.
        If _edgeResult Is Nothing OrElse Not _edgeResult.IsValid Then
            cv.Children.Clear()
            AddLabel(cv, "Geometry invalid — fix inputs to update this plot", 24, 24, Brushes.Gray, 12, False)
            Return
        End If
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        ' The brand stamp is drawn before the size check, so a canvas too small to plot still
        ' shows it.
        If cv.ActualWidth < 60 OrElse cv.ActualHeight < 60 Then Return

        Dim r = _edgeResult

        ' ── Domain — clip to measured curve extent when data is present ──────
        Dim xLo As Double = Math.Max(0.5, r.Xmax_pos * 1.3)
        Dim xHi As Double = -Math.Max(0.5, r.Xmax_neg * 1.3)
        Dim hasData = r.UsingData
        ' Clip to hysteresis data range: the data set's Xmax is the outer
        ' boundary of both curves — no reason for any part of either to extend
        ' beyond it regardless of ⅓Hp operating range.
        If hasData Then
            If r.PushKms IsNot Nothing AndAlso r.PushKms.Xmax > 0 Then xLo = r.PushKms.Xmax
            If r.PullKms IsNot Nothing AndAlso r.PullKms.Xmax > 0 Then xHi = -r.PullKms.Xmax
        End If

        ' Pre-sample to get Fmax — scan fixed domain
        Dim Fmax_pop As Double = 0.001
        ' 401 samples include both ends (i = 0 is xHi, i = 400 is xLo). The same grid is reused
        ' below, so the peak found here bounds every plotted point.
        For i As Integer = 0 To 400
            Dim xv = xHi + (xLo - xHi) * i / 400.0
            Dim FM = Math.Abs(EdgeGeometry.Kms_At(r, xv) * xv)
            Fmax_pop = Math.Max(Fmax_pop, FM)
        Next
        ' The 0.001 start keeps the range non-zero for a flat curve; the 10% headroom keeps the
        ' peak off the frame edge. Limits are symmetric, so zero force is always mid-height.
        Fmax_pop *= 1.1

        Dim mx As Func(Of Double, Double) = Nothing
        Dim my As Func(Of Double, Double) = Nothing
        ' The bounds are passed as (xHi, xLo) so the negative end becomes XMin and the positive
        ' end XMax.
        PopupFrame(cv, xHi, xLo, -Fmax_pop, Fmax_pop, "Force (N)", "F2", mx, my)

        ' ── Linear overlay ────────────────────────────────────────────────────
        cv.Children.Add(MkPoly(New PointCollection From {
            New Point(mx(xHi), my(r.Kms * xHi)),
            New Point(mx(xLo), my(r.Kms * xLo))
        }, Color.FromArgb(&H50, &H8C, &H8C, &HDC), 1.5, New DoubleCollection(New Double() {5, 3})))

        ' ── Force curve: colour by region ────────────────────────────────────
        Dim xc50p = XC50Pos(r)
        ' Each sample goes to exactly one bucket. Points exactly at -xc50n or xc50p count as
        ' linear, and the segments don't share end points.
        Dim xc50n = XC50Neg(r)
        Dim inelNeg As New PointCollection()
        Dim elastic As New PointCollection()
        Dim inelPos As New PointCollection()
        For i As Integer = 0 To 400
            Dim xv As Double = xHi + (xLo - xHi) * i / 400.0
            Dim pt As New Point(mx(xv), my(EdgeGeometry.Kms_At(r, xv) * xv))
            If xv < -xc50n Then
                inelNeg.Add(pt)
            ElseIf xv <= xc50p Then
                elastic.Add(pt)
            Else
                inelPos.Add(pt)
            End If
        Next
        If inelNeg.Count > 1 Then cv.Children.Add(MkPoly(inelNeg, Color.FromRgb(&HC8, &H28, &H28), 2.5, Nothing))
        If inelPos.Count > 1 Then cv.Children.Add(MkPoly(inelPos, Color.FromRgb(&HC8, &H28, &H28), 2.5, Nothing))
        ' A bucket needs two points to form a line. The linear segment is added last so it draws
        ' on top of the red ones.
        If elastic.Count > 1 Then cv.Children.Add(MkPoly(elastic, Color.FromRgb(&H14, &HA0, &H3C), 2.5, Nothing))

        ' ── Legend ───────────────────────────────────────────────────────────
        AddLabel(cv, $"Kms₀ = {r.Kms:F3} N/mm", 60, 2, New SolidColorBrush(Color.FromRgb(&H44, &H55, &H66)), 10, False)
    End Sub
    ''' <summary>
    ''' Same domain and sampling as DrawFxPopup, but plots stiffness itself instead of force, with
    ''' breakpoints shown as dots on the curve.
    ''' </summary>
    Private Sub DrawKmsPopup(cv As Canvas)
        If cv Is Nothing Then Return
        If _edgeResult Is Nothing OrElse Not _edgeResult.IsValid Then
            cv.Children.Clear()
            AddLabel(cv, "Geometry invalid — fix inputs to update this plot", 24, 24, Brushes.Gray, 12, False)
            Return
        End If
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        If cv.ActualWidth < 60 OrElse cv.ActualHeight < 60 Then Return

        Dim r = _edgeResult

        ' ── Domain — clip to measured curve extent when data is present ──────
        Dim xLo As Double = Math.Max(0.5, r.Xmax_pos * 1.3)
        Dim xHi As Double = -Math.Max(0.5, r.Xmax_neg * 1.3)
        Dim hasData = r.UsingData
        ' Clip to hysteresis data range: the data set's Xmax is the outer
        ' boundary of both curves — no reason for any part of either to extend
        ' beyond it regardless of ⅓Hp operating range.
        If hasData Then
            If r.PushKms IsNot Nothing AndAlso r.PushKms.Xmax > 0 Then xLo = r.PushKms.Xmax
            If r.PullKms IsNot Nothing AndAlso r.PullKms.Xmax > 0 Then xHi = -r.PullKms.Xmax
        End If

        ' Y range: scan fixed domain — captures both curves when data present
        Dim yHi As Double = 0.000001, yLo As Double = Double.MaxValue
        ' yLo starts at Double.MaxValue so the first sample always replaces it; yHi's 1e-6 floor
        ' keeps the range positive if every sample is zero or negative.
        For i As Integer = 0 To 400
            Dim xv = xHi + (xLo - xHi) * i / 400.0
            Dim Kms_ = EdgeGeometry.Kms_At(r, xv)
            yHi = Math.Max(yHi, Kms_)
            yLo = Math.Min(yLo, Kms_)
        Next
        ' yLo is forced to at most zero so the axis always includes zero stiffness. For example,
        ' sampled Kms from 1.2 to 2.0 gives a range of 0 to 2.2.
        yHi *= 1.1 : yLo = Math.Min(0.0, yLo * 1.1)

        Dim mx As Func(Of Double, Double) = Nothing
        Dim my As Func(Of Double, Double) = Nothing
        ' Unlike the force plot, this range isn't symmetric: the Kms₀ reference line sits at its
        ' true height, not at mid-plot.
        PopupFrame(cv, xHi, xLo, yLo, yHi, "Kms (N/mm)", "F3", mx, my)

        ' ── Kms₀ linear overlay ───────────────────────────────────────────────
        cv.Children.Add(MkPoly(New PointCollection From {
            New Point(mx(xHi), my(r.Kms)),
            New Point(mx(xLo), my(r.Kms))
        }, Color.FromArgb(&H50, &H8C, &H8C, &HDC), 1.5, New DoubleCollection(New Double() {5, 3})))

        ' ── Kms curve: colour by region (values are dimensionally N/mm) ──────
        Dim xc50p = XC50Pos(r)
        Dim xc50n = XC50Neg(r)
        Dim inelLeft As New PointCollection()
        Dim elastic As New PointCollection()
        Dim inelRight As New PointCollection()
        For i As Integer = 0 To 400
            Dim xv As Double = xHi + (xLo - xHi) * i / 400.0
            Dim pt As New Point(mx(xv), my(EdgeGeometry.Kms_At(r, xv)))
            ' Same classification as the force plot, so the colour changes at the same
            ' displacements in both popups.
            If xv < -xc50n Then
                inelLeft.Add(pt)
            ElseIf xv <= xc50p Then
                elastic.Add(pt)
            Else
                inelRight.Add(pt)
            End If
        Next
        If inelLeft.Count > 1 Then cv.Children.Add(MkPoly(inelLeft, Color.FromRgb(&HC8, &H28, &H28), 2.5, Nothing))
        If inelRight.Count > 1 Then cv.Children.Add(MkPoly(inelRight, Color.FromRgb(&HC8, &H28, &H28), 2.5, Nothing))
        If elastic.Count > 1 Then cv.Children.Add(MkPoly(elastic, Color.FromRgb(&H14, &HA0, &H3C), 2.5, Nothing))

        ' ── Result-force breakpoints — dot markers on the Kms curve ──────────
        For Each xb In New Double() {r.X_break_pos, -r.X_break_neg}
            ' These bounds are the same as PopupFrame's XMin and XMax, so dots appear only where
            ' the orange lines would.
            If xb > xHi AndAlso xb < xLo Then
                Dim dot As New Ellipse() With {.Width = 8, .Height = 8,
                                               .Fill = New SolidColorBrush(Color.FromArgb(&HE6, &HC8, &H50, 0)),
                                               .Stroke = Brushes.White, .StrokeThickness = 1.5}
                ' The 8 px dot is shifted by half its size so its centre sits on the curve at the
                ' breakpoint.
                Canvas.SetLeft(dot, mx(xb) - 4) : Canvas.SetTop(dot, my(EdgeGeometry.Kms_At(r, xb)) - 4)
                cv.Children.Add(dot)
            End If
        Next

        ' ── Legend ───────────────────────────────────────────────────────────
        AddLabel(cv, $"Kms₀ = {r.Kms:F3} N/mm", 60, 2, New SolidColorBrush(Color.FromRgb(&H44, &H55, &H66)), 10, False)
    End Sub

    Private Sub btnShow3D_Click(s As Object, e As RoutedEventArgs)
        ' Passes True only in mode 0, the empirical mode per the field comment.
        Open3DView(_designMode = 0)
    End Sub

    Private Sub Input_Changed(s As Object, e As TextChangedEventArgs)
        If Not _initialized Then Return
        ' Unlike the selection handlers, this one doesn't check _suppress, only _initialized.
        CalculateAll()
    End Sub
    Private Sub Canvas_SizeChanged(s As Object, e As SizeChangedEventArgs)
        If Not _initialized Then Return
        ' Only redraws at the current displacement, because a size change alters the pixel maps
        ' but not the result.
        DrawAll(_animX)
    End Sub

    ''' <summary>Reads the currently selected edge type number from the ComboBox.</summary>
    Private Function GetEdgeTypeFromCombo() As Integer
        Dim item = TryCast(cbEdgeType.SelectedItem, ComboBoxItem)
        ' Falls back to type 0 when nothing is selected, the item has no Tag, or the Tag isn't an
        ' integer.
        If item Is Nothing OrElse item.Tag Is Nothing Then Return 0
        Dim n As Integer
        If Integer.TryParse(item.Tag.ToString(), n) Then Return n
        Return 0
    End Function

    ''' <summary>Selects the ComboBox item whose Tag matches the given edge type number.</summary>
    Private Sub SetEdgeTypeCombo(typeNum As Integer)
        For i As Integer = 0 To cbEdgeType.Items.Count - 1
            Dim item = TryCast(cbEdgeType.Items(i), ComboBoxItem)
            If item Is Nothing OrElse item.Tag Is Nothing Then Continue For
            Dim n As Integer
            ' The first matching item wins. With no match the selection is left unchanged.
            If Integer.TryParse(item.Tag.ToString(), n) AndAlso n = typeNum Then
                cbEdgeType.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ' ── NRolls combo (2/3) — bottom-left of edge diagram ────────────────────
    Private Function NRollCountFromCombo() As Integer
        If cbNRolls Is Nothing Then Return 3
        ' Index 0 means two rolls. Any other index, including -1 for no selection, and a missing
        ' combo both mean three rolls.
        Select Case cbNRolls.SelectedIndex
            Case 0 : Return 2
            Case 1 : Return 3
            Case Else : Return 3
        End Select
    End Function

    Private Sub SetNRollCountCombo(nRolls As Integer)
        If cbNRolls Is Nothing Then Exit Sub
        Select Case nRolls
            Case 2 : cbNRolls.SelectedIndex = 0
            ' Anything other than 2, including 0 or 1, selects the 3-roll item, so only 2
            ' round-trips unchanged.
            Case Else : cbNRolls.SelectedIndex = 1   ' 3 and above → 3-roll
        End Select
    End Sub

    Private Sub NRoll_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        CalculateAll()
    End Sub

    ' ── NPleats combo (2..7) ─────────────────────────────────────────────────
    Private Function NPleatCountFromCombo() As Integer
        If cbNPleats Is Nothing Then Return 5
        ' Indices 0–5 map to 2–7 pleats. No selection or a missing combo gives the default of 5.
        Select Case cbNPleats.SelectedIndex
            Case 0 : Return 2
            Case 1 : Return 3
            Case 2 : Return 4
            Case 3 : Return 5
            Case 4 : Return 6
            Case 5 : Return 7
            Case Else : Return 5
        End Select
    End Function

    Private Sub SetNPleatCountCombo(nPleats As Integer)
        If cbNPleats Is Nothing Then Exit Sub
        Select Case nPleats
            ' Out-of-range counts clamp to the ends of the list: 1 shows as 2 pleats, and 9 shows
            ' as 7.
            Case Is <= 2 : cbNPleats.SelectedIndex = 0   ' 2 or 1 → 2-pleat
            Case 3 : cbNPleats.SelectedIndex = 1
            Case 4 : cbNPleats.SelectedIndex = 2
            Case 5 : cbNPleats.SelectedIndex = 3
            Case 6 : cbNPleats.SelectedIndex = 4
            Case Else : cbNPleats.SelectedIndex = 5   ' 7+ → 7-pleat
        End Select
    End Sub

    Private Sub NPleat_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        CalculateAll()
    End Sub

    Private Sub EdgeType_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        ' For triangular: make sure WH2 holds the full pleat depth when edge type changes
        Dim newType = GetEdgeTypeFromCombo()
        ' Clear the user-edit flag — a structural edge-type change always re-sizes.
        _asmDirty = False
        ' All text and visibility edits here happen under _suppress inside Try/Finally, so one
        ' CalculateAll runs at the end and the flag is reset even if an edit throws.
        _suppress = True
        Try
            UpdateRowVisibility(newType)
            If newType = 4 Then
                Dim id = ParseSafe(Me.tbID, 148)
                Dim od = ParseSafe(Me.tbOD, 207)
                ' Example: ID 148 and OD 207 give WH = 29.5, allowed HPP 9.83–19.67. An entered 25
                ' is clamped to 19.67, so obGap = 9.83 and ibGap = 19.67. If tbTriHpp is 19.67 or
                ' less, it becomes 20.65.
                Dim WH = Math.Max(0.1, (od - id) / 2.0)
                ' Pleat height defaults to half the edge height
                Dim hpp = ParseSafe(Me.tbR2Ctr, WH / 2.0)
                ' Clamp to valid range (HT/3 ≤ HPP ≤ 2HT/3) BEFORE using to compute WH2
                Dim minHPP = WH / 3.0
                Dim maxHPP = 2.0 * WH / 3.0
                If hpp < minHPP OrElse hpp > maxHPP Then
                    hpp = Math.Max(minHPP, Math.Min(maxHPP, hpp))
                    Me.tbR2Ctr.Text = hpp.ToString("F2")
                End If
                ' WH2 must accommodate full pleat depth: max(OB_gap, IB_gap)
                Dim obGap = WH - hpp
                Dim ibGap = hpp
                Dim requiredWH2 = Math.Max(ibGap, obGap)
                Dim currentWH2 = ParseSafe(Me.tbTriHpp, 0)
                ' Only raised, never lowered, so a larger value the user chose is kept. The 5%
                ' margin makes it strictly exceed the required depth.
                If currentWH2 <= requiredWH2 Then
                    Me.tbTriHpp.Text = (1.05 * requiredWH2).ToString("F2")
                End If
            End If
            ' Called inside the suppressed block so any selection change it makes doesn't trigger
            ' its own recalculation.
            UpdateMaterialAvailability(newType)
        Finally
            _suppress = False
        End Try
        CalculateAll()
    End Sub

    Private Sub FirstRoll_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        CalculateAll()
    End Sub

    ''' <summary>Update material availability based on selected edge type.</summary>
    Private Sub PleatProfile_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        ' Material availability is refreshed before calculating so the calculation sees the
        ' adjusted material choice.
        UpdateMaterialAvailability(GetEdgeTypeFromCombo())
        CalculateAll()
    End Sub

    Private Sub SafetyPct_TextChanged(s As Object, e As TextChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        Dim v As Double
        ' The slider is clamped to 1–100 but the text is left as typed, so 150 stays in the box
        ' while the slider shows 100. Unparseable text still triggers a recalculation.
        If Double.TryParse(tbSafetyPct.Text, v) Then
            ' Suppression stops the slider handler from writing its rounded value back into the
            ' box while the user types, which would turn "7.5" into "8".
            _suppress = True
            slSafetyPct.Value = Math.Max(1, Math.Min(100, v))
            _suppress = False
        End If
        CalculateAll()
    End Sub

    Private Sub slSafetyPct_ValueChanged(s As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized OrElse _suppress Then Return
        _suppress = True
        ' The box always shows a whole percentage from the slider, e.g. 62.7 becomes "63".
        tbSafetyPct.Text = slSafetyPct.Value.ToString("F0")
        _suppress = False
        CalculateAll()
    End Sub

    Private Sub SlTriHpp_ValueChanged(s As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized OrElse _suppress Then Return
        _suppress = True
        Try
            ' Text mirrors the slider at two decimals. The same suppress-then-recalculate pattern
            ' is used for the R2 sliders below.
            tbTriHpp.Text = slTriHpp.Value.ToString("F2")
        Finally
            _suppress = False
        End Try
        CalculateAll()
    End Sub

    Private Sub SlR2Rad_ValueChanged(s As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized OrElse _suppress Then Return
        _suppress = True
        Try
            tbR2Rad.Text = slR2Rad.Value.ToString("F2")
        Finally
            _suppress = False
        End Try
        CalculateAll()
    End Sub

    Private Sub SlR2Ctr_ValueChanged(s As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized OrElse _suppress Then Return
        _suppress = True
        Try
            tbR2Ctr.Text = slR2Ctr.Value.ToString("F2")
        Finally
            _suppress = False
        End Try
        CalculateAll()
    End Sub

    Private Sub slSafetyPct_MouseDoubleClick(s As Object, e As MouseButtonEventArgs)
        ' The reset to 75 skips the _suppress check, and both controls are written under
        ' suppression so a single recalculation follows.
        If Not _initialized Then Return
        _suppress = True
        slSafetyPct.Value = 75 : tbSafetyPct.Text = "75"
        _suppress = False
        CalculateAll()
    End Sub

    Private Sub slDisplacement_ValueChanged(s As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized OrElse _suppress Then Return
        ' Displacement changes only the drawn position and readout, not the result, so no
        ' recalculation is done.
        _animX = slDisplacement.Value
        DrawAll(_animX)
        UpdateDisplReadout(_animX)
    End Sub

    Private Sub slDisplacement_MouseDoubleClick(s As Object, e As MouseButtonEventArgs)
        If Not _initialized Then Return
        _animTimer.Stop()
        ' Setting Value here can itself raise ValueChanged, which redraws; the explicit DrawAll
        ' and readout guarantee zero is shown either way.
        _animX = 0 : slDisplacement.Value = 0
        DrawAll(0) : UpdateDisplReadout(0)
    End Sub

    Private Sub MaterialPreset_Changed(s As Object, e As SelectionChangedEventArgs)
        If Not _initialized OrElse _suppress Then Return
        Dim m As SurroundMaterial = SelectedSurroundMaterial()
        ' No preset selected leaves the current material fields untouched.
        If m Is Nothing Then Return
        _suppress = True
        ApplyMaterial(m)
        _suppress = False
        CalculateAll()
    End Sub

    Private Sub ApplyMaterial(m As SurroundMaterial)
        If m Is Nothing Then Return
        ' E and Nu are always overwritten. Eta and Rho are only written when the preset defines a
        ' positive value, so otherwise the previous field contents are kept. "0.####" drops
        ' trailing zeros: 3.5 shows as "3.5".
        tbE.Text = m.E.ToString("0.####")
        tbNu.Text = m.Nu.ToString("0.###")
        If m.Eta > 0 Then tbEta.Text = m.Eta.ToString("0.####")
        If m.Rho > 0 Then tbRho.Text = m.Rho.ToString("0.##")
    End Sub

    Private Sub SyncMaterialCombo(p As EdgeParams)
        If cbMaterial Is Nothing Then Return
        Dim matchE = p.E
        Dim matchRho = p.Rho
        Dim bestIdx As Integer = -1
        Dim bestScore As Double = Double.MaxValue

        For i As Integer = 0 To cbMaterial.Items.Count - 1
            Dim item = TryCast(cbMaterial.Items(i), ComboBoxItem)
            If item Is Nothing Then Continue For
            Dim m = TryCast(item.Tag, SurroundMaterial)
            If m Is Nothing Then Continue For

            ' Strong weight on E (log-scale distance).
            Dim dE = Math.Abs(Math.Log(Math.Max(0.001, matchE)) - Math.Log(Math.Max(0.001, m.E)))
            ' Weaker weight on Rho (log-scale distance). Only included when both
            ' the parameter and the candidate have a defined Rho.
            Dim dR = 0.0
            If m.Rho > 0 AndAlso matchRho > 0 Then
                ' Example: Rho 1.2 against 1.1 adds only 0.15 × 0.087 ≈ 0.013.
                dR = 0.15 * Math.Abs(Math.Log(matchRho) - Math.Log(m.Rho))
            End If
            ' E dominates; Rho breaks ties only.
            Dim score = dE + dR
            ' The strict comparison means the earliest of equally scored items is selected.
            If score < bestScore Then
                bestScore = score
                bestIdx = i
            End If
        Next

        ' When no item carries a SurroundMaterial tag, the current selection is left as it is.
        If bestIdx >= 0 Then cbMaterial.SelectedIndex = bestIdx
    End Sub


End Class
