Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ''' ------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Draws the axial section of the moving assembly: cone + surround + dust cap,
    ''' with dimension annotations and the assembly masses.
    ''' </summary>
    Private Sub DrawAssembly(cvs As Canvas, Optional xd As Double = 0, Optional dyn As Boolean = False)
        ' ActualWidth and ActualHeight are zero before the first layout pass, so an early call
        ' draws nothing.
        Dim w As Double = cvs.ActualWidth
        Dim h As Double = cvs.ActualHeight
        If w < 60 OrElse h < 60 Then Return

        ' ----- rebuild sections at the requested displacement ---------------
        Dim sec As AsmSections = BuildAssemblySections(xd, dyn)
        ' When the sections cannot be built, nothing is drawn and the mass readouts keep their
        ' previous text.
        If sec Is Nothing Then Return

        Dim P = sec.EdgeParameters
        ' Outer radius of the surround; together with OuterLip it fixes the horizontal extent.
        Dim half As Double = P.OD / 2

        ' top of the geometry above the air surface
        Dim ModelHeight As Double = sec.HighPassPoint + 3

        ' dust-cap top: find max Y in capCl
        Dim yTopGeo As Double = 0.0
        ' Starts from 0, so a cap lying wholly below the axis gives yTopGeo equal to the two
        ' thicknesses alone.
        For Each p2 In sec.CapCl
            yTopGeo = Math.Max(yTopGeo, p2.Y)
        Next
        ' Adds the dust-cap and cone thickness because the cap centreline lies below the outer
        ' face of its band.
        yTopGeo += sec.DustT + sec.ConeT

        ' If flat-disc section, include dust-cap region in the vertical extent.
        If sec.DProf = 1 AndAlso yTopGeo > ModelHeight Then ModelHeight = yTopGeo

        ' bottom geometry offset (-[cone depth + neckH + 3])
        Dim yBotGeo As Double = -sec.Depth - sec.NeckH - 3

        ' For animated overviews, reserve fixed top/bottom safety space so the
        ' surround motion cannot collide with cap/air-side labels regardless of
        ' instantaneous displacement value.
        If dyn Then
            ' Uses the larger of the current displacement and the slider's full range. For a
            ' slider range of -10..+12 and xd = 3, both ends grow by 12, so the scale stays the
            ' same on every frame unless |xd| goes past the slider range.
            Dim maxAbsX As Double = Math.Abs(xd)
            If slDisplacement IsNot Nothing Then
                maxAbsX = Math.Max(maxAbsX, Math.Max(Math.Abs(slDisplacement.Maximum), Math.Abs(slDisplacement.Minimum)))
            End If
            ' Falls back to the current displacement alone when the slider limits give NaN or
            ' infinity.
            If Double.IsNaN(maxAbsX) OrElse Double.IsInfinity(maxAbsX) Then
                maxAbsX = Math.Abs(xd)
            End If
            ModelHeight += maxAbsX
            yBotGeo -= maxAbsX
        End If

        ' ----- coordinate mapping ------------------------------------------
        Dim xMax As Double
        ' Half width in model millimetres, with 2 mm of free space beyond the outer lip.
        xMax = half + P.OuterLip + 2   ' half width including the outer lip
        ' Serves as the top and bottom margin and, in half-section mode, also as the left margin;
        ' the scale subtracts it on both sides.
        Dim OriginY As Double = 46   ' margin, bigger for 3D buttons + badge

        ' A full section needs twice the half width horizontally.
        Dim secW As Double = If(_sectionFull, 2 * xMax, xMax)

        ' Scale so that the whole section fits into the canvas.
        Dim Scale As Double = Math.Min((w - 2 * OriginY) / Math.Max(secW, 1),
                                   (h - 2 * OriginY) / Math.Max(ModelHeight - yBotGeo, 1))
        If Scale <= 0 Then Return
        ' A full section is centred on the canvas, and a half section starts at the left margin.
        Dim OriginX As Double = If(_sectionFull, w / 2, OriginY)

        ' Dimension annotations are drawn only at rest, within ±0.005 mm of zero displacement.
        Dim isZero As Boolean = Math.Abs(xd) <= 0.005

        ' ----- colors for the assembly parts ---------------------------------
        Dim brCone = New SolidColorBrush(Color.FromRgb(&H1A, &H56, &HA0))   ' blue cone
        Dim brSurr = New SolidColorBrush(Color.FromRgb(&H2E, &H8B, &H57))   ' green surround
        Dim brDust = New SolidColorBrush(Color.FromRgb(&HB8, &H86, &H10))   ' gold dust cap
        Dim brGray = New SolidColorBrush(Color.FromRgb(&HC0, &HCC, &HDC))   ' gray center line

        ' The value is in model units so it becomes 0.7 px after scaling. At Scale = 4 px/mm it is
        ' 0.175 mm, so even a zero-thickness band keeps at least 1.4 px of width.
        Dim MinHalfWidth As Double = 0.7 / Math.Max(Scale, 0.0001) ' at least 0.7 px regardless of scale
        ' Offsets the centreline by half the thickness on each side along a per-point normal and
        ' fills one quadrilateral per segment between the two offset lines. Empty lists and
        ' non-positive thickness draw nothing.
        Dim DrawSection = Sub(cl As List(Of Point), thickness As Double, brFill As Brush)
            If cl Is Nothing OrElse cl.Count = 0 OrElse thickness <= 0 Then
                Return
            End If

            Dim innerCl As New List(Of Point)()
            Dim outerCl As New List(Of Point)()
            Dim halfT As Double = Math.Max(thickness / 2, MinHalfWidth)

            ' Stable per-point normal approximation (adjacent-point tangent + outward normal)
            For k As Integer = 0 To cl.Count - 1
                ' Uses central differences inside the list and one-sided differences at the two
                ' ends.
                Dim iPrev As Integer = Math.Max(0, k - 1)
                Dim iNext As Integer = Math.Min(cl.Count - 1, k + 1)

                Dim tx As Double = cl(iNext).X - cl(iPrev).X
                Dim ty As Double = cl(iNext).Y - cl(iPrev).Y
                Dim tl As Double = Math.Sqrt(tx * tx + ty * ty)
                ' For coincident neighbours the tangent stays (0,0), so the normal is zero and the
                ' band pinches to the centreline at that point.
                If tl < 0.000001 Then tl = 1.0

                ' Right normal (outward for right-branch profiles)
                Dim nx As Double = -ty / tl
                Dim ny As Double = tx / tl

                innerCl.Add(New Point(cl(k).X + nx * halfT, cl(k).Y + ny * halfT))
                outerCl.Add(New Point(cl(k).X - nx * halfT, cl(k).Y - ny * halfT))
            Next

            ' Full section also draws the mirrored (left) half.
            Dim sides As Boolean() = If(_sectionFull, New Boolean() {False, True}, New Boolean(0) {})
            For Each mirror As Boolean In sides
                ' A list of n points gives n-1 polygons. Fill and stroke share the same brush so
                ' adjacent quads leave no visible seams.
                For qq As Integer = 0 To innerCl.Count - 2
                    Dim border As New Polygon() With {.Fill = brFill, .Stroke = brFill, .StrokeThickness = 0.6}
                    Dim pc As New PointCollection()
                    For Each pt As Point In New Point() {innerCl(qq), innerCl(qq + 1), outerCl(qq + 1), outerCl(qq)}
                        ' Maps model to screen with Y flipped: ModelHeight lands on OriginY. With
                        ' ModelHeight = 20, y = 0 and Scale = 4, the point is drawn 80 px below
                        ' the top margin.
                        pc.Add(New Point(OriginX + If(mirror, -pt.X, pt.X) * Scale, OriginY + (ModelHeight - pt.Y) * Scale))
                    Next
                    border.Points = pc
                    cvs.Children.Add(border)
                Next
            Next
        End Sub

        ' ----- draw cone, surround, dust cap -----------------------------
        ' axis of symmetry (dashed line)
        cvs.Children.Add(New Line() With {.X1 = OriginX, .Y1 = OriginY * 0.4, .X2 = OriginX, .Y2 = h - OriginY * 0.4, .Stroke = brGray, .StrokeThickness = 1, .StrokeDashArray = New DoubleCollection(New Double() {4, 3})})

        ' Cone band (rim → neck)
        DrawSection(sec.ConeCl, sec.ConeT, brCone)

        ' Surround: lips drawn plainly, the free part coloured from SurrS with the jet map.
        If sec.FeaSucceeded Then
            ' The first LipCount points form the inner lip and are drawn in plain green, so
            ' LipCount must not exceed the number of surround points.
            DrawSection(New List(Of Point)(sec.SurrCl.GetRange(0, sec.LipCount)), P.T, brSurr)
            ' The last two points form the outer lip segment, also in plain green.
            DrawSection(New List(Of Point) From {sec.SurrCl(sec.SurrCl.Count - 2), sec.SurrCl(sec.SurrCl.Count - 1)}, P.T, brSurr)

            ' The coloured part starts at the last inner-lip point and ends at the first outer-lip
            ' point, so it joins both lips. With 50 points and LipCount = 5, points 4..48 give 45
            ' offsets and 44 coloured quads.
            Dim iFirst As Integer = sec.LipCount - 1
            Dim iLast As Integer = sec.SurrCl.Count - 2
            Dim halfT As Double = Math.Max(P.T / 2, MinHalfWidth)
            Dim innerCl As New List(Of Point)()
            Dim outerCl As New List(Of Point)()

            For k As Integer = iFirst To iLast
                ' Neighbours are clamped to the coloured range, so the end normals come from
                ' one-sided differences inside the free part rather than from the lip points.
                Dim iPrev As Integer = Math.Max(iFirst, k - 1)
                Dim iNext As Integer = Math.Min(iLast, k + 1)

                Dim tx As Double = sec.SurrCl(iNext).X - sec.SurrCl(iPrev).X
                Dim ty As Double = sec.SurrCl(iNext).Y - sec.SurrCl(iPrev).Y
                Dim tl As Double = Math.Sqrt(tx * tx + ty * ty)
                If tl < 0.000001 Then tl = 1.0

                Dim nx As Double = -ty / tl
                Dim ny As Double = tx / tl

                innerCl.Add(New Point(sec.SurrCl(k).X + nx * halfT, sec.SurrCl(k).Y + ny * halfT))
                outerCl.Add(New Point(sec.SurrCl(k).X - nx * halfT, sec.SurrCl(k).Y - ny * halfT))
            Next

            Dim sides As Boolean() = If(_sectionFull, New Boolean() {False, True}, New Boolean(0) {})
            For Each mirror As Boolean In sides
                For qq As Integer = 0 To innerCl.Count - 2
                    ' Each quad is coloured by the mean of SurrS at its two end points, so SurrS
                    ' must hold at least one value per surround point up to iLast.
                    Dim sMid As Double = (sec.SurrS(iFirst + qq) + sec.SurrS(iFirst + qq + 1)) * 0.5
                    Dim brJet As New SolidColorBrush(JetColormap(sMid))
                    Dim border As Polygon = New Polygon() With {.Fill = brJet, .Stroke = brJet, .StrokeThickness = 0.6}
                    Dim pc As New PointCollection()
                    For Each pt As Point In New Point() {innerCl(qq), innerCl(qq + 1), outerCl(qq + 1), outerCl(qq)}
                        pc.Add(New Point(OriginX + If(mirror, -pt.X, pt.X) * Scale, OriginY + (ModelHeight - pt.Y) * Scale))
                    Next
                    border.Points = pc
                    cvs.Children.Add(border)
                Next
            Next

        Else
            ' Without a successful FEA result, the whole surround is one green band.
            DrawSection(sec.SurrCl, P.T, brSurr)
        End If

        ' Dust cap and its back part.
        DrawSection(sec.CapCl, sec.DustT, brDust)
        ' The back part of the cap uses its own thickness BackT but shares the dust-cap colour.
        DrawSection(sec.CapBackCl, sec.BackT, brDust)

        ' ----- compute and display assembly masses -------------------------
        Dim masses As AsmMasses = ComputeAssemblyMasses(sec)
        If masses IsNot Nothing Then
            Dim md As Double = masses.MDiaphragm
            ' Each readout TextBlock is optional; any that are missing are skipped.
            If tbAsmSurrM IsNot Nothing Then tbAsmSurrM.Text = String.Format("{0:F2}", masses.MSurr)
            If tbAsmConeM IsNot Nothing Then tbAsmConeM.Text = String.Format("{0:F2}", masses.MCone)
            If tbAsmDustM IsNot Nothing Then tbAsmDustM.Text = String.Format("{0:F2}", masses.MDust)
            If tbAsmMmd IsNot Nothing Then tbAsmMmd.Text = String.Format("{0:F2}", md)
            ' A non-positive resonance is shown as a dash rather than a number.
            If tbAsmFo IsNot Nothing Then tbAsmFo.Text = If(masses.FoHz > 0, masses.FoHz.ToString("F1"), "—")
            If tbAsmXmax IsNot Nothing Then
                ' The Xmax readouts come from the last edge solution, not from the sections, so
                ' they do not change with the displacement being drawn.
                tbAsmXmax.Text = If(_edgeResult IsNot Nothing AndAlso _edgeResult.IsValid, String.Format("{0:F1}", _edgeResult.Xmax), "—")
            End If
            If tbAsmXmax20 IsNot Nothing Then
                tbAsmXmax20.Text = If(_edgeResult IsNot Nothing AndAlso _edgeResult.IsValid, String.Format("{0:F1}", _edgeResult.Xmax20), "—")
            End If

            ' Feed into the results table when this drawn canvas is the main one.
            If cvs Is MainDrawCanvas Then
                ' Only feed the results table while the animation is not playing
                If _animTimer Is Nothing OrElse Not _animTimer.IsEnabled Then
                    ' Fires on every qualifying redraw, not only when values change, so handlers
                    ' may receive the same feed repeatedly.
                    RaiseEvent DesignComputed(MakeFeed(masses))
                End If
            End If

            ' The displacement label sits at the top left, and the info badge below moves down to
            ' 24 px in this mode to clear it.
            If dyn Then
                AddLabel(cvs, String.Format("x = {0:F2} mm", xd), 8, 6,
                     New SolidColorBrush(Color.FromRgb(&H22, &H66, &HAA)), 10, False)
            End If

            ' ----- dimension annotations ----------------------------------------
            If isZero Then
                Dim br = New SolidColorBrush(Color.FromRgb(&H66, &H77, &H88))

                ' Uses the same model-to-screen mapping as DrawSection, so the annotations line up
                ' with the bands.
                Dim ToScreenX = Function(x As Double) OriginX + x * Scale
                Dim ToScreenY = Function(y As Double) OriginY + (ModelHeight - y) * Scale

                ' Cone OD dimension
                Dim yBase As Double = ToScreenY(yBotGeo)
                Dim yCone = yBase + 26
                ' The extension line runs from the cone rim at y = 0 down to the dimension line,
                ' and 4 px ticks mark both ends.
                cvs.Children.Add(MkDash(ToScreenX(sec.ConeOD / 2), ToScreenY(0), ToScreenX(sec.ConeOD / 2), yCone, br, 0.7))
                cvs.Children.Add(MkLine(ToScreenX(0), yCone, ToScreenX(sec.ConeOD / 2), yCone, br, 0.8))
                cvs.Children.Add(MkLine(ToScreenX(0), yCone - 4, ToScreenX(0), yCone + 4, br, 0.8))
                cvs.Children.Add(MkLine(ToScreenX(sec.ConeOD / 2), yCone - 4, ToScreenX(sec.ConeOD / 2), yCone + 4, br, 0.8))
                ' The label is centred between the axis and the cone rim, 3 px below the line.
                AddLabel(cvs, String.Format("Cone Ø{0:F1}", sec.ConeOD), (ToScreenX(0) + ToScreenX(sec.ConeOD / 2)) / 2, yCone + 3, br, 9, True)

                ' VC ID dimension
                Dim yVC = yBase + 10
                ' The voice-coil extension starts at the neck height, -Depth.
                cvs.Children.Add(MkDash(ToScreenX(sec.VoiceCoilInnerDiameter / 2), ToScreenY(-sec.Depth), ToScreenX(sec.VoiceCoilInnerDiameter / 2), yVC, br, 0.7))
                cvs.Children.Add(MkLine(ToScreenX(0), yVC, ToScreenX(sec.VoiceCoilInnerDiameter / 2), yVC, br, 0.8))
                cvs.Children.Add(MkLine(ToScreenX(0), yVC - 4, ToScreenX(0), yVC + 4, br, 0.8))
                cvs.Children.Add(MkLine(ToScreenX(sec.VoiceCoilInnerDiameter / 2), yVC - 4, ToScreenX(sec.VoiceCoilInnerDiameter / 2), yVC + 4, br, 0.8))
                AddLabel(cvs, String.Format("VC Ø{0:F1}", sec.VoiceCoilInnerDiameter), (ToScreenX(0) + ToScreenX(sec.VoiceCoilInnerDiameter / 2)) / 2, yVC + 3, br, 9, True)

                ' Depth (vertical dim on right side)
                Dim xDim = ToScreenX(xMax) + 14
                ' Extension lines from the rim (y = 0) and the neck (-Depth) reach a vertical
                ' dimension 14 px to the right of the section's extent.
                cvs.Children.Add(MkDash(ToScreenX(sec.ConeOD / 2), ToScreenY(0), xDim, ToScreenY(0), br, 0.7))
                cvs.Children.Add(MkDash(ToScreenX(sec.VoiceCoilInnerDiameter / 2), ToScreenY(-sec.Depth), xDim, ToScreenY(-sec.Depth), br, 0.7))
                cvs.Children.Add(MkLine(xDim, ToScreenY(0), xDim, ToScreenY(-sec.Depth), br, 0.8))
                cvs.Children.Add(MkLine(xDim - 4, ToScreenY(0), xDim + 4, ToScreenY(0), br, 0.8))
                cvs.Children.Add(MkLine(xDim - 4, ToScreenY(-sec.Depth), xDim + 4, ToScreenY(-sec.Depth), br, 0.8))
                AddLabel(cvs, String.Format("Depth {0:F1}", sec.Depth), xDim + 5, (ToScreenY(0) + ToScreenY(-sec.Depth)) / 2 - 6, br, 9, False)

                ' H_pp: via distance between surround extremes.
                Dim zTop As Double = Double.MinValue
                Dim zBot As Double = Double.MaxValue
                For Each pt0 In sec.SurrRest
                    If pt0.Y > zTop Then zTop = pt0.Y
                    If pt0.Y < zBot Then zBot = pt0.Y
                Next
                ' A bar is drawn only when the surround rises more than 0.05 mm. Its length is the
                ' measured span of SurrRest, while its label shows HighPassPoint.
                If zTop > zBot + 0.05 Then
                    Dim xHpp = ToScreenX(half + P.OuterLip) + 8
                    cvs.Children.Add(MkLine(xHpp, ToScreenY(zBot), xHpp, ToScreenY(zTop), br, 0.8))
                    cvs.Children.Add(MkLine(xHpp - 4, ToScreenY(zBot), xHpp + 4, ToScreenY(zBot), br, 0.8))
                    cvs.Children.Add(MkLine(xHpp - 4, ToScreenY(zTop), xHpp + 4, ToScreenY(zTop), br, 0.8))
                    AddLabel(cvs, String.Format("H_pp {0:F2}", sec.HighPassPoint), xHpp + 5, (ToScreenY(zBot) + ToScreenY(zTop)) / 2 - 6, br, 9, False)
                End If

                ' ----- profile curvature annotations (dark orange) -----------
                Dim brR = New SolidColorBrush(Color.FromRgb(&HC0, &H40, &H20))

                ' Without the combo box or the slider, the profile defaults to 0 and the curvature
                ' to 0, which selects the cone-angle label.
                Dim profIdx As Integer = If(cbConeProfile IsNot Nothing, cbConeProfile.SelectedIndex, 0)
                Dim curvVal As Double = If(slConeCurv IsNot Nothing, slConeCurv.Value, 0)

                ' Straight distance from VC ID/2 to Cone OD/2 over the cone depth
                Dim rMin As Double = sec.VoiceCoilInnerDiameter / 2
                ' dLine is the straight chord of the cone from neck to rim. With rMin = 13, rMax =
                ' 50 and Depth = 20 it is √(37² + 20²) ≈ 42.06.
                Dim rMax As Double = sec.ConeOD / 2
                Dim dLine As Double = Math.Sqrt((rMax - rMin) ^ 2 + sec.Depth ^ 2)

                ' Build descriptive label based on profile
                Dim rLabel As String
                ' For profile 1, the sag is |curv|·dLine/4 and the radius is that of the circle
                ' through the chord ends with that sag, ((c/2)² + s²)/(2s). For curv = 0.5 and
                ' dLine = 42.06: sag ≈ 5.26, R ≈ (442.3 + 27.6)/10.52 ≈ 44.7.
                If profIdx = 1 AndAlso Math.Abs(curvVal) * dLine / 4 > 0.01 Then
                    Dim sag As Double = Math.Abs(curvVal) * dLine / 4
                    Dim rVal As Double = (dLine * dLine / 4 + sag * sag) / (2 * sag)
                    rLabel = String.Format("R {0:F1}", rVal) & If(curvVal < 0, " (concave)", "")
                ElseIf profIdx = 2 AndAlso curvVal > 0.001 Then
                    ' For profile 2 the exponent shown is 1/(1 + 3c); with c = 0.5 that gives n =
                    ' 0.40.
                    rLabel = String.Format("flare n = {0:F2}", 1 / (1 + 3 * curvVal))
                Else
                    ' Otherwise the straight-cone angle from horizontal is shown, e.g. atan2(20,
                    ' 37) ≈ 28.4°. The 0.1 floor keeps a zero radial run from dividing by zero and
                    ' yields close to 90°.
                    rLabel = String.Format("∠ {0:F1}°", Math.Atan2(sec.Depth, Math.Max(0.1, rMax - rMin)) * 180 / Math.PI)
                End If

                ' Label placed at mid-height of the cone band
                If sec.ConeCl.Count > 4 Then
                    ' Takes a point near the middle of the cone centreline: with 30 points the
                    ' index is 2 + 28 \ 2 = 16. The leader runs 22 px right and 20 px down.
                    Dim mid As Point = sec.ConeCl(2 + (sec.ConeCl.Count - 2) \ 2)
                    cvs.Children.Add(MkLine(ToScreenX(mid.X), ToScreenY(mid.Y),
                                               ToScreenX(mid.X) + 22, ToScreenY(mid.Y) + 20, brR, 0.8))
                    AddLabel(cvs, rLabel, ToScreenX(mid.X) + 24, ToScreenY(mid.Y) + 20, brR, 9, False)
                End If

                ' Dust cap curvature
                If sec.DProf = 0 OrElse sec.DProf = 1 Then
                    ' The cap radius uses the same chord-and-sag formula: diameter 30 and height 5
                    ' give (225 + 25)/10 = 25.
                    If sec.DustH > 0.1 AndAlso sec.CapCl.Count > 1 Then
                        Dim capR As Double = (Math.Pow(sec.DustDia / 2, 2) + sec.DustH ^ 2) / (2 * sec.DustH)
                        ' The label is anchored at the topmost cap point, with a leader up and to
                        ' the right.
                        Dim capMid As Point = sec.CapCl(0)
                        For Each cp In sec.CapCl
                            If cp.Y > capMid.Y Then capMid = cp
                        Next
                        cvs.Children.Add(MkLine(ToScreenX(capMid.X), ToScreenY(capMid.Y),
                                                   ToScreenX(capMid.X) + 18, ToScreenY(capMid.Y) - 16, brR, 0.8))
                        AddLabel(cvs, String.Format("Cap R {0:F1}", capR), ToScreenX(capMid.X) + 20, ToScreenY(capMid.Y) - 26, brR, 9, False)
                    End If
                End If

                ' Edge curvature: circle through the surround span and its peak height.
                Dim rJoint As Double = (P.OD - P.ID) / 2
                ' An empty label means no edge-radius annotation; any surround type not handled
                ' below falls through to that.
                Dim brRLabel As String = ""
                If sec.HighPassPoint > 0.05 Then
                    If P.Type = 0 OrElse P.Type = 1 Then
                        ' For types 0 and 1, the radial surround width is the chord and
                        ' HighPassPoint is the sag: a width of 10 and a height of 3 give (25 +
                        ' 9)/6 ≈ 5.67.
                        Dim rArc As Double = (rJoint * rJoint / 4 + sec.HighPassPoint * sec.HighPassPoint) / (2 * sec.HighPassPoint)
                        brRLabel = String.Format("Edge R {0:F1}", rArc)
                    ElseIf P.Type = 5 OrElse P.Type = 6 Then
                        ' Type 5 always uses two rolls; type 6 uses N_rolls, but never fewer than
                        ' two.
                        Dim nRolls As Integer = If(P.Type = 5, 2, Math.Max(2, P.N_rolls))
                        ' Each roll gets an equal share of the width left after the flats between
                        ' rolls: a width of 20, a flat of 2 and 3 rolls give (20 - 4)/3 ≈ 5.33 per
                        ' roll.
                        Dim rollInner As Double = (rJoint - (nRolls - 1) * Math.Max(0, P.CenterFlat)) / nRolls
                        If rollInner > 0.1 Then
                            Dim rr As Double = (rollInner * rollInner / 4 + sec.HighPassPoint * sec.HighPassPoint) / (2 * sec.HighPassPoint)
                            brRLabel = String.Format("Roll R {0:F1} ×{1}", rr, nRolls)
                        End If
                    ElseIf P.Type = 4 AndAlso _edgeResult IsNot Nothing AndAlso _edgeResult.TR.IsValid Then
                        ' Type 4 mixes R1 and R3 from the edge solution with R2Rad from the
                        ' parameters, and is shown only when that solution's TR is valid.
                        brRLabel = String.Format("R1/R2/R3  {0:F1} / {1:F1} / {2:F1}",
                                                 _edgeResult.TR.R1, P.R2Rad, _edgeResult.TR.R3)
                    ElseIf P.Type = 3 AndAlso P.PleatProfile = 1 Then
                        ' The pleat pitch is the width divided by N_pleats (taken as at least 1),
                        ' and the sag is half of HighPassPoint. The radius then comes from half
                        ' the pitch.
                        Dim pleatR As Double = rJoint / Math.Max(1, P.N_pleats)
                        Dim pleatSag As Double = sec.HighPassPoint / 2
                        If pleatSag > 0.01 Then
                            Dim r As Double = ((pleatR / 2) ^ 2 + pleatSag * pleatSag) / (2 * pleatSag)
                            brRLabel = String.Format("Pleat R {0:F1}", r)
                        End If
                    End If
                End If
                If brRLabel <> "" Then
                    ' The leader starts at the surround point farthest from y = 0 in either
                    ' direction, so SurrRest must not be empty here.
                    Dim pk As Point = sec.SurrRest(0)
                    For Each sp In sec.SurrRest
                        If Math.Abs(sp.Y) > Math.Abs(pk.Y) Then pk = sp
                    Next
                    cvs.Children.Add(MkLine(ToScreenX(pk.X), ToScreenY(pk.Y),
                                               ToScreenX(pk.X) + 16, ToScreenY(pk.Y) - 14, brR, 0.8))
                    AddLabel(cvs, brRLabel, ToScreenX(pk.X) + 18, ToScreenY(pk.Y) - 24, brR, 9, False)
                End If
            End If

            ' ----- mass information badge ------------------------------------
            Dim tbInfo = New TextBlock()
            ' The badge rounds the dimensions to whole millimetres and shows the moving diaphragm
            ' mass to 0.1 g.
            tbInfo.Text = String.Format("Cone Ø{0:F0}×{1:F0}  VC Ø{2:F0}  Cap Ø{3:F0}   Moving diaphragm mass {4:F1} g",
                                        sec.ConeOD, sec.Depth, sec.VoiceCoilInnerDiameter, sec.DustDia, md)
            tbInfo.FontSize = 11
            tbInfo.Foreground = New SolidColorBrush(Color.FromRgb(&H55, &H66, &H77))
            Dim t As TextBlock = tbInfo

            System.Windows.Controls.Canvas.SetLeft(t, 10)
            ' The badge moves down to 24 px in animated mode so it stays below the displacement
            ' label.
            System.Windows.Controls.Canvas.SetTop(t, If(dyn, 24, 6))
            cvs.Children.Add(t)
        End If
    End Sub

    ' =========================================================================
    '  3D revolution geometry
    ' =========================================================================
    Private Function ResampleCl(cl As List(Of Point), sArr As List(Of Double),
                                n As Integer, ByRef sOut As List(Of Double)) As List(Of Point)
        ' sOut is replaced on every call, so the caller always receives a list matching the
        ' returned points.
        sOut = New List(Of Double)()
        Dim o As New List(Of Point)()
        ' An empty or missing profile gives two empty lists.
        If cl Is Nothing OrElse cl.Count = 0 Then Return o
        ' A single point is repeated n + 1 times, taking the first s value or 0.
        If cl.Count = 1 Then
            For i = 0 To n
                o.Add(cl(0))
                sOut.Add(If(sArr IsNot Nothing, sArr(0), 0.0))
            Next
            Return o
        End If

        ' cum holds the arc length from the start of the profile to each point.
        Dim cum(cl.Count - 1) As Double
        cum(0) = 0
        For i = 1 To cl.Count - 1
            cum(i) = cum(i - 1) + Math.Sqrt((cl(i).X - cl(i - 1).X) ^ 2 + (cl(i).Y - cl(i - 1).Y) ^ 2)
        Next
        ' The 1e-6 floor keeps a profile made of repeated points from dividing by zero.
        Dim total = Math.Max(cum(cl.Count - 1), 0.000001)
        Dim k = 0
        ' Produces n + 1 samples evenly spaced by arc length, including both end points.
        For i = 0 To n
            Dim tt = total * i / n
            ' k only moves forward across samples and stops at Count - 2, so k + 1 always indexes
            ' a valid point. Example: for (0,0), (3,0), (3,4), cum is 0, 3, 7; with n = 2 the
            ' middle sample at 3.5 falls in segment 1 with u = 0.125, giving (3, 0.5).
            While k < cl.Count - 2 AndAlso cum(k + 1) < tt : k += 1 : End While
            Dim dl = Math.Max(cum(k + 1) - cum(k), 0.000001)
            Dim u = (tt - cum(k)) / dl
            u = Math.Max(0.0, Math.Min(1.0, u))
            o.Add(New Point(cl(k).X + (cl(k + 1).X - cl(k).X) * u,
                            cl(k).Y + (cl(k + 1).Y - cl(k).Y) * u))
            If sArr IsNot Nothing Then
                ' s values are interpolated with the same u as the points, so sArr must be at
                ' least as long as cl.
                sOut.Add(sArr(k) + (sArr(k + 1) - sArr(k)) * u)
            Else
                sOut.Add(0.0)
            End If
        Next
        Return o
    End Function

    ''' <summary>
    ''' Revolves a profile about the Z axis, using X as the radius and Y as height. Vertices form a
    ''' grid of profile points × (AngularSegmentCount + 1) angles, and the closing column at 2π repeats the
    ''' first so the texture u can reach 1.
    ''' </summary>
    Private Function BuildRevolveMesh(cl As List(Of Point)) As System.Windows.Media.Media3D.MeshGeometry3D
        Dim m As New System.Windows.Media.Media3D.MeshGeometry3D()
        Dim pts As New System.Windows.Media.Media3D.Point3DCollection()
        Dim uvs As New PointCollection()
        Dim idx As New Int32Collection()
        Dim nCl = cl.Count - 1, nT = AngularSegmentCount + 1
        For i = 0 To nCl
            For j = 0 To AngularSegmentCount
                Dim a = j / AngularSegmentCount * 2 * Math.PI
                pts.Add(New System.Windows.Media.Media3D.Point3D(cl(i).X * Math.Cos(a), cl(i).X * Math.Sin(a), cl(i).Y))
                ' u runs around the circumference and v along the profile; Max(1, …) keeps a
                ' single-point profile from dividing by zero.
                uvs.Add(New Point(j / AngularSegmentCount, i / CDbl(Math.Max(1, nCl))))
            Next
        Next
        ' CutMode 1 skips the first 20 of the 80 strips (90°) and CutMode 2 skips 40 (180°). The
        ' vertices remain, but those strips get no triangles.
        Dim keepDeg As Integer = If(CutMode = 1, 20, If(CutMode = 2, 40, 0))
        For i = 0 To nCl - 1
            For j = 0 To AngularSegmentCount - 1
                If keepDeg > 0 AndAlso j < keepDeg Then Continue For
                ' j0/j1 are adjacent angles on ring i and j2/j3 the same angles on ring i + 1,
                ' giving two triangles per quad with a consistent winding order.
                Dim j0 = i * nT + j, j1 = j0 + 1, j2 = (i + 1) * nT + j, j3 = j2 + 1
                idx.Add(j0) : idx.Add(j2) : idx.Add(j1)
                idx.Add(j1) : idx.Add(j2) : idx.Add(j3)
            Next
        Next
        m.Positions = pts : m.TextureCoordinates = uvs : m.TriangleIndices = idx
        Return m
    End Function

    ''' <summary>
    ''' Replaces only the positions and keeps the indices and texture coordinates, so cl must have
    ''' the same point count as the profile the mesh was built from, or the indices no longer match
    ''' the vertices.
    ''' </summary>
    Private Sub UpdateMeshPositions(mesh As System.Windows.Media.Media3D.MeshGeometry3D, cl As List(Of Point))
        If mesh Is Nothing Then Return
        Dim pts As New System.Windows.Media.Media3D.Point3DCollection()
        For i = 0 To cl.Count - 1
            For j = 0 To AngularSegmentCount
                Dim a = j / AngularSegmentCount * 2 * Math.PI
                pts.Add(New System.Windows.Media.Media3D.Point3D(cl(i).X * Math.Cos(a), cl(i).X * Math.Sin(a), cl(i).Y))
            Next
        Next
        mesh.Positions = pts
    End Sub

    ''' <summary>
    ''' Stacks a diffuse colour and a partly transparent warm-white specular highlight with power
    ''' 14; the specular layer is added last and sits on top.
    ''' </summary>
    Private Function MakeSolidMat(r As Byte, g As Byte, b As Byte) As System.Windows.Media.Media3D.MaterialGroup
        Dim grp As New System.Windows.Media.Media3D.MaterialGroup()
        grp.Children.Add(New System.Windows.Media.Media3D.DiffuseMaterial(
            New SolidColorBrush(Color.FromRgb(r, g, b))))
        grp.Children.Add(New System.Windows.Media.Media3D.SpecularMaterial(
            New SolidColorBrush(Color.FromArgb(60, 255, 250, 235)), 14))
        Return grp
    End Function

    ' 256×1 jet colour-map gradient bitmap.
    Private Function CreateJetGradient() As System.Windows.Media.Imaging.BitmapSource
        ' A 256 × 1 Bgra32 bitmap needs a stride of 256 × 4 = 1024 bytes, which is also the size
        ' of the pixel buffer.
        Dim bmp = New System.Windows.Media.Imaging.WriteableBitmap(256, 1, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing)
        Dim px(1023) As Byte
        For i = 0 To 255
            ' Samples JetColormap evenly from 0 to 1 and writes bytes in B, G, R, A order with
            ' full opacity.
            Dim c = JetColormap(i / 255.0)
            px(i * 4) = c.B : px(i * 4 + 1) = c.G : px(i * 4 + 2) = c.R : px(i * 4 + 3) = 255
        Next
        bmp.WritePixels(New Int32Rect(0, 0, 256, 1), px, 1024, 0)
        Return bmp
    End Function

    ''' <summary>
    ''' Routed-event handler that opens the 3D view, passing False.
    ''' </summary>
    Private Sub Show3DAssembly_Click(s As Object, e As RoutedEventArgs)
        Open3DView(False)
    End Sub


End Class
