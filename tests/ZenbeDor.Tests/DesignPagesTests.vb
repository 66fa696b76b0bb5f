Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations

''' <summary>
''' The calculations behind the design pages, fed as the pages feed them: the Standard and C-yoke
''' values LoadCanonForTopology writes, the Thermal page defaults, and a database built from 006's
''' shipped schema (its seed steel "1006 Steel" and ferrite "C8").
''' </summary>
Public Class DesignPagesTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zd-pages-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Context As DatabaseContext

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Context = New DatabaseContext(Path.Combine(Folder, "pages.db"))
        Context.InitializeDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Context.Dispose()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

    ' ── Voice coil (CalculateCoil) ──

    ' Standard canon: VCID 40.3, winding 25, former 40 (AL .10 fallback 0.1 mm / 270), CCAW 0.450 in
    ' Grade 2, "2 SVC", no stretch, nesting 0.90, no collar; the clearance table and the alpha of
    ' the default 150 K rise go in under the calculator's own parameter names.
    Private Shared Function CanonCoil(wireSize As Double, Optional schedule As List(Of Double()) = Nothing,
                                      Optional alpha As Double = 0.0, Optional layer As String = "2 SVC") As CoilCalculator.CoilResult
        Dim w = WireCalculator.ComputeProperties("CCAW 15% (USA)", "Grade 2 (heavy)", wireSize)
        If CoilCalculator.IsSteppedLayerType(layer) Then
            Return CoilCalculator.CalculateStepped(40.3, 25, 40, 0.1, 270, w.OuterDiameter_mm, w.Dcr_ohm_per_1000m,
                w.Weight_g_per_1000m / 1000.0, layer, 0, 0.9, True, 1.0, 1.0, 0, 0,
                clearanceSchedule:=schedule, outerThermalCoeff:=alpha)
        End If
        Return CoilCalculator.Calculate(40.3, 25, 40, 0.1, 270, w.OuterDiameter_mm, w.Dcr_ohm_per_1000m,
            w.Weight_g_per_1000m / 1000.0, layer, 0, 1.0, 0.9, True, 1.0, 1.0, 0, 0,
            clearanceSchedule:=schedule, outerThermalCoeff:=alpha)
    End Function

    <Fact>
    Public Sub CoilCalculationUsesTheClearanceScheduleAndThermalAlphaThePagePasses()
        Dim schedule = PreferencesRepository.DefaultClearanceSchedule()
        Dim alpha As Double = 0.000023 * 150.0 / 2.0
        Dim coil = CanonCoil(0.45, schedule, alpha)
        Assert.True(coil.IsValid, coil.ErrorMessage)
        Assert.True(coil.Turns > 0 AndAlso coil.VoiceCoilOD > 40.3)
        ' Recommended FPID = coil OD + 2 × (scheduled clearance at the OD + OD × alpha).
        Dim od = coil.VoiceCoilOD
        Dim expected = od + 2 * (PreferencesRepository.InterpolateClearance(schedule, od) + od * alpha)
        Assert.Equal(expected, coil.RecommendedFPID, 6)
        ' Without the table the calculator falls back to its own clearance rule.
        Assert.NotEqual(Math.Round(expected, 6), Math.Round(CanonCoil(0.45).RecommendedFPID, 6))
    End Sub

    <Fact>
    Public Sub SteppedLayerGoesThroughCalculateSteppedWithTheSameClearance()
        Dim schedule = PreferencesRepository.DefaultClearanceSchedule()
        Dim layer = "Stepped 4/2/4"
        Assert.True(CoilCalculator.IsSteppedLayerType(layer), "stepped layer name")
        Dim coil = CanonCoil(0.45, schedule, 0.001725, layer)
        Assert.True(coil.IsValid, coil.ErrorMessage)
        Dim od = coil.VoiceCoilOD
        Assert.Equal(od + 2 * (PreferencesRepository.InterpolateClearance(schedule, od) + od * 0.001725), coil.RecommendedFPID, 6)
    End Sub

    <Fact>
    Public Sub DcrSolvesBackToTheWireSize()
        ' SolveWireSizeForDCR: the diameter whose coil gives the DCR typed into DCRdisp, each trial
        ' diameter rebuilt through ComputeProperties as CoilDcrForTrialDiameter does.
        Dim target = CanonCoil(0.45).DCR
        Dim d = WireCalculator.SolveDiameterForDcr(target, Function(t) CanonCoil(t).DCR)
        Assert.Equal(0.45, d, 3)
        ' A DCR no wire in range can reach is refused.
        Assert.Equal(-1.0, WireCalculator.SolveDiameterForDcr(target * 10000, Function(t) CanonCoil(t).DCR))
        ' The winding height solved from a four-layer coil's wire resistance is the height it was wound to.
        Dim four = CanonCoil(0.45, layer:="4 SVC")
        Dim w = WireCalculator.ComputeProperties("CCAW 15% (USA)", "Grade 2 (heavy)", 0.45)
        Assert.Equal(25.0, CoilCalculator.CalculateWindingHeightFromDCR(four.WireLength * w.Dcr_ohm_per_1000m / 1000.0,
            40.3, 0.1, w.OuterDiameter_mm, w.Dcr_ohm_per_1000m, "4 SVC"), 6)
        ' A collar weighs the same whether the coil is given in millimetres or in inches.
        Dim mm = CoilCalculator.Calculate(40.3, 25, 40, 0.1, 270, 0.45, 100, 1, "2 SVC", collarDensity:=300)
        Dim inch = CoilCalculator.Calculate(40.3 / 25.4, 25 / 25.4, 40 / 25.4, 0.1, 270, 0.45, 100, 1, "2 SVC", isMetric:=False, collarDensity:=300)
        Assert.Equal(mm.CollarWeight, inch.CollarWeight, 9)
    End Sub

    ' ── Motor (Motor_Check_Enough, UpdateMotorTabValues, UpdateMotorTabValues_CYoke) ──

    Private Shared Function StandardMotorInput() As MotorCalculator.MotorInput
        Return New MotorCalculator.MotorInput With {
            .FPOD = 110, .FPID = 44.5, .FrontplateThickness = 8, .MGOD = 120, .MGID = 60, .MagnetThickness = 24,
            .BPOD = 110, .BackplateThickness = 15, .PPOD = 40, .PPEX = 3, .PoleVentHoleID = 0,
            .TaperedPoleShaftDiameter = 0, .RemanentFluxInput = 3900.0, .RecoilPermeability = 1.05,
            .Bmax = 20160.0, .KneeFluxDensity = 16431.0, .SafetyFactor = 1.15,
            .Geometry = MotorCalculator.MotorGeometry.Standard, .WindingHeight = 25, .VCID = 40.3}
    End Function

    <Fact>
    Public Sub StandardMotorCalculationFromTheMotorInputs()
        Dim r = New MotorCalculator().Calculate(StandardMotorInput())
        Assert.True(r.IsValid)
        ' Gap width is the radial gap between front-plate bore and pole.
        Assert.Equal((44.5 - 40) / 2, r.GapWidth, 6)
        Assert.True(r.GapFluxDensity > 0)
        ' The 120 × 60 × 24 mm ferrite ring (203,575 mm³ at about 5 g/cm³) weighs about 1 kg, in grams.
        Assert.InRange(r.MagnetWeight, 990.0, 1030.0)
        ' A thicker magnet drives more flux into the same gap.
        Dim thicker = StandardMotorInput()
        thicker.MagnetThickness = 30
        Assert.True(New MotorCalculator().Calculate(thicker).GapFluxDensity > r.GapFluxDensity)
        ' A C-yoke whose cup bore is not wider than the top plate has no gap and is refused.
        Dim noGap = StandardMotorInput()
        noGap.Geometry = MotorCalculator.MotorGeometry.CYoke
        noGap.BPOD = noGap.FPOD
        Assert.False(New MotorCalculator().Calculate(noGap).IsValid)
    End Sub

    Private Shared Function StandardBHInput() As MotorCalculatorBH.MotorInputBH
        Return New MotorCalculatorBH.MotorInputBH With {
            .Geometry = MotorCalculatorBH.MotorGeometry.Standard,
            .FrontplateOD = 110, .FrontplateID = 44.5, .FrontplateThickness = 8,
            .MagnetOD = 120, .MagnetID = 60, .MagnetThickness = 24,
            .BackplateOD = 110, .BackplateThickness = 15, .PoleDiameter = 40, .PoleExtension = 3,
            .VentHoleID = 0, .WindingHeight = 25, .VCID = 40.3, .NVentHoles = 0, .VentHoleDiam = 5, .BumpDepth = 0,
            .MagnetMaterialName = "C8", .SteelMaterialName = "1006 Steel", .OperatingTemp = 20, .Turns = 80}
    End Function

    <Fact>
    Public Sub BHMotorCalculationWithTheDatabaseMaterials()
        Dim r = MotorCalculatorBH.Calculate(StandardBHInput(), Context)
        Assert.True(String.IsNullOrEmpty(r.ErrorMessage), r.ErrorMessage)
        Assert.True(r.GapFluxDensity > 0)
        Assert.Equal(2.25, r.GapWidth, 6)
        ' The same ferrite ring (C8) in grams.
        Assert.InRange(r.MagnetWeight, 990.0, 1030.0)
        ' A material the database does not hold is reported, not guessed.
        Dim unknown = StandardBHInput()
        unknown.MagnetMaterialName = "No Such Magnet"
        Assert.Contains("No Such Magnet", MotorCalculatorBH.Calculate(unknown, Context).ErrorMessage)
    End Sub

    <Fact>
    Public Sub CYokeMotorCalculationFromTheCYokeCanon()
        Dim input As New MotorCalculatorBH_CYoke.MotorInputBH_CYoke With {
            .TopDiskOD = 24.95, .TopDiskTH = 4, .MagnetOD = 24.95, .MagnetID = 0, .MagnetHeight = 4,
            .CupID = 28.5, .WallTH = 4, .WasherID = 28.5, .FloorTH = 5, .WasherTH = 0, .WasherOD = 0,
            .PerimeterVentDiameter = 5, .PerimeterVentCount = 0, .SteelMaterialName = "1006 Steel",
            .MagnetMaterialName = "C8", .OperatingTemp = 20, .VCID = 25.55, .WindingHeight = 8}
        Dim r = MotorCalculatorBH_CYoke.Calculate(input, Context)
        Assert.True(r.Converged, r.ErrorMessage)
        Assert.True(r.GapFluxDensity > 0)
        ' The gap runs from the top disk to the cup bore: (28.5 − 24.95) / 2.
        Assert.Equal((28.5 - 24.95) / 2, r.GapWidth, 6)
    End Sub

    ' ── Nonlinear Curves: the arrays the B(z), Bl(x) and Le(x) tiles and windows draw ──

    <Fact>
    Public Sub BProfileAndBlCurvesForTheTiles()
        Dim r = MotorCalculatorBH.Calculate(StandardBHInput(), Context)
        Assert.True(String.IsNullOrEmpty(r.ErrorMessage), r.ErrorMessage)
        ' B(z): paired arrays, the field peaking inside the gap and falling off outside it.
        Assert.True(r.BCurveX IsNot Nothing AndAlso r.BCurveX.Length >= 2)
        Assert.Equal(r.BCurveX.Length, r.BCurveY.Length)
        Dim peak = r.BCurveY.Max()
        Assert.True(peak > r.BCurveY.First() AndAlso peak > r.BCurveY.Last())
        ' Bl(x): the coil overhangs the 8 mm plate, so the force factor is greatest near rest.
        Dim ys = If(r.IntegratedBCurveY, r.BLCurveY)
        Assert.True(r.BLCurveX IsNot Nothing AndAlso r.BLCurveX.Length >= 5)
        Assert.Equal(r.BLCurveX.Length, ys.Length)
        Dim iRest = Array.IndexOf(r.BLCurveX, r.BLCurveX.OrderBy(Function(x) Math.Abs(x)).First())
        Assert.True(ys(iRest) > ys.First() AndAlso ys(iRest) > ys.Last())
        ' A field that falls off on one side only gives that side's Xmax.
        Dim oneSided = CoilBLIntegrator.Integrate({-4.0, -3, -2, -1, 0, 1, 2, 3, 4}, {0.0, 0, 0, 1, 1, 1, 1, 1, 1}, Nothing, 0, True, 0)
        Assert.Equal(2.0, oneSided.Xmax82)
    End Sub

    <Fact>
    Public Sub LeCurveForTheLeTile()
        ' The Le(x) overlay: 81 samples over ±8 mm of the canon geometry; Le grows with turns².
        Dim g As New LeGeometry With {.PPOD = 40, .FPID = 44.5, .FPTH = 8, .PPEX = 3, .MGTH = 24, .BPTH = 15,
            .VCID = 40.3, .VCThick = 0.6, .CoilHeight = 25, .NTurns = 80, .Topology = "Standard"}
        Dim le = MotorCalculations_Le.ComputeLe(g, -8, 8, 81, 0.2)
        Assert.Equal(81, le.X_mm.Length)
        Assert.Equal(-8.0, le.X_mm.First(), 6)
        Assert.Equal(8.0, le.X_mm.Last(), 6)
        Assert.All(le.Le_H, Sub(v) Assert.True(v > 0))
        g.NTurns = 160
        Dim le2 = MotorCalculations_Le.ComputeLe(g, -8, 8, 81, 0.2)
        Assert.Equal(4.0, le2.Le_H(40) / le.Le_H(40), 6)
    End Sub

    <Fact>
    Public Sub LiCurveForTheLiTileFromTheBHResultAndLeAtRest()
        ' TryComputeLiModel: pole saturation and Br from the BH result, L0 = Le(x=0), ±20 A.
        Dim r = MotorCalculatorBH.Calculate(StandardBHInput(), Context)
        Dim g As New LeGeometry With {.PPOD = 40, .FPID = 44.5, .FPTH = 8, .PPEX = 3, .MGTH = 24, .BPTH = 15,
            .VCID = 40.3, .VCThick = 0.6, .CoilHeight = 25, .NTurns = 80, .Topology = "Standard"}
        Dim l0 = MotorCalculations_Le.ComputeLe(g, -8, 8, 81, 0.2).Le_H(40) * 1000.0
        Dim li = LiModel.ComputeLiCurve("Standard", l0, 80, r.PoleSaturation, r.Br_Used, 40, 20 * 80, 201, -20 * 80)
        Assert.True(li.Success, li.ErrorMessage)
        ' Opposing current holds L0; aiding current saturates the iron and L falls, reaching 95 %
        ' only at NI95, here past the ±20 A × 80 turns range (the info line's "beyond plotted range").
        Assert.Equal(l0, li.Curve.First().L_mH, 9)
        Assert.Equal(l0, li.Curve(100).L_mH, 9)
        Assert.True(li.NI95_At > 20 * 80)
        For i = 101 To 200
            Assert.True(li.Curve(i).L_mH <= li.Curve(i - 1).L_mH AndAlso li.Curve(i).L_mH > 0.95 * l0)
        Next
        Assert.True(li.Curve.Last().L_mH < l0)
    End Sub

    ' ── Thermal (RunThermalCalc) ──

    <Fact>
    Public Sub ThermalCalculationWithThePageDefaults()
        ' Tamb 25, alpha 0.00393, knee 120, basket 250 g; 20 W into the canon coil's 6.4 Ω.
        Dim inp As New ThermalInputs With {
            .InputWatts = 20, .Re_Cold_Ohm = 6.4, .Alpha = 0.00393, .T_Ambient_C = 25,
            .VCID_m = 0.0403, .CoilHeight_m = 0.025, .WindingBuild_m = 0.0009, .FormerThickness_m = 0.0001,
            .GapHeight_m = 0.008, .MagnetOD_m = 0.12, .MagnetID_m = 0.06, .MagnetThickness_m = 0.024,
            .BackplateOD_m = 0.11, .BackplateThickness_m = 0.015, .PoleOD_m = 0.04,
            .FrontplateOD_m = 0.11, .FrontplateID_m = 0.0445, .FrontplateThickness_m = 0.008,
            .BasketOD_m = 0.13, .BasketHeight_m = 0.06, .BasketMass_kg = 0.25, .Magnet_KneeTemp_C = 120,
            .CoilMass_kg = 0.02}
        Dim r = New ThermalCalculator().Calculate(inp)
        Assert.True(String.IsNullOrEmpty(r.ErrorMessage), r.ErrorMessage)
        Assert.True(r.T_Coil > r.T_Magnet AndAlso r.T_Magnet > 25)
        ' Hot resistance follows the coil temperature through alpha.
        Assert.Equal(6.4 * (1 + 0.00393 * (r.T_Coil - 25)), r.Re_Hot_Ohm, 3)
        Assert.Equal(120 - r.T_Magnet, r.DemageMargin_K, 3)
        ' Voltage mode (P_input blank): the hot coil draws less than V²/Re_cold, and the page's
        ' compression figure is that loss, 10·log10(Re_cold / Re_hot).
        inp.InputWatts = Nothing
        inp.InputVoltage_Vrms = Math.Sqrt(20 * 6.4)
        Dim v = New ThermalCalculator().Calculate(inp)
        Assert.True(String.IsNullOrEmpty(v.ErrorMessage), v.ErrorMessage)
        Assert.True(v.PowerInput_W < 20)
        Assert.Equal(10 * Math.Log10(6.4 / v.Re_Hot_Ohm), v.PowerCompression_dB, 2)
    End Sub

End Class
