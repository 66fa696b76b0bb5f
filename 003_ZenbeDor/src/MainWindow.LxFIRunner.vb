Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports FenneLio.Data
Imports ZenbeDor.Calculations.FEMM
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

#Region "L(x,F,I) interactive runner"

    ''' <summary>
    ''' Both methods run voice-coil L and R field simulations over coil position, frequency and
    ''' current, then publish the points to a status label, a data grid and caller-owned lists. They
    ''' parse the text inputs the same way, pick C-Yoke or the other topologies from the design's
    ''' MotorGeometry combo, build the solver input and await the FEMM computation on a background
    ''' task. The matrix runner loops over cap and ring cases, changing the cap diameter for each,
    ''' and appends each case to a timestamped CSV. The sweep runner does one design with a progress
    ''' timer. Both fill lastStatusLines and lastRows, which the caller reads after the await.
    ''' </summary>
    Private Async Function RunLxFIMatrixAsync(designData As DesignTabData, cases As List(Of LxFIMatrixCase), steelName As String, magnetName As String, pmOn As Boolean, xMinTxt As String, xMaxTxt As String, xPtsTxt As String, fListTxt As String, iListTxt As String, statusLbl As TextBlock, grid As DataGrid, lastStatusLines As List(Of String), lastRows As List(Of LxFIRow)) As Task
        Try
            Dim xMin As Double, xMax As Double, xPts As Integer
            ' Invariant culture means "-2.5" parses the same on every locale. xPts must be at
            ' least 1, but xMin is not required to be below xMax here.
            If Not Double.TryParse(xMinTxt.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, xMin) _
            OrElse Not Double.TryParse(xMaxTxt.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, xMax) _
            OrElse Not Integer.TryParse(xPtsTxt.Trim(), xPts) OrElse xPts < 1 Then
                statusLbl.Text = "Invalid x range" : Exit Function
            End If
            Dim fValues = ParseDoubleList(fListTxt), iValues = ParseDoubleList(iListTxt)
            If fValues.Count = 0 Then statusLbl.Text = "F list empty / unparseable" : Exit Function
            If iValues.Count = 0 Then statusLbl.Text = "I list empty / unparseable" : Exit Function
            ' An unset geometry combo counts as Standard, so only the exact strings "CYoke" and
            ' "TPole" select the other solver paths.
            Dim topology = GetComboValue(designData, "MotorGeometry") : If String.IsNullOrEmpty(topology) Then topology = "Standard"
            Dim isCYoke = (topology = "CYoke")
            ' Any case naming a T-Pole material rejects the whole matrix unless the topology is
            ' TPole. This check runs before any directory or CSV is touched.
            If cases.Any(Function(c) Not String.IsNullOrEmpty(c.TPoleMat)) AndAlso topology <> "TPole" Then
                statusLbl.Text = "T-Pole ring matrix requires T-Pole topology on Initial Design" : Exit Function
            End If
            ' The second arguments (6.0 for steel, 0.0 for magnet) go to the repository with each
            ' name. The resulting conductivities are written into the CSV header and passed
            ' unchanged to every case.
            Dim steelConductivity = _shortingMatRepo.GetSteelConductivity_MSm(steelName, 6.0)
            Dim magnetConductivity = _shortingMatRepo.GetMagnetConductivity_MSm(magnetName, 0.0)
            ' The design's applied cap reduction counts only when its AppliedCapTarget equals this
            ' topology's target ("FPOD" for C-Yoke, "PPOD" otherwise). Otherwise it is 0.
            Dim capTarget = If(isCYoke, "FPOD", "PPOD"), appliedCapReduction = If(designData.AppliedCapTarget = capTarget, designData.AppliedCapReduction, 0.0)
            Dim diagDir = "C:\Projects\FenneLioSolution\Diagnostic Files" : If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
            ' The seconds-resolution timestamp gives each run its own file. AppendAllText creates
            ' it on first write.
            Dim csvPath = Path.Combine(diagDir, $"LxFI_Matrix_{DateTime.Now:yyyyMMdd_HHmmss}.csv")
            File.AppendAllText(csvPath, $"# L(x,F,I) matrix — topology={topology} steel={steelName} magnet={magnetName} PM={pmOn} steelSigma={steelConductivity} magnetSigma={magnetConductivity}{Environment.NewLine}") : File.AppendAllText(csvPath, $"case,cap_thk_mm,cap_hgt_mm,ring_mat,ring_thk_mm,tpole_mat,x_mm,f_Hz,i_A,L_mH,R_ohm{Environment.NewLine}")
            ' Results from any earlier run are dropped before the first case, and n counts cases
            ' from 1 for the status text.
            lastStatusLines.Clear() : lastRows.Clear() : grid.ItemsSource = Nothing : Dim n = 0
            For Each cCase In cases
                n += 1
                Dim matConfig = MakeLxFIMatrixShortingConfig(cCase)
                Dim res As FemmInterface.LxFIResult = Nothing : Dim note As String = ""
                If isCYoke Then
                    ' The diameter gets the applied reduction added and twice the case's cap
                    ' thickness removed. For example, TopDiskOD 50, reduction 1.0 and CapThk 0.5
                    ' give 50 + 1 − 1 = 50.
                    Dim inp = BuildLxFICYokeInput(designData) : inp.TopDiskOD = inp.TopDiskOD + appliedCapReduction - 2.0 * cCase.CapThk
                    Dim opens As Double, gateLen As Double, gateWid As Double, gateDepth As Double : GetLxFICoilParams(designData, opens, gateLen, gateWid, gateDepth)
                    Dim safe = FemmLuaBuilder_CYoke.ComputeSafeLeXRange(New FemmLuaBuilder_CYoke.DerivedGeometry(inp), gateWid)
                    ' The requested range is intersected with the gate-dependent safe range. With
                    ' a request of −5..5 and a safe range of −3.2..6, the case runs −3.2..5 and
                    ' the note reads [-3.20,5.00].
                    Dim xLo As Double = Math.Max(xMin, safe.Item1), xHi As Double = Math.Min(xMax, safe.Item2)
                    ' An empty intersection skips only this case, with a status line, rather than
                    ' ending the matrix.
                    If xHi < xLo Then lastStatusLines.Add($"# case {cCase.Tag}: no valid x range — skipped") : Continue For
                    ' The 0.0001 tolerance stops floating-point noise from flagging an unclamped
                    ' range as clamped.
                    If xLo > xMin + 0.0001 OrElse xHi < xMax - 0.0001 Then note = $" (x clamped [{xLo:F2},{xHi:F2}])"
                    Dim xList = BuildLinearList(xLo, xHi, xPts)
                    ' Solve count is the product of the three list lengths, for example 11 × 3 × 2
                    ' = 66.
                    statusLbl.Text = $"Case {n}/{cases.Count}: {cCase.Tag} — {xList.Count * fValues.Count * iValues.Count} solves…{note}"
                    ' The solve runs off the UI thread. After Await the code resumes on the
                    ' dispatcher, so the label and grid updates below are on the UI thread.
                    res = Await Task.Run(Function() FemmInterface.ComputeLxFIMatrixCYoke(inp, xList, fValues, iValues, matConfig, steelConductivity, magnetConductivity, gateLen, gateWid, openings:=opens, setProgress:=Nothing, isCancelled:=Nothing, turns:=gateDepth, steelName:=steelName, magnetName:=magnetName, pmOn:=pmOn))
                Else
                    ' Non-C-Yoke cases get no safe-range clamp. The cap change is applied to
                    ' PoleOD by the same formula.
                    Dim inp = BuildLxFICaseDesign(designData, topology = "TPole") : inp.PoleOD = inp.PoleOD + appliedCapReduction - 2.0 * cCase.CapThk
                    Dim xList = BuildLinearList(xMin, xMax, xPts)
                    statusLbl.Text = $"Case {n}/{cases.Count}: {cCase.Tag} — {xList.Count * fValues.Count * iValues.Count} solves…"
                    res = Await Task.Run(Function() FemmInterface.ComputeLxFIMatrix(inp, xList, fValues, iValues, matConfig, steelConductivity, magnetConductivity, setProgress:=Nothing, isCancelled:=Nothing, steelName:=steelName, magnetName:=magnetName, pmOn:=pmOn))
                End If
                ' A Nothing result drops the case without any status line or CSV rows.
                If res Is Nothing Then Continue For
                lastStatusLines.Add($"# ── case {cCase.Tag} ──") : lastStatusLines.AddRange(res.StatusLines)
                Dim sb As New System.Text.StringBuilder()
                For Each pt In res.Points
                    ' The solver reports henries, and rows store millihenries.
                    lastRows.Add(New LxFIRow With {.CaseTag = cCase.Tag, .X_mm = pt.X_mm, .F_Hz = pt.Freq_Hz, .I_A = pt.I_A, .L_mH = pt.L_H * 1000.0, .R_ohm = pt.R_ohm})
                    ' Invariant formatting keeps decimal commas out of the comma-separated
                    ' columns.
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10}", cCase.Tag, cCase.CapThk, cCase.CapHgt, cCase.RingMat, cCase.RingThk, cCase.TPoleMat, pt.X_mm, pt.Freq_Hz, pt.I_A, pt.L_H * 1000.0, pt.R_ohm))
                Next
                ' Each case is written as soon as it finishes, so a later exception still leaves
                ' the earlier cases in the CSV.
                File.AppendAllText(csvPath, sb.ToString())
                ' Clearing ItemsSource forces a refresh. ToList gives the grid a snapshot, so
                ' later Adds to lastRows don't reach the bound list.
                grid.ItemsSource = Nothing : grid.ItemsSource = lastRows.ToList()
                ' A CANCELLED status ends the whole matrix but keeps the rows and CSV lines of
                ' this and earlier cases.
                If res.DiagnosticStatus.StartsWith("CANCELLED") Then statusLbl.Text = $"CANCELLED at case {n}/{cases.Count} — {lastRows.Count} rows kept. CSV: {csvPath}" : Exit Function
                ' A failed case keeps whatever points it returned, and the loop continues with the
                ' next case.
                If Not res.Success Then lastStatusLines.Add($"# case {cCase.Tag} FAILED: {res.DiagnosticStatus}")
            Next
            statusLbl.Text = $"Matrix complete: {cases.Count} cases, {lastRows.Count} rows. CSV: {csvPath}"
        Catch ex As Exception
            ' Rows and CSV content gathered before the exception stay in place.
            statusLbl.Text = $"Matrix failed: {ex.Message}"
        End Try
    End Function

    Private Async Function RunLxFISweepAsync(designData As DesignTabData, steelName As String, magnetName As String, pmOn As Boolean, includeShorting As Boolean,
                                             xMinTxt As String, xMaxTxt As String, xPtsTxt As String, fListTxt As String, iListTxt As String,
                                             statusLbl As TextBlock, grid As DataGrid, lastStatusLines As List(Of String), lastRows As List(Of LxFIRow)) As Task
        ' Declared outside Try so Finally can stop it on every exit path, including exceptions.
        Dim lxfiTimer As DispatcherTimer = Nothing
        Try
            Dim xMin As Double, xMax As Double, xPts As Integer
            If Not Double.TryParse(xMinTxt.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, xMin) _
            OrElse Not Double.TryParse(xMaxTxt.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, xMax) _
            OrElse Not Integer.TryParse(xPtsTxt.Trim(), xPts) OrElse xPts < 1 Then
                statusLbl.Text = "Invalid x range" : Exit Function
            End If
            Dim fValues = ParseDoubleList(fListTxt), iValues = ParseDoubleList(iListTxt)
            If fValues.Count = 0 Then statusLbl.Text = "F list empty / unparseable" : Exit Function
            If iValues.Count = 0 Then statusLbl.Text = "I list empty / unparseable" : Exit Function
            Dim topology = GetComboValue(designData, "MotorGeometry") : If String.IsNullOrEmpty(topology) Then topology = "Standard"
            Dim clampNote As String = ""
            Dim xList As New List(Of Double)()
            ' includeShorting decides the shorting configuration here, instead of per-case
            ' settings.
            Dim matConfig = BuildLxFIShortingConfig(designData, includeShorting)
            Dim steelConductivity = _shortingMatRepo.GetSteelConductivity_MSm(steelName, 6.0)
            Dim magnetConductivity = _shortingMatRepo.GetMagnetConductivity_MSm(magnetName, 0.0)
            Dim result As FemmInterface.LxFIResult = Nothing
            If topology = "CYoke" Then
                Dim inp = BuildLxFICYokeInput(designData)
                Dim opens As Double, gateLen As Double, gateWid As Double, gateDepth As Double
                GetLxFICoilParams(designData, opens, gateLen, gateWid, gateDepth)
                ' Clamp to CYoke-valid x for this gate + coil.
                Dim xSafe = FemmLuaBuilder_CYoke.ComputeSafeLeXRange(New FemmLuaBuilder_CYoke.DerivedGeometry(inp), gateWid)
                Dim xMinEff As Double = Math.Max(xMin, xSafe.Item1)
                Dim xMaxEff As Double = Math.Min(xMax, xSafe.Item2)
                ' The note is built before the emptiness check but is shown only if the run
                ' proceeds.
                If xMinEff > xMin + 0.0001 OrElse xMaxEff < xMax - 0.0001 Then clampNote = $" (x clamped to safe [{xMinEff:F2}, {xMaxEff:F2}])"
                ' Unlike the matrix, an empty safe range aborts the sweep outright.
                If xMaxEff < xMinEff Then statusLbl.Text = "No valid x range for this C-Yoke geometry/coil" : Exit Function
                xList = BuildLinearList(xMinEff, xMaxEff, xPts)
                Dim total = xList.Count * fValues.Count * iValues.Count
                statusLbl.Text = $"Running C-Yoke L(x,F,I): {total} solves…{clampNote}"
                ' The timer gets the status file name, the expected solve count and the " L="
                ' marker to report progress while the background solve runs.
                lxfiTimer = StartFemmProgressTimer(statusLbl, "LxFIStatus.txt", total, {" L="}, $"C-Yoke L(x,F,I){clampNote}")
                ' The background lambda captures these locals instead of the originals.
                Dim snapGateLen = gateLen, snapGateWid = gateWid, snapOpens = opens, snapTurns = gateDepth, snapMat = matConfig, snapSteel = steelConductivity, snapMagnet = magnetConductivity
                result = Await Task.Run(Function() FemmInterface.ComputeLxFIMatrixCYoke(inp, xList, fValues, iValues, snapMat, snapSteel, snapMagnet, snapGateLen, snapGateWid, openings:=snapOpens, setProgress:=Nothing, isCancelled:=Nothing, turns:=snapTurns, steelName:=steelName, magnetName:=magnetName, pmOn:=pmOn))
            Else
                Dim inp = BuildLxFICaseDesign(designData, topology = "TPole")
                xList = BuildLinearList(xMin, xMax, xPts)
                Dim total = xList.Count * fValues.Count * iValues.Count
                statusLbl.Text = $"Running {topology} L(x,F,I): {total} solves…"
                lxfiTimer = StartFemmProgressTimer(statusLbl, "LxFIStatus.txt", total, {" L="}, $"{topology} L(x,F,I)")
                Dim snapMat = matConfig, snapSteel = steelConductivity, snapMagnet = magnetConductivity
                result = Await Task.Run(Function() FemmInterface.ComputeLxFIMatrix(inp, xList, fValues, iValues, snapMat, snapSteel, snapMagnet, setProgress:=Nothing, isCancelled:=Nothing, steelName:=steelName, magnetName:=magnetName, pmOn:=pmOn))
            End If
            ' Stopping the timer first keeps a late tick from overwriting the final status.
            If lxfiTimer IsNot Nothing Then lxfiTimer.Stop() : lxfiTimer = Nothing
            ' Previous results are cleared only after the solve returns, so they stay visible
            ' while it runs.
            lastStatusLines.Clear() : lastRows.Clear()
            If result IsNot Nothing Then
                lastStatusLines.AddRange(result.StatusLines)
                For Each pt In result.Points
                    ' Single-design rows carry no CaseTag.
                    lastRows.Add(New LxFIRow With {.X_mm = pt.X_mm, .F_Hz = pt.Freq_Hz, .I_A = pt.I_A, .L_mH = pt.L_H * 1000.0, .R_ohm = pt.R_ohm})
                Next
                ' Unlike the matrix, the grid is bound to lastRows itself, not a copy.
                grid.ItemsSource = Nothing : grid.ItemsSource = lastRows
                ' The solver's own status, plus any clamp note, becomes the final label text.
                statusLbl.Text = result.DiagnosticStatus & clampNote
            Else
                statusLbl.Text = "No result"
            End If
        Catch ex As Exception
            statusLbl.Text = $"Run failed: {ex.Message}"
        Finally
            ' This covers the exception and early-exit paths. On success the timer was already
            ' stopped and set to Nothing.
            If lxfiTimer IsNot Nothing Then lxfiTimer.Stop()
        End Try
    End Function

#End Region

End Class
