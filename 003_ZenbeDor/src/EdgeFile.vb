Imports ZenbeDor.Physics

''' <summary>
''' The surround designer's .edg file: a "#" header line, then one Key=Value line per parameter,
''' numbers written and read in the current culture. EdgeDesignControl saves and opens it.
''' </summary>
Public Module EdgeFile

    ''' <summary>
    ''' One Key=Value line per parameter after the header, using the same keys Parse recognises.
    ''' FirstRollUp is stored as 1 or 0.
    ''' </summary>
    Public Function ToLines(ep As EdgeParams) As List(Of String)
        Dim lines As New List(Of String) : lines.Add("# EdgeDesigner parameters v1.0")
        lines.Add($"Type={ep.Type}") : lines.Add($"ID={ep.ID}") : lines.Add($"OD={ep.OD}")
        lines.Add($"InnerLip={ep.InnerLip}") : lines.Add($"OuterLip={ep.OuterLip}")
        lines.Add($"SafetyPct={ep.SafetyPct}")
        lines.Add($"FirstRollUp={If(ep.FirstRollUp, 1, 0)}")
        lines.Add($"N_pleats={ep.N_pleats}")
        lines.Add($"PleatProfile={ep.PleatProfile}")
        lines.Add($"H_pp={ep.H_pp}") : lines.Add($"N_rolls={ep.N_rolls}") : lines.Add($"CenterFlat={ep.CenterFlat}")
        lines.Add($"R2Rad={ep.R2Rad}") : lines.Add($"R2Ctr={ep.R2Ctr}")
        lines.Add($"T={ep.T}") : lines.Add($"E={ep.E}") : lines.Add($"Eta={ep.Eta}")
        lines.Add($"Nu={ep.Nu}") : lines.Add($"Rho={ep.Rho}")
        lines.Add($"C_break_pos={ep.C_break_pos}") : lines.Add($"C_break_neg={ep.C_break_neg}")
        lines.Add($"K2_scale={ep.K2_scale}")
        Return lines
    End Function

    ''' <summary>
    ''' Starts from a new EdgeParams, so keys missing from the file keep that object's defaults.
    ''' Lines starting with "#", blank lines and unknown keys are ignored. A value that fails to
    ''' parse leaves the field unchanged instead of stopping the load.
    ''' </summary>
    Public Function Parse(fileLines As IEnumerable(Of String)) As EdgeParams
        Dim ep As New EdgeParams
        For Each ln In fileLines
            If ln.StartsWith("#") OrElse String.IsNullOrWhiteSpace(ln) Then Continue For
            ' Lines without "=" are skipped; the value is the text between the first and second
            ' "=".
            Dim parts = ln.Split("="c) : If parts.Length < 2 Then Continue For
            Dim k = parts(0).Trim() : Dim v = parts(1).Trim()
            Dim dblV As Double
            Dim intV As Integer
            Select Case k
                Case "Type" : If Integer.TryParse(v, intV) Then ep.Type = intV
                Case "ID" : If Double.TryParse(v, dblV) Then ep.ID = dblV
                Case "OD" : If Double.TryParse(v, dblV) Then ep.OD = dblV
                Case "InnerLip" : If Double.TryParse(v, dblV) Then ep.InnerLip = dblV
                Case "OuterLip" : If Double.TryParse(v, dblV) Then ep.OuterLip = dblV
                Case "SafetyPct" : If Double.TryParse(v, dblV) Then ep.SafetyPct = dblV
                ' "1" or "true" in any letter case sets True; any other text, including a typo,
                ' sets False.
                Case "FirstRollUp" : ep.FirstRollUp = (v = "1" OrElse v.ToLower() = "true")
                Case "N_pleats" : If Integer.TryParse(v, intV) Then ep.N_pleats = intV
                Case "PleatProfile" : If Integer.TryParse(v, intV) Then ep.PleatProfile = intV
                Case "H_pp" : If Double.TryParse(v, dblV) Then ep.H_pp = dblV
                Case "N_rolls" : If Integer.TryParse(v, intV) Then ep.N_rolls = intV
                Case "CenterFlat" : If Double.TryParse(v, dblV) Then ep.CenterFlat = dblV
                Case "R2Rad" : If Double.TryParse(v, dblV) Then ep.R2Rad = dblV
                Case "R2Ctr" : If Double.TryParse(v, dblV) Then ep.R2Ctr = dblV
                Case "T" : If Double.TryParse(v, dblV) Then ep.T = dblV
                Case "E" : If Double.TryParse(v, dblV) Then ep.E = dblV
                Case "Eta" : If Double.TryParse(v, dblV) Then ep.Eta = dblV
                Case "Nu" : If Double.TryParse(v, dblV) Then ep.Nu = dblV
                Case "Rho" : If Double.TryParse(v, dblV) Then ep.Rho = dblV
                Case "C_break_pos" : If Double.TryParse(v, dblV) Then ep.C_break_pos = dblV
                Case "C_break_neg" : If Double.TryParse(v, dblV) Then ep.C_break_neg = dblV
                Case "K2_scale" : If Double.TryParse(v, dblV) Then ep.K2_scale = dblV
            End Select
        Next

        ' For Type 4, an R2Ctr larger than the annulus half-width (OD − ID) / 2 and at least ID /
        ' 2 is treated as measured from the centre and shifted by ID / 2. For example, ID = 100
        ' and OD = 160 give maxR = 30, and R2Ctr = 65 becomes 15. A value of 15 passes through
        ' unchanged, so the shift is never applied twice.
        If ep.Type = 4 Then
            Dim maxR = (ep.OD - ep.ID) / 2
            If ep.R2Ctr > maxR + 0.01 AndAlso ep.R2Ctr > ep.ID / 2 - 0.01 Then
                ep.R2Ctr -= ep.ID / 2
            End If
        End If
        Return ep
    End Function

End Module
