Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FenneLio.Data.Repositories
Partial Public Class MainWindow
    Inherits Window

#Region "##### Theme Colors #####"
#End Region

    ' Repository instances for part dropdown queries

#Region "##### Cascading Filter Setup #####"
    ''' <summary>
    ''' Wires eight source-to-target links for the three motor parts, and each lambda gets the
    ''' source combo's current text when its event fires. Lambdas that need earlier keys read them
    ''' live through GetComboValue at that moment, not at setup. Example: choosing FPOD "100" fills
    ''' FPTH with the thicknesses for OD 100; choosing FPTH "8.00" then fills FPID using OD 100 read
    ''' back from FPOD. Each target except FPID, MGID and VHID is itself a source of a later link,
    ''' so a change can walk down the chain through that combo's own handlers.
    ''' </summary>
    Private Sub SetupMotorPartsCascadingFilters(designData As DesignTabData)
        ' === FRONT PLATE CASCADING (OD -> Thickness -> ID) ===

        ' FPOD -> FPTH (Thickness based on OD)
        SetupCascadingFilter(designData, "FPOD", "FPTH",
            Function(od) GetFilteredValues("FrontPlate", "Thickness", od, Nothing))

        ' FPTH -> FPID (InnerDiameter based on OD and Thickness)
        SetupCascadingFilter(designData, "FPTH", "FPID",
            Function(th) GetFilteredValues("FrontPlate", "InnerDiameter", GetComboValue(designData, "FPOD"), th))

        ' === MAGNET PART CASCADING (OD -> Thickness -> ID) ===

        ' MGOD -> MGTH (Thickness based on OD)
        SetupCascadingFilter(designData, "MGOD", "MGTH",
            Function(od) GetFilteredValues("MagnetPart", "Thickness", od, Nothing))

        ' MGTH -> MGID (InnerDiameter based on OD and Thickness)
        SetupCascadingFilter(designData, "MGTH", "MGID",
            Function(th) GetFilteredValues("MagnetPart", "InnerDiameter", GetComboValue(designData, "MGOD"), th))

        ' === BACK PLATE CASCADING (OD -> Thickness -> Bump -> Pole -> Vent) ===

        ' BPOD -> BPTH (Thickness based on OD)
        SetupCascadingFilter(designData, "BPOD", "BPTH",
            Function(od) GetFilteredValues("BackPlate", "Thickness", od, Nothing))

        ' BPTH -> BPBD (BumpDepth based on OD and Thickness)
        SetupCascadingFilter(designData, "BPTH", "BPBD",
            Function(th) GetFilteredValues("BackPlate", "BumpDepth", GetComboValue(designData, "BPOD"), th))

        ' BPBD -> PPOD (PoleOD based on OD, Thickness, and BumpDepth)
        SetupCascadingFilter(designData, "BPBD", "PPOD",
            Function(bd) GetFilteredValuesBackPlatePole(
                GetComboValue(designData, "BPOD"),
                GetComboValue(designData, "BPTH"),
                bd))

        ' PPOD -> VHID (VentHole ID based on all four parameters)
        SetupCascadingFilter(designData, "PPOD", "VHID",
            Function(pp) GetFilteredValuesBackPlateVent(
                GetComboValue(designData, "BPOD"),
                GetComboValue(designData, "BPTH"),
                GetComboValue(designData, "BPBD"),
                pp))
    End Sub

    ''' <summary>
    ''' Sets up a cascading filter relationship between two combo boxes in the design tab.
    ''' Listens for selection changes on the source and updates the target's available options.
    ''' </summary>
    Private Sub SetupCascadingFilter(designData As DesignTabData, sourceControl As String, targetControl As String, valueSource As Func(Of String, String()))
        ' A missing key or a control that is not a ComboBox leaves the link unwired without any
        ' error, so the control names must match those used to build designData.Controls.
        If Not designData.Controls.ContainsKey(sourceControl) Then Exit Sub

        Dim combo = TryCast(designData.Controls(sourceControl), ComboBox)
        If combo Is Nothing Then Exit Sub

        ' Update on selection change (comboboxes are editable, user can type or select)
        AddHandler combo.SelectionChanged, Sub(s, e)
                                               ' SelectedItem is read first because Text is not yet
                                               ' updated when this event fires. Text is the fallback
                                               ' since the combos are editable and may hold typed values.
                                               ' Empty text skips the query, so the target keeps
                                               ' whatever items it already had.
                                               Dim filterVal = If(combo.SelectedItem IsNot Nothing, combo.SelectedItem.ToString(), combo.Text)
                                               If Not String.IsNullOrEmpty(filterVal) Then
                                                   ' The repository query runs synchronously on the UI
                                                   ' thread every time the event fires.
                                                   Dim filteredValues = valueSource(filterVal)
                                                   UpdateFilteredCombo(designData, targetControl, filteredValues)
                                               End If
                                           End Sub

        ' Update on lost focus (when user types a value and clicks away)
        AddHandler combo.LostFocus, Sub(s, e)
                                        ' This repeats the SelectionChanged logic so that a value
                                        ' typed without picking from the list still filters the
                                        ' next dropdown once focus leaves.
                                        Dim filterVal = combo.Text
                                        If Not String.IsNullOrEmpty(filterVal) Then
                                            Dim filteredValues = valueSource(filterVal)
                                            UpdateFilteredCombo(designData, targetControl, filteredValues)
                                        End If
                                    End Sub
    End Sub

    ''' <summary>
    ''' Updates a combo box with filtered values, preserving current selection if valid.
    ''' </summary>
    Private Sub UpdateFilteredCombo(designData As DesignTabData, controlName As String, values As String())
        ' An unknown or non-ComboBox target is ignored, which matches the silent skip in
        ' SetupCascadingFilter.
        If Not designData.Controls.ContainsKey(controlName) Then Exit Sub

        Dim combo = TryCast(designData.Controls(controlName), ComboBox)
        If combo Is Nothing Then Exit Sub

        ' Preserve current text value
        Dim currentText = combo.Text

        ' Update items
        combo.Items.Clear()
        ' A Nothing result leaves the item list empty after the clear, the same outcome as an
        ' empty array.
        If values IsNot Nothing Then
            For Each v In values
                combo.Items.Add(v)
            Next
        End If

        ' Restore text (editable combo, may not be in new items list)
        If Not String.IsNullOrEmpty(currentText) Then
            If values IsNot Nothing AndAlso values.Contains(currentText) Then
                combo.Text = currentText
            Else
                combo.Text = currentText  ' Keep what user typed even if not in list
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets the text of a combo box, returns "" if the control is missing or has no text.
    ''' </summary>
    Private Function GetComboValue(designData As DesignTabData, controlName As String) As String
        ' Returning "" instead of Nothing makes the callers' parsing fail cleanly.
        ' GetFilteredValues then keeps 0 and the helpers' TryParse returns False, so both end in
        ' an empty array.
        If Not designData.Controls.ContainsKey(controlName) Then Return ""

        Dim combo = TryCast(designData.Controls(controlName), ComboBox)
        If combo Is Nothing Then Return ""

        ' Guards against a Nothing Text so callers never receive Nothing.
        Return If(combo.Text, "")
    End Function

    ''' <summary>
    ''' Gets filtered values from the appropriate repository based on part type and filter values.
    ''' </summary>
    ''' <param name="partType">FrontPlate, MagnetPart, or BackPlate</param>
    ''' <param name="fieldName">The field to query (Thickness, InnerDiameter, BumpDepth, PoleOD)</param>
    ''' <param name="filterValue1">First filter (OD)</param>
    ''' <param name="filterValue2">Second filter (Thickness)</param>
    ''' <returns>Array of formatted string values, or empty array if not found</returns>
    Private Function GetFilteredValues(partType As String, fieldName As String, filterValue1 As String, filterValue2 As String) As String()
        ' Any exception from parsing or a repository becomes an empty array, so a failed query
        ' empties the target dropdown instead of propagating out of the UI event handler.
        Try
            ' Parse filter values
            Dim filter1Double As Double = 0
            ' 0 doubles as "not supplied": TryParse leaves 0 on failure, so "abc" as an OD returns
            ' empty, and "abc" as a thickness skips the two-key queries.
            Dim filter2Double As Double = 0

            ' Double.TryParse uses the current culture, so the decimal separator must match the
            ' one the F2 strings below were formatted with.
            If Not String.IsNullOrEmpty(filterValue1) Then Double.TryParse(filterValue1, filter1Double)
            If Not String.IsNullOrEmpty(filterValue2) Then Double.TryParse(filterValue2, filter2Double)

            ' If filterValue1 not provided, can't filter
            If filter1Double = 0 Then Return {}

            ' Stays Nothing when the part type or field name matches no case or a required
            ' thickness is missing, which falls through to the empty return.
            Dim values As System.Collections.Generic.List(Of Double) = Nothing

            ' Route to appropriate repository based on part type and field
            Select Case partType
                ' These string keys must match the literals passed in
                ' SetupMotorPartsCascadingFilters exactly, and an unmatched part type returns an
                ' empty array.
                Case "FrontPlate"
                    If _frontPlateRepo Is Nothing Then Return {}
                    Select Case fieldName
                        Case "Thickness"
                            ' Filter by OD, get all thicknesses
                            values = _frontPlateRepo.GetThicknessesByOD(filter1Double)
                        Case "InnerDiameter"
                            ' Filter by OD and Thickness, get all IDs
                            If filter2Double > 0 Then
                                ' Both keys are required here. For example, FPOD "100" with FPTH
                                ' empty leaves filter2Double at 0, so no query runs and the FPID
                                ' list is emptied.
                                values = _frontPlateRepo.GetInnerDiametersByODAndThickness(filter1Double, filter2Double)
                            End If
                    End Select

                Case "MagnetPart"
                    If _magnetPartRepo Is Nothing Then Return {}
                    Select Case fieldName
                        Case "Thickness"
                            ' Filter by OD, get all thicknesses
                            values = _magnetPartRepo.GetThicknessesByOD(filter1Double)
                        Case "InnerDiameter"
                            ' Filter by OD and Thickness, get all IDs
                            If filter2Double > 0 Then
                                values = _magnetPartRepo.GetInnerDiametersByODAndThickness(filter1Double, filter2Double)
                            End If
                    End Select

                Case "BackPlate"
                    If _backPlateRepo Is Nothing Then Return {}
                    Select Case fieldName
                        Case "Thickness"
                            ' Filter by OD, get all thicknesses
                            values = _backPlateRepo.GetThicknessesByOD(filter1Double)
                        Case "BumpDepth"
                            ' Filter by OD and Thickness, get all bump depths
                            If filter2Double > 0 Then
                                values = _backPlateRepo.GetBumpDepthsByODAndThickness(filter1Double, filter2Double)
                            End If
                        ' This two-key PoleOD route differs from the cascade, which fills PPOD
                        ' through GetFilteredValuesBackPlatePole with the bump depth as a third
                        ' key.
                        Case "PoleOD"
                            ' Filter by OD and Thickness, get all pole diameters
                            If filter2Double > 0 Then
                                values = _backPlateRepo.GetPoleDiametersByODAndThickness(filter1Double, filter2Double)
                            End If
                    End Select
            End Select

            ' Format results as strings
            If values IsNot Nothing AndAlso values.Count > 0 Then
                ' Each value is formatted with two decimals, so 6.5 becomes "6.50". That string
                ' becomes the next combo's text and is parsed back to 6.5 for the following
                ' level's query.
                Return values.Select(Function(d) d.ToString("F2")).ToArray()
            End If

            Return {}

        Catch ex As Exception
            ' On error, return empty array
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Helper for BackPlate pole cascading: 3-parameter filter (OD, Thickness, BumpDepth) to get pole diameters.
    ''' </summary>
    Private Function GetFilteredValuesBackPlatePole(bpOD As String, bpTH As String, bumpDepth As String) As String()
        Try
            ' The repository is checked inside the Try before any parsing, so a missing back plate
            ' repository short-circuits to an empty list.
            If _backPlateRepo Is Nothing Then Return {}

            Dim filterODDouble As Double = 0
            Dim filterTHDouble As Double = 0
            Dim bumpDepthDouble As Double = 0

            ' OD and thickness must both parse to a non-zero value. Empty text from GetComboValue
            ' fails TryParse and returns early.
            If Not Double.TryParse(bpOD, filterODDouble) OrElse filterODDouble = 0 Then Return {}
            If Not Double.TryParse(bpTH, filterTHDouble) OrElse filterTHDouble = 0 Then Return {}

            ' The parse result is not checked, so an empty or non-numeric bump depth is sent to
            ' the query as 0 rather than ending the lookup.
            Double.TryParse(bumpDepth, bumpDepthDouble)

            ' Unlike the two-key route in GetFilteredValues, this narrows pole diameters by the
            ' chosen bump depth as well.
            Dim values = _backPlateRepo.GetPoleDiametersByODThicknessBump(filterODDouble, filterTHDouble, bumpDepthDouble)
            If values IsNot Nothing AndAlso values.Count > 0 Then
                Return values.Select(Function(d) d.ToString("F2")).ToArray()
            End If

            Return {}

        Catch ex As Exception
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Helper for BackPlate vent cascading: 4-parameter filter (OD, Thickness, BumpDepth, PoleOD) to get VentHole IDs.
    ''' </summary>
    Private Function GetFilteredValuesBackPlateVent(bpOD As String, bpTH As String, bumpDepth As String, poleOD As String) As String()
        Try
            If _backPlateRepo Is Nothing Then Return {}

            Dim filterODDouble As Double = 0
            Dim filterTHDouble As Double = 0
            Dim bumpDepthDouble As Double = 0
            Dim poleODDouble As Double = 0

            If Not Double.TryParse(bpOD, filterODDouble) OrElse filterODDouble = 0 Then Return {}
            If Not Double.TryParse(bpTH, filterTHDouble) OrElse filterTHDouble = 0 Then Return {}
            ' Bump depth has the same leniency as in the pole helper and falls back to 0. OD,
            ' thickness and pole OD must each be non-zero or the vent list is emptied.
            Double.TryParse(bumpDepth, bumpDepthDouble)
            If Not Double.TryParse(poleOD, poleODDouble) OrElse poleODDouble = 0 Then Return {}

            ' All four back plate selections above it narrow the vent hole IDs, so any change
            ' higher in the chain changes this query's inputs.
            Dim values = _backPlateRepo.GetVentHoleIDsByODThicknessBumpPole(filterODDouble, filterTHDouble, bumpDepthDouble, poleODDouble)
            If values IsNot Nothing AndAlso values.Count > 0 Then
                Return values.Select(Function(d) d.ToString("F2")).ToArray()
            End If

            Return {}

        Catch ex As Exception
            Return {}
        End Try
    End Function
