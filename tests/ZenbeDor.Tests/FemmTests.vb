' FemmFixture builds one database for the test class in a GUID-named temp folder. It holds a steel
' with a seven-point B-H curve, a ferrite magnet and an NdFeB magnet. The fixture then points
' FemmInterface's shared program path, work folder and material repository at the stub built
' beside the tests and at that database. FemmTests runs simulations, sweeps, probes and parsers
' through those shared settings. Most tests check success flags, counts, status text and the
' direction of physical trends rather than exact values. Because the settings are shared, the
' class joins the "FEMM" collection, so xUnit runs it serially with other tests in that
' collection.
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models

''' <summary>
''' A database with one steel (B-H curve), a ferrite and an NdFeB magnet, a private work folder, and the
''' FE-program path setting pointed at stubs/FemmStub (built beside the tests).
''' </summary>
Public Class FemmFixture
    Implements IDisposable

    ''' <summary>
    ''' This is public so tests can make scratch folders under it and point the program path at a
    ''' file inside it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zd-femm-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Context As DatabaseContext
    Public ReadOnly Repo As MaterialBHRepository
    ''' <summary>
    ''' Tests pass these names as material names, so they must match what the constructor inserts.
    ''' </summary>
    Public Const Steel As String = "Test 1010"
    Public Const Magnet As String = "Test Y30"
    Public Const NdMagnet As String = "Test N35"

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Context = New DatabaseContext(Path.Combine(Folder, "femm.db"))
        Context.InitializeDatabase()
        Repo = New MaterialBHRepository(Context)
        ' The returned id links the curve points saved at 407 to this steel.
        Dim sid = Repo.InsertSteelMaterial(New SteelBHMaterial With {.Name = Steel, .Category = "Low Carbon", .InitialMu = 1000, .Bsat = 2.0, .Conductivity = 6.0, .Source = "", .Notes = ""})
        Dim curve As New List(Of BHCurvePoint)
        ' These are (B in tesla, H in A/m) pairs that rise together up to 2.0 T, the same value as
        ' Bsat above.
        Dim bh = {(0.0, 0.0), (0.8, 300.0), (1.2, 700.0), (1.5, 2000.0), (1.7, 8000.0), (1.9, 30000.0), (2.0, 80000.0)}
        For i = 0 To bh.Length - 1
            ' PointIndex records each point's position in the curve; every point is tagged 20 °C,
            ' the temperature the tests run at.
            curve.Add(New BHCurvePoint With {.PointIndex = i, .B_Tesla = bh(i).Item1, .H_Am = bh(i).Item2, .Temperature_C = 20})
        Next
        Repo.SaveSteelCurvePoints(sid, curve)
        Repo.InsertMagnetMaterial(New MagnetBHMaterial With {.Name = Magnet, .Category = "Ferrite", .Br_Tesla = 0.39, .Hc_Am = 240000, .MuRec = 1.05, .Source = "", .Notes = ""})
        Repo.InsertMagnetMaterial(New MagnetBHMaterial With {.Name = NdMagnet, .Category = "NdFeB", .Br_Tesla = 1.2, .Hc_Am = 900000, .MuRec = 1.05, .Source = "", .Notes = ""})
        ' The stub's file name depends on the platform because only Windows executables carry
        ' ".exe".
        FemmInterface.FemmExePath = Path.Combine(AppContext.BaseDirectory, If(OperatingSystem.IsWindows(), "FemmStub.exe", "FemmStub"))
        FemmInterface.WorkDir = Path.Combine(Folder, "SpeaDFEMM")
        ' These are shared settings assigned once here, so they must be in place before any test
        ' in the class calls FemmInterface.
        FemmInterface.MaterialRepository = Repo
    End Sub

    ''' <summary>
    ''' PoleOD is 25, so the radial gap is (fpid − 25) / 2. The default 27 gives 1 mm and 29 gives 2
    ''' mm, and the 25.6–26.4 coil fits inside both bores.
    ''' </summary>
    Public Shared Function Pancake(Optional fpid As Double = 27.0) As SpeakerDesign
        Return New SpeakerDesign With {
            .BackplateThickness = 6, .BackplateOD = 100, .MagnetHeight = 15, .MagnetID = 50, .MagnetOD = 100,
            .FrontplateThickness = 6, .FrontplateID = fpid, .FrontplateOD = 100, .PoleOD = 25, .PoleExtension = 1,
            .VCID = 25.6, .VCOD = 26.4, .WindingHeight = 12, .Turns = 80}
    End Function

    ''' <summary>
    ''' CupID 36 against TopDiskOD 34 leaves a 1 mm radial gap. TopDiskTH 5 is the same value the
    ''' sweep's second case uses.
    ''' </summary>
    Public Shared Function CYoke() As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Return New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
            .TopDiskOD = 34, .TopDiskTH = 5, .MagnetOD = 34, .MagnetID = 0, .MagnetHeight = 6,
            .CupID = 36, .WallTH = 4, .FloorTH = 5}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the SQLite pools releases connections that keep the database file open, so the
        ' folder can be deleted. A failed delete is ignored.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub
