Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Redraws the chart on the design's "BCurveCanvas" from up to four B profiles: the analytical
    ''' curve (red), the FEMM total profile (green), and for the "CYoke" geometry a fringe-table
    ''' curve (red) and a FEMM full profile (green). Every profile first widens one shared X/Y range
    ''' and is then mapped into it, so all curves, markers and ticks use the same scale.
    ''' </summary>
    Private Sub DrawBCurves(designData As DesignTabData, bhResult As Calculations.MotorCalculatorBH.MotorResultBH, Optional femmResult As Calculations.FEMM.FemmResults = Nothing)
        ' If the control is missing or is not a Canvas, nothing is cleared or drawn and the
        ' previous chart stays as it was.
        If designData.Controls.ContainsKey("BCurveCanvas") Then
            Dim bCurveCanvas = TryCast(designData.Controls("BCurveCanvas"), Canvas)


            If bCurveCanvas IsNot Nothing Then
                ' The whole chart is rebuilt on every call, so clearing first stops the old and
                ' new shapes from piling up.
                bCurveCanvas.Children.Clear()

                ' Canvas dimensions - use actual or default dimensions
                Dim canvasWidth = If(bCurveCanvas.ActualWidth > 0, bCurveCanvas.ActualWidth, 400)
                ' ActualWidth and ActualHeight are 0 before the canvas has been laid out, so a
                ' fixed 400 by 250 size is used until then.
                Dim canvasHeight = If(bCurveCanvas.ActualHeight > 0, bCurveCanvas.ActualHeight, 250)

                ' Setup margins to make room for labels
                Dim marginLeft = 50.0       ' Y-axis labels
                Dim marginRight = 20.0
                Dim marginBottom = 40.0     ' X-axis labels
                Dim marginTop = 20.0

                ' With the default 400 by 250 canvas this leaves a plot area of 330 by 190 pixels.
                Dim graphWidth = canvasWidth - marginLeft - marginRight
                Dim graphHeight = canvasHeight - marginTop - marginBottom

                ' A canvas too small for the margins ends up cleared and empty rather than drawn
                ' with a negative scale.
                If graphWidth <= 0 OrElse graphHeight <= 0 Then Exit Sub

                ' Find data range for X and Y
                Dim minX = -10.0, maxX = 10.0
                ' X starts at -10 to 10 and later only grows, so position 0 is always inside the
                ' range and the Y axis drawn at mapX(0) stays within the plot. Y is anchored at 0,
                ' so the X axis drawn at mapY(0) is always the bottom edge.
                Dim minY = 0.0, maxY = 0.0

                ' Check BHResult data
                If bhResult IsNot Nothing AndAlso bhResult.BLCurveX IsNot Nothing AndAlso bhResult.BLCurveX.Length > 0 Then
                    ' The analytical X extent counts only when it lies outside -10 to 10. The Y
                    ' maximum takes the largest BLCurveY value.
                    minX = Math.Min(minX, bhResult.BLCurveX.Min())
                    maxX = Math.Max(maxX, bhResult.BLCurveX.Max())
                    maxY = Math.Max(maxY, bhResult.BLCurveY.Max())
                End If

                ' Check FEMM data
                If femmResult IsNot Nothing AndAlso femmResult.Success AndAlso femmResult.TotalBProfile.Count > 0 Then
                    ' FEMM positions are absolute, so GapCenterZ is subtracted to centre them on
                    ' the gap in the same frame as the other curves. For example, a point at 32
                    ' with GapCenterZ 30 plots at 2.
                    minX = Math.Min(minX, femmResult.TotalBProfile.Min(Function(p) p.Position) - femmResult.GapCenterZ)
                    maxX = Math.Max(maxX, femmResult.TotalBProfile.Max(Function(p) p.Position) - femmResult.GapCenterZ)
                    maxY = Math.Max(maxY, femmResult.TotalBProfile.Max(Function(p) p.B))
                End If


                ' Compute CYoke theoretical B profile from fringe LUT
                Dim cyokeTheoreticalPositions As Double() = Nothing
                Dim cyokeTheoreticalB As Double() = Nothing
                ' The fringe-table curve needs a "CYoke" geometry, a converged analytical C-yoke
                ' result and a loaded profile table. If any of these is missing, the red curve
                ' falls back to the analytical BL curve.
                If GetComboValue(designData, "MotorGeometry") = "CYoke" _
    AndAlso designData.LastBHCYokeResult IsNot Nothing _
    AndAlso designData.LastBHCYokeResult.Converged _
    AndAlso Calculations.CYokeFringeProfileReader.IsLoaded Then

                    Dim cyokeResult = designData.LastBHCYokeResult
                    ' The profile shape is looked up from the C-yoke result's gap width and the
                    ' "FPTH" and "MGTH" inputs.
                    Dim profileShape = Calculations.CYokeFringeProfileReader.GetProfile(
cyokeResult.GapWidth,
GetNumericValue(designData, "FPTH"),
GetNumericValue(designData, "MGTH"))

                    If profileShape IsNot Nothing Then
                        Dim positions As New List(Of Double)
                        Dim bValues As New List(Of Double)
                        For i = 0 To profileShape.Length - 1
                            ' NaN entries are dropped together with their GridZ position, so the
                            ' position and B lists stay paired index for index.
                            If Not Double.IsNaN(profileShape(i)) Then
                                positions.Add(Calculations.CYokeFringeProfileReader.GridZ(i))
                                ' The table holds a shape that is multiplied by the C-yoke gap
                                ' flux density. For example, a shape value of 0.5 with a
                                ' GapFluxDensity of 1.2 plots at 0.6.
                                bValues.Add(profileShape(i) * cyokeResult.GapFluxDensity)
                            End If
                        Next
                        ' A single valid point cannot form a line. In that case the arrays stay
                        ' Nothing, which also sends the red curve to the analytical fallback.
                        If positions.Count > 1 Then
                            cyokeTheoreticalPositions = positions.ToArray()
                            cyokeTheoreticalB = bValues.ToArray()

                            minX = Math.Min(minX, cyokeTheoreticalPositions.Min())
                            maxX = Math.Max(maxX, cyokeTheoreticalPositions.Max())
                            maxY = Math.Max(maxY, cyokeTheoreticalB.Max())
                        End If
                    End If
                End If





                ' Compute CYoke FEMM B profile for drawing
                Dim cyokePositions As Double() = Nothing
                Dim cyokeProfileB As Double() = Nothing
                ' Unlike TotalBProfile, these C-yoke FEMM positions are used as stored, with no
                ' GapCenterZ shift.
                If GetComboValue(designData, "MotorGeometry") = "CYoke" _
    AndAlso designData.LastFemmCYokeResult IsNot Nothing _
    AndAlso designData.LastFemmCYokeResult.Success _
    AndAlso designData.LastFemmCYokeResult.FullBProfile IsNot Nothing _
    AndAlso designData.LastFemmCYokeResult.FullBProfile.Count > 1 Then

                    Dim profiles = designData.LastFemmCYokeResult.FullBProfile
                    cyokePositions = profiles.Select(Function(p) p.Position).ToArray()
                    cyokeProfileB = profiles.Select(Function(p) p.B).ToArray()

                    minX = Math.Min(minX, cyokePositions.Min())
                    maxX = Math.Max(maxX, cyokePositions.Max())
                    maxY = Math.Max(maxY, cyokeProfileB.Max())
                End If



                ' Set reasonable Y scale
                If maxY <= 0 Then maxY = 1.0

                ' Add some margin to Y range
                maxY = maxY * 1.15

                ' X mapping function (maps from real values to canvas coordinates)
                Dim mapX As Func(Of Double, Double) = Function(value) marginLeft + ((value - minX) / (maxX - minX)) * graphWidth

                ' Y mapping function (maps from real values to canvas coordinates) - y axis inverted
                Dim mapY As Func(Of Double, Double) = Function(value) marginTop + graphHeight - ((value - minY) / (maxY - minY)) * graphHeight

                ' Draw X axis (bottom)
                Dim xAxis = New Line With {
.X1 = marginLeft,
.Y1 = mapY(0),
.X2 = marginLeft + graphWidth,
.Y2 = mapY(0),
.Stroke = Brushes.Black,
.StrokeThickness = 1
}
                ' mapY turns B into a pixel row with 0 at the bottom. With the default canvas and
                ' maxY raised from 1.2 to 1.38, B = 1.2 maps to 20 + 190 − (1.2 / 1.38) × 190 ≈
                ' 44.8.
                bCurveCanvas.Children.Add(xAxis)

                ' Draw Y axis (left)
                Dim yAxis = New Line With {
.X1 = mapX(0),
.Y1 = marginTop,
.X2 = mapX(0),
.Y2 = marginTop + graphHeight,
.Stroke = Brushes.Black,
.StrokeThickness = 1
}
                ' With the default 330-pixel width and a range of -10 to 10, mapX(0) = 50 + 0.5 ×
                ' 330 = 215, so the Y axis sits mid-plot rather than at the left margin whenever
                ' the range includes negative positions.
                bCurveCanvas.Children.Add(yAxis)

                ' Add X axis label
                Dim xLabel = New TextBlock With {
.Text = "Position (mm)",
.FontSize = 10
}
                ' The label is shifted 30 pixels left of the plot centre to roughly centre its
                ' text, and placed 15 pixels above the canvas bottom inside the bottom margin.
                Canvas.SetLeft(xLabel, marginLeft + graphWidth / 2 - 30)
                Canvas.SetTop(xLabel, canvasHeight - 15)
                bCurveCanvas.Children.Add(xLabel)

                ' Add Y axis label
                Dim yLabel = New TextBlock With {
.Text = "B (T)",
.FontSize = 10
}
                Canvas.SetLeft(yLabel, 5)
                Canvas.SetTop(yLabel, marginTop + graphHeight / 2 - 10)
                bCurveCanvas.Children.Add(yLabel)

                ' Draw CYoke theoretical B profile (red line)
                If cyokeTheoreticalPositions IsNot Nothing Then
                    ' The theoretical C-yoke curve takes the red slot. When it exists, the
                    ' analytical BL curve is not drawn at all.
                    Dim cyokePoly As New Polyline With {
.Stroke = Brushes.Red,
.StrokeThickness = 2
}
                    For i = 0 To cyokeTheoreticalPositions.Length - 1
                        cyokePoly.Points.Add(New Point(mapX(cyokeTheoreticalPositions(i)), mapY(cyokeTheoreticalB(i))))
                    Next
                    bCurveCanvas.Children.Add(cyokePoly)

                Else
                    ' Fallback to BHCurve data for Pole tab
                    ' Draw BH curve (red line)
                    If bhResult IsNot Nothing AndAlso bhResult.BLCurveX IsNot Nothing AndAlso bhResult.BLCurveX.Length > 1 Then
                        ' At least two points are needed here, while the range step above accepted
                        ' a single point.
                        Dim bhPoly As New Polyline With {
                            .Stroke = Brushes.Red,
                            .StrokeThickness = 2
                        }
                        For i = 0 To bhResult.BLCurveX.Length - 1
                            bhPoly.Points.Add(New Point(mapX(bhResult.BLCurveX(i)), mapY(bhResult.BLCurveY(i))))
                        Next
                        bCurveCanvas.Children.Add(bhPoly)
                    End If


                End If
                ' Draw FEMM B profile (green line)
                If femmResult IsNot Nothing AndAlso femmResult.Success AndAlso femmResult.TotalBProfile.Count > 1 Then
                    ' This green curve and the C-yoke FEMM curve below are drawn independently, so
                    ' both can appear on the same chart.
                    Dim femmPoly As New Polyline With {
.Stroke = Brushes.Green,
.StrokeThickness = 2
}
                    For Each p In femmResult.TotalBProfile
                        femmPoly.Points.Add(New Point(mapX(p.Position - femmResult.GapCenterZ), mapY(p.B)))
                    Next
                    bCurveCanvas.Children.Add(femmPoly)
                End If

                ' Draw CYoke FEMM B profile (green line)
                If cyokePositions IsNot Nothing Then
                    ' The C-yoke FEMM profile is drawn after the other curves and so lies on top
                    ' of any curve it overlaps.
                    Dim cyokePoly As New Polyline With {
.Stroke = Brushes.Green,
.StrokeThickness = 2
}
                    For i = 0 To cyokePositions.Length - 1
                        cyokePoly.Points.Add(New Point(mapX(cyokePositions(i)), mapY(cyokeProfileB(i))))
                    Next
                    bCurveCanvas.Children.Add(cyokePoly)
                End If

                ' Draw winding borders (yellow lines)
                Dim windingHeight = GetNumericValue(designData, "Winding_Height")
                ' A winding height of 0 or less draws neither the winding borders nor the Xmax82
                ' markers, because the orange block is nested inside this check.
                If windingHeight > 0 Then
                    Dim halfHeight = windingHeight / 2
                    Dim windingDash = New DoubleCollection({4.0, 3.0})

                    ' Draw winding borders at -halfHeight and +halfHeight
                    Dim positions As Double() = {-halfHeight, halfHeight}

                    For Each posX In positions
                        ' A marker outside the current X range is skipped rather than drawn past
                        ' the plot area. For example, a winding height of 24 puts borders at ±12,
                        ' which the range always contains because FEMM data extends it.
                        If posX >= minX AndAlso posX <= maxX Then
                            Dim windingLine As New Line With {
                                .X1 = mapX(posX),
                                .Y1 = marginTop,
                                .X2 = mapX(posX),
                                .Y2 = marginTop + graphHeight,
                                .Stroke = New SolidColorBrush(Color.FromRgb(255, 204, 0)), ' Yellow
                                .StrokeThickness = 1.5,
                                .StrokeDashArray = windingDash
                            }
                            bCurveCanvas.Children.Add(windingLine)
                        End If
                    Next

                    ' Draw 82% saturation markers (orange lines) if FEMM results available
                    If femmResult IsNot Nothing AndAlso femmResult.Success AndAlso femmResult.Xmax82 > 0 Then
                        ' These markers are symmetric about 0 at ±Xmax82, so FEMM's Xmax82 is read
                        ' as a distance from the gap centre.
                        Dim orangeDash = New DoubleCollection({6.0, 3.0})
                        Dim xmax82PositiveSide = femmResult.Xmax82

                        ' Draw borders at ±Xmax82
                        Dim positionsOrange As Double() = {-xmax82PositiveSide, xmax82PositiveSide}

                        For Each posX In positionsOrange
                            If posX >= minX AndAlso posX <= maxX Then
                                Dim orangeLine As New Line With {
                                    .X1 = mapX(posX),
                                    .Y1 = marginTop,
                                    .X2 = mapX(posX),
                                    .Y2 = marginTop + graphHeight,
                                    .Stroke = New SolidColorBrush(Color.FromRgb(255, 102, 0)), ' Orange
                                    .StrokeThickness = 1.5,
                                    .StrokeDashArray = orangeDash
                                }
                                bCurveCanvas.Children.Add(orangeLine)
                            End If
                        Next
                    End If

                End If

                ' Draw X ticks and labels
                For tickX = 0 To 4
                    ' VB's "/" operator is floating-point, so the five ticks fall at quarter
                    ' steps. A range of -10 to 10 gives ticks at -10, -5, 0, 5 and 10.
                    Dim posX = minX + (maxX - minX) * tickX / 4

                    ' Draw tick
                    Dim tick = New Line With {
.X1 = mapX(posX),
.Y1 = mapY(0),
.X2 = mapX(posX),
.Y2 = mapY(0) + 5,
.Stroke = Brushes.Black,
.StrokeThickness = 1
}
                    bCurveCanvas.Children.Add(tick)

                    ' Draw tick label
                    Dim label = New TextBlock With {
.Text = posX.ToString("F1"),
.FontSize = 8
}
                    Canvas.SetLeft(label, mapX(posX) - 10)
                    Canvas.SetTop(label, mapY(0) + 5)
                    bCurveCanvas.Children.Add(label)
                Next

                ' Draw Y ticks and labels
                For tickY = 0 To 4
                    ' Y ticks run from 0 to the padded maximum. With maxY at 1.38 the labels read
                    ' 0.00, 0.35, 0.69, 1.04 and 1.38.
                    Dim posY = minY + (maxY - minY) * tickY / 4

                    ' Draw tick
                    Dim tick = New Line With {
.X1 = mapX(0) - 5,
.Y1 = mapY(posY),
.X2 = mapX(0),
.Y2 = mapY(posY),
.Stroke = Brushes.Black,
.StrokeThickness = 1
}
                    bCurveCanvas.Children.Add(tick)

                    ' Draw tick label
                    Dim label = New TextBlock With {
.Text = posY.ToString("F2"),
.FontSize = 8
}
                    ' The labels sit inside the 50-pixel left margin, and shifting up 6 pixels
                    ' roughly centres the 8-point text on the tick.
                    Canvas.SetLeft(label, marginLeft - 35)
                    Canvas.SetTop(label, mapY(posY) - 6)
                    bCurveCanvas.Children.Add(label)
                Next
            End If
        End If
    End Sub

    ''' <summary>Writes a FEMM value into the FEMM cell of the motor comparison row <paramref name="key"/>.</summary>
    Private Shared Sub outputLabels(designData As DesignTabData, key As String, val As String)
        Dim tb As TextBlock = Nothing
        If designData.MotorTabOutputs.TryGetValue(key & "_FEMM", tb) AndAlso tb IsNot Nothing Then tb.Text = val
    End Sub

    ''' <summary>Writes the FEMM-vs-B-H difference, (femm − bh) / bh in percent, into the row's Diff cell.</summary>
    Private Shared Sub outputLabelsDouble(designData As DesignTabData, key As String, femmValue As Double, bhValue As Double)
        Dim tb As TextBlock = Nothing
        If designData.MotorTabOutputs.TryGetValue(key & "_Diff", tb) AndAlso tb IsNot Nothing Then
            tb.Text = If(bhValue = 0, "-", ((femmValue - bhValue) / bhValue * 100.0).ToString("+0.0;-0.0;0.0"))
        End If
    End Sub

    ''' <summary>The C-yoke path's writers into the same comparison cells (UpdateMotorTabValues_CYoke,
    ''' UpdateMotorTabFEMM_CYoke, UpdateCYokeDiffColumn).</summary>
    Friend NotInheritable Class BhTabWriter
        Public DesignData As DesignTabData
        Public Sub New(other As BhTabWriter)
            If other IsNot Nothing Then DesignData = other.DesignData
        End Sub
        Friend Sub SetBhValue(key As String, val As String)
            Dim tb As TextBlock = Nothing
            If DesignData.MotorTabOutputs.TryGetValue(key & "_BH", tb) AndAlso tb IsNot Nothing Then tb.Text = val
        End Sub
    End Class

    Friend NotInheritable Class FemmValueWriter
        Public DesignData As DesignTabData
        Public Sub New(other As FemmValueWriter)
            If other IsNot Nothing Then DesignData = other.DesignData
        End Sub
        Friend Sub SetFemmValue(key As String, val As String)
            outputLabels(DesignData, key, val)
        End Sub
    End Class

    Friend NotInheritable Class DiffColumnClosure
        Public DesignData As DesignTabData
        Friend Sub SetDiffValue(key As String, bhValue As Double, femmValue As Double)
            outputLabelsDouble(DesignData, key, femmValue, bhValue)
        End Sub
    End Class

    ''' <summary>
    ''' Writes FEMM values into the design's output fields and then pairs them with the last
    ''' analytical result through setDiff. Finally it redraws the B chart with both curves.
    ''' </summary>
    Private Sub UpdateMotorTabFEMM(designData As DesignTabData, femmResult As Calculations.FEMM.FemmResults)
        ' Any exception ends the update silently. Fields written before the failure keep their new
        ' values, later fields keep their old ones, and the chart is not redrawn.
        Try
            ' This is shorthand for writing one formatted output value for this design.
            Dim setValue As Action(Of String, String) = Sub(key, val)
                                                            outputLabels(designData, key, val)
                                                        End Sub

            ' Passes the FEMM value first and the analytical value second, both under the same
            ' field key.
            Dim setDiff As Action(Of String, Double, Double) = Sub(key, thval, exp)
                                                                   outputLabelsDouble(designData, key, thval, exp)
                                                               End Sub

            ' The FEMM gap value is multiplied by 10000 before display, and that scaled value is
            ' also what gets compared with the analytical GapFluxDensity.
            Dim bgT = femmResult.IntGapB * 10000

            ' BgInt
            setValue("Bg", bgT.ToString("F1"))
            setValue("IntB", femmResult.IntCoilB.ToString("F4"))

            ' BL
            Dim xmax82Str = If(femmResult.Xmax82 > 0, femmResult.Xmax82.ToString("F2"), "-")
            ' An Xmax value of 0 or less is shown as "-" rather than as a number.
            Dim xmax70Str = If(femmResult.Xmax70 > 0, femmResult.Xmax70.ToString("F2"), "-")
            setValue("Xmax82", xmax82Str)
            setValue("Xmax70", xmax70Str)


            ' BL (bobinaj üzerinden)
            Dim turns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                ' Turns are read back from the already displayed "CoilTurns" text. If parsing
                ' fails, turns is 0 and BL shows "-".
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, turns)
            End If
            ' "VCID" is divided by 1000, and π times it gives the length of one turn, since π × d
            ' is a circle's circumference when d is its diameter.
            Dim coilLoopDistFEMM = GetNumericValue(designData, "VCID") / 1000
            If femmResult.IntCoilB > 0 AndAlso turns > 0 AndAlso coilLoopDistFEMM > 0 Then
                ' For example, IntCoilB = 0.5, 100 turns and VCID = 25 give 0.5 × 100 × π × 0.025
                ' ≈ 3.927.
                Dim blfemm = femmResult.IntCoilB * turns * Math.PI * coilLoopDistFEMM
                setValue("BL", blfemm.ToString("F4"))

                ' BL link to BHMotorTab calc
                If designData.LastBHResult IsNot Nothing AndAlso designData.LastBHResult.IntegratedCoilB > 0 Then
                    ' The analytical BL uses the same turns and loop length, so the two BL values
                    ' differ only through their integrated coil B.
                    Dim blbh = designData.LastBHResult.IntegratedCoilB * turns * Math.PI * coilLoopDistFEMM
                    setDiff("BL", blfemm, blbh)
                End If
            Else
                setValue("BL", "-")
            End If
            ' BLDirect is FEMM's own value and is shown as is, without using turns or VCID.
            If femmResult.BLDirect > 0 Then
                setValue("BLDirect", femmResult.BLDirect.ToString("F4"))
            Else
                setValue("BLDirect", "-")
            End If


            ' All of these comparisons need an analytical result. The Xmax comparisons are made
            ' only when both sides are positive.
            If designData.LastBHResult IsNot Nothing Then
                ' BG link to BHMotorTab calc
                setDiff("Bg", bgT, designData.LastBHResult.GapFluxDensity)
                setDiff("IntB", femmResult.IntCoilB, designData.LastBHResult.IntegratedCoilB)
                If designData.LastBHResult IsNot Nothing Then
                    If femmResult.Xmax82 > 0 AndAlso designData.LastBHResult.Xmax82 > 0 Then
                        setDiff("Xmax82", femmResult.Xmax82, designData.LastBHResult.Xmax82)
                    End If
                    If femmResult.Xmax70 > 0 AndAlso designData.LastBHResult.Xmax70 > 0 Then
                        setDiff("Xmax70", femmResult.Xmax70, designData.LastBHResult.Xmax70)
                    End If
                End If
            End If

            ' Yakınsama/Doygunluk
            If femmResult.FrontplateSaturation > 0 Then
                ' A saturation value of 0 or less leaves the field unwritten, so a value from an
                ' earlier run stays on screen.
                setValue("FPSat", femmResult.FrontplateSaturation.ToString("F1"))
                If designData.LastBHResult IsNot Nothing Then setDiff("FPSat", femmResult.FrontplateSaturation, designData.LastBHResult.FrontplateSaturation)
            End If
            If femmResult.BackplateSaturation > 0 Then
                setValue("BPSat", femmResult.BackplateSaturation.ToString("F1"))
                If designData.LastBHResult IsNot Nothing Then setDiff("BPSat", femmResult.BackplateSaturation, designData.LastBHResult.BackplateSaturation)
            End If
            If femmResult.PoleSaturation > 0 Then
                setValue("PoleSat", femmResult.PoleSaturation.ToString("F1"))
                If designData.LastBHResult IsNot Nothing Then setDiff("PoleSat", femmResult.PoleSaturation, designData.LastBHResult.PoleSaturation)
            End If


            ' Unlike the saturation fields, the peak fields are always written, with "-" when the
            ' value is 0 or less.
            setValue("FPPeakB", If(femmResult.FPFluxBPeak > 0, femmResult.FPFluxBPeak.ToString("F3"), "-"))
            setValue("BPPeakB", If(femmResult.BPFluxBPeak > 0, femmResult.BPFluxBPeak.ToString("F3"), "-"))
            setValue("PolePeakB", If(femmResult.PoleFluxBPeak > 0, femmResult.PoleFluxBPeak.ToString("F3"), "-"))

            ' The chart is redrawn only when an analytical result exists, and that result is
            ' passed as the red curve beside the FEMM green one.
            If designData.LastBHResult IsNot Nothing Then
                DrawBCurves(designData, designData.LastBHResult, femmResult)
            End If


        Catch ex As Exception
            ' Sessiz kal - FEMM sonuçları opsiyonel
        End Try
    End Sub


End Class
