Imports ZenbeDor.Physics

Namespace Calculations
''' <summary>
''' Turns part dimensions and magnet data from a MotorInput into a MotorResult using a lumped
''' permeance model. Calculate sends standard and T-pole motors to one routine and C-yoke motors to
''' another. Each routine sums partial permeances into leakage factors, finds the magnet operating
''' point and the ideal gap flux density, then divides the total flux by each steel cross-section to
''' get saturation percentages, lowering the gap value where a part runs past the knee. Both
''' routines then pass the final gap density to GenerateBCurve, which builds the axial curve from
''' FringeProfileReader when it is loaded and from a built-in formula otherwise.
''' CalculateIntegratedBAndXmax always runs last, averaging that curve over the coil height and
''' finding the 82% and 70% excursion points. A rejected or failed run returns a MotorResult with
''' IsValid False and ErrorMessage set.
''' </summary>
Public Class MotorCalculator
    ' Precise pi value
    Private Const Pi As Double = 3.141592653589793

    ' Default values for motor calculation
    Private Const DefaultBmax As Double = 20160 ' Maximum flux density in Gauss
    ''' <summary>
    ''' These are copied into MotorInput.Bmax and KneeFluxDensity as defaults; the routines read
    ''' only the input values, so these constants set the starting point for new inputs only.
    ''' </summary>
    Private Const DefaultBknee As Double = 16431 ' Saturation knee in Gauss
    ''' <summary>
    ''' DefaultUr also scales the backplate side of the approximate B-curve directly, so changing it
    ''' alters that curve even when the input's RecoilPermeability differs.
    ''' </summary>
    Private Const DefaultUr As Double = 1.05 ' Recoil permeability
    ''' <summary>
    ''' Used as the default SafetyFactor, which divides the operating point; a larger value gives a
    ''' lower operating point and so a lower magnet flux density Bd.
    ''' </summary>
    Private Const DefaultF As Double = 1.15 ' Overhead adjustment

    ''' <summary>
    ''' Geometry type enumeration for motor configurations
    ''' </summary>
    Public Enum MotorGeometry
        ''' <summary>
        ''' The numeric values matter: Calculate treats 0 and 1 alike and 2 separately, and any
        ''' other integer cast to this enum falls to the error branch.
        ''' </summary>
        Standard = 0
        TPole = 1
        CYoke = 2
    End Enum

    ''' <summary>
    ''' Result class for storing motor calculation outputs
    ''' </summary>
    Public Class MotorResult
        ''' <summary>
        ''' Stays False on every early return and on a caught exception, so callers should check it
        ''' first; numeric fields keep whatever was filled before the failure.
        ''' </summary>
        Public Property IsValid As Boolean = False
        Public Property ErrorMessage As String = ""
        Public Property GeometryType As MotorGeometry = MotorGeometry.Standard

        ' Key output results
        Public Property GapFluxDensity As Double = 0D ' Flux density at the gap in Gauss
        ''' <summary>
        ''' Half of FPID minus PPOD for standard and T-pole, half of BPOD minus FPOD for C-yoke.
        ''' </summary>
        Public Property GapWidth As Double = 0D     ' Width of the gap in mm
        Public Property GapArea As Double = 0D      ' Area of the gap in sq. mm
        Public Property MagnetBL As Double = 0D
        Public Property MagnetWeight As Double = 0D  ' Weight of the magnet in grams
        Public Property MagnetArea As Double = 0D  ' Area of the magnet in sq. mm
        ''' <summary>
        ''' Dimensionless permeance coefficient used in Bd = Br / (1 + Ur / OperatingPoint).
        ''' </summary>
        Public Property OperatingPoint As Double = 0D  ' Operating point on B/H curve

        ' Saturation results
        Public Property FrontplateSaturation As Double = 0D ' How saturated the component is in %
        ''' <summary>
        ''' These and FrontplateSaturation share one scale: percent of Bknee below the knee, 125
        ''' times flux over Bmax between knee and Bmax, and a flat 125 beyond. VentHoleSaturation
        ''' stays 0 unless NVentHoles and VentHoleDiam are both positive.
        ''' </summary>
        Public Property BackplateSaturation As Double = 0D ' How saturated the component is in %
        Public Property PoleSaturation As Double = 0D ' How saturated the component is in %
        Public Property VentHoleSaturation As Double = 0D ' How saturated the component is in %
        Public Property IsSaturated As Boolean = False
        ''' <summary>
        ''' Zero or negative: the final gap density minus the value before thin-part reduction, so
        ''' -200 means the gap lost 200 Gauss.
        ''' </summary>
        Public Property SaturationLoss As Double = 0D   ' Loss in peak magnet strength due to saturation
        ''' <summary>
        ''' Stored as a fraction of the reduced gap density, not multiplied by 100, and carrying the
        ''' same negative sign as SaturationLoss.
        ''' </summary>
        Public Property SaturationLossPercent As Double = 0D ' Relative loss at the gap
        ''' <summary>
        ''' In mm; the steel thickness that would carry TotFlux at exactly Bknee.
        ''' </summary>
        Public Property MinimumBackplateThickness As Double = 0D
        ''' <summary>
        ''' Total permeance divided by gap permeance, so at least 1 while every partial permeance is
        ''' non-negative.
        ''' </summary>
        Public Property SigT As Double = 0D  ' Total leakage flux factor
        Public Property SigP As Double = 0D  ' Pole leakage flux factor

        ' Permeance parts - partial leakage permeances
        Public Property GapPermeance As Double = 0D    ' Gap permeance
        Public Property LogPermeance As Double = 0D
        Public Property PoleEndPermeance As Double = 0D
        Public Property FringePermeance As Double = 0D
        Public Property FrontplateThicknessUsed As Double = 0D
        Public Property FrontplateIdUsed As Double = 0D ' Frontplate ID
        Public Property BackplateThicknessUsed As Double = 0D
        ''' <summary>
        ''' VPPOD, VPPEX, AirGapLength and PoleShaftDiameter are read back by the fringe-profile
        ''' curve; the C-yoke routine sets only AirGapLength and VPPEX, so the others stay 0 there.
        ''' </summary>
        Public Property VPPOD As Double = 0D
        Public Property VentHoleIdUsed As Double = 0D
        ''' <summary>
        ''' Set only for T-pole; otherwise zero, which the fringe-profile curve turns into a pole
        ''' ratio of 1.
        ''' </summary>
        Public Property PoleShaftDiameter As Double = 0D
        Public Property Avg_POD As Double = 0D
        Public Property Avg_PTH As Double = 0D
        ''' <summary>
        ''' Holds S, the summed surface term from the standard routine whose square root divides Pf,
        ''' Pk and Pm; it is not built from the permeances.
        ''' </summary>
        Public Property TotalReluctance As Double = 0D
        Public Property FrontplatePermeance As Double = 0D
        Public Property BottomPermeance As Double = 0D
        Public Property PoleTipPermeance As Double = 0D
        Public Property MagnetPermeance As Double = 0D
        Public Property SideLeakagePermeance As Double = 0D
        Public Property TopLeakagePermeance As Double = 0D
        Public Property PoleLeakagePermeance As Double = 0D
        Public Property FringeLeakagePermeance As Double = 0D
        Public Property MeanMagnetRadius As Double = 0D

        ' Flux values
        Public Property MagnetFluxDensity As Double = 0D
        ''' <summary>
        ''' Ideal gap density before any thin-part reduction; GapFluxDensity holds the reduced
        ''' value.
        ''' </summary>
        Public Property MaxBG As Double = 0D
        ''' <summary>
        ''' Gap density times gap area in cm² times a leakage factor. In the standard path the
        ''' "flux" fields below are this value divided by a steel area, so they are densities in
        ''' Gauss; the C-yoke path stores TotFlux itself in PoleFlux.
        ''' </summary>
        Public Property TotFlux As Double = 0D
        Public Property BottomFlux As Double = 0D
        Public Property PoleFlux As Double = 0D
        Public Property TopPlateFlux As Double = 0D
        ''' <summary>
        ''' Candidate gap densities from the thin-part checks; they keep 100000 when their check did
        ''' not fire.
        ''' </summary>
        Public Property BottomBg As Double = 0D
        Public Property PoleBg As Double = 0D
        Public Property TopPlateBg As Double = 0D

        ' Wall-specific properties for C-Yoke
        Public Property WallFlux As Double = 0D
        ''' <summary>
        ''' Only the C-yoke routine fills these.
        ''' </summary>
        Public Property WallBg As Double = 0D
        Public Property MinWall As Double = 0D

        ' Geometry properties
        Public Property Asymmetry As Double = 0D
        ''' <summary>
        ''' Set by the standard and C-yoke routines; the fringe-profile curve divides it by FPTH to get its
        ''' gap ratio.
        ''' </summary>
        Public Property AirGapLength As Double = 0D    ' Gap length
        Public Property VPPEX As Double = 0D ' Pole extension
        Public Property TaperedPoleOd As Double = 0D ' Tapered pole OD

        ' Integrated B and Xmax properties
        Public Property BCurveX() As Double()
        ''' <summary>
        ''' Tesla, one value per BCurveX position in mm; both arrays always get the same length.
        ''' </summary>
        Public Property BCurveY() As Double()
        ''' <summary>
        ''' Average of BCurveY over the coil-height window centred on the point nearest x = 0.
        ''' </summary>
        Public Property IntegratedCoilB As Double
        ''' <summary>
        ''' Distance in mm from that centre to the nearer side where the windowed average first
        ''' falls below 82% (or 70%) of its peak; a side that never falls that low is ignored, and
        ''' 0 means neither side does.
        ''' </summary>
        Public Property Xmax82 As Double = 0D
        Public Property Xmax70 As Double = 0D

        ' Backward compatibility aliases
        Public Property TotalLeakageFactor As Double
            Get
                ' TotalLeakageFactor and PoleLeakageFactor have no storage of their own; writing
                ' them overwrites SigT and SigP.
                Return SigT
            End Get
            Set(value As Double)
                SigT = value
            End Set
        End Property

        Public Property PoleLeakageFactor As Double
            Get
                Return SigP
            End Get
            Set(value As Double)
                SigP = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Material class containing all the properties needed for motor calculation
    ''' </summary>
    Public Class MagnetMaterial
        Public Property Name As String = ""
        Public Property RemanentFluxDensity As Double = 0D        ' Remanent flux density in Gauss
        Public Property CoerciveForce As Double = 0D        ' Coercive force in Oersted
        Public Property BHmax As Double = 0D     ' Maximum Energy Product
        Public Property RelativePermeability As Double = DefaultUr   ' Recoil permeability
        Public Property Density As Double = 7.5  ' Density in g/cc

        ' Factory methods to create commonly used materials
        Public Shared Function Y30() As MagnetMaterial
            ' Only Name, RemanentFluxDensity, RelativePermeability and Density are set;
            ' CoerciveForce and BHmax stay 0. Each call returns a new instance.
            Return New MagnetMaterial With {
                .Name = "Y30",
                .RemanentFluxDensity = 3900,
                .RelativePermeability = DefaultUr,
                .Density = 4.9
            }
        End Function

        Public Shared Function N35() As MagnetMaterial
            Return New MagnetMaterial With {
                .Name = "N35",
                .RemanentFluxDensity = 11700,
                .RelativePermeability = DefaultUr,
                .Density = 7.5
            }
        End Function
    End Class

    ''' <summary>
    ''' Class for storing motor calculation inputs
    ''' </summary>
    Public Class MotorInput
        ' Diameter properties
        Public Property FPOD As Double = 0D  ' Frontplate Outer Diameter
        Public Property FPID As Double = 0D ' Frontplate ID
        Public Property FrontplateThickness As Double = 0D  ' Frontplate Thickness

        Public Property MGOD As Double = 0D  ' Magnet Outer Diameter
        Public Property MGID As Double = 0D  ' Magnet ID
        Public Property MagnetThickness As Double = 0D  ' Magnet Thickness

        ''' <summary>
        ''' MagOD, MagID and MagThickness read and write the same values as MGOD, MGID and
        ''' MagnetThickness, so setting either name changes both.
        ''' </summary>
        Public Property MagOD As Double
            Get
                Return MGOD
            End Get
            Set(value As Double)
                MGOD = value
            End Set
        End Property

        Public Property MagID As Double
            Get
                Return MGID
            End Get
            Set(value As Double)
                MGID = value
            End Set
        End Property

        Public Property MagThickness As Double
            Get
                Return MagnetThickness
            End Get
            Set(value As Double)
                MagnetThickness = value
            End Set
        End Property

        ' Backplate and bump properties
        Public Property BPOD As Double = 0D  ' Backplate Outer Diameter
        Public Property BackplateThickness As Double = 0D  ' Backplate Thickness
        Public Property BumpDepth As Double = 0D

        ' Pole properties
        Public Property PPOD As Double = 0D  ' Pole Diameter
        ''' <summary>
        ''' Central pole vent diameter, subtracted from the pole cross-section. It is separate from
        ''' NVentHoles and VentHoleDiam, which feed only the backplate vent check.
        ''' </summary>
        Public Property PoleVentHoleID As Double = 0D ' Vent Hole ID
        Public Property PPEX As Double = 0D  ' Pole Extension
        ''' <summary>
        ''' Read only when Geometry is TPole; a zero or negative value there makes the routine use
        ''' 85% of PPOD.
        ''' </summary>
        Public Property TaperedPoleShaftDiameter As Double = 0D  ' Tapered Pole Shaft Diameter

        ' Backward compatibility aliases
        Public Property PoleDiameter As Double
            Get
                Return PPOD
            End Get
            Set(value As Double)
                PPOD = value
            End Set
        End Property

        Public Property PoleExtension As Double
            Get
                Return PPEX
            End Get
            Set(value As Double)
                PPEX = value
            End Set
        End Property

        Public Property VentHoleID As Double
            Get
                Return PoleVentHoleID
            End Get
            Set(value As Double)
                PoleVentHoleID = value
            End Set
        End Property

        ' Material properties
        Public Property RemanentFluxInput As Double = 3900 ' Residual Magnetic Induction
        ''' <summary>
        ''' Copied into Ur; when Ur equals the operating point, Bd comes out at half of Br.
        ''' </summary>
        Public Property RecoilPermeability As Double = DefaultUr ' Recoil permeability
        Public Property SafetyFactor As Double = DefaultF ' Additional overhead

        ' Saturation properties
        Public Property Bmax As Double = DefaultBmax ' Max magnetic strength
        ''' <summary>
        ''' Must stay below Bmax for the middle saturation band to be reachable; with the knee above
        ''' Bmax, any flux past the knee is already past Bmax and rates 125.
        ''' </summary>
        Public Property KneeFluxDensity As Double = DefaultBknee ' Magnetic saturation knee

        ' Geometry and function properties
        Public Property Geometry As MotorGeometry = MotorGeometry.Standard
        ''' <summary>
        ''' NVentHoles and VentHoleDiam must both be positive for VentHoleSaturation to be computed.
        ''' </summary>
        Public Property NVentHoles As Integer = 0
        Public Property VentHoleDiam As Double = 0D
        Public Property WireLength As Double = 0D
        ''' <summary>
        ''' Coil height for the windowed average; zero or negative falls back to 1.5 ×
        ''' FrontplateThickness.
        ''' </summary>
        Public Property WindingHeight As Double = 0D
        Public Property VCID As Double = 0D
    End Class

    ''' <summary>
    ''' Main calculation method
    ''' </summary>
    Public Function Calculate(input As MotorInput) As MotorResult
        ' Standard and T-pole share one routine, which branches internally on input.Geometry.
        Select Case input.Geometry
            Case MotorGeometry.Standard, MotorGeometry.TPole
                Return Motor_Calc_Standard(input)
            Case MotorGeometry.CYoke
                Return Motor_Calc_Cyoke(input)
            Case Else
                ' Reached only by an integer outside 0–2 cast to MotorGeometry.
                Return New MotorResult() With {
                    .IsValid = False,
                    .ErrorMessage = "Unknown motor geometry"
                }
        End Select
    End Function

    ''' <summary>
    ''' Calculation for standard and T-Pole motor geometries
    ''' </summary>
    Private Function Motor_Calc_Standard(input As MotorInput) As MotorResult
        ' Create a new result object
        Dim result As New MotorResult()
        ' Set before validation, so even rejected results report which geometry was tried.
        result.GeometryType = input.Geometry
        ' Floating-point division by zero and Math.Log of zero or a negative value do not throw in
        ' .NET; they give Infinity or NaN, which flows into the result. The Catch is reached by
        ' other exceptions, for instance from GenerateBCurve.
        Try
            ' Extract input properties
            Dim FPOD As Double = input.FPOD
            Dim FPID As Double = input.FPID
            Dim FPTH As Double = input.FrontplateThickness
            Dim MGOD As Double = input.MGOD
            Dim MGID As Double = input.MGID
            Dim MGTH As Double = input.MagnetThickness
            Dim BPOD As Double = input.BPOD
            Dim BPTH As Double = input.BackplateThickness
            Dim PPOD As Double = input.PPOD
            Dim VHID As Double = input.PoleVentHoleID
            Dim PPEX As Double = input.PPEX
            Dim TPSD As Double
            If input.Geometry = MotorGeometry.TPole Then
                ' TPSD is read only for T-pole; the standard path ignores any value left in
                ' TaperedPoleShaftDiameter.
                TPSD = input.TaperedPoleShaftDiameter
            Else
                TPSD = 0
            End If
            Dim Ur As Double = input.RecoilPermeability
            Dim Br As Double = input.RemanentFluxInput
            Dim Bmax As Double = input.Bmax
            Dim Bknee As Double = input.KneeFluxDensity
            Dim F As Double = input.SafetyFactor

            ' ========== Validation ==========
            ' Validate the different cases
            Dim PoleShaftDiameter As Double = PPOD  ' Default case is a standard pole geometry
            ' VTPOD stays 0 for standard, so result.TaperedPoleOd is 0 there.
            Dim VTPOD As Double = 0
            If input.Geometry = MotorGeometry.TPole Then
                ' Tapered pole geometry
                If TPSD > 0 Then
                    ' Example of the fallback below: PPOD 40 with no shaft diameter gives 34.
                    PoleShaftDiameter = TPSD
                Else
                    ' Calculate default tapered pole shaft diameter if not provided
                    PoleShaftDiameter = PPOD * 0.85
                End If
                ' Only this path sets PoleShaftDiameter on the result.
                result.PoleShaftDiameter = PoleShaftDiameter
                VTPOD = PoleShaftDiameter
            End If

            ' Common validation for all geometries
            If FPID <= PPOD Then
                ' Rejecting FPID ≤ PPOD also guarantees Lg > 0 below, which Pg, Pa and every later
                ' division by the gap need.
                result.ErrorMessage = "Frontplate ID must be greater than Pole OD"
                Return result
            End If

            ' Validate pole shaft diameter for T-Pole geometry
            If input.Geometry = MotorGeometry.TPole AndAlso PoleShaftDiameter > 0 AndAlso PoleShaftDiameter <= VHID Then
                ' The 0.85 × PPOD fallback is tested here too, so a vent hole at least that wide
                ' is rejected even when no shaft diameter was entered.
                result.ErrorMessage = "Pole Shaft Diameter must be greater than Vent Hole ID"
                Return result
            End If

            ' Only validate VHID against PPOD for standard geometry, not for T-Pole
            If input.Geometry = MotorGeometry.Standard AndAlso VHID > 0 AndAlso PPOD <= VHID Then
                ' A VHID of 0 skips this check.
                result.ErrorMessage = "Pole Diameter must be greater than Vent Hole ID"
                Return result
            End If

            ' ========== Safe gap values for thin components ==========
            ' Create safe values to use when gaps are too small
            Dim Bg_Frontplate As Double = 100000
            ' 100000 Gauss acts as "no limit" in the minimum comparisons below, as long as MaxBG
            ' stays under it.
            Dim Bg_Pole As Double = 100000
            Dim Bg_Backplate As Double = 100000

            ' ========== Common calculation steps ==========
            ' Calculate gap measurements
            Dim Lg As Double = (FPID - PPOD) / 2
            ' Example: FPID 26 and PPOD 24 give Lg 1.
            result.GapWidth = Lg
            result.AirGapLength = Lg

            ' These echoes are what the fringe-profile curve later reads from the result.
            result.VPPEX = PPEX
            result.TaperedPoleOd = VTPOD
            result.FrontplateThicknessUsed = FPTH
            result.FrontplateIdUsed = FPID
            result.BackplateThicknessUsed = BPTH
            result.VPPOD = PPOD
            result.VentHoleIdUsed = VHID

            ' Calculate permeance parts
            Dim Pg As Double = Pi * (PPOD + Lg) * FPTH / Lg
            ' With PPOD 24, Lg 1 and FPTH 6, the gap permeance above is π·25·6/1 ≈ 471. This log
            ' term is 25·ln(26) ≈ 81.5. Pb and Pfc use the same expression, so each adds π·FPID/4
            ' to the totals.
            Dim Pa As Double = (PPOD + Lg) * Math.Log(FPID / Lg)
            Dim Pb As Double = Pi * FPID / 4
            Dim Pfc As Double = Pi * FPID / 4
            result.GapPermeance = Pg
            result.LogPermeance = Pa
            result.PoleEndPermeance = Pb
            result.FringePermeance = Pfc

            ' Frontplate and backplate sizes enter S and the outer permeances only through these
            ' averages.
            Dim Avg_POD As Double = (FPOD + BPOD) / 2
            Dim Avg_PTH As Double = (FPTH + BPTH) / 2
            ' S is a sum of five area terms in mm², for example half the magnet's outer cylinder
            ' π·MGOD·MGTH/2 and the annular plate face between Avg_POD and FPID.
            Dim S As Double = (Pi * MGOD * MGTH / 2) + (Avg_PTH * Pi * Avg_POD) + (Pi * ((Avg_POD ^ 2) - (FPID ^ 2)) / 4) +
                (Avg_PTH * Pi * FPID) + (Pi * FPID * MGTH / 2)

            ' Pf, Pk and Pm are an area divided by √S, so they scale like a length; Ph is a plain
            ' perimeter term.
            Dim Pf As Double = ((Pi ^ 1.5) * ((Avg_POD ^ 2) - (FPID ^ 2))) / (4 * (S ^ 0.5))
            Dim Ph As Double = Pi * Avg_POD / 4
            Dim Pk As Double = ((Pi ^ 1.5) * Avg_PTH * Avg_POD) / (S ^ 0.5)
            Dim Pm As Double = ((Pi ^ 1.5) * MGTH * MGOD) / (S ^ 0.5)
            result.Avg_POD = Avg_POD
            result.Avg_PTH = Avg_PTH
            result.TotalReluctance = S
            result.FrontplatePermeance = Pf
            result.BottomPermeance = Ph
            result.PoleTipPermeance = Pk
            result.MagnetPermeance = Pm

            ' Calculate gap area
            Dim GapArea As Double = Pi * (PPOD + Lg) * FPTH
            ' GapArea equals Pg × Lg, so with the example numbers both are about 471 (mm² for the
            ' area).
            result.GapArea = GapArea

            ' Calculate chamfer width and magnet area
            Dim RM As Double = (MGOD - (Avg_POD + Avg_PTH)) / 2
            ' RM is positive only when MGOD exceeds Avg_POD + Avg_PTH; for example MGOD 100,
            ' Avg_POD 90 and Avg_PTH 6 give RM 2.
            result.MeanMagnetRadius = RM

            ' Calculate magnet area
            Dim MagnetArea As Double
            If RM > 0 Then
                ' The outer diameter is then cut by RM, so the example uses 98 in place of 100;
                ' with RM ≤ 0 the full MGOD/MGID ring is used.
                MagnetArea = (Pi * ((MGOD - RM) ^ 2 - MGID ^ 2)) / 4
            Else
                MagnetArea = (Pi * (MGOD ^ 2 - MGID ^ 2)) / 4
            End If
            result.MagnetArea = MagnetArea

            ' Calculate PPEX related permeance parts
            Dim PB1 As Double = 0
            Dim Pt As Double = 0
            Dim Pd As Double = 0
            Dim Pe As Double = 0

            ' Calculate leakage permeance for backplate (Pe)
            Dim VPLO As Double = 0

            ' VPLO is the length inside Pd's logarithm: (FPID − shaft)/2 for T-pole and Lg for
            ' standard.
            If input.Geometry = MotorGeometry.TPole Then
                ' T-Pole geometry leakage calculations
                VPLO = (FPID - PoleShaftDiameter) / 2

                ' Calculate side leakage for T-Pole
                If PPEX > 0 Then
                    If PPEX > Lg Then
                        ' PB1 switches form at PPEX = Lg. Above it, it is a log of 0.7·PPEX/Lg
                        ' plus Pfc; at or below it, it grows linearly minus Pfc, so PPEX equal to
                        ' Lg gives 2·Pfc − Pfc = Pfc. For PPEX between Lg and Lg/0.7 the log is
                        ' negative, for example ln(0.84) at PPEX = 1.2·Lg.
                        PB1 = (4 * ((PoleShaftDiameter / 2) + Math.Sqrt(Lg * (PPEX * 0.7))) * Math.Log((PPEX * 0.7) / Lg)) + Pfc
                    Else
                        PB1 = ((Pi * FPID) / 4) * (1 + ((1 * PPEX) / Lg)) - Pfc
                    End If
                Else
                    ' With no pole extension there is no side leakage term.
                    PB1 = 0
                End If

                ' Calculate fringing at frontplate and pole fringe for T-Pole
                Pt = 2 * (((PPOD / 2) + (Lg / 2)) * Math.Log(1 + ((1 * ((PPOD - PoleShaftDiameter) / 2)) / Lg))) * 0.5
                ' Pd needs MGID greater than the shaft diameter and VPLO above zero; otherwise its
                ' logarithm gives NaN or −Infinity.
                Pd = ((2 * PoleShaftDiameter * Math.Log((MGID - PoleShaftDiameter) / (2 * VPLO))) + (1.2732395447351628 * (MGID - FPID)))
                ' Pe uses the shaft diameter where the standard branch uses PPOD; the two branches
                ' otherwise share the formula.
                Pe = (0.7 * ((2 * Pi * MGTH) / Math.Log(MGID + ((0.4 * (MGOD - MGID)) / PoleShaftDiameter))))

            Else
                ' Standard pole geometry leakage calculations
                VPLO = Lg

                ' Calculate side leakage for standard pole
                If PPEX > 0 Then
                    If PPEX > Lg Then
                        ' Same as the T-pole side term but built on the pole radius PPOD/2.
                        PB1 = (4 * ((PPOD / 2) + Math.Sqrt(Lg * (PPEX * 0.7))) * Math.Log((PPEX * 0.7) / Lg)) + Pfc
                    Else
                        PB1 = ((Pi * FPID) / 4) * (1 + ((1 * PPEX) / Lg)) - Pfc
                    End If
                Else
                    PB1 = 0
                End If

                ' Pt is 0 for standard pole
                Pt = 0
                ' Calculate fringing at frontplate and pole fringe for standard pole
                Pd = ((2 * PPOD * Math.Log((MGID - PPOD) / (2 * VPLO))) + (1.2732395447351628 * (MGID - FPID)))
                ' Here Pd uses PPOD with VPLO = Lg, so it needs MGID > PPOD for a finite
                ' logarithm; Pt stays 0.
                Pe = (0.7 * ((2 * Pi * MGTH) / Math.Log(MGID + ((0.4 * (MGOD - MGID)) / PPOD))))
            End If
            result.SideLeakagePermeance = PB1
            result.TopLeakagePermeance = Pt
            result.PoleLeakagePermeance = Pd
            result.FringeLeakagePermeance = Pe

            ' Total permeance and Sigma calculation (same for both geometries)
            Dim TP As Double = Pg + Pb + Pfc + PB1 + Pa + Pd + Pe + Pf + Ph + Pk + Pm + Pt
            ' PP leaves out the outer terms Pf, Ph, Pk and Pm and the T-pole Pt, so SigP ≤ SigT
            ' whenever those terms are non-negative.
            Dim PP As Double = Pg + Pb + Pfc + PB1 + Pa + Pd + Pe
            ' Example: TP 1400 and Pg 471 give SigT ≈ 2.97.
            Dim SigT As Double = TP / Pg  ' Total leakage factor
            Dim SigP As Double = PP / Pg  ' Pole leakage factor
            result.SigT = SigT
            result.SigP = SigP

            ' Calculate operating point (same for both geometries)
            Dim OperatingPoint As Double = ((MGTH / MagnetArea) * Pg * SigT) / F
            ' The operating point is (MGTH / MagnetArea) × Pg × SigT / F; it is a pure ratio,
            ' since Pg is in mm and MGTH/MagnetArea is in 1/mm.
            result.OperatingPoint = OperatingPoint

            ' Calculate default Bg and maximum flux density (same for both geometries)
            Dim Bd As Double = Br / (1 + (Ur / OperatingPoint))
            ' With Br 3900, Ur 1.05 and an operating point of 2.1, Bd = 3900 / 1.5 = 2600 Gauss;
            ' lower operating points push Bd toward 0.
            result.MagnetFluxDensity = Bd

            ' MaxBG spreads the magnet flux MagnetArea × Bd over the gap and divides out the
            ' leakage: 3000 mm² × 2600 G / 471 mm² / 2.97 ≈ 5576 G.
            Dim MaxBG As Double = ((MagnetArea * Bd) / GapArea) / SigT
            result.MaxBG = MaxBG

            ' Calculate initial total flux (same for both geometries)
            Dim TotFlux As Double = (MaxBG * GapArea) / 100 * SigP
            ' Dividing by 100 turns mm² into cm², so TotFlux is in Gauss·cm²; with SigP 2 the
            ' example gives 5576 × 4.71 × 2 ≈ 52526.
            result.TotFlux = TotFlux

            ' ========== Calculate flux values for components ==========
            ' Calculate bottom flux
            Dim BottomFlux As Double = TotFlux / (Pi * BPTH * PPOD / 100)
            ' This is a density: TotFlux over the cylinder π·BPTH·PPOD in cm², compared against
            ' Bknee and Bmax below.
            result.BottomFlux = BottomFlux

            ' Calculate vent hole flux if needed
            If input.NVentHoles > 0 AndAlso input.VentHoleDiam > 0 Then
                ' Estimate vent hole flux (simplified since we don't have geometry)
                Dim VentHolePos As Double = PPOD / 2 + 1.5 * input.VentHoleDiam
                ' The holes sit on a circle 1.5 hole diameters outside the pole radius, and their
                ' cross-sections are removed from the band 2π·r·BPTH there. With PPOD 24,
                ' VentHoleDiam 4, six holes and BPTH 8: r = 18, band ≈ 904.8 mm², holes ≈ 75.4
                ' mm², remainder ≈ 829.4 mm².
                Dim BarLength As Double = 2 * Pi * VentHolePos * BPTH
                Dim HoleArea As Double = Pi / 4 * input.VentHoleDiam ^ 2 * input.NVentHoles
                ' The Max below keeps at least 10% of the band, so many large holes cannot drive
                ' the area to zero or negative.
                Dim RemArea As Double = BarLength - HoleArea

                ' Ensure RemArea is at least 10% of BarLength
                RemArea = Math.Max(RemArea, BarLength * 0.1)

                ' Calculate vent hole flux
                Dim VHFlux As Double = TotFlux / (RemArea / 100)
                ' The saturation scale used throughout, with default limits: 8000 G gives
                ' 8000/16431 → 48.7, 18000 G gives 125 × 18000/20160 → 111.6, and anything at or
                ' above Bmax gives 125. The value jumps from 100 to about 101.9 at the knee.
                If (VHFlux / Bknee) < 1 Then
                    result.VentHoleSaturation = (VHFlux / Bknee) * 100
                ElseIf (VHFlux / Bmax) < 1 Then
                    result.VentHoleSaturation = (VHFlux / Bmax) * 125
                Else
                    result.VentHoleSaturation = 125
                End If
            End If

            ' Calculate pole flux - use TPOD for T-Pole
            Dim PoleFluxDiameter As Double
            If input.Geometry = MotorGeometry.TPole Then
                ' The T-pole pole density uses the shaft cross-section; the bottom-flux and
                ' minimum-backplate formulas still use PPOD.
                PoleFluxDiameter = PoleShaftDiameter ' Use shaft diameter for T-pole
            Else
                PoleFluxDiameter = PPOD ' Use regular POD for standard pole
            End If

            Dim PoleFlux As Double
            ' Example: PPOD 24 with VHID 6 leaves π(144 − 9)/100 ≈ 4.24 cm² of steel.
            If VHID > 0 Then
                ' If vent holes exist, exclude area of vent hole
                PoleFlux = TotFlux / (Pi * ((PoleFluxDiameter / 2) ^ 2 - (VHID / 2) ^ 2) / 100)
            Else
                ' Without vent holes, use full pole area
                PoleFlux = TotFlux / (Pi * (PoleFluxDiameter / 2) ^ 2 / 100)
            End If
            result.PoleFlux = PoleFlux

            ' Calculate front plate flux
            Dim TopPlateFlux As Double = TotFlux / (Pi * FPID * FPTH / 100)
            ' The frontplate density uses the bore cylinder π·FPID·FPTH, the same surface that
            ' bounds the gap.
            result.TopPlateFlux = TopPlateFlux

            ' Calculate minimum backplate thickness
            Dim MinimumBackplateThickness As Double = ((TotFlux / Bknee) / (Pi * (PPOD / 10)))
            ' TotFlux/Bknee is the cm² needed at the knee; dividing by the pole circumference in
            ' cm gives cm, and × 10 gives mm. Example: 52526/16431 ≈ 3.197 cm² over π·2.4 ≈ 7.54
            ' cm gives 0.424 cm, stored as 4.24 mm.
            result.MinimumBackplateThickness = MinimumBackplateThickness * 10

            ' Calculate calculated gap flux densities when components are thin
            If ((BottomFlux / Bknee) > 1) Then
                ' Bg_Frontplate is derived from BottomFlux and ends in BottomBg. Past the knee the
                ' gap is scaled by 1.059596 − 0.058917·r, where r = flux/Bknee. At r = 1.1 that is
                ' 0.9948·MaxBG; below r ≈ 1.0115 the factor is above 1, so MaxBG is not lowered.
                Bg_Frontplate = ((BottomFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            ' When the flux also exceeds Bmax, the steeper line overwrites the first and still
            ' uses r = flux/Bknee: 21000 G with the default knee gives r ≈ 1.278 and a factor of
            ' about 0.983.
            If ((BottomFlux / Bmax) > 1) Then
                Bg_Frontplate = ((BottomFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            ' Same two-stage rule for the pole; Bg_Pole ends in PoleBg.
            If ((PoleFlux / Bknee) > 1) Then
                Bg_Pole = ((PoleFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            If ((PoleFlux / Bmax) > 1) Then
                Bg_Pole = ((PoleFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            ' Bg_Backplate is derived from TopPlateFlux and ends in TopPlateBg.
            If ((TopPlateFlux / Bknee) > 1) Then
                Bg_Backplate = ((TopPlateFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            If ((TopPlateFlux / Bmax) > 1) Then
                Bg_Backplate = ((TopPlateFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            ' Set thin component gap flux densities
            result.BottomBg = Bg_Frontplate
            result.PoleBg = Bg_Pole
            result.TopPlateBg = Bg_Backplate

            ' Store the value before thin-component adjustment
            Dim Min_Point As Double = MaxBG

            ' If a thin component limits Bg, reduce the max Bg
            If Bg_Frontplate < MaxBG Then MaxBG = Bg_Frontplate
            ' MaxBG becomes the smallest of itself and the three candidates, while Min_Point keeps
            ' the unreduced value for the loss figure.
            If Bg_Pole < MaxBG Then MaxBG = Bg_Pole
            If Bg_Backplate < MaxBG Then MaxBG = Bg_Backplate

            ' Calculate magnet weight (g): the density is in oz/mm³, 28.3495 g/oz
            Dim MagnetWeight As Double = 0.0001759 * 28.3495 * ((0.25 * (MGOD ^ 2) * Pi * MGTH) - (0.25 * (MGID ^ 2) * Pi * MGTH))
            ' Magnet volume (π/4)(MGOD² − MGID²)·MGTH times a fixed factor; the C-yoke routine
            ' uses a different factor.
            result.MagnetWeight = MagnetWeight

            ' Set saturation values for various components
            ' Three geometry-aware checks for both T-Pole and standard pole
            If (BottomFlux / Bknee) < 1 Then
                ' Backplate saturation is rated from BottomFlux, pole saturation from PoleFlux and
                ' frontplate saturation from TopPlateFlux, each on the scale described at the vent
                ' check.
                result.BackplateSaturation = (BottomFlux / Bknee) * 100
            ElseIf (BottomFlux / Bmax) < 1 Then
                result.BackplateSaturation = (BottomFlux / Bmax) * 125
            Else
                result.BackplateSaturation = 125
            End If

            If (PoleFlux / Bknee) < 1 Then
                result.PoleSaturation = (PoleFlux / Bknee) * 100
            ElseIf (PoleFlux / Bmax) < 1 Then
                result.PoleSaturation = (PoleFlux / Bmax) * 125
            Else
                result.PoleSaturation = 125
            End If

            If (TopPlateFlux / Bknee) < 1 Then
                result.FrontplateSaturation = (TopPlateFlux / Bknee) * 100
            ElseIf (TopPlateFlux / Bmax) < 1 Then
                result.FrontplateSaturation = (TopPlateFlux / Bmax) * 125
            Else
                result.FrontplateSaturation = 125
            End If

            ' Calculate saturation loss
            Dim SaturationLoss As Double = MaxBG - Min_Point
            ' MaxBG only ever decreases above, so the loss is 0 or negative. For example, 5576
            ' reduced to 5400 gives −176 and a percent field of −176/5400 ≈ −0.0326.
            If SaturationLoss >= 0 Then
                SaturationLoss = 0
                result.SaturationLossPercent = 0
            Else
                result.SaturationLossPercent = SaturationLoss / MaxBG
            End If
            result.SaturationLoss = SaturationLoss
            result.IsSaturated = (SaturationLoss < 0)

            ' Set final calculation results
            result.GapFluxDensity = MaxBG  ' This is the final corrected value

            ' Generate B-field curve data for visualization
            GenerateBCurve(result, FPTH, input.WindingHeight, MaxBG, BPTH, MGTH)
            ' Mark result as valid
            result.IsValid = True

            ' GenerateBCurve runs before IsValid is set, so an exception from it leaves IsValid
            ' False even though the magnetic figures are already filled.
            Return result

        Catch ex As Exception
            ' Catch any errors during calculation
            result.ErrorMessage = $"Calculation error: {ex.Message}"
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Calculation for C-Yoke motor geometry
    ''' </summary>
    Private Function Motor_Calc_Cyoke(input As MotorInput) As MotorResult
        ' Create a new result object
        Dim result As New MotorResult()
        result.GeometryType = MotorGeometry.CYoke
        ' BPOD must be above FPOD so that Lg is positive; otherwise the routine returns an error
        ' message before the divisions and logarithms below.
        Try
            ' Extract input properties
            Dim FPOD As Double = input.FPOD
            Dim FPID As Double = input.FPID ' Not used in C-Yoke geometry but kept for consistency
            Dim FPTH As Double = input.FrontplateThickness
            Dim MGOD As Double = input.MGOD
            Dim MGID As Double = input.MGID
            Dim MGTH As Double = input.MagnetThickness
            Dim BPOD As Double = input.BPOD
            Dim BPTH As Double = input.BackplateThickness
            ' PPOD feeds BottomFlux and is also passed as the thickness argument of
            ' GenerateBCurve.
            Dim PPOD As Double = input.PPOD
            Dim Ur As Double = input.RecoilPermeability
            Dim Br As Double = input.RemanentFluxInput
            Dim Bmax As Double = input.Bmax
            Dim Bknee As Double = input.KneeFluxDensity
            Dim F As Double = input.SafetyFactor

            ' ========== Safe gap values for thin components ==========
            ' Create safe values to use when gaps are too small
            Dim Bg_Frontplate As Double = 100000
            ' Below, Bg_backplate is fed by WallFlux and Bg_AverageWall by TopPlateFlux.
            Dim Bg_backplate As Double = 100000
            Dim Bg_AverageWall As Double = 100000

            ' ========== C-Yoke Specific Geometry Setup ==========
            ' Calculate gap dimensions for C-yoke geometry
            Dim Lg As Double = (BPOD - FPOD) / 2
            ' The gap lies between FPOD and BPOD, so BPOD 60 and FPOD 56 give Lg 2. AirGapLength
            ' and VPPEX are set so the fringe-profile curve sees this gap.
            If BPOD <= FPOD Then
                result.ErrorMessage = "Backplate OD must be greater than Frontplate OD"
                Return result
            End If
            result.GapWidth = Lg
            result.AirGapLength = Lg
            result.VPPEX = input.PPEX

            ' Calculate permeance parts for C-yoke (slightly different than standard)
            Dim Pg As Double = Pi * (FPOD + Lg) * (FPTH / Lg) ' Gap Permeance
            ' Pa is a fixed multiple of the mean gap diameter, and it is counted three times in
            ' SigT below.
            Dim Pa As Double = 0.8293804605477054 * (FPOD + Lg) ' Axial Permeance
            Dim Pb As Double = (FPOD + Lg) * Math.Log(1 + (FPOD / Lg)) ' Radial Leakage
            ' The log argument 1 + (FPOD − MGOD)/Lg must stay positive, so MGOD may exceed FPOD by
            ' less than Lg.
            Dim Pc As Double = 2 * (FPOD + Lg) * Math.Log(1 + ((FPOD - MGOD) / Lg)) ' Perimetric Leakage
            Dim Pf As Double = 0 ' (not calculated for C-yoke)

            ' Result fields take C-yoke meanings: LogPermeance holds Pb, PoleEndPermeance holds Pa
            ' and FringePermeance holds Pc.
            result.GapPermeance = Pg
            result.LogPermeance = Pb
            result.PoleEndPermeance = Pa
            result.FringePermeance = Pc ' Pc maps to the FringePermeance property
            result.FrontplatePermeance = Pf

            ' Asymmetry factor for C-yoke
            Dim Asymmetry As Double = ((Pa + Pb + Pg) / Pg) / ((Pa + Pc + Pf + Pg) / Pg)
            ' With Pf = 0 and the shared division by Pg cancelling, this is (Pa + Pb + Pg) / (Pa +
            ' Pc + Pg), above 1 when Pb exceeds Pc.
            result.Asymmetry = Asymmetry

            ' Calculate gap area
            Dim GapArea As Double = Pi * (FPOD + Lg) * FPTH
            result.GapArea = GapArea

            ' Calculate magnet area
            Dim MagnetArea As Double = (Pi * (MGOD ^ 2 - MGID ^ 2)) / 4
            ' No RM trimming here; the full MGOD/MGID ring is used.
            result.MagnetArea = MagnetArea

            ' Total and pole leakage factors
            Dim SigT As Double = (Pg + (3 * Pa) + Pb + Pc + Pf) / Pg ' Total Leakage Factor
            ' SigP equals SigT, so TotFlux below scales by the total factor.
            Dim SigP As Double = SigT  ' For C-yoke, they are identical
            result.SigT = SigT
            result.SigP = SigP

            ' Calculate operating point
            Dim OperatingPoint As Double = ((MGTH / MagnetArea) * Pg * SigT) / F
            ' The operating-point and Bd formulas match the standard path.
            result.OperatingPoint = OperatingPoint

            ' Calculate initial Bd
            Dim Bd As Double = Br / (1 + (Ur / OperatingPoint))
            result.MagnetFluxDensity = Bd

            ' Calculate default Bg and total flux
            Dim MaxBG As Double = ((MagnetArea * Bd) / GapArea) / SigT
            Dim Min_Point As Double = MaxBG
            ' result.MaxBG keeps the unreduced value; GapFluxDensity gets the reduced one at the
            ' end.
            result.MaxBG = Min_Point

            Dim TotFlux As Double = (MaxBG * GapArea) / 100 * SigT
            ' PoleFlux holds TotFlux itself here, in Gauss·cm², unlike the standard path, where it
            ' is a density.
            result.PoleFlux = TotFlux        ' In C-yoke there's only one path
            result.TotFlux = TotFlux

            ' ========== Calculate flux values for components ==========
            ' Calculate bottom flux (same as backplate flux in C-Yoke)
            Dim BottomFlux As Double = TotFlux / (Pi * PPOD * BPOD / 100)
            ' Density over π·PPOD·BPOD in cm²; it is rated later as PoleSaturation.
            result.BottomFlux = BottomFlux

            ' Calculate wall flux for C-Yoke
            Dim WallFlux As Double = TotFlux / (Pi * (((BPOD + 2 * BPTH) / 2) ^ 2 - (BPOD / 2) ^ 2) / 100)
            ' An annulus of width BPTH outside BPOD: BPOD 60 and BPTH 5 give π(35² − 30²)/100 ≈
            ' 10.21 cm².
            result.WallFlux = WallFlux

            ' Calculate front plate flux
            Dim TopPlateFlux As Double = TotFlux / (Pi * FPOD * FPTH / 100)
            result.TopPlateFlux = TopPlateFlux

            ' Calculate minimum backplate thickness for C-Yoke
            Dim MinBPThickness As Double = (TotFlux / Bknee) / (Pi * (BPOD / 10))
            ' Same thickness rule as the standard path, with the BPOD circumference in cm in place
            ' of the pole's.
            result.MinimumBackplateThickness = MinBPThickness * 10

            ' Calculate minimum wall thickness for C-Yoke
            Dim MinWall As Double = (1 / (2 * Pi)) * (-Pi * (BPOD / 10) + ((Pi ^ 2 * (BPOD / 10) ^ 2 + 4 * Pi * (TotFlux / Bknee)) ^ 0.5))
            ' Solves π·t² + π·D·t = TotFlux/Bknee for t, with D = BPOD/10 in cm: the wall
            ' thickness whose annulus outside BPOD carries the flux at the knee. It stays in cm
            ' and is not scaled by 10 like MinimumBackplateThickness.
            result.MinWall = MinWall

            ' Calculate calculated gap flux densities when components are thin
            If ((BottomFlux / Bknee) > 1) Then
                ' Same two-stage thin-part rule as the standard path: BottomFlux sets BottomBg,
                ' WallFlux sets WallBg and TopPlateFlux sets TopPlateBg.
                Bg_Frontplate = ((BottomFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            If ((BottomFlux / Bmax) > 1) Then
                Bg_Frontplate = ((BottomFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            If ((WallFlux / Bknee) > 1) Then
                Bg_backplate = ((WallFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            If ((WallFlux / Bmax) > 1) Then
                Bg_backplate = ((WallFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            If ((TopPlateFlux / Bknee) > 1) Then
                Bg_AverageWall = ((TopPlateFlux / Bknee) * -0.058917 + 1.059596) * MaxBG
            End If
            If ((TopPlateFlux / Bmax) > 1) Then
                Bg_AverageWall = ((TopPlateFlux / Bknee) * -0.079538 + 1.085183) * MaxBG
            End If

            ' Set thin component gap flux densities
            result.BottomBg = Bg_Frontplate
            result.WallBg = Bg_backplate
            result.TopPlateBg = Bg_AverageWall

            ' If a thin component limits Bg, reduce the max Bg
            If Bg_Frontplate < MaxBG Then MaxBG = Bg_Frontplate
            If Bg_backplate < MaxBG Then MaxBG = Bg_backplate
            If Bg_AverageWall < MaxBG Then MaxBG = Bg_AverageWall

            ' Calculate magnet weight (g): the density is in oz/mm³, 28.3495 g/oz
            Dim MagnetWeight As Double = 0.0002656 * 28.3495 * ((0.25 * (MGOD ^ 2) * Pi * MGTH) - (0.25 * (MGID ^ 2) * Pi * MGTH))
            ' Same volume as the standard path, with a different fixed factor.
            result.MagnetWeight = MagnetWeight

            ' Set saturation values for various components - three checks
            If (BottomFlux / Bknee) < 1 Then
                ' Here BottomFlux rates PoleSaturation, WallFlux rates BackplateSaturation and
                ' TopPlateFlux rates FrontplateSaturation; VentHoleSaturation and PoleBg stay 0.
                result.PoleSaturation = (BottomFlux / Bknee) * 100
            ElseIf (BottomFlux / Bmax) < 1 Then
                result.PoleSaturation = (BottomFlux / Bmax) * 125
            Else
                result.PoleSaturation = 125
            End If

            If (WallFlux / Bknee) < 1 Then
                result.BackplateSaturation = (WallFlux / Bknee) * 100
            ElseIf (WallFlux / Bmax) < 1 Then
                result.BackplateSaturation = (WallFlux / Bmax) * 125
            Else
                result.BackplateSaturation = 125
            End If

            If (TopPlateFlux / Bknee) < 1 Then
                result.FrontplateSaturation = (TopPlateFlux / Bknee) * 100
            ElseIf (TopPlateFlux / Bmax) < 1 Then
                result.FrontplateSaturation = (TopPlateFlux / Bmax) * 125
            Else
                result.FrontplateSaturation = 125
            End If

            ' Calculate saturation loss
            Dim SatLoss As Double = MaxBG - Min_Point
            ' The loss is 0 or negative, as in the standard path.
            If SatLoss >= 0 Then
                SatLoss = 0
                result.SaturationLossPercent = 0
            Else
                result.SaturationLossPercent = SatLoss / MaxBG
            End If
            result.SaturationLoss = SatLoss
            result.IsSaturated = (SatLoss < 0)

            ' Set final calculation results
            result.GapFluxDensity = MaxBG  ' This is the final corrected value

            ' Generate B-field curve data for visualization
            GenerateBCurve(result, FPTH, input.WindingHeight, MaxBG, PPOD, MGTH)
            ' Mark result as valid
            result.IsValid = True
            ' GenerateBCurve above received PPOD as its BPTH_mm argument, so in this geometry the
            ' fringe-profile curve builds its backplate offset from PPOD.
            Return result

        Catch ex As Exception
            ' Catch any errors during calculation
            result.ErrorMessage = $"Calculation error: {ex.Message}"
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Generates B-curve data for visualization
    ''' Uses fringe profile data if available, otherwise falls back to mathematical approximation
    ''' </summary>
    Private Shared Sub GenerateBCurve(result As MotorResult, FPTH_mm As Double, WindingHeight_mm As Double, Bg_Gauss As Double, BPTH_mm As Double, MGTH_mm As Double)
        ' Convert gauss to tesla for calculation (1 Tesla = 10,000 Gauss)
        Dim Bg_Tesla As Double = Bg_Gauss / 10000.0

        ' Bg was converted to Tesla above, so the curve arrays are in Tesla while every other
        ' density in the result is in Gauss. Both branches end in CalculateIntegratedBAndXmax.
        If FringeProfileReader.IsLoaded Then
            ' Inside, the profile curve is requested with gapRatio = AirGapLength/FPTH, ppexRatio
            ' = VPPEX/FPTH (0 if FPTH is 0), a backplate offset of BPTH + MGTH + FPTH/2, and a
            ' pole ratio of shaft/PPOD that is 1 unless a T-pole shaft was stored. Example: Lg 1,
            ' FPTH 6 and PPEX 3 give 0.1667 and 0.5.
            GenerateBCurveFromFringeProfile(result, FPTH_mm, WindingHeight_mm, Bg_Tesla, BPTH_mm, MGTH_mm)
        Else
            GenerateBCurveApproximation(result, FPTH_mm, WindingHeight_mm, Bg_Tesla)
        End If
    End Sub

    ''' <summary>
    ''' Generate B-curve from fringe profile data scaled to the current cross-sectional geometry
    ''' </summary>
    Private Shared Sub GenerateBCurveFromFringeProfile(result As MotorResult, FPTH_mm As Double, WindingHeight_mm As Double, Bg_Tesla As Double, BPTH_mm As Double, MGTH_mm As Double)
        ' Calculate gap ratio
        Dim gapRatio As Double = result.AirGapLength / FPTH_mm

        ' Calculate PPEX ratio
        Dim ppexRatio As Double = If(FPTH_mm > 0, result.VPPEX / FPTH_mm, 0.0)

        ' Backplate offset: shift profile's B-axis frame to current backplate position
        Dim backplateOffset As Double = BPTH_mm + MGTH_mm + FPTH_mm / 2.0

        ' Pole OD ratio: pole shaft diameter relative to pole OD
        Dim poleODRatio As Double = If(result.PoleShaftDiameter > 0 AndAlso result.VPPOD > 0,
            result.PoleShaftDiameter / result.VPPOD, 1.0)

        ' Get B-curve from fringe profile
        Dim curvePoints = FringeProfileReader.GetBCurve(Bg_Tesla, FPTH_mm, gapRatio, ppexRatio, 0, 0, BPTH_mm, backplateOffset, poleODRatio, 24)

        ' Check if we got valid data
        If curvePoints.Count = 0 Then
            ' Fall back to approximation if no data
            GenerateBCurveApproximation(result, FPTH_mm, WindingHeight_mm, Bg_Tesla)
            ' An empty profile result falls back to the formula curve, which runs its own Xmax
            ' step, so this return skips the second call below.
            Return
        End If

        ' Convert to arrays
        ReDim result.BCurveX(curvePoints.Count - 1)
        ' Item1 is taken as position and Item2 as field, matching how BCurveX and BCurveY are read
        ' later.
        ReDim result.BCurveY(curvePoints.Count - 1)

        Dim maxY As Double = 0
        For i As Integer = 0 To curvePoints.Count - 1
            result.BCurveX(i) = curvePoints(i).Item1
            result.BCurveY(i) = curvePoints(i).Item2

            If result.BCurveY(i) > maxY Then
                maxY = result.BCurveY(i)
            End If
        Next

        ' Calculate integrated coil B and X-positions at 82% and 70% of peak
        CalculateIntegratedBAndXmax(result, WindingHeight_mm, FPTH_mm)
    End Sub

    ''' <summary>
    ''' Generate B-curve using mathematical approximation (fallback when no fringe profile loaded)
    ''' </summary>
    Private Shared Sub GenerateBCurveApproximation(result As MotorResult, FPTH_mm As Double, WindingHeight_mm As Double, Bg_Tesla As Double)
        ' Calculate axial range based on frontplate thickness
        Dim axialRangeMM As Double = FPTH_mm * 2.5

        ' Define points every 0.1mm for smooth curve
        Dim pointSpacing As Double = 0.1 ' mm spacing
        ' Points span ±2.5·FPTH at 0.1 mm spacing: FPTH 8 gives ±20 mm and CInt(400) + 1 = 401
        ' points, from x = −20.0 to +20.0.
        Dim numPoints As Integer = CInt(axialRangeMM * 2 / pointSpacing) + 1

        ReDim result.BCurveX(numPoints - 1)
        ReDim result.BCurveY(numPoints - 1)

        Dim maxY As Double = 0
        ' This half-width is FPTH/2, so the flat region follows the plate thickness, not the
        ' radial gap.
        Dim gapHalfWidth = FPTH_mm / 2

        ' Calculate B-field at each point along the magnetic path
        For i As Integer = 0 To numPoints - 1
            ' X position in mm from center
            Dim xPosition As Double = -axialRangeMM + (i * pointSpacing)
            ' Each position is computed as −range + i·0.1 rather than by repeated addition, so
            ' rounding error does not build up along the grid.
            result.BCurveX(i) = xPosition

            ' Calculate field strength based on distance from gap center
            If Math.Abs(xPosition) <= gapHalfWidth Then
                ' In the gap - uniform field with slight drop near edges
                Dim nearEdgeFactor As Double = 1.0 - (0.1 * (Math.Abs(xPosition) / gapHalfWidth) ^ 2)
                ' Inside ±FPTH/2 the field dips parabolically to 90% at the edges: x = ±4 with
                ' FPTH 8 gives 0.9·Bg.
                result.BCurveY(i) = Bg_Tesla * nearEdgeFactor
            Else
                ' Outside gap - exponential drop
                If xPosition > 0 Then
                    ' Pole side (positive X)
                    Dim distanceFromGap As Double = xPosition - gapHalfWidth
                    Dim decayFactor As Double = FPTH_mm * 0.4 ' Controls decay rate
                    ' The pole side decays with length 0.4·FPTH, which is 3.2 mm for FPTH 8, so
                    ' 3.2 mm past the edge the field is Bg/e ≈ 0.368·Bg.
                    result.BCurveY(i) = Bg_Tesla * Math.Exp(-distanceFromGap / decayFactor)
                Else
                    ' Backplate side (negative X)
                    Dim distanceFromGap As Double = Math.Abs(xPosition) - gapHalfWidth
                    Dim decayFactor As Double = FPTH_mm * 0.5 ' Slower decay through the magnet/backplate
                    ' Recoil permeability effect
                    Dim recoilFactor As Double = DefaultUr
                    ' The backplate side starts at DefaultUr × Bg (1.05·Bg) just past the edge and
                    ' decays with length 0.5·FPTH. The curve's peak therefore lies here, above
                    ' both the 0.9·Bg at the edge and the Bg at the centre.
                    result.BCurveY(i) = Bg_Tesla * recoilFactor * Math.Exp(-distanceFromGap / decayFactor)
                End If
            End If

            ' Track maximum value
            If result.BCurveY(i) > maxY Then
                maxY = result.BCurveY(i)
            End If
        Next

        ' Calculate integrated coil B and X-positions at 82% and 70% of peak
        CalculateIntegratedBAndXmax(result, WindingHeight_mm, FPTH_mm)
    End Sub

    ''' <summary>
    ''' Calculate integrated coil B-field and X-positions where B drops to 82% and 70% of peak
    ''' </summary>
    Private Shared Sub CalculateIntegratedBAndXmax(result As MotorResult, WindingHeight_mm As Double, FPTH_mm As Double)
        ' Works on BCurveX/BCurveY as filled by either curve routine; they must be the same length
        ' and ordered by x for the outward searches below to measure distance.
        Dim numPoints As Integer = result.BCurveX.Length
        Dim coilHeight As Double = WindingHeight_mm
        ' Example: FPTH 8 with no winding height gives a 12 mm window.
        If coilHeight <= 0 Then coilHeight = FPTH_mm * 1.5 ' Default to 1.5x front plate thickness if not provided

        Dim integratedB(numPoints - 1) As Double
        Dim maxIntegratedB As Double = 0

        ' Calculate moving average of BCurveY values within coil height window
        For i As Integer = 0 To numPoints - 1
            ' For each point, BCurveY is averaged over every sample whose x lies within
            ' ±coilHeight/2. Every pair is compared, so the cost grows with the square of the
            ' point count: 401 points means about 160,000 checks.
            Dim centerX As Double = result.BCurveX(i)
            Dim sum As Double = 0
            Dim count As Integer = 0

            ' Find all points within the coil height window centered at current X position
            For j As Integer = 0 To numPoints - 1
                Dim xDiff As Double = result.BCurveX(j)
                If xDiff >= centerX - (coilHeight / 2.0) AndAlso xDiff <= centerX + (coilHeight / 2.0) Then
                    sum += result.BCurveY(j)
                    count += 1
                End If
            Next

            ' Calculate average B in the coil height window
            If count > 0 Then
                ' count is at least 1, because each point lies inside its own window.
                integratedB(i) = sum / count
            End If

            ' The peak of the averaged curve, not of BCurveY, sets the 82% and 70% targets.
            If integratedB(i) > maxIntegratedB Then
                maxIntegratedB = integratedB(i)
            End If
        Next

        ' Store integrated B at x=0 (center of the gap/coil)
        Dim coilCenterIndex As Integer = 0
        ' The point nearest x = 0 is taken as the coil centre.
        Dim minDistanceFromZero As Double = Double.MaxValue

        For i As Integer = 0 To numPoints - 1
            Dim distFromZero As Double = Math.Abs(result.BCurveX(i))
            If distFromZero < minDistanceFromZero Then
                minDistanceFromZero = distFromZero
                coilCenterIndex = i
            End If
        Next

        ' The windowed average at the centre, not the peak.
        result.IntegratedCoilB = integratedB(coilCenterIndex)

        ' Find X positions where integrated B drops to 82% and 70% of peak
        ' Search both positive and negative directions from the coil center, take smaller magnitude
        Dim targetB82 As Double = maxIntegratedB * 0.82
        Dim targetB70 As Double = maxIntegratedB * 0.70

        ' Search in positive X direction from coil center
        Dim xmax82Pos As Double = 0
        Dim xmax70Pos As Double = 0

        ' Scanning outward from the centre, each side records the first x whose average falls
        ' below the target. Because 0 means "not found", a crossing exactly at x = 0 cannot be
        ' told apart from none.
        For i As Integer = coilCenterIndex To numPoints - 1
            If integratedB(i) < targetB82 AndAlso xmax82Pos = 0 Then
                xmax82Pos = result.BCurveX(i)
            End If
            If integratedB(i) < targetB70 AndAlso xmax70Pos = 0 Then
                xmax70Pos = result.BCurveX(i)
            End If
        Next

        ' Search in negative X direction from coil center
        Dim xmax82Neg As Double = 0
        Dim xmax70Neg As Double = 0

        ' The negative side records magnitudes, so both sides hold distances in mm.
        For i As Integer = coilCenterIndex To 0 Step -1
            If integratedB(i) < targetB82 AndAlso xmax82Neg = 0 Then
                xmax82Neg = Math.Abs(result.BCurveX(i))
            End If
            If integratedB(i) < targetB70 AndAlso xmax70Neg = 0 Then
                xmax70Neg = Math.Abs(result.BCurveX(i))
            End If
        Next

        ' Take the smaller magnitude (shorter distance)
        result.Xmax82 = If(xmax82Pos = 0, xmax82Neg, If(xmax82Neg = 0, xmax82Pos, Math.Min(xmax82Pos, xmax82Neg)))
        ' Min picks the nearer crossing, so +3.2 and −3.5 give 3.2. If one side never falls below
        ' its target, the other side's crossing is used; Xmax is 0 only when neither side falls.
        result.Xmax70 = If(xmax70Pos = 0, xmax70Neg, If(xmax70Neg = 0, xmax70Pos, Math.Min(xmax70Pos, xmax70Neg)))
    End Sub

End Class
End Namespace
