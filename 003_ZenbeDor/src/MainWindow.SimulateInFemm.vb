Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models
Imports ZenbeDor.Services

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Runs a FEMM job from the current tab's state. It checks its inputs, disables the button for
    ''' the chosen mode, and builds a SpeakerDesign from the tab controls. It then takes either the
    ''' CYoke path or the standard path, each in geometry-only or full-solve mode. The Finally block
    ''' restores the button this call disabled, so any Return inside the Try still re-enables it.
    ''' </summary>
    Private Async Function SimulateInFemm(designData As DesignTabData, Optional geometryOnly As Boolean = False, Optional coilGeometry As Boolean = False) As Task
        ' This guard and the materials guard below return before any button is disabled, so
        ' neither needs the Finally cleanup.
        If _bhRepo Is Nothing Then
            MessageBox.Show("Database not available — cannot run FEMM simulation.",
                            "FEMM", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' ── Read ambient temp FIRST ───────────────────────────────────────
        Dim ambientTempStr As String = ""
        Dim ambientTempElement As FrameworkElement = Nothing
        ' If the key is missing, the element stays Nothing; if the control is not a TextBox,
        ' TryCast gives Nothing. Either way ambientTempStr stays empty.
        designData.Controls.TryGetValue("FemmTemperature", ambientTempElement)
        Dim ambientTempTextBox As TextBox = TryCast(ambientTempElement, TextBox)
        If ambientTempTextBox IsNot Nothing Then ambientTempStr = ambientTempTextBox.Text

        ' ── Read material selections ──────────────────────────────────────
        Dim ambientTemp As Double = 20.0   ' default 20°C
        ' Invariant culture means a dot is the decimal separator whatever the Windows locale, so
        ' "20.5" parses.
        If Not Double.TryParse(ambientTempStr,
                        System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture,
                        ambientTemp) Then ambientTemp = 20.0

        ' Both materials are required for every path: each run and geometry check passes them on,
        ' except BL direct, which takes the last run's (the full solve just before it).
        Dim magnetType As String = GetComboValue(designData, "MagnetType")
        Dim metalMaterial As String = GetComboValue(designData, "MetalMaterial")
        If String.IsNullOrEmpty(magnetType) OrElse String.IsNullOrEmpty(metalMaterial) Then
            MessageBox.Show("Please select a magnet material and steel material before running FEMM.",
                            "FEMM", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' ── Grab UI refs for loading state ───────────────────────────────────
        Dim runBtnElement As FrameworkElement = Nothing
        designData.Controls.TryGetValue("RunFemmButton", runBtnElement)
        Dim runBtn As Button = TryCast(runBtnElement, Button)
        Dim checkGeomBtnElement As FrameworkElement = Nothing
        designData.Controls.TryGetValue("CheckGeomButton", checkGeomBtnElement)
        Dim checkGeomBtn As Button = TryCast(checkGeomBtnElement, Button)

        ' Only the button for the requested mode is disabled and relabelled; the other stays
        ' clickable while this call is awaiting.
        If geometryOnly Then
            If checkGeomBtn IsNot Nothing Then
                checkGeomBtn.IsEnabled = False
                checkGeomBtn.Content = "⏳ Opening…"
            End If
            lblStatus.Text = "FEMM: opening geometry for inspection…"
        Else
            If runBtn IsNot Nothing Then
                runBtn.IsEnabled = False
                runBtn.Content = "⏳ Running…"
            End If
            lblStatus.Text = "FEMM: running simulation…"
        End If

        ' Everything from here on runs inside Try, so the Finally block restores the buttons after
        ' errors and early Returns alike.
        Try
            ' ── Collect geometry from every numeric control on this design tab ─────
            Dim gs As New SpeakerDesign()

            ' Each dimension is looked up by control key on this tab through GetNumericValue.
            gs.FrontplateOD = GetNumericValue(designData, "FPOD")
            gs.FrontplateID = GetNumericValue(designData, "FPID")
            gs.FrontplateThickness = GetNumericValue(designData, "FPTH")

            gs.MagnetOD = GetNumericValue(designData, "MGOD")
            gs.MagnetID = GetNumericValue(designData, "MGID")
            gs.MagnetHeight = GetNumericValue(designData, "MGTH")

            gs.BackplateOD = GetNumericValue(designData, "BPOD")
            gs.BackplateThickness = GetNumericValue(designData, "BPTH")

            gs.PoleOD = GetNumericValue(designData, "PPOD")
            gs.PoleExtension = GetNumericValue(designData, "PPEX")

            gs.VentHoleID = GetNumericValue(designData, "VHID")
            gs.PerimeterVentDiameter = GetNumericValue(designData, "PVDIA")
            ' CInt rounds to the nearest integer and sends halves to the even neighbour, so 6.5
            ' becomes 6 and 7.5 becomes 8.
            gs.PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM"))
            gs.BackplateBumpDepth = GetNumericValue(designData, "BPBD")

            Dim isTPole As Boolean = (GetComboValue(designData, "MotorGeometry") = "TPole")
            ' TPSD is forced to 0 unless MotorGeometry is "TPole", so a leftover value in that
            ' control never reaches a non-TPole model.
            gs.TPSD = If(isTPole, GetNumericValue(designData, "TPSD"), 0.0)
            gs.WindingHeight = GetNumericValue(designData, "Winding_Height")
            gs.VCID = GetNumericValue(designData, "VCID")

            ' ── Voice coil OD + turns from Automation tab OutputLabels ────────────────
            Dim voiceCoilOD As Double = 0.0
            ' Coil OD and turns are read from the text of output labels, not from input controls,
            ' using the same invariant parsing as the temperature. A missing label leaves the
            ' value at 0, which later skips the BL direct run.
            If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text,
                                System.Globalization.NumberStyles.Float,
                                System.Globalization.CultureInfo.InvariantCulture,
                                voiceCoilOD)
            End If
            gs.VCOD = voiceCoilOD

            Dim coilTurns As Double = 0.0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text,
                                System.Globalization.NumberStyles.Float,
                                System.Globalization.CultureInfo.InvariantCulture,
                                coilTurns)
            End If
            gs.Turns = coilTurns

            ' ── CYoke motor: separate geometry input and solve ───────────────────
            If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
                ' CYoke reuses the front plate fields as the top disk and the BPTH control as the
                ' cup floor thickness. The cup, wall and washer sizes come from their own keys,
                ' and the three feature flags come from the cup configuration helpers.
                Dim cy As New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
                    .TopDiskOD = gs.FrontplateOD,
                    .TopDiskTH = gs.FrontplateThickness,
                    .MagnetOD = gs.MagnetOD,
                    .MagnetID = gs.MagnetID,
                    .MagnetHeight = gs.MagnetHeight,
                    .CupID = GetNumericValue(designData, "CyokeID"),
                    .WallTH = GetNumericValue(designData, "WallTH"),
                    .WasherID = GetNumericValue(designData, "WasherID"),
                    .FloorTH = GetNumericValue(designData, "BPTH"),
                    .WasherTH = GetNumericValue(designData, "WasherTH"),
                    .WasherOD = GetNumericValue(designData, "WasherOD"),
                    .HasExtensionFeature = CupConfigHasExtension(designData),
                    .HasIncutFeature = CupConfigHasIncut(designData),
                    .HasFlangeFeature = CupConfigHasFlange(designData),
                    .PerimeterVentDiameter = gs.PerimeterVentDiameter,
                    .PerimeterVentCount = gs.PerimeterVentCount
                }

                ' Only these seven dimensions must be positive; MagnetID, the washer sizes and the
                ' vents may be zero.
                If cy.TopDiskOD <= 0 OrElse cy.TopDiskTH <= 0 OrElse
                   cy.MagnetHeight <= 0 OrElse cy.MagnetOD <= 0 OrElse
                   cy.CupID <= 0 OrElse cy.WallTH <= 0 OrElse cy.FloorTH <= 0 Then
                    MessageBox.Show(
                        "Enter all CYoke motor dimensions before running FEMM.",
                        "FEMM CYoke", MessageBoxButton.OK, MessageBoxImage.Warning)
                    ' This Return is inside the Try, so Finally re-enables the buttons.
                    Return
                End If

                ' The CYoke geometry check ignores coilGeometry; both CYoke calls take the selected
                ' materials but not ambientTemp.
                If geometryOnly Then
                    ' Task.Run keeps the FEMM work off the UI thread, and Await resumes on the UI
                    ' thread, so lblStatus can be set afterwards. An empty or Nothing string means
                    ' success.
                    Dim geomErr As String = Await Task.Run(
                        Function() FemmLuaBuilder_CYoke.GeometryAndExitLua(cy, metalMaterial, magnetType))
                    If String.IsNullOrEmpty(geomErr) Then
                        lblStatus.Text = "FEMM: CYoke geometry opened — inspect in FEMM window"
                    Else
                        MessageBox.Show($"FEMM CYoke geometry check failed:{vbCrLf}{geomErr}",
                                        "FEMM Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        lblStatus.Text = "FEMM: CYoke geometry check failed"
                    End If
                    Return
                End If

                ' This closure captures cy, which is fully built before the task starts and is not
                ' changed afterwards.
                Dim cyRes = Await Task.Run(
                    Function() FemmLuaBuilder_CYoke.RunAndParseCYoke(cy, metalMaterial, magnetType))
                If cyRes.Success Then
                    Dim gapB As Double = cyRes.GapFluxDensity
                    ' Tesla to gauss is a factor of 10000, so 1.15 T shows as 11500 G.
                    Dim gapGauss As Double = gapB * 10000.0
                    Dim statusText As String =
                        $"FEMM CYoke: Bg = {gapB:F4} T ({gapGauss:F0} G)  peak = {cyRes.PeakGapB:F4} T  ({cyRes.GapBProfile.Count} pts)"
                    lblStatus.Text = statusText
                    ' Unlike the standard path, the CYoke result is passed only to
                    ' UpdateMotorTabFEMM_CYoke and is not stored in designData.LastFemmResult.
                    UpdateMotorTabFEMM_CYoke(designData, cyRes)

                    ' Permeance breakdown: one row per flux path, ratio relative to
                    ' the gap (Pg). Saturation terms print last.
                    Dim sb As New StringBuilder()
                    sb.AppendLine("FEMM CYoke solve complete.")
                    sb.AppendLine()
                    sb.AppendLine($"  Gap B (avg)  :  {gapB:F4} T   ({gapGauss:F0} G)")
                    sb.AppendLine($"  Gap B (peak) :  {cyRes.PeakGapB:F4} T")
                    sb.AppendLine($"  Pg pts       :  {cyRes.GapBProfile.Count}")
                    sb.AppendLine()
                    sb.AppendLine("Leakage permeances (FEMM B·n averaged over contour):")
                    sb.AppendLine()
                    sb.AppendLine("  Term            avg|B| (T)    flux (Wb)      ratio/Pg")
                    sb.AppendLine("  ────────────    ──────────    ──────────     ────────")
                    ' The leakage table has one row per term returned by LeakageTerms, in the
                    ' order they come back.
                    For Each t In cyRes.LeakageTerms()
                        ' The name is padded with 14 spaces and cut to 14 characters, so "Pg" gets
                        ' 12 trailing spaces and longer names are cut off to keep the columns
                        ' aligned.
                        Dim name As String = (t.Name & New String(" "c, 14)).Substring(0, 14)
                        If t.IsActive Then
                            ' RatioToPg is a fraction, so 0.0345 prints as "3.45 %". The Pg row is
                            ' then forced to read exactly 100 %.
                            Dim ratioStr As String = $"{t.RatioToPg * 100.0:F2} %"
                            If t.Name = "Pg" Then ratioStr = "  100.00 %"
                            ' ",10" right-aligns each value in a 10-character column; E3 prints
                            ' flux in scientific notation with three decimals.
                            sb.AppendLine($"  {name}  {t.AvgB,10:F4}    {t.Flux,10:E3}     {ratioStr,10}")
                        Else
                            ' Inactive terms still get a row of n/a, so the table lists every term
                            ' either way.
                            sb.AppendLine($"  {name}  {"n/a",10}    {"n/a",10}     {"n/a",10}")
                        End If
                    Next

                    sb.AppendLine()
                    sb.AppendLine("Steel saturation (B inside steel section, not a leakage path):")
                    sb.AppendLine()
                    sb.AppendLine("  Term            avg|B| (T)    section flux (Wb)")
                    sb.AppendLine("  ────────────    ──────────    ─────────────────")
                    ' Saturation terms print after the leakage table with the same name padding,
                    ' and they have no ratio column.
                    For Each s In cyRes.SaturationTerms()
                        Dim name As String = (s.Name & New String(" "c, 14)).Substring(0, 14)
                        If s.IsActive Then
                            sb.AppendLine($"  {name}  {s.AvgB,10:F4}    {s.Flux,10:E3}")
                        Else
                            sb.AppendLine($"  {name}  {"n/a",10}    {"n/a",10}")
                        End If
                    Next
                    sb.AppendLine()
                    ' A 1% threshold means a RatioToPg value below 0.01.
                    sb.AppendLine("Leakage terms with ratio/Pg < 1% are candidates to drop from BH calc.")
                    MessageBox.Show(sb.ToString(),
                                    "FEMM CYoke — Permeance + Saturation",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    MessageBox.Show($"FEMM CYoke simulation failed:{vbCrLf}{cyRes.ErrorMessage}",
                                    "FEMM Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    lblStatus.Text = "FEMM CYoke: simulation failed"
                End If
                ' The CYoke branch always returns here, so the standard validation and solve below
                ' never run for it.
                Return
            End If

            ' ── Minimum validity check ────────────────────────────────────────────
            If gs.FrontplateID <= 0 OrElse gs.MagnetHeight <= 0 OrElse
               gs.BackplateThickness <= 0 OrElse gs.PoleOD <= 0 Then
                ' The standard path requires only front plate ID, magnet height, backplate
                ' thickness and pole OD to be non-zero; the other fields may stay 0.
                MessageBox.Show(
                    "One or more required motor dimensions are zero. " &
                    "Please enter all motor geometry values before running FEMM.",
                    "FEMM", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If


            If geometryOnly Then
                ' ── Geometry-only mode: open FEMM, skip solve ────────────────────────
                Dim geomError As String = Await Task.Run(
                    Function() FemmLuaBuilder.GeometryAndExitLua(gs, metalMaterial, magnetType))
                ' coilGeometry only chooses the wording of the status text; the same
                ' GeometryAndExitLua call runs either way.
                If String.IsNullOrEmpty(geomError) Then
                    lblStatus.Text = If(coilGeometry,
                        "FEMM: coil geometry opened — inspect in FEMM window",
                        "FEMM: geometry opened — inspect in FEMM window")
                Else
                    MessageBox.Show($"FEMM geometry check failed:{vbCrLf}{geomError}",
                                    "FEMM Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    lblStatus.Text = "FEMM: geometry check failed"
                End If

            Else
                ' ── Full FEMM simulation: build script, run FEMM, parse results ──────
                Dim result As FemmResults = Await Task.Run(
                    Function() FemmLuaBuilder.RunAndParse(gs, ambientTemp, magnetType, metalMaterial))

                ' ── Update Motor tab labels ───────────────────────────────────────────
                If result.Success Then
                    ' The result is stored on the tab before the labels are refreshed. It is
                    ' stored again after BL direct finishes.
                    designData.LastFemmResult = result
                    UpdateMotorTabFEMM(designData, result)
                    UpdateMotorTabMeasured(designData)

                    ' ── Show status immediately (BL runs async to keep UI responsive) ───
                    lblStatus.Text =
                        $"FEMM: Gap B = {result.IntGapB * 10000.0:F1} G  " &
                        $"Coil B = {result.IntCoilB:F4} T  " &
                        $"Xmax82 = {result.Xmax82:F2} mm  " &
                        $"BSat={result.BSat:F3}T  " &
                        $"PoleSat={result.PoleSaturation:F1}%  " &
                        $"BPSat={result.BackplateSaturation:F1}%  " &
                        $"FPSat={result.FrontplateSaturation:F1}%  " &
                        $"(@ {ambientTemp}°C)"

                    ' ── BL Direct — fully async ─────────────────────────────────────────
                    If gs.VCOD > gs.VCID AndAlso gs.VCID > 0 AndAlso gs.Turns > 0 Then
                        ' BL direct runs only when 0 < VCID < VCOD and turns are positive, so
                        ' unparsed coil labels (left at 0) skip it. This marker text is swapped
                        ' out for the result afterwards.
                        lblStatus.Text &= "  |  Running BL direct…"
                        ' A second, separate FEMM run that gets its dimensions one by one; TPSD,
                        ' vents, bump depth and the selected materials are not passed: it takes
                        ' the materials of the full solve just above.
                        Dim bl As Double = Await Task.Run(
                            Function() FemmLuaBuilder.RunAndParseBLDirect(
                                gs.FrontplateOD, gs.FrontplateThickness,
                                gs.MagnetOD, gs.MagnetID, gs.MagnetHeight,
                                gs.BackplateOD, gs.BackplateThickness,
                                gs.PoleOD, gs.PoleExtension,
                                gs.WindingHeight, gs.VCID, gs.VCOD, gs.Turns,
                                ambientTemp))
                        ' The same result object is updated with BL and stored again, so the Motor
                        ' tab refresh shows the BL value next to the earlier fields.
                        result.BLDirect = bl
                        designData.LastFemmResult = result
                        UpdateMotorTabFEMM(designData, result)
                        ' Replace only changes the status if the exact marker text is still
                        ' present in lblStatus.
                        lblStatus.Text = lblStatus.Text.Replace(
                            "  |  Running BL direct…",
                            $"  |  BL Direct = {bl:F4} T·m")
                    End If
                Else
                    ' A failed solve leaves LastFemmResult as it was, because it is only set on
                    ' success.
                    MessageBox.Show(
                        $"FEMM simulation failed:{vbCrLf}{result.ErrorMessage}",
                        "FEMM Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    lblStatus.Text = "FEMM: simulation failed"
                End If
            End If

        Catch ex As Exception
            ' Exceptions thrown inside Task.Run are re-raised at the Await and land here, as do
            ' errors while reading the controls.
            MessageBox.Show($"FEMM error: {ex.Message}", "FEMM Error",
                            MessageBoxButton.OK, MessageBoxImage.Error)
            lblStatus.Text = "FEMM: error"
        Finally
            ' Restore the button for the mode that ran
            If runBtn IsNot Nothing AndAlso Not geometryOnly Then
                ' The button disabled above gets its fixed caption back.
                runBtn.IsEnabled = True
                runBtn.Content = "▶ Run FEMM"
            End If
            If checkGeomBtn IsNot Nothing AndAlso geometryOnly Then
                checkGeomBtn.IsEnabled = True
                checkGeomBtn.Content = "🔍 Check Geometry"
            End If
        End Try
    End Function

End Class
