Imports System.IO
Imports System.Text
Imports FenneLio.Data.Repositories

Namespace Calculations.FEMM

    ' ============================================================
    '  CYokeLeXFSweepEngine — orchestrator for L-vs-(x, f) sweeps
    '
    '  This engine layers an x-sweep on top of a frequency list. Each
    '  geometry case is solved ONCE via FemmInterface.RunLeXFSweep_CYoke,
    '  which collects an (x, f) -> L_eff(f) table. The orchestrator here
    '  writes ONE CSV row per (geometry_case, x_mm, f_Hz) combination,
    '  so a campaign with 27 geometries × 9 x-positions × 6 frequencies
    '  yields 1458 rows in the CSV.
    '
    '  ARCHITECTURE
    '
    '    For each geometry case:
    '      1. Build input (clone of the base input with swept values applied)
    '      2. Call FemmInterface.RunLeXFSweep_CYoke
    '      3. For each returned LeXFPoint (x, f, L_eff, R_L):
    '           - assemble one CSV row
    '
    ' ============================================================
    Public Class CYokeLeXFSweepEngine

        ' ----- Sweep config -----
        Public Class LeXFSweepConfig
            ' Geometry side — same ParameterRange list as the other
            ' CYoke engines.
            Public Property BaseInput As FemmLuaBuilder_CYoke.CYokeGeometryInput
            ''' <summary>
            ''' The order of this list sets the sweep order. The last range varies fastest and the
            ''' first slowest, and the same order is used for the `&lt;name&gt;_value` columns in
            ''' the CSV.
            ''' </summary>
            Public Property ParameterRanges As New List(Of CYokeFemmSweepEngine.ParameterRange)

            Public Property SteelName As String
            Public Property MagnetName As String
            Public Property Temperature As Double

            ' Coil geometry — single coil per run.
            Public Property CoilInR As Double
            ''' <summary>
            ''' `RunSweep` rejects the run unless `CoilOutR &gt; CoilInR &gt; 0` and `Turns &gt; 0`.
            ''' `CoilHalf` is not checked and is replaced per case whenever `WindingHeight` is one
            ''' of the swept parameters.
            ''' </summary>
            Public Property CoilOutR As Double
            Public Property CoilHalf As Double
            Public Property Turns As Double

            ' X sweep
            Public Property XPoints As Integer = 9
            ''' <summary>
            ''' The lower x bound is passed to the solver negated, so the defaults ask for 9
            ''' positions from -3 to +10 mm.
            ''' </summary>
            Public Property XDownRequest As Double = 3.0
            Public Property XUpRequest As Double = 10.0

            ' Frequencies
            Public Property FrequenciesHz As New List(Of Double)

            ' Reference current for FastHenry
            Public Property TestCurrent As Double = 1.0

            ''' <summary>
            ''' Multiplies the value counts of all ranges, so three ranges of 3 values give 27. It
            ''' returns 0 when no ranges are defined or when any range builds no values. `RunSweep`
            ''' does not call this and recomputes the count itself.
            ''' </summary>
            Public Function GeometryCaseCount() As Integer
                If ParameterRanges Is Nothing OrElse ParameterRanges.Count = 0 Then Return 0
                Dim n As Integer = 1
                For Each r As CYokeFemmSweepEngine.ParameterRange In ParameterRanges
                    n *= r.BuildValues().Count
                Next
                Return n
            End Function

            ' Human-readable summary of the sweep config.
            Public Function SweepDescription() As String
                If ParameterRanges Is Nothing OrElse ParameterRanges.Count = 0 Then
                    Return ""
                End If
                Dim parts As New List(Of String)
                For Each r As CYokeFemmSweepEngine.ParameterRange In ParameterRanges
                    ' Each range renders as `Name[from..to /step]` in G6, for example
                    ' `MagnetOD[20..30 /5]`, joined with " x ".
                    parts.Add($"{r.Name}[{r.FromValue:G6}..{r.ToValue:G6} /{r.StepValue:G6}]")
                Next
                Return String.Join(" x ", parts)
            End Function
        End Class

        ' ----- Result -----
        Public Class LeXFSweepResult
            Public Property Config As LeXFSweepConfig
            ''' <summary>
            ''' Assigned before the loop opens the file, so a run that fails partway still reports
            ''' the path of its partially written CSV.
            ''' </summary>
            Public Property OutputCsvPath As String = String.Empty
            ''' <summary>
            ''' True whenever the loop finishes without an unhandled exception, including a
            ''' cancelled run. Failed geometry cases do not clear it.
            ''' </summary>
            Public Property Success As Boolean
            Public Property ErrorMessage As String = String.Empty

            ' Geometry-level bookkeeping for the diagnostic log
            Public Property GeometryCasesAttempted As Integer
            Public Property GeometryCasesSucceeded As Integer
            Public Property TotalRowsWritten As Integer
            Public Property Cancelled As Boolean = False
        End Class

        ' ============================================================
        '  MAIN ENTRY POINT
        ' ============================================================
        Public Shared Function RunSweep(
            config As LeXFSweepConfig,
            repo As MaterialBHRepository,
            progressCallback As Action(Of Integer, Integer, String),
            Optional cancelRequested As Func(Of Boolean) = Nothing
        ) As LeXFSweepResult

            ' The same result object is returned on every path. Validation failures return early
            ' with `Success` False and only `ErrorMessage` set, and no file is created.
            Dim result As New LeXFSweepResult() With {.Config = config}

            Try
                ' ---- Validate ----
                If config Is Nothing OrElse config.BaseInput Is Nothing Then
                    result.ErrorMessage = "Sweep config or base input is null."
                    Return result
                End If
                If config.ParameterRanges Is Nothing OrElse config.ParameterRanges.Count = 0 Then
                    result.ErrorMessage = "Sweep has no parameter ranges defined."
                    Return result
                End If
                If config.FrequenciesHz Is Nothing OrElse config.FrequenciesHz.Count = 0 Then
                    result.ErrorMessage = "Sweep has no frequencies defined."
                    Return result
                End If
                ' Checks the coil before any file is created, so a bad coil never leaves an empty
                ' CSV behind.
                If config.CoilOutR <= config.CoilInR OrElse config.CoilInR <= 0 OrElse config.Turns <= 0 Then
                    result.ErrorMessage = "Coil not defined (CoilInR/CoilOutR/Turns)."
                    Return result
                End If

                ' ---- Build per-parameter value arrays ----
                Dim paramValueLists As New List(Of List(Of Double))
                For Each r As CYokeFemmSweepEngine.ParameterRange In config.ParameterRanges
                    ' Names are checked up front because each name feeds the file name, a header
                    ' column and the parameter mapping.
                    If String.IsNullOrEmpty(r.Name) Then
                        result.ErrorMessage = "A parameter range has an empty name."
                        Return result
                    End If
                    Dim vals = r.BuildValues()
                    If vals.Count = 0 Then
                        ' A range with zero values would make the case product 0 and the loop
                        ' would silently write only a header, so it is rejected here.
                        result.ErrorMessage = $"Parameter '{r.Name}' produced zero values — check From/To/Step."
                        Return result
                    End If
                    paramValueLists.Add(vals)
                Next

                ' ---- Combination count ----
                Dim totalCases As Integer = 1
                For Each lst As List(Of Double) In paramValueLists
                    totalCases *= lst.Count
                Next

                ' ---- Output CSV ----
                Dim outDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files\"
                ' `CreateDirectory` does nothing if the folder already exists.
                Directory.CreateDirectory(outDir)
                ' The second-resolution timestamp keeps successive campaigns in separate files.
                ' With `append` False, an existing file of the same name is replaced.
                Dim ts As String = Date.Now.ToString("yyyyMMdd_HHmmss")
                Dim paramSuffix As String = String.Join("-", config.ParameterRanges.Select(Function(p) p.Name))
                Dim csvPath As String = Path.Combine(outDir, $"CYoke_LeXF_Campaign_{paramSuffix}_{ts}.csv")
                result.OutputCsvPath = csvPath

                ' ---- Sweep loop ----
                Dim counts(paramValueLists.Count - 1) As Integer

                ' `counts` holds one index per parameter list, starting at all zeros, which is the
                ' first combination. `AutoFlush` pushes each row to disk as it is written, so a
                ' crash or cancel keeps every row finished before it.
                Using csv As New StreamWriter(csvPath, False)
                    csv.AutoFlush = True
                    csv.WriteLine(BuildCsvHeader(config))

                    ' Cancellation is polled only here, between geometry cases, so a case whose
                    ' solve has already started runs to the end before the loop exits. Rows
                    ' written so far stay in the file.
                    For caseNum As Integer = 0 To totalCases - 1
                        If cancelRequested IsNot Nothing AndAlso cancelRequested() Then
                            result.Cancelled = True
                            Exit For
                        End If

                        ' Build input clone
                        Dim gi As FemmLuaBuilder_CYoke.CYokeGeometryInput = CloneInput(config.BaseInput)

                        ' Apply each parameter. WindingHeight has a twist:
                        ' coilHalf must be derived from it and passed
                        ' through to the sweep call. For all other params
                        ' we just mutate the geometry input.
                        Dim coilHalf As Double = config.CoilHalf
                        ' `sbCase` collects a `name=value` label for the progress callback.
                        ' `paramValues` keeps the raw values for the row's `<name>_value` cells,
                        ' in range order.
                        Dim sbCase As New StringBuilder()
                        Dim paramValues As New List(Of Double)
                        For j As Integer = 0 To paramValueLists.Count - 1
                            Dim pname As String = config.ParameterRanges(j).Name
                            Dim pvalue As Double = paramValueLists(j)(counts(j))
                            ' `WindingHeight` is not a geometry property and `ApplyParameter`
                            ' would throw on it. It becomes the coil half-height instead, so a
                            ' value of 8 gives a `coilHalf` of 4, while the `WindingHeight_value`
                            ' cell still shows 8.
                            If pname = "WindingHeight" Then
                                coilHalf = pvalue / 2
                            Else
                                ' An unknown name throws here, outside the per-case `Try`. The
                                ' outer `Catch` then ends the whole campaign with `Success` False
                                ' and leaves a partial CSV.
                                ApplyParameter(gi, pname, pvalue)
                            End If
                            paramValues.Add(pvalue)
                            If sbCase.Length > 0 Then sbCase.Append("  ")
                            sbCase.Append($"{pname}={pvalue:G6}")
                        Next

                        If progressCallback IsNot Nothing Then
                            ' The callback gets a one-based case number and runs before the solve,
                            ' so it reports the case being started, not a finished one.
                            progressCallback(caseNum + 1, totalCases, sbCase.ToString())
                        End If

                        ' ---- Run the LeXF sweep ----
                        '
                        ' Protect against any unexpected throws here so a
                        ' single failing case doesn't stop the campaign.
                        Dim leResult As FemmInterface.LeXFResult
                        Try
                            ' The geometry clone, the per-case `coilHalf` and the shared coil,
                            ' material, x and frequency settings go to the solver in one call, and
                            ' it returns every (x, f) point for this geometry.
                            leResult = FemmInterface.RunLeXFSweep_CYoke(
                                gi, config.CoilInR, config.CoilOutR, coilHalf, config.Turns,
                                config.SteelName, config.MagnetName, config.Temperature, repo,
                                -config.XDownRequest, config.XUpRequest, config.XPoints,
                                config.FrequenciesHz, config.TestCurrent)
                        Catch ex As Exception
                            ' Any exception from the solver is turned into a failed result
                            ' carrying the message, so the failure is logged as a row and the next
                            ' case still runs.
                            leResult = New FemmInterface.LeXFResult() With {
                                .Success = False,
                                .DiagnosticStatus = $"Case {caseNum + 1} Le(x,f) failure: {ex.Message}"
                            }
                        End Try

                        ' ---- Write one CSV row per (x, f) point ----
                        result.GeometryCasesAttempted += 1
                        ' A result marked successful but holding no points is treated as a
                        ' failure. Without this, the case would leave no row in the CSV.
                        If leResult IsNot Nothing AndAlso leResult.Success AndAlso leResult.Points.Count > 0 Then
                            result.GeometryCasesSucceeded += 1
                            For Each pt As FemmInterface.LeXFPoint In leResult.Points
                                ' Every point row of a case repeats the same case number,
                                ' geometry, coil and diagnostic text. Only the x, f, L and R cells
                                ' differ between them.
                                csv.WriteLine(BuildCsvRow(config, caseNum + 1, paramValues, gi, coilHalf, pt, True, leResult.DiagnosticStatus))
                                result.TotalRowsWritten += 1
                            Next
                        Else
                            ' Failure path: one row with empty x/f/L/R so
                            ' the operator sees the geometry was present
                            ' but the solve failed.
                            Dim diagStr As String = If(leResult IsNot Nothing, leResult.DiagnosticStatus, "RunLeXFSweep_CYoke returned Nothing")
                            ' Passing `Nothing` as the point makes `BuildCsvRow` leave the x, f, L
                            ' and R cells empty, and `Success` is written as 0.
                            csv.WriteLine(BuildCsvRow(config, caseNum + 1, paramValues, gi, coilHalf, Nothing, False, diagStr))
                            result.TotalRowsWritten += 1
                        End If

                        ' Advance odometer
                        For j As Integer = paramValueLists.Count - 1 To 0 Step -1
                            ' The index moves like an odometer with the last digit fastest. For
                            ' two ranges of sizes 2 and 3, the indices go (0,0), (0,1), (0,2),
                            ' (1,0), and so on.
                            counts(j) += 1
                            ' Stops at the first index that did not overflow, so the digits to its
                            ' left keep their values.
                            If counts(j) < paramValueLists(j).Count Then Exit For
                            ' The index wrapped, so it resets to 0 and the loop carries into the
                            ' next digit to the left. After the last case every index wraps back
                            ' to 0.
                            counts(j) = 0
                        Next
                    Next
                End Using

                result.OutputCsvPath = csvPath
                ' Also reached after a cancel. `Cancelled` is the flag that tells a full campaign
                ' from an interrupted one.
                result.Success = True

            Catch ex As Exception
                ' Catches file-system errors, unknown parameter names and any other failure
                ' outside the per-case `Try`. Only the message is kept, and counters keep whatever
                ' values they had reached.
                result.ErrorMessage = ex.Message
            End Try

            Return result
        End Function

        ' ============================================================
        '  Helpers
        ' ============================================================
        Public Shared ReadOnly Property AvailableParameters() As String()
            Get
                ' Any listed name that is neither `WindingHeight` nor a case in `ApplyParameter`
                ' makes the campaign stop at its first case.
                Return CYokeFemmSweepEngine.AvailableParameters
            End Get
        End Property

        ' Maps a swept parameter name onto the geometry input.
        Private Shared Sub ApplyParameter(input As FemmLuaBuilder_CYoke.CYokeGeometryInput, paramName As String, value As Double)
            ' Each name sets exactly one property of the clone. Names outside this list and other
            ' than `WindingHeight` throw `ArgumentException`.
            Select Case paramName
                Case "TopDiskOD" : input.TopDiskOD = value
                Case "TopDiskTH" : input.TopDiskTH = value
                Case "MagnetOD" : input.MagnetOD = value
                Case "MagnetID" : input.MagnetID = value
                Case "MagnetHeight" : input.MagnetHeight = value
                Case "CupID" : input.CupID = value
                Case "WallTH" : input.WallTH = value
                Case "WasherID" : input.WasherID = value
                Case "FloorTH" : input.FloorTH = value
                Case "WasherTH" : input.WasherTH = value
                Case "WasherOD" : input.WasherOD = value
                Case Else : Throw New ArgumentException($"Unknown sweep parameter: {paramName}")
            End Select
        End Sub

        ''' <summary>
        ''' Each case starts from a fresh copy, so values set by one case never leak into the next
        ''' and `BaseInput` is never changed. Any property not listed here stays at its default in
        ''' the copy.
        ''' </summary>
        Private Shared Function CloneInput(src As FemmLuaBuilder_CYoke.CYokeGeometryInput) As FemmLuaBuilder_CYoke.CYokeGeometryInput
            Return New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
                .TopDiskOD = src.TopDiskOD,
                .TopDiskTH = src.TopDiskTH,
                .MagnetOD = src.MagnetOD,
                .MagnetID = src.MagnetID,
                .MagnetHeight = src.MagnetHeight,
                .CupID = src.CupID,
                .WallTH = src.WallTH,
                .WasherID = src.WasherID,
                .FloorTH = src.FloorTH,
                .WasherTH = src.WasherTH,
                .WasherOD = src.WasherOD,
                .HasExtensionFeature = src.HasExtensionFeature,
                .HasIncutFeature = src.HasIncutFeature,
                .HasFlangeFeature = src.HasFlangeFeature,
                .PerimeterVentDiameter = src.PerimeterVentDiameter,
                .PerimeterVentCount = src.PerimeterVentCount
            }
        End Function

        ''' <summary>
        ''' The column order here must match `BuildCsvRow` exactly. For example, 3 swept ranges give
        ''' 2 + 3 + 11 + 7 + 4 + 2 = 29 columns.
        ''' </summary>
        Private Shared Function BuildCsvHeader(config As LeXFSweepConfig) As String
            Dim cols As New List(Of String)
            cols.Add("Case")
            cols.Add("SweptParams")
            For Each r As CYokeFemmSweepEngine.ParameterRange In config.ParameterRanges
                ' One column per swept range, in range order, which is the order `paramValues`
                ' fills the row cells.
                cols.Add($"{r.Name}_value")
            Next

            ' Base geometry — every column so the CSV is self-describing.
            cols.AddRange({"TopDiskOD", "TopDiskTH", "MagnetOD", "MagnetID",
                           "MagnetHeight", "CupID", "WallTH", "WasherID",
                           "FloorTH", "WasherTH", "WasherOD"})

            ' Coil / material context
            cols.AddRange({"Steel", "Magnet", "TempC",
                           "CoilInR", "CoilOutR", "CoilHalf", "Turns"})

            ' LeXF-specific: one x_mm + one frequency per row. The
            ' (x, f) pair comes from the LeXFPoint objects returned
            ' by RunLeXFSweep_CYoke.
            cols.AddRange({"x_mm", "f_Hz", "L_eff_H", "R_L_ohm"})

            ' `Success` is written as 1 or 0. `Diag` holds the solver's status text after
            ' `CsvSafe`.
            cols.AddRange({"Success", "Diag"})
            Return String.Join(",", cols)
        End Function

        ' ----- CSV row builder -----
        ' Emits one row per (geometry_case, x, frequency). When
        ' LeXFPoint is Nothing (failure path), the x/f/L_eff cells
        ' are emitted empty so the failing geometry is still visible
        ' in the CSV.
        Private Shared Function BuildCsvRow(
            config As LeXFSweepConfig,
            caseNumber As Integer,
            paramValues As List(Of Double),
            gi As FemmLuaBuilder_CYoke.CYokeGeometryInput,
            coilHalf As Double,
            pt As FemmInterface.LeXFPoint,
            success As Boolean,
            diag As String) As String

            ' Invariant culture keeps "." as the decimal mark, because a comma decimal would split
            ' numbers across columns.
            Dim inv = System.Globalization.CultureInfo.InvariantCulture
            ' The names are joined with "+" here, while the file name uses "-".
            Dim sweptParams As String = String.Join("+", config.ParameterRanges.Select(Function(p) p.Name))

            Dim cols As New List(Of String)
            cols.Add(caseNumber.ToString(inv))
            cols.Add(sweptParams)
            For Each v As Double In paramValues
                ' The values written here are the raw sweep values, which for `WindingHeight` is
                ' the full height rather than `coilHalf`.
                cols.Add(v.ToString("G10", inv))
            Next

            ' These are read from the modified clone, so swept properties show their case values
            ' and unswept ones show the base values.
            cols.AddRange({gi.TopDiskOD.ToString("G10", inv), gi.TopDiskTH.ToString("G10", inv),
                           gi.MagnetOD.ToString("G10", inv), gi.MagnetID.ToString("G10", inv),
                           gi.MagnetHeight.ToString("G10", inv), gi.CupID.ToString("G10", inv),
                           gi.WallTH.ToString("G10", inv), gi.WasherID.ToString("G10", inv),
                           gi.FloorTH.ToString("G10", inv), gi.WasherTH.ToString("G10", inv),
                           gi.WasherOD.ToString("G10", inv)})

            ' Null material names become empty cells, so the column count stays the same.
            cols.Add(If(config.SteelName, ""))
            cols.Add(If(config.MagnetName, ""))
            cols.Add(config.Temperature.ToString("G6", inv))
            cols.Add(config.CoilInR.ToString("G10", inv))
            cols.Add(config.CoilOutR.ToString("G10", inv))
            cols.Add(coilHalf.ToString("G10", inv))
            cols.Add(config.Turns.ToString("G10", inv))

            If pt IsNot Nothing Then
                cols.Add(pt.X_mm.ToString("G10", inv))
                cols.Add(pt.Freq_Hz.ToString("G10", inv))
                ' L and R use scientific notation with 8 decimals, so small inductances keep their
                ' precision. For example, 0.00123 H is written as 1.23000000E-003.
                cols.Add(pt.L_eff_H.ToString("E8", inv))
                cols.Add(pt.R_L_ohm.ToString("E8", inv))
            Else
                ' Four empty cells keep a failure row aligned with the x_mm, f_Hz, L_eff_H and
                ' R_L_ohm columns in the header.
                cols.AddRange({"", "", "", ""})
            End If

            cols.Add(If(success, "1", "0"))
            cols.Add(CsvSafe(diag))

            Return String.Join(",", cols)
        End Function

        ''' <summary>
        ''' The text is made fit for one cell by substitution rather than quoting. Commas become
        ''' semicolons and each CR or LF becomes a space, so `"a,b" + vbCrLf + "c"` becomes `"a;b
        ''' c"`.
        ''' </summary>
        Private Shared Function CsvSafe(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Return s.Replace(",", ";").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

    End Class

End Namespace
