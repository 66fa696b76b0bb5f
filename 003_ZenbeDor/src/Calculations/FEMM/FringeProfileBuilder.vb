Imports System.Globalization
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Models

Namespace Calculations.FEMM
''' <summary>
''' Runs the FEMM fringe-profile sweep and its checks. Each sweep point builds a canonical geometry
''' and a synthetic linear magnet, writes a Lua script, runs FEMM, then parses the text files FEMM
''' leaves in a shared temp folder. Every FEMM-calling method here reuses the same temp folder and
''' output file names, so calls must not overlap or they read each other's results.
''' </summary>
Public Class FringeProfileBuilder

    ''' <summary>
    ''' Snapshot handed to IProgress; ReportProgress builds a new instance for every report, so a
    ''' receiver can keep one without it changing later.
    ''' </summary>
    Public Class SweepProgress
        Public Property CurrentTopology As String = "Pancake"
        Public Property CurrentFpth As Double
        Public Property CurrentGapRatio As Double
        Public Property CurrentPpexRatio As Double
        Public Property CurrentSatLevel As Double
        Public Property CurrentShaftODRatio As Double = 1.0
        Public Property ProfilesComplete As Integer
        Public Property ProfilesTotal As Integer
        Public Property StatusMessage As String = ""
        Public Property ElapsedSeconds As Double
        Public Property EstimatedRemainingSeconds As Double
    End Class

    ' FemmExePath is FemmInterface.FemmExePath, the FE-program path setting. RunFemm starts it
    ' without checking that it exists, while the two geometry-check methods test for it first.
    ''' <summary>
    ''' Per-solve limit of 120 s. RunFemm kills FEMM after this and reports failure.
    ''' </summary>
    Private Const FemmTimeoutMs As Integer = 120_000

    ''' <summary>
    ''' Frontplate thicknesses in mm. The gap and pole-extension ratios below are multiplied by
    ''' these values, so the grid is relative to FPTH.
    ''' </summary>
    Public Shared ReadOnly FpthValues() As Double = {4, 6, 8, 10, 12, 14, 16, 18, 20}
    ''' <summary>
    ''' Gap = FPTH × ratio, e.g. FPTH 8 with ratio 0.3 gives a 2.4 mm radial gap in
    ''' BuildCanonicalDesign.
    ''' </summary>
    Public Shared ReadOnly GapRatioValues() As Double = {0.05, 0.1, 0.15, 0.2, 0.25, 0.3, 0.35, 0.4, 0.45, 0.5, 0.55, 0.6, 0.65, 0.7, 0.75, 0.8, 0.85, 0.9}
    ''' <summary>
    ''' Pole extension in mm = FPTH × ratio; 0 is a pole flush with the frontplate top.
    ''' </summary>
    Public Shared ReadOnly PpexRatioValues() As Double = {0, 0.125, 0.25, 0.375, 0.5, 0.75, 1.0, 1.25, 1.5}
    ''' <summary>
    ''' T-pole shaft OD as a fraction of the 40 mm pole OD (TPSD = 40 × ratio). 1.0, used when no
    ''' subset is given, means no shaft step.
    ''' </summary>
    Public Shared ReadOnly ShaftODRatioValues() As Double = {0.5, 0.55, 0.6, 0.65, 0.7, 0.75, 0.8, 0.85, 0.9, 0.95}
    ''' <summary>
    ''' Frontplate saturation targets as a percent of the steel's knee B (the highest B in its BH
    ''' curve). 0 is the base pass at a fixed Br of 0.3 T, and the other three are saturation
    ''' passes.
    ''' </summary>
    Public Shared ReadOnly SatLevels() As Double = {0.0, 80.0, 100.0, 120.0}

    ''' <summary>
    ''' These counts are literal products of the array lengths above (9 FPTH × 18 gap × 9 PPEX =
    ''' 1458, ×4 saturation levels = 5832, ×10 shaft ratios = 14580) and must be edited by hand if
    ''' an array changes; RunSweepAsync computes its own totals from the arrays.
    ''' </summary>
    Public Const TotalBaseProfiles As Integer = 9 * 18 * 9
    Public Const TotalAllProfiles As Integer = 9 * 18 * 9 * (1 + 3)
    Public Const TotalTPoleProfiles As Integer = 9 * 18 * 9 * 10

    ''' <summary>
    ''' Solves one grid point and stores its normalised profile plus saturation percentages. It
    ''' returns "" on success or on a deliberate skip, and otherwise a message; any exception
    ''' becomes its message, so callers only ever see a string.
    ''' </summary>
    Public Shared Function RunSingleProfile(topology As String,
                                            fpth_mm As Double,
                                            gapRatio As Double,
                                            ppexRatio As Double,
                                            satLevel_Pct As Double,
                                            targetBr As Double,
                                            steelMat As SteelBHMaterial,
                                            fringeRepo As FringeProfileRepository,
                                            Optional shaftODRatio As Double = 1.0) As String
        Try
            ' T-pole: skip extreme PPEX combos
            If shaftODRatio < 0.999 AndAlso ppexRatio * fpth_mm > 23.99 Then
                ' A skip returns "" like a success, so the sweep logs no error and saves nothing.
                ' With the canonical 24 mm magnet, a PPEX of 24 mm would put the disc bottom (Z2 −
                ' PPEX) at the backplate top, leaving no shaft. For example, FPTH 16 × 1.5 = 24 is
                ' skipped.
                Return ""
            End If
            ' The canonical geometry depends only on the grid ratios. targetBr only changes the
            ' magnet, so saturation passes differ from the base pass solely through the B-H
            ' operating point.
            Dim design As SpeakerDesign = BuildCanonicalDesign(fpth_mm, gapRatio, ppexRatio,
                                                              shaftODRatio:=shaftODRatio)
            Dim magPts As List(Of BHPoint) = BuildSyntheticMagnetPoints(targetBr)
            ' The coercivity passed to the Lua builder equals hc in BuildSyntheticMagnetPoints,
            ' which keeps the magnet's demagnetisation line and the FEMM material consistent.
            Dim fc As Double = targetBr / (4 * Math.PI * 1.0E-07 * 1.05)

            ' All results come back through fixed file names here. Old outputs are deleted first
            ' so that a FEMM run that writes nothing cannot leave stale data from a previous grid
            ' point to be parsed as this one.
            Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            IO.Directory.CreateDirectory(tempDir)
            For Each fn In {"FringeProfileTemp.txt", "FringeGapTemp.txt", "SatFlux.txt"}
                Dim p As String = IO.Path.Combine(tempDir, fn)
                If IO.File.Exists(p) Then IO.File.Delete(p)
            Next

            ' The trailing separator is appended because the script is given a directory prefix to
            ' which file names are concatenated.
            Dim lua As String = FemmLuaBuilder_Pancake.BuildFringeProfileScript(
                design, steelMat, magPts, "SyntheticLinear", fc, 1.05,
                tempDir & IO.Path.DirectorySeparatorChar)

            Dim luaPath As String = IO.Path.Combine(tempDir, "fringe_sweep.lua")
            ' Written as ASCII for FEMM's Lua interpreter; any non-ASCII character in the script
            ' would be replaced.
            IO.File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)

            ' RunFemm only reports whether FEMM exited within the timeout; whether the solve
            ' worked is judged by the output files checked next.
            If Not RunFemm(luaPath) Then
                Return "FEMM process failed or timed out."
            End If

            Dim fileA As String = IO.Path.Combine(tempDir, "FringeProfileTemp.txt")
            Dim fileB As String = IO.Path.Combine(tempDir, "FringeGapTemp.txt")
            Dim satFile As String = IO.Path.Combine(tempDir, "SatFlux.txt")
            ' SatFlux.txt is not required here. Without it the three saturation percentages are
            ' stored as 0.
            If Not IO.File.Exists(fileA) OrElse Not IO.File.Exists(fileB) Then
                Return "FEMM output files missing. Check geometry for this parameter combination."
            End If

            Dim profileRaw As List(Of FemmProfilePoint) = ParseBProfile(fileA)
            Dim gapProfile As List(Of FemmProfilePoint) = ParseBProfile(fileB)
            ' At least 10 points are needed in both lines; fewer usually means FEMM wrote a
            ' partial or empty file.
            If profileRaw.Count < 10 OrElse gapProfile.Count < 10 Then
                Return $"Insufficient FEMM output: profile={profileRaw.Count} gap={gapProfile.Count}"
            End If

            ' Plain mean of the sampled B values along the gap line, not weighted by position. It
            ' is the scale that every profile value is divided by, so stored profiles are relative
            ' to the mean gap field.
            Dim intGapB As Double = gapProfile.Average(Function(p) p.B)
            ' A solve that ran but produced almost no gap flux would otherwise be normalised by a
            ' tiny number and give huge profile values.
            If intGapB < 0.01 Then
                Return $"IntGapB={intGapB:F4}T too low — solve may have failed."
            End If

            ' Returns 301 samples of B / IntGapB over FPTH + 46 mm; see ResampleAndNormalise.
            Dim normalised As Double() = ResampleAndNormalise(profileRaw,
                fpth_mm, design.BackplateThickness,
                design.FrontplateThickness, design.MagnetHeight,
                design.WindingHeight, intGapB)
            If normalised Is Nothing Then
                Return "Profile resampling failed."
            End If

            Dim fpSat As Double = 0, poleSat As Double = 0, bpSat As Double = 0
            ' ParseSatFlux zeroes its outputs on any problem, so a malformed file also leads to
            ' zeros being saved.
            If IO.File.Exists(satFile) Then
                ParseSatFlux(satFile, design, steelMat, fpSat, poleSat, bpSat)
            End If

            ' Saved under the saturation level and shaft ratio as keys. RunSweepAsync uses
            ' ProfileExists on the same keys to skip points already done, which is what makes an
            ' interrupted sweep resumable.
            fringeRepo.SaveProfile(topology, fpth_mm, gapRatio, ppexRatio,
                satLevel_Pct, intGapB, fpSat, poleSat, bpSat, normalised, shaftODRatio)
            Return ""

        Catch ex As Exception
            ' Exceptions from geometry, file IO or the repository are all reported as text, so one
            ' bad grid point does not abort the sweep.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs FEMM profile extraction at four canonical cases and writes a detailed
    ''' diagnostic report to the Diagnostic Files folder (FringeValidationReport.txt).
    ''' All raw FEMM data is printed, and for flush-pole cases the resampled/normalised
    ''' output is verified against two pass/fail criteria.
    ''' </summary>
    Public Shared Function RunValidation(steelMat As SteelBHMaterial) As String
        ' ── Four canonical test cases ─────────────────────────────────────────
        ' PoleTop is deterministic (Z3+PPEX).
        Dim canonicalCases As (FPTH As Double, GapRatio As Double, PPexRatio As Double, Label As String)() = {
            (8.0, 0.3, 0.0, "FPTH=8  GR=0.30  PPEX=0     (flush pole, must peak at center)"),
            (8.0, 0.3, 0.375, "FPTH=8  GR=0.30  PPEX=0.375 (matches test motor)"),
            (4.0, 0.5, 0.0, "FPTH=4  GR=0.50  PPEX=0     (small FP, wide gap)"),
            (15.0, 0.3, 0.5, "FPTH=15 GR=0.30  PPEX=0.5   (large FP with extension)")
        }

        ' The report is built in memory first so the summary counts can be appended after all
        ' cases run. The same text is written to disk at the end.
        Dim rpt As New Text.StringBuilder()
        rpt.AppendLine("═══════════════════════════════════════════════════════════════")
        rpt.AppendLine("  FRINGE PROFILE VALIDATION REPORT")
        rpt.AppendLine($"  Generated: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        rpt.AppendLine("  PoleTop formula: Z3 + PoleExtension  (Z3 = frontplate top, flush pole = Z3)")
        rpt.AppendLine("═══════════════════════════════════════════════════════════════")
        rpt.AppendLine()

        ' Each case adds to exactly one of these counters: FEMM failure, too little data, resample
        ' failure, check failure or exception goes to failed, otherwise passed.
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim sw As Stopwatch = Stopwatch.StartNew()

        ' Cases run one after another because they share the temp folder and output file names
        ' with the sweep.
        For tcIdx As Integer = 0 To canonicalCases.Length - 1
            Dim tc = canonicalCases(tcIdx)
            rpt.AppendLine($"── Case {tcIdx + 1}: {tc.Label} ──")

            Try
                ' ── Build geometry ───────────────────────────────────────────
                Dim design As SpeakerDesign = BuildCanonicalDesign(tc.FPTH, tc.GapRatio, tc.PPexRatio)
                Dim testBr As Double = 0.3  ' fixed Br — we just need geometry, not realistic saturation
                Dim magPts As List(Of BHPoint) = BuildSyntheticMagnetPoints(testBr)
                ' Same coercivity formula as RunSingleProfile, so the solve matches a base-pass
                ' profile.
                Dim fc As Double = testBr / (4 * Math.PI * 1.0E-07 * 1.05)

                ' ── Run FEMM ─────────────────────────────────────────────────
                Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
                IO.Directory.CreateDirectory(tempDir)
                ' Same stale-file cleanup as RunSingleProfile, so a failed solve cannot reuse the
                ' previous case's output.
                For Each fn In {"FringeProfileTemp.txt", "FringeGapTemp.txt", "SatFlux.txt"}
                    Dim p As String = IO.Path.Combine(tempDir, fn)
                    If IO.File.Exists(p) Then IO.File.Delete(p)
                Next

                Dim lua As String = FemmLuaBuilder_Pancake.BuildFringeProfileScript(
                    design, steelMat, magPts, "SyntheticLinear", fc, 1.05,
                    tempDir & IO.Path.DirectorySeparatorChar)
                Dim luaPath As String = IO.Path.Combine(tempDir, "fringe_validate.lua")
                IO.File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)

                ' Increments failed and moves to the next case; the loop never stops early.
                If Not RunFemm(luaPath) Then
                    rpt.AppendLine("  RESULT: FEMM FAILED")
                    failed += 1
                    rpt.AppendLine()
                    Continue For
                End If

                ' ── Parse raw FEMM output ────────────────────────────────────
                Dim profileRaw As List(Of FemmProfilePoint) = ParseBProfile(IO.Path.Combine(tempDir, "FringeProfileTemp.txt"))
                Dim gapProfile As List(Of FemmProfilePoint) = ParseBProfile(IO.Path.Combine(tempDir, "FringeGapTemp.txt"))

                ' Same 10-point minimum as RunSingleProfile, so cases that would be rejected in
                ' the sweep are also rejected here.
                If profileRaw.Count < 10 OrElse gapProfile.Count < 10 Then
                    rpt.AppendLine($"  RESULT: INSUFFICIENT DATA  profile={profileRaw.Count} gap={gapProfile.Count}")
                    failed += 1
                    rpt.AppendLine()
                    Continue For
                End If

                ' ── Print raw FEMM geometry and profile data ─────────────────
                Dim bpth As Double = design.BackplateThickness
                Dim mgth As Double = design.MagnetHeight
                Dim fpthD As Double = design.FrontplateThickness
                Dim z1 As Double = bpth
                Dim z2 As Double = z1 + mgth
                Dim z3 As Double = z2 + fpthD
                ' Z1, Z2 and Z3 are the tops of the backplate, magnet and frontplate measured from
                ' the backplate bottom. For case 1 (FPTH 8, magnet 24) that is 8, 32 and 40,
                ' giving a gap centre of 36.
                Dim gapCenter As Double = (z2 + z3) / 2.0
                Dim poleTop As Double = z3 + design.PoleExtension

                rpt.AppendLine($"  Geometry: Z1={z1:F2} Z2={z2:F2} Z3={z3:F2} GapCenter={gapCenter:F2} PoleTop={poleTop:F2}")
                rpt.AppendLine($"  PoleTop = Z3 + PPEX (flush pole = frontplate top).")
                rpt.AppendLine()

                ' Full raw profile dump (first 20 + last 5 points)
                rpt.AppendLine($"  RAW FEMM PROFILE (first 20 + last 5 of {profileRaw.Count} points):")
                rpt.AppendLine($"  {"#",4} {"Position",12} {"B (T)",12}")
                ' Min guards lists shorter than 20 points. Because the second loop starts at 20 or
                ' later, no index is printed twice, and for lists of 20 or fewer points the tail
                ' loop prints nothing.
                For pi As Integer = 0 To Math.Min(19, profileRaw.Count - 1)
                    rpt.AppendLine($"  {pi,4} {profileRaw(pi).Position,12:F4} {profileRaw(pi).B,12:F6}")
                Next
                rpt.AppendLine("  ...")
                ' For a 100-point list this prints indices 95–99; for 22 points it prints 20–21.
                For pi As Integer = Math.Max(20, profileRaw.Count - 5) To profileRaw.Count - 1
                    rpt.AppendLine($"  {pi,4} {profileRaw(pi).Position,12:F4} {profileRaw(pi).B,12:F6}")
                Next
                rpt.AppendLine()

                ' Gap profile summary
                rpt.AppendLine($"  RAW FEMM GAP (first 5 + last 5 of {gapProfile.Count} points):")
                For gi As Integer = 0 To Math.Min(4, gapProfile.Count - 1)
                    rpt.AppendLine($"  {gi,4} {gapProfile(gi).Position,12:F4} {gapProfile(gi).B,12:F6}")
                Next
                rpt.AppendLine("  ...")
                For gi As Integer = Math.Max(5, gapProfile.Count - 5) To gapProfile.Count - 1
                    rpt.AppendLine($"  {gi,4} {gapProfile(gi).Position,12:F4} {gapProfile(gi).B,12:F6}")
                Next
                rpt.AppendLine()

                ' ── Compute IntGapB exactly as RunSingleProfile does ─────────
                Dim intGapB As Double = gapProfile.Average(Function(p) p.B)
                rpt.AppendLine($"  IntGapB = {intGapB:F4} T")

                ' ── Resample and normalise exactly as RunSingleProfile does ───
                Dim normalised As Double() = ResampleAndNormalise(
                    profileRaw, tc.FPTH, bpth, fpthD, mgth,
                    design.WindingHeight, intGapB)

                If normalised Is Nothing Then
                    rpt.AppendLine("  RESULT: RESAMPLE FAILED")
                    failed += 1
                    rpt.AppendLine()
                    Continue For
                End If

                ' ── Extract key points from the normalised array ─────────────
                ' 300 intervals over (FPTH + 46) mm
                ' Index 150 = halfWindMid (map position 0)
                Dim ds As Double = (fpthD + 46) / 300.0
                ' ds equals ResampleAndNormalise's step, because (Z3 + 23) − (Z1 + 1) =
                ' MagnetHeight + FPTH + 22, and the canonical magnet is 24 mm. For FPTH 8, ds =
                ' 54/300 = 0.18 mm.
                Dim idxWindMid As Integer = 150
                ' Indices FPTH/2 either side of index 150. For FPTH 8: 150 ∓ 4/0.18 = 150 ∓ 22.2,
                ' which CInt rounds to 128 and 172.
                Dim idxMinusHalf As Integer = CInt(150.0 - 0.5 * fpthD / ds)
                Dim idxPlusHalf As Integer = CInt(150.0 + 0.5 * fpthD / ds)

                ' Find the peak index
                Dim peakIdx As Integer = 0
                ' Linear scan keeping the first index of the largest value; ties keep the earlier
                ' index.
                Dim peakVal As Double = normalised(0)
                For vi As Integer = 1 To normalised.Length - 1
                    If normalised(vi) > peakVal Then
                        peakVal = normalised(vi)
                        peakIdx = vi
                    End If
                Next
                ' Peak offset from index 150 expressed in frontplate thicknesses. For FPTH 8, a
                ' peak at index 160 gives 10 × 0.18 / 8 = 0.225.
                Dim peakPosNorm As Double = (peakIdx - idxWindMid) * ds / fpthD

                rpt.AppendLine($"  Peak: index={peakIdx} posNorm={peakPosNorm:F3} value={peakVal:F4}")
                rpt.AppendLine($"  GapCenter (idx={idxWindMid}): value={normalised(idxWindMid):F4}")
                rpt.AppendLine($"  -FPTH/2   (idx={idxMinusHalf}): value={normalised(idxMinusHalf):F4}")
                rpt.AppendLine($"  +FPTH/2   (idx={idxPlusHalf}): value={normalised(idxPlusHalf):F4}")

                ' ── Pass/fail checks ─────────────────────────────────────────
                Dim chk1_peakAtCenter As Boolean = Math.Abs(peakPosNorm) < 0.3
                ' The peak must lie within 0.3 FPTH of index 150, and the normalised value at
                ' index 150 must exceed 0.85.
                Dim chk2_centerValueHigh As Boolean = normalised(idxWindMid) > 0.85

                Dim caseOk As Boolean = True
                ' Only flush-pole cases are judged. Extended-pole cases always pass if they reach
                ' this point, and their data is printed for manual inspection.
                If tc.PPexRatio = 0.0 Then
                    If Not chk1_peakAtCenter Then
                        rpt.AppendLine($"  *** FAIL: Peak at posNorm={peakPosNorm:F3}, expected near 0.0")
                        caseOk = False
                    End If
                    If Not chk2_centerValueHigh Then
                        rpt.AppendLine($"  *** FAIL: GapCenter value={normalised(idxWindMid):F4}, expected > 0.85")
                        caseOk = False
                    End If
                End If

                ' Overall case result
                If caseOk Then
                    rpt.AppendLine("  RESULT: PASS")
                    passed += 1
                Else
                    rpt.AppendLine("  RESULT: FAIL")
                    failed += 1
                End If

                ' ── Print numbered profile for visual verification ─────────
                rpt.AppendLine()
                rpt.AppendLine($"  {"Idx",5} {"PosNorm",9} {"Value",10}")
                ' Every tenth sample, 31 rows in total, with the position in FPTH units relative
                ' to index 150 so shapes can be compared across cases.
                For i As Integer = 0 To normalised.Length - 1 Step 10
                    Dim posNorm As Double = (i - 150) * ds / fpthD
                    rpt.AppendLine($"  {i,5} {posNorm,9:F3} {normalised(i),10:F6}")
                Next

            Catch ex As Exception
                ' The exception counts as a failure for this case only, and the loop continues
                ' with the next one.
                rpt.AppendLine($"  RESULT: ERROR — {ex.Message}")
                failed += 1
            End Try

            rpt.AppendLine()
        Next

        ' ── Summary ──────────────────────────────────────────────────────────
        sw.Stop()
        rpt.AppendLine("═══════════════════════════════════════════════════════════════")
        rpt.AppendLine($"  SUMMARY: {passed} passed, {failed} failed, {sw.Elapsed.TotalSeconds:F0}s total")
        rpt.AppendLine("═══════════════════════════════════════════════════════════════")

        ' ── Write report to file ────────────────────────────────────────────
        Try
            ' Fixed absolute path. A failed write is swallowed, so the returned summary is the
            ' only guaranteed output.
            Dim diagPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files\FringeValidationReport.txt"
            System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(diagPath))
            System.IO.File.WriteAllText(diagPath, rpt.ToString())
        Catch
            ' silently fail — UI gets the string regardless
        End Try

        ' Short summary for the UI; the full detail is only in the report file.
        Return $"{passed} passed, {failed} failed ({sw.Elapsed.TotalSeconds:F0}s)"
    End Function

    ''' <summary>
    ''' Launches FEMM GUI showing the exact fringe profile geometry.
    ''' Saves an annotated .txt report to the Diagnostic Files folder
    ''' and opens FEMM with the geometry Lua script (non-blocking).
    ''' </summary>
    Public Shared Function OpenFringeGeometryCheck(steelMat As SteelBHMaterial) As String
        Try
            ' Checked up front because a missing executable would otherwise surface only as a
            ' Process.Start exception message.
            If Not IO.File.Exists(FemmExePath) Then
                Return $"FEMM not found at: {FemmExePath}"
            End If

            ' ── Test case: FPTH=8, GR=0.3, PPEX=0 (flush pole, clearest geometry) ──
            Dim fpth As Double = 8.0, gapRatio As Double = 0.3, ppexRatio As Double = 0.0

            ' Flush pole at FPTH 8 and gap ratio 0.3, the same geometry as validation case 1.
            Dim design As SpeakerDesign = BuildCanonicalDesign(fpth, gapRatio, ppexRatio)
            Dim magPts As List(Of BHPoint) = BuildSyntheticMagnetPoints(0.3)
            ' Same Br and coercivity as the validation runs, so the geometry shown matches what
            ' the validation solves.
            Dim fc As Double = 0.3 / (4 * Math.PI * 1.0E-07 * 1.05)

            ' Build Lua using geometry-only variant
            Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            IO.Directory.CreateDirectory(tempDir)
            ' The geometry-only script is opened in FEMM for visual inspection; this method never
            ' reads any output from it.
            Dim lua As String = FemmLuaBuilder_Pancake.BuildFringeGeometryOnlyScript(
                design, steelMat, magPts, "SyntheticLinear", fc, 1.05,
                tempDir & IO.Path.DirectorySeparatorChar)

            Dim luaPath As String = IO.Path.Combine(tempDir, "fringe_geom_check.lua")
            IO.File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)

            ' Compute geometry for report
            Dim z1 As Double = design.BackplateThickness
            ' Same Z1/Z2/Z3 stacking as RunValidation; for this case Z3 = 8 + 24 + 8 = 40 mm,
            ' which is also PoleTop.
            Dim z2 As Double = z1 + design.MagnetHeight
            Dim z3 As Double = z2 + design.FrontplateThickness
            Dim poleTop As Double = z3 + design.PoleExtension

            ' ── Write diagnostic report ─────────────────────────────────
            Dim diagPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files\FringeGeometryCheck.txt"
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(diagPath))
            Dim rpt As New Text.StringBuilder()
            rpt.AppendLine("FRINGE GEOMETRY CHECK")
            rpt.AppendLine($"Generated: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            rpt.AppendLine()
            rpt.AppendLine($"Test case: FPTH={fpth}  GR={gapRatio}  PPEX_Ratio={ppexRatio}")
            rpt.AppendLine()
            rpt.AppendLine($"  Geometry: Z1={z1:F2} Z2={z2:F2} Z3={z3:F2} GapCenter={(z2 + z3) / 2.0:F2}")
            rpt.AppendLine($"  PoleTop = {poleTop:F2} mm   (Z3 + PPEX; flush pole = frontplate top)")
            rpt.AppendLine()
            rpt.AppendLine($"  Radial: PPOD={design.PoleOD:F1}  FPID={design.FrontplateID:F1}  MGID={design.MagnetID:F1}  FPOD={design.FrontplateOD:F1}  MGOD={design.MagnetOD:F1}  BPOD={design.BackplateOD:F1}")
            ' With these canonical dimensions the order holds: 40 < 44.8 < 83.6 < 112 < 120 mm.
            rpt.AppendLine("  Must hold: PPOD < FPID < MGID < FPOD < MGOD")
            rpt.AppendLine()
            rpt.AppendLine("CHECK:")
            rpt.AppendLine($"  Pole should end at Z3 = {z3:F2} mm (PPEX=0 → flush with frontplate top)")
            rpt.AppendLine("  Magnet ring must be the outermost radial element")
            rpt.AppendLine()
            rpt.AppendLine("FEMM FILE:")
            rpt.AppendLine($"  {IO.Path.Combine(tempDir, "fringe_geom_check.fem")}")
            ' The report is written before FEMM starts, so it exists even if the launch then
            ' throws.
            IO.File.WriteAllText(diagPath, rpt.ToString())

            ' ── Launch FEMM GUI (non-blocking) ─────────────────────────
            Process.Start(New ProcessStartInfo() With {
                .FileName = FemmExePath,
                .Arguments = $"-lua-script=""{luaPath}""",
                .UseShellExecute = False,
                .CreateNoWindow = False
            })

            ' Empty string means launched. FEMM keeps running after return, and nothing waits for
            ' it or kills it.
            Return String.Empty

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Launches FEMM GUI showing the exact T-pole fringe profile geometry.
    ''' Tests with ShaftOD_Ratio=0.75 so the shaft/disc step is visually obvious.
    ''' </summary>
    Public Shared Function OpenTPoleGeometryCheck(steelMat As SteelBHMaterial) As String
        Try
            ' Same existence check as OpenFringeGeometryCheck.
            If Not IO.File.Exists(FemmExePath) Then
                Return $"FEMM not found at: {FemmExePath}"
            End If

            ' ── Test case: FPTH=8, GR=0.3, PPEX=0.375, ShaftOD=0.75 ──
            Dim fpth As Double = 8.0, gapRatio As Double = 0.3, ppexRatio As Double = 0.375
            ' TPSD = 40 × 0.75 = 30 mm shaft against a 40 mm disc, giving a 5 mm radial step.
            Dim shaftODRatio As Double = 0.75

            ' PPEX = 8 × 0.375 = 3 mm, well under the 24 mm limit that RunSingleProfile skips for
            ' T-poles.
            Dim design As SpeakerDesign = BuildCanonicalDesign(fpth, gapRatio, ppexRatio,
                                                              shaftODRatio:=shaftODRatio)
            Dim magPts As List(Of BHPoint) = BuildSyntheticMagnetPoints(0.3)
            Dim fc As Double = 0.3 / (4 * Math.PI * 1.0E-07 * 1.05)

            Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            IO.Directory.CreateDirectory(tempDir)
            Dim lua As String = FemmLuaBuilder_Pancake.BuildFringeGeometryOnlyScript(
                design, steelMat, magPts, "SyntheticLinear", fc, 1.05,
                tempDir & IO.Path.DirectorySeparatorChar)

            Dim luaPath As String = IO.Path.Combine(tempDir, "fringe_tpole_geom_check.lua")
            IO.File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)

            ' Compute geometry for report
            Dim z1 As Double = design.BackplateThickness
            Dim z2 As Double = z1 + design.MagnetHeight
            Dim z3 As Double = z2 + design.FrontplateThickness
            Dim ppex As Double = design.PoleExtension
            Dim poleTop As Double = z3 + ppex
            ' TPSD is a diameter, so halving it gives the shaft radius: 15 mm here against a 20 mm
            ' pole radius.
            Dim shaftR As Double = design.TPSD / 2.0
            Dim poleR As Double = design.PoleOD / 2.0

            ' ── Write diagnostic report ─────────────────────────────
            Dim diagPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files\FringeTPoleGeometryCheck.txt"
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(diagPath))
            Dim rpt As New Text.StringBuilder()
            rpt.AppendLine("T-POLE FRINGE GEOMETRY CHECK")
            rpt.AppendLine($"Generated: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            rpt.AppendLine()
            rpt.AppendLine($"Test case: FPTH={fpth}  GR={gapRatio}  PPEX_Ratio={ppexRatio}  ShaftOD_Ratio={shaftODRatio}")
            rpt.AppendLine()
            rpt.AppendLine($"  Geometry: Z1={z1:F2} Z2={z2:F2} Z3={z3:F2} GapCenter={(z2 + z3) / 2.0:F2}")
            rpt.AppendLine($"  PoleTop = {poleTop:F2} mm   (Z3 + PPEX)")
            rpt.AppendLine($"  PPEX    = {ppex:F2} mm")
            rpt.AppendLine()
            rpt.AppendLine($"  T-pole: ShaftR={shaftR:F2}  PoleR={poleR:F2}  TPSD={design.TPSD:F2}")
            rpt.AppendLine($"  Shaft: r=0..{shaftR:F2}, Z1..discBot")
            rpt.AppendLine($"  Disc:  r=0..{poleR:F2}, discBot..PoleTop")
            ' For this case 32 − 3 = 29 mm, 21 mm above Z1 = 8, which leaves a visible shaft
            ' section.
            rpt.AppendLine($"  DiscBot ~= Z2 - PPEX = {(z2 - ppex):F2}")
            rpt.AppendLine()
            rpt.AppendLine($"  Radial: ShaftOD={design.TPSD:F1}  PPOD={design.PoleOD:F1}  FPID={design.FrontplateID:F1}  MGID={design.MagnetID:F1}  FPOD={design.FrontplateOD:F1}  MGOD={design.MagnetOD:F1}")
            ' For this case the order holds: 30 < 40 < 44.8 < 83.6 < 112 < 120 mm.
            rpt.AppendLine("  Must hold: ShaftOD < PPOD < FPID < MGID < FPOD < MGOD")
            rpt.AppendLine()
            rpt.AppendLine("CHECK:")
            rpt.AppendLine($"  1. Backplate full width Z0..Z1, r=0..{design.BackplateOD / 2.0:F1}")
            rpt.AppendLine($"  2. Narrow shaft (r={shaftR:F2}) from Z1 up to disc bottom")
            rpt.AppendLine($"  3. Disc widens from r={shaftR:F2} to r={poleR:F2} at step")
            rpt.AppendLine("  4. Step at discBot clearly visible")
            rpt.AppendLine($"  5. Air gap between pole OD (r={poleR:F2}) and FP ID (r={design.FrontplateID / 2.0:F2})")
            rpt.AppendLine("  6. Magnet ring outermost radial element")
            rpt.AppendLine()
            rpt.AppendLine("FEMM FILE:")
            rpt.AppendLine($"  {IO.Path.Combine(tempDir, "fringe_geom_check.fem")}")
            ' As in the flush-pole check, the report is on disk before the FEMM launch is
            ' attempted.
            IO.File.WriteAllText(diagPath, rpt.ToString())

            ' ── Launch FEMM GUI ───────────────────────────────────────
            Process.Start(New ProcessStartInfo() With {
                .FileName = FemmExePath,
                .Arguments = $"-lua-script=""{luaPath}""",
                .UseShellExecute = False,
                .CreateNoWindow = False
            })

            ' Empty string means launched; the FEMM window stays open independently of this call.
            Return String.Empty

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a canonical motor from the grid ratios alone. Pole OD is 40 mm, magnet height 24 mm,
    ''' magnet ID 83.6 mm, backplate thickness equals FPTH, and only MGOD can be changed. Example
    ''' FPTH 8, ratio 0.3, PPEX 0.375: gap 2.4, FPID 44.8, FPOD 112, PPEX 3, winding 88, VC
    ''' 42.88–45.28.
    ''' </summary>
    Public Shared Function BuildCanonicalDesign(fpth_mm As Double,
                                                gapRatio As Double,
                                                ppexRatio As Double,
                                                Optional mgod_mm As Double = 120.0,
                                                Optional shaftODRatio As Double = 1.0) As SpeakerDesign

        Dim gap As Double = fpth_mm * gapRatio
        ' Frontplate bore = pole OD plus twice the radial gap, so the gap ring surrounds the fixed
        ' 40 mm pole.
        Dim fpid As Double = 40.0 + 2.0 * gap
        ' Frontplate and backplate OD are MGOD − FPTH, keeping the magnet ring the outermost part.
        ' This needs MGOD − FPTH > 83.6 mm; with the default 120 mm and FPTH at most 20 it is 100
        ' mm or more.
        Dim fpod As Double = mgod_mm - fpth_mm
        Dim bpod As Double = fpod
        ' Backplate thickness tracks FPTH, so thicker frontplates also scale the return path.
        Dim bpth As Double = fpth_mm
        Dim mgth As Double = 24.0
        ' The ratio is relative to FPTH, e.g. 1.5 × 20 = 30 mm at the largest grid corner.
        Dim ppex As Double = fpth_mm * ppexRatio
        ' Winding height of 11 × FPTH, e.g. 88 mm for FPTH 8.
        Dim winH As Double = fpth_mm * 11.0
        ' The voice-coil bore starts at 20% of the gap above the pole OD, and its radial build
        ' equals the gap, so VCOD = 40 + 2.2 × gap.
        Dim vcid As Double = 40.0 + gap * 1.2

        ' Turns and vent are zero. The fixed 40 mm is written both as PoleOD and as the base of
        ' TPSD, so a ratio of 1.0 means the shaft is as wide as the pole.
        Return New SpeakerDesign() With {
            .BackplateThickness = bpth,
            .BackplateOD = bpod,
            .MagnetHeight = mgth,
            .MagnetID = 83.6,
            .MagnetOD = mgod_mm,
            .FrontplateThickness = fpth_mm,
            .FrontplateID = fpid,
            .FrontplateOD = fpod,
            .PoleOD = 40.0,
            .VentHoleID = 0.0,
            .PoleExtension = ppex,
            .WindingHeight = winH,
            .VCID = vcid,
            .VCOD = vcid + gap,
            .Turns = 0.0,
            .TPSD = 40.0 * shaftODRatio
        }
    End Function

    ''' <summary>
    ''' Ten B-H points on a straight demagnetisation line of relative permeability 1.05, from (0,
    ''' Br) to (−Hc, 0). For Br 0.3 T, Hc = 0.3 / (1.05 μ0) ≈ 227,000 A/m.
    ''' </summary>
    Public Shared Function BuildSyntheticMagnetPoints(br As Double) As List(Of BHPoint)
        ' Same expression as the fc values passed to the Lua builder, so the curve and the
        ' coercivity agree.
        Dim hc As Double = br / (4 * Math.PI * 1.0E-07 * 1.05)
        Dim pts As New List(Of BHPoint)(10)
        ' frac runs from 0 to 1 in steps of 1/9, so the end points are exactly H = 0 and H = −Hc.
        For i As Integer = 0 To 9
            Dim frac As Double = i / 9.0
            Dim h As Double = -hc * frac
            ' B = Br − 1.05 μ0 Hc frac, which is Br × (1 − frac). The Max keeps the last point
            ' from going a rounding error below zero.
            Dim b As Double = Math.Max(br - 4 * Math.PI * 1.0E-07 * 1.05 * hc * frac, 0.0)
            pts.Add(New BHPoint(h, b))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Finds the Br that drives frontplate flux density to satLevel% of bKnee, by bisection with
    ''' one FEMM solve per iteration. The sweep's base passes call it with 0 and get a fixed 0.3 T
    ''' without any solve.
    ''' </summary>
    Public Shared Function TargetBrForSaturation(fpth_mm As Double,
                                                 gapRatio As Double,
                                                 ppexRatio As Double,
                                                 satLevel_Pct As Double,
                                                 steelMat As SteelBHMaterial,
                                                 bKnee As Double,
                                                 repo As MaterialBHRepository,
                                                 Optional fringeRepo As FringeProfileRepository = Nothing,
                                                 Optional shaftODRatio As Double = 1.0) As Double
        ' The base pass uses a fixed Br, which is also the Br the prior below assumes.
        If satLevel_Pct <= 0 Then Return 0.3

        ' Both target and tolerance are in tesla. With bKnee 2.0 T and a 120% target, the search
        ' aims for 2.4 T ± 0.04 T.
        Dim targetFpSat As Double = satLevel_Pct / 100.0 * bKnee
        Dim fpSatTol As Double = 0.02 * bKnee

        ' If the base profile is stored, use its FP saturation as a prior
        ' to narrow the bisection bracket.
        Dim brGuess As Double = 0.8
        Dim havePrior As Boolean = False
        If fringeRepo IsNot Nothing Then
            Dim baseIntGapB As Double = 0.0
            Dim baseFpSat As Double = 0.0
            Dim basePoleSat As Double = 0.0
            ' Always reads the Pancake base profile at the caller's shaft ratio, whatever topology
            ' the caller is sweeping. Stored percentages of 0.1 or less are not used.
            If fringeRepo.GetProfileMeta("Pancake", fpth_mm, gapRatio, ppexRatio, 0.0,
                                         baseIntGapB, baseFpSat, basePoleSat, shaftODRatio) AndAlso baseFpSat > 0.1 Then
                Dim baseFpB As Double = baseFpSat / 100.0 * bKnee
                ' Assumes frontplate B scales linearly with Br from the 0.3 T base. For example,
                ' base 40% and target 100% give 0.3 × 2.5 = 0.75 T, bracketed as 0.5625–0.9375 T.
                brGuess = 0.3 * (targetFpSat / baseFpB)
                ' Keeps the guess within the same 0.2–2.5 T limits that also clamp the bracket.
                brGuess = Math.Max(0.2, Math.Min(2.5, brGuess))
                havePrior = True
            End If
        End If

        ' With a prior, the bracket is ±25% around the guess; without one, it is the full 0.3–2.5
        ' T.
        Dim lo As Double = If(havePrior, brGuess * 0.75, 0.3)
        Dim hi As Double = If(havePrior, brGuess * 1.25, 2.5)
        lo = Math.Max(0.2, lo)
        hi = Math.Min(2.5, hi)
        Dim best As Double = brGuess

        ' Five halvings of a ±25% bracket, or fourteen of the 2.2 T full range (about 0.13 mT).
        ' Every iteration is a full FEMM solve, so this count dominates sweep time.
        For iter As Integer = 1 To If(havePrior, 5, 14)
            Dim mid As Double = (lo + hi) / 2.0
            ' A failed solve returns 0. That reads as under the target, so the bracket moves up.
            Dim fpSat As Double = MeasureFPSaturation(fpth_mm, gapRatio, ppexRatio, mid, steelMat, shaftODRatio)

            ' Stops early once within 2% of knee B.
            If Math.Abs(fpSat - targetFpSat) < fpSatTol Then
                best = mid
                Exit For
            End If

            ' When iterations run out without meeting the tolerance, the last midpoint tried is
            ' returned.
            best = mid
            ' Relies on frontplate B rising with Br: too low raises the lower bound, too high
            ' lowers the upper.
            If fpSat < targetFpSat Then
                lo = mid
            Else
                hi = mid
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' Solves the canonical geometry at the given Br and returns frontplate flux density in tesla,
    ''' or 0 on any failure. Only SatFlux.txt is cleared and read.
    ''' </summary>
    Private Shared Function MeasureFPSaturation(fpth_mm As Double,
                                                gapRatio As Double,
                                                ppexRatio As Double,
                                                br As Double,
                                                steelMat As SteelBHMaterial,
                                                shaftODRatio As Double) As Double
        Try
            Dim design As SpeakerDesign = BuildCanonicalDesign(fpth_mm, gapRatio, ppexRatio,
                                                              shaftODRatio:=shaftODRatio)
            Dim magPts As List(Of BHPoint) = BuildSyntheticMagnetPoints(br)
            Dim fc As Double = br / (4 * Math.PI * 1.0E-07 * 1.05)

            Dim tempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            IO.Directory.CreateDirectory(tempDir)
            ' Deleted first so a failed solve cannot return the previous probe's value.
            Dim satFile As String = IO.Path.Combine(tempDir, "SatFlux.txt")
            If IO.File.Exists(satFile) Then IO.File.Delete(satFile)

            Dim lua As String = FemmLuaBuilder_Pancake.BuildFringeProfileScript(
                design, steelMat, magPts, "SyntheticLinear", fc, 1.05,
                tempDir & IO.Path.DirectorySeparatorChar)

            Dim luaPath As String = IO.Path.Combine(tempDir, "fringe_sat_probe.lua")
            IO.File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)

            ' A missing SatFlux file counts as failure even when FEMM exited in time.
            If Not RunFemm(luaPath) OrElse Not IO.File.Exists(satFile) Then
                Return 0.0
            End If

            Dim fpSatPerc As Double = 0.0, poleSatPerc As Double = 0.0, bpSatPerc As Double = 0.0
            ' Same knee definition as ParseSatFlux uses internally, so the percentage converts
            ' back to tesla exactly.
            Dim bKnee As Double = steelMat.BHPoints.Max(Function(p) p.B)
            ParseSatFlux(satFile, design, steelMat, fpSatPerc, poleSatPerc, bpSatPerc)
            ' Undoes ParseSatFlux's percentage and gives flux / area in tesla. The 125% cap
            ' survives the round trip, so the result never exceeds 1.25 × bKnee, and targets above
            ' that cannot be matched.
            Return fpSatPerc / 100.0 * bKnee

        Catch
            ' Any exception reads as zero flux, which TargetBrForSaturation treats as under
            ' target.
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' For every grid point with a stored base profile, stores the ratio of coil-region mean B at
    ''' each saturation level to the same mean at the base level. Example: base 0.90 T and 80% level
    ''' 0.81 T give a correction of 0.9.
    ''' </summary>
    Private Shared Sub BuildSatCorrectionTable(topology As String,
                                               steelMat As SteelBHMaterial,
                                               bKnee As Double,
                                               fringeRepo As FringeProfileRepository,
                                               progress As IProgress(Of SweepProgress),
                                               ct As Threading.CancellationToken,
                                               startTime As DateTime,
                                               ByRef completed As Integer,
                                               total As Integer,
                                               errors As List(Of String))
        For Each fpth As Double In FpthValues
            For Each gr As Double In GapRatioValues
                For Each pr As Double In PpexRatioValues
                    If ct.IsCancellationRequested Then Return

                    Dim baseIntGapB As Double = 0.0
                    Dim baseFpSat As Double = 0.0
                    Dim basePoleSat As Double = 0.0
                    ' Always reads profiles with shaft ratio 1.0, so T-pole sweeps do not get
                    ' their own corrections here.
                    Dim baseExists As Boolean = fringeRepo.GetProfileMeta(topology, fpth, gr, pr, 0.0,
                        baseIntGapB, baseFpSat, basePoleSat, 1.0)
                    If Not baseExists Then Continue For

                    ' Same coil-region mean as for the saturated profiles, so the ratio compares
                    ' like with like.
                    Dim intCoilB_Knee As Double = ComputeIntCoilBFromProfile(topology, fpth, gr, pr, 0.0,
                        fringeRepo, baseIntGapB)
                    If intCoilB_Knee <= 0 Then Continue For

                    For Each satLevel As Double In SatLevels
                        ' Level 0 is the reference itself, and its ratio would always be 1.
                        If satLevel = 0.0 Then Continue For

                        Dim satIntGapB As Double = 0.0
                        Dim satFpSat As Double = 0.0
                        Dim satPoleSat As Double = 0.0
                        Dim satExists As Boolean = fringeRepo.GetProfileMeta(topology, fpth, gr, pr, satLevel,
                            satIntGapB, satFpSat, satPoleSat, 1.0)
                        If Not satExists Then Continue For

                        Dim intCoilB_Sat As Double = ComputeIntCoilBFromProfile(topology, fpth, gr, pr, satLevel,
                            fringeRepo, satIntGapB)
                        If intCoilB_Sat <= 0 Then Continue For

                        ' Both values are positive at this point because of the guards above, so
                        ' the ratio is finite and positive.
                        Dim correction As Double = intCoilB_Sat / intCoilB_Knee
                        fringeRepo.SaveSatCorrection(topology, fpth, gr, pr, satLevel, intCoilB_Sat, correction)
                    Next

                    ' Counts once per FPTH/gap/PPEX point, including points with no corrections.
                    ' The total passed in is not used to cap this count.
                    completed += 1
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mean of the stored normalised profile over ±FPTH/2 around index 150, scaled back to tesla by
    ''' the stored IntGapB. Returns 0 when the profile is absent or too short, which callers treat
    ''' as skip.
    ''' </summary>
    Private Shared Function ComputeIntCoilBFromProfile(topology As String,
                                                       fpth_mm As Double,
                                                       gapRatio As Double,
                                                       ppexRatio As Double,
                                                       satLevel_Pct As Double,
                                                       fringeRepo As FringeProfileRepository,
                                                       intGapB_T As Double) As Double
        Dim profile As Double() = fringeRepo.GetProfile(topology, fpth_mm, gapRatio, ppexRatio, satLevel_Pct, 1.0)
        ' The 10-sample minimum mirrors the sweep's raw-data minimum; a valid stored profile has
        ' 301 samples.
        If profile Is Nothing OrElse profile.Length < 10 Then Return 0.0

        ' FPTH/2 in sample units, since ds = (FPTH + 46)/300. For FPTH 8, 150 × 8/54 = 22.2, which
        ' CInt rounds to 22.
        Dim halfWindMid As Integer = CInt(150.0 * fpth_mm / (fpth_mm + 46.0))
        Dim gapIdxStart As Integer = Math.Max(0, 150 - halfWindMid)
        Dim gapIdxEnd As Integer = Math.Min(profile.Length - 1, 150 + halfWindMid)

        Dim sum As Double = 0.0
        For i As Integer = gapIdxStart To gapIdxEnd
            sum += profile(i)
        Next
        ' Indices 128–172 for FPTH 8 give 45 samples. The clamps keep the count positive for short
        ' arrays.
        Dim meanNorm As Double = sum / (gapIdxEnd - gapIdxStart + 1)

        ' The profile was divided by IntGapB when stored, so multiplying by it restores tesla.
        Return meanNorm * intGapB_T
    End Function

    ''' <summary>
    ''' Samples the raw FEMM line at 301 equally spaced positions and divides by IntGapB. The array
    ''' length and the index-150 convention used by RunValidation and ComputeIntCoilBFromProfile
    ''' depend on the 300 intervals here.
    ''' </summary>
    Private Shared Function ResampleAndNormalise(profileRaw As List(Of FemmProfilePoint),
                                                 fpth_mm As Double,
                                                 bpth As Double,
                                                 fpth As Double,
                                                 mgth As Double,
                                                 windH As Double,
                                                 intGapB As Double) As Double()

        ' Interpolation needs at least two points, and a near-zero divisor would give non-finite
        ' values.
        If profileRaw.Count < 2 OrElse intGapB < 1.0E-06 Then Return Nothing

        Dim z1 As Double = bpth + 1.0
        Dim fullWinTop As Double = bpth + mgth + fpth + 23.0
        ' (Z3 + 23) − (Z1 + 1) = MagnetHeight + FPTH + 22. The span therefore depends only on FPTH
        ' once the magnet is the canonical 24 mm.
        Dim ds As Double = (fullWinTop - z1) / 300.0
        Dim arr(0 To 300) As Double

        ' Positions run from 0 to 300 × ds in the profile's own coordinate. Anything beyond the
        ' raw data range takes the nearest end value from LinearInterp.
        For i As Integer = 0 To 300
            Dim pos As Double = i * ds
            ' Divides by the gap mean, so 1.0 means equal to the average gap field.
            arr(i) = LinearInterp(profileRaw, pos) / intGapB
        Next

        Return arr
    End Function

    ''' <summary>
    ''' Piecewise-linear lookup that needs positions in ascending order. Out-of-range positions
    ''' clamp to the first or last B.
    ''' </summary>
    Private Shared Function LinearInterp(profile As List(Of FemmProfilePoint), pos As Double) As Double
        If profile.Count = 0 Then Return 0.0
        ' The clamping keeps the ends of the resampled array flat instead of extrapolated.
        If pos <= profile(0).Position Then Return profile(0).B
        If pos >= profile(profile.Count - 1).Position Then Return profile(profile.Count - 1).B

        ' Linear scan of every segment per call, so resampling costs about 301 × point count
        ' comparisons. Example: points (1, 0.5) and (2, 0.7) at pos 1.25 give t = 0.25 and B =
        ' 0.55.
        For i As Integer = 0 To profile.Count - 2
            If profile(i).Position <= pos AndAlso profile(i + 1).Position >= pos Then
                Dim t As Double = (pos - profile(i).Position) / (profile(i + 1).Position - profile(i).Position)
                Return profile(i).B + t * (profile(i + 1).B - profile(i).B)
            End If
        Next
        ' Reached only when no segment brackets pos, which is possible with unordered positions;
        ' that sample becomes 0.
        Return 0.0
    End Function

    ''' <summary>
    ''' Parses SatFlux.txt.
    ''' Expected format: three lines — pole flux, backplate flux, frontplate flux (Wb).
    ''' Each flux is divided by its cross-section area and expressed as % of the steel's knee B.
    ''' Output percentages are capped at 125%.
    ''' </summary>
    Public Shared Sub ParseSatFlux(filePath As String,
                                   design As SpeakerDesign,
                                   steelMat As SteelBHMaterial,
                                   ByRef fp_Sat_Pct As Double,
                                   ByRef pole_Sat_Pct As Double,
                                   ByRef bp_Sat_Pct As Double)
        ' Zeroed first so that every early exit or exception leaves all three at 0, never at stale
        ' values from the caller.
        fp_Sat_Pct = 0.0 : pole_Sat_Pct = 0.0 : bp_Sat_Pct = 0.0
        Try
            Dim lines() As String = IO.File.ReadAllLines(filePath)
            ' Fewer than three lines, or any unparsable line, ends parsing with all outputs still
            ' zero.
            If lines.Length < 3 Then Exit Sub

            Dim rawPoleFlux As Double, rawBpFlux As Double, rawFpFlux As Double
            If Not Double.TryParse(lines(0).Trim(), Globalization.NumberStyles.Float,
                                    Globalization.CultureInfo.InvariantCulture, rawPoleFlux) Then Exit Sub
            If Not Double.TryParse(lines(1).Trim(), Globalization.NumberStyles.Float,
                                    Globalization.CultureInfo.InvariantCulture, rawBpFlux) Then Exit Sub
            If Not Double.TryParse(lines(2).Trim(), Globalization.NumberStyles.Float,
                                    Globalization.CultureInfo.InvariantCulture, rawFpFlux) Then Exit Sub

            ' The sign of FEMM's flux integral depends on direction, so only magnitude is used.
            rawPoleFlux = Math.Abs(rawPoleFlux)
            rawBpFlux = Math.Abs(rawBpFlux)
            rawFpFlux = Math.Abs(rawFpFlux)

            Dim poleR As Double = design.PoleOD / 2.0
            Dim ventR As Double = design.VentHoleID / 2.0

            Dim bKnee As Double = steelMat.BHPoints.Max(Function(p) p.B)
            ' The knee is the largest B in the steel's BH table. A non-positive value would make
            ' the percentages meaningless.
            If bKnee <= 0 Then Exit Sub

            ' Areas (m²) the pole, backplate and frontplate fluxes pass through
            Dim poleArea As Double = Math.PI * (poleR * poleR - ventR * ventR) * 1.0E-06
            ' Side wall of a cylinder at the pole radius through the backplate thickness, in m²,
            ' converted from mm². For FPTH 8 that is π × 8 × 40 mm² ≈ 1.005e-3 m².
            Dim bpArea As Double = Math.PI * design.BackplateThickness * design.PoleOD * 1.0E-06
            ' Cylinder at the frontplate bore. For FPTH 8 and gap ratio 0.3 that is π × 44.8 × 8
            ' mm² ≈ 1.126e-3 m², whereas the solid 40 mm pole face is ≈ 1.257e-3 m².
            Dim fpArea As Double = Math.PI * design.FrontplateID * design.FrontplateThickness * 1.0E-06

            ' Percent = flux / area / knee × 100, capped at 125. For example, 2.5e-3 Wb on the
            ' pole with a 2.0 T knee gives 99.5%.
            If poleArea > 0 Then pole_Sat_Pct = Math.Min(rawPoleFlux / poleArea / bKnee * 100.0, 125.0)
            If bpArea > 0 Then bp_Sat_Pct = Math.Min(rawBpFlux / bpArea / bKnee * 100.0, 125.0)
            If fpArea > 0 Then fp_Sat_Pct = Math.Min(rawFpFlux / fpArea / bKnee * 100.0, 125.0)

        Catch
            ' Leave zeros
        End Try
    End Sub

    ''' <summary>
    ''' Estimates the remaining time as seconds per profile × profiles left, then reports a fresh
    ''' snapshot. Does nothing when no progress sink is given.
    ''' </summary>
    Private Shared Sub ReportProgress(progress As IProgress(Of SweepProgress),
                                      topology As String,
                                      fpth As Double, gr As Double, pr As Double, sat As Double,
                                      done As Integer, total As Integer, msg As String,
                                      elapsedSec As Double,
                                      Optional recentRateSec As Double = 0.0)
        If progress Is Nothing Then Return
        Dim avgSec As Double
        If recentRateSec > 0 Then
            avgSec = recentRateSec
        ElseIf done > 0 Then
            avgSec = elapsedSec / done
        Else
            avgSec = 92.0   ' no samples yet; use a conservative default estimate
        End If
        ' Example: a 30 s recent average with 100 profiles left gives 3000 s. This can turn
        ' negative if done ever exceeds total.
        Dim remaining As Double = avgSec * (total - done)

        ' CurrentShaftODRatio is not set here and stays at its default.
        progress.Report(New SweepProgress With {
            .CurrentTopology = topology,
            .CurrentFpth = fpth,
            .CurrentGapRatio = gr,
            .CurrentPpexRatio = pr,
            .CurrentSatLevel = sat,
            .ProfilesComplete = done,
            .ProfilesTotal = total,
            .StatusMessage = msg,
            .ElapsedSeconds = elapsedSec,
            .EstimatedRemainingSeconds = remaining
        })
    End Sub

    ''' <summary>
    ''' Starts FEMM hidden through the shell and blocks up to the timeout. It returns whether FEMM
    ''' exited in time, not whether the solve succeeded.
    ''' </summary>
    Private Shared Function RunFemm(luaPath As String) As Boolean
        Dim psi As New ProcessStartInfo() With {
            .FileName = FemmExePath,
            .Arguments = $"-lua-script=""{luaPath}""",
            .UseShellExecute = True,
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        Using p As Process = Process.Start(psi)
            ' Process.Start can return Nothing with shell execution, for example when no new
            ' process is created; that counts as failure.
            If p Is Nothing Then Return False
            ' Blocks the calling thread, which in the sweep is the Task.Run worker rather than the
            ' UI thread.
            Dim exited As Boolean = p.WaitForExit(FemmTimeoutMs)
            If Not exited Then
                Try
                    p.Kill()
                Catch
                End Try
            End If
            ' A killed process reports False, so the caller never parses output from a cut-off
            ' solve.
            Return exited
        End Using
    End Function

    ''' <summary>
    ''' Reads whitespace-separated lines and keeps the first two numbers of each as position and B.
    ''' Any other line is skipped, and read errors leave whatever had been parsed so far.
    ''' </summary>
    Friend Shared Function ParseBProfile(filePath As String) As List(Of FemmProfilePoint)
        Dim result As New List(Of FemmProfilePoint)()
        Try
            ' ReadLines streams the file. A missing file throws here, and the Catch turns that
            ' into an empty list.
            For Each line In IO.File.ReadLines(filePath)
                ' Splitting on spaces and tabs with empty entries removed tolerates any column
                ' alignment.
                Dim parts() As String = line.Trim().Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Double, b As Double
                If parts.Length >= 2 AndAlso
                   Double.TryParse(parts(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pos) AndAlso
                   Double.TryParse(parts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, b) Then
                    result.Add(New FemmProfilePoint(pos, b))
                End If
            Next
        Catch
            ' Return empty list — caller checks count
        End Try
        ' Callers treat fewer than 10 points as failure, so a partial list from a mid-file error
        ' is usually rejected.
        Return result
    End Function

    ''' <summary>
    ''' Profiles a sweep over the chosen FPTH values will solve: the gap and PPEX grid per FPTH, times
    ''' the shaft ratios when T-pole profiles are included, times the base pass plus satCount
    ''' saturation passes. Grid points RunSingleProfile skips are still counted.
    ''' </summary>
    Public Shared Function EstimateProfileCount(fpths As IEnumerable(Of Double), satCount As Integer, includeTPole As Boolean?) As Integer
        Dim shaftCount As Integer = If(includeTPole = True, ShaftODRatioValues.Length + 1, 1)
        Return fpths.Count() * GapRatioValues.Length * PpexRatioValues.Length * shaftCount * (1 + satCount)
    End Function

    ''' <summary>
    ''' Runs every base profile first and then the saturation passes, all on a worker thread. Grid
    ''' points already stored are skipped, so the sweep can be resumed. Returns a summary string
    ''' rather than throwing for per-point failures.
    ''' </summary>
    Public Shared Async Function RunSweepAsync(steelName As String,
                                               topology As String,
                                               repo As MaterialBHRepository,
                                               fringeRepo As FringeProfileRepository,
                                               progress As IProgress(Of SweepProgress),
                                               ct As Threading.CancellationToken,
                                               Optional runSatPasses As Boolean = True,
                                               Optional fpthSubset As Double() = Nothing,
                                               Optional shaftODSubset As Double() = Nothing) As Task(Of String)
        Dim startTime As DateTime = DateTime.UtcNow
        ' An empty or missing subset means the full grid.
        Dim fpthArr = If(fpthSubset IsNot Nothing AndAlso fpthSubset.Length > 0, fpthSubset, FpthValues)
        ' Without a subset, only the plain pole (ratio 1.0) is swept. This also makes the T-pole
        ' skip in RunSingleProfile inactive.
        Dim shOdArr = If(shaftODSubset IsNot Nothing AndAlso shaftODSubset.Length > 0, shaftODSubset, {1.0})
        ' Full default grid: 9 × 18 × 9 × 1 = 1458 base points.
        Dim baseCount As Integer = fpthArr.Length * GapRatioValues.Length * PpexRatioValues.Length * shOdArr.Length
        ' Four saturation levels include the base level, so the full default sweep counts 5832,
        ' matching TotalAllProfiles.
        Dim totalProfiles As Integer = baseCount * If(runSatPasses, SatLevels.Length, 1)
        Dim completed As Integer = 0
        Dim errors As New List(Of String)()
        ' Holds the durations of the last eight solved profiles, giving a rolling rate that reacts
        ' to slow regions of the grid.
        Dim recentTimes As New Queue(Of Double)(8)

        ' Table setup happens before the material lookup, so it runs even when the sweep then
        ' fails on a missing steel.
        fringeRepo.CreateTablesIfNotExist()

        Dim steelMat As SteelBHMaterial = repo.GetSteelMaterialByName(steelName)
        If steelMat Is Nothing Then
            Return $"Steel material '{steelName}' not found in DB."
        End If
        If steelMat.BHPoints Is Nothing OrElse steelMat.BHPoints.Count < 2 Then
            Return $"Steel material '{steelName}' has no BH curve data."
        End If
        ' Same knee definition as ParseSatFlux, so the saturation targets and the measured
        ' percentages share one scale.
        Dim bKnee As Double = steelMat.BHPoints.Max(Function(p) p.B)

        ' The whole sweep runs on one worker thread, so completed, errors and recentTimes are only
        ' touched from there and need no locking. The token passed here only prevents starting if
        ' cancellation is already requested.
        Await Threading.Tasks.Task.Run(
            Sub()
                For Each fpth As Double In fpthArr
                    For Each gr As Double In GapRatioValues
                        For Each pr As Double In PpexRatioValues
                            For Each shOd As Double In shOdArr
                                ' Exit Sub leaves the whole lambda, including the saturation
                                ' passes. The partial count and errors are still summarised below.
                                If ct.IsCancellationRequested Then Exit Sub

                                ' ── Base canonical pass (Br = 0.3T, generic, full length) ───────
                                If Not fringeRepo.ProfileExists(topology, fpth, gr, pr, 0.0, shOd) Then
                                    ' 0 when nothing has been timed yet, which makes
                                    ' ReportProgress fall back to elapsed / done or its default.
                                    Dim avgRate As Double = If(recentTimes.Count > 0, recentTimes.Average(), 0.0)
                                    Dim odDesc As String = If(shOd < 0.999, $"  ShOD={shOd:F2}", "")
                                    ReportProgress(progress, topology, fpth, gr, pr, 0.0,
                                                   completed, totalProfiles,
                                                   $"FPTH={fpth}mm  GR={gr:F2}  PPEX_R={pr:F2}  Sat=Base{odDesc}",
                                                   (DateTime.UtcNow - startTime).TotalSeconds, avgRate)
                                    Dim profSw As DateTime = DateTime.UtcNow
                                    ' Level 0 returns 0.3 T without a FEMM solve, so base points
                                    ' cost one solve each.
                                    Dim targetBr As Double = TargetBrForSaturation(fpth, gr, pr, 0.0, steelMat, bKnee, repo, fringeRepo)
                                    Dim err As String = RunSingleProfile(topology, fpth, gr, pr, 0.0, targetBr, steelMat, fringeRepo, shOd)
                                    If err <> "" Then errors.Add($"Base {fpth}/{gr}/{pr}/ShOD={shOd:F2}: {err}")
                                    ' Duration in seconds of the Br search plus the profile solve.
                                    ' Only points actually solved are timed, so skipped points do
                                    ' not distort the rate.
                                    Dim elapsedMs As Double = (DateTime.UtcNow - profSw).TotalSeconds
                                    If recentTimes.Count >= 8 Then recentTimes.Dequeue()
                                    recentTimes.Enqueue(elapsedMs)
                                End If
                                ' Counted whether solved, skipped or failed, so progress moves
                                ' through already-stored points.
                                completed += 1
                            Next
                        Next
                    Next
                Next

                ' ── Saturation passes (only when runSatPasses = True) ───────────────
                If runSatPasses Then
                    ' Runs after all base profiles exist, so TargetBrForSaturation can use each
                    ' base frontplate saturation to narrow its bisection.
                    For Each fpth As Double In fpthArr
                        For Each gr As Double In GapRatioValues
                            For Each pr As Double In PpexRatioValues
                                For Each shOd As Double In shOdArr
                                    For Each satLevel As Double In SatLevels
                                        ' Level 0 was handled by the base loop.
                                        If satLevel = 0.0 Then Continue For
                                        If ct.IsCancellationRequested Then Exit Sub
                                        ' Already stored points are counted and skipped without
                                        ' FEMM.
                                        If fringeRepo.ProfileExists(topology, fpth, gr, pr, satLevel, shOd) Then
                                            completed += 1
                                            Continue For
                                        End If
                                        Dim avgRate As Double = If(recentTimes.Count > 0, recentTimes.Average(), 0.0)
                                        Dim odDesc As String = If(shOd < 0.999, $"  ShOD={shOd:F2}", "")
                                        ReportProgress(progress, topology, fpth, gr, pr, satLevel,
                                                       completed, totalProfiles,
                                                       $"FPTH={fpth}mm  GR={gr:F2}  PPEX_R={pr:F2}  Sat={satLevel:F0}%{odDesc}",
                                                       (DateTime.UtcNow - startTime).TotalSeconds, avgRate)
                                        Dim profSw As DateTime = DateTime.UtcNow
                                        Dim targetBr As Double = TargetBrForSaturation(fpth, gr, pr, satLevel, steelMat, bKnee, repo, fringeRepo, shOd)
                                        Dim err As String = RunSingleProfile(topology, fpth, gr, pr, satLevel, targetBr, steelMat, fringeRepo, shOd)
                                        If err <> "" Then errors.Add($"Sat{satLevel} {fpth}/{gr}/{pr}/ShOD={shOd:F2}: {err}")
                                        Dim elapsedMs As Double = (DateTime.UtcNow - profSw).TotalSeconds
                                        If recentTimes.Count >= 8 Then recentTimes.Dequeue()
                                        recentTimes.Enqueue(elapsedMs)
                                        completed += 1
                                    Next
                                Next
                            Next
                        Next
                    Next

                    ' Runs after all saturation profiles, because it needs both base and saturated
                    ' profiles. It is passed a copy of completed, so its per-point increments do
                    ' not add to the profile count reported below.
                    Dim corrCompleted As Integer = completed
                    BuildSatCorrectionTable(topology, steelMat, bKnee, fringeRepo, progress, ct, startTime, corrCompleted, totalProfiles, errors)
                End If  ' runSatPasses
            End Sub, ct)
        ' Measured after the worker finishes, so it covers FEMM time and repository writes.
        Dim totalSec As Double = (DateTime.UtcNow - startTime).TotalSeconds

        If errors.Count = 0 Then
            Return $"Sweep complete. {completed} profiles in {totalSec:F0}s."
        Else
            ' Only the first error is returned in full; the others are only counted.
            Return $"Sweep complete with {errors.Count} errors in {totalSec:F0}s. First: {errors(0)}"
        End If
    End Function

End Class
End Namespace
