Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Runs a three-case inductance-versus-current study for the current motor design: the
    ''' canonical case plus a fat-pole and a thin-pole variant, or hands the whole job to the C-yoke
    ''' routine when that topology is selected. Each case is solved on a background thread while a
    ''' per-case progress timer updates the status label. After each solve, the case's points go to
    ''' its own CSV file and one geometry row goes to a shared index CSV. The caller's status-line
    ''' and row lists are appended to, never cleared, and the grid is rebound after every case. A
    ''' cancelled solve ends the loop but keeps everything already written.
    ''' </summary>
    Private Async Function RunLiCampaignAsync(designData As DesignTabData,
                                               steelName As String, magnetName As String,
                                               statusLbl As TextBlock, grid As DataGrid,
                                               lastStatusLines As List(Of String),
                                               lastRows As List(Of LxFIRow)) As Task
        ' Declared outside the Try so the Finally block can stop a timer that is still running
        ' when an exception escapes mid-solve.
        Dim timer As DispatcherTimer = Nothing
        Try
            Dim topology As String = Me.GetComboValue(designData, "MotorGeometry")
            If String.IsNullOrEmpty(topology) Then topology = "Standard"

            ' The C-yoke path returns straight away, so it never writes this method's index file
            ' or runs its variants.
            If topology = "CYoke" Then
                Await Me.RunLiCampaignCYokeAsync(designData, steelName, magnetName,
                                                  statusLbl, grid, lastStatusLines, lastRows)
                Return
            End If

            ' Reuse the canonical Lx/FI case synthesis so geometry, magnet and
            ' voice coil are already derived
            Dim d As SpeakerDesign = Me.BuildLxFICaseDesign(designData, topology = "TPole")
            ' Aborts before any solve or file write when the coil has not been calculated.
            If d.Turns <= 0 Then
                statusLbl.Text = "Coil turns unavailable — calculate the voice coil first"
                Return
            End If

            ' Cartridge variants: +6 mm PoleOD/FrontplateID(+VCID)/VCOD with
            ' frontplate +2 and backplate +3 mm (fat, more steel), and the mirror
            ' for the thin variant (frontplate -2, backplate -4 mm).
            Dim fatD As SpeakerDesign = Me.CloneLiCampaignDesign(d)
            ' Equal diameter shifts keep radial gaps unchanged, because each radius moves by 3 mm.
            ' For example, a PoleOD of 50 becomes 56, FrontplateID 52 becomes 58, and a frontplate
            ' thickness of 8 becomes 10.
            With fatD
                .PoleOD += 6 : .FrontplateID += 6 : .VCID += 6 : .VCOD += 6
                .FrontplateThickness += 2 : .BackplateThickness += 3
            End With
            Dim thinD As SpeakerDesign = Me.CloneLiCampaignDesign(d)
            ' Mirrors the fat case radially, but the backplate loses 4 mm rather than gaining 3,
            ' so the two variants are not symmetric in thickness.
            With thinD
                .PoleOD -= 6 : .FrontplateID -= 6 : .VCID -= 6 : .VCOD -= 6
                .FrontplateThickness -= 2 : .BackplateThickness -= 4
            End With

            ' The three cartridge cases + tag, suffixed per series in the CSV name
            Dim designs As New List(Of Tuple(Of String, SpeakerDesign)) From {
                Tuple.Create("canon", d), Tuple.Create("fatpole", fatD), Tuple.Create("thinpole", thinD)}

            Dim ni As List(Of Double) = Me.BuildLiCampaignNiList()
            Dim freqs As List(Of Double) = LiCampaignFreqs.ToList()
            Dim shorting As New FemmLuaBuilder_LxFI.ShortingConfig()

            Dim steelSigma As Double = Me._shortingMatRepo.GetSteelConductivity_MSm(steelName, 6.0)
            Dim magSigma As Double = Me._shortingMatRepo.GetMagnetConductivity_MSm(magnetName, 0.0)
            ' Solve count estimate, used as the denominator for the per-solve progress
            Dim totalEst As Integer = ni.Count * (1 + freqs.Count)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)

            ' The same stamp names the index and every per-case CSV, so one run's files sort
            ' together and never overwrite an earlier run.
            Dim runStamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim indexCsv As String = Path.Combine(diagDir, $"LiCampaign_Index_{runStamp}.csv")
            ' Overwrites with two '#' metadata lines (invariant-culture lists joined by '|') and a
            ' 20-column header, whose order must match the String.Format fields below.
            File.WriteAllText(indexCsv,
                $"# L(i) campaign — topology={topology} steel={steelName} magnet={magnetName} PM=ON shorting=none probeI={LiCampaignProbeI}A" & Environment.NewLine &
                "# freqs_Hz=" & String.Join("|", freqs.Select(Function(v) v.ToString(CultureInfo.InvariantCulture))) &
                " ni_At=" & String.Join("|", ni.Select(Function(v) v.ToString(CultureInfo.InvariantCulture))) & Environment.NewLine &
                "CaseTag,Status,Points,PPOD,FPID,FPTH,BPTH,VCID,VCOD,Turns,WindingHeight,MGID,MGOD,MGTH,PPEX,BPOD,SteelSigma,MagnetSigma,CsvFile,Elapsed_s" & Environment.NewLine)

            Dim caseIdx As Integer = 0
            For Each design In designs
                caseIdx += 1
                Dim tag As String = design.Item1
                Dim d2 As SpeakerDesign = design.Item2
                statusLbl.Text = $"L(i) campaign case {caseIdx}/{designs.Count} ({tag}): {totalEst} solves…"
                ' A fresh timer per case polls the solver status file for the listed markers and
                ' uses totalEst as its denominator.
                timer = Me.StartFemmProgressTimer(statusLbl, "LiProbeStatus.txt", totalEst,
                                                  New String() {" LAMBDA=", " L="},
                                                  $"L(i) case {caseIdx}/{designs.Count} ({tag})")
                Dim t0 As DateTime = DateTime.Now
                ' The solve runs off the UI thread, and the Await resumes on the UI context, so
                ' the label, lists and grid below can be touched directly.
                Dim res As FemmInterface.LiProbeResult =
                    Await Task.Run(Function() FemmInterface.RunLiProbe_Pancake(d2, steelName, magnetName, 20.0, Me._bhRepo,
                                                                                ni, freqs, LiCampaignProbeI, shorting,
                                                                                steelSigma, magSigma))
                Dim elapsedS As Double = (DateTime.Now - t0).TotalSeconds
                ' Stopped as soon as the solve returns, so the timer cannot overwrite the status
                ' text during file writing.
                If timer IsNot Nothing Then timer.Stop() : timer = Nothing

                ' Compute FD points first, then write each case's CSV in one go
                Dim fdPts As List(Of FemmInterface.LiProbePoint) = Me.ComputeLiFdPoints(res.StatusLines)
                Dim csvPath As String = Path.Combine(diagDir, $"LiCampaign_{runStamp}_{tag}.csv")
                ' A failed CSV write is ignored, so the index row and grid rows are still
                ' produced. The index then names a file that may not exist.
                Try : Me.WriteLiProbeCsv(csvPath, res.StatusLines, res.Points, fdPts) : Catch : End Try

                ' One index record per case (OK or FAIL) with the full geometry
                Dim statusStr As String = If(res.Success, "OK", "FAIL")
                ' Cancellation takes precedence over the OK/FAIL result.
                If res.DiagnosticStatus.StartsWith("CANCELLED") Then statusStr = "CANCELLED"
                ' Invariant culture keeps decimal commas out of the comma-separated fields.
                ' Elapsed seconds are rounded to whole numbers, so 12.6 is written as "13".
                File.AppendAllText(indexCsv,
                    String.Format(CultureInfo.InvariantCulture,
                        "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15},{16},{17},{18},{19}" & Environment.NewLine,
                        tag, statusStr, res.Points.Count,
                        d2.PoleOD, d2.FrontplateID, d2.FrontplateThickness, d2.BackplateThickness,
                        d2.VCID, d2.VCOD, d2.Turns, d2.WindingHeight, d2.MagnetID, d2.MagnetOD, d2.MagnetHeight,
                        d2.PoleExtension, d2.BackplateOD, steelSigma, magSigma, Path.GetFileName(csvPath),
                        elapsedS.ToString("0", CultureInfo.InvariantCulture)))

                ' A "===" header line separates each case's solver lines in the shared log.
                lastStatusLines.Add($"=== {tag}: {res.DiagnosticStatus}")
                lastStatusLines.AddRange(res.StatusLines)
                For Each p In res.Points
                    ' Henries are scaled to millihenries (0.0042 H gives 4.2 mH), and NI is shown
                    ' with at most one decimal (312.46 gives "312.5").
                    lastRows.Add(New LxFIRow() With {.CaseTag = String.Format(CultureInfo.InvariantCulture, "{0} NI={1:0.#}", tag, p.NI_At),
                        .X_mm = 0, .F_Hz = p.F_Hz, .I_A = p.Ibias_A, .L_mH = p.L_H * 1000.0, .R_ohm = p.R_ohm})
                Next

                ' FD points are added as their own rows
                For Each p In fdPts
                    ' FD rows use F_Hz = 0 and R = 0 and carry "FD" in the tag to tell them apart
                    ' from frequency rows.
                    lastRows.Add(New LxFIRow() With {.CaseTag = String.Format(CultureInfo.InvariantCulture, "{0} FD NI={1:0.#}", tag, p.NI_At),
                        .X_mm = 0, .F_Hz = 0, .I_A = p.Ibias_A, .L_mH = p.L_H * 1000.0, .R_ohm = 0.0})
                Next
                ' Clearing ItemsSource first forces the grid to re-read the same List instance,
                ' which raises no change notifications of its own.
                grid.ItemsSource = Nothing
                grid.ItemsSource = lastRows

                ' Checked only after this case is fully saved, so a cancelled case still leaves
                ' its CSV, index row and grid rows.
                If res.DiagnosticStatus.StartsWith("CANCELLED") Then
                    statusLbl.Text = $"CANCELLED at case {caseIdx}/{designs.Count} ({tag}) — completed cases kept. Index: {indexCsv}"
                    Return
                End If
            Next
            statusLbl.Text = $"L(i) campaign done: {designs.Count} cases. Index: {indexCsv}"
        Catch ex As Exception
            ' Completed cases' files and rows remain after a failure; only the label reports the
            ' error.
            statusLbl.Text = $"L(i) campaign failed: {ex.Message}"
        Finally
            If timer IsNot Nothing Then timer.Stop()
        End Try
    End Function

End Class
