Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports FenneLio.Data.Repositories

Partial Public Class MainWindow
    Inherits Window

    ' Flag to prevent recursive calculations during reverse solving

    ' Repositories
    Private _wireRepo As WireTypeRepository
    ''' <summary>
    ''' Repositories may be Nothing, and every reader here checks before using them. Without the
    ''' former repository, or when a part number is not found, the coil math uses a thickness of 0.1
    ''' and a weight of 270 in place of catalog data.
    ''' </summary>
    Private _formerRepo As FormerMaterialRepository
    Private _collarRepo As CollarMaterialRepository
    ''' <summary>
    ''' When the preferences repository is Nothing, CalculateCoil runs with no clearance table and a
    ''' temperature rise of 150, and RecommendedPPOD is not written.
    ''' </summary>
    Private _prefsRepo As PreferencesRepository

#Region "Wire Type/Size Cascading Selection"

    ''' <summary>
    ''' Wire up wire type cascading dropdown — when type changes, populate size dropdown
    ''' </summary>
    Private Sub WireUpWireTypeSelection(designData As DesignTabData)
        ' Both controls must be in the tab's control map. A tab without either one gets no
        ' cascading behaviour.
        If Not designData.Controls.ContainsKey("WireType") OrElse Not designData.Controls.ContainsKey("WireSize") Then
            Return
        End If

        Dim wireTypeCombo = TryCast(designData.Controls("WireType"), ComboBox)
        Dim wireSizeCombo = TryCast(designData.Controls("WireSize"), ComboBox)

        If wireTypeCombo Is Nothing OrElse wireSizeCombo Is Nothing Then Return

        ' The lambda captures both combos. Calling this method twice for the same tab would attach
        ' a second handler, and the size list would then be rebuilt twice on each type change.
        AddHandler wireTypeCombo.SelectionChanged, Sub(s, e)
                                                       PopulateWireSizeCombo(wireTypeCombo, wireSizeCombo)
                                                   End Sub
        ' Populated once right away so the size list matches the type already shown before the
        ' user changes anything.
        PopulateWireSizeCombo(wireTypeCombo, wireSizeCombo)
    End Sub

    ''' <summary>
    ''' Populate wire size dropdown based on selected wire type category
    ''' </summary>
    Private Sub PopulateWireSizeCombo(wireTypeCombo As ComboBox, wireSizeCombo As ComboBox)
        ' Without the wire repository the size list is left as it is.
        If _wireRepo Is Nothing Then Return

        ' SelectedItem is a String only when the items were added as strings. For an editable
        ' combo where the user typed a value, the typed Text is used instead.
        Dim selectedCategory = TryCast(wireTypeCombo.SelectedItem, String)
        If String.IsNullOrEmpty(selectedCategory) Then
            selectedCategory = wireTypeCombo.Text
        End If
        If String.IsNullOrEmpty(selectedCategory) Then Return

        Try
            ' Any exception from the lookup or from the combo updates is swallowed, so a failure
            ' can leave the size list cleared or only partly filled.
            Dim diameters = _wireRepo.GetDiametersByCategory(selectedCategory)
            ' Remember what was selected — match by string since Clear() resets SelectedItem
            Dim currentSelection As String = If(wireSizeCombo.SelectedItem IsNot Nothing, wireSizeCombo.SelectedItem.ToString(), wireSizeCombo.Text)
            ' Clearing the items drops the selection, so the previous choice has to be captured as
            ' a string beforehand.
            wireSizeCombo.Items.Clear()
            For Each d In diameters
                wireSizeCombo.Items.Add(d)
            Next

            ' Re-select by matching string value of the items
            If Not String.IsNullOrEmpty(currentSelection) AndAlso diameters.Contains(currentSelection) Then
                ' Re-selection uses string equality. A typed "0.45" does not match a catalog entry
                ' "0.450" and falls through to the default branch.
                wireSizeCombo.SelectedItem = currentSelection
            Else
                ' Default to 0.450mm if available, otherwise first item
                If diameters.Contains("0.450") Then
                    ' For example, switching to a type whose list holds "0.450" but not the old
                    ' size selects "0.450". A list without it selects its first entry, and an
                    ' empty list leaves nothing selected.
                    wireSizeCombo.SelectedItem = "0.450"
                ElseIf diameters.Count > 0 Then
                    wireSizeCombo.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Coil Calculation Event Wiring"

    ''' <summary>
    ''' Wire up Design tab input controls to trigger coil recalculation on change
    ''' </summary>
    Private Sub WireUpCoilCalculationEvents(designData As DesignTabData)
        ' Key input controls that should trigger recalculation when changed
        Dim calcTriggerControls = New String() {"Coil_Layer", "VCID", "FormerPartNumber", "CollarPartNumber",
                                                "FormerHgt", "WireType", "Winding_Height", "NestingFactor",
                                                "Stretch", "Enamel", "WireBuildGrade", "WireStepMode"}
        Dim coilHandlers As New CoilCheckHandlers(Nothing) With {.Owner = Me, .Page = designData}

        ' WireSize is not in this list and DCRdisp is wired separately below, so neither goes
        ' through these handlers. Names missing from the map are skipped without notice.
        For Each ctrlName In calcTriggerControls
            If designData.Controls.ContainsKey(ctrlName) Then
                Dim ctrl = designData.Controls(ctrlName)

                ' A ComboBox recalculates on a selection change and also on Enter or focus loss
                ' for typed text. The key and focus handlers reach designData through coilHandlers.
                If TypeOf ctrl Is ComboBox Then
                    Dim cb = CType(ctrl, ComboBox)
                    ' Deferred past the selection change, so the check (and, for Coil_Layer, the
                    ' DCR caption) reads the new text.
                    Dim layerUpdater As New CoilLayerUpdater(Nothing) With {.LayerName = ctrlName, .Context = coilHandlers}
                    AddHandler cb.SelectionChanged, AddressOf layerUpdater.OnLayerSelectionChanged
                    ' Also trigger for editable combos when Enter is pressed or focus lost
                    AddHandler cb.PreviewKeyDown, AddressOf coilHandlers.OnKeyDownCheck
                    AddHandler cb.LostFocus, AddressOf coilHandlers.OnSelectionCheck
                ElseIf TypeOf ctrl Is TextBox Then
                    ' TextBoxes recalculate only when editing ends, on focus loss or a key press,
                    ' not on every keystroke.
                    Dim tb = CType(ctrl, TextBox)
                    AddHandler tb.LostFocus, AddressOf coilHandlers.OnValueChangedCheck
                    AddHandler tb.PreviewKeyDown, AddressOf coilHandlers.OnKeyDownCheck
                End If
            End If
        Next

        ' Wire up radio buttons for winding height vs DCR mode
        Dim radioControls = New String() {"Winding_Height_Radio", "DCRdisp_Radio"}
        ' Checked fires only on the button that becomes checked, so each switch between the two
        ' modes runs one check.
        For Each radioName In radioControls
            If designData.Controls.ContainsKey(radioName) Then
                Dim radio = TryCast(designData.Controls(radioName), RadioButton)
                If radio IsNot Nothing Then
                    AddHandler radio.Checked, Sub(s, e)
                                                  Coil_Check_for_enough(designData)
                                              End Sub
                End If
            End If
        Next

        ' Wire up DCRdisp — trigger on LostFocus when in radio-button mode
        If designData.Controls.ContainsKey("DCRdisp") Then
            ' DCRdisp is both an input (the target resistance) and an output written by
            ' SetDCRDisplay, so it gets its own focus and key handlers instead of the generic
            ' TextBox ones.
            Dim dcrCtrl = designData.Controls("DCRdisp")
            If TypeOf dcrCtrl Is TextBox Then
                Dim tb = CType(dcrCtrl, TextBox)
                AddHandler tb.LostFocus, AddressOf coilHandlers.OnClickCheck
                AddHandler tb.PreviewKeyDown, AddressOf coilHandlers.OnEnterKeyHandled
            End If
        End If
    End Sub

