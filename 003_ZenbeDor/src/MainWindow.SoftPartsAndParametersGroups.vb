Imports Microsoft.Win32
Imports FenneLio.Units
Imports System.Text.Json
Imports ZenbeDor.Models
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    '==========================================================================================================================
    ' Set/clear warning styling (orange bold) on a clearance output label.
    ' The label is shown orange when the frame inner is undersized vs. the magnet system.
    ' Fires whenever the user changes any variable that could affect the clearance.
    '==========================================================================================================================
    Private Sub SetClearanceLabelWarning(designData As DesignTabData, controlName As String, warn As Boolean, tip As String)
        ' The label is looked up first in Controls under controlName plus "_Label", which is the
        ' key AddCheckBoxRow registers its caption under, and then in OutputLabels under the same
        ' suffixed key. If neither holds a TextBlock, nothing changes. Any exception is swallowed,
        ' so a failed restyle never interrupts the edit that triggered it.
        Try
            Dim lbl As System.Windows.Controls.TextBlock = Nothing
            If designData.Controls.ContainsKey(controlName & "_Label") Then
                lbl = TryCast(designData.Controls(controlName & "_Label"), System.Windows.Controls.TextBlock)
            End If
            If lbl Is Nothing AndAlso designData.OutputLabels.ContainsKey(controlName & "_Label") Then
                lbl = designData.OutputLabels(controlName & "_Label")
            End If
            If lbl Is Nothing Then Exit Sub
            Dim fg = TryCast(lbl.Foreground, System.Windows.Media.SolidColorBrush)
            ' A label whose foreground is exactly red is left untouched in both directions. So a
            ' red label keeps its colour, weight and tooltip whether warn is True or False, and
            ' the orange warning never replaces it.
            If fg IsNot Nothing AndAlso fg.Color = System.Windows.Media.Colors.Red Then Exit Sub
            ' Warning state uses RGB(255,140,0) with bold weight, and the tooltip carries the
            ' explanation passed in tip.
            If warn Then
                lbl.Foreground = New System.Windows.Media.SolidColorBrush(
                    System.Windows.Media.Color.FromRgb(255, 140, 0))
                lbl.FontWeight = System.Windows.FontWeights.Bold
                lbl.ToolTip = tip
            Else
                ' Clearing restores the muted colour and normal weight that AddCheckBoxRow gives
                ' its captions, and removes the tooltip so a stale warning text does not linger.
                lbl.Foreground = New System.Windows.Media.SolidColorBrush(DarkTextMuted)
                lbl.FontWeight = System.Windows.FontWeights.Normal
                lbl.ToolTip = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Read the shorting structure parent controls (checkboxes, material combos, thicknesses)
    ''' from the panel into the design.
    ''' </summary>
    Private Sub PopulateShortingFromPanel(design As SpeakerDesign, designData As DesignTabData)
        ' Each Present flag ends up True only when its checkbox exists, is checked and is enabled,
        ' so a checked but disabled box still counts as absent. The whole block sits in one Try,
        ' and an exception part way through leaves the fields assigned before it in place and the
        ' later ones unchanged.
        Try
            ' Read shorting structure parent controls (checkboxes, material combos)
            ' into the design.
            Dim indCapCb = TryCast(designData.Controls.GetValueOrDefault("IndCap_Present"), CheckBox)
            ' When the checkbox is missing, the If yields False and AndAlso short-circuits, so
            ' IsEnabled is never read on a Nothing reference. The same pattern repeats for the two
            ' rings below.
            design.CopperCapPresent = If(indCapCb Is Nothing, False, indCapCb.IsChecked) AndAlso indCapCb.IsEnabled
            ' CopperCapThickness must be populated regardless of whether CuCap is checked.
            ' Input field is always visible (only the Present checkbox is permanently greyed out).
            ' Saving the value even when unchecked is intentionally harmless.
            design.CopperCapThickness = GetNumericValue(designData, "IndCap_Thickness")
            design.CopperCapHeight = GetNumericValue(designData, "IndCap_Height")
            Dim idRingCb = TryCast(designData.Controls.GetValueOrDefault("IndMagRing_Present"), CheckBox)
            design.IDRingPresent = If(idRingCb Is Nothing, False, idRingCb.IsChecked) AndAlso idRingCb.IsEnabled
            Dim idRingMat = GetComboValue(designData, "IndMagRing_Material")
            ' A null or empty material from the combo falls back to "Copper", so the design never
            ' receives a blank ring material.
            design.IDRingMaterial = If(String.IsNullOrEmpty(idRingMat), "Copper", idRingMat)
            ' IDRingThickness must be populated regardless of whether the ring is checked.
            ' Input field is always visible (only the Present checkbox is permanently greyed out).
            ' Saving the value even when unchecked is intentionally harmless.
            design.IDRingThickness = GetNumericValue(designData, "IndMagRing_Thickness")
            Dim tPoleRingCb = TryCast(designData.Controls.GetValueOrDefault("IndTPoleRing_Present"), CheckBox)
            design.TPoleRingPresent = If(tPoleRingCb Is Nothing, False, tPoleRingCb.IsChecked) AndAlso tPoleRingCb.IsEnabled
            Dim tPoleRingMat = GetComboValue(designData, "IndTPoleRing_Material")
            design.TPoleRingMaterial = If(String.IsNullOrEmpty(tPoleRingMat), "Copper", tPoleRingMat)
            ' TPoleRingThickness must be populated regardless of whether the ring is checked.
            ' Input field is always visible (only the Present checkbox is permanently greyed out).
            ' Saving the value even when unchecked is intentionally harmless.
            design.TPoleRingThickness = GetNumericValue(designData, "IndTPoleRing_Thickness")

        Catch ex As Exception

        End Try
    End Sub


    '===============================================================================================================================


    'Inductance data
    Private Function BuildInductanceInput(inputType As String, defaultValue As String, comboItems() As String) As System.Windows.Controls.Control
        ' The match on "combo" is an exact string comparison; any other inputType, including an
        ' empty one, produces a TextBox. The return type is the common Control base, so callers
        ' must cast to reach ComboBox or TextBox members.
        If inputType = "combo" Then
            ' IsEditable together with IsReadOnly shows the selected text in a text area while
            ' preventing the user from typing a value that is not in the list.
            Dim cb As New System.Windows.Controls.ComboBox With {
                .Height = COMBO_HEIGHT,
                .IsEditable = True,
                .IsReadOnly = True,
                .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
                .FontSize = 12,
                .Margin = New System.Windows.Thickness(0, 0, 0, 0),
                .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
                .Background = System.Windows.Media.Brushes.LightGray
            }
            ' With comboItems Nothing, the combo is returned with no items and no selection.
            If Not comboItems Is Nothing Then
                For Each item In comboItems
                    cb.Items.Add(item)
                Next
                ' Array.IndexOf matches the default by exact string equality. For example, with
                ' items {"Copper","Aluminum"} and default "Aluminum", idx is 1 and that item is
                ' selected; with default "Steel", idx is -1 and the first item is selected
                ' instead.
                Dim idx = Array.IndexOf(comboItems, defaultValue)
                If idx >= 0 Then
                    cb.SelectedIndex = idx
                Else
                    cb.SelectedIndex = 0
                End If
            End If
            Return cb
        Else
            ' The text box starts with defaultValue as its text and right-aligns its content so
            ' numeric entries line up.
            Dim tb As New System.Windows.Controls.TextBox With {
                .Text = defaultValue,
                .Height = COMBO_HEIGHT,
                .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
                .FontSize = 12,
                .Margin = New System.Windows.Thickness(0, 0, 0, 0),
                .VerticalAlignment = System.Windows.VerticalAlignment.Center,
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
                .HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right,
                .Background = System.Windows.Media.Brushes.LightGray
            }
            Return tb
        End If
    End Function


    ' ==================================================================================================================== >>
    ' Create Soft Parts Calculated Values Output Group
    Private Function CreateSoftPartsCalcGroup(designData As DesignTabData) As System.Windows.Controls.Grid
        ' The outer grid stacks two children in its single cell: the rounded outer border holding
        ' the rows, and a small caption border drawn over its top edge, giving a group-box look.
        Dim grid As New System.Windows.Controls.Grid With {.Margin = New System.Windows.Thickness(2, 10, 2, 2)}

        ' The 12 top padding pushes the rows below the caption that overlaps the top of this
        ' border.
        Dim outerBorder As New System.Windows.Controls.Border With {
            .Background = New System.Windows.Media.SolidColorBrush(SoftPartsColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .CornerRadius = New CornerRadius(12),
            .BorderThickness = New System.Windows.Thickness(1),
            .Padding = New System.Windows.Thickness(3, 12, 3, 3)
        }
        grid.Children.Add(outerBorder)

        ' The -8 top margin lifts the caption above the outer border's edge. Its background
        ' matches the group colour, so the border line is hidden behind the title text.
        Dim innerBorder As New System.Windows.Controls.Border With {
            .Background = New System.Windows.Media.SolidColorBrush(SoftPartsColor),
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
            .VerticalAlignment = System.Windows.VerticalAlignment.Top,
            .Margin = New System.Windows.Thickness(12, -8, 0, 0),
            .Padding = New System.Windows.Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }

        Dim innerText As New System.Windows.Controls.TextBlock With {
            .Text = "Soft Parts Calculated Values",
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontWeight = System.Windows.FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New System.Windows.Media.SolidColorBrush(SoftPartsAccent)
        }
        innerBorder.Child = innerText
        grid.Children.Add(innerBorder)

        ' Column 0 is a fixed 50 units for the value and column 1 stretches for the caption. No
        ' RowDefinitions are added here, unlike the Parameters group.
        Dim innerGrid As New System.Windows.Controls.Grid With {.Margin = New System.Windows.Thickness(0), .VerticalAlignment = System.Windows.VerticalAlignment.Bottom}
        With innerGrid
            .ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(50)})
            .ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        End With

        ' Each AddOutputRow call receives the next row index, so the rows appear in call order;
        ' the second argument is the initial text handed to each row.
        Dim row As Integer = 0
        AddOutputRow(innerGrid, designData, row, "ConeCms", "450", "Cone Cms (uM/N)")
        row += 1
        AddOutputRow(innerGrid, designData, row, "MaFreeAir", "12.56", "Ma Free Air (g)")
        row += 1
        AddOutputRow(innerGrid, designData, row, "MaInfiniteBaffle", "12.78", "Ma Infinite Baffle (g)")
        row += 1
        AddOutputRow(innerGrid, designData, row, "SpiderCms", "1024", "Spider Cms (uM/N)")
        row += 1
        AddOutputRow(innerGrid, designData, row, "NonCoilMass", "53.1", "Non-Coil mass (g)")
        row += 1

        outerBorder.Child = innerGrid
        Return grid
    End Function


    ' Create Parameters Section
    Private Function CreateParametersGroup(designData As DesignTabData) As System.Windows.Controls.Grid
        ' Built the same way as the soft-parts group (caption overlaid on a rounded border), but
        ' with the parameters colours and a top padding of 14.
        Dim grid As New System.Windows.Controls.Grid With {.Margin = New System.Windows.Thickness(2, 8, 2, 2)}

        Dim outerBorder As New System.Windows.Controls.Border With {
            .Background = New System.Windows.Media.SolidColorBrush(ParametersColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .CornerRadius = New CornerRadius(12),
            .BorderThickness = New System.Windows.Thickness(1),
            .Padding = New System.Windows.Thickness(3, 14, 3, 3)
        }
        grid.Children.Add(outerBorder)

        Dim innerBorder As New System.Windows.Controls.Border With {
            .Background = New System.Windows.Media.SolidColorBrush(ParametersColor),
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
            .VerticalAlignment = System.Windows.VerticalAlignment.Top,
            .Margin = New System.Windows.Thickness(12, -8, 0, 0),
            .Padding = New System.Windows.Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }

        Dim innerText As New System.Windows.Controls.TextBlock With {
            .Text = "Parameters",
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontWeight = System.Windows.FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New System.Windows.Media.SolidColorBrush(ParametersAccent)
        }
        innerBorder.Child = innerText
        grid.Children.Add(innerBorder)

        Dim innerGrid As New System.Windows.Controls.Grid With {.Margin = New System.Windows.Thickness(0)}
        With innerGrid
            ' Value column is 55 wide here, compared with 50 in the soft-parts group.
            .ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(55)})
            .ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
            ' Exactly 27 equal-height star rows are created for the 27 AddParamRow calls below
            ' (rows 0 through 26). A row added beyond index 26 would be clamped by the Grid into
            ' the last row and overlap it, so the loop bound must grow with the list.
            For i As Integer = 0 To 26
                .RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
            Next
        End With

        ' The row counter advances after every call; the final increment leaves it one past the
        ' last used row and it is not read again.
        Dim row As Integer = 0

        AddParamRow(innerGrid, designData, row, "ReSeries", "3.54", "Re Series (Ω)")
        row += 1
        AddParamRow(innerGrid, designData, row, "ReParallel", ".85", "Re Parallel (Ω)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Fo", "26.9", "Fo (Hz)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Fi", "26.78", "Fi (Hz)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Qts", ".503", "Qts")
        row += 1
        AddParamRow(innerGrid, designData, row, "FoQts", "53.48", "Fo / Qts (Hz)")
        row += 1
        AddParamRow(innerGrid, designData, row, "VasLiters", "108.7", "Vas (l)")
        row += 1
        AddParamRow(innerGrid, designData, row, "VasFt3", "3.84", "Vas (ft^3)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Qes", ".5625", "Qes")
        row += 1
        AddParamRow(innerGrid, designData, row, "Qms", "4.1", "Qms")
        row += 1
        AddParamRow(innerGrid, designData, row, "BL_TmS", "10.89", "BL (T·m) (S)")
        row += 1
        AddParamRow(innerGrid, designData, row, "BL_TmP", "3.12", "BL (T·m) (P)")
        row += 1
        ' The value text starts as a dash rather than a number for this row.
        AddParamRow(innerGrid, designData, row, "Le_mH", "—", "Le(x=0) (mH)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Mmd", "99.43", "Mmd (g)")
        row += 1
        AddParamRow(innerGrid, designData, row, "MmsFA", "111.99", "Mms FA (g)")
        row += 1
        AddParamRow(innerGrid, designData, row, "MmsIB", "112.71", "Mms IB (g)")
        row += 1
        AddParamRow(innerGrid, designData, row, "CmsUmN", "312.2", "Cms uM/N")
        row += 1
        AddParamRow(innerGrid, designData, row, "XmaxPhysical", "8", "Xmax physical (mm)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Xmax10", "10.11", "Xmax10 82% BL (mm)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Xmax20", "12.71", "Xmax20 70% BL (mm)")
        row += 1
        ' The initial text for this row carries a leading asterisk, so it is not a plain number.
        AddParamRow(innerGrid, designData, row, "GapSymOffset", "*1.25", "Gap Sym Offset (mm)")
        row += 1
        AddParamRow(innerGrid, designData, row, "SPL_1W1M_Re", "87.69", "SPL @ 1W/1M Re (dB)")
        row += 1
        AddParamRow(innerGrid, designData, row, "SPL_1W1M_Nom", "88.75", "SPL @ 1W/1M Nom (dB)")
        row += 1
        AddParamRow(innerGrid, designData, row, "SPL_283V_S", "91.25", "SPL @2.83V/1M S (dB)")
        row += 1
        AddParamRow(innerGrid, designData, row, "SPL_283V_P", "94.25", "SPL @2.83V/1M P (dB)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Rme", "33.5", "Rme BL^2/Re S (kg/s)")
        row += 1
        AddParamRow(innerGrid, designData, row, "Fme", "5.79", "Fme ( BL / Sqrt(Re) )")
        row += 1

        outerBorder.Child = innerGrid
        Return grid
    End Function

    ''' <summary>
    ''' The value TextBlock in column 0 is registered in OutputLabels under labelName with no
    ''' suffix, replacing any earlier entry with that key, so a rebuilt panel's labels are the ones
    ''' later lookups find. The caption in column 1 is not registered anywhere.
    ''' </summary>
    Private Sub AddParamRow(grid As System.Windows.Controls.Grid, designData As DesignTabData, row As Integer, labelName As String, value As String, labelText As String)
        ' Values are bold in the light text colour, while captions use the muted colour at normal
        ' weight, so values stand out from their names.
        Dim valLbl As New System.Windows.Controls.TextBlock With {
            .Text = value,
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontSize = 12,
            .FontWeight = System.Windows.FontWeights.Bold,
            .Margin = New System.Windows.Thickness(2, 0, 0, 0),
            .VerticalAlignment = System.Windows.VerticalAlignment.Center,
            .Foreground = New System.Windows.Media.SolidColorBrush(DarkTextLight)
        }

        System.Windows.Controls.Grid.SetRow(valLbl, row)
        System.Windows.Controls.Grid.SetColumn(valLbl, 0)
        grid.Children.Add(valLbl)
        designData.OutputLabels(labelName) = valLbl

        Dim nameLbl As New System.Windows.Controls.TextBlock With {
            .Text = labelText,
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New System.Windows.Thickness(4, 0, 0, 0),
            .VerticalAlignment = System.Windows.VerticalAlignment.Center,
            .Foreground = New System.Windows.Media.SolidColorBrush(DarkTextMuted)
        }
        System.Windows.Controls.Grid.SetRow(nameLbl, row)
        System.Windows.Controls.Grid.SetColumn(nameLbl, 1)
        grid.Children.Add(nameLbl)
    End Sub

    ' ==================================================================================================================
    '   Create a header with optional button
    Private Function CreateHeader(text As String) As System.Windows.Controls.Border
        ' A plain header: white background with only a 1-unit black line along the bottom. It has
        ' no button, unlike CreateHeaderWithButton.
        Dim border As New System.Windows.Controls.Border With {
            .Background = System.Windows.Media.Brushes.White,
            .BorderBrush = System.Windows.Media.Brushes.Black,
            .BorderThickness = New System.Windows.Thickness(0, 0, 0, 1)
        }
        Dim textBlock As New System.Windows.Controls.TextBlock With {
            .Text = text,
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontWeight = System.Windows.FontWeights.Bold,
            .FontSize = HEADER_FONT_SIZE,
            .Margin = New System.Windows.Thickness(5, 2, 0, 2)
        }
        border.Child = textBlock
        Return border
    End Function

    ''' <summary>
    ''' Returns a bottom-ruled header with the text on the left and a small button on the right.
    ''' </summary>
    Private Function CreateHeaderWithButton(text As String, buttonText As String) As System.Windows.Controls.Border
        Dim border As New System.Windows.Controls.Border With {
            .BorderBrush = System.Windows.Media.Brushes.Black,
            .BorderThickness = New System.Windows.Thickness(0, 0, 0, 1),
            .Background = System.Windows.Media.Brushes.White
        }

        Dim grid As New System.Windows.Controls.Grid
        grid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        ' The Auto column keeps the button at its own size on the right, while the star column
        ' gives the text all remaining width.
        grid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = System.Windows.GridLength.Auto})

        ' No FontFamily is set here, so this text inherits the font from its visual parent instead
        ' of using Segoe UI like the other headers.
        Dim textBlock As New System.Windows.Controls.TextBlock With {
            .Text = text,
            .FontWeight = System.Windows.FontWeights.Bold,
            .FontSize = HEADER_FONT_SIZE,
            .Margin = New System.Windows.Thickness(5, 2, 0, 2)
        }
        System.Windows.Controls.Grid.SetColumn(textBlock, 0)
        grid.Children.Add(textBlock)

        ' The button is 22 wide by 20 high. No Click handler is attached here, and
        ' the button is reachable only through the returned border's Grid child.
        Dim btn As New System.Windows.Controls.Button With {
            .Content = buttonText,
            .Width = 22,
            .Height = 20,
            .FontSize = 10,
            .Margin = New System.Windows.Thickness(0, 2, 5, 2)
        }
        System.Windows.Controls.Grid.SetColumn(btn, 1)
        grid.Children.Add(btn)

        border.Child = grid
        Return border
    End Function

    ''' <summary>
    ''' Builds one row of a StackPanel: a checkbox right-aligned in a fixed 127-wide column so it
    ''' sits against its caption, and the caption in a stretching column.
    ''' </summary>
    Private Sub AddCheckBoxRow(parent As System.Windows.Controls.StackPanel, designData As DesignTabData, controlName As String, labelText As String)
        Dim grid As New System.Windows.Controls.Grid With {.Margin = New System.Windows.Thickness(0, 1, 0, 1)}
        grid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(127)})
        grid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})

        Dim checkBox As New System.Windows.Controls.CheckBox With {
            .IsChecked = False,
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
            .VerticalAlignment = System.Windows.VerticalAlignment.Center,
            .Margin = New System.Windows.Thickness(0, 0, 2, 0),
            .TabIndex = _tabIndex
        }
        _tabIndex += 1
        ' The checkbox is stored under the bare controlName, the key PopulateShortingFromPanel
        ' reads (for example "IndCap_Present") and casts back to CheckBox.
        designData.Controls(controlName) = checkBox
        System.Windows.Controls.Grid.SetColumn(checkBox, 0)
        grid.Children.Add(checkBox)

        Dim label As New System.Windows.Controls.TextBlock With {
            .Text = labelText,
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New System.Windows.Thickness(5, 0, 0, 0),
            .VerticalAlignment = System.Windows.VerticalAlignment.Center,
            .Foreground = New System.Windows.Media.SolidColorBrush(DarkTextMuted)
        }
        System.Windows.Controls.Grid.SetColumn(label, 1)
        grid.Children.Add(label)

        ' The caption is stored under controlName plus "_Label", the first key
        ' SetClearanceLabelWarning searches when styling a clearance warning.
        designData.Controls(controlName & "_Label") = label
        parent.Children.Add(grid)
    End Sub

    ' ==================================================================================================================
    ' Sd display helpers — label and unit-aware conversion between internal m² and display unit
    Private Function SdLabelText() As String
        ' Only the exact value "cm2" gives the square-centimetre caption; anything else shows the
        ' square-metre caption.
        Return If(_sdDisplayUnit = "cm2", "Sd (cm^2)", "Sd (m^2)")
    End Function

    ''' <summary>
    ''' Takes an area already in cm². In cm² mode it prints up to two decimals, so 530.93 gives
    ''' "530.93" and 530 gives "530". Otherwise it divides by 10000 and prints up to four decimals,
    ''' so 530.93 becomes 0.053093 and prints as "0.0531". InvariantCulture always uses a dot as the
    ''' separator, whatever the user's locale.
    ''' </summary>
    Private Function SdCmToDisplayText(cm2 As Double) As String
        If _sdDisplayUnit = "cm2" Then
            Return cm2.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return (cm2 / 10000.0).ToString("0.####", System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Takes the internal m² value and prints a fixed number of decimals. For example, 0.0531 shows
    ''' as "531.00" in cm² mode and "0.0531" in m² mode. Because of this rounding, a value such as
    ''' 0.053093 m² displayed in m² mode and read back through SdDisplayToM2 returns as 0.0531.
    ''' </summary>
    Private Function SdM2ToDisplayText(m2 As Double) As String
        If _sdDisplayUnit = "cm2" Then
            Return (m2 * 10000.0).ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return m2.ToString("F4", System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Converts a display value back to the internal m². For example, 531 entered in cm² mode gives
    ''' 0.0531, while in m² mode the value passes through unchanged.
    ''' </summary>
    Private Function SdDisplayToM2(displayValue As Double) As Double
        If _sdDisplayUnit = "cm2" Then Return displayValue / 10000.0
        Return displayValue
    End Function

End Class
