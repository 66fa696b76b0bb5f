Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports ZenbeDor.Calculations
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window

#Region "Helper Methods"

    ''' <summary>
    ''' Rebuilds the whole spec table from one spec. The title, section headers and label/value rows
    ''' are stacked into a six-column grid, and each helper appends its own row definition at the
    ''' current row index.
    ''' </summary>
    Private Sub PopulateSpecTable(targetGrid As Grid, spec As VoiceCoilDrawingWindow.VoiceCoilSpec)
        ' Children, rows and columns are all cleared first, so calling this again on the same grid
        ' replaces the table instead of appending a second copy below the first.
        targetGrid.Children.Clear()
        targetGrid.RowDefinitions.Clear()
        targetGrid.ColumnDefinitions.Clear()

        ' Create 6 columns (3 label/value pairs)
        For c As Integer = 0 To 5
            ' Even column indexes (0, 2, 4) hold labels and get COMBO_WIDTH. Odd indexes (1, 3, 5)
            ' hold values and get a fixed 100.
            targetGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = If(c Mod 2 = 0, New GridLength(COMBO_WIDTH), New GridLength(100))})
        Next

        ' The row counter must always equal the number of row definitions added so far. Every
        ' helper adds exactly one row, so each call must be followed by row += 1 or the next
        ' element will land on the previous row.
        Dim row As Integer = 0

        ' Title row with black background
        AddSpecTableHeader(targetGrid, row, "VOICE COIL SPECIFICATIONS")
        row += 1

        ' PHYSICAL DIMENSIONS section
        AddSpecSectionHeader(targetGrid, row, "PHYSICAL DIMENSIONS")
        row += 1
        ' ToString("F2") rounds to two decimals with the current culture, so 25.4 shows as "25.40
        ' mm". Under a culture that uses a comma as the decimal mark it shows as "25,40 mm". The
        ' tolerance text is fixed and does not come from the spec.
        AddSpecTableRow(targetGrid, row, "Inner Diameter", spec.VCID.ToString("F2") & " mm",
                       "Tolerance", "±0.05mm",
                       "OD", spec.VoiceCoilOD.ToString("F2") & " mm")
        row += 1
        AddSpecTableRow(targetGrid, row, "Winding Height", spec.WindingHeight.ToString("F2") & " mm",
                       "Former Height", spec.FormerHeight.ToString("F2") & " mm",
                       "Former Thk", spec.FormerThickness.ToString("F2") & " mm")
        row += 1

        ' ELECTRICAL SPECIFICATIONS section
        AddSpecSectionHeader(targetGrid, row, "ELECTRICAL SPECIFICATIONS")
        row += 1
        ' F0 rounds the turn count to a whole number, so 192.6 prints as "193". The DCR tolerance
        ' is a fixed "±5%" whatever the spec holds.
        AddSpecTableRow(targetGrid, row, "DC Resistance", spec.DCR.ToString("F2") & " Ω",
                       "DCR Tolerance", "±5%",
                       "Turns", spec.Turns.ToString("F0"))
        row += 1
        ' The third pair is passed as empty strings. Its cells are still drawn, so the grid lines
        ' of every data row stay complete across all six columns.
        AddSpecTableRow(targetGrid, row, "Layer Config", spec.LayerType,
                       "Layers", spec.Layers.ToString(),
                       "", "")
        row += 1

        ' WIRE SPECIFICATIONS section
        AddSpecSectionHeader(targetGrid, row, "WIRE SPECIFICATIONS")
        row += 1
        AddSpecTableRow(targetGrid, row, "Wire Gauge", spec.WireGauge & " mm",
                       "Material", spec.WireMaterial,
                       "Shape", spec.WireShape)
        row += 1
        AddSpecTableRow(targetGrid, row, "Wire Length", spec.WireLength.ToString("F1") & " m",
                       "Coil Weight", spec.CoilWeight.ToString("F2") & " g",
                       "", "")
        row += 1

        ' FORMER SPECIFICATIONS section
        AddSpecSectionHeader(targetGrid, row, "FORMER SPECIFICATIONS")
        row += 1
        ' An empty or Nothing former part number prints as "N/A" rather than leaving a blank value
        ' cell.
        AddSpecTableRow(targetGrid, row, "Material", spec.FormerMaterial,
                       "Part Number", If(String.IsNullOrEmpty(spec.FormerPartNumber), "N/A", spec.FormerPartNumber),
                       "", "")
        row += 1

        ' COLLAR SPECIFICATIONS section (only if collar material is not None and height > 0)
        If spec.CollarMaterial <> "None" AndAlso spec.CollarHeight > 0 Then
            ' Reached only when the material text is not exactly "None" and the height is
            ' positive. Otherwise the whole collar section, header included, is left out and the
            ' later rows move up by two.
            AddSpecSectionHeader(targetGrid, row, "COLLAR SPECIFICATIONS")
            row += 1
            AddSpecTableRow(targetGrid, row, "Material", spec.CollarMaterial,
                           "Collar Height", spec.CollarHeight.ToString("F2") & " mm",
                           "", "")
            row += 1
        End If

        ' WINDING CONFIGURATION section
        AddSpecSectionHeader(targetGrid, row, "WINDING CONFIGURATION")
        row += 1
        ' Elongation is rounded to a whole number and shown with a percent sign, so a value of 2
        ' prints as "2%".
        AddSpecTableRow(targetGrid, row, "Nesting Factor", spec.NestingFactor.ToString("F2"),
                       "Elongation", spec.Elongation.ToString("F0") & "%",
                       "", "")
        row += 1
    End Sub

    ''' <summary>
    ''' Adds one auto-height row holding the black title bar. The bar spans all six columns, so the
    ''' grid's columns must already exist.
    ''' </summary>
    Private Sub AddSpecTableHeader(targetGrid As Grid, row As Integer, caption As String)
        ' The new row is appended at the end, so the row argument must equal the current row count
        ' for the bar to sit in the row it just created.
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim headerBorder = New Border() With {
        .Background = Brushes.Black,
        .Padding = New Thickness(5)
    }
        Dim tb = New TextBlock() With {
        .Text = caption,
        .FontSize = 12,
        .FontWeight = FontWeights.Bold,
        .Foreground = Brushes.White,
        .HorizontalAlignment = HorizontalAlignment.Center
    }
        headerBorder.Child = tb

        Grid.SetRow(headerBorder, row)
        ' Spanning six columns assumes the six-column layout built by PopulateSpecTable. A grid
        ' with fewer columns would clip the span.
        Grid.SetColumnSpan(headerBorder, 6)
        targetGrid.Children.Add(headerBorder)
    End Sub

    ''' <summary>
    ''' Section header: a grey band with black rules above and below, spanning the full width. It
    ''' follows the same append-one-row rule as the title.
    ''' </summary>
    Private Sub AddSpecSectionHeader(targetGrid As Grid, row As Integer, caption As String)
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim sectionBorder = New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(200, 200, 200)),
        .BorderBrush = Brushes.Black,
        .BorderThickness = New Thickness(0, 1, 0, 1),
        .Padding = New Thickness(5, 2, 5, 2)
    }
        Dim tb = New TextBlock() With {
        .Text = caption,
        .FontSize = 10,
        .FontWeight = FontWeights.Bold
    }
        sectionBorder.Child = tb

        Grid.SetRow(sectionBorder, row)
        Grid.SetColumnSpan(sectionBorder, 6)
        targetGrid.Children.Add(sectionBorder)
    End Sub

    ''' <summary>
    ''' One data row holding three label/value pairs. Label cells go in the even columns and value
    ''' cells in the odd columns, matching the widths set up by PopulateSpecTable.
    ''' </summary>
    Private Sub AddSpecTableRow(targetGrid As Grid, row As Integer, label1 As String, value1 As String,
                                label2 As String, value2 As String,
                                label3 As String, value3 As String)
        ' This is the only row definition for the six cells added below. All of them share the row
        ' index given by the caller.
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Column 0: Label 1
        AddSpecTableCell(targetGrid, row, 0, label1, True)
        AddSpecTableCell(targetGrid, row, 1, value1, False)

        ' Column 2: Label 2
        AddSpecTableCell(targetGrid, row, 2, label2, True)
        AddSpecTableCell(targetGrid, row, 3, value2, False)

        ' Column 4: Label 3
        AddSpecTableCell(targetGrid, row, 4, label3, True)
        AddSpecTableCell(targetGrid, row, 5, value3, False)
    End Sub

    ''' <summary>
    ''' Builds one bordered cell. Labels get a light grey fill and semi-bold text, and values get a
    ''' white fill and normal weight, so the pairs read clearly when printed.
    ''' </summary>
    Private Sub AddSpecTableCell(targetGrid As Grid, row As Integer, col As Integer, caption As String, isLabel As Boolean)
        Dim cellBorder = New Border() With {
        .BorderBrush = Brushes.Gray,
        .BorderThickness = New Thickness(0.5),
        .Padding = New Thickness(3, 2, 3, 2),
        .Background = If(isLabel, New SolidColorBrush(Color.FromRgb(240, 240, 240)), Brushes.White)
    }
        Dim tb = New TextBlock() With {
        .Text = caption,
        .FontSize = 9,
        .FontWeight = If(isLabel, FontWeights.SemiBold, FontWeights.Normal)
    }
        cellBorder.Child = tb

        Grid.SetRow(cellBorder, row)
        Grid.SetColumn(cellBorder, col)
        targetGrid.Children.Add(cellBorder)
    End Sub

    ''' <summary>
    ''' Takes the first run of digits in the text as the count. For example, "2 Layers" gives 2, "12
    ''' Layers" gives 12 and "Layer 3-4" gives 3. Text with no digits, or with a run of only zeros,
    ''' gives 1.
    ''' </summary>
    Private Function GetLayerCount(layerType As String) As Integer
        ' Extract layer count from string like "2 Layers" or "3 Layers"
        If String.IsNullOrEmpty(layerType) Then Return 1

        ' Look for a number in the string
        Dim layerCount As Integer = 0
        ' Digits are collected into a number until the first non-digit that follows them.
        ' Non-digits before the first digit are skipped.
        For Each c As Char In layerType
            If Char.IsDigit(c) Then
                layerCount = layerCount * 10 + Integer.Parse(c.ToString())
            ElseIf layerCount > 0 Then
                Exit For
            End If
        Next

        ' A result of zero, from "0 Layers" or from no digits at all, is raised to one, so callers
        ' never get a layer count below 1.
        Return If(layerCount > 0, layerCount, 1)
    End Function