#End Region

#Region "Coil Check and Calculate"

    ''' <summary>
    ''' Get number of coils from layer type string (matches legacy check_for_enough logic)
    ''' </summary>
    Private Function GetNumberOfCoils(layerType As String) As Integer
        ' Empty or missing layer text counts as one coil.
        If String.IsNullOrEmpty(layerType) Then Return 1
        ' Stepped layer types — explicit L1-L4 counts
        If layerType.Contains("DVC") Then Return 2
        ' The checks run in order and the first match wins. A string containing "DVC" returns 2
        ' even if it also contains a filar word, and "QVC" gives 4.
        If layerType.Contains("TVC") Then Return 3
        If layerType.Contains("QVC") Then Return 4
        ' Multifilar layer types — equal turns on N wires
        If layerType.Contains("Bifilar") OrElse layerType.EndsWith(" BF") OrElse layerType.Contains("BF I/O") Then Return 2
        ' Two-wire forms are recognised three ways: "Bifilar" anywhere, a trailing " BF", or "BF
        ' I/O". A " BF" in the middle of the string without "I/O" does not count.
        If layerType.Contains("Trifilar") Then Return 3
        If layerType.Contains("Quadfilar") Then Return 4
        ' Anything not matched above, including unknown layer names, is treated as a single coil.
        Return 1
    End Function

    ''' <summary>
    ''' Update the DCRdisp label based on number of coils — "DCR/c (Ω)" for multifilar, "DCR (Ω)" for single
    ''' </summary>
    Private Sub UpdateDCRLabel(designData As DesignTabData)
        ' The label's count comes only from the layer text. It is separate from
        ' CoilResult.NumberOfCoils, which CalculateCoil uses for the per-coil outputs.
        Dim layerType = GetComboText(designData, "Coil_Layer")
        Dim numCoils = GetNumberOfCoils(layerType)

        If designData.OutputLabels.ContainsKey("DCRdisp_Label") Then
            Dim lbl = designData.OutputLabels("DCRdisp_Label")
            If lbl IsNot Nothing Then
                ' Any count above one switches the label to the per-coil caption.
                lbl.Text = If(numCoils > 1, "DCR/c (Ω)", "DCR (Ω)")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Check if sufficient inputs available and trigger calculation.
    ''' Mirrors legacy clay_03.check_for_enough logic:
    '''   Mode "dim": winding height + DCR→ wire size; winding height + wire size → DCR
    '''   Mode "cmp": wire size + DCR → winding height; wire size + winding height → DCR
    ''' When no sufficient inputs exist, clears all calculated outputs.
    ''' </summary>
    Private Sub Coil_Check_for_enough(designData As DesignTabData)
        ' SuppressDirty lets callers fill in controls without flagging the design as changed,
        ' while the calculation below still runs.
        If Not designData.SuppressDirty Then designData.MarkDirty()

        Try
            ' === STEP 1: Check required identifiers ===
            Dim vcid = GetComboText(designData, "VCID")
            Dim formerPN = GetComboText(designData, "FormerPartNumber")
            Dim wireType = GetComboText(designData, "WireType")
            Dim layerType = GetComboText(designData, "Coil_Layer")
            ' Numeric inputs default to 0 when no value is available, and the checks below treat 0
            ' as "not given".
            Dim formerHgt = GetDoubleValue(designData, "FormerHgt", 0)
            Dim windingHeight = GetDoubleValue(designData, "Winding_Height", 0)
            Dim wireSize = GetDoubleValue(designData, "WireSize", 0)

            ' Clear conflict highlights for the fields re-evaluated below
            Dim conflictFields = {"VCID", "FormerPartNumber", "WireType", "Coil_Layer",
                                   "FormerHgt", "WireSize", "Winding_Height", "DCRdisp"}
            ' All eight highlights are cleared first and then marked again from scratch. A
            ' corrected input therefore loses its highlight on the next check, even if another
            ' input still blocks the calculation.
            For Each ctrl In conflictFields
                MarkConflict(designData, ctrl, False)
            Next
            UpdateOptimizerLabels(designData)

            ' Check missing required identifiers
            Dim hasMissing As Boolean = False
            ' Every missing identifier is marked, not just the first, so the user sees all the
            ' gaps at once.
            If String.IsNullOrEmpty(vcid) Then
                MarkConflict(designData, "VCID", True)
                hasMissing = True
            End If
            If String.IsNullOrEmpty(formerPN) Then
                MarkConflict(designData, "FormerPartNumber", True)
                hasMissing = True
            End If
            If String.IsNullOrEmpty(wireType) Then
                MarkConflict(designData, "WireType", True)
                hasMissing = True
            End If
            If String.IsNullOrEmpty(layerType) Then
                MarkConflict(designData, "Coil_Layer", True)
                hasMissing = True
            End If

            ' If any required identifiers missing, clear outputs and stop
            If hasMissing Then
                ' Missing identifiers clear the outputs even while a solve is running, because the
                ' optimizing guard comes after this step.
                CoilClear(designData)
                Return
            End If

            ' Don't recurse during optimization
            If _isOptimizing Then Return

            ' === STEP 2: Check winding height vs DCR mode ===
            Dim dcrValue = GetDoubleValue(designData, "DCRdisp", 0)
            ' A missing radio button counts as DCR-driven mode. Both modes need a positive winding
            ' height and a positive DCR and call the same solver. The mode only decides whether
            ' SolveWireSizeForDCR also rewrites the winding height.
            Dim heightRadio = TryCast(designData.Controls("Winding_Height_Radio"), RadioButton)
            Dim isWindingHeightMode As Boolean = (heightRadio IsNot Nothing AndAlso heightRadio.IsChecked = True)

            If isWindingHeightMode Then
                ' Winding height specified - need wire size
                If windingHeight > 0 AndAlso dcrValue > 0 Then
                    ' Check if winding height exceeds former height
                    If formerHgt > 0 AndAlso formerHgt < windingHeight Then
                        ' A former height of 0 means unknown and skips this test. For example,
                        ' FormerHgt 12 with Winding_Height 14 marks FormerHgt and clears the
                        ' outputs instead of solving.
                        MarkConflict(designData, "FormerHgt", True)
                        CoilClear(designData)
                    Else
                        SolveWireSizeForDCR(designData, dcrValue, windingHeight)
                    End If
                Else
                    ' Both fields can be marked together; a blank winding height and a blank DCR
                    ' highlight both.
                    If windingHeight <= 0 Then MarkConflict(designData, "Winding_Height", True)
                    If dcrValue <= 0 Then MarkConflict(designData, "DCRdisp", True)
                    CoilClear(designData)
                End If
            Else
                ' DCR value specified - solve wire size and winding height
                If dcrValue > 0 AndAlso windingHeight > 0 Then
                    If formerHgt > 0 AndAlso formerHgt < windingHeight Then
                        MarkConflict(designData, "FormerHgt", True)
                        CoilClear(designData)
                    Else
                        SolveWireSizeForDCR(designData, dcrValue, windingHeight)
                    End If
                Else
                    If dcrValue <= 0 Then MarkConflict(designData, "DCRdisp", True)
                    If windingHeight <= 0 Then MarkConflict(designData, "Winding_Height", True)
                    CoilClear(designData)
                End If
            End If

        Catch
            ' Any exception while checking or solving leaves the outputs blank rather than showing
            ' old numbers.
            CoilClear(designData)
        End Try
    End Sub

    ''' <summary>
    ''' Clear all calculated coil outputs
    ''' </summary>
    Private Sub CoilClear(designData As DesignTabData)
        ' Every calculated field is blanked, including L2–L4 even when already empty. Inputs and
        ' the DCRdisp target are left as they are.
        SetOutputValue(designData, "VoiceCoilOD", "")
        SetOutputValue(designData, "CoilTotalMass", "")
        SetOutputValue(designData, "RecommendedFPID", "")
        SetOutputValue(designData, "RecommendedPPOD", "")
        SetOutputValue(designData, "CoilTurns", "")
        SetOutputValue(designData, "TotalWireLength", "")
        SetOutputValue(designData, "DCRL1", "")
        SetOutputValue(designData, "WireLenL1", "")
        SetOutputValue(designData, "DCRL2", "")
        SetOutputValue(designData, "WireLenL2", "")
        SetOutputValue(designData, "DCRL3", "")
        SetOutputValue(designData, "WireLenL3", "")
        SetOutputValue(designData, "DCRL4", "")
        SetOutputValue(designData, "WireLenL4", "")
        SetOutputValue(designData, "ReSeries", "")
        SetOutputValue(designData, "ReParallel", "")
    End Sub

    ''' <summary>
    ''' Calculate the coil DCR for a given trial wire diameter and winding height.
    ''' Uses the same CoilCalculator pipeline that CalculateCoil uses, but with
    ''' the trial diameter substituted for the catalog wire size.  This ensures
    ''' the DCR includes the full coil-geometry scaling factor (kr, mtw adjustment)
    ''' so the solver's target and the actual CalculateCoil output are consistent.
    ''' </summary>
    Private Function CoilDcrForTrialDiameter(designData As DesignTabData, dTrial_mm As Double, windingHeight As Double) As Double
        ' Returns the per-coil DCR, or -1 when inputs are invalid or the calculation fails;
        ' SolveDiameterForDcr receives that -1 for an unusable trial. The solver also calls this
        ' with the diameter fixed and the height varying, so either argument can be the one being
        ' searched.
        Try
            ' Gather common inputs (reuse CalculateCoil inputs, replacing wire props with trial diameter)
            Dim layerType As String = GetComboText(designData, "Coil_Layer")
            Dim vcid As Double = GetDoubleValue(designData, "VCID", 0)
            Dim formerPN As String = GetComboText(designData, "FormerPartNumber")
            Dim formerHeight As Double = GetDoubleValue(designData, "FormerHgt", 0)
            Dim wireType As String = GetComboText(designData, "WireType")
            Dim wireBuildGrade As String = GetComboText(designData, "WireBuildGrade")
            Dim nestingFactor As Double = GetNestingFactorValue(designData)
            Dim stretch As Double = GetStretchPercentValue(designData)

            ' A blank VCID or a non-positive trial value returns -1 without calling the
            ' calculator.
            If vcid <= 0 OrElse windingHeight <= 0 OrElse dTrial_mm <= 0 Then Return -1

            ' Compute wire properties at the trial diameter
            Dim props = ZenbeDor.Calculations.WireCalculator.ComputeProperties(wireType, wireBuildGrade, dTrial_mm)
            ' Wire properties come only from the build computed at the trial diameter, never from
            ' the catalog, because a trial diameter need not exist in the catalog.
            If props Is Nothing OrElse Not props.Success Then Return -1
            Dim wireOD As Double = props.OuterDiameter_mm
            Dim wireDCR_Mkm As Double = props.Dcr_ohm_per_1000m
            ' Weight arrives per 1000 m and is divided down to per metre, so 1400 g/1000 m becomes
            ' 1.4 g/m, the same unit CalculateCoil passes.
            Dim wireW_g_per_m As Double = props.Weight_g_per_1000m / 1000.0

            ' Former properties (same lookup as CalculateCoil)
            Dim former As FenneLio.Data.Models.FormerMaterial = Nothing
            If _formerRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPN) Then
                former = _formerRepo.GetByPartNumber(formerPN)
            End If
            ' These fallbacks match CalculateCoil, so the solver and the final output use the same
            ' former data.
            Dim formerThickness As Double = If(former IsNot Nothing, former.Thickness, 0.1)
            ' Former weight is the effective density times the thickness. When no former is found,
            ' the fixed 270 is used.
            Dim formerWeight As Double = If(former IsNot Nothing, former.DensityKgm3Effective * formerThickness, 270)

            ' Collar properties
            Dim collarPN As String = GetComboText(designData, "CollarPartNumber")
            Dim collar As FenneLio.Data.Models.CollarMaterial = Nothing
            ' The literal "None" choice is treated like an empty collar, with zero thickness and
            ' zero weight.
            If _collarRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(collarPN) AndAlso collarPN <> "None" Then
                collar = _collarRepo.GetByPartNumber(collarPN)
            End If
            Dim collarThickness As Double = If(collar IsNot Nothing, collar.Thickness, 0)
            Dim collarWeight As Double = If(collar IsNot Nothing, collar.Density, 0)

            ' Oval factor
            Dim wireOval As Double = GetDoubleValue(designData, "WireOval", 1.0)

            ' Run coil calculation — same dispatch as CalculateCoil
            Dim coil As ZenbeDor.Calculations.CoilCalculator.CoilResult
            ' Neither branch passes a clearance table or alpha, unlike CalculateCoil. The stepped
            ' branch passes 1.0 / 3.0 as its last positional argument.
            If ZenbeDor.Calculations.CoilCalculator.IsSteppedLayerType(layerType) Then
                coil = ZenbeDor.Calculations.CoilCalculator.CalculateStepped(
                    vcid, windingHeight, formerHeight,
                    formerThickness, formerWeight, wireOD,
                    wireDCR_Mkm, wireW_g_per_m, layerType,
                    stretch, nestingFactor, True, 1.0, 1.0,
                    collarThickness, collarWeight,
                    1.0 / 3.0)
            Else
                coil = ZenbeDor.Calculations.CoilCalculator.Calculate(
                    vcid, windingHeight, formerHeight,
                    formerThickness, formerWeight, wireOD,
                    wireDCR_Mkm, wireW_g_per_m, layerType,
                    stretch, If(wireOval > 0, wireOval, 1.0),
                    nestingFactor, True, 1.0, 1.0,
                    collarThickness, collarWeight)
            End If

            ' coil.DCR is the per-coil value that CalculateCoil shows in DCRL1, so the solver aims
            ' the per-coil resistance at the value typed into DCRdisp, which is captioned DCR/c
            ' for multi-coil layers.
            If coil Is Nothing OrElse Not coil.IsValid Then Return -1

            Return coil.DCR
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Solve for wire size from DCR using VBA spadAutoWireDiaDCR logic:
    ''' 1. Solve smoothDiameter for the target DCR via a trial-diameter search
    ''' 2. Snap to nearest available wire size
    ''' 3. Set WireSize and, in DCR mode, solve the winding height
    ''' 4. Run full coil calculation
    ''' </summary>
    Private Sub SolveWireSizeForDCR(designData As DesignTabData, targetDCR As Double, windingHeight As Double)
        ' The flag is raised before the Try and cleared in Finally, so later checks can run again
        ' after every early Return and after any exception.
        _isOptimizing = True
        Try
            ' Stepped layer types are not solved here; their outputs are cleared instead.
            If ZenbeDor.Calculations.CoilCalculator.IsSteppedLayerType(GetComboText(designData, "Coil_Layer")) Then
                CoilClear(designData)
                Return
            End If
            Dim wireType As String = GetComboText(designData, "WireType")
            Dim build = ZenbeDor.Calculations.WireCalculator.GetConductor(wireType)
            ' A wire type without a known conductor cannot be sized, so the outputs are cleared.
            If build Is Nothing Then
                CoilClear(designData)
                Return
            End If
            Dim stepMode = ZenbeDor.Calculations.WireCalculator.GetStepMode(GetComboText(designData, "WireStepMode"))

            ' Each cast gives Nothing if its control is not a TextBox, and that field is then not
            ' written.
            Dim mtwzControl = TryCast(designData.Controls("Winding_Height"), TextBox)
            Dim mtws0Control = TryCast(designData.Controls("WireSize"), TextBox)

            ' Step 1: Solve for smoothDiameter using DCR target (trial diameter search)
            Dim dSmooth_mm = ZenbeDor.Calculations.WireCalculator.SolveDiameterForDcr(
                targetDCR,
                Function(trialDia) CoilDcrForTrialDiameter(designData, trialDia, windingHeight),
                0.03, 2.0)
            ' The search is limited to diameters from 0.03 to 2.0 mm. A non-positive result means
            ' no diameter in that range met the target.
            If dSmooth_mm <= 0 Then
                CoilClear(designData)
                Return
            End If

            ' Step 2: Snap to nearest available wire size
            Dim rsradio = TryCast(designData.Controls("Winding_Height_Radio"), RadioButton)
            Dim isWindingHeightMode As Boolean = (rsradio IsNot Nothing AndAlso rsradio.IsChecked = True)

            ' Snapping moves the smooth diameter onto an available size for the chosen step mode,
            ' so the DCR reached usually differs somewhat from the target.
            Dim dSnap_mm = ZenbeDor.Calculations.WireCalculator.SnapDiameter(dSmooth_mm, stepMode)

            ' Starts as the given height and is replaced only when the height solve below
            ' succeeds.
            Dim mtwz_scaled = windingHeight

            ' Step 3: Update the controls
            If mtws0Control IsNot Nothing Then mtws0Control.Text = dSnap_mm.ToString("F3")

            ' In DCR-driven mode the height is solved again with the snapped diameter held fixed,
            ' which pulls the DCR back toward the target after snapping. In winding-height mode
            ' the user's height stays and the DCR follows the snapped wire.
            If Not isWindingHeightMode Then
                ' DCR-driven mode: solve the winding height for the target DCR
                Dim formerHgt As Double = GetDoubleValue(designData, "FormerHgt", 0)
                ' The height search runs from 0.5 up to the former height, or up to 100 when the
                ' former height is unknown.
                Dim maxWid As Double = If(formerHgt > 0, formerHgt, 100.0)
                Dim solvedWindHt = ZenbeDor.Calculations.WireCalculator.SolveDiameterForDcr(
                    targetDCR,
                    Function(trialHt) CoilDcrForTrialDiameter(designData, dSnap_mm, trialHt),
                    0.5, maxWid)
                ' If no height is found, the input height is kept and still written back.
                If solvedWindHt > 0 Then
                    mtwz_scaled = solvedWindHt
                End If
                ' Written with two decimals, so a solved 12.347 becomes "12.35". CalculateCoil
                ' reads this control, so the final result uses the rounded value.
                If mtwzControl IsNot Nothing Then mtwzControl.Text = mtwz_scaled.ToString("F2")
            End If

            ' Step 4: Run full coil calculation
            CalculateCoilFromControls(designData, dSnap_mm, mtwz_scaled)

        Catch
            CoilClear(designData)
        Finally
            _isOptimizing = False
        End Try
    End Sub


    ''' <summary>
    ''' Calculate coil from already-set wire size and winding height
    ''' </summary>
    Private Sub CalculateCoilFromControls(designData As DesignTabData, diameter_mm As Double, windingHeight As Double)
        ' The controls are already set by SolveWireSizeForDCR, and CalculateCoil reads them
        ' from designData.Controls via GetDoubleValue. We just need to call CalculateCoil.
        CalculateCoil(designData, False)
    End Sub

    ''' <summary>
    ''' Calculate coil and populate all outputs
    ''' </summary>
    Private Sub CalculateCoil(designData As DesignTabData, Optional skipDCRUpdate As Boolean = False)
        ' Exceptions are caught. A failure clears the calculated outputs and skips the later
        ' steps, including the motor-tab updates.
        Try
            ' Gather inputs from controls
            Dim layerType As String = GetComboText(designData, "Coil_Layer")
            Dim vcid As Double = GetDoubleValue(designData, "VCID", 0)
            Dim formerPN As String = GetComboText(designData, "FormerPartNumber")
            Dim formerHeight As Double = GetDoubleValue(designData, "FormerHgt", 0)
            Dim wireType As String = GetComboText(designData, "WireType")
            Dim wireSize As Double = GetDoubleValue(designData, "WireSize", 0)
            Dim windingHeight As Double = GetDoubleValue(designData, "Winding_Height", 0)
            Dim ovalFactor As Double = GetDoubleValue(designData, "WireOval", 1.0)
            Dim nestingFactor As Double = GetNestingFactorValue(designData)
            Dim stretch As Double = GetStretchPercentValue(designData)

            ' Basic validation
            If vcid <= 0 OrElse windingHeight <= 0 OrElse wireSize <= 0 Then
                ' Returns with all outputs untouched, so earlier results stay visible while a
                ' required number is blank. The motor checks below are skipped as well.
                Return
            End If

            ' Look up wire type data
            Dim wireData As FenneLio.Data.Models.WireType = Nothing
            If _wireRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(wireType) Then
                ' Catalog lookup by type and diameter. When nothing matches, the fixed defaults
                ' below apply.
                wireData = _wireRepo.GetByCategoryAndDiameter(wireType, wireSize)
            End If

            ' Compute wire properties via WireCalculator (same dataflow as VBA spadAutoWirePar2).
            ' Falls back to catalog values if the properties cannot be computed.
            Dim wireOD As Double = wireSize
            If wireData IsNot Nothing Then
                ' The catalog outer diameter is used only when it is positive; otherwise the bare
                ' diameter is used.
                wireOD = If(wireData.OuterDiameter.HasValue AndAlso wireData.OuterDiameter.Value > 0,
                            wireData.OuterDiameter.Value, wireData.Diameter)
            End If
            ' The defaults 10 and 5 survive only when there is no catalog row and the computed
            ' properties below also fail.
            Dim wireDCR As Double = If(wireData IsNot Nothing, wireData.Resistance, 10)
            Dim wireWeight As Double = If(wireData IsNot Nothing, wireData.Weight, 5)
            Dim buildGrade = GetComboText(designData, "WireBuildGrade")
            Dim wireProps = ZenbeDor.Calculations.WireCalculator.ComputeProperties(wireType, buildGrade, wireSize)
            ' Computed properties override catalog values whenever they succeed, which keeps this
            ' path in line with CoilDcrForTrialDiameter.
            If wireProps IsNot Nothing AndAlso wireProps.Success Then
                wireOD = wireProps.OuterDiameter_mm
                wireDCR = wireProps.Dcr_ohm_per_1000m
                wireWeight = wireProps.Weight_g_per_1000m / 1000.0
            End If

            ' Look up former material
            Dim former As FenneLio.Data.Models.FormerMaterial = Nothing
            If _formerRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPN) Then
                former = _formerRepo.GetByPartNumber(formerPN)
            End If
            ' Same former fallbacks as the solver: thickness 0.1 and weight 270 when no former is
            ' found.
            Dim formerThickness As Double = If(former IsNot Nothing, former.Thickness, 0.1)
            Dim formerWeight As Double = If(former IsNot Nothing, former.DensityKgm3Effective * formerThickness, 270)

            ' Look up collar material
            Dim collarPN As String = GetComboText(designData, "CollarPartNumber")
            Dim collar As FenneLio.Data.Models.CollarMaterial = Nothing
            If _collarRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(collarPN) AndAlso collarPN <> "None" Then
                collar = _collarRepo.GetByPartNumber(collarPN)
            End If
            Dim collarThickness As Double = If(collar IsNot Nothing, collar.Thickness, 0)
            Dim collarWeight As Double = If(collar IsNot Nothing, collar.Density, 0)

            ' Load clearance preferences
            Dim clearanceTable = If(_prefsRepo IsNot Nothing, _prefsRepo.GetClearanceSchedule(), Nothing)
            ' The temperature rise defaults to 150 when the preference is absent or the repository
            ' is missing.
            Dim deltaT As Double = If(_prefsRepo IsNot Nothing, _prefsRepo.GetDouble("Clearance_DeltaT_C", 150.0), 150.0)
            ' With the default of 150, alpha is 0.000023 × 150 / 2 = 0.001725.
            Dim fmeAlpha As Double = 0.000023 * deltaT / 2.0

            ' Run coil calculation — stepped layers use CalculateStepped
            Dim coil As ZenbeDor.Calculations.CoilCalculator.CoilResult
            If ZenbeDor.Calculations.CoilCalculator.IsSteppedLayerType(layerType) Then
                coil = ZenbeDor.Calculations.CoilCalculator.CalculateStepped(
                    vcid, windingHeight, formerHeight,
                    formerThickness, formerWeight, wireOD,
                    wireDCR, wireWeight, layerType,
                    stretch, nestingFactor, True, 1.0, 1.0,
                    collarThickness, collarWeight,
                    clearanceSchedule:=clearanceTable,
                    outerThermalCoeff:=fmeAlpha)
            Else
                coil = ZenbeDor.Calculations.CoilCalculator.Calculate(
                    vcid, windingHeight, formerHeight,
                    formerThickness, formerWeight, wireOD,
                    wireDCR, wireWeight, layerType,
                    stretch, If(ovalFactor > 0, ovalFactor, 1.0),
                    nestingFactor, True, 1.0, 1.0,
                    collarThickness, collarWeight,
                    clearanceSchedule:=clearanceTable,
                    outerThermalCoeff:=fmeAlpha)
            End If

            ' Populate outputs
            If coil.IsValid Then
                ' Outputs are written only for a valid result. An invalid one leaves the earlier
                ' values in place.
                SetOutputValue(designData, "VoiceCoilOD", coil.VoiceCoilOD.ToString("F2"))
                SetOutputValue(designData, "CoilTotalMass", coil.CoilWeight.ToString("F2"))
                SetOutputValue(designData, "RecommendedFPID", coil.RecommendedFPID.ToString("F2"))
                ' RecommendedPPOD is VCID minus twice the interpolated clearance; VCID 25.5 with a
                ' clearance of 0.3 gives 24.90. Without a table the field is not updated.
                If clearanceTable IsNot Nothing Then
                    Dim pp As Double = vcid - 2.0 * PreferencesRepository.InterpolateClearance(clearanceTable, vcid)
                    SetOutputValue(designData, "RecommendedPPOD", pp.ToString("F2"))
                End If
                UpdateClearanceWarnings(designData)
                ' F0 rounds the turns to a whole number for display.
                SetOutputValue(designData, "CoilTurns", coil.Turns.ToString("F0"))
                SetOutputValue(designData, "TotalWireLength", coil.WireLength.ToString("F2"))

                ' For single-coil layers nc is 1, so the L1 length fallback is the whole wire
                ' length.
                Dim nc As Integer = coil.NumberOfCoils

                ' L1 always populated
                SetOutputValue(designData, "DCRL1", coil.DCR.ToString("F2"))
                ' A per-coil length of 0 means none was reported, so the total is split evenly; 60
                ' m over 3 coils shows 20.00.
                SetOutputValue(designData, "WireLenL1", If(coil.WL1 > 0, coil.WL1.ToString("F2"), (coil.WireLength / nc).ToString("F2")))

                ' L2+ only for multi-coil layers — matching VBA: empty for single
                If nc >= 2 Then
                    ' Every coil shows the same per-coil DCR value; only the lengths can differ.
                    SetOutputValue(designData, "DCRL2", coil.DCR.ToString("F2"))
                    SetOutputValue(designData, "WireLenL2", If(coil.WL2 > 0, coil.WL2.ToString("F2"), (coil.WireLength / nc).ToString("F2")))
                Else
                    SetOutputValue(designData, "DCRL2", "")
                    SetOutputValue(designData, "WireLenL2", "")
                End If

                If nc >= 3 Then
                    SetOutputValue(designData, "DCRL3", coil.DCR.ToString("F2"))
                    SetOutputValue(designData, "WireLenL3", If(coil.WL3 > 0, coil.WL3.ToString("F2"), (coil.WireLength / nc).ToString("F2")))
                Else
                    SetOutputValue(designData, "DCRL3", "")
                    SetOutputValue(designData, "WireLenL3", "")
                End If

                If nc >= 4 Then
                    SetOutputValue(designData, "DCRL4", coil.DCR.ToString("F2"))
                    SetOutputValue(designData, "WireLenL4", If(coil.WL4 > 0, coil.WL4.ToString("F2"), (coil.WireLength / nc).ToString("F2")))
                Else
                    SetOutputValue(designData, "DCRL4", "")
                    SetOutputValue(designData, "WireLenL4", "")
                End If

                ' Update the DCR display unless the caller asked to skip it
                If Not skipDCRUpdate Then
                    ' Replaces the DCR the user entered with the value actually reached. After a
                    ' solve with snapping, DCRdisp shows the real resistance rather than the
                    ' target.
                    SetDCRDisplay(designData, coil.DCR)
                End If

                SetOutputValue(designData, "ReSeries", coil.DCRTotal.ToString("F2"))
                ' Parallel resistance is the series total divided by nc squared, since equal coils
                ' of R give nc·R in series and R/nc in parallel. DCRTotal 8.00 over 2 coils gives
                ' 2.00, and a single coil keeps 8.00.
                Dim reParallel As Double = If(nc > 1, coil.DCRTotal / (nc * nc), coil.DCRTotal)
                SetOutputValue(designData, "ReParallel", reParallel.ToString("F2"))
                ' Change marking and the final check run only after all outputs are set.
                MarkDesignChanged(designData)
                Final_Check_Enough(designData)
            End If

            ' Update motor tab Measured if BL data exists
            If designData.MeasuredBL > 0 Then
                ' Runs whether or not the coil result was valid, as long as a measured BL value
                ' exists.
                UpdateMotorTabMeasured(designData)
            End If

            ' Re-check motor incomplete state (Forces/emfV values may now be available)
            Motor_Check_Enough(designData)

        Catch
            CoilClear(designData)
        End Try
    End Sub

    ''' <summary>
    ''' Set the DCR display value — simple output field, not reversed through the equation
    ''' </summary>
    Private Sub SetDCRDisplay(designData As DesignTabData, dcrValue As Double)
        ' Only a TextBox DCRdisp is written, rounded to two decimals, so 3.456 shows as "3.46".
        If designData.Controls.ContainsKey("DCRdisp") Then
            Dim ctrl = designData.Controls("DCRdisp")
            If TypeOf ctrl Is TextBox Then
                CType(ctrl, TextBox).Text = dcrValue.ToString("F2")
            End If
        End If
    End Sub


#End Region

End Class
