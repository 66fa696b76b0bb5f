Option Strict On
Option Explicit On

Imports System.IO

Partial Public Class SpiderGeometry

    ' ─── Profile table builder (V1.3) ──────────────────────────────────
    Private Shared Sub BuildProfileTable(r As SpiderResult, p As SpiderParams)
        ' Builds the table of deformed spider profiles and stores it on the result, replacing
        ' any earlier table. It samples 120 radial nodes and records each node's rest height
        ' and its height at every excursion level.
        Dim pt = New ProfileTableData()

        ' Levels: equidistant steps up to X_mech (10 levels)
        Dim xmax As Double = Math.Max(0.1, r.X_mechanical)
        Dim nLev As Integer = 10
        Dim levels(nLev - 1) As Double
        For j As Integer = 0 To nLev - 1
            levels(j) = xmax * CDbl(j + 1) / nLev
        Next
        pt.Levels_mm = levels

        Dim nNodes As Integer = 120
        Dim r1 As Double = r.R_inner
        Dim r2 As Double = r.R_outer

        For i As Integer = 0 To nNodes - 1
            ' Both ends are included: i = 0 lands on R_inner and i = 119 lands on R_outer.
            Dim rr As Double = r1 + (r2 - r1) * CDbl(i) / (nNodes - 1)
            Dim zu = Z_full(rr, 0.0, r)

            Dim rAt(nLev - 1) As Double
            Dim zAt(nLev - 1) As Double
            Dim sAt(nLev - 1) As Double
            For j As Integer = 0 To nLev - 1
                ' The radius stays at the node's rest value at every level, so only the height
                ' changes with excursion.
                rAt(j) = rr
                ' Z_full is called with the level as the displacement. Nodes at or beyond
                ' R_rolls_outer get the same height at every level, because Z_full ignores
                ' displacement there.
                zAt(j) = Z_full(rr, levels(j), r)
                sAt(j) = 0.0
            Next

            Dim row = New ProfileNodeRow()
            row.R_undef_mm = rr
            row.Z_undef_mm = zu
            row.Stress_undef = 0.0
            row.R_at = rAt
            row.Z_at = zAt
            row.Stress_at = sAt
            pt.Nodes.Add(row)
        Next

        r.ProfileTable = pt
    End Sub


    ' ─── FindXC (C_min-based) ──────────────────────────────────────────
    Public Shared Function FindXC(cmin As Double, res As SpiderResult, p As SpiderParams, ByRef bounded As Boolean) As Double
        ' Finds the excursion where stiffness has risen to Kms/cmin, that is, where compliance
        ' has fallen to the fraction cmin of its rest value. It steps outward in 500 steps and
        ' interpolates linearly inside the step that crosses the target. bounded reports
        ' whether the target was reached.
        bounded = False
        ' A cmin outside (0, 1) or a non-positive Kms skips the search and returns
        ' X_mechanical with bounded left False.
        If res.Kms <= 0 OrElse cmin <= 0 OrElse cmin >= 1 Then Return res.X_mechanical
        ' Example: Kms = 2 with cmin = 0.75 gives targetK ≈ 2.667, and cmin = 0.5 gives 4.
        Dim targetK As Double = res.Kms / cmin
        Dim xMax As Double = Math.Max(0.1, res.X_mechanical)
        ' When XValidPush is set, the scan never runs past it, even if X_mechanical is larger.
        If res.XValidPush > 0 Then xMax = Math.Min(xMax, res.XValidPush)
        Dim steps As Integer = 500
        Dim dx As Double = xMax / steps
        Dim prevX As Double = 0.0
        Dim prevK As Double = res.Kms
        For i As Integer = 1 To steps
            Dim xi As Double = i * dx
            Dim k As Double = ParallelKms_at_internal(xi, res, p)
            If k >= targetK Then
                bounded = True
                If k > prevK Then
                    ' Example: prevK = 3.5 at 1.00 mm and k = 4.5 at 1.02 mm with target 4
                    ' give seg = 0.5, so the result is 1.01 mm.
                    Dim seg As Double = (targetK - prevK) / (k - prevK)
                    Return prevX + seg * (xi - prevX)
                Else
                    ' A step that meets the target without rising has no usable slope, so the
                    ' end of the step is returned.
                    Return xi
                End If
            End If
            prevX = xi : prevK = k
        Next
        ' The target was never reached, so this returns the scan limit with bounded False.
        ' Callers must check the flag before treating this value as a limit.
        Return xMax
    End Function

    ''' <summary>
    ''' Finds where the tangent stiffness dF/dx is lowest, with F = K·x built from the curve's
    ''' 80 samples. It returns that excursion and sets severity to the minimum divided by K at
    ''' zero. The code treats sample i as lying at i·Xmax/79.
    ''' </summary>
    Public Shared Function SnapPoint(c As KmsCurve, ByRef severity As Double) As Double
        severity = 1.0
        If c Is Nothing OrElse c.Xmax <= 0 Then Return 0
        Const nPt As Integer = SpiderKmsData.NS
        Dim k0 As Double = c.K(0)
        ' When K(0) is not positive, no ratio can be formed, so Xmax is returned with severity
        ' left at 1.
        If k0 <= 0 Then Return c.Xmax
        Dim dx As Double = c.Xmax / (nPt - 1)
        Dim minK2 As Double = Double.MaxValue
        Dim argMin As Double = c.Xmax
        For i As Integer = 1 To nPt - 2
            Dim F_prev As Double = c.K(i - 1) * ((i - 1) * dx)
            Dim F_next As Double = c.K(i + 1) * ((i + 1) * dx)
            ' This is a central difference over the two neighbours, and the endpoints are
            ' skipped. Example: K = 2 at 0.5 mm, K = 1.8 at 0.7 mm and dx = 0.1 give (1.26 −
            ' 1.0)/0.2 = 1.3.
            Dim k2 As Double = (F_next - F_prev) / (2.0 * dx)
            If k2 < minK2 Then
                minK2 = k2
                argMin = i * dx
            End If
        Next
        ' Severity below 1 means the tangent stiffness dips under the rest value somewhere. A
        ' negative severity means force falls as travel grows at argMin.
        severity = minK2 / k0
        Return argMin
    End Function

    ''' <summary>
    ''' Returns the largest relative fall from a local stiffness peak to the lowest sample after
    ''' it, or 0 when the curve has no peak. Example: a peak of 10 followed later by a minimum
    ''' of 7 gives 0.3.
    ''' </summary>
    Public Shared Function KmsHumpDrop(c As KmsCurve) As Double
        If c Is Nothing OrElse c.Xmax <= 0 Then Return 0
        Const nPt As Integer = SpiderKmsData.NS
        Dim maxDrop As Double = 0.0
        For i As Integer = 1 To nPt - 2
            Dim peak_k As Double = c.K(i)
            ' The test needs a strict rise on the left but allows a level sample on the right,
            ' so a flat-topped peak is counted only at its first sample.
            If peak_k > 0 AndAlso peak_k > c.K(i - 1) AndAlso peak_k >= c.K(i + 1) Then
                Dim localMin As Double = peak_k
                ' The search covers every later sample to the end of the curve, not just the
                ' valley right after the peak.
                For j As Integer = i + 1 To nPt - 1
                    If c.K(j) < localMin Then localMin = c.K(j)
                Next
                Dim drop As Double = (peak_k - localMin) / peak_k
                If drop > maxDrop Then maxDrop = drop
            End If
        Next
        Return maxDrop
    End Function

    ''' <summary>
    ''' Returns the fraction by which the lowest sample sits below K(0). The result is 0 when
    ''' stiffness never drops below K(0). Example: K(0) = 2 with a minimum of 1.5 gives 0.25.
    ''' </summary>
    Public Shared Function BasinDepth(c As KmsCurve) As Double
        If c Is Nothing OrElse c.Xmax <= 0 Then Return 0
        Const nPt As Integer = SpiderKmsData.NS
        Dim k0 As Double = c.K(0)
        If k0 <= 0 Then Return 0
        Dim kMin As Double = k0
        For i As Integer = 0 To nPt - 1
            If c.K(i) < kMin Then kMin = c.K(i)
        Next
        Return (k0 - kMin) / k0
    End Function

    Public Shared Function Recovers(c As KmsCurve) As Boolean
        If c Is Nothing OrElse c.Xmax <= 0 Then Return False
        Const nPt As Integer = SpiderKmsData.NS
        ' Compares only the last sample, at Xmax, with the first, so a dip in between does not
        ' affect the result.
        Return c.K(nPt - 1) > c.K(0)
    End Function

    ''' <summary>
    ''' Uses the same target as FindXC, K(0)/cmin, but reads it from the 80 stored samples
    ''' instead of evaluating stiffness again. An empty curve or an invalid cmin returns 0. A
    ''' target that is never reached returns Xmax with bounded False.
    ''' </summary>
    Public Shared Function XCfromCurve(c As KmsCurve, cmin As Double, ByRef bounded As Boolean) As Double
        bounded = False
        If c Is Nothing OrElse c.Xmax <= 0 OrElse cmin <= 0 OrElse cmin >= 1 Then Return 0
        Dim k0 As Double = c.K(0)
        If k0 <= 0 Then Return c.Xmax
        Dim targetK As Double = k0 / cmin
        Const nPt As Integer = SpiderKmsData.NS
        Dim dx As Double = c.Xmax / (nPt - 1)
        For i As Integer = 1 To nPt - 1
            Dim K_i As Double = c.K(i)
            If K_i >= targetK Then
                bounded = True
                Dim K_prev As Double = c.K(i - 1)
                If K_i > K_prev Then
                    Dim seg As Double = (targetK - K_prev) / (K_i - K_prev)
                    ' Interpolates from the start of the crossing step. Example: dx = 0.1, i =
                    ' 5 and seg = 0.25 give 0.4 + 0.025 = 0.425.
                    Return (i - 1) * dx + seg * dx
                Else
                    Return i * dx
                End If
            End If
        Next
        Return c.Xmax
    End Function


    ' ─── AngleForHpp (V1.8.16 FASE B) ──────────────────────────────────
    Public Shared Function AngleForHpp(linesProfile As Integer,
                                       hppTarget As Double,
                                       pitch As Double) As Double
        ' Bisects the angle range 1°–89° to match hppTarget. The lo/hi update assumes that
        ' peak-to-peak height grows with angle. Forty halvings shrink the 88° bracket below
        ' 1e-10°. A target outside the reachable heights converges to one end of the bracket.
        Dim lo As Double = 1.0
        Dim hi As Double = 89.0
        For i As Integer = 1 To 40
            Dim mid As Double = (lo + hi) * 0.5
            Dim h As Double = ComputeH_pp_profile(linesProfile, 0.0, mid, pitch)
            If h < hppTarget Then lo = mid Else hi = mid
        Next
        Return (lo + hi) * 0.5
    End Function


    ' ─── Stiffness vs. excursion ───────────────────────────────────────
    Private Shared Function ParallelKms_at_internal(x As Double, res As SpiderResult, p As SpiderParams) As Double
        ' Loaded push/pull data take precedence over the model. A NaN sample falls through to
        ' the model formula below.
        If res.UsingData AndAlso res.PushKms IsNot Nothing AndAlso res.PullKms IsNot Nothing Then
            Dim kData As Double = SpiderKmsData.SampleKms(res.PushKms, res.PullKms, x)
            If Not Double.IsNaN(kData) Then Return kData
        End If
        If p.N < 1 Then Return 0
        ' Near zero, Kms is returned exactly without calling ShapeMultiplier, so every
        ' stiffness curve starts at the rest value.
        If Math.Abs(x) < 0.000000000001 Then Return res.Kms
        Return res.Kms * ShapeMultiplier(x, res, p)
    End Function

    Public Shared Function Kms_at(x As Double, res As SpiderResult, p As SpiderParams) As Double
        ' An invalid result gives zero stiffness, and every force curve, stiffness curve and
        ' export row built on Kms_at inherits that. FindXC calls the internal function
        ' directly and skips this check.
        If Not res.Valid OrElse p.N < 1 Then Return 0
        Return ParallelKms_at_internal(x, res, p)
    End Function


    ' ─── Geometry ──────────────────────────────────────────────────────
    Public Shared Function NeckZ_neutral(rv As Double, res As SpiderResult) As Double
        ' Gives the rest height of the neck inside R_inner. At or beyond R_inner, or for an
        ' invalid result, it returns 0.
        If Not res.Valid OrElse rv >= res.R_inner Then Return 0
        Dim angRad As Double = res.NeckAngle * Math.PI / 180.0
        ' The 0.01 floor on the tangent keeps a near-zero angle from blowing up the ramp
        ' widths below.
        Dim tanA As Double = Math.Max(0.01, Math.Tan(angRad))
        Dim sgn As Double = If(res.NeckType = 1, -1.0, 1.0)
        Select Case res.NeckType
            Case 0, 1
                Dim zNeck As Double = sgn * res.H_eff * 0.5
                ' The flat part ends where a slope at the neck angle, falling from zNeck,
                ' reaches zero at R_inner. Example: H_eff = 2 at 45° gives zNeck = 1 and rFlat
                ' = R_inner − 1.
                Dim rFlat As Double = Math.Max(0.0, res.R_inner - Math.Abs(zNeck) / tanA)
                If rv <= rFlat Then Return zNeck
                Dim frac As Double = (rv - rFlat) / Math.Max(0.001, res.R_inner - rFlat)
                ' The linear ramp ends at 0 on R_inner, which matches the inner band's rest
                ' height in Z_full.
                Return zNeck * (1.0 - frac)
            Case 2
                ' Type 2 has a trough 1.2·H_eff deep with a flat bottom. It ramps up to 0 at
                ' rTrough, then stays at 0 across TroughWidth out to R_inner.
                Dim zTrough As Double = res.H_eff * 1.2
                Dim rEdge As Double = res.R_inner
                Dim rTrough As Double = Math.Max(0.0, rEdge - res.TroughWidth)
                Dim rBottom As Double = Math.Max(0.0, rTrough - zTrough / tanA)
                If rv <= rBottom Then Return zTrough
                If rv <= rTrough Then
                    Dim fracT As Double = (rv - rBottom) / Math.Max(0.001, rTrough - rBottom)
                    Return zTrough * (1.0 - fracT)
                End If
                Return 0
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Produces a triangle wave that rises from 0 to 1 and back over each unit of x, with the
    ''' sign flipped on odd units. Example: x = 1.25 gives cycle 1 and tri 0.5, so the result is
    ''' −0.5.
    ''' </summary>
    Private Shared Function TriangleWave(x As Double) As Double
        Dim cycle As Long = CLng(Math.Floor(x))
        Dim frac As Double = x - Math.Floor(x)
        Dim tri As Double = 1.0 - Math.Abs(1.0 - 2.0 * frac)
        If (cycle And 1L) <> 0L Then Return -tri
        Return tri
    End Function

    ''' <summary>
    ''' Gives the local roll amplitude, which runs linearly from H_inner/2 at R_roll_start to
    ''' H_eff at R_rolls_outer. Outside that band the value is clamped. Example: H_inner = 2 and
    ''' H_eff = 3 at the band's midpoint give 1 + 2·0.5 = 2.
    ''' </summary>
    Public Shared Function H_eff_at(rv As Double, res As SpiderResult) As Double
        Dim span As Double = Math.Max(0.001, res.R_rolls_outer - res.R_roll_start)
        Dim t As Double = Math.Max(0.0, Math.Min(1.0, (rv - res.R_roll_start) / span))
        Dim hIn As Double = res.H_inner / 2.0
        Return hIn + (res.H_eff - hIn) * t
    End Function

    ''' <summary>
    ''' Gives the height across the roll band for a cone displacement disp. It sums the roll
    ''' shape scaled by local amplitude, a linear lift toward LipZ, and the displacement scaled
    ''' by the decay ratio.
    ''' </summary>
    Public Shared Function Z_rolls(rv As Double, disp As Double, res As SpiderResult) As Double
        If Not res.Valid OrElse res.Pitch <= 0 OrElse res.W_rolls <= 0 Then Return 0
        If res.RollStarts Is Nothing OrElse res.RollPitches Is Nothing Then Return 0

        ' Picks the first roll whose next start lies beyond rv, otherwise the last roll.
        ' RollStarts must be ascending and hold N_total entries.
        Dim idx As Integer = res.N_total - 1
        For i As Integer = 0 To res.N_total - 2
            If rv < res.RollStarts(i + 1) Then
                idx = i
                Exit For
            End If
        Next

        Dim rollPitch As Double = Math.Max(0.001, res.RollPitches(idx))
        ' The integer part of phase is the roll index and the fraction is the position within
        ' that roll. Example: RollStarts(2) = 10, pitch 4 and rv = 11 give phase 2.25.
        Dim phase As Double = idx + (rv - res.RollStarts(idx)) / rollPitch
        Dim sgn As Double = If(res.FirstRollUp, 1.0, -1.0)
        Dim hLocal As Double = H_eff_at(rv, res)
        Dim uLocal As Double = (phase - Math.Floor(phase)) * rollPitch

        Dim shape As Double
        Select Case res.ProfileType
            Case 0
                ' sin(π·phase) changes sign every roll by itself, so no parity test is needed.
                ' Example: phase 2.25 gives about 0.707.
                shape = Math.Sin(Math.PI * phase)
            Case 1
                Dim hwArc As Double = ArcHalfWave(uLocal, rollPitch, hLocal)
                ' The half-wave shapes cover only one roll, so their sign is flipped on odd
                ' rolls to make neighbouring rolls alternate.
                shape = If((CLng(Math.Floor(phase)) And 1L) = 0L, hwArc, -hwArc)
            Case 2
                ' The straight length is capped at 48% of the roll pitch, and the connector
                ' angle is clamped to 1°–89.9°.
                Dim straightA As Double = Math.Max(0.0, Math.Min(res.StraightLength, rollPitch * 0.48))
                Dim angA As Double = Math.Max(1.0, Math.Min(89.9, res.ConnectorAngle))
                Dim hwArcLine As Double = AngleArcLineHalfWave(uLocal, straightA, angA, rollPitch)
                shape = If((CLng(Math.Floor(phase)) And 1L) = 0L, hwArcLine, -hwArcLine)
            Case 3
                Dim straightS As Double = Math.Max(0.0, Math.Min(res.StraightLength, rollPitch * 0.48))
                Dim angS As Double = Math.Max(1.0, Math.Min(89.9, res.ConnectorAngle))
                Dim hwSineLine As Double = AngleSineLineHalfWave(uLocal, straightS, angS, rollPitch)
                shape = If((CLng(Math.Floor(phase)) And 1L) = 0L, hwSineLine, -hwSineLine)
            Case 4
                shape = TriangleWave(phase)
            Case Else
                shape = Math.Sin(Math.PI * phase)
        End Select

        Dim zRoll As Double = sgn * hLocal * shape
        Dim span As Double = Math.Max(0.001, res.R_rolls_outer - res.R_roll_start)
        Dim t As Double = Math.Max(0.0, Math.Min(1.0, (rv - res.R_roll_start) / span))
        Dim decay As Double = DecayRatio_Continuous(t, res.N_total)
        ' At t = 0 the displacement term is DecayRatio_Continuous(0)·disp. That equals the
        ' inner band's end value in Z_full, so the profile joins the inner band without a
        ' step.
        Return zRoll + res.LipZ * t + disp * decay
    End Function

    ''' <summary>
    ''' Gives the height at any radius, checked in order from the outside in: lip or cup, roll
    ''' band, inner band, then neck.
    ''' </summary>
    Public Shared Function Z_full(rv As Double, disp As Double, res As SpiderResult) As Double
        If Not res.Valid Then Return 0
        Dim z As Double
        If rv >= res.R_rolls_outer Then
            If res.CupHeight > 0 Then
                Dim rCupEnd As Double = res.R_rolls_outer + res.CupRadialExtent
                If rv >= rCupEnd Then
                    z = res.LipZ - res.CupHeight
                ElseIf res.CupRadialExtent > 0.001 Then
                    ' The cup slopes down linearly across CupRadialExtent, and a zero or tiny
                    ' extent gives a vertical drop to full cup depth. Example: CupHeight = 2
                    ' and extent 4, at 1 mm in, give LipZ − 0.5.
                    Dim frac As Double = (rv - res.R_rolls_outer) / res.CupRadialExtent
                    z = res.LipZ - res.CupHeight * frac
                Else
                    z = res.LipZ - res.CupHeight
                End If
            Else
                z = res.LipZ
            End If
        ElseIf rv >= res.R_roll_start Then
            z = Z_rolls(rv, disp, res)
        ElseIf rv >= res.R_inner Then
            Dim d0 As Double = DecayRatio_Continuous(0.0, res.N_total)
            Dim span As Double = Math.Max(0.001, res.R_roll_start - res.R_inner)
            Dim t As Double = Math.Max(0.0, Math.Min(1.0, (rv - res.R_inner) / span))
            ' The inner band carries the full displacement at R_inner and d0 times it at
            ' R_roll_start, and its rest height is 0.
            z = disp * (1.0 - (1.0 - d0) * t)
        Else
            ' The neck moves rigidly with the full displacement.
            z = NeckZ_neutral(rv, res) + disp
        End If
        Return z
    End Function


    ' ─── Losses and force ──────────────────────────────────────────────
    Public Shared Function Eta_eff(x As Double, res As SpiderResult, p As SpiderParams) As Double
        ' Gives the loss factor at excursion x as the average of per-roll factors, weighted by
        ' RollHeff. Each roll keeps p.Eta up to its break excursion, then falls off
        ' parabolically to zero across 2·lambda. When data is missing or all weights are zero,
        ' it falls back to p.Eta.
        If Not res.Valid OrElse p.N < 1 Then Return p.Eta
        If res.RollXbreak Is Nothing Then Return p.Eta
        Dim ax As Double = Math.Abs(x)
        Dim sumW As Double = 0.0
        Dim sumH As Double = 0.0
        For i As Integer = 0 To p.N - 1
            Dim xb As Double = res.RollXbreak(i)
            Dim lam As Double = res.RollLambda(i)
            Dim etaI As Double
            If ax <= xb Then
                etaI = p.Eta
            Else
                ' Example: xb = 2, lam = 1 and ax = 3 give q = 0.5 and eta·0.75, and any ax ≥
                ' 4 gives 0. RollLambda and RollHeff must hold p.N entries.
                Dim q As Double = (ax - xb) / Math.Max(0.001, 2.0 * lam)
                etaI = p.Eta * Math.Max(0.0, 1.0 - q * q)
            End If
            Dim hI As Double = res.RollHeff(i)
            sumW += etaI * hI
            sumH += hI
        Next
        Return If(sumH > 0, sumW / sumH, p.Eta)
    End Function

    Public Shared Function F_at(x As Double, res As SpiderResult, p As SpiderParams) As Double
        ' Force uses the secant stiffness K(x)·x, so it is zero wherever Kms_at returns 0.
        Return Kms_at(x, res, p) * x
    End Function

    Public Shared Function X_from_F(F As Double, res As SpiderResult, p As SpiderParams) As Double
        If Not res.Valid OrElse res.Kms = 0 Then Return 0
        ' Starts from the linear guess and iterates x = F/K(x). Each update keeps 0.55 of the
        ' old value and takes 0.45 of the new one, to damp swings when stiffness changes fast.
        Dim x As Double = F / res.Kms
        For iter As Integer = 0 To 100
            Dim k As Double = Kms_at(x, res, p)
            If k = 0 Then Return x
            Dim xNew As Double = F / k
            If Math.Abs(xNew - x) < 0.000001 Then Return xNew
            x = 0.55 * x + 0.45 * xNew
        Next
        ' After 101 passes without a change below 1e-6 mm, the latest estimate is returned
        ' whether or not it has converged.
        Return x
    End Function


    ' ─── Curve builders ────────────────────────────────────────────────
    Public Shared Function Build_Hysteresis(xAmpl As Double, steps As Integer, res As SpiderResult, p As SpiderParams) As (List(Of (Double, Double)), List(Of (Double, Double)))
        ' The band is the force curve from −xAmpl to +xAmpl, shifted up and down by a
        ' half-width. It has steps + 1 points with both ends included, so steps must be
        ' positive.
        Dim upper As New List(Of (Double, Double))()
        Dim lower As New List(Of (Double, Double))()
        For i As Integer = 0 To steps
            Dim x As Double = -xAmpl + 2.0 * xAmpl * i / steps
            Dim fx As Double = F_at(x, res, p)
            ' The half-width scales with the rest Kms and not the local stiffness, so it
            ' varies with x only through Eta_eff.
            Dim hw As Double = Eta_eff(x, res, p) * res.Kms * 0.8
            upper.Add((x, fx + hw))
            lower.Add((x, fx - hw))
        Next
        Return (upper, lower)
    End Function

    ''' <summary>
    ''' Returns steps + 1 evenly spaced force points with both ends included.
    ''' </summary>
    Public Shared Function Build_Fx_Curve(xMin As Double, xMax As Double, steps As Integer, res As SpiderResult, p As SpiderParams) As List(Of (Double, Double))
        Dim pts As New List(Of (Double, Double))()
        For i As Integer = 0 To steps
            Dim x As Double = xMin + (xMax - xMin) * i / steps
            pts.Add((x, F_at(x, res, p)))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Uses the same sampling as Build_Fx_Curve and returns stiffness; an invalid result gives
    ''' all zeros.
    ''' </summary>
    Public Shared Function Build_Kms_Curve(xMin As Double, xMax As Double, steps As Integer, res As SpiderResult, p As SpiderParams) As List(Of (Double, Double))
        Dim pts As New List(Of (Double, Double))()
        For i As Integer = 0 To steps
            Dim x As Double = xMin + (xMax - xMin) * i / steps
            pts.Add((x, Kms_at(x, res, p)))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Uses the same sampling and returns the loss factor; an invalid result gives p.Eta at
    ''' every point.
    ''' </summary>
    Public Shared Function Build_Eta_Curve(xMin As Double, xMax As Double, steps As Integer, res As SpiderResult, p As SpiderParams) As List(Of (Double, Double))
        Dim pts As New List(Of (Double, Double))()
        For i As Integer = 0 To steps
            Dim x As Double = xMin + (xMax - xMin) * i / steps
            pts.Add((x, Eta_eff(x, res, p)))
        Next
        Return pts
    End Function


    ' ─── Design with lead wires ────────────────────────────────────────
    Public Shared Function Design(p As SpiderParams) As SpiderResult
        ' Runs Calculate and adds the lead-wire figures: two leads per coil input, each
        ' LeadLength_mm long, at LeadResOhm_m and LeadMass_g_m per metre of wire.
        Dim r As SpiderResult = Calculate(p)
        r.LeadWireLength_mm = p.LeadLength_mm * p.LeadInputs * 2
        r.LeadReOhm = p.LeadResOhm_m * r.LeadWireLength_mm / 1000.0
        r.LeadWireMass_g = p.LeadMass_g_m * r.LeadWireLength_mm / 1000.0
        Return r
    End Function


    ' ─── Export / save ─────────────────────────────────────────────────
    Public Shared Sub ExportCSV(path As String, res As SpiderResult, p As SpiderParams, xRange As Double)
        ' Overwrites the file with three blocks separated by blank lines: inputs and key
        ' results, a per-roll table, and a force sweep.
        Using sw As New StreamWriter(path)
            sw.WriteLine("Spider Designer — Results Export (V1.3 FEA-calibrated)")
            sw.WriteLine(String.Format("Generated,{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now))
            sw.WriteLine()
            sw.WriteLine(String.Format("ID (mm),{0}", p.ID))
            sw.WriteLine(String.Format("OD (mm),{0}", p.OD))
            sw.WriteLine(String.Format("N (total rolls),{0}", p.N))
            sw.WriteLine(String.Format("FirstRollUp,{0}", p.FirstRollUp))
            sw.WriteLine(String.Format("LastRollUp,{0}", res.LastRollUp))
            sw.WriteLine(String.Format("H_outer (mm),{0:F3}", res.H_outer))
            sw.WriteLine(String.Format("TaperPct (%),{0}", p.TaperPct))
            sw.WriteLine(String.Format("H_inner (mm),{0:F3}", res.H_inner))
            sw.WriteLine(String.Format("H_pp_max (mm),{0:F3}", res.H_pp_max))
            sw.WriteLine(String.Format("LipWidth (mm),{0}", p.LipWidth))
            sw.WriteLine(String.Format("NeckType,{0}", p.NeckType))
            sw.WriteLine(String.Format("NeckAngle,{0}", p.NeckAngle))
            sw.WriteLine(String.Format("TroughWidth,{0}", p.TroughWidth))
            sw.WriteLine(String.Format("t (mm),{0}", p.T))
            sw.WriteLine(String.Format("E (N/mm2),{0}", p.E))
            sw.WriteLine(String.Format("nu,{0}", p.Nu))
            sw.WriteLine(String.Format("eta,{0}", p.Eta))
            sw.WriteLine()
            sw.WriteLine(String.Format("Kms (N/mm),{0:F6}", res.Kms))
            sw.WriteLine(String.Format("Cms (mm/N),{0:F6}", res.Cms))
            sw.WriteLine(String.Format("Xmax (mm),{0:F4}", res.Xmax))
            sw.WriteLine(String.Format("XC75 (mm),{0:F4},Bounded={1}", res.XC75, res.XC75_Bounded))
            sw.WriteLine(String.Format("XC50 (mm),{0:F4},Bounded={1}", res.XC50, res.XC50_Bounded))
            sw.WriteLine(String.Format("InValidatedRange,{0}", res.InValidatedRange))
            sw.WriteLine(String.Format("ProfileIsCalibrated,{0}", res.ProfileIsCalibrated))
            sw.WriteLine(String.Format("X_break_outer (mm),{0:F4}", res.X_break_pos))
            sw.WriteLine(String.Format("X_break_inner (mm),{0:F4}", res.X_break_inner))
            sw.WriteLine(String.Format("Pitch (mm),{0:F4}", res.Pitch))
            sw.WriteLine()
            sw.WriteLine("Roll,R_mean,Pitch,H_eff,k_bend,K2_total,x_brk,K_mem,DecayRatio")
            ' The table is written only when per-roll stiffness data exists. The loop runs
            ' over p.N, so every per-roll array must hold p.N entries.
            If res.RollKbend IsNot Nothing Then
                For i As Integer = 0 To p.N - 1
                    sw.WriteLine(String.Format("{0},{1:F3},{2:F3},", i + 1, res.RollRmean(i), res.RollPitches(i)) &
                                 String.Format("{0:F3},{1:F4},{2:F4},", res.RollHeff(i), res.RollKbend(i), res.RollK2(i)) &
                                 String.Format("{0:F4},", res.RollXbreak(i)) &
                                 String.Format("{0:F4},{1:F4}", res.RollKmembrane(i), res.RollCmsShare(i)))
                Next
            End If
            sw.WriteLine()
            sw.WriteLine("x (mm),F_lin (N),F_3r (N),Kms (N/mm),eta")
            ' Writes 401 rows from −xRange to +xRange in steps of xRange/200, so a row at x =
            ' 0 is included. F_lin is the linear Kms·x and F_3r is F_at, so the gap between
            ' them shows how far stiffness has changed.
            For i As Integer = 0 To 400
                Dim x As Double = -xRange + 2.0 * xRange * i / 400.0
                sw.WriteLine(String.Format("{0:F4},{1:F6},{2:F6},", x, res.Kms * x, F_at(x, res, p)) &
                             String.Format("{0:F6},{1:F4}", Kms_at(x, res, p), Eta_eff(x, res, p)))
            Next
        End Using
    End Sub

    Public Shared Sub SaveParams(path As String, p As SpiderParams)
        ' Overwrites the file with one Key=Value line per parameter, using the property names
        ' as keys. Anything that reads the file back must accept this format.
        Using sw As New StreamWriter(path)
            sw.WriteLine(String.Format("ID={0}", p.ID))
            sw.WriteLine(String.Format("OD={0}", p.OD))
            sw.WriteLine(String.Format("N={0}", p.N))
            sw.WriteLine(String.Format("FirstRollUp={0}", p.FirstRollUp))
            sw.WriteLine(String.Format("TaperPct={0}", p.TaperPct))
            sw.WriteLine(String.Format("VariablePitch={0}", p.VariablePitch))
            sw.WriteLine(String.Format("PitchTaperPct={0}", p.PitchTaperPct))
            sw.WriteLine(String.Format("LipWidth={0}", p.LipWidth))
            sw.WriteLine(String.Format("NeckType={0}", p.NeckType))
            sw.WriteLine(String.Format("NeckAngle={0}", p.NeckAngle))
            sw.WriteLine(String.Format("TroughWidth={0}", p.TroughWidth))
            sw.WriteLine(String.Format("T={0}", p.T))
            sw.WriteLine(String.Format("E={0}", p.E))
            sw.WriteLine(String.Format("Nu={0}", p.Nu))
            sw.WriteLine(String.Format("Eta={0}", p.Eta))
            sw.WriteLine(String.Format("StraightLength={0}", p.StraightLength))
            sw.WriteLine(String.Format("ConnectorAngle={0}", p.ConnectorAngle))
            sw.WriteLine(String.Format("ProfileType={0}", p.ProfileType))
            sw.WriteLine(String.Format("LipNeckPos={0}", p.LipNeckPos))
            sw.WriteLine(String.Format("CupHeight={0}", p.CupHeight))
            sw.WriteLine(String.Format("CupAngle={0}", p.CupAngle))
            sw.WriteLine(String.Format("SafetyPct={0}", p.SafetyPct))
            sw.WriteLine(String.Format("LeadInputs={0}", p.LeadInputs))
            sw.WriteLine(String.Format("LeadPlacement={0}", p.LeadPlacement))
            sw.WriteLine(String.Format("LeadAttachment={0}", p.LeadAttachment))
            sw.WriteLine(String.Format("LeadWireIndex={0}", p.LeadWireIndex))
            sw.WriteLine(String.Format("LeadResOhm_m={0}", p.LeadResOhm_m))
            sw.WriteLine(String.Format("LeadMass_g_m={0}", p.LeadMass_g_m))
            sw.WriteLine(String.Format("LeadLength_mm={0}", p.LeadLength_mm))
        End Using
    End Sub

End Class