#End Region

#Region "DesignTabData Strongly-Typed Access Layer"
    ' Strongly-typed accessor methods for designData.Controls dictionary
    ' This reduces hardcoded string indexing throughout the codebase

    Private Function ReadCoilProfile(designData As DesignTabData) As CoilProfile
        ' Compares the outer stage (index 0) with the inner stage (index 1) of the parsed
        ' Coil_Layer text. For example, (3, 2) gives EdgeLoaded and (2, 3) gives CentreLoaded.
        ' Equal stages, or text that does not parse, give Uniform.
        Dim steps = CoilCalculator.ParseSteppedTriple(GetComboText(designData, "Coil_Layer"))
        If steps Is Nothing Then Return CoilProfile.Uniform
        If steps(0) > steps(1) Then Return CoilProfile.EdgeLoaded
        If steps(0) < steps(1) Then Return CoilProfile.CentreLoaded
        Return CoilProfile.Uniform
    End Function

    Private Function ReadCoilInnerLayers(designData As DesignTabData) As Integer
        Dim steps = CoilCalculator.ParseSteppedTriple(GetComboText(designData, "Coil_Layer"))
        ' When the text does not parse, this returns 1, and ReadCoilOuterLayers does the same.
        ' That keeps both in line with ReadCoilProfile treating the coil as Uniform.
        Return If(steps Is Nothing, 1, steps(1)) ' index 1 = inner stage
    End Function

    Private Function ReadCoilOuterLayers(designData As DesignTabData) As Integer
        Dim steps = CoilCalculator.ParseSteppedTriple(GetComboText(designData, "Coil_Layer"))
        Return If(steps Is Nothing, 1, steps(0)) ' index 0 = outer stage
    End Function

    Private Function ReadCoilOuterFraction(designData As DesignTabData) As Double
        Dim fraction = GetNumericValue(designData, "CoilOuterFraction")
        ' Only values strictly between 0 and 0.5 are kept. For example, 0.25 is returned as is,
        ' while 0, 0.5 or 0.7 fall back to one third.
        If fraction <= 0.0 OrElse fraction >= 0.5 Then Return 0.3333333333333333
        Return fraction
    End Function

    ''' <summary>
    ''' Gets a double value from an output control (TextBlock).
    ''' Checks OutputLabels first, then OutputControls.
    ''' </summary>
    Private Function GetOutputValue(designData As DesignTabData, controlName As String) As Double
        ' Labels are looked up before output controls, so a name present in both resolves to the
        ' label. A missing name returns 0.
        Dim outputBlock As TextBlock = Nothing
        If designData.OutputLabels.ContainsKey(controlName) Then
            outputBlock = designData.OutputLabels(controlName)
        ElseIf designData.OutputControls.ContainsKey(controlName) Then
            outputBlock = designData.OutputControls(controlName)
        End If
        If outputBlock Is Nothing Then Return 0

        Dim value As Double
        ' This parses with the current culture's number format, not through TryParseNumber. Text
        ' that is blank or will not parse returns 0, the same as a missing control.
        If Double.TryParse(outputBlock.Text, value) Then
            Return value
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Gets the text value from a ComboBox or TextBox control.
    ''' For editable ComboBox, returns the Text property; otherwise returns SelectedItem.ToString().
    ''' </summary>
    Private Function GetComboText(designData As DesignTabData, controlName As String) As String
        ' A missing control, an unsupported control type or a non-editable combo with nothing
        ' selected all give an empty string, so callers can use string methods on the result
        ' without a null check.
        If Not designData.Controls.ContainsKey(controlName) Then Return ""

        Dim ctrl = designData.Controls(controlName)
        If TypeOf ctrl Is ComboBox Then
            Dim combo = DirectCast(ctrl, ComboBox)
            ' An editable combo can hold typed text that matches no item, so its Text is read
            ' instead of the selection.
            If combo.IsEditable Then
                Return combo.Text
            Else
                ' For a non-editable combo, the result is whatever the selected item's ToString
                ' gives. Callers match on text contained in it rather than on exact values.
                Return If(combo.SelectedItem IsNot Nothing, combo.SelectedItem.ToString(), "")
            End If
        ElseIf TypeOf ctrl Is TextBox Then
            Return DirectCast(ctrl, TextBox).Text
        End If
        Return ""
    End Function


