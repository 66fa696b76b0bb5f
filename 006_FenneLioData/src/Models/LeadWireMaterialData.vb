Namespace Models
''' <summary>
''' Derives per-metre resistance and mass for a lead wire from its outer diameter, jacket wall, fill
''' factors and material-name lookups.
''' </summary>
Public Class LeadWireMaterialData
    Public Property Id As Integer
    Public Property Name As String = ""
    Public Property OD_mm As Double
    Public Property IsJacketed As Boolean = False
    Public Property JacketWall_mm As Double = 0.0
    ''' <summary>
    ''' Both fill factors are fractions of the full circle at ConductorOD_mm, so with the defaults
    ''' 35% of it counts as conductor and 15% as core.
    ''' </summary>
    Public Property ConductorFillFactor As Double = 0.35
    Public Property CoreFillFactor As Double = 0.15
    Public Property ConductorMaterial As String = "Copper"
    Public Property CoreMaterial As String = "Nylon"
    Public Property JacketMaterial As String = "None"
    Public Property StrandCount As Integer = 12
    Public Property PowerRating_W As Double = 0.0
    Public Property ShowInGui As Boolean = True

    ' Computed properties
    Public ReadOnly Property ConductorOD_mm As Double
        Get
            ' The jacket wall is subtracted even when IsJacketed is False. For example, OD 2.0 mm
            ' and a 0.25 mm wall give 1.5 mm.
            Return OD_mm - (2 * JacketWall_mm)
        End Get
    End Property

    Private ReadOnly Property WireArea_mm2 As Double
        Get
            ' Full circle area at ConductorOD_mm: for 1.5 mm this is π × 2.25 / 4 ≈ 1.767 mm²,
            ' which gives ConductorArea_mm2 ≈ 0.618 and CoreArea_mm2 ≈ 0.265 with the default fill
            ' factors.
            Return Math.PI * (ConductorOD_mm ^ 2) / 4
        End Get
    End Property

    Public ReadOnly Property ConductorArea_mm2 As Double
        Get
            Return ConductorFillFactor * WireArea_mm2
        End Get
    End Property

    Public ReadOnly Property CoreArea_mm2 As Double
        Get
            Return CoreFillFactor * WireArea_mm2
        End Get
    End Property

    Public ReadOnly Property JacketArea_mm2 As Double
        Get
            ' Zero unless the wire is jacketed with a positive wall; otherwise it is the ring
            ' between OD_mm and ConductorOD_mm, ≈ 1.374 mm² for 2.0 mm and 1.5 mm.
            If Not IsJacketed OrElse JacketWall_mm <= 0 Then Return 0.0
            Return Math.PI * ((OD_mm ^ 2) - (ConductorOD_mm ^ 2)) / 4
        End Get
    End Property

    Public ReadOnly Property Resistance_Ohm_m As Double
        Get
            ' Returns 0 instead of dividing when the area is not positive, which happens when
            ' ConductorFillFactor ≤ 0 or ConductorOD_mm is 0.
            If ConductorArea_mm2 <= 0 Then Return 0.0
            Dim resistivity = ConductorResistivity()
            ' Ω·mm²/m divided by mm² gives Ω/m, so the example copper wire gives 0.01724 / 0.618 ≈
            ' 0.0279 Ω/m.
            Return resistivity / ConductorArea_mm2
        End Get
    End Property

    Public ReadOnly Property MassCopper_g_m As Double
        Get
            ' mm² times g/cm³ equals grams per metre of length, so 0.618 × 8.96 ≈ 5.54 g/m;
            ' ConductorDensity returns 8.96 for every material.
            Return ConductorArea_mm2 * ConductorDensity()
        End Get
    End Property

    Public ReadOnly Property MassCore_g_m As Double
        Get
            Return CoreArea_mm2 * CoreDensity()
        End Get
    End Property

    Public ReadOnly Property MassJacket_g_m As Double
        Get
            ' Zero when JacketMaterial is "None", even for a jacketed wire, and also zero when
            ' JacketArea_mm2 is zero.
            Return JacketArea_mm2 * JacketDensity()
        End Get
    End Property

    Public ReadOnly Property MassTotal_g_m As Double
        Get
            Return MassCopper_g_m + MassCore_g_m + MassJacket_g_m
        End Get
    End Property

    ' Helper methods for conductor properties
    Private Function ConductorResistivity() As Double
        Select Case ConductorMaterial
            Case "Tinned Copper" : Return 0.01758 ' Ohm-mm^2/m
            Case "Silver Plated" : Return 0.01638
            Case Else : Return 0.01724 ' Copper default
        End Select
    End Function

    Private Function ConductorDensity() As Double
        Select Case ConductorMaterial
            Case "Tinned Copper" : Return 8.96 ' g/cm^3
            Case "Silver Plated" : Return 8.96
            Case Else : Return 8.96 ' Copper default
        End Select
    End Function

    ' Helper methods for core properties
    Private Function CoreDensity() As Double
        Select Case CoreMaterial
            Case "Kevlar" : Return 1.44  ' g/cm^3
            Case "Cotton" : Return 1.5
            Case "Nomex" : Return 1.38
            ' Any core name not listed, including the default "Nylon", uses 1.15.
            Case Else : Return 1.15
        End Select
    End Function

    ' Helper methods for jacket properties
    Private Function JacketDensity() As Double
        Select Case JacketMaterial
            Case "Silicone" : Return 1.1  ' g/cm^3
            Case "Teflon" : Return 2.2
            Case "None" : Return 0.0
            Case Else : Return 1.4  ' Default conservative estimate
        End Select
    End Function

    ''' <summary>
    ''' Computed property: Returns Name field
    ''' Used for display name (e.g., in comboboxes)
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return Name
        End Get
    End Property

End Class
End Namespace
