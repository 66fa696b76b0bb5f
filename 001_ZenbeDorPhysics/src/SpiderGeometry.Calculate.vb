Partial Public Class SpiderGeometry

    ' ── Snapshot store ───────────────────────────────────────────────────────
    Public Shared KmsData As SpiderKmsData

    ' ── V1.3 calibration basis ──────────────────────────────────────────────
    ''' <summary>
    ''' The material and height factors are plain ratios to these references: F_E = E / V13_E_REF
    ''' and F_H = (H_pp / V13_H_REF) ^ V13_BETA_H. Doubling E over the reference therefore doubles
    ''' the formula Kms.
    ''' </summary>
    Private Shared ReadOnly V13_E_REF As Double = 600.0           ' MPa
    Private Shared ReadOnly V13_H_REF As Double = 1.0           ' mm
    Private Shared ReadOnly V13_BETA_H As Double = 0.0          ' aspect-ratio exponent
    ''' <summary>
    ''' Shifts the untapered mean roll radius by (anchor − 57.25) to form R_mean_size. That shifted
    ''' value feeds SizeFactor_V13 and the R-mean envelope check.
    ''' </summary>
    Private Shared ReadOnly V13_R_ANCHOR_BASE As Double = 57.25   ' untapered R_mean calibration anchor

    ' Calibrated envelope (expected-accuracy bounds; advisory only)
    Private Shared ReadOnly V13_R_ENV_MIN As Double = 40.0
    Private Shared ReadOnly V13_R_ENV_MAX As Double = 85.0
    Private Shared ReadOnly V13_N_MIN As Integer = 4
    Private Shared ReadOnly V13_N_MAX As Integer = 9
    Private Shared ReadOnly V13_PT_ENV As Double = 40.0          ' variable-pitch envelope
    Private Shared ReadOnly V13_NU_REF As Double = 0.3          ' calibrated Poisson ratio

    ''' <summary>
    ''' When natH lies strictly between 0 and this value, the Tier 3 crush proxy places R at the
    ''' outer edge instead of 65 % across the roll band.
    ''' </summary>
    Private Shared ReadOnly V13_NATH_TIER3 As Double = 0.0     ' natH threshold for Tier 3 soft region
    ''' <summary>
    ''' natH above this value alone triggers the snap-through warning, even with no taper and no
    ''' pitch taper.
    ''' </summary>
    Private Shared ReadOnly V13_NATH_SNAP As Double = 0.0      ' natH above this → snap-through warning

    ''' <summary>
    ''' Fills a SpiderResult in stages: input checks, radial layout, solved body height, and
    ''' per-roll pitches. A hard baked-range gate comes next, then the formula Kms and per-roll
    ''' values. Matched stored curves may then override Kms and the excursion limits. The valid
    ''' range and XC come after that, then the tables, and advisory messages last. Valid is set True
    ''' only at the very end. Every earlier Return leaves the result partly filled.
    ''' </summary>
    Public Shared Function Calculate(p As SpiderParams) As SpiderResult
        Dim r As New SpiderResult

        ' Basic validation.
        If p.OD <= p.ID Then r.ValidationMessages.Add("X  OD must be > ID") : Return r
        If p.T <= 0 Then r.ValidationMessages.Add("X  Thickness > 0")
        If p.E <= 0 Then r.ValidationMessages.Add("X  E > 0")
        If p.N < 1 Then r.ValidationMessages.Add("X  N >= 1")
        If p.TaperPct < 0 OrElse p.TaperPct > 100 Then r.ValidationMessages.Add("X  TaperPct 0–100")
        If r.ValidationMessages.Count > 0 Then Return r

        r.R_inner = p.ID / 2
        r.R_outer = p.OD / 2
        r.LipWidth = Math.Max(0, p.LipWidth)
        ' Keeps the roll band at least 1 mm wide even when the lip consumes the span. For example,
        ' ID 40, OD 100 and lip 35 give R_inner 20 and R_outer − lip = 15, so the result is
        ' clamped to 21.
        r.R_rolls_outer = Math.Max(r.R_inner + 1, r.R_outer - r.LipWidth)

        ' ── CUP (X1=2) ───────────────────────────────────────────────────────
        ' The cup-wall is an additional region between last roll outer and the
        ' body OD. Cup height/angle/extent stored for reporting.
        If p.LipNeckPos = 2 Then
            ' Cup height is limited to 0–20 mm and cup angle to 0–30°. The radial extent is height
            ' × tan(angle). For example, 10 mm at 30° gives about 5.77 mm, which is then removed
            ' from the roll band.
            Dim cupH As Double = Math.Max(0, Math.Min(20, p.CupHeight))
            Dim cupAng As Double = Math.Max(0, Math.Min(30, p.CupAngle))
            Dim cupExt As Double = cupH * Math.Tan(cupAng * Math.PI / 180.0)
            r.CupHeight = cupH : r.CupAngle = cupAng : r.CupRadialExtent = cupExt
            ' If cup_extent > 0, shrink R_rolls_outer by extent so rolls don't
            ' reach into the cup region.
            If cupExt > 0 Then r.R_rolls_outer = Math.Max(r.R_inner + 1, r.R_rolls_outer - cupExt)
        End If
        ' Width, mean radius and Pitch are nominal values computed from the final R_rolls_outer,
        ' after any lip and cup reduction. They ignore the neck offset applied further down.
        r.W_rolls = r.R_rolls_outer - r.R_inner
        r.R_mean_rolls = (r.R_inner + r.R_rolls_outer) / 2
        r.N_total = p.N
        DeriveRollCounts(p.N, p.FirstRollUp, r.N_up, r.N_down, r.LastRollUp)
        r.FirstRollUp = p.FirstRollUp
        r.Pitch = r.W_rolls / r.N_total

        ' EFFECTIVE H_pp — solved from geometry at every call, capped by the
        ' safe geometric maximum.
        Dim NeckU As Double = If(p.NeckType = 0 AndAlso p.FirstRollUp, 2 * p.T, 0)
        Dim windUp As Double = r.R_inner + NeckU
        ' This pitch feeds only the height solver. The divisor is at least 1, and the result is
        ' floored at 0.001 so the solver never sees a zero pitch.
        Dim effPitchMinFor As Double = Math.Max(0.001, (r.R_rolls_outer - windUp) / Math.Max(1, p.N))
        Dim connAngSafe As Double = Math.Max(1, Math.Min(89.9, p.ConnectorAngle))
        Dim safeMax As Double = MaxH_pp_safe(p)
        r.EffSafetyPct = p.SafetyPct
        ' Profiles 0 and 1 have no straight section; they solve as profiles 3 and 2.
        Dim effProfile As Integer = If(p.ProfileType = 0, 3, If(p.ProfileType = 1, 2, p.ProfileType))
        Dim effStraight As Double = If(p.ProfileType = 0 OrElse p.ProfileType = 1, 0, p.StraightLength)
        Dim hSolved As Double = ComputeH_pp_profile(effProfile, effStraight,
                                                     connAngSafe, effPitchMinFor)
        ' After this clamp H_pp never exceeds the safe maximum. A solved height of 0.001 or less,
        ' or one above safeMax, is replaced by safeMax itself.
        If hSolved <= 0.001 OrElse hSolved > safeMax Then hSolved = safeMax   ' out of range — clamp
        Dim tPct As Double = Math.Max(0, Math.Min(100, p.TaperPct))
        Dim hOut As Double = hSolved / 2
        ' The inner half-height shrinks linearly with taper but never below 10 % of the outer. For
        ' example, hSolved 8 with 30 % taper gives hOut 4, hIn 2.8 and H_inner 5.6. At 100 % taper
        ' hIn is held at 0.4.
        Dim hIn As Double = hOut * Math.Max(0.1, 1 - tPct / 100)
        r.H_eff = hOut                   ' math-space half-height
        r.H_pp = hSolved ' body height as measured (also return value)
        r.H_outer = hSolved
        r.H_inner = hIn * 2         ' measured-space OD/ID heights (for display + tapered geometry)
        r.TaperPct = tPct
        r.H_pp_max = MaxH_pp_safe(p)        ' safe limit
        r.H_pp_max_raw = MaxH_pp(p)           ' raw 2D geometric max (before safety)
        r.H_pp_max_safe = r.H_pp_max   ' same as H_pp_max
        r.SafetyPct = p.SafetyPct             ' param echo for UI summary
        If p.ProfileType <> 2 AndAlso p.ProfileType <> 3 Then r.EffSafetyPct = p.SafetyPct
        ' Half-height over nominal pitch. This ratio drives the "very flat" message when it falls
        ' below 0.05.
        r.AspectRatio = r.H_eff / r.Pitch
        r.NeckType = p.NeckType
        ' The stored neck angle is clamped to 60–85°. Only this echo is clamped; the calculation
        ' above does not read it.
        r.NeckAngle = Math.Max(60, Math.Min(85, p.NeckAngle))
        r.TroughWidth = Math.Max(0, p.TroughWidth)
        r.ProfileType = p.ProfileType
        r.StraightLength = p.StraightLength
        r.ConnectorAngle = p.ConnectorAngle
        r.LipNeckPos = p.LipNeckPos
        ' LipZ is the lip's axial offset. It is +H_eff for position 1, −H_eff for the cup position
        ' 2, and 0 otherwise. Its sign relative to the first roll chooses the TIGHT or EASY pitch
        ' count below.
        r.LipZ = If(p.LipNeckPos = 1, r.H_eff, If(p.LipNeckPos = 2, -r.H_eff, 0.0))
        r.FilletR = If(p.NeckType = 0 AndAlso p.FirstRollUp, 2 * p.T, 0)
        r.R_roll_start = r.R_inner + r.FilletR

        ' ── EFFECTIVE PITCH ───────────────────────────────────────────────
        ' Without a lip offset the span holds N pitches; with one it holds
        ' N ± 0.5, depending on whether the lip sits on the first roll's side.
        Dim firstSignI As Double = If(p.FirstRollUp, 1, -1)
        Dim effCentAngle As Double
        If p.LipNeckPos = 0 Then
            effCentAngle = p.N                                            ' all same pitch
        ElseIf r.LipZ / (firstSignI * r.H_eff) > 0 Then
            effCentAngle = If(p.N Mod 2 = 0, p.N + 0.5, p.N - 0.5)        ' TIGHT
        Else
            effCentAngle = If(p.N Mod 2 = 0, p.N - 0.5, p.N + 0.5)        ' EASY
        End If
        ' The divisor is effCentAngle and the span starts at R_roll_start, so the fillet is
        ' excluded. The result is floored at 0.001.
        r.EffPitch = Math.Max(0.001, (r.R_rolls_outer - r.R_roll_start) / effCentAngle)

        ' Down-first minimal neck: start 1/6 pitch out from the ID and recompute.
        If p.NeckType = 1 AndAlso Not p.FirstRollUp Then
            ' This is a single correction pass, not iterated. For example, a 30 mm span with
            ' effCentAngle 5 gives pitch 6. The start moves out 1 mm and the pitch becomes 29 / 5
            ' = 5.8.
            r.R_roll_start = r.R_inner + r.EffPitch / 6
            r.EffPitch = Math.Max(0.001, (r.R_rolls_outer - r.R_roll_start) / effCentAngle)
        End If

        r.VariablePitch = p.VariablePitch
        r.PitchTaperPct = If(p.VariablePitch, p.PitchTaperPct, 0)
        ' ── PER-ROLL PITCH CALC (uniform or variable) ────────────────────
        Dim pt As Double = If(p.VariablePitch, p.PitchTaperPct, 0)
        ' The pitch change is limited to ±90 % so no roll pitch becomes zero or negative before
        ' normalisation. For example, EffPitch 6 with 20 % gives delta 1.2. Roll 0 then gets 7.2
        ' and the last roll 4.8.
        Dim maxDelta As Double = r.EffPitch * 0.9
        Dim deltaPitch As Double = Math.Max(-maxDelta, Math.Min(maxDelta, r.EffPitch * pt / 100))
        Dim extPch As Double = r.EffPitch + deltaPitch       ' outside roll pitch
        Dim inPch As Double = r.EffPitch - deltaPitch        ' inside roll pitch
        Dim pitchSum As Double = 0

        ' Both arrays are sized to N. Every element is overwritten below, so the Preserve does not
        ' leave stale values.
        ReDim Preserve r.RollPitches(p.N - 1)
        ReDim Preserve r.RollStarts(p.N - 1)
        For i As Integer = 0 To p.N - 1
            ' t runs linearly from 0 at roll 0 to 1 at the last roll. With N = 1, t is 0 and the
            ' single roll takes extPch before scaling.
            Dim t As Double = If(p.N > 1, CDbl(i) / (p.N - 1), 0)
            r.RollPitches(i) = extPch + (inPch - extPch) * t
            pitchSum += r.RollPitches(i)
        Next

        ' Normalize so the roll envelope exactly fits [R_roll_start, R_rolls_outer].
        Dim totalRadialSpace As Double = r.R_rolls_outer - r.R_roll_start
        ' Rescales the pitches so they sum exactly to the available span and chains the roll
        ' starts. For example, pitches 7.2, 6 and 4.8 sum to 18. A 17.4 mm span gives a factor of
        ' 0.9667, producing 6.96, 5.8 and 4.64 with starts at +0, +6.96 and +12.76.
        Dim scaleFactor As Double = If(pitchSum > 0, totalRadialSpace / pitchSum, 1.0)
        r.RollStarts(0) = r.R_roll_start
        For i As Integer = 0 To p.N - 1
            r.RollPitches(i) *= scaleFactor
            If i > 0 Then r.RollStarts(i) = r.RollStarts(i - 1) + r.RollPitches(i - 1)
        Next
        r.Pitch_id = r.RollPitches(0)
        r.Pitch_od = r.RollPitches(p.N - 1)

        ' ── BAKED RANGE CHECK ─────────────────────────────────────────────
        ' Inputs outside the baked range are not calculated.
        Dim bakedWarnings As New List(Of String)
        ' Each failed limit adds one entry. If any entry exists the method returns with Valid
        ' False before the per-roll arrays below are allocated, and no Kms is computed.
        If p.N < 4 OrElse p.N > 9 Then
            bakedWarnings.Add($"N={p.N} (baked 4-9)")
        End If
        If p.T < 0.2 OrElse p.T > 0.8 Then
            bakedWarnings.Add($"T={p.T:F2} (baked 0.20-0.80)")
        End If
        If p.TaperPct > 90 Then
            bakedWarnings.Add($"taper={p.TaperPct:F0}% (baked 0-90)")
        End If
        If p.VariablePitch AndAlso Math.Abs(p.PitchTaperPct) > 40 Then
            bakedWarnings.Add($"pitch={p.PitchTaperPct:F0}% (baked 0-40)")
        End If
        ' Taper combined with a non-zero pitch taper is rejected even when each value is within
        ' its own limit.
        If p.TaperPct > 0 AndAlso p.VariablePitch AndAlso p.PitchTaperPct <> 0 Then
            bakedWarnings.Add("taper+pitch combined (uncharacterized)")
        End If
        ' This gate tests R_mean_rolls, the band after lip and cup reduction. The advisory
        ' envelope further down tests the shifted R_mean_size instead.
        If r.R_mean_rolls < 36 OrElse r.R_mean_rolls > 94 Then
            bakedWarnings.Add($"R_mean={r.R_mean_rolls:F1} (baked 36-94)")
        End If
        If bakedWarnings.Count > 0 Then
            r.WarningStrings = New List(Of String)(bakedWarnings)
            r.ValidationMessages.Add("X  Outside baked range - not calculated: " & String.Join(", ", bakedWarnings))
            r.InValidatedRange = False
            r.Valid = False
            Return r
        End If

        ' These arrays are allocated only once the baked gate has passed. Code that reads the
        ' result after an early return must not assume they exist.
        r.RollKbend = New Double(p.N - 1) {}
        r.RollK2 = New Double(p.N - 1) {}
        r.RollHeff = New Double(p.N - 1) {}
        r.RollRmean = New Double(p.N - 1) {}
        r.RollCbreak = New Double(p.N - 1) {}
        r.RollXbreak = New Double(p.N - 1) {}
        r.RollLambda = New Double(p.N - 1) {}
        r.RollKmembrane = New Double(p.N - 1) {}
        r.RollCmsShare = New Double(p.N - 1) {}

        ' ── ONE-SIDED CMS PREDICTOR (V1.3) ────────────────────────────────
        ' Kms0 at the reference geometry, scaled by dimensionless factors for
        ' material, thickness, height, roll count, profile, variant and size.
        ' F_H (aspect-ratio) is suppressed for composed profiles.

        ' Connector angle (clamped to [1, 89.9] deg as cos(0)/cos(90) avoidance)
        Dim angType As Double = Math.Max(1, Math.Min(89.9, p.ConnectorAngle))

        ' Profile factor; also reports whether the profile is calibrated and composed.
        Dim straightAngle As Boolean = True
        Dim composed As Boolean = False
        Dim ProfileFactor As Double = ProfileFactor_V13(p.ProfileType, angType, p.StraightLength, straightAngle, composed)

        ' Variant factor (Taper, Pitch%)
        Dim VariantFactor As Double = VariantFactor_V13(p.TaperPct, p.VariablePitch,
                                                        p.PitchTaperPct, angType)

        ' Geometric / mechanical scalars
        Dim H_pp As Double = Math.Max(0.001, r.H_pp)              ' full peak-to-peak
        ' Radial material thickness: (OD - ID - LipWidth - 2*T) / N
        Dim T_r As Double = Math.Max(0.001, (p.OD - p.ID - p.LipWidth - 2 * p.T) / Math.Max(1, p.N))

        ' Size signal for SizeFactor — untapered mean roll radius
        Dim R_mean_size As Double = (r.R_inner + r.R_rolls_outer) / 2 + (V13_R_ANCHOR_BASE - 57.25)
        r.R_mean_size = R_mean_size   ' stored for reporting

        ' Per-factor evaluation (range envelope is advisory only).
        Dim F_T As Double = TFactor_V13(p.T, H_pp)
        ' This is a power law in peak-to-peak height, equal to 1 at V13_H_REF. It is overridden to
        ' 1 for composed profiles, so their height enters only through F_T.
        Dim F_H As Double = Math.Pow(H_pp / V13_H_REF, V13_BETA_H)
        Dim F_E As Double = p.E / V13_E_REF
        Dim F_N As Double = NFactor_V13(p.N)
        Dim F_S As Double = SizeFactor_V13(R_mean_size)

        If composed Then F_H = 1.0

        ' Kms (parallel) and Cms (reciprocal)
        Dim Kms As Double = V13_KMS0_REF * F_E * F_T * F_H * F_N *
                            ProfileFactor * VariantFactor * F_S
        r.Kms = Kms
        r.Cms = If(Kms > 0, 1.0 / Kms, 0)

        ' One axial stiffness: no bend/hoop split.
        r.Kms_bend = Kms
        r.Kms_hoop = 0
        r.Kms0_REF = V13_KMS0_REF
        r.F_E = F_E : r.F_T = F_T : r.F_H = F_H : r.F_N = F_N
        r.F_profile = ProfileFactor : r.F_variant = VariantFactor : r.F_size = F_S
        r.T_exponent = TExp_V13(H_pp)

        r.natH = NatH_V13(p.ProfileType, angType, p.StraightLength)
        r.AsymmetryRegime = ClassifyAsymmetry_V13(r.natH)

        ' Tier 3 crush-test proxy: closed-form R at 65% radial-stroke crush.
        ' Used for the R_at_max column of the auto table.
        If r.natH > 0 AndAlso r.natH < V13_NATH_TIER3 Then
            r.Tier3_OuterClamp = True
            r.Tier3_R_predicted = r.R_outer - 1.0
        Else
            r.Tier3_OuterClamp = False
            r.Tier3_R_predicted = r.R_inner + 0.65 * (r.R_rolls_outer - r.R_inner)
        End If

        ' Snap-through warning for tapered, pitch-tapered or strongly asymmetric geometry.
        If p.TaperPct > 0 OrElse (p.VariablePitch AndAlso p.PitchTaperPct <> 0) OrElse r.natH > V13_NATH_SNAP Then
            r.SnapThroughWarning = "Large-x instability expected, x_max truncation likely"
        Else
            r.SnapThroughWarning = ""
        End If

        ' The straightAngle flag filled by ProfileFactor_V13 both marks the profile as calibrated
        ' and is required for InValidatedRange.
        r.ProfileIsCalibrated = straightAngle
        ' End of one-sided predictor.

        ' ── V1.3 RANGE / CALIBRATION STATUS ───────────────────────────────
        ' Predictions outside the calibrated envelope are advisory — the
        ' stored factors are still used, but the user is informed.
        Dim rangeWarnings As New List(Of String)

        ' R-mean envelope (outside = expected accuracy degradation)
        If R_mean_size < V13_R_ENV_MIN OrElse R_mean_size > V13_R_ENV_MAX Then
            rangeWarnings.Add($"R_mean={R_mean_size:F1} mm (envelope {V13_R_ENV_MIN}-{V13_R_ENV_MAX})")
        End If
        ' Low-aspect wall extrapolation
        If H_pp < V13_H_ENV_MIN Then
            rangeWarnings.Add($"H_pp={H_pp:F2} mm (< {V13_H_ENV_MIN}, low-aspect undersampled)")
        End If
        ' Roll count envelope
        If p.N < V13_N_MIN OrElse p.N > V13_N_MAX Then
            rangeWarnings.Add($"N={p.N} (envelope {V13_N_MIN}-{V13_N_MAX})")
        End If
        ' C-body connector angle = 90 - p.ConnectorAngle
        If p.ProfileType = 2 OrElse p.ProfileType = 3 Then
            Dim cBodyAngle As Double = 90 - p.ConnectorAngle
            If cBodyAngle < 30 OrElse cBodyAngle > 60 Then
                rangeWarnings.Add($"connector angle {cBodyAngle:F0}deg (baked 30-60deg, extrapolated)")
            End If
        End If
        ' Variable pitch outside calibrated envelope
        If p.VariablePitch AndAlso Math.Abs(p.PitchTaperPct) > V13_PT_ENV Then
            rangeWarnings.Add($"Pt={p.PitchTaperPct:+0;-0}% (envelope ±{V13_PT_ENV}%)")
        End If
        ' Poisson ratio deviates from the calibrated value
        If Math.Abs(p.Nu - V13_NU_REF) > 0.05 Then
            rangeWarnings.Add($"ν={p.Nu:F2} (calibrated at {V13_NU_REF})")
        End If

        r.RmeanInEnvelope = (R_mean_size >= V13_R_ENV_MIN AndAlso R_mean_size <= V13_R_ENV_MAX)
        r.WarningStrings = New List(Of String)(rangeWarnings)

        ' This requires both an empty range list and a calibrated profile. Gross-nonlinearity
        ' text, added next, does not affect it.
        r.InValidatedRange = (rangeWarnings.Count = 0 AndAlso straightAngle)

        ' Gross nonlinearity - kinematic reach + asymmetry
        Dim grossWarn As String = GrossNonlinearity(r, p)
        If grossWarn <> "" Then r.WarningStrings.Add(grossWarn)

        ' ── PER-ROLL VALUES ─────────────────────────────────────────
        Dim CmsPerRollSum As Double = 0
        For i As Integer = 0 To p.N - 1
            ' Roll 0 is innermost. Its half-height runs linearly from hIn to hOut at the last
            ' roll, and a single roll takes hOut. For example, hIn 2.8, hOut 4 and N 4 give 2.8,
            ' 3.2, 3.6 and 4.0.
            Dim H_eff_roll As Double = hIn + (hOut - hIn) * (If(p.N > 1, CDbl(i) / (p.N - 1), 1))
            Dim pitch_i As Double = r.RollPitches(i)
            Dim rmean_i As Double = r.RollStarts(i) + pitch_i / 2
            Dim cbreak_i As Double = CBreak_roll(p.ProfileType, p.StraightLength, pitch_i)
            Dim cmsShare_i As Double = DecayRatio(i, p.N, p.T)
            r.RollHeff(i) = H_eff_roll
            r.RollRmean(i) = rmean_i
            r.RollCbreak(i) = cbreak_i
            ' The break excursion is the roll half-height times its profile break coefficient.
            ' Lambda is 10 % of that half-height, floored at 0.01 mm.
            r.RollXbreak(i) = H_eff_roll * cbreak_i
            r.RollLambda(i) = Math.Max(0.01, H_eff_roll * 0.1)
            ' Membrane stiffness πET / (r(1 − ν²)) uses the roll's own centre radius, floored at
            ' 0.001 mm to avoid division by zero.
            r.RollKmembrane(i) = System.Math.PI * p.E * p.T / (Math.Max(0.001, rmean_i) * (1 - p.Nu * p.Nu))
            r.RollCmsShare(i) = cmsShare_i
            ' The sum of squared shares is the normaliser used when splitting Kms across the rolls
            ' below.
            CmsPerRollSum += cmsShare_i * cmsShare_i
        Next

        ' ── KBEND: SPLIT BODY TOTAL -> PER-ROLL Kbend ─────────────────────
        ' Share by squared CMS share; equal split otherwise.
        If CmsPerRollSum > 0 Then
            For i As Integer = 0 To p.N - 1
                r.RollKbend(i) = Kms * (r.RollCmsShare(i) * r.RollCmsShare(i)) / CmsPerRollSum
            Next
        Else
            For i As Integer = 0 To p.N - 1 : r.RollKbend(i) = Kms / p.N : Next
        End If

        ' K2 = (π / (2·H))² for the outer half-height and for each roll.
        r.K2_geometric = (Math.PI / (2 * Math.Max(0.001, hOut))) ^ 2

        For i As Integer = 0 To p.N - 1
            r.RollK2(i) = (Math.PI / (2 * Math.Max(0.001, r.RollHeff(i)))) ^ 2
        Next

        ' ── BREAK POINTS AND LIMITS ───────────────────────────────────────
        r.C_break = CBreak_roll(p.ProfileType, p.StraightLength, r.Pitch_od)
        r.X_break_pos = hOut * r.C_break
        r.X_break_neg = r.X_break_pos
        r.X_break_inner = r.RollHeff(0) * r.RollCbreak(0)
        r.X_outer_limit = hOut * 0.85
        r.X_inner_limit = hOut * 0.85

        ' This geometric reach, hOut per roll, sets the full x range of the auto table. For
        ' example, hOut 4 with 6 rolls gives 24 mm.
        r.X_mechanical = hOut * p.N
        r.Lambda_pos = Math.Max(0.01, hOut * 0.1)
        r.Lambda_neg = Math.Max(0.01, hOut * 0.1)
        r.K_membrane = Math.PI * p.E * p.T / (r.R_mean_rolls * (1 - p.Nu * p.Nu))

        ' ── CMS DATA LOOKUP ────────────────────────────────────────────────
        ' Range check: is this variant covered by stored data within reasonable distance?
        ' If the nearest point exceeds KMS_DATA_MAX_DIST, reject data and fall back to formula.
        r.UsingData = False
        r.PushKms = Nothing
        r.PullKms = Nothing
        ' CMS routing diagnostic, reported in ValidationMessages.
        Dim cmsEng As String = "formula"
        Dim cmsAngPre As Double = p.ConnectorAngle
        ' A value of −1 in the routing message means no distance lookup was attempted.
        Dim cmsDistPre As Double = -1
        If KmsData Is Nothing Then
            cmsEng = "NO STORE LOADED -> formula"
        ElseIf SpiderKmsData.ProfileKey(p.ProfileType) = "" Then
            cmsEng = "profile not in data -> formula"
        Else
            ' Lookup keys: pitch taper only with variable pitch; straight length only for profiles 2+.
            Dim cmsPt As Double = If(p.VariablePitch, p.PitchTaperPct, 0)
            Dim cmsAng As Double = p.ConnectorAngle
            Dim cmsJ As Double = If(p.ProfileType = 0 OrElse p.ProfileType = 1, 0, p.StraightLength)
            Dim cmsDist As Double = KmsData.NearestDistance(p.ProfileType, True,
                cmsAng, r.H_pp, p.T, p.N, p.OD, p.ID, p.TaperPct, cmsPt, cmsJ)
            cmsAngPre = cmsAng : cmsDistPre = cmsDist
            ' An infinite distance (no usable stored point) is treated as not covered, whatever
            ' the threshold.
            If Not Double.IsInfinity(cmsDist) AndAlso cmsDist <= KMS_DATA_MAX_DIST Then
                r.Covered = True
                ' Verdict of the nearest stored points.
                r.MarkedVerdict = KmsData.NearestVerdict(p.ProfileType, True,
                    cmsAng, r.H_pp, p.T, p.N, p.OD, p.ID, p.TaperPct, cmsPt, cmsJ)
                ' Push and pull curves blended from the stored data
                Dim KmsPush As KmsCurve = KmsData.BlendDirection(p.ProfileType, True,
                    cmsAng, r.H_pp, p.T, p.N, p.OD, p.ID,
                    p.TaperPct, cmsPt, cmsJ, "P"c)
                Dim KmsPull As KmsCurve = KmsData.BlendDirection(p.ProfileType, True,
                    cmsAng, r.H_pp, p.T, p.N, p.OD, p.ID,
                    p.TaperPct, cmsPt, cmsJ, "N"c)
                ' Swap on FirstRollUp=False - the curves are keyed off the
                ' first-pass direction.
                If Not p.FirstRollUp Then
                    Dim t As KmsCurve = KmsPush : KmsPush = KmsPull : KmsPull = t
                End If
                ' If either blended curve is missing, UsingData stays False and the formula path
                ' supplies the limits. Covered and MarkedVerdict from the lookup above remain set.
                If KmsPush IsNot Nothing AndAlso KmsPull IsNot Nothing Then
                    r.PushKms = KmsPush : r.PullKms = KmsPull : r.UsingData = True
                    cmsEng = "DATA"
                    ' Kms = stiffness sampled at d=0. Keep the formula value if
                    ' the sample is NaN or non-positive.
                    Dim kmsData0 As Double = SpiderKmsData.SampleKms(KmsPush, KmsPull, 0)
                    If Not Double.IsNaN(kmsData0) AndAlso kmsData0 > 0 Then
                        r.Kms = kmsData0
                        r.Cms = 1.0 / kmsData0
                    End If
                    ' Snap point and snap severity of each curve.
                    Dim sevPush As Double = 0
                    Dim sevPull As Double = 0
                    ' SnapPoint returns the snap displacement and fills the severity argument. The
                    ' smaller of the two severities, the worse side, is kept as SnapSeverity.
                    Dim xInflPosPush As Double = SnapPoint(KmsPush, sevPush)
                    Dim xInflPosPull As Double = SnapPoint(KmsPull, sevPull)
                    r.SnapSeverityPush = sevPush
                    r.SnapSeverityPull = sevPull
                    r.SnapSeverity = Math.Min(sevPush, sevPull)
                    ' Valid range = snap point for soft snaps, else the curve's Xmax.
                    r.XValidPush = If(sevPush < SNAP_SOFT_FRAC,
                        xInflPosPush, KmsPush.Xmax)
                    r.XValidPull = If(sevPull < SNAP_SOFT_FRAC,
                        xInflPosPull, KmsPull.Xmax)
                    ' Hump size and post-peak basin depth of each curve.
                    Dim humpPush As Double = KmsHumpDrop(KmsPush)
                    Dim humpPull As Double = KmsHumpDrop(KmsPull)
                    Dim basinPush As Double = BasinDepth(KmsPush)
                    Dim basinPull As Double = BasinDepth(KmsPull)
                    ' Push and pull disagree on recovery.
                    Dim regimeMismatch As Boolean = (Recovers(KmsPush) <> Recovers(KmsPull))
                    ' BAD: missing curve, recovery mismatch, large hump or negative severity.
                    If KmsPush Is Nothing OrElse KmsPull Is Nothing OrElse regimeMismatch OrElse
                       humpPush >= 0.10 OrElse humpPull >= 0.10 OrElse
                       sevPush < 0.0 OrElse sevPull < 0.0 Then
                        r.SnapVerdict = "BAD"
                    ElseIf humpPush >= HUMP_CAUTION_FRAC OrElse humpPull >= HUMP_CAUTION_FRAC OrElse
                           basinPush >= 0.10 OrElse basinPull >= 0.10 OrElse
                           r.SnapSeverity < SNAP_SOFT_FRAC Then
                        ' CAUTION - mild snap signals.
                        r.SnapVerdict = "CAUTION"
                    Else
                        r.SnapVerdict = "GOOD"
                    End If
                    ' Mirror snap verdict to MarkedVerdict so the UI shows the same label.
                    r.MarkedVerdict = r.SnapVerdict
                    ' XC from the stored curves.
                    Dim boundPush As Boolean = False
                    Dim boundPull As Boolean = False
                    ' The worse side sets each crossing: the smaller of the push and pull XC
                    ' values.
                    r.XC75 = Math.Min(XCfromCurve(KmsPush, 0.75, boundPush), XCfromCurve(KmsPull, 0.75, boundPull))
                    r.XC75_Bounded = boundPush OrElse boundPull
                    r.XC50 = Math.Min(XCfromCurve(KmsPush, 0.50, boundPush), XCfromCurve(KmsPull, 0.50, boundPull))
                    r.XC50_Bounded = boundPush OrElse boundPull
                    ' Xmax is the tightest of XC75 and both valid ranges.
                    r.Xmax = Math.Min(r.XC75, Math.Min(r.XValidPush, r.XValidPull))
                End If
            Else
                ' When not covered, Kms keeps the formula value but both verdicts are forced to
                ' BAD.
                cmsEng = $"not covered (dist {cmsDist:F2} > {KMS_DATA_MAX_DIST}) -> formula"
                ' No matched curve: snap analysis is undefined here, so force BAD.
                r.SnapVerdict = "BAD"
                r.MarkedVerdict = "BAD"
            End If
        End If
        ' Report the routing decision.
        r.ValidationMessages.Add($"ⓘ engine: {cmsEng}  prof={SpiderKmsData.ProfileKey(p.ProfileType)}  " &
            $"ang={cmsAngPre:F1}°  H_pp={r.H_pp:F2}  dist={cmsDistPre:F2}  Kms0={r.Kms:F3}")

        ' These are evaluated after the lookup, so r already holds whichever push and pull curves
        ' were matched, or Nothing.
        r.Kms_at_break_pos = ParallelKms_at_internal(r.X_break_pos, r, p)
        r.Kms_at_break_neg = ParallelKms_at_internal(r.X_break_neg, r, p)

        ' ── VALID RANGE ─────────────────────────────────────────────────────────
        If r.UsingData = False Then
            ' Formula path: valid range from the blended shape's inflection,
            ' limited by eversion onset.
            Dim hlPitchU As Double = Math.Max(0.001, r.H_eff) / Math.Max(0.001, r.Pitch)
            Dim shapeCoordU As Double = ShapeCoord(ShapeFamily(p.ProfileType), hlPitchU, p.ConnectorAngle)  ' family-aware x

            Dim xInflPos As Double = 0
            Dim onsetPos As Integer = 0
            Dim xInflNeg As Double = 0
            Dim onsetNeg As Integer = 0
            Dim kU_pos As Double() = BlendShapeTapered(p.ProfileType, p.TaperPct, p.VariablePitch, p.PitchTaperPct, p.StraightLength, 1, shapeCoordU, p.T, xInflPos, onsetPos)
            Dim kU_neg As Double() = BlendShapeTapered(p.ProfileType, p.TaperPct, p.VariablePitch, p.PitchTaperPct, p.StraightLength, -1, shapeCoordU, p.T, xInflNeg, onsetNeg)
            Dim eversionPos As Double = EversionOnsetU(kU_pos, onsetPos, xInflPos)
            Dim eversionNeg As Double = EversionOnsetU(kU_neg, onsetNeg, xInflNeg)
            ' The small 1e-6 margin stops an onset equal to the inflection from counting as
            ' eversion.
            r.EversionPush = (eversionPos < xInflPos - 0.000001)  ' computed, not a verdict
            r.EversionPull = (eversionNeg < xInflNeg - 0.000001)  ' computed, not a verdict
            ' Both values are in pitch units, so multiplying by Pitch gives mm. For example,
            ' inflection 0.8, eversion 0.6 and Pitch 5 give 3 mm, eversion-limited.
            r.XValidPush = Math.Min(xInflPos, eversionPos) * r.Pitch
            r.XValidPull = Math.Min(xInflNeg, eversionNeg) * r.Pitch
            r.XValidReasonPush = If(r.EversionPush, "eversion-limited (push)", "baked valid range (push)")
            r.XValidReasonPull = If(r.EversionPull, "eversion-limited (pull)", "baked valid range (pull)")
        Else
            ' Data path: the valid range was set from the stored curves above.
            r.EversionPush = False : r.EversionPull = False
            r.XValidReasonPush = If(r.SnapSeverityPush < SNAP_SOFT_FRAC,
                "snap edge (push)", "reach-limited (push)")
            r.XValidReasonPull = If(r.SnapSeverityPull < SNAP_SOFT_FRAC,
                "snap edge (pull)", "reach-limited (pull)")
        End If

        ' ── FORMULA FALLBACK XC / XMAX (no stored curve available) ───
        If r.UsingData = False Then
            Dim formulaBoundedPush As Boolean = False, formulaBoundedPull As Boolean = False

            ' Unlike the data path, the formula path sets Xmax to XC75 alone, without taking the
            ' minimum with XValidPush or XValidPull.
            r.XC75 = FindXC(0.75, r, p, formulaBoundedPush)
            r.XC75_Bounded = formulaBoundedPush
            r.XC50 = FindXC(0.5, r, p, formulaBoundedPull)
            r.XC50_Bounded = formulaBoundedPull
            r.Xmax = r.XC75

        End If

        ' ── RMS ESTIMATE ───────────────────────────────────────────────────
        Dim curvGd As Double = H_pp / T_r
        ' The warning is triggered by thin sheet (T ≤ 0.3), a low H_pp / T_r ratio (≤ 0.3) or four
        ' rolls or fewer.
        Dim lowAspect As Boolean = (p.T <= 0.3 OrElse curvGd <= 0.3 OrElse p.N <= 4)
        ' Eta times the final Kms over a fixed constant. This uses the data Kms when curves
        ' matched.
        r.Rms_estimate = p.Eta * r.Kms / 628.3185307179587

        ' Group metadata for UI cards
        r.Meta = New ResultMeta() With {
            .ID = p.ID, .OD = p.OD, .N = p.N,
            .H_pp = H_pp, .T = p.T, .E = p.E, .Nu = p.Nu,
            .Profile = p.ProfileType, .Angle = angType,
            .TaperPct = p.TaperPct,
            .PitchPct = If(p.VariablePitch, p.PitchTaperPct, 0.0)
        }

        ' ── AUTO ROLLS-COMPRESSED TABLE ────────────────────────────────────
        BuildAutoTable(r, p)

        ' ── PROFILE TABLE (across-profile breakdown) ──────────────────────
        BuildProfileTable(r, p)

        ' ── SUMMARY MESSAGES ───────────────────────────────────────────────
        ' Format: i info | ⚠ / ! warning | X error | OK passed input
        If r.AspectRatio < 0.05 Then
            r.ValidationMessages.Add("!  Aspect < 0.05 — very flat")
        Else
            r.ValidationMessages.Add("OK  Aspect ratio normal")
        End If
        Dim _maxHpp As Double = MaxH_pp(p)
        Dim _maxHppSafe As Double = MaxH_pp_safe(p)
        ' Both limits allow 1 % tolerance. The geometric maximum is tested first, so only the
        ' stronger of the two messages is added.
        If r.H_outer > _maxHpp * 1.01 Then
            r.ValidationMessages.Add($"⚠  H_outer {r.H_outer:F2} mm exceeds geometric max {_maxHpp:F2} mm")
        ElseIf r.H_outer > _maxHppSafe * 1.01 Then
            r.ValidationMessages.Add($"!  H_outer {r.H_outer:F2} mm exceeds safety limit {_maxHppSafe:F2} mm")
        End If
        Dim lastStr As String = If(r.LastRollUp, "Up", "Down")
        r.ValidationMessages.Add($"i  N={r.N_total}  First={If(r.FirstRollUp, "Up", "Down")}  Last={lastStr}  Pitch={r.Pitch:F2}mm")
        If p.VariablePitch AndAlso p.PitchTaperPct <> 0 Then
            r.ValidationMessages.Add($"i  Pitch_id={r.Pitch_id:F2}mm  Pitch_od={r.Pitch_od:F2}mm  PitchTaper={p.PitchTaperPct:+0;-0}%")
        End If
        If tPct > 0 Then
            r.ValidationMessages.Add($"i  Taper={tPct:F0}%  H_od={hSolved:F2}mm  H_id={r.H_inner:F2}mm")
        End If
        ' An unbounded crossing is shown as text instead of a number.
        Dim xc75Str As String = If(r.XC75_Bounded, $"{r.XC75:F2}mm", "unbounded")
        Dim xc50Str As String = If(r.XC50_Bounded, $"{r.XC50:F2}mm", "unbounded")
        r.ValidationMessages.Add($"i  Kms={r.Kms:F4} N/mm  XC75={xc75Str}  XC50={xc50Str}  Model=V1.3-FEA")
        ' V1.3 asymmetry classification (natH-based)
        If r.natH > 0 Then
            Dim regimeStr As String = Select_Case_Regime(r.AsymmetryRegime)
            r.ValidationMessages.Add($"i  natH={r.natH:F2}mm  Asymmetry={regimeStr}")
        End If
        ' Eversion-limited sides.
        If r.EversionPull Then
            r.ValidationMessages.Add($"⚠  Pull-side eversion (-x): roll buckles at {r.XValidPull:F1}mm — Xmax limited to onset")
        End If
        If r.EversionPush Then
            r.ValidationMessages.Add($"⚠  Push-side eversion (+x): roll buckles at {r.XValidPush:F1}mm — Xmax limited to onset")
        End If

        ' Snap-through warning, set with the Kms computation above.
        If r.SnapThroughWarning <> "" Then
            r.ValidationMessages.Add("!  " & r.SnapThroughWarning)
        End If

        ' Gross nonlinearity warning - kinematic limit or violent asymmetry.
        If grossWarn <> "" Then
            r.ValidationMessages.Add("!  " & grossWarn)
        End If

        ' XC75/XC50 may be limited in thin-wall, low-aspect or low-N conditions.
        If lowAspect Then
            r.ValidationMessages.Add("!  XC may be limited (thin shell / low aspect / low N) — verify with FenneLio 2.0 FEA")
        End If

        ' V1.3 advisory messages

        ' Profile outside the V1.3 calibrated set.
        If Not r.ProfileIsCalibrated Then
            r.ValidationMessages.Add("!  Profile is NOT in V1.3 calibrated set — advisory only. Use FenneLio 2.0 mechanical FEA for accuracy.")
        End If
        ' R-mean outside calibrated envelope - expected accuracy degradation.
        If Not r.RmeanInEnvelope Then
            r.ValidationMessages.Add("!  R_mean outside V1.3 calibration envelope [40,85] mm — advisory only.")
        End If
        ' One-line text across outside-envelope conditions.
        If rangeWarnings.Count > 0 Then
            r.ValidationMessages.Add("!  Out of V1.3 envelope: " & String.Join(", ", rangeWarnings))
            r.ValidationMessages.Add("   Advisory only — accuracy may degrade. Use FenneLio 2.0 mechanical FEA for verification.")
        End If

        ' This is reached only after the baked gate has passed. Advisory warnings never clear it.
        r.Valid = True
        Return r
    End Function

    ''' <summary>
    ''' Any regime other than the two inversion values is reported as "standard".
    ''' </summary>
    Private Shared Function Select_Case_Regime(reg As SpiderRegime) As String
        Select Case reg
            Case SpiderRegime.ModerateInversion : Return "moderate inversion"
            Case SpiderRegime.StrongInversion : Return "strong inversion"
            Case Else : Return "standard"
        End Select
    End Function

    ' ── TAPERED GEOMETRY METHODS ─────────────────────────────────────────
    ' All methods below use tapered values set by Calculate().

    ''' <summary>
    ''' Auto-generate the rolls-compressed table.
    ''' Populates r.AutoTable with 50 push rows up to X_mechanical: X applied (mm),
    ''' F reaction (N), Kms (N/mm), per-roll displacement and ratio, and R at max.
    ''' </summary>
    Private Shared Sub BuildAutoTable(r As SpiderResult, p As SpiderParams)
        r.AutoTable = New List(Of AutoRow)

        ' Calculate rejects N < 1 earlier, so from there this branch always runs.
        If p.N >= 1 Then
            ' Push range 0..X_mechanical in equal steps.
            Dim maxX As Double = Math.Max(0.1, r.X_mechanical)
            Dim xSteps As Integer = 50

            For step_i As Integer = 1 To xSteps
                Dim Pct As Double = step_i / xSteps
                Dim x_applied As Double = Pct * maxX
                Dim kms_push As Double = ParallelKms_at_internal(x_applied, r, p)
                Dim F_reaction_k As Double = kms_push * x_applied
                Dim zRolls() As Double = New Double(p.N - 1) {}
                Dim cmsRatio() As Double = New Double(p.N - 1) {}
                For i As Integer = 0 To p.N - 1
                    ' A missing share array gives every roll the full applied x. With shares
                    ' present, the ratio column simply equals each roll's share.
                    Dim rollKmsShare_i As Double = If(r.RollCmsShare IsNot Nothing AndAlso i < r.RollCmsShare.Length, r.RollCmsShare(i), 1.0)
                    zRolls(i) = x_applied * rollKmsShare_i
                    cmsRatio(i) = If(x_applied <> 0, zRolls(i) / x_applied, 0)
                Next
                ' The von Mises and Z_at_max columns are written as 0. R_at_max repeats the same
                ' Tier 3 prediction on every row.
                r.AutoTable.Add(New AutoRow With {
                    .Step_ = step_i, .Time_frac = Pct, .X_applied_mm = x_applied,
                    .F_reaction_N = F_reaction_k,
                    .Kms_N_per_mm = kms_push, .Z_rolls = zRolls, .Ratio_rolls = cmsRatio,
                    .vonMises_max_MPa = 0.0,
                    .R_at_max_mm = r.Tier3_R_predicted, .Z_at_max_mm = 0.0
                })
            Next

        End If
    End Sub

End Class
