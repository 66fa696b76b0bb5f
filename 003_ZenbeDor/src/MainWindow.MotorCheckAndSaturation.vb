Imports System.Runtime
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.MotorCalculatorBH_CYoke

Partial Public Class MainWindow
    Inherits Window

    ' ============================================================
    '  State variables for magnet repository
    ' ============================================================

    ' ============================================================
    '  Saturation bar widths
    ' ============================================================


    ' -----------------------------------------------------------------------
    '  Conflict markers
    ' -----------------------------------------------------------------------

    Private Sub Motor_Check_Enough(designData As DesignTabData)
        ' Mark dirty for ALL motor modifications (unless undo/redo is in progress)
        If Not designData.SuppressDirty Then designData.MarkDirty()

        ' Any exception from parsing, lookup, the calculator or the overlays lands in the final
        ' Catch. That clears every motor output and redraws the canvas, so a half-filled result
        ' set is never left on screen.
        Try
            ' ═══════════════════════════════════════════════════════
            ' Step 1: Resolve motor geometry from UI control
            ' ═══════════════════════════════════════════════════════
            Dim geometry As MotorCalculator.MotorGeometry = MotorCalculator.MotorGeometry.Standard

            ' Geometry stays Standard when no MotorGeometry control is registered. A missing
            ' control and an unrecognised selection therefore behave the same.
            If designData.Controls.ContainsKey("MotorGeometry") Then
                Dim geometryValue As String = ""
                Dim geometryControl As FrameworkElement = designData.Controls("MotorGeometry")

                If TypeOf geometryControl Is ComboBox Then
                    ' A ComboBox with no selection yields "Standard" here. Only the exact strings
                    ' "TPole" and "CYoke" choose another geometry below.
                    geometryValue = If(DirectCast(geometryControl, ComboBox).SelectedItem?.ToString(), "Standard")
                ElseIf TypeOf geometryControl Is Button Then
                    ' The geometry control can also be a Button, and its Content text is matched
                    ' the same way as a combo selection.
                    geometryValue = DirectCast(geometryControl, Button).Content.ToString()
                End If

                ' The match is exact and case-sensitive. Any other text, such as "tpole", falls
                ' through to Standard.
                Select Case geometryValue
                    Case "TPole"
                        geometry = MotorCalculator.MotorGeometry.TPole
                    Case "CYoke"
                        geometry = MotorCalculator.MotorGeometry.CYoke
                    Case Else
                        geometry = MotorCalculator.MotorGeometry.Standard
                End Select
            End If

            ' ═══════════════════════════════════════════════════════
            ' Step 2: Extract X-section dimensions from UI controls
            ' ═══════════════════════════════════════════════════════

            ' Standard geometry controls
            Dim fpOD As Double = GetNumericValue(designData, "FPOD")
            Dim fpID As Double = GetNumericValue(designData, "FPID")
            Dim fpTH As Double = GetNumericValue(designData, "FPTH")
            Dim mgOD As Double = GetNumericValue(designData, "MGOD")
            Dim mgID As Double = GetNumericValue(designData, "MGID")
            Dim mgTH As Double = GetNumericValue(designData, "MGTH")
            Dim bpOD As Double = GetNumericValue(designData, "BPOD")
            Dim bpTH As Double = GetNumericValue(designData, "BPTH")
            Dim pole_OD As Double = GetNumericValue(designData, "PPOD")
            Dim ppEx As Double = GetNumericValue(designData, "PPEX")
            Dim vhid As Double = GetNumericValue(designData, "VHID")

            ' C-Yoke remapping: different control names in the DB
            If geometry = MotorCalculator.MotorGeometry.CYoke Then
                ' C-Yoke reads its own controls and feeds them into the same local variables the
                ' Standard and T-Pole paths use. The validation, conflict checks and MotorInput
                ' below then need no C-Yoke-specific fields.
                Dim cyokeId As Double = GetNumericValue(designData, "CyokeID")
                Dim wallTh As Double = GetNumericValue(designData, "WallTH")
                ' The BPTH value must be copied before bpTH is overwritten with WallTH, because
                ' pole_OD takes the original BPTH value. Swapping these two steps would feed
                ' WallTH into both.
                Dim origBpTH As Double = bpTH
                Dim washerTH As Double = GetNumericValue(designData, "WasherTH")
                ' Remap: BPOD ← CyokeID, BPTH ← WallTH, PPOD ← BPTH, PPEX ← WasherTH
                bpOD = cyokeId
                bpTH = wallTh
                pole_OD = origBpTH
                ppEx = washerTH
                ' CupOD is the ID plus two walls, so CyokeID 50 and WallTH 5 give "60.00". If
                ' either is zero the field is blanked rather than showing a partial sum.
                If cyokeId > 0 AndAlso wallTh > 0 Then
                    SetOutputValue(designData, "CupOD", (cyokeId + 2 * wallTh).ToString("F2"))
                Else
                    SetOutputValue(designData, "CupOD", "")
                End If
            Else
                ' CupOD is only meaningful for C-Yoke, so every other geometry blanks it on each
                ' pass.
                SetOutputValue(designData, "CupOD", "")
            End If

            ' ═══════════════════════════════════════════════════════
            ' Step 3: Validate.
            ' A value of 0 means "not filled in" — the user hasn't
            ' entered real data yet. Clear outputs until all are > 0.
            ' ═══════════════════════════════════════════════════════
            Dim cnt As Boolean = True

            ' Reset all conflict markers first
            For Each ctrlKey As String In {"FPOD", "FPID", "FPTH", "MGOD", "MGID", "MGTH",
                                           "BPOD", "BPTH", "PPOD", "PPEX", "VHID", "TPSD", "VCID", "CyokeID"}
                ' All labels are reset to the muted colour before any check runs. A label stays
                ' red only if a check in this same pass marks it again, so stale markers from an
                ' earlier edit disappear.
                MarkConflict(designData, ctrlKey, False)
            Next

            ' Required dimensions (must all be > 0 before we can compute)
            Dim requiredFields As New List(Of Tuple(Of String, Double)) From {
                Tuple.Create("FPOD", fpOD),
                Tuple.Create("FPID", fpID),
                Tuple.Create("FPTH", fpTH),
                Tuple.Create("MGOD", mgOD),
                Tuple.Create("MGTH", mgTH),
                Tuple.Create("BPOD", bpOD),
                Tuple.Create("BPTH", bpTH),
                Tuple.Create("PPOD", pole_OD)
            }
            ' MGID is required only outside C-Yoke. In C-Yoke mode the BPOD, BPTH and PPOD entries
            ' hold the remapped CyokeID, WallTH and original BPTH values, so a zero in those
            ' controls reddens the BPOD, BPTH or PPOD labels.
            If geometry <> MotorCalculator.MotorGeometry.CYoke Then
                requiredFields.Add(Tuple.Create("MGID", mgID))
            End If

            For Each field In requiredFields
                ' Only exactly zero counts as missing. Every empty field is marked, not just the
                ' first, and cnt is cleared so the outputs are wiped below.
                If field.Item2 = 0 Then
                    MarkConflict(designData, field.Item1, True)
                    cnt = False
                End If
            Next

            ' ── Conflict checks (only on dimensions that are filled in) ──
            If geometry <> MotorCalculator.MotorGeometry.CYoke Then

                ' Pole OD must not meet/exceed inner bore dimensions
                If fpID <= pole_OD AndAlso fpID > 0 AndAlso pole_OD > 0 Then
                    ' The check uses <=, so equal values are a conflict. For example, FPID 25 and
                    ' PPOD 25 mark both labels. Each zero guard skips the check until both fields
                    ' are filled.
                    MarkConflict(designData, "FPID", True)
                    MarkConflict(designData, "PPOD", True)
                    cnt = False
                End If
                ' FPID equal to or larger than MGID fails. FPID 30 with MGID 30 marks both labels.
                If fpID >= mgID AndAlso fpID > 0 AndAlso mgID > 0 Then
                    MarkConflict(designData, "FPID", True)
                    MarkConflict(designData, "MGID", True)
                    cnt = False
                End If
                ' MGID must be strictly larger than PPOD. Equal values are rejected like overlap.
                If mgID <= pole_OD AndAlso mgID > 0 AndAlso pole_OD > 0 Then
                    MarkConflict(designData, "MGID", True)
                    MarkConflict(designData, "PPOD", True)
                    cnt = False
                End If
                ' The vent-hole check runs only for Standard geometry. T-Pole compares VHID
                ' against the shaft diameter in the block below instead.
                If geometry = MotorCalculator.MotorGeometry.Standard AndAlso pole_OD <= vhid AndAlso vhid > 0 AndAlso pole_OD > 0 Then
                    MarkConflict(designData, "VHID", True)
                    MarkConflict(designData, "PPOD", True)
                    cnt = False
                End If
                If geometry = MotorCalculator.MotorGeometry.TPole Then
                    Dim tpsd As Double = GetNumericValue(designData, "TPSD")
                    ' An empty or non-positive TPSD is replaced for checking only, so PPOD 40
                    ' gives 34. The MotorInput below still reads the raw TPSD control.
                    If tpsd <= 0 Then tpsd = pole_OD * 0.85
                    ' The shaft must be wider than the vent hole. With the default 34 from PPOD
                    ' 40, a VHID of 34 or more marks VHID, PPOD and TPSD.
                    If tpsd <= vhid AndAlso tpsd > 0 AndAlso vhid > 0 Then
                        MarkConflict(designData, "VHID", True)
                        MarkConflict(designData, "PPOD", True)
                        MarkConflict(designData, "TPSD", True)
                        cnt = False
                    End If
                    ' The shaft must be narrower than the pole. A typed TPSD equal to or above
                    ' PPOD fails here. The 0.85 default always passes when PPOD is positive.
                    If tpsd >= pole_OD AndAlso tpsd > 0 AndAlso pole_OD > 0 Then
                        MarkConflict(designData, "PPOD", True)
                        MarkConflict(designData, "TPSD", True)
                        cnt = False
                    End If
                End If
                ' Pole OD vs Voice Coil OD
                Dim vcId As Double = GetNumericValue(designData, "VCID")
                ' The 0.001 tolerance treats near-equal values as touching. PPOD 25.0 against VCID
                ' 25.0005 fails, because 25.0 >= 24.9995.
                If vcId > 0 AndAlso pole_OD > 0 AndAlso pole_OD >= vcId - 0.001 Then
                    MarkConflict(designData, "PPOD", True)
                    MarkConflict(designData, "VCID", True)
                    cnt = False
                End If

                ' Front plate ID vs actual voice coil OD (from output)
                Dim voiceCoilODVal As Double = 0
                If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    ' VoiceCoilOD is read back from an output label filled elsewhere. If the label
                    ' is missing, empty or unparsable, the value stays 0 and the check below is
                    ' skipped.
                    Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, voiceCoilODVal)
                End If

                ' FPID must exceed the displayed voice-coil OD by more than 0.001. Only FPID is
                ' marked, since the coil value is an output, not an entry.
                If voiceCoilODVal > 0 AndAlso fpID > 0 AndAlso fpID <= voiceCoilODVal + 0.001 Then
                    MarkConflict(designData, "FPID", True)
                    cnt = False
                End If

            Else

                ' In C-Yoke mode bpOD holds CyokeID, so the FPOD part must be smaller than the cup
                ' bore. Equal values fail.
                If fpOD >= bpOD AndAlso fpOD > 0 AndAlso bpOD > 0 Then
                    MarkConflict(designData, "FPOD", True)
                    MarkConflict(designData, "BPOD", True)
                    cnt = False
                End If
                ' This check has no guard on fpOD. If FPOD is zero it has already been marked as
                ' missing, and any positive MGOD also marks it here.
                If mgOD > fpOD AndAlso mgOD > 0 Then
                    MarkConflict(designData, "MGOD", True)
                    MarkConflict(designData, "FPOD", True)
                    cnt = False
                End If
                Dim vcId As Double = GetNumericValue(designData, "VCID")
                ' Same tolerance rule as the non-C-Yoke pole check, but applied to FPOD.
                If vcId > 0 AndAlso fpOD > 0 AndAlso fpOD >= vcId - 0.001 Then
                    MarkConflict(designData, "FPOD", True)
                    MarkConflict(designData, "VCID", True)
                    cnt = False
                End If

                ' Cup ID vs VoiceCoil OD (from output)
                Dim voiceCoilODVal As Double = 0
                If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, voiceCoilODVal)
                End If
                ' bpOD here is the remapped CyokeID. The marker therefore goes on the CyokeID
                ' label, not BPOD.
                If voiceCoilODVal > 0 AndAlso bpOD > 0 AndAlso bpOD <= voiceCoilODVal + 0.001 Then
                    MarkConflict(designData, "CyokeID", True)
                    cnt = False
                End If

            End If

            ' ═══════════════════════════════════════════════════════
            ' If not valid, clear outputs and return
            ' ═══════════════════════════════════════════════════════
            If Not cnt Then
                ' When any check fails, the canvas is still redrawn so the drawing reflects the
                ' current entries even though no results are shown.
                ClearMotorOutputs(designData)
                If designData.MotorDrawingCanvas IsNot Nothing Then DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
                Return
            End If

            ' ═══════════════════════════════════════════════════════
            ' Step 4: Extract BH parameters from UI controls
            ' ═══════════════════════════════════════════════════════

            ' Magnet Br from DB (MagnetType ComboBox)
            Dim magnetBr As Double = 3900.0 ' Fallback default
            ' ur is never taken from the material record, so every MotorInput gets this value.
            Dim ur As Double = 1.05
            Dim magnetTypeStr As String = GetComboValue(designData, "MagnetType")
            ' Without a repository or a chosen magnet type, the fallback Br is used. A lookup
            ' exception is swallowed and also leaves the fallback in place.
            If _bhRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(magnetTypeStr) Then
                Try
                    Dim magnetMat As MagnetBHMaterial = _bhRepo.GetMagnetMaterialByName(magnetTypeStr)
                    If magnetMat IsNot Nothing Then
                        ' The material stores Br in tesla. Multiplying by 10000 gives the same
                        ' gauss scale the gap result is divided back from at GapB.
                        magnetBr = magnetMat.Br_Tesla * 10000.0
                    End If
                Catch
                End Try
            End If

            ' Steel saturation constants (Bmax=20160, Bknee=16431)
            Dim bMax As Double = 20160.0
            Dim bKnee As Double = 16431.0

            ' ═══════════════════════════════════════════════════════
            ' Step 5: Build input and call calculator
            ' ═══════════════════════════════════════════════════════
            Dim motorInput As New MotorCalculator.MotorInput With {
                .FPOD = fpOD,
                .FPID = fpID,
                .FrontplateThickness = fpTH,
                .MGOD = mgOD,
                .MGID = mgID,
                .MagnetThickness = mgTH,
                .BPOD = bpOD,
                .BackplateThickness = bpTH,
                .PPOD = pole_OD,
                .PPEX = ppEx,
                .PoleVentHoleID = vhid,
                .TaperedPoleShaftDiameter = GetNumericValue(designData, "TPSD"),
                .RemanentFluxInput = magnetBr,
                .RecoilPermeability = ur,
                .Bmax = bMax,
                .KneeFluxDensity = bKnee,
                .SafetyFactor = 1.15,
                .Geometry = geometry,
                .WindingHeight = GetDoubleValue(designData, "Winding_Height", 0.0),
                .VCID = GetDoubleValue(designData, "VCID", 0.0)
            }

            ' A new calculator is built on each call, so nothing carries over between calculations
            ' except what the BH overlay reads from designData.
            Dim calculator As New MotorCalculator()
            Dim result As MotorCalculator.MotorResult = calculator.Calculate(motorInput)

            ' An invalid result takes the same clearing path as a failed validation, but
            ' Final_Check_Enough is not called.
            If result.IsValid Then
                ' Each bar gets its own saturation value, and the named percent label beside it is
                ' written by UpdateSaturationBar.
                UpdateSaturationBar(designData, "FPSatBar", result.FrontplateSaturation, "FPSatPct")
                UpdateSaturationBar(designData, "BPSatBar", result.BackplateSaturation, "BPSatPct")
                UpdateSaturationBar(designData, "PoleSatBar", result.PoleSaturation, "PoleSatPct")
                ' The popups receive all three values at once, because every bar's popup shows the
                ' combined figures.
                UpdateSaturationPopups(designData, result.PoleSaturation, result.FrontplateSaturation, result.BackplateSaturation)

                ' T-Pole: update the tooltip with shaft diameter details
                If geometry = MotorCalculator.MotorGeometry.TPole AndAlso result.PoleShaftDiameter > 0 Then
                    UpdateTPoleTooltip(designData, result.PoleShaftDiameter)
                End If

                ' ── Integrated Coil B value (BG adjust) ──
                Dim bgAdjustFactor As Double = GetBgAdjustFactor(designData)
                ' GapFluxDensity is divided by 10000 to get tesla, then scaled by the BG adjust
                ' factor. For example, 10000 with factor 1.02 gives 1.020.
                Dim scaledGapB As Double = (result.GapFluxDensity / 10000.0) * bgAdjustFactor
                SetOutputValue(designData, "GapB", scaledGapB.ToString("F3"))
                ' GapB is flagged as adjusted whenever the factor differs from 1.0, even slightly.
                MarkBgAdjusted(designData, "GapB", bgAdjustFactor <> 1.0)

                ' The status text shows the scaled value in both units. 1.020 T is printed as
                ' "(10200 G)".
                lblStatusGapB.Text = $"Gap B: {scaledGapB:F3} T ({scaledGapB * 10000:F0} G)"

                MarkBgAdjusted(designData, "IntegratedCoilB", bgAdjustFactor <> 1.0)
                ' IntegratedCoilB is blanked here. Only the C-Yoke BH overlay below fills it
                ' again, and only when its value is positive.
                SetOutputValue(designData, "IntegratedCoilB", "")

                SetOutputValue(designData, "GapWidth", result.GapWidth.ToString("F2"))

                ' Exactly one of MinWallThickness or MinBPThickness is written, depending on
                ' geometry. The other field is not touched on this path.
                If geometry = MotorCalculator.MotorGeometry.CYoke Then
                    SetOutputValue(designData, "MinWallThickness", result.MinWall.ToString("F1"))
                Else
                    SetOutputValue(designData, "MinBPThickness", result.MinimumBackplateThickness.ToString("F1"))
                End If

                SetOutputValue(designData, "MagnetWeight", result.MagnetWeight.ToString("F2"))
                ' The loss is multiplied by 100 and its sign dropped, so a SaturationLossPercent
                ' of -0.034 shows as "3".
                SetOutputValue(designData, "BgLoss", Math.Abs(result.SaturationLossPercent * 100).ToString("F0"))
                SetOutputValue(designData, "FPSaturation", result.FrontplateSaturation.ToString("F0"))
                SetOutputValue(designData, "BPSaturation", result.BackplateSaturation.ToString("F0"))
                SetOutputValue(designData, "PoleSaturation", result.PoleSaturation.ToString("F0"))

                ' ═══════════════════════════════════════════════════════
                ' Update BH-dependent outputs
                ' ═══════════════════════════════════════════════════════
                UpdateMotorTabValues(designData, motorInput)

                ' Update clearance warnings
                UpdateClearanceWarnings(designData)

                ' ═══════════════════════════════════════════════════════
                ' Step 7: BH refinement overlay
                '   When a BH result is available, overwrites
                '   key Motor tab outputs with refined values.
                ' ═══════════════════════════════════════════════════════
                If GetComboValue(designData, "MotorGeometry") <> "CYoke" AndAlso
                designData.LastBHResult IsNot Nothing AndAlso
                String.IsNullOrEmpty(designData.LastBHResult.ErrorMessage) AndAlso
                designData.LastBHResult.GapFluxDensity > 0 Then

                    ' This overlay runs after the base values are written so that it overwrites
                    ' GapB, the status text, MinBPThickness, GapWidth and MagnetWeight. The
                    ' geometry test reads the combo text directly, not the geometry resolved in
                    ' step 1.
                    Dim bh As MotorCalculatorBH.MotorResultBH = designData.LastBHResult

                    ' Key refined outputs
                    Dim refinedGapB As Double = bh.GapFluxDensity / 10000.0 * bgAdjustFactor
                    ' Same tesla conversion and adjust factor as the base GapB, so the two stay
                    ' comparable when the overlay replaces it.
                    SetOutputValue(designData, "GapB", refinedGapB.ToString("F3"))
                    MarkBgAdjusted(designData, "GapB", bgAdjustFactor <> 1.0)
                    lblStatusGapB.Text = $"Gap B: {refinedGapB:F3} T ({refinedGapB * 10000:F0} G)"

                    ' MinBPThickness is overwritten only on this non-C-Yoke path, matching the
                    ' branch above that wrote it.
                    SetOutputValue(designData, "MinBPThickness", bh.MinimumBackplateThickness.ToString("F1"))
                    SetOutputValue(designData, "GapWidth", bh.GapWidth.ToString("F2"))
                    SetOutputValue(designData, "MagnetWeight", bh.MagnetWeight.ToString("F2"))

                End If

                ' The C-Yoke overlay applies only when the last C-Yoke BH result exists and
                ' reports convergence. Otherwise the base calculator values stay visible.
                If GetComboValue(designData, "MotorGeometry") = "CYoke" AndAlso
                designData.LastBHCYokeResult IsNot Nothing AndAlso
                designData.LastBHCYokeResult.Converged Then

                    Dim bh As MotorResultBH_CYoke = designData.LastBHCYokeResult

                    ' Unlike the other gap values, this GapFluxDensity is not divided by 10000
                    ' before the adjust factor is applied.
                    Dim refinedGapB As Double = bh.GapFluxDensity * bgAdjustFactor
                    SetOutputValue(designData, "GapB", refinedGapB.ToString("F3"))
                    MarkBgAdjusted(designData, "GapB", bgAdjustFactor <> 1.0)
                    lblStatusGapB.Text = $"Gap B: {refinedGapB:F3} T ({refinedGapB * 10000:F0} G)"

                    SetOutputValue(designData, "GapWidth", bh.GapWidth.ToString("F2"))
                    SetOutputValue(designData, "MagnetWeight", bh.MagnetWeight.ToString("F2"))

                    ' IntegratedCoilB stays blank unless the C-Yoke result supplies a positive
                    ' value. When written it uses four decimals.
                    If bh.IntegratedCoilB > 0 Then
                        SetOutputValue(designData, "IntegratedCoilB", (bh.IntegratedCoilB * bgAdjustFactor).ToString("F4"))
                        MarkBgAdjusted(designData, "IntegratedCoilB", bgAdjustFactor <> 1.0)
                    End If

                    ' The integrated-B curve is preferred, and the BL curve is used only when
                    ' IntegratedBCurveY is Nothing.
                    Dim blY As Double() = If(bh.IntegratedBCurveY, bh.BLCurveY)
                    ' A symmetry offset needs more than four points and X and Y arrays of equal
                    ' length. Otherwise "-" is shown instead of a number.
                    If bh.BLCurveX IsNot Nothing AndAlso bh.BLCurveX.Length > 4 AndAlso
                    blY IsNot Nothing AndAlso blY.Length = bh.BLCurveX.Length Then

                        Dim symOffset As Double = ComputeBLSymmetryOffset(bh.BLCurveX, blY)
                        ' Only non-negative offsets get an explicit "+", because ToString already
                        ' prefixes negatives. So 0.5 shows as "+0.50" and -0.25 as "-0.25".
                        Dim offsetSign As String = If(symOffset >= 0, "+", "")
                        SetOutputValue(designData, "GapSymOffset", offsetSign & symOffset.ToString("F2"))
                    Else
                        SetOutputValue(designData, "GapSymOffset", "-")
                    End If

                    ' This display update and the chart refresh below run only on the converged
                    ' C-Yoke path.
                    UpdateMotorTabDisplays(designData)

                    ' ═══════════════════════════════════════════════════════
                    ' Step 8: Refresh affected charts
                    ' ═══════════════════════════════════════════════════════
                    For Each refreshAction In designData.LiveChartRefresh.ToList()
                        ' The callbacks are looped over a ToList copy, so a callback that changes
                        ' LiveChartRefresh does not break the loop. Each failure is swallowed, so
                        ' one broken chart does not stop the rest.
                        Try
                            refreshAction()
                        Catch
                        End Try
                    Next

                End If

                ' Final_Check_Enough runs only after a valid result, once all motor outputs and
                ' overlays have been written.
                Final_Check_Enough(designData)
            Else
                ' This path is for a calculator result that is not valid. It mirrors the
                ' validation-failure path: outputs are cleared and the drawing refreshed.
                ClearMotorOutputs(designData)
                If designData.MotorDrawingCanvas IsNot Nothing Then DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
            End If

        Catch ex As Exception
            ' The error path clears outputs before drawing, so the canvas never shows results from
            ' a failed calculation.
            ClearMotorOutputs(designData)
            If designData.MotorDrawingCanvas IsNot Nothing Then
                Try
                    ' A drawing failure here is swallowed, so an error while recovering cannot
                    ' escape the handler.
                    DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
                Catch renderEx As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Parses a numeric value from a UI control.
    ''' Returns 0 for empty, null, or non-numeric controls.
    ''' </summary>
    Private Function GetNumericValue(designData As DesignTabData, controlName As String) As Double
        ' The value starts at 0 and is returned as 0 when the key is absent or an exception is
        ' caught. The required-field checks read that 0 as missing.
        Dim value As Double = 0
        Try
            ' Only ComboBox and TextBox controls supply text. Any other control type passes an
            ' empty string to TryParseNumber.
            If designData.Controls.ContainsKey(controlName) Then
                Dim ctrl As FrameworkElement = designData.Controls(controlName)
                Dim ctrlStr As String = ""

                ' For a ComboBox the Text property is used rather than SelectedItem, so a typed,
                ' editable value is parsed.
                If TypeOf ctrl Is ComboBox Then
                    ctrlStr = DirectCast(ctrl, ComboBox).Text
                ElseIf TypeOf ctrl Is TextBox Then
                    ctrlStr = DirectCast(ctrl, TextBox).Text
                End If

                ' The parse result flag is ignored, and whatever TryParseNumber leaves in value is
                ' returned.
                TryParseNumber(ctrlStr, value)
            End If
        Catch
        End Try
        ' Because exceptions are swallowed above, callers always get a number and never need their
        ' own error handling.
        Return value
    End Function

    ''' <summary>
    ''' Marks a single dimensional control as valid/error.
    ''' Sets the foreground color of the control's label (TextBlock)
    ''' to Red if inConflict is True, or to the muted text color if False.
    ''' </summary>
    Private Sub MarkConflict(designData As DesignTabData, controlName As String, inConflict As Boolean)
        ' Every error is swallowed, so a bad key or a missing label never interrupts
        ' Motor_Check_Enough's sequence of marker updates.
        Try
            ' Markers go on the caption TextBlock registered as "<name>_Label", not on the input
            ' control itself.
            Dim labelKey As String = controlName & "_Label"
            Dim label As TextBlock = Nothing

            ' Try to get the label (TextBlock) from Controls dictionary
            If designData.Controls.ContainsKey(labelKey) Then
                label = TryCast(designData.Controls(labelKey), TextBlock)
            End If

            ' If not found in Controls, try to get from OutputLabels
            If label Is Nothing AndAlso designData.OutputLabels.ContainsKey(labelKey) Then
                ' The Controls entry is tried first. OutputLabels is the fallback, used when the
                ' first lookup finds nothing or finds a non-TextBlock.
                label = designData.OutputLabels(labelKey)
            End If

            ' Exit if no label found
            If label Is Nothing Then Return

            ' Set the foreground color of the label to match conflict or muted
            label.Foreground = If(inConflict, Brushes.Red, New SolidColorBrush(DarkTextMuted))

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only ComboBox and TextBox foregrounds are changed. Missing keys and other control types are
    ''' ignored, and any error is swallowed.
    ''' </summary>
    Private Sub SetControlForeground(designData As DesignTabData, controlName As String, brush As Brush)
        Try
            If designData.Controls.ContainsKey(controlName) Then
                Dim ctrl As FrameworkElement = designData.Controls(controlName)
                ' The given brush is assigned as passed, so callers control whether it is shared
                ' between controls.
                If TypeOf ctrl Is ComboBox Then
                    DirectCast(ctrl, ComboBox).Foreground = brush
                ElseIf TypeOf ctrl Is TextBox Then
                    DirectCast(ctrl, TextBox).Foreground = brush
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Updates both the main sat bar and its inline mirror inside the
    ''' geometry diagram, and sets the percentage TextBlock if provided.
    ''' </summary>
    Private Sub UpdateSaturationBar(designData As DesignTabData,
                                     barName As String,
                                     percentage As Double,
                                     Optional pctLabelName As String = Nothing)
        ' Errors are swallowed, so a missing or mistyped bar name does not stop the remaining bars
        ' and popups from updating.
        Try
            ' Main bar in the saturation panel
            UpdateSaturationFillRect(designData, barName, percentage)

            ' Inline mirror inside the geometry diagram (e.g. "FPSatBarInline")
            UpdateSaturationFillRect(designData, barName & "Inline", percentage)

            ' Percentage label next to the bar
            If Not String.IsNullOrEmpty(pctLabelName) AndAlso designData.OutputControls.ContainsKey(pctLabelName) Then
                ' The percent TextBlock comes from OutputControls, not OutputLabels, so the two
                ' lookups need separate registrations.
                Dim pctTB As TextBlock = designData.OutputControls(pctLabelName)
                If pctTB IsNot Nothing Then
                    ' Values are rounded to whole numbers, so 87.4 shows as "87%". Values above
                    ' 125 are still printed in full even though the bar stops growing.
                    pctTB.Text = $"{percentage:F0}%"
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clips the fill rectangle of a single sat bar (e.g. "FPSatBar")
    ''' to the width that matches the given percentage.
    ''' </summary>
    Private Sub UpdateSaturationFillRect(designData As DesignTabData,
                                          barName As String,
                                          percentage As Double)
        ' The bar is 120 px wide and the percentage scale maxes at 125
        ' (sat / 125 * 120).
        If Not designData.Controls.ContainsKey(barName) Then Return
        ' The named control must be a Rectangle. Any other element, or a missing key, makes this a
        ' silent no-op.
        Dim fillRect As Rectangle = TryCast(designData.Controls(barName), Rectangle)
        If fillRect Is Nothing Then Return
        ' The percentage is clamped to 0..125 and then scaled to 120 px. So 100 gives 96 px, 150
        ' gives the full 120 px, and a negative value gives 0.
        Dim newFillW As Double = Math.Min(125.0, Math.Max(0, percentage)) / 125.0 * COMBO_WIDTH
        ' The fill is clipped, not resized, so its layout size and position never change. Only the
        ' visible part changes. The clip height is fixed at 12.
        fillRect.Clip = New RectangleGeometry(New Rect(0, 0, newFillW, 12))
    End Sub

    ''' <summary>
    ''' Populates the rich hover popups on each sat-bar with real-time values.
    ''' Pole, FP, BP percentages come from sat bars.
    ''' Bg drop is estimated from the highest saturation.
    ''' All popups show the same combined info.
    ''' </summary>
    Private Sub UpdateSaturationPopups(designData As DesignTabData,
                                        poleSat As Double,
                                        fpSat As Double,
                                        bpSat As Double)
        ' Bg drop estimate: highest saturation above 60%, higher = more drop
        Dim avgSat As Double = Math.Max(poleSat, Math.Max(fpSat, bpSat))
        ' avgSat holds the largest of the three values, not their mean. A peak of 90 gives (90 -
        ' 60) × 0.3 = 9.0, and anything at or below 60 gives 0.
        Dim bgDrop As Double = Math.Max(0, avgSat - 60) * 0.3

        ' Format values for display
        Dim poleText As String = $"{poleSat:F1}%"
        Dim fpText As String = $"{fpSat:F1}%"
        Dim bpText As String = $"{bpSat:F1}%"
        ' The tilde marks the drop as an estimate, so 9.0 shows as "~9.0%".
        Dim bgDropText As String = "~" & $"{bgDrop:F1}%"

        ' Push to all three sat bars (each bar's popup shows all four values)
        For Each barName In {"FPSatBar", "BPSatBar", "PoleSatBar"}
            ' Keys follow "<bar>_Popup_<field>", and each bar's popup gets the same four strings.
            SetPopupValue(designData, barName & "_Popup_PoleSat", poleText)
            SetPopupValue(designData, barName & "_Popup_FPSat", fpText)
            SetPopupValue(designData, barName & "_Popup_BPSat", bpText)
            SetPopupValue(designData, barName & "_Popup_BgDrop", bgDropText)
        Next
    End Sub

    ''' <summary>
    ''' Clears all popup panel TextBlocks back to the dash character.
    ''' </summary>
    Private Sub ClearSaturationPopups(designData As DesignTabData)
        ' The reset text is an em dash, not a hyphen.
        Const dash As String = "—"
        ' Resetting all three bars keeps the popups in step with UpdateSaturationPopups, which
        ' always writes all of them.
        For Each barName In {"FPSatBar", "BPSatBar", "PoleSatBar"}
            SetPopupValue(designData, barName & "_Popup_PoleSat", dash)
            SetPopupValue(designData, barName & "_Popup_FPSat", dash)
            SetPopupValue(designData, barName & "_Popup_BPSat", dash)
            SetPopupValue(designData, barName & "_Popup_BgDrop", dash)
        Next
    End Sub

    ''' <summary>
    ''' Finds a TextBlock in the designData.Controls dictionary and sets its Text.
    ''' Used for popup panel TextBlocks whose x:Name follows the pattern
    ''' barName_Popup_PoleSat, etc.
    ''' </summary>
    Private Sub SetPopupValue(designData As DesignTabData, key As String, value As String)
        ' A missing key or a non-TextBlock entry is ignored, so bars without a popup panel need no
        ' special case.
        If designData.Controls.ContainsKey(key) Then
            Dim txt As TextBlock = TryCast(designData.Controls(key), TextBlock)
            If txt IsNot Nothing Then txt.Text = value
        End If
    End Sub

    ''' <summary>
    ''' The percentage is divided by 125, so the colour scale ends at the same 125 at
    ''' which the bar becomes full.
    ''' </summary>
    Private Function SaturationColor(percent As Double) As SolidColorBrush
        ' Piecewise-linear interpolation over colour stops.
        ' This gives an orange-ish look throughout the normal operating range
        ' and only transitions toward red once saturation approaches critical.
        Dim stops As Double() = {0, 0.64, 0.72, 0.76, 0.8, 1.0}
        ' The stop positions and the three channel arrays are parallel. Every array must keep the
        ' same length as stops, or the indexing below goes out of range.
        Dim rgbR As Integer() = {13, 23, 216, 255, 255, 255}
        Dim rgbG As Integer() = {71, 121, 216, 157, 61, 1}
        Dim rgbB As Integer() = {40, 68, 12, 36, 81, 4}

        ' Clamp ratio to [0, 1]
        Dim ratio As Double = Math.Max(0, Math.Min(1, percent / 125.0))

        ' Find surrounding stops
        Dim seg As Integer = 0
        ' The loop finds the last segment whose upper stop is not below the ratio. It stops at
        ' Length - 2, so a ratio of 1 uses the final segment. For example, 100% gives ratio 0.8,
        ' which ends in segment 3 with t = 1, exactly at the fifth stop.
        While seg < stops.Length - 2 AndAlso stops(seg + 1) < ratio
            seg += 1
        End While

        ' Interpolation factor within the segment [0, 1]
        Dim segLen As Double = stops(seg + 1) - stops(seg)
        ' The zero-length guard and the 0..1 clamp keep t valid even if two stops were ever equal.
        Dim t As Double = If(segLen <= 0, 0, (ratio - stops(seg)) / segLen)
        If t < 0 Then t = 0
        If t > 1 Then t = 1

        ' Interpolate
        Dim r As Byte = CByte(rgbR(seg) + (rgbR(seg + 1) - rgbR(seg)) * t)
        Dim g As Byte = CByte(rgbG(seg) + (rgbG(seg + 1) - rgbG(seg)) * t)
        Dim b As Byte = CByte(rgbB(seg) + (rgbB(seg + 1) - rgbB(seg)) * t)

        ' A new brush is returned on each call.
        Return New SolidColorBrush(Color.FromRgb(r, g, b))
    End Function

    ''' <summary>
    ''' Reads a numeric percentage value from designData.OutputLabels.
    ''' Returns 0 if the control does not exist or the value is not numeric.
    ''' </summary>
    Private Function ReadSaturationPercent(designData As DesignTabData, key As String) As Double
        ' Values are read from OutputLabels and trimmed before parsing. A missing key, a Nothing
        ' label or non-numeric text all give 0.
        If designData.OutputLabels.ContainsKey(key) Then
            Dim tb As TextBlock = designData.OutputLabels(key)
            Dim value As Double
            ' Double.TryParse here uses the current culture's number format.
            If tb IsNot Nothing AndAlso Double.TryParse(tb.Text.Trim(), value) Then
                Return value
            End If
        End If
        ' 0 is returned rather than an error, so callers cannot tell a missing label from a real
        ' 0%.
        Return 0.0
    End Function

    ''' <summary>
    ''' This runs on validation failure, an invalid result and exceptions. It blanks every motor
    ''' result field, including both thickness fields, whichever geometry wrote them.
    ''' </summary>
    Private Sub ClearMotorOutputs(designData As DesignTabData)
        SetOutputValue(designData, "BGLabel", "")
        SetOutputValue(designData, "LGLabel", "")
        SetOutputValue(designData, "MinBPTH", "")
        SetOutputValue(designData, "MagWeight", "")
        ' The bars are drawn at a 20% fill, which is 20 / 125 × 120 = 19.2 px, instead of empty.
        ' The percent fields are then set to empty through SetOutputValue.
        UpdateSaturationBar(designData, "FPSatBar", 20, "FPSatPct")       ' 20% default
        UpdateSaturationBar(designData, "BPSatBar", 20, "BPSatPct")
        UpdateSaturationBar(designData, "PoleSatBar", 20, "PoleSatPct")
        ' The popups are reset separately because UpdateSaturationBar never touches them.
        ClearSaturationPopups(designData)                                   ' popups back to dash
        SetOutputValue(designData, "FPSatPct", "")
        SetOutputValue(designData, "BPSatPct", "")
        SetOutputValue(designData, "PoleSatPct", "")
        SetOutputValue(designData, "GapB", "")
        ' The status text is reset directly, because it is not in the output dictionaries that
        ' SetOutputValue uses.
        lblStatusGapB.Text = "Gap B: --"
        SetOutputValue(designData, "IntegratedCoilB", "")
        SetOutputValue(designData, "GapWidth", "")
        SetOutputValue(designData, "MinBPThickness", "")
        SetOutputValue(designData, "MinWallThickness", "")
        SetOutputValue(designData, "MagnetWeight", "")
        SetOutputValue(designData, "BgLoss", "")
        SetOutputValue(designData, "GapSymOffset", "")
        SetOutputValue(designData, "FPSaturation", "")
        SetOutputValue(designData, "BPSaturation", "")
        SetOutputValue(designData, "PoleSaturation", "")
    End Sub

End Class
