''' <summary>
''' Pure data holder with no logic. Nothing here keeps fields consistent with each other: for
''' example, N_up plus N_down is never checked against N_total, and Kms is never checked against
''' Cms. Whatever code fills the result owns those relations.
''' </summary>
Public Class SpiderResult

    ' --- Validation ---
    Public Property Valid As Boolean = False
    ''' <summary>
    ''' Valid starts False, so a result that is never populated reads as invalid. The message list
    ''' is created empty with the object, so code can append to it without a null check.
    ''' </summary>
    Public Property ValidationMessages As New List(Of String)

    ' --- Body roll ring geometry ---
    Public Property R_inner As Double
    Public Property R_outer As Double
    Public Property R_rolls_outer As Double
    Public Property R_mean_rolls As Double
    Public Property W_rolls As Double
    Public Property Pitch As Double
    Public Property Pitch_id As Double
    Public Property Pitch_od As Double
    Public Property VariablePitch As Boolean
    Public Property PitchTaperPct As Double
    ''' <summary>
    ''' RollPitches and RollStarts have no initializer, so they stay Nothing until assigned. Readers
    ''' must test for null before indexing. No length is tied to N_total.
    ''' </summary>
    Public Property RollPitches() As Double()
    Public Property RollStarts() As Double()
    Public Property N_total As Integer
    Public Property N_up As Integer
    Public Property N_down As Integer
    Public Property FirstRollUp As Boolean
    Public Property LastRollUp As Boolean

    ' --- Zigzag height ---
    Public Property H_eff As Double
    Public Property H_pp As Double
    Public Property H_outer As Double
    Public Property H_inner As Double
    Public Property TaperPct As Double
    Public Property H_pp_max As Double
    Public Property H_pp_max_raw As Double
    Public Property H_pp_max_safe As Double
    Public Property SafetyPct As Double
    Public Property EffSafetyPct As Double
    Public Property AspectRatio As Double

    ' --- Profile geometry (trough/neck/lip) ---
    Public Property NeckType As Integer
    Public Property NeckAngle As Double
    Public Property TroughWidth As Double
    Public Property LipWidth As Double
    Public Property ProfileType As Integer
    Public Property StraightLength As Double
    Public Property ConnectorAngle As Double
    Public Property LipNeckPos As Integer
    Public Property LipZ As Double

    ' --- Cup geometry ---
    Public Property CupHeight As Double
    Public Property CupAngle As Double
    Public Property CupRadialExtent As Double
    Public Property FilletR As Double

    ' --- Inner rim geometry ---
    Public Property R_roll_start As Double

    ' --- Mechanical compliance ---
    Public Property EffPitch As Double
    Public Property Kms As Double
    Public Property Cms As Double
    Public Property K2_geometric As Double
    Public Property C_break As Double
    Public Property X_break_pos As Double
    Public Property X_break_neg As Double
    Public Property X_break_inner As Double
    Public Property Lambda_pos As Double
    Public Property Lambda_neg As Double
    Public Property K_membrane As Double
    Public Property Kms_at_break_pos As Double
    Public Property Kms_at_break_neg As Double
    Public Property Xmax As Double
    Public Property X_outer_limit As Double
    Public Property X_inner_limit As Double
    Public Property X_mechanical As Double
    Public Property Rms_estimate As Double
    Public Property Kms_bend As Double
    Public Property Kms_hoop As Double

    ' --- Range & data flags ---
    Public Property InValidatedRange As Boolean = True
    ''' <summary>
    ''' These two flags start True, the opposite of Valid. A result is treated as in range and
    ''' calibrated unless code sets them to False.
    ''' </summary>
    Public Property ProfileIsCalibrated As Boolean = True
    Public Property XC75 As Double
    Public Property XC50 As Double
    ''' <summary>
    ''' The bounded flags are stored separately from XC75 and XC50. Setting one does not change the
    ''' other.
    ''' </summary>
    Public Property XC75_Bounded As Boolean
    Public Property XC50_Bounded As Boolean

    ' --- Per-roll output arrays (aggregated) ---
    Public Property RollKbend() As Double()
    Public Property RollK2() As Double()
    Public Property RollHeff() As Double()
    Public Property RollRmean() As Double()
    Public Property RollCbreak() As Double()
    Public Property RollXbreak() As Double()
    Public Property RollLambda() As Double()
    Public Property RollKmembrane() As Double()
    Public Property RollCmsShare() As Double()

    ' --- Legacy aliases ---
    Public ReadOnly Property Xmax_75 As Double
        Get
            ' Xmax_75 and Xmax_50 are read-only and have no storage of their own. They always
            ' return the current XC75 and XC50, so they can only be changed by writing XC75 or
            ' XC50.
            Return XC75
        End Get
    End Property
    Public ReadOnly Property Xmax_50 As Double
        Get
            Return XC50
        End Get
    End Property

    ' --- Snap-through & warning fields ---
    Public Property natH As Double
    ''' <summary>
    ''' AsymmetryRegime defaults to SpiderRegime.Standard. An unset result therefore reports the
    ''' standard regime instead of an empty value.
    ''' </summary>
    Public Property AsymmetryRegime As SpiderRegime = SpiderRegime.Standard
    Public Property Tier3_R_predicted As Double
    Public Property Tier3_OuterClamp As Boolean
    ''' <summary>
    ''' SnapThroughWarning starts as an empty string rather than Nothing, so string comparisons are
    ''' safe on a fresh object. WarningStrings is also created empty.
    ''' </summary>
    Public Property SnapThroughWarning As String = ""
    Public Property RmeanInEnvelope As Boolean = True
    Public Property WarningStrings As New List(Of String)

    ' --- Aggregated axisymmetric fields ---
    Public Property XValidPush As Double
    Public Property XValidPull As Double
    ''' <summary>
    ''' The push and pull reason strings, along with MarkedVerdict and SnapVerdict, default to empty
    ''' strings, not Nothing.
    ''' </summary>
    Public Property XValidReasonPush As String = ""
    Public Property XValidReasonPull As String = ""
    Public Property MarkedVerdict As String = ""
    ''' <summary>
    ''' All three snap severities default to 1.0, not 0. A reader cannot tell from the value alone
    ''' whether a severity was computed or left at its default.
    ''' </summary>
    Public Property SnapSeverity As Double = 1.0
    Public Property SnapSeverityPush As Double = 1.0
    Public Property SnapSeverityPull As Double = 1.0
    Public Property SnapVerdict As String = ""
    Public Property EversionPush As Boolean = False
    Public Property EversionPull As Boolean = False
    Public Property Covered As Boolean = False
    Public Property UsingData As Boolean = False
    ''' <summary>
    ''' PushKms and PullKms are explicitly Nothing until assigned. Any use of the curves must check
    ''' for null first.
    ''' </summary>
    Public Property PushKms As KmsCurve = Nothing
    Public Property PullKms As KmsCurve = Nothing
    Public Property Kms0_REF As Double
    Public Property F_E As Double
    Public Property F_T As Double
    Public Property F_H As Double
    Public Property F_N As Double
    Public Property F_profile As Double
    Public Property F_variant As Double
    Public Property F_size As Double
    Public Property T_exponent As Double
    Public Property R_mean_size As Double
    ''' <summary>
    ''' AutoTable, ProfileTable and Meta have no initializer, unlike ValidationMessages and
    ''' WarningStrings. They stay Nothing until assigned.
    ''' </summary>
    Public Property AutoTable As List(Of AutoRow)

    ' --- Profile-defined coordinate table ---
    Public Property ProfileTable As ProfileTableData


    ' --- Metadata ---
    Public Property Meta As ResultMeta

    ' --- Lead wires (filled by SpiderGeometry.Design) ---
    Public Property LeadWireLength_mm As Double
    Public Property LeadReOhm As Double
    Public Property LeadWireMass_g As Double
End Class
