Imports System.Text
Imports FenneLio.Data.Repositories

Namespace Calculations.FEMM
    ''' <summary>
    ''' Lua pieces for axisymmetric C-yoke (cup) motors: floor, cup wall, magnet on the floor, top
    ''' disk on the magnet, optional incut lip, wall extension and outer flange, and the coil in the
    ''' gap between the top disk and the cup. Lengths are millimetres, z = 0 is the floor bottom.
    ''' </summary>
    Public Class FemmLuaBuilder_CYoke

        ''' <summary>
        ''' Geometry of a C-yoke motor in millimetres, mirroring MotorCalculatorBH_CYoke's input.
        ''' </summary>
        Public Class CYokeGeometryInput
            Public Property TopDiskOD As Double
            Public Property TopDiskTH As Double
            Public Property MagnetOD As Double
            Public Property MagnetID As Double
            Public Property MagnetHeight As Double
            Public Property CupID As Double
            Public Property WallTH As Double
            Public Property WasherID As Double
            Public Property WasherTH As Double
            Public Property WasherOD As Double
            Public Property FloorTH As Double
            Public Property HasExtensionFeature As Boolean
            Public Property HasIncutFeature As Boolean
            Public Property HasFlangeFeature As Boolean
            Public Property PerimeterVentDiameter As Double
            Public Property PerimeterVentCount As Integer
        End Class

        ''' <summary>
        ''' Axial stack and radii derived from the input: floor Z0..Z1, magnet Z1..Z2, top disk
        ''' Z2..Z3, cup wall up to WallTop = Z3 + washer height when the wall is extended. The incut
        ''' narrows the gap to WasherID/2 as in MotorCalculatorBH_CYoke; a flange is an outer ring
        ''' out to WasherOD/2 at the top of the wall.
        ''' </summary>
        Public Class DerivedGeometry
            Public ReadOnly Z0 As Double
            Public ReadOnly Z1 As Double
            Public ReadOnly Z2 As Double
            Public ReadOnly Z3 As Double
            Public ReadOnly WallTop As Double
            Public ReadOnly MagInR As Double
            Public ReadOnly MagOutR As Double
            Public ReadOnly TopDiskR As Double
            Public ReadOnly CupInnerR As Double
            Public ReadOnly CupOuterR As Double
            Public ReadOnly GapOuterR As Double
            Public ReadOnly HasSolidMagnet As Boolean
            Public ReadOnly HasIncut As Boolean
            Public ReadOnly HasExtension As Boolean
            Public ReadOnly HasFlange As Boolean
            Public ReadOnly IsFlushFlange As Boolean
            Public ReadOnly Z_FlangeBot As Double
            Public ReadOnly Z_FlangeTop As Double
            Public ReadOnly WasherOR As Double
            Public ReadOnly OuterRimR As Double
            Public ReadOnly GapWidth_mm As Double
            Public ReadOnly BoundR As Double

            Public Sub New(input As CYokeGeometryInput)
                Z0 = 0.0
                Z1 = input.FloorTH
                Z2 = Z1 + input.MagnetHeight
                Z3 = Z2 + input.TopDiskTH
                Dim washerH As Double = Math.Max(input.WasherTH, 0.0)
                ' A flange asked for without an extension takes the washer thickness for itself.
                HasExtension = washerH > 0.0001 AndAlso Not (input.HasFlangeFeature AndAlso Not input.HasExtensionFeature)
                WallTop = If(HasExtension, Z3 + washerH, Z3)
                MagInR = input.MagnetID / 2.0
                MagOutR = input.MagnetOD / 2.0
                TopDiskR = input.TopDiskOD / 2.0
                CupInnerR = input.CupID / 2.0
                CupOuterR = CupInnerR + input.WallTH
                HasSolidMagnet = (input.MagnetID <= 0.0001)
                If input.HasIncutFeature AndAlso input.WasherID > 0 AndAlso input.WasherID < input.CupID Then
                    HasIncut = True
                    GapOuterR = input.WasherID / 2.0
                Else
                    GapOuterR = CupInnerR
                End If
                GapWidth_mm = Math.Max(GapOuterR - TopDiskR, 0.01)
                HasFlange = input.HasFlangeFeature AndAlso input.WasherOD / 2.0 > CupOuterR + 0.001
                WasherOR = If(HasFlange, input.WasherOD / 2.0, CupOuterR)
                IsFlushFlange = HasFlange AndAlso Not HasExtension
                Dim flangeTH As Double = If(washerH > 0.0001, washerH, input.WallTH)
                Z_FlangeTop = WallTop
                Z_FlangeBot = Math.Max(Z1, WallTop - flangeTH)
                OuterRimR = Math.Max(CupOuterR, WasherOR)
                BoundR = 3.0 * Math.Max(OuterRimR, WallTop + input.TopDiskTH)
            End Sub
        End Class

        Public Shared Sub EmitBoundaryCondition(sb As StringBuilder)
            FemmLuaBuilder_Pancake.EmitBoundaryCondition(sb)
        End Sub

        Public Shared Sub EmitMaterialsConductive(sb As StringBuilder, steelMat As SteelBHMaterial, magnetName As String,
                                                  magnetMuRec As Double, hc As Double, magnetPoints As List(Of BHPoint),
                                                  steelSigma_MSm As Double, magnetSigma_MSm As Double)
            FemmLuaBuilder_Pancake.EmitMaterialsConductive(sb, steelMat, magnetName, magnetMuRec, hc, magnetPoints, steelSigma_MSm, magnetSigma_MSm)
        End Sub

        Public Shared Sub EmitCoilMaterial(sb As StringBuilder, coilSigma_MSm As Double)
            FemmLuaBuilder_Pancake.EmitCoilMaterial(sb, coilSigma_MSm)
        End Sub

        Public Shared Sub EmitBoundary(sb As StringBuilder, boundR As Double)
            FemmLuaBuilder_Pancake.EmitBoundary(sb, boundR)
        End Sub

        ''' <summary>
        ''' Floor, cup wall (with extension), magnet magnetised along +z, top disk, incut lip and
        ''' flange, each as its own labelled rectangle.
        ''' </summary>
        Public Shared Sub EmitCYokeGeometry(sb As StringBuilder, g As DerivedGeometry, steelName As String, magnetName As String)
            FemmLuaBuilder_Pancake.EmitRect(sb, 0, g.Z0, g.CupOuterR, g.Z1, steelName)
            FemmLuaBuilder_Pancake.EmitRect(sb, g.CupInnerR, g.Z1, g.CupOuterR, g.WallTop, steelName)
            FemmLuaBuilder_Pancake.EmitRect(sb, g.MagInR, g.Z1, g.MagOutR, g.Z2, magnetName, magDir:=90)
            ' A ring magnet's bore is closed by the floor, the top disk and the axis: it gets its own air label.
            If g.MagInR > 0.001 Then FemmLuaBuilder_Pancake.EmitLabel(sb, g.MagInR / 2.0, (g.Z1 + g.Z2) / 2.0, "Air", "", 0, 0)
            FemmLuaBuilder_Pancake.EmitRect(sb, 0, g.Z2, g.TopDiskR, g.Z3, steelName)
            If g.HasIncut Then FemmLuaBuilder_Pancake.EmitRect(sb, g.GapOuterR, g.Z2, g.CupInnerR, g.WallTop, steelName)
            If g.HasFlange Then FemmLuaBuilder_Pancake.EmitRect(sb, g.CupOuterR, g.Z_FlangeBot, g.WasherOR, g.Z_FlangeTop, steelName)
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' The coil centred on the top disk, (Z2 + Z3) / 2, in the circuit "Coil Current".
        ''' </summary>
        Public Shared Sub EmitCYokeCoil(sb As StringBuilder, g As DerivedGeometry, coilInR As Double, coilOutR As Double,
                                        coilHalf As Double, turns As Double)
            Dim cz As Double = (g.Z2 + g.Z3) / 2.0
            FemmLuaBuilder_Pancake.EmitRect(sb, coilInR, cz - coilHalf, coilOutR, cz + coilHalf, "Coil",
                                            FemmLuaBuilder_Pancake.CoilCircuit, 0, 1, turns)
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' Coil travel (mm) that keeps a coil of half-height coilHalf, resting at (Z2 + Z3) / 2,
        ''' clear of the floor (or of the magnet when the magnet reaches the coil radius, taken as
        ''' the gap's outer radius) by 0.5 mm below, and with its bottom no higher than one top-disk
        ''' thickness above the rim. Item1 is the lowest x, Item2 the highest.
        ''' </summary>
        Public Shared Function ComputeSafeLeXRange(g As DerivedGeometry, coilHalf As Double) As Tuple(Of Double, Double)
            Dim cz As Double = (g.Z2 + g.Z3) / 2.0
            Dim floorZ As Double = If(g.MagOutR > g.TopDiskR + 0.05, g.Z2, g.Z1)
            Dim xLo As Double = (floorZ + 0.5) - (cz - coilHalf)
            Dim xHi As Double = (g.WallTop + (g.Z3 - g.Z2)) - (cz - coilHalf)
            Return Tuple.Create(Math.Min(xLo, 0.0), Math.Max(xHi, 0.0))
        End Function

        ''' <summary>
        ''' Magnetostatic C-yoke model with the PM on and no coil current, solved once. It writes
        ''' PlotCYokeGap.txt (B_r across the top-disk height at mid-gap), PlotCYokeFull.txt (|B| at
        ''' mid-gap from the floor to above the rim) and one PlotCYoke_&lt;term&gt;.txt per leakage
        ''' and saturation term (normal B along that term's line), each as "distance B" lines.
        ''' </summary>
        Public Shared Function BuildSimulationScript(input As CYokeGeometryInput, steelMat As SteelBHMaterial,
                                                     magnetPoints As List(Of BHPoint), magnetName As String,
                                                     magnetHc As Double, magnetMuRec As Double, workDir As String,
                                                     Optional geometryOnly As Boolean = False) As String
            Dim g As New DerivedGeometry(input)
            Dim sb As New StringBuilder(16384)
            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", FemmLuaBuilder_Pancake.LuaDir(workDir)))
            sb.AppendLine("mi_probdef(0,""millimeters"",""axi"",1E-8,20,30)")
            EmitBoundaryCondition(sb)
            FemmLuaBuilder_Pancake.EmitMaterials(sb, steelMat, magnetName, magnetMuRec, magnetHc, magnetPoints)
            EmitBoundary(sb, g.BoundR)
            EmitCYokeGeometry(sb, g, steelMat.Name, magnetName)
            sb.AppendLine("mi_saveas(mydir .. ""cyoke_sim.fem"")")
            If geometryOnly Then
                sb.AppendLine("mi_zoomnatural()")
                Return sb.ToString()
            End If
            sb.AppendLine("hideconsole()")
            sb.AppendLine("mi_analyze(1)")
            sb.AppendLine("mi_loadsolution()")
            FemmLuaBuilder_Pancake.EmitSamplers(sb)
            Dim rg As Double = (g.TopDiskR + g.GapOuterR) / 2.0
            Dim line = Sub(file As String, r1 As Double, z1 As Double, r2 As Double, z2 As Double, n As Integer, comp As Integer)
                           sb.AppendLine(String.Format("sampleLine(""{0}"",{1},{2},{3},{4},{5},{6})", file,
                                                       F(r1), F(z1), F(r2), F(z2), n, comp))
                       End Sub
            line("PlotCYokeGap.txt", rg, g.Z2, rg, g.Z3, 60, 1)
            line("PlotCYokeFull.txt", rg, g.Z1, rg, g.WallTop + 2 * (g.Z3 - g.Z2), 200, 0)
            For Each t In TermLines(g)
                line("PlotCYoke_" & t.Name & ".txt", t.R1, t.Z1, t.R2, t.Z2, 40, If(t.Vertical, 1, 2))
            Next
            sb.AppendLine("quit()")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' One sampling line per permeance or saturation term; Vertical lines carry radial flux
        ''' through a cylinder 2πr·length, horizontal ones axial flux through the annulus they span.
        ''' </summary>
        Friend Class TermLine
            Public Name As String
            Public R1 As Double, Z1 As Double, R2 As Double, Z2 As Double
            Public Vertical As Boolean
            Public ReadOnly Property Length As Double
                Get
                    Return Math.Sqrt((R2 - R1) ^ 2 + (Z2 - Z1) ^ 2)
                End Get
            End Property
            Public ReadOnly Property Area_m2 As Double
                Get
                    If Vertical Then Return 2 * Math.PI * R1 * Math.Abs(Z2 - Z1) * 0.000001
                    Return Math.PI * Math.Abs(R2 * R2 - R1 * R1) * 0.000001
                End Get
            End Property
        End Class

        Friend Shared Function TermLines(g As DerivedGeometry) As List(Of TermLine)
            Dim t As New List(Of TermLine)
            Dim add = Sub(name As String, r1 As Double, z1 As Double, r2 As Double, z2 As Double)
                          t.Add(New TermLine With {.Name = name, .R1 = r1, .Z1 = z1, .R2 = r2, .Z2 = z2, .Vertical = Math.Abs(r2 - r1) < 0.000001})
                      End Sub
            Dim rg As Double = (g.TopDiskR + g.GapOuterR) / 2.0
            Dim td As Double = g.Z3 - g.Z2
            add("Pg", rg, g.Z2, rg, g.Z3)
            add("P_TopFringe", g.TopDiskR, g.Z3 + 0.5, g.GapOuterR, g.Z3 + 0.5)
            add("P_TopOpenAir", 0.001, g.Z3 + td, g.GapOuterR, g.Z3 + td)
            If g.HasExtension Then add("P_Extension", rg, g.Z3, rg, g.WallTop)
            If g.CupInnerR > g.MagOutR + 0.001 Then add("P_MagWall", (g.MagOutR + g.CupInnerR) / 2.0, g.Z1, (g.MagOutR + g.CupInnerR) / 2.0, g.Z2)
            add("P_ExtAir", g.OuterRimR + 1.0, 0, g.OuterRimR + 1.0, g.WallTop)
            If Not g.HasSolidMagnet AndAlso g.MagInR > 0.5 Then add("P_MagSelf", 0.001, (g.Z1 + g.Z2) / 2.0, g.MagInR, (g.Z1 + g.Z2) / 2.0)
            Dim rf As Double = Math.Max((g.MagOutR + g.CupInnerR) / 2.0, 0.001)
            add("FloorSat", rf, g.Z0, rf, g.Z1)
            add("TopDiskSat", g.TopDiskR * 0.75, g.Z2, g.TopDiskR * 0.75, g.Z3)
            add("WallSat", g.CupInnerR, (g.Z1 + g.Z2) / 2.0, g.CupOuterR, (g.Z1 + g.Z2) / 2.0)
            If g.HasIncut Then
                add("WasherSat", (g.GapOuterR + g.CupInnerR) / 2.0, g.Z2, (g.GapOuterR + g.CupInnerR) / 2.0, g.Z3)
            ElseIf g.HasFlange Then
                add("WasherSat", (g.CupOuterR + g.WasherOR) / 2.0, g.Z_FlangeBot, (g.CupOuterR + g.WasherOR) / 2.0, g.Z_FlangeTop)
            End If
            Return t
        End Function

        ''' <summary>
        ''' Reads the files BuildSimulationScript leaves in workDir into a result. A missing gap
        ''' file or fewer than 10 gap points is a failure.
        ''' </summary>
        Public Shared Function ParseSimulationResults(input As CYokeGeometryInput, workDir As String) As FemmCYokeResults
            Dim g As New DerivedGeometry(input)
            Dim res As New FemmCYokeResults()
            Dim gap = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "PlotCYokeGap.txt"))
            If gap.Count < 10 Then
                res.ErrorMessage = $"FEMM C-yoke gap output missing or short ({gap.Count} points)."
                Return res
            End If
            res.GapBProfile = gap
            res.FullBProfile = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "PlotCYokeFull.txt"))
            res.IntGapB = gap.Average(Function(p) p.B)
            res.GapFluxDensity = res.IntGapB
            res.PeakGapB = gap.Max(Function(p) p.B)
            For Each n In {"Pg", "P_TopFringe", "P_TopOpenAir", "P_Extension", "P_MagWall", "P_ExtAir", "P_MagSelf",
                           "FloorSat", "TopDiskSat", "WallSat", "WasherSat"}
                TermByName(res, n).Name = n
            Next
            For Each tl In TermLines(g)
                Dim term As CYokePermeanceTerm = TermByName(res, tl.Name)
                Dim pts = FringeProfileBuilder.ParseBProfile(IO.Path.Combine(workDir, "PlotCYoke_" & tl.Name & ".txt"))
                If pts.Count = 0 Then Continue For
                term.IsActive = True
                term.SampleCount = pts.Count
                term.AvgB = pts.Average(Function(p) p.B)
                term.PeakB = pts.Max(Function(p) p.B)
                term.ContourLength_mm = tl.Length
                term.SurfaceArea_m2 = tl.Area_m2
                term.Flux = term.AvgB * term.SurfaceArea_m2
            Next
            For Each term In res.AllTerms()
                If term.IsActive AndAlso res.Pg.Flux > 0 Then term.RatioToPg = term.Flux / res.Pg.Flux
            Next
            res.Success = True
            Return res
        End Function

        Private Shared Function TermByName(res As FemmCYokeResults, name As String) As CYokePermeanceTerm
            Select Case name
                Case "Pg" : Return res.Pg
                Case "P_TopFringe" : Return res.P_TopFringe
                Case "P_TopOpenAir" : Return res.P_TopOpenAir
                Case "P_Extension" : Return res.P_Extension
                Case "P_MagWall" : Return res.P_MagWall
                Case "P_ExtAir" : Return res.P_ExtAir
                Case "P_MagSelf" : Return res.P_MagSelf
                Case "FloorSat" : Return res.FloorSat
                Case "TopDiskSat" : Return res.TopDiskSat
                Case "WallSat" : Return res.WallSat
                Case Else : Return res.WasherSat
            End Select
        End Function

        ''' <summary>
        ''' Opens the C-yoke model in FEMM for inspection with the design's materials without
        ''' waiting. Returns "" when FEMM was started, else the reason.
        ''' </summary>
        Public Shared Function GeometryAndExitLua(input As CYokeGeometryInput, steelName As String, magnetName As String) As String
            Try
                Dim steel As SteelBHMaterial = Nothing, pts As List(Of BHPoint) = Nothing, hc As Double, muRec As Double
                Dim err As String = FemmInterface.LoadMaterials(steelName, magnetName, 20.0, Nothing, steel, pts, hc, muRec)
                If err <> "" Then Return err
                Dim lua As String = BuildSimulationScript(input, steel, pts, magnetName, hc, muRec, FemmInterface.WorkDir, geometryOnly:=True)
                Return FemmInterface.StartFemm(lua, "cyoke_geom_check.lua")
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Solves the C-yoke model with the design's materials at 20 °C.
        ''' </summary>
        Public Shared Function RunAndParseCYoke(input As CYokeGeometryInput, steelName As String, magnetName As String) As FemmCYokeResults
            Return FemmInterface.RunSimulationCYoke(input, steelName, magnetName, 20.0, Nothing)
        End Function

        Private Shared Function F(v As Double) As String
            Return FemmLuaBuilder_Pancake.F(v)
        End Function

    End Class
End Namespace
