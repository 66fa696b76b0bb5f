Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports FenneLio.Data.Repositories
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Partial Public Class MainWindow
    Inherits Window

#Region "Helper Function Improvements for Designs Tab"


    ' Combo and textbox height

#End Region

#Region "Misc Group"

    ''' <summary>
    ''' Create the Misc. group: grey tile with QmsEstimate, BgAdjust, Offset.
    ''' </summary>
    Private Function CreateMiscGroup(designData As DesignTabData) As Grid
        ' The background tile and the header tab share one grid cell, so the header can sit on top
        ' of the tile's top border.
        Dim groupGrid As New Grid()
        ' The 11 top margin leaves room for the header tab, which its -8 top margin lifts above
        ' the tile.
        groupGrid.Margin = New Thickness(2, 11, 2, 2)
        groupGrid.Height = MISC_HEIGHT

        Dim backgroundBorder As New Border()
        backgroundBorder.Background = New SolidColorBrush(MiscColor)
        backgroundBorder.BorderBrush = New SolidColorBrush(DarkBorder)
        backgroundBorder.CornerRadius = New CornerRadius(12)
        backgroundBorder.BorderThickness = New Thickness(1)
        backgroundBorder.Padding = New Thickness(5, 14, 3, 3)
        groupGrid.Children.Add(backgroundBorder)

        ' Header with Grey accent
        Dim headerBorder As New Border()
        headerBorder.Background = New SolidColorBrush(MiscColor)
        headerBorder.HorizontalAlignment = HorizontalAlignment.Left
        headerBorder.VerticalAlignment = VerticalAlignment.Top
        ' The negative top margin lifts the tab across the tile border; filling the tab with the
        ' tile colour hides the border line behind the header text.
        headerBorder.Margin = New Thickness(12, -8, 0, 0)
        headerBorder.Padding = New Thickness(3, 0, 3, 0)
        headerBorder.CornerRadius = New CornerRadius(4, 4, 0, 0)

        Dim headerText As New TextBlock()
        headerText.Text = "Misc."
        headerText.FontFamily = New FontFamily("Segoe UI")
        headerText.FontWeight = FontWeights.SemiBold
        headerText.FontSize = HEADER_FONT_SIZE
        headerText.Foreground = New SolidColorBrush(MiscAccent)
        headerBorder.Child = headerText
        groupGrid.Children.Add(headerBorder)

        ' Rows are stacked vertically and the panel becomes the border's child only at the end,
        ' after the handlers are wired.
        Dim contentPanel As New StackPanel()
        contentPanel.Margin = New Thickness(0)

        ' QmsEstimate: narrow computed field
        AddInputRow(contentPanel, designData, "QmsEstimate", "Qms Estimate", "10.2",
                    New String() {}, True, False, False, True, False)

        ' BgAdjust is a percentage where 100 leaves results unchanged; see GetBgAdjustFactor.
        AddInputRow(contentPanel, designData, "BgAdjust", "Bg Adjust (%)", "100",
                    New String() {}, True, False, False, True, False)

        ' Offset: signed combo (allows ± sign)
        AddInputRow(contentPanel, designData, "Offset", "Offset (mm)", "0",
                    New String() {}, True, False, False, True, False)

        ' Change Offset preview handler from NumericOnly to NumericSigned
        If designData.Controls.ContainsKey("Offset") Then
            ' The Offset control is looked up by the key it was added under; if it is not a
            ' ComboBox, none of the handlers below are attached.
            Dim offsetCombo As ComboBox = TryCast(designData.Controls("Offset"), ComboBox)
            If offsetCombo IsNot Nothing Then
                ' Swapping the filters means only the signed one sees typed text for Offset, so a
                ' sign can be entered here but not in the other Misc. fields.
                RemoveHandler offsetCombo.PreviewTextInput, AddressOf NumericOnly_PreviewTextInput
                AddHandler offsetCombo.PreviewTextInput, AddressOf NumericSigned_PreviewTextInput

                ' The coil height is recomputed on three triggers (a list pick, leaving the field,
                ' or Enter), so a typed value takes effect without a selection change.
                AddHandler offsetCombo.SelectionChanged, Sub(sender, e)
                                                             UpdateCoilHeightDueToOffset(designData)
                                                         End Sub
                AddHandler offsetCombo.LostFocus, Sub(sender, e)
                                                      UpdateCoilHeightDueToOffset(designData)
                                                  End Sub
                ' Only Enter triggers the update; other keys pass through because e.Handled is
                ' never set.
                AddHandler offsetCombo.PreviewKeyDown, Sub(sender, e)
                                                           If e.Key = Key.Enter Then
                                                               UpdateCoilHeightDueToOffset(designData)
                                                           End If
                                                       End Sub
            End If
        End If

        ' BgAdjust uses the same three triggers as Offset but reruns RunCalculations for the whole
        ' design. Its input filter is left as AddInputRow set it.
        If designData.Controls.ContainsKey("BgAdjust") Then
            Dim bgAdjustCombo As ComboBox = TryCast(designData.Controls("BgAdjust"), ComboBox)
            If bgAdjustCombo IsNot Nothing Then
                AddHandler bgAdjustCombo.SelectionChanged, Sub(sender, e)
                                                               RunCalculations(designData)
                                                           End Sub
                AddHandler bgAdjustCombo.LostFocus, Sub(sender, e)
                                                        RunCalculations(designData)
                                                    End Sub
                AddHandler bgAdjustCombo.PreviewKeyDown, Sub(sender, e)
                                                             If e.Key = Key.Enter Then
                                                                 RunCalculations(designData)
                                                             End If
                                                         End Sub
            End If
        End If

        backgroundBorder.Child = contentPanel
        Return groupGrid
    End Function

#End Region

#Region "Bg Adjust Factor"

    ''' <summary>
    ''' Return the Br adjust factor (e.g. 0.90 for a 90% input) or 1.0 when BgAdjust is empty/zero/invalid.
    ''' </summary>
    Private Function GetBgAdjustFactor(designData As DesignTabData) As Double
        ' Values of zero or below return 1.0, so the factor is always positive. For example, 90
        ' gives 0.90, 120 gives 1.20, and -5 gives 1.0.
        Dim bgVal As Double = GetNumericValue(designData, "BgAdjust")
        If bgVal <= 0 Then Return 1.0
        Return bgVal / 100.0
    End Function

