Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Printing
Imports System.IO
Imports ZenbeDor.Physics

''' <summary>
''' Window that builds a fixed-layout drawing page in code from the result, parameters and document
''' info passed in at construction. The page holds a title block, a canvas with the half-section and
''' two detail views, and a specification table. Toolbar buttons render that page to an image file,
''' a printer or the clipboard.
''' </summary>
Public Class SpiderDrawingWindow
    Inherits Window

    ''' <summary>
    ''' Computed spider geometry. Every drawn coordinate and most table values come from it. It is
    ''' set once in the constructor and only read afterwards.
    ''' </summary>
    Private ReadOnly _res As SpiderResult
    ''' <summary>
    ''' Entered parameters. The drawing uses them where it needs input values rather than computed
    ''' ones: ID, OD, profile and neck type, connector angle, straight length, taper and lead data.
    ''' </summary>
    Private ReadOnly _p As SpiderParams
    ''' <summary>
    ''' Document metadata for the title block and window title, also used for the default export
    ''' file name.
    ''' </summary>
    Private ReadOnly _doc As FenneLioDocumentInfo
    ''' <summary>
    ''' Target of every Dw*, AddHDim, AddVDim and AddArrow helper. It is created in
    ''' InitializeWindow, so CreateDrawing can only run after that.
    ''' </summary>
    Private _drawingCanvas As Canvas
    ''' <summary>
    ''' Root content of the window, holding the toolbar and the scrolled page. CreatePrintVisual
    ''' paints only the page held by its scroll viewer into the exported page.
    ''' </summary>
    Private _mainContainer As Grid

    ''' <summary>
    ''' Shared brush used directly as the table-title background. SectBrush is only read for its
    ''' color, and each section header gets its own new brush.
    ''' </summary>
    Private Shared ReadOnly HeadBrush As New SolidColorBrush(Color.FromRgb(40, 40, 40))
    Private Shared ReadOnly SectBrush As New SolidColorBrush(Color.FromRgb(70, 90, 120))

    ''' <summary>
    ''' Display names indexed by LeadWireIndex in CreateSpecTable. Indexes at or past the end of the
    ''' array show "Custom" instead.
    ''' </summary>
    Private Shared ReadOnly LeadWireNames As String() = {
        "0.8mm Copper bare", "1.0mm Copper bare", "1.2mm Copper bare", "1.5mm Copper bare",
        "0.8mm Tinsel", "1.0mm Tinsel", "1.5mm Tinsel", "2.0mm Jacketed Cu", "Custom"}

    ''' <summary>
    ''' The fields are assigned before either call because InitializeWindow already reads them to
    ''' build the title block and spec table. InitializeWindow must precede CreateDrawing, which
    ''' draws into the canvas that InitializeWindow creates.
    ''' </summary>
    Public Sub New(res As SpiderResult, p As SpiderParams, doc As FenneLioDocumentInfo)
        _res = res : _p = p : _doc = doc
        InitializeWindow()
        CreateDrawing()
    End Sub

    Private Sub InitializeWindow()
        ' A missing part number falls back to "New Design" in the window title only; the title
        ' block shows "-" instead.
        Dim dwgTitle = If(String.IsNullOrEmpty(_doc.PartNumber), "New Design", _doc.PartNumber)
        Title = "Spider Suspension Drawing - " & dwgTitle
        Width = 900 : Height = 800
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = Brushes.White

        ' Row 0 sizes to the toolbar, and row 1 takes all remaining height for the scrolling page.
        _mainContainer = New Grid()
        _mainContainer.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        _mainContainer.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim toolbar As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Background = New SolidColorBrush(Color.FromRgb(240, 240, 240)),
            .Margin = New Thickness(0, 0, 0, 5)}
        ' Local factory that gives all three toolbar buttons the same padding, margin and font
        ' size.
        Dim btnStyle = Function(lbl As String) As Button
                           Dim b As New Button() With {.Content = lbl, .Padding = New Thickness(15, 8, 15, 8), .Margin = New Thickness(10, 5, 5, 5), .FontSize = 12}
                           Return b
                       End Function
        ' This button's handler saves a PNG image chosen through a save dialog.
        Dim btnExport = btnStyle("Export PDF") : btnExport.FontWeight = FontWeights.Bold
        Dim btnPrint = btnStyle("Print")
        Dim btnCopy = btnStyle("Copy to Clipboard")
        AddHandler btnExport.Click, AddressOf ExportPDF_Click
        AddHandler btnPrint.Click, AddressOf Print_Click
        AddHandler btnCopy.Click, AddressOf CopyToClipboard_Click
        toolbar.Children.Add(btnExport) : toolbar.Children.Add(btnPrint) : toolbar.Children.Add(btnCopy)
        Grid.SetRow(toolbar, 0) : _mainContainer.Children.Add(toolbar)

        ' Scrollbars appear only when the page exceeds the viewport. At the default 900 by 800
        ' size the vertical one always shows, because the page alone is at least 1056 tall.
        Dim scrollViewer As New ScrollViewer() With {.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                                                     .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Grid.SetRow(scrollViewer, 1) : _mainContainer.Children.Add(scrollViewer)

        ' Fixed page width of 816 and minimum height of 1056. These match the size that
        ' CreatePrintVisual and the image exports render to, and the border grows taller only if
        ' its content does.
        Dim pageBorder As New Border() With {.Width = 816, .MinHeight = 1056, .Background = Brushes.White,
                                              .BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(1),
                                              .Margin = New Thickness(20), .HorizontalAlignment = HorizontalAlignment.Center}
        scrollViewer.Content = pageBorder

        ' Auto, star and auto rows stack the title block, drawing canvas and spec table, inset 40
        ' at the sides and 30 at top and bottom.
        Dim pageGrid As New Grid() With {.Margin = New Thickness(40, 30, 40, 30)}
        pageGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        pageGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        pageGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        pageBorder.Child = pageGrid

        Dim titleBlock = CreateTitleBlock()
        Grid.SetRow(titleBlock, 0) : pageGrid.Children.Add(titleBlock)

        ' Height 700 is only a starting value. CreateDrawing replaces it with totalH (never under
        ' 560), or leaves it unchanged when the result is invalid.
        _drawingCanvas = New Canvas() With {.Height = 700, .Background = Brushes.White}
        Grid.SetRow(_drawingCanvas, 1) : pageGrid.Children.Add(_drawingCanvas)

        ' The table is built here from _res and _p directly, so it is filled even when the drawing
        ' shows only the invalid-result message.
        Dim specTable = CreateSpecTable()
        Grid.SetRow(specTable, 2) : pageGrid.Children.Add(specTable)

        Content = _mainContainer
    End Sub

#Region "Title block"
    ''' <summary>
    ''' Builds a black title band over two rows of four document fields. Empty customer, project,
    ''' part number and contact show "-", while date, drawn-by and revision are shown exactly as
    ''' given.
    ''' </summary>
    Private Function CreateTitleBlock() As Border
        Dim border As New Border() With {.BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1.5),
                                          .Margin = New Thickness(0, 0, 0, 8)}
        Dim grid As New Grid()
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim titleBand As New Border() With {.Background = Brushes.Black, .Padding = New Thickness(0, 6, 0, 6)}
        Dim lblDwg As New TextBlock() With {.Text = "SPIDER SUSPENSION DRAWING", .FontSize = 16, .FontWeight = FontWeights.Bold,
                                            .FontFamily = New FontFamily("Arial"), .Foreground = Brushes.White,
                                            .HorizontalAlignment = HorizontalAlignment.Center}
        titleBand.Child = lblDwg : Grid.SetRow(titleBand, 0) : grid.Children.Add(titleBand)

        AddDocInfoRow(grid, 1,
            "Customer", If(String.IsNullOrEmpty(_doc.Customer), "-", _doc.Customer),
            "Project", If(String.IsNullOrEmpty(_doc.Project), "-", _doc.Project),
            "Part Number", If(String.IsNullOrEmpty(_doc.PartNumber), "-", _doc.PartNumber),
            "Date", _doc.DrawingDate)

        ' Combines the computed roll count with the profile name; for example, N_total 5 and
        ' ProfileType 1 give "5 roll, Circular Arc".
        Dim cfgStr = $"{_res.N_total} roll, {ProfileName(_p.ProfileType)}"
        AddDocInfoRow(grid, 2,
            "Contact", If(String.IsNullOrEmpty(_doc.CustomerContact), "-", _doc.CustomerContact),
            "Configuration", cfgStr,
            "Drawn By", _doc.DrawnBy,
            "Rev", _doc.Revision)

        border.Child = grid : Return border
    End Function

    ''' <summary>
    ''' Lays out four label/value pairs in one title-block row. The first three columns share the
    ''' width equally, and the fourth is a fixed 90 wide for the short Date or Rev field. A top
    ''' border separates the row from the one above.
    ''' </summary>
    Private Sub AddDocInfoRow(g As Grid, row As Integer,
                               l1 As String, v1 As String, l2 As String, v2 As String,
                               l3 As String, v3 As String, l4 As String, v4 As String)
        Dim innerGrid As New Grid()
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition())
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition())
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition())
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(90)})

        AddDocInfoCell(innerGrid, 0, l1, v1)
        AddDocInfoCell(innerGrid, 1, l2, v2)
        AddDocInfoCell(innerGrid, 2, l3, v3)
        AddDocInfoCell(innerGrid, 3, l4, v4)

        Dim cell As New Border() With {.BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
                                       .BorderThickness = New Thickness(0, 1, 0, 0)}
        cell.Child = innerGrid : Grid.SetRow(cell, row) : g.Children.Add(cell)
    End Sub

    ''' <summary>
    ''' Stacks a small grey label over a larger semibold value. Only columns 0 to 2 get a right
    ''' divider, so the last cell meets the outer frame without a double line.
    ''' </summary>
    Private Sub AddDocInfoCell(g As Grid, col As Integer, label As String, value As String)
        Dim sp As New StackPanel() With {.Margin = New Thickness(6, 3, 6, 3)}
        sp.Children.Add(New TextBlock() With {.Text = label, .FontSize = 8,
                                              .Foreground = New SolidColorBrush(Color.FromRgb(120, 120, 120))})
        sp.Children.Add(New TextBlock() With {.Text = value, .FontSize = 11, .FontWeight = FontWeights.SemiBold})
        Dim cell As New Border() With {.BorderBrush = New SolidColorBrush(Color.FromRgb(200, 200, 200)),
                                       .BorderThickness = New Thickness(0, 0, If(col < 3, 1, 0), 0)}
        cell.Child = sp : Grid.SetColumn(cell, col) : g.Children.Add(cell)
    End Sub
#End Region

#Region "Drawing - Dual Detail"
    ''' <summary>
    ''' Clears the canvas, draws both detail views at the top, then sizes the canvas and scales and
    ''' draws the half-section beneath. Radius maps to x from the axis at x = 12. Height maps to y
    ''' about the centerline H, with positive z drawn upward, so every z is subtracted from H.
    ''' </summary>
    Private Sub CreateDrawing()
        _drawingCanvas.Children.Clear()

        ' An invalid result gets only a red message. The canvas keeps its previous height, and
        ' neither detail view nor the spec graphics on the canvas are drawn.
        If Not _res.Valid Then
            Dim tb As New TextBlock() With {.Text = "No valid result -- check inputs.", .FontSize = 14, .Foreground = Brushes.Red}
            Canvas.SetLeft(tb, 60) : Canvas.SetTop(tb, 200)
            _drawingCanvas.Children.Add(tb) : Return
        End If

        Dim r = _res
        ' The last roll sizes the detail box because DrawRollDetail draws that same roll.
        Dim lastIdx = r.N_total - 1
        Dim pitch As Double = r.RollPitches(lastIdx)
        Dim hEff_lr As Double = r.RollHeff(lastIdx)

        ' 171 equals iW/2 - 40 for the 422-wide roll detail, so detSc matches cScale in
        ' DrawRollDetail and detH fits that view. Example: pitch 10 gives 171/10.5 = 16.29 px per
        ' mm. With hEff 2 this gives 2*2*16.29 + 60 = 125.1, which is clamped up to 130.
        Dim detSc As Double = 171.0 / (pitch * 1.05)
        Dim detH As Double = Math.Max(130, Math.Min(200, hEff_lr * detSc * 2 + 20 + 30 + 10))
        ' NECK_H is the y just below the detail boxes (top 28, height detH, then a 12 gap). With
        ' detH 130 it is 170, and the per-roll labels are later kept below it.
        Dim NECK_H As Double = 28 + detH + 12
        ' Canvas height grows with H_eff but never drops below 560. Example: NECK_H 170 and H_eff
        ' 2 give 170 + 12 + 136 = 318, so 560 is used.
        Dim totalH As Double = Math.Max(560, NECK_H + r.H_eff * 6 + 56 + 80)

        _drawingCanvas.Height = totalH

        ' Detail positions are fixed: the neck box spans x 12 to 294 and the roll box 302 to 724.
        ' The section arrows drawn later aim at their horizontal centers, 153 and 513.
        DrawNeckDetail(12, 28, 282, detH)
        DrawRollDetail(302, 28, 422, detH)

        Dim MAIN_W As Double = 642
        ' The radial scale fits R_outer into the 642-wide main area, so x runs from 12 at the axis
        ' to 654 at the OD.
        Dim SCALE_R As Double = MAIN_W / r.R_outer
        Dim mainAvW As Double = totalH - NECK_H - 56
        ' The vertical scale is the smaller of the radial scale and one letting H_eff fill 42% of
        ' the space below the details. The 0.01 floor keeps the division finite when H_eff is 0.
        ' Example: totalH 560 and NECK_H 170 give mainAvW 334. With R_outer 80 and H_eff 2,
        ' SCALE_R 8.03 wins over 70.1.
        Dim SCALE_H As Double = Math.Min(SCALE_R, mainAvW * 0.42 / Math.Max(0.01, r.H_eff))
        ' The centerline sits 48% of the way down the section space; for example, 170 + 334*0.48 =
        ' 330.3.
        Dim H As Double = NECK_H + mainAvW * 0.48

        ' Three translucent bands share a height of plus or minus 85% of the scaled H_pp_max. They
        ' are the ID zone from the axis, the roll band starting at R_inner for W_rolls, and the
        ' lip band from R_rolls_outer. DwZone skips any band of zero width.
        Dim hPP_max As Double = r.H_pp_max * SCALE_H * 0.85
        DwZone(12, H - hPP_max, r.R_inner * SCALE_R, hPP_max * 2, Color.FromArgb(10, 80, 120, 220))
        DwZone(12 + r.R_inner * SCALE_R, H - hPP_max, r.W_rolls * SCALE_R, hPP_max * 2, Color.FromArgb(8, 0, 160, 0))
        DwZone(12 + r.R_rolls_outer * SCALE_R, H - hPP_max, r.LipWidth * SCALE_R, hPP_max * 2, Color.FromArgb(14, 120, 90, 0))

        ' Faint dashed guides at +H_eff and -H_eff across the roll span.
        For Each hy As Double In {r.H_eff, -r.H_eff}
            DwLine(12 + r.R_inner * SCALE_R, H - hy * SCALE_H,
                   12 + r.R_rolls_outer * SCALE_R, H - hy * SCALE_H,
                   Color.FromArgb(25, 80, 80, 80), 1.0, New DoubleCollection({6, 4}))
        Next

        ' Draws the centerline as an 18-long dash, 4 gap, 5-long dot, 4 gap, clipped at x 654.
        ' Starting from 12 this gives 12–30, then 34–39, then the next dash from 43. The exit in
        ' mid-loop stops a dot from starting past the end.
        Dim mx = 12.0
        While mx < 654
            Dim e = Math.Min(mx + 18, 654.0)
            DwLine(mx, H, e, H, Color.FromArgb(150, 60, 60, 60), 1.0)
            mx = e + 4 : If mx >= 654 Then Exit While
            e = Math.Min(mx + 5, 654.0)
            DwLine(mx, H, e, H, Color.FromArgb(150, 60, 60, 60), 1.0)
            mx = e + 4
        End While
        DwLabel("CL", 2, H - 9, 11, Color.FromArgb(200, 128, 128, 128))

        ' These neck formulas are repeated in DrawNeckDetail and must stay identical so the zoomed
        ' view matches. The 0.01 slope floor keeps neckLen/mSlope finite at 0 degrees. NeckType 2
        ' uses a longer neck and moves its base in by TroughWidth, never below the axis. Example:
        ' H_eff 2, type 0, 45 degrees and R_inner 20 give neckLen 1 and neckStart 19.
        Dim neckAngRad As Double = r.NeckAngle * Math.PI / 180
        Dim mSlope As Double = Math.Max(0.01, Math.Tan(neckAngRad))
        Dim neckLen As Double = If(r.NeckType = 2, r.H_eff * 1.2, r.H_eff * 0.5)
        Dim br As Double = If(r.NeckType = 2, Math.Max(0, r.R_inner - r.TroughWidth), r.R_inner)
        Dim neckStart As Double = Math.Max(0, br - neckLen / mSlope)

        ' When the neck starts away from the axis, the stretch from the axis to neckStart is drawn
        ' dashed in 30 steps. The neck itself is then drawn solid from neckStart to R_inner in 20
        ' steps.
        If neckStart > 0 Then
            Dim nPts As New PointCollection
            For ni = 0 To 30 : Dim nr = neckStart * ni / 30
                nPts.Add(New Point(12 + nr * SCALE_R, H - SpiderGeometry.NeckZ_neutral(nr, r) * SCALE_H)) : Next
            DwPolyline(nPts, Color.FromRgb(25, 80, 195), 1.5, New DoubleCollection({8, 4}))
        End If

        Dim sPts As New PointCollection
        For si = 0 To 20 : Dim rs2 = neckStart + (r.R_inner - neckStart) * si / 20
            sPts.Add(New Point(12 + rs2 * SCALE_R, H - SpiderGeometry.NeckZ_neutral(rs2, r) * SCALE_H)) : Next
        DwPolyline(sPts, Color.FromRgb(25, 80, 195), 2.0)

        ' Profile polyline built in increasing radius: the optional fillet, then the roll span,
        ' then the lip point and the outer edge.
        Dim spPts As New PointCollection
        ' The fillet is a quadratic Bezier from the profile at R_inner to the profile at
        ' R_roll_start. Its control point sits at the mid radius, 0.65*FilletR below the inner
        ' end. At t = 0.5 it passes the mid radius at z = 0.25*fi_z + 0.5*fm_z + 0.25*fo_z.
        If r.FilletR > 0 Then
            Dim fi_r = r.R_inner, fi_z = SpiderGeometry.Z_full(r.R_inner, 0, r)
            Dim fo_r = r.R_roll_start, fo_z = SpiderGeometry.Z_full(r.R_roll_start, 0, r)
            Dim fm_r = (fi_r + fo_r) / 2, fm_z = fi_z - r.FilletR * 0.65
            For bi = 0 To 10 : Dim t = bi / 10
                spPts.Add(New Point(12 + ((1 - t) * (1 - t) * fi_r + 2 * (1 - t) * t * fm_r + t * t * fo_r) * SCALE_R,
                                    H - ((1 - t) * (1 - t) * fi_z + 2 * (1 - t) * t * fm_z + t * t * fo_z) * SCALE_H)) : Next
        End If
        ' The samples run si = 0 to 239 of 240, stopping one step short of R_rolls_outer. The next
        ' point jumps to LipZ at R_rolls_outer, and the last one slopes to LipZ - CupHeight at
        ' R_outer.
        For si = 0 To 239 : Dim rr = r.R_roll_start + (r.R_rolls_outer - r.R_roll_start) * si / 240
            spPts.Add(New Point(12 + rr * SCALE_R, H - SpiderGeometry.Z_full(rr, 0, r) * SCALE_H)) : Next
        spPts.Add(New Point(12 + r.R_rolls_outer * SCALE_R, H - r.LipZ * SCALE_H))
        spPts.Add(New Point(12 + r.R_outer * SCALE_R, H - (r.LipZ - r.CupHeight) * SCALE_H))
        DwPolyline(spPts, Color.FromRgb(25, 80, 195), 2.0)

        ' Dot marking the ID edge on the neutral neck curve.
        Dim zNI As Double = SpiderGeometry.NeckZ_neutral(r.R_inner, r)
        Dim ptIDm = New Ellipse() With {.Width = 7, .Height = 7, .Fill = New SolidColorBrush(Color.FromRgb(25, 80, 195)),
                                        .Stroke = Brushes.White, .StrokeThickness = 1.5}
        Canvas.SetLeft(ptIDm, 12 + r.R_inner * SCALE_R - 3.5) : Canvas.SetTop(ptIDm, H - zNI * SCALE_H - 3.5)
        _drawingCanvas.Children.Add(ptIDm)

        ' Header line giving roll count, first and last roll direction, profile, neck type and
        ' aspect ratio.
        DwLabel($"N={r.N_total}  {If(r.FirstRollUp, "FirstUp", "FirstDn")}  {If(r.LastRollUp, "LastUp", "LastDn")}  " &
                $"{ProfileName(_p.ProfileType)}  {NeckName(_p.NeckType)}  Aspect={r.AspectRatio:F3}",
                12, 2, 12, Color.FromArgb(200, 40, 40, 80))

        ' Taper dims
        If r.TaperPct > 0 Then
            ' tSign puts the envelope traced from H_eff_at on the side the first roll rises
            ' toward, with its mirror opposite. The 121 samples span the roll region from
            ' R_roll_start to R_rolls_outer.
            Dim tSign As Double = If(r.FirstRollUp, 1.0, -1.0)
            Dim tTopPts As New PointCollection
            Dim tBotPts As New PointCollection
            For ti = 0 To 120
                Dim tr = r.R_roll_start + (r.R_rolls_outer - r.R_roll_start) * ti / 120
                Dim th = SpiderGeometry.H_eff_at(tr, r)
                tTopPts.Add(New Point(12 + tr * SCALE_R, H - tSign * th * SCALE_H))
                tBotPts.Add(New Point(12 + tr * SCALE_R, H + tSign * th * SCALE_H))
            Next
            Dim dashTap = New DoubleCollection({6, 3})
            DwPolyline(tTopPts, Color.FromArgb(140, 180, 80, 0), 1.2, dashTap)
            DwPolyline(tBotPts, Color.FromArgb(140, 180, 80, 0), 1.2, dashTap)
            ' H at OD roll end and H at inner end
            AddVDim(12 + r.R_rolls_outer * SCALE_R - 14, H - r.H_eff * SCALE_H,
                    H + r.H_eff * SCALE_H, $"H_od={r.H_outer:F2}")
            ' The H_id dimension sits 6 right of the roll start and spans plus or minus H_inner/2
            ' about the centerline.
            AddVDim(12 + r.R_roll_start * SCALE_R + 6, H - (r.H_inner / 2) * SCALE_H,
                    H + (r.H_inner / 2) * SCALE_H, $"H_id={r.H_inner:F2}")
        End If

        ' Section dims below the section
        Dim y0 = H + r.H_eff * SCALE_H + 12
        ' Dimension rows are 18 apart and start 12 below the lowest H_eff line. They hold ID, then
        ' OD, then the lip (only when wider than 0.5). The variable-pitch labels hang below y2.
        Dim y1 = y0 + 18
        Dim y2 = y1 + 18
        AddHDim(12, 12 + r.R_inner * SCALE_R, y0, $"DIA {_p.ID:F2}")
        AddHDim(12, 12 + r.R_outer * SCALE_R, y1, $"DIA {_p.OD:F2}")
        If r.LipWidth > 0.5 Then AddHDim(12 + r.R_rolls_outer * SCALE_R, 12 + r.R_outer * SCALE_R, y2, $"LIP {r.LipWidth:F2}")
        ' The overall height dimension sits 12 to the right of the OD.
        AddVDim(12 + r.R_outer * SCALE_R + 12, H - r.H_eff * SCALE_H, H + r.H_eff * SCALE_H, $"H_pp={r.H_pp:F2}")

        ' Pitch dim line defaults to just above the section peak
        Dim dimLineY As Double = H - r.H_eff * SCALE_H - 20

        ' Pitch dims — one on roll 0 (first-up) and one on roll 1 (first-down)
        ' Plus extra pitch dims for every roll if VariablePitch is enabled
        If r.RollStarts IsNot Nothing AndAlso r.N_total >= 1 Then
            ' Main overall pitch: first roll peak to next roll peak
            Dim p0_r As Double = r.RollPitches(0)
            ' rc0_r is the mid-radius of the first roll. The pitch dimension runs from it to the
            ' mid-radius of roll 1, or to one pitch further out when there is a single roll.
            Dim rc0_r As Double = r.RollStarts(0) + p0_r / 2
            Dim rc0_scr As Double = 12 + rc0_r * SCALE_R
            Dim rc0_srcy As Double = H - SpiderGeometry.Z_full(rc0_r, 0, r) * SCALE_H
            ' Second reference: next roll (index 1 if exists, else +1P)
            Dim rc1_scr As Double
            If r.N_total >= 2 Then
                rc1_scr = 12 + (r.RollStarts(1) + r.RollPitches(1) / 2) * SCALE_R
            Else
                rc1_scr = rc0_scr + p0_r * SCALE_R
            End If
            ' Pitch dim line above the roll peaks
            dimLineY = rc0_srcy - 20
            ' Moves dimLineY to 20 above the first roll's profile height at its middle. The
            ' per-roll label rows further down are placed relative to this line, not the default
            ' above it.
            DwLine(rc0_scr, dimLineY, rc1_scr, dimLineY, Color.FromArgb(255, 30, 30, 30), 1.0)
            ' Tick marks at each roll peak
            For Each tp In {rc0_scr, rc1_scr}
                DwLine(tp, dimLineY - 5, tp, dimLineY + 5, Color.FromArgb(255, 30, 30, 30), 1.0)
                ' Extension lines hanging below the dim line to the roll peaks
                DwLine(tp, dimLineY + 5, tp, rc0_srcy - 4, Color.FromArgb(160, 30, 30, 30), 0.7,
                       New DoubleCollection({3, 3}))
            Next
            ' The text is shifted 28 left to sit roughly centered between the two ticks.
            DwLabel($"Pitch: {p0_r:F2} mm", (rc0_scr + rc1_scr) / 2 - 28, dimLineY - 17, 11,
                    Color.FromArgb(255, 30, 30, 30))

            ' Additional per-roll pitch dims below the section if VariablePitch
            If r.VariablePitch AndAlso r.N_total > 1 Then
                ' Labels alternate between y2+6 and y2+18 by even or odd index, so neighbouring
                ' rolls don't overlap. For example, roll 0 goes at y2+6 and roll 1 at y2+18, each
                ' with a short leader from y2.
                For vi = 0 To r.N_total - 1
                    Dim pi As Double = r.RollPitches(vi)
                    Dim rx0 As Double = 12 + (r.RollStarts(vi) + pi / 2) * SCALE_R
                    Dim rowY As Double = If(vi Mod 2 = 0, y2 + 6, y2 + 18)
                    DwLine(rx0, y2 + 2, rx0, rowY - 2, Color.FromArgb(120, 80, 50, 160), 0.7)
                    DwLabel($"P{vi + 1}={pi:F2}", rx0 - 14, rowY, 9, Color.FromArgb(200, 80, 50, 160))
                Next
            End If
        End If

        ' Per-roll radius labels
        If r.RollStarts IsNot Nothing Then
            ' Connector angle in radians, used only by profiles 2 and 3 to project the straight
            ' segments.
            Dim thRad As Double = _p.ConnectorAngle * Math.PI / 180
            For ri = 0 To r.N_total - 1
                ' The local pi holds this roll's pitch, not the circle constant, and hi holds its
                ' height.
                Dim pi As Double = r.RollPitches(ri)
                Dim hi As Double = r.RollHeff(ri)
                Dim rcr As Double = r.RollStarts(ri) + pi / 2
                Dim rcs As Double = 12 + rcr * SCALE_R
                Dim rstrt As Double = 12 + r.RollStarts(ri) * SCALE_R
                DwLine(rstrt, H - 6, rstrt, H + 6, Color.FromArgb(100, 80, 80, 80), 0.7,
                       New DoubleCollection({3, 3}))
                Dim rLabel As String
                Dim pt_i = _p.ProfileType
                Dim rCalcR As Double = 0
                ' Chooses the radius per profile. Profiles 0 and 3 divide a squared span by a
                ' constant times hi. Profile 1 uses (h² + (p/2)²)/(2h); for example, h 2 and p 10
                ' give 7.25. Profiles 2 and 3 first subtract both straights' horizontal run, each
                ' a2 = StraightLength/2*cos(theta). Zero height, or an angle with near-zero sine
                ' for profile 2, leaves rCalcR at 0, and the label then omits R.
                If pt_i = 0 Then
                    If hi > 0 Then rCalcR = pi * pi / (19.739208802178716 * hi)
                ElseIf pt_i = 1 Then
                    If hi > 0 Then rCalcR = (hi * hi + (pi / 2) * (pi / 2)) / (2 * hi)
                ElseIf pt_i = 2 Then
                    Dim a2 As Double = _p.StraightLength / 2 * Math.Cos(thRad)
                    Dim bm As Double = pi - 2 * a2
                    If Math.Sin(thRad) > 0.001 Then rCalcR = bm / 2 / Math.Sin(thRad)
                ElseIf pt_i = 3 Then
                    Dim a2 As Double = _p.StraightLength / 2 * Math.Cos(thRad)
                    Dim bm As Double = pi - 2 * a2
                    If hi > 0 Then rCalcR = bm * bm / (19.739208802178716 * hi)
                End If
                ' Labels alternate between two rows above the pitch dim label
                Dim pitchLabelY As Double = dimLineY - 17
                ' Two label rows stack 16 and 30 above the pitch text. If the higher row would
                ' rise into the detail boxes, it is clamped to NECK_H + 4 and the other row
                ' follows 14 below.
                Dim upperDimY As Double = pitchLabelY - 16   ' row A
                Dim lowerDimY As Double = upperDimY - 14     ' row B (higher up)
                ' Keep clear of the detail views
                If lowerDimY < NECK_H + 4 Then lowerDimY = NECK_H + 4 : upperDimY = lowerDimY + 14
                ' Even rolls use the higher row and odd rolls the lower one, staggering adjacent
                ' labels.
                Dim connY As Double = If(ri Mod 2 = 0, lowerDimY, upperDimY)
                ' Radius label
                Dim rcr_ri As Double = r.RollStarts(ri) + pi / 2
                If rCalcR > 0 Then
                    rLabel = $"R{ri + 1}  r={rcr_ri:F1}  R={rCalcR:F2}mm"
                Else
                    rLabel = $"R{ri + 1}  r={rcr_ri:F1}mm"
                End If
                ' Dotted leader from just under the label down to the pitch label row.
                DwLine(rcs, connY + 11, rcs, pitchLabelY - 3, Color.FromArgb(90, 90, 90, 90), 0.6,
                       New DoubleCollection({2, 2}))
                ' Centers the label by estimating 3.2 px per character; CInt rounds the offset to
                ' a whole number.
                DwLabel(rLabel, rcs - CInt(rLabel.Length * 3.2), connY, 9, Color.FromArgb(255, 0, 0, 0))
            Next
        End If

        ' Section arrows from the half-section to the detail views
        Dim neckArrowX1 As Double = 12 + (neckStart + (r.R_inner - neckStart) * 0.5) * SCALE_R
        ' Dashed leader from a point on the neck (midway between neckStart and R_inner, 70% of the
        ' scaled neck length above center) to the bottom middle of Detail A. DrawArrowHead puts
        ' the arrowhead at the section end.
        Dim neckArrowY1 As Double = H - neckLen * SCALE_H * 0.7
        Dim neckArrowX2_sc As Double = 153
        Dim neckArrowY2_sc As Double = 28 + detH + 2
        DwLine(neckArrowX1, neckArrowY1, neckArrowX2_sc, neckArrowY2_sc,
               Color.FromArgb(160, 80, 80, 80), 0.9, New DoubleCollection({4, 3}))
        DrawArrowHead(neckArrowX1, neckArrowY1, neckArrowX2_sc, neckArrowY2_sc)

        ' The second leader starts 4 px above the first roll's mid-radius on the profile and ends
        ' just under Detail B.
        Dim rollMidR As Double = r.RollStarts(0) + r.RollPitches(0) * 0.5
        Dim rollArrowX1 As Double = 12 + rollMidR * SCALE_R
        Dim rollArrowY1 As Double = H - SpiderGeometry.Z_full(rollMidR, 0, r) * SCALE_H - 4
        Dim rollArrowX2_sc As Double = 513
        Dim rollArrowY2_sc As Double = 28 + detH + 2
        DwLine(rollArrowX1, rollArrowY1, rollArrowX2_sc, rollArrowY2_sc,
               Color.FromArgb(160, 80, 80, 80), 0.9, New DoubleCollection({4, 3}))
        DrawArrowHead(rollArrowX1, rollArrowY1, rollArrowX2_sc, rollArrowY2_sc)

        DwLabel("RADIAL HALF-SECTION -- Neutral position",
                12, totalH - 12, 11, Color.FromArgb(180, 80, 80, 80))
    End Sub

    ''' <summary>
    ''' Filled triangle with its tip at (x1, y1), pointing away from (x2, y2). angle is the
    ''' direction from the far end toward the tip. The two barbs lie 6 back from the tip at plus and
    ''' minus 0.4 rad off the reversed line.
    ''' </summary>
    Private Sub DrawArrowHead(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Dim angle = Math.Atan2(y1 - y2, x1 - x2)
        Dim arrowLen = 6.0
        Dim g = New PathGeometry()
        Dim f = New PathFigure()
        f.StartPoint = New Point(x1, y1)
        f.Segments.Add(New LineSegment(New Point(x1 - arrowLen * Math.Cos(angle - 0.4), y1 - arrowLen * Math.Sin(angle - 0.4)), True))
        f.Segments.Add(New LineSegment(New Point(x1 - arrowLen * Math.Cos(angle + 0.4), y1 - arrowLen * Math.Sin(angle + 0.4)), True))
        f.IsClosed = True
        g.Figures.Add(f)
        _drawingCanvas.Children.Add(New Shapes.Path() With {.Data = g, .Fill = New SolidColorBrush(Color.FromArgb(160, 80, 80, 80))})
    End Sub

    ''' <summary>
    ''' Draws Detail B: one period of the last roll at the same scale in x and y, centered at a
    ''' quarter of the box width, with height and pitch dimensions. Nothing is drawn, not even the
    ''' frame, when there are no rolls.
    ''' </summary>
    Private Sub DrawRollDetail(ix0 As Double, iy0 As Double, iW As Double, iH As Double)
        Dim r = _res
        If r.RollStarts Is Nothing OrElse r.N_total < 1 Then Return

        DwZone(ix0, iy0, iW, iH, Color.FromArgb(255, 252, 252, 255))
        Dim border = New Rectangle() With {.Width = iW, .Height = iH,
                                           .Stroke = New SolidColorBrush(Color.FromArgb(220, 60, 60, 60)),
                                           .StrokeThickness = 1.5, .Fill = Brushes.Transparent}
        Canvas.SetLeft(border, ix0) : Canvas.SetTop(border, iy0) : _drawingCanvas.Children.Add(border)
        DwLabel($"DETAIL B -- Single Roll Profile  ({ProfileName(_p.ProfileType)})", ix0 + 5, iy0 + 4, 11, Color.FromArgb(220, 40, 40, 80))

        Dim lastIdx = r.N_total - 1
        Dim p As Double = r.RollPitches(lastIdx)
        Dim rstart As Double = r.RollStarts(lastIdx)
        Dim hEff As Double = r.RollHeff(lastIdx)

        ' cScale fits one pitch plus 5% into half the box width minus 40. For the 422-wide box
        ' this is 171/(1.05p), the same scale CreateDrawing used to choose iH.
        Dim cScale As Double = (iW / 2 - 40) / (p * 1.05)
        Dim sH As Double = cScale
        ' The centerline sits midway between the 22-px title area and the 30-px footer.
        Dim cy = iy0 + 22 + (iH - 22 - 30) * 0.5
        Dim cx0 = ix0 + iW / 4
        Dim startX = cx0 - p * cScale / 2
        Dim endX = cx0 + p * cScale / 2

        DwLine(ix0 + 4, cy, ix0 + iW - 4, cy, Color.FromArgb(130, 60, 60, 60), 0.9, New DoubleCollection({12, 4, 3, 4}))

        Dim thetaR As Double = _p.ConnectorAngle * Math.PI / 180
        Select Case _p.ProfileType
            ' Sinusoid and circular-arc profiles are sampled straight from Z_full at 241 points
            ' across the pitch. x is measured from the roll's middle at cx0.
            Case 0, 1
                Dim sp = New PointCollection
                For j = 0 To 240
                    Dim rx = rstart + p * j / 240
                    Dim rz = SpiderGeometry.Z_full(rx, 0, r)
                    sp.Add(New Point(cx0 + (rx - rstart - p / 2) * cScale, cy - rz * sH))
                Next
                DwPolyline(sp, Color.FromRgb(25, 80, 195), 2.2)

                If _p.ProfileType = 1 Then
                    ' Circular arc radius: R = (h^2 + (p/2)^2) / (2h)
                    Dim arcR = (hEff * hEff + (p / 2) * (p / 2)) / (2 * hEff)
                    ' The radius line runs from the roll top down by R to the arc center. Example:
                    ' hEff 1.5 and p 12 give (2.25 + 36)/3 = 12.75.
                    Dim hTopY = cy - hEff * sH
                    Dim arcCenterY = hTopY + arcR * sH
                    ' Draw radius dim line from arc center to arc top
                    DwLine(cx0, arcCenterY, cx0, hTopY, Color.FromArgb(150, 60, 60, 180), 1.0,
                           New DoubleCollection({4, 3}))
                    DwLabel($"R={arcR:F3} mm", cx0 + 4, (arcCenterY + hTopY) / 2 - 7, 10,
                            Color.FromArgb(200, 50, 50, 160))
                End If
            Case 2, 3
                ' The straight length is capped at 48% of the pitch, so the two straights always
                ' leave part of the pitch for the curve. sTxt is each straight's horizontal run,
                ' and the junction height comes from Z_full at that radius.
                Dim st = Math.Min(r.StraightLength, p * 0.48)
                Dim sTxt = st / 2 * Math.Cos(thetaR)
                Dim stY = SpiderGeometry.Z_full(rstart + sTxt, 0, r)
                Dim xLB = startX + sTxt * cScale, yLB = cy - stY * sH
                Dim xRB = endX - sTxt * cScale, yRB = cy - stY * sH
                ' The roll is drawn in three pieces: a straight from the centerline to the left
                ' junction, the curve sampled between the junctions, and a straight back down.
                ' Orange dots mark both junctions.
                DwLine(startX, cy, xLB, yLB, Color.FromRgb(25, 80, 195), 2.2)
                Dim sp = New PointCollection
                For j = 0 To 160 : Dim rx = rstart + sTxt + (p - 2 * sTxt) * j / 160
                    sp.Add(New Point(cx0 + (rx - rstart - p / 2) * cScale, cy - SpiderGeometry.Z_full(rx, 0, r) * sH)) : Next
                DwPolyline(sp, Color.FromRgb(25, 80, 195), 2.2)
                DwLine(xRB, yRB, endX, cy, Color.FromRgb(25, 80, 195), 2.2)

                For Each pt In {New Point(xLB, yLB), New Point(xRB, yRB)}
                    Dim dot As New Ellipse() With {.Width = 7, .Height = 7,
                                                   .Fill = New SolidColorBrush(Color.FromRgb(200, 80, 0)),
                                                   .Stroke = Brushes.White, .StrokeThickness = 1.0}
                    Canvas.SetLeft(dot, pt.X - 3.5) : Canvas.SetTop(dot, pt.Y - 3.5)
                    _drawingCanvas.Children.Add(dot)
                Next

                ' theta arc at bottom-left
                Dim xV = xLB - startX, yV = yLB - cy
                ' The dashed extension continues the left straight 16 px back past its start. The
                ' 0.001 floor on dv avoids division by zero when the junction coincides with the
                ' start.
                Dim dv = Math.Max(0.001, Math.Sqrt(xV * xV + yV * yV))
                DwLine(startX - xV / dv * 16, cy - yV / dv * 16, startX, cy,
                       Color.FromArgb(160, 200, 80, 0), 1.2, New DoubleCollection({5, 3}))
                ' An arc of radius 22 sweeps from the centerline to theta on the side the straight
                ' rises toward. A dashed baseline and the theta label complete the angle callout.
                Dim arcSigY = If(yLB < cy, 1.0, -1.0)
                Dim arcRad As Double = 22.0
                Dim arcPts = New PointCollection
                For ai = 0 To 20 : Dim ang = thetaR * ai / 20
                    arcPts.Add(New Point(startX + arcRad * Math.Cos(ang), cy - arcSigY * arcRad * Math.Sin(ang))) : Next
                DwPolyline(arcPts, Color.FromArgb(220, 200, 80, 0), 1.4)
                DwLine(startX, cy, startX + arcRad + 10, cy, Color.FromArgb(170, 200, 80, 0), 1.0, New DoubleCollection({5, 3}))
                DwLabel($"theta={_p.ConnectorAngle:F0}deg", startX + 2, cy + 6, 10, Color.FromArgb(230, 170, 60, 0))

                Dim sMidX = (startX + xLB) / 2, sMidY = (cy + yLB) / 2
                DwLabel($"s={st:F3} mm", sMidX + 4, sMidY - 16, 10, Color.FromArgb(220, 170, 60, 0))

                ' Circular arc radius for line-arc (profile 2)
                If _p.ProfileType = 2 Then
                    ' The arc radius is half the curved span divided by sin(theta), using the
                    ' capped straight length. The radius line is skipped when the sine is 0.001 or
                    ' less.
                    Dim arcSpan = p - 2 * sTxt
                    If Math.Sin(thetaR) > 0.001 Then
                        Dim mSlope As Double = arcSpan / 2 / Math.Sin(thetaR)
                        Dim cyInner = cy - hEff * sH   ' top of inner end
                        DwLine(cx0, cyInner + mSlope * sH, cx0, cyInner, Color.FromArgb(150, 60, 60, 180), 1.0,
                               New DoubleCollection({4, 3}))
                        DwLabel($"R={mSlope:F3} mm", cx0 + 4, cyInner + mSlope * sH / 2 - 7, 10,
                                Color.FromArgb(200, 50, 50, 160))
                    End If
                End If

        End Select

        ' H dim on right
        Dim rDimX = ix0 + iW - 22
        ' The height dimension at the right edge spans plus or minus hEff of this roll, while its
        ' label shows H_pp.
        AddVDimOn(_drawingCanvas, rDimX, cy - hEff * sH, cy + hEff * sH, $"H={r.H_pp:F3} mm", 9)

        ' P dim below
        Dim pDimY = cy + hEff * sH + 12
        ' The pitch dimension is drawn only when it fits above the footer line.
        If pDimY < iy0 + iH - 16 Then
            DwLine(startX, pDimY, endX, pDimY, Color.FromArgb(210, 30, 30, 30), 0.9)
            For Each ex In {startX, endX}
                DwLine(ex, pDimY - 4, ex, pDimY + 4, Color.FromArgb(210, 30, 30, 30), 0.9) : Next
            DwLabel($"P={p:F3} mm", startX, pDimY + 3, 10, Color.FromArgb(220, 30, 30, 30))
        End If

        DwLabel($"{ProfileName(_p.ProfileType)}   H={r.H_pp:F3}   P={p:F3} mm", ix0 + 5, iy0 + iH - 14, 10, Color.FromArgb(180, 40, 40, 80))
    End Sub

    ''' <summary>
    ''' Draws Detail A: the neck out to just past the first roll's middle, with the former wall at
    ''' the left and ID and fillet callouts. It also adds the neck-height dimension and the
    ''' neck-angle arc, using the same neck formulas as CreateDrawing.
    ''' </summary>
    Private Sub DrawNeckDetail(ix0 As Double, iy0 As Double, iW As Double, iH As Double)
        Dim r = _res
        DwZone(ix0, iy0, iW, iH, Color.FromArgb(255, 252, 252, 255))
        Dim border = New Rectangle() With {.Width = iW, .Height = iH,
                                           .Stroke = New SolidColorBrush(Color.FromArgb(220, 60, 60, 60)),
                                           .StrokeThickness = 1.5, .Fill = Brushes.Transparent}
        Canvas.SetLeft(border, ix0) : Canvas.SetTop(border, iy0) : _drawingCanvas.Children.Add(border)
        DwLabel("DETAIL A -- Neck / ID Junction", ix0 + 5, iy0 + 4, 11, Color.FromArgb(220, 40, 40, 80))

        Dim neckAngRad As Double = r.NeckAngle * Math.PI / 180
        Dim mSlope As Double = Math.Max(0.01, Math.Tan(neckAngRad))
        Dim neckLen As Double = If(r.NeckType = 2, r.H_eff * 1.2, r.H_eff * 0.5)
        Dim br As Double = If(r.NeckType = 2, Math.Max(0, r.R_inner - r.TroughWidth), r.R_inner)
        Dim neckStartR As Double = Math.Max(0, br - neckLen / mSlope)
        ' Ending 0.55 of the first pitch past R_roll_start shows the beginning of the first roll.
        Dim neckEndR As Double = r.R_roll_start + r.RollPitches(0) * 0.55

        ' Reserves 8 px at the left for the former and 52 at the right for the dimension, plus 58
        ' at the top for callouts and 22 at the bottom for the footer.
        Dim availW = iW - 8 - 52
        Dim availH = iH - 58 - 22
        Dim sX = availW / Math.Max(0.1, neckEndR - neckStartR)
        Dim sH = availH * 0.46 / Math.Max(0.01, neckLen)
        ' The horizontal scale fits the radial span but may not exceed 1.5 times the neck's
        ' vertical fit, and the vertical scale is capped at 1.6 times horizontal. Example: availW
        ' 222 over 5 mm gives sX 44.4, and availH 50 with neckLen 1 gives sH 23. So detSc =
        ' min(44.4, 34.5) = 34.5 and sHneck = min(55.2, 23) = 23.
        Dim detSc = Math.Min(sX, sH * 1.5)
        Dim sHneck = Math.Min(detSc * 1.6, sH)

        ' ncx is the y of this view's centerline, placed 65% down the drawing area.
        Dim ncx = iy0 + 58 + availH * 0.65
        Dim ox = ix0 + 8
        Dim xIDc = ox + (r.R_inner - neckStartR) * detSc
        Dim xStC = ox + (r.R_roll_start - neckStartR) * detSc

        Dim ytop = iy0 + 20
        DwLine(xIDc, ytop + 4, xIDc, ytop + 10, Color.FromArgb(180, 30, 30, 30), 0.8)
        DwLabel($"ID/2 = {r.R_inner:F3} mm", ox, ytop, 9, Color.FromArgb(220, 30, 30, 30))

        If r.FilletR > 0 Then
            Dim fxM = (xIDc + xStC) / 2
            DwLine(fxM, ytop + 16, fxM, ytop + 22, Color.FromArgb(180, 30, 30, 30), 0.8)
            DwLabel($"Fillet R = {r.FilletR:F3} mm", ox, ytop + 13, 9, Color.FromArgb(220, 30, 30, 30))
        End If

        DwLine(ix0 + 2, ncx, ix0 + iW - 4, ncx, Color.FromArgb(130, 60, 60, 60), 0.9, New DoubleCollection({12, 4, 3, 4}))

        Dim hfh = neckLen * sHneck * 0.7
        DwLine(ox, ncx - hfh, ox, ncx + hfh, Color.FromArgb(220, 40, 40, 40), 2.2)
        Dim lx As Double = -hfh
        While lx < hfh : DwLine(ix0, ncx + lx, ox, ncx + lx + 16, Color.FromArgb(90, 40, 40, 40), 0.7) : lx += 6 : End While
        DwLabel("Former", ix0, ncx + hfh + 3, 9, Color.FromArgb(160, 60, 60, 60))

        Dim neckPts = New PointCollection
        For i = 0 To 60 : Dim rn = neckStartR + (r.R_inner - neckStartR) * i / 60
            neckPts.Add(New Point(ox + (rn - neckStartR) * detSc, ncx - SpiderGeometry.NeckZ_neutral(rn, r) * sHneck)) : Next
        DwPolyline(neckPts, Color.FromRgb(25, 80, 195), 2.0)

        ' Same quadratic Bezier fillet as in the half-section, shifted by neckStartR and scaled to
        ' this view.
        If r.FilletR > 0 Then
            Dim fi_r = r.R_inner, fi_z = SpiderGeometry.Z_full(r.R_inner, 0, r)
            Dim fo_r = r.R_roll_start, fo_z = SpiderGeometry.Z_full(r.R_roll_start, 0, r)
            Dim fm_r = (fi_r + fo_r) / 2, fm_z = fi_z - r.FilletR * 0.65
            Dim fp As New PointCollection
            For j = 0 To 16 : Dim t = j / 16
                fp.Add(New Point(ox + ((1 - t) * (1 - t) * fi_r + 2 * (1 - t) * t * fm_r + t * t * fo_r - neckStartR) * detSc,
                                  ncx - ((1 - t) * (1 - t) * fi_z + 2 * (1 - t) * t * fm_z + t * t * fo_z) * sHneck)) : Next
            DwPolyline(fp, Color.FromRgb(25, 80, 195), 2.0)
        End If

        Dim rsp = New PointCollection
        ' Profile sampled at 51 points from R_roll_start to neckEndR.
        For i = 0 To 50 : Dim rr = r.R_roll_start + (neckEndR - r.R_roll_start) * i / 50
            rsp.Add(New Point(ox + (rr - neckStartR) * detSc, ncx - SpiderGeometry.Z_full(rr, 0, r) * sHneck)) : Next
        DwPolyline(rsp, Color.FromRgb(25, 80, 195), 2.0)

        Dim zNI = SpiderGeometry.NeckZ_neutral(r.R_inner, r)
        Dim xIDs = ox + (r.R_inner - neckStartR) * detSc
        Dim yIDm = ncx - zNI * sHneck
        Dim ptIDn = New Ellipse() With {.Width = 7, .Height = 7, .Fill = New SolidColorBrush(Color.FromRgb(25, 80, 195)),
                                        .Stroke = Brushes.White, .StrokeThickness = 1.5}
        Canvas.SetLeft(ptIDn, xIDs - 3.5) : Canvas.SetTop(ptIDn, yIDm - 3.5) : _drawingCanvas.Children.Add(ptIDn)

        ' The Hn dimension rises from the centerline by neckLen at the right edge of the box.
        Dim neckDimX = ix0 + iW - 20
        AddVDimOn(_drawingCanvas, neckDimX, ncx - neckLen * sHneck, ncx, $"Hn={neckLen:F3} mm", 9)

        Dim theta = r.NeckAngle * Math.PI / 180
        ' thIdx draws the angle arc and its label below the centerline for NeckType 1 and above it
        ' for the others.
        Dim thIdx = If(r.NeckType = 1, -1.0, 1.0)

        ' Arc bottom-left
        Dim arcR As Double = 18.0
        Dim arcPts = New PointCollection
        For i = 0 To 20 : Dim ang = theta * i / 20
            arcPts.Add(New Point(ox + arcR * Math.Cos(ang), ncx - thIdx * arcR * Math.Sin(ang))) : Next
        DwPolyline(arcPts, Color.FromArgb(220, 200, 80, 0), 1.3)
        DwLine(ox, ncx, ox + arcR + 8, ncx, Color.FromArgb(170, 200, 80, 0), 1.0, New DoubleCollection({5, 3}))
        DwLabel($"theta={r.NeckAngle:F1}deg", ox + arcR + 4, ncx - thIdx * arcR - 18, 10, Color.FromArgb(230, 170, 60, 0))

        Dim neckTypeStr As String = If(r.NeckType = 0, "Neck Up",
                                    If(r.NeckType = 1, "Neck Down", "Neck Up + Trough"))
        ' The trough width is appended only for NeckType 2.
        If r.NeckType = 2 Then neckTypeStr &= $"   Trough W={r.TroughWidth:F3} mm"
        DwLabel(neckTypeStr, ix0 + 5, iy0 + iH - 14, 10, Color.FromArgb(200, 40, 40, 80))
    End Sub
#End Region

#Region "Dimension helpers"
    ''' <summary>
    ''' Dimension with ticks, arrows and a centered label for any canvas and font size. The lines
    ''' and label go to cv, while AddArrow always adds its arrows to _drawingCanvas.
    ''' </summary>
    Private Sub AddHDimOn(cv As Canvas, x1 As Double, x2 As Double, y As Double, lbl As String, fs As Double)
        Dim dimColor = Color.FromArgb(255, 30, 30, 30)
        Dim dimLine = Sub(xa As Double, ya As Double, xb As Double, yb As Double)
                          Dim l = New Line() With {.X1 = xa, .Y1 = ya, .X2 = xb, .Y2 = yb, .Stroke = New SolidColorBrush(dimColor), .StrokeThickness = 0.8}
                          cv.Children.Add(l)
                      End Sub
        dimLine(x1, y - 5, x1, y + 5)
        dimLine(x2, y - 5, x2, y + 5)
        dimLine(x1, y, x2, y)
        AddArrow(x1, y, True, True) : AddArrow(x2, y, True, False)
        Dim tb = New TextBlock() With {.Text = lbl, .FontSize = fs, .FontFamily = New FontFamily("Arial"),
                   .Foreground = New SolidColorBrush(dimColor)}
        ' Centers the label by shifting it left 0.32 times the font size per character as an
        ' estimated half width.
        Canvas.SetLeft(tb, (x1 + x2) / 2 - lbl.Length * fs * 0.32) : Canvas.SetTop(tb, y + 4) : cv.Children.Add(tb)
    End Sub

    ''' <summary>
    ''' Vertical version of AddHDimOn. The label is rotated -90 degrees with a layout transform so
    ''' it reads bottom to top, and it is placed 6 right of the line.
    ''' </summary>
    Private Sub AddVDimOn(cv As Canvas, x As Double, y1 As Double, y2 As Double, lbl As String, fs As Double)
        Dim dimColor = Color.FromArgb(255, 30, 30, 30)
        Dim dimLine = Sub(x1 As Double, y1_ As Double, x2 As Double, y2_ As Double)
                          Dim l = New Line() With {.X1 = x1, .Y1 = y1_, .X2 = x2, .Y2 = y2_, .Stroke = New SolidColorBrush(dimColor), .StrokeThickness = 0.8}
                          cv.Children.Add(l)
                      End Sub
        dimLine(x - 5, y1, x + 5, y1)
        dimLine(x - 5, y2, x + 5, y2)
        dimLine(x, y1, x, y2)
        AddArrow(x, y1, False, True) : AddArrow(x, y2, False, False)
        Dim tb = New TextBlock() With {.Text = lbl, .FontSize = fs, .FontFamily = New FontFamily("Arial"),
                   .LayoutTransform = New RotateTransform(-90), .Foreground = New SolidColorBrush(dimColor)}
        ' The label top is moved down 0.28 times the font size per character from the midpoint.
        Canvas.SetLeft(tb, x + 6) : Canvas.SetTop(tb, (y1 + y2) / 2 + lbl.Length * fs * 0.28) : cv.Children.Add(tb)
    End Sub

    ''' <summary>
    ''' Adds a line in canvas coordinates with a new brush each time; the dash pattern is applied
    ''' only when one is given.
    ''' </summary>
    Private Sub DwLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, c As Color, thick As Double, Optional dash As DoubleCollection = Nothing)
        Dim l = New Line() With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2, .Stroke = New SolidColorBrush(c), .StrokeThickness = thick}
        If dash IsNot Nothing Then l.StrokeDashArray = dash
        _drawingCanvas.Children.Add(l)
    End Sub

    ''' <summary>
    ''' Uses the passed PointCollection itself, so each shape needs its own freshly built
    ''' collection.
    ''' </summary>
    Private Sub DwPolyline(pts As PointCollection, c As Color, thick As Double, Optional dash As DoubleCollection = Nothing)
        Dim pl = New Polyline() With {.Points = pts, .Stroke = New SolidColorBrush(c), .StrokeThickness = thick}
        If dash IsNot Nothing Then pl.StrokeDashArray = dash
        _drawingCanvas.Children.Add(pl)
    End Sub

    ''' <summary>
    ''' Zero or negative width draws nothing, for example a lip band on a spider with no lip.
    ''' </summary>
    Private Sub DwZone(x As Double, y As Double, w As Double, h As Double, c As Color)
        If w <= 0 Then Return
        Dim r = New Rectangle() With {.Width = w, .Height = h, .Fill = New SolidColorBrush(c)}
        Canvas.SetLeft(r, x) : Canvas.SetTop(r, y) : _drawingCanvas.Children.Add(r)
    End Sub

    Private Sub DwLabel(txt As String, x As Double, y As Double, fs As Double, c As Color)
        Dim tb = New TextBlock() With {.Text = txt, .FontSize = fs, .FontFamily = New FontFamily("Arial"),
                                       .Foreground = New SolidColorBrush(c)}
        Canvas.SetLeft(tb, x) : Canvas.SetTop(tb, y) : _drawingCanvas.Children.Add(tb)
    End Sub

    ''' <summary>
    ''' Fixed-style dimension on _drawingCanvas: 12-px ticks, 0.8-thick lines, arrow tips at both
    ''' ends pointing outward, and an 11-pt label centered at about 3.2 px per character.
    ''' </summary>
    Private Sub AddHDim(x1 As Double, x2 As Double, y As Double, lbl As String)
        DwLine(x1, y - 6, x1, y + 6, Color.FromArgb(255, 30, 30, 30), 0.8)
        DwLine(x2, y - 6, x2, y + 6, Color.FromArgb(255, 30, 30, 30), 0.8)
        DwLine(x1, y, x2, y, Color.FromArgb(255, 30, 30, 30), 0.8)
        AddArrow(x1, y, True, True) : AddArrow(x2, y, True, False)
        DwLabel(lbl, (x1 + x2) / 2 - lbl.Length * 3.2, y + 4, 11, Color.FromArgb(255, 30, 30, 30))
    End Sub

    Private Sub AddVDim(x As Double, y1 As Double, y2 As Double, lbl As String)
        DwLine(x - 6, y1, x + 6, y1, Color.FromArgb(255, 30, 30, 30), 0.8)
        DwLine(x - 6, y2, x + 6, y2, Color.FromArgb(255, 30, 30, 30), 0.8)
        DwLine(x, y1, x, y2, Color.FromArgb(255, 30, 30, 30), 0.8)
        AddArrow(x, y1, False, True) : AddArrow(x, y2, False, False)
        Dim tb = New TextBlock() With {.Text = lbl, .FontSize = 11, .FontFamily = New FontFamily("Arial"),
                   .LayoutTransform = New RotateTransform(-90),
                   .Foreground = New SolidColorBrush(Color.FromArgb(255, 30, 30, 30))}
        Canvas.SetLeft(tb, x + 8) : Canvas.SetTop(tb, (y1 + y2) / 2 + lbl.Length * 3.2) : _drawingCanvas.Children.Add(tb)
    End Sub

    ''' <summary>
    ''' Filled 6-long, 6-wide triangle with its tip at (x, y). pointLeft True points toward smaller
    ''' x when horizontal, or smaller y (up) when vertical. Dimensions therefore pass True at their
    ''' first end and False at their second.
    ''' </summary>
    Private Sub AddArrow(x As Double, y As Double, horizontal As Boolean, pointLeft As Boolean)
        Dim arrowSize = 6.0
        Dim g = New PathGeometry()
        Dim f = New PathFigure()
        Dim dx = If(pointLeft, 1.0, -1.0)
        Dim dy = If(pointLeft, 1.0, -1.0)
        If horizontal Then
            f.StartPoint = New Point(x, y)
            f.Segments.Add(New LineSegment(New Point(x + dx * arrowSize, y - arrowSize / 2), True))
            f.Segments.Add(New LineSegment(New Point(x + dx * arrowSize, y + arrowSize / 2), True))
        Else
            f.StartPoint = New Point(x, y)
            f.Segments.Add(New LineSegment(New Point(x - arrowSize / 2, y + dy * arrowSize), True))
            f.Segments.Add(New LineSegment(New Point(x + arrowSize / 2, y + dy * arrowSize), True))
        End If
        f.IsClosed = True : g.Figures.Add(f)
        _drawingCanvas.Children.Add(New Shapes.Path() With {.Data = g, .Fill = New SolidColorBrush(Color.FromArgb(255, 30, 30, 30)), .StrokeThickness = 0.5})
    End Sub
#End Region

#Region "Spec table"
    ''' <summary>
    ''' Builds the three-column table from section headers and rows. Each Add* call appends its own
    ''' RowDefinition, so row must be incremented after every call to keep cells aligned. The taper
    ''' row appears only when TaperPct is positive and shifts everything below it.
    ''' </summary>
    Private Function CreateSpecTable() As Border
        Dim border As New Border() With {.BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1), .Margin = New Thickness(0, 8, 0, 0)}
        Dim grid As New Grid()
        grid.ColumnDefinitions.Add(New ColumnDefinition())
        grid.ColumnDefinitions.Add(New ColumnDefinition())
        grid.ColumnDefinitions.Add(New ColumnDefinition())

        Dim row = 0
        AddTableHeader(grid, row, "SPIDER SUSPENSION SPECIFICATIONS") : row += 1

        AddSectionHeader(grid, row, "GEOMETRY") : row += 1
        AddTableRow(grid, row, "Inner Diameter (ID)", $"{_p.ID:F2} mm", "Outer Diameter (OD)", $"{_p.OD:F2} mm", "Lip Width", $"{_res.LipWidth:F2} mm") : row += 1
        AddTableRow(grid, row, "Roll Count (N)", $"{_res.N_total}", "Profile", $"{ProfileName(_p.ProfileType)}", "Pitch", $"{_res.Pitch:F3} mm") : row += 1
        AddTableRow(grid, row, "H peak-to-peak", $"{_res.H_pp:F3} mm", "H_eff (+/-)", $"{_res.H_eff:F3} mm", "Aspect H/Pitch", $"{_res.AspectRatio:F3}") : row += 1
        If _p.TaperPct > 0 Then
            AddTableRow(grid, row, "Taper", $"{_p.TaperPct:F0}%", "H outer", $"{_res.H_outer:F3} mm", "H inner", $"{_res.H_inner:F3} mm") : row += 1
        End If
        AddTableRow(grid, row, "First Roll", If(_res.FirstRollUp, "Up", "Down"), "Last Roll", If(_res.LastRollUp, "Up", "Down"), "Neck Type", NeckName(_p.NeckType)) : row += 1

        AddSectionHeader(grid, row, "MATERIAL") : row += 1
        AddTableRow(grid, row, "Thickness (T)", $"{_p.T:F3} mm", "Material", "Spider Cloth", "Profile", ProfileName(_p.ProfileType)) : row += 1

        AddSectionHeader(grid, row, "STIFFNESS") : row += 1
        AddTableRow(grid, row, "Kms (N/mm)", $"{_res.Kms:F4}", "Cms (mm/N)", $"{_res.Cms:F5}", "Xmax (mm)", $"+/-{_res.Xmax:F3}") : row += 1

        ' Leads
        Dim nLeads As Integer = _p.LeadInputs * 2
        ' Counts two leads per input and scales the per-metre resistance and mass by total wire
        ' length. Example: 2 inputs, 150 mm and 0.1 Ohm/m give 4 leads, 0.15 m each, and 4 × 0.015
        ' = 0.06 Ohm.
        Dim leadLenM As Double = _p.LeadLength_mm / 1000.0
        Dim Re_leads As Double = _p.LeadResOhm_m * leadLenM * nLeads
        Dim Mms_leads As Double = _p.LeadMass_g_m * leadLenM * nLeads
        ' Indexes past the name list fall back to "Custom".
        Dim wireTypeStr As String = If(_p.LeadWireIndex < LeadWireNames.Length,
                                        LeadWireNames(_p.LeadWireIndex), "Custom")
        AddSectionHeader(grid, row, "LEAD WIRES") : row += 1
        AddTableRow(grid, row, "Wire Type", wireTypeStr, "Number of Leads", $"{nLeads}", "Lead Length", $"{_p.LeadLength_mm:F1} mm") : row += 1
        AddTableRow(grid, row, "Re leads (Ohm)", $"{Re_leads:F4}", "Mms leads (g)", $"{Mms_leads:F3}", "Attachment", AttachName(_p.LeadAttachment)) : row += 1

        border.Child = grid : Return border
    End Function

    ''' <summary>
    ''' Table title spanning all three columns.
    ''' </summary>
    Private Sub AddTableHeader(g As Grid, row As Integer, text As String)
        g.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim b As New Border() With {.Background = HeadBrush, .Padding = New Thickness(6, 4, 6, 4)}
        Dim t As New TextBlock() With {.Text = text, .FontSize = 11, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White}
        b.Child = t : Grid.SetRow(b, row) : Grid.SetColumnSpan(b, 3) : g.Children.Add(b)
    End Sub

    Private Sub AddSectionHeader(g As Grid, row As Integer, text As String)
        g.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim b As New Border() With {.Background = New SolidColorBrush(SectBrush.Color), .Padding = New Thickness(6, 3, 6, 3)}
        Dim t As New TextBlock() With {.Text = text, .FontSize = 9, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White}
        b.Child = t : Grid.SetRow(b, row) : Grid.SetColumnSpan(b, 3) : g.Children.Add(b)
    End Sub

    ''' <summary>
    ''' Adds one row of three label/value cells. Cells get right dividers except the last, plus a
    ''' bottom line.
    ''' </summary>
    Private Sub AddTableRow(g As Grid, row As Integer, l1 As String, v1 As String, l2 As String, v2 As String, l3 As String, v3 As String)
        g.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Shading alternates by grid row index, which also counts header rows, so it follows
        ' layout position rather than data row number.
        Dim altBg = If(row Mod 2 = 0, New SolidColorBrush(Color.FromRgb(248, 249, 252)), Brushes.White)
        For col = 0 To 2
            Dim lbl = If(col = 0, l1, If(col = 1, l2, l3))
            Dim val = If(col = 0, v1, If(col = 1, v2, v3))
            Dim cell As New Border() With {.Background = altBg,
                                           .BorderBrush = New SolidColorBrush(Color.FromRgb(210, 215, 220)),
                                           .BorderThickness = New Thickness(0, 0, If(col < 2, 1, 0), 1),
                                           .Padding = New Thickness(6, 3, 6, 3)}
            Dim sp As New StackPanel()
            sp.Children.Add(New TextBlock() With {.Text = lbl, .FontSize = 8, .Foreground = New SolidColorBrush(Color.FromRgb(110, 110, 110))})
            sp.Children.Add(New TextBlock() With {.Text = val, .FontSize = 10, .FontWeight = FontWeights.SemiBold})
            cell.Child = sp : Grid.SetRow(cell, row) : Grid.SetColumn(cell, col) : g.Children.Add(cell)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Profile codes 0 to 3 map to names; any other value reads "Unknown".
    ''' </summary>
    Private Shared Function ProfileName(pt As Integer) As String
        Select Case pt
            Case 0 : Return "Sinusoidal"
            Case 1 : Return "Circular Arc"
            Case 2 : Return "Arc + Lines"
            Case 3 : Return "Sine + Lines"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Neck codes 0 to 2 map to names; any other value reads "Unknown".
    ''' </summary>
    Private Shared Function NeckName(nt As Integer) As String
        Select Case nt
            Case 0 : Return "Neck Up"
            Case 1 : Return "Neck Down"
            Case 2 : Return "Neck Up + Trough"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Codes other than 1 and 2 read "Free".
    ''' </summary>
    Private Shared Function AttachName(la As Integer) As String
        Select Case la
            Case 0 : Return "Free"
            Case 1 : Return "Woven"
            Case 2 : Return "Stitched"
            Case Else : Return "Free"
        End Select
    End Function

    ''' <summary>
    ''' Paints the whole drawing page, including parts scrolled out of view, through a VisualBrush into a
    ''' fixed 816 by 1056 canvas. Measure and Arrange are required because the canvas is never
    ''' placed in a window; without layout it would render at zero size.
    ''' </summary>
    Private Function CreatePrintVisual() As FrameworkElement
        Dim printCanvas = New Canvas() With {.Width = 816, .Height = 1056, .Background = Brushes.White}
        Dim vb = New VisualBrush(CType(CType(_mainContainer.Children(1), ScrollViewer).Content, Visual))
        Dim r = New Rectangle() With {.Width = 816, .Height = 1056, .Fill = vb}
        printCanvas.Children.Add(r)
        printCanvas.Measure(New Size(816, 1056))
        printCanvas.Arrange(New Rect(0, 0, 816, 1056))
        Return printCanvas
    End Function

#Region "Export Printing Clipboard"
    ''' <summary>
    ''' Saves the rendered page as a PNG. Cancelling the dialog returns before anything is rendered,
    ''' and any error is reported in a message box.
    ''' </summary>
    Private Sub ExportPDF_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dialog = New Microsoft.Win32.SaveFileDialog() With {
                .Title = "Export Drawing as PNG", .Filter = "PNG Image (*.png)|*.png",
                .DefaultExt = ".png", .FileName = If(String.IsNullOrEmpty(_doc.PartNumber), "SpiderDrawing", _doc.PartNumber) & ".png"}
            If Not dialog.ShowDialog() Then Return
            Dim vis = CreatePrintVisual()
            ' Rendering at 96 DPI keeps one pixel per device-independent unit, so the image is
            ' exactly 816 by 1056 pixels.
            Dim bmp = New RenderTargetBitmap(816, 1056, 96, 96, PixelFormats.Pbgra32)
            bmp.Render(vis)
            Dim encoder = New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(bmp))
            ' FileMode.Create overwrites an existing file of the same name.
            Using fs = New FileStream(dialog.FileName, FileMode.Create)
                encoder.Save(fs)
            End Using
            MessageBox.Show("Drawing saved as PNG.", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Export error: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same fixed-size visual to the chosen printer; a cancelled dialog prints nothing.
    ''' </summary>
    Private Sub Print_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim printDlg = New PrintDialog()
            If printDlg.ShowDialog() Then
                printDlg.PrintVisual(CreatePrintVisual(), "Spider Suspension Drawing")
            End If
        Catch ex As Exception
            MessageBox.Show("Print error: " & ex.Message, "Print Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the same way as the export and places the bitmap on the clipboard, with errors
    ''' reported in a message box.
    ''' </summary>
    Private Sub CopyToClipboard_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim vis = CreatePrintVisual()
            Dim bmp = New RenderTargetBitmap(816, 1056, 96, 96, PixelFormats.Pbgra32)
            bmp.Render(vis)
            Clipboard.SetImage(bmp)
            MessageBox.Show("Drawing copied to clipboard.", "Copied", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Clipboard error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

End Class
