Imports System.Text
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Models

Namespace Calculations.FEMM
    ''' <summary>
    ''' Pancake motor simulation: builds the magnetostatic script whose sample files give the gap
    ''' profile, coil B, steel section loads and BL, and reads those files back into FemmResults.
    ''' </summary>
    Public Class FemmLuaBuilder

        ''' <summary>
        ''' Full model (coil drawn at 0 A when the design has one), one solve, then "distance B"
        ''' sample files: FemmGap.txt (B_r across the frontplate height at mid-gap), FemmProfile.txt
        ''' (B_r at mid-gap from Z1 to well above the pole top), FemmCoil.txt (B_r over the coil
        ''' height at its mean radius), FemmPole/FemmBP/FemmFP.txt (normal B across the pole,
        ''' backplate and frontplate sections) and FemmAxis.txt (|B| from the axis outwards at the
        ''' gap centre height).
        ''' </summary>
        Public Shared Function BuildSimulationScript(design As SpeakerDesign, steelMat As SteelBHMaterial,
                                                     magnetPoints As List(Of BHPoint), magnetName As String,
                                                     magnetHc As Double, magnetMuRec As Double, workDir As String,
                                                     Optional geometryOnly As Boolean = False,
                                                     Optional blDirect As Boolean = False) As String
            Dim g As New FemmLuaBuilder_Pancake.DerivedGeometry(design)
            Dim sb As New StringBuilder(16384)
            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", FemmLuaBuilder_Pancake.LuaDir(workDir)))
            sb.AppendLine("mi_probdef(0,""millimeters"",""axi"",1E-8,20,30)")
            FemmLuaBuilder_Pancake.EmitBoundaryCondition(sb)
            FemmLuaBuilder_Pancake.EmitMaterials(sb, steelMat, magnetName, magnetMuRec, magnetHc, magnetPoints)
            FemmLuaBuilder_Pancake.EmitCoilMaterial(sb, 0.0)
            FemmLuaBuilder_Pancake.EmitBoundary(sb, g.BoundR)
            FemmLuaBuilder_Pancake.EmitMotorGeometry(sb, g, steelMat.Name, magnetName, design.Turns, True)
            sb.AppendLine("mi_saveas(mydir .. ""motor_sim.fem"")")
            If geometryOnly Then
                sb.AppendLine("mi_zoomnatural()")
                Return sb.ToString()
            End If
            sb.AppendLine("hideconsole()")
            sb.AppendLine("mi_analyze(1)")
            sb.AppendLine("mi_loadsolution()")
            FemmLuaBuilder_Pancake.EmitSamplers(sb)
            Dim rg As Double = (g.PoleR + g.FpInR) / 2.0
            Dim rc As Double = (g.CoilInR + g.CoilOutR) / 2.0
            Dim zc1 As Double = g.CoilCenterZ - g.CoilHalf, zc2 As Double = g.CoilCenterZ + g.CoilHalf
            If blDirect Then
                ' BL = N · 2π r_c · mean B_r over the winding height at the coil's mean radius.
                sb.AppendLine("local s = 0")
                sb.AppendLine(String.Format("for k = 0, 100 do s = s + bcomp({0}, {1} + ({2} - {1}) * k / 100, 1) end", F(rc), F(zc1), F(zc2)))
                sb.AppendLine(String.Format("local bl = {0} * 2 * PI * {1} * 0.001 * s / 101", F(design.Turns), F(rc)))
                sb.AppendLine("local fh = openfile(mydir .. ""BLDirect.txt"", ""w"")")
                sb.AppendLine("write(fh, tostring(bl) .. ""\n"")")
                sb.AppendLine("closefile(fh)")
                sb.AppendLine("quit()")
                Return sb.ToString()
            End If
            Dim line = Sub(file As String, r1 As Double, z1 As Double, r2 As Double, z2 As Double, n As Integer, comp As Integer)
                           sb.AppendLine(String.Format("sampleLine(""{0}"",{1},{2},{3},{4},{5},{6})", file,
                                                       F(r1), F(z1), F(r2), F(z2), n, comp))
                       End Sub
            line("FemmGap.txt", rg, g.Z2, rg, g.Z3, 60, 1)
            line("FemmProfile.txt", rg, g.Z1 + 0.5, rg, ProfileTop(g), 300, 1)
            If g.HasCoil Then line("FemmCoil.txt", rc, zc1, rc, zc2, 100, 1)
            line("FemmPole.txt", g.VentR, g.PoleSectionZ, If(g.ShaftR < g.PoleR - 0.001, g.ShaftR, g.PoleR), g.PoleSectionZ, 40, 2)
            line("FemmBP.txt", g.PoleR, 0, g.PoleR, g.Z1, 40, 1)
            line("FemmFP.txt", g.FpInR + 0.05, g.Z2, g.FpInR + 0.05, g.Z3, 40, 1)
            line("FemmAxis.txt", 0.001, g.CoilCenterZ, g.FpOutR, g.CoilCenterZ, 100, 0)
            sb.AppendLine("quit()")
            Return sb.ToString()
        End Function

        Private Shared Function ProfileTop(g As FemmLuaBuilder_Pancake.DerivedGeometry) As Double
            Return Math.Max(g.PoleTop, g.Z3) + Math.Max(g.Z3 - g.Z2, g.CoilHalf) + 5.0
        End Function

        ''' <summary>
        ''' Reads the files of BuildSimulationScript. Profile positions are stored relative to the
        ''' gap centre; saturations are section B over the steel's largest tabulated B, in percent.
        ''' Fewer than 10 gap points is a failure.
        ''' </summary>
        Public Shared Function ParseSimulationResults(design As SpeakerDesign, steelMat As SteelBHMaterial, workDir As String) As FemmResults
            Dim g As New FemmLuaBuilder_Pancake.DerivedGeometry(design)
            Dim res As New FemmResults With {.GapCenterZ = g.CoilCenterZ}
            Dim gap = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "FemmGap.txt"))
            If gap.Count < 10 Then
                res.ErrorMessage = $"FEMM gap output missing or short ({gap.Count} points)."
                Return res
            End If
            Dim offsetGap As Double = g.Z2 - g.CoilCenterZ
            res.GapBProfile = gap.Select(Function(p) New FemmProfilePoint(p.Position + offsetGap, p.B)).ToList()
            res.IntGapB = gap.Average(Function(p) p.B)
            res.PeakGapB = gap.Max(Function(p) p.B)
            Dim offsetTot As Double = g.Z1 + 0.5 - g.CoilCenterZ
            res.TotalBProfile = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "FemmProfile.txt")).Select(Function(p) New FemmProfilePoint(p.Position + offsetTot, p.B)).ToList()
            Dim coil = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "FemmCoil.txt"))
            If coil.Count > 0 Then res.IntCoilB = coil.Average(Function(p) p.B)
            If res.TotalBProfile.Count > 1 Then
                ' As the B-H engine gives them: the one-sided excursion at which B averaged over the
                ' winding height falls below 82 % / 70 % of its maximum.
                Dim zs = res.TotalBProfile.Select(Function(p) p.Position).ToArray()
                Dim bl = CoilBLIntegrator.Integrate(zs, res.TotalBProfile.Select(Function(p) p.B).ToArray(),
                                                    CoilBLIntegrator.BuildLambda(zs, CoilProfile.Uniform, design.WindingHeight, 0, 1, 1),
                                                    0.0, True, design.WindingHeight)
                res.Xmax82 = bl.Xmax82
                res.Xmax70 = bl.Xmax70
            End If
            Dim bKnee As Double = If(steelMat.BHPoints IsNot Nothing AndAlso steelMat.BHPoints.Count > 0, steelMat.BHPoints.Max(Function(p) p.B), steelMat.Bsat)
            Dim poleSat As Double, bpSat As Double, fpSat As Double
            Section(IO.Path.Combine(workDir, "FemmPole.txt"), bKnee, res.PoleFluxB, res.PoleFluxBPeak, poleSat)
            Section(IO.Path.Combine(workDir, "FemmBP.txt"), bKnee, res.BPFluxB, res.BPFluxBPeak, bpSat)
            Section(IO.Path.Combine(workDir, "FemmFP.txt"), bKnee, res.FPFluxB, res.FPFluxBPeak, fpSat)
            res.PoleSaturation = poleSat
            res.BackplateSaturation = bpSat
            res.FrontplateSaturation = fpSat
            Dim axis = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "FemmAxis.txt"))
            If axis.Count > 0 Then res.BSat = axis.Max(Function(p) p.B)
            res.Success = True
            Return res
        End Function

        Private Shared Sub Section(file As String, bKnee As Double, ByRef avg As Double, ByRef pk As Double, ByRef pct As Double)
            Dim pts = FringeProfileBuilder.ParseBProfile(file)
            If pts.Count = 0 Then Return
            avg = pts.Average(Function(p) p.B)
            pk = pts.Max(Function(p) p.B)
            If bKnee > 0 Then pct = avg / bKnee * 100.0
        End Sub

        ''' <summary>
        ''' Opens the pancake model in FEMM for inspection with the design's materials and returns
        ''' at once: "" when FEMM was started, else the reason.
        ''' </summary>
        Public Shared Function GeometryAndExitLua(design As SpeakerDesign, steelName As String, magnetName As String) As String
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = FemmInterface.LoadMaterials(steelName, magnetName, 20.0, Nothing, steel, pts, hc, muRec)
                If err <> "" Then Return err
                Return FemmInterface.StartFemm(BuildSimulationScript(design, steel, pts, magnetName, hc, muRec, FemmInterface.WorkDir, geometryOnly:=True), "motor_geom_check.lua")
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Public Shared Function RunAndParse(design As SpeakerDesign, temperature As Double, magnetName As String, steelName As String) As FemmResults
            Return FemmInterface.RunSimulation(design, steelName, magnetName, temperature, Nothing)
        End Function

        ''' <summary>
        ''' BL of the coil from its separate dimensions and the materials of the last run. The
        ''' frontplate bore is not among the inputs: it is taken so that the coil sits centred in
        ''' the gap, FPID = VCOD + (VCID - PoleOD).
        ''' </summary>
        Public Shared Function RunAndParseBLDirect(fpod As Double, fpth As Double, mgod As Double, mgid As Double, mgth As Double,
                                                  bpod As Double, bpth As Double, ppod As Double, ppex As Double,
                                                  windingHeight As Double, vcid As Double, vcod As Double, turns As Double,
                                                  temperature As Double) As Double
            Dim d As New SpeakerDesign With {
                .FrontplateOD = fpod, .FrontplateThickness = fpth, .FrontplateID = vcod + (vcid - ppod),
                .MagnetOD = mgod, .MagnetID = mgid, .MagnetHeight = mgth,
                .BackplateOD = bpod, .BackplateThickness = bpth, .PoleOD = ppod, .PoleExtension = ppex,
                .WindingHeight = windingHeight, .VCID = vcid, .VCOD = vcod, .Turns = turns}
            Return FemmInterface.RunBLDirect(d, FemmInterface.LastSteelName, FemmInterface.LastMagnetName, temperature, Nothing)
        End Function

        Private Shared Function F(v As Double) As String
            Return FemmLuaBuilder_Pancake.F(v)
        End Function
    End Class
End Namespace
