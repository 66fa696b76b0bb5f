Option Strict Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits Window

#Region "ProtoCode"

#End Region

#Region "        BOTTOM RIGHT ANALYSIS CODE"


#Region "BL Curve Overlay"
    ''' <summary>
    ''' Draws the cyoke cross-section (right half) on the given canvas.
    ''' Rendering cases (via IncutID, YOD_input vs CYID+2*walls and the cup configuration):
    '''  (a) incut present                        → yoke band with incut step
    '''  (b) no incut, YOD > max or PV-series cup → flanged ring at YOD
    '''  (c) otherwise                            → plain yoke band
    ''' </summary>

    Private Sub DrawCYokeOnCanvas(plotCanvas As Canvas,
                                   designData As DesignTabData)
        ' Every dimension is read as a millimetre value and later turned into pixels through scx
        ' and scy.
        Dim FPOD = GetNumericValue(designData, "FPOD")
        Dim FPTH = GetNumericValue(designData, "FPTH")
        Dim MGOD = GetNumericValue(designData, "MGOD")
        Dim MGID = GetNumericValue(designData, "MGID")
        Dim MGTH = GetNumericValue(designData, "MGTH")
        Dim CYID = GetNumericValue(designData, "CyokeID")
        Dim WallTH = GetNumericValue(designData, "WallTH")
        Dim IncutID = GetNumericValue(designData, "WasherID")
        Dim BPTH = GetNumericValue(designData, "BPTH")
        Dim CoreTH = GetNumericValue(designData, "WasherTH")
        Dim YOD_input = GetNumericValue(designData, "WasherOD")
        Dim PVDIA = GetNumericValue(designData, "PVDIA")
        Dim PVNUM = CInt(GetNumericValue(designData, "PVNUM"))
        Dim MagnetType = GetComboText(designData, "MagnetType")

        ' Outer radius limit of the cup, e.g. CYID 60 and WallTH 5 give cyokeMaxOD 70; it sets the
        ' backing-plate width and the outer edge of every yoke variant.
        Dim cyokeMaxOD As Double = CYID + 2 * WallTH
        ' A missing or non-positive WasherOD falls back to cyokeMaxOD, so yodExceedsMax is then
        ' False and no flange is drawn.
        If YOD_input <= 0 Then YOD_input = cyokeMaxOD

        ' An incut only counts when 0 < IncutID < CYID; hasIncut is fixed here, before IncutID is
        ' overwritten below, so that reset never makes hasIncut True.
        Dim hasIncut As Boolean = IncutID > 0 AndAlso IncutID < CYID
        Dim yodExceedsMax As Boolean = YOD_input > cyokeMaxOD

        ' When IncutID is not specified (0), set it to CYID for display purposes
        If IncutID <= 0 Then IncutID = CYID
        ' Clamping keeps a negative CoreTH from shrinking totalH or putting the yoke band's top
        ' below its bottom.
        If CoreTH < 0 Then CoreTH = 0

        ' With any of these core sizes at zero or below, nothing can be scaled, so only a hint
        ' text is placed on the canvas and no geometry is drawn.
        If CYID <= 0 OrElse MGTH <= 0 OrElse FPOD <= 0 OrElse WallTH <= 0 OrElse BPTH <= 0 Then
            Dim hintT As New TextBlock With {
                .Text = "Enter CYoke dimensions on Initial Design and click Refresh.",
                .Foreground = Brushes.Gray,
                .FontSize = 12,
                .Margin = New Thickness(20, 60, 20, 0),
                .TextWrapping = TextWrapping.Wrap
            }
            plotCanvas.Children.Add(hintT)
            Return
        End If

        ' ── Layout ───────────────────────────────────────────────────────────────
        Dim halfMaxW As Double = Math.Max(cyokeMaxOD, YOD_input) / 2
        ' Stack height in mm plus a fixed 4 mm of headroom, e.g. BPTH 5, MGTH 10, FPTH 6, CoreTH 0
        ' give 25.
        Dim totalH = BPTH + MGTH + FPTH + CoreTH + 4
        Dim leftMargin As Double = 45
        Dim rightMargin As Double = 90
        Dim topMargin As Double = 90
        Dim botMargin As Double = 70
        Dim availW As Double = plotCanvas.Width - leftMargin - rightMargin
        Dim scale As Double = (plotCanvas.Height - topMargin - botMargin) / totalH
        Dim halfMAv As Double = availW / halfMaxW
        ' The smaller of the height-fit and width-fit scales wins, reduced by 0.88; e.g. a 600×500
        ' canvas with totalH 25 and halfMaxW 35 gives min(340/25 = 13.6, 465/35 ≈ 13.29) × 0.88 ≈
        ' 11.69 px/mm.
        Dim actualScale As Double = Math.Min(scale, halfMAv) * 0.88
        Dim originX As Double = leftMargin
        ' The axis sits at the left margin and the base line sits topMargin pixels above the
        ' canvas bottom.
        Dim originY As Double = plotCanvas.Height - topMargin

        ' scx and scy map millimetres to canvas pixels; scy subtracts because canvas Y grows
        ' downward while the stack is built upward from 0.
        Dim scx = Function(mm As Double) originX + mm * actualScale
        Dim scy = Function(mm As Double) originY - mm * actualScale

        ' ── Colors ────────────────────────────────────────────────────────────────
        Dim edgeBr As SolidColorBrush = Brushes.Black
        Dim fpSat = ReadSaturationPercent(designData, "FPSaturation")
        Dim bpSat = ReadSaturationPercent(designData, "BPSaturation")
        Dim poleSat = ReadSaturationPercent(designData, "PoleSaturation")
        Dim fpFluxDensity = SaturationColor(fpSat)
        Dim bpFluxDensity = SaturationColor(bpSat)
        Dim poleColor = SaturationColor(poleSat)
        Dim magnetColor As SolidColorBrush
        ' The test ignores case through ToUpper, and a null type becomes empty and falls to the
        ' last colour; "ND", "NEO" and any text starting with "N" are tested first, so such a type
        ' never reaches the SMCO/SM branch.
        Dim matType = If(MagnetType, "").ToUpper()

        If matType.Contains("ND") OrElse matType.StartsWith("N") OrElse
           matType.Contains("NEO") Then
            magnetColor = New SolidColorBrush(Color.FromRgb(170, 175, 180))
        ElseIf matType.Contains("SMCO") OrElse matType.Contains("SM") Then
            magnetColor = New SolidColorBrush(Color.FromRgb(190, 170, 130))
        Else
            magnetColor = New SolidColorBrush(Color.FromRgb(80, 82, 92))
        End If
        Dim gapColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(210, 235, 255))
        Dim egSW As Double = 0.8

        ' Adds an axis-aligned rectangle given in mm, with the shared edge thickness egSW; most
        ' parts except the yoke band variants are drawn through it.
        Dim bx = Sub(xMin As Double, xMax As Double, yBot As Double, yTop As Double,
                     fill As SolidColorBrush, stroke As SolidColorBrush)
                     Dim box As New Polygon()
                     box.Points = New PointCollection From {
                         New Point(scx(xMin), scy(yBot)),
                         New Point(scx(xMax), scy(yBot)),
                         New Point(scx(xMax), scy(yTop)),
                         New Point(scx(xMin), scy(yTop))
                     }
                     box.Fill = fill
                     box.Stroke = stroke
                     box.StrokeThickness = egSW
                     plotCanvas.Children.Add(box)
                 End Sub

        ' True when the cup configuration text (SelectedItem, or the editable Text if that is
        ' empty) starts with one of the listed prefixes; it moves the yoke band above the front
        ' plate and picks the flanged outline.
        Dim pvSeriesClaimsGap As Boolean = False
        If designData.Controls.ContainsKey("CupConfiguration") Then
            Dim cupCB = TryCast(designData.Controls("CupConfiguration"), ComboBox)
            If cupCB IsNot Nothing Then
                Dim cupStr As String = If(cupCB.SelectedItem?.ToString(), "")
                If String.IsNullOrEmpty(cupStr) Then cupStr = If(cupCB.Text, "")
                pvSeriesClaimsGap = cupStr.StartsWith("3.") OrElse
                                      cupStr.StartsWith("4.") OrElse
                                      cupStr.StartsWith("7.") OrElse
                                      cupStr.StartsWith("8.")
            End If
        End If
        ' Bridge height above the front plate: only PV-series cups carry the yoke band up by CoreTH
        Dim bridgeYokeH As Double = If(pvSeriesClaimsGap, CoreTH, 0)

        ' ── Stack Y positions ──────────────────────────────────────────────────
        Dim x0 As Double = 0
        ' Parts stack upward from 0 without gaps, e.g. BPTH 5, MGTH 10, FPTH 6 give the plate at
        ' 0–5, the magnet at 5–15 and the front plate at 15–21.
        Dim bpYt As Double = BPTH
        Dim mgYb As Double = bpYt
        Dim mgYt As Double = mgYb + MGTH
        Dim fpYb As Double = mgYt
        Dim fpYt As Double = fpYb + FPTH
        Dim stackYt As Double = fpYt + bridgeYokeH
        ' The inner step of the incut outline sits bridgeYokeH below the front plate's bottom,
        ' clamped so it never drops under the backing plate top; e.g. fpYb 15 and CoreTH 3 give
        ' 12.
        Dim yokeBotRingYb As Double = fpYb - bridgeYokeH
        If yokeBotRingYb < bpYt Then yokeBotRingYb = bpYt
        ' Yoke band bottom/top at the outer wall
        Dim yokeBandYb As Double = If(pvSeriesClaimsGap, fpYt, fpYt - CoreTH)
        ' With the numbers above and CoreTH 3, a PV-series band runs 21–24 above the front plate,
        ' otherwise it runs 18–21 inside the front plate's height.
        Dim yokeBandYt As Double = If(pvSeriesClaimsGap, fpYt + CoreTH, fpYt)

        ' ── Backing plate ──────────────────────────────────────────────────────
        bx.Invoke(0, cyokeMaxOD / 2.0, x0, bpYt, poleColor, edgeBr)

        ' The outline goes up the inner wall at CYID/2, steps in to the incut radius at
        ' yokeBotRingYb, rises to stackYt, then goes out to YOD at the band top, down to the band
        ' bottom, back to the wall's outer radius and down to the backing plate.
        If hasIncut Then
            ' ── Yoke band with incut step ──────────────────────────────────────
            Dim incutBotCol = New Polygon()
            incutBotCol.Points = New PointCollection From {
                New Point(scx(CYID / 2.0), scy(bpYt)),
                New Point(scx(CYID / 2.0), scy(yokeBotRingYb)),
                New Point(scx(IncutID / 2.0), scy(yokeBotRingYb)),
                New Point(scx(IncutID / 2.0), scy(stackYt)),
                New Point(scx(YOD_input / 2.0), scy(yokeBandYt)),
                New Point(scx(YOD_input / 2.0), scy(yokeBandYb)),
                New Point(scx(cyokeMaxOD / 2.0), scy(yokeBandYb)),
                New Point(scx(cyokeMaxOD / 2.0), scy(bpYt))
            }
            incutBotCol.Fill = bpFluxDensity
            incutBotCol.Stroke = edgeBr
            incutBotCol.StrokeThickness = egSW
            plotCanvas.Children.Add(incutBotCol)
        ElseIf yodExceedsMax OrElse pvSeriesClaimsGap Then
            ' Flanged/truncated ring: the yoke band steps out to YOD
            Dim yokeBotRing = New Polygon()
            ' Same outline as the incut case without the inward step: the inner face rises
            ' straight at CYID/2 from the backing plate top to stackYt before stepping out to YOD.
            yokeBotRing.Points = New PointCollection From {
                New Point(scx(CYID / 2.0), scy(bpYt)),
                New Point(scx(CYID / 2.0), scy(stackYt)),
                New Point(scx(YOD_input / 2.0), scy(yokeBandYt)),
                New Point(scx(YOD_input / 2.0), scy(yokeBandYb)),
                New Point(scx(cyokeMaxOD / 2.0), scy(yokeBandYb)),
                New Point(scx(cyokeMaxOD / 2.0), scy(bpYt))
            }
            yokeBotRing.Fill = bpFluxDensity
            yokeBotRing.Stroke = edgeBr
            yokeBotRing.StrokeThickness = egSW
            plotCanvas.Children.Add(yokeBotRing)
        Else
            ' Plain case: the wall is one rectangle from CYID/2 to the outer radius, standing on
            ' the backing plate and reaching stackYt.
            bx.Invoke(CYID / 2.0, cyokeMaxOD / 2.0,
                      bpYt, stackYt, bpFluxDensity, edgeBr)
        End If


        ' ── Magnet ─────────────────────────────────────────────────────────────
        bx.Invoke(MGID / 2.0, MGOD / 2.0, mgYb, mgYt, magnetColor, edgeBr)

        ' ── Gap ────────────────────────────────────────────────────────────────
        Dim gapRi As Double = FPOD / 2.0
        ' The gap spans the front plate's height, running from the front plate's edge to the
        ' innermost yoke face: the incut radius when present, otherwise CYID/2.
        Dim gapRo As Double = If(hasIncut, IncutID / 2.0, CYID / 2.0)
        bx.Invoke(gapRi, gapRo, fpYb, fpYt, gapColor, Brushes.CornflowerBlue)

        ' ── Front plate ────────────────────────────────────────────────────────
        bx.Invoke(0, FPOD / 2.0, fpYb, fpYt, fpFluxDensity, edgeBr)

        ' ── PV holes ──────────────────────────────────────────────────────────
        If PVNUM > 0 AndAlso PVDIA > 0 Then
            ' The hole's section starts 0.5 mm outside the magnet radius and is drawn only if it
            ' ends inside CYID/2; e.g. MGOD 40 and PVDIA 3 give 20.5–23.5 mm, which needs CYID
            ' above 47.
            Dim pvHoleX0 As Double = MGOD / 2.0 + 0.5
            Dim pvHoleX1 As Double = pvHoleX0 + PVDIA
            If pvHoleX1 < CYID / 2.0 Then
                Dim pEdgeDash As New DoubleCollection From {4, 2}
                Dim hsL As New Line With {.X1 = scx(pvHoleX0), .Y1 = scy(x0), .X2 = scx(pvHoleX0), .Y2 = scy(bpYt)}
                hsL.Stroke = Brushes.Black : hsL.StrokeThickness = 1.2
                hsL.StrokeDashArray = pEdgeDash : plotCanvas.Children.Add(hsL)
                Dim heL As New Line With {.X1 = scx(pvHoleX1), .Y1 = scy(x0), .X2 = scx(pvHoleX1), .Y2 = scy(bpYt)}
                heL.Stroke = Brushes.Black : heL.StrokeThickness = 1.2
                heL.StrokeDashArray = pEdgeDash : plotCanvas.Children.Add(heL)
                Dim pvT As New TextBlock()
                ' The label gives the hole count and diameter, centred under the hole section just
                ' below the base line.
                pvT.Text = $"{PVNUM}×Ø{PVDIA:F1}" : pvT.FontSize = 11
                pvT.Foreground = Brushes.Black : pvT.Background = Brushes.White
                Canvas.SetLeft(pvT, scx(pvHoleX0 + PVDIA / 2.0) - 14)
                Canvas.SetTop(pvT, scy(x0) + 3) : plotCanvas.Children.Add(pvT)
            End If
        End If

        ' ── Centre line ────────────────────────────────────────────────────────
        Dim clL As New Line With {
            .X1 = originX,
            .Y1 = scy(stackYt + 5),
            .X2 = originX,
            .Y2 = originY + 10,
            .Stroke = Brushes.Gray,
            .StrokeThickness = 1.0,
            .StrokeDashArray = New DoubleCollection From {6, 3}
        }
        ' The centre line runs from 5 mm above the stack top down to 10 px below the base line,
        ' marking the axis of the right-half section.
        plotCanvas.Children.Add(clL)

        Dim clT As New TextBlock()
        clT.Text = "CL" : clT.FontSize = 8 : clT.Foreground = Brushes.Gray
        Canvas.SetLeft(clT, originX - 8) : Canvas.SetTop(clT, scy(stackYt + 5) - 14)
        plotCanvas.Children.Add(clT)

        ' Gap label
        Dim gT As New TextBlock() : gT.Text = "Gap" : gT.FontSize = 9
        gT.Foreground = Brushes.SteelBlue
        ' Centred vertically on the front plate and placed just right of its edge, where the gap
        ' rectangle starts.
        Canvas.SetLeft(gT, scx(gapRi) + 1) : Canvas.SetTop(gT, scy((fpYb + fpYt) / 2.0) - 7)
        plotCanvas.Children.Add(gT)

        ' Vertical dimensions (right side of cyoke)
        ' Use the wider of the two ODs for dimension extent
        Dim dimX As Double = scx(Math.Max(cyokeMaxOD, YOD_input) / 2.0) + 58

        Dim dimVert = Sub(lbl As String, yFromMM As Double, yToMM As Double)
                          Dim sy = scy(yFromMM)
                          Dim ey = scy(yToMM)
                          Dim ty = (sy + ey) / 2.0
                          Dim l1 As New Line With {.X1 = dimX, .Y1 = sy, .X2 = dimX + 30, .Y2 = sy} : l1.Stroke = Brushes.DimGray : l1.StrokeThickness = 0.8 : plotCanvas.Children.Add(l1)
                          Dim l2 As New Line With {.X1 = dimX, .Y1 = ey, .X2 = dimX + 30, .Y2 = ey} : l2.Stroke = Brushes.DimGray : l2.StrokeThickness = 0.8 : plotCanvas.Children.Add(l2)
                          Dim lv As New Line With {.X1 = dimX + 15, .Y1 = sy, .X2 = dimX + 15, .Y2 = ey} : lv.Stroke = Brushes.DarkSlateGray : lv.StrokeThickness = 0.7 : plotCanvas.Children.Add(lv)
                          Dim vt = New TextBlock() : vt.Text = lbl : vt.FontSize = 12
                          vt.Foreground = Brushes.DarkSlateGray : vt.Background = Brushes.White
                          Canvas.SetLeft(vt, dimX + 18) : Canvas.SetTop(vt, ty - 7) : plotCanvas.Children.Add(vt)
                      End Sub

        dimVert.Invoke($"{BPTH:F1} mm", x0, bpYt)
        dimVert.Invoke($"{MGTH:F1} mm", mgYb, mgYt)
        dimVert.Invoke($"{FPTH:F1} mm", fpYb, fpYt)
        ' The WTH dimension follows where the band was drawn: above the front plate for PV-series
        ' cups, inside the front plate's top CoreTH for a flange; a plain or incut-only yoke gets
        ' none.
        If CoreTH > 0.01 Then
            If pvSeriesClaimsGap Then
                dimVert.Invoke($"WTH {CoreTH:F1} mm", fpYt, stackYt)
            ElseIf yodExceedsMax Then
                dimVert.Invoke($"WTH {CoreTH:F1} mm", fpYt - CoreTH, fpYt)
            End If
        End If

        ' ── Diameter dimensions below the base ─────────────────────────────────
        Dim dHW = Sub(lbl As String, xFromMM As Double, xToMM As Double, order As Integer)
                      Dim hx0 = scx(xFromMM)
                      Dim hx1 = scx(xToMM)
                      ' Each order value moves the row 24 px further down, so labels in different
                      ' rows do not overlap.
                      Dim hBaseY = originY + 14.0 + order * 24.0
                      Dim horiz As New Line With {.X1 = hx0, .Y1 = hBaseY, .X2 = hx1, .Y2 = hBaseY}
                      horiz.Stroke = Brushes.DimGray
                      horiz.StrokeThickness = 0.8
                      plotCanvas.Children.Add(horiz)
                      Dim vert As New Line With {.X1 = hx1, .Y1 = originY, .X2 = hx1, .Y2 = hBaseY + 3}
                      vert.Stroke = Brushes.DimGray : vert.StrokeThickness = 0.6 : plotCanvas.Children.Add(vert)
                      Dim ht As New TextBlock() : ht.Text = lbl : ht.FontSize = 12
                      ht.Foreground = Brushes.DimGray : ht.Background = Brushes.White
                      Canvas.SetLeft(ht, hx1 + 2) : Canvas.SetTop(ht, hBaseY - 9) : plotCanvas.Children.Add(ht)
                  End Sub
        ' Row counter below the base: when MGID is positive its row takes order 0 and pushes MGOD,
        ' CYID and the outer diameter to rows 1–3; otherwise they use rows 0–2.
        Dim hiX = 0
        If MGID > 0 Then
            Dim mgidX0 = scx(0)
            Dim mgidX1 = scx(MGID / 2.0)
            Dim mgidY = originY + 14.0 + hiX * 24.0
            Dim mgidH As New Line With {.X1 = mgidX0, .Y1 = mgidY, .X2 = mgidX1, .Y2 = mgidY}
            mgidH.Stroke = Brushes.DimGray : mgidH.StrokeThickness = 0.8 : plotCanvas.Children.Add(mgidH)
            Dim mgidV As New Line With {.X1 = mgidX1, .Y1 = originY, .X2 = mgidX1, .Y2 = mgidY + 3}
            mgidV.Stroke = Brushes.DimGray : mgidV.StrokeThickness = 0.6 : plotCanvas.Children.Add(mgidV)
            Dim mgidT As New TextBlock With {.Text = $"Ø{MGID:F1}", .FontSize = 12, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(mgidT, mgidX1 + 2) : Canvas.SetTop(mgidT, mgidY - 9)
            plotCanvas.Children.Add(mgidT)
            hiX += 1
        End If
        dHW.Invoke($"Ø{MGOD:F1}", 0, MGOD / 2.0, hiX)
        hiX += 1
        dHW.Invoke($"Ø{CYID:F1}", 0, CYID / 2.0, hiX)
        hiX += 1
        dHW.Invoke($"Ø{cyokeMaxOD:F1}", 0, cyokeMaxOD / 2.0, hiX)

        ' ── Diameter dimensions above the stack ────────────────────────────────
        Dim stackTopY As Double = scy(stackYt)
        ' Mirror of dHW above the stack: rows count upward from the stack top, and the extension
        ' line rises from stackTopY to just past the row.
        Dim dHWTop = Sub(lbl As String, xFromMM As Double, xToMM As Double, order As Integer)
                         Dim tx0 = scx(xFromMM)
                         Dim tx1 = scx(xToMM)
                         Dim tBaseY = stackTopY - 14.0 - order * 24.0
                         Dim tHoriz As New Line With {.X1 = tx0, .Y1 = tBaseY, .X2 = tx1, .Y2 = tBaseY}
                         tHoriz.Stroke = Brushes.DimGray
                         tHoriz.StrokeThickness = 0.8
                         plotCanvas.Children.Add(tHoriz)
                         Dim tVert As New Line With {.X1 = tx1, .Y1 = stackTopY, .X2 = tx1, .Y2 = tBaseY - 3}
                         tVert.Stroke = Brushes.DimGray : tVert.StrokeThickness = 0.6 : plotCanvas.Children.Add(tVert)
                         Dim tt As New TextBlock() : tt.Text = lbl : tt.FontSize = 12
                         tt.Foreground = Brushes.DimGray : tt.Background = Brushes.White
                         Canvas.SetLeft(tt, tx1 + 2) : Canvas.SetTop(tt, tBaseY - 9) : plotCanvas.Children.Add(tt)
                     End Sub
        dHWTop.Invoke($"Ø{FPOD:F1}", 0, FPOD / 2.0, 0)
        If hasIncut Then
            dHWTop.Invoke($"Ø{IncutID:F1} (Incut)", 0, IncutID / 2.0, 1)
        End If
        If yodExceedsMax Then
            ' The flange row sits above the incut row when both exist, otherwise it takes the
            ' incut's slot at order 1.
            Dim flangeOrder As Integer = If(hasIncut, 2, 1)
            dHWTop.Invoke($"Ø{YOD_input:F1} (Flange)", 0, YOD_input / 2.0, flangeOrder)
        End If

        ' Wall text — place to the RIGHT of the band midpoint
        Dim midYokeY = scy((bpYt + stackYt) / 2.0)
        Dim wTT As New TextBlock()
        wTT.Text = $"Wall {WallTH:F1}" : wTT.FontSize = 10
        wTT.Foreground = Brushes.DimGray : wTT.Background = Brushes.White
        ' Placed at the wider of the wall's outer radius and YOD, halfway up between the backing
        ' plate top and the stack top.
        Canvas.SetLeft(wTT, scx(Math.Max(cyokeMaxOD, YOD_input) / 2.0) + 2) : Canvas.SetTop(wTT, midYokeY - 7)
        plotCanvas.Children.Add(wTT)

        ' Section label
        Dim secT As New TextBlock()
        secT.Text = "CYOKE CROSS SECTION  (Right Half)" : secT.FontSize = 11
        secT.FontWeight = FontWeights.Bold
        Canvas.SetLeft(secT, originX) : Canvas.SetTop(secT, 6)
        plotCanvas.Children.Add(secT)

    End Sub

    ''' <summary>Returns the integration scale factor: coil turns × π × VCID (m).</summary>
    Private Function GetBLScaleFactor(designData As DesignTabData) As Double
        ' The turn count comes from the displayed output label text; a missing label or unparsable
        ' text leaves turns at 0, which makes the factor 0.
        Dim turns As Double = 0
        If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("CoilTurns").Text, turns)
        End If
        Dim vcid_m As Double = GetNumericValue(designData, "VCID") / 1000.0
        ' A zero factor tells TryGetActiveBLCurves that no B·L curve can be formed.
        If turns <= 0 OrElse vcid_m <= 0 Then Return 0
        ' Turns times π × VCID gives the total length at that diameter, e.g. 100 turns and VCID 25
        ' mm give 100 × π × 0.025 ≈ 7.854 m.
        Return turns * Math.PI * vcid_m
    End Function

    ''' <summary>Returns src * factor element-wise.</summary>
    Private Function ScaleCurve(src As Double(), factor As Double) As Double()
        ' A new array is always returned for non-null input, so the result's arrays are never
        ' altered; an empty input gives an empty array.
        If src Is Nothing Then Return Nothing
        Dim arr(src.Length - 1) As Double
        For i = 0 To src.Length - 1 : arr(i) = src(i) * factor : Next
        Return arr
    End Function

    ''' <summary>
    ''' Gets integrated B·L curves (x, y) from the active motor geometry result.
    ''' Returns False if no valid integration data is available.
    ''' </summary>
    Private Function TryGetActiveBLCurves(designData As DesignTabData,
                                           ByRef xs As Double(),
                                           ByRef ys As Double()) As Boolean
        xs = Nothing : ys = Nothing
        ' The factor is checked before any result is touched, so without turns or VCID both
        ' outputs stay Nothing.
        Dim scaleFactor As Double = GetBLScaleFactor(designData)
        If scaleFactor <= 0 Then Return False

        ' The geometry combo selects which result holds the curve; only the CYoke result is
        ' required to have converged.
        If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
            Dim res = designData.LastBHCYokeResult
            If res IsNot Nothing AndAlso res.Converged AndAlso
               res.BLCurveX IsNot Nothing AndAlso res.BLCurveX.Length > 1 Then
                ' xs is the result's own array, not a copy, while ys is the newly scaled array.
                xs = res.BLCurveX
                ' The integrated B curve is used when present, otherwise the plain BLCurveY; each
                ' value times the turns-length factor gives force factor against the shared X
                ' positions.
                ys = ScaleCurve(If(res.IntegratedBCurveY, res.BLCurveY), scaleFactor)
                Return ys IsNot Nothing
            End If
        Else
            Dim res = designData.LastBHResult
            If res IsNot Nothing AndAlso res.BLCurveX IsNot Nothing AndAlso res.BLCurveX.Length > 1 Then
                xs = res.BLCurveX
                ys = ScaleCurve(If(res.IntegratedBCurveY, res.BLCurveY), scaleFactor)
                Return ys IsNot Nothing
            End If
        End If
        ' Reached when the chosen result is missing, has fewer than two X points or (CYoke) did
        ' not converge.
        Return False
    End Function

    ''' <summary>
    ''' Gets the B curve (x, y) from the motor result and the optional B profile (fx, fy)
    ''' from the last FEMM analysis.
    ''' Returns False if no valid data is available.
    ''' </summary>
    Private Function TryGetActiveBProfile(designData As DesignTabData,
                                           ByRef xs As Double(), ByRef ys As Double(),
                                           ByRef fxs As Double(), ByRef fys As Double()) As Boolean
        ' All outputs start as Nothing so a False return or a missing FEMM profile leaves nothing
        ' stale in the caller's variables.
        xs = Nothing : ys = Nothing : fxs = Nothing : fys = Nothing
        If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
            Dim resCY As ZenbeDor.Calculations.MotorCalculatorBH_CYoke.MotorResultBH_CYoke = designData.LastBHCYokeResult
            If resCY Is Nothing OrElse Not resCY.Converged OrElse resCY.BCurveX Is Nothing OrElse resCY.BCurveX.Length < 2 Then Return False
            ' Leading and trailing zero B values are trimmed, e.g. Y = [0, 0, 0.5, 0.8, 0.5, 0]
            ' gives iS 2 and iE 4, keeping three points; the loops stop at iS = iE so at least one
            ' index remains.
            Dim [iS] = 0, iE = resCY.BCurveX.Length - 1
            While [iS] < iE AndAlso resCY.BCurveY([iS]) = 0.0 : [iS] += 1 : End While
            While iE > [iS] AndAlso resCY.BCurveY(iE) = 0.0 : iE -= 1 : End While
            ' An all-zero or one-point curve leaves fewer than two points and is rejected.
            If iE - [iS] < 1 Then Return False
            ' X and Y are cut with the same start and count so their points stay paired.
            xs = resCY.BCurveX.Skip([iS]).Take(iE - [iS] + 1).ToArray()
            ys = resCY.BCurveY.Skip([iS]).Take(iE - [iS] + 1).ToArray()
            Dim femmCY As FemmCYokeResults = designData.LastFemmCYokeResult
            ' The simulation profile is optional: True is still returned with fxs and fys left
            ' Nothing when it failed or has fewer than two points.
            If femmCY IsNot Nothing AndAlso femmCY.Success AndAlso
               femmCY.FullBProfile IsNot Nothing AndAlso femmCY.FullBProfile.Count > 1 Then
                fxs = femmCY.FullBProfile.Select(Function(p) p.Position).ToArray()
                fys = femmCY.FullBProfile.Select(Function(p) p.B).ToArray()
            End If
        Else
            ' The non-CYoke branch keeps the whole curve, does not trim zeros and has no
            ' convergence check.
            Dim res As MotorCalculatorBH.MotorResultBH = designData.LastBHResult
            If res Is Nothing OrElse res.BCurveX Is Nothing OrElse res.BCurveX.Length < 2 Then Return False
            xs = res.BCurveX : ys = res.BCurveY
            Dim femmRes As FemmResults = designData.LastFemmResult
            If femmRes IsNot Nothing AndAlso femmRes.Success AndAlso femmRes.TotalBProfile.Count > 1 Then
                fxs = femmRes.TotalBProfile.Select(Function(p) p.Position).ToArray()
                fys = femmRes.TotalBProfile.Select(Function(p) p.B).ToArray()
            End If
        End If
        ' True only when the motor curve's Y was obtained; in the non-CYoke branch a result with X
        ' but no Y returns False.
        Return ys IsNot Nothing
    End Function

#End Region

#End Region
End Class
