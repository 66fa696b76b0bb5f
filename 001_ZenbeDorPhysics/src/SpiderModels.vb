Partial Public Class SpiderGeometry
    ' FEA profile field interpolation via .pf anchor grids.

    Private Class PFAnchor
        ''' <summary>
        ''' Fields are filled by EnsurePF from one comma-separated record in the order prof, N, ID,
        ''' OD, H, T, ang, var, dir, Rstart, Rout, which is not the declaration order. ID and OD are
        ''' whole numbers here, so the matchers compare them to the double-valued params with a
        ''' tolerance.
        ''' </summary>
        Public prof As Integer
        Public N As Integer
        Public ID As Integer
        Public OD As Integer
        Public ang As Integer
        Public var As Integer
        ''' <summary>
        ''' dir is the sign of displacement the anchor serves. Every lookup first asks for the sign
        ''' of the requested displacement and falls back to the opposite sign.
        ''' </summary>
        Public dir As Integer
        Public H As Double
        Public T As Double
        Public Rstart As Double
        Public Rout As Double
        ''' <summary>
        ''' lev holds the PF_NL displacement magnitudes of the grid rows and must be ascending,
        ''' because SamplePF and StressScale_FEA walk it upward to find the bracketing pair.
        ''' </summary>
        Public lev() As Double
        ''' <summary>
        ''' Z and S are indexed (level row, position column), with column 0 mapped to Rstart and the
        ''' last column mapped to Rout by the radial normalisation in Z_FEA and Stress_FEA.
        ''' </summary>
        Public Z(,) As Double
        Public S(,) As Double
        Public Sn() As Double
        ''' <summary>
        ''' This default applies to records that end right after Sn, so such profile-2/3 anchors are
        ''' matched as if their straight length were 1.0.
        ''' </summary>
        Public SLen As Double = 1.0
    End Class

    ''' <summary>
    ''' PF_NL is the number of displacement rows and PF_NT the number of position columns; every
    ''' PF_DATA record must carry exactly the tokens these sizes imply.
    ''' </summary>
    Private Shared ReadOnly PF_NT As Integer = 11
    Private Shared ReadOnly PF_NL As Integer = 11

    ''' <summary>
    ''' Each string is one anchor record of 11 + PF_NL + 2·PF_NL·PF_NT + PF_NL tokens, optionally
    ''' followed by one more for SLen.
    ''' </summary>
    Private Shared ReadOnly PF_DATA() As String = {}

    ''' <summary>
    ''' Nothing means the table has not been parsed yet; EnsurePF fills it once and all lookups then
    ''' share it.
    ''' </summary>
    Private Shared _pf As List(Of PFAnchor)

    ''' <summary>
    ''' Lines without "=" are skipped and unknown keys are ignored. A repeated key overwrites the
    ''' earlier value, so the last occurrence wins.
    ''' </summary>
    Public Shared Function LoadParams(path As String) As SpiderParams
        Dim sp As New SpiderParams()
        Dim lines As String() = IO.File.ReadAllLines(path)
        For Each ln In lines
            ' Only the text between the first and second "=" becomes the value, so anything after
            ' a second "=" is dropped.
            Dim kv = ln.Split("="c)
            If kv.Length >= 2 Then
                Dim key = kv(0).Trim()
                Dim val = kv(1).Trim()
                Select Case key
                    ' A failed TryParse still assigns 0 or False, so a malformed value resets the
                    ' field. Numbers parse with the current culture's decimal separator.
                    Case "ID" : Double.TryParse(val, sp.ID)
                    Case "OD" : Double.TryParse(val, sp.OD)
                    Case "N" : Integer.TryParse(val, sp.N)
                    Case "FirstRollUp" : Boolean.TryParse(val, sp.FirstRollUp)
                    Case "H_outer", "H_pp", "ArcFraction"
                        ' ignored
                    Case "TaperPct" : Double.TryParse(val, sp.TaperPct)
                    Case "VariablePitch" : Boolean.TryParse(val, sp.VariablePitch)
                    Case "PitchTaperPct" : Double.TryParse(val, sp.PitchTaperPct)
                    Case "LipWidth" : Double.TryParse(val, sp.LipWidth)
                    Case "NeckType" : Integer.TryParse(val, sp.NeckType)
                    Case "NeckAngle" : Double.TryParse(val, sp.NeckAngle)
                    Case "TroughWidth" : Double.TryParse(val, sp.TroughWidth)
                    Case "T" : Double.TryParse(val, sp.T)
                    Case "E" : Double.TryParse(val, sp.E)
                    Case "Nu" : Double.TryParse(val, sp.Nu)
                    Case "Eta" : Double.TryParse(val, sp.Eta)
                    Case "StraightLength" : Double.TryParse(val, sp.StraightLength)
                    Case "ConnectorAngle" : Double.TryParse(val, sp.ConnectorAngle)
                    Case "ProfileType" : Integer.TryParse(val, sp.ProfileType)
                    Case "LipNeckPos" : Integer.TryParse(val, sp.LipNeckPos)
                    Case "CupHeight" : Double.TryParse(val, sp.CupHeight)
                    Case "CupAngle" : Double.TryParse(val, sp.CupAngle)
                    Case "SafetyPct" : Double.TryParse(val, sp.SafetyPct)
                    Case "LeadInputs" : Integer.TryParse(val, sp.LeadInputs)
                    Case "LeadPlacement" : Integer.TryParse(val, sp.LeadPlacement)
                    Case "LeadAttachment" : Integer.TryParse(val, sp.LeadAttachment)
                    Case "LeadWireIndex" : Integer.TryParse(val, sp.LeadWireIndex)
                    Case "LeadResOhm_m" : Double.TryParse(val, sp.LeadResOhm_m)
                    Case "LeadMass_g_m" : Double.TryParse(val, sp.LeadMass_g_m)
                    Case "LeadLength_mm" : Double.TryParse(val, sp.LeadLength_mm)
                End Select
            End If
        Next
        Return sp
    End Function

    ''' <summary>
    ''' Tokens are consumed strictly in sequence through k, so one missing or extra value in a
    ''' record shifts every field after it. The early return makes repeat calls cost nothing.
    ''' </summary>
    Private Shared Sub EnsurePF()
        If _pf IsNot Nothing Then Return
        _pf = New List(Of PFAnchor)
        For Each ln In PF_DATA
            Dim tok = ln.Split(","c)
            Dim k = 0
            Dim a As New PFAnchor()
            a.prof = CInt(tok(k)) : k += 1
            a.N = CInt(tok(k)) : k += 1
            a.ID = CInt(tok(k)) : k += 1
            a.OD = CInt(tok(k)) : k += 1
            a.H = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            a.T = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            a.ang = CInt(tok(k)) : k += 1
            a.var = CInt(tok(k)) : k += 1
            a.dir = CInt(tok(k)) : k += 1
            a.Rstart = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            a.Rout = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            ReDim a.lev(PF_NL - 1)
            For i = 0 To PF_NL - 1
                a.lev(i) = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            Next
            ReDim a.Z(PF_NL - 1, PF_NT - 1)
            For r = 0 To PF_NL - 1
                For c = 0 To PF_NT - 1
                    a.Z(r, c) = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
                Next
            Next
            ReDim a.S(PF_NL - 1, PF_NT - 1)
            For r = 0 To PF_NL - 1
                For c = 0 To PF_NT - 1
                    a.S(r, c) = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
                Next
            Next
            ReDim a.Sn(PF_NL - 1)
            For i = 0 To PF_NL - 1
                a.Sn(i) = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture) : k += 1
            Next
            If k < tok.Length Then a.SLen = Double.Parse(tok(k), System.Globalization.CultureInfo.InvariantCulture)
            _pf.Add(a)
        Next
    End Sub

    ' Exact-geometry match.
    Private Shared Function FindPF_exact(p As SpiderParams, r As SpiderResult, dir As Integer) As PFAnchor
        EnsurePF()
        ' The variation class is 1 when TaperPct is positive, even if variable pitch is also set.
        ' It is 2 for variable pitch with a nonzero pitch taper, otherwise 0. For example,
        ' TaperPct 5 with VariablePitch True gives 1.
        Dim cv As Integer = If(p.TaperPct > 0, 1, If(p.VariablePitch AndAlso p.PitchTaperPct <> 0, 2, 0))
        Dim best As PFAnchor = Nothing
        Dim bd As Double = Double.MaxValue
        ' A candidate must pass every hard limit: same dir, profile, N and var; ID and OD within
        ' 1; T within 0.03. The result is Nothing if no anchor qualifies.
        For Each a In _pf
            If a.dir <> dir Then Continue For
            If a.prof <> p.ProfileType Then Continue For
            If a.N <> p.N Then Continue For
            If Math.Abs(a.ID - p.ID) > 1.0 Then Continue For
            If Math.Abs(a.OD - p.OD) > 1.0 Then Continue For
            If Math.Abs(a.T - p.T) > 0.03 Then Continue For
            If a.var <> cv Then Continue For
            Dim d As Double
            If a.prof = 2 OrElse a.prof = 3 Then
                If Math.Abs(a.ang - p.ConnectorAngle) > 3.0 Then Continue For
                If Math.Abs(a.SLen - p.StraightLength) > 0.75 Then Continue For
                ' Example: an anchor with ang 45 and SLen 1.0, against ConnectorAngle 44 and
                ' StraightLength 1.5, passes both limits and scores 1 + 0.5 = 1.5.
                d = Math.Abs(a.ang - p.ConnectorAngle) + Math.Abs(a.SLen - p.StraightLength)
            Else
                If Math.Abs(a.H - r.H_pp) > 0.6 Then Continue For
                d = Math.Abs(a.H - r.H_pp)
            End If
            ' Strict less-than keeps the earliest anchor in PF_DATA order when distances tie.
            If d < bd Then bd = d : best = a
        Next
        Return best
    End Function

    ''' <summary>
    ''' Uses the same variation classification as FindPF_exact, but nothing is rejected except by
    ''' dir. It therefore returns Nothing only when no anchor of that sign exists.
    ''' </summary>
    Private Shared Function FindPF(p As SpiderParams, r As SpiderResult, dir As Integer) As PFAnchor
        EnsurePF()
        Dim cv As Integer = If(p.TaperPct > 0, 1, If(p.VariablePitch AndAlso p.PitchTaperPct <> 0, 2, 0))
        Dim best As PFAnchor = Nothing
        Dim bd As Double = Double.MaxValue
        For Each a In _pf
            If a.dir <> dir Then Continue For
            Dim d As Double = 0.0
            ' Profile and variation mismatches are penalties, not filters. A wrong-profile anchor
            ' of profile 0 costs 8 versus 100 for any other profile, so it is the preferred
            ' fallback. Likewise a var-0 anchor costs 4 versus 50.
            If a.prof <> p.ProfileType Then d += If(a.prof = 0, 8.0, 100.0)
            If a.var <> cv Then d += If(a.var = 0, 4.0, 50.0)
            ' Example: COMSOLRubber7 (N 7, ID 67, OD 172, T 0.8, angle 45, length 1.0) against a
            ' profile-2, var-0 anchor with N 6, ID 67, OD 170, T 0.8, ang 45 and SLen 1.0 scores
            ' 0.5 + 0.1 = 0.6.
            d += Math.Abs(a.N - p.N) * 0.5
            d += (Math.Abs(a.ID - p.ID) + Math.Abs(a.OD - p.OD)) * 0.05
            d += Math.Abs(a.T - p.T) * 5.0
            If a.prof = 2 OrElse a.prof = 3 Then
                d += Math.Abs(a.ang - p.ConnectorAngle) * 0.1
                d += Math.Abs(a.SLen - p.StraightLength) * 1.0
            Else
                d += Math.Abs(a.H - r.H_pp) * 0.3
            End If
            If d < bd Then bd = d : best = a
        Next
        Return best
    End Function

    ''' <summary>
    ''' Bilinear lookup: linear along position between columns t0 and t1, then linear across
    ''' displacement between rows rLo and rHi.
    ''' </summary>
    Private Shared Function SamplePF(fld(,) As Double, a As PFAnchor, tNorm As Double, dispAbs As Double) As Double
        Dim tn = Math.Max(0.0, Math.Min(1.0, tNorm))
        ' Example with 11 columns: tNorm 0.35 gives ft 3.5, so t0 is 3, t1 is 4 and wt is 0.5. At
        ' tNorm 1, t0 is 10 and the Min holds t1 at 10.
        Dim ft = tn * (PF_NT - 1)
        Dim t0 = CInt(Math.Floor(ft)) : Dim t1 = Math.Min(PF_NT - 1, t0 + 1) : Dim wt = ft - t0
        Dim rLo As Integer = 0 : Dim rHi As Integer = 0 : Dim wr As Double = 0.0
        ' Displacements outside the level range clamp to the first or last row, with no
        ' extrapolation. Inside the range, levels 0, 2, 4 with dispAbs 3 give rows 1 and 2 and wr
        ' 0.5.
        If dispAbs <= a.lev(0) Then
            rLo = 0 : rHi = 0 : wr = 0.0
        ElseIf dispAbs >= a.lev(PF_NL - 1) Then
            rLo = PF_NL - 1 : rHi = PF_NL - 1 : wr = 0.0
        Else
            For i = 0 To PF_NL - 2
                If dispAbs <= a.lev(i + 1) Then
                    rLo = i : rHi = i + 1
                    ' The 1e-6 floor prevents division by zero when two adjacent levels coincide.
                    wr = (dispAbs - a.lev(i)) / Math.Max(0.000001, (a.lev(i + 1) - a.lev(i)))
                    Exit For
                End If
            Next
        End If
        Dim q00 = fld(rLo, t0) : Dim q01 = fld(rLo, t1)
        Dim q10 = fld(rHi, t0) : Dim q11 = fld(rHi, t1)
        Dim a0 = q00 + wt * (q01 - q00)
        Dim a1 = q10 + wt * (q11 - q10)
        Return a0 + wr * (a1 - a0)
    End Function

    ''' <summary>
    ''' Uses the tolerant FindPF, so the result is True whenever any anchor of either sign exists,
    ''' even where Z_FEA's exact matcher would return NaN.
    ''' </summary>
    Public Shared Function HasFEAField(r As SpiderResult, p As SpiderParams) As Boolean
        Return FindPF(p, r, 1) IsNot Nothing OrElse FindPF(p, r, -1) IsNot Nothing
    End Function

    ''' <summary>
    ''' Only exact-geometry anchors are used for shape. NaN means no match, or a radius rv outside
    ''' the anchor's Rstart..Rout span.
    ''' </summary>
    Public Shared Function Z_FEA(rv As Double, disp As Double, r As SpiderResult, p As SpiderParams) As Double
        Dim a = FindPF_exact(p, r, If(disp >= 0, +1, -1))
        If a Is Nothing Then a = FindPF_exact(p, r, If(disp >= 0, -1, +1))
        If a Is Nothing Then Return Double.NaN
        If rv < a.Rstart OrElse rv > a.Rout Then Return Double.NaN
        Dim tn = (rv - a.Rstart) / Math.Max(0.000001, (a.Rout - a.Rstart))
        Dim v = SamplePF(a.Z, a, tn, Math.Abs(disp))
        ' Only the cross-direction fallback negates: a displacement served by an anchor of the
        ' opposite direction returns -v. A same-direction anchor's values are returned as stored.
        Return If((disp < 0 AndAlso a.dir = +1) OrElse (disp >= 0 AndAlso a.dir = -1), -v, v)
    End Function

    ''' <summary>
    ''' Stress falls back across direction like Z_FEA but is never negated, and it accepts the
    ''' nearest anchor rather than only an exact one.
    ''' </summary>
    Public Shared Function Stress_FEA(rv As Double, disp As Double, r As SpiderResult, p As SpiderParams) As Double
        Dim a = FindPF(p, r, If(disp >= 0, +1, -1))
        If a Is Nothing Then a = FindPF(p, r, If(disp >= 0, -1, +1))
        If a Is Nothing Then Return Double.NaN
        If rv < a.Rstart OrElse rv > a.Rout Then Return Double.NaN
        Dim tn = (rv - a.Rstart) / Math.Max(0.000001, (a.Rout - a.Rstart))
        Return SamplePF(a.S, a, tn, Math.Abs(disp))
    End Function

    ' Piecewise-linear scalar from lev->Sn.
    Public Shared Function StressScale_FEA(disp As Double, r As SpiderResult, p As SpiderParams) As Double
        Dim a = FindPF(p, r, If(disp >= 0, +1, -1))
        If a Is Nothing Then a = FindPF(p, r, If(disp >= 0, -1, +1))
        If a Is Nothing Then Return Double.NaN
        Dim da = Math.Abs(disp)
        Dim sP = a.Sn(PF_NL - 1)
        For i = 0 To PF_NL - 2
            If da <= a.lev(i + 1) Then
                Dim w = (da - a.lev(i)) / Math.Max(0.000001, (a.lev(i + 1) - a.lev(i)))
                sP = a.Sn(i) + w * (a.Sn(i + 1) - a.Sn(i))
                Exit For
            End If
        Next
        ' The result is floored at 0.1, also when interpolation yields zero or a negative value.
        Return Math.Max(0.1, sP)
    End Function
