Imports System.Globalization
Imports System.Text
Imports FenneLio.Data.Repositories

Namespace Calculations.FEMM
    ''' <summary>
    ''' Builds FEMM Lua scripts for the L(x,f,I) sweep and the L(i) probe of
    ''' axisymmetric (r,z) motor models.
    ''' </summary>
    Public Class FemmLuaBuilder_LxFI

        ''' <summary>
        ''' Shorting configuration for LxFI.
        ''' </summary>
        Public Class ShortingConfig
            Public Property CapPresent As Boolean = False
            Public Property CapThickness_mm As Double = 0
            Public Property CapHeight_mm As Double = 0
            Public Property CapMaterialName As String = "Copper"
            Public Property CapSigma_MSm As Double = 58.14
            Public Property IDRingPresent As Boolean = False
            Public Property IDRingThickness_mm As Double = 0
            Public Property IDRingMaterialName As String = "Copper"
            Public Property IDRingSigma_MSm As Double = 58.14
            Public Property TPoleRingPresent As Boolean = False
            Public Property TPoleRingThickness_mm As Double = 0
            Public Property TPoleRingMaterialName As String = "Copper"
            Public Property TPoleRingSigma_MSm As Double = 58.14
            Public ReadOnly Property AnyPresent As Boolean
                Get
                    Return CapPresent OrElse IDRingPresent OrElse TPoleRingPresent
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Lua script for the x/f/I sweep of a pancake motor.
        ''' </summary>
        Public Shared Function BuildPancakeScript(design As ZenbeDor.Models.SpeakerDesign,
                                                  steelMat As FenneLio.Data.Repositories.SteelBHMaterial,
                                                  magnetPoints As List(Of FenneLio.Data.Repositories.BHPoint),
                                                  magnetName As String,
                                                  magnetHc As Double,
                                                  magnetMuRec As Double,
                                                  workDir As String,
                                                  xList_mm As List(Of Double),
                                                  fList_Hz As List(Of Double),
                                                  iList_A As List(Of Double),
                                                  pmOn As Boolean,
                                                  shorting As ShortingConfig,
                                                  Optional steelSigma_MSm As Double = 6.0,
                                                  Optional magnetSigma_MSm As Double = 0.0,
                                                  Optional geometryOnly As Boolean = False) As String

            ' Every check runs before any Lua is written, and all failures are collected rather
            ' than stopping at the first, so one error script can report them all. After that the
            ' order is fixed: the preamble, then the materials (shorting materials included), the
            ' boundary and motor outline, the shorting blocks drawn against that outline, the
            ' group 10 attachment of the coil, and finally the sweep engine that solves each
            ' point.
            Dim sb As New StringBuilder(65536)
            Dim luaDir As String = NormaliseLuaDir(workDir)
            ' g supplies every radius and z level used below, both for the clearance checks and
            ' for drawing the shorting blocks, so the checks and the drawing always agree on the
            ' geometry.
            Dim g As New FemmLuaBuilder_Pancake.DerivedGeometry(design)
            Dim cfg As ShortingConfig = If(shorting, New ShortingConfig())

            Dim errors As New List(Of String)()
            ' A coil counts as missing when g reports none or the turn count is zero or negative.
            ' Either case gives one NO_COIL line.
            If Not g.HasCoil OrElse design.Turns <= 0 Then
                errors.Add("NO_COIL VCID/VCOD/Turns required")
            End If
            ' Adds an error for each empty or out-of-range axis. When an axis fails, the sweep
            ' grid is never built.
            ValidateAxes(xList_mm, fList_Hz, iList_A, errors)

            ' Shorting geometry validation
            Dim isTPole As Boolean = (g.ShaftR < g.PoleR - 0.001)
            ' isTPole holds when the shaft radius is at least 0.001 mm below the pole radius, e.g.
            ' ShaftR 10 and PoleR 20. baseGap works out as Z2 - (PoleTop - Z3); for Z2 20, PoleTop
            ' 28 and Z3 26 it is 18. It becomes the top z of the T-pole ring (discBot) and the
            ' base of the cap height limit.
            Dim baseGap As Double = g.Z2 - (g.PoleTop - g.Z3)
            ' Each ElseIf chain reports only the first check that fails for a block, so the
            ' dimension errors hide the clearance errors until they are fixed. Radial example:
            ' PoleR 20 and CoilInR 20.6 allow a thickness up to 0.5 mm. A 0.6 mm cap gives 20.6 >
            ' 20.5 and is rejected.
            If cfg.CapPresent Then
                If cfg.CapThickness_mm <= 0.0 OrElse cfg.CapHeight_mm <= 0.0 Then
                    errors.Add("CAP_DIMS_ZERO thickness and height must be > 0")
                ElseIf g.PoleR + cfg.CapThickness_mm > g.CoilInR - 0.1 Then
                    errors.Add("CAP_HITS_COIL cap OD exceeds coil ID clearance (pole OD not reduced?)")
                ElseIf isTPole AndAlso cfg.CapHeight_mm > (g.PoleTop - baseGap - 0.1) Then
                    errors.Add("CAP_TOO_TALL exceeds T-pole disc thickness")
                ElseIf Not isTPole AndAlso cfg.CapHeight_mm > (g.PoleTop - g.Z1 - 0.5) Then
                    errors.Add("CAP_TOO_TALL exceeds pole height")
                End If
            End If
            If cfg.IDRingPresent Then
                ' ringInR is computed before the thickness check but is used only when the
                ' thickness is positive. Example: MagInR 25 and thk 2 give 23, which clears a
                ' CoilOutR of 22 (22.15 needed) and a PoleR of 20 (20.15 needed).
                Dim ringInR As Double = g.MagInR - cfg.IDRingThickness_mm
                If cfg.IDRingThickness_mm <= 0.0 Then
                    errors.Add("IDRING_DIMS_ZERO thickness must be > 0")
                ElseIf ringInR < g.CoilOutR + 0.15 Then
                    errors.Add("IDRING_HITS_COIL ring ID must clear coil OD by 0.15 mm")
                ElseIf ringInR < g.PoleR + 0.15 Then
                    errors.Add("IDRING_HITS_POLE ring ID must clear pole/cap OD by 0.15 mm")
                End If
            End If
            ' The T-pole ring is accepted only on T-pole geometry. Its outer radius, ShaftR + thk,
            ' must stay 0.15 mm inside the smaller of the coil ID and the magnet bore. With ShaftR
            ' 10, CoilInR 20.6 and MagInR 25, the thickness may be up to 10.45 mm.
            If cfg.TPoleRingPresent Then
                If Not isTPole Then
                    errors.Add("TRING_ON_NON_TPOLE T-pole ring requires T-pole topology")
                ElseIf cfg.TPoleRingThickness_mm <= 0.0 Then
                    errors.Add("TRING_DIMS_ZERO thickness must be > 0")
                ElseIf g.ShaftR + cfg.TPoleRingThickness_mm > Math.Min(g.CoilInR, g.MagInR) - 0.15 Then
                    errors.Add("TRING_TOO_THICK must clear coil ID and magnet bore by 0.15 mm")
                End If
            End If

            ' On any error the partially used sb is discarded. The caller gets a script that only
            ' logs the errors, shows them and quits.
            If errors.Count > 0 Then Return BuildErrorScript(luaDir, errors)

            ' With the permanent magnet switched off, the magnet material is emitted with zero
            ' coercivity and an empty B-H list. The choice is recorded in the status file as
            ' PM_ON.
            Dim hcEff As Double = If(pmOn, magnetHc, 0.0)
            Dim effMagnetPoints As List(Of FenneLio.Data.Repositories.BHPoint) = If(pmOn, magnetPoints, New List(Of FenneLio.Data.Repositories.BHPoint)())

            ' --- Lua preamble / setup ---
            sb.AppendLine("create(0)")
            ' mydir has forward slashes and ends in a slash, so file names can be joined with
            ' Lua's .. operator.
            sb.AppendLine(String.Format("mydir = ""{0}""", luaDir))
            ' This save gives the model its file name in mydir. doPoint then calls mi_analyze
            ' without saving again, so it works on this file name.
            sb.AppendLine("mi_saveas(mydir .. ""temp_lxfi.fem"")")
            ' In geometry-only mode the console is left visible, because the script stops after
            ' drawing and hands the model over to interactive use.
            If Not geometryOnly Then sb.AppendLine("hideconsole()")
            ' The first frequency is only a starting value; doPoint sets the frequency again for
            ' every point. fList_Hz(0) exists here because ValidateAxes rejects an empty list.
            sb.AppendLine(String.Format("mi_probdef({0},""millimeters"",""axi"",1E-8,20,30)", F(Math.Max(fList_Hz(0), 0.0))))
            sb.AppendLine()

            ' Materials, including the shorting ones, are defined before any geometry. The block
            ' emitters assign them by name through mi_setblockprop.
            FemmLuaBuilder_Pancake.EmitBoundaryCondition(sb)
            FemmLuaBuilder_Pancake.EmitMaterialsConductive(sb, steelMat, magnetName, magnetMuRec, hcEff, effMagnetPoints, steelSigma_MSm, magnetSigma_MSm)
            EmitShortingMaterials(sb, cfg)
            FemmLuaBuilder_Pancake.EmitCoilMaterial(sb, 0.0)
            FemmLuaBuilder_Pancake.EmitBoundary(sb, g.BoundR)
            FemmLuaBuilder_Pancake.EmitMotorGeometry(sb, g, steelMat.Name, magnetName, design.Turns, True)

            ' Shorting blocks
            If cfg.CapPresent Then
                ' The cap sits on the pole top and its disc stops at the vent radius, which leaves
                ' the vent bore open.
                EmitPoleCap(sb, g.PoleR, g.PoleTop, g.VentR, cfg.CapThickness_mm, cfg.CapHeight_mm, FemmName(cfg.CapMaterialName), "pole cap")
            End If
            If cfg.IDRingPresent Then
                ' The ID ring covers the full magnet height, Z1 to Z2, and sits inside the magnet
                ' bore.
                EmitMagIDRing(sb, g.MagInR, g.Z1, g.Z2, cfg.IDRingThickness_mm, FemmName(cfg.IDRingMaterialName))
            End If
            If cfg.TPoleRingPresent Then
                ' The T-pole ring fills the space around the shaft from Z1 up to baseGap.
                EmitTPoleShaftRing(sb, g.ShaftR, g.Z1, baseGap, cfg.TPoleRingThickness_mm, FemmName(cfg.TPoleRingMaterialName))
            End If

            ' Attach the voice coil to group 10; the sweep translates group 10 for each point.
            EmitGroup10Attach(sb, g.CoilInR, g.CoilOutR, g.CoilCenterZ - g.CoilHalf, g.CoilCenterZ + g.CoilHalf, g.CoilCenterZ)

            ' Geometry-only scripts stop here with the view zoomed to fit. They define no helpers,
            ' run no solve and never call quit, so FEMM stays open on the drawn model.
            If geometryOnly Then
                sb.AppendLine("mi_zoomnatural()")
                sb.AppendLine()
                Return sb.ToString()
            End If

            ' The tag goes into the START line of the status file, and the topology string is
            ' logged as TOPOLOGY=.
            EmitSweepEngine(sb, "PANCAKE", If(isTPole, "TPole", "Standard"), pmOn, cfg,
                            steelMat.Name, magnetName, steelSigma_MSm, magnetSigma_MSm,
                            xList_mm, fList_Hz, iList_A)

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Lua script for the L(i) probe of a pancake motor: a DC solve per ampere-turn bias,
        ''' then an AC probe per bias and frequency based on the DC solution.
        ''' </summary>
        Public Shared Function BuildPancakeLiProbeScript(design As ZenbeDor.Models.SpeakerDesign,
                                                         steelMat As FenneLio.Data.Repositories.SteelBHMaterial,
                                                         magnetPoints As List(Of FenneLio.Data.Repositories.BHPoint),
                                                         magnetName As String,
                                                         magnetHc As Double,
                                                         magnetMuRec As Double,
                                                         workDir As String,
                                                         niBiasList_At As List(Of Double),
                                                         fProbeList_Hz As List(Of Double),
                                                         probeCurrent_A As Double,
                                                         shorting As ShortingConfig,
                                                         Optional steelSigma_MSm As Double = 6.0,
                                                         Optional magnetSigma_MSm As Double = 0.0) As String

            ' Checks and geometry match BuildPancakeScript, but the coil is never put in group 10
            ' and stays at its rest position. The magnet is always fully on, and there are bias
            ' and probe lists in place of the x/f/I axes.
            Dim sb As New StringBuilder(65536)
            Dim luaDir As String = NormaliseLuaDir(workDir)
            Dim g As New FemmLuaBuilder_Pancake.DerivedGeometry(design)
            Dim cfg As ShortingConfig = If(shorting, New ShortingConfig())

            Dim errors As New List(Of String)()
            If Not g.HasCoil OrElse design.Turns <= 0 Then
                errors.Add("NO_COIL VCID/VCOD/Turns required")
            End If
            ' Zero and negative biases pass, because only the bias list's presence is checked. A
            ' zero bias gives a DC solve at 0 A.
            If niBiasList_At Is Nothing OrElse niBiasList_At.Count < 1 Then
                errors.Add("NO_BIAS_POINTS at least one ampere-turn bias required")
            End If
            If fProbeList_Hz Is Nothing OrElse fProbeList_Hz.Count < 1 Then
                errors.Add("NO_PROBE_F at least one probe frequency required")
            End If
            ' A frequency of 0 is allowed; doProbe then uses its DC branch, with L = flux linkage
            ' over current and R left at 0.
            If fProbeList_Hz IsNot Nothing AndAlso fProbeList_Hz.Any(Function(v) v < 0) Then
                errors.Add("NEGATIVE_PROBE_FREQUENCY")
            End If
            ' The probe current must be positive. It is also the divisor in doProbe's impedance
            ' and flux-linkage ratios.
            If probeCurrent_A <= 0 Then
                errors.Add("NONPOSITIVE_PROBE_CURRENT")
            End If

            ' Shorting geometry validation (same as BuildPancakeScript)
            Dim isTPole As Boolean = (g.ShaftR < g.PoleR - 0.001)
            ' Same baseGap rule and numbers as in BuildPancakeScript. The L(i) probe uses the same
            ' T-pole test, so the same shorting layouts are accepted.
            Dim baseGap As Double = g.Z2 - (g.PoleTop - g.Z3)
            If cfg.CapPresent Then
                If cfg.CapThickness_mm <= 0.0 OrElse cfg.CapHeight_mm <= 0.0 Then
                    errors.Add("CAP_DIMS_ZERO thickness and height must be > 0")
                ElseIf g.PoleR + cfg.CapThickness_mm > g.CoilInR - 0.1 Then
                    errors.Add("CAP_HITS_COIL cap OD exceeds coil ID clearance (pole OD not reduced?)")
                ElseIf isTPole AndAlso cfg.CapHeight_mm > (g.PoleTop - baseGap - 0.1) Then
                    errors.Add("CAP_TOO_TALL exceeds T-pole disc thickness")
                ElseIf Not isTPole AndAlso cfg.CapHeight_mm > (g.PoleTop - g.Z1 - 0.5) Then
                    errors.Add("CAP_TOO_TALL exceeds pole height")
                End If
            End If
            If cfg.IDRingPresent Then
                Dim ringInR As Double = g.MagInR - cfg.IDRingThickness_mm
                If cfg.IDRingThickness_mm <= 0.0 Then
                    errors.Add("IDRING_DIMS_ZERO thickness must be > 0")
                ElseIf ringInR < g.CoilOutR + 0.15 Then
                    errors.Add("IDRING_HITS_COIL ring ID must clear coil OD by 0.15 mm")
                ElseIf ringInR < g.PoleR + 0.15 Then
                    errors.Add("IDRING_HITS_POLE ring ID must clear pole/cap OD by 0.15 mm")
                End If
            End If
            If cfg.TPoleRingPresent Then
                If Not isTPole Then
                    errors.Add("TRING_ON_NON_TPOLE T-pole ring requires T-pole topology")
                ElseIf cfg.TPoleRingThickness_mm <= 0.0 Then
                    errors.Add("TRING_DIMS_ZERO thickness must be > 0")
                ElseIf g.ShaftR + cfg.TPoleRingThickness_mm > Math.Min(g.CoilInR, g.MagInR) - 0.15 Then
                    errors.Add("TRING_TOO_THICK must clear coil ID and magnet bore by 0.15 mm")
                End If
            End If

            ' BuildErrorScript always writes LxFIStatus.txt, so configuration errors from the L(i)
            ' builders appear there and not in LiProbeStatus.txt.
            If errors.Count > 0 Then Return BuildErrorScript(luaDir, errors)

            ' --- Lua preamble / setup ---
            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", luaDir))
            ' The base model gets its own file name. The DC and AC solves in EmitLiProbeEngine
            ' later save under different names.
            sb.AppendLine("mi_saveas(mydir .. ""temp_liprobe.fem"")")
            sb.AppendLine("hideconsole()")
            ' The model starts magnetostatic (frequency 0). doDC keeps it there and doProbe
            ' switches to each probe frequency.
            sb.AppendLine("mi_probdef(0,""millimeters"",""axi"",1E-8,20,30)")
            sb.AppendLine()

            FemmLuaBuilder_Pancake.EmitBoundaryCondition(sb)
            ' Unlike the sweep builders, the real coercivity and B-H list are always passed here,
            ' with no pmOn switch.
            FemmLuaBuilder_Pancake.EmitMaterialsConductive(sb, steelMat, magnetName, magnetMuRec, magnetHc, magnetPoints, steelSigma_MSm, magnetSigma_MSm)
            EmitShortingMaterials(sb, cfg)
            FemmLuaBuilder_Pancake.EmitCoilMaterial(sb, 0.0)
            FemmLuaBuilder_Pancake.EmitBoundary(sb, g.BoundR)
            FemmLuaBuilder_Pancake.EmitMotorGeometry(sb, g, steelMat.Name, magnetName, design.Turns, True)

            If cfg.CapPresent Then
                EmitPoleCap(sb, g.PoleR, g.PoleTop, g.VentR, cfg.CapThickness_mm, cfg.CapHeight_mm, FemmName(cfg.CapMaterialName), "pole cap")
            End If
            If cfg.IDRingPresent Then
                EmitMagIDRing(sb, g.MagInR, g.Z1, g.Z2, cfg.IDRingThickness_mm, FemmName(cfg.IDRingMaterialName))
            End If
            If cfg.TPoleRingPresent Then
                EmitTPoleShaftRing(sb, g.ShaftR, g.Z1, baseGap, cfg.TPoleRingThickness_mm, FemmName(cfg.TPoleRingMaterialName))
            End If

            ' Turns is passed as a Double because EmitLiProbeEngine divides each ampere-turn bias
            ' by it to get the bias current.
            EmitLiProbeEngine(sb, If(isTPole, "TPole", "Standard"), cfg,
                              steelMat.Name, magnetName, steelSigma_MSm, magnetSigma_MSm, CDbl(design.Turns),
                              niBiasList_At, fProbeList_Hz, probeCurrent_A)

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Lua script for the x/f/I sweep of a C-yoke motor.
        ''' </summary>
        Public Shared Function BuildCYokeScript(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                                coilInR As Double,
                                                coilOutR As Double,
                                                coilHalf As Double,
                                                turns As Double,
                                                steelMat As FenneLio.Data.Repositories.SteelBHMaterial,
                                                magnetPoints As List(Of FenneLio.Data.Repositories.BHPoint),
                                                magnetName As String,
                                                magnetHc As Double,
                                                magnetMuRec As Double,
                                                workDir As String,
                                                xList_mm As List(Of Double),
                                                fList_Hz As List(Of Double),
                                                iList_A As List(Of Double),
                                                pmOn As Boolean,
                                                shorting As ShortingConfig,
                                                Optional steelSigma_MSm As Double = 6.0,
                                                Optional magnetSigma_MSm As Double = 0.0,
                                                Optional geometryOnly As Boolean = False) As String
            ' The C-yoke path mirrors BuildPancakeScript, but the coil dimensions and turns come
            ' in as arguments instead of from the design. Only the shorting cap is allowed.
            Dim sb As New StringBuilder(65536)
            Dim luaDir As String = NormaliseLuaDir(workDir)
            ' g is derived from input alone. The coil radii and half-height are checked and drawn
            ' separately, so g and the coil arguments must describe the same motor.
            Dim g As New FemmLuaBuilder_CYoke.DerivedGeometry(input)
            Dim cfg As ShortingConfig = If(shorting, New ShortingConfig())

            ' --- Validation ---
            Dim errors As New List(Of String)()
            ' The coil needs an OD larger than its ID, a positive ID and positive turns. Any
            ' failure gives the single NO_COIL line.
            If coilOutR <= coilInR OrElse coilInR <= 0.0 OrElse turns <= 0.0 Then
                errors.Add("NO_COIL VCID/VCOD/Turns required")
            End If
            ValidateAxes(xList_mm, fList_Hz, iList_A, errors)
            ' The C-yoke topology supports only the cap.
            If cfg.IDRingPresent Then errors.Add("IDRING_NOT_SUPPORTED_CYOKE")
            ' The ID and T-pole rings are rejected outright for this topology, whatever their
            ' dimensions.
            If cfg.TPoleRingPresent Then errors.Add("TRING_NOT_SUPPORTED_CYOKE")
            ' The cap is checked against the top disk. TopDiskR + thk must stay 0.1 mm inside the
            ' coil ID, and the height must stay 0.05 mm under the disk thickness Z3 - Z2; for Z2
            ' 10 and Z3 16 the height limit is 5.95 mm.
            If cfg.CapPresent Then
                If cfg.CapThickness_mm <= 0.0 OrElse cfg.CapHeight_mm <= 0.0 Then
                    errors.Add("CAP_DIMS_ZERO thickness and height must be > 0")
                ElseIf g.TopDiskR + cfg.CapThickness_mm > coilInR - 0.1 Then
                    errors.Add("CAP_HITS_COIL cap OD exceeds coil ID clearance (top disk OD not reduced?)")
                ElseIf cfg.CapHeight_mm > g.Z3 - g.Z2 - 0.05 Then
                    errors.Add("CAP_TOO_TALL exceeds top-disk thickness")
                End If
            End If
            If errors.Count > 0 Then Return BuildErrorScript(luaDir, errors)

            Dim hcEff As Double = If(pmOn, magnetHc, 0.0)
            Dim effMagnetPoints As List(Of FenneLio.Data.Repositories.BHPoint) = If(pmOn, magnetPoints, New List(Of FenneLio.Data.Repositories.BHPoint)())
            ' The coil centre is taken as the middle of the top disk, Z2 to Z3. For Z2 10, Z3 16
            ' and coilHalf 4 it is 13, and the coil runs from z 9 to 17.
            Dim coilCenterZ As Double = (g.Z2 + g.Z3) / 2.0

            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", luaDir))
            sb.AppendLine("mi_saveas(mydir .. ""temp_lxfi_cyoke.fem"")")
            If Not geometryOnly Then sb.AppendLine("hideconsole()")
            sb.AppendLine(String.Format("mi_probdef({0},""millimeters"",""axi"",1E-8,20,30)", F(Math.Max(fList_Hz(0), 0.0))))
            sb.AppendLine()

            FemmLuaBuilder_CYoke.EmitBoundaryCondition(sb)
            FemmLuaBuilder_CYoke.EmitMaterialsConductive(sb, steelMat, magnetName, magnetMuRec, hcEff, effMagnetPoints, steelSigma_MSm, magnetSigma_MSm)
            EmitShortingMaterials(sb, cfg)
            FemmLuaBuilder_CYoke.EmitCoilMaterial(sb, 0.0)
            FemmLuaBuilder_CYoke.EmitBoundary(sb, g.BoundR)
            FemmLuaBuilder_CYoke.EmitCYokeGeometry(sb, g, steelMat.Name, magnetName)

            ' The group 10 attachment below finds the coil by coordinates, so its label, edges and
            ' corners must sit at coilCenterZ ± coilHalf between coilInR and coilOutR.
            FemmLuaBuilder_CYoke.EmitCYokeCoil(sb, g, coilInR, coilOutR, coilHalf, turns)

            ' Shorting cap on the top disk
            If cfg.CapPresent Then
                ' innerTopR is 0 here, so the cap's disc reaches the axis and covers the whole
                ' top-disk face.
                EmitPoleCap(sb, g.TopDiskR, g.Z3, 0.0, cfg.CapThickness_mm, cfg.CapHeight_mm, FemmName(cfg.CapMaterialName), "top-disk cap")
            End If

            ' The coil is attached only after the cap is drawn, so the group 10 selections run
            ' against the finished outline.
            EmitGroup10Attach(sb, coilInR, coilOutR, coilCenterZ - coilHalf, coilCenterZ + coilHalf, coilCenterZ)

            If geometryOnly Then
                sb.AppendLine("mi_zoomnatural()")
                sb.AppendLine()
                Return sb.ToString()
            End If

            ' CYOKE is the tag on the START line, and CYoke is the logged topology.
            EmitSweepEngine(sb, "CYOKE", "CYoke", pmOn, cfg,
                            steelMat.Name, magnetName, steelSigma_MSm, magnetSigma_MSm,
                            xList_mm, fList_Hz, iList_A)

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Lua script for the L(i) probe of a C-yoke motor.
        ''' </summary>
        Public Shared Function BuildCYokeLiProbeScript(input As FemmLuaBuilder_CYoke.CYokeGeometryInput,
                                                       coilInR As Double,
                                                       coilOutR As Double,
                                                       coilHalf As Double,
                                                       turns As Double,
                                                       steelMat As FenneLio.Data.Repositories.SteelBHMaterial,
                                                       magnetPoints As List(Of FenneLio.Data.Repositories.BHPoint),
                                                       magnetName As String,
                                                       magnetHc As Double,
                                                       magnetMuRec As Double,
                                                       workDir As String,
                                                       niBiasList_At As List(Of Double),
                                                       fProbeList_Hz As List(Of Double),
                                                       probeCurrent_A As Double,
                                                       shorting As ShortingConfig,
                                                       Optional steelSigma_MSm As Double = 6.0,
                                                       Optional magnetSigma_MSm As Double = 0.0) As String
            ' Same checks as BuildCYokeScript for the coil and cap, plus the bias, probe-frequency
            ' and probe-current checks of the pancake L(i) builder.
            Dim sb As New StringBuilder(65536)
            Dim luaDir As String = NormaliseLuaDir(workDir)
            Dim g As New FemmLuaBuilder_CYoke.DerivedGeometry(input)
            Dim cfg As ShortingConfig = If(shorting, New ShortingConfig())

            Dim errors As New List(Of String)()
            ' The coil must have an OD above its ID, a positive ID and positive turns. Turns must
            ' be positive because every bias is divided by it.
            If coilOutR <= coilInR OrElse coilInR <= 0.0 OrElse turns <= 0.0 Then
                errors.Add("NO_COIL VCID/VCOD/Turns required")
            End If
            If niBiasList_At Is Nothing OrElse niBiasList_At.Count < 1 Then
                errors.Add("NO_BIAS_POINTS at least one ampere-turn bias required")
            End If
            If fProbeList_Hz Is Nothing OrElse fProbeList_Hz.Count < 1 Then
                errors.Add("NO_PROBE_F at least one probe frequency required")
            End If
            If fProbeList_Hz IsNot Nothing AndAlso fProbeList_Hz.Any(Function(v) v < 0) Then
                errors.Add("NEGATIVE_PROBE_FREQUENCY")
            End If
            If probeCurrent_A <= 0 Then
                errors.Add("NONPOSITIVE_PROBE_CURRENT")
            End If
            ' The two rings are refused for the C-yoke layout here as well. Their errors are
            ' collected together with any others.
            If cfg.IDRingPresent Then errors.Add("IDRING_NOT_SUPPORTED_CYOKE")
            If cfg.TPoleRingPresent Then errors.Add("TRING_NOT_SUPPORTED_CYOKE")
            If cfg.CapPresent Then
                If cfg.CapThickness_mm <= 0.0 OrElse cfg.CapHeight_mm <= 0.0 Then
                    errors.Add("CAP_DIMS_ZERO thickness and height must be > 0")
                ElseIf g.TopDiskR + cfg.CapThickness_mm > coilInR - 0.1 Then
                    errors.Add("CAP_HITS_COIL cap OD exceeds coil ID clearance (top disk OD not reduced?)")
                ElseIf cfg.CapHeight_mm > g.Z3 - g.Z2 - 0.05 Then
                    errors.Add("CAP_TOO_TALL exceeds top-disk thickness")
                End If
            End If

            ' Any collected error replaces the whole script with the error script.
            If errors.Count > 0 Then Return BuildErrorScript(luaDir, errors)

            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", luaDir))
            ' The C-yoke probe model uses its own base file name. The DC files and the AC file
            ' named in EmitLiProbeEngine are the same for both topologies.
            sb.AppendLine("mi_saveas(mydir .. ""temp_liprobe_cyoke.fem"")")
            sb.AppendLine("hideconsole()")
            sb.AppendLine("mi_probdef(0,""millimeters"",""axi"",1E-8,20,30)")
            sb.AppendLine()

            FemmLuaBuilder_CYoke.EmitBoundaryCondition(sb)
            FemmLuaBuilder_CYoke.EmitMaterialsConductive(sb, steelMat, magnetName, magnetMuRec, magnetHc, magnetPoints, steelSigma_MSm, magnetSigma_MSm)
            EmitShortingMaterials(sb, cfg)
            FemmLuaBuilder_CYoke.EmitCoilMaterial(sb, 0.0)
            FemmLuaBuilder_CYoke.EmitBoundary(sb, g.BoundR)
            FemmLuaBuilder_CYoke.EmitCYokeGeometry(sb, g, steelMat.Name, magnetName)
            ' The coil is drawn but never grouped, because the L(i) probe keeps it at rest.
            FemmLuaBuilder_CYoke.EmitCYokeCoil(sb, g, coilInR, coilOutR, coilHalf, turns)

            If cfg.CapPresent Then
                EmitPoleCap(sb, g.TopDiskR, g.Z3, 0.0, cfg.CapThickness_mm, cfg.CapHeight_mm, FemmName(cfg.CapMaterialName), "top-disk cap")
            End If

            ' The turns value passed here sets how each ampere-turn bias becomes a bias current.
            EmitLiProbeEngine(sb, "CYoke", cfg,
                              steelMat.Name, magnetName, steelSigma_MSm, magnetSigma_MSm, turns,
                              niBiasList_At, fProbeList_Hz, probeCurrent_A)

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Emits the L(i) probe Lua helpers, the DC bias solves and the AC probe solves.
        ''' </summary>
        Private Shared Sub EmitLiProbeEngine(sb As StringBuilder, topology As String, cfg As ShortingConfig,
                                             steelName As String, magnetName As String,
                                             steelSigma As Double, magnetSigma As Double,
                                             turns As Double,
                                             niList As List(Of Double), fList As List(Of Double),
                                             probeCurrent As Double)
            ' Each log line opens the status file for appending and closes it again, so every line
            ' is written out before the next solve starts.
            sb.AppendLine("function logStatus(msg)")
            sb.AppendLine("    local lf = openfile(mydir .. ""LiProbeStatus.txt"", ""a"")")
            sb.AppendLine("    write(lf, msg .. ""\n"")")
            sb.AppendLine("    closefile(lf)")
            sb.AppendLine("end")
            ' The argument order of writeRow matches the CSV header written below. Each call
            ' appends one row to LiProbe.txt.
            sb.AppendLine("function writeRow(ni, ib, f, L, R, re_l, im_l, re_i, im_i, re_v, im_v)")
            sb.AppendLine("    local rf = openfile(mydir .. ""LiProbe.txt"", ""a"")")
            sb.AppendLine("    write(rf, tostring(ni) .. "","" .. tostring(ib) .. "","" .. tostring(f) .. "","" .. tostring(L) .. "","" .. tostring(R) .. "","" .. tostring(re_l) .. "","" .. tostring(im_l) .. "","" .. tostring(re_i) .. "","" .. tostring(im_i) .. "","" .. tostring(re_v) .. "","" .. tostring(im_v) .. ""\n"")")
            sb.AppendLine("    closefile(rf)")
            sb.AppendLine("end")
            sb.AppendLine()
            ' The status and result files are truncated with "w" before any solve, so rows from an
            ' earlier run never mix with this one.
            sb.AppendLine("local sfh = openfile(mydir .. ""LiProbeStatus.txt"", ""w"")")
            sb.AppendLine(String.Format("write(sfh, ""START LIPROBE {0}\n"")", topology))
            sb.AppendLine("closefile(sfh)")
            sb.AppendLine("local rfh = openfile(mydir .. ""LiProbe.txt"", ""w"")")
            sb.AppendLine("write(rfh, ""ni_At,i_bias_A,f_Hz,L_H,R_ohm,re_lambda,im_lambda,re_I,im_I,re_V,im_V\n"")")
            sb.AppendLine("closefile(rfh)")
            sb.AppendLine()
            ' The check runs before any solve. Without mi_setprevious, doProbe could not start
            ' from the DC solution, so the script logs an ERROR line, shows a message and quits.
            sb.AppendLine("if mi_setprevious == nil then")
            sb.AppendLine("    logStatus(""ERROR MI_SETPREVIOUS_MISSING this FEMM build has no incremental-permeability support"")")
            sb.AppendLine("    messagebox(""L(i) probe: this FEMM build has no mi_setprevious (incremental permeability). Install the 21Apr2019 FEMM 4.2 build."")")
            sb.AppendLine("    quit()")
            sb.AppendLine("end")
            sb.AppendLine()
            sb.AppendLine(String.Format("logStatus(""TOPOLOGY={0}"")", topology))
            ' PM_ON is always 1 here, because the L(i) builders always pass the real magnet data.
            sb.AppendLine("logStatus(""PM_ON=1"")")
            sb.AppendLine(String.Format("logStatus(""STEEL={0} SIGMA_MSM={1}"")", steelName, F(steelSigma)))
            sb.AppendLine(String.Format("logStatus(""MAGNET={0} SIGMA_MSM={1}"")", magnetName, F(magnetSigma)))
            sb.AppendLine(String.Format("logStatus(""TURNS={0}"")", F(turns)))
            sb.AppendLine(String.Format("logStatus(""PROBE_I_A={0}"")", F(probeCurrent)))
            If cfg.CapPresent Then
                sb.AppendLine(String.Format("logStatus(""CAP={0} THK={1} HGT={2} SIGMA={3}"")", cfg.CapMaterialName, F(cfg.CapThickness_mm), F(cfg.CapHeight_mm), F(cfg.CapSigma_MSm)))
            End If
            If cfg.IDRingPresent Then
                sb.AppendLine(String.Format("logStatus(""IDRING={0} THK={1} SIGMA={2}"")", cfg.IDRingMaterialName, F(cfg.IDRingThickness_mm), F(cfg.IDRingSigma_MSm)))
            End If
            If cfg.TPoleRingPresent Then
                sb.AppendLine(String.Format("logStatus(""TRING={0} THK={1} SIGMA={2}"")", cfg.TPoleRingMaterialName, F(cfg.TPoleRingThickness_mm), F(cfg.TPoleRingSigma_MSm)))
            End If
            sb.AppendLine(String.Format("logStatus(""N_BIAS={0} N_PROBE_F={1}"")", niList.Count, fList.Count))
            sb.AppendLine()
            ' probe_i is a global that doProbe reads for every AC solve, whatever the bias.
            sb.AppendLine(String.Format("probe_i = {0}", F(probeCurrent)))
            sb.AppendLine()
            ' doDC is a magnetostatic solve at the bias current. It saves under a name with the
            ' bias index k, so the matching .ans solution stays on disk for the probes.
            sb.AppendLine("function doDC(k, i_b, ni)")
            sb.AppendLine("    logStatus(""DC "" .. k .. "" NI="" .. tostring(ni) .. "" IBIAS="" .. tostring(i_b))")
            sb.AppendLine("    mi_probdef(0,""millimeters"",""axi"",1E-8,20,30)")
            sb.AppendLine("    mi_modifycircprop(""Coil Current"", 1, i_b)")
            ' The per-k file name keeps each bias point's solution apart; doProbe loads it back by
            ' the same k.
            sb.AppendLine("    mi_saveas(mydir .. ""temp_liprobe_dc_"" .. k .. "".fem"")")
            sb.AppendLine("    mi_analyze(1)")
            sb.AppendLine("    mi_loadsolution()")
            ' The DC flux linkage is only logged; LiProbe.txt gets no row from a DC solve.
            sb.AppendLine("    local i_c, v_c, lambda_c = mo_getcircuitproperties(""Coil Current"")")
            sb.AppendLine("    logStatus(""DC "" .. k .. "" LAMBDA="" .. tostring(re(lambda_c)))")
            sb.AppendLine("end")
            sb.AppendLine()
            ' doProbe starts from the k-th DC solution, which must exist already. That is why
            ' every doDC call is emitted before any doProbe call.
            sb.AppendLine("function doProbe(k, f_hz, i_b, ni)")
            sb.AppendLine("    logStatus(""PROBE k="" .. k .. "" F="" .. tostring(f_hz))")
            sb.AppendLine("    mi_probdef(f_hz,""millimeters"",""axi"",1E-8,20,30)")
            ' This names the k-th DC solution file as the starting state. The type argument 1 is
            ' the incremental-permeability mode that the check above looks for.
            sb.AppendLine("    mi_setprevious(mydir .. ""temp_liprobe_dc_"" .. k .. "".ans"", 1)")
            ' The AC solve drives the small probe current, not the bias current, and the
            ' permeability comes from the biased DC state.
            sb.AppendLine("    mi_modifycircprop(""Coil Current"", 1, probe_i)")
            ' All AC probes share one file, which each probe overwrites; only the per-k DC files
            ' must stay.
            sb.AppendLine("    mi_saveas(mydir .. ""temp_liprobe_ac.fem"")")
            sb.AppendLine("    mi_analyze(1)")
            sb.AppendLine("    mi_loadsolution()")
            sb.AppendLine("    local i_c, v_c, lambda_c = mo_getcircuitproperties(""Coil Current"")")
            sb.AppendLine("    local re_i = re(i_c)")
            sb.AppendLine("    local im_i = im(i_c)")
            sb.AppendLine("    local re_v = re(v_c)")
            sb.AppendLine("    local im_v = im(v_c)")
            sb.AppendLine("    local re_l = re(lambda_c)")
            sb.AppendLine("    local im_l = im(lambda_c)")
            ' L and R stay 0 when the current comes back zero, so a row is written even then.
            sb.AppendLine("    local L = 0")
            sb.AppendLine("    local R = 0")
            sb.AppendLine("    if f_hz > 0 then")
            sb.AppendLine("        local i_mag2 = re_i*re_i + im_i*im_i")
            sb.AppendLine("        if i_mag2 > 0 then")
            sb.AppendLine("            local Z_re = (re_v*re_i + im_v*im_i) / i_mag2")
            sb.AppendLine("            local Z_im = (im_v*re_i - re_v*im_i) / i_mag2")
            sb.AppendLine("            local omega = 2 * PI * f_hz")
            sb.AppendLine("            L = Z_im / omega")
            sb.AppendLine("            R = Z_re")
            sb.AppendLine("        end")
            sb.AppendLine("    else")
            ' At 0 Hz there is no reactance, so L is the real flux linkage over the real current
            ' and R stays 0.
            sb.AppendLine("        if abs(re_i) > 0 then")
            sb.AppendLine("            L = re_l / re_i")
            sb.AppendLine("        end")
            sb.AppendLine("    end")
            sb.AppendLine("    logStatus(""PROBE k="" .. k .. "" F="" .. tostring(f_hz) .. "" L="" .. tostring(L) .. "" R="" .. tostring(R))")
            sb.AppendLine("    writeRow(ni, i_b, f_hz, L, R, re_l, im_l, re_i, im_i, re_v, im_v)")
            sb.AppendLine("end")
            sb.AppendLine()
            ' The bias current is the ampere-turns divided by turns; 100 At on a 50-turn coil
            ' gives doDC(1, 2, 100). The index k counts from 1 in list order.
            Dim dcIdx As Integer = 0
            For Each niA As Double In niList
                dcIdx += 1
                sb.AppendLine(String.Format("doDC({0}, {1}, {2})", dcIdx, F(niA / turns), F(niA)))
            Next
            sb.AppendLine()
            ' The probe loop walks the bias list in the same order as the DC loop, so probe index
            ' k always names the matching DC file. It gives nBias × nF rows, e.g. 3 biases and 4
            ' frequencies give 12 rows.
            Dim probeIdx As Integer = 0
            For Each niA As Double In niList
                probeIdx += 1
                For Each f_hz As Double In fList
                    sb.AppendLine(String.Format("doProbe({0}, {1}, {2}, {3})", probeIdx, F(f_hz), F(niA / turns), F(niA)))
                Next
            Next
            sb.AppendLine()
            ' DONE is the last status line before FEMM quits.
            sb.AppendLine("logStatus(""DONE"")")
            sb.AppendLine("quit()")
        End Sub

        ''' <summary>
        ''' Adds one FEMM material per distinct shorting material in use.
        ''' </summary>
        Private Shared Sub EmitShortingMaterials(sb As StringBuilder, cfg As ShortingConfig)
            ' When no block is present, nothing is written, not even the blank separator line.
            If cfg.AnyPresent Then
                ' Names are compared after FemmName, so a cap and a ring both named Copper share
                ' one material. Only the first sigma is written: a Copper cap at 58.14 listed
                ' before a Copper ring at 50 gives a single material at 58.14.
                Dim writtenMaterialNames As New HashSet(Of String)()
                Dim writeShortingMaterial = Sub(matName As String, sigma As Double)
                                                Dim femmMat As String = FemmName(matName)
                                                If Not writtenMaterialNames.Contains(femmMat) Then
                                                    writtenMaterialNames.Add(femmMat)
                                                    sb.AppendLine(String.Format("-- Shorting material {0} (sigma={1} MS/m)", femmMat, F(sigma)))
                                                    ' The material has relative permeability 1 in r and
                                                    ' z, no coercivity, no source current, conductivity
                                                    ' sigma in MS/m and a lamination fill of 1.
                                                    sb.AppendLine(String.Format("mi_addmaterial(""{0}"",1,1,0,0,{1},0,0,1,0,0,0,0)", femmMat, F(sigma)))
                                                End If
                                            End Sub
                If cfg.CapPresent Then
                    writeShortingMaterial(cfg.CapMaterialName, cfg.CapSigma_MSm)
                End If
                If cfg.IDRingPresent Then
                    writeShortingMaterial(cfg.IDRingMaterialName, cfg.IDRingSigma_MSm)
                End If
                If cfg.TPoleRingPresent Then
                    writeShortingMaterial(cfg.TPoleRingMaterialName, cfg.TPoleRingSigma_MSm)
                End If
                sb.AppendLine()
            End If
        End Sub

        ' ================================================================================
        ' Shorting physical-block emitters: pole cap, magnet ID ring and T-pole shaft ring.
        ' ================================================================================

        Private Shared Function FemmName(materialName As String) As String
            ' A Nothing or blank name falls back to Copper. Spaces become underscores and double
            ' quotes are removed, so the name can sit inside a Lua string literal. Example:
            ' "Aluminium 6061" becomes Short_Aluminium_6061.
            Dim m As String = If(materialName, "Copper").Trim()
            If m.Length = 0 Then m = "Copper"
            Return "Short_" & m.Replace(" ", "_").Replace("""", "")
        End Function

        ''' <summary>
        ''' Shorting cap: a skirt from faceR to faceR+thk over z [topZ-hgt, topZ] and a disc
        ''' from innerTopR to faceR+thk over z [topZ, topZ+thk].
        ''' </summary>
        Private Shared Sub EmitPoleCap(sb As StringBuilder, faceR As Double, topZ As Double,
                                      innerTopR As Double,
                                      thk As Double, hgt As Double, femmMat As String, what As String)
            ' Example: faceR 20, topZ 30, thk 1, hgt 5 and innerTopR 3 give a skirt at r 20 to 21
            ' over z 25 to 30 and a disc at r 3 to 21 over z 30 to 31.
            Dim outerR As Double = faceR + thk
            Dim botZ As Double = topZ - hgt
            Dim ringTopZ As Double = topZ + thk
            sb.AppendLine(String.Format("-- Shorting cap ({0}): skirt r [{1},{2}] z [{3},{4}]; disc r [{5},{6}] z [{7},{8}]",
                                        what,
                                        F(faceR), F(outerR), F(botZ), F(topZ),
                                        F(innerTopR), F(outerR), F(topZ), F(ringTopZ)))
            ' Only five nodes and four edges are added. The side at faceR from botZ to topZ and
            ' the stretch at topZ from innerTopR to faceR must already be in the outline of the
            ' face the cap sits on, or the cap region is not closed.
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(faceR), F(botZ)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(outerR), F(botZ)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(outerR), F(ringTopZ)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(innerTopR), F(ringTopZ)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(innerTopR), F(topZ)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(faceR), F(botZ), F(outerR), F(botZ)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(outerR), F(botZ), F(outerR), F(ringTopZ)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(outerR), F(ringTopZ), F(innerTopR), F(ringTopZ)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(innerTopR), F(ringTopZ), F(innerTopR), F(topZ)))
            ' The label goes in the middle of the disc: r (3 + 21) / 2 = 12 and z 30.5 in the
            ' example, which is inside the cap and clear of the pole.
            Dim labelR As Double = (innerTopR + outerR) / 2.0
            Dim labelZ As Double = topZ + thk / 2.0
            sb.AppendLine(String.Format("mi_addblocklabel({0},{1})", F(labelR), F(labelZ)))
            sb.AppendLine(String.Format("mi_selectlabel({0},{1})", F(labelR), F(labelZ)))
            ' The block gets the shorting material, a fixed 0.15 mm mesh size, no circuit and
            ' group 3. It is outside group 10, so it never moves with the coil.
            sb.AppendLine(String.Format("mi_setblockprop(""{0}"",0,0.15,0,0,3,0)", femmMat))
            sb.AppendLine("mi_clearselected()")
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' The ring runs from magInR - thk out to magInR over z1 to z2. Only its inner wall and its
        ''' top and bottom edges are drawn; the magnet bore at magInR closes it.
        ''' </summary>
        Private Shared Sub EmitMagIDRing(sb As StringBuilder, magInR As Double, z1 As Double, z2 As Double,
                                        thk As Double, femmMat As String)
            Dim ringInR As Double = magInR - thk
            sb.AppendLine(String.Format("-- Shorting magnet ID ring: r [{0},{1}], z [{2},{3}]", F(ringInR), F(magInR), F(z1), F(z2)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(ringInR), F(z1)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(ringInR), F(z2)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(ringInR), F(z1), F(ringInR), F(z2)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(ringInR), F(z1), F(magInR), F(z1)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(ringInR), F(z2), F(magInR), F(z2)))
            ' The label sits at mid-thickness and mid-height, e.g. r 24 and z 15 for magInR 25,
            ' thk 2, z1 10 and z2 20.
            Dim labelR As Double = magInR - thk / 2.0
            Dim labelZ As Double = (z1 + z2) / 2.0
            sb.AppendLine(String.Format("mi_addblocklabel({0},{1})", F(labelR), F(labelZ)))
            sb.AppendLine(String.Format("mi_selectlabel({0},{1})", F(labelR), F(labelZ)))
            ' Same block settings as the cap: shorting material, 0.15 mm mesh, no circuit, group
            ' 3.
            sb.AppendLine(String.Format("mi_setblockprop(""{0}"",0,0.15,0,0,3,0)", femmMat))
            sb.AppendLine("mi_clearselected()")
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' The ring runs from the shaft surface out to shaftR + thk, over z1 to discBot. The shaft
        ''' wall at shaftR closes its inner side, so only the outer wall and the two horizontal
        ''' edges are added.
        ''' </summary>
        Private Shared Sub EmitTPoleShaftRing(sb As StringBuilder, shaftR As Double, z1 As Double, discBot As Double,
                                              thk As Double, femmMat As String)
            Dim outerR As Double = shaftR + thk
            sb.AppendLine(String.Format("-- Shorting T-pole ring: r [{0},{1}], z [{2},{3}]", F(shaftR), F(outerR), F(z1), F(discBot)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(outerR), F(z1)))
            sb.AppendLine(String.Format("mi_addnode({0},{1})", F(outerR), F(discBot)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(outerR), F(z1), F(outerR), F(discBot)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(shaftR), F(z1), F(outerR), F(z1)))
            sb.AppendLine(String.Format("mi_addsegment({0},{1},{2},{3})", F(shaftR), F(discBot), F(outerR), F(discBot)))
            ' Example: shaftR 10, thk 3, z1 5 and discBot 18 put the label at r 11.5 and z 11.5.
            Dim labelR As Double = shaftR + thk / 2.0
            Dim labelZ As Double = (z1 + discBot) / 2.0
            sb.AppendLine(String.Format("mi_addblocklabel({0},{1})", F(labelR), F(labelZ)))
            sb.AppendLine(String.Format("mi_selectlabel({0},{1})", F(labelR), F(labelZ)))
            ' Group 3 with a 0.15 mm mesh, like the other shorting blocks, so the ring stays fixed
            ' while group 10 moves.
            sb.AppendLine(String.Format("mi_setblockprop(""{0}"",0,0.15,0,0,3,0)", femmMat))
            sb.AppendLine("mi_clearselected()")
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' Puts the voice-coil block label, its wall segments and its corner nodes into group 10.
        ''' </summary>
        Private Shared Sub EmitGroup10Attach(sb As StringBuilder, coilInR As Double, coilOutR As Double,
                                            zBot As Double, zTop As Double, coilCenterZ As Double)
            ' Each item is picked at a point that lies on it, so the nearest-item selection finds
            ' the coil's own label, edges and corners: the label at mid-radius and centre height,
            ' each edge at its midpoint, each node at its corner. Anything left out of group 10
            ' would stay behind when the sweep translates the coil.
            Dim rc As Double = (coilInR + coilOutR) / 2.0
            sb.AppendLine("-- Attach voice coil to group 10 for axial translation")
            ' The edit mode must match the kind of item selected, so it is switched before each
            ' batch of selections.
            sb.AppendLine("mi_seteditmode(""blocks"")")
            sb.AppendLine(String.Format("mi_selectlabel({0},{1})", F(rc), F(coilCenterZ)))
            sb.AppendLine("mi_setgroup(10)")
            sb.AppendLine("mi_clearselected()")
            ' The four coil walls are picked at their midpoints: bottom, outer, top, inner.
            sb.AppendLine("mi_seteditmode(""segments"")")
            sb.AppendLine(String.Format("mi_selectsegment({0},{1})", F(rc), F(zBot)))
            sb.AppendLine(String.Format("mi_selectsegment({0},{1})", F(coilOutR), F(coilCenterZ)))
            sb.AppendLine(String.Format("mi_selectsegment({0},{1})", F(rc), F(zTop)))
            sb.AppendLine(String.Format("mi_selectsegment({0},{1})", F(coilInR), F(coilCenterZ)))
            sb.AppendLine("mi_setgroup(10)")
            sb.AppendLine("mi_clearselected()")
            ' The four corner nodes complete the rectangle, so the whole coil moves as one.
            sb.AppendLine("mi_seteditmode(""nodes"")")
            sb.AppendLine(String.Format("mi_selectnode({0},{1})", F(coilInR), F(zBot)))
            sb.AppendLine(String.Format("mi_selectnode({0},{1})", F(coilOutR), F(zBot)))
            sb.AppendLine(String.Format("mi_selectnode({0},{1})", F(coilOutR), F(zTop)))
            sb.AppendLine(String.Format("mi_selectnode({0},{1})", F(coilInR), F(zTop)))
            sb.AppendLine("mi_setgroup(10)")
            sb.AppendLine("mi_clearselected()")
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' Emits the x/f/I sweep Lua helpers and one doPoint call per grid point.
        ''' </summary>
        Private Shared Sub EmitSweepEngine(sb As StringBuilder, tag As String, topology As String,
                                          pmOn As Boolean, cfg As ShortingConfig,
                                          steelName As String, magnetName As String,
                                          steelSigma As Double, magnetSigma As Double,
                                          xList As List(Of Double), fList As List(Of Double), iList As List(Of Double))
            ' Status lines are appended one per call, with open and close each time, so progress
            ' is on disk even if a solve never returns.
            sb.AppendLine("function logStatus(msg)")
            sb.AppendLine("    local lf = openfile(mydir .. ""LxFIStatus.txt"", ""a"")")
            sb.AppendLine("    write(lf, msg .. ""\n"")")
            sb.AppendLine("    closefile(lf)")
            sb.AppendLine("end")
            ' Each call appends one CSV row in the header's column order, from x through Im_V.
            sb.AppendLine("function writeRow(x, f, i_a, L, R, re_l, im_l, re_i, im_i, re_v, im_v)")
            sb.AppendLine("    local rf = openfile(mydir .. ""LxFISweep.txt"", ""a"")")
            sb.AppendLine("    write(rf, tostring(x) .. "","" .. tostring(f) .. "","" .. tostring(i_a) .. "","" .. tostring(L) .. "","" .. tostring(R) .. "","" .. tostring(re_l) .. "","" .. tostring(im_l) .. "","" .. tostring(re_i) .. "","" .. tostring(im_i) .. "","" .. tostring(re_v) .. "","" .. tostring(im_v) .. ""\n"")")
            sb.AppendLine("    closefile(rf)")
            sb.AppendLine("end")
            sb.AppendLine()
            ' Both files are truncated before the sweep; every later write appends.
            sb.AppendLine("local sfh = openfile(mydir .. ""LxFIStatus.txt"", ""w"")")
            sb.AppendLine(String.Format("write(sfh, ""START {0}\n"")", tag))
            sb.AppendLine("closefile(sfh)")
            sb.AppendLine("local rfh = openfile(mydir .. ""LxFISweep.txt"", ""w"")")
            sb.AppendLine("write(rfh, ""x_mm,f_Hz,i_A,L_H,R_ohm,Re_lambda,Im_lambda,Re_I,Im_I,Re_V,Im_V\n"")")
            sb.AppendLine("closefile(rfh)")
            sb.AppendLine()
            sb.AppendLine(String.Format("logStatus(""TOPOLOGY={0}"")", topology))
            ' PM_ON records whether the builder passed the real magnet data or the zeroed data.
            sb.AppendLine(String.Format("logStatus(""PM_ON={0}"")", If(pmOn, 1, 0)))
            sb.AppendLine(String.Format("logStatus(""STEEL={0} SIGMA_MSM={1}"")", steelName, F(steelSigma)))
            sb.AppendLine(String.Format("logStatus(""MAGNET={0} SIGMA_MSM={1}"")", magnetName, F(magnetSigma)))
            If cfg.CapPresent Then
                sb.AppendLine(String.Format("logStatus(""CAP={0} THK={1} HGT={2} SIGMA={3}"")", cfg.CapMaterialName, F(cfg.CapThickness_mm), F(cfg.CapHeight_mm), F(cfg.CapSigma_MSm)))
            End If
            If cfg.IDRingPresent Then
                sb.AppendLine(String.Format("logStatus(""IDRING={0} THK={1} SIGMA={2}"")", cfg.IDRingMaterialName, F(cfg.IDRingThickness_mm), F(cfg.IDRingSigma_MSm)))
            End If
            If cfg.TPoleRingPresent Then
                sb.AppendLine(String.Format("logStatus(""TRING={0} THK={1} SIGMA={2}"")", cfg.TPoleRingMaterialName, F(cfg.TPoleRingThickness_mm), F(cfg.TPoleRingSigma_MSm)))
            End If
            ' The grid sizes are logged so the expected row count, N_X × N_F × N_I, can be checked
            ' against LxFISweep.txt.
            sb.AppendLine(String.Format("logStatus(""N_X={0} N_F={1} N_I={2}"")", xList.Count, fList.Count, iList.Count))
            sb.AppendLine()
            ' x_now tracks the coil position (mm); doPoint translates group 10 by the difference.
            sb.AppendLine("x_now = 0")
            ' x_now starts at 0, the position where the coil was drawn. doPoint moves group 10 by
            ' the difference between the target and x_now, so positions stay absolute whatever
            ' order the x list has.
            sb.AppendLine("function doPoint(x_t, f_hz, i_test, iter_num)")
            sb.AppendLine("    local dx = x_t - x_now")
            sb.AppendLine("    if abs(dx) > 1e-9 then")
            sb.AppendLine("        mi_seteditmode(""group"")")
            sb.AppendLine("        mi_selectgroup(10)")
            ' The translation is (0, dx): the radius is unchanged and the coil shifts along z. A
            ' list of -2, 0, 2 gives moves of -2, +2 and +2.
            sb.AppendLine("        mi_movetranslate(0, dx)")
            sb.AppendLine("        mi_clearselected()")
            sb.AppendLine("        x_now = x_t")
            sb.AppendLine("    end")
            sb.AppendLine("    logStatus(""PT "" .. iter_num .. "" X="" .. tostring(x_t) .. "" F="" .. tostring(f_hz) .. "" I="" .. tostring(i_test))")
            ' The frequency is set again for every point, so neighbouring points can differ in
            ' frequency without any other reset.
            sb.AppendLine("    mi_probdef(f_hz,""millimeters"",""axi"",1E-8,20,30)")
            ' The coil circuit's total current is set to the test amplitude for this point.
            sb.AppendLine("    mi_modifycircprop(""Coil Current"", 1, i_test)")
            sb.AppendLine("    mi_analyze(1)")
            sb.AppendLine("    mi_loadsolution()")
            sb.AppendLine("    local i_c, v_c, lambda_c = mo_getcircuitproperties(""Coil Current"")")
            sb.AppendLine("    local re_i = re(i_c)")
            sb.AppendLine("    local im_i = im(i_c)")
            sb.AppendLine("    local re_v = re(v_c)")
            sb.AppendLine("    local im_v = im(v_c)")
            sb.AppendLine("    local re_l = re(lambda_c)")
            sb.AppendLine("    local im_l = im(lambda_c)")
            sb.AppendLine("    local L = 0")
            sb.AppendLine("    local R = 0")
            ' Same impedance rule as doProbe: at f > 0, L = Im(V/I)/ω and R = Re(V/I); at 0 Hz, L
            ' = Re(λ)/Re(I) and R = 0.
            sb.AppendLine("    if f_hz > 0 then")
            sb.AppendLine("        local i_mag2 = re_i*re_i + im_i*im_i")
            sb.AppendLine("        if i_mag2 > 0 then")
            sb.AppendLine("            local Z_re = (re_v*re_i + im_v*im_i) / i_mag2")
            sb.AppendLine("            local Z_im = (im_v*re_i - re_v*im_i) / i_mag2")
            sb.AppendLine("            local omega = 2 * PI * f_hz")
            sb.AppendLine("            L = Z_im / omega")
            sb.AppendLine("            R = Z_re")
            sb.AppendLine("        end")
            sb.AppendLine("    else")
            sb.AppendLine("        if abs(re_i) > 0 then")
            sb.AppendLine("            L = re_l / re_i")
            sb.AppendLine("        end")
            sb.AppendLine("    end")
            sb.AppendLine("    logStatus(""PT "" .. iter_num .. "" L="" .. tostring(L) .. "" R="" .. tostring(R))")
            sb.AppendLine("    writeRow(x_t, f_hz, i_test, L, R, re_l, im_l, re_i, im_i, re_v, im_v)")
            sb.AppendLine("end")
            sb.AppendLine()
            Dim iterIdx As Integer = 0
            For Each xm As Double In xList
                For Each f_hz As Double In fList
                    For Each i_test As Double In iList
                        iterIdx += 1
                        sb.AppendLine(String.Format("doPoint({0}, {1}, {2}, {3})", F(xm), F(f_hz), F(i_test), iterIdx))
                    Next
                Next
            Next
            sb.AppendLine()
            ' DONE is the last status line; quit then closes FEMM.
            sb.AppendLine("logStatus(""DONE"")")
            sb.AppendLine("quit()")
        End Sub

        ''' <summary>
        ''' Each axis must have at least one entry. Frequencies may be 0 but not negative, and test
        ''' currents must be strictly positive. Every failing rule adds its own error line.
        ''' </summary>
        Private Shared Sub ValidateAxes(xList_mm As List(Of Double), fList_Hz As List(Of Double), iList_A As List(Of Double), errors As List(Of String))
            If xList_mm Is Nothing OrElse xList_mm.Count < 1 Then errors.Add("NO_X_POINTS at least one x required")
            If fList_Hz Is Nothing OrElse fList_Hz.Count < 1 Then errors.Add("NO_F_POINTS at least one frequency required")
            If iList_A Is Nothing OrElse iList_A.Count < 1 Then errors.Add("NO_I_POINTS at least one test current required")
            If fList_Hz IsNot Nothing AndAlso fList_Hz.Any(Function(v) v < 0) Then errors.Add("NEGATIVE_FREQUENCY")
            If iList_A IsNot Nothing AndAlso iList_A.Any(Function(v) v <= 0) Then errors.Add("NONPOSITIVE_TEST_CURRENT")
        End Sub

        ''' <summary>
        ''' The script makes an empty document, writes START and one ERROR line per message to
        ''' LxFIStatus.txt, shows every message in one box, then quits.
        ''' </summary>
        Private Shared Function BuildErrorScript(luaDir As String, errors As List(Of String)) As String
            Dim sb As New StringBuilder(2048)
            sb.AppendLine("create(0)")
            sb.AppendLine(String.Format("mydir = ""{0}""", luaDir))
            sb.AppendLine("hideconsole()")
            sb.AppendLine("local sfh = openfile(mydir .. ""LxFIStatus.txt"", ""w"")")
            sb.AppendLine("write(sfh, ""START\n"")")
            For Each e As String In errors
                ' Double quotes become single quotes, because a double quote would end the Lua
                ' string literal.
                Dim safe As String = e.Replace("""", "'")
                sb.AppendLine(String.Format("write(sfh, ""ERROR {0}\n"")", safe))
            Next
            sb.AppendLine("closefile(sfh)")
            ' The VB "\n" is the two characters backslash and n. Lua reads them inside the string
            ' literal as a line break, so each error gets its own line in the box.
            Dim msg As String = String.Join("\n", errors).Replace(""""c, "'"c)
            sb.AppendLine(String.Format("messagebox(""L(x,F,I) config error:\n{0}"")", msg))
            sb.AppendLine("quit()")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Backslashes become forward slashes, which Lua does not read as escapes, and a trailing
        ''' slash is added. Example: C:\work\run becomes C:/work/run/.
        ''' </summary>
        Private Shared Function NormaliseLuaDir(workDir As String) As String
            Dim s As String = workDir.Replace("\"c, "/"c)
            If Not s.EndsWith("/") Then s &= "/"
            Return s
        End Function

        ''' <summary>
        ''' Invariant culture always writes a point for the decimal separator, which Lua needs since
        ''' a comma would split arguments. Trailing zeros are dropped and at most 12 decimals are
        ''' kept: 3.0 gives 3, 2.50 gives 2.5, and a magnitude below 5E-13 gives 0.
        ''' </summary>
        Private Shared Function F(val As Double) As String
            Return val.ToString("0.############", CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
