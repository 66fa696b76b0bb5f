Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    ' ── Created Tab: Voice Coil Drawing Methods ──────────────────────────────

    Private Sub GenerateVoiceCoilDrawingOnPage(designData As DesignTabData)
        ' Any exception while reading controls or drawing is caught here and reported in a message
        ' box. Nothing is rethrown, so callers continue afterwards.
        Try
            ' Builds a spec for the on-page preview only. Header fields, vent holes, lead position
            ' and tolerances are filled in GatherVoiceCoilSpec and are left unset here.
            Dim spec As New VoiceCoilDrawingWindow.VoiceCoilSpec()

            spec.VCID = GetDoubleValue(designData, "VCID", 0)
            spec.VoiceCoilOD = GetDoubleValue(designData, "VoiceCoilOD", 0)
            spec.WindingHeight = GetDoubleValue(designData, "Winding_Height", 0)
            spec.FormerHeight = GetDoubleValue(designData, "FormerHgt", 0)

            Dim formerPartNumber = GetComboText(designData, "FormerPartNumber")
            If _formerRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPartNumber) Then
                Dim former = _formerRepo.GetByPartNumber(formerPartNumber)
                If former IsNot Nothing Then
                    spec.FormerThickness = former.Thickness
                    spec.FormerMaterial = former.MaterialType
                    spec.FormerPartNumber = formerPartNumber
                End If
            End If

            Dim collarPartNumber = GetComboText(designData, "CollarPartNumber")
            spec.CollarPartNumber = collarPartNumber
            ' The collar material is the selected part number itself, or the text "None" when
            ' nothing is chosen or "None" is selected.
            spec.CollarMaterial = If(String.IsNullOrEmpty(collarPartNumber) OrElse collarPartNumber = "None", "None", collarPartNumber)
            ' The collar fills the former above the winding. For example, former 20 and winding 12
            ' give 8; a winding taller than the former gives 0. This runs before the fallback
            ' below, so a former height of 0 yields 0 here.
            spec.CollarHeight = Math.Max(0, spec.FormerHeight - spec.WindingHeight)

            spec.DCR = GetDoubleValue(designData, "DCRdisp", 0)
            spec.Turns = GetDoubleValue(designData, "CoilTurns", 0)

            spec.LayerType = GetComboText(designData, "Coil_Layer")
            ' GetLayerCount turns the layer type text into the count used by the OD fallback
            ' further down.
            spec.Layers = GetLayerCount(spec.LayerType)

            Dim wireType = GetComboText(designData, "WireType")
            Dim wireGauge As Double = GetDoubleValue(designData, "WireSize", 0)
            ' The gauge is kept as text with three decimals, so 0.2 becomes "0.200".
            spec.WireGauge = wireGauge.ToString("F3")

            If Not String.IsNullOrEmpty(wireType) Then
                ' Tests run in order, so a copper-clad type (upper-cased text containing "CCA" or
                ' "CLAD") is labelled CCA before the "AL" test is reached. An empty type leaves
                ' WireMaterial unset.
                If wireType.ToUpper().Contains("CCA") OrElse wireType.ToUpper().Contains("CLAD") Then
                    spec.WireMaterial = "CCA"
                ElseIf wireType.ToUpper().Contains("AL") Then
                    spec.WireMaterial = "Aluminum"
                Else
                    spec.WireMaterial = "Copper"
                End If
            End If

            ' The wire shape is inferred from the layer type text, not from the wire type. Any
            ' layer name containing "Flat" or "Edge" counts as ribbon.
            If spec.LayerType.Contains("Flat") OrElse spec.LayerType.Contains("Edge") Then
                spec.WireShape = "Flat/Ribbon"
            Else
                spec.WireShape = "Round"
            End If

            spec.NestingFactor = GetNestingFactorValue(designData)
            spec.Elongation = GetStretchPercentValue(designData)
            spec.WireLength = GetOutputValue(designData, "TotalWireLength")
            spec.CoilWeight = GetOutputValue(designData, "CoilTotalMass")

            If designData.Design IsNot Nothing AndAlso Not String.IsNullOrEmpty(designData.Design.DesignName) Then
                spec.PartNumber = designData.Design.DesignName
            End If

            ' Validation runs only after the spec is built. A failed check returns before the
            ' canvas, spec table or stale indicator are touched, so any earlier preview stays on
            ' screen.
            If spec.VCID <= 0 Then
                MessageBox.Show("Please enter a valid VCID on Initial Design before creating a drawing.", "Missing Data", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            If spec.WindingHeight <= 0 Then
                MessageBox.Show("Please enter a valid Winding Height on Initial Design before creating a drawing.", "Missing Data", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' Fallback former height of 1.2 × winding, so a 10 mm winding draws a 12 mm former.
            If spec.FormerHeight <= 0 Then
                spec.FormerHeight = spec.WindingHeight * 1.2
            End If
            ' When the OD is missing or not larger than the inner size, an estimate is used: inner
            ' size plus two former walls plus 0.5 per layer. For example, 25 + 2×0.1 + 2×0.5 =
            ' 26.2.
            If spec.VoiceCoilOD <= spec.VCID Then
                spec.VoiceCoilOD = spec.VCID + 2 * spec.FormerThickness + spec.Layers * 0.5
            End If

            If designData.VoiceCoilDrawingCanvas IsNot Nothing Then
                DrawVoiceCoilOnCanvas(designData.VoiceCoilDrawingCanvas, spec)
                designData.VoiceCoilDrawingCanvas.Visibility = Visibility.Visible
            End If

            If designData.VoiceCoilSpecTable IsNot Nothing Then
                PopulateSpecTable(designData.VoiceCoilSpecTable, spec)
                ' The spec table sits inside a Border that starts hidden, so the parent is
                ' revealed rather than the table.
                Dim specBorder = TryCast(designData.VoiceCoilSpecTable.Parent, Border)
                If specBorder IsNot Nothing Then specBorder.Visibility = Visibility.Visible
            End If

            ' Relies on the "Voice Coil" content Grid having a ScrollViewer as its second child.
            ' That viewer holds a StackPanel whose first child may be the placeholder text. Each
            ' step is a TryCast, so a different layout skips hiding without error.
            Dim contentGrid = TryCast(designData.ContentPanels("Voice Coil"), Grid)
            If contentGrid IsNot Nothing Then
                Dim scroller = TryCast(contentGrid.Children(1), ScrollViewer)
                If scroller IsNot Nothing Then
                    Dim mainPanel = TryCast(scroller.Content, StackPanel)
                    If mainPanel IsNot Nothing AndAlso mainPanel.Children.Count > 0 Then
                        Dim placeholder = TryCast(mainPanel.Children(0), TextBlock)
                        ' The placeholder is recognised by its text, so rewording that prompt
                        ' stops it from being hidden.
                        If placeholder IsNot Nothing AndAlso placeholder.Text.Contains("Click 'Create Drawing'") Then
                            placeholder.Visibility = Visibility.Collapsed
                        End If
                    End If
                End If
            End If

            ' MarkDesignChanged checks this timestamp to decide whether later edits should show
            ' the stale indicator. The indicator is cleared because the preview now matches the
            ' inputs.
            designData.VoiceCoilDrawingTimestamp = DateTime.Now
            If designData.VoiceCoilRefreshIndicator IsNot Nothing Then
                designData.VoiceCoilRefreshIndicator.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            MessageBox.Show("Error creating drawing: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExportVoiceCoilDrawingToPDF(designData As DesignTabData)
        ' A visible canvas is the sign that a drawing was created at least once on this page.
        If designData.VoiceCoilDrawingCanvas Is Nothing OrElse designData.VoiceCoilDrawingCanvas.Visibility <> Visibility.Visible Then
            MessageBox.Show("Please create a drawing first.", "No Drawing", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        ' Redraws the preview first so the page matches what the drawing window receives. The spec
        ' is gathered next, and the window opens only when VCID and winding height are valid.
        GenerateVoiceCoilDrawingOnPage(designData)
        Dim spec = GatherVoiceCoilSpec(designData)
        If spec IsNot Nothing AndAlso spec.VCID > 0 AndAlso spec.WindingHeight > 0 Then
            ' The window is shown modelessly and owned by the main window, so it stays in front of
            ' it and closes with it.
            Dim drawWin As New VoiceCoilDrawingWindow(spec)
            drawWin.Owner = Me
            drawWin.Show()
        End If
    End Sub

    ''' <summary>
    ''' Same as the export path, except the page preview is not redrawn first, so it may reflect
    ''' older inputs than the window does.
    ''' </summary>
    Private Sub PrintVoiceCoilDrawing(designData As DesignTabData)
        If designData.VoiceCoilDrawingCanvas Is Nothing OrElse designData.VoiceCoilDrawingCanvas.Visibility <> Visibility.Visible Then
            MessageBox.Show("Please create a drawing first.", "No Drawing", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim spec = GatherVoiceCoilSpec(designData)
        If spec IsNot Nothing Then
            Dim drawWin As New VoiceCoilDrawingWindow(spec)
            drawWin.Owner = Me
            drawWin.Show()
        End If
    End Sub

    ''' <summary>
    ''' Builds the full spec for the drawing window. It adds header text, former bottom, vent holes,
    ''' lead position and tolerances to the preview fields. Unlike the preview, the OD and turns
    ''' come from outputs, and WireMaterial is the raw trimmed wire type.
    ''' </summary>
    Private Function GatherVoiceCoilSpec(designData As DesignTabData) As VoiceCoilDrawingWindow.VoiceCoilSpec
        Dim spec As New VoiceCoilDrawingWindow.VoiceCoilSpec()

        spec.Customer = GetVCDrawText(designData, "Customer")
        spec.CustomerContact = GetVCDrawText(designData, "CustomerContact")
        spec.Project = GetVCDrawText(designData, "Project")
        spec.PartNumber = GetVCDrawText(designData, "PartNumber")
        spec.DrawingDate = GetVCDrawText(designData, "DrawingDate")
        ' A part number typed on the drawing controls wins. The design name is used only when that
        ' field is blank.
        If String.IsNullOrEmpty(spec.PartNumber) AndAlso designData.Design IsNot Nothing _
           AndAlso Not String.IsNullOrEmpty(designData.Design.DesignName) Then
            spec.PartNumber = designData.Design.DesignName
        End If

        spec.VCID = GetDoubleValue(designData, "VCID", 0)
        ' The OD is taken from the calculated outputs. If that yields 0, the estimate at the end
        ' of this method applies.
        spec.VoiceCoilOD = GetOutputValue(designData, "VoiceCoilOD")
        spec.WindingHeight = GetDoubleValue(designData, "Winding_Height", 0)
        spec.FormerHeight = GetDoubleValue(designData, "FormerHgt", 0)

        Dim formerPartNumber = GetComboText(designData, "FormerPartNumber")
        If _formerRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPartNumber) Then
            Dim former = _formerRepo.GetByPartNumber(formerPartNumber)
            If former IsNot Nothing Then
                spec.FormerThickness = former.Thickness
                spec.FormerMaterial = former.MaterialType
                spec.FormerPartNumber = formerPartNumber
            End If
        End If

        spec.FormerBottom = GetVCDrawComboText(designData, "FormerBottom")
        ' Defaults apply only when the combo returns empty text.
        If String.IsNullOrEmpty(spec.FormerBottom) Then spec.FormerBottom = ".5 mm"

        Dim collarPartNumber = GetComboText(designData, "CollarPartNumber")
        spec.CollarPartNumber = collarPartNumber
        spec.CollarMaterial = If(String.IsNullOrEmpty(collarPartNumber) OrElse collarPartNumber = "None", "None", collarPartNumber)
        spec.CollarHeight = Math.Max(0, spec.FormerHeight - spec.WindingHeight)

        spec.VentHolePosition = GetVCDrawDouble(designData, "VentHolePosition")
        ' CInt rounds half to even, so 2.5 gives 2 holes and 3.5 gives 4.
        spec.NumVentHoles = CInt(GetVCDrawDouble(designData, "NumVentHoles"))
        spec.VentHoleDiameter = GetVCDrawDouble(designData, "VentHoleDiameter")
        spec.LeadWirePosition = GetVCDrawComboText(designData, "LeadWirePosition")
        If String.IsNullOrEmpty(spec.LeadWirePosition) Then spec.LeadWirePosition = "180°"

        spec.DCR = GetDoubleValue(designData, "DCRdisp", 0)
        spec.Turns = GetOutputValue(designData, "CoilTurns")
        spec.LayerType = GetComboText(designData, "Coil_Layer")
        spec.Layers = GetLayerCount(spec.LayerType)

        spec.DCRTolerance = GetVCDrawText(designData, "DCRTolerance")
        If String.IsNullOrEmpty(spec.DCRTolerance) Then spec.DCRTolerance = "±5%"
        ' The default of 5 is replaced whatever TryParse returns: on failure it sets tolPct to 0.
        Dim tolPct As Double = 5.0
        ' Strips the sign and percent so "±5%" parses as 5. Text that still fails to parse gives a
        ' 0 tolerance, so DCRMin and DCRMax both equal DCR.
        Double.TryParse(spec.DCRTolerance.Replace("±", "").Replace("%", "").Trim(), tolPct)
        ' Symmetric band. For example, DCR 3.6 at ±5% gives a delta of 0.18, so the range is 3.42
        ' to 3.78.
        Dim dcrDelta = spec.DCR * (tolPct / 100.0)
        spec.DCRMin = spec.DCR - dcrDelta
        spec.DCRMax = spec.DCR + dcrDelta

        spec.DimTolerance = GetVCDrawText(designData, "DimTolerance")
        If String.IsNullOrEmpty(spec.DimTolerance) Then spec.DimTolerance = "±0.1"
        ' The inner-size tolerance always copies the general dimension tolerance; it has no
        ' control of its own.
        spec.IDTolerance = spec.DimTolerance

        Dim wireType = GetComboText(designData, "WireType")
        Dim wireGauge = GetDoubleValue(designData, "WireSize", 0)
        spec.WireGauge = wireGauge.ToString("F3")
        If Not String.IsNullOrEmpty(wireType) Then spec.WireMaterial = wireType.Trim()

        If spec.LayerType.Contains("Flat") OrElse spec.LayerType.Contains("Edge") Then
            spec.WireShape = "Flat/Ribbon"
        Else
            spec.WireShape = "Round"
        End If
        spec.NestingFactor = GetNestingFactorValue(designData)
        spec.Elongation = GetStretchPercentValue(designData)
        spec.WireLength = GetOutputValue(designData, "TotalWireLength")
        spec.CoilWeight = GetOutputValue(designData, "CoilTotalMass")

        ' The same fallbacks as the preview, so both paths size the former and OD alike when
        ' inputs are missing.
        If spec.FormerHeight <= 0 Then spec.FormerHeight = spec.WindingHeight * 1.2
        If spec.VoiceCoilOD <= spec.VCID Then
            spec.VoiceCoilOD = spec.VCID + 2 * spec.FormerThickness + spec.Layers * 0.5
        End If

        Return spec
    End Function

    ''' <summary>
    ''' Drawing-page controls are registered under the "VCDraw_" prefix. A missing key or a
    ''' non-TextBox control gives an empty string, which callers treat as "use the default".
    ''' </summary>
    Private Function GetVCDrawText(designData As DesignTabData, controlName As String) As String
        Dim key = "VCDraw_" & controlName
        If designData.Controls.ContainsKey(key) Then
            Dim ctrl = designData.Controls(key)
            If TypeOf ctrl Is TextBox Then Return DirectCast(ctrl, TextBox).Text
        End If
        Return ""
    End Function

    Private Function GetVCDrawComboText(designData As DesignTabData, controlName As String) As String
        Dim key = "VCDraw_" & controlName
        If designData.Controls.ContainsKey(key) Then
            Dim ctrl = designData.Controls(key)
            If TypeOf ctrl Is ComboBox Then
                Dim combo = DirectCast(ctrl, ComboBox)
                ' A selected item wins. Otherwise the combo's typed text is used, which covers
                ' editable combos with free entry.
                If combo.SelectedItem IsNot Nothing Then Return combo.SelectedItem.ToString()
                Return combo.Text
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns whatever TryParseNumber leaves in val, which starts at 0. The success flag is
    ''' ignored.
    ''' </summary>
    Private Function GetVCDrawDouble(designData As DesignTabData, controlName As String) As Double
        Dim text = GetVCDrawText(designData, controlName)
        Dim val As Double = 0
        TryParseNumber(text, val)
        Return val
    End Function

    ''' <summary>
    ''' Records the change time on every edit. The stale indicator is shown only after a drawing has
    ''' been created, so it never appears before the first drawing.
    ''' </summary>
    Private Sub MarkDesignChanged(designData As DesignTabData)
        designData.LastDesignChangeTimestamp = DateTime.Now
        If designData.VoiceCoilDrawingTimestamp.HasValue Then
            If designData.VoiceCoilRefreshIndicator IsNot Nothing Then
                designData.VoiceCoilRefreshIndicator.Visibility = Visibility.Visible
            End If
        End If
        UpdateVoiceCoilTabDisplays(designData)
    End Sub

    ''' <summary>
    ''' Draws a symmetric half-section about a vertical centre line: former walls hug the inner
    ''' size, and the winding sits outside them. A fixed centre of (400, 200) and a scale of 8 px
    ''' per mm mean large coils can run past the canvas edge.
    ''' </summary>
    Private Sub DrawVoiceCoilOnCanvas(drawCanvas As Canvas, spec As VoiceCoilDrawingWindow.VoiceCoilSpec)
        drawCanvas.Children.Clear()
        Dim centerX As Double = 400
        Dim centerY As Double = 200
        Dim scale As Double = 8
        ' For example, an inner size of 25 gives a radius of 12.5 mm, which is 100 px.
        Dim idRadius = (spec.VCID / 2) * scale
        Dim formerInnerR = ((spec.VCID / 2) + spec.FormerThickness) * scale
        Dim odRadius = (spec.VoiceCoilOD / 2) * scale
        Dim windingHeight = spec.WindingHeight * scale
        Dim formerHeight = spec.FormerHeight * scale
        Dim formerTopY = centerY - formerHeight / 2
        ' Centres the winding vertically within the former. For example, a former of 20 mm (160
        ' px) and a winding of 12 mm (96 px) give formerTopY 120 and windingTopY 152.
        Dim windingTopY = formerTopY + (formerHeight - windingHeight) / 2
        Dim formerBrush As New SolidColorBrush(Color.FromRgb(255, 200, 100))
        Dim coilBrush As New SolidColorBrush(Color.FromRgb(184, 115, 51))
        ' Each former wall is FormerThickness × 8 px wide and spans the full former height. The
        ' left wall ends at the inner edge on the left and the right wall starts there on the
        ' right.
        Dim formerRectLeft As New Rectangle With {.Width = formerInnerR - idRadius, .Height = formerHeight, .Fill = formerBrush, .Stroke = Brushes.Black, .StrokeThickness = 1}
        Canvas.SetLeft(formerRectLeft, centerX - formerInnerR)
        Canvas.SetTop(formerRectLeft, formerTopY)
        drawCanvas.Children.Add(formerRectLeft)
        Dim formerRectRight As New Rectangle With {.Width = formerInnerR - idRadius, .Height = formerHeight, .Fill = formerBrush, .Stroke = Brushes.Black, .StrokeThickness = 1}
        Canvas.SetLeft(formerRectRight, centerX + idRadius)
        Canvas.SetTop(formerRectRight, formerTopY)
        drawCanvas.Children.Add(formerRectRight)
        ' The winding width is the gap between the OD radius and the outside of the former wall.
        Dim windingRectL As New Rectangle With {.Width = Math.Max(0, odRadius - formerInnerR), .Height = windingHeight, .Fill = coilBrush, .Stroke = Brushes.Black, .StrokeThickness = 1}
        Canvas.SetLeft(windingRectL, centerX - odRadius)
        Canvas.SetTop(windingRectL, windingTopY)
        drawCanvas.Children.Add(windingRectL)
        Dim windingRectR As New Rectangle With {.Width = Math.Max(0, odRadius - formerInnerR), .Height = windingHeight, .Fill = coilBrush, .Stroke = Brushes.Black, .StrokeThickness = 1}
        Canvas.SetLeft(windingRectR, centerX + formerInnerR)
        Canvas.SetTop(windingRectR, windingTopY)
        drawCanvas.Children.Add(windingRectR)
        Dim centerLine As New Line With {.X1 = centerX, .Y1 = formerTopY - 20, .X2 = centerX, .Y2 = formerTopY + formerHeight + 20, .Stroke = Brushes.Gray, .StrokeThickness = 1, .StrokeDashArray = New DoubleCollection() From {4, 2}}
        drawCanvas.Children.Add(centerLine)
        Dim clLabel As New TextBlock With {.Text = "CL", .FontSize = 8, .Foreground = Brushes.Gray}
        Canvas.SetLeft(clLabel, centerX - 6)
        Canvas.SetTop(clLabel, formerTopY - 35)
        drawCanvas.Children.Add(clLabel)
        ' Horizontal dimensions are stacked 30 px and 55 px below the former. Vertical ones sit 30
        ' px and 70 px right of the OD, so the labels do not overlap.
        AddDimensionToCanvas(drawCanvas, centerX - idRadius, centerX + idRadius, formerTopY + formerHeight + 30, "ID: " & spec.VCID.ToString("F2") & " mm", True)
        AddDimensionToCanvas(drawCanvas, centerX - odRadius, centerX + odRadius, formerTopY + formerHeight + 55, "OD: " & spec.VoiceCoilOD.ToString("F2") & " mm", True)
        AddDimensionToCanvas(drawCanvas, centerX + odRadius + 30, windingTopY, windingTopY + windingHeight, "WH: " & spec.WindingHeight.ToString("F2") & " mm", False)
        AddDimensionToCanvas(drawCanvas, centerX + odRadius + 70, formerTopY, formerTopY + formerHeight, "FH: " & spec.FormerHeight.ToString("F2") & " mm", False)
        Dim titleText As New TextBlock With {.Text = "VOICE COIL CROSS SECTION - " & spec.LayerType, .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold}
        Canvas.SetLeft(titleText, 20)
        Canvas.SetTop(titleText, 10)
        drawCanvas.Children.Add(titleText)
        ' The legend is placed at the left, level with the top of the former.
        AddLegendToCanvas(drawCanvas, 50, formerTopY)
    End Sub

    ''' <summary>
    ''' In horizontal mode, x1 and x2 are the ends and y is the dimension line. In vertical mode, x1
    ''' is the x position and x2 and y are the top and bottom y values.
    ''' </summary>
    Private Sub AddDimensionToCanvas(drawCanvas As Canvas, x1 As Double, x2 As Double, y As Double, text As String, horizontal As Boolean)
        If horizontal Then
            drawCanvas.Children.Add(New Line With {.X1 = x1, .Y1 = y - 15, .X2 = x1, .Y2 = y + 5, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            drawCanvas.Children.Add(New Line With {.X1 = x2, .Y1 = y - 15, .X2 = x2, .Y2 = y + 5, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            drawCanvas.Children.Add(New Line With {.X1 = x1, .Y1 = y, .X2 = x2, .Y2 = y, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            Dim dimLabel As New TextBlock With {.Text = text, .FontSize = 9, .Background = Brushes.White}
            ' Shifts the label 30 px left of the midpoint to roughly centre a short label. The
            ' white background masks the line behind it.
            Canvas.SetLeft(dimLabel, (x1 + x2) / 2 - 30)
            Canvas.SetTop(dimLabel, y - 12)
            drawCanvas.Children.Add(dimLabel)
        Else
            ' Ticks run from 15 px left to 5 px right of the line, at the top (x2) and bottom (y)
            ' ends.
            drawCanvas.Children.Add(New Line With {.X1 = x1 - 15, .Y1 = x2, .X2 = x1 + 5, .Y2 = x2, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            drawCanvas.Children.Add(New Line With {.X1 = x1 - 15, .Y1 = y, .X2 = x1 + 5, .Y2 = y, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            drawCanvas.Children.Add(New Line With {.X1 = x1, .Y1 = x2, .X2 = x1, .Y2 = y, .Stroke = Brushes.Black, .StrokeThickness = 0.5})
            ' The rotation turns about the label's top-left corner, so the text reads upward from
            ' its set position.
            Dim rotLabel As New TextBlock With {.Text = text, .FontSize = 9, .Background = Brushes.White, .RenderTransform = New RotateTransform(-90)}
            Canvas.SetLeft(rotLabel, x1 + 5)
            ' The extra 20 px pushes the rotated label's start below the midpoint so the text sits
            ' roughly centred on the span.
            Canvas.SetTop(rotLabel, (x2 + y) / 2 + 20)
            drawCanvas.Children.Add(rotLabel)
        End If
    End Sub

    Private Sub AddLegendToCanvas(drawCanvas As Canvas, x As Double, y As Double)
        Dim legendBorder As New Border With {.BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1), .Background = Brushes.White, .Padding = New Thickness(5)}
        Dim legendPanel As New StackPanel()
        legendPanel.Children.Add(New TextBlock With {.Text = "LEGEND", .FontSize = 9, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 3)})
        Dim formerRow As New StackPanel With {.Orientation = Orientation.Horizontal}
        ' These swatch colours repeat the former and winding brushes in DrawVoiceCoilOnCanvas, so
        ' changing one colour means changing both places.
        formerRow.Children.Add(New Rectangle With {.Width = 15, .Height = 10, .Fill = New SolidColorBrush(Color.FromRgb(255, 200, 100)), .Stroke = Brushes.Black, .StrokeThickness = 0.5, .Margin = New Thickness(0, 0, 5, 0)})
        formerRow.Children.Add(New TextBlock With {.Text = "Former", .FontSize = 8})
        legendPanel.Children.Add(formerRow)
        Dim windingRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 0)}
        windingRow.Children.Add(New Rectangle With {.Width = 15, .Height = 10, .Fill = New SolidColorBrush(Color.FromRgb(184, 115, 51)), .Stroke = Brushes.Black, .StrokeThickness = 0.5, .Margin = New Thickness(0, 0, 5, 0)})
        windingRow.Children.Add(New TextBlock With {.Text = "Winding", .FontSize = 8})
        legendPanel.Children.Add(windingRow)
        legendBorder.Child = legendPanel
        Canvas.SetLeft(legendBorder, x)
        Canvas.SetTop(legendBorder, y)
        drawCanvas.Children.Add(legendBorder)
    End Sub

End Class
