Imports System.Globalization

''' <summary>
''' Single source of truth for version-string comparison. Dot segments
''' compare numerically, so "10.8" &lt; "10.10".
''' </summary>
Public NotInheritable Class VersionCompare
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Compares two version strings by their numeric dot segments (so
    ''' "0.1.10" &gt; "0.1.9"), tolerating a leading "v", a trailing pre-release
    ''' tag ("1.4.1-beta") and a '+build' suffix ("1.4.1+abc123"). Segments
    ''' beyond the third are ignored and missing ones count as 0, so "1.4"
    ''' equals "1.4.0". A pre-release tag sorts the base version BELOW the bare
    ''' version ("1.4.1-beta" &lt; "1.4.1"). Returns less than 0 if a is older,
    ''' 0 if equal, greater than 0 if newer. Null/whitespace/unparsable inputs
    ''' degrade gracefully (each unparsable segment counts as 0).
    ''' </summary>
    Public Shared Function Compare(a As String, b As String) As Integer
        ' Split always assigns both outputs, so these initial Nothings never reach the loop.
        Dim aCore As Integer() = Nothing, aPre As String = Nothing
        Dim bCore As Integer() = Nothing, bPre As String = Nothing
        Split(a, aCore, aPre)
        Split(b, bCore, bPre)

        For i = 0 To 2
            Dim av = If(i < aCore.Length, aCore(i), 0)
            Dim bv = If(i < bCore.Length, bCore(i), 0)
            If av <> bv Then Return av.CompareTo(bv)
        Next

        ' Equal cores: a release without a pre-release tag is the NEWER
        ' version ("1.4.1" > "1.4.1-beta").
        Dim aHasPre = Not String.IsNullOrEmpty(aPre)
        Dim bHasPre = Not String.IsNullOrEmpty(bPre)
        ' Example: "1.4.1-beta" against "1.4.1" ties on the core, only a has a tag, so the result
        ' is -1.
        If aHasPre AndAlso Not bHasPre Then Return -1
        If bHasPre AndAlso Not aHasPre Then Return 1
        If Not aHasPre AndAlso Not bHasPre Then Return 0
        ' Reached only when both sides carry a non-empty tag.
        Return ComparePreRelease(aPre, bPre)
    End Function

    ''' <summary>True when version string a sorts below version string b per
    ''' <see cref="Compare"/>. Null/whitespace on either side is never
    ''' "older".</summary>
    Public Shared Function IsOlder(a As String, b As String) As Boolean
        ' Guarded here because Compare treats blank input as 0.0.0 and would otherwise report ""
        ' as older than "1.0".
        If String.IsNullOrWhiteSpace(a) OrElse String.IsNullOrWhiteSpace(b) Then Return False
        Return Compare(a, b) < 0
    End Function

    ''' <summary>Splits a version string into its numeric dot segments
    ''' (non-numeric → 0, padded to at least length 3) and its pre-release tag
    ''' (everything after the first '-', empty when absent; '+build' metadata
    ''' dropped).</summary>
    Private Shared Sub Split(v As String, ByRef core() As Integer, ByRef pre As String)
        ' Preset to three zeros and an empty tag so a blank input yields 0.0.0 with no
        ' pre-release.
        core = New Integer(2) {}
        pre = String.Empty
        If String.IsNullOrWhiteSpace(v) Then Return

        Dim s = v.Trim()
        ' The case-insensitive check strips either "v" or "V", so "V2.0" becomes "2.0".
        If s.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(1)

        ' Drop any +build metadata first; then peel off a '-' pre-release tag
        ' (valid semver pre-releases start at the first '-').
        Dim plus = s.IndexOf("+"c)
        ' Build metadata is removed before the dash search so a hyphen inside it, as in
        ' "1.0+build-7", is not mistaken for a pre-release tag.
        If plus >= 0 Then s = s.Substring(0, plus)
        Dim dash = s.IndexOf("-"c)
        If dash >= 0 Then
            ' Everything after the first dash is the tag, so "1.0-rc-2" yields "rc-2"; a trailing
            ' "-" leaves an empty tag, which Compare treats as no tag.
            pre = s.Substring(dash + 1)
            s = s.Substring(0, dash)
        End If

        Dim parts = s.Split("."c)
        Dim nums As New List(Of Integer)()
        For Each p In parts
            Dim n As Integer
            If Integer.TryParse(p, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                nums.Add(n)
            Else
                ' A non-numeric segment becomes 0 in place, keeping later segments in position:
                ' "1.x.3" reads as 1.0.3.
                nums.Add(0)
            End If
        Next
        While nums.Count < 3
            nums.Add(0)
        End While
        core = nums.ToArray()
    End Sub

    ''' <summary>SemVer-style pre-release ordering: dot-separated identifiers
    ''' compare pairwise — numeric identifiers numerically, alphanumeric ones
    ''' ordinally (case-insensitively), and a numeric identifier sorts BELOW
    ''' an alphanumeric one; the pre-release with more identifiers sorts
    ''' higher when all preceding identifiers are equal.</summary>
    Private Shared Function ComparePreRelease(a As String, b As String) As Integer
        Dim ap = a.Split("."c), bp = b.Split("."c)
        For i = 0 To Math.Max(ap.Length, bp.Length) - 1
            Dim x = If(i < ap.Length, ap(i), Nothing)
            Dim y = If(i < bp.Length, bp(i), Nothing)
            ' Running out of identifiers first makes the shorter tag lower: "beta" sorts below
            ' "beta.2".
            If x Is Nothing Then Return -1
            If y Is Nothing Then Return 1
            Dim xn As Integer, yn As Integer
            Dim xNum = Integer.TryParse(x, NumberStyles.Integer, CultureInfo.InvariantCulture, xn)
            Dim yNum = Integer.TryParse(y, NumberStyles.Integer, CultureInfo.InvariantCulture, yn)
            If xNum AndAlso yNum Then
                If xn <> yn Then Return xn.CompareTo(yn)
            ElseIf xNum Then
                ' Numeric identifiers rank below alphanumeric ones, so "alpha.1" sorts below
                ' "alpha.beta".
                Return -1
            ElseIf yNum Then
                Return 1
            Else
                ' Case-insensitive ordinal, so "RC" and "rc" compare equal and the loop moves on
                ' to the next identifier.
                Dim cmp = String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
                If cmp <> 0 Then Return cmp
            End If
        Next
        Return 0
    End Function
End Class
