Imports ZenbeDor.Models
Imports ZenbeDor.Physics
Imports ZenbeDor.Calculations
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Executes the Le(x) parametric sweep. Builds the case matrix from the sweep axes,
    ''' then computes the analytical and FEMM Le(x) profile for each case and writes a
    ''' diagnostic CSV per case.
    ''' </summary>
    Private Async Function RunLeFemmSweepAsync(designData As DesignTabData) As Task
        ' When the sweep controls were never built, the method returns before touching any
        ' control, so none of the buttons change state.
        If designData.LeSweepRunButton Is Nothing Then Return
        ' The run button stays disabled until the Finally block at the end, so a second sweep
        ' cannot start while this one is awaiting work.
        designData.LeSweepRunButton.IsEnabled = False
        designData.LeSweepCancelButton.IsEnabled = True
        designData.LeSweepStatusLabel.Text = "Building matrix…"
        designData.LeSweepProgressBar.Value = 0
        ' The new token source is stored on designData, where it can be reached outside this
        ' method; the local cts keeps this run's token even if that field is later replaced.
        designData.LeSweepCancelSource = New System.Threading.CancellationTokenSource()
        Dim cts As System.Threading.CancellationTokenSource = designData.LeSweepCancelSource

        Try
            Dim xMin As Double = -8.0
            ' Double.TryParse writes 0 into xMin when it fails, so the default has to be assigned
            ' again rather than relying on the initializer.
            If Not Double.TryParse(designData.LeSweepXMinBox.Text, xMin) Then xMin = -8.0
            Dim xMax As Double = 8.0
            If Not Double.TryParse(designData.LeSweepXMaxBox.Text, xMax) Then xMax = 8.0
            Dim nX As Integer = 17
            If Not Integer.TryParse(designData.LeSweepXPointsBox.Text, nX) Then nX = 17
            ' At least two X points are needed to span the range, so a value of 0 or 1 becomes 2.
            If nX < 2 Then nX = 2
            Dim testCurr As Double = 0.01
            Double.TryParse(designData.LeSweepTestCurrBox.Text, testCurr)
            Dim acFreq As Double = 100
            If designData.LeSweepFreqBox IsNot Nothing Then
                ' The frequency is parsed with the invariant culture, so "100.5" reads the same
                ' whatever the regional settings are; a failed parse yields 0, which is then reset
                ' to 100.
                Double.TryParse(designData.LeSweepFreqBox.Text, _
                    Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, acFreq)
                If acFreq <= 0 Then acFreq = 100
            End If
            ' AC is used only when the AC radio exists and is checked; otherwise the status label
            ' shows the Mag-Diff mode and a frequency of 0 is passed to both solvers.
            Dim useAC As Boolean = CBool(If(designData.LeSweepMethodAcRadio IsNot Nothing, _
                                           designData.LeSweepMethodAcRadio.IsChecked, False))
            If testCurr <= 0 Then testCurr = 0.01

            Dim topologies As New List(Of String)
            ' Both topologies can be selected at once, and that doubles the case count; with
            ' neither checked, Standard alone is run.
            If designData.LeSweepTopologyStd.IsChecked = True Then topologies.Add("Standard")
            If designData.LeSweepTopologyTPole.IsChecked = True Then topologies.Add("TPole")
            If topologies.Count = 0 Then topologies.Add("Standard")

            ' FPID and VCID are not sweep axes, so they are read once and shared by every case.
            Dim fpid As Double = GetNumericValue(designData, "FPID")
            Dim vcid As Double = GetNumericValue(designData, "VCID")
            Dim coilTurns As Double = 0.0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, coilTurns)
            End If
            ' CInt rounds to the nearest integer (half to even), so 120.5 turns becomes 120; it is
            ' 0 when the CoilTurns label is absent.
            Dim nTurns As Integer = CInt(coilTurns)

            ' ── Per-case axis values ──────────────
            Dim fpthList As List(Of Double) = designData.LeSweepAxisInputs("FPTH").Values(designData)
            ' Each axis yields its list of values, which is presumably a single value when that
            ' axis is not being swept; an empty list for any axis produces zero cases.
            Dim bpthList As List(Of Double) = designData.LeSweepAxisInputs("BPTH").Values(designData)
            Dim mgthList As List(Of Double) = designData.LeSweepAxisInputs("MGTH").Values(designData)
            Dim ppexList As List(Of Double) = designData.LeSweepAxisInputs("PPEX").Values(designData)
            Dim vhidList As List(Of Double) = designData.LeSweepAxisInputs("VHID").Values(designData)
            Dim windhList As List(Of Double) = designData.LeSweepAxisInputs("WindH").Values(designData)
            Dim vcthickList As List(Of Double) = designData.LeSweepAxisInputs("VCThick").Values(designData)
            Dim tpsdList As List(Of Double) = designData.LeSweepAxisInputs("TPSD").Values(designData)

            ' The nested loops form the full Cartesian product, with TPSD varying fastest; 2
            ' topologies × 3 FPTH values × single values elsewhere gives 6 cases, C0001 to C0006.
            Dim cases As New List(Of LeSweepCase)
            Dim caseNum As Integer = 0
            For Each topo In topologies
                For Each fpth In fpthList
                    For Each bpth In bpthList
                        For Each mgth In mgthList
                            For Each ppex In ppexList
                                For Each vhidVal In vhidList
                                    For Each windh In windhList
                                        For Each vcthick In vcthickList
                                            For Each tpsd In tpsdList
                                                caseNum += 1
                                                ' PPOD comes from the panel and is not swept; VHID
                                                ' has no LeGeometry field, so its value travels only
                                                ' in the summary text.
                                                Dim geom As New LeGeometry With {
                                                    .PPOD = GetNumericValue(designData, "PPOD"),
                                                    .FPID = fpid, .FPTH = fpth,
                                                    .PPEX = ppex, .MGTH = mgth,
                                                    .BPTH = bpth,
                                                    .VCID = vcid, .VCThick = vcthick,
                                                    .CoilHeight = windh,
                                                    .NTurns = nTurns, .Topology = topo,
                                                    .TPSD = tpsd
                                                }
                                                ' The CaseID is zero-padded to four digits so that
                                                ' it sorts in order; case 12 becomes "C0012".
                                                Dim lc As New LeSweepCase With {
                                                    .CaseID = String.Format("C{0:0000}", caseNum),
                                                    .Topology = topo, .LeGeom = geom,
                                                    .Status = "Pending",
                                                    .GeometrySummary = String.Format("{0} FPTH={1:F1} BPTH={2:F1} MGTH={3:F1} PPEX={4:F1} VHID={5:F1} WH={6:F1} VCT={7:F2} TPSD={8:F1}",
                                                        topo, fpth, bpth, mgth, ppex, vhidVal, windh, vcthick, tpsd)
                                                }
                                                cases.Add(lc)
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next
                Next
            Next

            ' The table is built before any case runs, so every row appears first as Pending and
            ' is then updated in place by its index ci.
            designData.LeSweepCases = cases
            Dim tbl As New Grid()
            BuildLeSweepResultsTable(designData, tbl, cases)
            designData.LeSweepResultsStack.Children.Clear()
            designData.LeSweepResultsStack.Children.Add(tbl)
            ' Each finished, skipped or failed case advances the bar by one, so the Maximum equals
            ' the case count.
            designData.LeSweepProgressBar.Maximum = cases.Count

            ' ── Run each case ──────────────────
            For ci = 0 To cases.Count - 1
                ' Cancellation is checked only between cases; a case already in progress can stop
                ' early only through the token handed to ComputeDesignLeX.
                If cts.Token.IsCancellationRequested Then Exit For
                Dim sc = cases(ci)
                sc.Status = "Running"
                UpdateLeSweepCaseRow(designData, tbl, ci, sc)
                designData.LeSweepStatusLabel.Text = $"Case {ci + 1}/{cases.Count}  —  [{If(Not useAC, "Mag-Diff", String.Format("AC {0:F0}Hz", acFreq))}]  {sc.GeometrySummary}"
                Dim caseStart = DateTime.Now

                Try
                    Dim geom As LeGeometry = sc.LeGeom

                    ' ── Compute safe X range for this geometry ─────────────
                    ' Each geometry may clamp the sweep differently.
                    Dim safeRange = ComputeSafeLeXRangeForGeom(geom)
                    ' The effective range is the intersection of the requested range and the
                    ' geometry's range; a request of -8..8 with a returned range of -5..6 gives
                    ' -5..6.
                    Dim effectiveXMin = Math.Max(xMin, safeRange.Item1)
                    Dim effectiveXMax = Math.Min(xMax, safeRange.Item2)
                    ' The 0.001 mm tolerance prevents floating-point noise from marking a range as
                    ' clamped; the flag is reported only in the CSV header.
                    Dim rangeWasClamped = (effectiveXMin > xMin + 0.001 OrElse effectiveXMax < xMax - 0.001)
                    ' A window narrower than 0.5 mm is skipped; for example, an intersection of
                    ' 2.0..2.3 leaves 0.3 mm and the case gets no analytical or FEMM run.
                    If effectiveXMax - effectiveXMin < 0.5 Then
                        ' Geometry leaves essentially no valid X range — skip
                        sc.Status = "Skipped — geom"
                        sc.FemmDataValid = False
                        ' The gap centre is MGTH + FPTH/2 above the backplate top; MGTH=10 and
                        ' FPTH=6 give 13.0.
                        sc.FemmStatus = "Geometry leaves no valid X range. " & _
                            $"Safe per geom: {safeRange.Item1:F1} to {safeRange.Item2:F1} mm. " & _
                            $"Requested: {xMin:F1} to {xMax:F1}. " & _
                            $"GapCenter={geom.MGTH + geom.FPTH / 2:F1}, " & _
                            $"WindH={geom.CoilHeight:F1}."
                        sc.RunTimeSec = 0
                        UpdateLeSweepCaseRow(designData, tbl, ci, sc)
                        ' A skipped case still advances the progress bar; Continue For bypasses
                        ' the shared runtime and row update at the bottom of the loop.
                        designData.LeSweepProgressBar.Value = ci + 1
                        Continue For
                    End If

                    ' ——— ANALYTICAL: Geometry-aware Le(x) ———
                    sc.AnalyticalLe = Await System.Threading.Tasks.Task.Run(
                            Function() MotorCalculations_Le.ComputeLe(geom, effectiveXMin, effectiveXMax, nX))

                    ' FEMM: full design setup + geometry-specific X-sweep
                    ' Use effective range so FEMM coil positions match the analytical profile
                    Dim fpod As Double = GetNumericValue(designData, "FPOD")
                    Dim mgod As Double = GetNumericValue(designData, "MGOD")
                    Dim mgid As Double = GetNumericValue(designData, "MGID")
                    Dim bpod As Double = GetNumericValue(designData, "BPOD")
                    Dim vhid As Double = GetNumericValue(designData, "VHID")
                    ' When the VHID axis is enabled, the per-case value is recovered from the
                    ' summary text, whose F1 format means it comes back rounded to one decimal
                    ' place.
                    If designData.LeSweepAxisInputs.ContainsKey("VHID") AndAlso designData.LeSweepAxisInputs("VHID").EnableChk IsNot Nothing Then
                        If designData.LeSweepAxisInputs("VHID").EnableChk.IsChecked = True Then
                            Dim vhidMatch = System.Text.RegularExpressions.Regex.Match(sc.GeometrySummary, "VHID=([\d\.]+)")
                            Dim caseVhid As Double
                            If vhidMatch.Success AndAlso Double.TryParse(vhidMatch.Groups(1).Value, caseVhid) Then
                                vhid = caseVhid
                            End If
                        End If
                    End If
                    ' The voice-coil outer diameter is derived from the inner diameter plus two
                    ' wall thicknesses, for example 25.0 + 2 × 0.3 = 25.6 mm; TPSD is forced to 0
                    ' for every non-TPole case.
                    Dim design As New SpeakerDesign With {
                        .FrontplateOD = fpod, .FrontplateID = geom.FPID, .FrontplateThickness = geom.FPTH,
                        .MagnetOD = mgod, .MagnetID = mgid, .MagnetHeight = geom.MGTH,
                        .BackplateOD = bpod, .BackplateThickness = geom.BPTH,
                        .PoleOD = geom.PPOD, .PoleExtension = geom.PPEX,
                        .VentHoleID = vhid,
                        .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                        .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
                        .BackplateBumpDepth = GetNumericValue(designData, "BPBD"),
                        .TPSD = If(sc.Topology <> "TPole", 0.0, geom.TPSD),
                        .WindingHeight = geom.CoilHeight,
                        .VCID = geom.VCID, .VCOD = geom.VCID + 2.0 * geom.VCThick,
                        .Turns = geom.NTurns
                    }
                    ' The shorting-ring settings are taken from the panel after the initializer,
                    ' so any fields it sets override the ones above.
                    PopulateShortingFromPanel(design, designData)
                    ' The null-conditional chain falls back to the named material whenever the
                    ' combo is missing or has nothing selected.
                    Dim steelName As String = If(designData.LeSweepSteelCombo?.SelectedItem?.ToString(), "1006 Steel")
                    Dim magnetName As String = If(designData.LeSweepMagnetCombo?.SelectedItem?.ToString(), "C1")
                    Dim temperature As Double = 20.0
                    ' Pass Temperature from the Design Conditions tab if available
                    Dim tempBox As TextBox = TryCast(designData.Controls.GetValueOrDefault("FemmTemperature"), TextBox)
                    If tempBox IsNot Nothing AndAlso Not Double.TryParse(tempBox.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, temperature) Then temperature = 20.0
                    ' The FEMM run uses the same effective range, nX and mode as the analytical
                    ' run, so the two profiles are meant to share X positions point for point.
                    sc.FemmLe = Await System.Threading.Tasks.Task.Run(
                        Function() ComputeDesignLeX(design, steelName, magnetName, temperature, effectiveXMin, effectiveXMax, nX, testCurr, If(useAC, acFreq, 0), cts.Token))
                    ' A profile with fewer than two points counts as invalid, and such cases are
                    ' excluded from the final Done tally.
                    sc.FemmDataValid = sc.FemmLe IsNot Nothing AndAlso sc.FemmLe.Le_H IsNot Nothing AndAlso sc.FemmLe.Le_H.Length >= 2
                    sc.FemmStatus = If(sc.FemmLe Is Nothing, "No result", sc.FemmLe.DiagnosticStatus)

                    ' Metrics are computed only after both profiles and the FEMM validity flag
                    ' have been assigned.
                    ComputeLeSweepCaseMetrics(sc)

                    ' Write individual diagnostic CSV for this case
                    Try
                        ' The directory is fixed and is created if it is missing; any I/O failure
                        ' is swallowed by the surrounding Catch, so it never changes the case
                        ' status.
                        Dim diagDir = "C:\Projects\FenneLioSolution\Diagnostic Files\Le_Validation"
                        If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                        Dim g = sc.LeGeom
                        sc.RunTimeSec = (DateTime.Now - caseStart).TotalSeconds
                        ' The timestamp has one-second resolution, but the CaseID in the name
                        ' keeps files from cases finished in the same second distinct.
                        Dim diagTs = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                        Dim diagFile = System.IO.Path.Combine(diagDir, $"LeDiag_{diagTs}_{sc.CaseID}_{sc.Topology}_F{g.FPTH:F1}_M{g.MGTH:F1}_P{g.PPEX:F1}_W{g.CoilHeight:F1}_B{g.BPTH:F1}_T{g.TPSD:F1}.csv")
                        Using sw As New System.IO.StreamWriter(diagFile)
                            ' ─── Header: case identity and geometry ───
                            sw.WriteLine($"# Le(x) validation case: {sc.CaseID}, {sc.Topology}")
                            sw.WriteLine($"# Geometry: {sc.GeometrySummary}")
                            sw.WriteLine(FormattableString.Invariant($"# FPTH={g.FPTH:F2} MGTH={g.MGTH:F2} PPEX={g.PPEX:F2} BPTH={g.BPTH:F2}"))
                            sw.WriteLine(FormattableString.Invariant($"# WindH={g.CoilHeight:F2} VCID={g.VCID:F2} VCThick={g.VCThick:F3} NTurns={g.NTurns}"))
                            sw.WriteLine(FormattableString.Invariant($"# PPOD={g.PPOD:F2} FPID={g.FPID:F2}"))
                            sw.WriteLine($"# FemmStatus: {If(sc.FemmStatus, "")}")
                            sw.WriteLine($"# FemmDataValid: {sc.FemmDataValid}  RunTimeSec: {sc.RunTimeSec:F1}")
                            ' The range is recomputed from the same geometry so the header shows
                            ' it next to the requested and effective ranges.
                            Dim safeRangeDiag = ComputeSafeLeXRangeForGeom(g)
                            sw.WriteLine($"# Requested X: {xMin:F2} to {xMax:F2} mm   Effective X: {effectiveXMin:F2} to {effectiveXMax:F2} mm")
                            sw.WriteLine($"# Safe X per geom: {safeRangeDiag.Item1:F2} to {safeRangeDiag.Item2:F2} mm   Clamped: {rangeWasClamped}")
                            sw.WriteLine($"# GapCenter={g.MGTH + g.FPTH / 2:F2}  CoilHalf={g.CoilHeight / 2:F2}  BPTop=0.00  BPBot=-{g.BPTH:F2}")
                            sw.WriteLine()
                            ' ─── Le(x) table: FEMM vs analytical ───
                            sw.WriteLine("--- Le(x) comparison ---")
                            sw.WriteLine("x_mm,Le_FEMM_mH,Le_Analytical_mH,FEMM_over_Analytical,Diff_pct")
                            If sc.AnalyticalLe IsNot Nothing AndAlso sc.AnalyticalLe.X_mm IsNot Nothing AndAlso sc.AnalyticalLe.Le_H IsNot Nothing Then
                                ' The FEMM columns are filled only when the FEMM profile is valid
                                ' and has exactly as many points as the analytical one, because
                                ' index k is shared between the two arrays.
                                Dim canCompare = sc.FemmDataValid AndAlso sc.FemmLe IsNot Nothing AndAlso sc.FemmLe.Le_H IsNot Nothing AndAlso sc.FemmLe.Le_H.Length = sc.AnalyticalLe.Le_H.Length
                                For k = 0 To sc.AnalyticalLe.X_mm.Length - 1
                                    Dim x = sc.AnalyticalLe.X_mm(k)
                                    ' Le_H is in henries; multiplying by 1000 gives the mH written
                                    ' to the CSV.
                                    Dim lAna = sc.AnalyticalLe.Le_H(k) * 1000.0
                                    If canCompare Then
                                        Dim lFemm = sc.FemmLe.Le_H(k) * 1000.0
                                        ' The ratio is FEMM over analytical, but the percentage is
                                        ' relative to FEMM; FEMM 0.50 mH and analytical 0.45 mH
                                        ' give a ratio of 0.9000 and a Diff_pct of -10.00, and a
                                        ' zero denominator writes 0.
                                        Dim ratio As Double = If(lAna > 0.0, lFemm / lAna, 0.0)
                                        Dim diffPct As Double = If(lFemm > 0.0, (lAna - lFemm) / lFemm * 100.0, 0.0)
                                        ' The format +0.00;-0.00 always prints an explicit sign,
                                        ' so a positive difference shows as +5.00.
                                        sw.WriteLine(FormattableString.Invariant($"{x:F2},{lFemm:F4},{lAna:F4},{ratio:F4},{diffPct:+0.00;-0.00}"))
                                    Else
                                        ' No FEMM data — write analytical only with empty FEMM columns
                                        sw.WriteLine(FormattableString.Invariant($"{x:F2},,{lAna:F4},,"))
                                    End If
                                Next
                            End If
                            sw.WriteLine()
                            ' ─── Analytical slice permeance (one row per slice) ───
                            sw.WriteLine("--- Analytical slice permeance profile ---")
                            sw.WriteLine("# P values in nH/m (permeance per unit axial length).")
                            sw.WriteLine("# Exactly one of P_Local/P_FPFringe/P_BPFringe/P_Leak is")
                            sw.WriteLine("# nonzero per slice (single-path model).  ActiveBranch names")
                            sw.WriteLine("# the contributing physics: Local = both irons present,")
                            sw.WriteLine("# FPFringe = FP iron only (inner detour), BPFringe = pole iron")
                            sw.WriteLine("# only (outer detour), Leak = neither iron (exp. fringe decay).")
                            sw.WriteLine("z_mm,P_Local_nHm,P_FPFringe_nHm,P_BPFringe_nHm,P_Leak_nHm,P_Total_nHm,ActiveBranch")
                            If sc.AnalyticalLe IsNot Nothing AndAlso sc.AnalyticalLe.Profile IsNot Nothing Then
                                For Each s In sc.AnalyticalLe.Profile
                                    Dim activeBranch As String
                                    ' The checks run in a fixed order, so if more than one term
                                    ' were nonzero, the first one in the order Local, FPFringe,
                                    ' BPFringe, Leak would be reported; all zeros give None.
                                    If s.P_Local > 0.0 Then
                                        activeBranch = "Local"
                                    ElseIf s.P_FPFringe > 0.0 Then
                                        activeBranch = "FPFringe"
                                    ElseIf s.P_BPFringe > 0.0 Then
                                        activeBranch = "BPFringe"
                                    ElseIf s.P_Leak > 0.0 Then
                                        activeBranch = "Leak"
                                    Else
                                        activeBranch = "None"
                                    End If
                                    ' The permeances are multiplied by 1e9 to convert them to the
                                    ' nH/m stated in the header; z uses three decimals because the
                                    ' slices can be finer than the X grid.
                                    sw.WriteLine($"{s.Z_mm:F3}," & _
                                                 $"{s.P_Local * 1.0E9:F4}," & _
                                                 $"{s.P_FPFringe * 1.0E9:F4}," & _
                                                 $"{s.P_BPFringe * 1.0E9:F4}," & _
                                                 $"{s.P_Leak * 1.0E9:F4}," & _
                                                 $"{s.P_Total * 1.0E9:F4}," & _
                                                 $"{activeBranch}")
                                Next
                            End If
                        End Using
                    Catch
                        ' best-effort
                    End Try

                    ' A case without a valid FEMM profile still counts as Done; the mark shows
                    ' whether FEMM data exists.
                    sc.Status = If(Not sc.FemmDataValid, "Done (FEMM ✗)", "Done (FEMM ✓)")
                Catch caseEx As Exception
                    ' An exception in one case marks only that row as Error, and the loop
                    ' continues with the next case.
                    sc.Status = "Error"
                End Try
                ' The runtime covers the analytical run, the FEMM run and the CSV write, and it is
                ' measured with wall-clock DateTime.Now.
                sc.RunTimeSec = (DateTime.Now - caseStart).TotalSeconds
                UpdateLeSweepCaseRow(designData, tbl, ci, sc)
                designData.LeSweepProgressBar.Value = ci + 1
            Next

            If cts.Token.IsCancellationRequested Then
                ' The progress value is used as the count of completed cases and is capped at the
                ' case count for the message.
                designData.LeSweepStatusLabel.Text = $"Cancelled at case {Math.Min(designData.LeSweepProgressBar.Value, cases.Count)}/{cases.Count}"
            Else
                ' Only cases with a valid FEMM profile are counted as OK, so skipped and errored
                ' cases lower nOk.
                Dim nOk = cases.Where(Function(c) c.FemmDataValid).Count()
                designData.LeSweepStatusLabel.Text = $"Done — {nOk}/{cases.Count} cases"
            End If
        Catch ex As Exception
            ' Failures outside the per-case Try land here, such as an axis key missing from
            ' LeSweepAxisInputs while the matrix is being built.
            designData.LeSweepStatusLabel.Text = $"Error: {ex.Message}"
        Finally
            ' The buttons are restored on every exit path, including cancellation and errors.
            designData.LeSweepRunButton.IsEnabled = True
            designData.LeSweepCancelButton.IsEnabled = False
        End Try
    End Function
    ''' <summary>
    ''' FEMM Le(x) of a pancake design over nX positions from xMin to xMax (SolveLeXSweep_Pancake): at
    ''' f = 0 the incremental Le from the test current and twice it, at f > 0 the AC Le with the design's
    ''' shorting rings. Cancelling the token stops the FEMM run.
    ''' </summary>
    Private Function ComputeDesignLeX(design As SpeakerDesign, steelName As String, magnetName As String, temperature As Double,
                                      xMin As Double, xMax As Double, nX As Integer, current_A As Double, freq_Hz As Double,
                                      token As System.Threading.CancellationToken) As Calculations.LeResult
        Dim xs = Enumerable.Range(0, nX).Select(Function(k) If(nX > 1, xMin + k * (xMax - xMin) / (nX - 1), xMin)).ToList()
        Using token.Register(AddressOf Calculations.FEMM.FemmInterface.CancelLxFISweep)
            Return Calculations.FEMM.FemmInterface.SolveLeXSweep_Pancake(design, steelName, magnetName, temperature, _bhRepo, xs, current_A, freq_Hz)
        End Using
    End Function

End Class
