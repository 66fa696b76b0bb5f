Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits UserControl


    ''' <summary>
    ''' Builds a printable 1060 × 800 sheet and opens it in a new modeless window. The sheet has an
    ''' outer frame inset by ML, a dark title bar, and a 2 × 4 title-block grid whose rows grow to
    ''' fit wrapped values. Below these sit an empty clipped diagram canvas and a caption.
    ''' asAssembly selects the titles, the configuration text, the caption and the print file stem.
    ''' </summary>
    Private Sub ShowDrawingWindow(ByVal asAssembly As Boolean)
        Dim cv As New Canvas With {.Background = Brushes.White,
                               .Width = 1060, .Height = 800,
                               .ClipToBounds = True}
        Dim bg = New SolidColorBrush(Color.FromRgb(16, 20, 26))
        Dim lineCol = New SolidColorBrush(Color.FromRgb(112, 120, 132))
        Dim frameCol = New SolidColorBrush(Color.FromRgb(48, 52, 60))
        ' Draws a rectangle, not a line; fill and stroke are each optional, and the thickness is
        ' only applied when a stroke is given, because both statements after Then belong to the
        ' single-line If.
        Dim mkLine As Action(Of Double, Double, Double, Double, Brush, Brush, Double) =
        Sub(x, y, w, h, fill, stroke, thick)
            Dim r = New Rectangle With {.Width = w, .Height = h}
            If fill IsNot Nothing Then r.Fill = fill
            If stroke IsNot Nothing Then r.Stroke = stroke : r.StrokeThickness = thick
            Canvas.SetLeft(r, x) : Canvas.SetTop(r, y) : cv.Children.Add(r)
        End Sub
        ' Width maxW is only set when wrap is True, so callers that don't wrap pass 0 and the
        ' block sizes to its text.
        Dim mkTxt As Func(Of String, Double, Double, Double, Boolean, Brush, Boolean, Double, TextBlock) =
        Function(t, x, y, sz, bold, col, wrap, maxW)
            Dim tb = New TextBlock With {.Text = t, .FontSize = sz, .Foreground = col,
                    .FontWeight = If(bold, FontWeights.Bold, FontWeights.Normal)}
            If wrap Then tb.TextWrapping = TextWrapping.Wrap : tb.Width = maxW
            Canvas.SetLeft(tb, x) : Canvas.SetTop(tb, y) : cv.Children.Add(tb) : Return tb
        End Function
        Dim ML As Double = 28
        ' With ML = 28 the frame is 1004 wide and 744 tall, leaving a 28-unit margin on every
        ' side.
        mkLine(ML, ML, 1060 - 2 * ML, 800 - 2 * ML, Nothing, frameCol, 1.4)
        Dim ty = ML + 8
        ' Title bar sits 8 inside the frame: 988 wide and 30 tall, starting at y = 36.
        mkLine(ML + 8, ty, 1060 - 2 * ML - 16, 30, bg, frameCol, 1)
        Dim ttl = If(Not asAssembly, "SURROUND DRAWING", "CONE ASSEMBLY DRAWING")
        mkTxt(ttl, ML + 8, ty + 5, 15, True, Brushes.White, False, 1060 - 2 * ML - 16)
        mkTxt("⊙", ML + 16, ty + 4, 16, True, Brushes.White, False, 0)
        mkTxt("FenneLio", ML + 34, ty + 6, 13, True, Brushes.White, False, 0)
        mkTxt("Speaker Designer", 1060 - ML - 118, ty + 9, 9, False, New SolidColorBrush(Color.FromRgb(184, 192, 204)), False, 0)
        ' The grid starts directly under the 30-unit title bar, at y = 66.
        Dim gridY = ty + 30
        ' Five x positions bound four columns: 36, 223, 410, 784, 1024, giving widths 187, 187,
        ' 374 and 240.
        Dim gX = {ML + 8, ML + 195, ML + 382, ML + 756, 1060 - ML - 8}
        ' The part number is the loaded file's name without its extension, or "New Design" until a
        ' file has been loaded.
        Dim partNo = If(Not String.IsNullOrEmpty(_currentFile), System.IO.Path.GetFileNameWithoutExtension(_currentFile), "New Design")
        ' Null-conditional access yields Nothing when the combo is missing or has no selection,
        ' and If turns that into "-" before trimming; the material fields below follow the same
        ' rule.
        Dim edgeV = If(TryCast(cbEdgeType?.SelectedItem, ComboBoxItem)?.Content?.ToString(), "-").Trim()
        Dim cfg As String
        If Not asAssembly Then
            Dim mat = If(TryCast(cbMaterial?.SelectedItem, ComboBoxItem)?.Content?.ToString(), "-").Trim()
            cfg = $"{edgeV}, {mat}"
        Else
            Dim cmat = If(TryCast(cbConeMaterial?.SelectedItem, ComboBoxItem)?.Content?.ToString(), "-").Trim()
            cfg = $"{edgeV} + cone ({cmat})"
        End If
        Dim custV = "-" : Dim projV = "-" : Dim contactV = "-"
        ' Labels and values share (row, column) indexing so each label lands in the same cell as
        ' its value.
        Dim gridL = New String(1, 3) {{"Customer", "Project", "Part Number", "Date"},
                                        {"Contact", "Configuration", "Drawn By", "Rev"}}
        Dim gridV = New String(1, 3) {}
        ' The date is taken from the clock when the sheet is built and written as yyyy-MM-dd.
        gridV(0, 0) = custV : gridV(0, 1) = projV : gridV(0, 2) = partNo : gridV(0, 3) = Date.Now.ToString("yyyy-MM-dd")
        gridV(1, 0) = contactV : gridV(1, 1) = cfg : gridV(1, 2) = "FenneLio" : gridV(1, 3) = "A"
        Dim tbH = New TextBlock With {.Text = "Wg", .FontSize = 10.5, .FontWeight = FontWeights.Bold}
        tbH.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim maxTextH As Double = tbH.DesiredSize.Height * 2 + 0.5
        Dim mkTextFit As Func(Of String, Double, TextBlock) =
        Function(t, maxW)
            Dim tb = New TextBlock With {.Text = t, .FontSize = 10.5, .FontWeight = FontWeights.Bold, .TextWrapping = TextWrapping.Wrap, .Width = maxW}
            tb.Measure(New Size(maxW, Double.PositiveInfinity))
            Return tb
        End Function
        ' First pass: rowH starts at 29 and grows to 12 (label strip) + measured value height + 5
        ' (padding) for the tallest cell. For example, a value that wraps to a height of 28 gives
        ' 12 + 28 + 5 = 45, and both rows use 45.
        Dim rowH = 29.0
        For r = 0 To 1
            For c = 0 To 3
                Dim cw = gX(c + 1) - gX(c) - 10
                Dim tb = mkTextFit(gridV(r, c), cw)
                tb.Measure(New Size(cw, Double.PositiveInfinity))
                rowH = Math.Max(rowH, 12 + tb.DesiredSize.Height + 5)
            Next
        Next
        ' Second pass draws every cell with the shared rowH so rows and columns line up, even
        ' where a value needed less room.
        For r = 0 To 1
            Dim yy = gridY + r * rowH
            For c = 0 To 3
                Dim cw = gX(c + 1) - gX(c) - 10
                mkLine(gX(c), yy, gX(c + 1) - gX(c), rowH, Nothing, frameCol, 0.9)
                mkTxt(gridL(r, c), gX(c) + 5, yy + 2, 8, False, lineCol, False, 0)
                Dim val = mkTextFit(gridV(r, c), cw)
                ' The value goes 12 below the cell top, under the 8-point label drawn at yy + 2.
                Canvas.SetLeft(val, gX(c) + 5) : Canvas.SetTop(val, yy + 12)
                cv.Children.Add(val)
            Next
        Next
        ' With rowH = 29: afterY = 66 + 58 + 14 = 138. The diagram is 800 − 138 − 28 − 56 = 578
        ' tall, ending at 716 and leaving room for the caption at 800 − 28 − 40 = 732.
        Dim afterY = gridY + 2 * rowH + 14
        ' The clipboard, print and PDF handlers receive this canvas rather than the whole sheet
        ' cv.
        Dim diagram = New Canvas With {.Background = Brushes.White,
                         .Width = 1060 - 2 * ML - 24, .Height = 800 - afterY - ML - 56,
                         .ClipToBounds = True}
        Canvas.SetLeft(diagram, ML + 12) : Canvas.SetTop(diagram, afterY)
        cv.Children.Add(diagram)
        ' The section is drawn into the diagram once it has its laid-out size.
        AddHandler diagram.Loaded, Sub() If asAssembly Then DrawAssembly(diagram, 0, False) Else DrawEdge(diagram, 0, True)
        Dim secLbl As String
        If Not asAssembly Then
            secLbl = "RADIAL SECTION — neutral geometry, dimensions in mm"
        Else
            secLbl = "RADIAL HALF SECTION — rest position, true material thickness"
        End If
        mkTxt(secLbl, ML + 12, 800 - ML - 40, 10, False, lineCol, True, 1060 - 2 * ML - 24)
        Dim btnPdf = BlueButton("Export PDF")
        Dim btnPrint = BlueButton("Print")
        Dim btnClip = BlueButton("Copy to Clipboard")
        Dim btnBar = New StackPanel With {.Orientation = Orientation.Horizontal,
                               .Background = New SolidColorBrush(Color.FromRgb(242, 244, 247))}
        btnBar.Children.Add(btnPdf) : btnBar.Children.Add(btnPrint) : btnBar.Children.Add(btnClip)
        ' The sheet keeps its fixed 1060 × 800 size; the scroll viewer lets it be panned inside a
        ' window that is too small to show it all.
        Dim scrollV = New ScrollViewer With {
                    .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                    .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                    .Background = New SolidColorBrush(Color.FromRgb(85, 89, 96)),
                    .Content = cv, .Padding = New Thickness(10)}
        Dim dockPnl = New DockPanel()
        ' The bar is docked to the top and added first, so the scroll viewer, as the last child,
        ' fills the remaining space.
        DockPanel.SetDock(btnBar, Dock.Top)
        dockPnl.Children.Add(btnBar) : dockPnl.Children.Add(scrollV)
        Dim wnd = New Window With {
                .Title = If(Not asAssembly, $"Surround Drawing — {partNo}", $"Cone Assembly Drawing — {partNo}"),
                .Width = 1150, .Height = 900, .Content = dockPnl}
        ' When the drawing window finishes loading, any open force or stiffness chart windows are
        ' redrawn.
        AddHandler wnd.Loaded, AddressOf RefreshEdgePopups
        Dim captureBitmap As Action = Sub() CaptureForClipboard(diagram)
        AddHandler btnClip.Click, Sub(s2, e2) CopyVisualToClipboard(diagram, btnBar)
        Dim saveImage As Action(Of String) = Sub(path) SaveEdgeElementImage(path)
        ' The print file stem depends on asAssembly, and _currentFile is passed alongside it.
        AddHandler btnPrint.Click, Sub(s2, e2) PrintVisual(diagram, btnBar, wnd, _currentFile, If(asAssembly, "Cone_Assembly_Drawing", "Surround_Drawing"))
        AddHandler btnPdf.Click, Sub(s2, e2) ExportPdf.Show_PDF_Menu(diagram, btnBar, wnd, ExportPdf.Currentdwg, If(asAssembly, "Cone_Assembly_Drawing", "Surround_Drawing"))
        ' The window is shown modeless, and the field is overwritten by each new drawing window.
        _drawWindow = wnd : wnd.Show()
    End Sub
    Private Sub Help_Click(s As Object, e As RoutedEventArgs)
        MessageBox.Show("Surround Designer — surround compliance analysis." & vbCrLf &
                        "6 surround types (Half Roll / Inverted / Flat / Tri-Radius / N-Roll)." & vbCrLf &
                        "Spider-aligned input conventions.", "Help")
    End Sub
    Private Sub About_Click(s As Object, e As RoutedEventArgs)
        MessageBox.Show("Surround Designer v1.0 — April 2026", "About")
    End Sub
    ''' <summary>
    ''' Writes the current parameters as an .edg file (EdgeFile). If BuildParams returns Nothing,
    ''' nothing is written and no status is raised.
    ''' </summary>
    Private Sub SaveToFile(path As String)
        Dim ep = BuildParams() : If ep Is Nothing Then Return
        IO.File.WriteAllLines(path, EdgeFile.ToLines(ep))
        RaiseEvent StatusChanged($"Saved: {path}")
    End Sub
    ''' <summary>
    ''' Reads an .edg file (EdgeFile) and applies it through LoadEdgeExample.
    ''' </summary>
    Private Sub LoadFromFile(path As String)
        _asmDirty = False
        Dim ep As EdgeParams = EdgeFile.Parse(IO.File.ReadAllLines(path))
        ' _currentFile is set before the parameters are applied, and the status is raised only
        ' after LoadEdgeExample returns.
        _currentFile = path : LoadEdgeExample(ep) : RaiseEvent StatusChanged($"Loaded: {path}")
    End Sub
    ''' <summary>
    ''' Does nothing until a result exists. Two comment lines carry the summary values, then one row
    ''' per Kms_curve point, using that point's x. Force and eta are taken from the same index and
    ''' written as 0 where those curves are shorter. The Using block closes the file before the
    ''' status event is raised.
    ''' </summary>
    Private Sub ExportCSV(path As String)
        If _edgeResult Is Nothing Then Return
        Using sw As New StreamWriter(path)

            sw.WriteLine("# EdgeDesigner CSV export")
            sw.WriteLine($"# Kms={_edgeResult.Kms:F6} N/mm   Xmax={_edgeResult.Xmax:F3} mm   X_brk+={_edgeResult.X_break_pos:F3}   X_brk-={_edgeResult.X_break_neg:F3}")
            sw.WriteLine("x_mm,Kms_Nmm,F_N,eta")
            For i = 0 To _edgeResult.Kms_curve.Count - 1
                Dim x = _edgeResult.Kms_curve(i).X
                Dim k = _edgeResult.Kms_curve(i).Y
                Dim f = If(i < _edgeResult.Fx_curve.Count, _edgeResult.Fx_curve(i).Y, 0)
                Dim e = If(i < _edgeResult.Eta_curve.Count, _edgeResult.Eta_curve(i).Y, 0)
                sw.WriteLine($"{x:F3},{k:F6},{f:F4},{e:F4}")
            Next
        End Using
        RaiseEvent StatusChanged($"Exported: {path}")
    End Sub
    Private Sub btnShowFx_Click(s As Object, e As RoutedEventArgs)
        If _fxWindow IsNot Nothing AndAlso _fxWindow.IsLoaded Then
            _fxWindow.Activate() : Return
        End If
        Dim w = New Window With {.Title = "Edge — Force vs Deflection",
                                  .Width = 620, .Height = 440,
                                  .Background = New SolidColorBrush(Colors.White)}
        Dim cv = New Canvas With {.Background = New SolidColorBrush(Colors.White),
            .ClipToBounds = True}
        w.Content = cv
        ' The chart is redrawn on load and on every resize, so it always fits the canvas's current
        ' size.
        AddHandler w.SizeChanged, Sub() DrawFxPopup(cv)
        AddHandler w.Loaded, Sub() DrawFxPopup(cv)
        _fxWindow = w : w.Show()
    End Sub

    Private Sub btnShowKms_Click(s As Object, e As RoutedEventArgs)
        If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then
            _kmsWindow.Activate() : Return
        End If
        Dim w = New Window With {.Title = "Edge — Kms(x) Stiffness vs Displacement",
                                  .Width = 620, .Height = 440,
                                  .Background = New SolidColorBrush(Colors.White)}
        Dim cv = New Canvas With {.Background = New SolidColorBrush(Colors.White),
            .ClipToBounds = True}
        w.Content = cv
        ' As with the force chart, a redraw runs on load and on each resize.
        AddHandler w.SizeChanged, Sub() DrawKmsPopup(cv)
        AddHandler w.Loaded, Sub() DrawKmsPopup(cv)
        _kmsWindow = w : w.Show()
    End Sub

    ''' <summary>
    ''' Redraws only the chart windows that are still loaded, taking each canvas back from the
    ''' window's Content.
    ''' </summary>
    Private Sub RefreshEdgePopups()
        If _fxWindow IsNot Nothing AndAlso _fxWindow.IsLoaded Then
            DrawFxPopup(TryCast(_fxWindow.Content, Canvas))
        End If
        If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then
            DrawKmsPopup(TryCast(_kmsWindow.Content, Canvas))
        End If
    End Sub
    ''' <summary>
    ''' Uses the caller's point collection as given. Without a dash array the line is solid.
    ''' </summary>
    Private Shared Function MkPoly(pts As PointCollection, c As Color, thick As Double,
                               Optional dash As DoubleCollection = Nothing) As Polyline
        Dim pl = New Polyline With {.Points = pts}
        pl.Stroke = New SolidColorBrush(c) : pl.StrokeThickness = thick
        If dash IsNot Nothing Then pl.StrokeDashArray = dash
        Return pl
    End Function
    ''' <summary>
    ''' Bands with zero or negative width or height are skipped, so callers can pass computed spans
    ''' that collapse without adding empty rectangles.
    ''' </summary>
    Private Shared Sub ZoneBand(cv As Canvas, x As Double, y As Double,
                            w As Double, h As Double, c As Color)
        If w <= 0 OrElse h <= 0 Then Return
        Dim r = New Rectangle With {.Width = w, .Height = h}
        r.Fill = New SolidColorBrush(c)
        Canvas.SetLeft(r, x) : Canvas.SetTop(r, y) : cv.Children.Add(r)
    End Sub

End Class
