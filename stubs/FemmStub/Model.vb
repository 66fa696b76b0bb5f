''' <summary>
''' The drawn model of the FEMM stand-in and its plain magnetic-circuit estimate (no finite
''' elements). Every block label becomes the rectangle bounded by the nearest drawn segments
''' around it; a point lies in the smallest such rectangle that holds it, else in air. Analyze
''' finds the radial gaps (non-magnetic space with steel on both sides), builds the air, magnet and
''' steel reluctances from those rectangles, and solves the loop flux with the steel B-H curves.
''' Fields in the gaps follow a fringing kernel around each gap; the coil's flux linkage follows
''' from the share of the gap flux that passes inside its turns. Lengths are millimetres.
''' </summary>
Public Class Material
    Public Name As String
    Public Mu As Double = 1
    Public Hc As Double
    Public Sigma As Double          ' MS/m
    Public BH As New List(Of (B As Double, H As Double))
End Class

Public Class Label
    Public R As Double, Z As Double
    Public Material As String = ""
    Public Circuit As String = ""
    Public MagDir As Double
    Public Group As Integer
    Public Turns As Double
    Public Selected As Boolean
End Class

Public Class Segment
    Public R1 As Double, Z1 As Double, R2 As Double, Z2 As Double
    Public Group As Integer
    Public Selected As Boolean
End Class

Public Class Node
    Public R As Double, Z As Double
    Public Group As Integer
    Public Selected As Boolean
End Class

Public Enum Kind
    Air
    Steel
    Magnet
End Enum

Public Class Region
    Public Lbl As Label
    Public Mat As Material
    Public R1 As Double, R2 As Double, Z1 As Double, Z2 As Double
    Public Kind As Kind
    Public ReadOnly Property Area As Double
        Get
            Return (R2 - R1) * (Z2 - Z1)
        End Get
    End Property
    ''' <summary>Plates wider than tall carry flux radially, the others axially.</summary>
    Public ReadOnly Property Radial As Boolean
        Get
            Return (R2 - R1) > (Z2 - Z1)
        End Get
    End Property
End Class

Public Class Gap
    Public RIn As Double, ROut As Double, ZLo As Double, ZHi As Double
    Public TopIn As Double, TopOut As Double
    Public Permeance As Double
    Public ReadOnly Property Width As Double
        Get
            Return ROut - RIn
        End Get
    End Property
End Class

''' <summary>One solved state: loop flux and the MMF across the air.</summary>
Public Class Solution
    Public Frequency As Double
    Public Phi As Double              ' Wb through magnet and steel
    Public FAir As Double             ' A across the air network
    Public Currents As New Dictionary(Of String, Complex)
    Public PrevCurrents As Dictionary(Of String, Complex)
End Class

Public Class Model
    Public Const Mu0 As Double = 4 * Math.PI * 0.0000001
    Public Materials As New Dictionary(Of String, Material)(StringComparer.OrdinalIgnoreCase)
    Public Circuits As New Dictionary(Of String, Complex)(StringComparer.OrdinalIgnoreCase)
    Public Labels As New List(Of Label)
    Public Segments As New List(Of Segment)
    Public Nodes As New List(Of Node)
    Public Frequency As Double

    Public Regions As New List(Of Region)
    Public Gaps As New List(Of Gap)
    Private _pAir As Double, _pGap As Double, _rMag As Double, _fMag As Double, _am As Double
    Private _steel As New List(Of (Reg As Region, A As Double, L As Double))

#Region "Geometry"
    Private Function Ray(r As Double, z As Double, dr As Integer, dz As Integer) As Double
        Dim best As Double = Double.PositiveInfinity
        For Each s In Segments
            If dz = 0 Then
                If Math.Abs(s.Z2 - s.Z1) < 0.000000001 Then Continue For
                Dim t = (z - s.Z1) / (s.Z2 - s.Z1)
                If t < -0.000000001 OrElse t > 1.000000001 Then Continue For
                Dim rr = s.R1 + t * (s.R2 - s.R1)
                Dim d = (rr - r) * dr
                If d > 0.000000001 AndAlso d < best Then best = d
            Else
                If Math.Abs(s.R2 - s.R1) < 0.000000001 Then Continue For
                Dim t = (r - s.R1) / (s.R2 - s.R1)
                If t < -0.000000001 OrElse t > 1.000000001 Then Continue For
                Dim zz = s.Z1 + t * (s.Z2 - s.Z1)
                Dim d = (zz - z) * dz
                If d > 0.000000001 AndAlso d < best Then best = d
            End If
        Next
        Return best
    End Function

    Private Sub BuildRegions()
        Regions.Clear()
        Dim extent As Double = 1
        For Each n In Nodes
            extent = Math.Max(extent, Math.Max(Math.Abs(n.R), Math.Abs(n.Z)))
        Next
        For Each l In Labels
            Dim m As Material = Nothing
            If Not Materials.TryGetValue(l.Material, m) Then Continue For
            Dim reg As New Region With {.Lbl = l, .Mat = m}
            reg.R1 = l.R - Math.Min(Ray(l.R, l.Z, -1, 0), l.R)
            reg.R2 = l.R + Math.Min(Ray(l.R, l.Z, 1, 0), extent)
            reg.Z1 = l.Z - Math.Min(Ray(l.R, l.Z, 0, -1), extent)
            reg.Z2 = l.Z + Math.Min(Ray(l.R, l.Z, 0, 1), extent)
            If m.Hc > 0 OrElse l.MagDir <> 0 Then
                reg.Kind = Kind.Magnet
            ElseIf m.BH.Count > 0 OrElse m.Mu > 10 Then
                reg.Kind = Kind.Steel
            Else
                reg.Kind = Kind.Air
            End If
            Regions.Add(reg)
        Next
    End Sub

    Public Function RegionAt(r As Double, z As Double) As Region
        Dim best As Region = Nothing
        For Each g In Regions
            If r >= g.R1 - 0.000001 AndAlso r <= g.R2 + 0.000001 AndAlso z >= g.Z1 - 0.000001 AndAlso z <= g.Z2 + 0.000001 Then
                If best Is Nothing OrElse g.Area < best.Area Then best = g
            End If
        Next
        Return best
    End Function

    Private Function KindAt(r As Double, z As Double) As Kind
        Dim g = RegionAt(r, z)
        Return If(g Is Nothing, Kind.Air, g.Kind)
    End Function
#End Region

#Region "Magnetic circuit"
    ''' <summary>
    ''' Scans the height of the model: at each level the radial line is split into steel, magnet
    ''' and air intervals. Air with steel on both sides is gap (permeance μ0·2πr·dz/w per slice);
    ''' air between magnet and steel is leakage, counted at half weight since the magnet's MMF
    ''' rises along its height.
    ''' </summary>
    Private Sub FindGaps()
        Gaps.Clear()
        _pGap = 0 : _pAir = 0
        Dim solid = Regions.Where(Function(g) g.Kind <> Kind.Air).ToList()
        If solid.Count = 0 Then Return
        Dim zMin = solid.Min(Function(g) g.Z1), zMax = solid.Max(Function(g) g.Z2)
        Dim steps As Integer = 600
        Dim dz As Double = (zMax - zMin) / steps
        Dim leak As Double = 0
        Dim cur As Gap = Nothing
        For k = 0 To steps - 1
            Dim z = zMin + (k + 0.5) * dz
            Dim edges As New SortedSet(Of Double) From {0}
            For Each g In solid
                If z > g.Z1 AndAlso z < g.Z2 Then edges.Add(g.R1) : edges.Add(g.R2)
            Next
            Dim e = edges.ToList()
            Dim runs As New List(Of (K As Kind, A As Double, B As Double))
            For i = 0 To e.Count - 2
                Dim kd = KindAt((e(i) + e(i + 1)) / 2, z)
                If runs.Count > 0 AndAlso runs.Last().K = kd Then
                    runs(runs.Count - 1) = (kd, runs.Last().A, e(i + 1))
                Else
                    runs.Add((kd, e(i), e(i + 1)))
                End If
            Next
            Dim found As Gap = Nothing
            For i = 1 To runs.Count - 2
                If runs(i).K <> Kind.Air Then Continue For
                Dim a = runs(i - 1).K, b = runs(i + 1).K
                Dim w = runs(i).B - runs(i).A
                If w <= 0 Then Continue For
                Dim p = Mu0 * 2 * Math.PI * ((runs(i).A + runs(i).B) / 2) * dz / w * 0.001
                If a = Kind.Steel AndAlso b = Kind.Steel Then
                    If found Is Nothing Then found = New Gap With {.RIn = runs(i).A, .ROut = runs(i).B}
                    If cur IsNot Nothing AndAlso Math.Abs(cur.RIn - found.RIn) < 0.000001 AndAlso Math.Abs(cur.ROut - found.ROut) < 0.000001 Then
                        cur.ZHi = z + dz / 2 : cur.Permeance += p
                    Else
                        cur = New Gap With {.RIn = found.RIn, .ROut = found.ROut, .ZLo = z - dz / 2, .ZHi = z + dz / 2, .Permeance = p}
                        Gaps.Add(cur)
                    End If
                ElseIf a <> Kind.Air AndAlso b <> Kind.Air Then
                    leak += 0.5 * p
                End If
            Next
            If found Is Nothing Then cur = Nothing
        Next
        For Each g In Gaps
            ' The faces may reach above the gap (pole extension); the field follows them up.
            Dim inner = RegionAt(g.RIn - 0.01, (g.ZLo + g.ZHi) / 2), outer = RegionAt(g.ROut + 0.01, (g.ZLo + g.ZHi) / 2)
            g.TopIn = Math.Max(g.ZHi, If(inner Is Nothing, g.ZHi, inner.Z2))
            g.TopOut = Math.Max(g.ZHi, If(outer Is Nothing, g.ZHi, outer.Z2))
            Dim rm = (g.RIn + g.ROut) / 2
            ' Fringing at both mouths of the gap.
            Dim fringe = Mu0 * 2 * Math.PI * rm * 0.001 * (2 / Math.PI) * Math.Log(1 + Math.PI * (g.ZHi - g.ZLo) / (2 * g.Width))
            _pGap += g.Permeance + fringe
        Next
        _pAir = _pGap + leak
    End Sub

    Private Sub BuildPath()
        _steel.Clear()
        Dim mags = Regions.Where(Function(g) g.Kind = Kind.Magnet).ToList()
        _am = 0 : _rMag = 0 : _fMag = 0
        Dim rRef As Double = 0
        For Each m In mags
            Dim a = Math.PI * (m.R2 * m.R2 - m.R1 * m.R1) * 0.000001
            Dim lm = (m.Z2 - m.Z1) * 0.001
            _am += a
            _rMag += lm / (Mu0 * Math.Max(m.Mat.Mu, 1) * a)
            _fMag += m.Mat.Hc * lm * If(Math.Cos(m.Lbl.MagDir * Math.PI / 180) < -0.5 OrElse Math.Sin(m.Lbl.MagDir * Math.PI / 180) < -0.5, -1, 1)
            rRef = Math.Max(rRef, (m.R1 + m.R2) / 2)
        Next
        If mags.Count > 1 Then _rMag /= mags.Count
        If Gaps.Count > 0 Then rRef = Gaps(0).RIn
        Dim parts As New List(Of (Reg As Region, A As Double, L As Double))
        For Each s In Regions.Where(Function(g) g.Kind = Kind.Steel)
            If s.Radial Then
                Dim rs = Math.Max(s.R1, Math.Min(s.R2, Math.Max(rRef, 0.5 * (s.R1 + s.R2))))
                parts.Add((s, 2 * Math.PI * rs * (s.Z2 - s.Z1) * 0.000001, (s.R2 - s.R1) / 2 * 0.001))
            Else
                parts.Add((s, Math.PI * (s.R2 * s.R2 - s.R1 * s.R1) * 0.000001, (s.Z2 - s.Z1) * 0.001))
            End If
        Next
        ' Pieces side by side along the flux (axial pieces touching radially over a common
        ' height, radial pieces stacked over a common radius) carry it in parallel: their
        ' sections add up.
        Dim grp(parts.Count - 1) As Integer
        For i = 0 To parts.Count - 1 : grp(i) = i : Next
        For i = 0 To parts.Count - 1
            For j = i + 1 To parts.Count - 1
                Dim a = parts(i).Reg, b = parts(j).Reg
                If a.Radial <> b.Radial Then Continue For
                Dim side As Boolean
                If a.Radial Then
                    side = (Math.Abs(a.Z2 - b.Z1) < 0.000001 OrElse Math.Abs(b.Z2 - a.Z1) < 0.000001) AndAlso Math.Min(a.R2, b.R2) > Math.Max(a.R1, b.R1)
                Else
                    side = (Math.Abs(a.R2 - b.R1) < 0.000001 OrElse Math.Abs(b.R2 - a.R1) < 0.000001) AndAlso Math.Min(a.Z2, b.Z2) > Math.Max(a.Z1, b.Z1)
                End If
                If side Then
                    Dim gOld = grp(j), gNew = grp(i)
                    For k = 0 To parts.Count - 1
                        If grp(k) = gOld Then grp(k) = gNew
                    Next
                End If
            Next
        Next
        For i = 0 To parts.Count - 1
            Dim members = Enumerable.Range(0, parts.Count).Where(Function(k) grp(k) = grp(i)).ToList()
            Dim area = members.Sum(Function(k) parts(k).A)
            Dim len = If(members(0) = i, members.Max(Function(k) parts(k).L), 0.0)
            _steel.Add((parts(i).Reg, area, len))
        Next
    End Sub

    ''' <summary>H (A/m) at flux density b on the material's curve; linear beyond its last point.</summary>
    Public Shared Function HofB(m As Material, b As Double) As Double
        Dim sgn = Math.Sign(b) : b = Math.Abs(b)
        If m.BH.Count < 2 Then Return sgn * b / (Mu0 * Math.Max(m.Mu, 1))
        Dim pts = m.BH.OrderBy(Function(p) p.B).ToList()
        If pts(0).B > 0 Then pts.Insert(0, (0.0, 0.0))
        For i = 1 To pts.Count - 1
            If b <= pts(i).B Then
                Dim t = (b - pts(i - 1).B) / Math.Max(pts(i).B - pts(i - 1).B, 0.000000001)
                Return sgn * (pts(i - 1).H + t * (pts(i).H - pts(i - 1).H))
            End If
        Next
        Return sgn * (pts.Last().H + (b - pts.Last().B) / Mu0)
    End Function

    ''' <summary>MMF left over at loop flux phi; it falls as phi grows.</summary>
    Private Function Residual(phi As Double, f As Double) As Double
        Dim r = f - phi * (_rMag + If(_pAir > 0, 1 / _pAir, 1.0E+20))
        For Each s In _steel
            r -= HofB(s.Reg.Mat, phi / s.A) * s.L
        Next
        Return r
    End Function

    Private Function SolvePhi(f As Double) As Double
        If f = 0 OrElse _pAir <= 0 Then Return 0
        Dim hi = Math.Abs(f) / (_rMag + 1 / _pAir)
        Dim lo = -hi
        For i = 0 To 100
            Dim mid = (lo + hi) / 2
            If Residual(mid, f) > 0 Then lo = mid Else hi = mid
        Next
        Return (lo + hi) / 2
    End Function

    ''' <summary>Reluctance of the loop for a small change of flux around phi.</summary>
    Private Function IncrementalReluctance(phi As Double, Optional dPhi As Double = 0) As Double
        Dim h = Math.Max(Math.Abs(dPhi), Math.Max(Math.Abs(phi) * 0.001, 0.00000001))
        If dPhi <> 0 Then Return (Residual(0, 0) - Residual(dPhi, 0)) / dPhi
        Return (Residual(phi - h, 0) - Residual(phi + h, 0)) / (2 * h)
    End Function

    Public Function Analyze(prev As Dictionary(Of String, Complex)) As Solution
        BuildRegions()
        FindGaps()
        BuildPath()
        Dim sol As New Solution With {.Frequency = Frequency, .PrevCurrents = prev}
        For Each kv In Circuits
            sol.Currents(kv.Key) = kv.Value
        Next
        ' Magnetostatic: magnets and DC coil currents drive the loop. Harmonic: magnets do not
        ' act; the field is the coil's own, set up later per circuit.
        Dim f As Double = 0
        If Frequency <= 0 Then
            f = _fMag
            For Each c In CoilBlocks()
                f += c.Lbl.Turns * Coupling(c) * CircuitCurrent(c.Lbl.Circuit, sol.Currents).Real
            Next
        End If
        sol.Phi = SolvePhi(f)
        sol.FAir = sol.Phi * If(_pAir > 0, 1 / _pAir, 0)
        Return sol
    End Function
#End Region

#Region "Results"
    Private Shared Function Window(z As Double, a As Double, b As Double, s As Double) As Double
        Return (Math.Atan((b - z) / s) + Math.Atan((z - a) / s)) / Math.PI
    End Function

    ''' <summary>B (T) at a point: (B_r, B_z) and the relative permeability there.</summary>
    Public Function Field(sol As Solution, r As Double, z As Double) As (Br As Double, Bz As Double, Mu As Double)
        Dim g = RegionAt(r, z)
        If g IsNot Nothing AndAlso g.Kind = Kind.Steel Then
            Dim st = _steel.First(Function(s) s.Reg Is g)
            If g.Radial Then
                Dim b = sol.Phi / st.A
                Return (b, 0, MuAt(g.Mat, b))
            End If
            Dim bz = sol.Phi / st.A
            Return (0, bz, MuAt(g.Mat, bz))
        End If
        If g IsNot Nothing AndAlso g.Kind = Kind.Magnet Then Return (0, If(_am > 0, sol.Phi / _am, 0), g.Mat.Mu)
        Dim br As Double = 0, bzs As Double = 0
        For Each gp In Gaps
            Dim s = gp.Width / 2
            Dim bg = Mu0 * sol.FAir / (gp.Width * 0.001)
            Dim rf As Double
            If r >= gp.RIn AndAlso r <= gp.ROut Then
                rf = ((gp.RIn + gp.ROut) / 2) / Math.Max(r, 0.000001)
            Else
                Dim d = If(r < gp.RIn, gp.RIn - r, r - gp.ROut)
                rf = s / Math.Sqrt(s * s + d * d)
            End If
            Dim w = 0.5 * (Window(z, gp.ZLo, gp.TopIn, s) + Window(z, gp.ZLo, gp.TopOut, s))
            br += bg * w * rf
            Dim lz = 0.25 / Math.PI * (Math.Log(((z - gp.ZLo) ^ 2 + s * s) / ((z - gp.TopIn) ^ 2 + s * s)) +
                                       Math.Log(((z - gp.ZLo) ^ 2 + s * s) / ((z - gp.TopOut) ^ 2 + s * s)))
            bzs += bg * lz * rf
        Next
        Return (br, bzs, 1)
    End Function

    Private Shared Function MuAt(m As Material, b As Double) As Double
        Dim h = HofB(m, b)
        If Math.Abs(h) < 0.000001 Then Return m.Mu
        Return Math.Abs(b / (Mu0 * h))
    End Function

    Private Function CoilBlocks() As List(Of Region)
        Return Regions.Where(Function(g) Not String.IsNullOrEmpty(g.Lbl.Circuit) AndAlso g.Lbl.Turns <> 0).ToList()
    End Function

    Private Shared Function CircuitCurrent(name As String, currents As Dictionary(Of String, Complex)) As Complex
        Dim c As Complex
        If currents IsNot Nothing AndAlso currents.TryGetValue(name, c) Then Return c
        Return Complex.Zero
    End Function

    ''' <summary>
    ''' Share of the main gap's flux that passes inside the coil's turns, averaged over its
    ''' height: below the gap all of it, above none, in between the part of the fringing window
    ''' still above the turn.
    ''' </summary>
    Private Function Coupling(coil As Region) As Double
        If Gaps.Count = 0 Then Return 0
        If coil.R1 < MainGap().RIn - 0.001 Then Return 0
        Dim sum As Double = 0, m = 100
        For j = 0 To m - 1
            sum += ShareAbove(coil.Z1 + (j + 0.5) * (coil.Z2 - coil.Z1) / m)
        Next
        Return sum / m
    End Function

    Private Function MainGap() As Gap
        Return Gaps.OrderByDescending(Function(x) x.Permeance).First()
    End Function

    ''' <summary>Share of the main gap's fringing window that lies above height z.</summary>
    Private Function ShareAbove(z As Double) As Double
        Dim gp = MainGap()
        Dim s = gp.Width / 2
        Dim top = Math.Max(gp.TopIn, gp.TopOut) + 10 * s, bot = gp.ZLo - 10 * s
        Dim n = 200, dzz = (top - bot) / n
        Dim total As Double = 0, above As Double = 0
        For i = 0 To n - 1
            Dim zi = bot + (i + 0.5) * dzz
            Dim w = 0.5 * (Window(zi, gp.ZLo, gp.TopIn, s) + Window(zi, gp.ZLo, gp.TopOut, s))
            total += w
            If zi > z Then above += w
        Next
        Return If(total > 0, above / total, 0)
    End Function

    ''' <summary>
    ''' Current, voltage and flux linkage of a circuit. Magnetostatic: λ from the solved loop
    ''' flux plus the coil's air-core share. Harmonic: small-signal inductance around the previous
    ''' (incremental) state or, without one, the secant state at the drive amplitude; steel eddy
    ''' currents scale the core part by tanh(κd)/(κd), conducting non-magnetic blocks act as
    ''' shorted turns, and a conducting coil adds its resistance.
    ''' </summary>
    Public Function CircuitProps(sol As Solution, name As String) As (I As Complex, V As Complex, Lambda As Complex)
        Dim i0 = CircuitCurrent(name, sol.Currents)
        Dim coils = CoilBlocks().Where(Function(cb) String.Equals(cb.Lbl.Circuit, name, StringComparison.OrdinalIgnoreCase)).ToList()
        If coils.Count = 0 Then Return (i0, Complex.Zero, Complex.Zero)
        Dim c = coils(0)
        Dim n = c.Lbl.Turns
        Dim k = Coupling(c)
        Dim eta = If(_pAir > 0, _pGap / _pAir, 0)
        Dim rc = (c.R1 + c.R2) / 2 * 0.001, h = (c.Z2 - c.Z1) * 0.001
        Dim pSol = Mu0 * Math.PI * rc * rc / (h + 0.9 * rc)
        Dim rDc As Double = 0
        If c.Mat.Sigma > 0 Then rDc = n * n * 2 * Math.PI * rc / (c.Mat.Sigma * 1000000.0 * (c.R2 - c.R1) * (c.Z2 - c.Z1) * 0.000001)
        Dim omega = 2 * Math.PI * sol.Frequency
        If omega <= 0 Then
            Dim lam = n * k * eta * sol.Phi + n * n * pSol * i0.Real
            Return (i0, New Complex(rDc * i0.Real, 0), New Complex(lam, 0))
        End If
        ' Operating point of the steel for the small-signal step.
        Dim phi0 As Double = 0, dPhi As Double = 0
        If sol.PrevCurrents IsNot Nothing Then
            Dim f0 = _fMag + n * k * CircuitCurrent(name, sol.PrevCurrents).Real
            phi0 = SolvePhi(f0)
        Else
            dPhi = SolvePhi(n * k * i0.Magnitude)
        End If
        Dim rel = If(dPhi <> 0, IncrementalReluctance(0, dPhi), IncrementalReluctance(phi0))
        Dim pCore As Double = If(rel > 0, 1 / rel, 0)
        ' Eddy currents in the thinnest steel section.
        Dim fEddy As Complex = Complex.One
        If _steel.Count > 0 Then
            Dim sMin = _steel.OrderBy(Function(s) s.A).First()
            Dim sig = sMin.Reg.Mat.Sigma * 1000000.0
            If sig > 0 Then
                Dim muR = MuAt(sMin.Reg.Mat, phi0 / sMin.A)
                Dim delta = Math.Sqrt(2 / (omega * Mu0 * muR * sig))
                Dim d = Math.Min(sMin.Reg.R2 - sMin.Reg.R1, sMin.Reg.Z2 - sMin.Reg.Z1) / 2 * 0.001
                Dim kd = New Complex(1, 1) / delta * d
                fEddy = Complex.Tanh(kd) / kd
            End If
        End If
        Dim lCoil As Complex = n * n * (k * k * eta * pCore * fEddy + pSol)
        Dim z As Complex = New Complex(rDc, 0) + Complex.ImaginaryOne * omega * lCoil
        For Each ring In Regions.Where(Function(g) g.Kind = Kind.Air AndAlso g.Mat.Sigma > 0 AndAlso String.IsNullOrEmpty(g.Lbl.Circuit))
            Dim rs = (ring.R1 + ring.R2) / 2 * 0.001
            Dim areaS = (ring.R2 - ring.R1) * (ring.Z2 - ring.Z1) * 0.000001
            If rs <= 0 OrElse areaS <= 0 Then Continue For
            Dim rRing = 2 * Math.PI * rs / (ring.Mat.Sigma * 1000000.0 * areaS)
            Dim lRing = Mu0 * rs * Math.Max(Math.Log(8 * rs / Math.Sqrt(areaS / Math.PI)) - 1.75, 0.1)
            ' A ring (or cap) reaching out to the gap at a height where the coil's core flux still
            ' runs axially links that share of it (a transformer through the core); any ring also
            ' couples through air by its overlap with the coil.
            Dim mCore As Double = 0
            If Gaps.Count > 0 AndAlso ring.R2 >= MainGap().RIn - 0.01 Then mCore = ShareAbove((ring.Z1 + ring.Z2) / 2)
            Dim pc As Complex = k * eta * pCore * fEddy
            Dim overlap = Math.Max(0, Math.Min(ring.Z2, c.Z2) - Math.Max(ring.Z1, c.Z1)) / Math.Max(c.Z2 - c.Z1, 0.000001)
            Dim mAir = overlap * Math.Min(rs, rc) / Math.Max(rs, rc) * Math.Sqrt(lRing * n * n * pSol)
            Dim mutual As Complex = n * mCore * pc + mAir
            Dim lTot As Complex = lRing + mCore * mCore * eta * pCore * fEddy
            z += omega * omega * mutual * mutual / (rRing + Complex.ImaginaryOne * omega * lTot)
        Next
        Dim v = z * i0
        Dim lamAc = (z - rDc) * i0 / (Complex.ImaginaryOne * omega)
        Return (i0, v, lamAc)
    End Function
#End Region

End Class
