Option Strict On
Option Explicit On
Imports System.IO

''' <summary>
''' Physics core: takes an EdgeParams and returns an EdgeResult with geometry,
''' compliance (Kms), K2, break points, and X-axis arrays for plotting.
''' No Excel, no Visio, no UI dependencies.
'''
''' Units are mm unless noted. Moduli in MPa, mass density in kg/m^3.
''' </summary>
Public NotInheritable Class EdgeGeometry

    ''' <summary>
    ''' The constructor is private and every member is Shared, so the class is never instantiated.
    ''' Its only shared state is the anchor store and the PF list below; everything else passes
    ''' through an EdgeResult.
    ''' </summary>
    Private Sub New()
    End Sub

'================= validated-range thresholds (surround_KmsCms.xls Sheet9) =
    ' Geometry/material envelope within which Arc is FEA-calibrated.
    ' Checked by CheckValidatedRange() at finalize time.
    Private Shared ReadOnly V1_C0 As Double = 0.0
    Private Shared ReadOnly V1_T_REF As Double = 0.8
    Private Shared ReadOnly V1_T_LOW As Double = 1.0
    Private Shared ReadOnly V1_T_HIGH As Double = 1.0
    Private Shared ReadOnly V1_BETA_H As Double = 1.0
    Private Shared ReadOnly V1_GAMMA_W As Double = -1.0
    Private Shared ReadOnly V1_DELTA_R As Double = 1.0
    ''' <summary>
    ''' These are thickness band bounds in mm. CheckValidatedRange flags a value only when it is
    ''' strictly below the minimum or strictly above the maximum, so a value equal to a bound counts
    ''' as inside the band.
    ''' </summary>
    Private Shared ReadOnly V1_T_MIN As Double = 0.6
    Private Shared ReadOnly V1_T_MAX As Double = 1.6
    ''' <summary>
    ''' The height band is tested against the clamped r.H_pp, not the requested p.H_pp. A request
    ''' that Calc_H_pp_budget trims can therefore land back inside the band.
    ''' </summary>
    Private Shared ReadOnly V1_H_MIN As Double = 4.0
    Private Shared ReadOnly V1_H_MAX As Double = 22.0
    ''' <summary>
    ''' The active-width band is checked on (OD - ID) / 2. For example, ID 100 and OD 150 give W =
    ''' 25 mm, which is inside [15, 35].
    ''' </summary>
    Private Shared ReadOnly V1_W_MIN As Double = 15.0
    Private Shared ReadOnly V1_W_MAX As Double = 35.0
    ''' <summary>
    ''' The mean-radius band is checked on the average of ID/2 and OD/2. ID 100 and OD 150 give
    ''' R_mean = 62.5 mm.
    ''' </summary>
    Private Shared ReadOnly V1_R_MIN As Double = 60.0
    Private Shared ReadOnly V1_R_MAX As Double = 175.0
    Private Shared ReadOnly V1_E_MIN As Double = 1.5
    Private Shared ReadOnly V1_E_MAX As Double = 200.0
    ''' <summary>
    ''' Poisson's ratio passes if it lies in either the rubber band or the cloth band. A value such
    ''' as 0.38, between the two bands, is flagged.
    ''' </summary>
    Private Shared ReadOnly V1_NU_RUBBER_MIN As Double = 0.45
    Private Shared ReadOnly V1_NU_RUBBER_MAX As Double = 0.49
    Private Shared ReadOnly V1_NU_CLOTH_MIN As Double = 0.27
    Private Shared ReadOnly V1_NU_CLOTH_MAX As Double = 0.32

    ' Profile factors from old V0 patch (Sheet2). At this stage all = 1 (no shape factor).
    Private Shared ReadOnly PF_HALFROLL As Double = 1.0
    Private Shared ReadOnly PF_INVROLL As Double = 1.0
    Private Shared ReadOnly PF_FLAT As Double = 1.0
    Private Shared ReadOnly PF_ACCORDION As Double = 1.0
    Private Shared ReadOnly PF_TRIRADIUS As Double = 1.0
    Private Shared ReadOnly PF_NROLL As Double = 1.0

    '================= FEA-anchored K(x) store =================
    ' FEA anchors (EdgeKmsData/EdgeKmsCurve), nearest-anchor interpolated on the
    ' 7-param signature. See EdgeKmsData.vb. Falls back to analytic when no
    ' anchors match.
    Public Shared KmsData As EdgeKmsData = Nothing

    ' ---------- Kms CLASSIFICATION / SAMPLING HELPERS ----------
    Private Const KMS_DATA_MAX_DIST As Double = 2.5    ' signature distance Where the anchors are Trusted (same FEA runs -> ~0)
    ''' <summary>
    ''' This constant has two roles. It is the severity threshold in Calculate that decides whether
    ''' SnapPoint's x limits the valid stroke. It is also the slope factor of the straight tail in
    ''' Kms_OnePoint.
    ''' </summary>
    Private Const SNAP_SOFT_FRAC As Double = 0.15     ' |dK/dX| > 15%*K(0)/node = SOFT
    ' kms hump drop = 10% of K(0)/node = BAD (even if there's a deep basin after it)
    Private Const HUMP_BAD_FRAC As Double = 0.1
    Private Const HUMP_CAUTION_FRAC As Double = 0.02   ' kms hump drop > 2%*K(0)/node = CAUTION
    ' kms basin = flat/dipping, not Compelling until 10%/node depth is found
    Private Const BASIN_CAUTION_FRAC As Double = 0.1
    ' Trailing-side extension: smoothstep blend over [breakX, breakX*BLEND_FACTOR],
    ' then a straight extension beyond breakX*BLEND_FACTOR.
    Private Const BLEND_FACTOR As Double = 1.35
    ' --------------------------------------------------

    '================= FEA-anchored v1 bending field ==============
    ' Per-profile PF anchors: full R(alpha,zeta) / Z(alpha,zeta) / S(alpha,zeta)
    ' fields from the PF store CSV, preloaded once (static).
    Public Shared PFStoreInfo As String = ""            ' user-facing load summary (set by EnsurePF)
    ''' <summary>
    ''' Nothing means the store has not been loaded yet. EnsurePF replaces it with a list, possibly
    ''' empty, on first use and never reloads it, so every later call sees the same anchors for the
    ''' life of the process.
    ''' </summary>
    Private Shared _pf As List(Of PFAnchor) = Nothing   ' preloaded once (static)

    ''' <summary>
    ''' PF_NT and PF_NL fix both the array sizes allocated for each anchor and the number of CSV
    ''' fields EnsurePF reads per row. Changing either one changes the expected row layout.
    ''' </summary>
    Private Shared ReadOnly PF_NT As Integer = 80     ' alpha nodes (matches EdgeKmsData.NPTS)
    Private Shared ReadOnly PF_NL As Integer = 11     ' history nodes per run (fractions 0..1 of stroke)
    ''' <summary>
    ''' This is a bare file name. ResolvePFStorePath looks for it only in the application base
    ''' directory.
    ''' </summary>
    Private Shared ReadOnly PF_STORE_FILE As String = "EdgePFStore.csv"


    '================= PUBLIC ENTRY POINT =================

    Private Shared Function ClassifyKmsCurve(c As EdgeKmsCurve) As String
        ' Grades one direction's anchor curve as GOOD, CAUTION or BAD from the shape of its K
        ' nodes. The tolerance eps is 5% of K(0). A Nothing curve or a non-positive K(0) is BAD
        ' outright.
        If c Is Nothing Then Return "BAD"
        Dim n As Integer = EdgeKmsData.NPTS
        Dim K0 As Double = c.K(0)
        If K0 <= 0.0 Then Return "BAD"   ' degenerate (neg Kms / no data) must be BAD
        Dim eps As Double = 0.05 * K0
        ' One pass finds the indices of the global maximum and global minimum. The strict
        ' comparisons keep the earliest index when values tie.
        Dim imax As Integer = 0, imin As Integer = 0
        For i As Integer = 1 To n - 1
            If c.K(i) > c.K(imax) Then imax = i
            If c.K(i) < c.K(imin) Then imin = i
        Next
        ' interior secondary max after the basin -> BAD
        If imax >= 2 AndAlso imax <= n - 4 AndAlso c.K(imax) >= K0 + eps Then
            ' This block runs only when the peak sits in the interior (index 2 through n-4) and
            ' stands at least eps above K(0). If the curve later falls by eps or more below that
            ' peak, the curve is BAD. Example with K(0) = 10: eps is 0.5, a peak of 11 followed by
            ' a low of 10.4 is a drop of 0.6, so BAD.
            Dim followMin As Double = c.K(imax)
            For i As Integer = imax To n - 1
                If c.K(i) < followMin Then followMin = c.K(i)
            Next
            If c.K(imax) - followMin >= eps Then Return "BAD"
        End If
        ' recovers?
        If imin >= n - 3 AndAlso c.K(n - 1) < c.K(n - 3) Then Return "BAD"
        ' Otherwise the curve is GOOD only if the final node climbs at least eps above the
        ' minimum. With K(0) = 10, a minimum of 7 and a last value of 7.3, 7.3 is below 7.5, so
        ' the result is CAUTION.
        If c.K(n - 1) >= c.K(imin) + eps Then Return "GOOD"
        Return "CAUTION"
    End Function

    Private Shared Function WorstVerdict(a As String, b As String) As String
        ' The ordering is BAD over CAUTION over GOOD. Any other string, including an empty one,
        ' counts as GOOD.
        If a = "BAD" OrElse b = "BAD" Then Return "BAD"
        If a = "CAUTION" OrElse b = "CAUTION" Then Return "CAUTION"
        Return "GOOD"
    End Function


    Private Shared Function CardModulus(card As String) As Double
        ' Returns the nominal modulus in MPa for each known material card; Calculate uses it to
        ' rescale anchor K to the design modulus. Only exact card names match.
        Select Case card
            Case "NBR_SBR_Rubber_MR" : Return 12.0
            Case "SURROUND_FOAM_POLYETHER_PU" : Return 0.3
            Case "SURROUND_CLOTH_TREATED" : Return 50.0
            Case Else : Return 0.0   ' unknown card -> no cross-modulus (avoid wrong ratio)
        End Select
    End Function

    ''' <summary>
    ''' Each step reads fields that earlier steps wrote. Geometry supplies ActiveW and the radii.
    ''' The H_pp budget supplies the clamped r.H_pp that every Kms formula uses. Kms feeds K2 and
    ''' the flat Xmax. Calc_Kms_TriRadius stores r.TR for the mass step, and the curves need K2 and
    ''' X_break. Any failure returns early with IsValid False and a message; otherwise IsValid ends
    ''' True.
    ''' </summary>
    Public Shared Function Calculate(p As EdgeParams) As EdgeResult
        Dim r As New EdgeResult()

        ' Validate
        Dim errMsg = Validate(p)
        ' Validate returns an empty string only when every check passed. Any message stops the run
        ' here, before any geometry is computed.
        If errMsg <> String.Empty Then
            r.IsValid = False
            r.ValidationMessage = errMsg
            Return r
        End If

        ' Geometry + Type-driven roll-radius
        Calc_Geometry(p, r)

        ' H_pp governance
        Calc_H_pp_budget(p, r)
        ' Routes to profile-specific formula
        Select Case p.Type
            ' Type codes run from 0 to 6. Validate already rejects other codes, so the Case Else
            ' below only repeats that guard.
            Case 0 : Calc_Kms_HalfRoll(p, r)
            Case 1 : Calc_Kms_InvertedRoll(p, r)
            Case 2 : Calc_Kms_Flat(p, r)
            Case 3 : Calc_Kms_Accordion(p, r)
            Case 4 : Calc_Kms_TriRadius(p, r)
            Case 5 : Calc_Kms_DoubleRoll(p, r)
            Case 6 : Calc_Kms_NRoll(p, r)
            Case Else
                r.IsValid = False
                r.ValidationMessage = $"Unknown edge type: {p.Type}"
                Return r
        End Select
        ' A failed tri-radius solve or a degenerate arc leaves Kms at 0. This guard stops the run
        ' before K2 is scaled from it and before anything inverts it.
        If r.Kms <= 0 Then
            r.IsValid = False
            r.ValidationMessage = "Kms <= 0 - check inputs"
            Return r
        End If
        ' K2 + Xbreak

        Calc_K2_and_Xbreak(p, r)
        ' Xmax here comes from the analytic model. When anchors are used, the data block below
        ' overwrites Xmax, Xmax_pos, Xmax_neg and Xmax20.
        Calc_Xmax(p, r)

        ' Mass
        Calc_Edge_Mass(p, r)

        ' X-arrays (Kms, Fx, Eta)
        Build_Kms_Curve(p, r)
        ' Build_Fx_Curve integrates r.Kms_curve, so it must run after Build_Kms_Curve. Both arrays
        ' come from the analytic Kms, K2 and X_break, and the data block below does not rebuild
        ' them even when it replaces r.Kms.
        Build_Fx_Curve(p, r)

        ' The Eta curve reads X_break_pos and X_break_neg, so it needs Calc_K2_and_Xbreak to have
        ' run first.
        Build_Eta_Curve(p, r)

        ' The range check uses the analytic geometry and the clamped H_pp, so the data path below
        ' does not affect it.
        CheckValidatedRange(p, r)

        ' ---------- blend push/pull anchors by nearest-distance of the kms anchor dataset ----------
        r.UsingData = False : r.PushKms = Nothing : r.PullKms = Nothing
        ' This text label is stored in EngineMode and logged. It is reassigned as the data path
        ' progresses. _engDist stays -1 when no anchor distance is ever computed.
        Dim _engMode As String = "analytic"
        Dim _engDist As Double = -1
        ' PF code: Half Roll with first roll down -> 1, Triangle accordion -> 7, else the type
        Dim _pfc As Integer = If(p.Type = 0 AndAlso Not p.FirstRollUp, 1, If(p.Type = 3 AndAlso p.PleatProfile = 1, 7, p.Type))
        ' extra signature dim: roll count for code 5/6, pleat count for code 3/7, else 1
        Dim _pfExtra As Double
        ' Example: an N-Roll with 3 rolls adds 3.0 to the signature, and an Accordion with 0
        ' pleats is floored to 1.
        Select Case _pfc
            Case 6 : _pfExtra = p.N_rolls
            Case 5 : _pfExtra = 2.0                                        ' labeled 5 is hard-wired at N=2
            Case 3, 7 : _pfExtra = Math.Max(1, p.N_pleats)
            Case Else : _pfExtra = 1.0
        End Select
        ' Tri-Radius: R2 radius and R2 Ctr enter the distance
        Dim _pfExR2 As Boolean = (_pfc = 4)
        ' Only the tri-radius code adds the R2 radius and R2 centre terms to the anchor distance.
        Dim _pfExR2Ctr As Boolean = (_pfc = 4)
        ' The centre-flat width enters the signature only for roll codes 5 and 6, and is floored
        ' at zero.
        Dim _pfExC0 As Double = If(_pfc = 5 OrElse _pfc = 6, Math.Max(0.0, p.CenterFlat), 0.0)
        ' Three cases fall back to analytic before any distance is computed: no store loaded, a
        ' profile code with no key, or an empty material card.
        If KmsData Is Nothing Then
            _engMode = "NO STORE LOADED -> analytic"
        ElseIf EdgeKmsData.ProfileKey(_pfc) = "" Then
            _engMode = "profile not in data -> analytic"
        ElseIf p.MaterialCard = "" Then
            _engMode = "material not in data -> analytic"
        Else
            ' distance includes the mode key + the extra dims of the FEA signature
            Dim _d As Double = KmsData.NearestDistance(_pfc, p.MaterialCard, r.H_pp, p.T, p.ID, p.OD, _pfExtra, _pfExR2, p.R2Rad, _pfExR2Ctr, p.R2Ctr, _pfExC0)
            ' Records whose anchors were actually used. All later lookups pass _mcUsed, while the
            ' log and mode messages still show p.MaterialCard.
            Dim _mcUsed As String = p.MaterialCard
            ' Cross-material fallback: the foam and cloth cards borrow each other's
            ' anchors when their own are missing.
            If Double.IsInfinity(_d) Then
                Dim _fb As String = ""
                If p.MaterialCard = "SURROUND_FOAM_POLYETHER_PU" Then
                    _fb = "SURROUND_CLOTH_TREATED"
                ElseIf p.MaterialCard = "SURROUND_CLOTH_TREATED" Then
                    _fb = "SURROUND_FOAM_POLYETHER_PU"
                End If
                If _fb <> "" Then
                    Dim _dfb As Double = KmsData.NearestDistance(_pfc, _fb, r.H_pp, p.T, p.ID, p.OD, _pfExtra, _pfExR2, p.R2Rad, _pfExR2Ctr, p.R2Ctr, _pfExC0)
                    ' The search switches to the other card only if that card has anchors.
                    ' Otherwise the distance stays infinite and the no-anchor branch below runs.
                    If Not Double.IsInfinity(_dfb) Then _mcUsed = _fb : _d = _dfb
                End If
            End If
            _engDist = _d
            ' When neither card has anchors, both verdicts are set to BAD while the analytic Kms,
            ' Xmax and curves are kept unchanged.
            If Double.IsInfinity(_d) Then
                r.SnapVerdict = "BAD" : r.MarkedVerdict = "BAD"
                _engMode = $"analytic — no anchors for {EdgeKmsData.ProfileKey(_pfc)}/{p.MaterialCard}"
            Else
                ' Covered means the nearest anchor lies within KMS_DATA_MAX_DIST in signature
                ' distance. Beyond that, the data is still used but is labelled as extrapolated,
                ' and a GOOD verdict is demoted to CAUTION.
                r.Covered = (_d <= KMS_DATA_MAX_DIST)
                ' This nearest-anchor verdict is provisional. It is overwritten by the curve-based
                ' verdict whenever both blended curves exist.
                r.MarkedVerdict = KmsData.NearestVerdict(_pfc, _mcUsed, r.H_pp, p.T, p.ID, p.OD, _pfExtra, _pfExR2, p.R2Rad, _pfExR2Ctr, p.R2Ctr, _pfExC0)
                ' For Accordion designs with the first roll down, push and pull are swapped: push
                ' reads the "N" anchors and pull reads the "P" anchors.
                Dim _swapPushPull As Boolean = (p.Type = 3 AndAlso Not p.FirstRollUp)
                Dim _cPush As EdgeKmsCurve = KmsData.BlendDirection(_pfc, _mcUsed, r.H_pp, p.T, p.ID, p.OD, _pfExtra, _pfExR2, p.R2Rad, _pfExR2Ctr, p.R2Ctr, _pfExC0, If(_swapPushPull, "N"c, "P"c))
                Dim _cPull As EdgeKmsCurve = KmsData.BlendDirection(_pfc, _mcUsed, r.H_pp, p.T, p.ID, p.OD, _pfExtra, _pfExR2, p.R2Rad, _pfExR2Ctr, p.R2Ctr, _pfExC0, If(_swapPushPull, "P"c, "N"c))
                ' If either direction has no blended curve, the whole data override is skipped and
                ' the analytic results stand, although Covered and MarkedVerdict remain set.
                If _cPush IsNot Nothing AndAlso _cPull IsNot Nothing Then
                    ' Anchor K is linear in E: scale by the design modulus over the card's modulus.
                    Dim _cm As Double = CardModulus(_mcUsed)
                    ' Rescaling happens only when the card modulus is known and the design E
                    ' differs from it. Example: the rubber card at 12 MPa with E = 6 halves every
                    ' K node in both curves.
                    If _cm > 0.0 AndAlso p.E > 0.0 AndAlso Math.Abs(p.E - _cm) > 0.0000001 Then
                        Dim _er As Double = p.E / _cm
                        For _i As Integer = 0 To EdgeKmsData.NPTS - 1
                            _cPush.K(_i) *= _er : _cPull.K(_i) *= _er
                        Next
                    End If
                    r.PushKms = _cPush : r.PullKms = _cPull : r.UsingData = True
                    _engMode = If(r.Covered, "DATA", $"DATA-EXTRAP (dist {_d:F2})")
                    ' The mode text notes borrowed anchors, so a reader of the log can see that
                    ' another card's curves were rescaled by modulus alone.
                    If _mcUsed <> p.MaterialCard Then _engMode += $"  [{_mcUsed} anchors, E-scaled — equal-ν linear pair]"
                    ' K at x = 0 from the blended pair becomes the small-signal Kms. A NaN or
                    ' non-positive value leaves the analytic Kms in place and skips the valley
                    ' ratio.
                    Dim _psC As Double = EdgeKmsData.SampleKms(_cPush, _cPull, 0.0)
                    If Not Double.IsNaN(_psC) AndAlso _psC > 0 Then
                        ' The valley ratio is the lowest K over both curves divided by K at 0,
                        ' floored at 0. K(0) = 2 N/mm with a lowest value of 1.5 gives 0.75; a
                        ' curve that never dips below its start gives 1.
                        Dim _vMin As Double = _psC
                        For _i As Integer = 0 To EdgeKmsData.NPTS - 1
                            If _cPush.K(_i) < _vMin Then _vMin = _cPush.K(_i)
                            If _cPull.K(_i) < _vMin Then _vMin = _cPull.K(_i)
                        Next
                        r.KmsValleyRatio = Math.Max(0.0, _vMin / _psC)
                    End If
                    ' Kms and Cms are replaced together so that Cms = 1/Kms still holds. K2 and
                    ' the break points keep their analytic values.
                    If Not Double.IsNaN(_psC) AndAlso _psC > 0 Then r.Kms = _psC : r.Cms = 1.0 / _psC  ' Kms in N/mm
                    Dim seP As Double, seL As Double
                    Dim sxPush As Double = SnapPoint(_cPush, seP)
                    Dim sxPull As Double = SnapPoint(_cPull, seL)
                    r.SnapSeverityPush = seP : r.SnapSeverityPull = seL
                    r.SnapSeverity = Math.Min(seP, seL)
                    ' A severity below SNAP_SOFT_FRAC (the steepest force slope under 15% of K(0),
                    ' possibly negative) limits the valid stroke to the snap x. Otherwise the
                    ' whole anchor range Xmax is valid. Example: K(0) = 2 with a minimum slope of
                    ' 0.1 gives 0.05, so the stroke is cut at the snap point.
                    r.XValidPush = If(seP < SNAP_SOFT_FRAC, sxPush, _cPush.Xmax)
                    r.XValidPull = If(seL < SNAP_SOFT_FRAC, sxPull, _cPull.Xmax)
                    ' Verdict
                    r.SnapVerdict = WorstVerdict(ClassifyKmsCurve(_cPush), ClassifyKmsCurve(_cPull))
                    r.MarkedVerdict = r.SnapVerdict
                    ' An extrapolated design cannot report GOOD, so a GOOD result is lowered to
                    ' CAUTION in both verdict fields.
                    If Not r.Covered AndAlso r.SnapVerdict = "GOOD" Then r.SnapVerdict = "CAUTION" : r.MarkedVerdict = "CAUTION"
                    Dim bP As Boolean, bL As Boolean
                    ' XC75 is the smaller stroke at which either direction's K reaches K(0)/0.75.
                    ' The bounded flag is True when at least one direction actually reached that
                    ' target inside its range.
                    r.XC75 = Math.Min(XCfromCurve(_cPush, 0.75, bP), XCfromCurve(_cPull, 0.75, bL)) : r.XC75_Bounded = If(bP, True, bL)
                    r.XC50 = Math.Min(XCfromCurve(_cPush, 0.5, bP), XCfromCurve(_cPull, 0.5, bL)) : r.XC50_Bounded = If(bP, True, bL)
                    ' Each direction's stroke limit is the smaller of the anchor edge X and the
                    ' snap-limited valid X. Xmax keeps the tighter direction and Xmax20 the looser
                    ' one.
                    r.Xmax_pos = Math.Min(_cPush.Xedge, r.XValidPush)
                    r.Xmax_neg = Math.Min(_cPull.Xedge, r.XValidPull)
                    r.Xmax = Math.Min(r.Xmax_pos, r.Xmax_neg)
                    r.Xmax20 = Math.Max(r.Xmax_pos, r.Xmax_neg)
                End If
            End If
        End If
        r.EngineMode = _engMode
        ' This line is appended after CheckValidatedRange's messages, so the engine line always
        ' comes last in ValidationMessages.
        r.ValidationMessages.Add($"ⓘ engine: {_engMode}  prof={EdgeKmsData.ProfileKey(_pfc)}  " &
                                 $"mat={p.MaterialCard}  H_pp={r.H_pp:F2}  dist={_engDist:F2}  Kms0={r.Kms:F3}")
        ' ------------------------------------------------------------------------------------
        r.IsValid = True
        r.ValidationMessage = "OK"
        Return r
    End Function


    '================= PUBLIC QUERIES =================

    ''' <summary>Evaluate Kms (force per unit X) at signed displacement X [mm].</summary>
    Public Shared Function Kms_At(r As EdgeResult, x As Double) As Double
        ' An invalid result gives 0 for every x.
        If Not r.IsValid Then Return 0
        ' FEA-anchored, direction-blended K(x) when the data store matched.
        If r.UsingData AndAlso r.PushKms IsNot Nothing AndAlso r.PullKms IsNot Nothing Then
            ' The anchor pair covers both signs of x. A NaN from SampleKms falls through to the
            ' analytic model below.
            Dim _v As Double = EdgeKmsData.SampleKms(r.PushKms, r.PullKms, x)
            If Not Double.IsNaN(_v) Then Return _v
        End If
        ' Analytic fallback (no anchor store / no anchor for this profile x material):
        If x >= 0 Then Return Kms_OnePoint(r.Kms, r.K2_pos, r.X_break_pos, x)
        Return Kms_OnePoint(r.Kms, r.K2_neg, r.X_break_neg, Math.Abs(x))
    End Function

    ''' <summary>
    ''' Treats K·x at each node as the force and finds where its slope is lowest, using central
    ''' differences on the uniform grid h = Xmax/(n-1). Returns that x and sets severity to the
    ''' slope divided by K(0). A Nothing curve or zero Xmax returns 0 with severity 1. A
    ''' non-positive K(0) returns Xmax with severity 1.
    ''' </summary>
    Public Shared Function SnapPoint(c As EdgeKmsCurve, ByRef severity As Double) As Double
        severity = 1.0
        If c Is Nothing OrElse c.Xmax <= 0.0 Then Return 0.0
        Dim n As Integer = EdgeKmsData.NPTS
        Dim K0 As Double = c.K(0)
        If K0 <= 0.0 Then Return c.Xmax
        Dim h As Double = c.Xmax / (n - 1)
        Dim minSlope As Double = Double.MaxValue
        Dim snap As Double = c.Xmax
        For i As Integer = 1 To n - 2
            ' Example central difference with h = 0.1: K = 2 at x = 0.9 gives F = 1.8, and K = 1.6
            ' at x = 1.1 gives F = 1.76, so s = (1.76 - 1.8) / 0.2 = -0.2, a falling force.
            Dim sPrev As Double = c.K(i - 1) * ((i - 1) * h)
            Dim s As Double = (c.K(i + 1) * ((i + 1) * h) - sPrev) / (2 * h)
            ' The strict < keeps the first x when slopes tie. Only interior nodes 1 through n-2
            ' are tested.
            If s < minSlope Then
                minSlope = s
                snap = i * h
            End If
        Next
        severity = minSlope / K0
        Return snap
    End Function

    ''' <summary>
    ''' For every hump, reports the largest fractional drop from its top to the lowest value after
    ''' it. A peak of 10 with a later minimum of 8 gives 0.2. A Nothing curve or zero Xmax gives 0.
    ''' </summary>
    Public Shared Function KmsHumpDrop(c As EdgeKmsCurve) As Double
        If c Is Nothing OrElse c.Xmax <= 0.0 Then Return 0.0
        Dim n As Integer = EdgeKmsData.NPTS
        Dim worst As Double = 0.0
        For i As Integer = 1 To n - 2
            Dim Khere As Double = c.K(i)
            ' A hump is a positive node strictly above its left neighbour and not below its right
            ' neighbour. The left edge of a flat top therefore qualifies.
            If Khere > 0.0 AndAlso Khere > c.K(i - 1) AndAlso Khere >= c.K(i + 1) Then
                Dim minK As Double = Khere
                For j As Integer = i + 1 To n - 1
                    If c.K(j) < minK Then minK = c.K(j)
                Next
                Dim drop As Double = (Khere - minK) / Khere
                If drop > worst Then worst = drop
            End If
        Next
        Return worst
    End Function


    ' Largest Kms basin = 1 - min(K)/K(0)
    Public Shared Function BasinDepth(c As EdgeKmsCurve) As Double
        ' Example: K(0) = 10 with a lowest node of 7 gives a basin depth of 0.3. A non-positive
        ' K(0) returns 0.
        If c Is Nothing OrElse c.Xmax <= 0.0 Then Return 0.0
        Dim n As Integer = EdgeKmsData.NPTS
        Dim K0 As Double = c.K(0)
        If K0 <= 0.0 Then Return 0.0
        ' minK starts at K(0), so the depth is never negative and is 0 for a curve that never
        ' drops below its start.
        Dim minK As Double = K0
        For i As Integer = 0 To n - 1
            If c.K(i) < minK Then minK = c.K(i)
        Next
        Return (K0 - minK) / K0
    End Function

    ' Does the Kms curve recover at full X (past the basin)?
    Public Shared Function Recovers(c As EdgeKmsCurve) As Boolean
        ' The comparison is strict, so a curve that ends exactly at K(0) does not count as
        ' recovering.
        If c Is Nothing OrElse c.Xmax <= 0.0 Then Return False
        Dim n As Integer = EdgeKmsData.NPTS
        Return (c.K(n - 1) > c.K(0))    ' most forward X has higher Kms than Kms(0)
    End Function

    ''' <summary>
    ''' Finds the earliest x at which K rises to K(0)/cmin, interpolating linearly between nodes. It
    ''' reports through bounded whether the target was reached at all.
    ''' </summary>
    Public Shared Function XCfromCurve(c As EdgeKmsCurve, cmin As Double, ByRef bounded As Boolean) As Double
        ' earliest forward X at whose K reaches K(0) / cmin
        bounded = False
        ' A cmin outside the open interval (0, 1) returns 0 with bounded False.
        If c Is Nothing OrElse c.Xmax <= 0.0 OrElse cmin <= 0.0 OrElse cmin >= 1.0 Then Return 0.0
        Dim K0 As Double = c.K(0)
        If K0 <= 0.0 Then Return c.Xmax
        ' With cmin = 0.75 and K(0) = 3, the target is 4.
        Dim target As Double = K0 / cmin
        Dim n As Integer = EdgeKmsData.NPTS
        Dim h As Double = c.Xmax / (n - 1)
        For i As Integer = 1 To n - 1
            Dim K As Double = c.K(i)
            If K >= target Then
                bounded = True
                Dim Kp As Double = c.K(i - 1)
                If K > Kp Then
                    ' Interpolation example with h = 0.5 and i = 10: K = 3.8 then 4.2 around the
                    ' target 4 gives f = 0.5, so x = 4.5 + 0.25 = 4.75.
                    Dim f As Double = (target - Kp) / (K - Kp)
                    Return (i - 1) * h + f * h
                End If
                Return i * h
            End If
        Next
        ' If the target is never reached, the result is the curve's full range and bounded stays
        ' False.
        Return c.Xmax
    End Function
    '================= TRI-RADIUS SOLVER =================

    ''' <summary>
    ''' 2-tangency solve for H (crown) constraint.
    ''' Given ID, OD, inner &amp; outer lips, H_pp, R2: find R1, R3, and arc angles.
    ''' </summary>
    Public Shared Function SolveTriRadius(ID As Double, OD As Double,
                                 InnerLip As Double, OuterLip As Double,
                                 H_pp As Double, R2Rad As Double,
                                 R2Ctr As Double) As TriRadiusGeometry
        ' Public wrapper over the solver. It does not run Validate's range checks first, so the
        ' caller gets the solver's own error messages.
        Return TriRadius_Solve(ID, OD, InnerLip, OuterLip, H_pp, R2Rad, R2Ctr)
    End Function

    '================= VALIDATION =================

    Private Shared Function Validate(p As EdgeParams) As String
        ' Returns the first failing check's message. The order matters because later checks assume
        ' earlier ones passed, for example a positive W.
        If p.ID <= 0 Then Return "ID must be > 0"
        If p.OD <= p.ID Then Return "OD must be greater than ID"
        If p.InnerLip < 0 Then Return "InnerLip must be >= 0"
        If p.OuterLip < 0 Then Return "OuterLip must be >= 0"

        ' W must exceed 0.5 mm. ID 100 with OD 101 gives exactly 0.5 and is rejected.
        Dim W As Double = (p.OD - p.ID) / 2
        If W <= 0.5 Then
            Return "Active Width too small — widen OD-ID gap"
        End If

        If p.T <= 0 Then Return "T must be > 0"
        If p.E <= 0 Then Return "E must be > 0"
        If p.Eta < 0 Then Return "Eta must be >= 0"
        ' Poisson's ratio must lie in the open interval (0, 0.5), so both 0 and 0.5 are rejected.
        If p.Nu <= 0 OrElse p.Nu >= 0.5 Then Return "Nu must be in (0, 0.5)"
        If p.Rho <= 0 Then Return "Rho must be > 0"
        ' SafetyPct is later used as a percentage of the geometric height maximum, so 100 allows
        ' the full geometric height.
        If p.SafetyPct <= 0 OrElse p.SafetyPct > 100 Then Return "SafetyPct must be in (0, 100]"

        Select Case p.Type
            Case 0, 1
                ' Roll types need only a positive height here. Calc_H_pp_budget enforces the upper
                ' cap by clamping rather than by rejection.
                If p.H_pp <= 0 Then Return "H_pp must be > 0 for roll types"
            ' Flat has no height check. Calc_H_pp_budget forces its H_pp to 0 regardless of the
            ' input.
            Case 2
            Case 3
                ' The Triangle pleat profile allows as few as 2 pleats; other profiles need 3.
                ' Both are capped at 7.
                Dim minPleats As Integer = If(p.PleatProfile = 1, 2, 3)
                If p.N_pleats < minPleats OrElse p.N_pleats > 7 Then
                    Return $"N_pleats must be {minPleats}–7 (FEA-anchored range" &
                           If(minPleats = 3, "; Triangle N=2 pending — see FEA_RUNS_NEEDED)", ")")
                End If
                If p.H_pp <= 0 Then Return "H_pp must be > 0"
                Dim pitch As Double = W / p.N_pleats
                ' 2*(H/2) equals H, so pleats taller than 1.5 pitches are rejected. W = 20 with 4
                ' pleats gives a pitch of 5 and allows H up to 7.5, which the budget then clamps
                ' to pitch × SafetyPct.
                If 2 * (p.H_pp / 2) > pitch * 1.5 Then
                    Return "Accordion pleats too tall — reduce H_pp or increase N_pleats"
                End If
            Case 4
                If p.H_pp <= 0 Then Return "Height (H) must be > 0"
                If p.R2Rad <= 0 Then Return "R2 Radius must be > 0"
                If p.R2Rad >= p.H_pp Then
                    Return $"R2 ({p.R2Rad:F2}) must be < Height ({p.H_pp:F2})"
                End If
                ' R2Ctr is measured from the inner edge of the active width and must lie in the
                ' middle third, with a 1e-6 tolerance. W = 30 allows 10 to 20 mm.
                If p.R2Ctr < W / 3 - 0.000001 OrElse p.R2Ctr > 2 * W / 3 + 0.000001 Then
                    Return $"R2 Ctr ({p.R2Ctr:F2}) must be between W/3 ({W / 3:F2}) and 2W/3 ({2 * W / 3:F2}) mm"
                End If
                Dim ri As Double = p.R2Ctr
                Dim ro As Double = W - p.R2Ctr
                ' The crown circle must clear both edges, so each distance to the R2 centre must
                ' exceed R2.
                If ri <= p.R2Rad + 0.000001 Then
                    Return $"R2 Ctr must be > R2 ({p.R2Rad:F2} mm) from inner edge"
                End If
                If ro <= p.R2Rad + 0.000001 Then
                    Return $"R2 Ctr must be < {(W - p.R2Rad):F2} mm (W − R2)"
                End If
                Dim maxRi As Double = Math.Max(ri, ro)
                ' The height must exceed both distances to the R2 centre. W = 30 with R2Ctr = 12
                ' gives 12 and 18, so H must be above 18.
                If p.H_pp <= maxRi + 0.000001 Then
                    Return $"Height must be > {maxRi:F2} mm (larger of distances to R2 Ctr) for bullet shape"
                End If
                ' After the simple checks, this runs the real solver so that degenerate flanks are
                ' reported as validation failures. It uses p.H_pp, which the budget later keeps
                ' unchanged for this type apart from a 0.1 floor.
                Dim trProbe = TriRadius_Solve(p.ID, p.OD, p.InnerLip, p.OuterLip, p.H_pp, p.R2Rad, p.R2Ctr)
                If Not trProbe.IsValid Then Return $"Tri-Radius: {trProbe.ErrorMsg}"
            Case 5
                If p.H_pp <= 0 Then Return "H_pp must be > 0"
                If p.CenterFlat < 0 Then Return "CenterFlat must be >= 0"
                ' Each double roll spans (W - C0)/2. W = 20 with C0 = 4 gives 8 mm per roll and a
                ' maximum height of 4.
                Dim w5ptc As Double = (W - p.CenterFlat) / 2
                If w5ptc <= 0.5 Then Return "CenterFlat too wide — no room left for the rolls"
                Dim ehMax5 As Double = 0.5 * w5ptc
                If p.H_pp > ehMax5 + 0.000001 Then
                    Return $"H_pp ({p.H_pp:F2}) too tall — max {ehMax5:F2} mm (semicircle: effective pitch / 2)"
                End If
            Case 6
                If p.H_pp <= 0 Then Return "H_pp must be > 0"
                If p.N_rolls < 2 Then Return "N_rolls must be >= 2"
                If p.N_rolls > 3 Then Return "N_rolls must be <= 3 in this beta (N4–7 FEA queued — see FEA_RUNS_NEEDED)"
                If p.NRollProfile <> 0 Then Return "NRollProfile must be 0 (Arc) — Triangle removed; use Accordion"
                If p.CenterFlat < 0 Then Return "CenterFlat must be >= 0"
                ' Each N-Roll arc spans (W - (N-1)·C0)/N. W = 30, N = 3 and C0 = 3 give 8 mm per
                ' arc and a maximum height of 4.
                Dim w6rl As Double = (W - (p.N_rolls - 1) * p.CenterFlat) / p.N_rolls
                If w6rl <= 0.5 Then Return "CenterFlat too wide — no room left for the rolls"
                Dim ehMax6 As Double = 0.5 * w6rl
                If p.H_pp > ehMax6 + 0.000001 Then
                    Return $"H_pp ({p.H_pp:F2}) too tall — max {ehMax6:F2} mm (semicircle: effective pitch / 2)"
                End If
            Case Else
                Return $"Unknown edge type: {p.Type}"
        End Select

        ' Only Inverted Roll may have a larger negative break fraction. For every other type,
        ' C_break_neg must not exceed C_break_pos.
        If p.Type <> 1 AndAlso p.C_break_neg > p.C_break_pos Then Return "C_break_neg > C_break_pos — only valid for Inverted Roll (Type 1)"
        ' Both break fractions must lie in the open interval (0, 1), because they multiply the
        ' height to place X_break.
        If p.C_break_pos <= 0 OrElse p.C_break_pos >= 1 Then Return "C_break_pos must be in (0,1)"
        If p.C_break_neg <= 0 OrElse p.C_break_neg >= 1 Then Return "C_break_neg must be in (0,1)"
        If p.K2_scale <= 0 Then Return "K2_scale must be > 0"

        Return String.Empty
    End Function

    '================= GEOMETRY =================

    Private Shared Sub Calc_Geometry(p As EdgeParams, r As EdgeResult)
        r.Type = p.Type
        ' The roll radii are set equal to the surround edges, so the R_c used by the half-roll,
        ' flat and mass formulas is the mean surround radius.
        r.R_inner = p.ID / 2
        r.R_outer = p.OD / 2
        r.R_mean = (r.R_inner + r.R_outer) / 2      ' mean surround radius
        r.R_roll_inner = r.R_inner                  ' Inner roll radius = R_inner
        r.R_roll_outer = r.R_outer                  ' Outer roll radius = R_outer
        r.ActiveW = (p.OD - p.ID) / 2
        r.RollChord = r.ActiveW
        ' The annulus area is π(Ro² - Ri²). ID 100 with OD 150 gives π(75² - 50²) ≈ 9817 mm².
        r.Sd_surround = Math.PI * (r.R_outer ^ 2 - r.R_inner ^ 2)
        ' Type 1 always reports FirstRollUp as False in the result, whatever the input says.
        r.FirstRollUp = (p.Type <> 1) AndAlso p.FirstRollUp  ' Type 1 stays DOWN regardless of FirstRollUp
        r.N_pleats = p.N_pleats
        ' Pitch is set only for Accordion with a positive pleat count. Otherwise it keeps
        ' EdgeResult's default.
        If p.Type = 3 AndAlso p.N_pleats > 0 Then r.Pitch = r.ActiveW / p.N_pleats
    End Sub


    ''' <summary>
    ''' Caps the requested height at SafetyPct of the profile's geometric maximum and floors it at
    ''' 0.1 mm. Half roll example with W = 20: the raw maximum is 10, and with 80% safety the cap is
    ''' 8. A request of 9 becomes 8, and a request of 0.05 becomes 0.1.
    ''' </summary>
    Private Shared Sub Calc_H_pp_budget(p As EdgeParams, r As EdgeResult)
        r.SafetyPct = p.SafetyPct
        Select Case p.Type
            Case 2   ' Flat: no dome
                ' Flat gets zero height, so its EffSafetyPct and AspectRatio both come out 0.
                r.H_pp_max_raw = 0.0
                r.H_pp_max_safe = 0.0
                r.H_pp = 0.0
            Case 3   ' Accordion: per-pleat pitch
                ' With 0 pleats the whole width is used as the pitch. Validate normally excludes
                ' pleat counts below 2.
                Dim pitch3 As Double = If(p.N_pleats > 0, r.ActiveW / p.N_pleats, r.ActiveW)
                r.H_pp_max_raw = pitch3
                r.H_pp_max_safe = r.H_pp_max_raw * p.SafetyPct / 100
                r.H_pp = Math.Min(p.H_pp, r.H_pp_max_safe)
                r.H_pp = Math.Max(0.1, r.H_pp)
            Case 4   ' Tri-Radius: explicit H constraint, no cap (validator checks bullet-shape rules)
                ' Tri-Radius is not capped. Raw and safe both equal H, so EffSafetyPct always
                ' comes out 100.
                r.H_pp = Math.Max(0.1, p.H_pp)
                r.H_pp_max_raw = r.H_pp
                r.H_pp_max_safe = r.H_pp
            Case 5   ' Double-Roll: semicircle on (W - C0)/2
                ' This uses the same per-roll span as Validate's check, floored at 0.5 mm so the
                ' cap stays positive.
                Dim w5 As Double = Math.Max(0.5, (r.ActiveW - Math.Max(0.0, p.CenterFlat)) / 2)
                r.H_pp_max_raw = 0.5 * w5
                r.H_pp_max_safe = r.H_pp_max_raw * p.SafetyPct / 100
                r.H_pp = Math.Min(p.H_pp, r.H_pp_max_safe)
                r.H_pp = Math.Max(0.1, r.H_pp)
            Case 6   ' N-Roll: semicircle on (W - (N-1)*C0)/N, most-constrained roll
                Dim nR As Integer = Math.Max(2, p.N_rolls)
                ' The roll count is floored at 2 and the per-roll span at 0.5 mm, matching
                ' Calc_Kms_NRoll.
                Dim wR As Double = Math.Max(0.5, (r.ActiveW - CDbl(nR - 1) * Math.Max(0.0, p.CenterFlat)) / CDbl(nR))
                r.H_pp_max_raw = 0.5 * wR
                r.H_pp_max_safe = r.H_pp_max_raw * p.SafetyPct / 100
                r.H_pp = Math.Min(p.H_pp, r.H_pp_max_safe)
                r.H_pp = Math.Max(0.1, r.H_pp)
            Case Else
                ' HalfRoll / InvertedRoll
                r.H_pp_max_raw = r.ActiveW / 2
                r.H_pp_max_safe = r.H_pp_max_raw * p.SafetyPct / 100
                r.H_pp = Math.Min(p.H_pp, r.H_pp_max_safe)
                r.H_pp = Math.Max(0.1, r.H_pp)
        End Select
        ' H_eff always equals H_pp here.
        r.H_eff = r.H_pp ' per-pleat for accordion, per-edge for others
        ' Example: H = 8 of a raw maximum of 10 gives an EffSafetyPct of 80.
        r.EffSafetyPct = If(r.H_pp_max_raw > 0, 100.0 * r.H_pp / r.H_pp_max_raw, 0.0)
        r.AspectRatio = If(r.ActiveW > 0, r.H_pp / r.ActiveW, 0.0)
    End Sub

    '================= KMS CALCULATIONS =================

    ' Closed-form arc-segment compliance.
    ' LaTeX form:  C_b = 3 R^3 \theta / [ E T^3 2 \pi R_c ]
    ' We take Kms = 1/C_b; units EXPLICIT mm^3 / MPa, factor 3/(2*Pi) folded in.
    Private Shared Function Cms_Arc(R As Double, theta As Double, R_c As Double,
                            E As Double, T As Double) As Double
        ' Compliance grows with R³·θ and falls with E, T³ and R_c. Doubling T divides the
        ' compliance by 8, so Kms rises eightfold.
        Return (3.0 * R ^ 3 * theta) / (E * T ^ 3 * 2 * Math.PI * R_c)
    End Function

    ' Inverts the old triangular patch (Sheet2) at lines 12-13 to get arc-radius
    ' R and arc-angle theta from the user's H_pp target.
    '   R = (H^2 + (W/2)^2) / (2H)         meaning: the radius of the circle
    '                                      passing through both anchors and with
    '                                      center on y-axis at distance (R-H)
    '                                      from the chord
    '   theta = 2 * atan2((W/2), (R - H))  the angle subtended by the chord
    '                                      as seen from the arc center
    Private Shared Function Arc_RadiusFromHpp(H_pp As Double, W As Double) As Double
        ' Example: H = 5 and W = 20 give R = (25 + 100)/10 = 12.5 mm. When H equals W/2, R equals
        ' H, a semicircle.
        If H_pp <= 0 OrElse W <= 0 Then Return 0.0
        Dim halfCW As Double = W / 2.0
        Return (H_pp ^ 2 + halfCW ^ 2) / (2.0 * H_pp)
    End Function

    Private Shared Function Arc_ThetaFromHpp(H_pp As Double, W As Double) As Double
        If H_pp <= 0 OrElse W <= 0 Then Return 0.0
        Dim halfCW As Double = W / 2.0
        Dim R As Double = Arc_RadiusFromHpp(H_pp, W)
        ' Continuing the example, atan2(10, 7.5) ≈ 0.9273, so θ ≈ 1.8546 rad. For a semicircle R -
        ' H = 0, atan2 gives π/2, and θ = π.
        Return 2.0 * Math.Atan2(halfCW, R - H_pp)
    End Function


    '----- Half Roll -----
    Private Shared Sub Calc_Kms_HalfRoll(p As EdgeParams, r As EdgeResult)
        ' The half roll is a single arc spanning the whole active width.
        Dim Rarc As Double = Arc_RadiusFromHpp(r.H_pp, r.ActiveW)
        Dim theta As Double = Arc_ThetaFromHpp(r.H_pp, r.ActiveW)
        ' A zero radius or angle gives zero Kms, which Calculate then rejects.
        If Rarc <= 0 OrElse theta <= 0 Then r.Kms = 0 : r.Cms = 0 : Return
        Dim R_c As Double = (r.R_roll_inner + r.R_roll_outer) / 2
        Dim Cb As Double = Cms_Arc(Rarc, theta, R_c, p.E, p.T)
        r.Cms = Cb
        r.Kms = 1.0 / Cb
    End Sub

    '----- Inverted Roll -----
    Private Shared Sub Calc_Kms_InvertedRoll(p As EdgeParams, r As EdgeResult)
        ' Placeholder unsupported shape (unknown R, theta, R_c). Routes through Arc
        Calc_Kms_HalfRoll(p, r)
    End Sub

    '----- Flat -----
    Private Shared Sub Calc_Kms_Flat(p As EdgeParams, r As EdgeResult)
        ' Unlike the arc formulas, this one uses Poisson's ratio and the fourth powers of both
        ' edge radii, so widening the annulus raises the compliance sharply.
        Dim R_inner As Double = r.R_roll_inner
        Dim R_outer As Double = r.R_roll_outer
        Dim R_c As Double = (R_inner + R_outer) / 2
        ' A mean radius of zero or less gives zero Kms, which Calculate then rejects.
        If R_c <= 0 Then r.Kms = 0 : r.Cms = 0 : Return

        ' Homogeneous flat-plate bending:
        '   Cms = 3(1-ν²)(Ro⁴-Ri⁴) / [16π E T³ R_c²]

        Dim cmsNum As Double = 3.0 * (1.0 - p.Nu ^ 2) * (R_outer ^ 4 - R_inner ^ 4)
        Dim cmsDen As Double = 16 * Math.PI * p.E * p.T ^ 3 * R_c ^ 2
        r.Cms = cmsNum / cmsDen
        r.Kms = 1.0 / r.Cms
    End Sub

    '----- Accordion -----
    Private Shared Sub Calc_Kms_Accordion(p As EdgeParams, r As EdgeResult)
        ' The pleat count is floored at 1 so the pitch never divides by zero.
        Dim nP As Integer = Math.Max(1, p.N_pleats)
        Dim pitch As Double = r.ActiveW / nP                 ' horizontal pleat pitch
        Dim Rarc As Double = Arc_RadiusFromHpp(r.H_pp, pitch)
        Dim theta As Double = Arc_ThetaFromHpp(r.H_pp, pitch)
        If Rarc <= 0 OrElse theta <= 0 Then r.Kms = 0 : r.Cms = 0 : Return
        Dim R_c As Double = r.R_mean
        Dim CbSingle As Double = Cms_Arc(Rarc, theta, R_c, p.E, p.T)
        ' Compliances in series add. Four pleats give four times one pleat's compliance, so Kms is
        ' a quarter of a single pleat's stiffness.
        r.Cms = nP * CbSingle    ' nP in series
        r.Kms = 1.0 / r.Cms
    End Sub

    '----- TriRadius -----
    Private Shared Sub Calc_Kms_TriRadius(p As EdgeParams, r As EdgeResult)
        ' The solve uses the clamped H_pp. TR, R1 and R3 are stored even when the solve fails, for
        ' plotting and for the mass step.
        Dim tr As TriRadiusGeometry = TriRadius_Solve(p.ID, p.OD, p.InnerLip, p.OuterLip, r.H_pp, p.R2Rad, p.R2Ctr)
        r.TR = tr
        r.R2Rad = p.R2Rad                  ' store user R2 for plot rendering
        r.R2Ctr = p.R2Ctr
        r.R1 = tr.R1
        r.R3 = tr.R3
        If Not tr.IsValid Then
            r.Kms = 0 : r.Cms = 0
            Return
        End If

        ' Tri-Radius has an inner R1 arc, a center R2 arc, and outer R3 arc
        Dim R_c_inner_tr As Double = r.R_roll_inner + p.R2Ctr  ' R_c of the central roll
        ' Arc centre x values are measured from the inner edge, so adding R_roll_inner gives the
        ' absolute ring radius each arc bends around.
        Dim R_c_inner As Double = r.R_roll_inner + tr.C1x ' variable
        Dim R_c_outer As Double = r.R_roll_inner + tr.C3x ' variable

        Dim Cb1 As Double = Cms_Arc(tr.R1, tr.Theta_inner, R_c_inner, p.E, p.T)
        Dim Cb2 As Double = Cms_Arc(p.R2Rad, tr.Theta_crown, R_c_inner_tr, p.E, p.T)
        Dim Cb3 As Double = Cms_Arc(tr.R3, tr.Theta_outer, R_c_outer, p.E, p.T)
        ' The three arcs are in series, so their compliances add.
        r.Cms = Cb1 + Cb2 + Cb3
        r.Kms = 1.0 / r.Cms
        ' This is a compliance-weighted radius. Cb values of 1, 2 and 1 with radii 20, 5 and 20
        ' give (20 + 10 + 20)/4 = 12.5 mm. Effective_R later returns it for the K2 step.
        r.R_eff_derived = (Cb1 * tr.R1 + Cb2 * p.R2Rad + Cb3 * tr.R3) / r.Cms
    End Sub

    '----- N-Roll (Arc profile, all crowns): N arcs in series on (W - (N-1)*C0)/N -----
    Private Shared Sub Calc_Kms_NRoll(p As EdgeParams, r As EdgeResult)
        ' The roll count is floored at 2 and the span at 0.5 mm, the same as in the budget and the
        ' mass step.
        Dim nR As Integer = Math.Max(2, p.N_rolls)
        Dim wR As Double = Math.Max(0.5, (r.ActiveW - CDbl(nR - 1) * Math.Max(0.0, p.CenterFlat)) / CDbl(nR))  ' effective pitch
        Dim Rarc As Double = Arc_RadiusFromHpp(r.H_pp, wR)
        Dim theta As Double = Arc_ThetaFromHpp(r.H_pp, wR)
        If Rarc <= 0 OrElse theta <= 0 Then r.Kms = 0 : r.Cms = 0 : Return
        Dim R_c As Double = r.R_mean
        Dim CbSingle As Double = Cms_Arc(Rarc, theta, R_c, p.E, p.T)
        ' The N identical arcs are in series, so the total compliance is N times one arc's
        ' compliance.
        r.Cms = nR * CbSingle    ' N in series
        r.Kms = 1.0 / r.Cms
        ' R_eff_derived is set to the radius of a single roll arc.
        r.R_eff_derived = Rarc
    End Sub

    '----- Double Roll -----
    Private Shared Sub Calc_Kms_DoubleRoll(p As EdgeParams, r As EdgeResult)
        ' Arc profile: 2 arcs in series on (W - C0)/2. C0=0 default. Pitch is not an input.
        Dim w2 As Double = Math.Max(0.5, (r.ActiveW - Math.Max(0.0, p.CenterFlat)) / 2)
        ' The radius and angle come from the span of one roll. The centre flat adds no compliance
        ' here.
        Dim Rarc As Double = Arc_RadiusFromHpp(r.H_pp, w2)
        Dim theta As Double = Arc_ThetaFromHpp(r.H_pp, w2)
        If Rarc <= 0 OrElse theta <= 0 Then r.Kms = 0 : r.Cms = 0 : Return
        Dim R_c As Double = r.R_mean
        Dim CbSingle As Double = Cms_Arc(Rarc, theta, R_c, p.E, p.T)
        ' The two arcs are in series, so the total compliance is twice one arc's compliance.
        r.Cms = 2 * CbSingle   ' 2 in series
        r.Kms = 1.0 / r.Cms
        r.R_eff_derived = Rarc
    End Sub

    '================= Tri-Radius CALCULATION (S-Curve II) =================

    Private Shared Function TriRadius_Solve(ID As Double, OD As Double,
                                  InnerLip As Double, OuterLip As Double,
                                  H_pp As Double, R2 As Double,
                                  R2Ctr As Double) As TriRadiusGeometry
        ' Works in coordinates across the active width, from the inner edge (x = 0) to W, with y
        ' upward. The inner arc R1 is centred at (R1, 0) and passes through (0, 0). The outer arc
        ' R3 is centred at (W - R3, 0) and passes through (W, 0). The crown R2 is centred at
        ' (R2Ctr, H - R2), so its top sits at height H. Failures return IsValid False with a
        ' message rather than throwing.
        Dim res As New TriRadiusGeometry()
        Dim W As Double = (OD - ID) / 2

        ' These guards repeat Validate's conditions so that SolveTriRadius is also protected when
        ' it is called directly.
        If W <= 0.1 Then res.IsValid = False : res.ErrorMsg = "Active width <= 0" : Return res
        If H_pp <= 0.01 Then res.IsValid = False : res.ErrorMsg = "H_pp must be > 0" : Return res
        If R2 <= 0 Then res.IsValid = False : res.ErrorMsg = "R2 must be > 0" : Return res
        If H_pp <= R2 Then res.IsValid = False : res.ErrorMsg = "H must be > R2" : Return res

        Dim R2Ctr_inner As Double = R2Ctr
        Dim R2Ctr_outer As Double = W - R2Ctr
        If R2Ctr_inner <= R2 + 0.000001 Then
            res.IsValid = False
            res.ErrorMsg = $"R2 Ctr too close to inner edge — need R2 Ctr > {R2:F2} mm (R2)"
            Return res
        End If
        If R2Ctr_outer <= R2 + 0.000001 Then
            res.IsValid = False
            res.ErrorMsg = $"R2 Ctr too close to outer edge — need R2 Ctr < {(W - R2):F2} mm (W - R2)"
            Return res
        End If

        ' Internal tangency of the inner arc with the crown requires the distance between C1 and
        ' C2 to equal R1 - R2. Expanding gives R1 = (ri² + H² - 2HR2)/(2(ri - R2)), and R3 follows
        ' the same way. Example: W = 30, R2Ctr = 15, R2 = 4 and H = 10 give Base_H = 20 and R1 =
        ' R3 = 245/22 ≈ 11.14 mm.
        Dim Base_H As Double = (H_pp * H_pp) - (2 * H_pp * R2)
        Dim R1 As Double = (R2Ctr_inner * R2Ctr_inner + Base_H) / (2 * (R2Ctr_inner - R2))
        Dim R3 As Double = (R2Ctr_outer * R2Ctr_outer + Base_H) / (2 * (R2Ctr_outer - R2))

        ' The flanks must be larger than the crown. At or below R2, the tangency ratio R1/(R1 -
        ' R2) below breaks down.
        If R1 <= R2 Then res.IsValid = False : res.ErrorMsg = "R1 <= R2 — degenerate inner flank" : Return res
        If R3 <= R2 Then res.IsValid = False : res.ErrorMsg = "R3 <= R2 — degenerate outer flank" : Return res

        ' arc centres
        Dim C1x As Double = R1, C1y As Double = 0.0
        Dim C2x As Double = R2Ctr, C2y As Double = H_pp - R2
        Dim C3x As Double = W - R3, C3y As Double = 0.0

        ' Each tangent point lies on the line of centres at distance R1 from C1, so the step from
        ' C1 toward C2 is scaled by R1/(R1 - R2). Because C1y = 0, only the height term remains in
        ' J1y.
        Dim rho1 As Double = R1 / (R1 - R2)
        Dim J1x As Double = C1x + rho1 * (C2x - C1x), J1y As Double = rho1 * (H_pp - R2)
        Dim rho3 As Double = R3 / (R3 - R2)
        Dim J2x As Double = C3x + rho3 * (C2x - C3x), J2y As Double = rho3 * (H_pp - R2)

        ' The inner arc starts at the inner edge point, which is at angle π seen from C1, and
        ' sweeps clockwise to J1. Subtracting 2π when needed keeps the swept angle positive.
        Dim Start_inner As Double = Math.Atan2(0 - C1y, 0 - C1x)
        Dim Mid_inner As Double = Math.Atan2(J1y - C1y, J1x - C1x)
        If Mid_inner > Start_inner Then Mid_inner -= 2 * Math.PI
        res.Theta_inner = Start_inner - Mid_inner

        ' The crown runs from J2 to J1. The start angle is wrapped below the end angle so that the
        ' sweep is positive.
        Dim End_crown As Double = Math.Atan2(J1y - C2y, J1x - C2x)
        Dim Start_crown As Double = Math.Atan2(J2y - C2y, J2x - C2x)
        If Start_crown > End_crown Then Start_crown -= 2 * Math.PI
        res.Theta_crown = End_crown - Start_crown

        ' The outer arc runs from the outer edge point (W, 0) to J2, with the same wrapping rule.
        Dim End_outer As Double = Math.Atan2(J2y - C3y, J2x - C3x)
        Dim Start_outer As Double = Math.Atan2(0 - C3y, W - C3x)
        If Start_outer > End_outer Then Start_outer -= 2 * Math.PI
        res.Theta_outer = End_outer - Start_outer

        res.C1x = C1x : res.C1y = C1y : res.C2x = C2x : res.C2y = C2y : res.C3x = C3x : res.C3y = C3y
        res.J1x = J1x : res.J1y = J1y : res.J2x = J2x : res.J2y = J2y
        res.R1 = R1 : res.R3 = R3
        res.IsValid = True : res.ErrorMsg = "OK"
        Return res
    End Function


    '================= K2 + BREAK POINTS =================


    Private Shared Function AngleBetween(ax As Double, ay As Double, bx As Double, by As Double) As Double
        ' Returns the unsigned angle between two vectors, from 0 to π radians. The cosine is
        ' clamped to [-1, 1] so rounding cannot make Acos return NaN. A near-zero vector gives 0.
        Dim dotP As Double = (ax * bx) + (ay * by)
        Dim magA As Double = Math.Sqrt(ax ^ 2 + ay ^ 2)
        Dim magB As Double = Math.Sqrt(bx ^ 2 + by ^ 2)
        If magA < 0.000000000001 OrElse magB < 0.000000000001 Then Return 0.0
        Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, dotP / (magA * magB))))
    End Function


    ''' <summary>
    ''' K2 = Kms * (Pi / (2 R_eff))^2 * K2_scale
    ''' Physical push curve K2: applied PAST X_break.
    '''   Pos (outer) X>0:  K2_pos = K2.
    '''   Neg (inner) X&lt;0:  K2_neg = K2_pos
    ''' X_break: user knob c_break % of H_eff.
    ''' </summary>
    Private Shared Sub Calc_K2_and_Xbreak(p As EdgeParams, r As EdgeResult)
        ' R_eff for Tri-Radius reads r.R_eff_derived, which Calc_Kms_TriRadius set, so this step
        ' must follow the Kms step.
        Dim R_eff As Double = Effective_R(p, r)
        Dim H_eff As Double = r.H_pp  ' disambig variable

        ' Example: Kms = 2 N/mm and R_eff = 10 mm give (π/20)² ≈ 0.02467, so K2base ≈ 0.0493.
        ' K2_scale then multiplies it.
        Dim K2base As Double = r.Kms * ((Math.PI / (2.0 * R_eff)) ^ 2)
        Dim K2 As Double = K2base * p.K2_scale

        r.K2_pos = K2
        r.K2_neg = K2

        ' This fills R_eff_derived for profiles whose Kms step left it at zero or below, such as
        ' half roll, flat and accordion.
        If r.R_eff_derived <= 0 Then r.R_eff_derived = R_eff

        ' isFlat covers both Flat and Accordion. Flat leaves in its own branch first, so the
        ' isFlat branch below handles only Accordion.
        Dim isFlat As Boolean = (p.Type = 2) OrElse (p.Type = 3)
        If p.Type = 2 Then
            ' Flat-plate clamped-free (derived-beam): K = 3π·E·T·wC / L^3, L=W.
            Dim wC As Double = (p.ID + p.OD) / 4
            Dim denom As Double = Math.Max(0.5, r.ActiveW)
            Dim K_slo As Double = 3.0 * Math.PI * p.E * p.T * wC / denom ^ 3
            r.K2_pos = K_slo : r.K2_neg = K_slo
            ' X_break is the x at which ½·K_slo·x² equals Kms. A near-zero K_slo falls back to a
            ' quarter of the width, and the result is capped at that quarter, so W = 25 caps it at
            ' 6.25 mm.
            Dim u_3 As Double = If(K_slo > 1.0E-6, Math.Sqrt(Math.Max(1.0E-6, 2.0 * r.Kms / K_slo)), denom * 0.25)
            r.X_break_pos = Math.Min(denom * 0.25, u_3) : r.X_break_neg = r.X_break_pos
            Return
        End If
        If isFlat Then
            ' Accordion uses the average of the two break fractions on both sides. H = 4 with
            ' fractions 0.6 and 0.4 gives 2.0 mm on each side.
            Dim cb_joint As Double = (p.C_break_pos + p.C_break_neg) / 2.0
            r.X_break_pos = cb_joint * H_eff : r.X_break_neg = r.X_break_pos
            Return
        End If
        ' Inverted Roll, or Half Roll with the first roll down, swaps which fraction applies to
        ' positive x. H = 8 with pos 0.6 and neg 0.4 gives +4.8 / -3.2 normally and +3.2 / -4.8
        ' when convex.
        Dim convex As Boolean = (p.Type = 1) OrElse (p.Type = 0 AndAlso Not p.FirstRollUp)
        Dim cbPast As Double = If(convex, p.C_break_neg, p.C_break_pos)   ' X past  X_break
        Dim cbNear As Double = If(convex, p.C_break_pos, p.C_break_neg)   ' X inside X_break
        r.X_break_pos = cbPast * H_eff : r.X_break_neg = cbNear * H_eff
    End Sub

    '================= X-AXIS ARRAYS (Kms, Fx, Eta, E, P) =================

    Private Shared Function CProf_Edge(typeIdx As Integer) As Double
        ' Map edge type to a stiffening-power profile exponent.
        ' (Obsolete but harmless; only used in Calc_Xmax.)
        Select Case typeIdx
            Case 0, 1 : Return 0.8262 ' Half/Inverted roll: Arc arc-coefficient
            Case 2 : Return 1.0     ' Flat
            Case 3 : Return 1.0     ' Accordion
            Case 4 : Return 0.9     ' Tri-Radius
            Case 5 : Return 0.8262  ' Double Roll: two arcs on half span
            Case 6 : Return 0.8262  ' N-Roll: N series arcs on (W - (N-1)*C0)/N
            Case Else : Return 1.0
        End Select
    End Function


    ''' <summary>
    ''' Returns the arc radius of the span that governs each profile's Kms formula. It falls back to
    ''' half that span when the arc radius is zero. Tri-Radius returns R_eff_derived, or the mean of
    ''' its three radii if that is not set.
    ''' </summary>
    Private Shared Function Effective_R(p As EdgeParams, r As EdgeResult) As Double
        Select Case p.Type
            ' Example: W = 20 and H = 5 give R_eff = 12.5 mm.
            Case 0, 1 : Dim R0 As Double = Arc_RadiusFromHpp(r.H_pp, r.ActiveW) : Return If(R0 > 0, R0, r.ActiveW / 2)
            Case 2 : Return r.ActiveW / 2
            Case 3 : Dim pitch3 As Double = If(p.N_pleats > 0, r.ActiveW / p.N_pleats, r.ActiveW) : Dim Rp As Double = Arc_RadiusFromHpp(r.H_pp, pitch3) : Return If(Rp > 0, Rp, pitch3 / 2)
            Case 4 : Return If(r.R_eff_derived > 0, r.R_eff_derived, (r.R1 + p.R2Rad + r.R3) / 3)
            Case 5 : Dim w5 As Double = Math.Max(0.5, (r.ActiveW - Math.Max(0.0, p.CenterFlat)) / 2) : Dim R5 As Double = Arc_RadiusFromHpp(r.H_pp, w5) : Return If(R5 > 0, R5, w5 / 2)
            Case 6 : Dim nR As Integer = Math.Max(2, p.N_rolls) : Dim wR As Double = Math.Max(0.5, (r.ActiveW - CDbl(nR - 1) * Math.Max(0.0, p.CenterFlat)) / CDbl(nR)) : Dim R6 As Double = Arc_RadiusFromHpp(r.H_pp, wR) : Return If(R6 > 0, R6, wR / 2)
            Case Else : Return r.ActiveW / 2
        End Select
    End Function


    ''' <summary>
    ''' Xmax_pos / Xmax_neg: stroke range from H_eff and the profile slope coefficient,
    ''' split by c_break_pos / c_break_neg for roll and Tri-Radius types.
    ''' Xmax = Min(Xmax_pos, Xmax_neg)
    ''' </summary>
    Private Shared Sub Calc_Xmax(p As EdgeParams, r As EdgeResult)
        Dim H_eff As Double = r.H_pp
        Dim Xmax As Double
        If p.Type = 2 Then  ' Flat: derived-beam clamped-free extent (paired with X_break)
            ' Flat repeats the X_break formula, so its Xmax equals X_break_pos and both directions
            ' are equal.
            Dim wC As Double = (p.ID + p.OD) / 4, denom As Double = Math.Max(0.5, r.ActiveW)
            Dim K_slo As Double = 3.0 * Math.PI * p.E * p.T * wC / denom ^ 3
            Dim u_3 As Double = If(K_slo > 1.0E-6, Math.Sqrt(Math.Max(1.0E-6, 2.0 * r.Kms / K_slo)), denom * 0.25)
            r.Xmax_pos = Math.Min(denom * 0.25, u_3)
            r.Xmax_neg = r.Xmax_pos : r.Xmax = r.Xmax_pos : r.Xmax20 = r.Xmax
            Return
        End If


        Dim nPleats As Integer = 1
        If p.Type = 3 Then nPleats = Math.Max(1, p.N_pleats)
        Dim prof_e As Double = CProf_Edge(p.Type)

        ' A profile exponent of 1 gives 10.8. The roll value 0.8262 gives about 8.38, and 0.9
        ' gives about 9.39.
        Dim slopeCoeff As Double = 10.8 * Math.Pow(Math.Max(0.01, prof_e), 1.33)

        Dim XmaxEdge As Double = H_eff * nPleats
        Dim stiffCap As Double = H_eff * slopeCoeff
        ' With these coefficients and Validate's limit of 7 pleats, the height term XmaxEdge is
        ' the smaller of the two, so XmaxBase is H times the pleat count.
        Dim XmaxBase As Double = Math.Min(stiffCap, XmaxEdge)


        If p.Type = 0 OrElse p.Type = 1 OrElse p.Type = 4 Then
            ' Example for a half roll with H = 8: XmaxBase = 8, cbPast = 0.6, cbNear = 0.4 and the
            ' average is 0.5, giving Xmax_pos = 9.6, Xmax_neg = 6.4 and Xmax = 6.4. The average is
            ' floored at 0.01.
            Dim cb_avg As Double = Math.Max(0.01, (p.C_break_pos + p.C_break_neg) / 2.0)
            Dim convex As Boolean = (p.Type = 1) OrElse (p.Type = 0 AndAlso Not p.FirstRollUp)
            Dim cbPast As Double = If(convex, p.C_break_neg, p.C_break_pos)   ' X past Xbreak (bigger)
            Dim cbNear As Double = If(convex, p.C_break_pos, p.C_break_neg)   ' X inside Xbreak (smaller)
            r.Xmax_pos = XmaxBase * (cbPast / cb_avg)
            r.Xmax_neg = XmaxBase * (cbNear / cb_avg)
        Else
            r.Xmax_pos = XmaxBase : r.Xmax_neg = XmaxBase
        End If

        r.Xmax = Math.Min(r.Xmax_pos, r.Xmax_neg)
        ' In the analytic model Xmax20 equals Xmax. Only the data path sets it to the looser
        ' direction.
        r.Xmax20 = r.Xmax
    End Sub

    ''' <summary>
    ''' K(xAbs) = Kms₀ + K2·xAbs²                                for xAbs ≤ X_break
    '''         = L1 + s(t)·(L2 - L1)                            for X_break &lt; xAbs ≤ X_break₂
    '''         = L2 + SNAP_SOFT_FRAC·K2·X_break·(xAbs - X_break₂)  for xAbs &gt; X_break₂
    ''' where X_break₂ = X_break·BLEND_FACTOR, t = (xAbs-X_break)/(X_break₂-X_break),
    ''' s(t) = 10t³-15t⁴+6t⁵ (smoothstep), L1 = Kms₀ + K2·X_break²,
    ''' L2 = L1 + 0.25·K2·X_break·(X_break₂-X_break).
    ''' </summary>
    Private Shared Function Kms_OnePoint(Kms0 As Double, K2 As Double, Xbrk As Double,
                                         xAbs As Double) As Double

        ' Worked example: Kms0 = 1, K2 = 0.01 and Xbrk = 4 give X_break_2 = 5.4, L1 = 1.16 and L2
        ' = 1.174. Then x = 2 gives 1.04, and x = 8 gives 1.174 + 0.006 × 2.6 ≈ 1.1896.
        Dim X_break_2 As Double = Xbrk * BLEND_FACTOR
        Dim L1_base As Double = Kms0 + K2 * Xbrk ^ 2
        Dim L2_mid As Double = L1_base + 0.25 * K2 * Xbrk * (X_break_2 - Xbrk)


        ' The three pieces join in value. At Xbrk the quadratic equals L1 and t = 0. At X_break_2,
        ' s(1) = 1 gives L2, which is where the straight tail starts.
        If xAbs <= Xbrk Then
            Return Kms0 + K2 * xAbs ^ 2

        ElseIf xAbs <= X_break_2 Then
            Dim t As Double = (xAbs - Xbrk) / (X_break_2 - Xbrk)
            ' This polynomial gives s(0) = 0 and s(1) = 1 with zero slope at both ends. At t =
            ' 0.5, s = 0.125 × 4 = 0.5.
            Dim s As Double = t ^ 3 * (10 - 15 * t + 6 * t ^ 2)
            Return L1_base + s * (L2_mid - L1_base)

        Else
            Return L2_mid + SNAP_SOFT_FRAC * K2 * Xbrk * (xAbs - X_break_2)
        End If
    End Function


    ''' <summary>Kms array at X = ± i*dX (i 0..n). Signed so the plot can mirror Fx and Eta across the neutral axis.</summary>
    Private Shared Sub Build_Kms_Curve(p As EdgeParams, r As EdgeResult)
        ' The curve has 2·X_steps + 1 points, and index X_steps is x = 0. X_max_plot = 10 with
        ' X_steps = 50 gives a step of 0.2 mm.
        r.Kms_curve.Clear()
        Dim dX As Double = p.X_max_plot / p.X_steps
        For i As Integer = -p.X_steps To p.X_steps
            Dim x As Double = i * dX

            Dim km As Double = If(x >= 0,
                              Kms_OnePoint(r.Kms, r.K2_pos, r.X_break_pos, x),
                              Kms_OnePoint(r.Kms, r.K2_neg, r.X_break_neg, Math.Abs(x)))
            ' Each side uses its own K2 and break point, so the curve is symmetric only when the
            ' two break points are equal.
            r.Kms_curve.Add(New PointD(x, km))
        Next
    End Sub


    ''' <summary>
    ''' Fx array = running trapezoidal integral of Kms(x) from X=0 outwards on both sides.
    ''' </summary>
    Private Shared Sub Build_Fx_Curve(p As EdgeParams, r As EdgeResult)
        ' Kms→Fx via trapezoidal integration: Fx(ξ) = ∫₀^ξ Kms dx
        r.Fx_curve.Clear()
        ' Fewer than three points cannot hold a centre point plus one step on each side, so Fx is
        ' left empty.
        If r.Kms_curve.Count < 3 Then Return
        Dim nK As Integer = r.Kms_curve.Count
        ' nhalf is the index of x = 0 in Kms_curve, which relies on Build_Kms_Curve's symmetric
        ' layout.
        Dim nhalf As Integer = p.X_steps
        Dim forcePos As New List(Of PointD)
        forcePos.Add(New PointD(0, 0))
        Dim force As Double = 0.0
        ' Walks from x = 0 toward +X_max, adding trapezoids. Kms values of 2.0 and 2.2 N/mm over
        ' 0.2 mm add 0.42 N.
        For i As Integer = nhalf To nK - 2
            force += (r.Kms_curve(i).Y + r.Kms_curve(i + 1).Y) / 2.0 * (r.Kms_curve(i + 1).X - r.Kms_curve(i).X)
            forcePos.Add(New PointD(r.Kms_curve(i + 1).X, force))
        Next

        Dim forceNeg As New List(Of PointD)
        force = 0.0
        ' Walks from x = 0 toward -X_max. The negative step makes the force negative on that side,
        ' so Fx is odd whenever Kms is even.
        For i As Integer = nhalf To 1 Step -1
            force += (r.Kms_curve(i).Y + r.Kms_curve(i - 1).Y) / 2.0 * (r.Kms_curve(i - 1).X - r.Kms_curve(i).X)
            forceNeg.Add(New PointD(r.Kms_curve(i - 1).X, force))
        Next

        ' The negative-side points are reversed into ascending x. The final list runs from -X_max
        ' to +X_max with a single (0, 0) point and has the same length as Kms_curve.
        forceNeg.Reverse()
        r.Fx_curve.AddRange(forceNeg)
        r.Fx_curve.AddRange(forcePos)
    End Sub


    ''' <summary> Eta(x) = Eta inside [-X_break,+X_break], rising linearly with |x|/X_break beyond </summary>
    Private Shared Sub Build_Eta_Curve(p As EdgeParams, r As EdgeResult)
        ' Builds the damping curve on the same x grid as the Kms curve.
        r.Eta_curve.Clear()
        Dim dX As Double = p.X_max_plot / p.X_steps
        Dim EtaBase As Double = p.Eta
        For i As Integer = -p.X_steps To p.X_steps
            Dim x As Double = i * dX
            Dim xAbs As Double = Math.Abs(x)
            Dim xb As Double = If(x >= 0, r.X_break_pos, r.X_break_neg)
            ' Beyond the break, damping rises by 50% of Eta per multiple of X_break: x = 2·X_break
            ' gives 1.5·Eta and x = 3·X_break gives 2·Eta.
            Dim eta_x As Double = If(xAbs <= xb, EtaBase, EtaBase * (1.0 + 0.5 * (xAbs / xb - 1.0)))
            r.Eta_curve.Add(New PointD(x, eta_x))
        Next
    End Sub


    ''' <summary>
    ''' check validated range (surround_KmsCms.xls Sheet9).
    ''' Sets r.InValidatedRange + r.ProfileIsCalibrated + r.ValidationMessages.
    ''' r.IsValid stays TRUE (no numerical-guard failure) — this is a flag, not a fail.
    ''' </summary>
    Private Shared Sub CheckValidatedRange(p As EdgeParams, r As EdgeResult)
        ' Collects one message for each parameter outside its band and never fails the result.
        Dim issues As New List(Of String)

        If p.T < V1_T_MIN OrElse p.T > V1_T_MAX Then
            issues.Add($"T={p.T:F2} mm outside V1 band [{V1_T_MIN:F1}, {V1_T_MAX:F1}]")
        End If
        If r.H_pp < V1_H_MIN OrElse r.H_pp > V1_H_MAX Then
            issues.Add($"H_dome={r.H_pp:F2} mm outside V1 band [{V1_H_MIN:F1}, {V1_H_MAX:F1}]")
        End If
        If r.ActiveW < V1_W_MIN OrElse r.ActiveW > V1_W_MAX Then
            issues.Add($"W_active={r.ActiveW:F2} mm outside V1 band [{V1_W_MIN:F1}, {V1_W_MAX:F1}]")
        End If
        If r.R_mean < V1_R_MIN OrElse r.R_mean > V1_R_MAX Then
            issues.Add($"R_mean={r.R_mean:F1} mm outside V1 band [{V1_R_MIN:F1}, {V1_R_MAX:F1}]")
        End If
        If p.E < V1_E_MIN OrElse p.E > V1_E_MAX Then
            issues.Add($"E={p.E:F1} MPa outside V1 band [{V1_E_MIN:F1}, {V1_E_MAX:F1}]")
        End If
        ' ν band depends on material family — accept either rubber [0.45, 0.49] or cloth [0.27, 0.32]
        Dim nuIsRubber As Boolean = p.Nu >= V1_NU_RUBBER_MIN AndAlso p.Nu <= V1_NU_RUBBER_MAX
        Dim nuIsCloth As Boolean = p.Nu >= V1_NU_CLOTH_MIN AndAlso p.Nu <= V1_NU_CLOTH_MAX
        If Not nuIsRubber AndAlso Not nuIsCloth Then
            issues.Add($"ν={p.Nu:F2} outside V1 bands (rubber/foam [{V1_NU_RUBBER_MIN:F2}, {V1_NU_RUBBER_MAX:F2}] or cloth [{V1_NU_CLOTH_MIN:F2}, {V1_NU_CLOTH_MAX:F2}])")
        End If

        r.ValidationMessages.AddRange(issues)
        ' InValidatedRange is True only when no band was violated.
        r.InValidatedRange = (issues.Count = 0)
        ' In this code the profile is always reported as not calibrated, whatever the range
        ' result.
        r.ProfileIsCalibrated = False   ' V0/V1 both await C0/T_ref/Gamma_H/Gamma_W fits
        r.ModelVersion = "V0-Castigliano (FEA fits pending)"
    End Sub

    '================= MASS =================

    Private Shared Sub Calc_Edge_Mass(p As EdgeParams, r As EdgeResult)
        ' Edge mass = (flange areas + roll surface) * T * density
        Dim rhoM As Double = p.Rho / 1000000    ' kg/m^3 to g/mm^3

        ' Surround flange areas (mm^2)
        Dim A_flange_inner As Double = Math.PI * ((r.R_inner + p.InnerLip) ^ 2 - r.R_inner ^ 2)
        ' The inner flange is the annulus from R_inner outward by InnerLip. The outer flange is
        ' the annulus from R_outer inward by OuterLip.
        Dim A_flange_outer As Double = Math.PI * (r.R_outer ^ 2 - (r.R_outer - p.OuterLip) ^ 2)

        ' Edge area = flanges + roll surface (mean-radius approximation)
        Dim L_rollS As Double = Calc_Roll_Surface(p, r)
        ' The total material area in mm² is both flanges plus the developed roll surface.
        Dim A_mat As Double = A_flange_inner + A_flange_outer + L_rollS

        ' Area (mm²) × T (mm) × density (g/mm³) gives grams. 1200 kg/m³ becomes 0.0012 g/mm³, so
        ' 5000 mm² at 1 mm weighs 6 g.
        r.M_edge_total = A_mat * p.T * rhoM
        ' The half mass is exactly half the total.
        r.M_edge_half = r.M_edge_total / 2.0

    End Sub


    ' Per-edge roll surface = 2πR_c·L_roll_edge, with R_c = (R_roll_inner+R_roll_outer)/2.
    Private Shared Function Calc_Roll_Surface(p As EdgeParams, r As EdgeResult) As Double
        ' The roll surface is the circumference at the mean radius times the developed length of
        ' the profile section.
        Dim R_c As Double = (r.R_roll_inner + r.R_roll_outer) / 2.0
        Dim L_rollS As Double
        Select Case p.Type
            Case 0, 1
                Dim Ra As Double = Arc_RadiusFromHpp(r.H_pp, r.ActiveW)
                Dim th As Double = Arc_ThetaFromHpp(r.H_pp, r.ActiveW)
                ' Example: H = 5 and W = 20 give an arc length of 12.5 × 1.8546 ≈ 23.18 mm,
                ' against a straight width of 20.
                Dim la As Double = Ra * th                  ' arc length half-roll
                L_rollS = 2.0 * Math.PI * R_c * la
            Case 2
                L_rollS = 2.0 * Math.PI * R_c * r.ActiveW                      ' flat edge
            Case 3
                ' Accordion: N pleats of pitch W/N
                Dim nP As Integer = Math.Max(1, p.N_pleats)
                Dim pitch3 As Double = r.ActiveW / nP
                Dim Ra As Double = Arc_RadiusFromHpp(r.H_pp, pitch3)
                Dim th As Double = Arc_ThetaFromHpp(r.H_pp, pitch3)
                Dim la As Double = Ra * th                                      ' per-pleat arc length
                L_rollS = 2.0 * Math.PI * R_c * nP * la
            Case 4
                ' This reads r.TR, which Calc_Kms_TriRadius stored earlier in Calculate. If the
                ' solve failed, the surface falls back to the straight width.
                If r.TR.IsValid Then
                    Dim la1 As Double = r.TR.R1 * r.TR.Theta_inner
                    Dim la2 As Double = p.R2Rad * r.TR.Theta_crown
                    Dim la3 As Double = r.TR.R3 * r.TR.Theta_outer
                    L_rollS = 2.0 * Math.PI * R_c * (la1 + la2 + la3)
                Else
                    L_rollS = 2.0 * Math.PI * R_c * r.ActiveW
                End If
            Case 5
                Dim w2 As Double = Math.Max(0.5, (r.ActiveW - Math.Max(0.0, p.CenterFlat)) / 2)
                Dim Ra As Double = Arc_RadiusFromHpp(r.H_pp, w2)
                Dim th As Double = Arc_ThetaFromHpp(r.H_pp, w2)
                Dim la As Double = Ra * th
                ' 2 roll arcs + the center flat.
                Dim totalEdgeL As Double = 2.0 * la + Math.Max(0.0, p.CenterFlat)
                L_rollS = 2.0 * Math.PI * R_c * totalEdgeL
            Case 6
                ' N-Roll: N equal arcs + N-1 center flats.
                Dim nR As Integer = Math.Max(2, p.N_rolls)
                Dim wR As Double = Math.Max(0.5, (r.ActiveW - CDbl(nR - 1) * Math.Max(0.0, p.CenterFlat)) / CDbl(nR))
                Dim Ra As Double = Arc_RadiusFromHpp(r.H_pp, wR)
                Dim th As Double = Arc_ThetaFromHpp(r.H_pp, wR)
                ' The developed length is N arcs plus N-1 centre flats, with spans matching the
                ' N-Roll Kms formula.
                Dim totalEdgeL As Double = CDbl(nR) * Ra * th + CDbl(nR - 1) * Math.Max(0.0, p.CenterFlat)
                L_rollS = 2.0 * Math.PI * R_c * totalEdgeL
            Case Else
                L_rollS = 2.0 * Math.PI * R_c * r.ActiveW   ' full half edge roll-length
        End Select
        Return L_rollS
    End Function

    '================= FEA-anchored v1 bending field ==============
    ' Per-profile PF anchors (R/Z/S fields over PF_NL history levels x PF_NT alpha
    ' nodes, plus a snap trace Sn) are read once from the store CSV beside the
    ' executable and blended by inverse distance on the design signature.

    ''' <summary>
    ''' Resolve the per-profile FEA PF store CSV from the deployment folder.
    ''' Returns the full path, or "" if the CSV is missing.
    ''' </summary>
    Private Shared Function ResolvePFStorePath() As String
        ' Only the application base directory is searched. No other location is tried.
        Dim csv As String = Path.Combine(AppContext.BaseDirectory, PF_STORE_FILE)
        If File.Exists(csv) Then Return csv
        Return ""
    End Function

    ''' <summary>
    ''' LOAD step (once): read the per-profile FEA PF store CSV into _pf
    ''' (static). One comma-separated row per anchor
    ''' </summary>
    Private Shared Sub EnsurePF()
        ' The store loads once. Every later call returns here.
        If _pf IsNot Nothing Then Return
        ' The list is assigned before any reading, so a missing file leaves an empty list that
        ' later calls do not retry.
        _pf = New List(Of PFAnchor)()
        Dim csv As String = ResolvePFStorePath()
        If csv = "" Then
            ' The status text records the folder that was searched, so a missing store can be
            ' diagnosed from the UI.
            PFStoreInfo = $"0 — NOT FOUND (exe dir: {AppContext.BaseDirectory})"
            Return
        End If
        Dim badLines As Integer = 0
        For Each ln As String In File.ReadLines(csv)
            If ln Is Nothing Then Continue For
            Dim s As String = ln.Trim()
            ' Blank lines and lines starting with # are skipped and are not counted as bad.
            If s.Length = 0 OrElse s.StartsWith("#") Then Continue For
            Try
                ' Each row holds 12 scalars (profile code, N, ID, OD, H, T, R2, Cx, CF, direction,
                ' Rstart, Rout). These are followed by PF_NL levels, then the R, Z and S fields,
                ' each PF_NL rows of PF_NT values, then PF_NL snap values. That is 12 + 11 + 3·880
                ' + 11 = 2674 fields.
                Dim k() As String = s.Split(","c)
                Dim ip As Integer = 0
                Dim a As New PFAnchor
                ' CInt on text rounds an integer column that is written with decimals.
                a.prof = CInt(k(ip)) : ip += 1
                a.N = CInt(k(ip)) : ip += 1
                a.ID = CInt(k(ip)) : ip += 1
                a.OD = CInt(k(ip)) : ip += 1
                a.H = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.T = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.R2 = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.Cx = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.CF = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.dir = CInt(k(ip)) : ip += 1
                a.Rstart = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                a.Rout = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1
                ReDim a.lev(PF_NL - 1)
                For i As Integer = 0 To PF_NL - 1 : a.lev(i) = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1 : Next
                ReDim a.R(PF_NL - 1, PF_NT - 1)
                For i As Integer = 0 To PF_NL - 1
                    For j As Integer = 0 To PF_NT - 1 : a.R(i, j) = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1 : Next
                Next
                ReDim a.Z(PF_NL - 1, PF_NT - 1)
                For i As Integer = 0 To PF_NL - 1
                    For j As Integer = 0 To PF_NT - 1 : a.Z(i, j) = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1 : Next
                Next
                ReDim a.S(PF_NL - 1, PF_NT - 1)
                For i As Integer = 0 To PF_NL - 1
                    For j As Integer = 0 To PF_NT - 1 : a.S(i, j) = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1 : Next
                Next
                ReDim a.Sn(PF_NL - 1)
                For i As Integer = 0 To PF_NL - 1 : a.Sn(i) = Double.Parse(k(ip), System.Globalization.CultureInfo.InvariantCulture) : ip += 1 : Next
                _pf.Add(a)
            Catch
                badLines += 1 ' bad line -> skip
            End Try
        Next
        ' The summary reports the anchor count and path, plus the number of skipped lines when
        ' there are any.
        PFStoreInfo = $"{_pf.Count} @ {csv}" &
                      If(badLines > 0, $" ({badLines} bad lines skipped)", "")
    End Sub


    '================= PFStore anchor->anchor blend ============

    ''' <summary>Two nearest PF anchors for this profile and direction, plus the
    ''' inverse-distance weight w1 of a1 (w2 = 1 - w1).</summary>
    Private Shared Sub FindPF2(p As EdgeParams, r As EdgeResult, dir As Integer,
                               ByRef a1 As PFAnchor, ByRef a2 As PFAnchor, ByRef w1 As Double)
        ' Finds the two anchors nearest to the design in the given direction and the
        ' inverse-distance weight of the nearer one. If only one anchor qualifies, a2 stays
        ' Nothing and w1 is 1. If none qualify, both anchors are Nothing.
        EnsurePF()
        a1 = Nothing : a2 = Nothing : w1 = 1.0
        ' This uses the same profile code mapping as Calculate: Half Roll with the first roll down
        ' becomes 1, and Triangle Accordion becomes 7.
        Dim pc As Integer = If(p.Type = 0 AndAlso Not p.FirstRollUp, 1,
                               If(p.Type = 3 AndAlso p.PleatProfile = 1, 7, p.Type))
        Dim b As Double = Double.MaxValue, c As Double = Double.MaxValue
        For Each q In _pf
            If q.dir <> dir Then Continue For
            Dim n5 As Boolean = (p.Type = 5 OrElse p.Type = 6)
            Dim q5 As Boolean = (q.prof = 5 OrElse q.prof = 6)
            ' A Double-Roll or N-Roll design accepts anchors of either code 5 or 6. Their roll
            ' count must match (2 for code 5), and their centre flat must be within 0.75 mm of the
            ' design's.
            If n5 Then
                If Not q5 Then Continue For
                Dim nt5 As Integer = If(p.Type = 5, 2, Math.Max(2, p.N_rolls))
                If q.N <> nt5 Then Continue For             ' code 5 = N=2, code 6 = N_rolls
                If Math.Abs(q.CF - Math.Max(0.0, p.CenterFlat)) > 0.75 Then Continue For   ' center-flat neighborhood
            Else
                If q.prof <> pc Then Continue For
            End If
            ' Accordion also requires an exact pleat-count match. Other profiles have no count
            ' filter here.
            If p.Type <> 3 OrElse q.N = p.N_pleats Then
                Dim dd As Double = 0.0
                ' The distance weights are 0.05 per mm of ID and OD, 5 per mm of thickness and 0.3
                ' per mm of height. An anchor 10 mm off in ID and 0.2 mm off in T scores 0.5 + 1.0
                ' = 1.5.
                dd += (Math.Abs(q.ID - p.ID) + Math.Abs(q.OD - p.OD)) * 0.05
                dd += Math.Abs(q.T - p.T) * 5.0
                dd += Math.Abs(q.H - r.H_pp) * 0.3
                If p.Type = 4 Then
                    dd += Math.Abs(q.R2 - p.R2Rad) * 0.6
                    dd += Math.Abs(q.Cx - p.R2Ctr) * 0.4
                ElseIf p.Type = 5 OrElse p.Type = 6 Then
                    ' For a Double-Roll design this compares the anchor's N of 2 with the design's
                    ' N_rolls input.
                    dd += Math.Abs(q.N - p.N_rolls) * 0.5
                End If
                If dd < b Then
                    ' A new best demotes the previous best to second place.
                    c = b : a2 = a1 : b = dd : a1 = q
                ElseIf dd < c Then
                    c = dd : a2 = q
                End If
            End If
        Next
        If a1 IsNot Nothing AndAlso a2 IsNot Nothing AndAlso b + c > 0.000001 Then
            ' Example: b = 1 and c = 3 give w1 = 0.75.
            w1 = c / (b + c)                            ' inverse-distance: closer a1 -> larger w1
            If b < 0.000001 Then w1 = 1.0               ' exact anchor -> the pure field (seam-clean)
        End If
    End Sub

    ''' <summary>All matching PF anchors for this profile and direction with their
    ''' inverse-square-distance weights (normalized to sum 1). SAME relevance filter
    ''' as FindPF2. An exact match is returned alone with weight 1.</summary>
    Private Shared Sub FindPFAll(p As EdgeParams, r As EdgeResult, dir As Integer,
                                 anchors As List(Of PFAnchor), wts As List(Of Double))
        ' Fills every qualifying anchor with weights normalised to sum to 1. An empty result means
        ' no anchor matched.
        EnsurePF()
        anchors.Clear() : wts.Clear()
        ' SAME mapping + filter as FindPF2
        Dim pc As Integer = If(p.Type = 0 AndAlso Not p.FirstRollUp, 1,
                               If(p.Type = 3 AndAlso p.PleatProfile = 1, 7, p.Type))
        Dim d As Double
        For Each q In _pf
            If q.dir <> dir Then Continue For
            Dim n5 As Boolean = (p.Type = 5 OrElse p.Type = 6)
            Dim q5 As Boolean = (q.prof = 5 OrElse q.prof = 6)
            If n5 Then
                If Not q5 Then Continue For
                Dim nt5 As Integer = If(p.Type = 5, 2, Math.Max(2, p.N_rolls))
                If q.N <> nt5 Then Continue For
                If Math.Abs(q.CF - Math.Max(0.0, p.CenterFlat)) > 0.75 Then Continue For
            Else
                If q.prof <> pc Then Continue For
            End If
            If p.Type <> 3 OrElse q.N = p.N_pleats Then
                d = 0.0
                d += (Math.Abs(q.ID - p.ID) + Math.Abs(q.OD - p.OD)) * 0.05
                d += Math.Abs(q.T - p.T) * 5.0
                d += Math.Abs(q.H - r.H_pp) * 0.3
                If p.Type = 4 Then
                    d += Math.Abs(q.R2 - p.R2Rad) * 0.6
                    d += Math.Abs(q.Cx - p.R2Ctr) * 0.4
                ElseIf p.Type = 5 OrElse p.Type = 6 Then
                    d += Math.Abs(q.N - If(p.Type = 5, 2, p.N_rolls)) * 0.5
                End If
                ' An exact match found after other anchors have been added clears them, so that
                ' match is always returned alone.
                If d < 0.000001 Then        ' run exactly AT this dims set -> sole anchor, weight 1 (seam clean)
                    anchors.Clear() : wts.Clear()
                    anchors.Add(q) : wts.Add(1.0)
                    Return
                End If
                ' Example: d = 1 gives a weight of about 1.0 and d = 2 about 0.25, which normalise
                ' to 0.8 and 0.2. The small constant keeps weights finite as d approaches 0.
                anchors.Add(q) : wts.Add(1.0 / (d * d + 0.0004))
            End If
        Next
        Dim wSum As Double = 0.0
        For Each v As Double In wts : wSum += v : Next
        ' With no anchors the weight sum stays 0, so normalisation is skipped and the lists stay
        ' empty.
        If wSum > 0 Then
            For i As Integer = 0 To wts.Count - 1 : wts(i) /= wSum : Next
        End If
    End Sub

    '================= Section-plot: Kms via FEA  =================

    ''' <summary>Size scale of this design relative to the anchor: H_pp / anchor H
    ''' (floored at 0.05; 1 when the anchor has no height).</summary>
    Private Shared Function PF_SZ(a As PFAnchor, r As EdgeResult) As Double
        ' Example: H_pp = 8 against an anchor H of 10 gives 0.8.
        If a Is Nothing OrElse a.H <= 0.001 Then Return 1.0
        Return Math.Max(0.05, r.H_pp / a.H)
    End Function


    ' Nearest single PF anchor for this profile and direction (same filter as FindPF2).
    Private Shared Function FindPF(p As EdgeParams, r As EdgeResult, dir As Integer) As PFAnchor
        ' Uses the same filter and distance as FindPF2 but keeps only the single nearest anchor.
        EnsurePF()
        Dim pc As Integer = If(p.Type = 0 AndAlso Not p.FirstRollUp, 1,
                               If(p.Type = 3 AndAlso p.PleatProfile = 1, 7, p.Type)) ' 1/2-roll + triangle accord
        Dim best As PFAnchor = Nothing
        Dim bd As Double = Double.MaxValue
        For Each q In _pf
            If q.dir <> dir Then Continue For
            Dim d As Double = 0.0
            Dim n5 As Boolean = (p.Type = 5 OrElse p.Type = 6)
            Dim q5 As Boolean = (q.prof = 5 OrElse q.prof = 6)
            If n5 Then
                If Not q5 Then Continue For
                Dim nt5 As Integer = If(p.Type = 5, 2, Math.Max(2, p.N_rolls))
                If q.N <> nt5 Then Continue For
                If Math.Abs(q.CF - Math.Max(0.0, p.CenterFlat)) > 0.75 Then Continue For
            Else
                If q.prof <> pc Then Continue For
            End If
            If p.Type <> 3 OrElse q.N = p.N_pleats Then
                d += (Math.Abs(q.ID - p.ID) + Math.Abs(q.OD - p.OD)) * 0.05
                d += Math.Abs(q.T - p.T) * 5.0
                d += Math.Abs(q.H - r.H_pp) * 0.3
                If p.Type = 4 Then
                    d += Math.Abs(q.R2 - p.R2Rad) * 0.6
                    d += Math.Abs(q.Cx - p.R2Ctr) * 0.4
                ElseIf p.Type = 5 OrElse p.Type = 6 Then
                    d += Math.Abs(q.N - p.N_rolls) * 0.5
                End If
                ' The strict < means the earlier anchor in the file wins a tie.
                If d < bd Then
                    bd = d : best = q
                End If
            End If
        Next
        Return best
    End Function


    ''' <summary>Bilinear sample of an anchor field: linear in alpha (t = 0..1 over
    ''' PF_NT nodes) and linear between the bracketing history levels at dispAbs.</summary>
    Private Shared Function SamplePF(fld As Double(,), a As PFAnchor, t As Double,
                                     dispAbs As Double) As Double
        ' t is clamped to [0, 1] and mapped onto the PF_NT nodes. t = 0.5 gives y = 39.5, so j0 =
        ' 39, j1 = 40 and w = 0.5.
        Dim y As Double = Math.Max(0.0, Math.Min(1.0, t)) * (PF_NT - 1)
        Dim j0 As Integer = CInt(Math.Floor(y))
        Dim j1 As Integer = Math.Min(PF_NT - 1, j0 + 1)
        Dim w As Double = y - j0
        ' level bracket
        Dim l0 As Integer = 0, l1 As Integer = 0, wl As Double = 0.0
        ' A displacement below the first level uses level 0, and one beyond the last level uses
        ' the last level, so there is no extrapolation. The levels are assumed to be ascending.
        If dispAbs <= a.lev(0) Then
            l0 = 0 : l1 = 0 : wl = 0.0
        ElseIf dispAbs >= a.lev(PF_NL - 1) Then
            l0 = PF_NL - 1 : l1 = PF_NL - 1 : wl = 0.0
        Else
            For k As Integer = 0 To PF_NL - 2
                If dispAbs <= a.lev(k + 1) Then
                    l0 = k : l1 = k + 1
                    ' The level gap is floored at 1e-6 so that equal levels do not divide by zero.
                    wl = (dispAbs - a.lev(k)) / Math.Max(0.000001, (a.lev(k + 1) - a.lev(k)))
                    Exit For
                End If
            Next
        End If
        Dim v0 As Double = fld(l0, j0) + (fld(l0, j1) - fld(l0, j0)) * w
        Dim v1 As Double = fld(l1, j0) + (fld(l1, j1) - fld(l1, j0)) * w
        Return v0 + (v1 - v0) * wl
    End Function

    ''' <summary>True when the PF store has an anchor for this design in either direction.</summary>
    Public Shared Function HasFEAField(p As EdgeParams, r As EdgeResult) As Boolean
        ' Direction codes 1 and -1 are tried. The result is True if either direction has a nearest
        ' anchor.
        EnsurePF()
        Return FindPF(p, r, 1) IsNot Nothing OrElse FindPF(p, r, -1) IsNot Nothing
    End Function

    ''' <summary>Section profile (R, Z, S per alpha node) at displacement disp, blended
    ''' from the matching PF anchors. False when no anchor matches.</summary>
    Public Shared Function Section_FEA(disp As Double, r As EdgeResult, p As EdgeParams,
                                 ByRef Rsec As Double(), ByRef Zsec As Double(),
                                 ByRef Ssec As Double()) As Boolean
        ' Accordion with the first roll down is handled in mirrored form. The displacement is
        ' negated for the lookup, and Z is negated back at the end.
        Dim fwd As Boolean = (p.Type = 3 AndAlso Not p.FirstRollUp)
        Dim dispEng As Double = If(fwd, -disp, disp)  ' Type 3 with first roll down -> negated displacement
        Dim anchors As New List(Of PFAnchor) : Dim weights As New List(Of Double)
        ' The anchor direction comes from the sign of the engine displacement, and x = 0 uses +1.
        ' If that direction has no anchors, the opposite one is used.
        FindPFAll(p, r, If(dispEng >= 0, 1, -1), anchors, weights)
        If anchors.Count = 0 Then FindPFAll(p, r, If(dispEng >= 0, -1, 1), anchors, weights) ' fall back to the opposite direction
        If anchors.Count = 0 Then Return False
        Dim da As Double = Math.Abs(dispEng)
        Dim sz(anchors.Count - 1) As Double
        ' The displacement is divided by each anchor's size scale to find the matching anchor
        ' state, and Z is multiplied back. With H_pp = 8 against 10, a displacement of 4 is read
        ' at 5 and Z is scaled by 0.8. R and S are not scaled.
        For b As Integer = 0 To anchors.Count - 1 : sz(b) = PF_SZ(anchors(b), r) : Next
        ReDim Rsec(PF_NT - 1) : ReDim Zsec(PF_NT - 1) : ReDim Ssec(PF_NT - 1)
        For j As Integer = 0 To PF_NT - 1
            ' t places each output node exactly on anchor node j.
            Dim t As Double = CDbl(j) / CDbl(PF_NT - 1)
            Dim Rv As Double = 0.0, Zv As Double = 0.0, Sv As Double = 0.0
            For b As Integer = 0 To anchors.Count - 1
                Dim q = anchors(b)
                Dim w = weights(b)
                Rv += w * SamplePF(q.R, q, t, da / sz(b))
                Zv += w * sz(b) * SamplePF(q.Z, q, t, da / sz(b))
                Sv += w * SamplePF(q.S, q, t, da / sz(b))
            Next
            ' The output arrays hold PF_NT values, one per alpha node.
            Rsec(j) = Rv : Zsec(j) = If(fwd, -Zv, Zv) : Ssec(j) = Sv
        Next
        Return True
    End Function


    ''' <summary>Blended snap value of the matching PF anchors at displacement disp
    ''' (floored at 0.1); NaN when no anchor matches.</summary>
    Public Shared Function StressScale_FEA(disp As Double, r As EdgeResult,
                                           p As EdgeParams) As Double
        ' Uses the same mirroring and direction fallback as Section_FEA, so the two stay
        ' consistent for one design.
        If p.Type = 3 AndAlso Not p.FirstRollUp Then disp = -disp  ' Type 3 with first roll down -> negated displacement
        Dim anchors As New List(Of PFAnchor) : Dim weights As New List(Of Double)
        FindPFAll(p, r, If(disp >= 0, 1, -1), anchors, weights)
        If anchors.Count = 0 Then FindPFAll(p, r, If(disp >= 0, -1, 1), anchors, weights) ' fall back to the opposite direction
        If anchors.Count = 0 Then Return Double.NaN
        Dim ToS As Double = 0.0
        For b As Integer = 0 To anchors.Count - 1
            ' Each anchor's snap value is read at the size-scaled displacement and weighted by its
            ' normalised weight.
            ToS += weights(b) * PF_SnAt(anchors(b), Math.Abs(disp) / PF_SZ(anchors(b), r))
        Next
        ' The result is floored at 0.1, so any matched design returns at least 0.1. NaN signals
        ' that no anchor matched.
        Return Math.Max(0.1, ToS)
    End Function

    Private Shared Function PF_SnAt(a As PFAnchor, da As Double) As Double
        ' Starts from the last level's value for displacements beyond the last level. Below the
        ' first level, the first segment is extended linearly because f goes negative, unlike
        ' SamplePF's clamp.
        Dim s As Double = a.Sn(PF_NL - 1)
        For k As Integer = 0 To PF_NL - 2
            If da <= a.lev(k + 1) Then
                Dim f As Double = (da - a.lev(k)) / Math.Max(0.000001, (a.lev(k + 1) - a.lev(k)))
                s = a.Sn(k) + f * (a.Sn(k + 1) - a.Sn(k))
                Exit For
            End If
        Next
        Return s
    End Function

    Private Class PFAnchor
        ''' <summary>
        ''' Holds one parsed CSV row. dir is compared with the 1 or -1 direction codes that the
        ''' lookups pass.
        ''' </summary>
        Public prof As Integer, N As Integer, ID As Integer, OD As Integer, dir As Integer
        Public H As Double, T As Double, R2 As Double, Cx As Double, CF As Double, Rstart As Double, Rout As Double
        Public lev() As Double       ' PF_NL levels for this run
        Public R(,) As Double        ' PF_NL x PF_NT  (mm)
        Public Z(,) As Double        ' PF_NL x PF_NT  (mm)
        Public S(,) As Double        ' PF_NL x PF_NT  (strain)
        Public Sn() As Double        ' PF_NL  snap value per level
    End Class

End Class