#End Region

#Region "QmsEstimate Computation"

    ''' <summary>
    ''' Compute the estimated Qms of the driver including glue-loss damping.
    ''' Qms_total = Qms_base / (1 + Dgl * Qms_base / (w0 * Mms_m))
    ''' Qms_base depends on the surround type (Foam 6.5, Cloth 7.5, other 5.5).
    ''' </summary>
    Private Sub UpdateQmsEstimate(designData As DesignTabData, result As ZenbeDor.Calculations.FinalCalculator.FinalResult, gapB As Double, windingHeightMm As Double)
        ' The whole estimate is guarded, so a failure leaves QmsEstimate showing its previous
        ' text. gapB and windingHeightMm come from the caller rather than the form.
        Try
            ' Surround-specific base Qms
            Dim Ch As Double
            ' Anything other than exactly "Foam" or "Cloth", including an empty selection, gets
            ' the 5.5 base.
            Dim surroundType As String = GetComboText(designData, "SurroundType")
            Select Case surroundType
                Case "Foam" : Ch = 6.5
                Case "Cloth" : Ch = 7.5
                Case Else : Ch = 5.5
            End Select

            Dim Dgl As Double = 0    ' default: no glue loss (no voice coil ID, no winding height, no gap,
            ' no former part number, or no material conductivity)
            Dim vcID As Double = GetNumericValue(designData, "VCID")
            Dim coilHeight As Double = windingHeightMm
            Dim formerPartNumber As String = GetComboText(designData, "FormerPartNumber")
            ' All four inputs must be present; otherwise Dgl stays 0 and the estimate is the plain
            ' base value Ch.
            If vcID > 0 AndAlso coilHeight > 0 AndAlso gapB > 0 AndAlso Not String.IsNullOrEmpty(formerPartNumber) Then
                ' -1 marks the conductivity as unknown, so the fallback below can tell it apart
                ' from a stored zero.
                Dim glueElecCond As Double = -1
                If _dbContext IsNot Nothing Then
                    Try
                        ' MAX picks the largest value if several active rows share the part
                        ' number. COALESCE yields -1 when none match; after the ×1e6 scaling that
                        ' is -1e6, still negative, so the fallback still runs. A found value is
                        ' multiplied by 1e6 to match the scale of the 3.7E+07 fallback.
                        glueElecCond = _dbContext.ExecuteScalar(Of Double)(
                            "SELECT COALESCE(MAX(ElecConductivity_MSm), -1) FROM FormerMaterials " &
                            "WHERE PartNumber = @PartNumber AND IsActive = 1",
                            New Dictionary(Of String, Object) From {{"@PartNumber", formerPartNumber}}) * 1.0E+06
                    Catch
                        ' A failed query is handled the same way as a missing row.
                        glueElecCond = -1
                    End Try
                End If
                If glueElecCond < 0 Then
                    ' Any part number containing "AL", in any letter case, gets 3.7E+07 and
                    ' everything else gets 0, which disables glue loss. A stored conductivity of
                    ' exactly 0 skips this fallback and then fails the test below, so it also
                    ' leaves Dgl at 0.
                    glueElecCond = If(formerPartNumber.ToUpperInvariant().Contains("AL"), 3.7E+07, 0)
                End If
                If glueElecCond > 0 Then
                    ' The database thickness replaces the 0.1 mm default only when a matching
                    ' former has a positive thickness.
                    Dim tChDefault As Double = 0.1  ' 100 µm = 0.1 mm default
                    If _formerRepo IsNot Nothing Then
                        Dim formerMat As FormerMaterial = _formerRepo.GetByPartNumber(formerPartNumber)
                        If formerMat IsNot Nothing AndAlso formerMat.Thickness > 0 Then
                            tChDefault = formerMat.Thickness
                        End If
                    End If
                    ' Dividing the diameter in mm by 2000 gives the radius in metres; for example,
                    ' VCID 25 mm gives 0.0125 m.
                    Dim L_m As Double = vcID / 2000.0        ' mm to m (VC inner radius)
                    Dim t_ch_m As Double = tChDefault / 1000.0  ' mm to m
                    Dim h_m As Double = coilHeight / 1000.0  ' mm to m (coil height)
                    ' Dgl is the product of the circumference 2πr, thickness t, coil height h,
                    ' conductivity and gapB squared. For example, r 0.0125, t 0.0001, h 0.01,
                    ' conductivity 3.7e7 and B 1 give 2π·0.0125·0.0001·0.01·3.7e7 ≈ 2.91.
                    Dgl = 2 * Math.PI * L_m * t_ch_m * h_m * glueElecCond * gapB * gapB
                End If
            End If

            ' Compute estimated combined Qms with glue-loss damping at Fo.
            Dim estimatedQms As Double = Ch
            ' The damped formula divides by omega0·Mms, so it runs only when Fo and MmsFreeAir are
            ' positive; otherwise Ch is shown unchanged.
            If Dgl > 0 AndAlso result.Fo > 0 AndAlso result.MmsFreeAir > 0 Then
                Dim omega0 As Double = 2 * Math.PI * result.Fo
                Dim Mms_m As Double = result.MmsFreeAir / 1000.0  ' kg
                ' Continuing the example with Fo 50 Hz and MmsFreeAir 20 g: omega0·Mms ≈
                ' 314.16·0.02 = 6.28, and with Ch 6.5 the result is 6.5/(1 + 2.91·6.5/6.28) ≈
                ' 6.5/4.01 ≈ 1.62.
                estimatedQms = Ch / (1 + Dgl * Ch / (omega0 * Mms_m))
            End If
            ' Formatted with one decimal, so 1.623 is shown as 1.6.
            SetControlValue(designData, "QmsEstimate", estimatedQms.ToString("F1"))
        Catch ex As Exception
            ' Keep previous value on error
        End Try
    End Sub

#End Region

#Region "Bg Adjust Orange Text"

    ''' <summary>
    ''' Set the foreground of a control's label to Red (BgAdjust applied) or DarkTextLight (normal).
    ''' </summary>
    Private Sub MarkBgAdjusted(designData As DesignTabData, controlName As String, isAdjusted As Boolean)
        ' OutputLabels is tried first. OutputControls is consulted only when OutputLabels has no
        ' entry, or a Nothing entry, for the name. A name found in neither is ignored.
        Dim outputLabel As TextBlock = Nothing
        If designData.OutputLabels.ContainsKey(controlName) Then
            outputLabel = designData.OutputLabels(controlName)
        End If
        If outputLabel Is Nothing AndAlso designData.OutputControls.ContainsKey(controlName) Then
            outputLabel = designData.OutputControls(controlName)
        End If

        If outputLabel IsNot Nothing Then
            ' Adjusted outputs turn red; resetting creates a new DarkTextLight brush each time.
            outputLabel.Foreground = If(isAdjusted, Brushes.Red, New SolidColorBrush(DarkTextLight))
        End If
    End Sub

