Imports FenneLio.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ' Drawing-related constants
    ' Repository

#Region "Voice Coil Design Tab Helpers"
    ''' <summary>
    ''' Builds one labelled text-entry row as a three-column grid: a 130-wide label, an 80-wide box,
    ''' and a starred column for the optional italic grey hint. The box is registered in
    ''' designData.Controls under "VCDraw_" plus controlName. Because it is an indexer assignment, a
    ''' second row with the same controlName replaces the earlier entry.
    ''' </summary>
    Private Function CreateVCTabInputText(designData As DesignTabData, controlName As String, labelText As String,
                                          defaultValue As String, Optional hint As String = Nothing) As UIElement
        Dim container As New Grid()
        container.Margin = New Thickness(0, 3, 0, 3)
        container.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(130)})
        container.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(80)})
        container.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As New TextBlock With {
            .Text = labelText & ":",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11
        }
        Grid.SetColumn(label, 0)
        container.Children.Add(label)

        Dim input As New TextBox With {
            .Text = defaultValue,
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .Padding = New Thickness(3, 2, 3, 2),
            .Name = "VCDraw_" & controlName
        }
        ' Selecting the whole text on focus lets a new value be typed straight over the default.
        AddHandler input.GotFocus, Sub(s, ev)
                                       CType(s, TextBox).SelectAll()
                                   End Sub
        ' The first click on an unfocused box is marked handled and only gives focus, so the
        ' mouse-down cannot move the caret and undo the SelectAll from GotFocus. Once the box has
        ' keyboard focus, clicks position the caret normally.
        AddHandler input.PreviewMouseLeftButtonDown, Sub(s, ev)
                                                         Dim tb As TextBox = CType(s, TextBox)
                                                         If Not tb.IsKeyboardFocusWithin Then
                                                             ev.Handled = True
                                                             tb.Focus()
                                                         End If
                                                     End Sub
        Grid.SetColumn(input, 1)
        container.Children.Add(input)

        ' Register in designData.Controls so UpdateVoiceCoilTabDisplays can read it back
        designData.Controls("VCDraw_" & controlName) = input

        ' With no hint, the third column stays empty but still takes the remaining width.
        If Not String.IsNullOrEmpty(hint) Then
            Dim hintLabel As New TextBlock With {
                .Text = hint,
                .VerticalAlignment = VerticalAlignment.Center,
                .FontSize = 10,
                .Foreground = Brushes.Gray,
                .FontStyle = FontStyles.Italic,
                .Margin = New Thickness(5, 0, 0, 0)
            }
            Grid.SetColumn(hintLabel, 2)
            container.Children.Add(hintLabel)
        End If

        Return container
    End Function

    ''' <summary>
    ''' Builds a labelled picker row and registers the ComboBox under "VCDraw_" plus controlName,
    ''' replacing any earlier control with that key.
    ''' </summary>
    Private Function CreateVCTabInputCombo(designData As DesignTabData, controlName As String, labelText As String, options As String(), defaultValue As String) As UIElement
        Dim container As New Grid()
        container.Margin = New Thickness(0, 3, 0, 3)
        container.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(130)})
        container.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As New TextBlock With {
            .Text = labelText & ":",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        }
        Grid.SetColumn(label, 0)
        container.Children.Add(label)

        ' IsEditable together with IsReadOnly gives a text area that shows the selection, which
        ' the user cannot type into, so Text always matches one of the options.
        Dim combo As New ComboBox With {
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .Padding = New Thickness(3, 2, 3, 2),
            .Name = "VCDraw_" & controlName,
            .IsEditable = True,
            .IsReadOnly = True,
            .Background = Brushes.White
        }
        For Each opt In options
            combo.Items.Add(opt)
        Next
        ' Setting SelectedItem to a string that is not among the options leaves SelectedIndex at
        ' -1. The next check then falls back to the first option, while an empty options array
        ' leaves nothing selected.
        combo.SelectedItem = defaultValue
        If combo.SelectedIndex < 0 AndAlso combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If
        Grid.SetColumn(combo, 1)
        container.Children.Add(combo)

        designData.Controls("VCDraw_" & controlName) = combo

        Return container
    End Function

    ''' <summary>
    ''' Builds two stacked rows: an editable tolerance box seeded with "±5%", and a green readout of
    ''' the resulting resistance band. The box is registered in Controls as "VCDraw_DCRTolerance",
    ''' which is the key UpdateDCRRange reads. The readout is registered in VoiceCoilTabDisplays as
    ''' "DCRRange".
    ''' </summary>
    Private Function CreateVCTabDCRToleranceRow(designData As DesignTabData) As UIElement
        Dim panel As New StackPanel()
        panel.Margin = New Thickness(0, 3, 0, 3)

        ' DCR Tolerance input
        Dim toleranceGrid As New Grid()
        toleranceGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(130)})
        toleranceGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(60)})
        toleranceGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As New TextBlock With {
            .Text = "DCR Tolerance:",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11
        }
        Grid.SetColumn(label, 0)
        toleranceGrid.Children.Add(label)

        Dim input As New TextBox With {
            .Text = "±5%",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .Padding = New Thickness(3, 2, 3, 2),
            .Name = "VCDraw_DCRTolerance"
        }
        ' Same focus behaviour as the text-entry rows, so typing replaces the whole tolerance
        ' string.
        AddHandler input.GotFocus, Sub(s, ev) CType(s, TextBox).SelectAll()
        AddHandler input.PreviewMouseLeftButtonDown, Sub(s, ev)
                                                         Dim tb As TextBox = CType(s, TextBox)
                                                         If Not tb.IsKeyboardFocusWithin Then
                                                             ev.Handled = True
                                                             tb.Focus()
                                                         End If
                                                     End Sub
        Grid.SetColumn(input, 1)
        toleranceGrid.Children.Add(input)

        designData.Controls("VCDraw_DCRTolerance") = input

        panel.Children.Add(toleranceGrid)

        ' DCR Range display
        Dim rangeGrid As New Grid()
        rangeGrid.Margin = New Thickness(0, 2, 0, 0)
        rangeGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(130)})
        rangeGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim rangeLabel As New TextBlock With {
            .Text = "DCR Range:",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 10,
            .Foreground = Brushes.Gray
        }
        Grid.SetColumn(rangeLabel, 0)
        rangeGrid.Children.Add(rangeLabel)

        Dim rangeValue As New TextBlock With {
            .Text = "-",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 10,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Colors.DarkGreen),
            .Name = "VCDraw_DCRRange"
        }
        Grid.SetColumn(rangeValue, 1)
        rangeGrid.Children.Add(rangeValue)

        ' Plain assignment here, unlike the display rows, so rebuilding this row repoints
        ' "DCRRange" at the newest readout.
        designData.VoiceCoilTabDisplays("DCRRange") = rangeValue

        panel.Children.Add(rangeGrid)

        ' Add event handler for DCR tolerance changes to update range
        AddHandler input.TextChanged, Sub(s, ev) UpdateDCRRange(designData)

        Return panel
    End Function

    ''' <summary>
    ''' Recomputes the readout as DCR ± DCR×tolerance%. For example, a DCRdisp of 6.2 with "±5%"
    ''' gives 0.31, so the readout shows "5.89 - 6.51 Ω". Only tolerance edits are hooked to this
    ''' method in this row; a new DCRdisp value appears when UpdateVoiceCoilTabDisplays runs.
    ''' </summary>
    Private Sub UpdateDCRRange(designData As DesignTabData)
        If Not designData.VoiceCoilTabDisplays.ContainsKey("DCRRange") Then Return

        Dim rangeDisplay As TextBlock = designData.VoiceCoilTabDisplays("DCRRange")
        If rangeDisplay Is Nothing Then Return

        ' Get DCR value
        Dim dcrValue As Double = 0
        ' DCR comes from the "DCRdisp" entry in Controls and is read only if that entry is a
        ' TextBox. A missing entry, a non-TextBox, or unparsable text all leave dcrValue at 0.
        If designData.Controls.ContainsKey("DCRdisp") Then
            Dim dcrControl = designData.Controls("DCRdisp")
            If TypeOf dcrControl Is TextBox Then
                Double.TryParse(CType(dcrControl, TextBox).Text, dcrValue)
            End If
        End If

        ' A zero or negative DCR shows a dash instead of a meaningless band.
        If dcrValue <= 0 Then
            rangeDisplay.Text = "-"
            Return
        End If

        ' Get tolerance percentage (default to 5% if not specified)
        Dim tolerancePercent As Double = 5.0
        If designData.Controls.ContainsKey("VCDraw_DCRTolerance") Then
            Dim toleranceControl = designData.Controls("VCDraw_DCRTolerance")
            If TypeOf toleranceControl Is TextBox Then
                ' The "±" and "%" characters are stripped so that "±5%", "5%" and "5" all parse to
                ' 5.
                Dim toleranceText = CType(toleranceControl, TextBox).Text.Replace("±", "").Replace("%", "").Trim()
                ' Double.TryParse writes 0 into tolerancePercent on failure, so unparsable text
                ' such as "abc" collapses the band to min = max = DCR. The 5.0 default survives
                ' only when the tolerance control is absent or not a TextBox.
                Double.TryParse(toleranceText, tolerancePercent)
            End If
        End If

        ' Calculate range
        Dim toleranceValue = dcrValue * (tolerancePercent / 100.0)
        Dim minDCR = dcrValue - toleranceValue
        Dim maxDCR = dcrValue + toleranceValue

        ' Update display
        rangeDisplay.Text = $"{minDCR:F2} - {maxDCR:F2} Ω"
    End Sub

    ''' <summary>
    ''' Dark grey bar with bold white text, used to separate groups of rows. It registers nothing,
    ''' so it is never updated.
    ''' </summary>
    Private Function CreateVCTabSectionHeader(text As String) As UIElement
        Dim headerBorder As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(70, 70, 70)),
            .Padding = New Thickness(8, 4, 8, 4),
            .Margin = New Thickness(0, 10, 0, 5)
        }

        Dim header As New TextBlock With {
            .Text = text,
            .Foreground = Brushes.White,
            .FontWeight = FontWeights.Bold,
            .FontSize = 11
        }
        headerBorder.Child = header

        Return headerBorder
    End Function

    ''' <summary>
    ''' Builds a read-only row whose value starts as "-". The label column is COMBO_WIDTH (120) wide
    ''' rather than the 130 used by input rows. The TextBlock is keyed by the bare controlName, with
    ''' no "VCDraw_" prefix, so UpdateVoiceCoilTabDisplays mirrors whatever Controls holds under
    ''' that exact name.
    ''' </summary>
    Private Function CreateVCTabDisplayRow(designData As DesignTabData, controlName As String, labelText As String) As UIElement
        Dim rowGrid As New Grid()
        rowGrid.Margin = New Thickness(0, 2, 0, 2)
        rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COMBO_WIDTH)})
        rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As New TextBlock With {
            .Text = labelText & ":",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11
        }
        Grid.SetColumn(label, 0)
        rowGrid.Children.Add(label)

        Dim valueText As New TextBlock With {
            .Text = "-",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .FontWeight = FontWeights.SemiBold,
            .Name = "VCTab_" & controlName
        }
        Grid.SetColumn(valueText, 1)
        rowGrid.Children.Add(valueText)

        ' Register this display for updating
        If Not designData.VoiceCoilTabDisplays.ContainsKey(controlName) Then
            ' Only the first display registered for a name is kept. A row built later with the
            ' same name still appears, but it stays at "-" because it is never updated.
            designData.VoiceCoilTabDisplays(controlName) = valueText
        End If

        Return rowGrid
    End Function

    ''' <summary>
    ''' Like CreateVCTabDisplayRow, but with dark green text, for values the update pass finds in
    ''' OutputLabels rather than Controls. The row's label is also registered, under outputName
    ''' &amp; "_Label".
    ''' </summary>
    Private Function CreateVCTabOutputRow(designData As DesignTabData, outputName As String, labelText As String) As UIElement
        Dim rowGrid As New Grid()
        rowGrid.Margin = New Thickness(0, 2, 0, 2)
        rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COMBO_WIDTH)})
        rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As New TextBlock With {
            .Text = labelText & ":",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11
        }
        Grid.SetColumn(label, 0)
        rowGrid.Children.Add(label)

        Dim valueText As New TextBlock With {
            .Text = "-",
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 11,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(0, 100, 0)),
            .Name = "VCTab_" & outputName
        }
        Grid.SetColumn(valueText, 1)
        rowGrid.Children.Add(valueText)

        ' Register this display for updating
        If Not designData.VoiceCoilTabDisplays.ContainsKey(outputName) Then
            designData.VoiceCoilTabDisplays(outputName) = valueText
        End If

        ' Also store the label so it can be hidden when no value exists
        If Not designData.VoiceCoilTabDisplays.ContainsKey(outputName & "_Label") Then
            ' First registration wins here too, so a repeated outputName keeps pointing at the
            ' earliest row's label.
            designData.VoiceCoilTabDisplays(outputName & "_Label") = label
        End If

        Return rowGrid
    End Function

    ''' <summary>
    ''' Refreshes every registered display from its source. A matching Controls entry takes
    ''' priority, then a matching OutputLabels entry, and otherwise the display shows "-". Empty
    ''' source text also becomes "-". The DCR band is recomputed last from the same values.
    ''' </summary>
    Private Sub UpdateVoiceCoilTabDisplays(designData As DesignTabData)
        ' Returns early when nothing has been registered, so the DCR band is not recomputed
        ' either.
        If designData.VoiceCoilTabDisplays Is Nothing OrElse designData.VoiceCoilTabDisplays.Count = 0 Then Return

        For Each kvp In designData.VoiceCoilTabDisplays
            Dim controlName = kvp.Key
            Dim display = kvp.Value

            If display Is Nothing Then Continue For
            ' "DCRRange" is excluded because its text is computed by UpdateDCRRange, not copied
            ' from a source with the same key.
            If controlName = "DCRRange" Then Continue For ' Handled separately

            ' Skip *_Label entries — they are TextBlocks (Labels), not Controls or OutputLabels
            If controlName.EndsWith("_Label") Then
                ' A "_Label" entry is processed only if Controls or OutputLabels has a key with
                ' that same name. Otherwise it would reach the final Else and the row's label text
                ' would be overwritten with "-".
                If Not designData.Controls.ContainsKey(controlName) AndAlso
                   Not designData.OutputLabels.ContainsKey(controlName) Then Continue For
            End If

            ' Try to get value from Controls first (input values like VCID, Number_of_Layers, BLID, etc.)
            If designData.Controls.ContainsKey(controlName) Then
                Dim control = designData.Controls(controlName)
                ' Combo.Text is used rather than SelectedItem, so the display shows exactly what
                ' the picker shows. Controls that are neither ComboBox nor TextBox leave the
                ' display unchanged.
                If TypeOf control Is ComboBox Then
                    Dim combo = CType(control, ComboBox)
                    display.Text = If(String.IsNullOrEmpty(combo.Text), "-", combo.Text)
                ElseIf TypeOf control Is TextBox Then
                    Dim textInput = CType(control, TextBox)
                    display.Text = If(String.IsNullOrEmpty(textInput.Text), "-", textInput.Text)
                End If
            ElseIf designData.OutputLabels.ContainsKey(controlName) Then
                Dim outputLabel = designData.OutputLabels(controlName)
                ' A null OutputLabels entry leaves the display holding its previous text instead
                ' of resetting it.
                If outputLabel IsNot Nothing Then
                    display.Text = If(String.IsNullOrEmpty(outputLabel.Text), "-", outputLabel.Text)
                End If
            Else
                display.Text = "-"
            End If
        Next

        ' Update DCR Range
        UpdateDCRRange(designData)
    End Sub


    ''' <summary>
    ''' Refreshes the displays so they match what is passed to the drawing window. It then requires
    ''' a positive VCID and Winding_Height: either one missing or zero only sets an orange-red
    ''' warning and opens nothing. GatherVoiceCoilSpec packages the remaining values for
    ''' VoiceCoilDrawingWindow.
    ''' </summary>
    Private Sub CreateVoiceCoilDrawingWindow(designData As DesignTabData)
        ' Update displays with latest data
        UpdateVoiceCoilTabDisplays(designData)

        ' Validate required fields
        Dim vcid = GetDoubleValue(designData, "VCID", 0)
        Dim wh = GetDoubleValue(designData, "Winding_Height", 0)

        If vcid <= 0 OrElse wh <= 0 Then
            designData.VoiceCoilRefreshIndicator.Text = "⚠ Enter VCID and Winding Height to create drawing"
            designData.VoiceCoilRefreshIndicator.Foreground = Brushes.OrangeRed
            Return
        End If

        ' Gather all voice coil data
        Dim spec = GatherVoiceCoilSpec(designData)

        ' Create and show the drawing window (pass all data)
        Dim drawingWindow = New VoiceCoilDrawingWindow(spec)
        ' Setting Owner makes the drawing stay above this window, and WPF closes it when this
        ' window closes. Show is non-modal, so several drawings can be open while editing
        ' continues.
        drawingWindow.Owner = Me
        drawingWindow.Show()

        designData.VoiceCoilRefreshIndicator.Text = "Drawing window opened"
        designData.VoiceCoilRefreshIndicator.Foreground = Brushes.Green
    End Sub

    ''' <summary>
    ''' Checks the same VCID and Winding_Height requirement as the 2D path. It then resolves every
    ''' 3D parameter, substituting a fallback for each one that is missing, so the view always opens
    ''' once those two values are positive.
    ''' </summary>
    Private Sub CreateVoiceCoil3DWindow(designData As DesignTabData)
        ' Update displays with latest data
        UpdateVoiceCoilTabDisplays(designData)

        ' Validate required fields
        Dim vcid = GetDoubleValue(designData, "VCID", 0)
        Dim wh = GetDoubleValue(designData, "Winding_Height", 0)

        If vcid <= 0 OrElse wh <= 0 Then
            designData.VoiceCoilRefreshIndicator.Text = "⚠ Enter VCID and Winding Height to view 3D"
            designData.VoiceCoilRefreshIndicator.Foreground = Brushes.OrangeRed
            Return
        End If

        ' Extract parameters for 3D view

        ' Former height: prefer FormerHgt field, else Winding_Height*1.5 placeholder
        Dim formerHgt = GetDoubleValue(designData, "FormerHgt", 0)
        ' For example, a winding height of 10 gives a former height of 15 when FormerHgt is blank
        ' or not positive.
        If formerHgt <= 0 Then formerHgt = wh * 1.5

        ' Voice coil OD from computed output or estimate
        Dim vcod = GetOutputValue(designData, "VoiceCoilOD")
        ' With no positive computed OD, the coil is drawn 2 wider than its ID. For example, a VCID
        ' of 25 gives a VCOD of 27.
        If vcod <= 0 Then vcod = vcid + 2.0

        ' Former thickness from Former Material Properties (Thickness field on FormerMaterial table)
        Dim formerThickness As Double = 0.3
        ' The 0.3 thickness is kept when there is no part-number picker, its text is empty, or the
        ' repository returns Nothing for that text.
        If designData.Controls.ContainsKey("FormerPartNumber") Then
            Dim formerPNCombo As ComboBox = TryCast(designData.Controls("FormerPartNumber"), ComboBox)
            If formerPNCombo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPNCombo.Text) Then
                Dim fm = _formerRepo.GetByPartNumber(formerPNCombo.Text)
                If fm IsNot Nothing Then formerThickness = fm.Thickness
            End If
        End If

        ' Layers: parse max from Coil_Layer string
        Dim layers As Integer = 2
        If designData.Controls.ContainsKey("Coil_Layer") Then
            Dim layerCombo As ComboBox = TryCast(designData.Controls("Coil_Layer"), ComboBox)
            If layerCombo IsNot Nothing Then
                Dim layerStr = layerCombo.Text
                ' When ParseSteppedTriple returns a value, the larger of its first two elements
                ' becomes the layer count.
                Dim triple = ZenbeDor.Calculations.CoilCalculator.ParseSteppedTriple(layerStr)
                If triple IsNot Nothing Then
                    layers = Math.Max(triple(0), triple(1))
                ElseIf layerStr.Contains("1") Then
                    layers = 1
                ElseIf layerStr.Contains("2") Then
                    layers = 2
                ElseIf layerStr.Contains("3") Then
                    layers = 3
                ElseIf layerStr.Contains("4") Then
                    layers = 4
                End If
            End If
        End If

        ' Vent holes
        Dim numVentHoles As Integer = CInt(GetVCDrawDouble(designData, "NumVentHoles"))
        Dim ventHoleDiameter As Double = GetVCDrawDouble(designData, "VentHoleDiameter")
        Dim ventHolePosition As Double = GetVCDrawDouble(designData, "VentHolePosition")

        ' Former bottom type: read from FormerBottom selector
        Dim formerBottom As String = GetVCDrawComboText(designData, "FormerBottom")
        ' ".5 mm" is passed when the FormerBottom selector is missing or shows nothing.
        If String.IsNullOrEmpty(formerBottom) Then formerBottom = ".5 mm"

        ' Collar: from collar part number selection
        Dim collarId As String = ""
        If designData.Controls.ContainsKey("CollarPartNumber") Then
            Dim collarCombo As ComboBox = TryCast(designData.Controls("CollarPartNumber"), ComboBox)
            If collarCombo IsNot Nothing Then
                ' Unlike the former part number, which reads Text, the collar reads SelectedItem.
                ' With no selection the id is an empty string, not Nothing.
                collarId = If(collarCombo.SelectedItem?.ToString(), "")
            End If
        End If

        ' Create and show the 3D drawing window
        Dim threeDWindow = New VoiceCoil3DWindow(vcid, vcod, wh, formerHgt, formerThickness,
                                                    layers, numVentHoles, ventHoleDiameter, ventHolePosition,
                                                    formerBottom, collarId)
        ' Owned and non-modal, like the drawing window, so it closes with this window.
        threeDWindow.Owner = Me
        threeDWindow.Show()

        designData.VoiceCoilRefreshIndicator.Text = "3D view opened"
        designData.VoiceCoilRefreshIndicator.Foreground = Brushes.Green
    End Sub


#End Region
End Class