End Class

''' <summary>
''' COMSOLRubber7 has ProfileType 2, so it is matched on connector angle and straight length. The
''' other presets use the height branch.
''' </summary>
Public Class SpiderExamples
    Public Shared Function [Get](ex As SpiderExample) As SpiderParams
        Select Case ex
            Case SpiderExample.COMSOLRubber7
                Return New SpiderParams() With {
                    .ID = 67, .OD = 172, .N = 7, .FirstRollUp = True,
                    .TaperPct = 0, .VariablePitch = False, .PitchTaperPct = 0,
                    .LipWidth = 5, .NeckType = 0, .NeckAngle = 75, .TroughWidth = 2,
                    .T = 0.8, .E = 6.1, .Nu = 0.49, .Eta = 0.05,
                   .ProfileType = 2, .StraightLength = 1.0, .ConnectorAngle = 45.0,
                   .SafetyPct = 75.0}
            Case SpiderExample.Woofer10
                Return New SpiderParams() With {
                    .ID = 50, .OD = 110, .N = 4, .FirstRollUp = True,
                    .TaperPct = 0, .VariablePitch = False, .PitchTaperPct = 0,
                    .LipWidth = 5, .NeckType = 0, .NeckAngle = 75, .TroughWidth = 2,
                    .T = 0.4, .E = 3000, .Nu = 0.3, .Eta = 0.1,
                   .ProfileType = 0, .StraightLength = 1.0, .ConnectorAngle = 45.0,
                   .SafetyPct = 75.0}
            Case SpiderExample.Subwoofer12
                Return New SpiderParams() With {
                    .ID = 64, .OD = 140, .N = 6, .FirstRollUp = True,
                    .TaperPct = 0, .VariablePitch = False, .PitchTaperPct = 0,
                    .LipWidth = 8, .NeckType = 0, .NeckAngle = 72, .TroughWidth = 3,
                    .T = 0.45, .E = 2200, .Nu = 0.3, .Eta = 0.12,
                   .ProfileType = 0, .StraightLength = 1.0, .ConnectorAngle = 45.0,
                   .SafetyPct = 75.0}
            Case SpiderExample.Midrange3
                Return New SpiderParams() With {
                    .ID = 25, .OD = 60, .N = 2, .FirstRollUp = False,
                    .TaperPct = 0, .VariablePitch = False, .PitchTaperPct = 0,
                    .LipWidth = 4, .NeckType = 1, .NeckAngle = 78, .TroughWidth = 1.5,
                    .T = 0.3, .E = 4500, .Nu = 0.28, .Eta = 0.08,
                   .ProfileType = 0, .StraightLength = 1.0, .ConnectorAngle = 45.0,
                   .SafetyPct = 75.0}
            ' An unlisted enum value gets a default-constructed SpiderParams.
            Case Else
                Return New SpiderParams()
        End Select
    End Function
End Class

''' <summary>
''' A plain data record with no behaviour of its own; every field starts from the default given
''' here.
''' </summary>
Public Class KmsCurve
    Public Profile As String = ""
    Public Dir As Char = "P"c
    Public HasA As Boolean = False
    Public A As Double = 0.0
    Public Hpp As Double = 0.0
    Public T As Double = 0.0
    Public N As Double = 0.0
    Public OD As Double = 0.0
    Public ID As Double = 0.0
    Public Tp As Double = 0.0
    Public Pt As Double = 0.0
    Public SL As Double = 1.0
    Public Verdict As String = ""
    Public Xmax As Double = 0.0
    Public Xedge As Double = 0.0
    ''' <summary>
    ''' Each instance allocates its own 80-element array, indices 0 to 79.
    ''' </summary>
    Public K(0 To 79) As Double
End Class