#End Region

#Region "Generic Helper Methods"
    ''' <summary>
    ''' Generic wrapper for double.TryParse that returns False on failure.
    ''' Accepts both period (.) and comma (,) as decimal separators for international users.
    ''' </summary>
    Private Function TryParseNumber(input As String, ByRef value As Double) As Boolean
        ' The value is reset to 0 first, so every False return leaves it at 0.
        value = 0
        If String.IsNullOrWhiteSpace(input) Then Return False

        Dim normalized = input.Trim()

        ' Try parsing with invariant culture (uses period as decimal separator)
        If Double.TryParse(normalized, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
            ' NumberStyles.Float allows surrounding spaces, a sign, a decimal point and an
            ' exponent, but not thousands separators. So "1.5" and "1e3" succeed here, while "1,5"
            ' and "1,234.5" fall through to the checks below.
            Return True
        End If

        ' If period parsing failed, try replacing comma with period for international input
        ' Only do this if comma appears before a period-less number (e.g., "1,5" not "1,234.5")
        Dim periodCount = normalized.Length - normalized.Replace(".", "").Length
        ' The counts come from the length lost when each character is removed. For example, "1,5"
        ' has one comma and no periods.
        Dim commaCount = normalized.Length - normalized.Replace(",", "").Length

        ' If we have exactly one comma and no periods, treat comma as decimal separator (common in Europe, Brazil, etc.)
        If commaCount = 1 AndAlso periodCount = 0 Then
            ' Only the single-comma, no-period case is rewritten, so "1,5" becomes "1.5" and
            ' parses as 1.5. "1,234.5" and "1,234,567" never reach this point and return False.
            Dim withComma = normalized.Replace(",", ".")
            Return Double.TryParse(withComma, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        End If

        ' Text with several commas or a mix of commas and periods is rejected, not guessed at.
        Return False
    End Function

    ''' <summary>
    ''' Safely get a double value from designData controls.
    ''' Handles TextBox and ComboBox controls with fallback defaults.
    ''' </summary>
    Private Function GetDoubleValue(designData As DesignTabData, controlName As String, Optional defaultValue As Double = 0.0) As Double
        ' The text is taken the same way GetComboText takes it, then parsed with TryParseNumber.
        ' So "1,5" gives 1.5, while a missing control or text like "abc" gives defaultValue.
        If Not designData.Controls.ContainsKey(controlName) Then Return defaultValue

        Dim value As Double
        Dim rawText As String = ""
        Dim ctrl = designData.Controls(controlName)

        ' Any control type other than ComboBox or TextBox leaves rawText empty. TryParseNumber
        ' then fails, and the default is returned.
        If TypeOf ctrl Is ComboBox Then
            Dim combo = DirectCast(ctrl, ComboBox)
            If combo.IsEditable Then
                rawText = combo.Text
            Else
                rawText = If(combo.SelectedItem IsNot Nothing, combo.SelectedItem.ToString(), "")
            End If
        ElseIf TypeOf ctrl Is TextBox Then
            rawText = DirectCast(ctrl, TextBox).Text
        End If

        ' Because the parse goes through TryParseNumber, a comma decimal mark is accepted here,
        ' unlike in GetOutputValue.
        If TryParseNumber(rawText, value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Extract the DWPF nesting factor value from designData controls.
    ''' Delegates to GetComboText() (strong typing) and contains the DWPF-specific
    ''' interpretation logic (e.g., "0.90 Winding" → 0.9).
    ''' </summary>
    Private Function GetNestingFactorValue(designData As DesignTabData) As Double
        ' The checks run in order, and the first substring found wins. So "0.90 Winding" gives
        ' 0.9, "1.00" gives 1.0 through "1.0", and empty or unrecognised text gives 0.9.
        Dim comboText As String = GetComboText(designData, "NestingFactor")
        Select Case True
            ' Contains is used instead of equality, so labels or units around the number do not
            ' stop the match.
            Case comboText.Contains("0.87") : Return 0.87
            Case comboText.Contains("0.90") : Return 0.9
            Case comboText.Contains("0.93") : Return 0.93
            Case comboText.Contains("1.0") : Return 1.0
            Case Else : Return 0.9 ' Default
        End Select
    End Function

    ''' <summary>
    ''' Extract stretch percent value from designData controls.
    ''' Delegates to GetComboText() (strong typing) and contains the stretch-specific
    ''' interpretation logic (e.g., "0 mm" → 0%, "3 mm" → 3%).
    ''' </summary>
    Private Function GetStretchPercentValue(designData As DesignTabData) As Double
        ' Only the first character is checked. "0 mm" gives 0 and "3 mm" gives 3, and any text
        ' starting with "1", such as "1.5 mm", gives 1.0. Empty text or text starting with another
        ' character gives 0.
        Dim comboText As String = GetComboText(designData, "Stretch")
        Select Case True
            Case comboText.StartsWith("0") : Return 0.0
            Case comboText.StartsWith("1") : Return 1.0
            Case comboText.StartsWith("2") : Return 2.0
            Case comboText.StartsWith("3") : Return 3.0
            Case Else : Return 0.0 ' Default
        End Select
    End Function

    ''' <summary>
    ''' Safely set a text value in designData outputs.
    ''' Looks in the output labels first, otherwise in the output controls.
    ''' </summary>
    Private Sub SetOutputValue(designData As DesignTabData, controlName As String, value As String)
        ' Check labels first
        If designData.OutputLabels.ContainsKey(controlName) Then
            ' A label key whose entry is Nothing ends the lookup without writing anything. The
            ' output controls are only consulted when no label key exists for the name.
            Dim outputLabel = designData.OutputLabels(controlName)
            If outputLabel IsNot Nothing Then
                outputLabel.Text = value
                Return
            End If
        ElseIf designData.OutputControls.ContainsKey(controlName) Then
            ' Otherwise check output controls (TextBlocks)
            Dim outputBlock = designData.OutputControls(controlName)
            ' A control entry that is Nothing is skipped silently, so writing to an unknown or
            ' empty name never throws.
            If outputBlock IsNot Nothing Then
                outputBlock.Text = value
            End If
        End If
    End Sub
#End Region

#Region "Voice Coil Tab Page"

    Private Function CreateVoiceCoilCalcGroup(designData As DesignTabData) As Grid
        ' The border and the legend share the single cell of this grid. The legend is added after
        ' the border, so it draws on top of the border's rounded edge.
        Dim calcGroup As New Grid With {.Margin = New Thickness(2, 8, 2, 2)}

        ' Background border - using same color scheme as GroupBox
        Dim borderRect As New Border With {
        .Background = New SolidColorBrush(VoiceCoilColor),
        .BorderBrush = New SolidColorBrush(DarkBorder),
        .CornerRadius = New CornerRadius(12),
        .BorderThickness = New Thickness(1),
        .Padding = New Thickness(3, 12, 3, 3)
    }
        ' The 12-unit top padding keeps the content clear of the legend, which overlaps the top of
        ' the border.
        calcGroup.Children.Add(borderRect)

        ' Legend/Title - positioned at top like GroupBox header
        Dim legend As New Border With {
        .Background = New SolidColorBrush(VoiceCoilColor),
        .HorizontalAlignment = HorizontalAlignment.Left,
        .VerticalAlignment = VerticalAlignment.Top,
        .Margin = New Thickness(12, -8, 0, 0),
        .Padding = New Thickness(3, 0, 3, 0),
        .CornerRadius = New CornerRadius(4, 4, 0, 0)
    }
        Dim legendText As New TextBlock With {
        .Text = "Coil Calculated Values",
        .FontFamily = New FontFamily("Segoe UI"),
        .FontWeight = FontWeights.SemiBold,
        .FontSize = HEADER_FONT_SIZE,
        .Foreground = New SolidColorBrush(VoiceCoilAccent)
    }
        legend.Child = legendText
        ' The negative top margin pulls the legend up across the border line, and its matching
        ' background hides that line behind the text, like a GroupBox header.
        calcGroup.Children.Add(legend)

        ' Content grid - positioned below the legend
        Dim contentGrid As New Grid With {.Margin = New Thickness(0), .VerticalAlignment = VerticalAlignment.Bottom}
        With contentGrid
            ' Two columns: a fixed 40-unit column and a star column that takes the remaining
            ' width.
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(40)})
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        End With

        ' Add calculated output rows - same layer_data names as Geometry tab
        Dim row As Integer = 0
        ' Each call gets the current row index and a starting text such as "54.4" or "192". The
        ' row counter is increased after each call, so the rows stack in the order listed.
        AddOutputRow(contentGrid, designData, row, "VoiceCoilOD", "0", "Outside Diameter (mm)") : row += 1
        AddOutputRow(contentGrid, designData, row, "CoilTotalMass", "0", "Total Mass (g)") : row += 1
        AddOutputRow(contentGrid, designData, row, "RecommendedFPID", "54.4", "Recommended FPID (mm)") : row += 1
        AddOutputRow(contentGrid, designData, row, "CoilTurns", "192", "Total Turns") : row += 1
        AddOutputRow(contentGrid, designData, row, "TotalWireLength", "0", "Total Length (m)") : row += 1

        ' Initialize output labels for DCR and WireLen if not already present
        If Not designData.OutputLabels.ContainsKey("DCRL1") Then designData.OutputLabels("DCRL1") = New TextBlock()
        ' These eight entries are created empty and never placed in this group's layout. They only
        ' ensure that lookups by these names in OutputLabels find a TextBlock.
        If Not designData.OutputLabels.ContainsKey("DCRL2") Then designData.OutputLabels("DCRL2") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("DCRL3") Then designData.OutputLabels("DCRL3") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("DCRL4") Then designData.OutputLabels("DCRL4") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("WireLenL1") Then designData.OutputLabels("WireLenL1") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("WireLenL2") Then designData.OutputLabels("WireLenL2") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("WireLenL3") Then designData.OutputLabels("WireLenL3") = New TextBlock()
        If Not designData.OutputLabels.ContainsKey("WireLenL4") Then designData.OutputLabels("WireLenL4") = New TextBlock()

        ' Add content grid to the border and place it at the bottom of calcGroup
        borderRect.Child = contentGrid

        ' The content grid is the border's child, not a direct child of calcGroup, so it is inset
        ' by the border's padding.
        Return calcGroup
    End Function

    Private Function CreateVoiceCoilTabPage(designData As DesignTabData) As UIElement
        ' Two rows: an auto-height toolbar and a star row that gives all remaining height to the
        ' scrollable content.
        Dim pageGrid As New Grid

        ' Define grid rows: toolbar and main content
        pageGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        pageGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        ' Create toolbar at top
        Dim toolbarPanel As New StackPanel With {
        .Orientation = Orientation.Horizontal,
        .Background = New SolidColorBrush(Color.FromRgb(&HF0, &HF0, &HF0)),
        .Margin = New Thickness(0, 0, 0, 5)
    }

        ' Left-aligned action buttons
        Dim btnCreateDrawing As New Button With {
        .Content = "Create Drawing",
        .Padding = New Thickness(15, 8, 15, 8),
        .Margin = New Thickness(10, 5, 5, 5),
        .FontSize = 12,
        .FontWeight = FontWeights.Bold
    }
        ' Both toolbar buttons are wired to this page's VoiceCoilTabHandlers.
        Dim vcHandlers As New VoiceCoilTabHandlers With {.Owner = Me, .Page = designData}
        AddHandler btnCreateDrawing.Click, AddressOf vcHandlers.OnDrawingClicked
        toolbarPanel.Children.Add(btnCreateDrawing)

        Dim btn3DView As New Button With {
        .Content = "3D View",
        .Padding = New Thickness(15, 8, 15, 8),
        .Margin = New Thickness(5, 5, 5, 5),
        .FontSize = 12
    }
        AddHandler btn3DView.Click, AddressOf vcHandlers.On3DClicked
        toolbarPanel.Children.Add(btn3DView)

        ' Add refresh indicator as a separate output control
        Dim refreshIndicator As New TextBlock With {
        .Text = "",  ' Initially empty
        .Foreground = New SolidColorBrush(DarkTextMuted),
        .Margin = New Thickness(20, 8, 10, 5),
        .VerticalAlignment = VerticalAlignment.Center
    }
        ' Keeping the indicator on designData makes it reachable after this method returns. It
        ' starts empty, so nothing shows until text is written to it.
        designData.VoiceCoilRefreshIndicator = refreshIndicator
        toolbarPanel.Children.Add(refreshIndicator)

        ' Add toolbar to first row
        Grid.SetRow(toolbarPanel, 0)
        pageGrid.Children.Add(toolbarPanel)

        ' Main content area with ScrollViewer
        Dim contentScroller As New ScrollViewer With {
        .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
        .Background = Brushes.White
    }
        ' The scroller takes the star row, so the toolbar stays fixed while the three columns
        ' scroll together inside it.
        Grid.SetRow(contentScroller, 1)

        ' Create main grid with 5-column layout: inputs | spacer | calculated values | spacer | document and drawing inputs
        Dim mainGrid As New Grid With {.Margin = New Thickness(15)}
        With mainGrid
            ' The three star columns split the width equally, and the two fixed 20-unit columns (1
            ' and 3) are spacers only.
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})  ' Left: inputs
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(20)})                    ' Spacer
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})  ' Middle: calculated values
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(20)})                    ' Spacer
            .ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})  ' Right: document and drawing inputs
        End With

        ' ===== LEFT COLUMN: Design Inputs =====
        Dim leftStack As New StackPanel

        ' Section header for design inputs
        leftStack.Children.Add(CreateVCTabSectionHeader("DESIGN INPUTS"))

        ' Coil layer - display current value only (not editable)
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "Coil_Layer", "Layer Type"))

        ' Each display row is built from the control name and a caption, and all of them stack in
        ' the left column.
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "VCID", "VCID"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "FormerPartNumber", "Former Material"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "FormerHgt", "Former Height"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "CollarPartNumber", "Collar Material"))

        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "WireType", "Wire Type"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "WireSize", "Wire Size"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "Winding_Height", "Winding Height"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "NestingFactor", "Nesting Factor"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "WireOval", "Oval Ratio"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "Stretch", "Elongation %"))
        leftStack.Children.Add(CreateVCTabDisplayRow(designData, "DCRdisp", "DCR/Coil"))

        Grid.SetColumn(leftStack, 0)
        mainGrid.Children.Add(leftStack)

        ' ===== MIDDLE COLUMN: Calculated Values =====
        Dim rightStack As New StackPanel

        ' Section header for calculated values
        rightStack.Children.Add(CreateVCTabSectionHeader("CALCULATED VALUES"))

        ' Calculated outputs - using same layer_data names as Geometry tab
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "VoiceCoilOD", "Voice Coil OD"))
        ' This stack goes in column 2, the middle column, between the two spacers.
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "CoilTotalMass", "Total Coil Mass"))
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "RecommendedFPID", "Recommended FPID"))
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "RecommendedPPOD", "Recommended PPOD"))
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "CoilTurns", "Total Turns"))
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "TotalWireLength", "Total Wire Length"))
        rightStack.Children.Add(CreateVCTabOutputRow(designData, "Le_mH", "Le(x=0) (mH)"))

        Grid.SetColumn(rightStack, 2)
        mainGrid.Children.Add(rightStack)

        ' ===== RIGHT COLUMN: Document Info and Drawing Inputs =====
        Dim additionalStack As New StackPanel

        ' Section header for Document Info
        additionalStack.Children.Add(CreateVCTabSectionHeader("DOCUMENT INFO"))

        ' Document info inputs
        additionalStack.Children.Add(CreateVCTabInputText(designData, "Customer", "Customer", "", Nothing))
        ' Prefill contact info from preferences
        Dim prefsContact As String = If(_prefsRepo IsNot Nothing, _prefsRepo.GetValue("Identity_ContactInfo", ""), "")
        ' The contact field is prefilled from the preferences repository when one exists.
        ' Otherwise it starts empty, and the hint text still says "(from preferences)".
        additionalStack.Children.Add(CreateVCTabInputText(designData, "CustomerContact", "Contact Info", prefsContact, "(from preferences)"))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "Project", "Project", "", Nothing))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "PartNumber", "Part Number", "", Nothing))
        ' The date is filled in once, when the tab is built, in year-month-day form.
        additionalStack.Children.Add(CreateVCTabInputText(designData, "DrawingDate", "Date", DateTime.Now.ToString("yyyy-MM-dd"), Nothing))

        ' Section header for Drawing Inputs
        additionalStack.Children.Add(CreateVCTabSectionHeader("DRAWING INPUTS"))

        Dim formerBottomOptions() As String = {"Fold over (Aluminum only)", ".5 mm"}
        ' The default passed is exactly the text of the second option.
        additionalStack.Children.Add(CreateVCTabInputCombo(designData, "FormerBottom", "Former Bottom", formerBottomOptions, ".5 mm"))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "VentHolePosition", "Vent Hole Position", "0", "(from top of former)"))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "NumVentHoles", "Number of Vent Holes", "0", Nothing))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "VentHoleDiameter", "Vent Hole Diameter", "0", Nothing))
        Dim leadWirePosOptions() As String = {"180°", "Pairs together"}
        additionalStack.Children.Add(CreateVCTabInputCombo(designData, "LeadWirePosition", "Lead Wire Position", leadWirePosOptions, "180°"))

        ' The DCR tolerance row comes from its own builder and sits between the lead wire and
        ' dimensional tolerance inputs.
        additionalStack.Children.Add(CreateVCTabDCRToleranceRow(designData))
        additionalStack.Children.Add(CreateVCTabInputText(designData, "DimTolerance", "Dimensional Tolerance", "±0.1", Nothing))

        Grid.SetColumn(additionalStack, 4)
        mainGrid.Children.Add(additionalStack)

        ' Add the main grid to the scrollViewer
        contentScroller.Content = mainGrid

        ' Add scrollViewer to the page (second row)
        pageGrid.Children.Add(contentScroller)

        ' The caller receives the outer two-row grid. The toolbar and the scroller are its only
        ' direct children.
        Return pageGrid
    End Function

#End Region

End Class
