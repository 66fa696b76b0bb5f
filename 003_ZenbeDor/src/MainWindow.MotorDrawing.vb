Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window


#Region "In-Tab E-Shape Motor Drawing"
    ''' <summary>
    ''' Draws the right-half cross-section of the motor on the
    ''' provided <paramref name="drawCanvas"/> using data supplied in <paramref name="designData"/>.
    ''' Geometry, dimensions and material saturation are all read from the tab's own properties.
    ''' </summary>
    Private Sub DrawMotorOnCanvas(drawCanvas As Canvas, designData As DesignTabData)
        ' Clearing first makes every call a full redraw, and it also hands the C-yoke routine an
        ' empty canvas when it takes over.
        drawCanvas.Children.Clear()

        ' ---- Geometry check: T-Pole vs C-Yoke ----
        If designData.Controls.ContainsKey("MotorGeometry") Then
            ' The geometry control may be a ComboBox or a Button, so its value is read differently
            ' for each. Only the exact text "CYoke" hands drawing to DrawCYokeOnCanvas; a missing
            ' key or any other value falls through to the E-shape drawing below.
            Dim geoControl = designData.Controls("MotorGeometry")
            Dim geoVal As String = ""
            If TypeOf geoControl Is ComboBox Then
                geoVal = GetComboValue(designData, "MotorGeometry")
            ElseIf TypeOf geoControl Is Button Then
                geoVal = CType(geoControl, Button).Content.ToString()
            End If
            If geoVal = "CYoke" Then
                DrawCYokeOnCanvas(drawCanvas, designData)
                Exit Sub
            End If
        End If

        ' ---- Read all dimensions from tab design data ----
        Dim FPOD As Double = GetNumericValue(designData, "FPOD")
        Dim FPTH As Double = GetNumericValue(designData, "FPTH")
        Dim FPID As Double = GetNumericValue(designData, "FPID")
        Dim MGOD As Double = GetNumericValue(designData, "MGOD")
        Dim MGTH As Double = GetNumericValue(designData, "MGTH")
        Dim MGID As Double = GetNumericValue(designData, "MGID")
        Dim BPOD As Double = GetNumericValue(designData, "BPOD")
        Dim BPTH As Double = GetNumericValue(designData, "BPTH")
        Dim BPBD As Double = GetNumericValue(designData, "BPBD")
        Dim PPOD As Double = GetNumericValue(designData, "PPOD")
        Dim PPEX As Double = GetNumericValue(designData, "PPEX")
        Dim VHID As Double = GetNumericValue(designData, "VHID")
        Dim PVDIA As Double = GetNumericValue(designData, "PVDIA")
        ' CInt rounds to even, so a count entered as 2.5 becomes 2.
        Dim PVNUM As Integer = CInt(GetNumericValue(designData, "PVNUM"))
        Dim magnetType As String = GetComboText(designData, "MagnetType")

        ' With no back plate diameter or magnet height there is nothing sensible to draw, so only
        ' a hint is shown. This guard also keeps maxR above zero, which the horizontal scale
        ' divides by.
        If BPOD <= 0 OrElse MGTH <= 0 Then
            Dim ph As New TextBlock With {
                .Text = "Enter motor dimensions on Initial Design and click Refresh.",
                .Foreground = Brushes.Gray, .FontSize = 12, .Margin = New Thickness(20, 60, 20, 0),
                .TextWrapping = TextWrapping.Wrap}
            drawCanvas.Children.Add(ph)
            Return
        End If

        ' ════════════════════════════════════════════════════════
        '  GEOMETRY
        ' ════════════════════════════════════════════════════════
        Dim maxR As Double = Math.Max(BPOD, Math.Max(MGOD, FPOD)) / 2.0
        ' Total stack height from the base to the top of the pole extension above the front plate,
        ' plus 4 mm of headroom.
        Dim totalH As Double = BPBD + BPTH + MGTH + FPTH + Math.Max(0.0, PPEX) + 4.0


        ' ---- Scale & margins ----
        Dim margL As Double = 45.0
        Dim margR As Double = 90.0
        Dim margT As Double = 116
        Dim margB As Double = 106
        Dim availW As Double = drawCanvas.Width - margL - margR
        Dim availH As Double = drawCanvas.Height - margT - margB
        ' Only the right half is drawn, so the largest radius, not the diameter, must fit the
        ' available width. For example, a 600×500 canvas gives availW 465 and availH 278. With
        ' maxR 50 and totalH 28, sX is 9.3 and sY is about 9.93, so sc = 9.3 × 0.88 ≈ 8.18 px/mm.
        Dim sX As Double = availW / maxR
        Dim sY As Double = availH / totalH
        Dim sc As Double = Math.Min(sY, sX) * 0.88
        Dim ox As Double = margL
        Dim oy As Double = drawCanvas.Height - margT
        ' Radius 0 maps to the left margin, so the axis lies along x = ox. Heights grow upward
        ' from oy, which is why ptY subtracts.
        Dim ptX = Function(rD As Double) ox + rD * sc
        Dim ptY = Function(heightMm As Double) oy - heightMm * sc
        ' ---- Colors ----
        Dim colorDeflector As New SolidColorBrush(Color.FromRgb(105, 115, 130))
        Dim colorLamination As SolidColorBrush = Brushes.Black
        Dim colorWinding As New SolidColorBrush(Color.FromRgb(125, 135, 150))
        ' Material saturation read from the tab's Initial Design comboboxes.
        Dim fpSat As Double = ReadSaturationPercent(designData, "FPSaturation") ' front-pole set
        Dim bpSat As Double = ReadSaturationPercent(designData, "BPSaturation") ' back iron (same set as end-bells)
        Dim pSat As Double = ReadSaturationPercent(designData, "PoleSaturation") ' pole-body set
        Dim colorFPPos As SolidColorBrush = SaturationColor(fpSat) ' front pole (pole face)
        Dim colorBP As SolidColorBrush = SaturationColor(bpSat) ' back iron ring
        Dim colorPP As SolidColorBrush = SaturationColor(pSat) ' pole body
        ' If() turns a missing type into an empty string. The tests run in order, so any type
        ' beginning with "N" gets the first colour before the "SM" tests are reached, and anything
        ' unmatched gets the dark fallback.
        Dim mUp As String = If(magnetType, "").ToUpper()
        Dim colorMG As SolidColorBrush
        If mUp.Contains("ND") OrElse mUp.StartsWith("N") OrElse mUp.Contains("NEO") Then
            colorMG = New SolidColorBrush(Color.FromRgb(170, 175, 180))
        ElseIf mUp.Contains("SMCO") OrElse mUp.Contains("SM") Then
            colorMG = New SolidColorBrush(Color.FromRgb(190, 170, 130))
        Else
            colorMG = New SolidColorBrush(Color.FromRgb(80, 82, 92))
        End If
        Dim colorNSZone As New SolidColorBrush(Color.FromRgb(210, 235, 255))
        ' One stroke width is shared by drawRect and the hand-built polygons, so every outline
        ' matches.
        Dim _stroke = 0.8

        ' ════════════════════════════════════════════════════════
        '  SHARED CONSTANTS & HELPERS
        ' ════════════════════════════════════════════════════════
        Dim drawRect = Sub(r1 As Double, r2 As Double, h1 As Double, h2 As Double,
                           fill As SolidColorBrush, stroke As SolidColorBrush)
                           ' Draws the four corners between radii r1..r2 and heights h1..h2 in
                           ' millimetres. Shapes are added in call order, so later parts paint
                           ' over earlier ones where they overlap.
                           Dim poly As New Polygon()
                           poly.Points = New PointCollection(New Point() {
                       New Point(ptX(r1), ptY(h1)), New Point(ptX(r2), ptY(h1)),
                       New Point(ptX(r2), ptY(h2)), New Point(ptX(r1), ptY(h2))})
                           poly.Fill = fill : poly.Stroke = stroke
                           poly.StrokeThickness = _stroke : drawCanvas.Children.Add(poly)
                       End Sub
        ' The axial stack runs from the base upward: a recessed step of depth BPBD, the back
        ' plate, the magnet, the front plate, then the pole extension.
        Dim yBD0 As Double = 0
        Dim yBD1 As Double = BPBD
        Dim yBP1 As Double = BPBD + BPTH
        ' The inner part of a stepped plate tops out at BPTH rather than BPBD + BPTH, so the
        ' region near the axis is sunk by BPBD.
        Dim yBPInner As Double = BPTH
        ' The slant's inner radius is set back by BPBD so that the edge rises at 45°. For example,
        ' MGID 40 and BPBD 3 give rSlant 17, so the edge runs from r 17 at height 0 to r 20 at
        ' height 3.
        Dim rSlant As Double = MGID / 2.0 - BPBD
        Dim yMG0 As Double = yBP1
        Dim yMG1 As Double = yBP1 + MGTH
        Dim yFP0 As Double = yMG1
        Dim yFP1 As Double = yMG1 + FPTH
        Dim yEX1 As Double = yFP1 + PPEX
        Dim rAxis As Double = PPOD / 2
        ' The T-pole layout is chosen only when the geometry value is exactly "TPole"; every other
        ' value uses the plain pole.
        Dim isTPoleOuterDraw As Boolean = (GetComboValue(designData, "MotorGeometry") = "TPole")
        Dim tPOD_Outer As Double = GetNumericValue(designData, "TPSD")
        ' When no TPSD value is given, the T-pole stem width falls back to 85% of the pole
        ' diameter, e.g. PPOD 20 gives 17.
        If tPOD_Outer <= 0 Then tPOD_Outer = PPOD * 0.85
        Dim rtPOD_Outer As Double = tPOD_Outer / 2

        If isTPoleOuterDraw Then
            ' ---- T-Pole: pole extends PPEX below and above the front plate ----
            Dim yPV0 As Double = yFP0 - PPEX
            Dim yPV1 As Double = yFP1 + PPEX

            If BPBD > 0.01 Then
                ' Stepped back plate with slanted inner edge (pole set)
                Dim topHw_Outer As Double = Math.Max(rSlant, VHID / 2.0 + 0.1)

                ' The eight points trace the stepped plate's outline counter-clockwise: the inner
                ' bottom, the slant up to the magnet's inner radius, out to the plate's edge, back
                ' across the top, down the slant, and in to the vent hole. In this branch it takes
                ' the pole-body colour, not the back-iron colour.
                Dim topPole As New Polygon()
                topPole.Points = New PointCollection(New Point() {
                   New Point(ptX(VHID / 2.0), ptY(yBD0)),
                   New Point(ptX(topHw_Outer), ptY(yBD0)),
                   New Point(ptX(MGID / 2.0), ptY(yBD1)),
                   New Point(ptX(BPOD / 2.0), ptY(yBD1)),
                   New Point(ptX(BPOD / 2.0), ptY(yBP1)),
                   New Point(ptX(MGID / 2.0), ptY(yBP1)),
                   New Point(ptX(topHw_Outer), ptY(yBPInner)),
                   New Point(ptX(VHID / 2.0), ptY(yBPInner))
                        })
                topPole.Fill = colorPP
                topPole.Stroke = colorLamination
                topPole.StrokeThickness = _stroke
                drawCanvas.Children.Add(topPole)

                ' The stem spans from the recessed inner top of the plate up to where the pole
                ' body begins.
                drawRect(VHID / 2.0, rtPOD_Outer, yBPInner, yPV0, colorPP, colorLamination)

            Else
                ' Flat back plate outside the T-pole stem
                drawRect(rtPOD_Outer, BPOD / 2.0, yBD1, yBP1, colorPP, colorLamination)

                ' T-pole stem up to the pole body
                drawRect(VHID / 2.0, rtPOD_Outer, yBD1, yPV0, colorPP, colorLamination)

            End If

            ' Pole Body
            drawRect(VHID / 2.0, rAxis, yPV0, yPV1, colorPP, colorLamination)

        ElseIf BPBD > 0.01 Then
            ' Stepped back plate with slanted inner edge
            Dim topHw As Double = Math.Max(rSlant, VHID / 2.0 + 0.1)

            ' Same outline as the T-pole stepped plate, but here it uses the back-iron colour.
            Dim bpPoly As New Polygon()
            bpPoly.Points = New PointCollection(New Point() {
               New Point(ptX(VHID / 2.0), ptY(yBD0)),
               New Point(ptX(topHw), ptY(yBD0)),
               New Point(ptX(MGID / 2.0), ptY(yBD1)),
               New Point(ptX(BPOD / 2.0), ptY(yBD1)),
               New Point(ptX(BPOD / 2.0), ptY(yBP1)),
               New Point(ptX(MGID / 2.0), ptY(yBP1)),
               New Point(ptX(topHw), ptY(yBPInner)),
               New Point(ptX(VHID / 2.0), ptY(yBPInner))
                    })
            bpPoly.Fill = colorBP
            bpPoly.Stroke = colorLamination
            bpPoly.StrokeThickness = _stroke
            drawCanvas.Children.Add(bpPoly)

            ' Pole body up to the end of the extension
            drawRect(VHID / 2.0, rAxis, yBPInner, yEX1, colorPP, colorLamination)

        Else
            ' ---- Back ring ----
            drawRect(rAxis, BPOD / 2.0, yBD1, yBP1, colorBP, colorLamination)

            ' Pole body up to the end of the extension
            drawRect(VHID / 2.0, rAxis, yBD1, yEX1, colorPP, colorLamination)
        End If

        ' ---- Magnet ring ----
        drawRect(MGID / 2.0, MGOD / 2.0, yMG0, yMG1, colorMG, colorLamination)

        ' ---- Gap between pole and front plate ----
        drawRect(rAxis, FPID / 2.0, yFP0, yFP1, colorNSZone, Brushes.CornflowerBlue)

        ' ---- Front plate ----
        drawRect(FPID / 2.0, FPOD / 2.0, yFP0, yFP1, colorFPPos, colorLamination)

        ' ---- Real-value pole winding rectangle (inside the gap, thin) ----
        If PVNUM > 0 AndAlso PVDIA > 0 Then
            Dim xW0 As Double = rAxis + 0.5
            Dim xW1 As Double = xW0 + PVDIA
            Dim dY0 As Double = If(BPBD > 0.01, yBD0, yBD1)
            Dim dY1 As Double = If(BPBD > 0.01, yBPInner, yBP1)
            Dim dashColl As New DoubleCollection(New Double() {4, 2})
            drawCanvas.Children.Add(New Line With {.X1 = ptX(xW0), .Y1 = ptY(dY0), .X2 = ptX(xW0), .Y2 = ptY(dY1), .Stroke = Brushes.Black, .StrokeThickness = 1.2, .StrokeDashArray = dashColl})
            drawCanvas.Children.Add(New Line With {.X1 = ptX(xW1), .Y1 = ptY(dY0), .X2 = ptX(xW1), .Y2 = ptY(dY1), .Stroke = Brushes.Black, .StrokeThickness = 1.2, .StrokeDashArray = dashColl})
            Dim wLbl As New TextBlock() With {.Text = $"{PVNUM}×Ø{PVDIA:F1}", .FontSize = 11, .Foreground = Brushes.Black, .Background = Brushes.White}
            ' The label is shifted 14 px left of the winding's mid-radius and sits 3 px below its
            ' lower end.
            Canvas.SetLeft(wLbl, ptX(xW0 + PVDIA / 2) - 14.0) : Canvas.SetTop(wLbl, ptY(dY0) + 3)
            drawCanvas.Children.Add(wLbl)
        End If

        ' ---- CL line ----
        Dim clY1 As Double = yEX1 + 5.0
        Dim cl As New Line()
        cl.X1 = ox : cl.Y1 = ptY(clY1)
        cl.X2 = ox : cl.Y2 = oy + 10
        cl.Stroke = Brushes.Gray : cl.StrokeThickness = 1
        cl.StrokeDashArray = New DoubleCollection(New Double() {6, 3})
        drawCanvas.Children.Add(cl)
        Dim centerDot As New TextBlock() With {.Text = "CL", .FontSize = 8, .Foreground = Brushes.Gray}
        Canvas.SetLeft(centerDot, ox - 8) : Canvas.SetTop(centerDot, ptY(clY1) - 14.0)
        drawCanvas.Children.Add(centerDot)

        ' ---- Gap callout (mid-gap between pole and front plate) ----
        Dim gapLbl As New TextBlock() With {.Text = "Gap", .FontSize = 9, .Foreground = Brushes.SteelBlue}
        ' The -7 px shift roughly centres the 9 pt label on the front plate's mid-height.
        Canvas.SetLeft(gapLbl, ptX(rAxis) + 1) : Canvas.SetTop(gapLbl, ptY((yFP0 + yFP1) / 2.0) - 7)
        drawCanvas.Children.Add(gapLbl)

        ' ════════════════════════════════════════════════════════
        '  DIMENSION COLUMN  (right of motor)
        ' ════════════════════════════════════════════════════════
        Dim dimColX As Double = ptX(BPOD / 2.0) + 58.0
        ' ---- Axial dimension calls ----
        Dim addAxial = Sub(txt As String, yA As Double, yB As Double)
                           Dim tb0 As New TextBlock() With {.Text = txt, .FontSize = 11, .FontWeight = FontWeights.Bold, .Foreground = Brushes.Black}
                           ' The 4 is subtracted in millimetres before scaling, so the label moves
                           ' down by 4 × sc pixels and the shift grows with scale. Only text is
                           ' drawn; there are no dimension arrows.
                           Canvas.SetLeft(tb0, dimColX) : Canvas.SetTop(tb0, ptY((yA + yB) / 2 - 4))
                           drawCanvas.Children.Add(tb0)
                       End Sub

        ' ---- BPTH / MGTH / FPTH / BD axial dims on RIGHT of motor ----
        addAxial($"{BPTH:F1} mm", yBD1, yBP1)
        addAxial($"{MGTH:F1} mm", yMG0, yMG1)
        addAxial($"{FPTH:F1} mm", yFP0, yFP1)
        ' The step depth is labelled only when a real step (over 0.01 mm) is drawn, the same
        ' threshold the geometry uses.
        If BPBD > 0.01 Then addAxial($"BD {BPBD:F1} mm", yBD0, yBD1)

        ' ---- EX: axial extension of the pole beyond the front plate ----
        If isTPoleOuterDraw Then
            If PPEX > 0.01 Then
                ' EX above the front plate
                addAxial($"EX {PPEX:F1} mm", yFP1, yFP1 + PPEX)
                ' EX below the front plate
                addAxial($"EX {PPEX:F1} mm", yFP0 - PPEX, yFP0)
            End If
        Else
            If PPEX > 0.01 Then addAxial($"EX {PPEX:F1} mm", yFP1, yEX1)
        End If

        ' ════════════════════════════════════════════════════════
        '  DIAMETER LABELS  (outer parts)
        Dim addDia = Sub(txt As String, hwMm As Double, yCenterMm As Double, rank As Integer)
                         Dim xr As Double = ptX(hwMm)
                         Dim yc As Double = ptY(yCenterMm)
                         ' The pole calls pass 0 for hwMm, so their short leader starts 2 px right
                         ' of the axis, and the magnet's mid-height as yCenterMm, so the pole label
                         ' sits on the pole. The other calls pass the part's radius and a height
                         ' within the part. rank nudges each label down by that many pixels.
                         Dim ax1 = xr + 6.0 : Dim ax0 = xr + 2.0
                         drawCanvas.Children.Add(New Line() With {.X1 = ax0, .Y1 = yc + rank, .X2 = ax1, .Y2 = yc + rank, .Stroke = Brushes.DodgerBlue, .StrokeThickness = 0.7})
                         Dim tb0 As New TextBlock() With {.Text = txt, .FontSize = 11, .Foreground = Brushes.DodgerBlue, .Background = Brushes.White}
                         Canvas.SetLeft(tb0, ax1 + 1) : Canvas.SetTop(tb0, yc + rank - 9)
                         drawCanvas.Children.Add(tb0)
                     End Sub

        Dim bottomY As Double = ptY(yFP1)

        ' ---- VHID diameter under the motor ----
        If VHID > 0 Then
            Dim xV0 As Double = ptX(0)
            Dim xV1 As Double = ptX(VHID / 2.0)
            ' The VHID dimension line sits 14 px below the base. Its extension lines run from the
            ' base to 3 px past it, at the axis and at the vent hole's radius, yet the label gives
            ' the full diameter.
            Dim yV As Double = oy + 14.0
            drawCanvas.Children.Add(New Line() With {.X1 = xV0, .Y1 = yV, .X2 = xV1, .Y2 = yV, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            drawCanvas.Children.Add(New Line() With {.X1 = xV0, .Y1 = oy, .X2 = xV0, .Y2 = yV + 3, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            drawCanvas.Children.Add(New Line() With {.X1 = xV1, .Y1 = oy, .X2 = xV1, .Y2 = yV + 3, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim vhLbl As New TextBlock() With {.Text = "Ø" & VHID.ToString("F1"), .FontSize = 12, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(vhLbl, xV1 + 2) : Canvas.SetTop(vhLbl, yV - 9)
            drawCanvas.Children.Add(vhLbl)
        End If

        ' Core outer diameters (axisymmetric)
        If isTPoleOuterDraw Then
            ' The T-pole labels its stem width, while the plain pole labels PPOD. In the T-pole
            ' case PPOD is labelled instead with the inner diameters further down.
            addDia("Ø" & tPOD_Outer.ToString("F1"), 0, (yMG0 + yMG1) / 2.0, 1)
        Else
            addDia("Ø" & PPOD.ToString("F1"), 0, (yMG0 + yMG1) / 2.0, 1)
        End If
        addDia("Ø" & BPOD.ToString("F1"), BPOD / 2, (yBD1 + yBP1) / 2.0, 2)
        addDia("Ø" & MGOD.ToString("F1"), MGOD / 2, (yMG0 + yMG1) / 2.0, 3)

        ' ════════════════════════════════════════════════════════
        '  DIAMETER LABELS  (pole and front plate)
        Dim diaInR = Sub(txt As String, hwMm As Double, yCenterMm As Double, rank As Integer)
                         Dim xr As Double = ptX(hwMm)
                         Dim yc As Double = ptY(yCenterMm)
                         Dim ax1 = xr + 6.0 : Dim ax0 = xr + 2.0
                         drawCanvas.Children.Add(New Line() With {.X1 = ax0, .Y1 = yc + rank, .X2 = ax1, .Y2 = yc + rank, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
                         Dim tb0 As New TextBlock() With {.Text = txt, .FontSize = 11, .Foreground = Brushes.DimGray, .Background = Brushes.White}
                         Canvas.SetLeft(tb0, ax1 + 1) : Canvas.SetTop(tb0, yc + rank - 9)
                         drawCanvas.Children.Add(tb0)
                     End Sub

        If isTPoleOuterDraw Then
            diaInR("Ø" & PPOD.ToString("F1"), rAxis, yEX1, 0)
            diaInR("Ø" & FPID.ToString("F1"), FPID / 2, yFP1, 1)
            diaInR("Ø" & FPOD.ToString("F1"), FPOD / 2, (yFP0 + yFP1) / 2.0, 2)
        Else
            diaInR("Ø" & FPID.ToString("F1"), FPID / 2, yFP1, 0)
            diaInR("Ø" & FPOD.ToString("F1"), FPOD / 2, (yFP0 + yFP1) / 2.0, 1)
        End If

        ' ---- Title ----
        Dim topLbl As New TextBlock() With {.Text = "MOTOR CROSS SECTION  (Right Half)", .FontSize = 11, .FontWeight = FontWeights.Bold}
        ' The title is pinned 6 px from the canvas top at the axis's x, regardless of scale.
        Canvas.SetLeft(topLbl, ox) : Canvas.SetTop(topLbl, 6)
        drawCanvas.Children.Add(topLbl)

    End Sub

#End Region


End Class
