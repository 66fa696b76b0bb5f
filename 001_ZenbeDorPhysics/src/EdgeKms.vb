Imports System.Globalization
Imports System.IO

''' <summary>One measured surround profile: 80 sampled values of the
''' empirical K(x) function plus its parametric identity.</summary>
Public Class EdgeKmsCurve
    ''' <summary>
    ''' Must equal the tag that ProfileKey returns. Load drops rows where this is blank, and Dist
    ''' gives infinite distance on any mismatch.
    ''' </summary>
    Public Profile As String = ""        ' HalfRoll | InvRoll | Accordion | ...
    ''' <summary>
    ''' Load maps only "N" (any case) to 'N'. Any other text, including a blank cell, becomes 'P'.
    ''' </summary>
    Public Dir As Char = "P"c            ' "P"ush / "N"egative(pull)
    Public Material As String = ""
    Public Hpp As Double = 0.0           ' roll depth (mm)
    Public T As Double = 0.0             ' material thickness (mm)
    Public ID As Double = 0.0            ' measured inner diameter (mm)
    Public OD As Double = 0.0            ' measured outer diameter (mm)
    ''' <summary>
    ''' Falls back to 1 when the N cell is blank or unparsable. For Accordion rows, Dist rejects
    ''' members whose count differs from the request by more than 0.5.
    ''' </summary>
    Public NRolls As Double = 1.0        ' convolutions / pleats ("N")
    ''' <summary>
    ''' Records only whether the R2 cell was non-blank; the R2 value itself falls back to 0.
    ''' </summary>
    Public HasR2 As Boolean = False      ' trailing radius measured
    Public R2 As Double = 0.0
    Public HasCx As Boolean = False      ' hidden vertical leg (Cx) measured
    Public Cx As Double = 0.0
    Public CF As Double = 0.0            ' effective flank C_F
    Public Verdict As String = ""        ' excellent / good / warning / critical
    ''' <summary>
    ''' Also sets the travel span of the K samples: SampleKms maps |x| from 0 to Xmax onto K(0) to
    ''' K(79).
    ''' </summary>
    Public Xmax As Double = 0.0          ' max linear travel for this direction
    Public Xedge As Double = 0.0         ' linear travel where surround crests
    ''' <summary>
    ''' Always NPTS = 80 entries. Index k corresponds to a travel of k / 79 × Xmax, so K(0) is at rest
    ''' and K(79) is at Xmax.
    ''' </summary>
    Public K() As Double = New Double(79) {}   ' empirical force factor samples
End Class

