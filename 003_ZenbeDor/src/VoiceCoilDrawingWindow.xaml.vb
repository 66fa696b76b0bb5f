Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Documents

''' <summary>
''' Voice Coil Assembly Drawing Window - Groups related specs and includes callouts for all dimensions
''' </summary>
Public Class VoiceCoilDrawingWindow
    Inherits Window

    ''' <summary>
    ''' Plain data holder that the window only reads. Linear sizes are in millimetres: the drawing
    ''' multiplies them by 8 pixels per mm, and the table prints them with a " mm" suffix. String
    ''' properties with no initializer start as Nothing. FormerBottom must stay non-Nothing, because
    ''' both drawing routines call ToLower on it.
    ''' </summary>
    Public Class VoiceCoilSpec
        Public Property Customer As String = ""
        Public Property CustomerContact As String = ""  ' Contact person name
        Public Property Project As String = ""
        Public Property PartNumber As String = ""
        Public Property DrawingDate As String = ""      ' From log entry
        Public Property DrawnBy As String = "FenneLio"      ' Default to FenneLio
        Public Property RevisionDate As String = ""

        ''' <summary>
        ''' VCID is the bore and VoiceCoilOD the outer winding diameter. When VoiceCoilOD is not
        ''' larger than VCID, the drawing substitutes an estimated diameter for its geometry, but
        ''' the OD label and the table still print this property as given.
        ''' </summary>
        Public Property VCID As Double
        Public Property VoiceCoilOD As Double
        Public Property WindingHeight As Double
        Public Property FormerHeight As Double
        Public Property FormerThickness As Double
        ''' <summary>
        ''' Only the spec table reads CollarHeight, to decide whether the collar section appears.
        ''' The drawn collar height is instead derived from FormerHeight minus WindingHeight.
        ''' </summary>
        Public Property CollarHeight As Double

        ''' <summary>
        ''' DCRMin and DCRMax are printed as a range exactly as supplied. Nothing here derives them
        ''' from DCR and DCRTolerance.
        ''' </summary>
        Public Property DCR As Double
        Public Property DCRTolerance As String = "±5%"  ' Tolerance range
        Public Property DCRMin As Double
        Public Property DCRMax As Double
        Public Property Turns As Double
        ''' <summary>
        ''' Layers drives the dotted layer boundaries in the cross-section (two or more layers) and
        ''' the 1 mm-per-layer build used when the OD has to be estimated.
        ''' </summary>
        Public Property Layers As Integer
        Public Property LayerType As String  ' Series, Parallel, etc.

        Public Property WireGauge As String
        Public Property WireMaterial As String = "Copper"
        Public Property WireShape As String = "Round"
        Public Property WireInsulation As String = "Class H"

        Public Property FormerMaterial As String = "Kapton"
        Public Property FormerPartNumber As String
        Public Property FormerBottom As String = ".5 mm"

        Public Property CollarMaterial As String = "None"
        Public Property CollarPartNumber As String
        Public Property CollarWeight As Double = 0
        ''' <summary>
        ''' The drawing shows vent holes only when NumVentHoles and VentHoleDiameter are both above
        ''' zero. The table section needs only NumVentHoles above zero.
        ''' </summary>
        Public Property VentHolePosition As Double = 0  ' Distance from top of former (mm) - from spreadsheet
        Public Property NumVentHoles As Integer = 0     ' Number of vent holes
        Public Property VentHoleDiameter As Double = 0  ' Diameter of each vent hole

        ''' <summary>
        ''' LeadWirePosition appears in the spec table. LeadWireLength and LeadAttachment appear
        ''' only in note 5 of the printed notes block.
        ''' </summary>
        Public Property LeadWirePosition As String = "180°"
        Public Property LeadWireType As String = "Tinsel"
        Public Property LeadWireLength As Double = 50
        Public Property LeadAttachment As String = "Soldered"

        Public Property WindingType As String = "Wet wound"
        Public Property NestingFactor As Double = 0.9
        Public Property Elongation As Double = 0

        ''' <summary>
        ''' DimTolerance fills the ID, Dim and OD tolerance cells of the table. IDTolerance is
        ''' appended only to the ID dimension label on the drawing.
        ''' </summary>
        Public Property DimTolerance As String = "±0.1"
        Public Property IDTolerance As String = "±0.05mm"

        ''' <summary>
        ''' WireLength is printed with a metre suffix and CoilWeight with a gram suffix. Neither is
        ''' computed in this class.
        ''' </summary>
        Public Property WireLength As Double
        Public Property CoilWeight As Double
    End Class

    ''' <summary>
    ''' Every builder reads this spec, so the window, print, export and clipboard output all show
    ''' the same values.
    ''' </summary>
    Private _spec As VoiceCoilSpec
    ''' <summary>
    ''' Every drawing helper adds its shapes to whatever canvas this field holds.
    ''' CreateDrawingOnCanvas swaps it temporarily so the same helpers can draw onto a print canvas.
    ''' </summary>
    Private _drawingCanvas As Canvas
    Private _specTable As Border
    Private _mainContainer As Grid

    ''' <summary>
    ''' InitializeWindow must run first because it creates _drawingCanvas. CreateDrawing starts by
    ''' clearing that canvas and would fail on Nothing if called earlier.
    ''' </summary>
    Public Sub New(spec As VoiceCoilSpec)
        _spec = spec
        InitializeWindow()
        CreateDrawing()
    End Sub

    Private Sub InitializeWindow()
        ' The window title falls back to "New Design" when no part number is set.
        Title = $"Voice Coil Drawing - {If(String.IsNullOrEmpty(_spec.PartNumber), "New Design", _spec.PartNumber)}"
        Width = 900
        Height = 800
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = Brushes.White

        ' Two rows: the toolbar sizes to its content, and the scrolling sheet takes all remaining
        ' height.
        _mainContainer = New Grid()
        _mainContainer.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        _mainContainer.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        ' Toolbar
        Dim toolbar = New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Background = New SolidColorBrush(Color.FromRgb(240, 240, 240)),
            .Margin = New Thickness(0, 0, 0, 5)
        }

        ' The caption says PDF, but the handler writes an XPS file.
        Dim btnExport = New Button() With {
            .Content = "Export PDF",
            .Padding = New Thickness(15, 8, 15, 8),
            .Margin = New Thickness(10, 5, 5, 5),
            .FontSize = 12,
            .FontWeight = FontWeights.Bold
        }
        AddHandler btnExport.Click, AddressOf ExportPDF_Click
        toolbar.Children.Add(btnExport)

        Dim btnPrint = New Button() With {
            .Content = "Print",
            .Padding = New Thickness(15, 8, 15, 8),
            .Margin = New Thickness(5, 5, 5, 5),
            .FontSize = 12
        }
        AddHandler btnPrint.Click, AddressOf Print_Click
        toolbar.Children.Add(btnPrint)

        Dim btnCopy = New Button() With {
            .Content = "Copy to Clipboard",
            .Padding = New Thickness(15, 8, 15, 8),
            .Margin = New Thickness(5, 5, 5, 5),
            .FontSize = 12
        }
        AddHandler btnCopy.Click, AddressOf CopyToClipboard_Click
        toolbar.Children.Add(btnCopy)

        ' The toolbar goes in row 0, above the sheet.
        Grid.SetRow(toolbar, 0)
        _mainContainer.Children.Add(toolbar)

        ' Main content area
        Dim scrollViewer = New ScrollViewer() With {
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        ' The scroll viewer lets the letter-size sheet extend past the 900×800 window.
        Grid.SetRow(scrollViewer, 1)
        _mainContainer.Children.Add(scrollViewer)

        ' Document container - Letter size 8.5x11 inches at 96 DPI
        Dim documentBorder = New Border() With {
            .Width = 816,
            .MinHeight = 1056,
            .Background = Brushes.White,
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(20),
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        ' The sheet border is 816 px wide (8.5 in × 96) with a minimum height of 1056 px (11 in ×
        ' 96), so the screen layout matches a letter page at 96 DPI.
        scrollViewer.Content = documentBorder

        ' Document content
        Dim docGrid = New Grid() With {
            .Margin = New Thickness(40, 30, 40, 30)
        }
        ' Three rows: the info block and the spec table size to their content, and the drawing
        ' canvas sits in the star row between them.
        docGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        docGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        docGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        documentBorder.Child = docGrid

        ' Document Info section (with revision table)
        Dim docInfoSection = CreateDocumentInfoSection()
        ' The info block goes in row 0, at the top of the sheet.
        Grid.SetRow(docInfoSection, 0)
        docGrid.Children.Add(docInfoSection)

        ' Drawing canvas - side view (like standard engineering SPEC sheets)
        _drawingCanvas = New Canvas() With {
            .Width = 700,
            .Height = 400,
            .Background = Brushes.White,
            .Margin = New Thickness(0, 15, 0, 15),
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        ' The canvas is 700 px wide, while CreateDrawing places the drawing's centreline at x =
        ' 400.
        Grid.SetRow(_drawingCanvas, 1)
        docGrid.Children.Add(_drawingCanvas)

        ' Comprehensive spec table at bottom
        _specTable = CreateSpecTable()
        ' The spec table is built once here from the current spec. Later changes to _spec are not
        ' reflected on screen.
        Grid.SetRow(_specTable, 2)
        docGrid.Children.Add(_specTable)

        ' The window shows only what has been attached to _mainContainer at this point.
        Content = _mainContainer
    End Sub

    ''' <summary>
    ''' Creates the document info section with revision table (like the reference drawings)
    ''' </summary>
    Private Function CreateDocumentInfoSection() As Border
        ' Each call builds a new element tree. CreatePrintVisual calls this again rather than
        ' reusing the on-screen block, because a WPF element can have only one visual parent.
        Dim mainBorder = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(2),
            .Margin = New Thickness(0, 0, 0, 10)
        }

        ' Row 0 holds the title bar and row 1 holds the 4×2 info grid.
        Dim mainGrid = New Grid()
        mainGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        mainGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Header row with title
        Dim titleBorder = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(0, 0, 0, 1),
            .Background = New SolidColorBrush(Color.FromRgb(240, 240, 240)),
            .Padding = New Thickness(10, 8, 10, 8)
        }
        ' The title text is fixed and does not depend on the spec.
        Dim titleText = New TextBlock() With {
            .Text = "VOICE COIL ASSEMBLY DRAWING",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Arial"),
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        titleBorder.Child = titleText
        ' The title border draws only a bottom rule; the outer frame comes from mainBorder's 2 px
        ' border.
        Grid.SetRow(titleBorder, 0)
        mainGrid.Children.Add(titleBorder)

        ' Info fields in a 4-column grid
        Dim infoGrid = New Grid() With {
            .Margin = New Thickness(0)
        }
        ' 4 equal columns
        infoGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        ' All four columns use one star unit each, so each column gets a quarter of the width.
        infoGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        infoGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        infoGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Two auto rows hold the eight label/value cells.
        infoGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        infoGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Row 0: Customer, Project, Part Number, Date
        AddDocInfoCell(infoGrid, 0, 0, "Customer", If(String.IsNullOrEmpty(_spec.Customer), "-", _spec.Customer))
        ' Empty text fields fall back to "-", except Part Number, which shows "TBD".
        AddDocInfoCell(infoGrid, 0, 1, "Project", If(String.IsNullOrEmpty(_spec.Project), "-", _spec.Project))
        AddDocInfoCell(infoGrid, 0, 2, "Part Number", If(String.IsNullOrEmpty(_spec.PartNumber), "TBD", _spec.PartNumber))
        ' With no DrawingDate, the current local date is formatted as yyyy-MM-dd at build time.
        ' Window and printout can therefore differ if they are built on different days.
        AddDocInfoCell(infoGrid, 0, 3, "Date", If(String.IsNullOrEmpty(_spec.DrawingDate), DateTime.Now.ToString("yyyy-MM-dd"), _spec.DrawingDate))

        ' Row 1: Contact, Configuration, Drawn By, Rev
        AddDocInfoCell(infoGrid, 1, 0, "Contact", If(String.IsNullOrEmpty(_spec.CustomerContact), "-", _spec.CustomerContact))
        ' LayerType and DrawnBy are shown without any placeholder substitution.
        AddDocInfoCell(infoGrid, 1, 1, "Configuration", _spec.LayerType)
        AddDocInfoCell(infoGrid, 1, 2, "Drawn By", _spec.DrawnBy)
        ' The revision is always the literal "A", whatever the spec holds.
        AddDocInfoCell(infoGrid, 1, 3, "Rev", "A")

        ' The info grid goes in row 1, under the title bar.
        Grid.SetRow(infoGrid, 1)
        mainGrid.Children.Add(infoGrid)

        mainBorder.Child = mainGrid
        Return mainBorder
    End Function

    ''' <summary>
    ''' A cell draws only its left edge (when col &gt; 0) and its top edge (when row &gt; 0). Each
    ''' inner divider is therefore drawn once, and the outer edges come from the enclosing 2 px
    ''' border. For example, cell (0,0) has no border and cell (1,2) has left and top edges of 1.
    ''' </summary>
    Private Sub AddDocInfoCell(grid As Grid, row As Integer, col As Integer, label As String, value As String)
        Dim border = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(If(col > 0, 1, 0), If(row > 0, 1, 0), 0, 0),
            .Padding = New Thickness(6, 4, 6, 4)
        }
        ' Each cell stacks a small grey caption above a bolder value.
        Dim cellPanel = New StackPanel()
        cellPanel.Children.Add(New TextBlock() With {
            .Text = label,
            .FontSize = 8,
            .FontFamily = New FontFamily("Arial"),
            .Foreground = Brushes.Gray
        })
        cellPanel.Children.Add(New TextBlock() With {
            .Text = value,
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .FontFamily = New FontFamily("Arial")
        })
        ' The border is placed at the given row and column of the caller's grid.
        border.Child = cellPanel
        Grid.SetRow(border, row)
        Grid.SetColumn(border, col)
        grid.Children.Add(border)
    End Sub

    ''' <summary>
    ''' Lays out the on-screen drawing with a fixed centre x of 400, a vertical middle of 200 and 8
    ''' px per mm. It then delegates to DrawCrossSection and AddDimensionCallouts, which both
    ''' receive pixel values.
    ''' </summary>
    Private Sub CreateDrawing()
        _drawingCanvas.Children.Clear()

        ' SPEC-style engineering drawing - compact size with all callouts
        ' Drawing is scaled to fit a portion of the letter page
        Dim centerX As Double = 400  ' Horizontal center line of the drawing
        ' baselineY is the vertical middle of the former, not its bottom. With a 20 mm former
        ' height (160 px), the former top is 200 − 80 = 120 and its bottom is 280.
        Dim baselineY As Double = 200  ' Baseline for winding bottom
        Dim scale As Double = 8  ' pixels per mm - scaled for better view

        ' Get dimensions
        Dim coilID As Double = _spec.VCID
        ' When OD ≤ ID, the block below replaces the OD with ID + 2 × thickness + 1 mm per layer.
        ' For example, ID 25, thickness 0.1 and 2 layers give 27.2 mm. With Layers = 0 it becomes
        ' ID + 2t.
        Dim coilOD As Double = _spec.VoiceCoilOD
        Dim formerThk As Double = _spec.FormerThickness
        Dim windH As Double = _spec.WindingHeight
        Dim formerH As Double = _spec.FormerHeight

        ' coilOD must be > coilID for valid drawing
        ' If OD is unrealistically small, estimate from ID plus winding depth
        If coilOD <= coilID Then
            ' Estimate OD based on ID + formerThickness + winding build (~1mm per layer)
            coilOD = coilID + 2 * formerThk + (1.0 * _spec.Layers)
        End If

        ' Convert to pixels
        Dim formerIR As Double = (coilID / 2) * scale
        ' The former's outer radius adds the wall thickness to the bore radius. For example, ID 25
        ' mm and thickness 0.1 mm give (12.5 + 0.1) × 8 = 100.8 px, against an inner radius of 100
        ' px.
        Dim formerOR As Double = (coilID / 2 + formerThk) * scale
        Dim coilOR As Double = (coilOD / 2) * scale
        ' From here on, heights and radii are pixels, and the helpers assume they are already
        ' scaled.
        Dim windHPx As Double = windH * scale
        Dim formerHPx As Double = formerH * scale

        ' Key vertical positions from top of drawing
        ' Drawing from top - baseline is at formerH/2 from center
        Dim formerTopY As Double = baselineY - formerHPx / 2

        ' Draw the cross-section
        DrawCrossSection(centerX, formerTopY, formerIR, formerOR, coilOR, windHPx, formerHPx)

        ' Add dimension callouts with leader lines
        AddDimensionCallouts(centerX, formerTopY, formerIR, formerOR, coilOR, windHPx, formerHPx, scale)

        ' View labels
        Dim extLabel = New TextBlock() With {
            .Text = "COMBINED VIEW: Extension Exterior / Winding Cross-Section",
            .FontSize = 10,
            .FontFamily = New FontFamily("Arial"),
            .FontStyle = FontStyles.Italic
        }
        ' The view label sits 80 px below the former bottom (baselineY + formerHPx/2), below the
        ' ID and OD dimension lines at +30 and +55.
        Canvas.SetLeft(extLabel, centerX - 130)
        Canvas.SetTop(extLabel, baselineY + formerHPx / 2 + 80)
        _drawingCanvas.Children.Add(extLabel)

    End Sub

    ''' <summary>
    ''' Draws the cross-section view with collar on top of former but winding at same level as collar bottom
    ''' </summary>
    Private Sub DrawCrossSection(centerX As Double, top As Double, formerIR As Double, formerOR As Double, coilOR As Double, windH As Double, formerH As Double)
        ' Colors
        Dim formerColor = New SolidColorBrush(Color.FromRgb(180, 185, 190))  ' Gray for former
        ' AddLegend builds its swatches from these same RGB values, so a colour change must be
        ' made in both places.
        Dim collarColor = New SolidColorBrush(Color.FromRgb(210, 140, 40))   ' Gold/tan for collar
        Dim windingColor = New SolidColorBrush(Color.FromRgb(184, 115, 51))  ' Copper/brown for winding
        ' hasCollar, set next, is false for Nothing, empty or blank material and for any material
        ' containing "none" in any case. "None" and "NONE" both count as no collar.
        Dim lineColor = Brushes.Black

        ' Check if collar exists
        Dim hasCollar As Boolean = Not String.IsNullOrEmpty(_spec.CollarMaterial) AndAlso
                                   Not _spec.CollarMaterial.ToLower().Contains("none") AndAlso
                                   _spec.CollarMaterial.Trim() <> ""

        ' SPEC-style: collar is on top of former, and winding sits at collar's bottom level
        ' The "former bottom" (OD fold-down) only extends the full former, not to collar level

        ' Get former bottom fold value (typically 4mm fold on outer diameter at bottom)
        Dim formerBottomFold As Double = 4.0
        ' Any FormerBottom containing "fold" in any case, such as "OD fold", drops the 4-unit
        ' bottom strip and draws outward folds instead. The default ".5 mm" keeps the strip. The
        ' 4.0 is subtracted from pixel heights, so it is 4 px, not 4 mm.
        Dim hasFold As Boolean = _spec.FormerBottom.ToLower().Contains("fold")
        If hasFold Then
            ' If former bottom is "OD fold" it typically extends from the fold point
            formerBottomFold = 0
        End If

        ' Calculate where winding sits (at collar's bottom position)
        ' The winding cross-section height goes from collar bottom up
        ' Collar height = formerH - windH - formerBottomFold (roughly)
        Dim collarBottomOffset As Double = Math.Max(0, formerH - windH - formerBottomFold)

        ' Key y positions
        Dim collarTopY As Double = top
        ' For example, with FH 160 px, WH 80 px and no fold, the collar offset is max(0, 160 − 80
        ' − 4) = 76 px. The collar spans top to top+76, the winding top+76 to top+156, and the
        ' bottom strip top+156 to top+160, which equals formerBottomY. With a fold the offset is
        ' 80 px. When WH ≥ FH the offset clamps to 0 and the winding starts at the top.
        Dim collarBottomY As Double = top + collarBottomOffset
        Dim windingTopY As Double = collarBottomY
        Dim windingBottomY As Double = collarBottomY + windH
        ' formerBottomY positions only the centreline and its "CL" label.
        Dim formerBottomY As Double = top + formerH  ' Full former height including bottom fold

        ' Draw Collar (on top of former, from top to collar bottom)
        Dim collarHeight As Double = collarBottomOffset  ' From top to collar bottom
        ' A collar offset of 1 px or less (0.125 mm at 8 px/mm) gets no collar, no extension, no
        ' break line and no vent holes.
        If collarHeight > 1 Then  ' Only draw if there's meaningful difference from zero
            If hasCollar Then
                ' The collar spans the full former outer diameter and runs from the former top
                ' down to the winding top.
                Dim collarRect = New Rectangle() With {
                    .Width = formerOR * 2,
                    .Height = collarHeight,
                    .Fill = collarColor,
                    .Stroke = lineColor,
                    .StrokeThickness = 1
                }
                ' The collar is left-aligned at the former's outer radius, so it is centred on the
                ' centreline.
                Canvas.SetLeft(collarRect, centerX - formerOR)
                Canvas.SetTop(collarRect, collarTopY)
                _drawingCanvas.Children.Add(collarRect)

                ' Collar label
                Dim collarLabel = New TextBlock() With {
                    .Text = "Collar",
                    .FontSize = 7,
                    .FontStyle = FontStyles.Italic,
                    .Foreground = Brushes.DarkGray
                }
                ' The fixed −12 px offset only approximately centres the 7 pt "Collar" text.
                Canvas.SetLeft(collarLabel, centerX - 12)
                Canvas.SetTop(collarLabel, collarTopY + 2)
                _drawingCanvas.Children.Add(collarLabel)

                ' Draw section break marks at collar bottom (SPEC style)
                DrawSectionBreakLine(centerX - formerOR - 10, collarBottomY, centerX + formerOR + 10, collarBottomY)
            Else
                ' No collar - just extend the former directly from top down to winding top
                Dim extRect = New Rectangle() With {
                    .Width = formerOR * 2,
                    .Height = collarHeight,
                    .Fill = formerColor,
                    .Stroke = lineColor,
                    .StrokeThickness = 1
                }
                ' Without a collar, the same rectangle is drawn in former grey, shown as an
                ' exterior view of the former extension.
                Canvas.SetLeft(extRect, centerX - formerOR)
                Canvas.SetTop(extRect, collarTopY)
                _drawingCanvas.Children.Add(extRect)

                ' Draw section break marks
                DrawSectionBreakLine(centerX - formerOR - 10, collarBottomY, centerX + formerOR + 10, collarBottomY)
            End If

            ' Draw vent holes on the collar (if specified)
            If _spec.NumVentHoles > 0 AndAlso _spec.VentHoleDiameter > 0 Then
                ' Vent holes are added after the collar or extension rectangle, so they paint over
                ' it, because later Canvas children draw on top. The scale is passed as the
                ' literal 8, matching CreateDrawing.
                DrawVentHolesOnCollar(centerX, collarTopY, collarHeight, formerOR, scale:=8)
            End If
        End If

        ' Draw Former - left side (interior)
        Dim leftFormerRect = New Rectangle() With {
            .Width = formerOR - formerIR,
            .Height = windH,
            .Fill = formerColor,
            .Stroke = lineColor,
            .StrokeThickness = 1
        }
        ' The former walls are drawn only over the winding height, as a strip on each side whose
        ' width is thickness × 8. For example, 0.1 mm becomes 0.8 px.
        Canvas.SetLeft(leftFormerRect, centerX - formerOR)
        Canvas.SetTop(leftFormerRect, windingTopY)
        _drawingCanvas.Children.Add(leftFormerRect)

        ' Draw Former - right side (interior)
        Dim rightFormerRect = New Rectangle() With {
            .Width = formerOR - formerIR,
            .Height = windH,
            .Fill = formerColor,
            .Stroke = lineColor,
            .StrokeThickness = 1
        }
        ' The right wall starts at the bore radius so that it mirrors the left wall about the
        ' centreline.
        Canvas.SetLeft(rightFormerRect, centerX + formerIR)
        Canvas.SetTop(rightFormerRect, windingTopY)
        _drawingCanvas.Children.Add(rightFormerRect)

        ' Draw Winding - left side
        Dim leftWinding = New Rectangle() With {
            .Width = Math.Max(0, coilOR - formerOR),
            .Height = windH,
            .Fill = windingColor,
            .Stroke = lineColor,
            .StrokeThickness = 1
        }
        ' The winding sits outside the former wall, and its width is the radial build. For
        ' example, with OD 27.2 and ID 25 at thickness 0.1 the build is (13.6 − 12.6) × 8 = 8 px
        ' per side.
        Canvas.SetLeft(leftWinding, centerX - coilOR)
        Canvas.SetTop(leftWinding, windingTopY)
        _drawingCanvas.Children.Add(leftWinding)

        ' Draw Winding - right side
        Dim rightWinding = New Rectangle() With {
            .Width = Math.Max(0, coilOR - formerOR),
            .Height = windH,
            .Fill = windingColor,
            .Stroke = lineColor,
            .StrokeThickness = 1
        }
        ' The right winding starts at the former's outer radius, mirroring the left side.
        Canvas.SetLeft(rightWinding, centerX + formerOR)
        Canvas.SetTop(rightWinding, windingTopY)
        _drawingCanvas.Children.Add(rightWinding)

        ' Draw Former Bottom Fold (at winding bottom level, extending from former edges)
        ' This is the "former bottom" spec - typically a fold on the OD
        If formerBottomFold > 1 Then
            ' When the bottom is not "fold", the walls continue for 4 px below the winding bottom.
            Dim leftFoldRect = New Rectangle() With {
                .Width = formerOR - formerIR,
                .Height = formerBottomFold,
                .Fill = formerColor,
                .Stroke = lineColor,
                .StrokeThickness = 1
            }
            ' The fold strips start at windingBottomY, directly under the winding.
            Canvas.SetLeft(leftFoldRect, centerX - formerOR)
            Canvas.SetTop(leftFoldRect, windingBottomY)
            _drawingCanvas.Children.Add(leftFoldRect)

            Dim rightFoldRect = New Rectangle() With {
                .Width = formerOR - formerIR,
                .Height = formerBottomFold,
                .Fill = formerColor,
                .Stroke = lineColor,
                .StrokeThickness = 1
            }
            ' The right strip starts at the bore radius, matching the right wall above it.
            Canvas.SetLeft(rightFoldRect, centerX + formerIR)
            Canvas.SetTop(rightFoldRect, windingBottomY)
            _drawingCanvas.Children.Add(rightFoldRect)
        End If

        ' OD Fold extends outward at winding bottom (if former bottom is "fold")
        If hasFold Then
            ' The outward fold reaches half the winding build, so an 8 px build gives a 4 px fold.
            ' Its thickness is the wall width but never less than 2 px, so a thin wall stays
            ' visible.
            Dim odFoldDepth As Double = Math.Max(0, coilOR - formerOR) / 2  ' Fold extends partway
            Dim odFoldThickness As Double = Math.Max(formerOR - formerIR, 2)  ' Former thickness

            ' Left OD fold
            Dim leftODFold = New Rectangle() With {
                .Width = odFoldDepth,
                .Height = odFoldThickness,
                .Fill = formerColor,
                .Stroke = lineColor,
                .StrokeThickness = 0.5
            }
            ' The folds sit just outside the former OD, starting at the winding bottom and
            ' extending downward.
            Canvas.SetLeft(leftODFold, centerX - formerOR - odFoldDepth)
            Canvas.SetTop(leftODFold, windingBottomY)
            _drawingCanvas.Children.Add(leftODFold)

            ' Right OD fold
            Dim rightODFold = New Rectangle() With {
                .Width = odFoldDepth,
                .Height = odFoldThickness,
                .Fill = formerColor,
                .Stroke = lineColor,
                .StrokeThickness = 0.5
            }
            ' The right fold starts exactly at the former's outer radius.
            Canvas.SetLeft(rightODFold, centerX + formerOR)
            Canvas.SetTop(rightODFold, windingBottomY)
            _drawingCanvas.Children.Add(rightODFold)
        End If

        ' Draw vertical centerline
        Dim centerLine = New Line() With {
            .X1 = centerX,
            .Y1 = top - 10,
            .X2 = centerX,
            .Y2 = formerBottomY + 20,
            .Stroke = Brushes.Gray,
            .StrokeThickness = 1,
            .StrokeDashArray = New DoubleCollection(New Double() {4, 2})
        }
        ' The centreline runs from 10 px above the former top to 20 px below its bottom. The dash
        ' pattern is 4 on and 2 off, in units of stroke thickness.
        _drawingCanvas.Children.Add(centerLine)

        ' Center line label
        Dim clLabel = New TextBlock() With {
            .Text = "CL",
            .FontSize = 8,
            .Foreground = Brushes.Gray
        }
        ' The "CL" label sits 22 px below the former bottom, just past the centreline's end.
        Canvas.SetLeft(clLabel, centerX - 6)
        Canvas.SetTop(clLabel, formerBottomY + 22)
        _drawingCanvas.Children.Add(clLabel)

        ' Draw layer boundaries if multilayer (dotted lines within winding)
        If _spec.Layers > 1 Then
            ' The build is split evenly into layers. For example, 2 layers over an 8 px build give
            ' one boundary at formerOR + 4. The guard on Layers > 1 also prevents division by zero
            ' when Layers is 0.
            Dim layerBuildRadial As Double = (coilOR - formerOR) / _spec.Layers
            ' Layer count n draws n − 1 boundaries per side, because the outer edges are already
            ' drawn by the winding rectangles.
            For i As Integer = 1 To _spec.Layers - 1
                Dim layerRadial As Double = formerOR + i * layerBuildRadial

                ' Left side layer boundary
                Dim leftLayerLine = New Line() With {
                    .X1 = centerX - layerRadial,
                    .Y1 = windingTopY,
                    .X2 = centerX - layerRadial,
                    .Y2 = windingTopY + windH,
                    .Stroke = Brushes.DarkGray,
                    .StrokeThickness = 0.5,
                    .StrokeDashArray = New DoubleCollection(New Double() {2, 2})
                }
                ' The dotted left boundary spans the winding height only.
                _drawingCanvas.Children.Add(leftLayerLine)

                ' Right side layer boundary
                Dim rightLayerLine = New Line() With {
                    .X1 = centerX + layerRadial,
                    .Y1 = windingTopY,
                    .X2 = centerX + layerRadial,
                    .Y2 = windingTopY + windH,
                    .Stroke = Brushes.DarkGray,
                    .StrokeThickness = 0.5,
                    .StrokeDashArray = New DoubleCollection(New Double() {2, 2})
                }
                ' The right boundary mirrors the left one about the centreline.
                _drawingCanvas.Children.Add(rightLayerLine)
            Next
        End If

        ' Add view legend - mark the combined view
        AddLegend(50, top, hasCollar)
    End Sub

    ''' <summary>
    ''' Draws vent holes on the collar (top view of collar with holes)
    ''' NumVentHoles  - number of holes (typically 4)
    ''' VentHolePosition - distance from top of former to hole centers
    ''' VentHoleDiameter - diameter of each hole (typically 3.1mm)
    ''' </summary>
    Private Sub DrawVentHolesOnCollar(centerX As Double, collarTop As Double, collarH As Double, formerOR As Double, scale As Double)
        ' Calculate hole radius in pixels
        Dim holeRadiusPx As Double = (_spec.VentHoleDiameter / 2) * scale

        ' Position the holes based on VentHolePosition (distance from top of former)
        ' VentHolePosition is measured from the top of the former
        Dim holeY As Double = collarTop + (_spec.VentHolePosition * scale)

        ' Ensure holes fit within the collar
        If holeY - holeRadiusPx < collarTop Then
            ' Holes are clamped inside the collar band. For example, with collar top 120, position
            ' 0 and Ø3.1 (radius 12.4 px), the hole centre moves to 120 + 12.4 + 2 = 134.4. The
            ' position is measured from the former top, and the collar starts there.
            holeY = collarTop + holeRadiusPx + 2  ' Small margin from top
        End If
        If holeY + holeRadiusPx > collarTop + collarH Then
            ' The bottom clamp runs after the top clamp, so when the collar is shorter than the
            ' hole diameter plus 4 px, the bottom clamp decides the final position.
            holeY = collarTop + collarH - holeRadiusPx - 2  ' Small margin from bottom
        End If

        ' Position holes evenly around the collar circumference
        Dim numHoles As Integer = _spec.NumVentHoles
        ' firstHoleX is where the callout's leader line and arrow land. With zero holes it stays
        ' at centre but is never used.
        Dim firstHoleX As Double = centerX  ' Default to center

        ' Draw holes in a row (since we're looking at the former from the side)
        ' For side view of cylindrical collar, holes appear evenly spaced horizontally
        If numHoles = 1 Then
            ' Single hole at center
            DrawVentHole(centerX, holeY, holeRadiusPx)
            ' A single hole sits on the centreline.
            firstHoleX = centerX
        ElseIf numHoles = 2 Then
            ' Two holes - slightly offset on left and right sides
            Dim offset As Double = formerOR * 0.6
            ' Two holes sit at ±0.6 of the former's outer radius.
            DrawVentHole(centerX - offset, holeY, holeRadiusPx)
            DrawVentHole(centerX + offset, holeY, holeRadiusPx)
            firstHoleX = centerX - offset
        ElseIf numHoles = 3 Then
            ' Three holes - evenly spaced on left, center, right
            Dim offset As Double = formerOR * 0.5
            ' Three holes sit at −0.5, 0 and +0.5 of the former's outer radius.
            DrawVentHole(centerX - offset, holeY, holeRadiusPx)
            DrawVentHole(centerX, holeY, holeRadiusPx)
            DrawVentHole(centerX + offset, holeY, holeRadiusPx)
            firstHoleX = centerX - offset
        ElseIf numHoles >= 4 Then
            ' Four holes - evenly spaced across the visible front of former
            Dim offset As Double = formerOR * 1.6 / 3  ' Spread between ±0.8 of former radius
            ' Four positions at ±0.5 and ±1.5 of the offset equal ±0.267 and ±0.8 of the outer
            ' radius. For example, a 100.8 px radius gives holes at ±26.9 and ±80.6 px. Counts
            ' above 4 still draw exactly these four.
            DrawVentHole(centerX - offset * 1.5, holeY, holeRadiusPx)
            DrawVentHole(centerX - offset * 0.5, holeY, holeRadiusPx)
            DrawVentHole(centerX + offset * 0.5, holeY, holeRadiusPx)
            DrawVentHole(centerX + offset * 1.5, holeY, holeRadiusPx)
            ' The leader targets the leftmost of the four holes.
            firstHoleX = centerX - offset * 1.5
        End If

        ' Add callout for vent holes
        ' VentHolePosition is the distance from top of former to hole center
        If numHoles > 0 Then
            ' For example, 4 holes of Ø3.1 at position 5 give "4X Ø3.1 VENT HOLE @ 5.0mm FROM
            ' TOP". F1 formatting follows the current culture, so some locales show a decimal
            ' comma.
            Dim ventLabel As String = CStr(numHoles) & "X Ø" & _spec.VentHoleDiameter.ToString("F1") & " VENT HOLE"
            ' The position suffix is added only when the position is above zero.
            If _spec.VentHolePosition > 0 Then
                ventLabel &= " @ " & _spec.VentHolePosition.ToString("F1") & "mm FROM TOP"
            End If

            ' Position callout above the collar with enough clearance to avoid lines
            Dim calloutY As Double = collarTop - 25
            ' The callout box sits 25 px above the former top, starting 60 px left of centre
            ' whatever its text width.
            Dim calloutX As Double = centerX - 60  ' Centered above the collar

            ' Create callout box
            Dim calloutBox = New Border() With {
                .Background = Brushes.White,
                .BorderBrush = Brushes.Black,
                .BorderThickness = New Thickness(0.5),
                .Padding = New Thickness(3, 1, 3, 1)
            }
            ' The 8 pt semibold Arial text is placed inside the white-backed bordered box.
            Dim calloutText = New TextBlock() With {
                .Text = ventLabel,
                .FontSize = 8,
                .FontFamily = New FontFamily("Arial"),
                .FontWeight = FontWeights.SemiBold
            }
            calloutBox.Child = calloutText
            Canvas.SetLeft(calloutBox, calloutX)
            Canvas.SetTop(calloutBox, calloutY)
            ' The callout box is added to the canvas after the collar, so it paints over it.
            _drawingCanvas.Children.Add(calloutBox)

            ' Draw leader line from callout to collar with arrow at collar
            Dim leaderLine = New Line() With {
                .X1 = firstHoleX,
                .Y1 = calloutY + 15,
                .X2 = firstHoleX,
                .Y2 = holeY - holeRadiusPx - 3,
                .Stroke = Brushes.Black,
                .StrokeThickness = 0.75
            }
            ' The vertical leader runs from 15 px below the callout's top edge down to 3 px above
            ' the hole's upper edge, at firstHoleX.
            _drawingCanvas.Children.Add(leaderLine)

            ' Small arrowhead at top of collar
            Dim arrowheadHead = New Polygon()
            ' The arrow tip is 2 px above the hole edge, and its base is 5 px higher and 6 px
            ' wide, so it points down onto the hole.
            arrowheadHead.Points = New PointCollection(New Point() {
                New Point(firstHoleX, holeY - holeRadiusPx - 2),
                New Point(firstHoleX - 3, holeY - holeRadiusPx - 7),
                New Point(firstHoleX + 3, holeY - holeRadiusPx - 7)
            })
            arrowheadHead.Fill = Brushes.Black
            ' The arrowhead is filled solid black.
            _drawingCanvas.Children.Add(arrowheadHead)

            ' Add final position note if there are more than 4 holes shown
            If numHoles > 4 Then
                ' When more than four holes are specified, a small note states that only four are
                ' drawn.
                Dim noteText = New TextBlock() With {
                    .Text = "(showing 4 of " & CStr(numHoles) & ")",
                    .FontSize = 6,
                    .FontStyle = FontStyles.Italic,
                    .Foreground = Brushes.DarkGray
                }
                ' The note sits 5 px outside the former's right edge, roughly level with the hole
                ' row.
                Canvas.SetLeft(noteText, centerX + formerOR + 5)
                Canvas.SetTop(noteText, holeY - 5)
                _drawingCanvas.Children.Add(noteText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a single vent hole as a circle with crosshairs (center marks)
    ''' </summary>
    Private Sub DrawVentHole(x As Double, y As Double, radius As Double)
        ' Draw the hole circle (white with black outline)
        Dim holeCircle = New Ellipse() With {
            .Width = radius * 2,
            .Height = radius * 2,
            .Fill = Brushes.White,
            .Stroke = Brushes.Black,
            .StrokeThickness = 0.75
        }
        ' Ellipse position is its bounding-box corner, so the radius is subtracted to centre the
        ' hole on (x, y).
        Canvas.SetLeft(holeCircle, x - radius)
        Canvas.SetTop(holeCircle, y - radius)
        _drawingCanvas.Children.Add(holeCircle)

        ' Draw small crosshair at center
        Dim crossSize As Double = radius * 0.6
        ' The crosshair arms reach 0.6 of the radius, so they stay inside the circle.
        Dim hLine = New Line() With {
            .X1 = x - crossSize,
            .Y1 = y,
            .X2 = x + crossSize,
            .Y2 = y,
            .Stroke = Brushes.Gray,
            .StrokeThickness = 0.3
        }
        ' The horizontal crosshair arm is added first.
        _drawingCanvas.Children.Add(hLine)

        ' The vertical arm crosses the horizontal one at the hole centre.
        Dim vLine = New Line() With {
            .X1 = x,
            .Y1 = y - crossSize,
            .X2 = x,
            .Y2 = y + crossSize,
            .Stroke = Brushes.Gray,
            .StrokeThickness = 0.3
        }
        ' The crosshair lines are drawn after the circle, so they sit on top of the white fill.
        _drawingCanvas.Children.Add(vLine)
    End Sub

    ''' <summary>
    ''' Draws section break marks at the collar bottom and winding top (SPEC style)
    ''' Shows that the collar bottom is at the same level as winding top
    ''' </summary>
    Private Sub DrawSectionBreakLine(x1 As Double, y As Double, x2 As Double, y2 As Double)
        ' Draw a zigzag/broken line pattern to indicate section break
        ' This is the standard "break line" used in engineering (like dash-dot with wiggles)
        Dim path = New System.Windows.Shapes.Path()
        ' The zigzag is drawn along y only. The path is one open figure starting at (x1, y).
        Dim geometry = New PathGeometry()
        Dim figure = New PathFigure()
        Dim startPoint = New System.Windows.Point(x1, y)
        figure.StartPoint = startPoint

        ' Create a zigzag pattern for break indication
        Dim numZigs As Integer = 8
        ' Eight equal segments span x1 to x2. For example, with an outer radius of 100.8 the span
        ' is 221.6 px, giving 27.7 px per segment.
        Dim segmentWidth As Double = (x2 - x1) / numZigs
        Dim zigHeight As Double = 3.0

        For i As Integer = 0 To numZigs - 1
            Dim segmentStart = x1 + i * segmentWidth
            Dim segmentMid = segmentStart + segmentWidth / 2
            Dim segmentEnd = segmentStart + segmentWidth

            ' Zig up then down to create zigzag
            figure.Segments.Add(New LineSegment(New System.Windows.Point(segmentMid, y - zigHeight), True))
            figure.Segments.Add(New LineSegment(New System.Windows.Point(segmentEnd, y), True))
        Next

        ' The figure is wrapped in a geometry and assigned to the Path so it can be stroked.
        geometry.Figures.Add(figure)
        path.Data = geometry
        path.Stroke = Brushes.Black
        path.StrokeThickness = 0.75
        ' The zigzag has no fill and is stroked at 0.75 px.
        _drawingCanvas.Children.Add(path)
    End Sub

    ''' <summary>
    ''' The legend's top-left corner is placed at (x, y). The cross-section passes the former top as
    ''' y, so the legend sits level with the collar. The collar swatch appears only when hasCollar
    ''' is true.
    ''' </summary>
    Private Sub AddLegend(x As Double, y As Double, Optional hasCollar As Boolean = True)
        Dim legendBorder = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(1),
            .Background = Brushes.White,
            .Padding = New Thickness(5)
        }

        ' The legend entries stack vertically in this panel.
        Dim legendPanel = New StackPanel()
        legendPanel.Children.Add(New TextBlock() With {
            .Text = "LEGEND",
            .FontSize = 9,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 3)
        })

        ' Collar entry - only if collar exists
        If hasCollar Then
            Dim collarEntry = New StackPanel() With {.Orientation = Orientation.Horizontal}
            ' The collar, former and winding captions all take their materials from the spec.
            collarEntry.Children.Add(New Rectangle() With {.Width = 15, .Height = 10, .Fill = New SolidColorBrush(Color.FromRgb(210, 140, 40)), .Stroke = Brushes.Black, .StrokeThickness = 0.5, .Margin = New Thickness(0, 0, 5, 0)})
            collarEntry.Children.Add(New TextBlock() With {.Text = "Collar (" & _spec.CollarMaterial & ")", .FontSize = 8})
            legendPanel.Children.Add(collarEntry)
        End If

        ' The former swatch uses the same grey as the former rectangles.
        Dim formerEntry = New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 0)}
        formerEntry.Children.Add(New Rectangle() With {.Width = 15, .Height = 10, .Fill = New SolidColorBrush(Color.FromRgb(180, 185, 190)), .Stroke = Brushes.Black, .StrokeThickness = 0.5, .Margin = New Thickness(0, 0, 5, 0)})
        formerEntry.Children.Add(New TextBlock() With {.Text = "Former (" & _spec.FormerMaterial & ")", .FontSize = 8})
        legendPanel.Children.Add(formerEntry)

        Dim windingEntry = New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 0)}
        ' The winding swatch uses the same copper RGB as the winding rectangles.
        windingEntry.Children.Add(New Rectangle() With {.Width = 15, .Height = 10, .Fill = New SolidColorBrush(Color.FromRgb(184, 115, 51)), .Stroke = Brushes.Black, .StrokeThickness = 0.5, .Margin = New Thickness(0, 0, 5, 0)})
        windingEntry.Children.Add(New TextBlock() With {.Text = "Winding (" & _spec.WireMaterial & ")", .FontSize = 8})
        legendPanel.Children.Add(windingEntry)

        ' A Separator divides the colour key from the view notes.
        Dim notesLabel = New Separator() With {.Margin = New Thickness(0, 4, 0, 4)}
        legendPanel.Children.Add(notesLabel)

        legendPanel.Children.Add(New TextBlock() With {
            .Text = "VIEW NOTES:",
            .FontSize = 7,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 2)
        })
        legendPanel.Children.Add(New TextBlock() With {
            .Text = "Extension: Exterior view",
            .FontSize = 7,
            .Foreground = Brushes.DarkGray
        })
        legendPanel.Children.Add(New TextBlock() With {
            .Text = "Winding: Cross-section",
            .FontSize = 7,
            .Foreground = Brushes.DarkGray
        })

        ' The legend is added last, so it paints over any shapes beneath it.
        legendBorder.Child = legendPanel
        Canvas.SetLeft(legendBorder, x)
        Canvas.SetTop(legendBorder, y)
        _drawingCanvas.Children.Add(legendBorder)
    End Sub

    ''' <summary>
    ''' Adds all dimension callouts with leader lines in the SPEC style
    ''' Must match the winding/collar positions from DrawCrossSection
    ''' </summary>
    Private Sub AddDimensionCallouts(centerX As Double, top As Double, formerIR As Double, formerOR As Double, coilOR As Double, windH As Double, formerH As Double, scale As Double)
        ' Check if collar exists
        Dim hasCollar As Boolean = Not String.IsNullOrEmpty(_spec.CollarMaterial) AndAlso
                                   Not _spec.CollarMaterial.ToLower().Contains("none") AndAlso
                                   _spec.CollarMaterial.Trim() <> ""

        ' Calculate vertical positions - must match DrawCrossSection
        ' Winding sits at collar's bottom level (same level as collar bottom)
        ' The former bottom fold extends down from the winding bottom
        Dim formerBottomFold As Double = 4.0
        ' The fold test, the 4 px strip and the collar offset here repeat DrawCrossSection's logic
        ' so that the dimension lines meet the drawn edges. Change both places together.
        If _spec.FormerBottom.ToLower().Contains("fold") Then
            formerBottomFold = 0
        End If
        Dim collarBottomOffset As Double = Math.Max(0, formerH - windH - formerBottomFold)

        ' The collar bottom and the winding top are the same y coordinate.
        Dim collarBottomY As Double = top + collarBottomOffset  ' Collar bottom = winding top
        Dim windingTopY As Double = collarBottomY
        ' The winding bottom closes the WH dimension. The ID and OD dimensions that follow sit 30
        ' and 55 px below the former bottom. The OD spans the drawn radius, which may be
        ' estimated, while its text prints the spec's VoiceCoilOD.
        Dim windingBottomY As Double = collarBottomY + windH

        ' ID dimension - below former
        AddHorizontalDimension(centerX - formerIR, centerX + formerIR, top + formerH + 30, "ID: " & _spec.VCID.ToString("F2") & " mm " & _spec.IDTolerance)

        ' OD dimension - below the ID dimension
        AddHorizontalDimension(centerX - coilOR, centerX + coilOR, top + formerH + 55, "OD: " & _spec.VoiceCoilOD.ToString("F2") & " mm")

        ' Winding Height callout - from winding top to winding bottom
        AddVerticalDimension(centerX + coilOR + 30, windingTopY, windingBottomY, "WH: " & _spec.WindingHeight.ToString("F2") & " mm")

        ' Former Height callout - full former height from top to former bottom
        AddVerticalDimension(centerX + coilOR + 70, top, top + formerH, "FH: " & _spec.FormerHeight.ToString("F2") & " mm")

        ' Collar height callout (if collar exists and has meaningful height above winding top)
        If collarBottomOffset > 5 Then
            ' The collar or extension dimension appears only when the offset exceeds 5 px (0.625
            ' mm). It is labelled "Collar" or "Ext" using the same hasCollar test as the drawing.
            Dim extLabel As String = If(hasCollar, "Collar", "Ext")
            ' Collar height = drawn collar span converted back to mm
            Dim collarH As Double = collarBottomOffset / scale
            ' The label text is the drawn span divided by the scale. For example, FH 20 and WH 10
            ' give a 76 px span without a fold, which is "9.5 mm" at 8 px/mm.
            AddVerticalDimension(centerX - coilOR - 30, top, top + collarBottomOffset, extLabel & ": " & collarH.ToString("F1") & " mm")
        End If

        ' Former thickness callout
        If _spec.FormerThickness > 0 Then
            ' The "t=" label starts 60 px left of the former's outer edge and is centred on the
            ' winding height. The callout helper starts its leader 30 px right of this point.
            Dim labelX As Double = centerX - formerOR - 60
            Dim labelY As Double = windingTopY + windH / 2
            ' The leader ends at the middle of the left wall, halfway between the inner and outer
            ' radius.
            AddCalloutWithLeader(labelX, labelY, centerX - (formerIR + formerOR) / 2, labelY, "t=" & _spec.FormerThickness.ToString("F2"))
        End If
    End Sub

    ''' <summary>
    ''' Extension lines run from 15 px above to 5 px below the dimension line. Arrow tips sit on x1
    ''' and x2, pointing outward toward the extension lines.
    ''' </summary>
    Private Sub AddHorizontalDimension(x1 As Double, x2 As Double, y As Double, text As String)
        ' Extension lines
        Dim ext1 = New Line() With {.X1 = x1, .Y1 = y - 15, .X2 = x1, .Y2 = y + 5, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The left extension line sits at x1.
        _drawingCanvas.Children.Add(ext1)
        Dim ext2 = New Line() With {.X1 = x2, .Y1 = y - 15, .X2 = x2, .Y2 = y + 5, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The right extension line sits at x2.
        _drawingCanvas.Children.Add(ext2)

        ' Dimension line
        Dim dimLine = New Line() With {.X1 = x1, .Y1 = y, .X2 = x2, .Y2 = y, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The horizontal dimension line joins the two extension lines at height y.
        _drawingCanvas.Children.Add(dimLine)

        ' Arrowheads
        AddArrowHead(x1, y, True, True)
        ' Passing false points this arrowhead right, so its tip sits on x2.
        AddArrowHead(x2, y, True, False)

        ' Label
        Dim label = New TextBlock() With {
            .Text = text,
            .FontSize = 9,
            .FontFamily = New FontFamily("Arial"),
            .Background = Brushes.White
        }
        ' The label's left edge is about 30 px left of the span midpoint, which only roughly
        ' centres it. Its white background blanks out the dimension line behind the text.
        Canvas.SetLeft(label, (x1 + x2) / 2 - 30)
        Canvas.SetTop(label, y - 12)
        _drawingCanvas.Children.Add(label)
    End Sub

    ''' <summary>
    ''' Extension lines run from 15 px left to 5 px right of the dimension line. The arrowheads
    ''' point up at y1 and down at y2.
    ''' </summary>
    Private Sub AddVerticalDimension(x As Double, y1 As Double, y2 As Double, text As String)
        ' Extension lines
        Dim ext1 = New Line() With {.X1 = x - 15, .Y1 = y1, .X2 = x + 5, .Y2 = y1, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The upper extension line sits at y1.
        _drawingCanvas.Children.Add(ext1)
        Dim ext2 = New Line() With {.X1 = x - 15, .Y1 = y2, .X2 = x + 5, .Y2 = y2, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The lower extension line sits at y2.
        _drawingCanvas.Children.Add(ext2)

        ' Dimension line
        Dim dimLine = New Line() With {.X1 = x, .Y1 = y1, .X2 = x, .Y2 = y2, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        ' The vertical dimension line joins the two extension lines at x.
        _drawingCanvas.Children.Add(dimLine)

        ' Arrowheads
        AddArrowHead(x, y1, False, True)
        ' Passing false points this arrowhead down, so its tip sits on y2.
        AddArrowHead(x, y2, False, False)

        ' Label
        Dim label = New TextBlock() With {
            .Text = text,
            .FontSize = 9,
            .FontFamily = New FontFamily("Arial"),
            .Background = Brushes.White,
            .RenderTransform = New RotateTransform(-90)
        }
        ' The RenderTransform rotates about the label's top-left corner and does not affect
        ' layout. The text therefore reads bottom-to-top, running upward from a point 20 px below
        ' the span midpoint.
        Canvas.SetLeft(label, x + 5)
        Canvas.SetTop(label, (y1 + y2) / 2 + 20)
        _drawingCanvas.Children.Add(label)
    End Sub

    ''' <summary>
    ''' Draws a filled triangle with its tip exactly at (x, y), 6 px long and 6 px wide. For
    ''' vertical arrows, pointLeft = True means the tip points up, toward smaller y.
    ''' </summary>
    Private Sub AddArrowHead(x As Double, y As Double, horizontal As Boolean, pointLeft As Boolean)
        Dim arrowSize As Double = 6
        Dim arrowHead = New Polygon() With {
            .Fill = Brushes.Black,
            .Stroke = Brushes.Black,
            .StrokeThickness = 0.5
        }

        If horizontal Then
            If pointLeft Then
                ' The tip is at x and the base is 6 px to the right, so the arrow points left.
                arrowHead.Points = New PointCollection(New Point() {
                    New Point(x, y),
                    New Point(x + arrowSize, y - arrowSize / 2),
                    New Point(x + arrowSize, y + arrowSize / 2)
                })
            Else
                ' The tip is at x and the base is 6 px to the left, so the arrow points right.
                arrowHead.Points = New PointCollection(New Point() {
                    New Point(x, y),
                    New Point(x - arrowSize, y - arrowSize / 2),
                    New Point(x - arrowSize, y + arrowSize / 2)
                })
            End If
        Else
            If pointLeft Then
                ' The base is 6 px below the tip, so the arrow points up.
                arrowHead.Points = New PointCollection(New Point() {
                    New Point(x, y),
                    New Point(x - arrowSize / 2, y + arrowSize),
                    New Point(x + arrowSize / 2, y + arrowSize)
                })
            Else
                ' The base is 6 px above the tip, so the arrow points down.
                arrowHead.Points = New PointCollection(New Point() {
                    New Point(x, y),
                    New Point(x - arrowSize / 2, y - arrowSize),
                    New Point(x + arrowSize / 2, y - arrowSize)
                })
            End If
        End If
        ' Each call adds its own new Polygon to the current canvas.
        _drawingCanvas.Children.Add(arrowHead)
    End Sub

    ''' <summary>
    ''' The leader starts 30 px right of the text's left edge, at the text's y, and runs straight to
    ''' the target. The text is drawn afterwards with no background, so it sits over the leader's
    ''' start.
    ''' </summary>
    Private Sub AddCalloutWithLeader(textX As Double, textY As Double, targetX As Double, targetY As Double, text As String)
        ' Leader line
        Dim leader = New Line() With {.X1 = textX + 30, .Y1 = textY, .X2 = targetX, .Y2 = targetY, .Stroke = Brushes.Black, .StrokeThickness = 0.5}
        _drawingCanvas.Children.Add(leader)

        ' Callout text
        Dim callout = New TextBlock() With {
            .Text = text,
            .FontSize = 8,
            .FontFamily = New FontFamily("Arial")
        }
        ' The text's top is placed 6 px above textY, roughly centring the 8 pt label on the
        ' leader.
        Canvas.SetLeft(callout, textX)
        Canvas.SetTop(callout, textY - 6)
        _drawingCanvas.Children.Add(callout)
    End Sub

    ''' <summary>
    ''' Six fixed columns alternate 110 px label and 90 px value widths, 600 px in total. The row
    ''' variable must always equal the number of RowDefinitions, because each helper appends exactly
    ''' one before placing its cells at that index.
    ''' </summary>
    Private Function CreateSpecTable() As Border
        Dim tableBorder = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(2),
            .Margin = New Thickness(0, 10, 0, 10)
        }

        Dim grid = New Grid()
        ' 6 columns for the table
        For i As Integer = 0 To 5
            ' Even-numbered columns (0, 2, 4) hold labels and get the wider 110 px.
            grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = If(i Mod 2 = 0, New GridLength(110), New GridLength(90))})
        Next

        ' Rows are assigned in the order the sections are added below.
        Dim row As Integer = 0

        ' Title
        AddTableHeader(grid, row, "VOICE COIL SPECIFICATIONS")
        row += 1

        ' Physical Dimensions Section
        AddSectionHeader(grid, row, "PHYSICAL DIMENSIONS")
        row += 1

        ' The "ID Tolerance" cell reads DimTolerance. IDTolerance appears only in the drawing's ID
        ' dimension label.
        AddTableRow(grid, row, "Inner Diameter (ID)", _spec.VCID.ToString("F2") & " mm", "ID Tolerance", _spec.DimTolerance, "OD", _spec.VoiceCoilOD.ToString("F2") & " mm")
        row += 1
        AddTableRow(grid, row, "Winding Height", _spec.WindingHeight.ToString("F2") & " mm", "Former Height", _spec.FormerHeight.ToString("F2") & " mm", "Former Thk", _spec.FormerThickness.ToString("F2") & " mm")
        row += 1
        ' The same DimTolerance string fills all three tolerance-style cells in this row.
        AddTableRow(grid, row, "Former Bottom", _spec.FormerBottom, "Dim Tolerance", _spec.DimTolerance, "OD Tolerance", _spec.DimTolerance)
        row += 1

        ' Electrical Specifications Section
        AddSectionHeader(grid, row, "ELECTRICAL SPECIFICATIONS")
        row += 1

        ' Turns is printed with F0, rounding to a whole number.
        AddTableRow(grid, row, "DC Resistance", _spec.DCR.ToString("F2") & " Ω", "DCR Tolerance", _spec.DCRTolerance, "Turns", _spec.Turns.ToString("F0"))
        row += 1

        ' Layers uses the integer's default ToString. LayerType is shown as is.
        AddTableRow(grid, row, "DCR Range", _spec.DCRMin.ToString("F2") & " - " & _spec.DCRMax.ToString("F2") & " Ω", "Layer Config", _spec.LayerType, "Layers", _spec.Layers.ToString())
        row += 1

        ' Wire Specifications Section
        AddSectionHeader(grid, row, "WIRE SPECIFICATIONS")
        row += 1

        ' " mm" is appended to WireGauge whatever the gauge text already contains.
        AddTableRow(grid, row, "Wire Gauge", _spec.WireGauge & " mm", "Material", _spec.WireMaterial, "Shape", _spec.WireShape)
        row += 1
        ' Empty label/value pairs still create bordered cells, so every row fills all six columns.
        AddTableRow(grid, row, "Insulation", _spec.WireInsulation, "Wire Length", _spec.WireLength.ToString("F2") & " m", "", "")
        row += 1

        ' Former Specifications Section
        AddSectionHeader(grid, row, "FORMER SPECIFICATIONS")
        row += 1

        ' An empty or Nothing former part number shows "N/A".
        AddTableRow(grid, row, "Material", _spec.FormerMaterial, "Part Number", If(String.IsNullOrEmpty(_spec.FormerPartNumber), "N/A", _spec.FormerPartNumber), "", "")
        row += 1

        ' Collar Specifications Section
        If Not String.IsNullOrEmpty(_spec.CollarMaterial) AndAlso
           Not _spec.CollarMaterial.ToLower().Contains("none") AndAlso
           _spec.CollarMaterial.Trim() <> "" AndAlso _spec.CollarHeight > 0 Then
            ' This test uses the same collar check as the drawing and also requires
            ' CollarHeight > 0.
            AddSectionHeader(grid, row, "COLLAR SPECIFICATIONS")
            row += 1

            ' Collar weight is printed with three decimals.
            AddTableRow(grid, row, "Material", _spec.CollarMaterial, "Height", _spec.CollarHeight.ToString("F2") & " mm", "Weight", _spec.CollarWeight.ToString("F3") & " g")
            row += 1
        End If

        ' Vent Holes Specifications Section (if any)
        If _spec.NumVentHoles > 0 Then
            ' The vent section depends only on the hole count, so a zero diameter still lists the
            ' holes here.
            AddSectionHeader(grid, row, "VENT HOLES")
            row += 1

            AddTableRow(grid, row, "Quantity", _spec.NumVentHoles.ToString(), "Diameter", _spec.VentHoleDiameter.ToString("F2") & " mm", "Position", _spec.VentHolePosition.ToString("F2") & " mm from top")
            row += 1
        End If

        ' Winding Configuration Section
        AddSectionHeader(grid, row, "WINDING CONFIGURATION")
        row += 1

        ' Elongation is printed with F0 and a percent sign.
        AddTableRow(grid, row, "Winding Type", _spec.WindingType, "Nesting Factor", _spec.NestingFactor.ToString("F2"), "Elongation", _spec.Elongation.ToString("F0") & "%")
        row += 1

        AddTableRow(grid, row, "Lead Position", _spec.LeadWirePosition, "", "", "", "")
        row += 1

        ' Weight Section
        AddSectionHeader(grid, row, "WEIGHT")
        row += 1

        ' The weight section is the last row, so its index equals RowDefinitions.Count − 1.
        AddTableRow(grid, row, "Total Weight", _spec.CoilWeight.ToString("F2") & " g", "", "", "", "")
        row += 1

        ' Section order in the table is fixed: dimensions, electrical, wire, former, optional
        ' collar, optional vents, winding, weight.
        tableBorder.Child = grid
        Return tableBorder
    End Function

    ''' <summary>
    ''' Appends one auto row and a black banner spanning all six columns at that row index.
    ''' </summary>
    Private Sub AddTableHeader(grid As Grid, row As Integer, text As String)
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim border As New Border() With {.Background = Brushes.Black, .Padding = New Thickness(5)}
        Dim textBlock As New TextBlock() With {
            .Text = text,
            .FontSize = 12,
            .FontWeight = FontWeights.Bold,
            .Foreground = Brushes.White,
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        border.Child = textBlock
        Grid.SetRow(border, row)
        ' Without the span, the banner would occupy only column 0.
        Grid.SetColumnSpan(border, 6)
        grid.Children.Add(border)
    End Sub

    ''' <summary>
    ''' Appends one auto row holding a grey banner with top and bottom rules, spanning all six
    ''' columns.
    ''' </summary>
    Private Sub AddSectionHeader(grid As Grid, row As Integer, text As String)
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim border As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(200, 200, 200)),
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(0, 1, 0, 1),
            .Padding = New Thickness(5, 2, 5, 2)
        }
        Dim textBlock As New TextBlock() With {
            .Text = text,
            .FontSize = 10,
            .FontWeight = FontWeights.Bold
        }
        border.Child = textBlock
        Grid.SetRow(border, row)
        Grid.SetColumnSpan(border, 6)
        grid.Children.Add(border)
    End Sub

    ''' <summary>
    ''' Appends one row holding three label/value pairs in columns 0 to 5, with the labels shaded.
    ''' </summary>
    Private Sub AddTableRow(grid As Grid, row As Integer, label1 As String, value1 As String, label2 As String, value2 As String, label3 As String, value3 As String)
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        AddTableCell(grid, row, 0, label1, True)
        AddTableCell(grid, row, 1, value1, False)
        AddTableCell(grid, row, 2, label2, True)
        AddTableCell(grid, row, 3, value2, False)
        AddTableCell(grid, row, 4, label3, True)
        AddTableCell(grid, row, 5, value3, False)
    End Sub

    ''' <summary>
    ''' Each cell has its own 0.5 px grey border, so neighbouring cells add up to 1 px shared lines.
    ''' </summary>
    Private Sub AddTableCell(grid As Grid, row As Integer, col As Integer, text As String, isLabel As Boolean)
        Dim border As New Border() With {
            .BorderBrush = Brushes.Gray,
            .BorderThickness = New Thickness(0.5),
            .Padding = New Thickness(3, 2, 3, 2),
            .Background = If(isLabel, New SolidColorBrush(Color.FromRgb(240, 240, 240)), Brushes.White)
        }
        Dim textBlock As New TextBlock() With {
            .Text = text,
            .FontSize = 9,
            .FontWeight = If(isLabel, FontWeights.SemiBold, FontWeights.Normal)
        }
        border.Child = textBlock
        Grid.SetRow(border, row)
        Grid.SetColumn(border, col)
        grid.Children.Add(border)
    End Sub

    ''' <summary>
    ''' CreatePrintVisual adds this block to the printed, exported and copied output. The on-screen
    ''' sheet built in InitializeWindow does not include it.
    ''' </summary>
    Private Function CreateNotesSection() As Border
        Dim notesBorder = New Border() With {
            .BorderBrush = Brushes.Black,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(10),
            .Margin = New Thickness(0, 10, 0, 0)
        }

        Dim panel = New StackPanel()
        panel.Children.Add(New TextBlock() With {
            .Text = "NOTES:",
            .FontSize = 10,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 5)
        })

        ' Only note 5 depends on the spec: LeadWireLength rounded with F0, plus LeadAttachment.
        Dim notes As New List(Of String) From {
            "1. All dimensions in millimeters unless otherwise noted.",
            "2. DCR measured at 20°C (68°F).",
            "3. Wind coil wet unless otherwise specified.",
            "4. Inspect for shorts between layers and to former.",
            "5. Lead wires to be " & _spec.LeadWireLength.ToString("F0") & "mm minimum, " & _spec.LeadAttachment & ".",
            "6. Mark coil polarity clearly.",
            "7. Generated by FenneLio Speaker Design Software."
        }

        ' Each note becomes its own indented 9 pt line.
        For Each note In notes
            panel.Children.Add(New TextBlock() With {
                .Text = note,
                .FontSize = 9,
                .Margin = New Thickness(10, 1, 0, 1)
            })
        Next

        notesBorder.Child = panel
        Return notesBorder
    End Function

    ''' <summary>
    ''' Saves an XPS file. The suggested file name is "VoiceCoil_" plus the part number, or
    ''' "Drawing" when no part number is set.
    ''' </summary>
    Private Sub ExportPDF_Click(sender As Object, e As RoutedEventArgs)
        Dim saveDialog As New Microsoft.Win32.SaveFileDialog() With {
            .Filter = "XPS Documents|*.xps|All Files|*.*",
            .DefaultExt = ".xps",
            .FileName = "VoiceCoil_" & If(String.IsNullOrEmpty(_spec.PartNumber), "Drawing", _spec.PartNumber)
        }

        ' ShowDialog returns a nullable Boolean. Comparing it with True treats cancel and Nothing
        ' alike.
        If saveDialog.ShowDialog() = True Then
            Try
                ' A fresh element tree is built for export, separate from the on-screen sheet.
                Dim printVisual = CreatePrintVisual()
                printVisual.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                printVisual.Arrange(New Rect(printVisual.DesiredSize))
                Dim doc As New Xps.Packaging.XpsDocument(saveDialog.FileName, IO.FileAccess.Write)
                Dim writer = Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(doc)
                ' The writer outputs the visual as one fixed page of the XPS package.
                writer.Write(CType(printVisual, System.Windows.Media.Visual))
                ' Closing the document finishes writing the package to disk.
                doc.Close()
                MessageBox.Show("Drawing exported to:" & vbCrLf & saveDialog.FileName & vbCrLf & vbCrLf & "Note: You can convert XPS to PDF using Microsoft Print to PDF or online converters.", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                ' Any failure while building or writing is reported in a message box rather than
                ' thrown.
                MessageBox.Show("Error exporting: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The print visual is built only after the dialog is confirmed, so a cancel builds nothing.
    ''' Failures are shown in a message box.
    ''' </summary>
    Private Sub Print_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim printDialog As New PrintDialog()
            If printDialog.ShowDialog() = True Then
                Dim printVisual = CreatePrintVisual()
                printVisual.Measure(New Size(printDialog.PrintableAreaWidth, printDialog.PrintableAreaHeight))
                printVisual.Arrange(New Rect(New Size(printDialog.PrintableAreaWidth, printDialog.PrintableAreaHeight)))
                ' PrintVisual sends the element as a single page titled "Voice Coil Drawing".
                printDialog.PrintVisual(printVisual, "Voice Coil Drawing")
            End If
        Catch ex As Exception
            MessageBox.Show("Error printing: " & ex.Message, "Print Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a fresh sheet to an 850×1100 bitmap at 96 DPI and places it on the clipboard as an
    ''' image.
    ''' </summary>
    Private Sub CopyToClipboard_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim printVisual = CreatePrintVisual()
            ' Size for letter at 96 DPI
            printVisual.Measure(New Size(850, 1100))
            ' The new tree is not hosted in any window, so it has no size until Measure and
            ' Arrange run. Without them the render would be blank.
            printVisual.Arrange(New Rect(0, 0, 850, 1100))

            ' Pbgra32 uses premultiplied alpha, which is the format RenderTargetBitmap requires.
            Dim renderBitmap = New RenderTargetBitmap(850, 1100, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
            renderBitmap.Render(CType(printVisual, System.Windows.Media.Visual))

            ' The same rendered bitmap is handed to the clipboard as an image.
            Clipboard.SetImage(renderBitmap)
            MessageBox.Show("Drawing copied to clipboard.", "Copy Complete", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error copying: " & ex.Message, "Copy Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds all-new elements in page order (info, drawing, table, notes), because the on-screen
    ''' elements already have parents and cannot be placed in a second tree.
    ''' </summary>
    Private Function CreatePrintVisual() As FrameworkElement
        ' Create a stacked layout for print/export - Letter size 8.5x11 inches at 96 DPI
        Dim printPanel = New StackPanel() With {
            .Background = Brushes.White,
            .Margin = New Thickness(20)
        }

        ' Document info section
        printPanel.Children.Add(CreateDocumentInfoSection())

        ' Drawing
        Dim drawingClone = New Canvas() With {
            .Width = 800,
            .Height = 400,
            .Background = Brushes.White,
            .Margin = New Thickness(0, 10, 0, 10)
        }
        ' The print canvas is 800 px wide, so the fixed centre x of 400 lands in its middle.
        CreateDrawingOnCanvas(drawingClone)
        printPanel.Children.Add(drawingClone)

        ' Spec table
        printPanel.Children.Add(CreateSpecTable())

        ' Notes
        printPanel.Children.Add(CreateNotesSection())

        ' The StackPanel's 20 px margin surrounds the whole printed page content.
        Return printPanel
    End Function

    ''' <summary>
    ''' Repeats CreateDrawing's geometry, including the OD estimate, but does not clear the target
    ''' canvas and does not add the italic view label.
    ''' </summary>
    Private Sub CreateDrawingOnCanvas(canvas As Canvas)
        ' Same SPEC-style drawing but draws on a provided canvas
        Dim centerX As Double = 400
        Dim baselineY As Double = 200
        Dim scale As Double = 8

        Dim coilID As Double = _spec.VCID
        Dim coilOD As Double = _spec.VoiceCoilOD
        Dim formerThk As Double = _spec.FormerThickness
        Dim windH As Double = _spec.WindingHeight
        Dim formerH As Double = _spec.FormerHeight

        ' coilOD must be > coilID for valid drawing
        If coilOD <= coilID Then
            ' Estimate OD based on ID + formerThickness + winding build (~1mm per layer)
            coilOD = coilID + 2 * formerThk + (1.0 * _spec.Layers)
        End If

        ' These are the same conversions at 8 px per mm as in CreateDrawing. For example, ID 25 mm
        ' gives a 100 px inner radius.
        Dim formerIR As Double = (coilID / 2) * scale
        Dim formerOR As Double = (coilID / 2 + formerThk) * scale
        Dim coilOR As Double = (coilOD / 2) * scale
        Dim windHPx As Double = windH * scale
        Dim formerHPx As Double = formerH * scale

        ' Key vertical positions from top of drawing
        ' Drawing from top - baseline is at formerH/2 from center
        Dim formerTopY As Double = baselineY - formerHPx / 2

        ' Draw the cross-section on the target canvas
        Dim originalCanvas = _drawingCanvas
        ' Every helper draws onto _drawingCanvas, so the field is pointed at the print canvas for
        ' the two calls below and restored right after.
        _drawingCanvas = canvas
        ' The call order matches CreateDrawing, so the dimension callouts paint over the
        ' cross-section.
        DrawCrossSection(centerX, formerTopY, formerIR, formerOR, coilOR, windHPx, formerHPx)
        AddDimensionCallouts(centerX, formerTopY, formerIR, formerOR, coilOR, windHPx, formerHPx, scale)
        ' View labels are shown in the legend, not as separate computed views
        _drawingCanvas = originalCanvas

    End Sub

End Class
