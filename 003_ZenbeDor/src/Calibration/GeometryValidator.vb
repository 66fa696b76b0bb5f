Namespace Calibration

    ''' <summary>
    ''' Validates a <see cref="GeometryPreset"/> against physical and FEMM requirements.
    ''' Returns errors (block analysis) and warnings (inform user).
    ''' </summary>
    Public Class GeometryValidator

        ''' <summary>
        ''' Holds the outcome of one Validate call. Validate sets IsValid to False each time it adds
        ''' an error and never for a warning, so for its results IsValid is False exactly when
        ''' Errors is non-empty.
        ''' </summary>
        Public Class ValidationResult
            Public Property IsValid As Boolean = True
            Public Property Errors As New List(Of String)
            Public Property Warnings As New List(Of String)

            ''' <summary>
            ''' Builds the text from the two list counts alone and ignores IsValid. Errors come
            ''' first, then warnings: 2 errors and 1 warning give "2 error(s), 1 warning(s)", and
            ''' empty lists give "OK".
            ''' </summary>
            Public Function Summary() As String
                Dim parts As New List(Of String)
                If Errors.Count > 0 Then parts.Add($"{Errors.Count} error(s)")
                If Warnings.Count > 0 Then parts.Add($"{Warnings.Count} warning(s)")
                If parts.Count = 0 Then Return "OK"
                Return String.Join(", ", parts)
            End Function
        End Class

        ''' <summary>
        ''' Runs every check in a fixed order with no early return, so one call reports all problems
        ''' at once, in check order. Everything is appended to one fresh result, which is returned
        ''' even when invalid.
        ''' </summary>
        Public Shared Function Validate(preset As GeometryPreset) As ValidationResult
            Dim r As New ValidationResult()

            ' --- Required positive dimensions ---
            CheckPositive(preset.PPOD, "PPOD", r)
            CheckPositive(preset.FPID, "FPID", r)
            CheckPositive(preset.FPOD, "FPOD", r)
            CheckPositive(preset.FPTH, "FPTH", r)
            CheckPositive(preset.MGID, "MGID", r)
            CheckPositive(preset.MGOD, "MGOD", r)
            CheckPositive(preset.MGTH, "MGTH", r)
            CheckPositive(preset.BPOD, "BPOD", r)
            CheckPositive(preset.BPTH, "BPTH", r)
            CheckPositive(preset.VCID, "VCID", r)
            CheckPositive(preset.WindingHeight, "WindingHeight", r)
            CheckPositive(preset.Turns, "Turns", r)

            ' --- Gap width ---
            Dim gapWidth = (preset.FPID - preset.PPOD) / 2.0
            ' This is half the radial clearance between the front-plate bore and the pole: for
            ' Canon-15, (44.5 - 40)/2 = 2.25 mm, which triggers no branch. Only a non-positive gap
            ' blocks analysis, while widths above 10 mm or below 0.5 mm only warn. The check runs
            ' even after CheckPositive has flagged FPID or PPOD, so such a preset can carry two
            ' related errors.
            If gapWidth <= 0 Then
                r.Errors.Add($"Gap width = (FPID - PPOD)/2 = {gapWidth:F2} mm — must be > 0")
                r.IsValid = False
            ElseIf gapWidth > 10.0 Then
                r.Warnings.Add($"Gap width = {gapWidth:F2} mm — unusually large (typical 1-3 mm)")
            ElseIf gapWidth < 0.5 Then
                r.Warnings.Add($"Gap width = {gapWidth:F2} mm — very tight (typical 1-3 mm)")
            End If

            ' --- VCID relationships ---
            If preset.VCID > 0 AndAlso preset.PPOD > 0 AndAlso preset.VCID <= preset.PPOD Then
                r.Errors.Add($"VCID ({preset.VCID}) must be > PPOD ({preset.PPOD})")
                r.IsValid = False
            End If
            If preset.VCID > 0 AndAlso preset.FPID > 0 AndAlso preset.VCID >= preset.FPID Then
                r.Errors.Add($"VCID ({preset.VCID}) must be < FPID ({preset.FPID})")
                r.IsValid = False
            End If

            ' --- Magnet vs Flux Plates ---
            If preset.FPOD > preset.MGOD Then
                r.Warnings.Add($"FPOD ({preset.FPOD}) > MGOD ({preset.MGOD}) — FP extends past magnet")
            End If
            If preset.BPOD > preset.MGOD Then
                r.Warnings.Add($"BPOD ({preset.BPOD}) > MGOD ({preset.MGOD}) — BP extends past magnet")
            End If
            If preset.MGID >= preset.MGOD Then
                r.Errors.Add($"MGID ({preset.MGID}) must be < MGOD ({preset.MGOD})")
                r.IsValid = False
            End If
            If preset.MGID < preset.FPID Then
                r.Warnings.Add($"MGID ({preset.MGID}) < FPID ({preset.FPID}) — magnet inside FP bore is unusual")
            End If

            ' --- Vent hole ---
            If preset.VHID > 0 Then
                If preset.VHID >= preset.PPOD Then
                    r.Errors.Add($"VHID ({preset.VHID}) must be < PPOD ({preset.PPOD})")
                    r.IsValid = False
                Else
                    Dim poleWall = (preset.PPOD - preset.VHID) / 2.0
                    If poleWall < 2.0 Then
                        r.Errors.Add($"Pole wall (PPOD - VHID)/2 = {poleWall:F2} mm — must be >= 2 mm")
                        r.IsValid = False
                    End If
                End If
            End If

            ' --- BumpDepth ---
            If preset.BumpDepth < 0 Then
                r.Errors.Add($"BumpDepth ({preset.BumpDepth}) must be >= 0")
                r.IsValid = False
            End If
            ' This check has no sign guard, so a negative BPTH with BumpDepth 0 fails here as well
            ' as in CheckPositive.
            If preset.BumpDepth > preset.BPTH Then
                r.Errors.Add($"BumpDepth ({preset.BumpDepth}) must be <= BPTH ({preset.BPTH})")
                r.IsValid = False
            End If

            ' --- Topology ---
            If preset.Topology <> "Standard" AndAlso preset.Topology <> "TPole" Then
                r.Errors.Add($"Topology must be 'Standard' or 'TPole', got '{preset.Topology}'")
                r.IsValid = False
            End If

            ' --- Pressure vents ---
            If preset.PVNUM < 0 Then
                r.Errors.Add($"PVNUM ({preset.PVNUM}) must be >= 0")
                r.IsValid = False
            End If
            If preset.PVNUM > 0 AndAlso preset.PVDIA <= 0 Then
                r.Errors.Add("PVDIA must be > 0 when PVNUM > 0")
                r.IsValid = False
            End If

            ' --- Magnet material ---
            If String.IsNullOrWhiteSpace(preset.MagnetMaterial) Then
                r.Errors.Add("MagnetMaterial must be set")
                r.IsValid = False
            End If

            Return r
        End Function

        ''' <summary>
        ''' Zero counts as invalid, and the message shows the value received.
        ''' </summary>
        Private Shared Sub CheckPositive(value As Double, name As String, r As ValidationResult)
            If value <= 0 Then
                r.Errors.Add($"{name} must be > 0 (got {value})")
                r.IsValid = False
            End If
        End Sub

    End Class

End Namespace
