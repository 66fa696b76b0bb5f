Namespace Models
''' <summary>
''' Represents THERMAL-CLASS materials for the joule heating module
''' Used as filter layers between fragment/gem material and bobbin in thermal simulation
''' Includes both thermal and mechanical (Young's modulus) properties for structural analysis
''' </summary>
Public Class FormerMaterial
    Public Property Id As Integer

    ' Organization
    Public Property CategoryName As String = "FenneLio"
    Public Property UnitSystem As String = "Metric"
    Public Property SortOrder As Integer = 0

    ' Primary identifier and sizing
    Public Property SizeIndex As Integer             ' Index for sizing iterations (3=VCID, 4=VCDC)
    Public Property PartNumber As String             ' SKU/Part Number (e.g., "W1-ALU" or "FOIL-ALU-002")

    ' Physical properties
    Public Property Thickness As Double              ' Thickness in millimeters
    ''' <summary>
    ''' This g/cc value is used only by CalculateWeight, while DensityKgm3Effective reads
    ''' Density_kgm3 instead, so this class does not keep the two density fields in step.
    ''' </summary>
    Public Property Density As Double                ' Density in g/cc (kept for backwards compatibility)
    ''' <summary>
    ''' Matched against fixed names in the Effective properties below, so any spelling outside those
    ''' lists gets the Case Else defaults.
    ''' </summary>
    Public Property MaterialType As String           ' Base material type (e.g., "Aluminum", "Titanium", "Kapton", "Nomex")

    ' Thermal class properties - for joule heating simulation
    Public Property ThermalClass As String           ' Thermal class (e.g., "Metal Foil", "Insulator", "Composite", "Adhesive")

    ' THERMAL PROPERTIES (primary focus for joule heating)
    Public Property ThermalConductivity_WmK As Double?       ' Thermal conductivity in W/m-K
    Public Property SpecificHeat_JkgK As Double?             ' Specific heat capacity in J/kg-K
    Public Property Density_kgm3 As Double?                  ' Thermal density in kg/m³
    Public Property ThermalExpansion_ppm As Double?          ' Thermal expansion coefficient in ppm/°C
    Public Property MaxOperatingTemp_C As Double?            ' Maximum operating temperature in °C

    ' MECHANICAL PROPERTIES (Young's modulus per fragment/gem material)
    Public Property ElasticModulus_MPa As Double             ' Young's modulus in MPa (for mechanical alignment matrix)
    Public Property PoissonRatio As Double                   ' Poisson's ratio (dimensionless, 0-0.5)
    Public Property LossFactor As Double                     ' Mechanical loss factor (dimensionless)
    ''' <summary>
    ''' A separate non-nullable field with no fallback, distinct from the Density_kgm3 value that
    ''' DensityKgm3Effective reads.
    ''' </summary>
    Public Property DensityVol_kgm3 As Double                ' Mechanical vol density in kg/m³ (for CM calculations)

    ' Metadata
    Public Property Provenance As String             ' Data source (e.g., "Test-derived", "Datasheet", "Engineering judgment", "Combination of sources")
    Public Property Notes As String                  ' Additional resources and observations for maintainers and end users
    Public Property IsActive As Boolean = True       ' Active status
    Public Property ShowInGui As Boolean = True      ' Show in GUI
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Returns the part number as the display name
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Returns Nothing until PartNumber is assigned, since PartNumber has no default.
            Return PartNumber
        End Get
    End Property

    ''' <summary>
    ''' Calculates the weight of this material for a given volume
    ''' Weight in grams = Volume (mm³) × Density (g/cc)
    ''' For a cylinder with thickness = height
    ''' </summary>
    Public Function CalculateWeight(vcidMm As Double, heightMm As Double) As Double
        ' Using VCID (outer diameter) for formers
        ' Returns weight in grams
        Return Math.PI * vcidMm * heightMm * Density / 1000000.0
    End Function

    ' Computed properties for default values
    Public ReadOnly Property ThermalConductivityEffective As Double
        Get
            ' A stored conductivity is used only when it has a value greater than zero; Nothing,
            ' zero or a negative entry all fall through to the per-material table, so a stored 0
            ' can never be returned.
            If ThermalConductivity_WmK.HasValue AndAlso ThermalConductivity_WmK.Value > 0 Then
                Return ThermalConductivity_WmK.Value
            End If
            ' MaterialType picks the fallback, and a type not listed here, or Nothing, reaches
            ' Case Else, which returns the same figure as Kapton. For example, "Titanium" with no
            ' stored conductivity yields 21.9.
            Select Case MaterialType
                Case "Aluminum" : Return 205
                Case "Titanium" : Return 21.9
                Case "Kapton" : Return 0.12
                Case "Nomex" : Return 0.14
                Case "Paper" : Return 0.05
                Case "Fiberglass" : Return 0.35
                Case Else : Return 0.12
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as ThermalConductivityEffective: SpecificHeat_JkgK is used when it is greater
    ''' than zero, otherwise the MaterialType table.
    ''' </summary>
    Public ReadOnly Property SpecificHeatEffective As Double
        Get
            If SpecificHeat_JkgK.HasValue AndAlso SpecificHeat_JkgK.Value > 0 Then
                Return SpecificHeat_JkgK.Value
            End If
            ' Case Else again matches the Kapton entry of 1090, and a "Nomex" record with
            ' SpecificHeat_JkgK = 0 returns 1300 rather than 0.
            Select Case MaterialType
                Case "Aluminum" : Return 900
                Case "Titanium" : Return 520
                Case "Kapton" : Return 1090
                Case "Nomex" : Return 1300
                Case "Paper" : Return 1340
                Case "Fiberglass" : Return 1200
                Case Else : Return 1090
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads Density_kgm3, not the g/cc Density field, so a record with only Density filled in
    ''' still gets the table value here.
    ''' </summary>
    Public ReadOnly Property DensityKgm3Effective As Double
        Get
            If Density_kgm3.HasValue AndAlso Density_kgm3.Value > 0 Then
                Return Density_kgm3.Value
            End If
            ' For example, "Aluminum" with Density_kgm3 set to Nothing returns 2700 even if
            ' Density holds 2.7, and unknown types fall back to the Kapton figure, 1420.
            Select Case MaterialType
                Case "Aluminum" : Return 2700
                Case "Titanium" : Return 4510
                Case "Kapton" : Return 1420
                Case "Nomex" : Return 720
                Case "Paper" : Return 700
                Case "Fiberglass" : Return 1900
                Case Else : Return 1420
            End Select
        End Get
    End Property
End Class
End Namespace
