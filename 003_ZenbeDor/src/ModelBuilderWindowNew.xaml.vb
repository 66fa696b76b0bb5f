Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FenneLio.Data
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow

    ' ===== Run 8-Config Baseline — iterates ALIS configs in C yoke =====
    '
    ' Captures per-config FEMM results alongside each ALIS topology so the
    ' engineer can see how every perm term moves with config.
    '
    ' For ALIS N in 1..8: dropdown index N-1 → derived flags → permeance terms.
    '
    ' Output: CSV in Diagnostic Files, one row per ALIS N.
    '
    ' Multi-mag N=32 per config (vs N=256 used in the Separators baseline) because
    ' 8 configs makes total wall-time too long otherwise.
    Private Async Function Run8ConfigBaseline(designData As DesignTabData, baselineBtn As Button) As Task
        ' Each guard from here to the confirmation dialog returns before the dropdown is touched
        ' or any file is created, so aborting at any of them leaves nothing to restore.
        If _bhRepo Is Nothing Then
            MessageBox.Show("Database not available — cannot run baseline.",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Geometry must be C yoke for the baseline to be meaningful
        Dim geom = GetComboValue(designData, "MotorGeometry")
        ' The comparison is an exact, case-sensitive string match against the combo's value.
        If geom <> "CYoke" Then
            MessageBox.Show("Set Motor Geometry = CYoke before capturing the 8-config baseline.",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Both materials are passed unchanged to every simulation call, so they are checked once
        ' here rather than per configuration.
        Dim magnetType = GetComboValue(designData, "MagnetType")
        Dim steelName = GetComboValue(designData, "MetalMaterial")
        If String.IsNullOrEmpty(magnetType) OrElse String.IsNullOrEmpty(steelName) Then
            MessageBox.Show("Select magnet + steel materials before capturing baseline.",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Without a FemmTemperature text box, runTemp stays at 20.
        Dim runTemp As Double = 20.0
        Dim tempCtrl As FrameworkElement = Nothing
        designData.Controls.TryGetValue("FemmTemperature", tempCtrl)
        Dim tb = TryCast(tempCtrl, TextBox)
        If tb IsNot Nothing Then
            ' InvariantCulture makes "20.5" parse the same way on every machine, regardless of the
            ' user's decimal separator.
            If Not Double.TryParse(tb.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, runTemp) Then runTemp = 20.0
        End If

        ' Find the tab's CupConfiguration combo — we'll drive it directly so the FEMM
        ' derives the C yoke Z coords and pin positions from the dropdown selection.
        If Not designData.Controls.ContainsKey("CupConfiguration") Then
            MessageBox.Show("CupConfiguration dropdown not found — baseline aborted.",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        ' TryCast yields Nothing when the control is not a ComboBox, which the next check reports
        ' instead of throwing.
        Dim cupCombo = TryCast(designData.Controls("CupConfiguration"), ComboBox)
        If cupCombo Is Nothing Then
            MessageBox.Show("CupConfiguration control type unexpected — baseline aborted.",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Snapshot the canon selection so we can restore at the end
        Dim savedSelection As String = If(cupCombo.SelectedItem?.ToString(), "")

        ' The dialog quotes savedSelection so the user knows which entry the Finally block will
        ' reselect.
        Dim confirm = MessageBox.Show(
            "Capture 8-Config FEMM Baseline?" & vbCrLf & vbCrLf &
            "This iterates the Cup Configuration dropdown through all 8 entries," & vbCrLf &
            "runs FEMM for each, and writes a CSV + log to Diagnostic Files." & vbCrLf & vbCrLf &
            "Auto-snap will modify Washer ID / TH / OD per config (canon GUI values" & vbCrLf &
            "will be restored at the end, but the dropdown ends on '" & savedSelection & "')." & vbCrLf & vbCrLf &
            "Runtime: ~10–15 min unattended.",
            "8-Config Baseline", MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' Cancelling here returns before any output file exists.
        If confirm <> MessageBoxResult.OK Then Return

        ' -------- 8 ALIS combinations indexed by dropdown order --------
        Dim configs As String() = {
            "1. Bare cup",
            "2. Incut",
            "3. Extension",
            "4. Incut + Ext",
            "5. Flange",
            "6. Incut + Flange",
            "7. Ext + Flange",
            "8. Incut + Ext + Flange"
        }

        ' -------- Output files --------
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' Output always goes to this fixed folder.
        Dim outDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
        ' A failure to create the folder is ignored here; it surfaces at the WriteAllText below,
        ' which reports it and stops the run.
        Try
            Directory.CreateDirectory(outDir)
        Catch
        End Try
        ' The CSV and log share one second-resolution stamp, so each run's pair of files can be
        ' matched by name.
        Dim csvPath As String = Path.Combine(outDir, $"Baseline_8Config_{stamp}.csv")
        ' Runs started within the same second would get the same names.
        Dim logPath As String = Path.Combine(outDir, $"Baseline_8Config_{stamp}.log")

        ' CSV header — note HasIncut / HasExtension / HasFlange are the dropdown-derived
        ' flags (what engineers expect to see next to each ALIS code).
        Dim header As String = String.Join(",",
            "ConfigNum", "ConfigLabel",
            "HasFlange", "IsFlushFlange", "HasIncut", "HasExtension", "HasSolidMagnet",
            "WallTop_mm", "Z_FlangeBot_mm", "Z_FlangeTop_mm",
            "WasherOR_mm", "OuterRimR_mm", "GapOuterR_mm", "BoundR_mm",
            "TopDiskOD", "TopDiskTH", "MagnetOD", "MagnetID", "MagnetHeight", "CupID",
            "WallTH", "WasherID", "WasherTH", "WasherOD", "FloorTH",
            "Bg_T", "Bg_peak_T",
            "Pg_avgB", "Pg_flux", "Pg_ratio", "Pg_active",
            "P_TopFringe_avgB", "P_TopFringe_flux", "P_TopFringe_ratio", "P_TopFringe_active",
            "P_TopOpenAir_avgB", "P_TopOpenAir_flux", "P_TopOpenAir_ratio", "P_TopOpenAir_active",
            "P_Extension_avgB", "P_Extension_flux", "P_Extension_ratio", "P_Extension_active",
            "P_MagWall_avgB", "P_MagWall_flux", "P_MagWall_ratio", "P_MagWall_active",
            "P_ExtAir_avgB", "P_ExtAir_flux", "P_ExtAir_ratio", "P_ExtAir_active",
            "P_MagSelf_avgB", "P_MagSelf_flux", "P_MagSelf_ratio", "P_MagSelf_active",
            "FloorSat_avgB", "FloorSat_flux", "FloorSat_active",
            "TopDiskSat_avgB", "TopDiskSat_flux", "TopDiskSat_active",
            "WallSat_avgB", "WallSat_flux", "WallSat_active",
            "WasherSat_avgB", "WasherSat_flux", "WasherSat_active",
            "Error")
        ' Writing the header creates or overwrites the CSV; every later row is appended to it.
        Try
            File.WriteAllText(csvPath, header & vbCrLf)
        Catch ex As Exception
            MessageBox.Show($"Could not create CSV at:{vbCrLf}{csvPath}{vbCrLf}{vbCrLf}{ex.Message}",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        ' Logging swallows its own I/O errors so a locked log file can never stop the simulation
        ' loop.
        Dim log As Action(Of String) = Sub(msg)
                                           Try
                                               File.AppendAllText(logPath, msg & vbCrLf)
                                           Catch
                                           End Try
                                       End Sub
        ' This first line also creates the log file, since AppendAllText creates a missing file.
        log($"=== 8-Config Baseline run started — temperature={runTemp}°C, magnet={magnetType}, steel={steelName} ===")
        log($"Starting dropdown: '{savedSelection}'")

        ' Each Await below hands control back to the UI thread, so the button is disabled to stop
        ' a second run from starting while this one is mid-loop; the Finally block re-enables it.
        baselineBtn.IsEnabled = False
        ' Content that is not a String gives Nothing here, and the Finally block then falls back
        ' to a fixed label.
        Dim savedBtnContent = TryCast(baselineBtn.Content, String)
        ' Later updates to this button text come from inside the loop.
        baselineBtn.Content = "⏳ 0 / 8"
        Me.lblStatus.Text = "8-Config Baseline: starting…"

        ' One stopwatch times both the whole run and, through snapshots, each simulation.
        Dim totalSw As New Stopwatch()
        totalSw.Start()

        ' ===== The Finally block covers both the Catch and any early exit inside the
        ' For loop so the cup combo is ALWAYS restored to its starting value. =====
        Try
            ' Index order equals dropdown order, and the labels are assigned directly as
            ' SelectedItem, so they must equal the combo's items exactly.
            For i As Integer = 0 To configs.Length - 1
                Dim cfgLabel As String = configs(i)
                ' For example, i = 3 gives cfgNum 4, label "4. Incut + Ext" and button text "⏳ 4 /
                ' 8".
                Dim cfgNum As Integer = i + 1

                ' These updates appear while the simulation runs because Task.Run keeps the UI
                ' thread free.
                Me.lblStatus.Text = $"8-Config Baseline: {cfgNum}/8 — {cfgLabel}"
                baselineBtn.Content = $"⏳ {cfgNum} / 8"
                ' Each configuration starts a new section in the log, so failures below can be
                ' traced to their label.
                log($"--- Config {cfgNum}: '{cfgLabel}' ---")

                ' Drive the canonical cup combo — UI change handler fires the Z-coordinate
                ' and pin-position recalc that the FEMM builder reads from.
                cupCombo.SelectedItem = cfgLabel
                ' After the Await, execution resumes on the UI thread, which the control reads
                ' below require.
                Await Task.Delay(75)   ' let the combo-change + recalc settle

                ' Capture every dim AFTER the dropdown change so derived flags + Z values
                ' are consistent. GetNumericValue covers all the canonical fields.
                Dim geometryInput As New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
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
                    .HasExtensionFeature = CupConfigHasExtension(designData),
                    .HasIncutFeature = CupConfigHasIncut(designData),
                    .HasFlangeFeature = CupConfigHasFlange(designData),
                    .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                    .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM"))
                }

                ' Derived geometry — surfaces the auto-snaps (Washer ID = CupID - 2×WallTH,
                ' Washer TH = WallTH) so post-process can verify the FEMM materialization
                ' matched what we want to test.
                Dim deriv As FemmLuaBuilder_CYoke.DerivedGeometry = Nothing
                ' A geometry failure is recorded rather than thrown, so the simulation still runs
                ' and the loop moves on to the next configuration.
                Dim derivOk As Boolean = True
                Try
                    ' Everything logged or written from deriv below is guarded by derivOk, because
                    ' deriv stays Nothing when this throws.
                    deriv = New FemmLuaBuilder_CYoke.DerivedGeometry(geometryInput)
                Catch ex As Exception
                    derivOk = False
                    log($"  DerivedGeometry construction error: {ex.Message}")
                End Try

                ' The inputs are logged even when derivation failed, so a bad configuration can be
                ' reproduced from the log alone.
                log($"  Input: TopDiskOD={geometryInput.TopDiskOD}, TopDiskTH={geometryInput.TopDiskTH}, " &
                    $"MagnetOD={geometryInput.MagnetOD}, MagnetID={geometryInput.MagnetID}, " &
                    $"MagnetTH={geometryInput.MagnetHeight}, CupID={geometryInput.CupID}, " &
                    $"WallTH={geometryInput.WallTH}, WasherID={geometryInput.WasherID}, " &
                    $"WasherTH={geometryInput.WasherTH}, WasherOD={geometryInput.WasherOD}, " &
                    $"FloorTH={geometryInput.FloorTH}, HasExtFlag={geometryInput.HasExtensionFeature}")

                ' The derived values are formatted to three decimals here, while the CSV keeps
                ' six.
                If derivOk Then
                    log($"  Derived: HasFlange={deriv.HasFlange}, IsFlushFlange={deriv.IsFlushFlange}, " &
                        $"HasIncut={deriv.HasIncut}, HasExtension={deriv.HasExtension}, " &
                        $"WallTop={deriv.WallTop:F3}, Z_FlangeBot={deriv.Z_FlangeBot:F3}, " &
                        $"Z_FlangeTop={deriv.Z_FlangeTop:F3}, WasherOR={deriv.WasherOR:F3}, " &
                        $"OuterRimR={deriv.OuterRimR:F3}, GapOuterR={deriv.GapOuterR:F3}, " &
                        $"BoundR={deriv.BoundR:F3}")
                End If

                ' ===== Run FEMM at N=32 (matches Separators-baseline canon) =====
                Dim sw As Long = totalSw.ElapsedMilliseconds
                ' femmResults and runErrMsg are reset on every pass, so one configuration's error
                ' cannot leak into the next row.
                Dim femmResults As FemmCYokeResults = Nothing
                Dim runErrMsg As String = ""
                ' Exceptions thrown on the worker thread are rethrown at the Await and caught
                ' here, so one failing configuration never ends the loop.
                Try
                    ' The simulation runs on a thread-pool thread with the inputs already
                    ' captured; nothing in the lambda touches UI controls.
                    femmResults = Await Task.Run(
                        Function() FemmInterface.RunSimulationCYoke(geometryInput, steelName, magnetType, runTemp, _bhRepo))
                Catch ex As Exception
                    runErrMsg = ex.Message
                    log($"  RunSimulationCYoke exception: {ex.Message}")
                End Try
                ' The elapsed time is taken from snapshots of the shared stopwatch; for example,
                ' 12000 ms before and 95000 ms after gives 83000 ms for this simulation.
                Dim femmElapsedMs As Long = totalSw.ElapsedMilliseconds - sw
                log($"  FEMM elapsed: {femmElapsedMs} ms")

                ' A missing result becomes a failed result object, so the row code below can read
                ' its fields without null checks; the exception text is preferred over the generic
                ' message.
                If femmResults Is Nothing Then
                    femmResults = New FemmCYokeResults With {.Success = False,
                        .ErrorMessage = If(runErrMsg <> "", runErrMsg, "RunSimulationCYoke returned Nothing")}
                End If

                ' Only successful runs log the gap field, to four decimals.
                If Not femmResults.Success Then
                    log($"  FEMM Success=False: {femmResults.ErrorMessage}")
                Else
                    ' The gap field is logged with its peak value alongside it.
                    log($"  Bg={femmResults.GapFluxDensity:F4} T (peak {femmResults.PeakGapB:F4})")
                End If

                ' ===== Per-config CSV row =====
                ' Helpers to render perm terms with N/A fallback so the row stays well-formed
                ' even when FEMM returned no permeance data for this config.
                Dim termAvgB As Func(Of CYokePermeanceTerm, String) =
                    Function(t) If(t IsNot Nothing AndAlso t.IsActive,
                                   t.AvgB.ToString("F6", CultureInfo.InvariantCulture), "")
                ' Flux uses E6 format, so 0.000123 is written as 1.230000E-004 and keeps its
                ' precision for small values.
                Dim termFlux As Func(Of CYokePermeanceTerm, String) =
                    Function(t) If(t IsNot Nothing AndAlso t.IsActive,
                                   t.Flux.ToString("E6", CultureInfo.InvariantCulture), "")
                ' Every term helper returns an empty field for an inactive or missing term, so
                ' blanks in the CSV mean "not applicable" rather than zero.
                Dim termRatio As Func(Of CYokePermeanceTerm, String) =
                    Function(t) If(t IsNot Nothing AndAlso t.IsActive,
                                   t.RatioToPg.ToString("F6", CultureInfo.InvariantCulture), "")
                ' The active flag is the only helper that never returns blank: it writes 1 or 0.
                Dim termActive As Func(Of CYokePermeanceTerm, String) =
                    Function(t) If(t IsNot Nothing AndAlso t.IsActive, "1", "0")
                ' Invariant formatting keeps a decimal point in every number, so a comma decimal
                ' separator can never split a field.
                Dim num As Func(Of Double, String) =
                    Function(v) v.ToString("F6", CultureInfo.InvariantCulture)

                ' The row is built as one string and appended in a single call below.
                Dim csvRow As String
                ' The saturation groups have no ratio column, so they contribute three fields each
                ' where the permeance terms contribute four.
                If derivOk Then
                    csvRow = String.Join(",",
                        cfgNum.ToString(),
                        """" & cfgLabel & """",
                        If(deriv.HasFlange, "1", "0"),
                        If(deriv.IsFlushFlange, "1", "0"),
                        If(deriv.HasIncut, "1", "0"),
                        If(deriv.HasExtension, "1", "0"),
                        If(deriv.HasSolidMagnet, "1", "0"),
                        num(deriv.WallTop), num(deriv.Z_FlangeBot), num(deriv.Z_FlangeTop),
                        num(deriv.WasherOR), num(deriv.OuterRimR), num(deriv.GapOuterR), num(deriv.BoundR),
                        num(geometryInput.TopDiskOD), num(geometryInput.TopDiskTH),
                        num(geometryInput.MagnetOD), num(geometryInput.MagnetID),
                        num(geometryInput.MagnetHeight), num(geometryInput.CupID),
                        num(geometryInput.WallTH), num(geometryInput.WasherID),
                        num(geometryInput.WasherTH), num(geometryInput.WasherOD),
                        num(geometryInput.FloorTH),
                        num(femmResults.GapFluxDensity), num(femmResults.PeakGapB),
                        termAvgB(femmResults.Pg), termFlux(femmResults.Pg), termRatio(femmResults.Pg), termActive(femmResults.Pg),
                        termAvgB(femmResults.P_TopFringe), termFlux(femmResults.P_TopFringe), termRatio(femmResults.P_TopFringe), termActive(femmResults.P_TopFringe),
                        termAvgB(femmResults.P_TopOpenAir), termFlux(femmResults.P_TopOpenAir), termRatio(femmResults.P_TopOpenAir), termActive(femmResults.P_TopOpenAir),
                        termAvgB(femmResults.P_Extension), termFlux(femmResults.P_Extension), termRatio(femmResults.P_Extension), termActive(femmResults.P_Extension),
                        termAvgB(femmResults.P_MagWall), termFlux(femmResults.P_MagWall), termRatio(femmResults.P_MagWall), termActive(femmResults.P_MagWall),
                        termAvgB(femmResults.P_ExtAir), termFlux(femmResults.P_ExtAir), termRatio(femmResults.P_ExtAir), termActive(femmResults.P_ExtAir),
                        termAvgB(femmResults.P_MagSelf), termFlux(femmResults.P_MagSelf), termRatio(femmResults.P_MagSelf), termActive(femmResults.P_MagSelf),
                        termAvgB(femmResults.FloorSat), termFlux(femmResults.FloorSat), termActive(femmResults.FloorSat),
                        termAvgB(femmResults.TopDiskSat), termFlux(femmResults.TopDiskSat), termActive(femmResults.TopDiskSat),
                        termAvgB(femmResults.WallSat), termFlux(femmResults.WallSat), termActive(femmResults.WallSat),
                        termAvgB(femmResults.WasherSat), termFlux(femmResults.WasherSat), termActive(femmResults.WasherSat),
                        """" & (If(femmResults.ErrorMessage, "")).Replace("""", "'") & """")
                Else
                    ' Geometry build failed — write what we have and continue
                    csvRow = $"{cfgNum},""{cfgLabel}"",,,,,,,,,,,,,{num(geometryInput.TopDiskOD)},{num(geometryInput.TopDiskTH)},{num(geometryInput.MagnetOD)},{num(geometryInput.MagnetID)},{num(geometryInput.MagnetHeight)},{num(geometryInput.CupID)},{num(geometryInput.WallTH)},{num(geometryInput.WasherID)},{num(geometryInput.WasherTH)},{num(geometryInput.WasherOD)},{num(geometryInput.FloorTH)},,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,""DerivedGeometry construction failed"""
                End If
                ' Appending per configuration means rows already written survive if a later
                ' configuration or the whole run aborts.
                Try
                    File.AppendAllText(csvPath, csvRow & vbCrLf)
                Catch ex As Exception
                    ' A failed append is only logged; the loop goes on to the next configuration.
                    log($"  CSV append failed: {ex.Message}")
                End Try

            Next

            ' The total time covers all eight configurations, including the settle delays.
            log($"=== Run complete in {totalSw.Elapsed.TotalSeconds:F1} s ===")
            ' The success status and dialog are reached only if the loop finishes without an
            ' uncaught exception.
            Me.lblStatus.Text = $"8-Config Baseline: 8/8 complete — CSV at {csvPath}"
            MessageBox.Show("Baseline capture complete." & vbCrLf & vbCrLf &
                $"CSV : {csvPath}" & vbCrLf &
                $"Log : {logPath}" & vbCrLf & vbCrLf &
                $"Elapsed: {totalSw.Elapsed.TotalSeconds:F1} s",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' This is reached only by exceptions the per-configuration handlers do not catch, such
            ' as errors while reading controls or updating the UI; the remaining configurations
            ' are skipped.
            log($"FATAL: {ex.Message}")
            ' Rows written before the failure remain in the CSV.
            MessageBox.Show($"Baseline run aborted:{vbCrLf}{ex.Message}",
                "8-Config Baseline", MessageBoxButton.OK, MessageBoxImage.Error)
            ' The status line is left reading "aborted" after the error dialog closes.
            Me.lblStatus.Text = "8-Config Baseline: aborted"
        Finally
            ' Restore the canon dropdown selection so the user's tab returns to its
            ' starting state — auto-snap will have overwritten some fields but the
            ' canon GUI values were preserved by the snap (we only changed the
            ' derived value, not the user-entered value).
            Try
                ' An empty snapshot means the combo had no selection at the start, so nothing is
                ' reselected and it stays on "8. Incut + Ext + Flange", or on whichever entry the
                ' loop last set.
                If Not String.IsNullOrEmpty(savedSelection) Then
                    ' Reselecting the entry triggers the same change handling the loop relied on.
                    cupCombo.SelectedItem = savedSelection
                End If
            Catch
            End Try
            ' The button is re-enabled on every path out of the Try, including the fatal-error
            ' path.
            baselineBtn.IsEnabled = True
            ' The fallback label is used only when the button's original content was not a String.
            baselineBtn.Content = If(savedBtnContent, "🧰 8-Cfg Baseline")
        End Try
    End Function

End Class