Public Class EdgeKmsData
    Public Const NPTS As Integer = 80
    ''' <summary>
    ''' Filled only by Load, in file order. Every lookup below scans the whole list linearly.
    ''' </summary>
    Private ReadOnly _curves As New List(Of EdgeKmsCurve)
    Public Const BlendBandwidth As Double = 0.6
    Public Const TAU_EXTRAP_MAX As Double = 0.6

#Region " Geometry scale constants "

    ' Per-feature scales for the distance terms; linear dims are first
    ' normalised by the lip-to-lip half-width W = (OD-ID)/2.
    Private Shared ReadOnly Scale As New Dictionary(Of String, Double) From {
        {"h", 0.068}, {"tau", 0.017}, {"r2", 0.068}, {"cx", 0.085},
        {"cf", 0.034}, {"N", 1.0}
    }

    ' Lip-to-lip half-width of the surround.
    Private Shared Function HalfW(id As Double, od As Double) As Double
        ' Zero or negative when od <= id; Dist and BlendDirection treat such widths as unusable.
        ' Example: ID 165 and OD 207 give 21.
        Return (od - id) / 2.0
    End Function

#End Region

    ''' <summary>
    ''' Number of accepted rows. It is 0 when the file is missing or has no data rows.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _curves.Count
        End Get
    End Property

    Public Sub New(storePath As String)
        ' Loading happens once, in the constructor. A missing file leaves an empty store instead
        ' of throwing.
        Load(storePath)
    End Sub

#Region " CSV load "

    ' Reads the curve store; rows with a missing K column, no Xmax, or an
    ' empty profile / material are skipped.
    Private Sub Load(path As String)
        _curves.Clear()
        If Not File.Exists(path) Then
            Return
        End If
        Dim lines = File.ReadAllLines(path)
        ' A header plus at least one data row is needed before any column lookup is attempted.
        If lines.Length < 2 Then Return

        Dim header = lines(0).Split(","c)
        Dim col As New Dictionary(Of String, Integer)
        For i As Integer = 0 To header.Length - 1
            ' Header names are trimmed and mapped to positions; if a name repeats, the last
            ' position wins.
            col(header(i).Trim()) = i
        Next

        ' Eighty K-column indices, K000 … K079.
        Dim idxK(NPTS - 1) As Integer
        For k As Integer = 0 To 79
            Dim name = "K" & k.ToString("000")
            ' A missing K column is marked -1, which later causes every row to be rejected.
            idxK(k) = If(col.ContainsKey(name), col(name), -1)
        Next

        For row As Integer = 1 To lines.Length - 1
            Dim f = lines(row).Split(","c)
            ' Rows with fewer fields than the header are skipped entirely rather than padded.
            If f.Length < header.Length Then Continue For

            Dim c As New EdgeKmsCurve()
            c.Profile = Get_(f, col, "Profile").Trim()
            Dim dirText = Get_(f, col, "Dir").Trim().ToUpperInvariant()
            c.Dir = If(dirText = "N", "N"c, "P"c)
            c.Material = Get_(f, col, "Material").Trim()
            c.Verdict = Get_(f, col, "Verdict").Trim()
            c.Hpp = NumOr(Get_(f, col, "Hpp"), 0.0)
            c.T = NumOr(Get_(f, col, "T"), 0.0)
            c.ID = NumOr(Get_(f, col, "ID"), 0.0)
            c.OD = NumOr(Get_(f, col, "OD"), 0.0)
            c.NRolls = NumOr(Get_(f, col, "N"), 1.0)
            Dim r2Txt = Get_(f, col, "R2").Trim()
            c.HasR2 = (r2Txt <> "")
            c.R2 = NumOr(r2Txt, 0.0)
            Dim cxTxt = Get_(f, col, "Cx").Trim()
            c.HasCx = (cxTxt <> "")
            c.Cx = NumOr(cxTxt, 0.0)
            Dim cfTxt = Get_(f, col, "CF_eff").Trim()
            ' The effective flank value is preferred; the nominal value is used only when CF_eff
            ' is blank.
            If cfTxt = "" Then cfTxt = Get_(f, col, "CF_nom").Trim()
            c.CF = NumOr(cfTxt, 0.0)
            c.Xmax = NumOr(Get_(f, col, "Xmax"), 0.0)
            ' Rows without an Xedge value fall back to Xmax.
            Dim xedgeVal = NumOr(Get_(f, col, "Xedge"), Double.NaN)
            ' Example: with Xedge blank and Xmax 12, Xedge becomes 12. A parsed 0 is kept as 0.
            c.Xedge = If(Double.IsNaN(xedgeVal), c.Xmax, xedgeVal)

            ' Pull the 80 K values, rejecting the row if any column is
            ' missing.
            Dim ok = True
            For k As Integer = 0 To 79
                ' Guards both an absent column and a short row before indexing.
                If idxK(k) < 0 OrElse idxK(k) >= f.Length Then
                    ok = False : Exit For
                End If
                ' An unparsable K cell becomes 0 instead of rejecting the row.
                c.K(k) = NumOr(f(idxK(k)), 0.0)
            Next
            ' A row is kept only if all 80 K columns exist, Xmax is positive, and Profile and
            ' Material are non-blank. SampleKms relies on Xmax > 0.
            If ok AndAlso c.Xmax > 0 AndAlso c.Profile <> "" AndAlso c.Material <> "" Then
                _curves.Add(c)
            End If
        Next
    End Sub

    Private Shared Function Get_(f As String(), col As Dictionary(Of String, Integer), name As String) As String
        ' Returns "" for an absent column or a row too short to hold it, so callers can treat
        ' missing and blank alike.
        If col.ContainsKey(name) AndAlso col(name) < f.Length Then
            Return f(col(name))
        End If
        Return ""
    End Function

    Private Shared Function NumOr(s As String, fallback As Double) As Double
        Dim v As Double
        ' Invariant culture means a period is read as the decimal separator on any machine locale.
        ' A Nothing input is treated as empty.
        If Double.TryParse((If(s, "")).Trim(), NumberStyles.Any,
                           CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        Return fallback
    End Function

#End Region

#Region " Distance / nearest lookup / blended K_MS (ii) "

    ''' <summary>
    ''' Map an edge type number to its store tag, matching the
    ''' <c>Profile</c> column. N-roll shares the DoubleRoll family.
    ''' Returns "" for types without measured curves.
    ''' </summary>
    Public Shared Function ProfileKey(profileType As Integer) As String
        ' Types 5 and 6 share the DoubleRoll curves. Type 2 and any unlisted number return "",
        ' which every lookup below treats as having no curves.
        Select Case profileType
            Case 0 : Return "HalfRoll"
            Case 1 : Return "InvRoll"
            Case 3 : Return "Accordion"
            Case 4 : Return "TriRadius"
            Case 5 : Return "DoubleRoll"
            Case 6 : Return "DoubleRoll"
            Case 7 : Return "AccordionArc"
            Case Else : Return ""
        End Select
    End Function

    ' Weighted Euclidean distance from the user shape to a stored curve.
    ' Linear dimensions are divided by each shape's half-width W, and each
    ' term is divided by a per-feature scale. The r2 term is gated by a
    ' linear ramp of hpp/W from 0.62 to 0.70, so it only counts for deep rolls.
    Private Shared Function Dist(profile As String, material As String,
                                 hpp As Double, t As Double,
                                 id As Double, od As Double,
                                 nRolls As Double,
                                 hasR2 As Boolean, r2 As Double,
                                 hasCx As Boolean, cx As Double, cf As Double,
                                 c As EdgeKmsCurve,
                                 Optional includeTau As Boolean = True) As Double
        ' Profile and material act as hard gates: any other cohort is infinitely far away.
        If profile <> c.Profile Then Return Double.PositiveInfinity
        If material <> c.Material Then Return Double.PositiveInfinity
        ' Example: a request for 3 pleats against a stored 4-pleat curve differs by 1 > 0.5, so
        ' that curve is excluded.
        If c.Profile = "Accordion" AndAlso Math.Abs(nRolls - c.NRolls) > 0.5 Then
            Return Double.PositiveInfinity
        End If
        Dim wx = HalfW(id, od)
        Dim wc = HalfW(c.ID, c.OD)
        ' A non-positive width on either side would divide by zero below, so the curve is ruled
        ' out instead.
        If wx <= 0 OrElse wc <= 0 Then Return Double.PositiveInfinity
        Dim d As Double = 0.0
        ' hpp term: hpp / W
        d += Sq((hpp / wx - c.Hpp / wc) / Scale("h"))
        ' τ term: T / W  (skipped when includeTau is off)
        If includeTau Then
            ' Example for the hpp term above: user hpp 10.5 over W 21 gives 0.5, stored hpp 9 over
            ' W 18 also gives 0.5, so that term adds 0.
            d += Sq((t / wx - c.T / wc) / Scale("tau"))
        End If
        ' N (roll count) term
        d += Sq((nRolls - c.NRolls) / Scale("N"))
        ' Flank term: CF / W
        d += Sq((cf / wx - c.CF / wc) / Scale("cf"))
        ' Radius 2 for half-roll
        If hasR2 AndAlso c.HasR2 Then
            Dim hppRatio As Double = hpp / wx
            ' Ramp gate: hpp/W of 0.62 or less gives 0, 0.70 or more gives 1, and 0.66 gives (0.04
            ' / 0.08) = 0.5, so half the r2 term is added.
            Dim xg As Double = Math.Max(0.0, Math.Min(1.0, (hppRatio - 0.62) / 0.08))
            If xg > 0.0 Then d += xg * Sq((r2 / wx - c.R2 / wc) / Scale("r2"))
        End If
        ' Cx term: Cx / W  (only when both shapes have Cx measured)
        If hasCx AndAlso c.HasCx Then d += Sq((cx / wx - c.Cx / wc) / Scale("cx"))
        ' Returns the root of the summed squared, scaled differences. The result is a pure number,
        ' so distances from different cohorts are comparable only in form.
        Return Math.Sqrt(d)
    End Function

    Private Shared Function Sq(x As Double) As Double
        Return x * x
    End Function

    ''' <summary>
    ''' True when the store carries at least one curve for
    ''' (profileKeyName, material).
    ''' </summary>
    Public Function HasAnchors(profileKeyName As String, material As String) As Boolean
        ' Blank tags come from ProfileKey for types without curves, so they never match.
        If profileKeyName = "" Then Return False
        For Each c In _curves
            If c.Profile = profileKeyName AndAlso c.Material = material Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Minimum distance from the working shape to any stored curve in the
    ''' same (profile, material) cohort. Push / pull direction is not
    ''' considered. Returns +∞ when the cohort is empty.
    ''' </summary>
    Public Function NearestDistance(profileType As Integer, material As String,
                                    hpp As Double, t As Double,
                                    id As Double, od As Double,
                                    nRolls As Double,
                                    hasR2 As Boolean, r2 As Double,
                                    hasCx As Boolean, cx As Double, cf As Double) As Double
        Dim profile = ProfileKey(profileType)
        ' Unsupported types give +∞, the same value as an empty cohort.
        If profile = "" Then Return Double.PositiveInfinity
        Dim d As Double = Double.PositiveInfinity
        For Each c In _curves
            If c.Profile = profile AndAlso c.Material = material Then
                ' Uses the default includeTau = True, unlike BlendDirection, so thickness counts
                ' toward this distance.
                Dim dc = Dist(profile, material, hpp, t, _
                    id, od, nRolls, hasR2, r2, hasCx, _
                    cx, cf, c)
                ' Strict comparison; the result stays +∞ if every member's distance is infinite.
                If dc < d Then d = dc
            End If
        Next
        Return d
    End Function

    ''' <summary>
    ''' Verdict of the closest stored curve. Returns "" when the cohort is
    ''' empty.
    ''' </summary>
    Public Function NearestVerdict(profileType As Integer, material As String,
                                   hpp As Double, t As Double,
                                   id As Double, od As Double,
                                   nRolls As Double,
                                   hasR2 As Boolean, r2 As Double,
                                   hasCx As Boolean, cx As Double, cf As Double) As String
        Dim profile = ProfileKey(profileType)
        If profile = "" Then Return ""
        Dim bestD As Double = Double.PositiveInfinity
        Dim bestV As String = ""
        For Each c In _curves
            If c.Profile = profile AndAlso c.Material = material Then
                Dim d = Dist(profile, material, hpp, t, _
                    id, od, nRolls, hasR2, r2, hasCx, _
                    cx, cf, c)
                ' The first of equal distances wins. If every distance is infinite (for example, a
                ' pleat-count mismatch), the result stays "".
                If d < bestD Then bestD = d : bestV = c.Verdict
            End If
        Next
        Return bestV
    End Function

    ' Returns the blended K_ms curve for one direction. Members are blended
    ' in normalised space (values divided by each member's half-width W) and
    ' scaled back by the user's W; the two τ* anchors bracketing the user's
    ' τ* are interpolated log-linearly.
    Public Function BlendDirection(profileType As Integer, material As String,
                                 hpp As Double, t As Double,
                                 id As Double, od As Double,
                                 nRolls As Double,
                                 hasR2 As Boolean, r2 As Double,
                                 hasCx As Boolean, cx As Double, cf As Double,
                                 dir As Char) As EdgeKmsCurve
        Dim profile = ProfileKey(profileType)
        ' Returns Nothing for unsupported types, and also when no member survives the filters
        ' below; callers must handle Nothing.
        If profile = "" Then Return Nothing
        ' Lip-to-lip half-width Wx of the user shape; τ* = T / Wx.
        Dim wx = HalfW(id, od)
        If wx <= 0 Then Return Nothing
        ' Example: T 1.6 with W 21 gives τ* ≈ 0.076.
        Dim tau As Double = t / wx

        ' Cohort members for this direction, with their distance (τ excluded)
        ' and their own τ*.
        Dim members As New List(Of EdgeKmsCurve)
        Dim dists As New List(Of Double)
        Dim tauStarArr As New List(Of Double)
        For Each c In _curves
            If c.Profile <> profile Then Continue For
            If c.Material <> material Then Continue For
            If c.Dir <> dir Then Continue For
            ' τ is left out of the distance because thickness is handled by the pole interpolation
            ' further down.
            Dim d = Dist(profile, material,
                hpp, t, id, od, nRolls, hasR2, r2,
                hasCx, cx, cf, c, includeTau:=False)
            ' Drops pleat-count mismatches and invalid widths that Dist reports as infinite.
            If Double.IsInfinity(d) Then Continue For
            Dim wc = HalfW(c.ID, c.OD)
            If wc <= 0 Then Continue For
            members.Add(c)
            dists.Add(d)
            tauStarArr.Add(c.T / wc)
        Next
        If members.Count = 0 Then Return Nothing
        ' Unique τ* poles (within 1e-4 of an existing pole).
        Dim tauPoles As New List(Of Double)
        ' The first τ* seen within 1e-4 becomes the pole; later near-equal values join it.
        For Each ts In tauStarArr
            Dim dup = False
            For Each tp In tauPoles
                If Math.Abs(tp - ts) < 0.0001 Then dup = True : Exit For
            Next
            If Not dup Then tauPoles.Add(ts)
        Next
        tauPoles.Sort()
        Dim iBelow As Integer = 0, iAbove As Integer = 0
        ' Picks the bracketing pair. Outside the range, the two end poles are used for
        ' extrapolation. With a single pole, both indices stay 0.
        If tauPoles.Count >= 2 Then
            If tau <= tauPoles(0) Then
                iBelow = 0 : iAbove = 1
            ElseIf tau >= tauPoles(tauPoles.Count - 1) Then
                iBelow = tauPoles.Count - 2 : iAbove = tauPoles.Count - 1
            Else
                For i As Integer = 0 To tauPoles.Count - 2
                    ' Example: poles 0.05, 0.08 and 0.10 with τ 0.09 give iBelow 1 and iAbove 2.
                    If tau >= tauPoles(i) AndAlso tau <= tauPoles(i + 1) Then
                        iBelow = i : iAbove = i + 1 : Exit For
                    End If
                Next
            End If
        End If
        ' Local bandwidth for the weight below; BlendBandwidth is not consulted here.
        Dim tauBandwidth As Double = 0.36
        ' K_ms
        Dim kNorm(1, NPTS - 1) As Double
        ' Xmax
        Dim xmNorm(1) As Double
        ' Xedge
        Dim xeNorm(1) As Double
        Dim poleIdxUsed() As Integer = {iBelow, iAbove}
        For pi As Integer = 0 To 1
            Dim pTauStar As Double = tauPoles(poleIdxUsed(pi))
            ' Smallest distance among the members at this pole.
            Dim bestDist As Double = Double.PositiveInfinity
            For i As Integer = 0 To members.Count - 1
                ' The best distance at each pole makes weights relative, so the closest member at
                ' that pole always gets weight 1.
                If Math.Abs(tauStarArr(i) - pTauStar) < 0.0001 AndAlso dists(i) < bestDist Then
                    bestDist = dists(i)
                End If
            Next
            ' Gaussian-weighted average of the members' K, Xmax and Xedge
            Dim sumW As Double = 0.0
            For i As Integer = 0 To members.Count - 1
                If Math.Abs(tauStarArr(i) - pTauStar) >= 0.0001 Then Continue For
                ' w = exp(−(d² − best²) / 0.36). Example: a member with d² exceeding best² by 0.36
                ' gets e⁻¹ ≈ 0.37.
                Dim w = Math.Exp(-((dists(i) * dists(i) - bestDist * bestDist) / tauBandwidth))
                Dim c = members(i)
                ' Dividing by the member's own width lets surrounds of different sizes be averaged
                ' on one scale.
                Dim cHalfW = HalfW(c.ID, c.OD)   ' member → normalised
                For k As Integer = 0 To 79
                    kNorm(pi, k) += w * (c.K(k) / cHalfW)
                Next
                xmNorm(pi) += w * (c.Xmax / cHalfW)
                xeNorm(pi) += w * (c.Xedge / cHalfW)
                sumW += w
            Next
            If sumW > 0 Then
                For k As Integer = 0 To 79 : kNorm(pi, k) /= sumW : Next
                xmNorm(pi) /= sumW : xeNorm(pi) /= sumW
            End If
        Next

        ' The output carries the request's identity fields; K / Xmax / Xedge
        ' are the blended normalised values scaled back by the user's Wx.
        Dim outd As New EdgeKmsCurve()
        outd.Profile = profile
        outd.Dir = dir
        outd.Material = material
        outd.Hpp = hpp
        outd.T = t
        outd.ID = id
        outd.OD = od
        outd.NRolls = nRolls
        outd.HasR2 = hasR2 : outd.R2 = r2
        outd.HasCx = hasCx : outd.Cx = cx
        outd.CF = cf
        ' Single-anchor cohort → copy that anchor. No interpolation needed.
        If tauPoles.Count < 2 OrElse poleIdxUsed(0) = poleIdxUsed(1) OrElse tauPoles(iAbove) <= tauPoles(iBelow) Then
            For k As Integer = 0 To 79
                outd.K(k) = kNorm(0, k) * wx
            Next
            outd.Xmax = xmNorm(0) * wx
            outd.Xedge = xeNorm(0) * wx
            Return outd
        End If
        ' Log-linear interpolation in τ*, extrapolation clamped to 0.6 beyond
        ' either anchor.
        Dim frac As Double = ((Math.Log(tau) - Math.Log(tauPoles(iBelow))) / (Math.Log(tauPoles(iAbove)) - Math.Log(tauPoles(iBelow))))
        ' Limits extrapolation to 0.6 of the log pole spacing beyond either pole, so frac stays
        ' within −0.6 to 1.6.
        frac = Math.Max(-TAU_EXTRAP_MAX, Math.Min(1.0 + TAU_EXTRAP_MAX, frac))
        ' K_ms
        For k As Integer = 0 To 79
            Dim a = kNorm(0, k), b = kNorm(1, k)
            ' Geometric blending needs both values positive. Otherwise a linear blend, floored at
            ' zero, is used, since frac outside 0 to 1 could turn it negative.
            If a > 0.000000001 AndAlso b > 0.000000001 Then
                ' Example: a = 2, b = 8 and frac = 0.5 give 4, the geometric mean, times wx.
                outd.K(k) = Math.Exp((1.0 - frac) * Math.Log(a) + frac * Math.Log(b)) * wx
            Else
                outd.K(k) = Math.Max(0.0, (1.0 - frac) * a + frac * b) * wx
            End If
        Next
        ' Xmax
        If xmNorm(0) > 0.000001 AndAlso xmNorm(1) > 0.000001 Then
            outd.Xmax = Math.Exp((1.0 - frac) * Math.Log(xmNorm(0)) + frac * Math.Log(xmNorm(1))) * wx
        Else : outd.Xmax = Math.Max(0.0, (1.0 - frac) * xmNorm(0) + frac * xmNorm(1)) * wx
        End If
        ' Xedge
        If xeNorm(0) > 0.000001 AndAlso xeNorm(1) > 0.000001 Then
            outd.Xedge = Math.Exp((1.0 - frac) * Math.Log(xeNorm(0)) + frac * Math.Log(xeNorm(1))) * wx
        Else : outd.Xedge = Math.Max(0.0, (1.0 - frac) * xeNorm(0) + frac * xeNorm(1)) * wx
        End If
        Return outd
    End Function

    ''' <summary>
    ''' K_ms at signed travel x (mm). x &gt;= 0 reads the <c>push</c> curve,
    ''' x &lt; 0 reads the <c>pull</c> curve. Returns NaN when the curve is
    ''' missing or has no Xmax.
    ''' </summary>
    Public Shared Function SampleKms(push As EdgeKmsCurve, pull As EdgeKmsCurve, x As Double) As Double
        ' x = 0 counts as push. The two curves may have different Xmax spans.
        Dim c = If(x >= 0.0, push, pull)
        If c Is Nothing OrElse c.Xmax <= 0 Then Return Double.NaN
        ' Example: Xmax 10 and x = −5 give pos 39.5, so the result is midway between K(39) and
        ' K(40) of the pull curve.
        Dim pos As Double = Math.Abs(x) / c.Xmax * 79.0
        If pos <= 0.0 Then Return c.K(0)
        ' Travel beyond Xmax holds at the last sample instead of extrapolating.
        If pos >= 79.0 Then Return c.K(79)
        Dim i0 As Integer = CInt(Math.Floor(pos))
        ' Linear interpolation between neighbouring samples
        Dim fr As Double = pos - i0
        ' i0 is at most 78 here, because pos < 79, so i0 + 1 stays within the array.
        Return c.K(i0) + fr * (c.K(i0 + 1) - c.K(i0))
    End Function

#End Region

End Class
