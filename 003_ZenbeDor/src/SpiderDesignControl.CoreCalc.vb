Imports ZenbeDor.Physics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Threading

Partial Public Class SpiderDesignControl
    Inherits UserControl

#Region "Core calc"

    ''' <summary>
    ''' Pushes a loaded parameter set into the controls, then recomputes once. _suppress is raised
    ''' around the control writes so their change handlers do not each start a CalculateAll while
    ''' the fields are only half updated.
    ''' </summary>
    Private Sub ApplyParams(p As SpiderParams)
        _suppress = True
        tbID.Text = p.ID.ToString()
        tbOD.Text = p.OD.ToString()
        tbN.Text = p.N.ToString()
        cbFirstRoll.SelectedIndex = If(p.FirstRollUp, 0, 1)   ' 0=UP, 1=DOWN
        ' Taper slider: suppressed (so TextChanged doesn't fire CalculateAll mid-sync)
        tbTaperPct.Text = p.TaperPct.ToString()
        ' The slider is clamped to the same 0–90 range that CalculateAll applies to TaperPct, so a
        ' stored value outside it still gives a valid slider position.
        If slTaperPct IsNot Nothing Then slTaperPct.Value = Math.Max(0, Math.Min(90, p.TaperPct))
        chkVariablePitch.IsChecked = p.VariablePitch
        tbPitchTaperPct.Text = p.PitchTaperPct.ToString()
        ' The slider only spans ±49, but CalculateAll reads PitchTaperPct from the text box
        ' without clamping, so the text keeps the full stored value.
        If slPitchTaper IsNot Nothing Then slPitchTaper.Value = Math.Max(-49, Math.Min(49, p.PitchTaperPct))
        tbLipWidth.Text = p.LipWidth.ToString()
        ' Combo indices are clamped to the item ranges, so a bad stored index selects the nearest
        ' valid item instead of leaving the selection empty.
        cbNeckType.SelectedIndex = Math.Max(0, Math.Min(2, p.NeckType))
        tbNeckAngle.Text = p.NeckAngle.ToString()
        tbTroughWidth.Text = p.TroughWidth.ToString()
        tbStraightLength.Text = p.StraightLength.ToString()
        tbConnectorAngle.Text = p.ConnectorAngle.ToString()
        tbT.Text = p.T.ToString()
        tbE.Text = p.E.ToString()
        tbEta.Text = p.Eta.ToString()
        tbNu.Text = p.Nu.ToString()
        cbProfile.SelectedIndex = Math.Max(0, Math.Min(3, p.ProfileType))
        cbLipNeckPos.SelectedIndex = Math.Max(0, Math.Min(2, p.LipNeckPos))
        If tbCupHeight IsNot Nothing Then tbCupHeight.Text = p.CupHeight.ToString()
        If tbCupAngle IsNot Nothing Then tbCupAngle.Text = p.CupAngle.ToString()
        tbSafetyPct.Text = p.SafetyPct.ToString()
        If slSafetyPct IsNot Nothing Then slSafetyPct.Value = Math.Max(1, Math.Min(100, p.SafetyPct))
        ' This must be reset before the CalculateAll below, or that call would be skipped by
        ' handlers that check the flag.
        _suppress = False

        ' Lead state: set _params from loaded p so CalculateAll doesn't clobber it.
        _params.LeadInputs = p.LeadInputs
        ' These lead values have no controls to read back. CalculateAll copies them from the
        ' current _params into the new one, so they must be stored here before it runs.
        _params.LeadPlacement = p.LeadPlacement
        _params.LeadAttachment = p.LeadAttachment
        _params.LeadWireIndex = p.LeadWireIndex
        _params.LeadResOhm_m = p.LeadResOhm_m
        _params.LeadMass_g_m = p.LeadMass_g_m
        _params.LeadLength_mm = p.LeadLength_mm

        ' Row visibility and the height slider are set up before the calculation, so it reads
        ' controls in their final state for this profile.
        UpdateConditionalRows()
        ConfigureHeightSlider()
        CalculateAll()
        ' CalculateAll always sets _dirty, so it is cleared afterwards: a freshly loaded design
        ' counts as unchanged.
        _dirty = False
    End Sub

    ' Parse helpers
    Private Function ParseDouble(tb As TextBox, Optional def As Double = 0) As Double
        ' A missing control yields the default, so optional fields can be absent from the layout
        ' without special handling.
        If tb Is Nothing Then Return def
        ' Whitespace is trimmed and text that will not parse falls back to the default. TryParse
        ' uses the current culture, so the decimal separator follows the user's locale.
        Dim v As Double : If Double.TryParse(tb.Text.Trim(), v) Then ParseDouble = v Else ParseDouble = def
    End Function
    ''' <summary>
    ''' The default is 1, not 0. Callers that use the result as a count then never get zero from
    ''' empty input.
    ''' </summary>
    Private Function ParseInt(tb As TextBox, Optional def As Integer = 1) As Integer
        If tb Is Nothing Then Return def
        Dim v As Integer : If Integer.TryParse(tb.Text.Trim(), v) Then ParseInt = v Else ParseInt = def
    End Function

    ' Master calculation dispatcher.
    Private Sub CalculateAll()
        ' Before the control is loaded, nothing is computed and _dirty is left untouched.
        If Not IsLoaded Then Return
        ' The design is marked modified on every recalculation. ApplyParams clears this again
        ' after a load.
        _dirty = True

        ' Clamp physical parameters to valid ranges before Calculate()
        _params = New SpiderParams() With {
            .ID = ParseDouble(tbID, 50.0),
            .OD = ParseDouble(tbOD, 110.0),
            .N = Math.Max(1, ParseInt(tbN, 4)),
            .FirstRollUp = (cbFirstRoll.SelectedIndex = 0),
            .TaperPct = Math.Max(0.0, Math.Min(90.0, ParseDouble(tbTaperPct, 0.0))),
            .VariablePitch = CBool(chkVariablePitch.IsChecked),
            .PitchTaperPct = ParseDouble(tbPitchTaperPct, 0.0),
            .LipWidth = ParseDouble(tbLipWidth, 5.0),
            .NeckType = Math.Max(0, Math.Min(2, cbNeckType.SelectedIndex)),
            .NeckAngle = Math.Max(60.0, Math.Min(85.0, ParseDouble(tbNeckAngle, 75.0))),
            .TroughWidth = ParseDouble(tbTroughWidth, 2.0),
            .T = ParseDouble(tbT, 0.4),
            .E = ParseDouble(tbE, 3000.0),
            .Nu = ParseDouble(tbNu, 0.3),
            .Eta = ParseDouble(tbEta, 0.1),
            .StraightLength = Math.Max(0.0, ParseDouble(tbStraightLength, 1.0)),
            .ConnectorAngle = Math.Max(10.0, Math.Min(MaxAngleForProfile(), ParseDouble(tbConnectorAngle, 45.0))),
            .ProfileType = Math.Max(0, Math.Min(3, cbProfile.SelectedIndex)),
            .LipNeckPos = Math.Max(0, Math.Min(2, cbLipNeckPos.SelectedIndex)),
            .CupHeight = Math.Max(0.0, Math.Min(20.0, ParseDouble(tbCupHeight, 0.0))),
            .CupAngle = Math.Max(0.0, Math.Min(30.0, ParseDouble(tbCupAngle, 0.0))),
            .SafetyPct = If(IsAngleSliderMode, 84.0, Math.Max(1.0, Math.Min(100.0, ParseDouble(tbSafetyPct, 75.0)))),
            .LeadInputs = _params.LeadInputs,
            .LeadPlacement = _params.LeadPlacement,
            .LeadAttachment = _params.LeadAttachment,
            .LeadWireIndex = _params.LeadWireIndex,
            .LeadResOhm_m = _params.LeadResOhm_m,
            .LeadMass_g_m = _params.LeadMass_g_m,
            .LeadLength_mm = _params.LeadLength_mm
        }
        ' All outputs below come from this single result. The three caches are dropped right
        ' after, so every later use must rebuild them from the new geometry.
        _result = SpiderGeometry.Calculate(_params)
        _feaKmsCurve = Nothing       ' invalidate FEA curve cache on any input change
        _feaAnimCache = Nothing      ' invalidate FEA geometry cache too
        _feaResult = Nothing         ' invalidate last FEA so results can't show stale values

        ' maxPP is only shown when the result is invalid or gives no positive H_pp.
        Dim maxPP As Double = SpiderGeometry.MaxH_pp_safe(_params)
        If _result.Valid AndAlso _result.H_pp > 0 Then
            tbHppMax.Text = $"{_result.H_pp:F2} mm"
        Else
            tbHppMax.Text = $"{maxPP:F2} mm"
        End If

        ' Arc HppMax tooltip: show the governing arc's max slope in degrees.
        ' For multi-arc profiles (2, 3), note the slope applies to the outer arc.
        If tbArcHppTip IsNot Nothing Then
            ' The tooltip logic covers only profile types 1–3. Type 0 falls to the else branch and
            ' gets an empty tip.
            Dim arcProf As Boolean = (_params.ProfileType = 1 OrElse _params.ProfileType = 2 OrElse
                                      _params.ProfileType = 3)
            If arcProf Then
                ' For compound profiles (2, 3) use the effective SafetyPct so the tip
                ' reports the actually-achieved value, not the user's request.
                Dim safePct As Double = If(
                (_params.ProfileType = 2 OrElse _params.ProfileType = 3) AndAlso _result.Valid,
                _result.EffSafetyPct, _params.SafetyPct)
                ' Each half of the arc rises at atan(safePct/100), so the full slope is twice
                ' that. For example, 84 % gives atan(0.84) ≈ 40.0°, which doubles to about 80°.
                ' That is why 84 is the warning cut-off below, and 98 % gives about 88.8°.
                Dim maxSlopeDeg As Double = 2.0 * (Math.Atan(safePct / 100.0) * 180.0 / Math.PI)
                Dim note As String = If(_params.ProfileType = 2 OrElse _params.ProfileType = 3,
                                    " + lines", "")
                ' This is nullable because IsChecked is Boolean?. If it ends up Nothing, the
                ' ElseIf test treats it as false. It is true only when the achieved percentage
                ' differs from the request by more than half a point.
                Dim holdActive As Boolean? = (_params.ProfileType = 2 OrElse _params.ProfileType = 3) AndAlso
                                            _result.Valid AndAlso
                                            Math.Abs(_result.EffSafetyPct - _params.SafetyPct) > 0.5 AndAlso
                                            chkHoldPct IsNot Nothing AndAlso chkHoldPct.IsChecked
                ' The checks run from most to least severe, so a value at or above 98 never
                ' reaches the amber branches.
                If safePct >= 98.0 Then
                    tbArcHppTip.Text = $"⛔  {maxSlopeDeg:F0}° slope{note} — approaching vertical tangents"
                    tbArcHppTip.Foreground = New SolidColorBrush(Color.FromRgb(200, 40, 40))
                ElseIf safePct > 84.0 Then
                    tbArcHppTip.Text = $"⚠  {maxSlopeDeg:F0}° arc slope{note} — beyond safe limit (80°)"
                    tbArcHppTip.Foreground = New SolidColorBrush(Color.FromRgb(200, 120, 0))
                ElseIf holdActive Then
                    tbArcHppTip.Text = $"⚠  Geometry-limited to {maxSlopeDeg:F0}°{note} (Hold active)"
                    tbArcHppTip.Foreground = New SolidColorBrush(Color.FromRgb(200, 120, 0))
                Else
                    tbArcHppTip.Text = $"Arc slope{note}: {maxSlopeDeg:F0}°  (safe ≤ 80°)"
                    tbArcHppTip.Foreground = New SolidColorBrush(Color.FromRgb(0, 120, 0))
                End If
                ' Both branches leave the tip collapsed. Only its text and colour change here.
                tbArcHppTip.Visibility = Visibility.Collapsed
            Else
                tbArcHppTip.Text = ""
                tbArcHppTip.Visibility = Visibility.Collapsed
            End If
        End If

        ' Fillet radius and inner height readouts
        If _result.Valid Then
            ' These readouts are updated only for a valid result. On invalid input they keep their
            ' last values.
            tbFilletR.Text = If(_result.FilletR > 0, $"{_result.FilletR:F2} mm", "none")
            tbHInner.Text = If(_result.TaperPct > 0, $"{_result.H_inner:F2} mm", "= H outer")
        End If

        ' Raw marked-anchor inputs — we read these directly from _result.
        Dim uiVerdict As String = If(_result.MarkedVerdict, "").Trim().ToUpperInvariant()
        Dim xVPush As Double = _result.XValidPush
        Dim xVPull As Double = _result.XValidPull
        ' The tighter of the two marked edges bounds both displayed Xmax values. A value of 0 or
        ' less means no marked edge, and the raw thresholds are shown as they are.
        Dim xLimit As Double = Math.Min(xVPush, xVPull)
        ' The 0.0001 mm margin stops rounding noise from flagging an XC50 that sits exactly on the
        ' edge.
        Dim xC20Past As Boolean = (xLimit > 0 AndAlso _result.XC50 > xLimit + 0.0001)
        Dim xC10Disp As Double = If(xLimit > 0, Math.Min(_result.XC75, xLimit), _result.XC75)
        Dim xC20Disp As Double = If(xLimit > 0, Math.Min(_result.XC50, xLimit), _result.XC50)
        Dim verdictLine As String =
            If(uiVerdict <> "", $"Verdict: {uiVerdict}  (nearest marked anchor)",
               "Verdict: —  (no marked data here)")
        Dim msg As String = verdictLine & vbCrLf &
                            $"Marked edge:  ↑{xVPush:F2} / ↓{xVPull:F2} mm  (hard max)" & vbCrLf &
                            $"Xmax(10) = {xC10Disp:F2} mm   (10% THD, Cmin 0.75)" & vbCrLf &
                            $"Xmax(20) = {xC20Disp:F2} mm   (20% THD, Cmin 0.50)"
        If xC20Past Then msg &= vbCrLf & "⛔  Xmax(20) runs past your marked edge — BAD"
        tbValidation.Text = msg
        tbValidation.Visibility = Visibility.Visible
        ' The text turns red for either a BAD verdict or an Xmax(20) past the edge, even if the
        ' verdict itself is not BAD.
        tbValidation.Foreground = If(uiVerdict = "BAD" OrElse xC20Past,
                                     New SolidColorBrush(Color.FromRgb(180, 60, 20)),
                                     New SolidColorBrush(Color.FromRgb(68, 68, 85)))

        ' Raise DesignComputed so the MAIN window can update mass + THD without
        ' user having to click Properties. Deflection is anchored on the design
        ' threshold Xmax(20).
        Dim dm As New SpiderFeedData()
        ' The event fires in every case. When these guards fail, this code leaves dm's fields
        ' unset, so listeners must check Covered.
        If _result.Valid AndAlso _result.Covered Then
            Dim t50Pos As Double = XC50Pos(_result)
            Dim t50Neg As Double = XC50Neg(_result)
            ' Each direction uses its own XC50, capped at its marked edge when one exists, and
            ' halved. Here the two deltas only serve the non-zero check below.
            Dim deltaPush As Double = If(xVPush > 0, Math.Min(t50Pos, xVPush), t50Pos) / 2.0
            Dim deltaPull As Double = If(xVPull > 0, Math.Min(t50Neg, xVPull), t50Neg) / 2.0
            ' This is the stiffness at rest position (x = 0), used as the linear spring for the
            ' mass estimate.
            Dim kms20 As Double = SpiderGeometry.Kms_at(0.0, _result, _params)
            If kms20 > 0 AndAlso (deltaPush + deltaPull > 0) Then
                dm.Covered = True
                dm.Xmax20 = xC20Disp
                dm.KmsAvg = kms20
                dm.DeflectionMm = dm.Xmax20 * 0.1
                ' The deflection is 10 % of Xmax(20), and the mass is the weight that produces it.
                ' For example, with Xmax20 = 4 mm and Kms = 2 N/mm: 0.4 mm × 2 = 0.8 N, and 0.8 ×
                ' 1000 / 9.8 ≈ 81.6 g.
                dm.MassG = dm.DeflectionMm * dm.KmsAvg * 1000.0 / 9.8
            End If
        End If
        RaiseEvent DesignComputed(dm)

        If _result.Valid Then
            UpdateResults()              ' RESULTS panel
            ' The plot range is the largest of the valid width, the distance where Kms still
            ' changes, and three times X_break_pos, capped at 50 mm. For example, max(6, 9, 3×2) =
            ' 9 mm.
            Dim recommendedMax As Double = Math.Min(Math.Max(Math.Max(PlotXmax(_result), ShapeDataExtent(_result)), _result.X_break_pos * 3), 50.0)
            ' When every measure is under 1 mm, the range falls back to twice the effective
            ' height.
            If recommendedMax < 1 Then recommendedMax = _result.H_eff * 2
            ' Retune the draggable slider to the model's XC50 bounds so the full
            ' safe working range is always usable.
            Dim xc50Up As Double = XC50Pos(_result)
            Dim xc50Dn As Double = XC50Neg(_result)

            ' There is 15 % headroom past each XC50. For example, XC50 up = 4 mm gives a slider
            ' maximum of 4.6 mm. WPF coerces the current Value into the new range, so the redraw
            ' below uses an in-range displacement.
            slDisplacement.Maximum = If(xc50Up > 0.001, xc50Up * 1.15, recommendedMax)
            slDisplacement.Minimum = If(xc50Dn > 0.001, -xc50Dn * 1.15, -recommendedMax)

            ' Retune the SafetyPct slider minimum so the slider never lands in
            ' the over-extended danger zone.
            If Not IsAngleSliderMode AndAlso slSafetyPct IsNot Nothing AndAlso _result.H_pp_max_raw > 0.001 Then
                ' ceil(400 / H_pp_max_raw), kept within 1–99. For example, H_pp_max_raw = 8 gives
                ' 50, and a value of 3 gives 134, clamped to 99.
                Dim minPctForValid As Double = Math.Min(99.0, Math.Max(1.0, Math.Ceiling(400.0 / _result.H_pp_max_raw)))
                ' The slider and text are changed under suppression, so this correction does not
                ' start a nested CalculateAll.
                _suppress = True
                slSafetyPct.Minimum = minPctForValid
                If slSafetyPct.Value < minPctForValid Then
                    slSafetyPct.Value = minPctForValid
                    If tbSafetyPct IsNot Nothing Then tbSafetyPct.Text = $"{CInt(minPctForValid)}"
                End If
                _suppress = False
            End If
            ' Redrawing needs the new _result, so it comes after the slider ranges are retuned.
            RedrawAll(slDisplacement.Value)  ' sync all shapes at current x
            Dim msgs = _result.ValidationMessages
            ' One-line run summary for the status line: engine (DATA/FORMULA) + verdict.
            Dim engineLine As String = msgs.FirstOrDefault(Function(m) m.IndexOf("engine:", StringComparison.Ordinal) >= 0)
            Dim engineMsg As String =
                If(_result.UsingData, "DATA", "FORMULA (no store / out of coverage)")
            Dim verdictTo As String = If(_result.MarkedVerdict, "").Trim()
            RaiseEvent StatusChanged(
                $"engine: {engineMsg}   Verdict: {If(verdictTo = "", "(none)", verdictTo)}   {If(engineLine, "")}")

            ' Refresh open popups against the new numbers.
            RefreshPopups()
            ' Fire FEA solver in the background.
            If _feaEnabled AndAlso Not _feaBusy Then
                RunFEA(slDisplacement.Value)
            ElseIf Not _feaEnabled AndAlso tbFEAStatus IsNot Nothing Then
                tbFEAStatus.Text = "FEA pending — enable to refresh"
                tbFEAStatus.Foreground = New SolidColorBrush(Color.FromRgb(140, 100, 0))
            End If
        Else
            ' With an invalid result, results, drawings and popups are not refreshed and keep
            ' their last content.
            RaiseEvent StatusChanged("⚠  Input error — check parameters")
        End If
    End Sub

    ''' <summary>
    ''' The static outline is drawn first, then the shape displaced by x, then the 3D view, all from
    ''' the same _result.
    ''' </summary>
    Private Sub RedrawAll(x As Double)
        DrawStaticCrossSection()
        DrawDynamicCrossSection(x)
        Refresh3DWindow(x)
    End Sub

    ''' <summary>Whether the Xmax(10) threshold is bounded.</summary>
    Private Function XmaxIsBounded(r As SpiderResult) As Boolean
        Return r.XC75_Bounded
    End Function

    ''' <summary>
    ''' Shape-data extent: farthest X (scanned in 0.25 mm steps up to 60 mm) where Kms
    ''' changes measurably between steps; falls back to 2*H_eff, capped at 50 mm.
    ''' </summary>
    Private Function ShapeDataExtent(r As SpiderResult) As Double
        ' Without a usable stiffness there is nothing to scan, so twice the effective height is
        ' used, with at least 1 mm.
        If Not r.Valid OrElse r.Kms <= 0 Then Return Math.Max(1.0, r.H_eff * 2)
        Dim mRef As Double = r.Kms
        Dim step25 As Double = 0.25
        Dim lastVar As Double = 0.0
        Dim x As Double = step25
        ' This walks 0.25 mm steps out to 60 mm in both directions and makes four Kms_at calls per
        ' step, 960 in all. The result keeps the farthest x where either side still changes by
        ' more than 0.03 % of rest Kms.
        While x <= 60.0
            Dim kF As Double = SpiderGeometry.Kms_at(x, r, _params)
            Dim kFp As Double = SpiderGeometry.Kms_at(x - step25, r, _params)
            Dim kR As Double = SpiderGeometry.Kms_at(-x, r, _params)
            Dim kRp As Double = SpiderGeometry.Kms_at(-(x - step25), r, _params)
            If Math.Abs(kF - kFp) > 3.0E-04 * mRef OrElse Math.Abs(kR - kRp) > 3.0E-04 * mRef Then lastVar = x
            x += step25
        End While
        ' If Kms stays flat inside 1 mm, the scan result is replaced by the height fallback. The
        ' final cap of 50 mm is tighter than the 60 mm scan.
        If lastVar < 1.0 Then lastVar = Math.Max(1.0, r.H_eff * 2)
        Return Math.Min(lastVar, 50.0)
    End Function

    ''' <summary>Per-direction valid half-width from the marked edge. Falls back to
    ''' shape-data extent for unbounded lines.</summary>
    Private Function XValidPos(r As SpiderResult) As Double
        ' A marked edge of 0 or less means that direction is unbounded. The costly ShapeDataExtent
        ' scan then runs, and it can run once per direction.
        If r.XValidPush > 0 Then Return r.XValidPush
        Return ShapeDataExtent(r)
    End Function
    Private Function XValidNeg(r As SpiderResult) As Double
        If r.XValidPull > 0 Then Return r.XValidPull
        Return ShapeDataExtent(r)
    End Function

    ''' <summary>Format the valid range as ↑pos / ↓neg.</summary>
    Private Function XmaxLabel(r As SpiderResult) As String
        Return $"Xmax ↑{XValidPos(r):F1}/↓{XValidNeg(r):F1} mm"
    End Function

    Private Function XmaxText(r As SpiderResult) As String
        Return $"↑{XValidPos(r):F1}/↓{XValidNeg(r):F1}"
    End Function

    Private Function PlotXmax(r As SpiderResult) As Double
        ' The wider of the two directions sets the single symmetric plot limit.
        Return Math.Max(XValidPos(r), XValidNeg(r))
    End Function

    ''' <summary>Per-direction 50% threshold — for THD drive curves.
    ''' Prefers the direction-resolved data curves; falls back to the
    ''' symmetric XC50.</summary>
    Private Function XC50Pos(r As SpiderResult) As Double
        ' With the data engine and a push-side curve, the 50 % point comes from that curve.
        ' Otherwise the symmetric model XC50 is used for both directions.
        Dim bounded As Boolean
        If r.UsingData AndAlso r.PushKms IsNot Nothing Then Return SpiderGeometry.XCfromCurve(r.PushKms, 0.5, bounded)
        Return r.XC50
    End Function
    Private Function XC50Neg(r As SpiderResult) As Double
        Dim bounded As Boolean
        If r.UsingData AndAlso r.PullKms IsNot Nothing Then Return SpiderGeometry.XCfromCurve(r.PullKms, 0.5, bounded)
        Return r.XC50
    End Function


    ''' <summary>Build smoothed polyline via Catmull-Rom spline interpolation.</summary>
    Private Shared Function MkSmoothPolyline(pts As PointCollection, c As Color, th As Double) As Shape
        ' Spline segments need neighbours on each side, so short inputs are drawn as straight
        ' segments.
        If pts Is Nothing OrElse pts.Count < 4 Then
            Return MkPolyline(pts, c, th, Nothing)
        End If

        ' Decimate for performance: keep ~30 points
        Dim pts2 As New List(Of Point)
        ' The stride is the integer part of Count/30. For example, 95 points give stride 3, which
        ' keeps indices 0, 3, … 93 (32 points), and the last point 94 is appended below.
        Dim stride As Integer = Math.Max(1, CInt(Math.Floor(pts.Count / 30)))
        For i = 0 To pts.Count - 1 Step stride
            pts2.Add(pts(i))
        Next
        ' The end point is always kept, so the curve ends exactly where the data does, whatever
        ' the stride.
        If pts2(pts2.Count - 1) <> pts(pts.Count - 1) Then
            pts2.Add(pts(pts.Count - 1))
        End If
        If pts2.Count < 4 Then Return MkPolyline(pts, c, th, Nothing)

        ' Build smooth path using Catmull-Rom to Bezier conversion
        Dim fig As New PathFigure() With {.StartPoint = pts2(0), .IsClosed = False, .IsFilled = False}
        For i = 0 To pts2.Count - 2
            ' At the ends, the missing neighbour is replaced by the end point itself (index
            ' clamped), so the first and last segments start or end with a flat tangent.
            Dim p0 As Point = pts2(Math.Max(0, i - 1))
            Dim p1 As Point = pts2(i)
            Dim p2 As Point = pts2(i + 1)
            Dim p3 As Point = pts2(Math.Min(pts2.Count - 1, i + 2))

            ' Catmull-Rom to Bezier: CP1 = p1 + (p2-p0)/6, CP2 = p2 - (p3-p1)/6
            Dim cp1 As New Point(p1.X + (p2.X - p0.X) / 6, p1.Y + (p2.Y - p0.Y) / 6)
            Dim cp2 As New Point(p2.X - (p3.X - p1.X) / 6, p2.Y - (p3.Y - p1.Y) / 6)

            ' Each Bezier runs from p1 to p2. The figure's start point supplies the first p1, so
            ' consecutive segments join without gaps.
            fig.Segments.Add(New BezierSegment(cp1, cp2, p2, True))
        Next

        Dim geo As New PathGeometry()
        geo.Figures.Add(fig)
        Dim path As New Path() With {.Data = geo}
        path.Stroke = New SolidColorBrush(c)
        path.StrokeThickness = th
        path.StrokeLineJoin = System.Windows.Media.PenLineJoin.Round
        path.StrokeStartLineCap = System.Windows.Media.PenLineCap.Round
        path.StrokeEndLineCap = System.Windows.Media.PenLineCap.Round
        Return path
    End Function

    Private Sub UpdateResults()
        ' The test force defaults to 1.0 when the field is blank or unparsable.
        Dim f As Double = ParseDouble(tbFtest, 1.0)
        Dim r As SpiderResult = _result

        ' When Covered=False show the output boxes as "—" instead of
        ' publishing meaningless numbers.
        If Not r.Covered Then
            tbResKms.Text = "—"
            tbResCms.Text = "—"
            tbResXmaxUp.Text = "—"
            tbResXmaxDn.Text = "—"
        Else
            tbResKms.Text = $"{r.Kms:F4}"
            tbResCms.Text = $"{r.Cms:F5}"
            ' Both displayed values are capped at the tighter valid width. The "Up" box gets the
            ' XC75-based Xmax(10) and the "Dn" box the XC50-based Xmax(20), matching the
            ' validation text in CalculateAll.
            Dim xVPushR As Double = Math.Min(XValidPos(r), XValidNeg(r))
            Dim xC10DispR As Double = If(xVPushR > 0, Math.Min(r.XC75, xVPushR), r.XC75)
            Dim xC20DispR As Double = If(xVPushR > 0, Math.Min(r.XC50, xVPushR), r.XC50)
            tbResXmaxUp.Text = $"{xC10DispR:F2}"
            tbResXmaxDn.Text = $"{xC20DispR:F2}"
        End If

        ' Pitch is shown even when the result is not covered.
        tbResPitch.Text = $"{r.Pitch:F2}"

        ' Aspect angle: derive from EffPitch/H so tooltip matches displayed pitch.
        ' Profile-aware: single arc = 2*atan(π·H/EffPitch); connected shape = 90-ConnectorAngle;
        ' semicircle = 2*atan(4·H/EffPitch).
        Dim _effPitchAsp As Double = Math.Max(0.001, r.EffPitch)
        Dim _hAsp As Double = r.H_eff
        Dim aspAngle As Double
        Select Case _params.ProfileType
            Case 0   ' SingleArc
                ' For example, H = 3 and EffPitch = 10 give atan(0.942) ≈ 43.3°, so the aspect is
                ' about 86.6°.
                aspAngle = 2.0 * Math.Atan(Math.PI * _hAsp / _effPitchAsp) * 180.0 / Math.PI
            Case 1
                ' For arc-and-line profiles the angle comes only from the connector angle. For
                ' example, 45° gives 45°.
                aspAngle = 90.0 - _params.ConnectorAngle
            Case 2
                aspAngle = 90.0 - _params.ConnectorAngle
            Case 3
                aspAngle = 90.0 - _params.ConnectorAngle
            Case 4   ' SemiCircle
                aspAngle = 2.0 * Math.Atan(4.0 * _hAsp / _effPitchAsp) * 180.0 / Math.PI
            Case Else
                aspAngle = 2.0 * Math.Atan(Math.PI * _hAsp / _effPitchAsp) * 180.0 / Math.PI
        End Select
        tbResAspect.Text = $"{aspAngle:F1}°"

        ' The test force is turned into a displacement through the nonlinear stiffness, shown to
        ' three decimals.
        tbResXnl.Text = If(r.Covered, $"{SpiderGeometry.X_from_F(f, r, _params):F3}", "—")

        ' Static deflection under test masses (x = m * g / Kms)
        If r.Covered AndAlso r.Kms > 0 Then
            Dim Kms As Double = r.Kms
            Dim xMax As Double = PlotXmax(r)
            Dim g As Double = 9.81
            Dim masses() As Double = {0.05, 0.1, 0.15, 0.2, 0.5}
            Dim tbs() As TextBlock = {tbMass50, tbMass100, tbMass150, tbMass200, tbMass500}
            For i = 0 To 4
                Dim mi As Double = masses(i)
                ' Masses are in kg and Kms is in N/mm, so the result is in mm. For example, 0.1 kg
                ' × 9.81 / 2 N/mm ≈ 0.49 mm.
                Dim lin As Double = mi * g / Kms
                ' A linear estimate beyond the plot limit is shown only as ">limit", because the
                ' linear spring does not hold there.
                If lin > xMax Then
                    tbs(i).Text = $">{xMax:F1} mm"
                Else
                    tbs(i).Text = $"{lin:F2} mm"
                End If
            Next
        Else
            tbMass50.Text = "—" : tbMass100.Text = "—" : tbMass150.Text = "—"
            tbMass200.Text = "—" : tbMass500.Text = "—"
        End If

        ' Status badge: shape check against the marked edge plus the marked verdict.
        Dim xVPush2 As Double = Math.Min(XValidPos(r), XValidNeg(r))
        ' This is the same past-the-edge test as xC20Past in CalculateAll, but it uses the
        ' fallback widths when a direction has no marked edge.
        Dim polyXC2 As Boolean = (xVPush2 > 0 AndAlso r.XC50 > xVPush2 + 0.0001)
        Dim shapeBad As Boolean = polyXC2
        Dim uiGeom As String = If(r.MarkedVerdict, "").Trim().ToUpperInvariant()
        ' The marked-stipulation verdict, propagated through the result.
        If shapeBad OrElse uiGeom = "BAD" Then
            tbResStatus.Text = "⛔  BAD"
            StatusBadge.Background = New SolidColorBrush(Color.FromRgb(180, 20, 20))
        ElseIf uiGeom = "CAUTION" Then
            tbResStatus.Text = "⚠  CAUTION"
            StatusBadge.Background = New SolidColorBrush(Color.FromRgb(200, 140, 0))
        ElseIf uiGeom = "GOOD" Then
            tbResStatus.Text = "✓  GOOD"
            StatusBadge.Background = New SolidColorBrush(Color.FromRgb(40, 140, 40))
        Else
            tbResStatus.Text = "—"
            StatusBadge.Background = New SolidColorBrush(Color.FromRgb(120, 120, 120))
        End If
    End Sub


    Private Function BuildNeckPoints(disp As Double, scaleR As Double,
                                     cyMid As Double, scaleZ As Double,
                                     mL As Double) As PointCollection
        Dim r As SpiderResult = _result
        Dim pts As New PointCollection()

        ' The neck is sampled at 61 evenly spaced radii from the centre (r = 0) to R_inner.
        Const N As Integer = 60
        For i As Integer = 0 To N
            Dim r_s As Double = r.R_inner * i / N
            Dim z_s As Double = SpiderGeometry.NeckZ_neutral(r_s, r) + disp
            ' Canvas Y grows downward, so heights are subtracted from the mid line. Radius runs
            ' right from the left margin mL.
            pts.Add(New Point(mL + r_s * scaleR, cyMid - z_s * scaleZ))
        Next

        Return pts
    End Function

    ' Roll profile points: optional fillet trough, tapered roll samples, then
    ' the outer lip/cup.
    Private Function BuildRollPoints(disp As Double, scaleR As Double,
                                     cyMid As Double, scaleZ As Double,
                                     mL As Double) As PointCollection
        Dim r As SpiderResult = _result
        Dim pts As New PointCollection()

        ' The neck height at R_inner, including displacement, is the reference that both the
        ' fillet and the roll taper attach to.
        Dim z_neck As Double = SpiderGeometry.NeckZ_neutral(r.R_inner, r) + disp

        ' Fillet trough: transition from R_inner to R_roll_start (no Z offset)
        If r.FilletR > 0 Then
            ' There are 13 points, all at the neck height, so the fillet trough is drawn flat from
            ' R_inner to R_roll_start.
            For fi As Integer = 0 To 12
                Dim rf As Double = r.R_inner + (r.R_roll_start - r.R_inner) * fi / 12.0
                pts.Add(New Point(mL + rf * scaleR, cyMid - z_neck * scaleZ))
            Next
        End If

        ' Absolute Z at R_roll_start (radial arm base) and taper slope there.
        ' The taper phases linearly from this base reference.
        Dim z_rollStartAbs As Double = SpiderGeometry.Z_full(r.R_roll_start, disp, r)
        ' Z_base is the step between the neck end and the roll profile's own height at its start.
        ' Adding it back in full at R_roll_start makes the first roll sample meet the neck
        ' exactly.
        Dim Z_base As Double = z_neck - z_rollStartAbs        ' drop from neck to arm base
        Dim EffPitch_e As Double = Math.Max(0.001, r.Pitch)   ' taper distance = 1 pitch

        ' Sample the rolls: absolute heights, linear taper phase to 0 at ~1 pitch.
        Const nRoll As Integer = 240
        For ri As Integer = 0 To nRoll - 1
            Dim r_s As Double = r.R_roll_start + (r.R_rolls_outer - r.R_roll_start) * ri / nRoll
            Dim z_fp As Double = SpiderGeometry.Z_full(r_s, disp, r)
            ' The taper factor falls linearly from 1 at R_roll_start to 0 one pitch outward. For
            ' example, with a pitch of 8 mm and a point 4 mm out, the factor is 0.5 and half of
            ' Z_base is added. Beyond one pitch the rolls follow Z_full alone.
            Dim taperFactor As Double = Math.Max(0, 1.0 - (r_s - r.R_roll_start) / EffPitch_e)
            Dim z_taper As Double = Z_base * taperFactor
            ' ri stops at nRoll − 1, so R_rolls_outer itself is not sampled. The lip points below
            ' supply that radius.
            pts.Add(New Point(mL + r_s * scaleR, cyMid - (z_fp + z_taper) * scaleZ))
        Next

        ' Outer block top: LipZ less CupHeight. Absent a cup, block top = LipZ.
        Dim zBlockTopX As Double = r.LipZ - r.CupHeight

        If r.CupHeight > 0 Then
            ' A cup with radial extent adds a single point straight to the block top at the
            ' widened radius. Otherwise it steps down vertically at R_rolls_outer.
            If r.CupRadialExtent > 0.001 Then
                ' Cup jog outboard to R_rolls_outer + CupRadialExtent
                Dim d_rCup As Double = r.R_rolls_outer + r.CupRadialExtent
                pts.Add(New Point(mL + d_rCup * scaleR, cyMid - zBlockTopX * scaleZ))
            Else
                ' Flat face: vertical face at R_rolls_outer
                pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - r.LipZ * scaleZ))
                pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - zBlockTopX * scaleZ))
            End If
            ' The final point carries the block top flat out to the outer radius R_outer.
            pts.Add(New Point(mL + r.R_outer * scaleR, cyMid - zBlockTopX * scaleZ))
        Else
            ' Without a cup, the lip is a flat run at LipZ from R_rolls_outer to R_outer.
            pts.Add(New Point(mL + r.R_rolls_outer * scaleR, cyMid - r.LipZ * scaleZ))
            pts.Add(New Point(mL + r.R_outer * scaleR, cyMid - r.LipZ * scaleZ))
        End If

        Return pts
    End Function

#End Region

End Class
