Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports FenneLio.Data

Partial Public Class MainWindow
    Inherits Window


#Region "Live CYoke Li(i)-Campaign (multi td, PM ON)"

    ''' <summary>
    ''' Separate PM-ON Li campaign for CYoke designs.
    ''' Uses the CYoke geometry twin and varies TopDiskTH, with a fat and a thin
    ''' return-path variant for each step.
    ''' </summary>
    Private Async Function RunLiCampaignCYokeAsync(designData As DesignTabData,
                                                     steelName As String,
                                                     magnetName As String,
                                                     statusLbl As TextBlock,
                                                     grid As DataGrid,
                                                     lastStatusLines As List(Of String),
                                                     lastRows As List(Of LxFIRow)) As Task

        ' Declared outside the Try so the Finally block can still stop a case's timer when an
        ' exception escapes in the middle of a solve.
        Dim caseProgressTimer As DispatcherTimer = Nothing
        Try
            Dim baseInput = BuildLxFICYokeInput(designData)

            Dim vcTurns As Double = 0
            Dim vcID As Double = 0
            Dim vcOD As Double = 0
            Dim vcWH As Double = 0
            GetLxFICoilParams(designData, vcID, vcOD, vcWH, vcTurns)
            ' The coil values are filled in by reference, and a turn count of zero or less stops
            ' the run before any directory or CSV is touched.
            If vcTurns <= 0 Then
                statusLbl.Text = "Coil turns unavailable — calculate the voice coil first"
                Return
            End If

            ' The td ladder is the base TopDiskTH with offsets of -2 to +2, floored at 1.0.
            ' Duplicates are skipped, so a base of 3.0 gives 1,2,3,4,5, while a base of 1.5 gives
            ' only 1.0,1.5,2.5,3.5 because -0.5 and 0.5 both clamp to 1.0.
            Dim baseTopDiskTH = baseInput.TopDiskTH
            Dim tdLadder As New List(Of Double)
            For Each dTD In New Double() {-2.0, -1.0, 0.0, 1.0, 2.0}
                Dim td = Math.Max(1.0, baseTopDiskTH + dTD)
                If Not tdLadder.Contains(td) Then tdLadder.Add(td)
            Next

            Dim plans As New List(Of Tuple(Of String, Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput))
            For Each td In tdLadder
                Dim canon = CloneLiCampaignCYokeInput(baseInput)
                canon.TopDiskTH = td

                ' The fat and thin variants start from canon, so all three share the ladder's
                ' TopDiskTH and differ only in WallTH and FloorTH.
                Dim fatReturn = CloneLiCampaignCYokeInput(canon)
                With fatReturn
                    .WallTH += 2.0
                    .FloorTH += 2.0
                End With

                Dim thinReturn = CloneLiCampaignCYokeInput(canon)
                ' Only the thin variant is clamped: WallTH stays at least 0.5 and FloorTH at least
                ' 1.0, so a 2.0 wall becomes 0.5 rather than 0. The fat variant's +2.0 has no cap.
                thinReturn.WallTH = Math.Max(0.5, thinReturn.WallTH - 2.0)
                thinReturn.FloorTH = Math.Max(1.0, thinReturn.FloorTH - 2.0)

                ' Invariant "0.##" keeps tags and file names the same under any locale, for
                ' example 3.5 becomes "td3.5" and 3.0 becomes "td3".
                Dim topTag = $"td{td.ToString("0.##", Globalization.CultureInfo.InvariantCulture)}"
                plans.Add(Tuple.Create($"{topTag}_canon", canon))
                plans.Add(Tuple.Create($"{topTag}_fatreturn", fatReturn))
                plans.Add(Tuple.Create($"{topTag}_thinreturn", thinReturn))
            Next

            Dim probeNiAts = BuildLiCampaignNiList()
            Dim freqs = LiCampaignFreqs.ToList()
            Dim shortMat As New Calculations.FEMM.FemmLuaBuilder_LxFI.ShortingConfig
            Dim shortSigSteel As Double = _shortingMatRepo.GetSteelConductivity_MSm(steelName, 6.0)
            Dim shortSigMagnet As Double = _shortingMatRepo.GetMagnetConductivity_MSm(magnetName, 0.0)

            ' This is the expected solve count per case, fed to the progress timer. With 5 NI
            ' values and 4 frequencies it is 5 × (1 + 4) = 25.
            Dim totalSolves = probeNiAts.Count * (1 + freqs.Count)
            Dim liDiagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            If Not System.IO.Directory.Exists(liDiagDir) Then System.IO.Directory.CreateDirectory(liDiagDir)
            ' One timestamp is shared by the index file and every per-case CSV, which groups the
            ' files of a single run.
            Dim runStamp = Date.Now.ToString("yyyyMMdd_HHmmss")
            Dim indexCsv = System.IO.Path.Combine(liDiagDir, $"LiCampaign_Index_{runStamp}.csv")
            ' WriteAllText starts the index with two "#" parameter lines and the column header.
            ' Each case then appends one row in the same column order.
            System.IO.File.WriteAllText(indexCsv,
                $"# L(i) campaign — topology=CYoke steel={steelName} magnet={magnetName} PM=ON shorting=none probeI={LiCampaignProbeI}A tdLadder={String.Join("|", tdLadder.Select(Function(v) v.ToString("0.##", Globalization.CultureInfo.InvariantCulture)))}" & Environment.NewLine &
                $"# freqs_Hz={String.Join("|", freqs.Select(Function(f) f.ToString(Globalization.CultureInfo.InvariantCulture)))} ni_At={String.Join("|", probeNiAts.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture)))}{Environment.NewLine}" &
                "CaseTag,Status,Points,TopDiskOD,TopDiskTH,MGID,MGOD,MGTH,CupID,WallTH,FloorTH,WasherID,WasherTH,WasherOD,VCID,VCOD,Turns,WindingHeight,SteelSigma,MagnetSigma,CsvFile,Elapsed_s" & Environment.NewLine)

            Dim caseIndex = 0
            For Each caseData In plans
                caseIndex += 1
                Dim caseTag = caseData.Item1
                Dim caseInput = caseData.Item2

                statusLbl.Text = $"L(i) campaign case {caseIndex}/{plans.Count} ({caseTag}): {totalSolves} solves…"
                ' A fresh timer is started for each case and stopped once its solve returns. Its
                ' label names the case so progress text stays tied to the current plan.
                caseProgressTimer = StartFemmProgressTimer(statusLbl, "LiProbeStatus.txt", totalSolves,
                    New String() {" LAMBDA=", " L="},
                    $"L(i) case {caseIndex}/{plans.Count} ({caseTag})")

                Dim stopwatch = Date.Now
                ' The solve runs on a worker thread so the window stays responsive. After the
                ' Await, code resumes on the UI thread, which is why statusLbl and grid can be
                ' updated directly below.
                Dim probeResult = Await Task.Run(Function() Calculations.FEMM.FemmInterface.ComputeLiProbe(
                    caseInput,
                    vcID,
                    vcOD,
                    vcWH,
                    vcTurns,
                    LiCampaignProbeI,
                    steelName,
                    magnetName,
                    probeNiAts,
                    shortMat,
                    shortSigSteel,
                    shortSigMagnet,
                    freqs))
                Dim elapsedSec = (Date.Now - stopwatch).TotalSeconds

                ' Setting the field to Nothing means the Finally block only ever stops a timer
                ' whose case did not finish.
                If caseProgressTimer IsNot Nothing Then
                    caseProgressTimer.Stop()
                    caseProgressTimer = Nothing
                End If

                ' The FD points are derived from the solver's status lines. They are added to the
                ' grid below with F_Hz and R_ohm set to 0.
                Dim fdPoints = ComputeLiFdPoints(probeResult.StatusLines)

                Dim csvPath = System.IO.Path.Combine(liDiagDir, $"LiCampaign_{runStamp}_{caseTag}.csv")
                ' A failed write leaves the CSV file name in the index row even though that file
                ' may not exist.
                Try
                    WriteLiProbeCsv(csvPath, probeResult.StatusLines, probeResult.Points, fdPoints)
                Catch
                    ' Keep the campaign running even if one CSV write fails.
                End Try

                Dim caseStatus = If(probeResult.Success, "OK", "FAIL")
                ' A DiagnosticStatus beginning with "CANCELLED" overrides both OK and FAIL.
                If probeResult.DiagnosticStatus.StartsWith("CANCELLED") Then caseStatus = "CANCELLED"
                ' Invariant formatting keeps decimal commas from splitting CSV fields. The three
                ' coil values are written doubled, so the index columns hold twice what
                ' ComputeLiProbe received, while Turns is written unchanged.
                System.IO.File.AppendAllText(indexCsv,
                    String.Format(Globalization.CultureInfo.InvariantCulture,
                        "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19},{20},{21}" & Environment.NewLine,
                        caseTag, caseStatus, probeResult.Points.Count, caseInput.TopDiskOD, caseInput.TopDiskTH, caseInput.MagnetID, caseInput.MagnetOD, caseInput.MagnetHeight, caseInput.CupID, caseInput.WallTH, caseInput.FloorTH, caseInput.WasherID, caseInput.WasherTH, caseInput.WasherOD, vcID * 2, vcOD * 2, vcTurns, vcWH * 2, shortSigSteel, shortSigMagnet, System.IO.Path.GetFileName(csvPath), elapsedSec.ToString("0", Globalization.CultureInfo.InvariantCulture)))

                ' A "===" header line separates each case's status lines in the accumulated log.
                lastStatusLines.Add($"=== {caseTag}: {probeResult.DiagnosticStatus}")
                lastStatusLines.AddRange(probeResult.StatusLines)
                For Each pt In probeResult.Points
                    ' Inductance is converted from henries to millihenries, so 0.00085 H shows as
                    ' 0.85. NI is put in the tag with one decimal, which makes each curve point
                    ' distinguishable within a case.
                    lastRows.Add(New LxFIRow With {
                        .CaseTag = $"{caseTag} NI={pt.NI_At.ToString("0.#", Globalization.CultureInfo.InvariantCulture)}",
                        .X_mm = 0.0,
                        .F_Hz = pt.F_Hz,
                        .I_A = pt.Ibias_A,
                        .L_mH = pt.L_H * 1000.0,
                        .R_ohm = pt.R_ohm
                    })
                Next
                For Each pt In fdPoints
                    lastRows.Add(New LxFIRow With {
                        .CaseTag = $"{caseTag} FD NI={pt.NI_At.ToString("0.#", Globalization.CultureInfo.InvariantCulture)}",
                        .X_mm = 0.0,
                        .F_Hz = 0.0,
                        .I_A = pt.Ibias_A,
                        .L_mH = pt.L_H * 1000.0,
                        .R_ohm = 0.0
                    })
                Next

                ' Clearing ItemsSource first makes the grid re-read the list, because a plain List
                ' raises no change notifications.
                grid.ItemsSource = Nothing
                grid.ItemsSource = lastRows

                ' The cancel check comes after the index row and grid rows are written, so the
                ' cancelled case's partial results are kept along with earlier cases.
                If probeResult.DiagnosticStatus.StartsWith("CANCELLED") Then
                    statusLbl.Text = $"CANCELLED at case {caseIndex}/{plans.Count} ({caseTag}) — completed cases kept. Index: {indexCsv}"
                    Return
                End If
            Next

            statusLbl.Text = $"L(i) campaign done: {plans.Count} cases. Index: {indexCsv}"
        Catch ex As Exception
            ' Any exception ends the whole campaign. Index rows and grid rows already written
            ' remain.
            statusLbl.Text = $"L(i) campaign failed: {ex.Message}"
        Finally
            If caseProgressTimer IsNot Nothing Then caseProgressTimer.Stop()
        End Try
    End Function

#End Region

End Class
