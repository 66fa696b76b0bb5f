Imports System.Globalization
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports FenneLio.Data
Imports ZenbeDor.Models
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' LE-Jig-3 closed-matrix frequency sweep. Enumerates every
    ''' topology × FPTH × BPTH × MGTH × PPEX × VHID × WindingH × VCT × TPSD
    ''' combination (other dimensions are held at their Initial value),
    ''' shows the cost estimate, asks to launch, then runs one FEMM AC
    ''' frequency sweep per case writing per-case CSVs to
    ''' %TEMP%\SpeaDFEMM\LeMatrixFreq_&lt;timestamp&gt;_&lt;caseid&gt;.csv.
    ''' </summary>
    Private Async Function RunLeMatrixFreqSweepAsync(designData As DesignTabData) As Task
        ' The token from this source is checked only at the top of each case, so cancelling never
        ' interrupts a running FEMM solve. The case in progress finishes and writes its files, and
        ' the remaining cases are skipped.
        Dim sweepCts As New System.Threading.CancellationTokenSource()
        designData.LeSweepCancelSource = sweepCts

        Try
            designData.LeSweepCancelButton.IsEnabled = True
            designData.LeSweepStatusLabel.Text = "Matrix freq sweep — expanding cases…"

            ' --- Resolve the topology axis: ticked boxes, or just "Standard" if none ticked ---
            Dim selectedTopologies As New List(Of String)
            ' IsChecked is a nullable Boolean, so comparing it with True treats an indeterminate
            ' (Nothing) state as unticked.
            If designData.LeSweepTopologyStd IsNot Nothing AndAlso designData.LeSweepTopologyStd.IsChecked = True Then selectedTopologies.Add("Standard")
            If designData.LeSweepTopologyTPole IsNot Nothing AndAlso designData.LeSweepTopologyTPole.IsChecked = True Then selectedTopologies.Add("TPole")
            ' An empty topology list would produce no cases at all, so "Standard" is always swept
            ' when nothing is ticked.
            If selectedTopologies.Count = 0 Then selectedTopologies.Add("Standard")

            ' --- Collect Initial values for the held axes (FPID, VCID, PPOD, FPOD, MGOD, MGID, BPOD, BPBD, PVnum, PVdia) ---
            Dim initFpid = GetNumericValue(designData, "FPID")
            Dim initVcid = GetNumericValue(designData, "VCID")
            Dim initPpod = GetNumericValue(designData, "PPOD")
            Dim initFpod = GetNumericValue(designData, "FPOD")
            Dim initMgod = GetNumericValue(designData, "MGOD")
            Dim initMgid = GetNumericValue(designData, "MGID")
            Dim initBpod = GetNumericValue(designData, "BPOD")
            GetNumericValue(designData, "TPSD")
            Dim initBpbd = GetNumericValue(designData, "BPBD")
            Dim initPvDia = GetNumericValue(designData, "PVDIA")
            ' CInt rounds to the nearest whole number, with halves going to the even neighbour. A
            ' perimeter vent count of 5.5 becomes 6 and 4.5 becomes 4.
            Dim initPvNum = CInt(GetNumericValue(designData, "PVNUM"))

            Dim CoilTurns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                ' This TryParse uses the current culture, unlike the invariant-culture parses
                ' below. If the label text cannot be parsed, TryParse sets CoilTurns to 0, so
                ' every case is built with zero turns.
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, CoilTurns)
            End If
            ' Turns are shared by every case and are not a swept axis. CInt rounds, so 120.5 turns
            ' becomes 120 and 121.5 becomes 122.
            Dim NTurns = CInt(CoilTurns)


            ' The null-conditional chain falls back to the literal material names when the combo
            ' box or its selection is missing.
            Dim currentSteel As String = If(designData.LeSweepSteelCombo?.SelectedItem?.ToString(), "1006 Steel")
            Dim currentMagnet As String = If(designData.LeSweepMagnetCombo?.SelectedItem?.ToString(), "C1")

            Dim currentTemp As Double = 20
            Dim femmTempBox = TryCast(designData.Controls.GetValueOrDefault("FemmTemperature"), TextBox)
            If femmTempBox IsNot Nothing Then
                ' Text that does not parse keeps the 20 default.
                If Not Double.TryParse(femmTempBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, currentTemp) Then currentTemp = 20
            End If

            ' Test current for the freq sweep: defaults to 1 A, can be changed in LeSweepTestCurrBox.
            Dim currentI_A As Double = 1.0
            If designData.LeSweepTestCurrBox IsNot Nothing Then
                Double.TryParse(designData.LeSweepTestCurrBox.Text, NumberStyles.Float,
                                CultureInfo.InvariantCulture, currentI_A)
                ' A failed parse leaves 0, and a negative or zero entry is also rejected, so the
                ' test current falls back to 1 A in all these cases.
                If currentI_A <= 0.0 Then currentI_A = 1.0
            End If

            ' --- Per-axis sweep values ---
            Dim sweepFPTH = designData.LeSweepAxisInputs("FPTH").Values(designData)
            Dim sweepBPTH = designData.LeSweepAxisInputs("BPTH").Values(designData)
            Dim sweepMGTH = designData.LeSweepAxisInputs("MGTH").Values(designData)
            Dim sweepPPEX = designData.LeSweepAxisInputs("PPEX").Values(designData)
            Dim sweepVHID = designData.LeSweepAxisInputs("VHID").Values(designData)
            Dim sweepWindH = designData.LeSweepAxisInputs("WindH").Values(designData)
            Dim sweepVCThick = designData.LeSweepAxisInputs("VCThick").Values(designData)
            Dim sweepTPSD = designData.LeSweepAxisInputs("TPSD").Values(designData)

            ' --- Build matrix freq sweep cases ---
            Dim allLeSweepCases As New List(Of LeSweepCase)()
            Dim caseVentHoleIDs As New List(Of Double)()
            ' caseIndex runs from 1 across the whole matrix, so case IDs are unique even between
            ' topologies.
            Dim caseIndex As Integer = 0
            For Each topology In selectedTopologies
                For Each FPTH In sweepFPTH
                    For Each BPTH In sweepBPTH
                        For Each MGTH In sweepMGTH
                            For Each PPEX In sweepPPEX
                                For Each VHID In sweepVHID
                                    For Each WindH In sweepWindH
                                        For Each VCThick In sweepVCThick
                                            For Each TPSD In sweepTPSD
                                                ' The case count is topologies × FPTH × BPTH × MGTH
                                                ' × PPEX × VHID × WindH × VCThick × TPSD. For
                                                ' example, 2 topologies × 3 FPTH × 2 MGTH with every
                                                ' other axis single gives 12 cases, F0001 to F0012.
                                                caseIndex += 1
                                                Dim g As New LeGeometry
                                                g.PPOD = initPpod
                                                g.FPID = initFpid
                                                g.FPTH = FPTH
                                                g.PPEX = PPEX
                                                g.MGTH = MGTH
                                                g.BPTH = BPTH
                                                g.VCID = initVcid
                                                g.VCThick = VCThick
                                                g.CoilHeight = WindH
                                                g.NTurns = NTurns
                                                g.Topology = topology
                                                g.TPSD = TPSD
                                                ' "F{0:0000}" pads to four digits: case 12 becomes
                                                ' F0012, and case 10000 widens to F10000.
                                                caseVentHoleIDs.Add(VHID)
                                                allLeSweepCases.Add(New LeSweepCase With {
                                                    .CaseID = String.Format("F{0:0000}", caseIndex),
                                                    .Topology = topology,
                                                    .LeGeom = g,
                                                    .Status = "Pending",
                                                    .GeometrySummary = String.Format("{0} FPTH={1:F1} BPTH={2:F1} MGTH={3:F1} PPEX={4:F1} VHID={5:F1} WH={6:F1} VCT={7:F2} TPSD={8:F1}", topology, FPTH, BPTH, MGTH, PPEX, VHID, WindH, VCThick, TPSD)
                                                })
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next
                Next
            Next

            ' ============================================================
            ' ETA estimate
            ' ============================================================
            Dim userSecPerCase As Double = 0
            ' With no text box, u is Nothing and TryParse simply returns False, leaving
            ' userSecPerCase at 0, which selects the geometry estimate.
            Try
                Dim u = designData.LeSweepSecPerSolveBx?.Text
                Double.TryParse(u, NumberStyles.Float, CultureInfo.InvariantCulture, userSecPerCase)
            Catch
            End Try
            ' A user rate replaces the per-geometry estimate only when it is positive and more
            ' than 0.01 away from 4.0. Entering 4.0, 0 or unparsable text falls through to the
            ' summed estimate.
            Dim useUserRate As Boolean = userSecPerCase > 0 AndAlso Math.Abs(userSecPerCase - 4.0) > 0.01

            Dim totalEstSec As Double = 0
            If useUserRate Then
                ' The rate is per solve, and each case solves 25 frequency points. For example, 40
                ' cases at 6 s gives 40 × 6 × 25 = 6000 s, which is 100 min.
                totalEstSec = allLeSweepCases.Count * userSecPerCase * 25.0
            Else
                For Each cs In allLeSweepCases
                    ' The estimate depends only on topology, FPTH, MGTH and PPEX. Cases that
                    ' differ on the other axes get the same per-case time.
                    totalEstSec += EstimateMatrixFreqCaseSec(cs.Topology, cs.LeGeom.FPTH, cs.LeGeom.MGTH, cs.LeGeom.PPEX)
                Next
            End If
            ' Math.Max guards the division when the matrix is empty, giving an average of 0
            ' instead of NaN.
            Dim estPerCaseSec As Double = totalEstSec / Math.Max(allLeSweepCases.Count, 1)
            Dim totalMin = totalEstSec / 60.0
            Dim finishAt = DateTime.Now.AddSeconds(totalEstSec)
            Dim rateSource As String
            If useUserRate Then
                rateSource = $"  Source: user-supplied {userSecPerCase:F1} sec/solve × 25"
            Else
                rateSource = "  Source: geometry fit (2026-05-20/23 data)"
            End If
            Dim topologiesUsed = String.Join(", ", selectedTopologies)
            Dim ConfirmSweep = MessageBox.Show(
                $"Matrix freq sweep:{vbCrLf}{vbCrLf}" &
                $"  Cases: {allLeSweepCases.Count}{vbCrLf}" &
                $"  Avg per case: {estPerCaseSec / 60.0:F1} min{vbCrLf}" &
                $"  Estimated total: {totalMin:F0} min ({totalMin / 60.0:F1} hr){vbCrLf}" &
                $"  Estimated finish: {finishAt:yyyy-MM-dd HH:mm}{vbCrLf}" &
                $"{rateSource}{vbCrLf}" &
                $"  Per-case CSV written to %TEMP%\SpeaDFEMM\{vbCrLf}{vbCrLf}" &
                $"Each case is an AC freq sweep (25 log-spaced pts, 10 Hz - 10 kHz, σ ON, I={currentI_A:F2} A).{vbCrLf}" &
                $"Topologies: {topologiesUsed}{vbCrLf}{vbCrLf}Launch?",
                "Matrix Freq Sweep",
                MessageBoxButton.OKCancel,
                MessageBoxImage.Question)
            ' Exit Try leaves the outer Try block without creating any files. The Finally block
            ' still runs, so the cancel button is disabled again.
            If ConfirmSweep <> MessageBoxResult.OK Then
                designData.LeSweepStatusLabel.Text = "Matrix freq sweep — cancelled before launch."
                Exit Try
            End If

            designData.LeSweepProgressBar.Maximum = allLeSweepCases.Count
            designData.LeSweepProgressBar.Value = 0

            ' One stamp, with one-second resolution, is shared by the index file and every
            ' per-case file, which ties them together as one session.
            Dim leSessionStamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim leSessionDir = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            ' CreateDirectory does nothing if the folder already exists.
            IO.Directory.CreateDirectory(leSessionDir)
            Dim indexCsvPath As String = IO.Path.Combine(leSessionDir, $"LeMatrixFreq_Index_{leSessionStamp}.csv")
            ' The index is created, or overwritten, with its header before any case runs. Each
            ' finished case then appends one row, so a crash part-way still leaves the rows
            ' written so far.
            Using writer As New IO.StreamWriter(indexCsvPath, False)
                writer.WriteLine($"# Matrix freq sweep launched {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
                writer.WriteLine($"# Cases: {allLeSweepCases.Count}, I_test={currentI_A:F3} A, freq range 10-10000 Hz log 25 pts")
                writer.WriteLine("CaseID,Topology,Geometry,CsvPath,Status,ElapsedSec,Started,Finished")
            End Using

            Dim sweepStartTime = DateTime.Now
            For i As Integer = 0 To allLeSweepCases.Count - 1
                If sweepCts.Token.IsCancellationRequested Then Exit For

                Dim cs = allLeSweepCases(i)
                cs.Status = "Running"
                ' Awaiting Task.Run below resumes on the WPF UI thread, so setting labels and the
                ' progress bar directly inside the loop is permitted.
                designData.LeSweepStatusLabel.Text = $"Matrix freq {i + 1}/{allLeSweepCases.Count}  —  {cs.GeometrySummary}"
                designData.LeSweepProgressBar.Value = i

                Dim caseStartTime = DateTime.Now

                ' This per-case Try means one failing case is marked Error and the loop continues
                ' with the next case.
                Try
                    ' Build the case's SpeakerDesign
                    Dim leDesign As New SpeakerDesign() With {
                        .FrontplateOD = initFpod,
                        .FrontplateID = initFpid,
                        .FrontplateThickness = cs.LeGeom.FPTH,
                        .MagnetOD = initMgod,
                        .MagnetID = initMgid,
                        .MagnetHeight = cs.LeGeom.MGTH,
                        .BackplateOD = initBpod,
                        .BackplateThickness = cs.LeGeom.BPTH,
                        .PoleOD = initPpod,
                        .PoleExtension = cs.LeGeom.PPEX,
                        .VentHoleID = caseVentHoleIDs(i),
                        .PerimeterVentDiameter = initPvDia,
                        .PerimeterVentCount = initPvNum,
                        .BackplateBumpDepth = initBpbd,
                        .TPSD = If(cs.Topology = "TPole", cs.LeGeom.TPSD, 0.0),
                        .WindingHeight = cs.LeGeom.CoilHeight,
                        .VCID = initVcid,
                        .VCOD = initVcid + 2 * cs.LeGeom.VCThick,
                        .Turns = cs.LeGeom.NTurns
                    }
                    ' Shorting-ring settings come from the panel after the object initialiser, so
                    ' they are applied on top of the swept geometry.
                    PopulateShortingFromPanel(leDesign, designData)

                    Dim VoiceCoilOD As Double = 0
                    If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                        Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, VoiceCoilOD)
                    End If
                    ' VCOD was set from VCID + 2 × VCThick, for example 25 + 2 × 0.15 = 25.3. A
                    ' parsed VoiceCoilOD label above VCID replaces that value when VCThick is not swept.
                    If VoiceCoilOD > leDesign.VCID AndAlso sweepVCThick.Count() <= 1 Then
                        leDesign.VCOD = VoiceCoilOD
                    End If

                    ' Build the 25-point log-spaced freq list (10 Hz to 10 kHz)
                    Dim freqListHz As New List(Of Double)
                    Dim nPts As Integer = 25
                    Dim fMin As Double = 10.0
                    Dim fMax As Double = 10000.0
                    For k As Integer = 0 To nPts - 1
                        ' Visual Basic's "/" operator is floating-point division, so frac steps
                        ' evenly from 0 to 1 rather than truncating to 0. The frequency is 10 ×
                        ' 1000^(k/24): k=0 gives 10 Hz, k=12 gives about 316.2 Hz, and k=24 gives
                        ' 10 kHz.
                        Dim frac As Double = k / (nPts - 1)
                        freqListHz.Add(fMin * Math.Pow(fMax / fMin, frac))
                    Next

                    ' Run the FEMM freq sweep
                    Dim sweepResult As FemmInterface.LeFreqSweepResult = Await Task.Run(Function() FemmInterface.SolveLeFrequencySweepAtXZero(New LeSweepSetup With {.Design = leDesign, .SteelGrade = currentSteel, .MagnetGrade = currentMagnet, .TemperatureC = currentTemp}, freqListHz, currentI_A))

                    ' Elapsed time covers the solve only, because it is measured before the CSV
                    ' writes.
                    Dim elapsedSec As Double = (DateTime.Now - caseStartTime).TotalSeconds

                    ' Per-case CSV
                    Dim sanitisedTag As String = $"{cs.CaseID}_{cs.Topology}_F{cs.LeGeom.FPTH:F0}_B{cs.LeGeom.BPTH:F0}_M{cs.LeGeom.MGTH:F0}_P{cs.LeGeom.PPEX:F0}_T{cs.LeGeom.TPSD:F0}".Replace(" ", "")
                    Dim perCaseCsv = IO.Path.Combine(leSessionDir, $"LeMatrixFreq_{leSessionStamp}_{sanitisedTag}.csv")
                    ' A failed per-case write is not fatal. The path is replaced by a marker so
                    ' the index row records the failure.
                    Try
                        Using fw As New IO.StreamWriter(perCaseCsv, False)
                            fw.WriteLine($"# Case {cs.CaseID}: {cs.GeometrySummary}")
                            fw.WriteLine($"# Steel={currentSteel}  Magnet={currentMagnet}  Temp={currentTemp:F1}  I={currentI_A:F3} A")
                            fw.WriteLine($"# Elapsed: {elapsedSec:F1} sec   Status: {sweepResult.DiagnosticStatus}")
                            fw.WriteLine("f_Hz,L_eff_mH,R_L_ohm,Re_lambda_Wb,Im_lambda_Wb,Re_I_A,Im_I_A,Re_V_V,Im_V_V")
                            If sweepResult IsNot Nothing AndAlso sweepResult.Points IsNot Nothing Then
                                For Each pt In sweepResult.Points
                                    ' L_eff is stored in henries and written in millihenries, so
                                    ' 0.00123 H is written as 1.230000. The complex flux linkage,
                                    ' current and voltage are written in scientific notation.
                                    fw.WriteLine(FormattableString.Invariant($"{pt.Frequency_Hz:F3},{pt.L_eff_H * 1000.0:F6},{pt.R_L_ohm:F6},{pt.Re_Lambda:E6},{pt.Im_Lambda:E6},{pt.Re_Current:E6},{pt.Im_Current:E6},{pt.Re_Voltage:E6},{pt.Im_Voltage:E6}"))
                                Next
                            End If
                        End Using
                    Catch
                        perCaseCsv = "(CSV write failed)"
                    End Try

                    ' Update case record
                    cs.RunTimeSec = elapsedSec
                    cs.FemmStatus = sweepResult.DiagnosticStatus
                    ' A case counts as valid only if the solver reports success and returns at
                    ' least two points. A single-point result is marked Error.
                    cs.FemmDataValid = sweepResult.Success AndAlso sweepResult.Points IsNot Nothing AndAlso sweepResult.Points.Count > 1
                    cs.Status = If(cs.FemmDataValid, "Done", "Error")

                    ' Index CSV row
                    Try
                        Using fw As New IO.StreamWriter(indexCsvPath, True)
                            ' Commas and line breaks are replaced with spaces so the status stays
                            ' inside one field of one index row.
                            Dim safeStatus As String = If(cs.FemmStatus, "").Replace(",", " ").Replace(vbCr, " ").Replace(vbLf, " ")
                            Dim safeSummary As String = If(cs.GeometrySummary, "").Replace(",", " ")
                            ' The Started and Finished times hold only the time of day, so sweeps
                            ' that run past midnight must be read alongside the launch line in the
                            ' header.
                            fw.WriteLine($"{cs.CaseID},{cs.Topology},{safeSummary},{perCaseCsv},{safeStatus},{elapsedSec:F1},{caseStartTime:HH:mm:ss},{DateTime.Now:HH:mm:ss}")
                        End Using
                    Catch
                    End Try

                Catch ex As Exception
                    ' A case that throws gets its status here, but no index row is appended for
                    ' it, because the append happens only on the normal path.
                    cs.Status = "Error"
                    cs.FemmStatus = $"Exception: {ex.Message}"
                End Try

                ' The progress bar advances whether the case succeeded or failed, so Value equals
                ' the number of cases attempted.
                designData.LeSweepProgressBar.Value = i + 1
            Next

            ' Total elapsed time covers the whole loop, including CSV writes and any cases cut
            ' short by cancellation.
            Dim totalElapsedMin = (DateTime.Now - sweepStartTime).TotalMinutes
            Dim doneCount As Integer = 0
            ' Only "Done" cases are counted. Cases skipped by cancellation stay "Pending" and
            ' count toward the total but not the OK figure.
            For Each cs In allLeSweepCases
                If cs.Status = "Done" Then doneCount += 1
            Next
            designData.LeSweepStatusLabel.Text = $"Matrix freq sweep complete: {doneCount}/{allLeSweepCases.Count} OK, {totalElapsedMin:F1} min. Index: {IO.Path.GetFileName(indexCsvPath)}"

        Catch ex As Exception
            ' This handler catches failures outside the per-case Try, such as a missing axis key
            ' or an index header that cannot be created.
            designData.LeSweepStatusLabel.Text = $"Matrix freq sweep error: {ex.Message}"
            MessageBox.Show($"Matrix freq sweep failed: {ex.Message}", "Matrix Freq Sweep",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' This Finally block runs on every exit path, including cancellation before launch, so
            ' the cancel button and the stored source never outlive the sweep.
            designData.LeSweepCancelButton.IsEnabled = False
            designData.LeSweepCancelSource = Nothing
        End Try
    End Function



End Class
