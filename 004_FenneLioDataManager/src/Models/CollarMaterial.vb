Namespace Models
    ''' <summary>
    ''' Represents a damping collar material from the industry catalog.
    ''' </summary>
    Public Class CollarMaterial
        ''' <summary>
        ''' Holds one catalog record for a collar material: supplier part data, mechanical and
        ''' damping values, and sort and status fields. Only CalculateWeight and DisplayName compute
        ''' anything. CalculateWeight uses the areal Density, so Thickness and DensityVol_kgm3 play
        ''' no part in the weight.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' A new instance falls into this category until another one is assigned.
        ''' </summary>
        Public Property CategoryName As String = "FenneLio"

        ''' <summary>
        ''' Unit system for this catalog item (Metric or US_Imperial).
        ''' </summary>
        Public Property UnitSystem As String = "Metric"

        ''' <summary>
        ''' Sort order within category (drives dropdown ordering).
        ''' </summary>
        Public Property SortOrder As Integer = 0

        ''' <summary>
        ''' Index linking to size in the size lookup table.
        ''' </summary>
        Public Property SizeIndex As Integer

        ''' <summary>
        ''' Part Number - Supplier material identifier.
        ''' </summary>
        Public Property PartNumber As String

        ' ── THICKNESS ──

        ''' <summary>
        ''' Material thickness (always stored in metric/millimeters).
        ''' </summary>
        Public Property Thickness As Double

        ' ── BALANCE-RELEVANT PROPERTIES ──

        ''' <summary>
        ''' Areal mass density (surface mass density) in kg/m².
        ''' </summary>
        Public Property Density As Double

        ''' <summary>
        ''' Material type: "Foam" or "Elastomer".
        ''' </summary>
        Public Property MaterialType As String

        ''' <summary>
        ''' Temperature stability class (typically -20°C to +60°C).
        ''' </summary>
        Public Property ThermalClass As String

        ''' <summary>
        ''' Elastic modulus in MPa.
        ''' </summary>
        Public Property ElasticModulus_MPa As Double

        ''' <summary>
        ''' Poisson's ratio (dimensionless, 0-0.5).
        ''' </summary>
        Public Property PoissonRatio As Double

        ''' <summary>
        ''' Loss factor (dimensionless) from DMA.
        ''' Damping-relevant.
        ''' </summary>
        Public Property LossFactor As Double

        ' ── VOLUMETRIC DENSITY ──

        ''' <summary>
        ''' Volumetric density kg/m³: stores anchor or user-entered bulk density.
        ''' </summary>
        Public Property DensityVol_kgm3 As Double

        ''' <summary>
        ''' Provenance text for the catalog values.
        ''' </summary>
        Public Property Provenance As String

        ''' <summary>
        ''' Notes for the catalog item.
        ''' </summary>
        Public Property Notes As String

        ''' <summary>
        ''' A new instance starts active, and both timestamps are taken from the local clock when
        ''' the object is built. Each initializer reads the clock on its own, so the two dates can
        ''' differ slightly.
        ''' </summary>
        Public Property IsActive As Boolean = True
        Public Property CreatedDate As DateTime = DateTime.Now
        Public Property ModifiedDate As DateTime = DateTime.Now

        ''' <summary>
        ''' Display name for dropdowns.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                ' PartNumber has no default, so the display name is Nothing until a part number is
                ' set.
                Return PartNumber
            End Get
        End Property

        ''' <summary>
        ''' Calculate collar weight based on size geometry and areal density.
        ''' Mass = areal density × (OD × π) × height.
        ''' </summary>
        ''' <param name="formerODmm">Former outer diameter in mm</param>
        ''' <param name="collarHeightMm">Collar height in mm</param>
        ''' <returns>Weight in kg</returns>
        Public Function CalculateWeight(formerODmm As Double, collarHeightMm As Double) As Double
            ' Only the height is guarded: a zero or negative height gives zero weight, whatever
            ' the diameter.
            If collarHeightMm <= 0 Then Return 0
            ' Diameter times π gives the circumference in mm, and times the height gives the band
            ' area in mm². Dividing by 1,000,000 converts mm² to m² before multiplying by kg/m².
            ' For example, a 50 mm former, 10 mm height and 2 kg/m² give about 1570.8 mm², or
            ' 0.0015708 m², for about 0.00314 kg.
            Return Math.PI * formerODmm * collarHeightMm * Density / 1000000
        End Function
    End Class
End Namespace
