Imports System.Numerics

Partial Public Class SpiderGeometry

#Region "Calibration constants"

    ''' <summary>
    ''' Divisor that turns the raw profile 2 and profile 3 table values into factors in
    ''' ProfileFactor_V13.
    ''' </summary>
    Private Shared ReadOnly V13_KMS0_REF As Double = 1.0
    ' Reference thickness for the thickness factor
    Private Shared ReadOnly V13_T_REF As Double = 0.42
    ''' <summary>
    ''' Inside the valid H_pp window the thickness exponent is A + B / H_pp; outside it the fallback
    ''' exponent is used.
    ''' </summary>
    Private Shared ReadOnly V13_TEXP_A As Double = 3.0
    Private Shared ReadOnly V13_TEXP_B As Double = 0.0
    Private Shared ReadOnly V13_TEXP_FALLBACK As Double = 3.0
    ''' <summary>
    ''' Passed together to LerpTable, with the roll count as the lookup key.
    ''' </summary>
    Private Shared ReadOnly NF_N As Double() = {1.0, 9.0}
    Private Shared ReadOnly NF_VAL As Double() = {1.0, 1.0}
    ''' <summary>
    ''' Fixed factors for profiles 0 and 1; PF_SIN is also returned for unknown profile types.
    ''' </summary>
    Private Shared ReadOnly PF_SIN As Double = 1.0
    Private Shared ReadOnly PF_ARC As Double = 1.0

#End Region

#Region "Angle-constant data arrays (AL2, PF_SL, NATH_SL)"

    ' PF_SL:   Profile 3 (angle-sine line) factor table by connector angle.
    ' NATH_SL: Profile 3 H_nat component by connector angle.
    ' AL2:     Profile 2 (arc-line) tables by connector angle and straight length.
    Private Shared ReadOnly PF_SL_ANG As Double() = {30.0, 60.0}
    ''' <summary>
    ''' PF_SL_KMS and NATH_SL_VAL are both looked up against the PF_SL_ANG angle axis.
    ''' </summary>
    Private Shared ReadOnly PF_SL_KMS As Double() = {1.0, 1.0}
    Private Shared ReadOnly NATH_SL_VAL As Double() = {0.0, 0.0}
    ''' <summary>
    ''' Flat parallel arrays in which each entry pairs an angle node with a straight length;
    ''' AL2_AtAngle collects at most 16 entries per node and needs them in ascending straight-length
    ''' order.
    ''' </summary>
    Private Shared ReadOnly AL2_ANG As Double() = {30.0, 60.0}
    Private Shared ReadOnly AL2_SLEN As Double() = {1.0, 1.0}

#End Region

