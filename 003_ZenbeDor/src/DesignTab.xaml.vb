Imports System.IO
Imports System.Text.Json
Imports System.Windows.Threading
Imports FenneLio.Data
Imports FenneLio.Data.MotorDesignData
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Calculations.Mechanical
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class MainWindow

    ''' <summary>
    ''' Verification run of the L(i) probe. For every bias NI and every probe frequency f &gt; 0 it solves
    ''' the calculated design and reports <c>L(i)</c> and the FEM-calculated coil resistance <c>R(i)</c>.
    ''' It also adds the static L(i) rows computed from the probe's status lines. The rows are shown
    ''' in the grid and written to a CSV file. <c>CYoke</c> geometries use the dedicated C-yoke probe;
    ''' all other geometries use the standard probe on the case design.
    ''' </summary>
    Private Async Function RunLiProbeVerifyAsync(designData As DesignTabData,
                                                 steelName As String, magnetName As String, includeShorting As Boolean,
                                                 niTxt As String, fProbeTxt As String, probeITxt As String,
                                                 statusLbl As TextBlock, grid As DataGrid,
                                                 lastStatusLines As List(Of String),
                                                 lastRows As List(Of LxFIRow)) As Task

        ' Declared outside the Try so the Finally block can stop the progress timer on every exit
        ' path, including exceptions thrown while the probe is running.
        Dim progressTimer As DispatcherTimer = Nothing
        Try
            Dim geomType = GetComboValue(designData, "MotorGeometry")
            ' An empty geometry value falls back to "Standard", which sends the run to the
            ' standard-probe branch with the TPole flag off.
            If String.IsNullOrEmpty(geomType) Then geomType = "Standard"
            Dim cyProbe = (geomType = "CYoke")
            Dim biasNiList = ParseDoubleList(niTxt)
            ' The static L(i) rows come from the FD rows (f=0),
            ' so the probe frequency list keeps only f > 0.
            Dim probeFList = ParseDoubleList(fProbeTxt).Where(Function(v) v > 0).ToList()
            ' Each Exit Function here still runs the Finally block, which does nothing because no
            ' timer has started yet.
            If biasNiList.Count = 0 Then statusLbl.Text = "NI bias list empty / unparseable" : Exit Function
            If probeFList.Count = 0 Then statusLbl.Text = "Probe F must contain at least one f > 0 (static L(i) comes from the FD rows automatically)" : Exit Function
            Dim probeI As Double
            ' Invariant culture means the probe current must use a dot as the decimal separator
            ' whatever the system locale is; unparseable, zero and negative values are all
            ' rejected.
            If Not Double.TryParse(probeITxt.Trim(), Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture, probeI) OrElse probeI <= 0.0 Then
                statusLbl.Text = "Probe current must be > 0" : Exit Function
            End If

            Dim shortingConfig = BuildLxFIShortingConfig(designData, includeShorting)
            ' Conductivities of the selected steel and magnet materials.
            Dim steelSig = _shortingMatRepo.GetSteelConductivity_MSm(steelName, 6.0)
            Dim magnetSig = _shortingMatRepo.GetMagnetConductivity_MSm(magnetName, 0.0)

            ' Total solve count: every bias NI gets one solve plus one per probe frequency, so 3
            ' NI values and 2 frequencies give 3 × (1 + 2) = 9. The count feeds the status text
            ' and the progress timer's total.
            Dim liPoints = biasNiList.Count * (1 + probeFList.Count)
            Dim probeRun As FemmInterface.LiProbeResult = Nothing

            If cyProbe Then
                ' CYoke geometries run the dedicated C-yoke L(i) probe.
                Dim cyInput = BuildLxFICYokeInput(designData)
                Dim coilParam1 As Double
                Dim coilParam2 As Double
                Dim coilParam3 As Double
                Dim coilTurns As Double
                ' Fills the three coil parameters and the turn count from the design data; zero or
                ' negative turns means the voice coil has not been calculated yet.
                GetLxFICoilParams(designData, coilParam1, coilParam2, coilParam3, coilTurns)
                If coilTurns <= 0 Then statusLbl.Text = "Coil turns unavailable — calculate the voice coil first" : Exit Function

                statusLbl.Text = $"Running L(i) probe (CYoke, PM ON): {liPoints} solves…"
                ' Starts a timer that follows progress through "LiProbeStatus.txt" using the "
                ' LAMBDA=" and " L=" markers; it runs until stopped below or in Finally.
                progressTimer = StartFemmProgressTimer(statusLbl, "LiProbeStatus.txt", liPoints, New String() {" LAMBDA=", " L="}, "L(i) probe")
                ' Task.Run keeps the FEMM solves off the UI thread, and Await resumes on the UI
                ' context, so the later label and grid updates run on the UI thread.
                probeRun = Await Task.Run(Function() FemmInterface.GetLiOfI_CYoke(cyInput, coilParam1, coilParam2, coilParam3, coilTurns, biasNiList, probeFList, probeI, steelSig, magnetSig, shortingConfig, steelName:=steelName, magnetName:=magnetName))
            Else
                ' Standard probe on the case design.
                Dim d As Models.SpeakerDesign = BuildLxFICaseDesign(designData, geomType = "TPole")
                If d.Turns <= 0 Then statusLbl.Text = "Coil turns unavailable — calculate the voice coil first" : Exit Function

                statusLbl.Text = $"Running L(i) probe ({geomType}, PM ON): {liPoints} solves…"
                progressTimer = StartFemmProgressTimer(statusLbl, "LiProbeStatus.txt", liPoints, New String() {" LAMBDA=", " L="}, "L(i) probe")
                probeRun = Await Task.Run(Function() FemmInterface.GetLiOfI_SS_Core_NonAx(d, biasNiList, probeFList, probeI, steelSig, magnetSig, shortingConfig, steelName:=steelName, magnetName:=magnetName))
            End If

            ' Stops the timer before the final status is written and clears the variable so
            ' Finally does not stop it a second time.
            If progressTimer IsNot Nothing Then
                progressTimer.Stop()
                progressTimer = Nothing
            End If
            ' The lists belong to the caller and are cleared in place, so the caller's references
            ' see the new results; they are cleared even when the probe returns Nothing.
            lastStatusLines.Clear()
            lastRows.Clear()

            If probeRun IsNot Nothing Then
                lastStatusLines.AddRange(probeRun.StatusLines)
                ' The static points are computed from the probe's status lines, not from the
                ' solved Points.
                Dim fdPts As List(Of FemmInterface.LiProbePoint) = ComputeLiFdPoints(probeRun.StatusLines)
                For Each pt In probeRun.Points
                    ' Inductance goes from henries to millihenries, so 0.0025 H becomes 2.5 mH;
                    ' the tag shows NI with at most one decimal, so 200 gives "NI=200".
                    lastRows.Add(New LxFIRow With {
                        .CaseTag = String.Format(Globalization.CultureInfo.InvariantCulture, "NI={0:0.#}", pt.NI_At),
                        .X_mm = 0,
                        .F_Hz = pt.F_Hz,
                        .I_A = pt.Ibias_A,
                        .L_mH = pt.L_H * 1000,
                        .R_ohm = pt.R_ohm
                    })
                Next
                ' The FD rows are appended after all probe rows and carry F_Hz = 0, which keeps
                ' them apart from the probe rows whose frequencies are all above zero.
                For Each pt In fdPts
                    lastRows.Add(New LxFIRow With {
                        .CaseTag = String.Format(Globalization.CultureInfo.InvariantCulture, "FD NI={0:0.#}", pt.NI_At),
                        .X_mm = 0,
                        .F_Hz = 0,
                        .I_A = pt.Ibias_A,
                        .L_mH = pt.L_H * 1000,
                        .R_ohm = 0           ' FD rows are pure L(i), no R(i)
                    })
                Next
                ' Setting ItemsSource to Nothing first forces the grid to rebind, because the same
                ' List instance is reassigned and a List raises no change notifications.
                grid.ItemsSource = Nothing : grid.ItemsSource = lastRows

                Dim csvPath = ""
                ' Any CSV failure is swallowed, and the status then shows only the diagnostic text
                ' without the CSV part.
                Try
                    Dim csvDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                    If Not Directory.Exists(csvDir) Then Directory.CreateDirectory(csvDir)
                    ' The timestamp has one-second resolution, so two runs in the same second
                    ' write to the same file name.
                    Dim csvFile = Path.Combine(csvDir, $"LiProbe_Verify_{DateTime.Now:yyyyMMdd_HHmmss}.csv")
                    WriteLiProbeCsv(csvFile, probeRun.StatusLines, probeRun.Points, fdPts)
                    csvPath = $" — CSV: {csvFile}"
                Catch
                End Try
                statusLbl.Text = probeRun.DiagnosticStatus & csvPath
            Else
                statusLbl.Text = "No result"
            End If
        Catch ex As Exception
            ' The rows may already be cleared or partly filled at this point, depending on where
            ' the exception was thrown.
            statusLbl.Text = $"L(i) probe failed: {ex.Message}"
        Finally
            ' Only has work to do when an exception was thrown before the timer was stopped after
            ' the solve.
            If progressTimer IsNot Nothing Then progressTimer.Stop()
        End Try
    End Function

End Class
