Imports System.Globalization

' ============================================================
' KMS Database — store of COMSOL-computed spider curves.
' ------------------------------------------------------------
' Each record = one COMSOL case, carrying:
'   - geometry params (Profile, Dir, A, Hpp, T, N, OD, ID, Tp, Pt, SL)
'   - the full KMS curve K(x,Dir) sampled at 80 normalized points,
'     together with displacement endpoints Xmax and Xedge
'
' NOTE: K(x) is sampled on NORMALIZED coordinates t = |x| / Xmax.
' The per-curve Xmax differs with geometry (KMS range shifts with
' shape), so K must be interpolated in normalized units and then
' rescaled by Xmax at the target geometry.
'
' Nearest-neighbor matching regards the dominant profile, keeping
' A in the distance vector when BOTH the target and the candidate
' curve carry A. At runtime, the push-side and pull-side K curves
' are extracted with metric-similarity weights (Gaussian kernel on
' the normalized distance).
' ============================================================
Public Class SpiderKmsData

    ' K curves are sampled at NS normalized points, uniformly in t = |x|/Xmax.
    Public Const NS As Integer = 80

    ''' <summary>
    ''' Filled only by Load and never changed afterwards. Every query below scans the whole list
    ''' linearly, so its order matters only for ties.
    ''' </summary>
    Private ReadOnly _curves As New List(Of KmsCurve)

    ' Gaussian bandwidth over relative distance (fraction of Scale) used to
    ' weight DB curves when accumulating the push/pull (dir=±1) K vectors.
    Public Const BlendBandwidth As Double = 0.6

    ''' <summary>
    ''' Divisor applied to each parameter's difference in Dist, so one unit of scaled distance
    ''' means, for example, 0.1 in T, 30 in OD or 20 in ID.
    ''' </summary>
    Private Shared ReadOnly Scale As New Dictionary(Of String, Double) From {
        {"A", 10.0}, {"Hpp", 1.0}, {"T", 0.1}, {"N", 1.0},
        {"OD", 30.0}, {"ID", 20.0}, {"Tp", 20.0},
        {"Pt", 20.0}, {"SL", 1.0}
    }

    ''' <summary>
    ''' Number of rows that survived Load's filters. It is zero when the file is missing, holds
    ''' only a header, or lacks any K column.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _curves.Count
        End Get
    End Property

    ''' <summary>
    ''' The store is read once, here; there is no reload. Later edits to the file are not seen.
    ''' </summary>
    Public Sub New(storePath As String)
        Load(storePath)
    End Sub

    Private Sub Load(path As String)
        _curves.Clear()
        ' A missing file leaves an empty store rather than throwing, and every query then
        ' returns its "no match" value.
        If Not IO.File.Exists(path) Then Exit Sub

        Dim lines = IO.File.ReadAllLines(path)
        If lines.Length < 2 Then Exit Sub

        ' Build column index map from header
        Dim headers = lines(0).Split(","c)
        Dim colIndex As New Dictionary(Of String, Integer)
        For i = 0 To headers.Length - 1
            ' With duplicate header names the last column wins, because later assignments
            ' overwrite earlier ones.
            colIndex(headers(i).Trim()) = i
        Next

        ' Cache K-column indices for the 80 sampled values
        Dim kIdx(NS - 1) As Integer
        For p = 0 To NS - 1
            ' Columns are expected as K000 through K079 (three-digit, zero-padded). If any one
            ' is absent its index is -1, which makes Load reject every row.
            Dim key = "K" & p.ToString("000")
            kIdx(p) = If(colIndex.ContainsKey(key), colIndex(key), -1)
        Next

        For ln = 1 To lines.Length - 1
            Dim f = lines(ln).Split(","c)
            ' Fields are split on every comma. A row shorter than the header is dropped whole
            ' instead of being padded.
            If f.Length < headers.Length Then Continue For

            Dim curve As New KmsCurve()
            curve.Profile = Get_(f, colIndex, "Profile")
            ' Any Dir value other than N (case-insensitive), including blank, is stored as
            ' push ('P').
            curve.Dir = If(Get_(f, colIndex, "Dir").Trim().ToUpperInvariant() = "N", "N"c, "P"c)
            curve.Verdict = Get_(f, colIndex, "Verdict")
            Dim aStr = Get_(f, colIndex, "A").Trim()
            ' A blank A cell marks the record as having no A, so Dist leaves A out of the
            ' distance. The stored A of 0 is then never used.
            curve.HasA = (aStr <> "")
            curve.A = NumOr(aStr, 0)
            curve.Hpp = NumOr(Get_(f, colIndex, "Hpp"), 0)
            curve.T = NumOr(Get_(f, colIndex, "T"), 0)
            curve.N = NumOr(Get_(f, colIndex, "N"), 0)
            curve.OD = NumOr(Get_(f, colIndex, "OD"), 0)
            curve.ID = NumOr(Get_(f, colIndex, "ID"), 0)
            curve.Tp = NumOr(Get_(f, colIndex, "Tp"), 0)
            curve.Pt = NumOr(Get_(f, colIndex, "Pt"), 0)
            ' SL defaults to 1 when missing or unparseable, unlike the other parameters, which
            ' default to 0.
            curve.SL = NumOr(Get_(f, colIndex, "SL"), 1)
            curve.Xmax = NumOr(Get_(f, colIndex, "Xmax"), 0)
            Dim xedge = NumOr(Get_(f, colIndex, "Xedge"), Double.NaN)
            ' A missing or unparseable Xedge falls back to Xmax, so Xedge is always a number.
            curve.Xedge = If(Double.IsNaN(xedge), curve.Xmax, xedge)

            ' Sample K(x) at 80 points
            Dim allParsed = True
            For p = 0 To NS - 1
                If kIdx(p) < 0 OrElse kIdx(p) >= f.Length Then
                    allParsed = False
                    Exit For
                End If
                ' An unparseable K cell becomes 0 rather than rejecting the row. Only a
                ' missing column sets allParsed to False.
                curve.K(p) = NumOr(f(kIdx(p)), 0)
            Next

            ' Rows with no profile or a non-positive Xmax are discarded. This keeps SampleKms'
            ' division by Xmax meaningful for stored records.
            If allParsed AndAlso curve.Xmax > 0 AndAlso curve.Profile <> "" Then
                _curves.Add(curve)
            End If
        Next
    End Sub

    Private Shared Function Get_(f() As String, col As Dictionary(Of String, Integer), name As String) As String
        ' Returns "" for a column that the header lacks or that this row is too short to
        ' reach, so callers can treat absent and blank alike.
        Return If(col.ContainsKey(name) AndAlso col(name) < f.Length, f(col(name)), "")
    End Function

    Private Shared Function NumOr(s As String, fallback As Double) As Double
        Dim v As Double
        ' Parsing uses the invariant culture with NumberStyles.Any, so "1.5" always means one
        ' and a half whatever the machine locale. Nothing or unparseable text yields the
        ' fallback.
        If Double.TryParse(If(s, "").Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, v) Then Return v
        Return fallback
    End Function

    ''' <summary>Maps int profile type to a profile key string (or "").</summary>
    Public Shared Function ProfileKey(profileType As Integer) As String
        ' Types 0 and 3 share the Sine records and types 1 and 2 share the Arc records. Any
        ' other type gives "", which every public query treats as no match.
        Select Case profileType
            Case 0 : Return "Sine"
            Case 1 : Return "Arc"
            Case 2 : Return "Arc"
            Case 3 : Return "Sine"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>True iff this profileType yields the SL→0 substitution.</summary>
    Public Shared Function ForcesZeroSL(profileType As Integer) As Boolean
        ' Returns True for types 0 and 1 only; types 2 and 3 return False.
        Return (profileType = 0 OrElse profileType = 1)
    End Function

    ' Weighted distance: only same-profile records contribute.
    ' A is included only when both target and reference have A.
    Private Shared Function Dist(profile As String, hasA As Boolean, a As Double,
                                 hpp As Double, t As Double, n As Double,
                                 od As Double, id As Double, tp As Double,
                                 pt As Double, sl As Double,
                                 c As KmsCurve) As Double
        ' Only geometries of the same profile are comparable; a different profile is
        ' infinitely far away. Dir is not part of the distance.
        If profile <> c.Profile Then Return Double.PositiveInfinity
        Dim d As Double = 0
        d += Sq((hpp - c.Hpp) / Scale("Hpp"))
        d += Sq((t - c.T) / Scale("T"))
        d += Sq((n - c.N) / Scale("N"))
        d += Sq((od - c.OD) / Scale("OD"))
        d += Sq((id - c.ID) / Scale("ID"))
        d += Sq((tp - c.Tp) / Scale("Tp"))
        d += Sq((pt - c.Pt) / Scale("Pt"))
        d += Sq((sl - c.SL) / Scale("SL"))
        ' Worked example: target T=0.3 against curve T=0.4 adds (-0.1/0.1)²=1, and OD 60
        ' against 90 adds 1 more. The distance is then √2 ≈ 1.41 if every other term is 0.
        If hasA AndAlso c.HasA Then d += Sq((a - c.A) / Scale("A"))
        Return Math.Sqrt(d)
    End Function

    Private Shared Function Sq(x As Double) As Double
        Return x * x
    End Function

    ''' <summary>Distance to the nearest DB curve matching the profile.</summary>
    Public Function NearestDistance(profileType As Integer, hasA As Boolean, a As Double,
                                    hpp As Double, t As Double, n As Double,
                                    od As Double, id As Double, tp As Double,
                                    pt As Double, sl As Double) As Double
        ' Returns positive infinity when the profile type is unknown or no record has that
        ' profile. Records of both directions are compared.
        Dim profile = ProfileKey(profileType)
        If profile = "" Then Return Double.PositiveInfinity

        Dim minD As Double = Double.PositiveInfinity
        For Each c In _curves
            If c.Profile = profile Then
                Dim d = Dist(profile, hasA, a, hpp, t, n, od, id, tp, pt, sl, c)
                If d < minD Then minD = d
            End If
        Next
        Return minD
    End Function

    ''' <summary>Verdict of the nearest DB curve matching the profile.</summary>
    Public Function NearestVerdict(profileType As Integer, hasA As Boolean, a As Double,
                                    hpp As Double, t As Double, n As Double,
                                    od As Double, id As Double, tp As Double,
                                    pt As Double, sl As Double) As String
        Dim profile = ProfileKey(profileType)
        If profile = "" Then Return ""

        ' The strict < keeps the first record found among equal distances, so file order
        ' decides ties.
        Dim minD As Double = Double.PositiveInfinity
        Dim minV As String = ""
        For Each c In _curves
            If c.Profile = profile Then
                Dim d = Dist(profile, hasA, a, hpp, t, n, od, id, tp, pt, sl, c)
                If d < minD Then
                    minD = d
                    minV = c.Verdict
                End If
            End If
        Next
        ' Returns "" when no record matches the profile. A blank Verdict cell also gives "",
        ' so the two cases look the same.
        Return minV
    End Function

    ''' <summary>
    ''' Metric-similarity-weighted blend of same-profile, same-dir curves.
    ''' Used at runtime to build the push-side (dir=1) and pull-side (dir=-1)
    ''' K curves. Per-curve Xmax is blended alongside K so the caller can rescale F.
    ''' </summary>
    Public Function BlendDirection(profileType As Integer, hasA As Boolean, a As Double,
                                   hpp As Double, t As Double, n As Double,
                                   od As Double, id As Double, tp As Double,
                                   pt As Double, sl As Double, dir As Char) As KmsCurve
        Dim profile = ProfileKey(profileType)
        ' Returns Nothing for an unknown profile type, and also below when no record has both
        ' this profile and this direction.
        If profile = "" Then Return Nothing

        Dim candidates As New List(Of KmsCurve)
        Dim dists As New List(Of Double)
        Dim minD As Double = Double.PositiveInfinity
        For Each c In _curves
            If c.Profile = profile AndAlso c.Dir = dir Then
                Dim d = Dist(profile, hasA, a, hpp, t, n, od, id, tp, pt, sl, c)
                If Not Double.IsInfinity(d) Then
                    candidates.Add(c)
                    dists.Add(d)
                    If d < minD Then minD = d
                End If
            End If
        Next
        If candidates.Count = 0 Then Return Nothing

        ' Gaussian kernel normalized by the squared bandwidth.
        Dim bw2 As Double = 0.36
        Dim weights As New List(Of Double)
        Dim sumW As Double = 0
        For i = 0 To candidates.Count - 1
            Dim rd = dists(i)
            ' 0.36 is BlendBandwidth squared. Subtracting minD² gives the nearest record
            ' weight exactly 1, so sumW is at least 1 and never underflows to zero, however
            ' far away every record is. Example: minD=0.3 and d=0.6 gives
            ' exp(-(0.36-0.09)/0.36) = exp(-0.75) ≈ 0.47.
            Dim w = Math.Exp(-(rd * rd - minD * minD) / bw2)
            weights.Add(w)
            sumW += w
        Next

        ' Build blended curve
        Dim blend As New KmsCurve()
        ' The blend carries the target's geometry, not any record's. Only K, Xmax and Xedge
        ' come from the records.
        blend.Profile = profile
        blend.Dir = dir
        blend.HasA = hasA
        blend.A = a
        blend.Hpp = hpp
        blend.T = t
        blend.N = n
        blend.OD = od
        blend.ID = id
        blend.Tp = tp
        blend.Pt = pt
        blend.SL = sl
        For i = 0 To candidates.Count - 1
            ' Normalized weights sum to 1, so each blended K sample, Xmax and Xedge is a
            ' weighted average of the candidates' values. A single candidate is reproduced
            ' exactly.
            Dim w = weights(i) / sumW
            Dim c = candidates(i)
            For p = 0 To NS - 1
                blend.K(p) += w * c.K(p)
            Next
            blend.Xmax += w * c.Xmax
            blend.Xedge += w * c.Xedge
        Next
        Return blend
    End Function

    ''' <summary>
    ''' Samples a blended K curve at displacement x (in mm).
    ''' push → dir=+1 (x ≥ 0); pull → dir=-1 (x negative).
    ''' The normalized parameter t = |x| / Xmax is interpolated between
    ''' the 80 sampled knots (uniform spacing at t).
    ''' </summary>
    Public Shared Function SampleKms(push As KmsCurve, pull As KmsCurve, x As Double) As Double
        ' x = 0 is served by the push curve. A Nothing curve, which BlendDirection returns
        ' when nothing matched, yields NaN.
        Dim src = If(x >= 0, push, pull)
        If src Is Nothing OrElse src.Xmax <= 0 Then Return Double.NaN
        ' Maps |x| onto the knot index scale, 0..79. Example: Xmax=5 and x=-2 use the pull
        ' curve with u = 2/5×79 = 31.6.
        Dim u = (Math.Abs(x) / src.Xmax) * (NS - 1)
        If u <= 0 Then Return src.K(0)
        ' Displacements beyond Xmax clamp to the last sample instead of extrapolating.
        If u >= NS - 1 Then Return src.K(NS - 1)
        Dim i0 = CInt(Math.Floor(u))
        Dim w = u - i0
        ' Continuing the example: i0=31 and w=0.6, giving K(31) + 0.6×(K(32)−K(31)). i0+1
        ' stays within range because u < 79 here.
        Return src.K(i0) + w * (src.K(i0 + 1) - src.K(i0))
    End Function

End Class
