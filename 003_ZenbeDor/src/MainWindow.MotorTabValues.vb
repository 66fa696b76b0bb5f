Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports FenneLio.Data.Data
Imports ZenbeDor.Calculations
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Recomputes the magnetic circuit from the design inputs and fills the motor tab. The order
    ''' is: build the BH input, calculate, rebuild Le from LeAC, write the labels (with FEMM
    ''' comparisons when the last FEMM run succeeded), redraw the curves and profile, store the
    ''' result, then build the Le(x) overlay, the symmetry offset and the live charts. A BH error
    ''' message takes a shorter path that blanks the BH outputs and returns early.
    ''' </summary>
    Private Sub UpdateMotorTabValues(designData As DesignTabData, input As MotorCalculator.MotorInput)

        Try
            ' C-yoke motors use their own update routine, and nothing below runs for them.
            If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
                UpdateMotorTabValues_CYoke(designData) : Return
            End If

            ' Looks up an output label by key suffix, so "Bg" matches any key ending in "_Bg". If
            ' several keys match, the first in dictionary order wins. With no match,
            ' FirstOrDefault returns a default pair whose Value is Nothing, and the write is
            ' skipped without error.
            Dim setLabel As New Action(Of String, String)(
                Sub(suffix, val)
                    Dim kvp = designData.OutputLabels.FirstOrDefault(
                        Function(k) k.Key.EndsWith("_" & suffix))
                    If kvp.Value IsNot Nothing Then kvp.Value.Text = val
                End Sub)
            ' Uses the same suffix lookup as setLabel but overwrites the text with both values to
            ' four decimals. For example, 1.2345 and 1.3 give "1.2345 (FEMM 1.3000)". It is called
            ' right after setLabel, so the combined text replaces the BH-only text.
            Dim setLabelFem As New Action(Of String, Double, Double)(
                Sub(suffix, bhVal, femVal)
                    Dim kvp = designData.OutputLabels.FirstOrDefault(
                        Function(k) k.Key.EndsWith("_" & suffix))
                    If kvp.Value IsNot Nothing Then kvp.Value.Text = $"{bhVal:F4} (FEMM {femVal:F4})"
                End Sub)

            Dim isTPole As Boolean = (GetComboValue(designData, "MotorGeometry") = "TPole")
            Dim fpod = GetNumericValue(designData, "FPOD")
            Dim fpid = GetNumericValue(designData, "FPID")
            Dim fpth = GetNumericValue(designData, "FPTH")
            Dim mgod = GetNumericValue(designData, "MGOD")
            Dim mgid = GetNumericValue(designData, "MGID")
            Dim mgth = GetNumericValue(designData, "MGTH")
            Dim bpod = GetNumericValue(designData, "BPOD")
            Dim bpth = GetNumericValue(designData, "BPTH")
            Dim ppod = GetNumericValue(designData, "PPOD")
            Dim ppex = GetNumericValue(designData, "PPEX")
            Dim vhid = GetNumericValue(designData, "VHID")
            Dim tpsd = GetNumericValue(designData, "TPSD")
            Dim wh = GetNumericValue(designData, "Winding_Height")
            Dim vcid = GetNumericValue(designData, "VCID")
            Dim magType = GetComboValue(designData, "MagnetType")
            Dim steelMat = GetComboValue(designData, "MetalMaterial")

            ' The 20 default holds when there is no FemmTemperature text box or its text does not
            ' parse.
            Dim opTemp As Double = 20.0
            Dim tempElement As FrameworkElement = Nothing
            designData.Controls.TryGetValue("FemmTemperature", tempElement)
            Dim tempCtrl = TryCast(tempElement, TextBox)
            ' Invariant culture means a decimal point is always read as ".", whatever the user's
            ' locale.
            If tempCtrl IsNot Nothing AndAlso Not Double.TryParse(tempCtrl.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, opTemp) Then opTemp = 20.0

            ' The T-pole shaft diameter is passed only for T-pole geometry and is zeroed
            ' otherwise, so a stale TPSD entry cannot affect a standard motor.
            Dim bhInput As New MotorCalculatorBH.MotorInputBH With {
                .Geometry = If(isTPole, MotorCalculatorBH.MotorGeometry.TPole, MotorCalculatorBH.MotorGeometry.Standard),
                .TPoleShaftID = If(isTPole, tpsd, 0),
                .FrontplateOD = fpod, .FrontplateID = fpid, .FrontplateThickness = fpth,
                .MagnetOD = mgod, .MagnetID = mgid, .MagnetThickness = mgth,
                .BackplateOD = bpod, .BackplateThickness = bpth,
                .PoleDiameter = ppod, .PoleExtension = ppex,
                .VentHoleID = vhid, .WindingHeight = wh, .VCID = vcid,
                .CoilProfile = ReadCoilProfile(designData),
                .CoilOffset = GetNumericValue(designData, "Offset"),
                .CoilOuterFraction = ReadCoilOuterFraction(designData),
                .CoilInnerLayers = ReadCoilInnerLayers(designData),
                .CoilOuterLayers = ReadCoilOuterLayers(designData),
                .NVentHoles = CInt(GetNumericValue(designData, "PVNUM")),
                .VentHoleDiam = GetNumericValue(designData, "PVDIA"),
                .BumpDepth = GetNumericValue(designData, "BPBD"),
                .MagnetMaterialName = magType,
                .SteelMaterialName = steelMat,
                .OperatingTemp = opTemp
            }
            ' The turn count comes from the CoilTurns output label's text with an exact key,
            ' unlike the suffix match in setLabel. A missing label or unparsable text leaves 0,
            ' which later turns the Bl output into "-".
            Dim turns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, turns)
            End If
            bhInput.Turns = turns
            ' Everything below reads from this one result; the inputs are not consulted again for
            ' the magnetic values.
            Dim bhResult = MotorCalculatorBH.Calculate(bhInput, _dbContext)

            ' Voice-coil inner diameter converted from mm to m, so π·L is the coil circumference.
            ' For example, VCID 25.4 gives 0.0254 m, and π·0.0254 ≈ 0.0798 m.
            Dim L As Double = GetNumericValue(designData, "VCID") / 1000.0

            ' On a calculation error the result is still stored and the curves and drawing are
            ' refreshed, but the method returns before the Le recompute and before any BH value
            ' labels are written. Bg shows "ERROR" and the IntB slot shows the message text.
            If Not String.IsNullOrEmpty(bhResult.ErrorMessage) Then
                designData.LastBHResult = bhResult
                setLabel("Bg", "ERROR")
                setLabel("IntB", bhResult.ErrorMessage)
                ' Show "-" on all BH outputs but keep FEMM outputs intact
                For Each kvp In designData.MotorTabOutputs.Keys.Where(Function(k) k.EndsWith("_BH"))
                    ' Only outputs whose keys end in "_BH" are blanked and turned red; FEMM
                    ' outputs keep their last text.
                    If designData.MotorTabOutputs(kvp) IsNot Nothing Then
                        designData.MotorTabOutputs(kvp).Text = "-"
                        designData.MotorTabOutputs(kvp).Foreground = Brushes.Red
                    End If
                Next
                ' The last FEMM result is passed along so its curve can still be drawn next to the
                ' failed BH result.
                DrawBCurves(designData, bhResult, designData.LastFemmResult)
                If designData.MotorDrawingCanvas IsNot Nothing Then DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
                Return
            End If

            ' CRITICAL: Le must be computed from LeAC via reluctance adjustment BEFORE any output labels
            ' display Bl or Le values. LeAC (gross amp-turns) is stable, Le is unstable (difference of large MMFs).
            RecomputeLeFromLeAC(designData, bhResult)

            ' This may be Nothing or from an earlier FEMM run; every FEMM comparison below also
            ' requires Success.
            Dim femmResult = designData.LastFemmResult

            setLabel("Bg", bhResult.GapFluxDensity.ToString("F1"))
            If femmResult IsNot Nothing AndAlso femmResult.Success Then
                ' The FEMM gap value is multiplied by 10000 before display. The coil-integrated
                ' FEMM value on the next comparison is shown unscaled.
                setLabelFem("Bg", bhResult.GapFluxDensity, femmResult.IntGapB * 10000)
            End If

            setLabel("IntB", bhResult.IntegratedCoilB.ToString("F4"))
            If femmResult IsNot Nothing AndAlso femmResult.Success Then
                setLabelFem("IntB", bhResult.IntegratedCoilB, femmResult.IntCoilB)
            End If

            ' --- Bl: Use integrated B (BL profile) not center gap density ---
            If bhResult.IntegratedCoilB > 0 AndAlso turns > 0 AndAlso L > 0 Then
                ' Bl = integrated coil B × turns × π × coil diameter. For example, IntB 1.0, 100
                ' turns and VCID 25.4 mm give 1.0·100·π·0.0254 ≈ 7.98.
                Dim blBH As Double = bhResult.IntegratedCoilB * turns * Math.PI * L
                setLabel("BL", blBH.ToString("F4"))
                ' The FEMM Bl also needs a positive FEMM integrated B; otherwise the label keeps
                ' the BH-only value.
                If femmResult IsNot Nothing AndAlso femmResult.Success AndAlso femmResult.IntCoilB > 0 Then
                    Dim blFem As Double = femmResult.IntCoilB * turns * Math.PI * L
                    setLabelFem("BL", blBH, blFem)
                End If
            Else
                ' A zero or missing integrated B, turn count or coil diameter gives "-" instead of
                ' a zero Bl.
                setLabel("BL", "-")
            End If

            setLabel("Xmax82", bhResult.Xmax82.ToString("F2"))
            setLabel("Xmax70", bhResult.Xmax70.ToString("F2"))
            setLabel("FPSat", bhResult.FrontplateSaturation.ToString("F1"))
            If femmResult IsNot Nothing AndAlso femmResult.Success Then setLabelFem("FPSat", bhResult.FrontplateSaturation, femmResult.FrontplateSaturation)
            setLabel("BPSat", bhResult.BackplateSaturation.ToString("F1"))
            If femmResult IsNot Nothing AndAlso femmResult.Success Then setLabelFem("BPSat", bhResult.BackplateSaturation, femmResult.BackplateSaturation)
            setLabel("PoleSat", bhResult.PoleSaturation.ToString("F1"))
            If femmResult IsNot Nothing AndAlso femmResult.Success Then setLabelFem("PoleSat", bhResult.PoleSaturation, femmResult.PoleSaturation)
            ' A non-positive vent-hole saturation is shown as "-" rather than as a number.
            If bhResult.VentHoleSaturation > 0 Then
                setLabel("PerimVentSat", bhResult.VentHoleSaturation.ToString("F1"))
            Else
                setLabel("PerimVentSat", "-")
            End If
            ' Echoes the input front-plate thickness, formatted to two decimals, among the
            ' outputs.
            setLabel("FPTH", bhInput.FrontplateThickness.ToString("F2"))

            setLabel("GapWidth", bhResult.GapWidth.ToString("F3"))
            setLabel("MagWt", bhResult.MagnetWeight.ToString("F1"))
            setLabel("MinBP", bhResult.MinimumBackplateThickness.ToString("F2"))
            setLabel("SteelMat", If(Not String.IsNullOrEmpty(bhResult.SteelMaterialUsed), bhResult.SteelMaterialUsed, "N/A"))
            setLabel("MagMat", If(Not String.IsNullOrEmpty(bhResult.MagnetMaterialUsed), bhResult.MagnetMaterialUsed, "N/A"))
            setLabel("BHIter", bhResult.Iterations.ToString())
            setLabel("BHConv", If(bhResult.Converged, "Yes", "No"))

            setLabel("BrUsed", bhResult.Br_Used.ToString("F4"))
            setLabel("SigT", bhResult.SigT.ToString("F4"))
            setLabel("SigP", bhResult.SigP.ToString("F4"))
            setLabel("EffF", bhResult.EffectiveF.ToString("F4"))
            setLabel("MMFGap", bhResult.MMF_Gap.ToString("F1"))
            setLabel("MMFFP", bhResult.MMF_Frontplate.ToString("F1"))
            setLabel("MMFPole", bhResult.MMF_Pole.ToString("F1"))
            setLabel("MMFBP", bhResult.MMF_Backplate.ToString("F1"))
            setLabel("MMFTotal", bhResult.MMF_Total.ToString("F1"))
            setLabel("MMFMagnet", bhResult.MMF_Magnet.ToString("F1"))
            setLabel("LinearFB", If(bhResult.UsingLinearFallback, "Yes", "No"))

            ' Inductance is shown in mH. For example, 0.00045 H gives "0.450"; a non-positive
            ' value gives "-".
            If bhResult.Le_H > 0 Then
                SetOutputValue(designData, "Le_mH", (bhResult.Le_H * 1000).ToString("F3"))
            Else
                SetOutputValue(designData, "Le_mH", "-")
            End If

            ' Both plots are redrawn from this fresh result before it replaces LastBHResult.
            DrawBCurves(designData, bhResult, designData.LastFemmResult)
            DrawMotorBProfile(designData, bhResult)

            designData.LastBHResult = bhResult

            ' Update saturation indicator bars (only when BH succeeded)
            If String.IsNullOrEmpty(bhResult.ErrorMessage) Then
                ' The error branch has already returned, so the bars and popups are updated on
                ' every successful pass.
                UpdateSaturationBar(designData, "FPSatBar", bhResult.FrontplateSaturation, "FPSatPct")
                UpdateSaturationBar(designData, "BPSatBar", bhResult.BackplateSaturation, "BPSatPct")
                UpdateSaturationBar(designData, "PoleSatBar", bhResult.PoleSaturation, "PoleSatPct")
                UpdateSaturationPopups(designData, bhResult.PoleSaturation, bhResult.FrontplateSaturation, bhResult.BackplateSaturation)
            End If

            ' The superposition report is written only for non-rectangular coil profiles. It uses
            ' the same B curve, winding height, outer fraction and offset as the BH input. A
            ' failure while writing it does not stop the update.
            If ReadCoilProfile(designData) <> Calculations.CoilProfile.Uniform Then
                Try
                    CoilBLSelfTest.WriteSuperpositionReport(
                        bhResult.BCurveX, bhResult.BCurveY,
                        bhInput.WindingHeight,
                        ReadCoilOuterFraction(designData),
                        GetNumericValue(designData, "Offset"))
                Catch
                End Try
            End If

            ' --- Apply Bg manual adjustment ---
            If GetComboValue(designData, "MotorGeometry") <> "CYoke" Then
                ' The manual Bg factor overwrites the IntegratedCoilB output after the other
                ' labels are written. The Bl value computed earlier uses the unadjusted B. For
                ' example, a factor of 0.95 on 1.2 shows "1.1400", and the output is marked
                ' adjusted whenever the factor differs from 1.
                If bhResult.IntegratedCoilB > 0 Then
                    Dim bgAdj = GetBgAdjustFactor(designData)
                    SetOutputValue(designData, "IntegratedCoilB", (bhResult.IntegratedCoilB * bgAdj).ToString("F4"))
                    MarkBgAdjusted(designData, "IntegratedCoilB", bgAdj <> 1.0)
                End If
            End If

            ' --- Le(x) analytical overlay with proper geometry ---
            Try
                ' Builds an analytical Le-versus-position curve for the chart overlay. Any failure
                ' here clears the overlay and writes a diagnostic, but does not stop the rest of
                ' the update.
                Dim vcidMm = GetNumericValue(designData, "VCID")
                ' Coil OD comes from the VoiceCoilOD output label.
                Dim vcod As Double = 0
                If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, vcod)
                End If
                Dim nTurns As Double = 0
                If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                    Double.TryParse(designData.OutputLabels("CoilTurns").Text, nTurns)
                End If
                ' Coil wall thickness is half the OD-ID difference. For example, OD 26.0 and ID
                ' 25.4 give 0.3. The 0.3 fallback is used when the OD label is missing, unparsable
                ' or not larger than a positive ID.
                Dim vcThick As Double = If(vcod > vcidMm AndAlso vcidMm > 0, (vcod - vcidMm) / 2.0, 0.3)

                ' Read the Le topology from the active motor geometry.
                Dim topoLe As String = "Standard"
                ' The match is case-insensitive, unlike the exact "TPole" test used for the BH
                ' input.
                If String.Equals(GetComboValue(designData, "MotorGeometry"), "TPole", StringComparison.OrdinalIgnoreCase) Then
                    topoLe = "TPole"
                End If
                Dim tpsdLe As Double = GetNumericValue(designData, "TPSD")

                Dim geoLe As New LeGeometry With {
                    .PPOD = GetNumericValue(designData, "PPOD"),
                    .FPID = GetNumericValue(designData, "FPID"),
                    .FPTH = GetNumericValue(designData, "FPTH"),
                    .PPEX = GetNumericValue(designData, "PPEX"),
                    .MGTH = GetNumericValue(designData, "MGTH"),
                    .BPTH = GetNumericValue(designData, "BPTH"),
                    .VCID = vcidMm,
                    .VCThick = vcThick,
                    .CoilHeight = GetNumericValue(designData, "Winding_Height"),
                    .NTurns = CInt(nTurns),
                    .Topology = topoLe,
                    .TPSD = tpsdLe
                }
                ' The sweep spans ±max(8, 1.2·Xmax70) mm. For example, Xmax70 = 5 keeps ±8, while
                ' Xmax70 = 10 widens it to ±12.
                Dim offsetLe As Double = 8.0
                If bhResult.Xmax70 > 0 Then offsetLe = Math.Max(offsetLe, 1.2 * bhResult.Xmax70)

                ' Computes 81 samples between -offsetLe and +offsetLe; the result replaces any
                ' previous overlay.
                designData.LeAnalyticalResult = MotorCalculations_Le.ComputeLe(geoLe, -offsetLe, offsetLe, 81, 0.2)


                ' Scale the analytical Le so its center value matches bhResult.Le_H,
                ' so the overlay matches the Output panel's Le_mH.
                If designData.LeAnalyticalResult IsNot Nothing AndAlso
                   designData.LeAnalyticalResult.Le_H IsNot Nothing AndAlso
                   designData.LeAnalyticalResult.Le_H.Length > 0 AndAlso
                   designData.LeAnalyticalResult.X_mm IsNot Nothing AndAlso
                   designData.LeAnalyticalResult.X_mm.Length = designData.LeAnalyticalResult.Le_H.Length AndAlso
                   bhResult.Le_H > 0 Then
                    ' Finds the sample nearest x = 0; on a tie the earlier index is kept.
                    Dim centerIdx As Integer = 0
                    For i As Integer = 1 To designData.LeAnalyticalResult.X_mm.Length - 1
                        If Math.Abs(designData.LeAnalyticalResult.X_mm(i)) < Math.Abs(designData.LeAnalyticalResult.X_mm(centerIdx)) Then centerIdx = i
                    Next
                    Dim oldLeCenter As Double = designData.LeAnalyticalResult.Le_H(centerIdx)
                    If oldLeCenter > 0 Then
                        ' Every sample is scaled by the same factor, so the curve keeps its shape
                        ' and its center equals the output panel's Le. For example, a center of
                        ' 0.0004 H and Le_H of 0.0005 H give a scale of 1.25.
                        Dim scale As Double = bhResult.Le_H / oldLeCenter
                        For i As Integer = 0 To designData.LeAnalyticalResult.Le_H.Length - 1
                            designData.LeAnalyticalResult.Le_H(i) *= scale
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Clearing the overlay stops charts from drawing a half-built curve. The log
                ' records the inputs that fed the geometry so the failing case can be reproduced.
                designData.LeAnalyticalResult = Nothing
                WriteLeDiag("Le(x) analytical overlay EXCEPTION" & vbCrLf &
                            "  VCID=" & CStr(GetNumericValue(designData, "VCID")) &
                            "  VCOD_label=" & If(designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing, designData.OutputLabels("VoiceCoilOD").Text, "(missing)") &
                            "  Turns_label=" & If(designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing, designData.OutputLabels("CoilTurns").Text, "(missing)") & vbCrLf &
                            "  WH=" & CStr(GetNumericValue(designData, "Winding_Height")) &
                            "  FPTH=" & CStr(GetNumericValue(designData, "FPTH")) &
                            "  MGTH=" & CStr(GetNumericValue(designData, "MGTH")) &
                            "  PPEX=" & CStr(GetNumericValue(designData, "PPEX")) &
                            "  BPTH=" & CStr(GetNumericValue(designData, "BPTH")) &
                            "  PPOD=" & CStr(GetNumericValue(designData, "PPOD")) &
                            "  FPID=" & CStr(GetNumericValue(designData, "FPID")) &
                            "  TPSD=" & CStr(GetNumericValue(designData, "TPSD")) &
                            "  Geom=" & GetComboValue(designData, "MotorGeometry") & vbCrLf &
                            "  bhResult.Le_H=" & bhResult.Le_H.ToString("G6") & vbCrLf &
                            ex.ToString())
            End Try


            ' --- Compute Gap Symmetry Offset ---
            Dim blY = If(bhResult.IntegratedBCurveY, bhResult.BLCurveY)
            ' The Y data prefers the integrated B curve and falls back to the BL curve. The offset
            ' is computed only with more than four points and Y data the same length as X;
            ' otherwise "-" is shown.
            If bhResult.BLCurveX IsNot Nothing AndAlso bhResult.BLCurveX.Length > 4 AndAlso blY IsNot Nothing AndAlso blY.Length = bhResult.BLCurveX.Length Then
                Dim gapOff = ComputeBLSymmetryOffset(bhResult.BLCurveX, blY)
                ' A non-negative offset gets an explicit "+", and a negative one keeps its own
                ' minus. For example, 0.4 shows "+0.40" and -0.4 shows "-0.40".
                Dim sign As String = If(gapOff >= 0, "+", "")
                SetOutputValue(designData, "GapSymOffset", sign & gapOff.ToString("F2"))
            Else
                SetOutputValue(designData, "GapSymOffset", "-")
            End If

            ' Iterating over a copy lets a callback change LiveChartRefresh without breaking the
            ' loop. A failing callback does not prevent the others from running.
            For Each refresh In designData.LiveChartRefresh.ToList()
                Try
                    refresh.Invoke()
                Catch

                End Try
            Next

            ' These run last so the displays, the drawing and the measured values see the stored
            ' result and the finished labels.
            UpdateMotorTabDisplays(designData)
            If designData.MotorDrawingCanvas IsNot Nothing Then DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
            UpdateMotorTabMeasured(designData)
        Catch ex As Exception
            WriteLeDiag("UpdateMotorTabValues EXCEPTION" & vbCrLf & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Redraws the flux-density-versus-position plot on MotorBProfileCanvas, keeping an 18-pixel
    ''' margin on every side. The canvas needs explicit Width and Height, since those values set the
    ''' plot area.
    ''' </summary>
    Private Sub DrawMotorBProfile(designData As DesignTabData, bhResult As MotorCalculatorBH.MotorResultBH)
        If designData.Controls.ContainsKey("MotorBProfileCanvas") Then
            Dim profileCanvas = TryCast(designData.Controls("MotorBProfileCanvas"), Canvas)
            If profileCanvas IsNot Nothing Then
                ' The canvas is cleared first. An early return (fewer than two points, or no
                ' positive B) therefore leaves either "No profile" or an empty canvas, never a
                ' stale plot.
                profileCanvas.Children.Clear()
                Dim profX = bhResult.BCurveX
                Dim profY = bhResult.BCurveY
                If profX Is Nothing OrElse profX.Length < 2 Then
                    Dim tb As New TextBlock With {.Text = "No profile", .FontSize = 9, .Foreground = Brushes.Gray, .Margin = New Thickness(4)}
                    profileCanvas.Children.Add(tb) : Return
                End If
                Dim PlotWidth = profileCanvas.Width : Dim PlotHeight = profileCanvas.Height
                Dim MinX = profX.Min() : Dim MaxX = profX.Max()
                ' The Y axis always starts at 0; negative samples are clamped to it when plotted.
                Dim MinY = 0.0 : Dim MaxY = profY.Max()
                If MaxY <= 0 Then Return

                ' Maps position linearly onto the width inside the margins. For example, width 200
                ' with a range of -10..10 puts 0 mm at 18 + 0.5·164 = 100.
                Dim xFn As Func(Of Double, Double) = Function(mm) 18 + (mm - MinX) / (MaxX - MinX) * (PlotWidth - 36)
                ' Canvas Y grows downward, so B is subtracted from the bottom margin. For example,
                ' height 120 with peak 1.2 puts 0.6 at 120 - 18 - 0.5·84 = 60.
                Dim yFn As Func(Of Double, Double) = Function(b) PlotHeight - 18 - (b - MinY) / (MaxY - MinY) * (PlotHeight - 36)

                ' Axes
                profileCanvas.Children.Add(New Line With {.X1 = 18, .Y1 = PlotHeight - 18, .X2 = PlotWidth - 18, .Y2 = PlotHeight - 18, .Stroke = Brushes.Gray, .StrokeThickness = 0.8})
                profileCanvas.Children.Add(New Line With {.X1 = 18, .Y1 = 18, .X2 = 18, .Y2 = PlotHeight - 18, .Stroke = Brushes.Gray, .StrokeThickness = 0.8})
                ' Zero tick mark on the bottom axis
                Dim zeroX = xFn(0)
                ' A short downward tick marks x = 0 on the bottom axis.
                profileCanvas.Children.Add(New Line With {.X1 = zeroX, .Y1 = PlotHeight - 18, .X2 = zeroX, .Y2 = PlotHeight - 18 + 4, .Stroke = Brushes.DimGray, .StrokeThickness = 0.6})
                ' B peak label (left side, top)
                Dim btb = New TextBlock With {.Text = MaxY.ToString("F2") & "T", .FontSize = 8, .Foreground = Brushes.DimGray}
                ' The peak label shows the largest B sample, to two decimals, followed by "T".
                Canvas.SetLeft(btb, 0) : Canvas.SetTop(btb, 10) : profileCanvas.Children.Add(btb)
                ' Position range labels along the bottom axis, in mm
                Dim yLabMin = New TextBlock With {.Text = MinX.ToString("F0"), .FontSize = 8, .Foreground = Brushes.DimGray}
                ' The minimum and maximum position labels sit just under the bottom axis, at its
                ' left and right ends.
                Canvas.SetLeft(yLabMin, 12) : Canvas.SetTop(yLabMin, PlotHeight - 18 + 2) : profileCanvas.Children.Add(yLabMin)
                Dim yLabMax = New TextBlock With {.Text = MaxX.ToString("F0") & "mm", .FontSize = 8, .Foreground = Brushes.DimGray}
                Canvas.SetLeft(yLabMax, PlotWidth - 18 - 24) : Canvas.SetTop(yLabMax, PlotHeight - 18 + 2) : profileCanvas.Children.Add(yLabMax)

                ' Data polyline
                Dim pts As New PointCollection
                For i = 0 To profX.Length - 1
                    ' Negative B is clamped to 0 so the line never drops below the horizontal
                    ' axis.
                    pts.Add(New Point(xFn(profX(i)), yFn(Math.Max(profY(i), 0))))
                Next
                ' A transparent fill keeps the polyline from shading the area under the curve.
                Dim profileLine As New Polyline With {.Points = pts, .Stroke = Brushes.Red, .StrokeThickness = 1.5, .Fill = Brushes.Transparent}
                profileCanvas.Children.Add(profileLine)

            End If
        End If
    End Sub

End Class
