Partial Public Class SpiderGeometry

    ''' <summary>
    ''' Measured anchors (AL2 topologies only).
    ''' </summary>
    Private Shared ReadOnly AL2_KMS As Double() = {1.0, 1.0}

    ''' <summary>
    ''' Companion table to AL2_KMS; AL2_Interp reads this one when useKms is False and indexes it
    ''' through the same angle nodes.
    ''' </summary>
    Private Shared ReadOnly AL2_NATH As Double() = {0.0, 0.0}

    ''' <summary>
    ''' Connector-angle nodes shared by both AL2 tables. AL2_Interp clamps the angle to the first
    ''' and last node and brackets between neighbours, so the nodes must be ascending with at least
    ''' two entries.
    ''' </summary>
    Private Shared ReadOnly AL2_ANG_NODES As Double() = {30.0, 60.0}

    ' ─── Shape-variant lookup tables (round-2) ──────────────────────────────
#Region "Round-2 shape lookup tables"
    ''' <summary>Normalised displacement stations (|x| / pitch) at which the shape profiles are sampled.</summary>
    Private Shared ReadOnly SHAPE_UG As Double() = {0.0, 1.0, 2.0, 3.0}
    ''' <summary>
    ''' Every blended profile has this many stations. SHAPE_UG is indexed up to SHAPE_NST - 1, so it
    ''' must have at least this many entries.
    ''' </summary>
    Private Shared ReadOnly SHAPE_NST As Integer = 4
    ''' <summary>
    ''' Column in SHAPE_ANCHORS where the profile values begin; station st of anchor k is read at
    ''' column SHAPE_NMETA + st.
    ''' </summary>
    Private Shared ReadOnly SHAPE_NMETA As Integer = 8

    ''' <summary>
    ''' Sweep anchors. Columns: ProfileType, VarKind (0=base, 1=taper, 2=pitch),
    ''' VarValue, Direction (±1), Coord, T, UMax, Nst,
    ''' then the Nst profile values.
    ''' </summary>
    Private Shared ReadOnly SHAPE_ANCHORS As Double(,) = {
        {3, 0, 1.0, 1, 30.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 10.0, 1, 30.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 1.0, -1, 30.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 10.0, -1, 30.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 1.0, 1, 60.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 10.0, 1, 60.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 1.0, -1, 60.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0},
        {3, 0, 10.0, -1, 60.0, 0.42, 3.0, 4, 1.0, 1.0, 1.0, 1.0}}

    ''' <summary>Pooling scales for the inverse-distance blend.</summary>
    Private Shared ReadOnly SHAPE_SC_LINE As Double = 1.0
    ''' <summary>
    ''' Divisor for the aspect-ratio distance term. The fallback pass over generic base anchors also
    ''' uses it.
    ''' </summary>
    Private Shared ReadOnly SHAPE_SC_ASP As Double = 1.0
    ''' <summary>
    ''' Divisor for the thickness (T) distance term in every inverse-distance blend.
    ''' </summary>
    Private Shared ReadOnly SHAPE_ST As Double = 1.0
    ''' <summary>
    ''' Divisor for the variant-magnitude distance, used only when blending taper or pitch anchors.
    ''' </summary>
    Private Shared ReadOnly SHAPE_SC_MAG As Double = 1.0

    ''' <summary>Connector-angle knots for the arc-lines blend.</summary>
    Private Shared ReadOnly AL_SH_ANG As Double() = {30.0, 60.0}
    Private Shared ReadOnly AL_EXTRAP_FLOOR As Double = 30.0 ' lower clamp for the connector angle
    ''' <summary>Connector-angle knots for the arc taper blend.</summary>
    Private Shared ReadOnly AL_TAPER_ANG As Double() = {30.0, 60.0}
    ''' <summary>Eversion-onset detection thresholds.</summary>
    Private Shared ReadOnly EVERSION_DROP As Double = 0.0
    ''' <summary>
    ''' No eversion onset is reported at stations below this normalised displacement, however
    ''' sharply the profile falls there.
    ''' </summary>
    Private Shared ReadOnly U_EVERSION_MIN As Double = 0.0
    ''' <summary>
    ''' Fractional rise the running peak must reach over the first station before a later fall
    ''' counts as eversion.
    ''' </summary>
    Private Shared ReadOnly EVERSION_RISE As Double = 0.0

    ''' <summary>
    ''' Fixed coordinate used for the pitch-taper lookups.
    ''' </summary>
    Private Shared ReadOnly SIN_PITCH_COORD As Double = 1.0

    ''' <summary>
    ''' Straight-length cap for sine-line profiles by connector angle.
    ''' </summary>
    Private Shared ReadOnly SL_CAP_ANG As Double() = {30.0, 60.0}
    ''' <summary>
    ''' Cap values paired index for index with SL_CAP_ANG. SL_CAP_ANG also serves as the knot list
    ''' for the sine-lines blend.
    ''' </summary>
    Private Shared ReadOnly SL_CAP_VAL As Double() = {10.0, 10.0}
