Imports System.Net.Http
Imports System.Text.Json
Imports ZenbeDor.Calculations
Imports ZenbeDor.Classes
Imports ZenbeDor.Services
Imports ZenbeDor.Physics
Imports ZenbeDor.Enclosures
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Shapes


Partial Public Class MainWindow
    Inherits Window

    ' --- Non-Linear Magnet Model page (V5.0 BH) ---


    ''' <summary>
    ''' Builds the non-linear motor page as a two-row grid, with a fixed header bar over scrolling
    ''' content. The content holds a rest-inductance readout, Bl(x) and Le(x) plots side by side,
    ''' and an accuracy note. Building the page draws nothing. The canvases stay empty until the
    ''' Refresh handler passes them and the text blocks to RefreshNonLinearPage.
    ''' </summary>
    Private Function CreateNonLinearPage(designData As DesignTabData) As UIElement
        Dim root As New Grid()
        ' Row 0 sizes to the header bar. The star row below takes all remaining height, so only
        ' the content scrolls and Refresh stays visible.
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})       ' header
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) ' scrollable content

        Dim headerBar As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Background = New SolidColorBrush(Color.FromRgb(&HF0UI, &HF0UI, &HF0UI)),
            .Margin = New Thickness(0, 0, 0, 5)
        }
        Dim refreshBtn As New Button() With {
            .Content = "Refresh",
            .Padding = New Thickness(15, 8, 15, 8),
            .Margin = New Thickness(10, 5, 5, 5),
            .FontSize = 12,
            .FontWeight = FontWeights.Bold
        }

        ' This status line is the only feedback from Refresh. It turns orange-red when no motor
        ' result exists, and dark green with the time of day after a successful redraw.
        Dim updateStatusTb_nl As New TextBlock() With {
            .Text = "Click Refresh after running Motor calculation.",
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(15, 8, 10, 5),
            .VerticalAlignment = VerticalAlignment.Center
        }
        headerBar.Children.Add(refreshBtn)
        headerBar.Children.Add(updateStatusTb_nl)
        Grid.SetRow(headerBar, 0)
        root.Children.Add(headerBar)

        Dim scroll As New ScrollViewer() With {
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .Background = Brushes.White
        }
        Grid.SetRow(scroll, 1)

        ' Content rows: 0 holds the Le(x=0) readout, 1 is a fixed 10 px spacer, 2 holds the two
        ' plots and 3 holds the accuracy note.
        Dim contentGrid As New Grid() With {.Margin = New Thickness(15)}
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(10)})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim leHeaderStack As New StackPanel() With {.Orientation = Orientation.Horizontal}
        Dim leLabelTb_nl As New TextBlock() With {
            .Text = "Le(x=0) (mH):",
            .FontSize = 12,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 8, 0)
        }
        ' Shows a dash until the first Refresh. After that, RefreshNonLinearPage writes either the
        ' value in mH or a prompt to enter coil turns.
        Dim leValueTb_nl As New TextBlock() With {
            .Text = "—",
            .FontSize = 13,
            .FontWeight = FontWeights.Bold,
            .Foreground = New SolidColorBrush(Color.FromRgb(0, 100, 0)),
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 30, 0)
        }
        Dim leNoteTb_nl As New TextBlock() With {
            .Text = "Analytical, ±20–30%. Turns required for non-zero result.",
            .FontSize = 10,
            .Foreground = New SolidColorBrush(Color.FromRgb(120, 100, 0)),
            .VerticalAlignment = VerticalAlignment.Center
        }
        leHeaderStack.Children.Add(leLabelTb_nl)
        leHeaderStack.Children.Add(leValueTb_nl)
        leHeaderStack.Children.Add(leNoteTb_nl)
        Grid.SetRow(leHeaderStack, 0)
        contentGrid.Children.Add(leHeaderStack)

        ' Three columns: two equal star columns for the plots with a fixed 20 px gutter between
        ' them. The plots go in columns 0 and 2, and column 1 stays empty.
        Dim twoColGrid As New Grid()
        twoColGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        twoColGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(20)})
        twoColGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Grid.SetRow(twoColGrid, 2)

        Dim blPanel As New StackPanel()
        blPanel.Children.Add(CreateVCTabSectionHeader("Bl(x)  —  T·m"))
        ' DrawNLCurve reads Width and Height from this canvas for its coordinate mapping, so both
        ' must be set explicitly. ClipToBounds hides anything mapped outside the 420×280 area,
        ' such as the x=0 line when zero lies off the data range.
        Dim blCanvas_nl As New Canvas() With {
            .Width = 420, .Height = 280, .Background = Brushes.White, .ClipToBounds = True}
        blPanel.Children.Add(New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(0, 4, 0, 0),
            .Child = blCanvas_nl
        })
        Grid.SetColumn(blPanel, 0)
        twoColGrid.Children.Add(blPanel)

        Dim lePanel As New StackPanel()
        lePanel.Children.Add(CreateVCTabSectionHeader("Le(x,i=0) Voice Coil Inductance  —  mH  (analytical overlap model)"))
        ' Same fixed size as the Bl canvas, so both plots share the same pixel mapping and
        ' padding.
        Dim leCanvas_nl As New Canvas() With {
            .Width = 420, .Height = 280, .Background = Brushes.White, .ClipToBounds = True}
        lePanel.Children.Add(New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(0, 4, 0, 0),
            .Child = leCanvas_nl
        })
        Grid.SetColumn(lePanel, 2)
        twoColGrid.Children.Add(lePanel)

        contentGrid.Children.Add(twoColGrid)

        Dim accuracyTb As New TextBlock() With {
            .FontSize = 10,
            .Foreground = New SolidColorBrush(Color.FromRgb(100, 100, 100)),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 12, 0, 0),
            .Text = "Le and Le(x) are analytical first approximations (reluctance model). Accuracy ±20–30%. " &
                    "Limitations: ignores fringe flux at gap edges, iron saturation, frequency dependence, and eddy currents. " &
                    "FEMM sweep correction is planned for a future session."}
        Grid.SetRow(accuracyTb, 3)
        contentGrid.Children.Add(accuracyTb)

        scroll.Content = contentGrid
        root.Children.Add(scroll)
        ' The lambda captures designData and this page's own controls. Each click therefore reads
        ' whatever LastBHResult holds at that moment, not at page creation, and redraws only this
        ' page instance.
        AddHandler refreshBtn.Click, Sub()
                                         RefreshNonLinearPage(designData,
                                             leValueTb_nl, blCanvas_nl, leCanvas_nl, updateStatusTb_nl)
                                     End Sub
        Return root
    End Function

    ' V5.0 BH update: reads pre-computed arrays from designData.LastBHResult.
    ' No integration, no interpolation — pure display.
    ' V5.1.0: Unit conversion (Le_H * 1000, LeX_Array * 1000) is here (UI layer),
    '         not in BH model (physics layer). BH model returns SI units (H).
    Private Sub RefreshNonLinearPage(designData As DesignTabData,
                                      leTb As TextBlock,
                                      blCanvas As Canvas, leCanvas As Canvas,
                                      statusTb As TextBlock)
        ' Only reads the stored result and redraws; no motor calculation runs here. A result is
        ' present only after the motor calculation has stored one in designData.
        Dim m As Calculations.MotorCalculatorBH.MotorResultBH = designData.LastBHResult

        If m Is Nothing Then
            ' Returns before touching the readout or the canvases, so any curves from an earlier
            ' refresh stay on screen beside this message.
            statusTb.Text = "No motor result — run Motor calculation first."
            statusTb.Foreground = Brushes.OrangeRed
            Return
        End If

        ' V5.1.0: model returns Henries (SI). Convert to mH here for display.
        If m.Le_H > 0 Then
            ' Example: 0.000845 H becomes 0.845 and displays as "0.845 mH" with three decimals.
            leTb.Text = (m.Le_H * 1000.0).ToString("F3") & " mH"
        Else
            ' A zero or negative inductance is treated as missing, because the note beside the
            ' readout says turns are required for a non-zero result.
            leTb.Text = "— (enter coil turns)"
        End If

        ' Bl(x): use BL computed with original current direction (IntegratedBCurveY)
        ' so that BL > 0 (repulsive). BLCurveY is the reversed-current version.
        Dim blArray As Double() = If(m.IntegratedBCurveY, m.BLCurveY)
        ' The curve is drawn only when this factor is positive. A zero or negative factor shows
        ' the "enter coil turns" message instead of a flat or inverted curve.
        Dim blMult As Double = GetBLScaleFactor(designData)
        ' Needs at least two x points for a line. BLCurveX also serves as the x axis of the Le(x)
        ' plot below.
        If m.BLCurveX IsNot Nothing AndAlso m.BLCurveX.Length > 1 AndAlso blArray IsNot Nothing AndAlso blMult > 0 Then
            DrawNLCurve(blCanvas, m.BLCurveX, ScaleCurve(blArray, blMult), "T·m",
                        Colors.SteelBlue,
                        Nothing, Nothing, Nothing, False, Nothing, Nothing,
                        xLabel:="x (mm)")
        Else
            ' Clears the old plot before adding the message, so stale curves never sit under the
            ' prompt.
            blCanvas.Children.Clear()
            blCanvas.Children.Add(New TextBlock() With {
                .Text = "No Bl(x) data — enter coil turns.",
                .Margin = New Thickness(10)})
        End If

        ' Le(x): convert H → mH for display. LeX_Array is in H (SI) from BH model.
        If m.LeX_Array IsNot Nothing AndAlso m.LeX_Array.Length > 1 Then
            ' The array is declared with an upper bound of Length - 1, giving exactly one mH slot
            ' per Henry value. The model's array stays in SI and is left unchanged.
            Dim leMilliH(m.LeX_Array.Length - 1) As Double
            For i As Integer = 0 To m.LeX_Array.Length - 1
                leMilliH(i) = m.LeX_Array(i) * 1000.0
            Next
            ' Le(x) is paired index by index with BLCurveX, so both arrays must come from the same
            ' excursion grid. If BLCurveX is Nothing or has fewer than two points, DrawNLCurve
            ' returns after clearing, and the canvas shows only the brand stamp.
            DrawNLCurve(leCanvas, m.BLCurveX, leMilliH, "mH",
                        Colors.DarkGreen, xLabel:="x (mm)")
        Else
            leCanvas.Children.Clear()
            leCanvas.Children.Add(New TextBlock() With {
                .Text = "No Le(x) data — enter coil turns.",
                .Margin = New Thickness(10)})
        End If

        ' The timestamp is reached only when a result exists, even if either plot fell back to its
        ' message.
        statusTb.Text = "Updated " & DateTime.Now.ToString("HH:mm:ss")
        statusTb.Foreground = Brushes.DarkGreen
    End Sub

    ''' <summary>
    ''' Maps data to pixels over the canvas's fixed Width and Height, inside padding of 48 left, 12
    ''' right, 10 top and 32 bottom. It draws gridlines, axes, labels, an optional second curve, the
    ''' main curve and an optional marker, in that z-order. yData must hold at least as many values
    ''' as xData, because the main curve indexes it over xData's length.
    ''' </summary>
    Private Sub DrawNLCurve(plotCanvas As Canvas,
                            xData As Double(), yData As Double(),
                            yUnit As String, lineColor As Color,
                            Optional xData2 As Double() = Nothing,
                            Optional yData2 As Double() = Nothing,
                            Optional lineColor2 As Color? = Nothing,
                            Optional dashed2 As Boolean = False,
                            Optional markerX As Double? = Nothing,
                            Optional markerLabel As String = Nothing,
                            Optional xLabel As String = "x (mm)",
                            Optional yMinOverride As Double? = Nothing,
                            Optional yMaxOverride As Double? = Nothing,
                            Optional xMinOverride As Double? = Nothing,
                            Optional xMaxOverride As Double? = Nothing)
        ' Clearing first makes every call a full redraw, so repeated refreshes never stack curves.
        plotCanvas.Children.Clear()
        FenneLioBrand.Stamp(plotCanvas, 92, 0.45, 8)

        ' Returns after the clear and stamp, leaving a blank branded canvas when there is too
        ' little x data.
        If xData Is Nothing OrElse xData.Length < 2 Then Return

        Dim W As Double = plotCanvas.Width
        Dim H As Double = plotCanvas.Height
        Dim padL As Double = 48, padR As Double = 12, padT As Double = 10, padB As Double = 32

        Dim xMin As Double = xData.Min()
        Dim xMax As Double = xData.Max()
        If xMinOverride.HasValue Then xMin = xMinOverride.Value
        If xMaxOverride.HasValue Then xMax = xMaxOverride.Value
        ' Guards the division in toCanvasX. Equal or inverted limits become a 1-unit span starting
        ' at xMin.
        If xMax <= xMin Then xMax = xMin + 1.0

        Dim yMin As Double = 0.0
        ' The y axis always starts at zero unless overridden, and gets 8% headroom above the peak.
        ' Example: a peak of 5.0 gives yMax 5.4.
        Dim yMax As Double = yData.Max() * 1.08
        If xData2 IsNot Nothing AndAlso yData2 IsNot Nothing AndAlso yData2.Length > 0 Then
            yMax = Math.Max(yMax, yData2.Max() * 1.08)
        End If
        If yMinOverride.HasValue Then yMin = yMinOverride.Value
        If yMaxOverride.HasValue Then yMax = yMaxOverride.Value
        ' If every y value is zero or negative, yMax falls to yMin or below. The span is then
        ' forced to 0..1 so toCanvasY never divides by zero.
        If yMax <= yMin Then yMax = yMin + 1.0

        ' Example with W 420: the plot width is 420 − 48 − 12 = 360. For x from −10 to 10, v = 0
        ' maps to 48 + 10·360/20 = 228 px.
        Dim toCanvasX As Func(Of Double, Double) =
            Function(v) padL + (v - xMin) * (W - padL - padR) / (xMax - xMin)
        ' Canvas y grows downward, so values are subtracted from the bottom edge. With H 280 the
        ' plot height is 238. For y from 0 to 5.4, 0 maps to 248 and 5.4 maps to 10, the top
        ' padding.
        Dim toCanvasY As Func(Of Double, Double) =
            Function(v) (H - padB) - (v - yMin) * (H - padT - padB) / (yMax - yMin)

        ' Y gridlines
        For i = 0 To 4
            ' Five lines at quarter steps including both ends. For 0..5.4 these are 0, 1.35, 2.7,
            ' 4.05 and 5.4, each labelled with three decimals.
            Dim yVal = yMin + i * (yMax - yMin) / 4.0
            Dim cy = toCanvasY(yVal)
            Dim gl As Line = New Line() With {.X1 = padL, .Y1 = cy, .X2 = W - padR, .Y2 = cy}
            gl.Stroke = New SolidColorBrush(Color.FromRgb(220, 220, 220))
            gl.StrokeThickness = 1
            plotCanvas.Children.Add(gl)
            Dim lbl As New TextBlock() With {.Text = yVal.ToString("F3"), .FontSize = 9, .Foreground = Brushes.Gray}
            ' The label's top is set 7 px above the gridline to roughly centre the 9 pt text on
            ' it, in the left padding column.
            Canvas.SetLeft(lbl, 0) : Canvas.SetTop(lbl, cy - 7)
            plotCanvas.Children.Add(lbl)
        Next

        ' Zero line
        Dim x0px = toCanvasX(0.0)
        Dim zeroLine As New Line() With {.X1 = x0px, .Y1 = padT, .X2 = x0px, .Y2 = H - padB}
        zeroLine.Stroke = New SolidColorBrush(Color.FromRgb(180, 180, 180))
        zeroLine.StrokeThickness = 1
        zeroLine.StrokeDashArray = New DoubleCollection(New Double() {3, 3})
        plotCanvas.Children.Add(zeroLine)

        ' Axes
        Dim xAxis As New Line() With {.X1 = padL, .Y1 = H - padB, .X2 = W - padR, .Y2 = H - padB}
        xAxis.Stroke = Brushes.Black : xAxis.StrokeThickness = 1 : plotCanvas.Children.Add(xAxis)
        Dim yAxis As New Line() With {.X1 = padL, .Y1 = padT, .X2 = padL, .Y2 = H - padB}
        yAxis.Stroke = Brushes.Black : yAxis.StrokeThickness = 1 : plotCanvas.Children.Add(yAxis)

        ' X tick labels
        For Each xVal In {xMin, 0.0, xMax}
            Dim xTick As New TextBlock() With {.Text = xVal.ToString("F1"), .FontSize = 9, .Foreground = Brushes.Black}
            Canvas.SetLeft(xTick, toCanvasX(xVal) - 10)
            Canvas.SetTop(xTick, H - padB + 3)
            plotCanvas.Children.Add(xTick)
        Next

        ' Axis labels
        Dim xLbl As New TextBlock() With {.Text = xLabel, .FontSize = 9, .Foreground = Brushes.Black}
        Canvas.SetLeft(xLbl, W / 2 - 15) : Canvas.SetTop(xLbl, H - 14.0)
        plotCanvas.Children.Add(xLbl)
        Dim yLbl As New TextBlock() With {
            .Text = yUnit, .FontSize = 9, .Foreground = Brushes.Black,
            .RenderTransformOrigin = New Point(0.5, 0.5),
            .RenderTransform = New RotateTransform(-90)}
        ' The label is rotated −90° about its own centre, so the offsets place the rotated text
        ' near the vertical middle of the left edge.
        Canvas.SetLeft(yLbl, -10) : Canvas.SetTop(yLbl, H / 2 - 10)
        plotCanvas.Children.Add(yLbl)

        ' Optional second curve
        If xData2 IsNot Nothing AndAlso yData2 IsNot Nothing AndAlso xData2.Length = yData2.Length AndAlso xData2.Length > 1 Then
            ' If(nullable, default) unwraps lineColor2 when supplied, otherwise uses crimson.
            Dim color2 As Color = If(lineColor2, Colors.Crimson)
            Dim poly2 As New Polyline() With {
                .Stroke = New SolidColorBrush(color2), .StrokeThickness = 2, .Points = New PointCollection()}
            If dashed2 Then poly2.StrokeDashArray = New DoubleCollection(New Double() {5, 3})
            For i = 0 To xData2.Length - 1
                poly2.Points.Add(New Point(toCanvasX(xData2(i)), toCanvasY(yData2(i))))
            Next
            plotCanvas.Children.Add(poly2)
        End If

        ' Main curve
        Dim poly As New Polyline() With {
            .Stroke = New SolidColorBrush(lineColor), .StrokeThickness = 2, .Points = New PointCollection()}
        For i = 0 To xData.Length - 1
            poly.Points.Add(New Point(toCanvasX(xData(i)), toCanvasY(yData(i))))
        Next
        plotCanvas.Children.Add(poly)

        ' Current marker
        If markerX.HasValue Then
            Dim mx = markerX.Value
            ' A marker outside the current x range is skipped entirely rather than drawn off-plot.
            If mx >= xMin AndAlso mx <= xMax Then
                Dim markerLine As New Line() With {
                    .X1 = toCanvasX(mx), .Y1 = padT,
                    .X2 = toCanvasX(mx), .Y2 = H - padB}
                markerLine.Stroke = New SolidColorBrush(Color.FromRgb(120, 30, 30))
                markerLine.StrokeThickness = 1.2
                markerLine.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
                plotCanvas.Children.Add(markerLine)

                If Not String.IsNullOrEmpty(markerLabel) Then
                    Dim lbl As New TextBlock() With {
                        .Text = markerLabel, .FontSize = 9,
                        .FontWeight = FontWeights.SemiBold,
                        .Foreground = New SolidColorBrush(Color.FromRgb(120, 30, 30))}
                    ' Clamps the label start to 60 px short of the right padding, at 348 px on a
                    ' 420 px canvas, so a marker near xMax keeps its text inside the plot.
                    Canvas.SetLeft(lbl, Math.Min(toCanvasX(mx) + 3, W - padR - 60))
                    Canvas.SetTop(lbl, padT + 2)
                    plotCanvas.Children.Add(lbl)
                End If
            End If
        End If
    End Sub

End Class
