Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "---- Dimension label helpers ----"

    Partial Friend NotInheritable Class CanvasLayout

        ''' <summary>
        ''' Draws a dimension above the drawing: a horizontal line between the two mapped radii,
        ''' two vertical extension lines and a text label in a gap at the midpoint. Higher
        ''' rowNum values stack the dimension further down so several dimensions over the same
        ''' region do not overlap.
        ''' </summary>
        Friend Sub DrawTopLabel(text As String, rIn As Double, rOut As Double, rowNum As Integer)
            Dim xLeft As Double = RadiusMap.Invoke(rIn)
            Dim xRight As Double = RadiusMap.Invoke(rOut)
            ' Rows are 24 px apart. For example, row 2 lies 48 px below row 0, and both are
            ' offset from HeaderTop by 14 px.
            Dim yRow As Double = HeaderTop + 14.0 + rowNum * 24.0
            Dim xMid As Double = (xLeft + xRight) / 2.0
            ' The dimension line is drawn as two halves that stop 22 px short of the
            ' midpoint on each side. This leaves a gap of twice that width where the label
            ' sits.
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = yRow, .X2 = xMid - 22.0, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xMid + 22.0, .Y1 = yRow, .X2 = xRight, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            ' The extension lines run from HeaderTop down to 3 px past the dimension row, so
            ' they visibly cross the dimension line.
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = HeaderTop, .X2 = xLeft, .Y2 = yRow + 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            PlotCanvas.Children.Add(New Line() With {.X1 = xRight, .Y1 = HeaderTop, .X2 = xRight, .Y2 = yRow + 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            ' The white background hides any drawing that passes behind the text, which keeps
            ' the label readable over the cross-section.
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            ' The label is placed 20 px left of the midpoint and 9 px above the row. This
            ' roughly centers short texts on the gap, but longer texts extend further to the
            ' right.
            Canvas.SetLeft(label, xMid - 20.0)
            Canvas.SetTop(label, yRow - 9.0)
            PlotCanvas.Children.Add(label)
        End Sub

        ''' <summary>
        ''' Mirror of DrawTopLabel for dimensions below the drawing: rows count upward from
        ''' BottomY, and the extension lines rise from BottomY to 3 px above the row.
        ''' </summary>
        Friend Sub DrawBottomLabel(text As String, rIn As Double, rOut As Double, rowNum As Integer)
            Dim xLeft As Double = RadiusMap.Invoke(rIn)
            Dim xRight As Double = RadiusMap.Invoke(rOut)
            ' Rows are 24 px apart going up. Row 1 is 24 px higher than row 0, and both sit
            ' 14 px above BottomY.
            Dim yRow As Double = BottomY - 14.0 - rowNum * 24.0
            Dim xMid As Double = (xLeft + xRight) / 2.0
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = yRow, .X2 = xMid - 22.0, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xMid + 22.0, .Y1 = yRow, .X2 = xRight, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = BottomY, .X2 = xLeft, .Y2 = yRow - 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            PlotCanvas.Children.Add(New Line() With {.X1 = xRight, .Y1 = BottomY, .X2 = xRight, .Y2 = yRow - 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(label, xMid - 20.0)
            Canvas.SetTop(label, yRow - 9.0)
            PlotCanvas.Children.Add(label)
        End Sub

        ''' <summary>
        ''' Draws a dimension above BottomY using a wider row spacing than DrawBottomLabel. Only
        ''' the right end gets an extension line, so the left end is expected to meet geometry
        ''' that is already drawn.
        ''' </summary>
        Friend Sub DrawCenterLabel(text As String, rIn As Double, rOut As Double, rowNum As Integer)
            Dim xLeft As Double = RadiusMap.Invoke(rIn)
            Dim xRight As Double = RadiusMap.Invoke(rOut)
            ' Offsets are 22 px plus 36 px per row: row 0 gives 22, row 1 gives 58 and row 2
            ' gives 94 px above BottomY.
            Dim rowOffset As Double = 22 + rowNum * 36
            Dim yRow As Double = BottomY - rowOffset
            Dim xMid As Double = (xLeft + xRight) / 2.0
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = yRow, .X2 = xMid - 22.0, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xMid + 22.0, .Y1 = yRow, .X2 = xRight, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xRight, .Y1 = BottomY, .X2 = xRight, .Y2 = yRow - 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(label, xMid - 20.0)
            Canvas.SetTop(label, yRow - 9.0)
            PlotCanvas.Children.Add(label)
        End Sub
    End Class

    ''' <summary>
    ''' Draws the motor cross-section on a canvas. Radius runs along canvas x and axial position
    ''' along canvas y, and the same scale is used on both axes so shapes keep their true
    ''' proportions.
    ''' </summary>
    Friend NotInheritable Class CanvasPlotter
        Public OriginX As Double
        Public Scale As Double
        Public OriginY As Double
        Public OutlineThickness As Double
        ''' <summary>
        ''' Drawing methods position shapes through XMap and YMap rather than through MapX and
        ''' MapY, so the shapes follow whatever mapping these delegates hold.
        ''' </summary>
        Public XMap As RadiusFunc(Of Double, Double)
        Public YMap As AmountFunc(Of Double, Double)
        Public PlotCanvas As Canvas
        Public AxisX As Double
        Public BottomY As Double

        ''' <summary>
        ''' Linear radius-to-x mapping. For example, OriginX 50 and Scale 4 put r = 10 at x =
        ''' 90.
        ''' </summary>
        Friend Function MapX(r As Double) As Double
            Return OriginX + r * Scale
        End Function

        ''' <summary>
        ''' Axial position is subtracted because canvas y grows downward. For example, OriginY
        ''' 300 and Scale 4 put a = 10 at y = 260, above the origin.
        ''' </summary>
        Friend Function MapY(a As Double) As Double
            Return OriginY - a * Scale
        End Function

        ''' <summary>
        ''' Draws one part of the section as a filled rectangle spanning innerR to outerR
        ''' radially and bottomMm to topMm axially. Both sizes are converted to pixels with
        ''' Scale.
        ''' </summary>
        Friend Sub DrawBox(innerR As Double, outerR As Double, bottomMm As Double, topMm As Double, fill As SolidColorBrush, stroke As SolidColorBrush)
            Dim boxWidth As Double = (outerR - innerR) * Scale
            Dim boxHeight As Double = (topMm - bottomMm) * Scale
            ' Parts smaller than half a pixel are skipped. This also skips inverted ranges,
            ' whose negative size would otherwise be assigned to the Rectangle's Width or
            ' Height, which WPF does not accept.
            If boxWidth < 0.5 OrElse boxHeight < 0.5 Then Return
            Dim box As New Rectangle() With {.Width = boxWidth, .Height = boxHeight, .Fill = fill, .Stroke = stroke, .StrokeThickness = OutlineThickness}
            ' The rectangle is anchored at its mapped topMm edge and extends downward on the
            ' canvas by boxHeight.
            Canvas.SetLeft(box, XMap.Invoke(innerR))
            Canvas.SetTop(box, YMap.Invoke(topMm))
            PlotCanvas.Children.Add(box)
        End Sub

        ''' <summary>
        ''' Draws a vertical dimension at AxisX between two axial positions. It has 10 px tick
        ''' marks at each end and a label to its right, vertically centered between them.
        ''' </summary>
        Friend Sub DrawYAxis(text As String, yBot As Double, yTop As Double)
            Dim yUpper As Double = YMap.Invoke(yTop)
            Dim yLower As Double = YMap.Invoke(yBot)
            PlotCanvas.Children.Add(New Line() With {.X1 = AxisX, .Y1 = yUpper, .X2 = AxisX, .Y2 = yLower, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            PlotCanvas.Children.Add(New Line() With {.X1 = AxisX - 5.0, .Y1 = yUpper, .X2 = AxisX + 5.0, .Y2 = yUpper, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            PlotCanvas.Children.Add(New Line() With {.X1 = AxisX - 5.0, .Y1 = yLower, .X2 = AxisX + 5.0, .Y2 = yLower, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray}
            Canvas.SetLeft(label, AxisX + 7.0)
            ' The label sits 7 px right of the axis and 7 px above the midpoint, which centers
            ' a 12 pt line of text on the span.
            Canvas.SetTop(label, (yUpper + yLower) / 2.0 - 7.0)
            PlotCanvas.Children.Add(label)
        End Sub

        ''' <summary>
        ''' Same layout as the top dimension in CanvasLayout, but the rows are measured from
        ''' OriginY, so the first row lies 14 px below the plot origin and each
        ''' further row 24 px lower.
        ''' </summary>
        Friend Sub DrawTopLabel(text As String, rIn As Double, rOut As Double, rowNum As Integer)
            Dim xLeft As Double = XMap.Invoke(rIn)
            Dim xRight As Double = XMap.Invoke(rOut)
            Dim yRow As Double = OriginY + 14.0 + rowNum * 24.0
            Dim xMid As Double = (xLeft + xRight) / 2.0
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = yRow, .X2 = xMid - 22.0, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xMid + 22.0, .Y1 = yRow, .X2 = xRight, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = OriginY, .X2 = xLeft, .Y2 = yRow + 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            PlotCanvas.Children.Add(New Line() With {.X1 = xRight, .Y1 = OriginY, .X2 = xRight, .Y2 = yRow + 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(label, xMid - 20.0)
            Canvas.SetTop(label, yRow - 9.0)
            PlotCanvas.Children.Add(label)
        End Sub

        ''' <summary>
        ''' Bottom dimension with fixed row offsets. These match DrawCenterLabel for rows 0 and
        ''' 1, but any rowNum other than 0 or 1, including negative values, falls into the third
        ''' row.
        ''' </summary>
        Friend Sub DrawBottomLabel(text As String, rIn As Double, rOut As Double, rowNum As Integer)
            Dim xLeft As Double = XMap.Invoke(rIn)
            Dim xRight As Double = XMap.Invoke(rOut)
            Dim rowOffset As Integer
            Select Case rowNum
                Case 0
                    rowOffset = 22
                Case 1
                    rowOffset = 58
                Case Else
                    ' Row 2 and above all share this offset, so a fourth dimension would
                    ' overlap the third.
                    rowOffset = 94
            End Select
            Dim offsetY As Double = rowOffset
            Dim yRow As Double = BottomY - offsetY
            Dim xMid As Double = (xLeft + xRight) / 2.0
            PlotCanvas.Children.Add(New Line() With {.X1 = xLeft, .Y1 = yRow, .X2 = xMid - 22.0, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            PlotCanvas.Children.Add(New Line() With {.X1 = xMid + 22.0, .Y1 = yRow, .X2 = xRight, .Y2 = yRow, .Stroke = Brushes.DimGray, .StrokeThickness = 0.8})
            ' As in DrawCenterLabel, only the right end gets an extension line.
            PlotCanvas.Children.Add(New Line() With {.X1 = xRight, .Y1 = BottomY, .X2 = xRight, .Y2 = yRow - 3.0, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
            Dim label As New TextBlock() With {.Text = text, .FontSize = 12.0, .Foreground = Brushes.DimGray, .Background = Brushes.White}
            Canvas.SetLeft(label, xMid - 20.0)
            Canvas.SetTop(label, yRow - 9.0)
            PlotCanvas.Children.Add(label)
        End Sub
    End Class

#End Region

#Region "---- Live chart renderers ----"

    ''' <summary>
    ''' Holds the field-solver results that B-profile sample positions are measured against.
    ''' </summary>
    Friend NotInheritable Class BProfileContext
        Public Results As FemmResults

        ''' <summary>
        ''' Copies the other context's Results. Passing Nothing leaves Results unset, and
        ''' ProfileZ then needs Results to be assigned before it is called.
        ''' </summary>
        Public Sub New(other As BProfileContext)
            If other IsNot Nothing Then
                Results = other.Results
            End If
        End Sub

        ''' <summary>
        ''' Returns the sample position relative to the gap center. For example, Position 12.5
        ''' with GapCenterZ 10 gives 2.5, and samples below the center come out negative.
        ''' </summary>
        Friend Function ProfileZ(point As FemmProfilePoint) As Double
            Return point.Position - Results.GapCenterZ
        End Function
    End Class

    Partial Friend NotInheritable Class BProfileRenderer
        Public PlotCanvas As Canvas
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        ''' <summary>
        ''' Redraws the flux-density profile for the active design. When TryGetActiveBProfile
        ''' reports no data, nothing is drawn.
        ''' </summary>
        Friend Sub RenderBProfile()
            Dim zValues As Double() = Nothing
            Dim bValues As Double() = Nothing
            Dim zValues2 As Double() = Nothing
            Dim bValues2 As Double() = Nothing
            ' TryGetActiveBProfile fills all four arrays through ByRef. The second pair is
            ' passed on as returned, so DrawBProfileArrays receives whatever that method set
            ' for it.
            If Window.TryGetActiveBProfile(Host, zValues, bValues, zValues2, bValues2) Then
                Window.DrawBProfileArrays(PlotCanvas, zValues, bValues, zValues2, bValues2)
            End If
        End Sub

        ''' <summary>
        ''' Handler that takes this renderer's RefreshAction out of Host.LiveChartRefresh, so
        ''' later refreshes no longer redraw this canvas.
        ''' </summary>
        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    Partial Friend NotInheritable Class BlSymmetryRenderer
        Public PlotCanvas As Canvas
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        ''' <summary>
        ''' Plots the force-factor curve together with its symmetry offset, marked and labelled
        ''' on the same chart.
        ''' </summary>
        Friend Sub RenderSymmetry()
            Dim xs As Double() = Nothing
            Dim ys As Double() = Nothing
            If Window.TryGetActiveBLCurves(Host, xs, ys) Then
                ' The offset is computed from the same arrays that are plotted, so the marker
                ' and the curve always come from one snapshot.
                Dim offset As Double = Window.ComputeBLSymmetryOffset(xs, ys)
                ' A "+" is added only for zero or positive offsets, because ToString already
                ' supplies the minus sign. For example, 0.456 gives "Xsym +0.46 mm" and -0.3
                ' gives "Xsym -0.30 mm". The decimal separator follows the current culture.
                Dim label As String = "Xsym " & If(offset >= 0.0, "+", "") & offset.ToString("F2") & " mm"
                ' Trailing Nothing arguments leave the optional second series and extra chart
                ' settings unused.
                Window.DrawNLCurve(PlotCanvas, xs, ys, "T·m", Colors.SteelBlue, Nothing, Nothing, Nothing, False, offset, label, "x (mm)", Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    Partial Friend NotInheritable Class BlCurveRenderer
        ''' <summary>
        ''' Text element that shows the latest symmetry offset next to the chart; RenderCurve
        ''' overwrites it on each draw.
        ''' </summary>
        Public OffsetText As TextBlock
        Public PlotCanvas As Canvas
        ''' <summary>
        ''' Receives the curve arrays once InvokeCurveCallback has fetched them.
        ''' </summary>
        Public Callback As PointsAction(Of Double(), Double())
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        ''' <summary>
        ''' Copies the display targets, Host, Callback and RefreshAction from the other
        ''' instance.
        ''' </summary>
        Public Sub New(other As BlCurveRenderer)
            If other IsNot Nothing Then
                OffsetText = other.OffsetText
                PlotCanvas = other.PlotCanvas
                Host = other.Host
                Callback = other.Callback
                RefreshAction = other.RefreshAction
            End If
        End Sub

        ''' <summary>
        ''' Draws the force-factor curve with a mirrored copy so any asymmetry shows as a gap
        ''' between the two traces. xs and ys must be non-null, and ys must cover the range
        ''' InterpBL needs.
        ''' </summary>
        Friend Sub RenderCurve(xs As Double(), ys As Double())
            Dim mirrored(xs.Length - 1) As Double
            Dim offset As Double
            Dim label As String
            For i As Integer = 0 To xs.Length - 1
                ' Each mirrored point is the curve's value at the opposite displacement. For
                ' example, with samples at -2..2 mm, the mirrored value at x = 1 is the force
                ' factor interpolated at x = -1. A perfectly symmetric curve therefore lies on
                ' top of the original.
                mirrored(i) = Window.InterpBL(xs, ys, -xs(i))
            Next
            offset = Window.ComputeBLSymmetryOffset(xs, ys)
            label = "Xsym " & If(offset >= 0.0, "+", "") & offset.ToString("F2") & " mm"
            ' The offset text is updated before drawing, so it already shows the new value
            ' even if the chart draw fails.
            OffsetText.Text = label
            ' The mirrored series is drawn in crimson against the steel-blue original, on the
            ' shared x values.
            Window.DrawNLCurve(PlotCanvas, xs, ys, "T·m", Colors.SteelBlue, xs, mirrored, Colors.Crimson, True, offset, label, "x (mm)", Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Fetches the active force-factor arrays and passes them to Callback. When no curves
        ''' are available, Callback is not called and the chart keeps its previous contents.
        ''' </summary>
        Friend Sub InvokeCurveCallback()
            Dim xs As Double() = Nothing
            Dim ys As Double() = Nothing
            If Window.TryGetActiveBLCurves(Host, xs, ys) Then
                Callback.Invoke(xs, ys)
            End If
        End Sub

        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    Partial Friend NotInheritable Class BlSymRangeRenderer
        Public PlotCanvas As Canvas
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        ''' <summary>
        ''' Draws the symmetry-range chart for the active force-factor curve.
        ''' </summary>
        Friend Sub DrawSymRange()
            Dim xs As Double() = Nothing
            Dim ys As Double() = Nothing
            ' Curves with four samples or fewer are not drawn. AndAlso ensures xs.Length is
            ' read only after TryGetActiveBLCurves has returned true and filled xs.
            If Window.TryGetActiveBLCurves(Host, xs, ys) AndAlso xs.Length > 4 Then
                Window.DrawBLSymRangeOnCanvas(PlotCanvas, xs, ys)
            End If
        End Sub

        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    ''' <summary>
    ''' Plot geometry for the symmetry-range chart: x covers 0..RangeMaxX and y covers a range
    ''' centered on zero.
    ''' </summary>
    Friend NotInheritable Class BlSymRangeContext
        Public LeftMargin As Double
        Public RangeMaxX As Double
        Public PlotWidth As Double
        Public RightMargin As Double
        Public TopMargin As Double
        Public RangeMaxY As Double
        Public PlotHeight As Double
        Public BottomMargin As Double

        Public Sub New(other As BlSymRangeContext)
            If other IsNot Nothing Then
                LeftMargin = other.LeftMargin
                RangeMaxX = other.RangeMaxX
                PlotWidth = other.PlotWidth
                RightMargin = other.RightMargin
                TopMargin = other.TopMargin
                RangeMaxY = other.RangeMaxY
                PlotHeight = other.PlotHeight
                BottomMargin = other.BottomMargin
            End If
        End Sub

        ''' <summary>
        ''' Maps 0..RangeMaxX onto the width between the margins. For example, LeftMargin 40,
        ''' RightMargin 20, PlotWidth 460 and RangeMaxX 10 put v = 5 at 40 + 0.5 × 400 = 240.
        ''' </summary>
        Friend Function MapX(v As Double) As Double
            Return LeftMargin + v / RangeMaxX * (PlotWidth - LeftMargin - RightMargin)
        End Function

        ''' <summary>
        ''' Maps -RangeMaxY..+RangeMaxY onto the height between the margins, with zero in the
        ''' middle. For example, TopMargin 20, BottomMargin 30, PlotHeight 250 and RangeMaxY 2
        ''' put v = 1 at 20 + 0.25 × 200 = 70.
        ''' </summary>
        Friend Function MapY(v As Double) As Double
            Return TopMargin + (RangeMaxY - v) / (2.0 * RangeMaxY) * (PlotHeight - TopMargin - BottomMargin)
        End Function
    End Class

    Partial Friend NotInheritable Class LeCurveWindowContext
        Public PlotCanvas As Canvas
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        Public Sub New(other As LeCurveWindowContext)
            If other IsNot Nothing Then
                Host = other.Host
                PlotCanvas = other.PlotCanvas
                RefreshAction = other.RefreshAction
            End If
        End Sub

        ''' <summary>
        ''' Plots inductance against displacement from the analytical result stored on Host.
        ''' </summary>
        Friend Sub RenderMhCurve()
            Dim result As LeResult = Host.LeAnalyticalResult
            ' The result is drawn only if it has at least two samples and one x value per
            ' inductance value. Otherwise the canvas is left unchanged.
            If result IsNot Nothing AndAlso result.Le_H IsNot Nothing AndAlso result.Le_H.Length > 1 AndAlso result.X_mm IsNot Nothing AndAlso result.X_mm.Length = result.Le_H.Length Then
                Dim leMh(result.Le_H.Length - 1) As Double
                For i As Integer = 0 To result.Le_H.Length - 1
                    ' Converts henries to millihenries to match the "mH" axis. For example,
                    ' 0.00185 H becomes 1.85 mH.
                    leMh(i) = result.Le_H(i) * 1000.0
                Next
                Window.DrawNLCurve(PlotCanvas, result.X_mm, leMh, "mH", Colors.DarkGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    Partial Friend NotInheritable Class CYokeLeCurveContext
        Public Clearance As Double
        Public InnerRadius As Double
        Public WindingHeight As Double
        Public PoleWidth As Double
        Public YokeThickness As Double
        ''' <summary>
        ''' Supplies the inductance result that RenderLe draws; ComputeLeCYoke has the matching
        ''' signature.
        ''' </summary>
        Public ComputeLe As ValueProvider(Of LeResult)
        Public PlotCanvas As Canvas
        Public RefreshAction As Action
        Public Window As MainWindow
        Public Host As DesignTabData

        Public Sub New(other As CYokeLeCurveContext)
            If other IsNot Nothing Then
                Host = other.Host
                Clearance = other.Clearance
                InnerRadius = other.InnerRadius
                WindingHeight = other.WindingHeight
                PoleWidth = other.PoleWidth
                YokeThickness = other.YokeThickness
                ComputeLe = other.ComputeLe
                PlotCanvas = other.PlotCanvas
                RefreshAction = other.RefreshAction
            End If
        End Sub

        ''' <summary>
        ''' Computes the inductance-versus-displacement curve for the C-yoke layout from the
        ''' last magnetic-circuit solution. It returns Nothing when there is no solution or the
        ''' solution did not converge.
        ''' </summary>
        Friend Function ComputeLeCYoke() As LeResult
            Dim result As LeResult
            Dim circuit As MotorCalculatorBH_CYoke.MotorResultBH_CYoke = Host.LastBHCYokeResult
            If circuit Is Nothing OrElse Not circuit.Converged Then
                result = Nothing
            Else
                ' The sweep reaches 4 units past InnerRadius plus Clearance on each side. For
                ' example, InnerRadius 20 and Clearance 0.5 give a sweep from -24.5 to 24.5.
                Dim range As Double = InnerRadius + Clearance + 4.0
                ' The gap width is taken from the converged circuit, so the inductance uses
                ' the same gap as the field solution. The range is sampled with 121 points.
                result = MotorCalculations_Le_CYoke.ComputeLeCYoke(circuit.GapWidth, InnerRadius, WindingHeight, InnerRadius, WindingHeight, PoleWidth, YokeThickness, Clearance, -range, range, 121)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Draws the curve returned by ComputeLe, using the same checks and henry-to-millihenry
        ''' conversion as RenderMhCurve.
        ''' </summary>
        Friend Sub RenderLe()
            Dim result As LeResult = ComputeLe.Invoke()
            If result IsNot Nothing AndAlso result.Le_H IsNot Nothing AndAlso result.Le_H.Length > 1 AndAlso result.X_mm IsNot Nothing AndAlso result.X_mm.Length = result.Le_H.Length Then
                Dim leMh(result.Le_H.Length - 1) As Double
                For i As Integer = 0 To result.Le_H.Length - 1
                    leMh(i) = result.Le_H(i) * 1000.0
                Next
                Window.DrawNLCurve(PlotCanvas, result.X_mm, leMh, "mH", Colors.DarkGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        Friend Sub OnLiveChartRefresh(s As Object, e As EventArgs)
            Host.LiveChartRefresh.Remove(RefreshAction)
        End Sub
    End Class

    ''' <summary>
    ''' Maps chart data into a canvas with a fixed 40 px margin on every side. MaxX must differ
    ''' from MinX and MaxY must be nonzero for the mappings to give finite values.
    ''' </summary>
    Friend NotInheritable Class AxisMapper
        Public MinX As Double
        Public MaxX As Double
        Public PlotWidth As Double
        Public PlotHeight As Double
        Public MaxY As Double

        Public Sub New(other As AxisMapper)
            If other IsNot Nothing Then
                MinX = other.MinX
                MaxX = other.MaxX
                PlotWidth = other.PlotWidth
                PlotHeight = other.PlotHeight
                MaxY = other.MaxY
            End If
        End Sub

        ''' <summary>
        ''' For example, MinX -5, MaxX 5 and PlotWidth 480 put x = 0 at 40 + 0.5 × 400 = 240.
        ''' </summary>
        Friend Function MapX(x As Double) As Double
            Return 40.0 + (x - MinX) / (MaxX - MinX) * (PlotWidth - 80.0)
        End Function

        ''' <summary>
        ''' Negative values are clamped to the baseline at PlotHeight - 40. For example,
        ''' PlotHeight 300 and MaxY 5 put y = 2.5 at 300 - 40 - 0.5 × 220 = 150.
        ''' </summary>
        Friend Function MapY(y As Double) As Double
            Return PlotHeight - 40.0 - Math.Max(y, 0.0) / MaxY * (PlotHeight - 80.0)
        End Function
    End Class

#End Region

#Region "---- Cup configuration ----"

    Partial Friend NotInheritable Class CupConfigHandler
        ''' <summary>
        ''' Window whose Dispatcher queues the deferred applies and whose ApplyCupConfiguration
        ''' does the work.
        ''' </summary>
        Public Owner As MainWindow
        Public Config As DesignTabData
        ''' <summary>
        ''' Cached so that repeated selection changes reuse one delegate instead of allocating a
        ''' new one each time.
        ''' </summary>
        Public CupTypeAction As VoidAction
        Public CupSizeAction As VoidAction
        Public CupConfigCallback As VoidAction
        Public ApplyClickHandler As RoutedEventHandler
        Public ApplyAction As VoidAction
        Public SelectionChangedHandler As SelectionChangedEventHandler

        ''' <summary>
        ''' Copies only Config from the other handler; the cached actions are recreated on first
        ''' use.
        ''' </summary>
        Public Sub New(other As CupConfigHandler)
            If other IsNot Nothing Then
                Config = other.Config
            End If
        End Sub

        ''' <summary>
        ''' Defers applying the cup type instead of applying it inside the selection-changed
        ''' event.
        ''' </summary>
        Friend Sub OnCupTypeSelected(s As Object, e As SelectionChangedEventArgs)
            Dim dispatcher As Dispatcher = Owner.Dispatcher
            If CupTypeAction Is Nothing Then
                CupTypeAction = New VoidAction(AddressOf ApplyCupType)
            End If
            ' Input priority runs after pending Normal, data-binding and render work, so the
            ' selection change completes and bound values update before ApplyCupConfiguration
            ' reads Config.
            dispatcher.BeginInvoke(CupTypeAction, DispatcherPriority.Input)
        End Sub

        ''' <summary>
        ''' Runs on the dispatcher after the deferred cup-type change has been queued.
        ''' </summary>
        Friend Sub ApplyCupType()
            Owner.ApplyCupConfiguration(Config)
        End Sub

        ''' <summary>
        ''' Button clicks apply at once, since no selection is still settling.
        ''' </summary>
        Friend Sub OnApplyClicked(s As Object, e As RoutedEventArgs)
            Owner.ApplyCupConfiguration(Config)
        End Sub

        ''' <summary>
        ''' Same deferral as OnCupTypeSelected, with its own cached delegate for size changes.
        ''' </summary>
        Friend Sub OnCupSizeSelected(s As Object, e As SelectionChangedEventArgs)
            Dim dispatcher As Dispatcher = Owner.Dispatcher
            If CupSizeAction Is Nothing Then
                CupSizeAction = New VoidAction(AddressOf ApplyCupSize)
            End If
            dispatcher.BeginInvoke(CupSizeAction, DispatcherPriority.Input)
        End Sub

        Friend Sub ApplyCupSize()
            Owner.ApplyCupConfiguration(Config)
        End Sub

        ''' <summary>
        ''' Layout clicks apply at once, like OnApplyClicked.
        ''' </summary>
        Friend Sub OnLayoutClick(s As Object, e As RoutedEventArgs)
            Owner.ApplyCupConfiguration(Config)
        End Sub
    End Class

#End Region

End Class
