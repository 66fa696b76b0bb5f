Imports FenneLio.Data
Imports FenneLio.Data.Data
Imports FenneLio.Data.Entities
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Calculations.MotorCalculatorBH
Imports ZenbeDor.Models
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Namespace Calibration
    ''' <summary>
    ''' Orchestrates the calibration run. Loops over presets × steels, runs both BH and
    ''' FEMM on each, captures results, writes per-test CSV rows and detailed log entries.
    '''
    ''' Threading: the BH and FEMM calculations run on background threads via Task.Run.
    ''' Progress is reported via events. Cancellable via the CancellationToken passed to RunAsync.
    '''
    ''' File output: writes a CSV progressively (one row appended per completed test) so
    ''' a crash mid-run still leaves usable data, and a .log file alongside for detailed
    ''' diagnostics.
    ''' </summary>
    Public Class CalibrationRunner

        ' ---------- Required infrastructure (set by caller before RunAsync) ----------

        Private ReadOnly _dbContext As DatabaseContext
        Private ReadOnly _bhRepo As MaterialBHRepository

        ' ---------- Settings (set by caller before RunAsync) ----------

        Public Property OutputDirectory As String = "C:\Projects\FenneLioSolution\Diagnostic Files\CalibrationSuite\"
        ''' <summary>
        ''' Left empty, RunAsync fills it with a timestamped name and stores it back. A second run
        ''' on the same instance then reuses that name: the CSV is overwritten, but the log is
        ''' appended to.
        ''' </summary>
        Public Property OutputBaseFilename As String = ""

        ' ---------- Events ----------

        ''' <summary>Progress signal: current test index (1-based), total count, and a short status label.</summary>
        Public Event ProgressChanged(currentTest As Integer, totalTests As Integer, label As String)

        ''' <summary>Per-test completion signal. Caller appends a row to its DataGrid.</summary>
        Public Event TestCompleted(result As CalibrationResult)

        ''' <summary>General-purpose log message — caller writes to the log pane.</summary>
        Public Event LogMessage(message As String)

        ''' <summary>Run finished (success or cancelled). Carries final results + file paths.</summary>
        Public Event RunComplete(results As List(Of CalibrationResult), csvPath As String, logPath As String)

        ' ---------- Construction ----------

        Public Sub New(dbContext As DatabaseContext, bhRepo As MaterialBHRepository)
            ' Kept for RunBH, which passes it to MotorCalculatorBH.Calculate; the FEMM path uses
            ' _bhRepo instead, so each engine gets its material data through its own source.
            _dbContext = dbContext
            ' Used only by RunFEMM, for both RunSimulation and RunBLDirect.
            _bhRepo = bhRepo
        End Sub

        ' ---------- Public entry point ----------

        ''' <summary>
        ''' Run the calibration suite. Awaits presets-steels cross-product, runs both
        ''' engines per test, marshals results back via events. Returns the full result
        ''' list at completion.
        ''' </summary>
        Public Async Function RunAsync(presets As List(Of GeometryPreset),
                                       steelMaterials As List(Of String),
                                       cancellationToken As CancellationToken) _
            As Task(Of List(Of CalibrationResult))

            Dim allResults As New List(Of CalibrationResult)
            ' One test per preset and steel pair, so 3 presets × 4 steels gives 12. If either list
            ' is empty this is 0, the loop body never runs, and the run reports 0 of 0 passed.
            Dim totalTests = presets.Count * steelMaterials.Count
            Dim currentIndex As Integer = 0

            ' Prepare output paths
            Try
                ' This is a no-op when the directory already exists. Failure here aborts before
                ' any file is touched, so RunComplete carries empty paths.
                Directory.CreateDirectory(OutputDirectory)
            Catch ex As Exception
                RaiseEvent LogMessage($"ERROR: cannot create output directory '{OutputDirectory}': {ex.Message}")
                RaiseEvent RunComplete(allResults, "", "")
                Return allResults
            End Try

            If String.IsNullOrEmpty(OutputBaseFilename) Then
                ' Only the time of the first run is used, because the property keeps the generated
                ' value.
                OutputBaseFilename = $"calibration_{DateTime.Now:yyyyMMdd_HHmmss}"
            End If
            Dim csvPath = Path.Combine(OutputDirectory, OutputBaseFilename & ".csv")
            Dim logPath = Path.Combine(OutputDirectory, OutputBaseFilename & ".log")

            ' Write CSV header (overwrite if file exists)
            Try
                ' WriteAllText replaces any existing CSV. All later rows are appended after this
                ' header, so it must succeed first; otherwise the run ends with empty paths and no
                ' log file.
                File.WriteAllText(csvPath, CalibrationResult.CsvHeader() & Environment.NewLine)
            Catch ex As Exception
                RaiseEvent LogMessage($"ERROR: cannot write CSV '{csvPath}': {ex.Message}")
                RaiseEvent RunComplete(allResults, "", "")
                Return allResults
            End Try

            ' AppendLog creates the log file on first use. Its own time prefix has no date, so the
            ' full date appears only in these start and end lines.
            AppendLog(logPath, $"=== Calibration Suite started at {DateTime.Now:yyyy-MM-dd HH:mm:ss} ===")
            AppendLog(logPath, $"Presets: {presets.Count}    Materials: {steelMaterials.Count}    Total tests: {totalTests}")
            AppendLog(logPath, $"Output CSV: {csvPath}")
            AppendLog(logPath, "")

            ' Loop presets × steels
            For Each preset In presets
                For Each steelName In steelMaterials

                    ' Cancellation is checked only between tests. A request made during a test is
                    ' seen here on the next pass, after that test's result has been stored,
                    ' written to CSV and raised.
                    If cancellationToken.IsCancellationRequested Then
                        AppendLog(logPath, "=== Run cancelled by user ===")
                        RaiseEvent LogMessage("Run cancelled by user.")
                        RaiseEvent RunComplete(allResults, csvPath, logPath)
                        Return allResults
                    End If

                    ' The index is incremented before reporting, so labels run from 1 to
                    ' totalTests.
                    currentIndex += 1
                    Dim label = $"[{currentIndex}/{totalTests}] {preset.Name} | {steelName}"
                    RaiseEvent ProgressChanged(currentIndex, totalTests, label)
                    AppendLog(logPath, $"--- {label} ---")

                    ' Run the test (its calculations run on background threads so the UI stays responsive)
                    Dim testResult = Await RunOneTestAsync(preset, steelName, cancellationToken)
                    ' Every result is kept, whatever its status, including a Cancelled one from a
                    ' test that was interrupted.
                    allResults.Add(testResult)

                    ' Append the row to the CSV immediately (crash-safety)
                    AppendCsvRow(csvPath, testResult)

                    ' Log details
                    AppendLog(logPath, $"  Status: {testResult.Status}    Elapsed: {testResult.ElapsedSeconds:F1}s")
                    ' Engine values are logged only on Success, because every failure path in
                    ' RunOneTestAsync returns before the later fields are filled.
                    If testResult.Status = CalibrationStatus.Success Then
                        AppendLog(logPath, $"  BH Bg={testResult.BH_Bg:F1}G  IntB={testResult.BH_IntCoilB:F4}T  BL={testResult.BH_BL:F4}T*m")
                        AppendLog(logPath, $"  FEMM Bg={testResult.FEMM_Bg:F1}G  IntB={testResult.FEMM_IntCoilB:F4}T  BL={testResult.FEMM_BL:F4}T*m  BLDirect={testResult.FEMM_BLDirect:F4}T*m")
                        ' The two-section format always shows a sign: 1.234 prints as "+1.23",
                        ' -0.5 as "-0.50", and zero takes the first section as "+0.00".
                        AppendLog(logPath, $"  Diff% Bg={testResult.Diff_Bg:+0.00;-0.00}  IntB={testResult.Diff_IntCoilB:+0.00;-0.00}  BL={testResult.Diff_BL:+0.00;-0.00}  BLDirect={testResult.Diff_BLDirect:+0.00;-0.00}")
                    End If
                    If Not String.IsNullOrEmpty(testResult.ErrorMessage) Then
                        AppendLog(logPath, $"  Error: {testResult.ErrorMessage}")
                    End If
                    AppendLog(logPath, "")

                    ' Raised after the CSV and log writes, so the row is already on disk when
                    ' handlers run. When RunAsync is awaited from the UI thread, the code after
                    ' each Await resumes there, so this event is raised on that thread.
                    RaiseEvent TestCompleted(testResult)
                Next
            Next

            ' Run complete — count successes
            Dim nSuccess As Integer = 0
            For Each r In allResults
                ' Only Success counts. The Failed figure below is total minus successes, so it
                ' also includes Cancelled and geometry-invalid tests.
                If r.Status = CalibrationStatus.Success Then nSuccess += 1
            Next
            AppendLog(logPath, $"=== Calibration Suite complete at {DateTime.Now:yyyy-MM-dd HH:mm:ss} ===")
            AppendLog(logPath, $"Total: {allResults.Count}    Success: {nSuccess}    Failed: {allResults.Count - nSuccess}")

            RaiseEvent LogMessage($"Run complete. {nSuccess} of {allResults.Count} tests passed.")
            ' This is the only completion path that passes real file paths on a finished run. The
            ' cancel path above also passes them, while the early setup failures pass empty
            ' strings.
            RaiseEvent RunComplete(allResults, csvPath, logPath)
            Return allResults
        End Function

        ' ---------- Single-test execution (BH then FEMM, both on background threads) ----------

        Private Async Function RunOneTestAsync(preset As GeometryPreset,
                                               steelName As String,
                                               cancellationToken As CancellationToken) _
            As Task(Of CalibrationResult)

            ' Status starts as Running, and every return path below overwrites it with a final
            ' status.
            Dim result As New CalibrationResult With {
                .PresetName = preset.Name,
                .SteelMaterial = steelName,
                .MagnetMaterial = preset.MagnetMaterial,
                .TimeStarted = DateTime.Now,
                .Status = CalibrationStatus.Running
            }

            Dim sw As New Stopwatch()
            sw.Start()

            ' The inner Try blocks turn engine failures into specific statuses. This outer Catch
            ' handles everything else, such as the validator or the capture steps throwing, as
            ' Failed_Other.
            Try
                ' ---- Pre-flight geometry validation ----
                Dim validation = GeometryValidator.Validate(preset)
                ' An invalid preset returns before either engine runs. All validation errors are
                ' joined with "; " into one message.
                If Not validation.IsValid Then
                    result.Status = CalibrationStatus.Failed_GeometryInvalid
                    result.ErrorMessage = "Geometry invalid: " & String.Join("; ", validation.Errors)
                    Return result
                End If

                ' ---- Build BH input and run on background thread ----
                Dim bhResult As MotorCalculatorBH.MotorResultBH = Nothing
                Try
                    ' The token only stops the delegate if it has not started yet. RunBH itself
                    ' gets no token, so a BH calculation already running completes before
                    ' cancellation can take effect. BH and FEMM are awaited in turn, so they never
                    ' run at the same time.
                    bhResult = Await Task.Run(Function() RunBH(preset, steelName), cancellationToken)
                Catch ocex As OperationCanceledException
                    ' This Catch must stay before the general Exception catch. A cancellation is
                    ' also an Exception, and VB takes the first matching Catch, so reversed order
                    ' would record it as a failure.
                    result.Status = CalibrationStatus.Cancelled
                    result.ErrorMessage = "Cancelled during BH calc"
                    Return result
                Catch ex As Exception
                    result.Status = CalibrationStatus.Failed_Other
                    result.ErrorMessage = $"BH calc exception: {ex.Message}"
                    Return result
                End Try

                ' ---- Validate BH outcome ----
                If bhResult Is Nothing Then
                    ' A null result is classed as non-convergence, the same as an error message
                    ' from the engine.
                    result.Status = CalibrationStatus.Failed_BHNonConvergence
                    result.ErrorMessage = "BH returned null result"
                    Return result
                End If
                If Not String.IsNullOrEmpty(bhResult.ErrorMessage) Then
                    result.Status = CalibrationStatus.Failed_BHNonConvergence
                    result.ErrorMessage = "BH: " & bhResult.ErrorMessage
                    Return result
                End If

                ' Material sanity checks (BH silent fallback)
                If Not String.IsNullOrEmpty(bhResult.SteelMaterialUsed) AndAlso
                   Not bhResult.SteelMaterialUsed.Equals(steelName, StringComparison.OrdinalIgnoreCase) Then
                    ' The comparison ignores case and is skipped when the engine reports no
                    ' material name. A fallback means BH used different steel than FEMM will, so
                    ' the pair is failed rather than compared.
                    result.Status = CalibrationStatus.Failed_Other
                    result.ErrorMessage = $"Steel material '{steelName}' not in DB — BH fell back to '{bhResult.SteelMaterialUsed}'"
                    Return result
                End If
                If Not String.IsNullOrEmpty(bhResult.MagnetMaterialUsed) AndAlso
                   Not bhResult.MagnetMaterialUsed.Equals(preset.MagnetMaterial, StringComparison.OrdinalIgnoreCase) Then
                    result.Status = CalibrationStatus.Failed_Other
                    result.ErrorMessage = $"Magnet material '{preset.MagnetMaterial}' not in DB — BH fell back to '{bhResult.MagnetMaterialUsed}'"
                    Return result
                End If

                ' ---- Capture BH outputs ----
                result.BH_Bg = bhResult.GapFluxDensity
                result.BH_IntCoilB = bhResult.IntegratedCoilB
                ' BL is the integrated coil flux density times the total wire length, taken as
                ' Turns × π × VCID, with VCID divided by 1000 to give metres. For example,
                ' IntCoilB 1.0, 100 turns and VCID 25.4 give 1.0 × 100 × 0.0798 ≈ 7.98 T*m.
                result.BH_BL = result.BH_IntCoilB * preset.Turns * Math.PI * (preset.VCID / 1000.0)
                result.BH_FPSat = bhResult.FrontplateSaturation
                result.BH_BPSat = bhResult.BackplateSaturation
                result.BH_PoleSat = bhResult.PoleSaturation
                result.BH_Iterations = bhResult.Iterations
                result.BH_Converged = bhResult.Converged
                result.BH_Br_Used = bhResult.Br_Used
                result.BH_SigT = bhResult.SigT
                result.BH_SigP = bhResult.SigP

                ' ---- Build FEMM input and run on background thread ----
                Dim femmResult As FemmResults = Nothing
                Try
                    ' The same token rule applies here: it prevents the FEMM run from starting but
                    ' does not stop one in progress.
                    femmResult = Await Task.Run(Function() RunFEMM(preset, steelName), cancellationToken)
                Catch ocex As OperationCanceledException
                    result.Status = CalibrationStatus.Cancelled
                    result.ErrorMessage = "Cancelled during FEMM run"
                    Return result
                Catch ex As Exception
                    result.Status = CalibrationStatus.Failed_FEMMError
                    result.ErrorMessage = $"FEMM exception: {ex.Message}"
                    Return result
                End Try

                ' ---- Validate FEMM outcome ----
                If femmResult Is Nothing Then
                    result.Status = CalibrationStatus.Failed_FEMMError
                    result.ErrorMessage = "FEMM returned null result"
                    Return result
                End If
                ' A FEMM run that reports failure ends the test; its message is kept with a "FEMM:
                ' " prefix.
                If Not femmResult.Success Then
                    result.Status = CalibrationStatus.Failed_FEMMError
                    result.ErrorMessage = "FEMM: " & femmResult.ErrorMessage
                    Return result
                End If

                ' ---- Capture FEMM outputs ----
                result.FEMM_Bg = femmResult.IntGapB * 10000.0
                result.FEMM_IntCoilB = femmResult.IntCoilB
                ' Uses the same formula as BH_BL, so the two BL figures differ only through
                ' IntCoilB.
                result.FEMM_BL = result.FEMM_IntCoilB * preset.Turns * Math.PI * (preset.VCID / 1000.0)
                result.FEMM_BLDirect = femmResult.BLDirect
                result.FEMM_FPSat = femmResult.FrontplateSaturation
                result.FEMM_BPSat = femmResult.BackplateSaturation
                result.FEMM_PoleSat = femmResult.PoleSaturation
                result.FEMM_FPPeakB = femmResult.FPFluxBPeak
                result.FEMM_BPPeakB = femmResult.BPFluxBPeak
                result.FEMM_PolePeakB = femmResult.PoleFluxBPeak

                ' Success is set only here, after both engines have passed every check.
                result.Status = CalibrationStatus.Success
                Return result

            Catch ex As Exception
                result.Status = CalibrationStatus.Failed_Other
                result.ErrorMessage = $"Unexpected error: {ex.Message}"
                Return result
            Finally
                ' Finally runs on every exit, including the early Returns above. Elapsed time is
                ' therefore written into result for failed and cancelled tests as well.
                sw.Stop()
                result.ElapsedSeconds = sw.Elapsed.TotalSeconds
            End Try
        End Function

        ' ---------- BH wrapper (synchronous, called inside Task.Run) ----------

        Private Function RunBH(preset As GeometryPreset, steelName As String) As MotorCalculatorBH.MotorResultBH
            ' Both engines are built from the same preset fields so their outputs stay comparable.
            ' Any Topology other than "TPole" becomes Standard, with the shaft diameter forced to
            ' 0.
            Dim inp As New MotorCalculatorBH.MotorInputBH With {
                .Geometry = If(preset.Topology = "TPole",
                    MotorCalculatorBH.MotorGeometry.TPole,
                    MotorCalculatorBH.MotorGeometry.Standard),
                .TPoleShaftID = If(preset.Topology = "TPole", preset.TPSD, 0),
                .FrontplateOD = preset.FPOD,
                .FrontplateID = preset.FPID,
                .FrontplateThickness = preset.FPTH,
                .MagnetOD = preset.MGOD,
                .MagnetID = preset.MGID,
                .MagnetThickness = preset.MGTH,
                .BackplateOD = preset.BPOD,
                .BackplateThickness = preset.BPTH,
                .PoleDiameter = preset.PPOD,
                .PoleExtension = preset.PPEX,
                .VentHoleID = preset.VHID,
                .WindingHeight = preset.WindingHeight,
                .VCID = preset.VCID,
                .NVentHoles = preset.PVNUM,
                .VentHoleDiam = preset.PVDIA,
                .BumpDepth = preset.BumpDepth,
                .MagnetMaterialName = preset.MagnetMaterial,
                .SteelMaterialName = steelName,
                .OperatingTemp = preset.Temperature,
                .Turns = preset.Turns
            }
            ' The call is synchronous and runs on the Task.Run thread that RunOneTestAsync awaits.
            Return MotorCalculatorBH.Calculate(inp, _dbContext)
        End Function

        ' ---------- FEMM wrapper (synchronous, called inside Task.Run) ----------

        Private Function RunFEMM(preset As GeometryPreset, steelName As String) As FemmResults
            ' Mirrors the BH input field for field under different property names; for example,
            ' MGTH feeds MagnetHeight here and MagnetThickness in BH. It also carries VCOD, which
            ' BH does not receive.
            Dim design As New SpeakerDesign With {
                .FrontplateOD = preset.FPOD,
                .FrontplateID = preset.FPID,
                .FrontplateThickness = preset.FPTH,
                .MagnetOD = preset.MGOD,
                .MagnetID = preset.MGID,
                .MagnetHeight = preset.MGTH,
                .BackplateOD = preset.BPOD,
                .BackplateThickness = preset.BPTH,
                .PoleOD = preset.PPOD,
                .PoleExtension = preset.PPEX,
                .VentHoleID = preset.VHID,
                .PerimeterVentDiameter = preset.PVDIA,
                .PerimeterVentCount = preset.PVNUM,
                .BackplateBumpDepth = preset.BumpDepth,
                .TPSD = If(preset.Topology = "TPole", preset.TPSD, 0),
                .WindingHeight = preset.WindingHeight,
                .VCID = preset.VCID,
                .VCOD = preset.VCOD,
                .Turns = preset.Turns
            }

            Dim result = FemmInterface.RunSimulation(design, steelName, preset.MagnetMaterial, preset.Temperature, _bhRepo)
            ' The BL Direct run happens only after a successful simulation with a real coil: VCOD
            ' above VCID, VCID above 0, and at least one turn. Otherwise BLDirect stays as
            ' RunSimulation returned it.
            If result IsNot Nothing AndAlso result.Success AndAlso design.VCOD > design.VCID AndAlso design.VCID > 0 AndAlso design.Turns > 0 Then
                Try
                    ' An exception here is swallowed. The main simulation result is still
                    ' returned, and BLDirect keeps its earlier value.
                    Dim blDirect = FemmInterface.RunBLDirect(design, steelName, preset.MagnetMaterial, preset.Temperature, _bhRepo)
                    result.BLDirect = blDirect
                Catch ex As Exception
                    ' BL Direct is diagnostic only — don't let its failure affect calibration results
                End Try
            End If
            Return result
        End Function

        ' ---------- Helpers ----------

        Private Sub AppendCsvRow(csvPath As String, result As CalibrationResult)
            Try
                ' Each row is appended on its own. If one write fails, only a warning is raised:
                ' the run continues, and the result stays in the returned list and the log.
                File.AppendAllText(csvPath, result.ToCsvRow() & Environment.NewLine)
            Catch ex As Exception
                RaiseEvent LogMessage($"WARNING: failed to write CSV row for {result.PresetName}/{result.SteelMaterial}: {ex.Message}")
            End Try
        End Sub

        Private Sub AppendLog(logPath As String, message As String)
            Try
                ' Every line gets a time-only prefix. Any write failure is ignored, so a missing
                ' or locked log never stops the run or raises an event.
                File.AppendAllText(logPath, $"{DateTime.Now:HH:mm:ss}  {message}{Environment.NewLine}")
            Catch ex As Exception
                ' Silent — log failure shouldn't take down the run
            End Try
        End Sub

    End Class

End Namespace
