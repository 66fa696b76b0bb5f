Imports System.IO
Imports System.Text

Namespace Calculations.FEMM

    ''' <summary>
    ''' Runs every combination of the configured parameter ranges, where the last range varies
    ''' fastest. For each case it simulates a clone of the base geometry with FEMM, runs the
    ''' analytic B-H calculation, and writes one CSV row right away. All members are Shared, so a
    ''' sweep keeps no state between calls.
    ''' </summary>
    Public Class CYokeFemmSweepEngine
        ''' <summary>
        ''' Single parameter range. Name must match a parameter name accepted
        ''' by ApplyParameter (TopDiskOD, TopDiskTH, MagnetOD, MagnetID, MagnetHeight,
        ''' CupID, WallTH, WasherID, FloorTH, WasherTH, WasherOD).
        ''' </summary>
        Public Class ParameterRange
            ''' <summary>
            ''' Must exactly match one of the names handled by ApplyParameter. An unknown name
            ''' throws inside the case loop, which ends the whole sweep with Success False after any
            ''' earlier rows are already written.
            ''' </summary>
            Public Property Name As String
            Public Property FromValue As Double
            Public Property ToValue As Double
            Public Property StepValue As Double

            ''' <summary>
            ''' Builds an inclusive list of values from FromValue up to ToValue. For example, From
            ''' 2, To 3, Step 0.25 gives 2, 2.25, 2.5, 2.75, 3, which is five values. From equal to
            ''' To gives a single value.
            ''' </summary>
            Public Function BuildValues() As List(Of Double)
                Dim values As New List(Of Double)
                ' A zero, tiny (under 0.0001) or negative step gives an empty list. RunSweep then
                ' rejects the range, and TotalCaseCount returns 0.
                If Math.Abs(StepValue) < 0.0001 OrElse StepValue < 0 Then Return values
                ' Descending ranges are not supported; they give an empty list rather than
                ' counting down.
                If ToValue < FromValue Then Return values

                Dim v As Double = FromValue
                Dim n As Integer = 0
                ' The 0.0001 slack lets the end value in even when repeated addition lands just
                ' above ToValue. The 10000 cap bounds the list whatever the inputs.
                While v <= ToValue + 0.0001 AndAlso n < 10000
                    ' Rounding to 6 decimals cleans only the stored value, for example
                    ' 0.30000000000000004 becomes 0.3. The running v keeps its accumulated error.
                    values.Add(Math.Round(v, 6))
                    v += StepValue
                    n += 1
                End While
                Return values
            End Function
        End Class

        ''' <summary>
        ''' Materials and temperature are fixed for the whole sweep. Only the geometry parameters
        ''' named in ParameterRanges change from case to case.
        ''' </summary>
        Public Class SweepConfig
            Public Property BaseInput As FemmLuaBuilder_CYoke.CYokeGeometryInput
            Public Property ParameterRanges As New List(Of ParameterRange)
            Public Property SteelName As String
            Public Property MagnetName As String
            Public Property Temperature As Double
            Public Property SaveProfiles As Boolean = False

            ''' <summary>
            ''' Returns the product of the value counts, for example ranges of 5, 4 and 2 values
            ''' give 40 cases. It returns 0 if there are no ranges or any single range is empty.
            ''' </summary>
            Public Function TotalCaseCount() As Integer
                If ParameterRanges Is Nothing OrElse ParameterRanges.Count = 0 Then Return 0
                Dim n As Integer = 1
                For Each p In ParameterRanges
                    Dim m = p.BuildValues().Count
                    If m = 0 Then Return 0
                    n *= m
                Next
                Return n
            End Function

            ''' <summary>
            ''' Gives readable text such as "WallTH (3..5 step 0.5)". Values use G6, so very fine
            ''' steps may show rounded.
            ''' </summary>
            Public Function SweepDescription() As String
                If ParameterRanges Is Nothing OrElse ParameterRanges.Count = 0 Then Return ""
                Dim parts As New List(Of String)
                For Each p In ParameterRanges
                    parts.Add($"{p.Name} ({p.FromValue:G6}..{p.ToValue:G6} step {p.StepValue:G6})")
                Next
                Return String.Join(", ", parts)
            End Function
        End Class

        ''' <summary>
        ''' One row per case. ParameterValues follows the order of ParameterRanges. FemmResult may
        ''' be a failed result, and BhResult may be Nothing.
        ''' </summary>
        Public Class SweepRow
            Public Property CaseNumber As Integer
            Public Property ParameterValues As New List(Of Double)
            Public Property AppliedInput As FemmLuaBuilder_CYoke.CYokeGeometryInput
            Public Property FemmResult As FemmCYokeResults
            Public Property BhResult As MotorCalculatorBH_CYoke.MotorResultBH_CYoke
        End Class

        ''' <summary>
        ''' Success means the case loop finished without an unhandled exception, not that every case
        ''' worked. CasesSucceeded counts only cases whose FEMM run succeeded.
        ''' </summary>
        Public Class SweepResult
            Public Property Config As SweepConfig
            Public Property Rows As New List(Of SweepRow)
            Public Property OutputCsvPath As String = String.Empty
            Public Property Success As Boolean
            Public Property ErrorMessage As String = String.Empty
            Public Property CasesAttempted As Integer
            Public Property CasesSucceeded As Integer
        End Class

        ''' <summary>
        ''' Sets the order of the leakage columns in both the header and the rows. Every name here
        ''' must also be known to GetTermByName and be a key in the B-H dictionary built in
        ''' BuildCsvRow, or the lookup there throws.
        ''' </summary>
        Private Shared ReadOnly leakNames As String() =
        {"Pg", "P_TopFringe", "P_TopOpenAir", "P_Extension", "P_MagWall", "P_ExtAir", "P_MagSelf"}
        ''' <summary>
        ''' Saturation groups read from the FEMM result only. The B-H side writes its own fixed set
        ''' of three saturation columns.
        ''' </summary>
        Private Shared ReadOnly satNames As String() =
        {"FloorSat", "TopDiskSat", "WallSat", "WasherSat"}

        ''' <summary>
        ''' Checks the config, expands each range once, then walks the combinations with an odometer
        ''' index array. Each case gets its own cloned input, FEMM result, B-H result and a CSV row
        ''' that is flushed at once. Any unhandled exception stops the sweep but still returns the
        ''' rows gathered so far.
        ''' </summary>
        Public Shared Function RunSweep(config As SweepConfig,
                                         repo As FenneLio.Data.Repositories.MaterialBHRepository,
                                         dbContext As FenneLio.Data.Data.DatabaseContext,
                                         progressCallback As Action(Of Integer, Integer, String)
                                         ) As SweepResult
            ' Created first so that every early return still carries the config and an
            ' ErrorMessage.
            Dim result As New SweepResult() With {.Config = config}

            Try
                If config Is Nothing OrElse config.BaseInput Is Nothing Then
                    result.ErrorMessage = "Sweep config or base input is null."
                    Return result
                End If
                If config.ParameterRanges Is Nothing OrElse config.ParameterRanges.Count = 0 Then
                    result.ErrorMessage = "Sweep has no parameter ranges defined."
                    Return result
                End If

                ' Value lists are built once here and reused for every case. ranges(pi) always
                ' lines up with config.ParameterRanges(pi).
                Dim ranges As New List(Of List(Of Double))
                For Each r In config.ParameterRanges
                    If String.IsNullOrEmpty(r.Name) Then
                        result.ErrorMessage = "A parameter range has an empty name."
                        Return result
                    End If
                    Dim vs = r.BuildValues()
                    If vs.Count = 0 Then
                        result.ErrorMessage =
                            $"Parameter '{r.Name}' produced zero values — check From/To/Step."
                        Return result
                    End If
                    ranges.Add(vs)
                Next

                ' The same product that TotalCaseCount computes. Both checks above guarantee every
                ' factor is at least 1.
                Dim totalCases As Integer = 1
                For Each rs In ranges
                    totalCases *= rs.Count
                Next

                ' Stays empty when SaveProfiles is off, and the profile-copy block checks this
                ' before running.
                Dim caseDir As String = ""
                If config.SaveProfiles Then
                    Dim profileParentDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files\"
                    Directory.CreateDirectory(profileParentDir)
                    Dim profileTs = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                    Dim profilePrefix = String.Join("-", config.ParameterRanges.Select(Function(p) p.Name))
                    caseDir = Path.Combine(profileParentDir, $"CYoke_Sweep_{profilePrefix}_{profileTs}")
                    Directory.CreateDirectory(caseDir)
                End If

                Dim outDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files\"
                Directory.CreateDirectory(outDir)
                Dim ts As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                Dim paramPrefix As String = String.Join("-", config.ParameterRanges.Select(Function(p) p.Name))
                ' With ranges MagnetOD and WallTH the file is named
                ' CYoke_Sweep_MagnetOD-WallTH_<timestamp>.csv, so the name shows which parameters
                ' were swept.
                Dim csvPath As String = Path.Combine(outDir, $"CYoke_Sweep_{paramPrefix}_{ts}.csv")
                result.OutputCsvPath = csvPath

                ' Odometer counter with one position per range, all starting at 0. indices(pi)
                ' picks the current value from ranges(pi).
                Dim indices(ranges.Count - 1) As Integer

                ' append:=False replaces any file with the same name. AutoFlush puts each row on
                ' disk as it is written, so finished cases survive a failure later in the sweep.
                Using writer As New StreamWriter(csvPath, append:=False)
                    writer.AutoFlush = True
                    writer.WriteLine(BuildCsvHeader(config))

                    ' caseIndex only numbers the cases; the actual parameter values come from the
                    ' indices array.
                    For caseIndex = 0 To totalCases - 1
                        ' Each case starts again from the base geometry, so values set in one case
                        ' never carry into the next. The base input itself is never changed.
                        Dim inp = CloneInput(config.BaseInput)
                        Dim paramDesc As New StringBuilder()
                        Dim curValues As New List(Of Double)
                        For pi = 0 To ranges.Count - 1
                            Dim name = config.ParameterRanges(pi).Name
                            Dim val As Double = ranges(pi)(indices(pi))
                            ' Throws ArgumentException for an unknown name. That escapes to the
                            ' outer Catch and ends the sweep.
                            ApplyParameter(inp, name, val)
                            curValues.Add(val)
                            If paramDesc.Length > 0 Then paramDesc.Append("  ")
                            paramDesc.Append($"{name}={val:G6}")
                        Next

                        ' Reported before the simulation, so the callback shows the 1-based case
                        ' about to run together with its parameter text.
                        If progressCallback IsNot Nothing Then
                            progressCallback(caseIndex + 1, totalCases, paramDesc.ToString())
                        End If

                        Dim femmRes As FemmCYokeResults
                        ' A FEMM exception becomes a failed result instead of ending the sweep, so
                        ' one bad geometry only blanks its own FEMM columns.
                        Try
                            femmRes = FemmInterface.RunSimulationCYoke(
                                inp, config.SteelName, config.MagnetName, config.Temperature, repo)
                        Catch ex As Exception
                            femmRes = New FemmCYokeResults() With {
                                .Success = False,
                                .ErrorMessage = $"Case {caseIndex + 1} FEMM failure: {ex.Message}"
                            }
                        End Try

                        ' Profile files are copied only after a successful FEMM run.
                        If config.SaveProfiles AndAlso
                           Not String.IsNullOrEmpty(caseDir) AndAlso
                           femmRes IsNot Nothing AndAlso femmRes.Success Then
                            Try
                                Dim caseSubDir = Path.Combine(caseDir, $"Case_{caseIndex + 1:D4}")
                                Directory.CreateDirectory(caseSubDir)
                                ' Copies whatever PlotCYoke*.txt files exist at this moment in the
                                ' SpeaDFEMM folder under TEMP into Case_0001, Case_0002 and so on.
                                ' Existing copies are overwritten.
                                Dim srcDir = Path.Combine(
                                    Environment.GetEnvironmentVariable("TEMP"), "SpeaDFEMM")
                                If Directory.Exists(srcDir) Then
                                    For Each f In Directory.GetFiles(srcDir, "PlotCYoke*.txt")
                                        Dim dst = Path.Combine(caseSubDir, Path.GetFileName(f))
                                        File.Copy(f, dst, True)
                                    Next
                                    ' The metadata file records the swept values and the full
                                    ' applied geometry, so each profile folder can be read on its
                                    ' own.
                                    Dim metaPath = Path.Combine(caseSubDir, "case_meta.txt")
                                    Using mw As New StreamWriter(metaPath)
                                        mw.WriteLine($"Case {caseIndex + 1} of {totalCases}")
                                        For pi = 0 To curValues.Count - 1
                                            mw.WriteLine(
                                                $"  {config.ParameterRanges(pi).Name} = {curValues(pi)}")
                                        Next
                                        mw.WriteLine(
                                            $"  TopDiskOD={inp.TopDiskOD}  TopDiskTH={inp.TopDiskTH}")
                                        mw.WriteLine(
                                            $"  MagnetOD={inp.MagnetOD}    MagnetID={inp.MagnetID}" &
                                            $"    MagnetHeight={inp.MagnetHeight}")
                                        mw.WriteLine(
                                            $"  CupID={inp.CupID}          WallTH={inp.WallTH}" &
                                            $"        WasherID={inp.WasherID}")
                                        mw.WriteLine(
                                            $"  FloorTH={inp.FloorTH}      WasherTH={inp.WasherTH}" &
                                            $"     WasherOD={inp.WasherOD}")
                                        If femmRes IsNot Nothing AndAlso femmRes.Success Then
                                            mw.WriteLine(
                                                $"  FEMM Bg = {femmRes.GapFluxDensity:F4} T")
                                        End If
                                    End Using
                                End If
                            Catch
                            End Try
                        End If

                        ' Stays Nothing if Calculate throws, which BuildCsvRow turns into blank
                        ' B-H columns.
                        Dim bhRes As MotorCalculatorBH_CYoke.MotorResultBH_CYoke = Nothing
                        Try
                            ' Passes the same geometry the FEMM run used, plus the vent settings
                            ' and the shared material and temperature choices. The feature flags
                            ' are not passed.
                            Dim bhIn As New MotorCalculatorBH_CYoke.MotorInputBH_CYoke() With {
                                .TopDiskOD = inp.TopDiskOD,
                                .TopDiskTH = inp.TopDiskTH,
                                .MagnetOD = inp.MagnetOD,
                                .MagnetID = inp.MagnetID,
                                .MagnetHeight = inp.MagnetHeight,
                                .CupID = inp.CupID,
                                .WallTH = inp.WallTH,
                                .WasherID = inp.WasherID,
                                .FloorTH = inp.FloorTH,
                                .WasherTH = inp.WasherTH,
                                .WasherOD = inp.WasherOD,
                                .PerimeterVentDiameter = inp.PerimeterVentDiameter,
                                .PerimeterVentCount = inp.PerimeterVentCount,
                                .SteelMaterialName = config.SteelName,
                                .MagnetMaterialName = config.MagnetName,
                                .OperatingTemp = config.Temperature
                            }
                            bhRes = MotorCalculatorBH_CYoke.Calculate(bhIn, dbContext)
                        Catch ex As Exception
                        End Try

                        Dim row As New SweepRow With {
                            .CaseNumber = caseIndex + 1,
                            .ParameterValues = curValues,
                            .AppliedInput = inp,
                            .FemmResult = femmRes,
                            .BhResult = bhRes
                        }
                        result.Rows.Add(row)
                        ' Every case counts as attempted. Only FEMM success counts as succeeded;
                        ' the B-H outcome does not affect either counter.
                        result.CasesAttempted += 1
                        If femmRes IsNot Nothing AndAlso femmRes.Success Then
                            result.CasesSucceeded += 1
                        End If

                        ' Written before the odometer advances, so the row always describes the
                        ' values just simulated.
                        writer.WriteLine(BuildCsvRow(config, row))

                        ' Advances the odometer from the last range. When a position passes its
                        ' end it resets to 0 and carries into the one before. For two ranges of 2
                        ' and 3 values the order is (0,0),(0,1),(0,2),(1,0),(1,1),(1,2). After the
                        ' final case everything wraps to zero, but the loop has already ended.
                        For i = ranges.Count - 1 To 0 Step -1
                            indices(i) += 1
                            If indices(i) < ranges(i).Count Then Exit For
                            indices(i) = 0
                        Next
                    Next
                End Using

                result.OutputCsvPath = csvPath
                result.Success = True

            Catch ex As Exception
                result.ErrorMessage = ex.Message
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The same names ApplyParameter accepts. A new array is returned on each call, so callers
        ''' cannot change the list.
        ''' </summary>
        Public Shared ReadOnly Property AvailableParameters As String()
            Get
                Return {"TopDiskOD", "TopDiskTH", "MagnetOD", "MagnetID", "MagnetHeight",
                        "CupID", "WallTH", "WasherID", "FloorTH", "WasherTH", "WasherOD"}
            End Get
        End Property

        ''' <summary>
        ''' Sets one geometry field by name. The match is exact and case-sensitive under VB's
        ''' default Option Compare Binary.
        ''' </summary>
        Private Shared Sub ApplyParameter(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                          paramName As String, value As Double)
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
                Case Else
                    Throw New ArgumentException($"Unknown sweep parameter: {paramName}")
            End Select
        End Sub

        ''' <summary>
        ''' Copies field by field. A property of CYokeGeometryInput that is not listed here falls
        ''' back to its default in every swept case instead of taking the base value.
        ''' </summary>
        Private Shared Function CloneInput(
            src As FemmLuaBuilder_CYoke.CYokeGeometryInput) _
            As FemmLuaBuilder_CYoke.CYokeGeometryInput
            Return New FemmLuaBuilder_CYoke.CYokeGeometryInput() With {
                .TopDiskOD = src.TopDiskOD, .TopDiskTH = src.TopDiskTH,
                .MagnetOD = src.MagnetOD, .MagnetID = src.MagnetID,
                .MagnetHeight = src.MagnetHeight,
                .CupID = src.CupID, .WallTH = src.WallTH,
                .WasherID = src.WasherID, .FloorTH = src.FloorTH,
                .WasherTH = src.WasherTH, .WasherOD = src.WasherOD,
                .HasExtensionFeature = src.HasExtensionFeature,
                .HasIncutFeature = src.HasIncutFeature,
                .HasFlangeFeature = src.HasFlangeFeature,
                .PerimeterVentDiameter = src.PerimeterVentDiameter,
                .PerimeterVentCount = src.PerimeterVentCount
            }
        End Function

        ''' <summary>
        ''' The column order here must match BuildCsvRow exactly: Case, SweptParams, one column per
        ''' range, 14 geometry and material columns, 3 gap columns, 7×4 leakage, 4×3 saturation, 2
        ''' status columns, then 4 + 7 + 3 + 1 + 1 B-H and comparison columns.
        ''' </summary>
        Private Shared Function BuildCsvHeader(config As SweepConfig) As String
            Dim cols As New List(Of String)
            cols.Add("Case")
            cols.Add("SweptParams")
            For Each r In config.ParameterRanges
                cols.Add($"{r.Name}_value")
            Next
            cols.AddRange(New String() { _
            "TopDiskOD", "TopDiskTH", "MagnetOD", "MagnetID",
            "MagnetHeight", "CupID", "WallTH", "WasherID", "FloorTH",
            "WasherTH", "WasherOD", "Steel", "Magnet", "TempC" _
        })
            cols.AddRange(New String() {
            "Bg_avg_T", "Bg_peak_T", "Bg_pts"
        })
            For Each n In leakNames
                cols.Add($"{n}_avgB_T")
                cols.Add($"{n}_flux_Wb")
                cols.Add($"{n}_ratioPg")
                cols.Add($"{n}_active")
            Next
            For Each n In satNames
                cols.Add($"{n}_avgB_T")
                cols.Add($"{n}_secFlux_Wb")
                cols.Add($"{n}_active")
            Next
            cols.Add("FemmSuccess")
            cols.Add("ErrorMessage")
            cols.Add("BH_Bg_T")
            cols.Add("BH_Bg_G")
            cols.Add("BH_SigT")
            cols.Add("BH_LeakageFactor")
            For Each n In leakNames
                cols.Add($"BH_{n}_ratioPg")
            Next
            cols.Add("BH_TopDiskSat_pct")
            cols.Add("BH_FloorSat_pct")
            cols.Add("BH_WallSat_pct")
            cols.Add("BH_Converged")
            cols.Add("Bg_Diff_pct")

            Return String.Join(",", cols)
        End Function

        ''' <summary>
        ''' Builds a row in the same column order as BuildCsvHeader. Each failed or missing result
        ''' is filled with the exact number of blank cells its columns need, so later columns stay
        ''' aligned.
        ''' </summary>
        Private Shared Function BuildCsvRow(config As SweepConfig, row As SweepRow) As String
            ' Invariant culture always writes '.' as the decimal separator, so numbers never add
            ' stray commas to the comma-separated line.
            Dim fmt = Globalization.CultureInfo.InvariantCulture
            Dim cols As New List(Of String)

            ' Joined with '+' here, while the file name uses '-'.
            Dim paramDesc = String.Join("+", config.ParameterRanges.Select(Function(p) p.Name))
            cols.Add(row.CaseNumber.ToString(fmt))
            cols.Add(paramDesc)
            For Each v In row.ParameterValues
                cols.Add(v.ToString("G10", fmt))
            Next

            Dim inp = row.AppliedInput
            cols.AddRange(New String() {
                inp.TopDiskOD.ToString("G10", fmt),
                inp.TopDiskTH.ToString("G10", fmt),
                inp.MagnetOD.ToString("G10", fmt),
                inp.MagnetID.ToString("G10", fmt),
                inp.MagnetHeight.ToString("G10", fmt),
                inp.CupID.ToString("G10", fmt),
                inp.WallTH.ToString("G10", fmt),
                inp.WasherID.ToString("G10", fmt),
                inp.FloorTH.ToString("G10", fmt),
                inp.WasherTH.ToString("G10", fmt),
                inp.WasherOD.ToString("G10", fmt),
                CsvEscape(config.SteelName),
                CsvEscape(config.MagnetName),
                config.Temperature.ToString("G6", fmt)
            })

            Dim fr = row.FemmResult
            ' Gap columns: average B, peak B and the number of profile points.
            If fr IsNot Nothing AndAlso fr.Success Then
                cols.Add(fr.GapFluxDensity.ToString("G10", fmt))
                cols.Add(fr.PeakGapB.ToString("G10", fmt))
                cols.Add(fr.GapBProfile.Count.ToString(fmt))

                For Each n In leakNames
                    Dim t = GetTermByName(fr, n)
                    ' A missing or inactive term gives three blank value cells and an active flag
                    ' of 0, keeping the 4-column group intact.
                    If t Is Nothing OrElse Not t.IsActive Then
                        cols.AddRange(New String() {"", "", "", "0"})
                    Else
                        cols.Add(t.AvgB.ToString("G10", fmt))
                        cols.Add(t.Flux.ToString("G10", fmt))
                        cols.Add(t.RatioToPg.ToString("G10", fmt))
                        cols.Add("1")
                    End If
                Next
                For Each n In satNames
                    Dim t = GetTermByName(fr, n)
                    If t Is Nothing OrElse Not t.IsActive Then
                        cols.AddRange(New String() {"", "", "0"})
                    Else
                        cols.Add(t.AvgB.ToString("G10", fmt))
                        cols.Add(t.Flux.ToString("G10", fmt))
                        cols.Add("1")
                    End If
                Next
                ' FemmSuccess is 1 and the ErrorMessage cell is empty.
                cols.Add("1")
                cols.Add("")
            Else
                ' 3 + 7×4 + 4×3 = 43 blanks stand in for the gap, leakage and saturation columns.
                ' FemmSuccess 0 and the escaped error text follow.
                For i = 1 To 3 + leakNames.Length * 4 + satNames.Length * 3
                    cols.Add("")
                Next
                cols.Add("0")
                cols.Add(CsvEscape(If(fr Is Nothing, "no result", fr.ErrorMessage)))
            End If

            Dim br = row.BhResult
            ' A B-H result counts as valid only when it exists and its ErrorMessage is null or
            ' empty.
            If br IsNot Nothing AndAlso String.IsNullOrEmpty(br.ErrorMessage) Then
                cols.Add(br.GapFluxDensity.ToString("G10", fmt))
                cols.Add(br.GapFluxDensityGauss.ToString("G10", fmt))
                cols.Add(br.LeakageFactor.ToString("G10", fmt))
                cols.Add(br.LeakageFactor.ToString("G10", fmt))
                ' Maps the leakNames strings to the B-H properties. leaks(n) throws
                ' KeyNotFoundException for any leakNames entry missing here.
                Dim leaks = New Dictionary(Of String, MotorCalculatorBH_CYoke.LeakageTerm) From {
                    {"Pg", br.Pg},
                    {"P_TopFringe", br.P_TopFringe},
                    {"P_TopOpenAir", br.P_TopOpenAir},
                    {"P_Extension", br.P_Extension},
                    {"P_MagWall", br.P_MagWall},
                    {"P_ExtAir", br.P_ExtAir},
                    {"P_MagSelf", br.P_MagSelf}
                }
                For Each n In leakNames
                    Dim t = leaks(n)
                    If t IsNot Nothing AndAlso t.IsActive Then
                        cols.Add(t.RatioToPg.ToString("G10", fmt))
                    Else
                        cols.Add("")
                    End If
                Next
                ' Only three saturation columns come from the B-H side, with no washer column,
                ' matching the three fixed header columns.
                cols.Add(br.TopDiskSaturation.ToString("G10", fmt))
                cols.Add(br.FloorSaturation.ToString("G10", fmt))
                cols.Add(br.WallSaturation.ToString("G10", fmt))
                cols.Add(If(br.Converged, "1", "0"))
                ' Percent difference of B-H from FEMM. For example, B-H 1.10 T against FEMM 1.00 T
                ' gives (1.10 − 1.00) / 1.00 × 100 = 10; a positive value means B-H is higher.
                ' Dividing by the absolute value keeps the sign from the numerator, and a zero
                ' FEMM value leaves the cell blank.
                If fr IsNot Nothing AndAlso fr.Success AndAlso fr.GapFluxDensity <> 0 Then
                    Dim diffPct = (br.GapFluxDensity - fr.GapFluxDensity) / Math.Abs(fr.GapFluxDensity) * 100.0
                    cols.Add(diffPct.ToString("G10", fmt))
                Else
                    cols.Add("")
                End If
            Else
                ' 4 + 7 + 3 + 1 + 1 = 16 blanks fill the columns from BH_Bg_T through Bg_Diff_pct.
                For i = 1 To 4 + leakNames.Length + 3 + 1 + 1
                    cols.Add("")
                Next
            End If

            Return String.Join(",", cols)
        End Function

        ''' <summary>
        ''' Returns Nothing for any name it does not know, which BuildCsvRow treats the same as an
        ''' inactive term.
        ''' </summary>
        Private Shared Function GetTermByName(fr As FemmCYokeResults, name As String) As CYokePermeanceTerm
            Select Case name
                Case "Pg" : Return fr.Pg
                Case "P_TopFringe" : Return fr.P_TopFringe
                Case "P_TopOpenAir" : Return fr.P_TopOpenAir
                Case "P_Extension" : Return fr.P_Extension
                Case "P_MagWall" : Return fr.P_MagWall
                Case "P_ExtAir" : Return fr.P_ExtAir
                Case "P_MagSelf" : Return fr.P_MagSelf
                Case "FloorSat" : Return fr.FloorSat
                Case "TopDiskSat" : Return fr.TopDiskSat
                Case "WallSat" : Return fr.WallSat
                Case "WasherSat" : Return fr.WasherSat
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Quotes a field only when it holds a comma, a quote or a line break, and doubles any
        ''' inner quotes. For example, 1010, "annealed" becomes "1010, ""annealed""". Nothing
        ''' becomes an empty cell.
        ''' </summary>
        Private Shared Function CsvEscape(s As String) As String
            If s Is Nothing Then Return ""
            If s.Contains(",") OrElse s.Contains("""") OrElse s.Contains(Chr(13)) OrElse s.Contains(Chr(10)) Then
                Return """" & s.Replace("""", """""") & """"
            End If
            Return s
        End Function

    End Class

End Namespace