#Region "Taper, pitch, size, regime and decay constants"

    ''' <summary>
    ''' Factor returned for profile 4, which ProfileFactor_V13 marks as not calibrated.
    ''' </summary>
    Private Shared ReadOnly PF_TRIANGLE_ADVISORY As Double = 1.0
    ' Key: TaperFactor_V13(taperPct, angle) = bilinear lookup.
    '      Varies with TaperPct AND connector angle.
    Private Shared ReadOnly TPF_TAPER As Double() = {0.0, 90.0}
    ''' <summary>
    ''' TPF_FACTOR rows follow TPF_TAPER and columns follow TPF_ANGLE; each axis must be ascending
    ''' with at least two entries.
    ''' </summary>
    Private Shared ReadOnly TPF_ANGLE As Double() = {30.0, 60.0}
    Private Shared ReadOnly TPF_FACTOR As Double(,) = {{1.0, 1.0}, {1.0, 1.0}}
    ''' <summary>
    ''' Separate slopes for positive and negative pitch taper, applied as 1 + pct * slope.
    ''' </summary>
    Private Shared ReadOnly VF_PT_POS_SLOPE As Double = 0.0
    Private Shared ReadOnly VF_PT_NEG_SLOPE As Double = 0.0
    ''' <summary>
    ''' Size table keyed by mean radius.
    ''' </summary>
    Private Shared ReadOnly SF_R As Double() = {36.0, 94.0}
    Private Shared ReadOnly SF_VAL As Double() = {1.0, 1.0}
    ''' <summary>
    ''' Lower edge of the H_pp window for the thickness exponent formula; the upper edge is fixed at
    ''' 9.0 in TExp_V13.
    ''' </summary>
    Private Shared ReadOnly V13_H_ENV_MIN As Double = 1.0
    ''' <summary>
    ''' A natural height below STRONG means strong inversion and one below MOD means moderate, so
    ''' the moderate band exists only when STRONG &lt; MOD.
    ''' </summary>
    Private Shared ReadOnly V13_NATH_STRONG As Double = 0.0
    Private Shared ReadOnly V13_NATH_MOD As Double = 0.0
    ''' <summary>
    ''' Inner ratio is 1 - A * n^B and outer ratio is A * n^B; DECAY_P shapes the blend between
    ''' them.
    ''' </summary>
    Private Shared ReadOnly V1_1_R_IN_A As Double = 0.0
    Private Shared ReadOnly V1_1_R_IN_B As Double = 1.0
    Private Shared ReadOnly V1_1_R_OUT_A As Double = 0.0
    Private Shared ReadOnly V1_1_R_OUT_B As Double = 1.0
    Private Shared ReadOnly V1_1_DECAY_P As Double = 1.0

#End Region

    ''' <summary>
    ''' Collects every entry whose angle matches angNode within 0.001 and interpolates linearly
    ''' along straight length. No match gives 0 and a single match gives its value. Example: lengths
    ''' 2 and 4 with values 10 and 20 at slen 3 give 15.
    ''' </summary>
    Private Shared Function AL2_AtAngle(angNode As Double, slen As Double, vals As Double()) As Double
        Dim result As Double
        Dim slens(15) As Double
        Dim values(15) As Double
        Dim count As Integer = 0
        Dim clamped As Double
        Dim seg As Integer
        Dim frac As Double
        For i As Integer = 0 To AL2_ANG.Length - 1
            If Math.Abs(AL2_ANG(i) - angNode) < 0.001 Then
                slens(count) = AL2_SLEN(i)
                values(count) = vals(i)
                count += 1
            End If
        Next
        If count = 0 Then
            result = 0.0
        ElseIf count = 1 Then
            result = values(0)
        Else
            ' Clamping to the node's own length range means out-of-range lengths return the end
            ' value with no extrapolation.
            clamped = Math.Max(slens(0), Math.Min(slens(count - 1), slen))
            seg = 0
            For j As Integer = 0 To count - 2
                If clamped >= slens(j) AndAlso clamped <= slens(j + 1) Then
                    seg = j
                    Exit For
                End If
            Next
            ' The floor prevents division by zero when two entries share the same straight length.
            frac = (clamped - slens(seg)) / Math.Max(0.000001, slens(seg + 1) - slens(seg))
            result = values(seg) + frac * (values(seg + 1) - values(seg))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Profiles 2 and 3 set usesNatH and divide their table value by V13_KMS0_REF. Profile 2 passes
    ''' the unclamped angle, while profile 3 clamps it to 30..60. Profile 4 and unknown types clear
    ''' isCalibrated, and unknown types fall back to PF_SIN.
    ''' </summary>
    Private Shared Function ProfileFactor_V13(profileType As Integer, connectorAngle As Double, straightLength As Double, ByRef isCalibrated As Boolean, ByRef usesNatH As Boolean) As Double
        isCalibrated = True
        usesNatH = False
        Dim result As Double
        Dim clampedAngle As Double = Math.Max(30.0, Math.Min(60.0, connectorAngle))
        Select Case profileType
            Case 0
                result = PF_SIN
            Case 1
                result = PF_ARC
            Case 2
                usesNatH = True
                result = AL2_Interp(connectorAngle, straightLength, True) / V13_KMS0_REF
            Case 3
                usesNatH = True
                result = LerpTable(PF_SL_ANG, PF_SL_KMS, clampedAngle) / V13_KMS0_REF
            Case 4
                isCalibrated = False
                result = PF_TRIANGLE_ADVISORY
            Case Else
                isCalibrated = False
                result = PF_SIN
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Only profiles 2 and 3 have a natural-height component; all others return 0, which
    ''' ClassifyAsymmetry_V13 maps to Standard.
    ''' </summary>
    Private Shared Function NatH_V13(profileType As Integer, connectorAngle As Double, straightLength As Double) As Double
        Dim result As Double
        Dim clampedAngle As Double = Math.Max(30.0, Math.Min(60.0, connectorAngle))
        Select Case profileType
            Case 2
                result = AL2_Interp(connectorAngle, straightLength, False)
            Case 3
                result = LerpTable(PF_SL_ANG, NATH_SL_VAL, clampedAngle)
            Case Else
                result = 0.0
        End Select
        Return result
    End Function

    Private Shared Function NFactor_V13(N As Integer) As Double
        Return LerpTable(NF_N, NF_VAL, N)
    End Function

    ''' <summary>
    ''' Multiplies the taper factor (only when taperPct &gt; 0) by a linear pitch-taper term clamped
    ''' to ±40%, with the slope chosen by sign. Example: pt = 20 gives 1 + 20 * VF_PT_POS_SLOPE.
    ''' </summary>
    Private Shared Function VariantFactor_V13(taperPct As Double, varPitch As Boolean, pitchTaperPct As Double, connAngle As Double) As Double
        Dim factor As Double = 1.0
        If taperPct > 0.0 Then
            factor *= TaperFactor_V13(taperPct, connAngle)
        End If
        If varPitch AndAlso pitchTaperPct <> 0.0 Then
            Dim pt As Double = Math.Max(-40.0, Math.Min(40.0, pitchTaperPct))
            If pt > 0.0 Then
                factor *= 1.0 + pt * VF_PT_POS_SLOPE
            Else
                factor *= 1.0 + pt * VF_PT_NEG_SLOPE
            End If
        End If
        ' The 0.1 floor keeps the factor positive when a large negative pitch taper would drive
        ' the product to zero or below.
        Return Math.Max(0.1, factor)
    End Function

    ''' <summary>
    ''' Bilinear lookup that clamps both inputs to the table axes, finds the cell, blends along
    ''' angle in the lower and upper taper rows, then blends across taper. Example: a taper midway
    ''' between rows at exactly angle a0 gives the average of f00 and f10.
    ''' </summary>
    Private Shared Function TaperFactor_V13(taperPct As Double, connAngle As Double) As Double
        Dim tp As Double = Math.Max(TPF_TAPER(0), Math.Min(TPF_TAPER(TPF_TAPER.Length - 1), taperPct))
        Dim ang As Double = Math.Max(TPF_ANGLE(0), Math.Min(TPF_ANGLE(TPF_ANGLE.Length - 1), connAngle))
        Dim ti As Integer = 0
        Dim t0, t1, tf As Double
        Dim ai As Integer
        Dim a0, a1, af, f00, f01, f10, f11, rowHi As Double
        ' Picks the first segment whose upper bound reaches tp; because tp is clamped, the last
        ' segment is the worst case.
        For i As Integer = 0 To TPF_TAPER.Length - 2
            If tp <= TPF_TAPER(i + 1) Then
                ti = i
                Exit For
            End If
            ti = TPF_TAPER.Length - 2
        Next
        t0 = TPF_TAPER(ti)
        t1 = TPF_TAPER(ti + 1)
        ' A zero-width step yields fraction 0 and so the lower row.
        tf = If(t1 > t0, (tp - t0) / (t1 - t0), 0.0)
        ai = 0
        For j As Integer = 0 To TPF_ANGLE.Length - 2
            If ang <= TPF_ANGLE(j + 1) Then
                ai = j
                Exit For
            End If
            ai = TPF_ANGLE.Length - 2
        Next
        a0 = TPF_ANGLE(ai)
        a1 = TPF_ANGLE(ai + 1)
        af = If(a1 > a0, (ang - a0) / (a1 - a0), 0.0)
        f00 = TPF_FACTOR(ti, ai)
        f01 = TPF_FACTOR(ti, ai + 1)
        f10 = TPF_FACTOR(ti + 1, ai)
        f11 = TPF_FACTOR(ti + 1, ai + 1)
        Dim rowLo As Double = f00 * (1.0 - af) + f01 * af
        rowHi = f10 * (1.0 - af) + f11 * af
        Return rowLo * (1.0 - tf) + rowHi * tf
    End Function

    Private Shared Function SizeFactor_V13(R_mean_size As Double) As Double
        Return LerpTable(SF_R, SF_VAL, R_mean_size)
    End Function

    ''' <summary>
    ''' Example: H_pp = 2 inside the window gives A + B / 2; a value below V13_H_ENV_MIN or above 9
    ''' uses the fallback.
    ''' </summary>
    Private Shared Function TExp_V13(H_pp As Double) As Double
        Dim result As Double
        If H_pp < V13_H_ENV_MIN OrElse H_pp > 9.0 Then
            result = V13_TEXP_FALLBACK
        Else
            result = V13_TEXP_A + V13_TEXP_B / Math.Max(0.01, H_pp)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Raises T / V13_T_REF to the H_pp-dependent exponent, so T equal to the reference gives 1.
    ''' The 0.01 floor on the ratio keeps zero or negative thickness from producing an infinite or
    ''' NaN power.
    ''' </summary>
    Private Shared Function TFactor_V13(T As Double, H_pp As Double) As Double
        Return Math.Pow(Math.Max(0.01, T / V13_T_REF), TExp_V13(H_pp))
    End Function

    ''' <summary>
    ''' Zero or negative natural height is Standard, small positive values invert strongly, middling
    ''' ones moderately, and large ones are Standard again.
    ''' </summary>
    Private Shared Function ClassifyAsymmetry_V13(natH As Double) As SpiderRegime
        Dim result As SpiderRegime
        If natH <= 0.0 Then
            result = SpiderRegime.Standard
        ElseIf natH < V13_NATH_STRONG Then
            result = SpiderRegime.StrongInversion
        ElseIf natH < V13_NATH_MOD Then
            result = SpiderRegime.ModerateInversion
        Else
            result = SpiderRegime.Standard
        End If
        Return result
    End Function

    ''' <summary>
    ''' Blends from rIn at t = 0 to rOut at t = 1 along pos^P, with the roll count floored at 2 and
    ''' the result floored at 0.01.
    ''' </summary>
    Private Shared Function DecayRatio_Continuous(t As Double, N As Integer) As Double
        Dim nEff As Integer = Math.Max(2, N)
        Dim rIn As Double = 1.0 - V1_1_R_IN_A * Math.Pow(CDbl(nEff), V1_1_R_IN_B)
        Dim rOut As Double = V1_1_R_OUT_A * Math.Pow(CDbl(nEff), V1_1_R_OUT_B)
        Dim pos As Double = Math.Max(0.0, Math.Min(1.0, t))
        Return Math.Max(0.01, rIn - (rIn - rOut) * Math.Pow(pos, V1_1_DECAY_P))
    End Function

    ''' <summary>
    ''' Maps roll index i to position i / (N - 1), so N = 5 and roll 2 give t = 0.5; fewer than two
    ''' rolls means no decay.
    ''' </summary>
    Private Shared Function DecayRatio(rollIndex As Integer, N As Integer, T As Double) As Double
        Dim result As Double
        If N < 2 Then
            result = 1.0
        Else
            result = DecayRatio_Continuous(CDbl(rollIndex) / CDbl(N - 1), N)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Each profile has a base coefficient. Profiles 2 and 3 are lowered in proportion to the
    ''' fraction of pitch taken by straight, 2 * straightLength / pitch capped at 1. Example:
    ''' profile 3 with straight 2 and pitch 8 gives 0.82 - 0.04 * 0.5 = 0.80.
    ''' </summary>
    Private Shared Function CBreak_roll(profileType As Integer, straightLength As Double, pitch As Double) As Double
        Dim result As Double
        Select Case profileType
            Case 0
                result = 0.82
            Case 1
                result = 0.7
            Case 2
                Dim humpFrac As Double = Math.Min(1.0, If(pitch > 0.0, 2.0 * straightLength / pitch, 0.0))
                ' Profile 2 with the same inputs gives 0.7 - 0.02 * 0.5 = 0.69.
                result = 0.7 - HUMP_CAUTION_FRAC * humpFrac
            Case 3
                Dim lineFrac As Double = Math.Min(1.0, If(pitch > 0.0, 2.0 * straightLength / pitch, 0.0))
                result = 0.82 - 0.04 * lineFrac
            Case 4
                result = 0.78
            Case Else
                result = 0.82
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Normalised 0..1 height at r_loc across a half-wave of width hp and peak H. When H exceeds
    ''' the half-width no circular arc fits, so a sine is used. Otherwise the circle passes through
    ''' both ends with its apex at H. Example: hp = 4 and H = 1 give centerY -1.5 and radius 2.5, so
    ''' height is 1 at r_loc 2 and 0 at r_loc 0.
    ''' </summary>
    Private Shared Function ArcHalfWave(r_loc As Double, hp As Double, H As Double) As Double
        Dim result As Double
        If H <= 0.0 OrElse hp <= 0.0 Then
            result = 0.0
        Else
            Dim half As Double = hp / 2.0
            If H > half Then
                result = Math.Sin(Math.PI * r_loc / hp)
            Else
                Dim centerY As Double = (H * H - half * half) / (2.0 * H)
                Dim radius As Double = (H * H + half * half) / (2.0 * H)
                Dim disc As Double = radius * radius - (r_loc - half) * (r_loc - half)
                ' Points outside the chord would give a negative discriminant; zeroing it keeps
                ' Sqrt defined.
                If disc < 0.0 Then
                    disc = 0.0
                End If
                result = Math.Max(0.0, Math.Min(1.0, (centerY + Math.Sqrt(disc)) / H))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Each half of connector length s spans run horizontally and rise vertically, and whatever
    ''' pitch remains becomes straight. Profile 3 adds a sine whose end slope matches tanθ; profile
    ''' 2 adds a tangent arc of height halfStraight·tan(θ/2). Example: s = 2, θ = 30°, hp = 4 gives
    ''' profile 3 H ≈ 2 * (0.5 + 0.417) = 1.83.
    ''' </summary>
    Public Shared Function ComputeH_pp_profile(profileType As Integer, s As Double, theta_deg As Double, hp As Double) As Double
        Dim result As Double
        ' Clamping to 0.1..89.9° keeps Sin nonzero and Tan finite.
        Dim thetaRad As Double = Math.Max(0.1, Math.Min(89.9, theta_deg)) * Math.PI / 180.0
        Dim run As Double = s / 2.0 * Math.Cos(thetaRad)
        Dim rise As Double = s / 2.0 * Math.Sin(thetaRad)
        Dim straight As Double = hp - 2.0 * run
        ' Without room for a straight section, the height is just the two connector rises; other
        ' profiles return 0 only when a straight exists.
        If straight <= 0.001 Then
            result = 2.0 * rise
        Else
            Select Case profileType
                Case 2
                    Dim halfStraight As Double = straight / 2.0
                    result = 2.0 * (rise + halfStraight * (1.0 - Math.Cos(thetaRad)) / Math.Sin(thetaRad))
                Case 3
                    result = 2.0 * (rise + Math.Tan(thetaRad) * straight / Math.PI)
                Case Else
                    result = 0.0
            End Select
        End If
        Return result
    End Function

    ''' <summary>
    ''' Shape is a linear ramp up over run, a sine bump over the straight, and a mirrored ramp down,
    ''' all divided by the peak so the middle reads 1. With no straight it becomes a triangle: 0 at
    ''' the ends and 1 at the centre.
    ''' </summary>
    Private Shared Function AngleSineLineHalfWave(r_loc As Double, s As Double, theta_deg As Double, hp As Double) As Double
        Dim result As Double
        Dim thetaRad As Double = Math.Max(0.1, Math.Min(89.9, theta_deg)) * Math.PI / 180.0
        Dim run As Double = s / 2.0 * Math.Cos(thetaRad)
        Dim rise As Double = s / 2.0 * Math.Sin(thetaRad)
        Dim straight As Double = hp - 2.0 * run
        Dim amplitude, peak As Double
        If straight <= 0.001 Then
            Dim frac As Double = r_loc / hp
            result = 1.0 - 2.0 * Math.Abs(frac - 0.5)
        Else
            amplitude = Math.Tan(thetaRad) * straight / Math.PI
            peak = rise + amplitude
            If peak <= 0.0 Then
                result = 0.0
            ElseIf r_loc <= run Then
                result = rise / peak * (r_loc / Math.Max(0.001, run))
            ElseIf r_loc <= run + straight Then
                result = (rise + amplitude * Math.Sin(Math.PI * (r_loc - run) / straight)) / peak
            Else
                Dim tail As Double = r_loc - run - straight
                result = rise / peak * (1.0 - tail / Math.Max(0.001, run))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Like the sine-line shape, but the bump is a circular arc centred mid-straight. arcOffset
    ''' puts the arc ends at height rise, which meets the ramps, and offset plus radius equals the
    ''' peak.
    ''' </summary>
    Private Shared Function AngleArcLineHalfWave(r_loc As Double, s As Double, theta_deg As Double, hp As Double) As Double
        Dim result As Double
        Dim thetaRad As Double = Math.Max(0.1, Math.Min(89.9, theta_deg)) * Math.PI / 180.0
        Dim run As Double = s / 2.0 * Math.Cos(thetaRad)
        Dim rise As Double = s / 2.0 * Math.Sin(thetaRad)
        Dim straight As Double = hp - 2.0 * run
        Dim halfStraight, arcRadius, arcOffset, peak As Double
        If straight <= 0.001 Then
            Dim frac As Double = r_loc / hp
            result = 1.0 - 2.0 * Math.Abs(frac - 0.5)
        Else
            halfStraight = straight / 2.0
            arcRadius = halfStraight / Math.Sin(thetaRad)
            arcOffset = rise - halfStraight * Math.Cos(thetaRad) / Math.Sin(thetaRad)
            peak = rise + halfStraight * (1.0 - Math.Cos(thetaRad)) / Math.Sin(thetaRad)
            If peak <= 0.0 Then
                result = 0.0
            ElseIf r_loc <= run Then
                result = rise / peak * (r_loc / Math.Max(0.001, run))
            ElseIf r_loc <= run + straight Then
                Dim dx As Double = r_loc - run
                Dim disc As Double = arcRadius * arcRadius - (dx - halfStraight) * (dx - halfStraight)
                If disc < 0.0 Then
                    disc = 0.0
                End If
                result = (arcOffset + Math.Sqrt(disc)) / peak
            Else
                Dim tail As Double = r_loc - run - straight
                result = rise / peak * (1.0 - tail / Math.Max(0.001, run))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Span runs from the inner radius (plus 2T when neck type 0 starts with a roll up) to OD/2
    ''' minus the lip and any cup inset, split into N pitches. Each roll's half-height limit is
    ''' 0.75·pitch/scale, tighter for profiles 1 and 2, and the smallest limit doubled is returned.
    ''' Example: ID 20, OD 100, lip 5, N = 5, no taper, neck type not 0 gives span 35, pitch 7,
    ''' result 10.5 (profile 1: 7).
    ''' </summary>
    Public Shared Function MaxH_pp(p As SpiderParams) As Double
        Dim result As Double
        Dim rIn As Double = p.ID / 2.0
        Dim rOut As Double = p.OD / 2.0
        Dim lip As Double = Math.Max(0.0, p.LipWidth)
        ' The rIn + 1 floor keeps the span positive even when the lip is wider than the ring.
        Dim rOutEff As Double = Math.Max(rIn + 1.0, rOut - lip)
        Dim neckAllowance, rStart, span, pitch, taper, outerScale, innerScale, pitchTaper, maxShift, shift, pitchIn, pitchOut, minHalfH As Double
        If p.LipNeckPos = 2 Then
            ' The cup inset is cup height times tan of the cup angle clamped to 0..30°.
            Dim lipInset As Double = Math.Max(0.0, p.CupHeight) * Math.Tan(Math.Max(0.0, Math.Min(30.0, p.CupAngle)) * Math.PI / 180.0)
            rOutEff = Math.Max(rIn + 1.0, rOutEff - lipInset)
        End If
        neckAllowance = If(p.NeckType = 0 AndAlso p.FirstRollUp, 2.0 * p.T, 0.0)
        rStart = rIn + neckAllowance
        span = rOutEff - rStart
        If span <= 0.0 OrElse p.N < 1 Then
            result = 1.0
        Else
            pitch = span / Math.Max(1, p.N)
            taper = Math.Max(0.0, Math.Min(100.0, p.TaperPct))
            outerScale = 1.0
            ' The 0.1 floor keeps a 100% taper from collapsing the inner scale to zero.
            innerScale = Math.Max(0.1, 1.0 - taper / 100.0)
            pitchTaper = If(p.VariablePitch, p.PitchTaperPct, 0.0)
            ' The shift is capped at 90% of pitch so both end pitches stay at least 0.1·pitch.
            ' Example: pitch 7 with 20% gives shift 1.4, so the inner pitch is 8.4 and the outer
            ' is 5.6.
            maxShift = pitch * 0.9
            shift = Math.Max(-maxShift, Math.Min(maxShift, pitch * pitchTaper / 100.0))
            pitchIn = pitch + shift
            pitchOut = pitch - shift
            minHalfH = Double.MaxValue
            For i As Integer = 0 To p.N - 1
                ' With one roll, pos is 0, so only the inner pitch and scale are used.
                Dim pos As Double = If(p.N > 1, CDbl(i) / CDbl(p.N - 1), 0.0)
                Dim localPitch As Double = Math.Max(0.001, pitchIn + (pitchOut - pitchIn) * pos)
                Dim scale As Double = innerScale + (outerScale - innerScale) * pos
                If Not (scale <= 0.0) Then
                    minHalfH = Math.Min(minHalfH, 0.75 * localPitch / scale)
                    Select Case p.ProfileType
                        Case 1
                            minHalfH = Math.Min(minHalfH, localPitch / 2.0 / scale)
                        Case 2
                            minHalfH = Math.Min(minHalfH, (localPitch + p.StraightLength) / (2.0 * scale))
                    End Select
                End If
            Next
            If minHalfH = Double.MaxValue Then
                minHalfH = pitch * 0.75
            End If
            result = 2.0 * minHalfH
        End If
        Return result
    End Function

    ''' <summary>
    ''' Example: MaxH_pp 10.5 with SafetyPct 80 gives 8.4; the percentage is clamped to 1..100.
    ''' </summary>
    Public Shared Function MaxH_pp_safe(p As SpiderParams) As Double
        Return MaxH_pp(p) * Math.Max(1.0, Math.Min(100.0, p.SafetyPct)) / 100.0
    End Function

    ''' <summary>
    ''' Bisects between 1° and 89.9° for the largest angle whose H_pp stays within hTarget, assuming
    ''' height rises with angle. Invalid input returns 1, and 89.9 is returned when even the
    ''' steepest angle fits. The 0.001° tolerance ends the loop long before the 61-pass cap.
    ''' </summary>
    Public Shared Function SolveMaxTheta(profileType As Integer, s As Double, hp As Double, hTarget As Double) As Double
        Dim result As Double
        If hTarget <= 0.0 OrElse hp <= 0.0 Then
            result = 1.0
        ElseIf ComputeH_pp_profile(profileType, s, 89.9, hp) <= hTarget Then
            result = 89.9
        Else
            Dim lo As Double = 1.0
            Dim hi As Double = 89.9
            Dim iter As Integer = 0
            Do
                Dim midTheta As Double = (lo + hi) / 2.0
                If ComputeH_pp_profile(profileType, s, midTheta, hp) <= hTarget Then
                    lo = midTheta
                Else
                    hi = midTheta
                End If
                If hi - lo < 0.001 Then
                    Exit Do
                End If
                iter += 1
            Loop While iter <= 60
            result = Math.Max(1.0, Math.Min(89.9, (lo + hi) / 2.0))
        End If
        Return result
    End Function

    ''' <summary>
    ''' θ·π/360 is the half-angle in radians, so 60° gives 100·tan 30° ≈ 57.7%.
    ''' </summary>
    Public Shared Function ThetaToSafetyPct(theta_deg As Double) As Double
        Return Math.Max(1.0, Math.Min(100.0, 100.0 * Math.Tan(theta_deg * Math.PI / 360.0)))
    End Function

    ''' <summary>
    ''' The first direction gets ceil(N/2) rolls, and the last roll matches the first only when N is
    ''' odd. Example: N = 5 with firstUp gives 3 up, 2 down and lastUp true; N = 4 gives 2 and 2
    ''' with lastUp = Not firstUp.
    ''' </summary>
    Public Shared Sub DeriveRollCounts(N As Integer, firstUp As Boolean, ByRef nUp As Integer, ByRef nDown As Integer, ByRef lastUp As Boolean)
        nUp = CInt(Math.Ceiling(N / 2.0))
        nDown = N - nUp
        If Not firstUp Then
            Dim tmp As Integer = nUp
            nUp = nDown
            nDown = tmp
        End If
        lastUp = If(N Mod 2 = 1, firstUp, Not firstUp)
    End Sub

End Class
