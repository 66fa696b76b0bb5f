Option Strict On
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' A plain data holder: it does no calculation, and every property has a public setter, so results
''' are filled in by assignment after construction.
''' </summary>
Public Class EdgeResult
    ''' <summary>
    ''' Starts False, so a newly constructed result reads as invalid until a caller sets it.
    ''' </summary>
    Public Property IsValid As Boolean = False ' True if the profile geometry is valid and calculations can be performed
    Public Property ValidationMessage As String = String.Empty ' Any validation message (e.g., "Pretest failed", "No TRP", "InValid Profile Params")
    ''' <summary>
    ''' Starts as an empty list, so messages can be added without a null check. Nothing here keeps
    ''' this list in step with the single ValidationMessage string.
    ''' </summary>
    Public Property ValidationMessages As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Starts True, the opposite default to IsValid, so a fresh result is treated as in range until
    ''' told otherwise.
    ''' </summary>
    Public Property InValidatedRange As Boolean = True
    Public Property ProfileIsCalibrated As Boolean = False ' True if pretest has been performed and calibration is complete
    ''' <summary>
    ''' Carries this default tag unless a caller overwrites it, so results from any producer that
    ''' leaves it alone report this model string.
    ''' </summary>
    Public Property ModelVersion As String = "V0-Castigliano (FEA fits pending)"

    ' Measured Mic geometry or shape factor adjusted geometry
    Public Property R_inner As Double ' Inner radius of active region
    Public Property R_outer As Double ' Outer radius of active region
    Public Property R_mean As Double ' Mean radius of active region
    Public Property ActiveW As Double ' Active width of the annulus
    Public Property RollChord As Double ' Calc from roll angle (0-180) and (R_outer - R_inner)
    Public Property R_roll_inner As Double ' Inner radius of rolled portion
    Public Property R_roll_outer As Double ' Outer radius of rolled portion
    Public Property Sd_surround As Double ' Effective surround area (cm²), if maually entered use that, else calc from rollchord and radii

    ' Limiter (H_eff derived from H_pp)
    Public Property H_pp As Double ' Measured peak-to-peak height (cm) (could be Easy_H_pp or Advanced_H_pp)
    Public Property H_eff As Double ' Effective usable height for computation (cm)
    Public Property H_pp_max_raw As Double ' Physical height limit of linear region (cm) before safety buffer (computed from geometry or user override)
    Public Property H_pp_max_safe As Double ' After applying specified safety percent buffer
    Public Property SafetyPct As Double ' e.g. 0.07 = 7 %, from Settings ? Engine Params
    ''' <summary>
    ''' If it is set as its note says, a SafetyPct of 0.07 gives sqrt(0.93), which is about 0.964.
    ''' </summary>
    Public Property EffSafetyPct As Double ' sqrt(1-SafetyPct)

    Public Property AspectRatio As Double ' = R_mean/H_eff
    ''' <summary>
    ''' A plain Integer rather than an enum, so values other than 0 and 1 are not rejected here.
    ''' </summary>
    Public Property Type As Integer ' Roll type: 0 = Inside, 1 = Outside
    Public Property FirstRollUp As Boolean ' True if first roll is up (for 1-roll-up spiders)

    ' Updated physics params (Kms, Cms)
    Public Property Kms As Double ' Suspension stiffness derived from results
    Public Property Cms As Double ' Suspension compliance, derived from results (m/N)

    ' Dynamic range fields
    Public Property K2_pos As Double ' Quadratic stiffness coefficient for inward displacement
    Public Property K2_neg As Double ' Linear stiffness coefficient for outward displacement
    Public Property X_break_pos As Double ' X break point for inward displacement
    Public Property X_break_neg As Double ' X break point for outward displacement
    Public Property Xmax_pos As Double ' Maximum X value for positive direction
    Public Property Xmax_neg As Double ' Maximum X value for negative direction
    Public Property Xmax As Double ' Boltzman, D.U limit (Svec(ctr/Xmax)-Svec(ctr)) * Sd_surround
    ''' <summary>
    ''' The explicit 0 matches the default for Double, so this value is zero until it is assigned.
    ''' </summary>
    Public Property Xmax20 As Double = 0
    Public Property R_eff_derived As Double ' Anchoring radius, derived from X_break and H_eff

    ' Updated proposed tooling
    Public Property N_pleats As Integer ' Number of pleats (radial segments) for divider plate
    Public Property Pitch As Double ' Pleat pitch (width of each pleat) in cm
    Public Property R2Rad As Double ' Major radius of shoulder curve (cm)
    Public Property R2Ctr As Double ' Radial center of shoulder curve (cm)
    Public Property R1 As Double ' Minor radius of rolled edge (cm)
    Public Property R3 As Double ' Minor radius of outer roll curve (cm)
    ''' <summary>
    ''' Stays Nothing until assigned, because the constructor does not create it.
    ''' </summary>
    Public Property TR As TriRadiusGeometry ' Tri-Radius geometry separate out because its useful for component analysis
    Public Property M_edge_total As Double ' Total moving mass of suspension and cone = 2x1-sided edge mass + sd_cone * 1.5 * thickness * density(0.95g/cm3) * Wslk/R_mean + AuhesiveFrac
    Public Property M_edge_half As Double ' 1-sided suspension mass

    ''' <summary>
    ''' The constructor fills this and the next two curves with empty lists, so they are not Nothing
    ''' after construction. Because they have setters, a caller can still replace them with Nothing.
    ''' </summary>
    Public Property Fx_curve As List(Of PointD) ' Higher fidelity, high res curve of displacement vs force
    Public Property Kms_curve As List(Of PointD) ' compliance curve (displacement vs Kms)
    Public Property Eta_curve As List(Of PointD) ' efficiency curve (displacement vs eta)

    Public Property Covered As Boolean = False ' True if interpolated value
    Public Property UsingData As Boolean = False ' True if using data rather than api interpolation
    ''' <summary>
    ''' Starts as Nothing, as does PullKms, so readers must check before using either of them.
    ''' </summary>
    Public Property PushKms As EdgeKmsCurve = Nothing
    Public Property PullKms As EdgeKmsCurve = Nothing
    Public Property MarkedVerdict As String = ""
    ' -- Previously unwired: computed in DWPF_Engine, some values now exposed for downstream features
    ' Banner ratio for layer 1 (push_min/pull_min) and layer 2 (peak_ok/pull_min).
    ' 1.0 in either layer means the "clean" behavior (would pass C fit + artifact gate);
    ' higher values measure how much Kms/Boltzmann margin is being recovered by the slope
    ' constraint. Used by Checklist downgrade logic in MainVM.
    Public Property KmsValleyRatio As Double = 1.0
    ' Adaptive-threshold snap verdict (Rule 1-4) for the non-limited half-profile.
    ' Banner uses this instead of the hard ValidatedRange(Xmax) cutoff so the engine
    ' surfaces real shape ("Valid to 0.72 (10x snap at 0.85)") rather than hiding them behind
    ' a blanket error. ModelVersion tags stability of this metric.
    Public Property SnapVerdict As String = ""
    ''' <summary>
    ''' Starts at 1.0 rather than 0, and so do the push and pull severities below, so unset
    ''' severities do not read as zero.
    ''' </summary>
    Public Property SnapSeverity As Double = 1.0
    Public Property SnapSeverityPush As Double = 1.0
    Public Property SnapSeverityPull As Double = 1.0
    ''' <summary>
    ''' Starts at 0.0, as does XValidPull, so until the engine assigns them these report no valid
    ''' excursion in either direction.
    ''' </summary>
    Public Property XValidPush As Double = 0.0
    Public Property XValidPull As Double = 0.0
    Public Property XC75 As Double = 0.0
    ''' <summary>
    ''' Starts False next to XC75 at 0.0. The flag is separate from the value, so a zero XC75 alone
    ''' does not say whether it was bounded.
    ''' </summary>
    Public Property XC75_Bounded As Boolean = False
    Public Property XC50 As Double = 0.0
    Public Property XC50_Bounded As Boolean = False
    ''' <summary>
    ''' A free-form string: nothing in this class limits it to the four listed modes.
    ''' </summary>
    Public Property EngineMode As String = "analytic" ' 'analytic', 'prior', 'measured', 'hybrid'

    ''' <summary>
    ''' Initialises only the three curve lists. Every other property keeps its inline initializer or
    ''' the type's default, which means Nothing for TR, PushKms and PullKms.
    ''' </summary>
    Public Sub New()
        Fx_curve = New List(Of PointD)()
        Kms_curve = New List(Of PointD)()
        Eta_curve = New List(Of PointD)()
    End Sub
End Class
