' Drives an external finite-element program from .NET: it resolves both materials through
' LoadMaterials, has the Lua builder classes produce a script, writes the script into WorkDir,
' runs the program on it under a lock with a timeout, and then reads the text files the script
' left behind. Motor runs hand those files to the builders' parsers. Sweep and probe runs go
' through RunStatusScript, which judges success from a status file and a CSV result file, and the
' To… mappers turn the rows into typed points. Every successful LoadMaterials overwrites the Last*
' names and conductivities, and the matrix and L(i) calls that name no material read them back.
' RunScript and CancelLxFISweep share _current and _cancelled. Initialise must run first for any
' call that passes no repository.
Imports System.IO
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Models

Namespace Calculations.FEMM

    ''' <summary>
    ''' Design, materials and temperature of a Le(f) run at x = 0.
    ''' </summary>
    Public Class LeSweepSetup
        Public Property Design As SpeakerDesign
        Public Property SteelGrade As String
        Public Property MagnetGrade As String
        ''' <summary>
        ''' Passed as the run temperature by the two pancake Le solvers; their conductivity lookup
        ''' through MaterialSigmas still loads the materials at 20 °C whatever this holds.
        ''' </summary>
        Public Property TemperatureC As Double = 20.0
    End Class

    ''' <summary>
    ''' Runs the FE program (FEMM 4.2, or any program at FemmExePath that takes
    ''' -lua-script=&lt;file&gt;) on the scripts of the Lua builders and reads the result files the
    ''' scripts write into WorkDir (%TEMP%/SpeaDFEMM). One script runs at a time; calls share the
    ''' work folder and its file names. Materials come from the B-H repository by name; the magnet
    ''' is entered linear with its remanence at the run temperature.
    ''' </summary>
    Public Module FemmInterface

        ''' <summary>
        ''' Used only when neither an explicit value nor the settings file gives a non-empty path;
        ''' the getter then caches it like any other value.
        ''' </summary>
        Public Const DefaultFemmExePath As String = "C:\femm42\bin\femm.exe"
        ''' <summary>
        ''' μ0 = 4π·10⁻⁷ H/m links remanence and coercivity of the linear magnet: with Br = 1.2 T
        ''' and μrec = 1.05, hc = 1.2 / (1.2566e-6 · 1.05) ≈ 9.09e5 A/m.
        ''' </summary>
        Private Const Mu0 As Double = 4 * Math.PI * 0.0000001

        ''' <summary>
        ''' Empty or Nothing means "not resolved yet"; the getter fills it on first read.
        ''' </summary>
        Private _femmExePath As String

        ''' <summary>
        ''' Path of the FE program. Unless set here it comes from the FemmExePath setting in
        ''' settings.json, whose default is C:\femm42\bin\femm.exe.
        ''' </summary>
        Public Property FemmExePath As String
            Get
                ' Settings are loaded only while the cached value is empty, so after the first
                ' successful read later edits to settings.json are not seen until the setter
                ' clears the field.
                If String.IsNullOrEmpty(_femmExePath) Then _femmExePath = AppSettings.Load().FemmExePath
                If String.IsNullOrEmpty(_femmExePath) Then _femmExePath = DefaultFemmExePath
                Return _femmExePath
            End Get
            Set(value As String)
                ' Assigning Nothing or "" makes the next read resolve the path from settings, then
                ' the default, again.
                _femmExePath = value
            End Set
        End Property

        ''' <summary>
        ''' All script, status and result file names are relative to this folder; results are read
        ''' from it right after RunScript returns, so it must not change between a run and its
        ''' read-back.
        ''' </summary>
        Public Property WorkDir As String = Path.Combine(Path.GetTempPath(), "SpeaDFEMM")

        ''' <summary>Longest time one script may run before the FE program is stopped.</summary>
        Public Property TimeoutMs As Integer = 1_800_000

        ''' <summary>Repository used when a caller passes none; set by Initialise.</summary>
        Public Property MaterialRepository As MaterialBHRepository

        ''' <summary>Materials of the last run, used by the calls that name none.</summary>
        Public Property LastSteelName As String = "1006 Steel"
        ''' <summary>
        ''' These two names stand until the first LoadMaterials that finds both materials and a
        ''' remanence; after that they hold the most recently loaded pair, including loads done only
        ''' for conductivities by MaterialSigmas.
        ''' </summary>
        Public Property LastMagnetName As String = "Y35"
        ''' <summary>
        ''' 6 MS/m is the same fallback LoadMaterials uses when the steel row has no positive
        ''' conductivity.
        ''' </summary>
        Friend Property LastSteelSigma_MSm As Double = 6.0
        ''' <summary>
        ''' 0 treats the magnet as non-conducting until a table value is loaded; negative table
        ''' values are clamped to 0.
        ''' </summary>
        Friend Property LastMagnetSigma_MSm As Double = 0.0

        ''' <summary>
        ''' Held by RunScript for the whole wait on the FE program, so a second caller blocks until
        ''' the first run ends, for up to TimeoutMs. CancelLxFISweep does not take it, so it can act
        ''' while a run is waiting.
        ''' </summary>
        Private ReadOnly _runLock As New Object()
        ''' <summary>
        ''' Non-Nothing only while RunScript is waiting on a process; CancelLxFISweep kills whatever
        ''' it holds.
        ''' </summary>
        Private _current As Process
        ''' <summary>
        ''' Reset to False at the start of every RunScript, so a cancel issued while no run is
        ''' active is cleared by the next run.
        ''' </summary>
        Private _cancelled As Boolean

        ''' <summary>
        ''' Stays Nothing until Initialise; ShortingSigma then falls back to its fixed
        ''' conductivities.
        ''' </summary>
        Private _shortingRepo As ShortingMaterialRepository

        ''' <summary>
        ''' Builds both repositories on the same database context. MaterialRepository becomes the
        ''' default that LoadMaterials uses whenever a caller passes Nothing.
        ''' </summary>
        Public Sub Initialise(dbContext As FenneLio.Data.Data.DatabaseContext)
            MaterialRepository = New MaterialBHRepository(dbContext)
            _shortingRepo = New ShortingMaterialRepository(dbContext)
        End Sub

#Region "Result types"
        ''' <summary>
        ''' One row of LxFISweep.txt as ToLxFI maps it: columns 0 to 10 in declared order, with any
        ''' column missing from a short row read as 0. The Re/Im pairs are the real and imaginary
        ''' parts the script writes.
        ''' </summary>
        Public Class LxFIPoint
            Public Property X_mm As Double
            Public Property Freq_Hz As Double
            Public Property I_A As Double
            Public Property L_H As Double
            Public Property R_ohm As Double
            Public Property Re_Lambda As Double
            Public Property Im_Lambda As Double
            Public Property Re_Current As Double
            Public Property Im_Current As Double
            Public Property Re_Voltage As Double
            Public Property Im_Voltage As Double
        End Class

        ''' <summary>
        ''' DiagnosticStatus holds "OK n points", "CANCELLED", the text of a run error, the script's
        ''' first ERROR line, or "ERROR " plus a load or exception message. Points can hold rows
        ''' even when Success is False.
        ''' </summary>
        Public Class LxFIResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property StatusLines As New List(Of String)
            Public Property Points As New List(Of LxFIPoint)
        End Class

        ''' <summary>
        ''' One row of LiProbe.txt: bias ampere-turns, bias current, probe frequency, L and R in
        ''' columns 0 to 4.
        ''' </summary>
        Public Class LiProbePoint
            Public Property NI_At As Double
            Public Property Ibias_A As Double
            Public Property F_Hz As Double
            Public Property L_H As Double
            Public Property R_ohm As Double
        End Class

        Public Class LiProbeResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property StatusLines As New List(Of String)
            Public Property Points As New List(Of LiProbePoint)
        End Class

        ''' <summary>
        ''' An LxFIPoint cut down to position, frequency, L and R by RunLeXFSweep_CYoke; the test
        ''' current is not kept.
        ''' </summary>
        Public Class LeXFPoint
            Public Property X_mm As Double
            Public Property Freq_Hz As Double
            Public Property L_eff_H As Double
            Public Property R_L_ohm As Double
        End Class

        Public Class LeXFResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property StatusLines As New List(Of String)
            Public Property Points As New List(Of LeXFPoint)
        End Class

        ''' <summary>
        ''' Filled from an LiProbePoint: Bias_A comes from the Ibias column, and the NI column is
        ''' dropped.
        ''' </summary>
        Public Class LeIFPoint
            Public Property Freq_Hz As Double
            Public Property Bias_A As Double
            Public Property L_inc_H As Double
            Public Property R_L_ohm As Double
        End Class

        Public Class LeIFResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property StatusLines As New List(Of String)
            Public Property Points As New List(Of LeIFPoint)
        End Class

        ''' <summary>
        ''' Taken from the first point of a one-case sweep; Success is True only if the sweep
        ''' succeeded and returned at least one point.
        ''' </summary>
        Public Class LeAcResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property Le_H As Double
            Public Property R_L_ohm As Double
            Public Property Re_Current As Double
            Public Property Im_Current As Double
            Public Property Re_Lambda As Double
            Public Property Im_Lambda As Double
        End Class

        ''' <summary>
        ''' An LxFIPoint per frequency, without position and current; the Re/Im values are copied
        ''' unchanged.
        ''' </summary>
        Public Class LeFreqSweepPoint
            Public Property Frequency_Hz As Double
            Public Property L_eff_H As Double
            Public Property R_L_ohm As Double
            Public Property Re_Current As Double
            Public Property Im_Current As Double
            Public Property Re_Lambda As Double
            Public Property Im_Lambda As Double
            Public Property Re_Voltage As Double
            Public Property Im_Voltage As Double
        End Class

        ''' <summary>
        ''' Unlike the other result types it carries no StatusLines, so only DiagnosticStatus tells
        ''' why a sweep failed.
        ''' </summary>
        Public Class LeFreqSweepResult
            Public Property Success As Boolean
            Public Property DiagnosticStatus As String = ""
            Public Property Points As New List(Of LeFreqSweepPoint)
        End Class
#End Region

#Region "Running the FE program"
        ''' <summary>
        ''' Looks both materials up and gives the magnet as a linear material: recoil permeability
        ''' muRec and coercivity hc = Br(T) / (μ0 μrec). Returns "" or the reason it failed.
        ''' </summary>
        Friend Function LoadMaterials(steelName As String, magnetName As String, temperature As Double,
                                      repo As MaterialBHRepository,
                                      ByRef steel As SteelBHMaterial, ByRef magnetPoints As List(Of BHPoint),
                                      ByRef hc As Double, ByRef muRec As Double) As String
            ' A repository passed in wins; Nothing falls back to the one set by Initialise.
            Dim r As MaterialBHRepository = If(repo, MaterialRepository)
            If r Is Nothing Then Return "No material database is loaded for FEMM."
            ' Steel is looked up first; if it is missing the magnet is never checked and the
            ' reported reason names only the steel.
            steel = r.GetSteelMaterialByName(steelName)
            If steel Is Nothing Then Return $"Steel material '{steelName}' not found."
            Dim mag As MagnetBHMaterial = r.GetMagnetMaterialByName(magnetName)
            If mag Is Nothing Then Return $"Magnet material '{magnetName}' not found."
            ' A non-positive recoil permeability is replaced by 1.05 before it enters hc.
            muRec = If(mag.MuRec > 0, mag.MuRec, 1.05)
            ' Remanence fallback chain: the value at the run temperature, then the stored Br, then
            ' Br rebuilt from Hc. For example, Hc = 900,000 A/m with μrec = 1.05 gives Br ≈
            ' 1.3195e-6 · 9e5 ≈ 1.19 T.
            Dim br As Double = mag.GetBrAtTemp(temperature)
            If br <= 0 Then br = mag.Br_Tesla
            If br <= 0 AndAlso mag.Hc_Am > 0 Then br = Mu0 * muRec * mag.Hc_Am
            If br <= 0 Then Return $"Magnet material '{magnetName}' has no remanence."
            ' Coercivity of the linear magnet is chosen so that μ0 · μrec · hc returns the
            ' remanence exactly; the 1.2 T example gives hc ≈ 9.09e5 A/m.
            hc = br / (Mu0 * muRec)
            ' Always returned empty, so the builders receive no magnet B-H points and the magnet
            ' is described by hc and muRec alone.
            magnetPoints = New List(Of BHPoint)()
            ' Reached only when both materials exist and a remanence was found; an early return
            ' leaves the previous Last* values untouched.
            LastSteelName = steelName
            LastMagnetName = magnetName
            ' The tables hold conductivity in MS/m, as ShortingMaterialRepository reads it.
            LastSteelSigma_MSm = If(steel.Conductivity > 0, steel.Conductivity, 6.0)
            ' Negative magnet conductivity is clamped to 0; zero stays zero.
            LastMagnetSigma_MSm = Math.Max(mag.Conductivity, 0.0)
            Return ""
        End Function

        ''' <summary>
        ''' Creates the work folder on demand and overwrites any script of the same name. The ASCII
        ''' encoding writes any non-ASCII character, for example in a path, as '?'.
        ''' </summary>
        Private Function WriteScript(lua As String, scriptName As String) As String
            Directory.CreateDirectory(WorkDir)
            Dim luaPath As String = Path.Combine(WorkDir, scriptName)
            File.WriteAllText(luaPath, lua, System.Text.Encoding.ASCII)
            Return luaPath
        End Function

        ''' <summary>
        ''' Starts the FE program on the script and returns at once (geometry checks that stay
        ''' open for inspection). "" means started.
        ''' </summary>
        Friend Function StartFemm(lua As String, scriptName As String) As String
            ' Unlike RunScript this takes no lock and does not set _current, so the window it
            ' opens is neither serialised with other runs nor reachable by CancelLxFISweep.
            If Not File.Exists(FemmExePath) Then Return $"FEMM not found at: {FemmExePath}"
            Dim luaPath As String = WriteScript(lua, scriptName)
            ' No wait follows; "" only means Process.Start returned, not that the script ran.
            Process.Start(New ProcessStartInfo(FemmExePath, $"-lua-script=""{luaPath}""") With {.UseShellExecute = False})
            Return ""
        End Function

        ''' <summary>
        ''' Runs the script to the end. "" when the FE program exited in time, "CANCELLED" after
        ''' CancelLxFISweep, else the reason.
        ''' </summary>
        Friend Function RunScript(lua As String, scriptName As String) As String
            ' The existence check, script write, run and cancel check all happen inside the lock,
            ' so two scripts never run through this method at the same time.
            SyncLock _runLock
                If Not File.Exists(FemmExePath) Then Return $"FEMM not found at: {FemmExePath}"
                Dim luaPath As String = WriteScript(lua, scriptName)
                ' Cleared before the process starts so a cancel left over from an earlier run does
                ' not mark this one.
                _cancelled = False
                ' The path is quoted so spaces in the temp folder survive. The working directory
                ' is WorkDir, and no console window is shown.
                Dim psi As New ProcessStartInfo(FemmExePath, $"-lua-script=""{luaPath}""") With {
                    .UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = WorkDir}
                Using p As Process = Process.Start(psi)
                    ' Guards the case where Process.Start hands back no process object.
                    If p Is Nothing Then Return "FEMM process could not be started."
                    ' Published so CancelLxFISweep, called from another thread, can kill this
                    ' process while WaitForExit blocks.
                    _current = p
                    Try
                        ' On timeout the whole process tree is killed; a Kill failure, for example
                        ' because the process exited just then, is ignored and the timeout is
                        ' still reported.
                        If Not p.WaitForExit(TimeoutMs) Then
                            Try : p.Kill(True) : Catch : End Try
                            ' The default 1,800,000 ms reads as "1800 s".
                            Return $"FEMM timed out after {TimeoutMs / 1000} s."
                        End If
                    Finally
                        ' Cleared even when the wait throws, so a later cancel cannot kill a
                        ' process that no longer belongs to a run.
                        _current = Nothing
                    End Try
                End Using
                ' A cancel kills the process, WaitForExit then returns True, and this flag turns
                ' that exit into "CANCELLED". The exit code is never read, so "" means only that
                ' the program ended in time.
                If _cancelled Then Return "CANCELLED"
                Return ""
            End SyncLock
        End Function

        ''' <summary>Stops the running FE program; the interrupted call reports CANCELLED.</summary>
        Public Sub CancelLxFISweep()
            ' The flag is set before the kill so the woken RunScript already sees it when it
            ' checks.
            _cancelled = True
            ' Read once into a local, because RunScript can set the field to Nothing between the
            ' test and the kill.
            Dim p As Process = _current
            If p IsNot Nothing Then
                Try : p.Kill(True) : Catch : End Try
            End If
        End Sub

        ''' <summary>
        ''' Removes result files left by an earlier run, so a run that writes nothing cannot be
        ''' judged on stale output.
        ''' </summary>
        Private Sub DeleteOutputs(ParamArray names() As String)
            For Each n In names
                Dim p As String = Path.Combine(WorkDir, n)
                If File.Exists(p) Then File.Delete(p)
            Next
        End Sub

        ''' <summary>
        ''' A missing file gives an empty list, and lines of only whitespace are dropped; the kept
        ''' lines are not trimmed, so exact-match checks by callers see any trailing spaces.
        ''' </summary>
        Private Function ReadLines(name As String) As List(Of String)
            Dim p As String = Path.Combine(WorkDir, name)
            If Not File.Exists(p) Then Return New List(Of String)()
            Return File.ReadAllLines(p).Where(Function(l) l.Trim().Length > 0).ToList()
        End Function

        ''' <summary>Numeric CSV rows of a result file; the header and unreadable lines are skipped.</summary>
        Private Function ReadRows(name As String) As List(Of Double())
            ' A line becomes a row only if every comma-separated field parses as a number in the
            ' invariant culture. "x_mm,f_Hz,I_A" is dropped, while "0,100,1.5,0.0012,3.4" gives
            ' five values. Rows may differ in length.
            Dim rows As New List(Of Double())
            For Each line In ReadLines(name)
                Dim parts = line.Split(","c)
                Dim vals(parts.Length - 1) As Double
                Dim ok As Boolean = True
                For i = 0 To parts.Length - 1
                    ' The first bad field rejects the whole line; an empty field such as in "1,,2"
                    ' counts as bad.
                    If Not Double.TryParse(parts(i).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vals(i)) Then ok = False : Exit For
                Next
                If ok Then rows.Add(vals)
            Next
            Return rows
        End Function

        ''' <summary>
        ''' Runs a sweep or probe script and judges it from its status file: ERROR lines, a missing
        ''' DONE or no result rows make it fail. Configuration-error scripts write LxFIStatus.txt
        ''' even for probes, so that file is read when the probe's own status file is missing.
        ''' </summary>
        Private Function RunStatusScript(lua As String, scriptName As String, statusFile As String, resultFile As String,
                                         ByRef statusLines As List(Of String), ByRef rows As List(Of Double()),
                                         ByRef diag As String) As Boolean
            ' LxFIStatus.txt is also removed for probes, so the fallback read cannot pick up a
            ' status left by an earlier L(x,F,I) sweep.
            DeleteOutputs(statusFile, resultFile, "LxFIStatus.txt")
            Dim err As String = RunScript(lua, scriptName)
            statusLines = ReadLines(statusFile)
            If statusLines.Count = 0 Then statusLines = ReadLines("LxFIStatus.txt")
            ' Rows are read even after a failed run, so a failed result can still carry the points
            ' written before the failure.
            rows = ReadRows(resultFile)
            Dim errLine As String = statusLines.FirstOrDefault(Function(l) l.StartsWith("ERROR"))
            ' Order of judgement: cancel, run error, the script's first ERROR line, no DONE line,
            ' no rows. A status holding both ERROR and DONE therefore fails with the ERROR line.
            If err = "CANCELLED" Then
                diag = "CANCELLED"
            ElseIf err <> "" Then
                diag = err
            ElseIf errLine IsNot Nothing Then
                diag = errLine
            ElseIf Not statusLines.Contains("DONE") Then
                diag = "INCOMPLETE no DONE in " & statusFile
            ElseIf rows.Count = 0 Then
                diag = "NO_ROWS " & resultFile & " is empty"
            Else
                diag = $"OK {rows.Count} points"
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' A column beyond the end of a short row reads as 0, so rows with fewer fields still map
        ''' without an index error.
        ''' </summary>
        Private Function Col(r As Double(), i As Integer) As Double
            Return If(i < r.Length, r(i), 0.0)
        End Function
