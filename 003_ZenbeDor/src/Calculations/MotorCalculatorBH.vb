Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations

Namespace Calculations
    ''' <summary>
    ''' Computes a loudspeaker motor's operating point in one shared pass. Calculate builds
    ''' permeances and leakage factors from the geometry, iterates the gap flux density against the
    ''' steel and magnet B-H data, and can then re-balance the pole and frontplate flux. It then
    ''' derives saturation, magnet weight, the B(x) profile with coil integral and Xmax, and
    ''' inductance. All state lives in locals and in the returned MotorResultBH; no fields are
    ''' shared between calls.
    ''' </summary>
    Public Class MotorCalculatorBH

        ' Physical constants
        Private Const Pi As Double = Math.PI
        ''' <summary>
        ''' Permeability of free space, 4π×10⁻⁷ H/m. It converts between B in tesla and H in A/m in
        ''' every mu and MMF expression below.
        ''' </summary>
        Private Const Mu0 As Double = 4 * Math.PI * 0.0000001
        ''' <summary>
        ''' Upper bound on passes of the main Bg loop. When it is reached without meeting the
        ''' tolerance, the best Bg seen is used and Converged stays False.
        ''' </summary>
        Private Const MaxIterations As Integer = 200
        ''' <summary>
        ''' Relative residual |Bg_new − Bg| / |Bg| below which the main loop stops, i.e. 0.05 %. At
        ''' Bg = 1.0 T the step must be under 0.0005 T.
        ''' </summary>
        Private Const ConvergenceTolerance As Double = 0.0005
        ''' <summary>
        ''' Starting fraction of each correction applied per pass, both in Calculate and in the
        ''' damped redistribution; 0.5 moves halfway to the new estimate.
        ''' </summary>
        Private Const InitialDamping As Double = 0.5
        ''' <summary>
        ''' Floor for damping after repeated 0.7× shrinks. From 0.5 it takes seven sign flips
        ''' (0.5×0.7⁷ ≈ 0.041) to reach it. The same constant is also the low-B cutoff in the mu
        ''' helpers.
        ''' </summary>
        Private Const MinDamping As Double = 0.05

        ' =========================================================================================
        ' Routing correction factors - multipliers on the computed flux before the saturation lookup.
        ' =========================================================================================
        Private Const BPRoutingCorrection As Double = 0.755               ' Backplate
        ''' <summary>
        ''' The frontplate flux is also multiplied by fpDistort, and for T-Pole by
        ''' FPRoutingCorrection_TPole, before its saturation lookup.
        ''' </summary>
        Private Const FPRoutingCorrection As Double = 0.804              ' Frontplate
        ' Thick-frontplate distortion: factor = 1 - FPStrayAmplitude * e^(-FPTH_mm / FPStrayDecay)
        Private Const FPStrayAmplitude As Double = 0.5                   ' Thick-FP distortion amplitude
        ''' <summary>
        ''' Decay length in mm for fpDistort. FPTH = 8 gives 1 − 0.5·e⁻¹ ≈ 0.816 and FPTH = 4 gives
        ''' ≈ 0.697, so thinner plates get a smaller multiplier.
        ''' </summary>
        Private Const FPStrayDecay As Double = 8.0                       ' Thick-FP distortion decay (mm)

        ' Correction coefficients for the standard geometry
        Private Const FPRoutingCorrection_TPole As Double = 1.0589    ' T-Pole frontplate routing correction
        ''' <summary>
        ''' Bg_C0..C3 form the linear factor from ComputeC_Bg. It scales GapFluxDensity only for
        ''' Standard geometry.
        ''' </summary>
        Private Const Bg_C0 As Double = 0.9958                          ' Bg correction intercept
        Private Const Bg_C1 As Double = -0.000683                       ' Bg correction vs PPOD slope (per mm)
        Private Const Bg_C2 As Double = 0.00245                         ' Bg correction vs FPTH slope (per mm)
        Private Const Bg_C3 As Double = -0.00147                        ' Bg correction vs BPTH slope (per mm)
        ''' <summary>
        ''' IntB_C0..C3 feed ComputeC_IntB. It scales IntegratedCoilB for Standard geometry after
        ''' the B curve has been integrated.
        ''' </summary>
        Private Const IntB_C0 As Double = 1.0602                        ' IntB correction intercept
        Private Const IntB_C1 As Double = -0.00143                      ' IntB vs PPOD slope (per mm)
        Private Const IntB_C2 As Double = 0.00137                       ' IntB vs FPTH slope (per mm)
        Private Const IntB_C3 As Double = -0.0018                       ' IntB vs BPTH slope (per mm)
        ''' <summary>
        ''' BPSat_C0..C3 feed ComputeC_BPSat. It multiplies the backplate saturation percentage for
        ''' Standard geometry, in both the plain and the vent-hole path.
        ''' </summary>
        Private Const BPSat_C0 As Double = 0.719                        ' BP saturation intercept
        Private Const BPSat_C1 As Double = 0.00546                      ' BP sat slope vs PPOD
        Private Const BPSat_C2 As Double = 0.0066                       ' BP sat slope vs FPTH
        Private Const BPSat_C3 As Double = -0.00154                     ' BP sat slope vs BPTH


        ''' <summary>
        ''' Selects the branches in Calculate. TPole uses the shaft diameter for pole area and the
        ''' T-Pole leakage formulas. CYoke has no branch of its own: it follows the extended or
        ''' flush paths and skips the Standard-only correction factors.
        ''' </summary>
        Public Enum MotorGeometry
            Standard = 0
            TPole = 1
            CYoke = 2
        End Enum

        ' Iterative mu mode selection
        Public Enum IterativeMuMode
            ''' <summary>
            ''' Chooses what runs after the main loop. LinearOff keeps the loop's pole and
            ''' frontplate values, MMFBalanceBgPin calls PostRedistributePoleAndFP_MMFBalance, and
            ''' every other member goes to PostRedistributePoleAndFP_Damped with its own variant.
            ''' </summary>
            LinearOff = 1        ' No post-loop redistribution
            Current = 2          ' Current: iterative operating mu
            CurrentBsatClip = 3  ' Current + Bsat clipping
            BisectionInit = 4    ' Start halfway to Bsat
            AdaptiveDamping = 5  ' Adaptive damping
            HIntegrationMMF = 6  ' H integration mu
            MMFBalanceBgPin = 7  ' MMF-balance redistribution
            DifferentialMu = 8   ' Differential point mu
        End Enum

        ' ============================================================================
        ' MAIN CALCULATION ROUTINE
        ' ============================================================================

        Public Shared Function Calculate(input As MotorInputBH, dbContext As DatabaseContext) As MotorResultBH

            ' Created before the Try so every early return and the Catch hand back this same
            ' object, with ErrorMessage set on failure.
            Dim result = New MotorResultBH()

            ' Any exception in the lookups or the math is caught below and reported through
            ' ErrorMessage with Converged = False, rather than thrown to the caller.
            Try
                ' Get materials from database
                Dim materialRepo As New MaterialBHRepository(dbContext)
                ' Materials are looked up by name. A Nothing result for either ends the call
                ' before any geometry is read, leaving all numeric results at their defaults.
                Dim steel As SteelBHMaterial = materialRepo.GetSteelMaterialByName(input.SteelMaterialName)
                Dim magnet As MagnetBHMaterial = materialRepo.GetMagnetMaterialByName(input.MagnetMaterialName)

                If steel Is Nothing Then
                    result.ErrorMessage = $"Steel material '{input.SteelMaterialName}' not found in database"
                    Return result
                End If

                If magnet Is Nothing Then
                    result.ErrorMessage = $"Magnet material '{input.MagnetMaterialName}' not found in database"
                    Return result
                End If

                result.SteelMaterialUsed = steel.Name
                result.MagnetMaterialUsed = magnet.Name

                ' Screen parameters (match legacy variable names)
                Dim VFPTDH As Double = input.FrontplateOD
                ' Dimensions are in millimetres. They stay in mm for the permeance formulas and
                ' are divided by 1000 where SI areas and lengths are needed.
                Dim VFPTIH As Double = input.FrontplateID
                Dim VFPTH As Double = input.FrontplateThickness
                Dim VPTDM As Double = input.MagnetOD
                Dim VPTIM As Double = input.MagnetID
                Dim VMTH As Double = input.MagnetThickness
                Dim VBPTDH As Double = input.BackplateOD
                Dim VBPTH As Double = input.BackplateThickness
                Dim VPPOD As Double = input.PoleDiameter
                Dim VPPEX As Double = input.PoleExtension
                Dim VVPID As Double = input.VentHoleID
                Dim VMBDH As Double = input.BumpDepth

                ' T-Pole geometry: the shaft diameter (smaller center pole) is used for the pole area.
                Dim VTPOD As Double = 0
                ' Equals the pole diameter except for T-Pole. There it becomes the given shaft ID
                ' or, when that is not positive, 85 % of the pole diameter (a 25 mm pole gives a
                ' 21.25 mm shaft).
                Dim VPSHD As Double = VPPOD ' Shaft diameter (equals pole diameter unless T-Pole)
                If input.Geometry = MotorGeometry.TPole Then
                    VPSHD = If(input.TPoleShaftID > 0, input.TPoleShaftID, VPPOD * 0.85)
                    ' VTPOD stays 0 for every other geometry and is read only in the T-Pole
                    ' leakage branch.
                    VTPOD = VPSHD
                    result.PoleShaftDiameter = VPSHD
                End If

                ' --- CALCULATE PERMEANCE ---

                ' 1. GAP
                Dim Lg As Double = (VFPTIH - VPPOD) / 2 ' Radial gap width (mm)
                ' Gap permeance in mm uses the mean gap circumference over the gap width. A
                ' frontplate ID of 27 and pole of 25 give Lg = 1 mm, and with FPTH 8, PgLG =
                ' π·26·8/1 ≈ 653.5. Lg is a divisor here and in the logarithms below, so the
                ' frontplate ID must exceed the pole diameter.
                Dim PgLG As Double = Pi * (VPPOD + Lg) * VFPTH / Lg ' Gap perm
                ' Back eccentric leakage uses the log of the ID over the gap width. For the
                ' example above, 26·ln(27) ≈ 85.7.
                Dim PgBG As Double = (VPPOD + Lg) * Math.Log(VFPTIH / Lg) ' Back ecc perm
                ' PgIFT and PgIBT hold the same value, π·ID/4, and both enter the inner leakage
                ' sum PSTT.
                Dim PgIFT As Double = Pi * VFPTIH / 4 ' Inner frontplate toroid perm
                Dim PgIBT As Double = Pi * VFPTIH / 4 ' Inner backplate toroid perm

                ' 2. LEAKAGE
                Dim Dave As Double = (VBPTDH + VFPTDH) / 2 ' Average diameter (mm)
                ' These averages feed the mean path length Lm and the outer permeances PlO1–PlO4,
                ' so plates of different OD or thickness are treated as one averaged yoke.
                Dim Ysave As Double = (VFPTH + VBPTH) / 2  ' Average yoke height (mm)

                ' Mean length
                Dim Lm As Double = (Pi * VPTDM * VMTH / 2) + (Ysave * Pi * Dave) + (Pi * (Dave ^ 2 - VFPTIH ^ 2) / 4) + (Ysave * Pi * VFPTIH) + (Pi * VFPTIH * VMTH / 2)
                ' Outer permeances
                Dim PlO1 As Double = (Math.PI ^ (3 / 2)) * ((Dave ^ 2) - (VFPTIH ^ 2)) / (4 * ((Lm) ^ 0.5))
                ' PlO1, PlO3 and PlO4 divide by √Lm, so a longer mean path lowers them; PlO2
                ' depends only on the average diameter.
                Dim PlO2 As Double = (Math.PI * Dave) / 4
                Dim PlO3 As Double = (Math.PI ^ (3 / 2)) * Ysave * Dave / ((Lm) ^ 0.5)
                Dim PlO4 As Double = (Math.PI ^ (3 / 2)) * VMTH * VPTDM / ((Lm) ^ 0.5)
                ' Gap face area (mm2)
                Dim PlIF As Double = Pi * (VPPOD + Lg) * VFPTH

                ' 3. MAGNET AREA (mm2)
                Dim PlABIM As Double = (VPTDM - (Dave + Ysave)) / 2
                ' Magnet cross-section in mm². When the magnet OD exceeds Dave + Ysave, the
                ' overhang PlABIM is trimmed from the OD before the annulus is taken; otherwise
                ' the full annulus between magnet OD and ID is used.
                Dim PgBI As Double
                If PlABIM > 0 Then
                    PgBI = (Pi * ((VPTDM - PlABIM) ^ 2 - VPTIM ^ 2)) / 4
                Else
                    PgBI = (Pi * (VPTDM ^ 2 - VPTIM ^ 2)) / 4
                End If

                ' ===================================================================
                ' 3a. Back gap eccentricity and pole leakage paths
                ' ===================================================================
                Dim PgBECE As Double = 0
                ' These start at 0 so a branch that does not set a term adds nothing to PSTT or
                ' PlWT.
                Dim PlV7 As Double = 0
                Dim PlV8 As Double = 0
                Dim PsOB As Double = 0
                Dim VCID As Double = 0

                ' Three branches: T-Pole, extended pole (PoleExtension > 0) and flush pole. Each
                ' sets its own back-gap eccentricity, rim-to-cap, mid-loss and hole-loss
                ' permeances.
                If input.Geometry = MotorGeometry.TPole Then
                    ' --- Back gap eccentricity T-Pole ---
                    VCID = (VFPTIH - VTPOD) / 2 ' T-Pole gap width
                    ' With no extension the T-Pole back-gap term stays 0. Extensions longer than
                    ' the gap use the logarithmic form; shorter ones use the form linear in
                    ' VPPEX/Lg.
                    If VPPEX > 0 Then ' Extension exists
                        If VPPEX > Lg Then
                            PgBECE = 4 * (VPSHD / 2 + Math.Sqrt(Lg * (VPPEX * 0.7))) * Math.Log(VPPEX * 0.7 / Lg) + PgIBT
                        Else
                            PgBECE = Pi * VFPTIH / 4 * (1 + VPPEX / Lg) - PgIBT
                        End If
                    Else
                        PgBECE = 0
                    End If

                    ' --- Perms from outer rim to T-Cap ---
                    PlV7 = 2 * (VPPOD / 2 + Lg / 2) * Math.Log(1 + ((VPPOD - VTPOD) / 2 / Lg)) * 0.5

                    ' --- Flux mid-loss T-Pole ---
                    PlV8 = 2 * VTPOD * Math.Log((VPTIM - VTPOD) / (2 * VCID)) + (4 / Pi) * (VPTIM - VFPTIH)

                    ' --- Hole Loss T-Pole ---
                    PsOB = 0.7 * (2 * Pi * VMTH) / Math.Log(VPTIM + (4 / 10) * (VPTDM - VPTIM) / VTPOD)
                ElseIf VPPEX > 0 Then
                    ' --- Back gap eccentricity Extension ---
                    If VPPEX > Lg Then
                        PgBECE = 4 * (VPPOD / 2 + Math.Sqrt(Lg * (VPPEX * 0.7))) * Math.Log(VPPEX * 0.7 / Lg) + PgIBT
                    Else
                        PgBECE = Pi * VFPTIH / 4 * (1 + VPPEX / Lg) - PgIBT
                    End If

                    ' The rim-to-cap path PlV7 exists only for T-Pole, so it is zero for an
                    ' extended pole.
                    PlV7 = 0

                    ' --- Extended Center Yoke - Flux mid-loss ---
                    PlV8 = 2 * VPPOD * Math.Log((VPTIM - VPPOD) / (2 * Lg)) + (4 / Pi) * (VPTIM - VFPTIH)

                    ' --- Extended Center Yoke - Hole Loss ---
                    PsOB = 0.7 * (2 * Pi * VMTH) / Math.Log(VPTIM + (4 / 10) * (VPTDM - VPTIM) / VPPOD)
                Else
                    ' A flush pole has no back-gap eccentricity and no rim-to-cap path; only
                    ' mid-loss and hole-loss are added.
                    PgBECE = 0

                    PlV7 = 0

                    ' --- Normal Center Yoke - Flux mid-loss ---
                    PlV8 = 2 * VPPOD * Math.Log((VPTIM - VPPOD) / (2 * Lg)) + (4 / Pi) * (VPTIM - VFPTIH)

                    ' --- Normal Center Yoke - Hole Loss ---
                    PsOB = 0.7 * (2 * Pi * VMTH) / Math.Log(VPTIM + (4 / 10) * (VPTDM - VPTIM) / VPPOD)
                End If

                ' Inner leakage total
                Dim PSTT As Double = PgBG + PgIFT + PgIBT + PgBECE + PlV8 + PsOB
                ' PSTT collects the inner paths that bypass the gap near the pole, and PlWT the
                ' outer paths around the magnet. SigP uses only the inner set.
                Dim PlWT As Double = PlO1 + PlO2 + PlO3 + PlO4 + PlV7      ' Outer leakage

                ' 4. COMBINE
                Dim Ls As Double = Math.Max(VPTDM - Dave, 0)
                ' Empirical fit in frontplate thickness, magnet thickness and magnet overhang Ls,
                ' added to the outer leakage. Ls is 0 when the magnet OD is inside the average
                ' plate diameter.
                Dim PlV9 As Double = (6.935 * VFPTH + -2.444 * VMTH + MinDamping * Ls + -0.1174 * VMTH * Ls + 0.0349 * Ls * Ls + 39.07)
                Dim PlWT2 As Double = PlWT + PlV9  ' Total outer leakage perm

                ' Stays 1 without a pole extension, so SigT is then just the permeance ratio.
                Dim SigmaFP As Double = 1.0

                ' Leakage multiplier for pole extension
                If VPPEX > 0 Then
                    ' tPoleFlag switches terms: SigmaH2 applies only to non-T-Pole designs and
                    ' SigmaH3 only to T-Pole. SigmaH1 applies to both and fades as
                    ' e^(−VPPEX/4.684).
                    Dim tPoleFlag As Double = If(input.Geometry = MotorGeometry.TPole, 1.0, 0.0)
                    Dim SigmaH1 As Double = (0.003191 + 0.000254 * VMTH) * VPPEX * Math.Exp(-VPPEX / 4.684)
                    Dim SigmaH2 As Double = -(0.000193 + 0.000024 * VMTH) * VPPEX * (1 - tPoleFlag)
                    Dim SigmaH3 As Double = (-(0.007333) + 0.001254 * VMTH) * tPoleFlag * VPPEX / (VPPEX + 3.216)
                    Dim SigmaH As Double = SigmaH1 + SigmaH2 + SigmaH3
                    SigmaFP = 1 + (SigmaH)
                End If

                ' Total leakage factor and inner leakage factor
                Dim SigT As Double = (PgLG + PSTT + PlWT2) / PgLG * SigmaFP
                ' SigT = (gap + inner + outer leakage) / gap × SigmaFP is the ratio of magnet flux
                ' to gap flux. SigP counts only inner leakage and sizes the pole and frontplate
                ' flux; PgLG 653.5 with PSTT 300 gives SigP ≈ 1.46.
                Dim SigP As Double = (PgLG + PSTT) / PgLG
                ' These are written again after redistribution with the same values.
                result.SigT = SigT
                result.SigP = SigP
                result.LeakageFactor = SigT
                result.GapWidth = Lg
                result.Lg = Lg
                result.FPTH = VFPTH
                result.VPPOD = VPPOD
                result.VPPEX = VPPEX
                result.VTPOD = VTPOD
                ' GeometryType is a label only; T-Pole takes precedence even when an extension is
                ' present.
                If input.Geometry = MotorGeometry.TPole Then
                    result.GeometryType = "TPole"
                ElseIf VPPEX > 0 Then
                    result.GeometryType = "Extended"
                Else
                    result.GeometryType = "Flush"
                End If

                ' --- Pole length in meters (VMBDH as 0 for no bump) ---
                Dim Lpole_m As Double = Math.Max(VMTH - VPPEX + Math.Max(VMBDH, 0), 1) / 1000

                ' Pole area: T-Pole uses shaft diameter
                Dim poleAreaD As Double = If(input.Geometry = MotorGeometry.TPole, VPSHD, VPPOD)
                ' Pole cross-section in m² minus the vent bore. VPO ≤ 0 makes the loop treat the
                ' pole flux density as 0.
                Dim VPO As Double = Pi / 4 * ((poleAreaD / 1000) ^ 2 - (VVPID / 1000) ^ 2)

                ' --- Frontplate ---
                Dim dFpLg As Double = (VFPTDH - VFPTIH) / 2 / 1000    ' Radial FP path length in m
                ' Frontplate inner cylindrical face π·ID·FPTH in m²; frontplate B is the pole-side
                ' flux spread over this face.
                Dim Ag_fp As Double = Pi * (VFPTIH / 1000) * (VFPTH / 1000) ' Frontplate inner face area in m2

                ' --- Back-Plate ---
                Dim dBpG As Double = (VBPTDH - VPPOD) / 2 / 1000  ' Distance from OD of pole to OD of back plate in meters
                ' Cylinder of pole circumference and backplate thickness, the section at the pole
                ' OD that the total flux must pass.
                Dim Abp As Double = Pi * (VPPOD / 1000) * (VBPTH / 1000)

                ' Radii and thickness in metres bound the 20-segment backplate integration in the
                ' loop.
                Dim FovPRO As Double = VPPOD / 2 / 1000  ' Distance from center line to OD of pole
                Dim FovExtR As Double = VBPTDH / 2 / 1000  ' distance from center line to OD of back plate
                Dim VBPTHR As Double = VBPTH / 1000  ' Back plate thickness in meters

                Dim APOut As Double = Abp   ' Backplate area at the pole OD

                ' PlIF and PgBI are in mm², so the 10⁻⁶ factor converts them to m².
                Dim Ag As Double = PlIF * 0.000001   ' Gap area in m2
                Dim Am As Double = PgBI * 0.000001   ' Magnet area in m2
                Dim Lg_m As Double = Lg / 1000
                ' mm versions of pole and frontplate area and path length, used only by the
                ' redistribution subs. Unlike Lpole_m, L_pole_mm omits the bump depth; it is
                ' floored at 1 mm.
                Dim A_pole_mm As Double = Pi / 4 * (poleAreaD ^ 2 - VVPID ^ 2)
                Dim L_pole_mm As Double = Math.Max(VMTH - VPPEX, 1)
                Dim A_fp_mm As Double = Pi * VFPTIH * VFPTH
                Dim L_fp_mm As Double = (VFPTDH - VFPTIH) / 2

                ' Magnet properties at operating temperature
                Dim VOTL As Double = input.OperatingTemp
                ' The temperature used is echoed so the caller sees which Br applied.
                result.OperatingTemp_Used = VOTL
                ' Br comes from the material's temperature method when present and positive,
                ' otherwise from the stored Br_Tesla.
                Dim Br As Double = GetMagnetBrAtTemp(magnet, VOTL)
                result.Br_Used = Br
                Dim MuRec As Double = magnet.MuRec
                ' Chooses between the magnet's B(H) curve and the straight recoil line Br +
                ' μ0·μrec·H, both in the loop and in the MMF balance. UsingLinearFallback reports
                ' the recoil-line case.
                Dim curveAvailable As Boolean = MagnetCurveIsAvailable(magnet, VOTL)
                result.UsingLinearFallback = Not curveAvailable

                ' Initial operating point from the linear load line
                Dim Pc As Double = VMTH / PgBI * PgLG * SigT / 1.15
                ' Starting guess: the recoil line meets a load line of slope Pc. With Br 0.4 T,
                ' μrec 1.05 and Pc 3, Bm0 = 0.4/(1 + 0.35) ≈ 0.296 T.
                Dim Bm0 As Double = Br / (1 + MuRec / Pc)
                ' Gap B from flux continuity: the magnet flux Am·Bm divided by SigT is the gap
                ' flux, spread over Ag. The same relation gives Bg_new on every pass.
                Dim Bg As Double = Am * Bm0 / (Ag * SigT)

                ' =================================================================
                ' --- Self-consistent Bg search
                ' =================================================================
                Dim converged As Boolean = False
                ' damping, prevDelta and bestBg/bestResidual carry across passes. The MMF, B and H
                ' locals keep the last pass's values for the results below.
                Dim damping As Double = InitialDamping
                Dim prevDelta As Double = 0
                ' Holds the undamped estimate from the pass with the smallest residual; it becomes
                ' the result when the loop never converges.
                Dim bestBg As Double = Bg
                Dim bestResidual As Double = Double.MaxValue
                Dim MMF_Gap As Double = 0
                Dim MMF_FP As Double = 0
                Dim MMF_Pole As Double = 0
                Dim MMF_BP As Double = 0
                Dim MMF_Total As Double = 0
                Dim Hm As Double = 0
                Dim Bm As Double = 0
                Dim B_fp As Double = 0
                Dim B_bp As Double = 0
                Dim B_pole As Double = 0
                Dim H_fp As Double = 0
                Dim H_bp As Double = 0
                Dim H_pole As Double = 0

                ' Each pass runs gap Bg → pole, frontplate and backplate flux → H from the steel
                ' curve → MMF drops → magnet Hm → Bm from the magnet curve → new Bg, then takes a
                ' damped step.
                For iter As Integer = 1 To MaxIterations
                    ' phi_g is the gap flux; phi_total adds all leakage and is what the magnet and
                    ' backplate carry.
                    Dim phi_g As Double = Bg * Ag
                    Dim phi_total As Double = phi_g * SigT
                    ' Pole and frontplate carry gap flux plus inner leakage (SigP). Zero areas
                    ' give B = 0 instead of a division error.
                    B_pole = If(VPO > 0, phi_g * SigP / VPO, 0)
                    B_fp = If(Ag_fp > 0, phi_g * SigP / Ag_fp, 0)
                    ' B_bp is the total flux over the area at the pole OD and is what gets
                    ' reported; the backplate MMF uses the radial integration below instead.
                    B_bp = If(APOut > 0, phi_total / APOut, 0)
                    H_pole = steel.GetH(B_pole)
                    H_fp = steel.GetH(B_fp)

                    ' Backplate: integrate H over 20 radial segments
                    Dim MMF_BPsum As Double = 0
                    ' Backplate flux spreads radially from the pole to the OD, and B falls as 1/r
                    ' through a cylinder 2πr·t, so H is summed at 20 segment midpoints. Radii of
                    ' 12.5 and 50 mm give 1.875 mm steps, with the first midpoint at 13.4375 mm.
                    If FovExtR > FovPRO AndAlso VBPTHR > 0 Then
                        Dim stepR As Double = (FovExtR - FovPRO) / 20
                        For seg As Integer = 0 To 19
                            Dim rMid As Double = FovPRO + (seg + 0.5) * stepR
                            Dim B_seg As Double = phi_total / (2 * Pi * rMid * VBPTHR)
                            MMF_BPsum += steel.GetH(B_seg) * stepR
                        Next
                    End If
                    ' Average H over the radial run, kept only for BackplateMu. It is zero when
                    ' the backplate OD does not exceed the pole diameter.
                    H_bp = If(dBpG > 0, MMF_BPsum / dBpG, 0)

                    ' Gap MMF is Bg·Lg/μ0, so 1 T across 1 mm needs about 796 ampere-turns.
                    MMF_Gap = Bg / Mu0 * Lg_m
                    ' The frontplate path length is its radial width; the pole path is Lpole_m,
                    ' which includes the bump depth.
                    MMF_FP = H_fp * dFpLg
                    MMF_Pole = H_pole * Lpole_m
                    MMF_BP = MMF_BPsum
                    MMF_Total = MMF_Gap + MMF_FP + MMF_Pole + MMF_BP
                    ' The magnet must supply the total MMF, so its field is negative over its
                    ' thickness: 1000 A·t across 20 mm gives Hm = −50 000 A/m.
                    Hm = -(MMF_Total / (VMTH / 1000))

                    ' The curve lookup uses |Hm|, while the linear line uses signed Hm, so Bm
                    ' falls as Hm becomes more negative.
                    If curveAvailable Then
                        Bm = GetMagnetBmAtH(magnet, Hm, VOTL, Br, MuRec)
                    Else
                        Bm = Br + Mu0 * MuRec * Hm
                    End If
                    ' Clamping Bm at 0 keeps the flux and Bg_new non-negative.
                    If Bm < 0 Then
                        Bm = 0
                    End If

                    Dim Bg_new As Double = Bm * Am / (Ag * SigT)
                    Dim delta As Double = Bg_new - Bg

                    ' Shrink damping on oscillation
                    If iter > 2 AndAlso prevDelta <> 0 AndAlso Math.Sign(delta) <> Math.Sign(prevDelta) Then
                        ' A sign flip after the second pass means overshoot, so damping shrinks by
                        ' 0.7 but not below MinDamping.
                        damping = Math.Max(damping * 0.7, MinDamping)
                    End If
                    prevDelta = delta

                    ' The damped value drives the next pass; the convergence test below uses the
                    ' undamped delta.
                    Dim Bg_damped As Double = Bg + damping * delta
                    ' Residual is relative, and absolute when |Bg| ≤ 10⁻⁶ T, so a zero estimate
                    ' does not divide by zero.
                    Dim residual As Double = If(Math.Abs(Bg) > 0.000001, Math.Abs(delta) / Math.Abs(Bg), Math.Abs(delta))
                    If residual < bestResidual Then
                        bestResidual = residual
                        bestBg = Bg_new
                    End If

                    ' The first pass can never converge, which forces at least one feedback pass.
                    ' On convergence the undamped Bg_new is kept, not the damped value.
                    If iter > 1 AndAlso residual < ConvergenceTolerance Then
                        converged = True
                        result.Iterations = iter
                        Bg = Bg_new
                        Exit For
                    End If

                    ' Without an early exit, Iterations ends at MaxIterations.
                    Bg = Bg_damped
                    result.Iterations = iter
                Next

                ' Without convergence the best-residual estimate is used and every downstream
                ' result is still produced; only Converged and ErrorMessage mark the case.
                If Not converged Then
                    Bg = bestBg
                End If
                result.Converged = converged
                If Not converged Then
                    ' The message shows Bg in gauss (×10 000) and the residual in percent.
                    result.ErrorMessage = $"Did not converge after {MaxIterations} iterations (damping={damping:F3}). Best Bg = {Bg * 10000:F0} Gauss, residual = {bestResidual * 100:F2}%."
                End If

                ' These MMF values come from the last pass and were evaluated at the Bg before its
                ' final update, so they can differ slightly from values at the returned Bg.
                result.MMF_Gap = MMF_Gap
                result.MMF_Frontplate = MMF_FP
                result.MMF_Pole = MMF_Pole
                result.MMF_Backplate = MMF_BP
                result.MMF_Total = MMF_Total
                ' |Hm| times the magnet thickness, which equals MMF_Total from the same pass in
                ' magnitude.
                result.MMF_Magnet = Math.Abs(Hm) * (VMTH / 1000)
                ' Ratio of total to gap MMF, showing how much the steel adds; it is 1.15 when the
                ' gap MMF is zero.
                result.EffectiveF = If(MMF_Gap > 0, MMF_Total / MMF_Gap, 1.15)
                ' Secant relative mu B/(μ0H), or InitialMu when B or H is not positive. Frontplate
                ' and pole mu are recomputed after redistribution; BackplateMu keeps this value.
                result.FrontplateMu = If(B_fp > 0 AndAlso H_fp > 0, B_fp / (Mu0 * H_fp), steel.InitialMu)
                result.BackplateMu = If(B_bp > 0 AndAlso H_bp > 0, B_bp / (Mu0 * H_bp), steel.InitialMu)
                result.PoleMu = If(B_pole > 0 AndAlso H_pole > 0, B_pole / (Mu0 * H_pole), steel.InitialMu)

                ' Optional post-loop redistribution
                Select Case input.IterativeMode
                    ' These modes share the damped sub with a mode flag. B_pole, B_fp, B_bp,
                    ' H_pole and H_fp are passed ByRef and overwritten; Bg itself is not changed
                    ' by either sub.
                    Case IterativeMuMode.Current, IterativeMuMode.CurrentBsatClip, IterativeMuMode.BisectionInit,
                         IterativeMuMode.AdaptiveDamping, IterativeMuMode.HIntegrationMMF, IterativeMuMode.DifferentialMu
                        PostRedistributePoleAndFP_Damped(steel, input.IterativeMode, Bg, Ag, VPO, Ag_fp, APOut,
                            A_pole_mm, L_pole_mm, A_fp_mm, L_fp_mm, PgLG, PSTT, PlWT2, SigmaFP,
                            B_pole, B_fp, B_bp, H_pole, H_fp)
                    ' This mode also receives the magnet, and the last pass's MMF_Pole, MMF_FP, Bm
                    ' and Hm as its linear baseline.
                    Case IterativeMuMode.MMFBalanceBgPin
                        PostRedistributePoleAndFP_MMFBalance(steel, magnet, curveAvailable, Bg, Ag, Am, Lg_m, VMTH, VOTL, Br, MuRec,
                            VPO, Ag_fp, APOut, A_pole_mm, L_pole_mm, A_fp_mm, L_fp_mm, PgLG, PSTT, PlWT2, SigmaFP,
                            B_pole, B_fp, B_bp, H_pole, H_fp, MMF_Pole, MMF_FP, Bm, Hm)
                    ' LinearOff leaves the loop's values untouched.
                    Case IterativeMuMode.LinearOff
                End Select

                ' Recomputed from the B and H values the redistribution may have changed.
                result.FrontplateMu = If(B_fp > 0 AndAlso H_fp > 0, B_fp / (Mu0 * H_fp), steel.InitialMu)
                result.PoleMu = If(B_pole > 0 AndAlso H_pole > 0, B_pole / (Mu0 * H_pole), steel.InitialMu)
                ' BackplateFlux can be replaced below by the vent-hole value.
                result.FrontplateFlux = B_fp
                result.BackplateFlux = B_bp
                result.PoleFlux = B_pole
                result.MagnetFluxDensity = Bm
                result.MagnetField = Hm
                ' Bm/(μ0·|Hm|), the load-line slope; it is 0 when Hm is zero.
                result.PermeanceCoefficient = If(Mu0 * Math.Abs(Hm) > 0, Bm / (Mu0 * Math.Abs(Hm)), 0)
                result.SigT = SigT
                result.SigP = SigP
                result.LeakageFactor = SigT

                ' Saturation with routing corrections
                Dim fpDistort As Double = 1 - FPStrayAmplitude * Math.Exp(-VFPTH / FPStrayDecay)
                ' Raw frontplate percentage with no corrections; this value, not the corrected
                ' one, feeds the fringe profile.
                result.FrontplateSaturationRaw = steel.GetSaturationPercent(result.FrontplateFlux)
                Dim fpTPoleCorr As Double = If(input.Geometry = MotorGeometry.TPole, FPRoutingCorrection_TPole, 1.0)
                ' With FPTH 8 on a Standard motor, 0.804 × 0.816 ≈ 0.656 of the frontplate flux is
                ' looked up.
                result.FrontplateSaturation = steel.GetSaturationPercent(result.FrontplateFlux * FPRoutingCorrection * fpDistort * fpTPoleCorr)
                ' Looks up 0.755 × B_bp. For Standard geometry the percentage is then multiplied
                ' by ComputeC_BPSat, about 0.896 for pole 25, FP 8, BP 8 mm.
                result.BackplateSaturation = steel.GetSaturationPercent(result.BackplateFlux * BPRoutingCorrection)
                If input.Geometry = MotorGeometry.Standard Then
                    result.BackplateSaturation = result.BackplateSaturation * ComputeC_BPSat(VPPOD, VFPTH, VBPTH)
                End If
                ' Pole saturation gets no correction.
                result.PoleSaturation = steel.GetSaturationPercent(result.PoleFlux)

                ' Vent holes reduce the effective backplate thickness around the pole
                If input.NVentHoles > 0 AndAlso input.VentHoleDiam > 0 Then
                    ' Vent holes are modelled as a ring 0.5 mm outside the pole, as wide as one
                    ' hole, and the hole volume over the ring area is taken off the thickness.
                    ' Pole 25 with four 5 mm holes and BP 8 gives a 13–18 mm ring of ≈ 486.9 mm²
                    ' and 6.71 mm effective thickness.
                    Dim ventD As Double = input.VentHoleDiam
                    Dim ventR_in As Double = VPPOD / 2 + 0.5
                    Dim ventR_out As Double = ventR_in + ventD
                    Dim ventRingArea As Double = Pi * (ventR_out * ventR_out - ventR_in * ventR_in)
                    If ventRingArea > 0 Then
                        Dim ventFraction As Double = input.NVentHoles * Pi * (ventD / 2) ^ 2 * VBPTH / ventRingArea
                        Dim bpEffTh As Double = VBPTH - ventFraction
                        ' The 0.05 mm floor keeps the area and flux density finite.
                        If bpEffTh < 0.05 Then
                            bpEffTh = 0.05
                        End If
                        Dim ventR_m As Double = ventR_in / 1000
                        Dim bpEffTh_m As Double = bpEffTh / 1000
                        ' Total flux through a cylinder at the ring's inner radius. It overwrites
                        ' BackplateFlux and BackplateSaturation through the same correction chain,
                        ' and the result is also stored as VentHoleSaturation.
                        Dim ventArea As Double = 2 * Pi * ventR_m * bpEffTh_m
                        Dim ventFlux As Double = Bg * Ag * SigT
                        Dim ventB As Double = If(ventArea > 0, ventFlux / ventArea, 0)
                        result.BackplateFlux = ventB
                        result.BackplateSaturation = steel.GetSaturationPercent(ventB * BPRoutingCorrection)
                        If input.Geometry = MotorGeometry.Standard Then
                            result.BackplateSaturation = result.BackplateSaturation * ComputeC_BPSat(VPPOD, VFPTH, VBPTH)
                        End If
                        result.VentHoleSaturation = result.BackplateSaturation
                    End If
                End If

                ' Total magnet flux in Wb at the final Bg, the same phi_total form as in the loop.
                result.TotalFlux = Bg * Ag * SigT

                ' Minimum backplate thickness at 80% of Bsat
                Dim satB As Double = steel.Bsat * 0.8
                ' Thickness that would hold the total flux at 80 % of Bsat, spread over the
                ' circumference at the mean of backplate OD and pole diameter. It is skipped when
                ' Bsat ≤ 0.
                If satB > 0 Then
                    Dim minBpArea As Double = Bg * Ag * SigT / satB
                    result.MinimumBackplateThickness = minBpArea / (Pi * (VBPTDH + VPPOD) / 2 / 1000) * 1000
                End If

                ' Saturation from BH-curve thresholds
                Dim mu_i As Double = steel.InitialMu
                ' Three thresholds on secant mu, found by bisection: 90 % and 50 % of initial mu,
                ' and a relative mu of 50. They set the 0–150 % curve-based scale.
                Dim B_linLimit As Double = FindBForSteelMu(steel, 0.9 * mu_i, mu_i)
                Dim B_knee As Double = FindBForSteelMu(steel, 0.5 * mu_i, mu_i)
                Dim B_hardSat As Double = FindBForSteelMu(steel, 50, mu_i)
                result.FrontplateSat_Curve = CurveSatFromThresholds(result.FrontplateFlux, B_linLimit, B_knee, B_hardSat)
                result.PoleSat_Curve = CurveSatFromThresholds(result.PoleFlux, B_linLimit, B_knee, B_hardSat)
                result.BackplateSat_Curve = CurveSatFromThresholds(result.BackplateFlux, B_linLimit, B_knee, B_hardSat)

                ' Magnet weight (density in oz/mm3)
                Dim density As Double = 0.0001759
                ' The starting density applies to any category not listed; oz/mm³ times mm³ times
                ' 28.3495 g/oz gives grams.
                Select Case magnet.Category
                    Case "NdFeB"
                        density = 0.0002656
                    Case "SmCo"
                        density = 0.000294
                    Case "Alnico"
                        density = 0.000258
                End Select
                ' Uses the full annulus between magnet OD and ID, not the trimmed PgBI area.
                result.MagnetWeight = density * 28.3495 * Pi / 4 * (VPTDM ^ 2 - VPTIM ^ 2) * VMTH
                ' Stored in gauss, while the B curve below still receives Bg in tesla.
                result.GapFluxDensity = Bg * 10000

                ' The profile is built before the Standard correction, so it and the coil integral
                ' use uncorrected Bg; the integral is corrected separately next.
                CalculateBLCurve(result, input, Bg, VFPTH)

                If input.Geometry = MotorGeometry.Standard Then
                    ' Pole 25, FP 8, BP 8 mm gives C_Bg ≈ 0.987 and C_IntB ≈ 1.021.
                    Dim C_Bg As Double = ComputeC_Bg(VPPOD, VFPTH, VBPTH)
                    Dim C_IntB As Double = ComputeC_IntB(VPPOD, VFPTH, VBPTH)
                    result.GapFluxDensity = result.GapFluxDensity * C_Bg
                    result.IntegratedCoilB = result.IntegratedCoilB * C_IntB
                End If

                ' Uses the net pole area VPO and the magnet thickness in metres. These inputs are
                ' stored next so RecomputeLe can rerun with another turn count.
                CalculateLe(result, input, VPO, Lg_m, VMTH / 1000, MuRec)
                result.A_pole_m2 = VPO
                result.Lg_m = Lg_m
                result.Lm_m = VMTH / 1000
                result.MuRec = MuRec
                result.WindingHeight = input.WindingHeight

            Catch ex As Exception
                ' Any results written before the exception stay in the object.
                result.ErrorMessage = $"Calculation error: {ex.Message}"
                result.Converged = False
            End Try

            Return result
        End Function

        ' ============================================================================
        ' ITERATIVE POLE/FP REDISTRIBUTION (Post-Loop)
        ' ============================================================================
        ' After the forward loop, the pole and frontplate B values are re-evaluated
        ' on the steel B-H curve.  Each iteration updates mu from the current B/H,
        ' recomputes the leakage factors and expected B values, and applies a damped
        ' update.
        '   - Current          : point mu
        '   - CurrentBsatClip  : point mu, expected B clipped to Bsat
        '   - BisectionInit    : start halfway between the op point and Bsat
        '   - AdaptiveDamping  : damping shrinks on oscillation, 32 iterations
        '   - HIntegrationMMF  : mu averaged over a B range
        '   - DifferentialMu   : slope of the B-H curve
        ' ============================================================================

        Private Shared Sub PostRedistributePoleAndFP_Damped(
            steelMaterial As Object,
            mode As IterativeMuMode,
            Bg_T As Double,
            Ag_m2 As Double,
            A_pole As Double,
            A_fp As Double,
            A_bp As Double,
            A_pole_mm As Double,
            L_pole_mm As Double,
            A_fp_mm As Double,
            L_fp_mm As Double,
            Pg As Double,
            P_inner_leak_mm As Double,
            P_outer_leak_mm As Double,
            ppex_factor As Double,
            ByRef B_pole As Double,
            ByRef B_fp As Double,
            ByRef B_bp As Double,
            ByRef H_pole As Double,
            ByRef H_fp As Double
        )
            ' Refines pole and frontplate B from steel mu. The series permeance of pole, gap and
            ' frontplate sets the leakage factors, the fixed gap flux gives expected B values, and
            ' B moves toward them with damping. The mode flags pick the mu rule and extras.
            Dim bsatClip As Boolean = (mode = IterativeMuMode.CurrentBsatClip)
            Dim bisectionInit As Boolean = (mode = IterativeMuMode.BisectionInit)
            Dim adaptiveDamping As Boolean = (mode = IterativeMuMode.AdaptiveDamping)
            Dim hIntegrationMMF As Boolean = (mode = IterativeMuMode.HIntegrationMMF)
            Dim differentialMu As Boolean = (mode = IterativeMuMode.DifferentialMu)

            ' steelMaterial is typed Object, so Bsat, GetH and InitialMu resolve late-bound at run
            ' time; a missing member throws into Calculate's Catch.
            Dim steelBsat As Double = CDbl(steelMaterial.Bsat)
            ' A non-positive Bsat is replaced by 2.0 T so BisectionInit and the clip have a
            ' ceiling.
            If steelBsat <= 0 Then steelBsat = 2.0

            ' Flux Partition
            Dim flux_total As Double = Bg_T * Ag_m2

            ' Iteration state
            Dim B_pole_prev As Double = B_pole
            Dim B_fp_prev As Double = B_fp
            ' BisectionInit starts halfway to Bsat: a pole at 1.2 T with Bsat 2.0 starts at 1.6 T.
            If bisectionInit Then
                B_pole_prev = (B_pole + steelBsat) / 2.0
                B_fp_prev = (B_fp + steelBsat) / 2.0
            End If
            ' H at the starting point, needed by the point-mu rule on the first pass.
            Dim H_pole_prev As Double = steelMaterial.GetH(B_pole_prev)
            Dim H_fp_prev As Double = steelMaterial.GetH(B_fp_prev)

            ' Damping parameters
            Dim damping As Double = InitialDamping
            Dim minDamp As Double = MinDamping
            ' AdaptiveDamping allows 32 passes; the other modes get 8 with damping fixed at 0.5.
            Dim maxIter As Integer = If(adaptiveDamping, 32, 8)

            ' Track previous delta signs for oscillation detection
            Dim prev_delta_pole As Double = 0.0
            Dim prev_delta_fp As Double = 0.0

            ' Ends early when both steps are under 0.001 T; otherwise the last values stand.
            For iter As Integer = 1 To maxIter
                ' Use H integration, differential mu, or point mu
                Dim mu_pole_iter As Double
                Dim mu_fp_iter As Double
                ' HIntegrationMMF averages mu around B and DifferentialMu uses the curve slope.
                ' Current, CurrentBsatClip, BisectionInit and AdaptiveDamping use secant mu.
                If hIntegrationMMF Then
                    mu_pole_iter = ComputeMu_HIntegration(steelMaterial, B_pole_prev, L_pole_mm)
                    mu_fp_iter = ComputeMu_HIntegration(steelMaterial, B_fp_prev, L_fp_mm)
                ElseIf differentialMu Then
                    mu_pole_iter = ComputeMu_Differential(steelMaterial, B_pole_prev)
                    mu_fp_iter = ComputeMu_Differential(steelMaterial, B_fp_prev)
                Else
                    mu_pole_iter = ComputeMu_Point(steelMaterial, B_pole_prev, H_pole_prev)
                    mu_fp_iter = ComputeMu_Point(steelMaterial, B_fp_prev, H_fp_prev)
                End If

                ' Floor mu at 1.0 before reluctance calc
                If mu_pole_iter < 1.0 Then mu_pole_iter = 1.0
                ' The floor of 1 keeps steel permeance at least air-like and every divisor below
                ' positive.
                If mu_fp_iter < 1.0 Then mu_fp_iter = 1.0
                ' Despite the R names these are permeances μ·A/L in mm, growing with mu; L is
                ' floored at 0.01 mm.
                Dim R_pole_mm As Double = mu_pole_iter * A_pole_mm / Math.Max(L_pole_mm, 0.01)
                Dim R_fp_mm As Double = mu_fp_iter * A_fp_mm / Math.Max(L_fp_mm, 0.01)

                ' Leakage and Saturation Link
                Dim R_total_free_mm As Double = 1.0 / R_pole_mm + 1.0 / Pg + 1.0 / R_fp_mm
                ' Pole, gap and frontplate in series: 1000, 653.5 and 2000 give 1/(0.001 + 0.00153
                ' + 0.0005) ≈ 330. Lower steel mu lowers this and raises both leakage factors.
                Dim P_parallel_mm As Double = 1.0 / R_total_free_mm
                ' Same form as SigP and SigT in Calculate, with the series permeance in place of
                ' the gap permeance alone.
                Dim sigma_in As Double = (P_parallel_mm + P_inner_leak_mm) / P_parallel_mm
                Dim sigma_total As Double = (P_parallel_mm + P_inner_leak_mm + P_outer_leak_mm) / P_parallel_mm * ppex_factor
                ' flux_total is the gap flux Bg·Ag, scaled up by the leakage factor and spread
                ' over each area; zero areas give 0.
                Dim expected_B_pole As Double = If(A_pole > 0, flux_total * sigma_in / A_pole, 0)
                Dim expected_B_fp As Double = If(A_fp > 0, flux_total * sigma_in / A_fp, 0)
                Dim expected_B_bp As Double = If(A_bp > 0, flux_total * sigma_total / A_bp, 0)

                ' Bsat clipping (CurrentBsatClip mode): cap expected B at steel Bsat
                If bsatClip Then
                    ' Clipping to Bsat happens only in CurrentBsatClip mode.
                    If expected_B_pole > steelBsat Then expected_B_pole = steelBsat
                    If expected_B_fp > steelBsat Then expected_B_fp = steelBsat
                    If expected_B_bp > steelBsat Then expected_B_bp = steelBsat
                End If

                ' B-H Redistribution with Damping
                Dim delta_pole As Double = expected_B_pole - B_pole_prev
                Dim delta_fp As Double = expected_B_fp - B_fp_prev

                ' Adaptive damping (only in AdaptiveDamping mode): shrink on oscillation
                If adaptiveDamping AndAlso iter > 2 Then
                    ' A flip on either path shrinks the one shared damping value, so flips on both
                    ' give 0.7² = 0.49×.
                    If prev_delta_pole <> 0 AndAlso Math.Sign(delta_pole) <> Math.Sign(prev_delta_pole) Then damping = Math.Max(damping * 0.7, minDamp)
                    If prev_delta_fp <> 0 AndAlso Math.Sign(delta_fp) <> Math.Sign(prev_delta_fp) Then damping = Math.Max(damping * 0.7, minDamp)
                End If
                prev_delta_pole = delta_pole
                prev_delta_fp = delta_fp

                ' Pole and frontplate move by the damping fraction, while backplate B takes its
                ' expected value directly.
                B_pole_prev += damping * delta_pole
                B_fp_prev += damping * delta_fp
                B_bp = expected_B_bp

                ' H is refreshed for the next point-mu evaluation and for the output.
                H_pole_prev = steelMaterial.GetH(B_pole_prev)
                H_fp_prev = steelMaterial.GetH(B_fp_prev)

                If Math.Abs(delta_pole) < 0.001 AndAlso Math.Abs(delta_fp) < 0.001 Then Exit For
            Next

            ' Final values go back to Calculate through the ByRef parameters.
            B_pole = B_pole_prev
            B_fp = B_fp_prev
            H_pole = H_pole_prev
            H_fp = H_fp_prev
        End Sub

        ' ============================================================================
        ' MMF-BALANCE REDISTRIBUTION (Post-Loop)
        ' ============================================================================
        ' Each iteration computes the expected pole/FP/BP B values from the current
        ' mu, looks up their H on the steel curve and compares the resulting pole and
        ' frontplate MMF with the linear baseline.  The MMF difference shifts the
        ' magnet field:
        '   Hm = Hm_lin - (MMF_pole - MMF_pole_lin + MMF_fp - MMF_fp_lin) / Lm
        ' floored at -Hc_Am.  B_m from the magnet curve (or the linear recoil line)
        ' scales the expected B values by B_m / Bm_lin, and the pole/FP values take
        ' a damped step toward them.
        ' ============================================================================
        Private Shared Sub PostRedistributePoleAndFP_MMFBalance(
            steelMaterial As Object,
            magnetMaterial As Object,
            curveAvailable As Boolean,
            Bg_T As Double,
            Ag_m2 As Double,
            Am_m2 As Double,
            Lg_m As Double,
            VMGTH As Double,
            OpTemp As Double,
            Br_T As Double,
            MuRec As Double,
            A_pole As Double,
            A_fp As Double,
            A_bp As Double,
            A_pole_mm As Double,
            L_pole_mm As Double,
            A_fp_mm As Double,
            L_fp_mm As Double,
            Pg As Double,
            P_inner_leak_mm As Double,
            P_outer_leak_mm As Double,
            ppex_factor As Double,
            ByRef B_pole As Double,
            ByRef B_fp As Double,
            ByRef B_bp As Double,
            ByRef H_pole As Double,
            ByRef H_fp As Double,
            MMF_pole_lin As Double,
            MMF_fp_lin As Double,
            Bm_lin As Double,
            Hm_lin As Double
        )
            ' steelMaterial and magnetMaterial are typed Object, so their members resolve
            ' late-bound at run time.
            Dim steelBsat As Double = CDbl(steelMaterial.Bsat)

            ' Gap flux is held fixed; only its split into the steel paths changes, and Bg in
            ' Calculate stays as the loop left it.
            Dim flux_total As Double = Bg_T * Ag_m2    ' phi_tot = Bg * Ag (Wb), constant throughout
            Dim Lm_m As Double = VMGTH / 1000.0        ' magnet total length in m

            ' Starts from the loop's values, with no bisection start.
            Dim B_pole_prev As Double = B_pole
            Dim B_fp_prev As Double = B_fp
            Dim H_pole_prev As Double = H_pole
            Dim H_fp_prev As Double = H_fp

            ' A fixed half-step over at most 16 passes.
            Dim MMF_damping As Double = 1.0 / 2.0  ' Moderate damping

            For iter As Integer = 1 To 16

                ' This variant always uses secant mu.
                Dim mu_pole_iter As Double = ComputeMu_Point(steelMaterial, B_pole_prev, H_pole_prev)
                Dim mu_fp_iter As Double = ComputeMu_Point(steelMaterial, B_fp_prev, H_fp_prev)
                If mu_pole_iter < 1.0 Then mu_pole_iter = 1.0
                If mu_fp_iter < 1.0 Then mu_fp_iter = 1.0

                ' Same series permeance and leakage factors as the damped variant.
                Dim R_pole_mm As Double = mu_pole_iter * A_pole_mm / Math.Max(L_pole_mm, 0.01)
                Dim R_fp_mm As Double = mu_fp_iter * A_fp_mm / Math.Max(L_fp_mm, 0.01)

                Dim R_total_free_mm As Double = 1.0 / R_pole_mm + 1.0 / Pg + 1.0 / R_fp_mm
                Dim P_parallel_mm As Double = 1.0 / R_total_free_mm
                Dim sigma_in As Double = (P_parallel_mm + P_inner_leak_mm) / P_parallel_mm
                Dim sigma_total As Double = (P_parallel_mm + P_inner_leak_mm + P_outer_leak_mm) / P_parallel_mm * ppex_factor

                Dim expected_B_pole As Double = If(A_pole > 0, flux_total * sigma_in / A_pole, 0)
                Dim expected_B_fp As Double = If(A_fp > 0, flux_total * sigma_in / A_fp, 0)
                Dim expected_B_bp As Double = If(A_bp > 0, flux_total * sigma_total / A_bp, 0)

                ' Pole and FP MMF from the steel curve
                Dim H_pole_exp As Double = steelMaterial.GetH(expected_B_pole)
                ' MMF at the expected, undamped B, compared with the loop's pole and frontplate
                ' MMF.
                Dim H_fp_exp As Double = steelMaterial.GetH(expected_B_fp)
                Dim MMF_pole_cur As Double = H_pole_exp * (L_pole_mm / 1000.0)
                Dim MMF_fp_cur As Double = H_fp_exp * (L_fp_mm / 1000.0)
                ' The extra steel MMF the magnet must supply beyond the baseline.
                Dim deltaMMF As Double = MMF_pole_cur - MMF_pole_lin + (MMF_fp_cur - MMF_fp_lin)

                ' Shifted magnet field, floored at -Hc
                Dim Hm_cur As Double = Hm_lin - deltaMMF / Lm_m
                ' Hm_lin −150 000 A/m, deltaMMF 300 A·t and Lm 0.02 m give −165 000 A/m. The
                ' result is floored at −Hc_Am only when Hc_Am > 0.
                Dim Hc_Am As Double = CDbl(magnetMaterial.Hc_Am)
                If Hc_Am > 0 Then
                    Dim Hm_min As Double = -Hc_Am * 1.0
                    If Hm_cur < Hm_min Then Hm_cur = Hm_min
                End If

                Dim Bm_curve As Double
                ' Same curve-or-line choice and negative clamp as the main loop.
                If curveAvailable Then
                    Bm_curve = GetMagnetBmAtH(magnetMaterial, Hm_cur, OpTemp, Br_T, MuRec)
                Else
                    Bm_curve = Br_T + Mu0 * MuRec * Hm_cur
                End If
                If Bm_curve < 0 Then Bm_curve = 0

                ' Ratio of the new to the baseline magnet B, or 1 when the baseline is ≤ 0.001 T.
                ' Bm 0.27 against 0.30 scales every target by 0.9.
                Dim bmRatio As Double = If(Bm_lin > 0.001, Bm_curve / Bm_lin, 1.0)
                Dim target_B_pole As Double = expected_B_pole * bmRatio
                Dim target_B_fp As Double = expected_B_fp * bmRatio
                Dim target_B_bp As Double = expected_B_bp * bmRatio

                ' Damped update on the radial paths
                Dim delta_pole_vs_prev As Double = target_B_pole - B_pole_prev
                Dim delta_fp_vs_prev As Double = target_B_fp - B_fp_prev
                ' Pole and frontplate take a half step toward their targets; the backplate takes
                ' its target directly.
                B_pole_prev += MMF_damping * delta_pole_vs_prev
                B_fp_prev += MMF_damping * delta_fp_vs_prev
                B_bp = target_B_bp

                ' Radial B's pinned to their material B-H curves.
                H_pole_prev = steelMaterial.GetH(B_pole_prev)
                H_fp_prev = steelMaterial.GetH(B_fp_prev)
                ' Same 0.001 T exit rule on both steps as the damped variant.
                If Math.Abs(delta_pole_vs_prev) < 0.001 AndAlso Math.Abs(delta_fp_vs_prev) < 0.001 Then Exit For
            Next

            B_pole = B_pole_prev
            B_fp = B_fp_prev
            H_pole = H_pole_prev
            H_fp = H_fp_prev
        End Sub

        ''' <summary>
        ''' Secant relative mu B/(μ0H), falling back to InitialMu when B ≤ 0.05 T or H ≤ 0. 1.5 T at
        ''' 2000 A/m gives ≈ 597.
        ''' </summary>
        Private Shared Function ComputeMu_Point(steelMaterial As Object, B As Double, H As Double) As Double
            If B > MinDamping AndAlso H > 0 Then
                Return B / (Mu0 * H)
            Else
                Return steelMaterial.InitialMu
            End If
        End Function

        ' ============================================================================
        ' HELPER: COMPUTE MU THROUGH H INTEGRATION
        ' ============================================================================
        ' Samples the B-H curve at 5 points from 0.9*B to 1.1*B and returns the
        ' harmonic mean of mu = B / (Mu0 * H).
        ' ============================================================================
        Private Shared Function ComputeMu_HIntegration(steelMaterial As Object, B As Double, L_mm As Double) As Double
            ' Samples 0.9, 0.95, 1.0, 1.05 and 1.1 × B. The harmonic mean favours the low-mu
            ' points, as reluctances in series do: mu values of 800 and 400 average to ≈ 533.
            If B <= MinDamping Then Return steelMaterial.InitialMu
            Dim B0 As Double = B * 0.9, B1 As Double = B * 1.1
            Dim sumInv As Double = 0, nValid As Integer = 0
            For p As Integer = 0 To 4
                Dim Bp As Double = B0 + (B1 - B0) * p / 4.0
                ' Points with non-positive B or H are skipped, and each mu is floored at 1.
                If Bp <= 0 Then Continue For
                Dim Hp As Double = steelMaterial.GetH(Bp)
                If Hp <= 0 Then Continue For
                Dim mu As Double = Bp / (Mu0 * Hp)
                If mu < 1 Then mu = 1
                sumInv += 1.0 / mu : nValid += 1
            Next
            ' With no valid samples the result is InitialMu.
            If nValid = 0 Then Return steelMaterial.InitialMu
            Dim avgInv As Double = sumInv / nValid
            If avgInv <= 0 Then Return steelMaterial.InitialMu
            Return 1.0 / avgInv
        End Function

        ' Differential point mu: slope of the B-H curve at the current B.
        ' Result falls back to mu_i if the H difference is <= 0.
        Private Shared Function ComputeMu_Differential(steelMaterial As Object, B As Double) As Double
            ' Central difference over 0.02 T. At B = 1.5, H is read at 1.49 and 1.51, and a ΔH of
            ' 200 A/m gives mu ≈ 79.6.
            If B <= MinDamping Then
                Return steelMaterial.InitialMu
            End If

            Dim stepSize As Double = 0.02 ' Finite difference step in B (teslas)

            ' Compute H values on either side of current B
            Dim B_prev As Double = Math.Max(B - stepSize / 2, 0.001)
            ' B_prev is floored at 0.001 T; for any B above 0.05 T the floor is never reached.
            Dim B_next As Double = B + stepSize / 2
            Dim H_prev As Double = steelMaterial.GetH(B_prev)
            Dim H_next As Double = steelMaterial.GetH(B_next)
            Dim deltaH As Double = H_next - H_prev

            ' H that does not rise across the step returns InitialMu.
            If deltaH <= 0 Then Return steelMaterial.InitialMu

            ' mu_diff = stepSize / (Mu0 * deltaH)
            Return stepSize / (Mu0 * deltaH)
        End Function

        ' ============================================================================
        ' GET MAGNET BR AT OPERATING TEMPERATURE
        ' ============================================================================
        ' Falls back to Br_Tesla if the per-temperature value is not available.
        Private Shared Function GetMagnetBrAtTemp(magnetMaterial As Object, temp As Double) As Double
            Try
                ' Reflection looks for a public GetBrAtTemp(Double). Any exception, a missing
                ' method or a non-positive value falls through to the late-bound Br_Tesla.
                Dim mi As System.Reflection.MethodInfo = magnetMaterial.GetType().GetMethod("GetBrAtTemp", {GetType(Double)})
                If mi IsNot Nothing Then
                    Dim val As Double = CDbl(mi.Invoke(magnetMaterial, {temp}))
                    If val > 0 Then Return val
                End If
            Catch
            End Try
            Return magnetMaterial.Br_Tesla
        End Function

        Private Shared Function MagnetCurveIsAvailable(magnetMaterial As Object, temp As Double) As Boolean
            Try
                Dim mi As System.Reflection.MethodInfo = magnetMaterial.GetType().GetMethod(
                    "GetBAtH", {GetType(Double), GetType(Double)})
                If mi Is Nothing Then Return False
                ' The curve counts as usable only when GetBAtH(100 A/m, temp) returns a positive
                ' value; a missing method or any exception selects the linear recoil line.
                Return CDbl(mi.Invoke(magnetMaterial, {100.0, temp})) > 0
            Catch
                Return False
            End Try
        End Function

        ' ============================================================================
        ' GET MAGNET BM AT DEMAGNETIZED H
        ' ============================================================================
        ' Uses the magnet B-H curve to get B_m at |H_m|; falls back to the linear
        ' recoil line B_m = Br + Mu0 * mu_rec * H_m.
        Private Shared Function GetMagnetBmAtH(magnetMaterial As Object, Hm As Double, temp As Double, Br_T As Double, MuRec As Double) As Double
            ' The curve is indexed by the magnitude of the demagnetizing field. A non-positive
            ' result or a failure uses the signed linear line, which can go negative; callers
            ' clamp it at 0.
            Dim Hm_abs As Double = Math.Abs(Hm)
            Dim Bm As Double

            ' Try B-H curve first
            Try
                Dim mi As System.Reflection.MethodInfo = magnetMaterial.GetType().GetMethod("GetBAtH", {GetType(Double), GetType(Double)})
                If mi IsNot Nothing Then
                    Bm = CDbl(mi.Invoke(magnetMaterial, {Hm_abs, temp}))
                    If Bm > 0 Then Return Bm
                End If
            Catch
            End Try

            ' Fallback: linear extrapolation from (0, Br) with slope mu_rec
            Bm = Br_T + Mu0 * MuRec * Hm
            Return Bm
        End Function

        ' Binary search for the B where the point mu crosses targetMu.
        Private Shared Function FindBForSteelMu(steelMaterial As Object, targetMu As Double, fallbackMu As Double) As Double
            ' Bisection on 0.5–2.6 T, assuming mu falls as B rises; 30 halvings narrow the
            ' interval to about 2×10⁻⁹ T. If mu stays above the target everywhere the result nears
            ' 2.6, and if below everywhere it nears 0.5.
            Dim lo As Double = 0.5, hi As Double = 2.6
            For it As Integer = 1 To 30
                Dim mid As Double = (lo + hi) / 2.0
                Dim H As Double = steelMaterial.GetH(mid)
                ' A non-positive H treats mu as fallbackMu at that point.
                Dim mu_pt As Double = If(H > 0, mid / (Mu0 * H), fallbackMu)
                If mu_pt > targetMu Then lo = mid Else hi = mid
            Next
            Return (lo + hi) / 2.0
        End Function

        ' Per-component saturation percentage from BH curve thresholds.
        Private Shared Function CurveSatFromThresholds(B As Double, B_LinearLimit As Double, B_KneeStart As Double, B_HardSat As Double) As Double
            ' Piecewise linear scale: 0–33 % up to the linear limit, 33–67 % to the knee, 67–100 %
            ' to hard saturation, then 100 + 50 × relative excess capped at 150. With knee 1.4 and
            ' hard 1.8, B 1.6 gives 83.5 % and B 2.16 gives 110 %.
            If B <= 0 Then Return 0.0
            If B < B_LinearLimit Then
                ' The 0.01 divisor floors keep the scale finite when thresholds coincide or
                ' invert.
                Return 33.0 * B / Math.Max(B_LinearLimit, 0.01)
            ElseIf B < B_KneeStart Then
                Return 33.0 + 34.0 * (B - B_LinearLimit) / Math.Max(B_KneeStart - B_LinearLimit, 0.01)
            ElseIf B < B_HardSat Then
                Return 67.0 + 33.0 * (B - B_KneeStart) / Math.Max(B_HardSat - B_KneeStart, 0.01)
            Else
                Dim excess As Double = (B - B_HardSat) / Math.Max(B_HardSat, 0.01)
                Return Math.Min(100.0 + 50.0 * excess, 150.0)
            End If
        End Function

        ' ============================================================================
        ' GEOMETRIC CORRECTION FACTORS
        ' ============================================================================
        '   c = C0 + C1*ppod + C2*fpth + C3*bpth
        ' ============================================================================
        Private Shared Function ComputeC_Bg(ppod_mm As Double, fpth_mm As Double, bpth_mm As Double) As Double
            ' Inputs in mm; see the worked values where Calculate applies these factors.
            Return Bg_C0 + Bg_C1 * ppod_mm + Bg_C2 * fpth_mm + Bg_C3 * bpth_mm
        End Function

        Private Shared Function ComputeC_IntB(ppod_mm As Double, fpth_mm As Double, bpth_mm As Double) As Double
            Return IntB_C0 + IntB_C1 * ppod_mm + IntB_C2 * fpth_mm + IntB_C3 * bpth_mm
        End Function

        Private Shared Function ComputeC_BPSat(ppod_mm As Double, fpth_mm As Double, bpth_mm As Double) As Double
            Return BPSat_C0 + BPSat_C1 * ppod_mm + BPSat_C2 * fpth_mm + BPSat_C3 * bpth_mm
        End Function

        ' ============================================================================
        ' BL CURVE CALCULATION
        ' ============================================================================
        ' Uses the fringe profile data when loaded, otherwise an approximation.
        ' ============================================================================
        Private Shared Sub CalculateBLCurve(result As MotorResultBH, input As MotorInputBH, Bg As Double, FPTH_mm As Double)
            ' FringeProfileReader.IsLoaded chooses the profile path, which can still fall back to
            ' the approximation.
            If FringeProfileReader.IsLoaded Then
                CalculateBLCurveFromFringeProfile(result, input, Bg, FPTH_mm)
                Return
            End If
            CalculateBLCurveApproximation(result, input, Bg, FPTH_mm)
        End Sub

        ' ============================================================================
        ' BL CURVE - FRINGE PROFILE-BASED (Primary Method)
        ' ============================================================================
        Private Shared Sub CalculateBLCurveFromFringeProfile(result As MotorResultBH, input As MotorInputBH, Bg As Double, FPTH_mm As Double)
            ' Gap and pole extension normalized by frontplate thickness
            Dim curveLg As Double = result.Lg / FPTH_mm
            ' The extension is normalized by frontplate thickness, and is 0 when FPTH ≤ 0.
            Dim curvePpex As Double = If(FPTH_mm > 0, result.VPPEX / FPTH_mm, 0.0)
            Dim curveBPth As Double = input.BackplateThickness
            ' Coil centre height above the backplate: BP + magnet + half FP, e.g. 8 + 20 + 4 = 32
            ' mm.
            Dim curveVFPCH As Double = curveBPth + input.MagnetThickness + FPTH_mm / 2 ' Coil Center from BP surface in mm
            ' Shaft-to-pole ratio for T-Pole (0.85 by default); 1 otherwise, because
            ' PoleShaftDiameter stays 0.
            Dim curveNormalization As Double = If(result.PoleShaftDiameter > 0 AndAlso result.VPPOD > 0, result.PoleShaftDiameter / result.VPPOD, 1.0)

            ' Get the B vs L curve from FringeProfileReader
            Dim curvePoints = FringeProfileReader.GetBCurve(Bg, FPTH_mm, curveLg, curvePpex,
                result.FrontplateSaturationRaw, result.PoleSaturation, curveBPth, curveVFPCH, curveNormalization, input.MagnetThickness)

            ' An empty point list sends the call to the approximation instead.
            If curvePoints.Count = 0 Then
                ' Profile not available — fall back to approximation
                CalculateBLCurveApproximation(result, input, Bg, FPTH_mm)
                Return
            End If

            ' Convert List(Of Tuple(Of Double, Double)) to arrays
            ReDim result.BCurveX(0 To curvePoints.Count - 1)
            ReDim result.BCurveY(0 To curvePoints.Count - 1)
            ReDim result.BLCurveX(0 To curvePoints.Count - 1)
            ReDim result.BLCurveY(0 To curvePoints.Count - 1)

            For k As Integer = 0 To curvePoints.Count - 1
                result.BCurveX(k) = curvePoints(k).Item1
                result.BCurveY(k) = curvePoints(k).Item2
                ' The BL arrays hold the same values but are separate arrays.
                result.BLCurveX(k) = result.BCurveX(k)
                result.BLCurveY(k) = result.BCurveY(k)
            Next

            ' Calculate Integrated B and Xmax
            CalculateIntegratedBAndXmax_BH(result, input, FPTH_mm)
        End Sub

        ' ============================================================================
        ' BL CURVE - APPROXIMATION (Fallback)
        ' ============================================================================
        Private Shared Sub CalculateBLCurveApproximation(result As MotorResultBH, input As MotorInputBH, Bg As Double, FPTH_mm As Double)
            ' Simplified approximation for when the fringe profile data is not available.

            ' Range: -2.5 * FPTH to +2.5 * FPTH
            Dim VFPTB As Double = FPTH_mm * 2.5 ' outer range of the integration
            ' Samples x from −2.5·FPTH to +2.5·FPTH every 0.1 mm, with x = 0 at the frontplate
            ' centre; FPTH 8 gives −20 to +20 mm in 401 points.
            Dim [STEP] As Double = 0.1 ' in mm
            Dim NUMPTS As Integer = CInt((VFPTB * 2) / [STEP]) + 1
            ' Half the plate thickness marks the boundary between the inner region and the decay
            ' regions.
            Dim VFPCH As Double = FPTH_mm / 2

            ReDim result.BCurveX(0 To NUMPTS - 1)
            ReDim result.BCurveY(0 To NUMPTS - 1)
            ReDim result.BLCurveX(0 To NUMPTS - 1)
            ReDim result.BLCurveY(0 To NUMPTS - 1)

            For k As Integer = 0 To NUMPTS - 1
                Dim L As Double = -VFPTB + k * [STEP]
                result.BCurveX(k) = L
                result.BLCurveX(k) = L
                Dim B_val As Double

                ' Inner region: a parabolic dip from Bg at the centre to 0.9·Bg at the edges.
                If Math.Abs(L) <= VFPCH Then
                    ' Inner region: within half-thickness - slight peak at center
                    Dim innerFactor As Double = 1.0 - 0.1 * (Math.Abs(L) / VFPCH) ^ 2
                    B_val = Bg * innerFactor
                ElseIf L > 0 Then
                    ' Outer region (positive L): exponential decay from the VFPCH boundary
                    Dim outerDist As Double = L - VFPCH
                    ' Front side decays with length 0.4·FPTH, so at FPTH 8, 3.2 mm past the edge
                    ' gives Bg·e⁻¹ ≈ 0.37·Bg.
                    B_val = Bg * Math.Exp(-outerDist / (FPTH_mm * 0.4))
                Else
                    ' Back region (negative L): slightly higher magnitude, slower decay
                    Dim backDist As Double = Math.Abs(L) - VFPCH
                    ' Back side starts at 1.05 × Bg and decays over 0.5·FPTH, so it falls more
                    ' slowly than the front.
                    B_val = Bg * 1.05 * Math.Exp(-backDist / (FPTH_mm * 0.5))
                End If

                result.BCurveY(k) = B_val
                result.BLCurveY(k) = B_val
            Next

            ' Calculate Integrated B and Xmax
            CalculateIntegratedBAndXmax_BH(result, input, FPTH_mm)
        End Sub

        ' ============================================================================
        ' COIL INTEGRAL AND XMAX CALCULATION
        ' ============================================================================
        Private Shared Sub CalculateIntegratedBAndXmax_BH(
            result As MotorResultBH,
            input As MotorInputBH,
            FPTH_mm As Double
        )
            ' Use configured winding height if set, otherwise 1.5 x FP thickness
            Dim windingHeight_mm As Double = If(input.WindingHeight > 0, input.WindingHeight, FPTH_mm * 1.5)
            ' With no winding height set, a plate of 8 mm gives a 12 mm winding. The lambda values
            ' are built on the same BCurveX as the integration, so the two stay aligned by index.
            Dim uniformProfile As Boolean = (input.CoilProfile = CoilProfile.Uniform)

            ' === Step 1: Build current-density profile from config ===
            Dim lambda_values = CoilBLIntegrator.BuildLambda(
                result.BCurveX, input.CoilProfile, windingHeight_mm,
                input.CoilOuterFraction, input.CoilInnerLayers, input.CoilOuterLayers)

            ' === Step 2: Integrate over coil with current profile ===
            Dim blResult = CoilBLIntegrator.Integrate(
                result.BCurveX,
                result.BCurveY,
                lambda_values,
                input.CoilOffset,
                uniformProfile,
                windingHeight_mm)

            ' Calculate later scales this by C_IntB for Standard geometry.
            result.IntegratedCoilB = blResult.IntegratedCoilB
            result.IntegratedBCurveY = blResult.IntegratedBArray
            ' The Xmax values are stored as the integrator returns them.
            result.Xmax82 = blResult.Xmax82
            result.Xmax70 = blResult.Xmax70
        End Sub

        ' ============================================================================
        ' LE - INDUCTANCE AND ITS X DEPENDENCE
        ' ============================================================================
        ' Le_base = Mu0 * n^2 * A_pole / (Lg + Lm / mu_rec)
        ' Le(x) scales Le_base by the overlap of the coil window with the
        ' frontplate thickness at x relative to the overlap at x = 0.
        ' ============================================================================
        Private Shared Sub CalculateLe(result As MotorResultBH, input As MotorInputBH,
                                       A_pole_m2 As Double, Lg_m As Double, Lm_m As Double, MuRec As Double)
            ' Cleared first so an early return leaves Le_H at 0 and no array.
            result.Le_H = 0
            result.LeX_Array = Nothing

            Dim Vn As Double = input.Turns
            ' Non-positive turns, area, gap or recoil mu give no inductance.
            If Vn <= 0 OrElse A_pole_m2 <= 0 OrElse Lg_m <= 0 OrElse MuRec <= 0 Then Return

            ' Magnetic length in m is gap plus magnet thickness over μrec. With 100 turns, a 25 mm
            ' pole (4.91×10⁻⁴ m²), 1 mm gap, 20 mm magnet and μrec 1.05, Le ≈ 0.31 mH.
            Dim leLambda As Double = Lg_m + Lm_m / MuRec
            result.Le_H = Mu0 * Vn ^ 2 * A_pole_m2 / leLambda

            If result.BLCurveX IsNot Nothing AndAlso result.BLCurveX.Length > 0 Then
                Dim halfFPTH As Double = input.FrontplateThickness / 2.0
                ' Uses WindingHeight as given, not the 1.5·FPTH default. When it is 0 the overlap
                ' is 0 and every LeX value equals Le_H.
                Dim coilWidth As Double = input.WindingHeight

                ' Coil window overlap with the frontplate when coil is at 0
                Dim windowOverlap_mm As Double = Math.Max(0.0,
                    Math.Min(coilWidth / 2.0, halfFPTH) - Math.Max(-coilWidth / 2.0, -halfFPTH))

                Dim nPts As Integer = result.BLCurveX.Length
                ' LeX_Array shares its x values and length with BLCurveX.
                ReDim result.LeX_Array(0 To nPts - 1)

                For k As Integer = 0 To nPts - 1
                    ' Coil window overlap [L - W/2, L + W/2] centered at this L
                    Dim L As Double = result.BLCurveX(k)
                    ' Overlap of the coil window [x − W/2, x + W/2] with the plate. With FPTH 8
                    ' and W 12 it is 8 mm at x = 0, and 5 mm at x = 5, scaling Le by 0.625; at x =
                    ' 10 it is 0.
                    Dim windowOverlapAtL As Double = Math.Max(0.0,
                        Math.Min(L + coilWidth / 2.0, halfFPTH) - Math.Max(L - coilWidth / 2.0, -halfFPTH))
                    result.LeX_Array(k) = If(windowOverlap_mm > 0, result.Le_H * windowOverlapAtL / windowOverlap_mm, result.Le_H)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Re-compute Le and its X-dependent distribution for a different turn count.
        ''' Operates on an existing result object; only Le_H and LeX_Array are updated.
        ''' </summary>
        Public Shared Sub RecomputeLe(result As MotorResultBH, turns As Double)
            ' Rebuilds an input from the stored fields, leaving every other input field at its
            ' default. If Calculate ended before storing them, Lg_m is 0, so Le_H stays 0 with no
            ' array.
            If result Is Nothing Then Return
            Dim input As New MotorInputBH()
            input.Turns = turns
            input.FrontplateThickness = result.FPTH
            input.WindingHeight = result.WindingHeight
            CalculateLe(result, input, result.A_pole_m2, result.Lg_m, result.Lm_m, result.MuRec)
        End Sub

        ' ============================================================================
        ' DATABASE MATERIAL ACCESS HELPERS
        ' ============================================================================

        Public Shared Function GetSteelTypes(dbContext As DatabaseContext) As String()
            Try
                ' Any database error is caught and a fixed list is returned, so the caller still
                ' gets steel names.
                Dim materialRepo As New MaterialBHRepository(dbContext)
                Return materialRepo.GetSteelMaterialNames().ToArray()
            Catch
                ' Fallback if database is not available
                Return {"1006 Steel", "1010 Steel", "1018 Steel", "1020 Steel"}
            End Try
        End Function

        Public Shared Function GetMagnetTypes(dbContext As DatabaseContext) As String()
            Try
                ' Same pattern for magnets, with a fixed fallback list.
                Dim materialRepo As New MaterialBHRepository(dbContext)
                Return materialRepo.GetMagnetMaterialNames().ToArray()
            Catch
                ' Fallback if database is not available
                Return {"Ceramic 5", "Ceramic 8", "NdFeB 32 MGOe", "NdFeB 40 MGOe", "Alnico 5"}
            End Try
        End Function

        ' ============================================================================
        ' INPUT / RESULT CLASSES
        ' ============================================================================

        Public Class MotorInputBH
            ' Screen parameters
            Public Geometry As MotorGeometry = MotorGeometry.Standard
            ''' <summary>
            ''' All dimensions are in millimetres.
            ''' </summary>
            Public FrontplateOD As Double
            Public FrontplateID As Double
            Public FrontplateThickness As Double
            Public MagnetOD As Double
            Public MagnetID As Double
            Public MagnetThickness As Double
            Public BackplateOD As Double
            Public BackplateThickness As Double
            ''' <summary>
            ''' Added to the pole MMF length in the main loop; negative values are ignored.
            ''' </summary>
            Public BumpDepth As Double
            Public PoleDiameter As Double
            ''' <summary>
            ''' A value above 0 selects the extended-pole leakage and SigmaFP, and is subtracted
            ''' from the pole length.
            ''' </summary>
            Public PoleExtension As Double
            ''' <summary>
            ''' Bore diameter subtracted from the pole cross-section.
            ''' </summary>
            Public VentHoleID As Double
            ''' <summary>
            ''' A value ≤ 0 falls back to 85 % of PoleDiameter for T-Pole.
            ''' </summary>
            Public TPoleShaftID As Double
            ''' <summary>
            ''' Both NVentHoles and VentHoleDiam must be positive for the vent-hole backplate
            ''' calculation to run.
            ''' </summary>
            Public NVentHoles As Integer = 0
            Public VentHoleDiam As Double = 0

            ' Material selection (from database)
            Public SteelMaterialName As String = "1010 Steel"
            Public MagnetMaterialName As String = "Ceramic 8"

            ' Temperature (Celsius)
            Public OperatingTemp As Double = 20

            ' Winding/coil geometry
            Public WindingHeight As Double  ' mm, height of winding coil
            Public VCID As Double  ' mm, Center yoke ID
            Public CoilProfile As CoilProfile = CoilProfile.Uniform
            ''' <summary>
            ''' Passed straight to the coil integrator.
            ''' </summary>
            Public CoilOffset As Double = 0.0
            ''' <summary>
            ''' Outer fraction and layer counts are used only by BuildLambda.
            ''' </summary>
            Public CoilOuterFraction As Double = 1.0 / 3.0
            Public CoilInnerLayers As Integer = 1
            Public CoilOuterLayers As Integer = 1

            ' Turns for inductance calculation (used only for the Le curve)
            Public Turns As Double

            ' Iterative mu mode
            Public IterativeMode As IterativeMuMode = IterativeMuMode.LinearOff

            ' T-Pole alias
            Public Property TPoleOD As Double
                Get
                    ' TPoleOD has no storage of its own; it reads and writes PoleDiameter.
                    Return PoleDiameter
                End Get
                Set(value As Double)
                    PoleDiameter = value
                End Set
            End Property

            ' Turns the post-loop redistribution on or off.
            Public Property UseIterativeMu As Boolean
                Get
                    Return IterativeMode <> IterativeMuMode.LinearOff
                End Get
                Set(value As Boolean)
                    ' True selects Current; reading returns True for any mode other than
                    ' LinearOff.
                    IterativeMode = If(value, IterativeMuMode.Current, IterativeMuMode.LinearOff)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Plain field bag filled by Calculate; RecomputeLe updates only Le_H and LeX_Array.
        ''' </summary>
        Public Class MotorResultBH
            ' Calculation status
            Public Converged As Boolean = False
            ''' <summary>
            ''' Number of main-loop passes run.
            ''' </summary>
            Public Iterations As Integer = 0
            ''' <summary>
            ''' Empty unless a lookup failed, the loop did not converge or an exception occurred;
            ''' non-convergence still yields full results.
            ''' </summary>
            Public ErrorMessage As String = ""

            ' Gap properties
            Public GapFluxDensity As Double      ' Gauss
            ''' <summary>
            ''' In tesla, while GapFluxDensity is in gauss.
            ''' </summary>
            Public MagnetFluxDensity As Double   ' Tesla
            ''' <summary>
            ''' Negative at a normal operating point, since the magnet drives the circuit.
            ''' </summary>
            Public MagnetField As Double         ' A/m
            Public PermeanceCoefficient As Double

            ' Pole/FP/BP state
            Public FrontplateFlux As Double
            ''' <summary>
            ''' In tesla; replaced by the ring value when vent holes are given.
            ''' </summary>
            Public BackplateFlux As Double
            Public PoleFlux As Double
            Public FrontplateSaturation As Double
            ''' <summary>
            ''' Raw is uncorrected; FrontplateSaturation includes the routing and thickness factors.
            ''' </summary>
            Public FrontplateSaturationRaw As Double
            Public BackplateSaturation As Double
            Public PoleSaturation As Double
            ''' <summary>
            ''' Set only when vent holes are given, otherwise 0.
            ''' </summary>
            Public VentHoleSaturation As Double
            Public FrontplateSat_Curve As Double  ' 0-150%, FP saturation from BH-curve thresholds
            Public PoleSat_Curve As Double       ' 0-150%, Pole saturation from BH-curve thresholds
            Public BackplateSat_Curve As Double  ' 0-150%, BP saturation from BH-curve thresholds

            ' Permeabilities at operating point
            Public FrontplateMu As Double
            Public BackplateMu As Double
            Public PoleMu As Double

            ' MMF values
            Public MMF_Gap As Double
            Public MMF_Frontplate As Double
            Public MMF_Pole As Double
            Public MMF_Backplate As Double
            Public MMF_Total As Double
            Public MMF_Magnet As Double
            Public EffectiveF As Double      ' MMF_Total / MMF_Gap

            ' Geometry results
            Public SigT As Double
            Public SigP As Double
            ''' <summary>
            ''' GapWidth and Lg hold the same value in mm.
            ''' </summary>
            Public GapWidth As Double
            ''' <summary>
            ''' 0 unless T-Pole; it sets the normalization ratio passed to the fringe profile.
            ''' </summary>
            Public PoleShaftDiameter As Double ' Shaft diameter (when T-Pole is active)
            Public Lg As Double
            Public FPTH As Double
            Public VPPEX As Double
            Public VTPOD As Double
            Public VPPOD As Double
            Public GeometryType As String = "Flush"
            Public MagnetWeight As Double      ' grams
            ''' <summary>
            ''' Total magnet flux Bg·Ag·SigT in webers.
            ''' </summary>
            Public TotalFlux As Double         ' Wb
            Public LeakageFactor As Double
            Public MinimumBackplateThickness As Double ' mm

            ' Integration results
            Public IntegratedCoilB As Double        ' Average integrated B under full coil
            Public BCurveX() As Double               ' X values for B curve
            Public BCurveY() As Double               ' Y values for B curve
            Public BLCurveX() As Double              ' Raw X for B-L plot
            ''' <summary>
            ''' Separate copy of the BCurveY values.
            ''' </summary>
            Public BLCurveY() As Double              ' Raw Y for B-L plot (same as BCurveY)
            ''' <summary>
            ''' Filled from the integrator's array.
            ''' </summary>
            Public IntegratedBCurveY() As Double     ' Integrated B for plot
            Public Xmax82 As Double                  ' X value where integration yields 82%
            Public Xmax70 As Double                  ' X value where integration yields 70%

            ' Coil-dependent inductance results
            Public Le_H As Double                    ' Base inductance
            Public LeX_Array() As Double             ' X-dependent inductance array (same X values as BLCurveX)

            ' Material info
            Public SteelMaterialUsed As String
            Public MagnetMaterialUsed As String
            Public Br_Used As Double                 ' Tesla at operating temp
            ''' <summary>
            ''' Calculate sets this before the loop, so it stays True when the call ends at a
            ''' material lookup.
            ''' </summary>
            Public UsingLinearFallback As Boolean = True
            Public OperatingTemp_Used As Double      ' Celsius

            ' Internal values captured for Le calculation
            Public A_pole_m2 As Double               ' Pole area in m²
            ''' <summary>
            ''' Lg_m, Lm_m, MuRec and A_pole_m2 are stored so RecomputeLe can work without the
            ''' original input.
            ''' </summary>
            Public Lg_m As Double                    ' Gap length in m
            Public Lm_m As Double                    ' Magnet length in m
            Public MuRec As Double                   ' Recoil permeability of magnet
            Public WindingHeight As Double           ' mm, winding height from input
        End Class

    End Class
End Namespace