#End Region

    ''' <summary>
    ''' Maps profile types 1 to 3 to their own family and folds every other code, including
    ''' negatives, into family 0.
    ''' </summary>
    Private Shared Function ShapeFamily(profileType As Integer) As Integer
        Select Case profileType
            Case 1
                Return 1
            Case 2
                Return 2
            Case 3
                Return 3
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Families 2 and 3 are blended along connector angle and all others along the height-to-pitch
    ''' aspect ratio; the caller supplies both and this picks one.
    ''' </summary>
    Private Shared Function ShapeCoord(fam As Integer, aspect As Double, connectorAngle As Double) As Double
        If fam = 2 OrElse fam = 3 Then
            Return connectorAngle
        Else
            Return aspect
        End If
    End Function

    ''' <summary>
    ''' Clamps the straight length to the angle-dependent cap, never below 1. E.g. with cap 6,
    ''' length 8 gives 6 and length 0.5 gives 1; a cap below 1 still yields 1.
    ''' </summary>
    Private Shared Function SLenForShape(connectorAngle As Double, straightLength As Double) As Double
        Dim cap As Double = LerpTable(SL_CAP_ANG, SL_CAP_VAL, connectorAngle)
        Return Math.Max(1.0, Math.Min(cap, straightLength))
    End Function

    ''' <summary>
    ''' Bilinear blend of arc-lines anchors. It is linear in connector angle between two knots, then
    ''' linear in straight length between the bracketing anchors at each knot, so at most four
    ''' anchors are weighted. umaxOut gets their weighted usable displacement and vcOut the station
    ''' count reaching one past it.
    ''' </summary>
    Private Shared Function BlendArcLinesSLen(slen As Double, dir As Integer, coord As Double, ByRef umaxOut As Double, ByRef vcOut As Integer) As Double()
        Dim nst As Integer = SHAPE_NST
        Dim result(nst - 1) As Double
        Dim nAnchors As Integer = SHAPE_ANCHORS.GetLength(0)
        Dim nAng As Integer = AL_SH_ANG.Length
        Dim ang As Double = Math.Max(AL_EXTRAP_FLOOR, Math.Min(AL_SH_ANG(nAng - 1), coord))
        Dim seg As Integer = 0
        ' Below the first knot the first segment is reused with a negative frac, so side 0 weighs
        ' more than 1 and side 1 negative, giving linear extrapolation. E.g. knots 10 and 20 at
        ' angle 5 give frac -0.5 and weights 1.5 and -0.5.
        If ang < AL_SH_ANG(0) Then
            seg = 0
        Else
            For i As Integer = 0 To nAng - 2
                If ang >= AL_SH_ANG(i) AndAlso ang <= AL_SH_ANG(i + 1) Then
                    seg = i
                    Exit For
                End If
            Next
        End If
        Dim ang0 As Double = AL_SH_ANG(seg)
        Dim ang1 As Double = AL_SH_ANG(seg + 1)
        ' The floor on the knot gap keeps the division finite if two knots coincide.
        Dim frac As Double = (ang - ang0) / Math.Max(0.000001, ang1 - ang0)
        Dim idx(7) As Integer
        Dim wts(7) As Double
        Dim cnt As Integer = 0
        For side As Integer = 0 To 1
            Dim angK As Double = If(side = 0, ang0, ang1)
            Dim wAng As Double = If(side = 0, 1.0 - frac, frac)
            Dim sorted(nAnchors - 1) As Integer
            Dim m As Integer = 0
            For k As Integer = 0 To nAnchors - 1
                If CInt(SHAPE_ANCHORS(k, 0)) = 2 AndAlso CInt(SHAPE_ANCHORS(k, 3)) = dir AndAlso Math.Abs(SHAPE_ANCHORS(k, 4) - angK) < 0.001 Then
                    Dim pos As Integer = m
                    ' Insertion sort on the value column (2), so the bracket search below walks
                    ' anchors in ascending value.
                    Do While pos > 0 AndAlso SHAPE_ANCHORS(sorted(pos - 1), 2) > SHAPE_ANCHORS(k, 2)
                        sorted(pos) = sorted(pos - 1)
                        pos -= 1
                    Loop
                    sorted(pos) = k
                    m += 1
                End If
            Next
            ' With no anchor at this knot its angle weight is lost; wSum then falls below 1 and
            ' the final division renormalises over the other knot.
            If m <> 0 Then
                ' A lone anchor takes the full angle weight whatever slen is.
                If m = 1 Then
                    idx(cnt) = sorted(0)
                    wts(cnt) = wAng
                    cnt += 1
                Else
                    Dim lo As Double = SHAPE_ANCHORS(sorted(0), 2)
                    Dim hi As Double = SHAPE_ANCHORS(sorted(m - 1), 2)
                    ' slen is clamped to the anchors' range, so there is no extrapolation in
                    ' straight length. E.g. anchors at 2 and 6 with slen 3 give fv 0.25 and
                    ' weights 0.75·wAng and 0.25·wAng.
                    Dim v As Double = Math.Max(lo, Math.Min(hi, slen))
                    Dim j As Integer = 0
                    For q As Integer = 0 To m - 2
                        If v >= SHAPE_ANCHORS(sorted(q), 2) AndAlso v <= SHAPE_ANCHORS(sorted(q + 1), 2) Then
                            j = q
                            Exit For
                        End If
                    Next
                    Dim v0 As Double = SHAPE_ANCHORS(sorted(j), 2)
                    Dim v1 As Double = SHAPE_ANCHORS(sorted(j + 1), 2)
                    Dim fv As Double = (v - v0) / Math.Max(0.000001, v1 - v0)
                    idx(cnt) = sorted(j)
                    wts(cnt) = wAng * (1.0 - fv)
                    cnt += 1
                    idx(cnt) = sorted(j + 1)
                    wts(cnt) = wAng * fv
                    cnt += 1
                End If
            End If
        Next
        Dim wSum As Double = 0.0
        For i As Integer = 0 To cnt - 1
            wSum += wts(i)
        Next
        ' With no usable anchor the result is a flat unity profile with usable displacement 3.0
        ' and all stations valid, the neutral result every blend here returns.
        If wSum <= 0.0 Then
            For st As Integer = 0 To nst - 1
                result(st) = 1.0
            Next
            umaxOut = 3.0
            vcOut = nst
            Return result
        Else
            Dim umax As Double = 0.0
            For i As Integer = 0 To cnt - 1
                umax += wts(i) * SHAPE_ANCHORS(idx(i), 6)
            Next
            umax /= Math.Max(0.000001, wSum)
            For st As Integer = 0 To nst - 1
                Dim acc As Double = 0.0
                For i As Integer = 0 To cnt - 1
                    Dim anchorNst As Integer = CInt(SHAPE_ANCHORS(idx(i), 7))
                    ' An anchor with fewer stations keeps contributing its last value beyond its
                    ' own count.
                    Dim k As Integer = Math.Min(st, anchorNst - 1)
                    acc += wts(i) * SHAPE_ANCHORS(idx(i), SHAPE_NMETA + k)
                Next
                result(st) = acc / wSum
            Next
            ' lastSt counts the stations lying within umax (at least 1), and vcOut adds one more
            ' so interpolation can reach umax. E.g. stations 0 to 3 within umax give lastSt 4 and
            ' vcOut 5, capped at SHAPE_NST.
            Dim lastSt As Integer = 1
            For st As Integer = 0 To nst - 1
                If SHAPE_UG(st) <= umax + 0.000000001 Then
                    lastSt = st + 1
                End If
            Next
            umaxOut = umax
            vcOut = Math.Min(nst, lastSt + 1)
            Return result
        End If
    End Function

    ''' <summary>
    ''' Same bilinear scheme as BlendArcLinesSLen, but only over arc-lines taper anchors (VarKind
    ''' 1). It uses just the first and last taper knots and brackets on taper percentage;
    ''' BlendShapeTapered calls it in pairs to form a ratio.
    ''' </summary>
    Private Shared Function BlendArcTaper(taperPct As Double, dir As Integer, coord As Double, T As Double, ByRef umaxOut As Double, ByRef vcOut As Integer) As Double()
        Dim nst As Integer = SHAPE_NST
        Dim result(nst - 1) As Double
        Dim nAnchors As Integer = SHAPE_ANCHORS.GetLength(0)
        Dim nAng As Integer = AL_TAPER_ANG.Length
        ' The angle is clamped at both ends, so unlike the arc-lines blend this never extrapolates
        ' in angle.
        Dim ang As Double = Math.Max(AL_TAPER_ANG(0), Math.Min(AL_TAPER_ANG(nAng - 1), coord))
        Dim ang0 As Double = AL_TAPER_ANG(0)
        Dim ang1 As Double = AL_TAPER_ANG(nAng - 1)
        Dim frac As Double = (ang - ang0) / Math.Max(0.000001, ang1 - ang0)
        Dim idx(7) As Integer
        Dim wts(7) As Double
        Dim cnt As Integer = 0
        For side As Integer = 0 To 1
            Dim angK As Double = If(side = 0, ang0, ang1)
            Dim wAng As Double = If(side = 0, 1.0 - frac, frac)
            Dim sorted(nAnchors - 1) As Integer
            Dim m As Integer = 0
            For k As Integer = 0 To nAnchors - 1
                If CInt(SHAPE_ANCHORS(k, 0)) = 2 AndAlso CInt(SHAPE_ANCHORS(k, 1)) = 1 AndAlso CInt(SHAPE_ANCHORS(k, 3)) = dir AndAlso Math.Abs(SHAPE_ANCHORS(k, 4) - angK) < 0.001 Then
                    Dim pos As Integer = m
                    Do While pos > 0 AndAlso SHAPE_ANCHORS(sorted(pos - 1), 2) > SHAPE_ANCHORS(k, 2)
                        sorted(pos) = sorted(pos - 1)
                        pos -= 1
                    Loop
                    sorted(pos) = k
                    m += 1
                End If
            Next
            If m <> 0 Then
                If m = 1 Then
                    idx(cnt) = sorted(0)
                    wts(cnt) = wAng
                    cnt += 1
                Else
                    Dim lo As Double = SHAPE_ANCHORS(sorted(0), 2)
                    Dim hi As Double = SHAPE_ANCHORS(sorted(m - 1), 2)
                    ' A request below the smallest stored taper maps onto that anchor, and one
                    ' above the largest onto the top anchor.
                    Dim v As Double = Math.Max(lo, Math.Min(hi, taperPct))
                    Dim j As Integer = 0
                    For q As Integer = 0 To m - 2
                        If v >= SHAPE_ANCHORS(sorted(q), 2) AndAlso v <= SHAPE_ANCHORS(sorted(q + 1), 2) Then
                            j = q
                            Exit For
                        End If
                    Next
                    Dim v0 As Double = SHAPE_ANCHORS(sorted(j), 2)
                    Dim v1 As Double = SHAPE_ANCHORS(sorted(j + 1), 2)
                    Dim fv As Double = (v - v0) / Math.Max(0.000001, v1 - v0)
                    idx(cnt) = sorted(j)
                    wts(cnt) = wAng * (1.0 - fv)
                    cnt += 1
                    idx(cnt) = sorted(j + 1)
                    wts(cnt) = wAng * fv
                    cnt += 1
                End If
            End If
        Next
        Dim wSum As Double = 0.0
        For i As Integer = 0 To cnt - 1
            wSum += wts(i)
        Next
        If wSum <= 0.0 Then
            For st As Integer = 0 To nst - 1
                result(st) = 1.0
            Next
            umaxOut = 3.0
            vcOut = nst
            Return result
        Else
            Dim umax As Double = 0.0
            For i As Integer = 0 To cnt - 1
                umax += wts(i) * SHAPE_ANCHORS(idx(i), 6)
            Next
            umax /= Math.Max(0.000001, wSum)
            For st As Integer = 0 To nst - 1
                Dim acc As Double = 0.0
                For i As Integer = 0 To cnt - 1
                    Dim anchorNst As Integer = CInt(SHAPE_ANCHORS(idx(i), 7))
                    Dim k As Integer = Math.Min(st, anchorNst - 1)
                    acc += wts(i) * SHAPE_ANCHORS(idx(i), SHAPE_NMETA + k)
                Next
                result(st) = acc / wSum
            Next
            Dim lastSt As Integer = 1
            For st As Integer = 0 To nst - 1
                If SHAPE_UG(st) <= umax + 0.000000001 Then
                    lastSt = st + 1
                End If
            Next
            umaxOut = umax
            vcOut = Math.Min(nst, lastSt + 1)
            Return result
        End If
    End Function

    ''' <summary>
    ''' Sine-lines counterpart of the arc-lines blend, with SL_CAP_ANG as knots clamped at both
    ''' ends. Per station it averages only the anchors that actually sample that station, rather
    ''' than holding their last value.
    ''' </summary>
    Private Shared Function BlendSineLinesSLen(slen As Double, dir As Integer, coord As Double, ByRef umaxOut As Double, ByRef vcOut As Integer) As Double()
        Dim nst As Integer = SHAPE_NST
        Dim result(nst - 1) As Double
        Dim nAnchors As Integer = SHAPE_ANCHORS.GetLength(0)
        Dim nAng As Integer = SL_CAP_ANG.Length
        Dim ang As Double = Math.Max(SL_CAP_ANG(0), Math.Min(SL_CAP_ANG(nAng - 1), coord))
        Dim seg As Integer = 0
        For i As Integer = 0 To nAng - 2
            If ang >= SL_CAP_ANG(i) AndAlso ang <= SL_CAP_ANG(i + 1) Then
                seg = i
                Exit For
            End If
        Next
        Dim ang0 As Double = SL_CAP_ANG(seg)
        Dim ang1 As Double = SL_CAP_ANG(seg + 1)
        Dim frac As Double = (ang - ang0) / Math.Max(0.000001, ang1 - ang0)
        Dim idx(3) As Integer
        Dim wts(3) As Double
        Dim cnt As Integer = 0
        For side As Integer = 0 To 1
            Dim angK As Double = If(side = 0, ang0, ang1)
            Dim wAng As Double = If(side = 0, 1.0 - frac, frac)
            Dim matches(nAnchors - 1) As Integer
            Dim m As Integer = 0
            For k As Integer = 0 To nAnchors - 1
                ' Matches are used in table order without sorting. Each knot's rows must therefore
                ' already be ascending in value, with at least two present.
                If CInt(SHAPE_ANCHORS(k, 0)) = 3 AndAlso CInt(SHAPE_ANCHORS(k, 3)) = dir AndAlso Math.Abs(SHAPE_ANCHORS(k, 4) - angK) < 0.001 Then
                    matches(m) = k
                    m += 1
                End If
            Next
            Dim lo As Double = SHAPE_ANCHORS(matches(0), 2)
            Dim hi As Double = SHAPE_ANCHORS(matches(m - 1), 2)
            Dim v As Double = Math.Max(lo, Math.Min(hi, slen))
            Dim j As Integer = 0
            For q As Integer = 0 To m - 2
                If v >= SHAPE_ANCHORS(matches(q), 2) AndAlso v <= SHAPE_ANCHORS(matches(q + 1), 2) Then
                    j = q
                    Exit For
                End If
            Next
            Dim v0 As Double = SHAPE_ANCHORS(matches(j), 2)
            Dim v1 As Double = SHAPE_ANCHORS(matches(j + 1), 2)
            Dim fv As Double = (v - v0) / Math.Max(0.000001, v1 - v0)
            idx(cnt) = matches(j)
            wts(cnt) = wAng * (1.0 - fv)
            cnt += 1
            idx(cnt) = matches(j + 1)
            wts(cnt) = wAng * fv
            cnt += 1
        Next
        Dim wSum As Double = 0.0
        For i As Integer = 0 To cnt - 1
            wSum += wts(i)
        Next
        Dim validCount As Integer = 0
        For st As Integer = 0 To nst - 1
            Dim acc As Double = 0.0
            Dim wSt As Double = 0.0
            For i As Integer = 0 To cnt - 1
                Dim anchorNst As Integer = CInt(SHAPE_ANCHORS(idx(i), 7))
                If st < anchorNst Then
                    acc += wts(i) * SHAPE_ANCHORS(idx(i), SHAPE_NMETA + st)
                    wSt += wts(i)
                End If
            Next
            If wSt > 0.0 Then
                result(st) = acc / wSt
            Else
                ' A station no anchor covers holds the previous station's value, or 1.0 at station
                ' 0.
                result(st) = If(st > 0, result(st - 1), 1.0)
            End If
            ' validCount ends at the last station covered by at least half the total weight;
            ' stations after it may hold carried values.
            If wSt >= 0.5 * wSum Then
                validCount = st + 1
            End If
        Next
        Dim umax As Double = 0.0
        For i As Integer = 0 To cnt - 1
            umax += wts(i) * SHAPE_ANCHORS(idx(i), 6)
        Next
        umaxOut = umax / Math.Max(0.000001, wSum)
        vcOut = Math.Max(1, validCount)
        Return result
    End Function

    ''' <summary>
    ''' Inverse-distance blend over SHAPE_ANCHORS for one profile type and direction. varKind 1 or 2
    ''' matches taper or pitch anchors of that exact type by magnitude, coordinate and T. varKind 0
    ''' hands the arc- and sine-lines families to their bilinear blends, and otherwise weighs base
    ''' anchors by coordinate and T.
    ''' </summary>
    Private Shared Function BlendShape(profileType As Integer, varKind As Integer, variantMag As Double, dir As Integer, coord As Double, T As Double, ByRef umaxOut As Double, ByRef vcOut As Integer) As Double()
        Dim nst As Integer = SHAPE_NST
        Dim result(nst - 1) As Double
        Dim sumVal(nst - 1) As Double
        Dim sumW(nst - 1) As Double
        Dim umaxSum As Double = 0.0
        Dim wTotal As Double = 0.0
        Dim nAnchors As Integer = SHAPE_ANCHORS.GetLength(0)
        If varKind <> 0 Then
            Dim fam As Integer = ShapeFamily(profileType)
            Dim coordScale As Double = If(fam = 2 OrElse fam = 3, SHAPE_SC_LINE, SHAPE_SC_ASP)
            For k As Integer = 0 To nAnchors - 1
                If CInt(SHAPE_ANCHORS(k, 1)) = varKind AndAlso CInt(SHAPE_ANCHORS(k, 0)) = profileType AndAlso CInt(SHAPE_ANCHORS(k, 3)) = dir Then
                    Dim anchorMag As Double = SHAPE_ANCHORS(k, 2)
                    Dim anchorCoord As Double = SHAPE_ANCHORS(k, 4)
                    Dim anchorT As Double = SHAPE_ANCHORS(k, 5)
                    Dim anchorNst As Integer = CInt(SHAPE_ANCHORS(k, 7))
                    ' Squared distance with each axis divided by its pooling scale, so the axes
                    ' are comparable.
                    Dim dist2 As Double = ((variantMag - anchorMag) / SHAPE_SC_MAG) ^ 2 + ((coord - anchorCoord) / coordScale) ^ 2 + ((T - anchorT) / SHAPE_ST) ^ 2
                    ' The 1e-5 term keeps an exact hit finite while letting it dominate: d² = 0
                    ' weighs 100000 against about 1 for d² = 1.
                    Dim w As Double = 1.0 / (dist2 + 0.00001)
                    For st As Integer = 0 To nst - 1
                        If st < anchorNst Then
                            sumVal(st) += w * SHAPE_ANCHORS(k, SHAPE_NMETA + st)
                            sumW(st) += w
                        End If
                    Next
                    umaxSum += w * SHAPE_ANCHORS(k, 6)
                    wTotal += w
                End If
            Next
        Else
            Dim fam As Integer = ShapeFamily(profileType)
            If fam = 2 Then
                Return BlendArcLinesSLen(variantMag, dir, coord, umaxOut, vcOut)
            End If
            If fam = 3 Then
                Return BlendSineLinesSLen(variantMag, dir, coord, umaxOut, vcOut)
            End If
            Dim coordScale As Double = If(fam = 2 OrElse fam = 3, SHAPE_SC_LINE, SHAPE_SC_ASP)
            ' Pass 0 uses anchors of the requested family. Pass 1 runs only if none matched,
            ' falling back to family-0 base anchors scaled by aspect.
            For pass As Integer = 0 To 1
                Dim familyType As Integer = If(pass = 0, fam, 0)
                Dim scale As Double = If(pass = 0, coordScale, SHAPE_SC_ASP)
                For k As Integer = 0 To nAnchors - 1
                    If CInt(SHAPE_ANCHORS(k, 1)) = 0 AndAlso CInt(SHAPE_ANCHORS(k, 3)) = dir AndAlso CInt(SHAPE_ANCHORS(k, 0)) = familyType Then
                        Dim anchorCoord As Double = SHAPE_ANCHORS(k, 4)
                        Dim anchorT As Double = SHAPE_ANCHORS(k, 5)
                        Dim anchorNst As Integer = CInt(SHAPE_ANCHORS(k, 7))
                        Dim dist2 As Double = ((coord - anchorCoord) / scale) ^ 2 + ((T - anchorT) / SHAPE_ST) ^ 2
                        Dim w As Double = 1.0 / (dist2 + 0.00001)
                        For st As Integer = 0 To nst - 1
                            If st < anchorNst Then
                                sumVal(st) += w * SHAPE_ANCHORS(k, SHAPE_NMETA + st)
                                sumW(st) += w
                            End If
                        Next
                        umaxSum += w * SHAPE_ANCHORS(k, 6)
                        wTotal += w
                    End If
                Next
                If wTotal > 0.0 Then
                    Exit For
                End If
            Next
        End If
        If wTotal <= 0.0 Then
            For st As Integer = 0 To nst - 1
                result(st) = 1.0
            Next
            umaxOut = 3.0
            vcOut = nst
            Return result
        Else
            ' validCount stops growing at the first station with no weight, so it counts only the
            ' leading covered run; later covered stations still get values.
            Dim validCount As Integer = 0
            For st As Integer = 0 To nst - 1
                If sumW(st) > 0.0 Then
                    result(st) = sumVal(st) / sumW(st)
                    If st = validCount Then
                        validCount = st + 1
                    End If
                Else
                    result(st) = If(st > 0, result(st - 1), 1.0)
                End If
            Next
            umaxOut = umaxSum / wTotal
            vcOut = Math.Max(1, validCount)
            Return result
        End If
    End Function

    ''' <summary>
    ''' Walks from station 1 to vc (at least 2), stops past umax and tracks the running peak. Onset
    ''' is the first station at or beyond U_EVERSION_MIN, once the peak exceeds g(0) by
    ''' EVERSION_RISE, where g falls more than EVERSION_DROP of the peak. E.g. with g = 1.0, 1.3,
    ''' 1.0, a rise below 0.3 and a drop below about 0.23, the third station is returned.
    ''' </summary>
    Friend Shared Function EversionOnsetU(g As Double(), vc As Integer, umax As Double) As Double
        Dim count As Integer = Math.Min(SHAPE_NST, Math.Max(2, vc))
        Dim first As Double = g(0)
        Dim peak As Double = first
        For i As Integer = 1 To count - 1
            If SHAPE_UG(i) > umax Then
                Exit For
            End If
            ' A station that sets a new peak never counts as onset; only one below the running
            ' peak can.
            If g(i) > peak Then
                peak = g(i)
            ElseIf SHAPE_UG(i) >= U_EVERSION_MIN AndAlso peak > first * (1.0 + EVERSION_RISE) AndAlso g(i) < peak - EVERSION_DROP * peak Then
                Return SHAPE_UG(i)
            End If
        Next
        ' With no qualifying drop in range, onset is taken as the usable limit.
        Return umax
    End Function

    ''' <summary>
    ''' Builds the final profile. Type 0 goes straight to one blend, with taper taking precedence
    ''' over pitch. Other types take their base blend and multiply each station by a
    ''' tapered-over-untapered ratio clamped to 0.2..5. Pitch taper applies only when taperPct is
    ''' not positive, so the two corrections never stack.
    ''' </summary>
    Friend Shared Function BlendShapeTapered(profileType As Integer, taperPct As Double, varPitch As Boolean, pitchTaperPct As Double, slen As Double, dir As Integer, coord As Double, T As Double, ByRef umaxOut As Double, ByRef vcOut As Integer) As Double()
        Dim umaxBase As Double
        Dim vcBase As Integer
        Dim umaxArc0 As Double
        Dim vcArc0 As Integer
        Dim umaxArcT As Double
        Dim vcArcT As Integer
        Dim umaxPitch0 As Double
        Dim vcPitch0 As Integer
        Dim umaxPitchT As Double
        Dim vcPitchT As Integer
        Dim fam As Integer = ShapeFamily(profileType)
        ' Variant coordinate for the base blend: the capped straight length for sine-lines, the
        ' raw length for arc-lines, and 0 for other families, whose base blend does not read it.
        Dim shapeSLen As Double
        Select Case fam
            Case 3
                shapeSLen = SLenForShape(coord, slen)
            Case 2
                shapeSLen = slen
            Case Else
                shapeSLen = 0.0
        End Select
        If profileType = 0 Then
            If taperPct > 0.0 Then
                Return BlendShape(0, 1, taperPct, dir, coord, T, umaxOut, vcOut)
            ElseIf varPitch AndAlso pitchTaperPct <> 0.0 Then
                ' The pitch taper sign is dropped, so positive and negative values use the same
                ' anchors.
                Return BlendShape(0, 2, Math.Abs(pitchTaperPct), dir, coord, T, umaxOut, vcOut)
            Else
                Return BlendShape(0, 0, 0.0, dir, coord, T, umaxOut, vcOut)
            End If
        Else
            Dim prof As Double() = BlendShape(profileType, 0, shapeSLen, dir, coord, T, umaxOut, vcOut)
            If taperPct > 0.0 Then
                If fam = 2 Then
                    ' Arc-lines use their own taper anchors. The ratio also rescales umax and
                    ' recounts valid stations, then the function returns, skipping the pitch step.
                    Dim arcBase As Double() = BlendArcTaper(0.0, dir, coord, T, umaxArc0, vcArc0)
                    Dim arcTaper As Double() = BlendArcTaper(taperPct, dir, coord, T, umaxArcT, vcArcT)
                    For st As Integer = 0 To SHAPE_NST - 1
                        ' A near-zero base value gives ratio 1 instead of dividing. The clamp
                        ' limits any station to a fivefold change, e.g. base 0.5 and tapered 3.0
                        ' give ratio 6, clamped to 5.
                        Dim ratio As Double = If(arcBase(st) > 0.0001, arcTaper(st) / arcBase(st), 1.0)
                        prof(st) *= Math.Max(0.2, Math.Min(5.0, ratio))
                    Next
                    Dim umaxRatio As Double = If(umaxArc0 > 0.000001, umaxArcT / umaxArc0, 1.0)
                    umaxOut = umaxOut * umaxRatio
                    Dim lastSt As Integer = 1
                    For st As Integer = 0 To SHAPE_NST - 1
                        If SHAPE_UG(st) <= umaxOut + 0.000000001 Then
                            lastSt = st + 1
                        End If
                    Next
                    vcOut = Math.Min(SHAPE_NST, lastSt + 1)
                    Return prof
                End If
                ' Other families borrow the family-0 taper correction. Here taper changes only the
                ' profile values; umaxOut and vcOut keep the base blend's result.
                Dim taperBase As Double() = BlendShape(0, 1, 0.0, dir, coord, T, umaxBase, vcBase)
                Dim taperOn As Double() = BlendShape(0, 1, taperPct, dir, coord, T, umaxBase, vcBase)
                For st As Integer = 0 To SHAPE_NST - 1
                    Dim ratio As Double = If(taperBase(st) > 0.0001, taperOn(st) / taperBase(st), 1.0)
                    prof(st) *= Math.Max(0.2, Math.Min(5.0, ratio))
                Next
            End If
            If varPitch AndAlso pitchTaperPct <> 0.0 AndAlso taperPct <= 0.0 Then
                ' The pitch ratio is measured at the fixed SIN_PITCH_COORD, not at the design's
                ' own coordinate.
                Dim pitchBase As Double() = BlendShape(0, 2, 0.0, dir, SIN_PITCH_COORD, T, umaxPitch0, vcPitch0)
                Dim pitchOn As Double() = BlendShape(0, 2, Math.Abs(pitchTaperPct), dir, SIN_PITCH_COORD, T, umaxPitchT, vcPitchT)
                For st As Integer = 0 To SHAPE_NST - 1
                    Dim ratio As Double = If(pitchBase(st) > 0.0001, pitchOn(st) / pitchBase(st), 1.0)
                    prof(st) *= Math.Max(0.2, Math.Min(5.0, ratio))
                Next
                ' Usable displacement scales by the same pitch ratio, and vcOut is recounted as in
                ' the arc-lines blend.
                Dim umaxRatio As Double = If(umaxPitch0 > 0.000001, umaxPitchT / umaxPitch0, 1.0)
                umaxOut = umaxOut * umaxRatio
                Dim lastSt As Integer = 1
                For st As Integer = 0 To SHAPE_NST - 1
                    If SHAPE_UG(st) <= umaxOut + 0.000000001 Then
                        lastSt = st + 1
                    End If
                Next
                vcOut = Math.Min(SHAPE_NST, lastSt + 1)
            End If
            Return prof
        End If
    End Function

    ''' <summary>
    ''' Monotone cubic Hermite interpolation (Fritsch–Carlson) over the first count stations, with
    ''' count being vc clamped to 2..SHAPE_NST. It holds the end values outside that range and never
    ''' overshoots between neighbouring stations.
    ''' </summary>
    Private Shared Function StationInterp(g As Double(), vc As Integer, u As Double) As Double
        Dim count As Integer = Math.Max(2, Math.Min(SHAPE_NST, vc))
        If u <= SHAPE_UG(0) Then
            Return g(0)
        ElseIf u >= SHAPE_UG(count - 1) Then
            Return g(count - 1)
        Else
            Dim slopes(count - 2) As Double
            For i As Integer = 0 To count - 2
                slopes(i) = (g(i + 1) - g(i)) / Math.Max(0.000000001, SHAPE_UG(i + 1) - SHAPE_UG(i))
            Next
            Dim tangents(count - 1) As Double
            tangents(0) = slopes(0)
            tangents(count - 1) = slopes(count - 2)
            For i As Integer = 1 To count - 2
                ' At a sign change or a flat neighbour the tangent is zero, so a local extreme
                ' stays at the station.
                If slopes(i - 1) * slopes(i) <= 0.0 Then
                    tangents(i) = 0.0
                Else
                    tangents(i) = (slopes(i - 1) + slopes(i)) / 2.0
                End If
            Next
            For i As Integer = 0 To count - 2
                If slopes(i) = 0.0 Then
                    tangents(i) = 0.0
                    tangents(i + 1) = 0.0
                Else
                    Dim alpha As Double = tangents(i) / slopes(i)
                    Dim beta As Double = tangents(i + 1) / slopes(i)
                    Dim mag2 As Double = alpha * alpha + beta * beta
                    ' Keeps (alpha, beta) inside a circle of radius 3, a condition that keeps each
                    ' segment monotone.
                    If mag2 > 9.0 Then
                        Dim tau As Double = 3.0 / Math.Sqrt(mag2)
                        tangents(i) = tau * alpha * slopes(i)
                        tangents(i + 1) = tau * beta * slopes(i)
                    End If
                End If
            Next
            For i As Integer = 0 To count - 2
                If u <= SHAPE_UG(i + 1) Then
                    Dim h As Double = SHAPE_UG(i + 1) - SHAPE_UG(i)
                    Dim s As Double = (u - SHAPE_UG(i)) / Math.Max(0.000000001, h)
                    Dim s2 As Double = s * s
                    Dim s3 As Double = s2 * s
                    ' Hermite basis functions. E.g. s = 0.5 gives h00 = h01 = 0.5 and h10 = -h11 =
                    ' 0.125, so the midpoint is the mean of the ends plus h/8 times the tangent
                    ' difference.
                    Dim h00 As Double = 2.0 * s3 - 3.0 * s2 + 1.0
                    Dim h10 As Double = s3 - 2.0 * s2 + s
                    Dim h01 As Double = -2.0 * s3 + 3.0 * s2
                    Dim h11 As Double = s3 - s2
                    Return h00 * g(i) + h10 * h * tangents(i) + h01 * g(i + 1) + h11 * h * tangents(i + 1)
                End If
            Next
            Return g(count - 1)
        End If
    End Function

    ''' <summary>
    ''' Stiffness multiplier at excursion x. It takes the blend coordinate from effective height
    ''' over pitch (both floored at 0.001 to avoid division by zero), picks the direction, blends
    ''' the profile and interpolates at |x|/pitch.
    ''' </summary>
    Private Shared Function ShapeMultiplier(x As Double, res As SpiderResult, p As SpiderParams) As Double
        Dim pitch As Double = Math.Max(0.001, res.Pitch)
        Dim aspect As Double = Math.Max(0.001, res.H_eff) / pitch
        Dim coord As Double = ShapeCoord(ShapeFamily(p.ProfileType), aspect, p.ConnectorAngle)
        Dim rollSign As Integer = If(p.FirstRollUp, 1, -1)
        ' Direction is the sign of x, flipped when FirstRollUp is False, with x = 0 counting as
        ' positive. E.g. x = -2 with FirstRollUp False gives dir 1.
        Dim dir As Integer = If(x >= 0.0, 1, -1) * rollSign
        Dim umax As Double
        Dim vc As Integer
        Dim prof As Double() = BlendShapeTapered(p.ProfileType, p.TaperPct, p.VariablePitch, p.PitchTaperPct, p.StraightLength, dir, coord, p.T, umax, vc)
        ' Displacement is capped at both umax and the last valid station, so the curve is never
        ' read beyond the valid stations.
        Dim uLimit As Double = Math.Min(umax, SHAPE_UG(Math.Max(1, vc) - 1))
        Dim uNorm As Double = Math.Abs(x) / pitch
        If uNorm > uLimit Then
            uNorm = uLimit
        End If
        ' The 0.05 floor keeps the multiplier positive even if interpolation dips.
        Return Math.Max(0.05, StationInterp(prof, vc, uNorm))
    End Function

    ''' <summary>
    ''' Returns warning text when Kms(x) swings by half its rest value or more in either direction
    ''' over the valid stations; otherwise it returns an empty string.
    ''' </summary>
    Private Shared Function GrossNonlinearity(res As SpiderResult, p As SpiderParams) As String
        Dim pitch As Double = Math.Max(0.001, res.Pitch)
        Dim aspect As Double = Math.Max(0.001, res.H_eff) / pitch
        Dim coord As Double = ShapeCoord(ShapeFamily(p.ProfileType), aspect, p.ConnectorAngle)
        Dim swing As Double = 0.0
        Dim dirs As Integer() = {1, -1}
        Dim umax As Double
        Dim vc As Integer
        For Each dir As Integer In dirs
            Dim prof As Double() = BlendShapeTapered(p.ProfileType, p.TaperPct, p.VariablePitch, p.PitchTaperPct, p.StraightLength, dir, coord, p.T, umax, vc)
            Dim lo As Double = prof(0)
            Dim hi As Double = prof(0)
            Dim last As Double = prof(0)
            For i As Integer = 0 To Math.Min(SHAPE_NST, vc) - 1
                lo = Math.Min(lo, prof(i))
                hi = Math.Max(hi, prof(i))
                last = prof(i)
            Next
            ' Excursion is the furthest departure from 1 either way, and droop is the fall from
            ' the lowest station to the last. E.g. 1.0, 1.2, 0.7, 0.9 gives excursion 0.3, droop
            ' 0.2 and swing 0.3, so no warning.
            Dim excursion As Double = Math.Max(hi - 1.0, 1.0 - lo)
            Dim droop As Double = last - lo
            swing = Math.Max(swing, Math.Max(excursion, droop))
        Next
        If swing >= 0.5 Then
            Return String.Format("Gross nonlinearity in Kms(x) (swing≈{0:F0}% of Kms0) — large-signal bending↔membrane regime", swing * 100.0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Piecewise-linear lookup clamped to the end values; a one-entry table returns its only value.
    ''' E.g. x {0, 10} and y {2, 4} at x = 5 give 3. xArr must be ascending and yArr at least as
    ''' long.
    ''' </summary>
    Private Shared Function LerpTable(xArr As Double(), yArr As Double(), x As Double) As Double
        If xArr.Length < 2 Then
            Return yArr(0)
        ElseIf x <= xArr(0) Then
            Return yArr(0)
        ElseIf x >= xArr(xArr.Length - 1) Then
            Return yArr(yArr.Length - 1)
        Else
            For i As Integer = 0 To xArr.Length - 2
                If x <= xArr(i + 1) Then
                    Dim frac As Double = (x - xArr(i)) / Math.Max(0.001, xArr(i + 1) - xArr(i))
                    Return yArr(i) + frac * (yArr(i + 1) - yArr(i))
                End If
            Next
            Return yArr(yArr.Length - 1)
        End If
    End Function

    ''' <summary>
    ''' Clamps the connector angle to the nodes. It then interpolates linearly between the
    ''' AL2_AtAngle values at the two bracketing nodes for this straight length, using AL2_KMS or
    ''' AL2_NATH.
    ''' </summary>
    Private Shared Function AL2_Interp(connectorAngle As Double, straightLength As Double, useKms As Boolean) As Double
        Dim table As Double() = If(useKms, AL2_KMS, AL2_NATH)
        Dim nNodes As Integer = AL2_ANG_NODES.Length
        Dim ang As Double = Math.Max(AL2_ANG_NODES(0), Math.Min(AL2_ANG_NODES(nNodes - 1), connectorAngle))
        Dim seg As Integer = 0
        For i As Integer = 0 To nNodes - 2
            If ang >= AL2_ANG_NODES(i) AndAlso ang <= AL2_ANG_NODES(i + 1) Then
                seg = i
                Exit For
            End If
        Next
        Dim frac As Double = (ang - AL2_ANG_NODES(seg)) / Math.Max(0.000001, AL2_ANG_NODES(seg + 1) - AL2_ANG_NODES(seg))
        Dim v0 As Double = AL2_AtAngle(AL2_ANG_NODES(seg), straightLength, table)
        Dim v1 As Double = AL2_AtAngle(AL2_ANG_NODES(seg + 1), straightLength, table)
        Return v0 + frac * (v1 - v0)
    End Function

End Class