#End Region

#Region "Inductance Control Structure"

    ''' <summary>
    ''' Create the "Inductance Control" group tile with 3 structures: Copper cap, Magnet ID ring, T-Pole ring.
    ''' </summary>
    Private Function CreateInductanceControlGroup(designData As DesignTabData) As Grid
        ' Same layered tile-and-header layout as the Misc. group, but with no fixed height, so the
        ' tile grows with its three structure rows.
        Dim groupGrid As New Grid()
        groupGrid.Margin = New Thickness(2, 11, 2, 2)

        Dim backgroundBorder As New Border()
        backgroundBorder.Background = New SolidColorBrush(InductanceColor)
        backgroundBorder.BorderBrush = New SolidColorBrush(DarkBorder)
        backgroundBorder.CornerRadius = New CornerRadius(12)
        backgroundBorder.BorderThickness = New Thickness(1)
        backgroundBorder.Padding = New Thickness(5, 14, 3, 3)
        groupGrid.Children.Add(backgroundBorder)

        ' Header with accent
        Dim headerBorder As New Border()
        headerBorder.Background = New SolidColorBrush(InductanceColor)
        headerBorder.HorizontalAlignment = HorizontalAlignment.Left
        headerBorder.VerticalAlignment = VerticalAlignment.Top
        headerBorder.Margin = New Thickness(12, -8, 0, 0)
        headerBorder.Padding = New Thickness(3, 0, 3, 0)
        headerBorder.CornerRadius = New CornerRadius(4, 4, 0, 0)

        Dim headerText As New TextBlock()
        headerText.Text = "Inductance Control"
        headerText.FontFamily = New FontFamily("Segoe UI")
        headerText.FontWeight = FontWeights.SemiBold
        headerText.FontSize = HEADER_FONT_SIZE
        headerText.Foreground = New SolidColorBrush(InductanceAccent)
        headerBorder.Child = headerText
        groupGrid.Children.Add(headerBorder)

        Dim contentPanel As New StackPanel()
        contentPanel.Margin = New Thickness(0)
        contentPanel.VerticalAlignment = VerticalAlignment.Top

        ' Get shorting materials list
        Dim shortingMaterialList As String() = If(_shortingMaterials.Count > 0,
            _shortingMaterials.ToArray(),
            New String() {})

        ' ── Structure 1: Copper cap ──
        AddInductanceStructure(contentPanel, designData,
                       "IndCap_Present", "Copper Cap",
                       "Copper cap on pole. Thickness (mm radial) and Height (mm axial).",
                       "Thk", "IndCap_Thickness", "0", "textbox", Nothing,
                       "Hgt", "IndCap_Height", "0", "textbox", Nothing)

        ' Checking, unchecking or leaving the thickness box recomputes the pole-diameter
        ' reduction, so PPOD or FPOD follows the cap state.
        Dim indCapPresent As CheckBox = TryCast(designData.Controls("IndCap_Present"), CheckBox)
        Dim indCapThickNum As TextBox = TryCast(designData.Controls("IndCap_Thickness"), TextBox)
        If indCapPresent IsNot Nothing Then
            AddHandler indCapPresent.Checked, Sub(sender, e)
                                                  ApplyCapPoleReduction(designData)
                                              End Sub
            AddHandler indCapPresent.Unchecked, Sub(sender, e)
                                                    ApplyCapPoleReduction(designData)
                                                End Sub
        End If
        ' Only LostFocus is hooked, so a typed thickness applies when the user leaves the box, not
        ' on every keystroke. The height box has no handler because the reduction uses thickness
        ' only.
        If indCapThickNum IsNot Nothing Then
            AddHandler indCapThickNum.LostFocus, Sub(sender, e)
                                                     ApplyCapPoleReduction(designData)
                                                 End Sub
        End If

        ' ── Structure 2: Magnet ID ring ──
        AddInductanceStructure(contentPanel, designData,
                       "IndMagRing_Present", "Magnet ID Ring",
                       "Conductive ring on magnet inside diameter. Material (Copper/Aluminum), Thickness (mm radial).",
                       "Mat", "IndMagRing_Material", "Copper", "combo", shortingMaterialList,
                       "Thk", "IndMagRing_Thickness", "0", "textbox", Nothing)

        ' ── Structure 3: T-Pole ring ──
        AddInductanceStructure(contentPanel, designData,
                       "IndTPoleRing_Present", "T-Pole Ring",
                       "Conductive ring on T-Pole shaft (T-Pole topology only). Material (Copper/Aluminum), Thickness (mm radial).",
                       "Mat", "IndTPoleRing_Material", "Copper", "combo", shortingMaterialList,
                       "Thk", "IndTPoleRing_Thickness", "0", "textbox", Nothing)

        ' The content is attached before the geometry update below, which finds the new controls
        ' through designData.Controls.
        backgroundBorder.Child = contentPanel

        ' Default state for standard geometry
        UpdateInductanceControlForGeometry(designData, "Standard")

        Return groupGrid
    End Function

    ''' <summary>
    ''' Add an Inductance Control structure.
    ''' Outer Grid: Column[0]=checkbox(22 w), Column[1]=name(1*).
    ''' Inner Grid: Column[0]=input1(COMBO_WIDTH_NARROW w), Column[1]=sub1Label, Column[2]=input2(COMBO_WIDTH_NARROW w), Column[3]=sub2Label.
    ''' Both directly in stack so all rows across structures align in a shared column grid.
    ''' </summary>
    Private Sub AddInductanceStructure(stack As StackPanel, designData As DesignTabData,
                         chkKey As String, structureName As String, toolTipText As String,
                         sub1Label As String, sub1Key As String, sub1Default As String, sub1Type As String, sub1ComboItems As String(),
                         sub2Label As String, sub2Key As String, sub2Default As String, sub2Type As String, sub2ComboItems As String())
        ' One brush instance is shared by this row's name label and both sub labels.
        Dim darkBrush As New SolidColorBrush(DarkTextMuted)
        ' For example, "IndCap_Present" becomes "IndCap". The extra keys registered below
        ' (_NameLabel, _Input1, _Input2, _Sub1Label, _Sub2Label) use this prefix and are what
        ' SetInductanceRowEnabled looks up.
        Dim groupKey As String = chkKey.Replace("_Present", "")

        ' ── Outer Grid: checkbox + name label ──
        Dim outerGrid As New Grid()
        outerGrid.Margin = New Thickness(0, 3, 0, 1)
        With outerGrid.ColumnDefinitions
            ' The checkbox column is 22 wide, giving a square cell; the name
            ' takes the remaining width.
            .Add(New ColumnDefinition With {.Width = New GridLength(22)})
            .Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        End With

        ' OuterGrid.Column[0]: CheckBox
        Dim presentCheckBox As New CheckBox()
        presentCheckBox.VerticalAlignment = VerticalAlignment.Center
        presentCheckBox.Margin = New Thickness(2, 0, 0, 0)
        presentCheckBox.IsChecked = False
        If Not String.IsNullOrEmpty(toolTipText) Then presentCheckBox.ToolTip = toolTipText
        Grid.SetColumn(presentCheckBox, 0)
        outerGrid.Children.Add(presentCheckBox)
        ' Registered under the caller's key, which ApplyCapPoleReduction and
        ' SetInductanceRowEnabled read back as prefix plus "_Present".
        designData.Controls(chkKey) = presentCheckBox

        ' OuterGrid.Column[1]: Name Label
        Dim nameLabel As New TextBlock() With {
            .Text = structureName,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = darkBrush,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(4, 0, 0, 0)
        }
        If Not String.IsNullOrEmpty(toolTipText) Then nameLabel.ToolTip = toolTipText
        Grid.SetColumn(nameLabel, 1)
        outerGrid.Children.Add(nameLabel)
        designData.Controls(groupKey & "_NameLabel") = nameLabel

        stack.Children.Add(outerGrid)

        ' ── Inner Grid: input1 + sub1Label + input2 + sub2Label ──
        Dim innerGrid As New Grid()
        innerGrid.Margin = New Thickness(0, 1, 0, 3)
        With innerGrid.ColumnDefinitions
            .Add(New ColumnDefinition With {.Width = New GridLength(COMBO_WIDTH_NARROW)})
            ' Fixed widths for input, sub1 label, input and sub2 label (27) keep the three
            ' structures' rows aligned in the shared stack.
            .Add(New ColumnDefinition With {.Width = New GridLength(26)})
            .Add(New ColumnDefinition With {.Width = New GridLength(COMBO_WIDTH_NARROW)})
            .Add(New ColumnDefinition With {.Width = New GridLength(27)})
        End With

        ' InnerGrid.Column[0]: Input 1 (disabled until the checkbox is checked)
        Dim input1 As Control = BuildInductanceInput(sub1Type, sub1Default, sub1ComboItems)
        input1.Width = COMBO_WIDTH_NARROW
        input1.HorizontalAlignment = HorizontalAlignment.Left
        Grid.SetColumn(input1, 0)
        innerGrid.Children.Add(input1)
        ' Each input is stored twice: under its data key for value reads, and under the generic
        ' _Input1 or _Input2 key used for enabling and colouring the row.
        designData.Controls(sub1Key) = input1
        designData.Controls(groupKey & "_Input1") = input1
        ' Inputs start disabled to match the checkbox, which starts unchecked.
        input1.IsEnabled = False

        ' InnerGrid.Column[1]: Sub1 Label
        Dim sub1Lbl As New TextBlock() With {
            .Text = sub1Label,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Foreground = darkBrush,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(4, 0, 0, 0)
        }
        Grid.SetColumn(sub1Lbl, 1)
        innerGrid.Children.Add(sub1Lbl)
        designData.Controls(groupKey & "_Sub1Label") = sub1Lbl

        ' InnerGrid.Column[2]: Input 2 (disabled until the checkbox is checked)
        Dim input2 As Control = BuildInductanceInput(sub2Type, sub2Default, sub2ComboItems)
        input2.Width = COMBO_WIDTH_NARROW
        input2.HorizontalAlignment = HorizontalAlignment.Left
        Grid.SetColumn(input2, 2)
        innerGrid.Children.Add(input2)
        designData.Controls(sub2Key) = input2
        designData.Controls(groupKey & "_Input2") = input2
        input2.IsEnabled = False

        ' InnerGrid.Column[3]: Sub2 Label
        Dim sub2Lbl As New TextBlock() With {
            .Text = sub2Label,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Foreground = darkBrush,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(4, 0, 0, 0)
        }
        Grid.SetColumn(sub2Lbl, 3)
        innerGrid.Children.Add(sub2Lbl)
        designData.Controls(groupKey & "_Sub2Label") = sub2Lbl

        stack.Children.Add(innerGrid)

        ' These handlers toggle IsEnabled and the matching White or LightGray input background,
        ' using the same colours as SetInductanceRowEnabled.
        AddHandler presentCheckBox.Checked, Sub(sender, e)
                                                input1.IsEnabled = True
                                                input2.IsEnabled = True
                                                input1.Background = Brushes.White
                                                input2.Background = Brushes.White
                                            End Sub
        AddHandler presentCheckBox.Unchecked, Sub(sender, e)
                                                  input1.IsEnabled = False
                                                  input2.IsEnabled = False
                                                  input1.Background = Brushes.LightGray
                                                  input2.Background = Brushes.LightGray
                                              End Sub
    End Sub

    ''' <summary>
    ''' Enable or disable an Inductance structure row (checkbox label + input1 + input2).
    ''' </summary>
    Private Sub SetInductanceRowEnabled(designData As DesignTabData, prefix As String, enabled As Boolean)
        ' GetValueOrDefault gives Nothing for a missing key, so a prefix with no registered row
        ' leaves every variable Nothing and the method changes nothing.
        Dim presentCheckBox As CheckBox = TryCast(designData.Controls.GetValueOrDefault(prefix & "_Present"), CheckBox)
        Dim nameLabel As TextBlock = TryCast(designData.Controls.GetValueOrDefault(prefix & "_NameLabel"), TextBlock)
        Dim sub1Label As TextBlock = TryCast(designData.Controls.GetValueOrDefault(prefix & "_Sub1Label"), TextBlock)
        Dim sub2Label As TextBlock = TryCast(designData.Controls.GetValueOrDefault(prefix & "_Sub2Label"), TextBlock)
        Dim input1 As Control = TryCast(designData.Controls.GetValueOrDefault(prefix & "_Input1"), Control)
        Dim input2 As Control = TryCast(designData.Controls.GetValueOrDefault(prefix & "_Input2"), Control)

        ' Everything depends on the checkbox: if it is missing, no label or input is touched.
        If presentCheckBox IsNot Nothing Then
            ' Always set label colors
            ' This ensures labels appear with correct color in both enabled and disabled states
            Dim darkBrush As New SolidColorBrush(DarkTextMuted)
            If nameLabel IsNot Nothing Then nameLabel.Foreground = darkBrush
            If sub1Label IsNot Nothing Then sub1Label.Foreground = darkBrush
            If sub2Label IsNot Nothing Then sub2Label.Foreground = darkBrush

            presentCheckBox.IsEnabled = enabled
            If Not enabled Then
                ' Clearing the check raises Unchecked, so the row's own handler disables the
                ' inputs and, for the copper cap, ApplyCapPoleReduction also runs.
                presentCheckBox.IsChecked = False
            End If
            ' When disabled, treat the row as unchecked so the inputs show LightGray.
            Dim isChecked As Boolean = If(enabled, presentCheckBox.IsChecked, False)
            ' If the row is enabled and checked, the inputs are enabled on White. If it is enabled
            ' but unchecked, or disabled, they are disabled on LightGray.
            Dim bgBrush As Brush = If(isChecked, Brushes.White, Brushes.LightGray)
            If input1 IsNot Nothing Then
                input1.IsEnabled = isChecked
                input1.Background = bgBrush
            End If
            If input2 IsNot Nothing Then
                input2.IsEnabled = isChecked
                input2.Background = bgBrush
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update Inductance structure availability based on motor geometry.
    ''' </summary>
    Private Sub UpdateInductanceControlForGeometry(designData As DesignTabData, geometry As String)
        Try
            ' Geometry strings are compared exactly. An unrecognised value counts as neither TPole
            ' nor CYoke, so it gets the same rows as Standard.
            Dim isStandard As Boolean = (geometry = "Standard")
            Dim isTPole As Boolean = (geometry = "TPole")
            Dim isCYoke As Boolean = (geometry = "CYoke")
            ' The copper cap is available for every geometry, the magnet ID ring for all but
            ' CYoke, and the T-Pole ring only for TPole. For CYoke, for example, the cap stays on
            ' while the magnet ring is disabled and unchecked.
            SetInductanceRowEnabled(designData, "IndCap", True)
            SetInductanceRowEnabled(designData, "IndMagRing", Not isCYoke)
            ' The geometry argument only drives row availability; ApplyCapPoleReduction reads the
            ' MotorGeometry combo itself to choose PPOD or FPOD.
            SetInductanceRowEnabled(designData, "IndTPoleRing", isTPole)
            ' Re-apply cap reduction in case Copper Cap is already checked
            ' (its Checked event does not re-fire for the already-checked state).
            ApplyCapPoleReduction(designData)
        Catch ex As Exception
            ' Ignore errors during geometry update
        End Try
    End Sub

    ''' <summary>
    ''' Apply cap-length reduction to PPOD or FPOD inputs when Inductance Control Copper Cap
    ''' is enabled. Cap length = 2 * IndCap_Thickness (mm).
    '''   Non-CYoke: PPOD -= capLen
    '''   CYoke:     FPOD -= capLen
    ''' When the geometry switches (target field changes), the delta is first reversed
    ''' before applying the new delta, so no double-application occurs.
    ''' </summary>
    Private Sub ApplyCapPoleReduction(designData As DesignTabData)
        ' State between calls lives in designData: AppliedCapTarget is the field last reduced and
        ' AppliedCapReduction is the mm currently subtracted there. Each call applies only the
        ' difference between that state and the desired one, which keeps repeated calls from
        ' stacking.
        Try
            If designData Is Nothing Then Return

            Dim capChecked As CheckBox = TryCast(designData.Controls.GetValueOrDefault("IndCap_Present"), CheckBox)
            ' The cap counts only when its box is both checked and enabled, so a disabled row
            ' contributes no reduction.
            Dim capOn As Boolean = capChecked IsNot Nothing AndAlso capChecked.IsChecked AndAlso capChecked.IsEnabled
            Dim capThick As Double = GetNumericValue(designData, "IndCap_Thickness")
            ' For example, thickness 0.5 mm gives a 1.0 mm diameter reduction (0.5 mm per side); a
            ' zero or negative thickness gives none.
            Dim desiredCapLen As Double = If(capOn AndAlso capThick > 0, 2 * capThick, 0)

            Dim geometry As String = GetComboValue(designData, "MotorGeometry")
            ' Any geometry other than CYoke, including an empty selection, targets PPOD.
            Dim newTarget As String = If(geometry = "CYoke", "FPOD", "PPOD")

            Dim applied As Boolean = False

            ' An empty AppliedCapTarget means nothing has been applied yet. For example, if 1.0
            ' was taken from PPOD and the geometry becomes CYoke, PPOD gets 1.0 back, the stored
            ' reduction becomes 0, and the step below takes 1.0 from FPOD.
            If designData.AppliedCapTarget <> "" AndAlso designData.AppliedCapTarget <> newTarget AndAlso Math.Abs(designData.AppliedCapReduction) > 0.000001 Then
                ' Geometry switched — reverse the old direction first
                applied = AdjustNumericInput(designData, designData.AppliedCapTarget, designData.AppliedCapReduction) Or applied
                designData.AppliedCapReduction = 0
            End If

            ' For example, with 1.0 stored and the thickness raised to 0.75, the desired reduction
            ' is 1.5 and the delta 0.5, so the field drops another 0.5. Unchecking gives a delta
            ' of -1.0, so 1.0 is added back.
            Dim desiredDelta As Double = desiredCapLen - designData.AppliedCapReduction
            ' The 1e-6 tolerance stops floating-point residue from causing tiny repeated edits.
            If Math.Abs(desiredDelta) > 0.000001 Then
                applied = AdjustNumericInput(designData, newTarget, -desiredDelta) Or applied
                designData.AppliedCapReduction = desiredCapLen
            End If
            ' The target is recorded on every call, even when nothing changed, so the next call
            ' compares against the current geometry.
            designData.AppliedCapTarget = newTarget

            ' The motor check runs only when a field's text was actually rewritten.
            If applied Then Motor_Check_Enough(designData)
        Catch ex As Exception
            ' Ignore adjustment errors
        End Try
    End Sub

    ''' <summary>
    ''' Adds delta to the number shown in a TextBox or ComboBox, writes it back with up to three
    ''' decimals, and returns False when the key holds neither. Unparsable text counts as 0. For
    ''' example, "30" with -1.0 becomes "29", and "29.5" with -0.3333 becomes "29.167".
    ''' </summary>
    Private Function AdjustNumericInput(designData As DesignTabData, controlKey As String, delta As Double) As Boolean
        Dim target As FrameworkElement = designData.Controls.GetValueOrDefault(controlKey)
        Dim tb As TextBox = TryCast(target, TextBox)
        If tb IsNot Nothing Then
            Dim cur As Double
            Double.TryParse(tb.Text, cur)
            tb.Text = (cur + delta).ToString("0.###")
            Return True
        End If
        Dim cb As ComboBox = TryCast(target, ComboBox)
        If cb IsNot Nothing Then
            Dim cur As Double
            Double.TryParse(cb.Text, cur)
            cb.Text = (cur + delta).ToString("0.###")
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Clearance Warnings"

    ''' <summary>
    ''' Update clearance warning states for pole OD vs VCID and FPID vs CoilOD.
    ''' Triggers SetClearanceLabelWarning on the appropriate input field labels.
    ''' </summary>
    Private Sub UpdateClearanceWarnings(designData As DesignTabData)
        ' Any exception leaves the existing warning states as they were.
        Try
            If _prefsRepo Is Nothing OrElse designData Is Nothing Then Return

            ' The schedule is read fresh on each call; if it is missing or empty, the method
            ' returns before clearing or setting any warning.
            Dim schedule As List(Of Double()) = _prefsRepo.GetClearanceSchedule()
            If schedule Is Nothing OrElse schedule.Count = 0 Then Return

            Dim geometry As String = GetComboValue(designData, "MotorGeometry")
            ' The two diameter fields swap roles with geometry. The one compared against VCID gets
            ' the pole-to-coil check, and the other one's warning is cleared.
            Dim poleField As String = If(geometry = "CYoke", "FPOD", "PPOD")
            Dim coilODPoleField As String = If(geometry = "CYoke", "PPOD", "FPOD")

            ' Clear the OTHER pole field's warning (non-applicable to current geometry)
            SetClearanceLabelWarning(designData, coilODPoleField, False, Nothing)

            ' Read numeric values
            Dim vcid As Double = GetNumericValue(designData, "VCID")
            Dim poleOD As Double = GetNumericValue(designData, poleField)

            ' Compute clearances using InterpolateClearance(schedule, dim)
            ' per-side gap = (Dim2 - Dim1) / 2
            If vcid > 0 AndAlso poleOD > 0 Then
                ' The per-side gap halves the diameter difference. For example, VCID 25.6 and pole
                ' 24.8 give (25.6 − 24.8)/2 = 0.400 mm, which is flagged if the schedule gives
                ' 0.45 for 25.6.
                Dim actualGap As Double = (vcid - poleOD) / 2.0
                Dim expectedGap As Double = PreferencesRepository.InterpolateClearance(schedule, vcid)
                ' The test is strictly less than, so a gap equal to the recommended value is not
                ' flagged.
                Dim isClearanceNarrow As Boolean = actualGap < expectedGap
                ' Shows the actual gap to three decimals and the recommendation to two, such as
                ' "0.400 mm/side — recommended 0.45".
                Dim warnText As String = $"Pole-to-coil clearance {actualGap:F3} mm/side — recommended {expectedGap:F2}"
                SetClearanceLabelWarning(designData, poleField, isClearanceNarrow, warnText)
            End If

            ' The coil OD is parsed from the VoiceCoilOD output label, so it reflects the last
            ' calculation. Unparsable text leaves it 0 and skips the FPID check.
            Dim coilOD As Double = 0
            If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                Dim odText As String = designData.OutputLabels("VoiceCoilOD").Text
                Double.TryParse(odText, coilOD)
            End If
            Dim fpid As Double = GetNumericValue(designData, "FPID")
            If coilOD > 0 AndAlso fpid > 0 Then
                ' FPID clearance: per-side gap
                Dim deltaT As Double = _prefsRepo.GetDouble("Clearance_DeltaT_C", 150)
                Dim actualGap As Double = (fpid - coilOD) / 2.0
                ' The recommended gap adds coilOD·0.000023·deltaT/2 to the scheduled value. For
                ' example, a coil OD of 26 mm with deltaT 150 adds 26·0.000023·150/2 ≈ 0.045 mm
                ' per side.
                Dim expectedGap As Double = PreferencesRepository.InterpolateClearance(schedule, coilOD) + (coilOD * 0.000023 * deltaT / 2.0)
                Dim isClearanceNarrow As Boolean = actualGap < expectedGap
                Dim warnText As String = $"Coil-to-FPID clearance {actualGap:F3} mm/side — recommended {expectedGap:F2}"
                SetClearanceLabelWarning(designData, "FPID", isClearanceNarrow, warnText)
            End If
        Catch ex As Exception
            ' Silent fail
        End Try
    End Sub

#End Region

End Class