End Class

''' <summary>
''' The FEMM jobs through FemmInterface and the Lua builders, run by the FE-program stand-in.
''' FemmInterface is shared state: other tests that drive it join the collection "FEMM".
''' </summary>
<Collection("FEMM")>
Public Class FemmTests
    Implements IClassFixture(Of FemmFixture)

    Private ReadOnly _f As FemmFixture

    ''' <summary>
    ''' xUnit passes in the single FemmFixture shared by every test in this class.
    ''' </summary>
    Public Sub New(f As FemmFixture)
        _f = f
    End Sub

    <Fact>
    Public Sub TestScript_RunsThroughTheFeProgramSetting_AndAMissingProgramIsReported()
        Assert.Equal("", FemmInterface.RunTestScript())
        ' The path is a shared setting, so it is restored in Finally; a broken path left behind
        ' would make later tests fail.
        Dim saved = FemmInterface.FemmExePath
        Try
            FemmInterface.FemmExePath = Path.Combine(_f.Folder, "no-femm.exe")
            Assert.StartsWith("FEMM not found at:", FemmInterface.RunTestScript())
        Finally
            FemmInterface.FemmExePath = saved
        End Try
    End Sub

    <Fact>
    Public Sub PancakeSimulation_GivesGapProfile_XmaxAsTheBHEngine_AndAWiderGapGivesLessField()
        ' The 27 mm bore gives a 1 mm gap.
        Dim narrow = FemmInterface.RunSimulation(FemmFixture.Pancake(27.0), FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo)
        Assert.True(narrow.Success, narrow.ErrorMessage)
        Assert.True(narrow.GapBProfile.Count >= 10)
        Assert.InRange(narrow.IntGapB, 0.1, 3.0)
        Assert.True(narrow.IntCoilB > 0)
        ' Xmax82 is the one-sided excursion on both sides of the Motor page's Diff column.
        Dim bh = Calculations.MotorCalculatorBH.Calculate(New Calculations.MotorCalculatorBH.MotorInputBH With {
            .Geometry = Calculations.MotorCalculatorBH.MotorGeometry.Standard, .FrontplateOD = 100, .FrontplateID = 27, .FrontplateThickness = 6,
            .MagnetOD = 100, .MagnetID = 50, .MagnetThickness = 15, .BackplateOD = 100, .BackplateThickness = 6,
            .PoleDiameter = 25, .PoleExtension = 1, .WindingHeight = 12, .VCID = 25.6, .Turns = 80,
            .MagnetMaterialName = FemmFixture.Magnet, .SteelMaterialName = FemmFixture.Steel, .OperatingTemp = 20}, _f.Context)
        ' The Xmax82 from the stub run must stay within ±20 % of the BH engine's value for the
        ' same geometry, materials and turns.
        Assert.InRange(narrow.Xmax82 / bh.Xmax82, 0.8, 1.2)
        ' The 29 mm bore doubles the gap to 2 mm with the same magnet, so the integrated gap field
        ' must drop.
        Dim wide = FemmInterface.RunSimulation(FemmFixture.Pancake(29.0), FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo)
        Assert.True(wide.IntGapB < narrow.IntGapB)
        Assert.True(FemmInterface.RunBLDirect(FemmFixture.Pancake(), FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo) > 0)
    End Sub

    <Fact>
    Public Sub FringeProfile_IsSolvedAndStoredInTheDatabase()
        Dim fringeRepo As New FringeProfileRepository(_f.Context)
        Dim steel = _f.Repo.GetSteelMaterialByName(FemmFixture.Steel)
        ' An empty string means success; exactly one "Pancake" profile must then be stored.
        Dim err = FringeProfileBuilder.RunSingleProfile("Pancake", 8.0, 0.3, 0.0, 0.0, 0.3, steel, fringeRepo)
        Assert.Equal("", err)
        Assert.Equal(1, fringeRepo.CountProfiles("Pancake"))
        ' The Br search of a saturation pass solves the swept T-pole, not the plain pole.
        Dim bKnee = steel.BHPoints.Max(Function(p) p.B)
        ' The two calls differ only in shaftODRatio 0.75, so different results show that the ratio
        ' reaches the solve.
        Assert.NotEqual(FringeProfileBuilder.TargetBrForSaturation(8.0, 0.3, 0.375, 80.0, steel, bKnee, _f.Repo),
                        FringeProfileBuilder.TargetBrForSaturation(8.0, 0.3, 0.375, 80.0, steel, bKnee, _f.Repo, shaftODRatio:=0.75))
    End Sub

    <Fact>
    Public Sub CYokeSweep_WritesOneCsvRowPerCase_AndRunFemmTakesTheDesignMagnet()
        Dim cfg As New CYokeFemmSweepEngine.SweepConfig With {
            .BaseInput = FemmFixture.CYoke(), .SteelName = FemmFixture.Steel, .MagnetName = FemmFixture.Magnet, .Temperature = 20}
        ' TopDiskTH runs from 4 to 5 in steps of 1, giving two cases. The CSV then has those two
        ' rows plus one more line, three in all.
        cfg.ParameterRanges.Add(New CYokeFemmSweepEngine.ParameterRange With {.Name = "TopDiskTH", .FromValue = 4, .ToValue = 5, .StepValue = 1})
        Dim res = CYokeFemmSweepEngine.RunSweep(cfg, _f.Repo, _f.Context, Nothing)
        Assert.True(res.Success, res.ErrorMessage)
        Assert.Equal(2, res.CasesSucceeded)
        Assert.Equal(3, File.ReadAllLines(res.OutputCsvPath).Length)
        Assert.True(res.Rows(0).FemmResult.Pg.IsActive AndAlso res.Rows(0).FemmResult.GapFluxDensity > 0)
        ' The Motor page's C-yoke Run FEMM after these ferrite runs, on the same design with NdFeB.
        Dim nd = FemmLuaBuilder_CYoke.RunAndParseCYoke(FemmFixture.CYoke(), FemmFixture.Steel, FemmFixture.NdMagnet)
        Assert.True(nd.GapFluxDensity > 2 * res.Rows(1).FemmResult.GapFluxDensity)
    End Sub

    <Fact>
    Public Sub LxFISweep_GivesAPointPerGridCell_AndEddyCurrentsAndACopperCapLowerL()
        ' Positions −2, 0 and 2, frequencies 100 and 1000 and the single-value list {1} give 3 × 2
        ' × 1 = 6 points. Passing Nothing as the cap runs the sweep without a shorting cap.
        Dim sweep = Function(cap As FemmLuaBuilder_LxFI.ShortingConfig) FemmInterface.RunLxFISweep_Pancake(
            FemmFixture.Pancake(), FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo, New List(Of Double) From {-2, 0, 2},
            New List(Of Double) From {100, 1000}, New List(Of Double) From {1}, True, cap, 6.0, 0.0)
        Dim res = sweep(Nothing)
        Assert.True(res.Success, res.DiagnosticStatus)
        Assert.Equal(6, res.Points.Count)
        Assert.Contains("DONE", res.StatusLines)
        Dim at0 = res.Points.Where(Function(p) p.X_mm = 0).ToList()
        Assert.True(at0.All(Function(p) p.L_H > 0))
        ' At rest, the 1 kHz inductance must be below the 100 Hz value, the drop that eddy
        ' currents cause.
        Assert.True(at0.Single(Function(p) p.Freq_Hz = 1000).L_H < at0.Single(Function(p) p.Freq_Hz = 100).L_H)
        ' A copper cap on the pole (a disc from the axis) is a shorted turn at every coil position.
        Dim capped = sweep(New FemmLuaBuilder_LxFI.ShortingConfig With {.CapPresent = True, .CapThickness_mm = 0.2, .CapHeight_mm = 3})
        ' Both result sets list their 1 kHz points in the same position order, so Zip pairs each
        ' capped point with its uncapped twin.
        Dim at1k = Function(r As FemmInterface.LxFIResult) r.Points.Where(Function(p) p.Freq_Hz = 1000).Select(Function(p) p.L_H).ToArray()
        Assert.All(at1k(capped).Zip(at1k(res)), Sub(l) Assert.True(l.First < l.Second))
    End Sub

    <Fact>
    Public Sub LeXSweep_MagnetostaticLeIsIncremental_AsTheAcLeAtLowFrequency()
        ' The Le(x) page's default mode (f = 0) against its AC mode at 100 Hz, at rest.
        Dim le = Function(f As Double) FemmInterface.SolveLeXSweep_Pancake(FemmFixture.Pancake(), FemmFixture.Steel, FemmFixture.Magnet, 20,
                                                                           _f.Repo, New List(Of Double) From {0}, 0.01, f)
        ' Only x = 0 is solved, once at f = 0 and once at 100 Hz; the two must agree within a
        ' factor of two.
        Dim dc = le(0), ac = le(100)
        Assert.Equal({0.0}, dc.X_mm)
        Assert.InRange(dc.Le_H(0) / ac.Le_H(0), 0.5, 2.0)
    End Sub

    <Fact>
    Public Sub LiProbe_SolvesEachBiasThenProbesIt()
        ' With 60 as the fifth argument, the bias list −300, 0 and 300 comes back at 543 as −5, 0
        ' and 5 A, each value divided by 60.
        Dim res = FemmInterface.RunLiProbe_CYoke(FemmFixture.CYoke(), 17.3, 17.8, 4, 60, FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo,
                                                 New List(Of Double) From {-300, 0, 300}, New List(Of Double) From {1000}, 0.1,
                                                 Nothing, 6.0, 0.0)
        Assert.True(res.Success, res.DiagnosticStatus)
        Assert.Equal(3, res.Points.Count)
        ' Each bias must produce one status line starting "DC " and containing " LAMBDA=", three
        ' in all.
        Assert.Equal(3, res.StatusLines.Where(Function(l) l.StartsWith("DC ") AndAlso l.Contains(" LAMBDA=")).Count())
        Assert.Equal({-5.0, 0.0, 5.0}, res.Points.Select(Function(p) p.Ibias_A).ToArray())
    End Sub

    <Fact>
    Public Sub LeAcAtXZero_GivesInductance()
        Dim res = FemmInterface.RunLeAcAtX0_CYoke(FemmFixture.CYoke(), 17.3, 17.8, 4, 60, FemmFixture.Magnet, FemmFixture.Steel, 20, _f.Repo, 1000, 1.0)
        Assert.True(res.Success, res.DiagnosticStatus)
        Assert.True(res.Le_H > 0)
        ' Re_Current must equal the 1.0 passed as the last argument.
        Assert.Equal(1.0, res.Re_Current, 6)
    End Sub

    <Fact>
    Public Sub LeXFSweep_SpansTheXRange_WithTheMaterialsConductivitiesInMSm()
        ' The x range −1 to 1 in 3 steps gives exactly −1, 0 and 1; the steel's Conductivity 6.0
        ' must appear in the status as SIGMA_MSM=6.
        Dim res = FemmInterface.RunLeXFSweep_CYoke(FemmFixture.CYoke(), 17.3, 17.8, 4, 60, FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo,
                                                   -1, 1, 3, New List(Of Double) From {1000}, 1.0)
        Assert.True(res.Success, res.DiagnosticStatus)
        Assert.Equal({-1.0, 0.0, 1.0}, res.Points.Select(Function(p) p.X_mm).ToArray())
        Assert.Contains("STEEL=" & FemmFixture.Steel & " SIGMA_MSM=6", res.StatusLines)
    End Sub

    <Fact>
    Public Sub ConfigErrors_AreReadFromLxFIStatus_EvenForProbes()
        ' This is the call from 537 with 0 in place of 60, which must fail with an ERROR NO_COIL
        ' status and no points.
        Dim res = FemmInterface.RunLiProbe_CYoke(FemmFixture.CYoke(), 17.3, 17.8, 4, 0, FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo,
                                                 New List(Of Double) From {0}, New List(Of Double) From {1000}, 0.1, Nothing, 6.0, 0.0)
        Assert.False(res.Success)
        Assert.StartsWith("ERROR NO_COIL", res.DiagnosticStatus)
        Assert.Empty(res.Points)
    End Sub

    <Fact>
    Public Sub Parsers_FailOnMissingOrShortResultFiles()
        ' A fresh empty folder means no result files exist, so the first parse must report them as
        ' missing or short.
        Dim dir = Path.Combine(_f.Folder, "empty-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim steel = _f.Repo.GetSteelMaterialByName(FemmFixture.Steel)
        Dim missing = FemmLuaBuilder.ParseSimulationResults(FemmFixture.Pancake(), steel, dir)
        Assert.False(missing.Success)
        Assert.Contains("missing or short", missing.ErrorMessage)
        ' Only three samples are written, and the C-yoke parser must reject the file and report
        ' that count.
        File.WriteAllLines(Path.Combine(dir, "PlotCYokeGap.txt"), {"0 0.5", "1 0.6", "2 0.5"})
        Dim shortFile = FemmLuaBuilder_CYoke.ParseSimulationResults(FemmFixture.CYoke(), dir)
        Assert.False(shortFile.Success)
        Assert.Contains("(3 points)", shortFile.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CancelledSweep_ReportsCancelled()
        ' 4000 positions from −2 in steps of 0.001 keep the sweep running long enough for the
        ' cancel to reach it.
        Dim xs = Enumerable.Range(0, 4000).Select(Function(i) -2.0 + i * 0.001).ToList()
        Dim run = Task.Run(Function() FemmInterface.RunLxFISweep_Pancake(FemmFixture.Pancake(), FemmFixture.Steel, FemmFixture.Magnet, 20, _f.Repo,
                                                                         xs, New List(Of Double) From {1000}, New List(Of Double) From {1},
                                                                         True, Nothing, 6.0, 0.0))
        ' The cancel is repeated every 300 ms until the task ends, so a request sent before the
        ' sweep starts is not lost.
        While Not run.Wait(300)
            FemmInterface.CancelLxFISweep()
        End While
        Assert.False(run.Result.Success)
        Assert.Equal("CANCELLED", run.Result.DiagnosticStatus)
    End Sub
End Class