#End Region

#Region "##### Output Group Construction #####"
    ''' <summary>
    ''' Builds an overlay grid: a rounded border holds the output rows, and a header badge with a
    ''' negative top margin straddles the border's top edge. Each row's value and caption controls
    ''' are registered in designData.OutputLabels under string keys, and other code finds them
    ''' there. currentRow is advanced after every row so the next row lands below the previous one.
    ''' </summary>
    Private Function CreateMotorCalcGroup(designData As DesignTabData) As Grid
        Dim grp As New Grid With {.Margin = New Thickness(2, 8, 2, 2)}

        ' Background border
        Dim grpBorder As New Border With {
            .Background = New SolidColorBrush(MotorPartsColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .CornerRadius = New CornerRadius(12),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(3, 12, 3, 3)
        }
        ' The border is added before the badge so the badge draws on top of it, since later Grid
        ' children render above earlier ones.
        grp.Children.Add(grpBorder)

        ' Header badge
        Dim headerBorder As New Border With {
            .Background = New SolidColorBrush(MotorPartsColor),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(12, -8, 0, 0),
            .Padding = New Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }
        ' The header uses the accent color on the same background as the border, so only the text
        ' stands out against the border line it covers.
        Dim headerText As New TextBlock With {
            .Text = "Motor Calculated Values",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New SolidColorBrush(MotorPartsAccent)
        }
        headerBorder.Child = headerText
        grp.Children.Add(headerBorder)

        ' Output grid: fixed 50px value column, remaining width for labels
        Dim innerGrid As New Grid With {
            .Margin = New Thickness(0),
            .VerticalAlignment = VerticalAlignment.Bottom
        }
        ' Column 0 is a fixed 50-pixel value column and column 1 takes the remaining width for
        ' captions, so long captions never push the values sideways.
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(50)})
        innerGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        ' The row index is shared between AddOutputRow calls and the hand-built thickness row, so
        ' the row order here is the on-screen order.
        Dim currentRow As Integer = 0

        ' Output rows
        AddOutputRow(innerGrid, designData, currentRow, "GapB", "Tesla", "Gap B (Tesla)")
        currentRow += 1
        AddOutputRow(innerGrid, designData, currentRow, "IntegratedCoilB", "T", "Integrated Coil B (T)")
        currentRow += 1

        AddOutputRow(innerGrid, designData, currentRow, "GapWidth", "mm", "Gap Width (mm)")
        currentRow += 1

        ' Min BP Thickness: value in column 0, caption in column 1
        innerGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        ' The value starts empty. It is built inline rather than through AddOutputRow so it can be
        ' registered under more than one key below.
        Dim lblMinThick As New TextBlock With {
            .Text = "",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .FontWeight = FontWeights.Bold,
            .Foreground = New SolidColorBrush(DarkTextLight),
            .Margin = New Thickness(2, 1, 0, 1)
        }
        Dim lblMinThickText As New TextBlock With {
            .Text = "Min. BP Thickness (mm)",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(4, 1, 0, 1)
        }
        Grid.SetRow(lblMinThick, currentRow)
        Grid.SetColumn(lblMinThick, 0)
        innerGrid.Children.Add(lblMinThick)
        Grid.SetRow(lblMinThickText, currentRow)
        Grid.SetColumn(lblMinThickText, 1)
        innerGrid.Children.Add(lblMinThickText)
        ' The same TextBlock is stored under MinBPThickness and MinWallThickness, so a write
        ' through either key updates the one visible value. The caption is stored separately so
        ' its text can be changed too.
        designData.OutputLabels("MinBPThickness") = lblMinThick
        designData.OutputLabels("MinWallThickness") = lblMinThick
        designData.OutputLabels("MinThickness_Label") = lblMinThickText
        currentRow += 1

        ' Cup OD
        AddOutputRow(innerGrid, designData, currentRow, "CupOD", "mm", "Cup OD (mm)")
        currentRow += 1

        ' Hide Cup OD row by default
        If designData.OutputLabels.ContainsKey("CupOD") Then
            ' A collapsed row takes no height in the grid. Showing Cup OD later requires resetting
            ' Visibility on both the value key and the CupOD_Label key.
            designData.OutputLabels("CupOD").Visibility = Visibility.Collapsed
        End If
        If designData.OutputLabels.ContainsKey("CupOD_Label") Then
            designData.OutputLabels("CupOD_Label").Visibility = Visibility.Collapsed
        End If

        ' Magnet Weight
        AddOutputRow(innerGrid, designData, currentRow, "MagnetWeight", "g", "Magnet Weight (g)")
        currentRow += 1

        ' Material Saturation indicators
        If Not designData.OutputLabels.ContainsKey("FPSaturation") Then
            ' These saturation TextBlocks are never added to the grid. They make lookups for these
            ' keys succeed without showing anything, and existing entries are left unchanged.
            designData.OutputLabels("FPSaturation") = New TextBlock()
        End If
        If Not designData.OutputLabels.ContainsKey("BPSaturation") Then
            designData.OutputLabels("BPSaturation") = New TextBlock()
        End If
        If Not designData.OutputLabels.ContainsKey("PoleSaturation") Then
            designData.OutputLabels("PoleSaturation") = New TextBlock()
        End If

        ' The inner grid is attached only after every row has been added, as the border's single
        ' child.
        grpBorder.Child = innerGrid
        Return grp
    End Function
#End Region

End Class
