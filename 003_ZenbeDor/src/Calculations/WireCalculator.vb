Namespace Calculations

    ''' <summary>
    ''' Magnet-wire design calculator: given a conductor diameter and enamel
    ''' build grade it gives outer diameter, DC resistance (DCR), weight and
    ''' snaps conductor diameters to preferred size steps.
    '''
    ''' Each conductor uses an effective conductivity that is a linear function
    ''' of diameter (IACS = IacsA + IacsB * d); the enamel build is a linear
    ''' function of diameter per grade; weight comes from the material density
    ''' plus the enamel.
    '''
    ''' All dimensions are in mm unless a name says otherwise.
    ''' </summary>
    Public Class WireCalculator

        ''' <summary>
        ''' Conductor entries of one alloy/temper at a reference temperature of
        ''' 100 deg C: resistivity rho100 (micro-ohm cm), density (g/cm3) and the
        ''' linear conductivity correction IACS_eff% = IacsA + IacsB * d_mm.
        ''' </summary>
        Public Class ConductorMaterial
            Public Property Name As String
            ''' <summary>
            ''' Given in micro-ohm cm; DcrPer1000m multiplies by 1e-8 to get ohm m, so 1.72 becomes
            ''' 1.72e-8 ohm m.
            ''' </summary>
            Public Property Rho100_uOhm_cm As Double
            ''' <summary>
            ''' WeightPer1000m converts this to kg/m3 by multiplying by 1000.
            ''' </summary>
            Public Property Density_g_cm3 As Double
            Public Property IacsA As Double      ' IACS_eff% = IacsA + IacsB * d_mm
            Public Property IacsB As Double
        End Class

        ''' <summary>
        ''' An enamel insulation grade: its build is modelled per conductor
        ''' diameter as Build_um = BuildA_um + BuildB_um * d_mm.
        ''' </summary>
        Public Class BuildGrade
            Public Property Name As String
            ''' <summary>
            ''' Microns per side at zero diameter; BuildB_um adds microns per mm of conductor
            ''' diameter, and EnamelBuild_mm divides the sum by 1000 to get mm.
            ''' </summary>
            Public Property BuildA_um As Double
            Public Property BuildB_um As Double
        End Class

        ''' <summary>
        ''' Result of ComputeProperties; when Success is False only Message is filled and the
        ''' numeric properties stay at zero.
        ''' </summary>
        Public Class WireProperties
            Public Property Success As Boolean
            Public Property Message As String = ""
            Public Property ConductorDiameter_mm As Double
            Public Property OuterDiameter_mm As Double
            Public Property Dcr_ohm_per_1000m As Double
            Public Property Weight_g_per_1000m As Double
            Public Property EffectiveIacs_pct As Double
        End Class

        ''' <summary>
        ''' Conductor entries with their conductivity-correction coefficients:
        '''   IACS_eff% = IacsA + IacsB * d_mm
        ''' rho100 (uOhm cm) and density (g/cm3) per material.
        ''' </summary>
        Public Shared ReadOnly Conductors As New List(Of ConductorMaterial) From {
            New ConductorMaterial With {.Name = "Copper ETP", .Rho100_uOhm_cm = 1.72, .Density_g_cm3 = 8.96, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Copper OF", .Rho100_uOhm_cm = 1.71, .Density_g_cm3 = 8.94, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Copper long-crystal", .Rho100_uOhm_cm = 1.69, .Density_g_cm3 = 8.94, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Nickel-plated Cu", .Rho100_uOhm_cm = 1.72, .Density_g_cm3 = 8.96, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Silver-plated Cu", .Rho100_uOhm_cm = 1.72, .Density_g_cm3 = 8.96, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Silver", .Rho100_uOhm_cm = 1.59, .Density_g_cm3 = 10.5, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Gold", .Rho100_uOhm_cm = 2.44, .Density_g_cm3 = 19.32, .IacsA = 87.844, .IacsB = 16.348},
            New ConductorMaterial With {.Name = "Aluminium 1350", .Rho100_uOhm_cm = 2.83, .Density_g_cm3 = 2.7, .IacsA = 86.407, .IacsB = 7.265},
            New ConductorMaterial With {.Name = "Aluminium 6101", .Rho100_uOhm_cm = 3.07, .Density_g_cm3 = 2.7, .IacsA = 86.407, .IacsB = 7.265},
            New ConductorMaterial With {.Name = "CCAW 10% (Japan)", .Rho100_uOhm_cm = 2.65, .Density_g_cm3 = 3.62, .IacsA = 86.407, .IacsB = 7.265},
            New ConductorMaterial With {.Name = "CCAW 15% (USA)", .Rho100_uOhm_cm = 2.5, .Density_g_cm3 = 4.06, .IacsA = 86.407, .IacsB = 7.265},
            New ConductorMaterial With {.Name = "CCAW 30% (HCCAW)", .Rho100_uOhm_cm = 2.2, .Density_g_cm3 = 5.04, .IacsA = 86.407, .IacsB = 7.265}}
        ''' <summary>
        ''' A separate instance with the same values as the first list entry, so LoadFromDatabase
        ''' replacing the list contents leaves it unchanged.
        ''' </summary>
        Public Shared ReadOnly Copper As New ConductorMaterial With {.Name = "Copper ETP", .Rho100_uOhm_cm = 1.72, .Density_g_cm3 = 8.96, .IacsA = 87.844, .IacsB = 16.348}

        ' Enamel insulation grades. Build in microns per side, linear in the
        ' conductor diameter.
        Public Shared ReadOnly Grade1 As New BuildGrade With {.Name = "Grade 1 (single)", .BuildA_um = 7.898, .BuildB_um = 41.188}
        Public Shared ReadOnly Grade1A As New BuildGrade With {.Name = "Grade 1A", .BuildA_um = 9.979, .BuildB_um = 32.071}
        Public Shared ReadOnly Grade2 As New BuildGrade With {.Name = "Grade 2 (heavy)", .BuildA_um = 8.131, .BuildB_um = 23.589}
        ' The last entry is the fallback grade.
        Public Shared ReadOnly BuildGrades As New List(Of BuildGrade) From {Grade1, Grade1A, Grade2}

        ''' <summary>
        ''' The values match the indexes of StepModeNames, and those names begin with the prefixes
        ''' GetStepMode tests.
        ''' </summary>
        Public Enum StepMode
            Continuous = 0   ' diameter used as given
            Fine = 1         ' IEC R40 preferred series (x1.06)
            Standard = 2     ' IEC R20 preferred series (x1.12)
        End Enum

        ''' <summary>
        ''' Indexed by StepMode value; GetStepMode maps these labels back, "Continuous" and "Fine
        ''' ..." by prefix and the third by default.
        ''' </summary>
        Public Shared ReadOnly StepModeNames As String() = {"Continuous", "Fine (IEC R40)", "Standard (IEC R20)"}

        ' Preferred conductor diameter series up to 5 mm.
        Private Shared ReadOnly R20_mm() As Double = {0.02, 0.0224, 0.025, 0.028, 0.0315, 0.0355, 0.04, 0.045, 0.05, 0.056, 0.063, 0.071, 0.08, 0.09, 0.1, 0.112, 0.125, 0.14, 0.16, 0.18, 0.2, 0.224, 0.25, 0.28, 0.315, 0.355, 0.4, 0.45, 0.5, 0.56, 0.63, 0.71, 0.8, 0.9, 1.0, 1.12, 1.25, 1.4, 1.6, 1.8, 2.0, 2.24, 2.5, 2.8, 3.15, 3.55, 4.0, 4.5, 5.0}
        ''' <summary>
        ''' Every R20 value also appears here, so Fine snapping never lands farther from the input
        ''' than Standard does. Both series end at 5.0 mm, so larger inputs snap to 5.0 and inputs
        ''' below 0.02 snap to 0.02.
        ''' </summary>
        Private Shared ReadOnly R40_mm() As Double = {0.02, 0.0212, 0.0224, 0.0236, 0.025, 0.0265, 0.028, 0.03, 0.0315, 0.0335, 0.0355, 0.0375, 0.04, 0.0425, 0.045, 0.0475, 0.05, 0.053, 0.056, 0.06, 0.063, 0.067, 0.071, 0.075, 0.08, 0.085, 0.09, 0.095, 0.1, 0.106, 0.112, 0.118, 0.125, 0.132, 0.14, 0.15, 0.16, 0.17, 0.18, 0.19, 0.2, 0.212, 0.224, 0.236, 0.25, 0.265, 0.28, 0.3, 0.315, 0.335, 0.355, 0.375, 0.4, 0.425, 0.45, 0.475, 0.5, 0.53, 0.56, 0.6, 0.63, 0.67, 0.71, 0.75, 0.8, 0.85, 0.9, 0.95, 1.0, 1.06, 1.12, 1.18, 1.25, 1.32, 1.4, 1.5, 1.6, 1.7, 1.8, 1.9, 2.0, 2.12, 2.24, 2.36, 2.5, 2.65, 2.8, 3.0, 3.15, 3.35, 3.55, 3.75, 4.0, 4.25, 4.5, 4.75, 5.0}

        Public Shared ReadOnly Property ConductorNames As String()
            Get
                ' Reads the shared list on each call, so the names follow any LoadFromDatabase
                ' replacement.
                Return Conductors.Select(Function(c) c.Name).ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for a null, empty or unrecognised name; ComputeProperties treats Nothing
        ''' as a failure.
        ''' </summary>
        Public Shared Function GetConductor(name As String) As ConductorMaterial
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim wanted As String = name.Trim()
            ' An exact match, ignoring case and surrounding spaces, wins before any loose rule, so
            ' a row named "Copper OF" is not folded into Copper ETP.
            Dim exact As ConductorMaterial = FindExact(wanted)
            If exact IsNot Nothing Then Return exact
            ' Fuzzy guess from a sloppy / DB-provided string.
            Dim s As String = wanted.ToLowerInvariant()
            ' The loose rules apply in order: anything containing "copper" or exactly "cu" maps to
            ' Copper ETP, "alum" to Aluminium 1350 and "ccaw" to CCAW 15% (USA); e.g. " CU " trims
            ' to "cu" and resolves to Copper ETP.
            If s.Contains("copper") OrElse s = "cu" Then Return FindExact("Copper ETP")
            If s.Contains("alum") Then Return FindExact("Aluminium 1350")
            If s.Contains("ccaw") Then Return FindExact("CCAW 15% (USA)")
            Return Nothing
        End Function

        ''' <summary>The conductor with this name, ignoring case; Nothing when the list has none.</summary>
        Private Shared Function FindExact(name As String) As ConductorMaterial
            For Each c As ConductorMaterial In Conductors
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Shared ReadOnly Property GradeNames As String()
            Get
                Return BuildGrades.Select(Function(g) g.Name).ToArray()
            End Get
        End Property

        Public Shared Function GetGrade(name As String) As BuildGrade
            ' The fallback is the last list entry, which is Grade 2 with the built-in list, or the
            ' Grade2 field if the list is empty; an unmatched name therefore never fails.
            Dim fallback As BuildGrade = If(BuildGrades.Count > 0, BuildGrades(BuildGrades.Count - 1), Grade2)
            If String.IsNullOrEmpty(name) Then Return fallback
            Dim wanted As String = name.Trim()
            For Each g As BuildGrade In BuildGrades
                If String.Equals(g.Name, wanted, StringComparison.OrdinalIgnoreCase) Then Return g
            Next
            ' Fuzzy match for sloppy DB grade names.
            Dim s As String = wanted.ToLowerInvariant()
            ' The 1A pass runs first because "grade 1a..." also starts with "grade 1" and would
            ' otherwise be taken by the single-grade pass; e.g. "Grade 1A (thin)" returns Grade
            ' 1A.
            For Each g As BuildGrade In BuildGrades
                Dim gn As String = g.Name.ToLowerInvariant()
                If s.StartsWith("grade 1a") AndAlso gn.Contains("1a") Then Return g
            Next
            For Each g As BuildGrade In BuildGrades
                Dim gn As String = g.Name.ToLowerInvariant()
                ' Matches inputs such as "grade 1" or "single coat" to a grade whose name contains
                ' "grade 1" but not "1a".
                If (s.StartsWith("grade 1") OrElse s.Contains("single")) AndAlso
                   gn.Contains("grade 1") AndAlso Not gn.Contains("1a") Then Return g
            Next
            For Each g As BuildGrade In BuildGrades
                Dim gn As String = g.Name.ToLowerInvariant()
                ' A "grade 2" prefix or "heavy" anywhere picks the entry whose name contains
                ' "grade 2"; if there is no such entry, the fallback below is used.
                If (s.StartsWith("grade 2") OrElse s.Contains("heavy")) AndAlso gn.Contains("grade 2") Then
                    Return g
                End If
            Next
            Return fallback
        End Function

        Public Shared Function GetStepMode(name As String) As StepMode
            ' Null, empty or unknown names give Standard, and so does the StepModeNames label
            ' "Standard (IEC R20)".
            If String.IsNullOrEmpty(name) Then Return StepMode.Standard
            Dim s As String = name.Trim().ToLowerInvariant()
            If s.StartsWith("cont") Then Return StepMode.Continuous
            If s.StartsWith("fine") Then Return StepMode.Fine
            Return StepMode.Standard
        End Function

        ''' <summary>
        ''' Linear scan with a strict less-than, so on a tie the earlier value wins; e.g. 0.3 in R20
        ''' compares 0.28 (diff 0.02) with 0.315 (diff 0.015) and returns 0.315. The series need not
        ''' be sorted.
        ''' </summary>
        Private Shared Function NearestInSeries(d_mm As Double, series() As Double) As Double
            Dim best As Double = series(0)
            Dim bestDiff As Double = Math.Abs(d_mm - best)
            For Each v As Double In series
                Dim diff As Double = Math.Abs(d_mm - v)
                If diff < bestDiff Then
                    bestDiff = diff
                    best = v
                End If
            Next
            Return best
        End Function

        ''' <summary>Snaps a conductor diameter to the nearest preferred value
        ''' according to the chosen step mode.</summary>
        Public Shared Function SnapDiameter(d_mm As Double, mode As StepMode) As Double
            ' Enum values outside the three cases fall through to Case Else and keep the diameter
            ' unchanged, as Continuous does.
            Select Case mode
                Case StepMode.Continuous : Return d_mm
                Case StepMode.Fine : Return NearestInSeries(d_mm, R40_mm)
                Case StepMode.Standard : Return NearestInSeries(d_mm, R20_mm)
                Case Else : Return d_mm
            End Select
        End Function

        ''' <summary>Effective IACS (%) of the conductor alone, at the given
        ''' diameter.</summary>
        Public Shared Function EffectiveIacs(mat As ConductorMaterial, d_mm As Double) As Double
            ' Linear in diameter; e.g. Copper ETP at 1.0 mm gives 87.844 + 16.348 = 104.192 %, and
            ' Aluminium 1350 at 0.5 mm gives 86.407 + 3.6325 = 90.04 %.
            Return mat.IacsA + mat.IacsB * d_mm
        End Function

        ''' <summary>DC resistance in ohm per 1000 m at 100 deg C.</summary>
        Public Shared Function DcrPer1000m(mat As ConductorMaterial, d_mm As Double) As Double
            Dim iacsPct As Double = EffectiveIacs(mat, d_mm)
            ' Guards the division by IACS and the zero area below, returning 0 rather than
            ' infinity.
            If iacsPct <= 0 OrElse d_mm <= 0 Then Return 0
            ' Scales the 100 deg C resistivity by 100/IACS; e.g. Copper ETP at 1.0 mm: 1.72e-8 *
            ' 100/104.192 = 1.651e-8 ohm m over an area of 7.854e-7 m^2 gives 0.02102 ohm/m, about
            ' 21.02 ohm per 1000 m.
            Dim rhoEff As Double = mat.Rho100_uOhm_cm * 1.0E-08 * (100.0 / iacsPct)   ' ohm m
            Dim area As Double = Math.PI * ((d_mm / 1000.0) / 2.0) ^ 2.0               ' m^2
            ' ohm/m -> ohm/1000 m (x1000)
            Return rhoEff / area * 1000.0
        End Function

        ''' <summary>Enamel build per side (mm) for the given grade and diameter.</summary>
        Public Shared Function EnamelBuild_mm(grade As BuildGrade, d_mm As Double) As Double
            ' e.g. Grade 2 at 1.0 mm: (8.131 + 23.589)/1000 = 0.03172 mm per side.
            Return (grade.BuildA_um + grade.BuildB_um * d_mm) / 1000.0
        End Function

        Public Shared Function OuterDiameter_mm(grade As BuildGrade, d_mm As Double) As Double
            ' The build is per side, hence doubled; Grade 2 at 1.0 mm gives 1.0 + 2*0.03172 =
            ' 1.06344 mm.
            Return d_mm + 2.0 * EnamelBuild_mm(grade, d_mm)
        End Function

        ''' <summary>Weight in grams per 1000 m, conductor plus enamel.</summary>
        Public Shared Function WeightPer1000m(mat As ConductorMaterial, grade As BuildGrade, d_mm As Double) As Double
            ' Radii are in metres, so the areas come out in m^2 and a density in kg/m3 yields
            ' kg/m.
            Dim ri As Double = (d_mm / 1000.0) / 2.0                                 ' m
            Dim ro As Double = (OuterDiameter_mm(grade, d_mm) / 1000.0) / 2.0        ' m
            Dim condArea As Double = Math.PI * ri ^ 2.0
            ' The enamel area is the annulus between the bare and outer diameters.
            Dim insArea As Double = Math.PI * (ro ^ 2.0 - ri ^ 2.0)
            Dim rhoCond As Double = mat.Density_g_cm3 * 1000.0   ' g/cm3 -> kg/m3
            Dim rhoIns As Double = 1400.0                        ' kg/m3, enamel
            ' kg/m times 1000 gives g/m, and times 1000 again gives g per 1000 m; e.g. Copper ETP,
            ' Grade 2, 1.0 mm: 8960*7.854e-7 + 1400*1.0281e-7 = 7.181e-3 kg/m, about 7181 g per
            ' 1000 m.
            Return (rhoCond * condArea + rhoIns * insArea) * 1000.0 * 1000.0
        End Function

        Public Shared Function ComputeProperties(materialName As String, gradeName As String,
                                                 diameter_mm As Double) As WireProperties
            Dim r As New WireProperties
            ' The material is resolved before the diameter check, so an unknown material is
            ' reported even when the diameter is also invalid.
            Dim mat As ConductorMaterial = GetConductor(materialName)
            If mat Is Nothing Then
                r.Success = False
                r.Message = $"No calibrated correction for conductor '{materialName}' (copper only)."
                Return r
            End If
            If diameter_mm <= 0 Then
                r.Success = False
                r.Message = "Diameter must be positive."
                Return r
            End If

            ' GetGrade never returns a failure, so an unknown grade name quietly uses the fallback
            ' grade.
            Dim grade As BuildGrade = GetGrade(gradeName)
            r.ConductorDiameter_mm = diameter_mm
            r.OuterDiameter_mm = OuterDiameter_mm(grade, diameter_mm)
            r.Dcr_ohm_per_1000m = DcrPer1000m(mat, diameter_mm)
            r.Weight_g_per_1000m = WeightPer1000m(mat, grade, diameter_mm)
            ' Comes from the same linear model DcrPer1000m uses, so the reported IACS matches the
            ' resistance.
            r.EffectiveIacs_pct = EffectiveIacs(mat, diameter_mm)
            r.Success = True
            Return r
        End Function

        ''' <summary>Solves the conductor diameter that gives the requested coil
        ''' DC resistance, given a function coilDcr(d_mm) of the diameter under
        ''' test. Bisection; returns -1 if no root is bracketed in the range.</summary>
        Public Shared Function SolveDiameterForDcr(targetDcr_ohm As Double,
                                                   coilDcrForDiameter As Func(Of Double, Double),
                                                   Optional dMin_mm As Double = 0.03,
                                                   Optional dMax_mm As Double = 2.0) As Double
            ' Returns -1 for a non-positive target or a missing function; -1 also signals that no
            ' root is bracketed, so callers must check for it before using the result.
            If targetDcr_ohm <= 0 OrElse coilDcrForDiameter Is Nothing Then Return -1
            ' The root of f is where the coil resistance equals the target; coilDcrForDiameter is
            ' called once per endpoint and once per iteration.
            Dim f = Function(d As Double) coilDcrForDiameter(d) - targetDcr_ohm
            Dim a As Double = dMin_mm, b As Double = dMax_mm
            Dim fa As Double = f(a), fb As Double = f(b)
            ' The two ends need opposite signs; a zero product, meaning an endpoint hits the
            ' target exactly, still goes on into the loop.
            If fa * fb > 0 Then Return -1
            For i As Integer = 1 To 100
                Dim m As Double = (a + b) / 2.0
                Dim fm As Double = f(m)
                ' Stops when the resistance error is below 1e-7 ohm or the interval is narrower
                ' than 1e-7 mm; over the default 0.03 to 2.0 mm range the width drops below 1e-7
                ' after 25 halvings (1.97/2^25 ≈ 5.9e-8), well before 100.
                If Math.Abs(fm) < 0.0000001 OrElse (b - a) < 0.0000001 Then Return m
                ' Only fa is tracked: a sign change between a and m keeps the root in the left
                ' half; otherwise it lies in the right half and m becomes the new a.
                If fa * fm < 0 Then
                    b = m
                Else
                    a = m : fa = fm
                End If
            Next
            ' Reached only if 100 halvings met neither tolerance.
            Return (a + b) / 2.0
        End Function

        ''' <summary>Replaces the built-in model data with rows loaded from the
        ''' database. Keeps the built-ins when nothing usable is supplied.</summary>
        Public Shared Sub LoadFromDatabase(conductorRows As List(Of (Name As String, Rho100 As Double, Density As Double, IacsA As Double, IacsB As Double)),
                                           gradeRows As List(Of (Name As String, BuildA As Double, BuildB As Double)))
            ' Nothing here leaves the current conductor list untouched.
            If conductorRows IsNot Nothing Then
                Dim list As New List(Of ConductorMaterial)
                For Each r In conductorRows
                    ' Rows with no name, a non-positive resistivity or a zero IACS coefficient are
                    ' dropped; density is not checked.
                    If Not String.IsNullOrEmpty(r.Name) AndAlso r.Rho100 > 0 AndAlso r.IacsA <> 0 AndAlso r.IacsB <> 0 Then
                        list.Add(New ConductorMaterial With {.Name = r.Name, .Rho100_uOhm_cm = r.Rho100, .Density_g_cm3 = r.Density, .IacsA = r.IacsA, .IacsB = r.IacsB})
                    End If
                Next
                ' The list is replaced only when at least one row survived, and it is changed in
                ' place because the ReadOnly field can't be reassigned; name lookups and name
                ' arrays see the new data at once.
                If list.Count > 0 Then
                    Conductors.Clear()
                    Conductors.AddRange(list)
                End If
            End If
            If gradeRows IsNot Nothing Then
                Dim list As New List(Of BuildGrade)
                For Each r In gradeRows
                    ' Grade rows need only a name; their build coefficients are taken as given.
                    If Not String.IsNullOrEmpty(r.Name) Then
                        list.Add(New BuildGrade With {.Name = r.Name, .BuildA_um = r.BuildA, .BuildB_um = r.BuildB})
                    End If
                Next
                If list.Count > 0 Then
                    ' The last loaded row becomes the fallback in GetGrade, so row order matters.
                    BuildGrades.Clear()
                    BuildGrades.AddRange(list)
                End If
            End If
        End Sub

    End Class

End Namespace
