Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports FenneLio.Data
Imports FenneLio.Data.Data
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Calculations.MotorCalculatorBH_CYoke

Partial Public Class MainWindow
    Inherits Window


#Region "Motor (cYoke)  - B/H Calculation Integration"
    ''' <summary>
    ''' Runs the B/H motor calculation for a cup-yoke design and fills the BH column through a
    ''' BhTabWriter. The result is stored in LastBHCYokeResult before any check, so the FEMM path
    ''' can later compare against it. A successful run writes gap flux, saturation, BL, Xmax, weight
    ''' and MMF values, updates the diff column when it converged and a successful FEMM result
    ''' already exists, and redraws the motor canvas and B curves. A failed run blanks the "_BH"
    ''' outputs and shows the error instead.
    ''' </summary>
    Private Sub UpdateMotorTabValues_CYoke(designData As DesignTabData)
        ' The writer is built with Nothing and gets DesignData afterwards; SetBhValue is then
        ' bound as the delegate that every output write below goes through.
        Dim bhWriter As New BhTabWriter(Nothing)
        bhWriter.DesignData = designData
        Try
            Dim safeUpdate As Action(Of String, String) = AddressOf bhWriter.SetBhValue
            ' Each geometry field is read from the design tab by control key. OperatingTemp is
            ' fixed at 20 rather than read from a control. PerimeterVentCount goes through CInt,
            ' which rounds to the nearest integer with ties to even, so 2.5 becomes 2 and 3.5
            ' becomes 4. The coil profile, outer fraction and layer counts come from their own
            ' reader methods.
            Dim input As New MotorCalculatorBH_CYoke.MotorInputBH_CYoke With {
                .TopDiskOD = GetNumericValue(designData, "FPOD"),
                .TopDiskTH = GetNumericValue(designData, "FPTH"),
                .MagnetOD = GetNumericValue(designData, "MGOD"),
                .MagnetID = GetNumericValue(designData, "MGID"),
                .MagnetHeight = GetNumericValue(designData, "MGTH"),
                .CupID = GetNumericValue(designData, "CyokeID"),
                .WallTH = GetNumericValue(designData, "WallTH"),
                .WasherID = GetNumericValue(designData, "WasherID"),
                .FloorTH = GetNumericValue(designData, "BPTH"),
                .WasherTH = GetNumericValue(designData, "WasherTH"),
                .WasherOD = GetNumericValue(designData, "WasherOD"),
                .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
                .SteelMaterialName = GetComboValue(designData, "MetalMaterial"),
                .MagnetMaterialName = GetComboValue(designData, "MagnetType"),
                .OperatingTemp = 20,
                .VCID = GetNumericValue(designData, "VCID"),
                .WindingHeight = GetNumericValue(designData, "Winding_Height"),
                .CoilOffset = GetNumericValue(designData, "Offset"),
                .CoilProfile = ReadCoilProfile(designData),
                .CoilOuterFraction = ReadCoilOuterFraction(designData),
                .CoilInnerLayers = ReadCoilInnerLayers(designData),
                .CoilOuterLayers = ReadCoilOuterLayers(designData)
            }

            ' The result is stored even when it carries an error; UpdateMotorTabFEMM_CYoke only
            ' diffs against it when Converged is True.
            Dim result = MotorCalculatorBH_CYoke.Calculate(input, _dbContext)
            designData.LastBHCYokeResult = result

            ' A non-empty ErrorMessage means the figures cannot be shown, so the error path blanks
            ' outputs and returns before any diff or curve drawing.
            If Not String.IsNullOrEmpty(result.ErrorMessage) Then
                ' Only the Text of existing labels changes and the dictionary itself is not
                ' modified, so enumerating its keys while writing is allowed; Nothing entries are
                ' skipped.
                For Each key As String In designData.MotorTabOutputs.Keys.Where(Function(k) k.EndsWith("_BH"))
                    If designData.MotorTabOutputs(key) IsNot Nothing Then
                        designData.MotorTabOutputs(key).Text = "-"
                    End If
                Next
                ' Bg shows "ERROR" and IntB carries the message text, so the reason appears in the
                ' two headline cells.
                safeUpdate.Invoke("Bg", "ERROR")
                safeUpdate.Invoke("IntB", result.ErrorMessage)

                ' The canvas is still redrawn on error, so the drawing follows the current
                ' geometry even when no motor figures exist.
                If designData.MotorDrawingCanvas IsNot Nothing Then
                    DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
                End If
                Return
            End If

            ' Gap flux is already in gauss and is shown to one decimal; integrated coil B is shown
            ' to four decimals.
            safeUpdate.Invoke("Bg", result.GapFluxDensityGauss.ToString("F1"))
            safeUpdate.Invoke("IntB", result.IntegratedCoilB.ToString("F4"))
            safeUpdate.Invoke("FPSat", result.TopDiskSaturation.ToString("F1"))
            safeUpdate.Invoke("BPSat", result.FloorSaturation.ToString("F1"))
            safeUpdate.Invoke("PoleSat", result.WallSaturation.ToString("F1"))
            ' Turns come from the text of the CoilTurns output label; if the label is missing,
            ' Nothing or unparsable, coilTurns stays 0 and BL below becomes "-".
            Dim coilTurns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, coilTurns)
            End If
            ' VCID is entered in millimetres; dividing by 1000 gives metres for the BL product.
            Dim vcidM As Double = input.VCID / 1000.0
            If result.IntegratedCoilB > 0 AndAlso coilTurns > 0 AndAlso vcidM > 0 Then
                ' BL is taken as B times the wire length in the gap, with length = turns × π ×
                ' coil diameter. Example: IntB 1.0, 100 turns, VCID 25.4 mm gives 1.0 × 100 × π ×
                ' 0.0254 = 7.9796.
                Dim blValue As Double = result.IntegratedCoilB * coilTurns * Math.PI * vcidM
                safeUpdate.Invoke("BL", blValue.ToString("F4"))
            Else
                safeUpdate.Invoke("BL", "-")
            End If
            ' Xmax values at the two named levels are shown to two decimals and gap width to
            ' three.
            safeUpdate.Invoke("Xmax82", result.Xmax82.ToString("F2"))
            safeUpdate.Invoke("Xmax70", result.Xmax70.ToString("F2"))
            safeUpdate.Invoke("GapWidth", result.GapWidth.ToString("F3"))
            safeUpdate.Invoke("MagWt", result.MagnetWeight.ToString("F1"))
            ' FPTH echoes the top disk thickness from the input, not a calculated value.
            safeUpdate.Invoke("FPTH", input.TopDiskTH.ToString("F2"))
            ' Empty material names from the result show as "N/A".
            safeUpdate.Invoke("SteelMat", If(Not String.IsNullOrEmpty(result.SteelMaterialUsed), result.SteelMaterialUsed, "N/A"))
            safeUpdate.Invoke("MagMat", If(Not String.IsNullOrEmpty(result.MagnetMaterialUsed), result.MagnetMaterialUsed, "N/A"))
            safeUpdate.Invoke("BHIter", result.Iterations.ToString())
            safeUpdate.Invoke("BHConv", If(result.Converged, "Yes", "No"))
            safeUpdate.Invoke("BrUsed", result.Br_Used.ToString("F4"))
            safeUpdate.Invoke("SigT", result.LeakageFactor.ToString("F4"))
            safeUpdate.Invoke("MMFGap", result.MMF_Gap.ToString("F1"))
            safeUpdate.Invoke("MMFMag", result.MMF_Magnet.ToString("F1"))
            ' These cells are not produced by the B/H calculation, so each is set to "-" and keeps
            ' no value from an earlier run.
            For Each key In {"BLDirect", "PerimVentSat", "FPPeakB", "BPPeakB", "PolePeakB", "MinBP",
                             "SigP", "EffF", "MMFFP", "MMFPole", "MMFBP", "MMFTotal"}
                safeUpdate.Invoke(key, "-")
            Next
            ' Trigger the FEMM diff update if a FEMM result exists
            If result.Converged AndAlso designData.LastFemmCYokeResult IsNot Nothing AndAlso designData.LastFemmCYokeResult.Success Then
                ' The diff is refreshed here only when this B/H result converged and a FEMM result
                ' exists and reports Success; the reverse case is handled in UpdateMotorTabFEMM_CYoke.
                UpdateCYokeDiffColumn(designData, result, designData.LastFemmCYokeResult)
            End If
            ' Redrawn after all values are written.
            If designData.MotorDrawingCanvas IsNot Nothing Then
                DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
            End If
            ' Draw the B curves
            DrawBCurves(designData, Nothing, Nothing)
        Catch ex As Exception
            WriteLeDiag("UpdateMotorTabValues_CYoke EXCEPTION" & vbCrLf & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Writes a FEMM result into the FEMM column through a FemmValueWriter, stores it on the design
    ''' data, and refreshes the diff column when a converged B/H result exists. Whichever of the two
    ''' results arrives second triggers the comparison.
    ''' </summary>
    Private Sub UpdateMotorTabFEMM_CYoke(designData As DesignTabData, femmResult As FemmCYokeResults)
        Dim femmWriter As New FemmValueWriter(Nothing)
        femmWriter.DesignData = designData
        Try
            Dim safeUpdate As Action(Of String, String) = AddressOf femmWriter.SetFemmValue
            ' FEMM reports gap flux in tesla; × 10000 converts to gauss to match the B/H column,
            ' e.g. 1.25 T becomes 12500.0.
            Dim gapGauss As Double = femmResult.GapFluxDensity * 10000.0
            safeUpdate.Invoke("Bg", gapGauss.ToString("F1"))
            ' Each saturation cell is written only when its region result exists and IsActive;
            ' otherwise the cell keeps its previous text. The value is the region's average B in
            ' tesla, shown with a " T" suffix.
            If femmResult.TopDiskSat IsNot Nothing AndAlso femmResult.TopDiskSat.IsActive Then
                safeUpdate.Invoke("FPSat", String.Format("{0:F4} T", femmResult.TopDiskSat.AvgB))
            End If
            If femmResult.FloorSat IsNot Nothing AndAlso femmResult.FloorSat.IsActive Then
                safeUpdate.Invoke("BPSat", String.Format("{0:F4} T", femmResult.FloorSat.AvgB))
            End If
            If femmResult.WallSat IsNot Nothing AndAlso femmResult.WallSat.IsActive Then
                safeUpdate.Invoke("PoleSat", String.Format("{0:F4} T", femmResult.WallSat.AvgB))
            End If
            ' FEMM gives none of these figures, so each is shown as "-".
            For Each key In {"IntB", "BL", "BLDirect", "Xmax82", "Xmax70", "PerimVentSat",
                             "FPPeakB", "BPPeakB", "PolePeakB"}
                safeUpdate.Invoke(key, "-")
            Next

            ' Stored after the cells are written; UpdateMotorTabValues_CYoke reads it on later B/H
            ' runs to refresh the diff.
            designData.LastFemmCYokeResult = femmResult
            ' Only a converged B/H result is compared, so an errored or non-converged run never
            ' feeds the diff column.
            If designData.LastBHCYokeResult IsNot Nothing AndAlso designData.LastBHCYokeResult.Converged Then
                UpdateCYokeDiffColumn(designData, designData.LastBHCYokeResult, femmResult)
            End If

        Catch ex As Exception
            ' Silent fail
        End Try
    End Sub

    ''' <summary>
    ''' Fills the diff column by comparing B/H and FEMM results; only gap flux density is compared,
    ''' with both values in gauss.
    ''' </summary>
    Private Sub UpdateCYokeDiffColumn(designData As DesignTabData,
                                        bhResult As MotorCalculatorBH_CYoke.MotorResultBH_CYoke,
                                        femmResult As FemmCYokeResults)
        ' The closure gets DesignData before its SetDiffValue is bound, and it receives both raw
        ' values rather than a precomputed difference.
        Dim diffColumn As New DiffColumnClosure()
        diffColumn.DesignData = designData
        Try
            Dim safeUpdate As Action(Of String, Double, Double) = AddressOf diffColumn.SetDiffValue
            ' The B/H value is already in gauss while FEMM's is in tesla, hence the × 10000 on the
            ' second value only.
            Dim bgBH_Gauss As Double = bhResult.GapFluxDensityGauss
            Dim bgFEMM_Gauss As Double = femmResult.GapFluxDensity * 10000.0
            safeUpdate.Invoke("Bg", bgBH_Gauss, bgFEMM_Gauss)

        Catch ex As Exception
            ' Silent fail
        End Try
    End Sub

#End Region
#Region "Physics Tab - Soft Parts Section"
    ''' <summary>
    ''' Creates the Soft Parts group with CompactTextBoxStyle
    ''' </summary>
    Private Function CreateSoftPartsGroup(designData As DesignTabData) As Grid
        ' One grid cell holds both the frame and the header badge; the badge's top margin of -8
        ' lifts it over the frame's top edge.
        Dim groupGrid As New Grid() With {
            .Margin = New Thickness(2, 8, 2, 0),
            .Height = SOFT_PARTS_HEIGHT
        }

        ' Border
        Dim frameBorder As New Border() With {
            .Background = New SolidColorBrush(SoftPartsColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .CornerRadius = New CornerRadius(12),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(5, 14, 3, 3)
        }
        ' The frame is added before the badge, and a Grid draws later children on top, so the
        ' badge covers the frame border behind the header.
        groupGrid.Children.Add(frameBorder)

        ' Header
        Dim headerBadge As New Border() With {
            .Background = New SolidColorBrush(SoftPartsColor),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(12, -8, 0, 0),
            .Padding = New Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }

        ' Segoe UI semi-bold at HEADER_FONT_SIZE in the accent colour.
        Dim headerText As New TextBlock() With {
            .Text = "Soft Parts",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New SolidColorBrush(SoftPartsAccent)
        }
        ' The badge hosts the text, and the badge is added to the grid after the frame.
        headerBadge.Child = headerText
        groupGrid.Children.Add(headerBadge)

        ' Content
        Dim contentPanel As New StackPanel() With {.Margin = New Thickness(0)}

        ' Build cone sizes array from database if available
        Dim coneSizes As String()
        ' The list is copied to an array; with no cone sizes the Nominal Size combo starts empty
        ' but still shows its default text.
        If _coneSizes IsNot Nothing AndAlso _coneSizes.Count > 0 Then
            coneSizes = _coneSizes.ToArray()
        Else
            coneSizes = {}
        End If

        ' DeviceType dropdown at top
        Dim deviceTypes As String() = {"Cone"}
        ' Device Type is the first row, and its only entry is "Cone".
        AddInputRow(contentPanel, designData, "DeviceType", "Device Type", "Cone", deviceTypes, True, False, False, False, False)

        ' Hook DeviceType selection changed to update parts list dynamically
        If designData.Controls.ContainsKey("DeviceType") Then
            ' TryCast yields Nothing if the stored control is not a ComboBox, and then no handler
            ' is attached.
            Dim deviceTypeCombo = TryCast(designData.Controls("DeviceType"), ComboBox)
            If deviceTypeCombo IsNot Nothing Then
                ' The handler passes the selected item's Content text; when the selected item is
                ' not a ComboBoxItem the TryCast gives Nothing and an empty string is passed,
                ' which counts as not Dome and shows every row.
                AddHandler deviceTypeCombo.SelectionChanged, Sub(s, ev)
                                                                 Dim deviceType = TryCast(TryCast(s, ComboBox)?.SelectedItem, ComboBoxItem)
                                                                 UpdateSoftPartsForDeviceType(designData, If(deviceType?.Content?.ToString(), ""))
                                                             End Sub
            End If
        End If

        ' Diaphragm section - ONLY Diaphragm Material dropdown
        AddSectionLabel(contentPanel, "Diaphragm", SoftPartsAccent, Nothing, Nothing)

        ' The same material list is reused for Dust Cap Material below.
        Dim diaphragmMaterialsNew As String() = {"Paper", "Polymer", "Metal", "Composite", "Cloth"}
        AddInputRow(contentPanel, designData, "DiaphragmMaterial", "Diaphragm Material", "Paper", diaphragmMaterialsNew, True, False, False, False, False)

        ' Surround section - only Surround Material
        AddInputRow(contentPanel, designData, "SurroundType", "Surround Material", "Rubber", New String() {"Rubber", "Foam", "Cloth"}, True, False, False, False, False)

        ' Cone section - Fo (Hz) and Moving Mass (g) come AFTER Emitting Diameter
        ' Order: Nominal Size → Emitting Diameter → Diaphragm Fo (Hz) → Moving Mass (g)
        AddInputRow(contentPanel, designData, "ConeSize", "Nominal Size", "12""", coneSizes, True, False, False, True, False)
        ' The Sd default of 491 cm² is converted to display text by SdCmToDisplayText, and its
        ' label comes from SdLabelText, so both follow the current area unit.
        AddInputRow(contentPanel, designData, "Sd", SdLabelText(), SdCmToDisplayText(491.0), New String() {}, True, False, False, True, False)
        ' Fo in Hz and moving mass in grams come after Emitting Diameter.
        AddInputRow(contentPanel, designData, "ConeFo", "Diaphragm Fo (Hz)", "41", New String() {}, True, False, False, True, False)
        AddInputRow(contentPanel, designData, "ConeEdgeMass", "Moving Mass (g)", "72", New String() {}, True, False, False, True, False)

        ' Add tooltip to Moving Mass reminding user to exclude surround half-crown
        If designData.Controls.ContainsKey("ConeEdgeMass") Then
            ' The tooltip is set only if the stored control derives from Control.
            Dim movingMassCtl = TryCast(designData.Controls("ConeEdgeMass"), Control)
            If movingMassCtl IsNot Nothing Then
                movingMassCtl.ToolTip = "Moving diaphragm mass excluding the dust cap and the voice coil." & vbCrLf & "Includes: cone, inner surround lip, half the surround crown." & vbCrLf & "Excludes: clamped outer surround lip, dust cap, voice coil." & vbCrLf & "Dust cap and coil mass are entered separately."
            End If
        End If

        ' Dust Cap Mass and Material - FOR ALL DEVICE TYPES
        AddInputRow(contentPanel, designData, "DustCapMass", "Dust Cap Mass (g)", "6", New String() {}, True, False, False, True, False)
        ' Reuses the diaphragm material list.
        AddInputRow(contentPanel, designData, "DustCapMaterial", "Dust Cap Material", "Paper", diaphragmMaterialsNew, True, False, False, False, False)

        ' Link Design button for diaphragm mass
        AddCheckBoxRow(contentPanel, designData, "DiaphragmLinkDesign", "Link Design")

        ' Mark diaphragm link checkbox as disabled until design is valid
        If designData.Controls.ContainsKey("DiaphragmLinkDesign") Then
            ' The diaphragm Link Design checkbox starts disabled.
            Dim diaLinkCheckBox = TryCast(designData.Controls("DiaphragmLinkDesign"), CheckBox)
            If diaLinkCheckBox IsNot Nothing Then
                diaLinkCheckBox.IsEnabled = False ' Disable until design is valid
            End If
        End If

        ' Spider section - Deflection (mm), Deflection mass (g), Link Design button
        AddSectionLabel(contentPanel, "Spider", SoftPartsAccent, designData, "Spider_SectionLabel")
        ' Spider stiffness inputs: a deflection of 0.5 mm under a 50 g mass by default.
        AddInputRow(contentPanel, designData, "SpiderDeflection", "Deflection (mm)", "0.5", New String() {}, True, False, False, True, False)
        AddInputRow(contentPanel, designData, "SpiderDeflMass", "Deflection mass (g)", "50", New String() {}, True, False, False, True, False)

        ' Link Design button for spider
        AddCheckBoxRow(contentPanel, designData, "SpiderLinkDesign", "Link Design")

        ' Mark spider link checkbox as disabled until design is valid
        If designData.Controls.ContainsKey("SpiderLinkDesign") Then
            ' The spider Link Design checkbox also starts disabled.
            Dim spiLinkCheckBox = TryCast(designData.Controls("SpiderLinkDesign"), CheckBox)
            If spiLinkCheckBox IsNot Nothing Then
                spiLinkCheckBox.IsEnabled = False ' Disable until design is valid
            End If
        End If

        ' Additional Mass section label - placed BEFORE Misc. mass
        AddSectionLabel(contentPanel, "Additional Mass", SoftPartsAccent, Nothing, Nothing)

        ' Misc. mass input (below the Additional Mass label)
        AddInputRow(contentPanel, designData, "MiscMass", "Misc. mass (g)", "5", New String() {}, True, False, False, True, False)

        ' Q Factor section
        AddSectionLabel(contentPanel, "Q Factor", SoftPartsAccent, Nothing, Nothing)
        ' Qms is an input here; Final_Check_Enough rejects values of zero or less.
        AddInputRow(contentPanel, designData, "Qms", "Qms", "4.0", New String() {}, True, False, False, True, False)

        ' Store references to the Spider and DustCap related rows for visibility toggling
        ' Find the parent StackPanel for each control (which is the row panel)
        Dim conditionalRowNames As String() = {"SpiderDeflection", "SpiderDeflMass", "SpiderLinkDesign", "DustCapMass", "DustCapMaterial"}
        ' Each conditional control's parent is stored under its name plus "_Row", so
        ' UpdateSoftPartsForDeviceType can hide the whole row, label included. This works only
        ' after AddInputRow or AddCheckBoxRow has placed the control in a row, which gives it a
        ' Parent.
        For Each controlName In conditionalRowNames
            If designData.Controls.ContainsKey(controlName) Then
                Dim ctrl = designData.Controls(controlName)
                If ctrl IsNot Nothing AndAlso ctrl.Parent IsNot Nothing Then
                    ' The parent StackPanel represents this row
                    designData.Controls(controlName & "_Row") = TryCast(ctrl.Parent, FrameworkElement)
                End If
            End If
        Next

        ' The content panel is attached only after all rows are built.
        frameBorder.Child = contentPanel

        ' Setup calculation triggers for the Soft Parts Group controls
        SetupSoftPartsCalculationTrigger(designData)

        ' Do an initial calculation after the UI is built (use Dispatcher to run after controls are added)
        designData.SuppressDirty = True
        ' SuppressDirty is set first so this first calculation does not mark the tab dirty. Loaded
        ' priority defers the call until the controls are in the tree and loaded, so value reads
        ' and output writes find their controls.
        Dispatcher.BeginInvoke(Sub()
                                   ' Controls are built, do initial calculation
                                   Final_Check_Enough(designData)
                               End Sub, DispatcherPriority.Loaded)

        Return groupGrid
    End Function

    ''' <summary>
    ''' Updates Soft Parts visibility based on device type (Cone vs Dome)
    ''' </summary>
    Private Sub UpdateSoftPartsForDeviceType(designData As DesignTabData, deviceType As String)
        ' Only the exact, case-sensitive text "Dome" hides the spider section and dust cap rows;
        ' any other device type shows them.
        Try
            Dim isDome = (deviceType = "Dome")

            ' Find and toggle visibility of Spider section and related rows
            If designData.Controls.ContainsKey("Spider_SectionLabel") Then
                ' The section label was registered under "Spider_SectionLabel" by AddSectionLabel
                ' in CreateSoftPartsGroup.
                Dim spiderLabel = designData.Controls("Spider_SectionLabel")
                If spiderLabel IsNot Nothing Then
                    spiderLabel.Visibility = If(isDome, Visibility.Collapsed, Visibility.Visible)
                End If
            End If

            ' Hide all spider and dust cap related rows for Dome
            For Each controlName In {"SpiderDeflection", "SpiderDeflMass", "SpiderLinkDesign", "DustCapMass", "DustCapMaterial"}
                ' Find the parent StackPanel or Border (the row container)
                SetRowVisibility(designData, controlName, Not isDome)
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets up calculation triggers for Soft Parts Group controls when they change
    ''' </summary>
    Private Sub SetupSoftPartsCalculationTrigger(designData As DesignTabData)
        ' One trigger closure serves every soft-parts control; it gets Owner and DesignData before
        ' any handler is bound to its methods.
        Dim trigger As New CalcTriggerClosure(Nothing)
        trigger.Owner = Me
        trigger.DesignData = designData

        ' Handle the Soft Parts controls, Sd included
        Dim softPartsControlNames As String() = {"Sd", "ConeFo", "ConeEdgeMass", "SpiderDeflection", "SpiderDeflMass", "DustCapMass", "MiscMass", "Qms", "SurroundType"}
        ' Names missing from Controls are skipped. DiaphragmMaterial, DustCapMaterial and ConeSize
        ' are not in the list, so changing them does not fire these handlers.
        For Each controlName In softPartsControlNames
            If designData.Controls.ContainsKey(controlName) Then
                Dim ctrl = designData.Controls(controlName)
                ' ComboBox is tested before TextBox, and controls of any other type get no
                ' handlers.
                If TypeOf ctrl Is ComboBox Then
                    Dim combo As ComboBox = CType(ctrl, ComboBox)
                    AddHandler combo.SelectionChanged, AddressOf trigger.OnDeviceSelectionChanged
                    AddHandler combo.LostFocus, AddressOf trigger.OnButtonClicked
                    ' Only editable combos have a text part to select, so only they get the
                    ' select-all-on-focus handler.
                    If combo.IsEditable Then
                        AddHandler combo.GotFocus, Sub(s, e2)
                                                       Dim c As ComboBox = CType(s, ComboBox)
                                                       ' PART_EditableTextBox is the editable ComboBox's
                                                       ' template part; it is looked up at focus time, when
                                                       ' the template has been applied, and the ?. skips
                                                       ' the selection if it is not found.
                                                       Dim tb As TextBox = TryCast(c.Template.FindName("PART_EditableTextBox", c), TextBox)
                                                       tb?.SelectAll()
                                                   End Sub
                    End If
                    AddHandler combo.PreviewKeyDown, AddressOf trigger.OnKeyPressed
                ElseIf TypeOf ctrl Is TextBox Then
                    ' Text boxes run the trigger when they lose focus or on a previewed key, and
                    ' select all their text on focus so typing replaces the old value.
                    Dim tb As TextBox = CType(ctrl, TextBox)
                    AddHandler tb.LostFocus, AddressOf trigger.OnMenuClicked
                    AddHandler tb.GotFocus, Sub(s, e2) CType(s, TextBox).SelectAll()
                    AddHandler tb.PreviewKeyDown, AddressOf trigger.OnFinalCheckKey
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Main calculation entry point for Soft Parts Group changes.
    ''' Called when any Soft Parts Group control loses focus or changes.
    ''' </summary>
    Private Sub Final_Check_Enough(designData As DesignTabData)
        ' Mark tab as dirty when user changes input
        If Not designData.SuppressDirty Then
            ' While SuppressDirty is True, such as during the deferred first run, the tab is not
            ' marked dirty.
            designData.MarkDirty()
        End If

        ' Reads the soft-parts inputs and marks every invalid one. It then gathers coil and motor
        ' figures from other tabs' output labels and fills in IntegratedCoilB from Bg when it is
        ' missing. Finally it runs FinalCalculator and writes the parameters, soft-parts outputs
        ' and Qms estimate.
        Try
            ' Read values from Soft Parts Group controls with safe defaults
            ' NOTE: Sd is stored in cm² internally but displayed as cm² or in² based on unit selection
            ' Read raw display value - do NOT convert here, we convert on DB change only
            Dim SdRaw As Double = GetNumericValue(designData, "Sd") ' Raw value in cm² or in² (based on current unit selection)
            ' Sd stays in display units here and is converted to m² only when FinalInput is built.
            Dim coneFo As Double = GetNumericValue(designData, "ConeFo")
            Dim coneEdgeMass As Double = GetNumericValue(designData, "ConeEdgeMass")
            Dim spiderDeflection As Double = GetNumericValue(designData, "SpiderDeflection")
            Dim spiderDeflMass As Double = GetNumericValue(designData, "SpiderDeflMass")
            Dim dustCapMass As Double = GetNumericValue(designData, "DustCapMass")
            Dim miscMass As Double = GetNumericValue(designData, "MiscMass")
            Dim qms As Double = GetNumericValue(designData, "Qms")

            ' Validate input values and mark conflicts on failing fields only
            ' Clear any previous conflict marks at the start of validation
            For Each ctrlName In {"Sd", "ConeFo", "ConeEdgeMass", "SpiderDeflection", "SpiderDeflMass", "Qms"}
                ' All marks are cleared first, so a field corrected since the last run loses its
                ' mark; every failing field is then marked in one pass rather than stopping at the
                ' first.
                MarkConflict(designData, ctrlName, False)
            Next

            ' DustCapMass and MiscMass are not checked, so zero is accepted for them.
            Dim invalid As Boolean = False
            If SdRaw <= 0 Then
                MarkConflict(designData, "Sd", True)
                invalid = True
            End If
            If coneFo <= 0 Then
                MarkConflict(designData, "ConeFo", True)
                invalid = True
            End If
            If coneEdgeMass <= 0 Then
                MarkConflict(designData, "ConeEdgeMass", True)
                invalid = True
            End If
            If spiderDeflection <= 0 Then
                MarkConflict(designData, "SpiderDeflection", True)
                invalid = True
            End If
            If spiderDeflMass <= 0 Then
                MarkConflict(designData, "SpiderDeflMass", True)
                invalid = True
            End If
            If qms <= 0 Then
                MarkConflict(designData, "Qms", True)
                invalid = True
            End If
            ' Returning here leaves every output panel with its previous values.
            If invalid Then Return

            ' ===== Read values from OTHER tabs (via OutputLabels) =====
            ' Coil tab values - read from OutputLabels dictionary (DesignTabData.OutputLabels)
            Dim coilWeight As Double = 0
            ' DCR and wire length stay 0 when their labels are missing or their text does not
            ' parse.
            Dim dcr As Double = 0
            Dim wireLength As Double = 0
            Dim windingHeight As Double = GetNumericValue(designData, "Winding_Height")

            ' Double.TryParse uses the current culture, which matches labels formatted with
            ' ToString in the same culture; on failure it sets the value to 0.
            If designData.OutputLabels.ContainsKey("CoilTotalMass") Then
                Double.TryParse(designData.OutputLabels("CoilTotalMass").Text, coilWeight)
            End If
            If designData.OutputLabels.ContainsKey("ReSeries") Then
                Double.TryParse(designData.OutputLabels("ReSeries").Text, dcr)
            End If
            If designData.OutputLabels.ContainsKey("TotalWireLength") Then
                Double.TryParse(designData.OutputLabels("TotalWireLength").Text, wireLength)
            End If

            ' Motor tab values - IntegratedCoilB from OutputLabels
            Dim intCoilB As Double = 0
            ' FPTH is read from its input control, not from the motor outputs.
            Dim fpth As Double = GetNumericValue(designData, "FPTH")
            Dim gapWidth As Double = 0
            Dim Bg As Double = 0

            ' An IntegratedCoilB label that is missing or does not parse leaves intCoilB at 0,
            ' which lets the estimate below run.
            If designData.OutputLabels.ContainsKey("IntegratedCoilB") Then
                Double.TryParse(designData.OutputLabels("IntegratedCoilB").Text, intCoilB)
            End If
            If designData.OutputLabels.ContainsKey("GapB") Then
                Double.TryParse(designData.OutputLabels("GapB").Text, Bg)
            End If
            If designData.OutputLabels.ContainsKey("GapWidth") Then
                Double.TryParse(designData.OutputLabels("GapWidth").Text, gapWidth)
            End If

            ' Estimate IntegratedCoilB from Bg when it is missing
            ' A coil taller than FPTH gets Bg scaled by FPTH / WindingHeight times 1.7
            If intCoilB <= 0 AndAlso Bg > 0 AndAlso windingHeight > 0 AndAlso fpth > 0 Then
                ' Example: Bg 10000, FPTH 8 mm, winding height 16 mm gives 10000 × 8 / 16 × 1.7 =
                ' 8500. A coil no taller than FPTH takes Bg unchanged.
                If windingHeight > fpth Then
                    intCoilB = Bg * fpth / windingHeight * 1.7
                Else
                    intCoilB = Bg
                End If
            End If

            ' Write the IntB value to the outputs
            If intCoilB > 0 Then
                ' Only a positive value is written; the label is flagged as adjusted when
                ' GetBgAdjustFactor differs from exactly 1.0.
                SetOutputValue(designData, "IntegratedCoilB", intCoilB.ToString("F4"))
                MarkBgAdjusted(designData, "IntegratedCoilB", GetBgAdjustFactor(designData) <> 1.0)
            End If

            ' Coil Layers setup (for CMS derivation)

            Dim layerStr As String = GetComboText(designData, "Coil_Layer")
            ' The coil count comes from the Coil_Layer combo text and goes into FinalInput.
            Dim numberOfCoils As Integer = GetNumberOfCoils(layerStr)

            ' Create input for FinalCalculator (pass Physics-calculated Bg)
            ' Convert Sd from display units (cm² or in²) to SI (m²) for FinalCalculator
            Dim input As New FinalCalculator.FinalInput With {
                .Sd = SdDisplayToM2(SdRaw),
                .ConeFo = coneFo,
                .ConeEdgeMass = coneEdgeMass,
                .SpiderDeflection = spiderDeflection,
                .SpiderDeflMass = spiderDeflMass,
                .DustCapMass = dustCapMass,
                .MiscMass = miscMass,
                .Qms = qms,
                .CoilWeight = coilWeight,
                .DCR = dcr,
                .WireLength = wireLength,
                .WindingHeight = windingHeight,
                .IntCoilB = If(intCoilB > 0, intCoilB, Bg),
                .FPTH = fpth,
                .GapWidth = gapWidth,
                .Bg = Bg,
                .NumberOfCoils = numberOfCoils
            }

            ' Calculate
            Dim result = FinalCalculator.Calculate(input)

            ' Outputs are written only when the result is valid. IntCoilB in the input and the
            ' value given to UpdateQmsEstimate both fall back to Bg when no integrated value could
            ' be found or estimated, for example when the winding height is 0.
            If result.IsValid Then
                ' Update Parameters panel controls
                UpdateParametersPanel(designData, result)
                ' Update Soft Parts Group calculated output cells
                UpdateSoftPartsCalculatedValues(designData, result)
                UpdateQmsEstimate(designData, result, If(intCoilB > 0, intCoilB, Bg), windingHeight)
            End If

        Catch ex As Exception
            ' Silently fail - don't spam user with errors
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Parameters panel controls with final calculated values
    ''' </summary>
    Private Sub UpdateParametersPanel(designData As DesignTabData, result As FinalCalculator.FinalResult)
        ' result properties are direct doubles (not StrictResult objects)
        Try
            ' Each figure is written with a fixed decimal count: two for frequencies, three for
            ' Qts.
            SetOutputValue(designData, "Fo", result.Fo.ToString("F2"))
            ' Fi gets the same Fo value as Fo.
            SetOutputValue(designData, "Fi", result.Fo.ToString("F2"))
            SetOutputValue(designData, "Qts", result.Qts.ToString("F3"))
            SetOutputValue(designData, "FoQts", result.FoQts.ToString("F2"))
            ' Vas is shown both in litres and in cubic feet, each from its own result field.
            SetOutputValue(designData, "VasLiters", result.VasLiters.ToString("F1"))
            SetOutputValue(designData, "VasFt3", result.VasCuFt.ToString("F2"))

            ' Qes is shown to four decimals and the calculated Qms to one.
            SetOutputValue(designData, "Qes", result.Qes.ToString("F4"))
            SetOutputValue(designData, "Qms", result.Qms.ToString("F1"))

            ' BL is shown for series and parallel coil connection from separate result fields.
            SetOutputValue(designData, "BL_TmS", result.BL.ToString("F2"))
            SetOutputValue(designData, "BL_TmP", result.BL_Parallel.ToString("F2"))
            SetOutputValue(designData, "Mmd", result.Mmd.ToString("F2"))
            SetOutputValue(designData, "MmsFA", result.MmsFreeAir.ToString("F2"))
            SetOutputValue(designData, "MmsIB", result.MmsInfiniteBaffle.ToString("F2"))
            SetOutputValue(designData, "CmsUmN", result.CmsTotal.ToString("F1"))

            ' Physical Xmax to one decimal; Xmax10 and Xmax20 to two.
            SetOutputValue(designData, "XmaxPhysical", result.XmaxPhysical.ToString("F1"))
            SetOutputValue(designData, "Xmax10", result.Xmax10.ToString("F2"))
            SetOutputValue(designData, "Xmax20", result.Xmax20.ToString("F2"))

            ' Sensitivity is shown for 1 W at 1 m referenced to Re and to nominal impedance, and
            ' for 2.83 V with series and parallel coils.
            SetOutputValue(designData, "SPL_1W1M_Re", result.SPL_1W.ToString("F2"))
            SetOutputValue(designData, "SPL_1W1M_Nom", result.SPL_1W_Nom.ToString("F2"))
            SetOutputValue(designData, "SPL_283V_S", result.SPL_283V_Series.ToString("F2"))
            SetOutputValue(designData, "SPL_283V_P", result.SPL_283V_Parallel.ToString("F2"))

            ' Rme and Fme
            SetOutputValue(designData, "Rme", result.Rme.ToString("F2"))
            ' Rme and Fme are written last, two decimals each.
            SetOutputValue(designData, "Fme", result.Fme.ToString("F2"))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Soft Parts Group calculated values (Cms, Ma, etc.)
    ''' These are output cells in the Soft Parts Group, not the Parameters panel
    ''' </summary>
    Private Sub UpdateSoftPartsCalculatedValues(designData As DesignTabData, result As FinalCalculator.FinalResult)
        ' Fills the calculated cells inside the Soft Parts group, separate from the Parameters
        ' panel; compliances are shown to one decimal and masses to two.
        Try
            ' result properties are direct doubles (not StrictResult objects)

            SetOutputValue(designData, "ConeCms", result.ConeCms.ToString("F1"))
            SetOutputValue(designData, "SpiderCms", result.SpiderCms.ToString("F1"))
            SetOutputValue(designData, "NonCoilMass", result.NonCoilMass.ToString("F2"))
            SetOutputValue(designData, "MaFreeAir", result.AirMass.ToString("F2"))
            ' Infinite-baffle air mass has no result field of its own and is derived as
            ' MmsInfiniteBaffle minus Mmd, e.g. 80.50 g − 75.00 g = 5.50 g; free-air air mass
            ' comes straight from AirMass.
            SetOutputValue(designData, "MaInfiniteBaffle", (result.MmsInfiniteBaffle - result.Mmd).ToString("F2"))

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
