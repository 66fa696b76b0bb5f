Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window


    ' Text colours used by the row builders

    ' Tab index counter for the created input controls


#Region "Reusable UI Builder Functions"
    ''' <summary>
    ''' Creates a labeled combo box (or numeric text box) input row.
    ''' Layout: [Input] [Label].
    ''' The input control is stored in designData.Controls.
    ''' </summary>
    Private Sub AddInputRow(parent As StackPanel, designData As DesignTabData, controlName As String,
                            labelText As String, defaultVal As String, Optional items As String() = Nothing,
                            Optional enabled As Boolean = True, Optional wide As Boolean = False,
                            Optional narrow As Boolean = False, Optional isEditable As Boolean = False,
                            Optional isNumericTextBox As Boolean = False)

        ' When both wide and narrow are True, narrow wins because it is checked last, so the width
        ' becomes 95 rather than 125.
        Dim comboWidth As Double = COMBO_WIDTH
        If wide Then
            comboWidth = COMBO_WIDTH_WIDE
        End If
        If narrow Then
            comboWidth = COMBO_WIDTH_NARROW
        End If

        ' The first column is fixed at 127, so even the widest input (125) leaves 2 pixels of
        ' margin; right alignment pushes narrower inputs against the label column, keeping the
        ' inputs' right edges aligned across rows.
        Dim row As New Grid()
        row.Margin = New Thickness(0, 1, 0, 1)
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(127)})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' A handler object is created only for numeric text boxes and stays referenced through the
        ' event delegates wired below, so each text box keeps its own handler for as long as those
        ' delegates are attached.
        Dim handler As InputBoxFocusHandler = Nothing
        ' Input control
        If isNumericTextBox Then
            handler = New InputBoxFocusHandler()
            handler.InputBox = New TextBox() With {
                .Width = comboWidth,
                .Height = COMBO_HEIGHT,
                .Text = defaultVal,
                .FontFamily = New FontFamily("Segoe UI"),
                .FontSize = 12,
                .IsEnabled = enabled,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .TabIndex = _tabIndex,
                .Background = Brushes.White
            }
            ' The counter advances once per created input, so tab order follows the order in which
            ' rows are built across all tabs.
            _tabIndex += 1
            AddHandler handler.InputBox.GotFocus, AddressOf handler.OnGotFocusSelectAll
            AddHandler handler.InputBox.PreviewMouseLeftButtonDown, AddressOf handler.OnPreviewMouseDown
            ' Only the shared NumericOnly filter is wired here, so these boxes accept digits and
            ' one decimal separator but no minus sign.
            AddHandler handler.InputBox.PreviewTextInput, AddressOf NumericOnly_PreviewTextInput
            ' Callers read and fill the input through this name, and the label that follows is
            ' stored under the same name with "_Label" appended.
            designData.Controls(controlName) = handler.InputBox
            Grid.SetColumn(handler.InputBox, 0)
            row.Children.Add(handler.InputBox)
        Else
            ' The combo is always put in editable mode so that its Text can show defaultVal;
            ' IsReadOnly then decides whether the user may actually type. With isEditable False,
            ' the user can only pick from the list.
            Dim combo As New ComboBox() With {
            .Width = comboWidth,
            .Height = COMBO_HEIGHT,
            .IsEditable = True,
            .IsReadOnly = Not isEditable,
            .Text = defaultVal,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .IsEnabled = enabled,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .TabIndex = _tabIndex,
            .Background = Brushes.White
        }
            ' This happens before the items are added, so a combo consumes exactly one tab index
            ' whether or not it has items.
            _tabIndex += 1
            If items IsNot Nothing Then
                For Each item In items
                    combo.Items.Add(item)
                Next
                ' Only set SelectedIndex for non-editable combos to prevent them from overriding the Text property
                If Not isEditable AndAlso items.Length > 0 Then
                    ' IndexOf needs an exact, case-sensitive match. With items {"4","8","16"} and
                    ' defaultVal "8", idx is 1 and "8" is selected; with defaultVal "6", idx is
                    ' -1, item 0 is selected and the combo shows "4" instead of the default.
                    Dim idx = Array.IndexOf(items, defaultVal)
                    If idx >= 0 Then
                        combo.SelectedIndex = idx
                    Else
                        combo.SelectedIndex = 0
                    End If
                End If
            End If
            ' Handle PreviewTextInput for editable combos to block invalid input
            If isEditable Then
                AddHandler combo.PreviewTextInput, AddressOf NumericOnly_PreviewTextInput
            End If
            designData.Controls(controlName) = combo
            Grid.SetColumn(combo, 0)
            row.Children.Add(combo)
        End If

        ' Label
        Dim label As New TextBlock() With {
            .Text = labelText,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New Thickness(5, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        }
        Grid.SetColumn(label, 1)
        row.Children.Add(label)
        ' The label is registered as well, so its text can be changed later.
        designData.Controls(controlName & "_Label") = label

        parent.Children.Add(row)
    End Sub

    ''' <summary>
    ''' Creates a combo box input row with a tooltip on both the combo and label.
    ''' </summary>
    Private Sub AddInputRowWithTooltip(parent As StackPanel, designData As DesignTabData, controlName As String,
                                       labelText As String, defaultVal As String, items As String(),
                                       tooltipText As String)

        Dim row As New Grid()
        row.Margin = New Thickness(0, 1, 0, 1)
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(127)})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' The combo takes no tab index and is skipped by Tab, so building these rows leaves
        ' _tabIndex unchanged. The label created below is not stored in designData.
        Dim combo As New ComboBox() With {
            .Width = COMBO_WIDTH,
            .Height = COMBO_HEIGHT,
            .IsEditable = True,
            .IsReadOnly = True,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .IsTabStop = False,
            .Background = Brushes.White
        }
        combo.ToolTip = tooltipText
        If items IsNot Nothing Then
            For Each item In items
                combo.Items.Add(item)
            Next
            ' Unlike AddInputRow, the selection is always set when items are given, and a default
            ' that is not in the list falls back to item 0.
            Dim idx = Array.IndexOf(items, defaultVal)
            If idx >= 0 Then
                combo.SelectedIndex = idx
            Else
                combo.SelectedIndex = 0
            End If
        End If
        designData.Controls(controlName) = combo
        Grid.SetColumn(combo, 0)
        row.Children.Add(combo)

        Dim label As New TextBlock() With {
            .Text = labelText,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New Thickness(5, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        }
        ' The same tooltip text is put on both the combo and the label, so hovering over either
        ' part of the row shows it.
        label.ToolTip = tooltipText
        Grid.SetColumn(label, 1)
        row.Children.Add(label)

        parent.Children.Add(row)
    End Sub

    ''' <summary>
    ''' Handles a signed numeric textbox: allows digits, "-" and "." or "," as decimal separators, and blocks any other input
    ''' </summary>
    Private Sub NumericSigned_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Each character is checked on its own, so a composition is rejected as a whole if any
        ' character is not a digit, '.', ',' or '-'. Position and count are not checked here.
        For Each c As Char In e.Text
            If Not Char.IsDigit(c) AndAlso c <> "."c AndAlso c <> ","c AndAlso c <> "-"c Then
                e.Handled = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles a standard numeric textbox, uses "." and "," as decimal separators, but only allows one decimal separator per textbox
    ''' </summary>
    Private Sub NumericOnly_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Rejecting as soon as one invalid character is found blocks the whole composition, so
        ' "1a" inserts nothing rather than just "1".
        For Each c As Char In e.Text
            If Not Char.IsDigit(c) AndAlso c <> "."c AndAlso c <> ","c Then
                e.Handled = True
                Return
            End If
        Next

        ' For a sender that is neither a TextBox nor a ComboBox, the current text stays empty and
        ' a separator is always let through.
        Dim currentText As String = ""
        If TypeOf sender Is TextBox Then
            currentText = CType(sender, TextBox).Text
        ElseIf TypeOf sender Is ComboBox Then
            currentText = CType(sender, ComboBox).Text
        End If

        ' Block decimal separator if one already exists
        If e.Text = "." OrElse e.Text = "," Then
            If currentText.Contains(".") OrElse currentText.Contains(",") Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a section header TextBlock.
    ''' </summary>
    Private Sub AddSectionLabel(parent As StackPanel, text As String, Optional accentColor As Color? = Nothing,
                                Optional designData As DesignTabData = Nothing, Optional storeKey As String = Nothing)
        ' The header goes straight into the parent panel with a small top margin to set it apart
        ' from the rows above; it is not placed inside a grid row.
        Dim tb As New TextBlock()
        tb.Text = text
        tb.FontFamily = New FontFamily("Segoe UI")
        tb.FontSize = 12
        tb.FontWeight = FontWeights.SemiBold
        tb.Margin = New Thickness(0, 3, 0, 0)
        ' Set foreground based on accentColor parameter
        If accentColor.HasValue Then
            ' The CType unwraps the nullable colour, which HasValue has just confirmed is present.
            tb.Foreground = New SolidColorBrush(CType(accentColor, Color))
        Else
            tb.Foreground = New SolidColorBrush(DarkTextMuted)
        End If
        parent.Children.Add(tb)
        ' The header is stored only when both designData and a non-empty key are given, so headers
        ' that never change can be added with just parent and text.
        If designData IsNot Nothing AndAlso Not String.IsNullOrEmpty(storeKey) Then
            designData.Controls(storeKey) = tb
        End If
    End Sub

    ''' <summary>
    ''' Creates a labeled output row with a value TextBlock (registered in DesignTabData.OutputControls).
    ''' </summary>
    Private Sub AddOutputRow(parent As StackPanel, designData As DesignTabData, controlName As String,
                             labelText As String, defaultValue As String)

        Dim row As New Grid()
        row.Margin = New Thickness(0, 1, 0, 1)
        ' The value column is fixed at 55 pixels. The value's MinWidth of 50 plus 6 pixels of
        ' horizontal padding gives 56, a pixel more than the column, so long values get clipped by
        ' the column instead of pushing the label right.
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(55)})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim tb As New TextBlock() With {
            .Text = defaultValue,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Foreground = New SolidColorBrush(DarkTextLight),
            .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(3, 1, 3, 1),
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .MinWidth = 50
        }
        ' Output values go into OutputControls, not Controls, so update code has to look in that
        ' collection; the label created below is not stored.
        designData.OutputControls(controlName) = tb
        Grid.SetColumn(tb, 0)
        row.Children.Add(tb)

        Dim label As New TextBlock() With {
            .Text = labelText,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New Thickness(5, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        }
        Grid.SetColumn(label, 1)
        row.Children.Add(label)

        parent.Children.Add(row)
    End Sub

    ''' <summary>
    ''' Creates a standalone saturation progress bar (no label).
    ''' Color gradient: green (0%) → yellow (60%) → red (100%).
    ''' Maximum set to 125.
    ''' </summary>
    Private Sub AddSaturationBar(parent As StackPanel, designData As DesignTabData, controlName As String)
        ' Maximum is 125 rather than 100, so Value is a share of 125; the
        ' starting Value of 50 fills 40 percent of the bar.
        Dim sat As New ProgressBar()
        sat.Height = 10
        sat.Margin = New Thickness(0, 0, 0, 1)
        sat.Maximum = 125
        sat.Value = 50

        Dim grad As New LinearGradientBrush()
        grad.StartPoint = New Point(0, 0)
        grad.EndPoint = New Point(1, 0)
        grad.GradientStops.Add(New GradientStop(Colors.Green, 0.0))
        grad.GradientStops.Add(New GradientStop(Colors.Yellow, 0.6))
        grad.GradientStops.Add(New GradientStop(Colors.Red, 1.0))
        ' The gradient is used as the bar's Foreground, which a ProgressBar paints on its filled
        ' part.
        sat.Foreground = grad

        designData.Controls(controlName) = sat
        parent.Children.Add(sat)
    End Sub

    ''' <summary>
    ''' Creates a section label inline with a saturation bar to its right.
    ''' A single hoverable ToolTip wraps the outer Grid container.
    ''' designData.Controls stores the bar at barName and its container at barName_Container.
    ''' Tooltip values are set at runtime.
    ''' </summary>
    Private Sub AddSectionLabelWithBar(parent As StackPanel, designData As DesignTabData,
                                       text As String, barName As String,
                                       Optional pctLabelName As String = Nothing,
                                       Optional accentColor As Color? = Nothing)
        Dim tooltipContentPanel As StackPanel
        ' The horizontal panel puts the fixed-width section text and the bar side by side; the
        ' whole panel is stored as barName_Row at the end so callers can show or hide label and
        ' bar together.
        Dim outerRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        outerRow.Margin = New Thickness(0, 2, 0, 0)

        ' Section text
        Dim lbl As New TextBlock()
        lbl.Text = text
        lbl.FontFamily = New FontFamily("Segoe UI")
        lbl.FontSize = 12
        lbl.FontWeight = FontWeights.SemiBold
        lbl.VerticalAlignment = VerticalAlignment.Center
        If accentColor.HasValue Then
            lbl.Foreground = New SolidColorBrush(CType(accentColor, Color))
        Else
            lbl.Foreground = New SolidColorBrush(DarkTextMuted)
        End If
        ' A fixed width of 65 makes bars in consecutive sections start at the same x position
        ' whatever the length of the header text.
        lbl.Width = 65
        outerRow.Children.Add(lbl)
        designData.Controls(barName & "_SectionLabel") = lbl

        ' Outer container Grid (holds background track + colored bar overlay; gets ToolTip)
        Dim barContainer As New Grid()
        barContainer.Width = COMBO_WIDTH
        barContainer.Height = 12
        barContainer.VerticalAlignment = VerticalAlignment.Center
        ' Clipping keeps the coloured rectangle inside the 120-pixel track whenever its width is
        ' set larger than the container.
        barContainer.ClipToBounds = True

        ' Background track rectangle
        Dim bg As New Rectangle()
        bg.Fill = New SolidColorBrush(Color.FromRgb(200, 200, 200))
        bg.Width = COMBO_WIDTH
        bg.Height = 12
        bg.HorizontalAlignment = HorizontalAlignment.Left
        barContainer.Children.Add(bg)

        ' Gradient fill bar
        Dim gradientBrush As New LinearGradientBrush()
        gradientBrush.StartPoint = New Point(0, 0)
        gradientBrush.EndPoint = New Point(1, 0)
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(13, 71, 40), 0.0))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(23, 121, 68), 0.64))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(216, 216, 12), 0.72))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 157, 36), 0.76))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 61, 81), 0.8))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 1, 4), 1.0))

        Dim progressBar As New Rectangle()
        progressBar.Fill = gradientBrush
        progressBar.Width = COMBO_WIDTH
        progressBar.Height = 12
        progressBar.HorizontalAlignment = HorizontalAlignment.Left
        barContainer.Children.Add(progressBar)

        ' Code that shows the level works through the rectangle stored under barName, while the
        ' grid under barName_Container carries the tooltip.
        designData.Controls(barName) = progressBar
        designData.Controls(barName & "_Container") = barContainer

        ' ── Hoverable ToolTip on barContainer ──
        Dim tooltip As New ToolTip()
        tooltip.Background = New SolidColorBrush(Color.FromRgb(40, 50, 65))
        tooltip.Foreground = New SolidColorBrush(Colors.WhiteSmoke)
        tooltip.BorderBrush = New SolidColorBrush(Color.FromRgb(100, 115, 135))
        tooltip.BorderThickness = New Thickness(1)
        tooltip.Padding = New Thickness(10, 8, 10, 8)
        tooltip.HasDropShadow = True

        ' The AddRow lambda below captures this variable, so it has to be assigned before the
        ' first AddRow call, or the rows would be added to Nothing.
        tooltipContentPanel = New StackPanel() With {.Orientation = Orientation.Vertical}

        Dim tooltipTitle As New TextBlock()
        tooltipTitle.Text = "Saturation"
        tooltipTitle.FontWeight = FontWeights.Bold
        tooltipTitle.FontSize = 12
        tooltipTitle.Foreground = New SolidColorBrush(Colors.WhiteSmoke)
        tooltipTitle.Margin = New Thickness(0, 0, 0, 6)
        tooltipContentPanel.Children.Add(tooltipTitle)

        ' Helper: label + value row
        Dim AddRow = Sub(labelTxt As String, valueName As String)
                         Dim r As New Grid()
                         r.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                         ' The fixed 60-pixel value column, with right-aligned text, lines up the
                         ' numbers of all four tooltip rows.
                         r.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(60)})

                         Dim l As New TextBlock()
                         l.Text = labelTxt
                         l.FontSize = 12
                         l.Foreground = New SolidColorBrush(DarkTextLight)
                         Grid.SetColumn(l, 0)
                         r.Children.Add(l)

                         Dim v As New TextBlock()
                         v.Text = "-"
                         v.FontWeight = FontWeights.Bold
                         v.FontSize = 12
                         v.Foreground = New SolidColorBrush(DarkTextMuted)
                         v.Margin = New Thickness(4, 0, 0, 0)
                         v.TextAlignment = TextAlignment.Right
                         Grid.SetColumn(v, 1)
                         r.Children.Add(v)

                         ' Register for runtime text binding
                         designData.Controls(valueName) = v

                         tooltipContentPanel.Children.Add(r)
                     End Sub

        ' Pole sat — Frontplate sat — Backplate sat
        AddRow("Pole sat:", barName & "_Popup_PoleSat")
        AddRow("Frontplate sat:", barName & "_Popup_FPSat")
        AddRow("Backplate sat:", barName & "_Popup_BPSat")

        ' ── Separator ──
        Dim sepApprox As New Border()
        sepApprox.Height = 1
        sepApprox.Background = New SolidColorBrush(Color.FromRgb(85, 100, 120))
        sepApprox.Margin = New Thickness(0, 5, 0, 5)
        tooltipContentPanel.Children.Add(sepApprox)
        ' Approx bg drop
        AddRow("Approx. Bg drop:", barName & "_Popup_BgDrop")

        ' The tooltip content is built once here; later updates change the stored TextBlocks
        ' inside it rather than replacing the content.
        tooltip.Content = tooltipContentPanel
        barContainer.ToolTip = tooltip
        ' The tooltip opens after 200 ms and stays up to 30 seconds, so the four values can be
        ' read, and it reopens after 100 ms when the pointer moves back onto the bar.
        ToolTipService.SetInitialShowDelay(barContainer, 200)
        ToolTipService.SetShowDuration(barContainer, 30000)
        ToolTipService.SetBetweenShowDelay(barContainer, 100)

        outerRow.Children.Add(barContainer)
        parent.Children.Add(outerRow)
        designData.Controls(barName & "_Row") = outerRow
    End Sub

    ''' <summary>
    ''' Creates an inline saturation bar row (no label).
    ''' </summary>
    Private Sub AddInlineSatBar(parent As StackPanel, designData As DesignTabData, barName As String)
        ' Same bar as AddSectionLabelWithBar, without the section text, the stored section label
        ' or the tooltip. Its keys follow the same barName, "_Container" and "_Row" pattern, so
        ' one update routine can drive both kinds of bar.
        Dim row As New StackPanel() With {.Orientation = Orientation.Horizontal}
        row.Margin = New Thickness(0, 4, 0, 1)

        Dim sat As New Grid()
        sat.Width = COMBO_WIDTH
        sat.Height = 12
        sat.VerticalAlignment = VerticalAlignment.Center
        sat.HorizontalAlignment = HorizontalAlignment.Left
        ' The 2-pixel left margin shifts this bar slightly to the right compared with a bar placed
        ' directly against the panel edge.
        sat.Margin = New Thickness(2, 0, 0, 0)
        sat.ClipToBounds = True
        ' Background track rectangle (fills to COMBO_WIDTH)
        Dim bg As New Rectangle()
        bg.Fill = New SolidColorBrush(Color.FromRgb(200, 200, 200))
        bg.Width = COMBO_WIDTH
        bg.Height = 12
        bg.HorizontalAlignment = HorizontalAlignment.Left
        sat.Children.Add(bg)

        ' Same stops as the labelled bar, so a given width shows the same colour in both kinds of
        ' bar.
        Dim gradientBrush As New LinearGradientBrush()
        gradientBrush.StartPoint = New Point(0, 0)
        gradientBrush.EndPoint = New Point(1, 0)
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(13, 71, 40), 0.0))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(23, 121, 68), 0.64))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(216, 216, 12), 0.72))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 157, 36), 0.76))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 61, 81), 0.8))
        gradientBrush.GradientStops.Add(New GradientStop(Color.FromRgb(255, 1, 4), 1.0))

        ' Gradient fill bar
        Dim progressBar As New Rectangle()
        progressBar.Fill = gradientBrush
        progressBar.Width = COMBO_WIDTH
        progressBar.Height = 12
        progressBar.HorizontalAlignment = HorizontalAlignment.Left
        sat.Children.Add(progressBar)

        ' The rectangle starts at the full 120-pixel width, so the bar looks full until its width
        ' is changed.
        designData.Controls(barName) = progressBar
        designData.Controls(barName & "_Container") = sat
        row.Children.Add(sat)
        parent.Children.Add(row)
        designData.Controls(barName & "_Row") = row
    End Sub

    ''' <summary>
    ''' Adds a grid row with a bold value TextBlock and a plain text label (registered in DesignTabData.OutputLabels).
    ''' </summary>
    Private Sub AddOutputRow(grid As Grid, designData As DesignTabData, row As Integer,
                                     labelName As String, value As String, labelText As String)
        ' Each call adds exactly one auto-height row, so callers pass row numbers 0, 1, 2… in call
        ' order; WPF places an element whose Grid.Row is beyond the defined rows in the last row.
        ' The grid's two columns must be defined by the caller, since none are added here.
        grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim tbOutput As New TextBlock()
        tbOutput.Text = value
        tbOutput.FontFamily = New FontFamily("Segoe UI")
        tbOutput.FontSize = 12
        tbOutput.FontWeight = FontWeights.Bold
        tbOutput.Foreground = New SolidColorBrush(DarkTextLight)
        tbOutput.Margin = New Thickness(2, 1, 0, 1)
        Grid.SetRow(tbOutput, row)
        Grid.SetColumn(tbOutput, 0)
        grid.Children.Add(tbOutput)
        ' Store value label in OutputLabels dictionary for later updates
        designData.OutputLabels(labelName) = tbOutput
        Dim tbLabel As New TextBlock()
        tbLabel.Text = labelText
        tbLabel.FontFamily = New FontFamily("Segoe UI")
        tbLabel.FontSize = 12
        tbLabel.Foreground = New SolidColorBrush(DarkTextMuted)
        tbLabel.Margin = New Thickness(4, 1, 0, 1)
        Grid.SetRow(tbLabel, row)
        Grid.SetColumn(tbLabel, 1)
        grid.Children.Add(tbLabel)
        ' The label is stored under labelName with "_Label" appended, next to the value, so both
        ' can be changed later.
        designData.OutputLabels(labelName & "_Label") = tbLabel
    End Sub

#End Region

End Class