#End Region

#Region "Magnetostatic motor runs"
        Public Function RunSimulation(design As SpeakerDesign, steelName As String, magnetName As String,
                                      temperature As Double, repo As MaterialBHRepository) As FemmResults
            ' The temperature is set on the early object so failure results also report it.
            Dim res As New FemmResults With {.SimulationTemperature = temperature}
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err = "" Then
                    ' Deletes the seven files the motor script writes, so ParseSimulationResults
                    ' sees only this run's output.
                    DeleteOutputs("FemmGap.txt", "FemmProfile.txt", "FemmCoil.txt", "FemmPole.txt", "FemmBP.txt", "FemmFP.txt", "FemmAxis.txt")
                    err = RunScript(FemmLuaBuilder.BuildSimulationScript(design, steel, pts, magnetName, hc, muRec, WorkDir), "motor_sim.lua")
                End If
                If err <> "" Then
                    res.ErrorMessage = err
                    Return res
                End If
                ' The parser returns a new object, which is why the temperature is set again
                ' afterwards.
                res = FemmLuaBuilder.ParseSimulationResults(design, steel, WorkDir)
                res.SimulationTemperature = temperature
            Catch ex As Exception
                res.Success = False
                res.ErrorMessage = ex.Message
            End Try
            Return res
        End Function

        ''' <summary>BL in T·m of the design's coil; throws when the run gives no value.</summary>
        Public Function RunBLDirect(design As SpeakerDesign, steelName As String, magnetName As String,
                                    temperature As Double, repo As MaterialBHRepository) As Double
            ' Uses the same material load and the same script builder as RunSimulation, switched
            ' to its BL-only output.
            Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
            Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
            If err = "" Then
                DeleteOutputs("BLDirect.txt")
                err = RunScript(FemmLuaBuilder.BuildSimulationScript(design, steel, pts, magnetName, hc, muRec, WorkDir, blDirect:=True), "bl_direct.lua")
            End If
            ' Unlike the other runs, failures throw InvalidOperationException instead of returning
            ' a status.
            If err <> "" Then Throw New InvalidOperationException("BL direct: " & err)
            Dim bl As Double
            Dim lines = ReadLines("BLDirect.txt")
            ' Only the first non-blank line is parsed, in the invariant culture.
            If lines.Count = 0 OrElse Not Double.TryParse(lines(0).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, bl) Then
                Throw New InvalidOperationException("BL direct: FEMM wrote no BLDirect.txt value.")
            End If
            ' The sign is dropped: -3.2 and 3.2 both return 3.2.
            Return Math.Abs(bl)
        End Function

        Public Function RunSimulationCYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput, steelName As String, magnetName As String,
                                           temperature As Double, repo As MaterialBHRepository) As FemmCYokeResults
            Dim res As New FemmCYokeResults With {.SimulationTemperature = temperature}
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err = "" Then
                    ' The folder is created before it is listed, because GetFiles throws when the
                    ' directory does not exist.
                    Directory.CreateDirectory(WorkDir)
                    ' Every PlotCYoke*.txt is deleted by pattern, so files from earlier runs
                    ' cannot feed this run's parse.
                    For Each f In Directory.GetFiles(WorkDir, "PlotCYoke*.txt")
                        File.Delete(f)
                    Next
                    err = RunScript(FemmLuaBuilder_CYoke.BuildSimulationScript(input, steel, pts, magnetName, hc, muRec, WorkDir), "cyoke_sim.lua")
                End If
                If err <> "" Then
                    res.ErrorMessage = err
                    Return res
                End If
                ' Results are parsed from the C-yoke output files; the temperature is restored on
                ' the returned object, as in RunSimulation.
                res = FemmLuaBuilder_CYoke.ParseSimulationResults(input, WorkDir)
                res.SimulationTemperature = temperature
            Catch ex As Exception
                res.Success = False
                res.ErrorMessage = ex.Message
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Runs a script that only creates a file and quits: "" when the FE program ran it,
        ''' else the reason.
        ''' </summary>
        Public Function RunTestScript() As String
            Try
                DeleteOutputs("femm_test.txt")
                ' The script creates a document, points mydir at the work folder in the form
                ' LuaDir produces, writes one marker line and quits. Without quit the process
                ' would not exit and RunScript would wait until the timeout.
                Dim lua As String = "create(0)" & vbLf &
                    $"mydir = ""{FemmLuaBuilder_Pancake.LuaDir(WorkDir)}""" & vbLf &
                    "hideconsole()" & vbLf &
                    "local fh = openfile(mydir .. ""femm_test.txt"", ""w"")" & vbLf &
                    "write(fh, ""FEMM_TEST_OK\n"")" & vbLf &
                    "closefile(fh)" & vbLf &
                    "quit()" & vbLf
                Dim err As String = RunScript(lua, "femm_test.lua")
                If err <> "" Then Return err
                ' The check needs a line equal to FEMM_TEST_OK; an exit in time alone does not
                ' count as success.
                If Not ReadLines("femm_test.txt").Contains("FEMM_TEST_OK") Then Return "FEMM ran but the test script wrote no result."
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function
#End Region

#Region "L(x,F,I) sweeps and L(i) probes"
        ''' <summary>
        ''' Keeps the file's row order; each column is placed by index through Col.
        ''' </summary>
        Private Function ToLxFI(ok As Boolean, diag As String, status As List(Of String), rows As List(Of Double())) As LxFIResult
            Return New LxFIResult With {
                .Success = ok, .DiagnosticStatus = diag, .StatusLines = status,
                .Points = rows.Select(Function(r) New LxFIPoint With {
                    .X_mm = Col(r, 0), .Freq_Hz = Col(r, 1), .I_A = Col(r, 2), .L_H = Col(r, 3), .R_ohm = Col(r, 4),
                    .Re_Lambda = Col(r, 5), .Im_Lambda = Col(r, 6), .Re_Current = Col(r, 7), .Im_Current = Col(r, 8),
                    .Re_Voltage = Col(r, 9), .Im_Voltage = Col(r, 10)}).ToList()}
        End Function

        ''' <summary>
        ''' Same mapping pattern as ToLxFI, for the five probe columns.
        ''' </summary>
        Private Function ToLiProbe(ok As Boolean, diag As String, status As List(Of String), rows As List(Of Double())) As LiProbeResult
            Return New LiProbeResult With {
                .Success = ok, .DiagnosticStatus = diag, .StatusLines = status,
                .Points = rows.Select(Function(r) New LiProbePoint With {
                    .NI_At = Col(r, 0), .Ibias_A = Col(r, 1), .F_Hz = Col(r, 2), .L_H = Col(r, 3), .R_ohm = Col(r, 4)}).ToList()}
        End Function

        ''' <summary>
        ''' Sweeps always use LxFIStatus.txt and LxFISweep.txt in WorkDir, whatever the script name.
        ''' </summary>
        Private Function RunLxFI(lua As String, scriptName As String) As LxFIResult
            Dim status As List(Of String) = Nothing, rows As List(Of Double()) = Nothing, diag As String = ""
            Dim ok As Boolean = RunStatusScript(lua, scriptName, "LxFIStatus.txt", "LxFISweep.txt", status, rows, diag)
            Return ToLxFI(ok, diag, status, rows)
        End Function

        ''' <summary>
        ''' Probes use LiProbeStatus.txt and LiProbe.txt, with LxFIStatus.txt as the fallback
        ''' status.
        ''' </summary>
        Private Function RunLiProbe(lua As String, scriptName As String) As LiProbeResult
            Dim status As List(Of String) = Nothing, rows As List(Of Double()) = Nothing, diag As String = ""
            Dim ok As Boolean = RunStatusScript(lua, scriptName, "LiProbeStatus.txt", "LiProbe.txt", status, rows, diag)
            Return ToLiProbe(ok, diag, status, rows)
        End Function

        Public Function RunLxFISweep_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                           coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                           steelName As String, magnetName As String, temperature As Double,
                                           repo As MaterialBHRepository,
                                           xList_mm As List(Of Double), fList_Hz As List(Of Double), iList_A As List(Of Double),
                                           pmOn As Boolean, shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                           steelSigma_MSm As Double, magnetSigma_MSm As Double) As LxFIResult
            ' No failure escapes: load errors and exceptions both come back as an LxFIResult with
            ' Success False, no points and an "ERROR " status. Run errors from RunStatusScript,
            ' such as a timeout, carry no prefix.
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return New LxFIResult With {.DiagnosticStatus = "ERROR " & err}
                ' The conductivities passed to the builder are the caller's arguments, not the
                ' Last* values LoadMaterials has just set.
                Return RunLxFI(FemmLuaBuilder_LxFI.BuildCYokeScript(input, coilInR, coilOutR, coilHalf, turns, steel, pts, magnetName, hc, muRec,
                                                                    WorkDir, xList_mm, fList_Hz, iList_A, pmOn, shorting, steelSigma_MSm, magnetSigma_MSm),
                               "lxfi_cyoke.lua")
            Catch ex As Exception
                Return New LxFIResult With {.DiagnosticStatus = "ERROR " & ex.Message}
            End Try
        End Function

        Public Function RunLxFISweep_Pancake(design As SpeakerDesign,
                                             steelName As String, magnetName As String, temperature As Double,
                                             repo As MaterialBHRepository,
                                             xList_mm As List(Of Double), fList_Hz As List(Of Double), iList_A As List(Of Double),
                                             pmOn As Boolean, shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                             steelSigma_MSm As Double, magnetSigma_MSm As Double) As LxFIResult
            ' Same flow as the C-yoke sweep, using the pancake builder and its own script file
            ' name.
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return New LxFIResult With {.DiagnosticStatus = "ERROR " & err}
                Return RunLxFI(FemmLuaBuilder_LxFI.BuildPancakeScript(design, steel, pts, magnetName, hc, muRec, WorkDir,
                                                                      xList_mm, fList_Hz, iList_A, pmOn, shorting, steelSigma_MSm, magnetSigma_MSm),
                               "lxfi_pancake.lua")
            Catch ex As Exception
                Return New LxFIResult With {.DiagnosticStatus = "ERROR " & ex.Message}
            End Try
        End Function

        Public Function RunLiProbe_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                         coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                         steelName As String, magnetName As String, temperature As Double,
                                         repo As MaterialBHRepository,
                                         niBiasList_At As List(Of Double), fProbeList_Hz As List(Of Double), probeCurrent_A As Double,
                                         shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                         steelSigma_MSm As Double, magnetSigma_MSm As Double) As LiProbeResult
            ' Same error handling as the sweeps; the result is judged from the probe status and
            ' LiProbe.txt.
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return New LiProbeResult With {.DiagnosticStatus = "ERROR " & err}
                Return RunLiProbe(FemmLuaBuilder_LxFI.BuildCYokeLiProbeScript(input, coilInR, coilOutR, coilHalf, turns, steel, pts, magnetName, hc, muRec,
                                                                              WorkDir, niBiasList_At, fProbeList_Hz, probeCurrent_A, shorting, steelSigma_MSm, magnetSigma_MSm),
                                  "liprobe_cyoke.lua")
            Catch ex As Exception
                Return New LiProbeResult With {.DiagnosticStatus = "ERROR " & ex.Message}
            End Try
        End Function

        Public Function RunLiProbe_Pancake(design As SpeakerDesign,
                                           steelName As String, magnetName As String, temperature As Double,
                                           repo As MaterialBHRepository,
                                           niBiasList_At As List(Of Double), fProbeList_Hz As List(Of Double), probeCurrent_A As Double,
                                           shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                           steelSigma_MSm As Double, magnetSigma_MSm As Double) As LiProbeResult
            ' Pancake variant of the probe; the bias list is passed through unchanged as
            ' ampere-turns.
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return New LiProbeResult With {.DiagnosticStatus = "ERROR " & err}
                Return RunLiProbe(FemmLuaBuilder_LxFI.BuildPancakeLiProbeScript(design, steel, pts, magnetName, hc, muRec, WorkDir,
                                                                                niBiasList_At, fProbeList_Hz, probeCurrent_A, shorting, steelSigma_MSm, magnetSigma_MSm),
                                  "liprobe_pancake.lua")
            Catch ex As Exception
                Return New LiProbeResult With {.DiagnosticStatus = "ERROR " & ex.Message}
            End Try
        End Function

        ''' <summary>Opens the L(x,F,I) C-yoke model in FEMM without solving; "" when started.</summary>
        Public Function CheckLxFIGeometry_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                                coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                                steelName As String, magnetName As String, temperature As Double,
                                                repo As MaterialBHRepository, shorting As FemmLuaBuilder_LxFI.ShortingConfig) As String
            ' Returns the load error or exception text as is, without the "ERROR " prefix the
            ' sweeps add.
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return err
                ' One dummy case, x = 0, f = 0 and I = 1 with the magnet on, is built with
                ' geometryOnly. No conductivities are passed, and StartFemm returns without
                ' waiting.
                Return StartFemm(FemmLuaBuilder_LxFI.BuildCYokeScript(input, coilInR, coilOutR, coilHalf, turns, steel, pts, magnetName, hc, muRec,
                                                                      WorkDir, New List(Of Double) From {0}, New List(Of Double) From {0}, New List(Of Double) From {1},
                                                                      True, shorting, geometryOnly:=True), "lxfi_cyoke_geom.lua")
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>Opens the L(x,F,I) pancake model in FEMM without solving; "" when started.</summary>
        Public Function CheckLxFIGeometry_Pancake(design As SpeakerDesign, steelName As String, magnetName As String, temperature As Double,
                                                  repo As MaterialBHRepository, shorting As FemmLuaBuilder_LxFI.ShortingConfig) As String
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = LoadMaterials(steelName, magnetName, temperature, repo, steel, pts, hc, muRec)
                If err <> "" Then Return err
                ' Same dummy case as the C-yoke check, built from the pancake design.
                Return StartFemm(FemmLuaBuilder_LxFI.BuildPancakeScript(design, steel, pts, magnetName, hc, muRec, WorkDir,
                                                                        New List(Of Double) From {0}, New List(Of Double) From {0}, New List(Of Double) From {1},
                                                                        True, shorting, geometryOnly:=True), "lxfi_pancake_geom.lua")
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Pancake L(x,F,I) matrix case with the materials of the last run unless named. A
        ''' cancellation requested before the start gives a CANCELLED result.
        ''' </summary>
        Public Function ComputeLxFIMatrix(design As SpeakerDesign, xList_mm As List(Of Double), fList_Hz As List(Of Double), iList_A As List(Of Double),
                                          shorting As FemmLuaBuilder_LxFI.ShortingConfig, steelSigma_MSm As Double, magnetSigma_MSm As Double,
                                          Optional setProgress As Action(Of String) = Nothing, Optional isCancelled As Func(Of Boolean) = Nothing,
                                          Optional steelName As String = Nothing, Optional magnetName As String = Nothing,
                                          Optional pmOn As Boolean = True, Optional temperature As Double = 20.0) As LxFIResult
            ' isCancelled is polled only once, before the run; stopping a run already under way
            ' goes through CancelLxFISweep.
            If isCancelled IsNot Nothing AndAlso isCancelled() Then Return New LxFIResult With {.DiagnosticStatus = "CANCELLED"}
            ' Passing Nothing as the repository makes LoadMaterials use the module's
            ' MaterialRepository.
            Dim res = RunLxFISweep_Pancake(design, If(steelName, LastSteelName), If(magnetName, LastMagnetName), temperature, Nothing,
                                           xList_mm, fList_Hz, iList_A, pmOn, shorting, steelSigma_MSm, magnetSigma_MSm)
            ' Progress receives one message, the final status, after the run ends.
            setProgress?.Invoke(res.DiagnosticStatus)
            Return res
        End Function

        ''' <summary>
        ''' C-yoke L(x,F,I) matrix case: coil outer radius, half-height, inner radius (openings)
        ''' and turns, with the materials of the last run unless named.
        ''' </summary>
        Public Function ComputeLxFIMatrixCYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                               xList_mm As List(Of Double), fList_Hz As List(Of Double), iList_A As List(Of Double),
                                               shorting As FemmLuaBuilder_LxFI.ShortingConfig, steelSigma_MSm As Double, magnetSigma_MSm As Double,
                                               coilOutR As Double, coilHalf As Double,
                                               Optional openings As Double = 0, Optional setProgress As Action(Of String) = Nothing,
                                               Optional isCancelled As Func(Of Boolean) = Nothing, Optional turns As Double = 0,
                                               Optional steelName As String = Nothing, Optional magnetName As String = Nothing,
                                               Optional pmOn As Boolean = True, Optional temperature As Double = 20.0) As LxFIResult
            If isCancelled IsNot Nothing AndAlso isCancelled() Then Return New LxFIResult With {.DiagnosticStatus = "CANCELLED"}
            ' The openings argument is passed as the coil's inner radius; turns defaults to 0 and
            ' is forwarded unchanged.
            Dim res = RunLxFISweep_CYoke(input, openings, coilOutR, coilHalf, turns, If(steelName, LastSteelName), If(magnetName, LastMagnetName),
                                         temperature, Nothing, xList_mm, fList_Hz, iList_A, pmOn, shorting, steelSigma_MSm, magnetSigma_MSm)
            setProgress?.Invoke(res.DiagnosticStatus)
            Return res
        End Function

        Public Function ComputeLiProbe(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                       coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                       probeCurrent_A As Double, steelName As String, magnetName As String,
                                       niBiasList_At As List(Of Double), shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                       steelSigma_MSm As Double, magnetSigma_MSm As Double, fProbeList_Hz As List(Of Double),
                                       Optional temperature As Double = 20.0, Optional repo As MaterialBHRepository = Nothing) As LiProbeResult
            ' Reorders the arguments for RunLiProbe_CYoke; both material names are required here,
            ' with no fallback to the Last* names.
            Return RunLiProbe_CYoke(input, coilInR, coilOutR, coilHalf, turns, steelName, magnetName, temperature, repo,
                                    niBiasList_At, fProbeList_Hz, probeCurrent_A, shorting, steelSigma_MSm, magnetSigma_MSm)
        End Function

        Public Function GetLiOfI_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                       coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                       niBiasList_At As List(Of Double), fProbeList_Hz As List(Of Double), probeCurrent_A As Double,
                                       steelSigma_MSm As Double, magnetSigma_MSm As Double, shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                       Optional steelName As String = Nothing, Optional magnetName As String = Nothing,
                                       Optional temperature As Double = 20.0, Optional repo As MaterialBHRepository = Nothing) As LiProbeResult
            ' Missing material names fall back to the names of the last successful load.
            Return RunLiProbe_CYoke(input, coilInR, coilOutR, coilHalf, turns, If(steelName, LastSteelName), If(magnetName, LastMagnetName),
                                    temperature, repo, niBiasList_At, fProbeList_Hz, probeCurrent_A, shorting, steelSigma_MSm, magnetSigma_MSm)
        End Function

        Public Function GetLiOfI_SS_Core_NonAx(design As SpeakerDesign,
                                               niBiasList_At As List(Of Double), fProbeList_Hz As List(Of Double), probeCurrent_A As Double,
                                               steelSigma_MSm As Double, magnetSigma_MSm As Double, shorting As FemmLuaBuilder_LxFI.ShortingConfig,
                                               Optional steelName As String = Nothing, Optional magnetName As String = Nothing,
                                               Optional temperature As Double = 20.0, Optional repo As MaterialBHRepository = Nothing) As LiProbeResult
            ' Uses the pancake probe builder on the design, with the same fallback to the Last*
            ' names.
            Return RunLiProbe_Pancake(design, If(steelName, LastSteelName), If(magnetName, LastMagnetName), temperature, repo,
                                      niBiasList_At, fProbeList_Hz, probeCurrent_A, shorting, steelSigma_MSm, magnetSigma_MSm)
        End Function
#End Region

#Region "Le(x,f), Le(I,f) and Le-AC"
        ''' <summary>
        ''' Le(x,f) of a C-yoke coil: xPoints positions evenly from xMin to xMax, every frequency,
        ''' one test current, PM on, no shorting, conductivities of the named materials.
        ''' </summary>
        Public Function RunLeXFSweep_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                           coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                           steelName As String, magnetName As String, temperature As Double,
                                           repo As MaterialBHRepository,
                                           xMin_mm As Double, xMax_mm As Double, xPoints As Integer,
                                           frequencies_Hz As List(Of Double), testCurrent_A As Double) As LeXFResult
            Dim xs As New List(Of Double)
            ' A non-positive count is treated as 1. With xMin = -5, xMax = 5 and 5 points the
            ' positions are -5, -2.5, 0, 2.5, 5; with one point only the midpoint 0 is used.
            Dim n As Integer = Math.Max(xPoints, 1)
            For k = 0 To n - 1
                xs.Add(If(n = 1, (xMin_mm + xMax_mm) / 2.0, xMin_mm + (xMax_mm - xMin_mm) * k / (n - 1)))
            Next
            ' Loads the materials at 20 °C only for their conductivities; as a side effect this
            ' also updates the Last* names and sigmas.
            Dim sig = MaterialSigmas(steelName, magnetName, repo)
            ' A default ShortingConfig is passed and the magnet is on; the test current is the
            ' only current in the matrix.
            Dim r = RunLxFISweep_CYoke(input, coilInR, coilOutR, coilHalf, turns, steelName, magnetName, temperature, repo,
                                       xs, frequencies_Hz, New List(Of Double) From {testCurrent_A}, True,
                                       New FemmLuaBuilder_LxFI.ShortingConfig(), sig.Item1, sig.Item2)
            Return New LeXFResult With {
                .Success = r.Success, .DiagnosticStatus = r.DiagnosticStatus, .StatusLines = r.StatusLines,
                .Points = r.Points.Select(Function(p) New LeXFPoint With {.X_mm = p.X_mm, .Freq_Hz = p.Freq_Hz, .L_eff_H = p.L_H, .R_L_ohm = p.R_ohm}).ToList()}
        End Function

        ''' <summary>
        ''' Incremental L of a C-yoke coil at x = 0 for every bias current and frequency: a DC solve
        ''' at each bias, then a small-signal probe of testCurrent_A per frequency.
        ''' </summary>
        Public Function RunLeIFSweep_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                           coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                           steelName As String, magnetName As String, temperature As Double,
                                           repo As MaterialBHRepository,
                                           frequencies_Hz As List(Of Double), biasCurrents_A As List(Of Double), testCurrent_A As Double) As LeIFResult
            Dim sig = MaterialSigmas(steelName, magnetName, repo)
            ' Bias currents become ampere-turns, for example 2 A × 100 turns = 200 At; a Nothing
            ' list becomes an empty one.
            Dim ni As List(Of Double) = If(biasCurrents_A, New List(Of Double)).Select(Function(i) i * turns).ToList()
            Dim r = RunLiProbe_CYoke(input, coilInR, coilOutR, coilHalf, turns, steelName, magnetName, temperature, repo,
                                     ni, frequencies_Hz, testCurrent_A, New FemmLuaBuilder_LxFI.ShortingConfig(), sig.Item1, sig.Item2)
            ' Bias_A is read back from the probe's Ibias column, not recomputed from NI.
            Return New LeIFResult With {
                .Success = r.Success, .DiagnosticStatus = r.DiagnosticStatus, .StatusLines = r.StatusLines,
                .Points = r.Points.Select(Function(p) New LeIFPoint With {.Freq_Hz = p.F_Hz, .Bias_A = p.Ibias_A, .L_inc_H = p.L_H, .R_L_ohm = p.R_ohm}).ToList()}
        End Function

        Public Function RunCYokeLeIFSweep_PrepareFemm(geometryInput As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                                      VoiceCoilID_mm As Double, VcOD_mm As Double, windingHeight_mm As Double,
                                                      coilTurns As Double, metalMaterial As String, magnetType As String,
                                                      temperature_C As Double, repo As MaterialBHRepository,
                                                      bias_A As List(Of Double), freqSchedule_Hz As List(Of Double)) As LeIFResult
            ' Arguments are passed in order without scaling: inner diameter to coilInR, outer
            ' diameter to coilOutR, winding height to coilHalf. The probe current is fixed at 1 A.
            Return RunLeIFSweep_CYoke(geometryInput, VoiceCoilID_mm, VcOD_mm, windingHeight_mm, coilTurns, metalMaterial, magnetType,
                                      temperature_C, repo, freqSchedule_Hz, bias_A, 1.0)
        End Function

        ''' <summary>Le of a C-yoke coil at x = 0 and one frequency (magnet named first).</summary>
        Public Function RunLeAcAtX0_CYoke(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                          coilInR As Double, coilOutR As Double, coilHalf As Double, turns As Double,
                                          magnetName As String, steelName As String, temperature As Double,
                                          repo As MaterialBHRepository, frequency_Hz As Double, current_A As Double) As LeAcResult
            ' The magnet-then-steel order of this signature is swapped back to steel-then-magnet
            ' for the calls below.
            Dim sig = MaterialSigmas(steelName, magnetName, repo)
            ' A single case: x = 0, one frequency and one current, magnet on, default shorting.
            Dim r = RunLxFISweep_CYoke(input, coilInR, coilOutR, coilHalf, turns, steelName, magnetName, temperature, repo,
                                       New List(Of Double) From {0}, New List(Of Double) From {frequency_Hz}, New List(Of Double) From {current_A},
                                       True, New FemmLuaBuilder_LxFI.ShortingConfig(), sig.Item1, sig.Item2)
            Return ToLeAc(r)
        End Function

        ''' <summary>Le of a pancake coil at x = 0 and one frequency, with the design's shorting.</summary>
        Public Function SolveLeAcAtXZero(setup As LeSweepSetup, frequency_Hz As Double, current_A As Double) As LeAcResult
            ' Nothing as the repository here and in the sweep means the module's
            ' MaterialRepository is used.
            Dim sig = MaterialSigmas(setup.SteelGrade, setup.MagnetGrade, Nothing)
            ' Unlike the C-yoke Le methods, shorting parts come from the design.
            Dim r = RunLxFISweep_Pancake(setup.Design, setup.SteelGrade, setup.MagnetGrade, setup.TemperatureC, Nothing,
                                         New List(Of Double) From {0}, New List(Of Double) From {frequency_Hz}, New List(Of Double) From {current_A},
                                         True, ShortingFromDesign(setup.Design), sig.Item1, sig.Item2)
            Return ToLeAc(r)
        End Function

        ''' <summary>Le and R_L of a pancake coil at x = 0 over the frequency list.</summary>
        Public Function SolveLeFrequencySweepAtXZero(setup As LeSweepSetup, frequencies_Hz As List(Of Double), current_A As Double) As LeFreqSweepResult
            Dim sig = MaterialSigmas(setup.SteelGrade, setup.MagnetGrade, Nothing)
            ' One position (x = 0) and one current over all frequencies, so each result point is
            ' one frequency.
            Dim r = RunLxFISweep_Pancake(setup.Design, setup.SteelGrade, setup.MagnetGrade, setup.TemperatureC, Nothing,
                                         New List(Of Double) From {0}, frequencies_Hz, New List(Of Double) From {current_A},
                                         True, ShortingFromDesign(setup.Design), sig.Item1, sig.Item2)
            Return New LeFreqSweepResult With {
                .Success = r.Success, .DiagnosticStatus = r.DiagnosticStatus,
                .Points = r.Points.Select(Function(p) New LeFreqSweepPoint With {
                    .Frequency_Hz = p.Freq_Hz, .L_eff_H = p.L_H, .R_L_ohm = p.R_ohm,
                    .Re_Current = p.Re_Current, .Im_Current = p.Im_Current, .Re_Lambda = p.Re_Lambda, .Im_Lambda = p.Im_Lambda,
                    .Re_Voltage = p.Re_Voltage, .Im_Voltage = p.Im_Voltage}).ToList()}
        End Function

        ''' <summary>
        ''' Le(x) of a pancake coil over the positions, PM on, with the design's shorting and the
        ''' materials' conductivities. At f = 0 it is the incremental inductance (λ(2I) − λ(I)) / I
        ''' of two magnetostatic solves per position; at f > 0 the L of the one solve at I.
        ''' </summary>
        Public Function SolveLeXSweep_Pancake(design As SpeakerDesign, steelName As String, magnetName As String, temperature As Double,
                                              repo As MaterialBHRepository, xList_mm As List(Of Double), current_A As Double, freq_Hz As Double) As LeResult
            Dim sig = MaterialSigmas(steelName, magnetName, repo)
            Dim currents As New List(Of Double) From {current_A}
            ' At f ≤ 0 a second current 2I is added, giving two solves per position for the
            ' incremental difference.
            If freq_Hz <= 0 Then currents.Add(2 * current_A)
            Dim r = RunLxFISweep_Pancake(design, steelName, magnetName, temperature, repo, xList_mm, New List(Of Double) From {freq_Hz}, currents,
                                         True, ShortingFromDesign(design), sig.Item1, sig.Item2)
            ' Points are grouped on exact equality of the X values read back from the file and
            ' sorted by ascending position.
            Dim byX = r.Points.GroupBy(Function(p) p.X_mm).OrderBy(Function(g) g.Key).ToList()
            Return New LeResult With {.X_mm = byX.Select(Function(g) g.Key).ToArray(),
                .Le_H = byX.Select(Function(g) If(freq_Hz > 0, g.First().L_H, (g.Last().Re_Lambda - g.First().Re_Lambda) / current_A)).ToArray(),
                .DiagnosticStatus = r.DiagnosticStatus}
        End Function

        ''' <summary>
        ''' Only the first point is used; later points of a multi-case sweep are ignored.
        ''' </summary>
        Private Function ToLeAc(r As LxFIResult) As LeAcResult
            ' A successful run that returned no rows still reports Success False.
            Dim res As New LeAcResult With {.Success = r.Success AndAlso r.Points.Count > 0, .DiagnosticStatus = r.DiagnosticStatus}
            If r.Points.Count > 0 Then
                Dim p = r.Points(0)
                res.Le_H = p.L_H : res.R_L_ohm = p.R_ohm
                res.Re_Current = p.Re_Current : res.Im_Current = p.Im_Current
                res.Re_Lambda = p.Re_Lambda : res.Im_Lambda = p.Im_Lambda
            End If
            Return res
        End Function

        ''' <summary>Steel and magnet conductivities (MS/m) of the named materials; 6 and 0 when unknown.</summary>
        Private Function MaterialSigmas(steelName As String, magnetName As String, repo As MaterialBHRepository) As Tuple(Of Double, Double)
            Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
            ' Loads at a fixed 20 °C; only the conductivities are used, but the Last* names and
            ' sigmas are overwritten too.
            If LoadMaterials(steelName, magnetName, 20.0, repo, steel, pts, hc, muRec) = "" Then
                Return Tuple.Create(LastSteelSigma_MSm, LastMagnetSigma_MSm)
            End If
            ' Any load failure, including no repository loaded, gives 6 MS/m steel and a
            ' non-conducting magnet.
            Return Tuple.Create(6.0, 0.0)
        End Function

        ''' <summary>The copper cap and the rings the design carries, each with its material's conductivity.</summary>
        Private Function ShortingFromDesign(d As SpeakerDesign) As FemmLuaBuilder_LxFI.ShortingConfig
            ' The cap's conductivity is always looked up under the name "Copper"; the rings use
            ' the material names stored in the design.
            Return New FemmLuaBuilder_LxFI.ShortingConfig With {
                .CapPresent = d.CopperCapPresent, .CapThickness_mm = d.CopperCapThickness, .CapHeight_mm = d.CopperCapHeight,
                .CapSigma_MSm = ShortingSigma("Copper"),
                .IDRingPresent = d.IDRingPresent, .IDRingThickness_mm = d.IDRingThickness, .IDRingMaterialName = d.IDRingMaterial,
                .IDRingSigma_MSm = ShortingSigma(d.IDRingMaterial),
                .TPoleRingPresent = d.TPoleRingPresent, .TPoleRingThickness_mm = d.TPoleRingThickness, .TPoleRingMaterialName = d.TPoleRingMaterial,
                .TPoleRingSigma_MSm = ShortingSigma(d.TPoleRingMaterial)}
        End Function

        ''' <summary>
        ''' Conductivity (MS/m) of a shorting material from the database by name; else 35.34 for
        ''' Aluminum and 58.14 for the rest, as the L(x,F,I) panel takes them.
        ''' </summary>
        Private Function ShortingSigma(name As String) As Double
            Try
                ' Without Initialise the repository is Nothing, the lookup yields Nothing, and the
                ' fallback below applies.
                Dim m = _shortingRepo?.GetByName(name)
                ' A database row with zero or negative conductivity is ignored in favour of the
                ' fallback. Lookup exceptions are swallowed, so a database error also leads to the
                ' fallback.
                If m IsNot Nothing AndAlso m.Conductivity_MSm > 0 Then Return m.Conductivity_MSm
            Catch
            End Try
            ' The match is exact and case-sensitive: "aluminum" or a Nothing name gets 58.14.
            Return If(name = "Aluminum", 35.34, 58.14)
        End Function
#End Region

    End Module
End Namespace
