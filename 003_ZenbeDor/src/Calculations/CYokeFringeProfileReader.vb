Imports System.Globalization
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories

Namespace Calculations
''' <summary>
''' Reads C-yoke fringe profiles stored in the CYokeFringeProfiles table
''' and provides trilinear interpolation over the (gapWidth, gapHeight, magH)
''' 3-D tabulation grid.
''' </summary>
Public Class CYokeFringeProfileReader

    ' ── Internal state ────────────────────────────────────────────────────────
    ' profile key = "gw|gh|mh" (rounded strings)
    Private Shared _profiles As Dictionary(Of String, Double())
    ''' <summary>
    ''' Sorted distinct gap widths found in the loaded records, used by Bracket as the interpolation
    ''' axis; the two fields below hold the gap-height and magH axes the same way.
    ''' </summary>
    Private Shared _gwVals() As Double
    Private Shared _ghVals() As Double
    Private Shared _mhVals() As Double
    Private Shared _isLoaded As Boolean = False
    Private Shared _profileCount As Integer = 0
    Private Shared _statusMessage As String = "Not initialised"

    ''' <summary>
    ''' Defaults that stay in force until Initialise reads a record, after which each grid field
    ''' holds the values of the last record read.
    ''' </summary>
    Private Shared _gridLo As Double = -14.0
    Private Shared _gridHi As Double = 18.0
    Private Shared _gridStep As Double = 0.2
    ''' <summary>
    ''' Matches the defaults: (18 - (-14)) / 0.2 + 1 = 161 samples.
    ''' </summary>
    Private Shared _nPoints As Integer = 161

    ' ── Public properties ─────────────────────────────────────────────────────
    Public Shared ReadOnly Property IsLoaded As Boolean
        Get
            Return _isLoaded
        End Get
    End Property

    Public Shared ReadOnly Property ProfileCount As Integer
        Get
            Return _profileCount
        End Get
    End Property

    Public Shared ReadOnly Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
    End Property

    Public Shared ReadOnly Property GridLo As Double
        Get
            Return _gridLo
        End Get
    End Property
    Public Shared ReadOnly Property GridHi As Double
        Get
            Return _gridHi
        End Get
    End Property
    Public Shared ReadOnly Property GridStep As Double
        Get
            Return _gridStep
        End Get
    End Property
    Public Shared ReadOnly Property NPoints As Integer
        Get
            Return _nPoints
        End Get
    End Property

    ''' <summary>
    ''' Maps sample index i to its z position, e.g. with the defaults i = 0 gives -14.0 and i = 160
    ''' gives 18.0.
    ''' </summary>
    Public Shared Function GridZ(i As Integer) As Double
        Return _gridLo + i * _gridStep
    End Function

    ' ── Initialisation ────────────────────────────────────────────────────────
    Public Shared Sub Initialise(dbContext As DatabaseContext)
        Try
            Dim repo As New CYokeFringeProfileRepository(dbContext)

            If Not repo.TableExists() Then
                _isLoaded = False
                _profileCount = 0
                _statusMessage = "[CYokeFringeProfile] CYokeFringeProfiles table not found"
                Exit Sub
            End If

            ' A failure from here on lands in the Catch, which clears _isLoaded so GetProfile
            ' returns Nothing even if _profiles was partly filled.
            Dim allProfiles = repo.GetAllProfiles()
            _profiles = New Dictionary(Of String, Double())

            Dim gwSet As New SortedSet(Of Double)
            Dim ghSet As New SortedSet(Of Double)
            Dim mhSet As New SortedSet(Of Double)

            For Each rec In allProfiles
                ' Records whose three coordinates give the same rounded key overwrite each other,
                ' so the last one read is kept.
                _profiles(Key(rec.GapWidth, rec.GapHeight, rec.MagH)) = rec.Shape
                gwSet.Add(rec.GapWidth)
                ghSet.Add(rec.GapHeight)
                mhSet.Add(rec.MagH)
                _gridLo = rec.GridLo
                _gridHi = rec.GridHi
                _gridStep = rec.GridStep
                _nPoints = rec.NPoints
            Next

            ' SortedSet yields ascending unique values, which Bracket needs for its range checks
            ' and linear search.
            ReDim _gwVals(gwSet.Count - 1)
            gwSet.CopyTo(_gwVals)
            ReDim _ghVals(ghSet.Count - 1)
            ghSet.CopyTo(_ghVals)
            ReDim _mhVals(mhSet.Count - 1)
            mhSet.CopyTo(_mhVals)

            ' Counts records read, not distinct keys.
            _profileCount = allProfiles.Count
            _isLoaded = _profileCount > 0
            _statusMessage = If(_isLoaded, $"[CYokeFringeProfile] {_profileCount} CYoke profiles available",
                                "[CYokeFringeProfile] No CYoke profiles in database")

        Catch ex As Exception
            _isLoaded = False
            _profileCount = 0
            _statusMessage = $"[CYokeFringeProfile] Init error: {ex.Message}"
        End Try
    End Sub

    ' ── Public query: trilinear interpolation ─────────────────────────────────
    Public Shared Function GetProfile(gapWidth As Double, gapHeight As Double, magH As Double) As Double()
        ' Nothing is returned both before Initialise and after a failed or empty load, so callers
        ' must check for it.
        If Not _isLoaded Then Return Nothing

        Dim gwLo, gwHi, gwT,
            ghLo, ghHi, ghT,
            mhLo, mhHi, mhT As Double

        ' Each axis is clamped and bracketed independently, giving a lower and upper stored value
        ' plus a 0..1 fraction.
        Bracket(_gwVals, gapWidth, gwLo, gwHi, gwT)
        Bracket(_ghVals, gapHeight, ghLo, ghHi, ghT)
        Bracket(_mhVals, magH, mhLo, mhHi, mhT)

        ' The eight cube corners named by Low/High in the order gapWidth, gapHeight, magH; corners
        ' missing from the table are filled by Nearest through At.
        Dim p_LLL As Double() = At(gwLo, ghLo, mhLo)
        Dim p_HLL As Double() = At(gwHi, ghLo, mhLo)
        Dim p_LHL As Double() = At(gwLo, ghHi, mhLo)
        Dim p_HHL As Double() = At(gwHi, ghHi, mhLo)
        Dim p_LLH As Double() = At(gwLo, ghLo, mhHi)
        Dim p_HLH As Double() = At(gwHi, ghLo, mhHi)
        Dim p_LHH As Double() = At(gwLo, ghHi, mhHi)
        Dim p_HHH As Double() = At(gwHi, ghHi, mhHi)

        ' Every corner shape must hold at least _nPoints samples, since each is indexed up to n -
        ' 1.
        Dim n As Integer = _nPoints
        Dim result(n - 1) As Double

        For i As Integer = 0 To n - 1
            ' Blends along gap width first, then gap height, then magH; the order does not change
            ' the result of trilinear interpolation.
            Dim c_LL As Double = Lerp(p_LLL(i), p_HLL(i), gwT)
            Dim c_HL As Double = Lerp(p_LHL(i), p_HHL(i), gwT)
            Dim c_LH As Double = Lerp(p_LLH(i), p_HLH(i), gwT)
            Dim c_HH As Double = Lerp(p_LHH(i), p_HHH(i), gwT)

            Dim z0 As Double = Lerp(c_LL, c_HL, ghT)
            Dim z1 As Double = Lerp(c_LH, c_HH, ghT)

            result(i) = Lerp(z0, z1, mhT)
        Next
        Return result
    End Function

    ' ── Private helpers ───────────────────────────────────────────────────────
    Private Shared Function Key(gw As Double, gh As Double, mh As Double) As String
        ' Rounding to at most three decimals in the invariant culture lets a lookup match a stored
        ' key even with tiny floating-point differences.
        Return gw.ToString("0.###", CultureInfo.InvariantCulture) & "|" &
               gh.ToString("0.###", CultureInfo.InvariantCulture) & "|" &
               mh.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Finds the stored values around x and how far x lies between them, e.g. vals {10, 20, 30} and
    ''' x = 25 gives lo = 20, hi = 30, t = 0.5.
    ''' </summary>
    Private Shared Sub Bracket(vals() As Double, x As Double, ByRef lo As Double, ByRef hi As Double, ByRef t As Double)
        ' With no axis values, lo and hi take x itself so At falls through to the nearest stored
        ' profile.
        If vals Is Nothing OrElse vals.Length = 0 Then
            lo = x
            hi = x : t = 0 : Exit Sub
        End If
        ' Values outside the tabulated range clamp to the end value with t = 0, so there is no
        ' extrapolation: x = 35 above gives lo = hi = 30.
        If x <= vals(0) Then lo = vals(0) : hi = vals(0) : t = 0 : Exit Sub
        If x >= vals(vals.Length - 1) Then
            lo = vals(vals.Length - 1) : hi = lo : t = 0 : Exit Sub
        End If
        For i As Integer = 0 To vals.Length - 2
            If x >= vals(i) AndAlso x <= vals(i + 1) Then
                lo = vals(i) : hi = vals(i + 1)
                t = If(hi > lo, (x - lo) / (hi - lo), 0)
                Exit Sub
            End If
        Next
        ' Reached only if no interval matched, for example when x is NaN, and then the top value
        ' is used.
        lo = vals(vals.Length - 1) : hi = lo : t = 0
    End Sub

    Private Shared Function At(gw As Double, gh As Double, mh As Double) As Double()
        Dim out() As Double = Nothing
        ' Any corner that is not stored falls back to Nearest, so every corner returns a real
        ' profile once at least one is loaded.
        If _profiles.TryGetValue(Key(gw, gh, mh), out) Then Return out
        Return Nearest(gw, gh, mh)
    End Function

    Private Shared Function Nearest(gw As Double, gh As Double, mh As Double) As Double()
        Dim best() As Double = Nothing
        Dim bestD2 As Double = Double.MaxValue
        For Each kvp In _profiles
            ' Distance is measured on the rounded key values in raw units, with the three axes
            ' weighted equally.
            Dim p() As String = kvp.Key.Split("|"c)
            Dim dw As Double = Double.Parse(p(0), CultureInfo.InvariantCulture) - gw
            Dim dh As Double = Double.Parse(p(1), CultureInfo.InvariantCulture) - gh
            Dim dm As Double = Double.Parse(p(2), CultureInfo.InvariantCulture) - mh
            Dim d2 As Double = dw * dw + dh * dh + dm * dm
            ' Strict less-than keeps the first of equally distant profiles in dictionary
            ' enumeration order.
            If d2 < bestD2 Then bestD2 = d2 : best = kvp.Value
        Next
        Return best
    End Function

    Private Shared Function Lerp(a As Double, b As Double, t As Double) As Double
        ' A NaN at one end is replaced by the other end regardless of t, so gaps in one profile
        ' take the neighbour's value instead of spreading NaN.
        If Double.IsNaN(a) AndAlso Double.IsNaN(b) Then Return Double.NaN
        If Double.IsNaN(a) Then Return b
        If Double.IsNaN(b) Then Return a
        Return a + (b - a) * t
    End Function
End Class
End Namespace
