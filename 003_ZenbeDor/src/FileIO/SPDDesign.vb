Namespace FileIO
''' <summary>
''' Every property has a public getter and setter and starts at its initializer, so a newly created
''' instance already holds a complete default design with no further setup.
''' </summary>
Public Class SPDDesign
    ' The SPDDesign class will serve as a simplified model to which we can persist the required information needed for printing/etc.
    Public Property FileVersion As String = "1.0"
    Public Property PrintTitle As String = ""

    Public Property CoilDB As String = ""
    Public Property CoilPartNumber As String = ""
    ''' <summary>
    ''' The coil, wire, cone and spider units default to "Metric", while FormerUnit starts empty and
    ''' the three motor plate units use a parenthesised form.
    ''' </summary>
    Public Property CoilUnit As String = "Metric"
    Public Property CoilLayer As String = ""
    Public Property VCID_DB As String = ""
    Public Property VCID As Double = 0.0
    Public Property VCID_Unit As String = "Metric"
    Public Property FormerDB As String = ""
    Public Property FormerPartNumber As String = ""
    Public Property FormerUnit As String = ""
    Public Property WireDB As String = ""
    Public Property WireUnit As String = "Metric"
    Public Property WireSize As Double = 0.0
    ''' <summary>
    ''' Unlike the other numeric fields, which start at zero, this starts at 1.0.
    ''' </summary>
    Public Property WireOval As Double = 1.0
    Public Property Stretch As Double = 0.0
    Public Property WindingHeight As Double = 0.0

    Public Property FrontplateDB As String = ""
    Public Property FP_PartNumber As String = ""
    ''' <summary>
    ''' NeedsConversion compares this value, MG_Unit and BP_Unit against the exact text "(in)". Any
    ''' other spelling, such as "in" or "(inch)", is treated as not inches.
    ''' </summary>
    Public Property FP_Unit As String = "(mm)"
    Public Property FrontplateOuterDiameter As Double = 0.0
    Public Property FrontplateThickness As Double = 0.0
    Public Property FrontplateInnerDiameter As Double = 0.0
    Public Property MagnetDB As String = ""
    Public Property MG_PartNumber As String = ""
    Public Property MG_Unit As String = "(mm)"
    Public Property MagnetOuterDiameter As Double = 0.0
    Public Property MagnetThickness As Double = 0.0
    Public Property MagnetInnerDiameter As Double = 0.0
    Public Property BackplateDB As String = ""
    Public Property BP_PartNumber As String = ""
    Public Property BP_Unit As String = "(mm)"
    Public Property BackplateOuterDiameter As Double = 0.0
    Public Property BackplateThickness As Double = 0.0

    Public Property PolePieceOuterDiameter As Double = 0.0
    Public Property PolePieceExtension As Double = 0.0
    Public Property VentHoleDiameter As Double = 0.0

    Public Property ConeDB As String = ""
    Public Property ConePartNumber As String = ""
    Public Property ConeUnit As String = "Metric"
    Public Property ConeSize As String = ""
    Public Property ConeSd As Double = 0.0
    ''' <summary>
    ''' Both conversion fields are Integers that default to 1, not 0.
    ''' </summary>
    Public Property SoftWtConvert As Integer = 1
    Public Property SDConvert As Integer = 1
    Public Property ConeFo As Double = 0.0
    Public Property ConeEdgeWeight As Double = 0.0
    Public Property SpiderDB As String = ""
    Public Property SpiderPartNumber As String = ""
    Public Property SpiderUnit As String = "Metric"
    Public Property SpiderDeflection As Double = 0.0
    ''' <summary>
    ''' This starts at 100 while the neighbouring weights start at zero.
    ''' </summary>
    Public Property SpiderDeflectionWeight As Double = 100
    Public Property MiscWeight As Double = 0.0

    Public Property MotorGeometry As String = "Standard"
    Public Property MagnetMaterial As String = ""
    Public Property MetalMaterial As String = ""
    Public Property PowerHandling As String = ""
    Public Property DcResistance As Double = 0.0
    Public Property ResonanceFrequency As Double = 0.0
    Public Property TotalQFactor As Double = 0.0
    Public Property ElectricalQFactor As Double = 0.0
    Public Property MechanicalQFactor As Double = 0.0
    Public Property EquivalentVolume As Double = 0.0
    Public Property MechanicalCompliance As Double = 0.0
    Public Property ForceFactor As Double = 0.0
    Public Property DiaphragmMass As Double = 0.0
    Public Property MovingMassWithAirLoad As Double = 0.0
    Public Property SensitivityAt2Point83V As Double = 0.0
    Public Property SensitivityAt1W As Double = 0.0
    Public Property Xmax As Double = 0.0
    Public Property XmaxCorrected As Double = 0.0
    Public Property Inductance As Double = 0.0
    Public Property GapLength As Double = 0.0
    Public Property GapArea As Double = 0.0
    Public Property GapFluxDensity As Double = 0.0
    Public Property BgSaturationLoss As Double = 0.0
    Public Property SatLossPercent As Double = 0.0
    ''' <summary>
    ''' The three saturation fields are Integers that default to 0.
    ''' </summary>
    Public Property FP_Saturation As Integer = 0
    Public Property BP_Saturation As Integer = 0
    Public Property Pole_Saturation As Integer = 0
    Public Property Notes As String = ""
    ''' <summary>
    ''' This defaults to 100.0, unlike the other calculated values, which default to zero.
    ''' </summary>
    Public Property BgPercentAdjust As Double = 100.0
    Public Property MagnetMaterialDB As String = ""
    Public Property MetalMaterialDB As String = ""
    Public Property FormerHeight As Double = 0.0
    Public Property Placeholder5 As String = ""
    Public Property Placeholder6 As String = ""
    Public Property Placeholder7 As String = ""
    Public Property Placeholder8 As String = ""
    Public Property Placeholder9 As String = ""
    Public Property Placeholder10 As String = ""
    ' Stores the last saved/loaded filepath for this SPDDesign object
    Public Property FileName As String = ""
    ''' <summary>
    ''' Nothing in this class ties this flag to the unit strings. Setting it does not change any
    ''' *_Unit value, and changing a unit does not update it.
    ''' </summary>
    Public Property IsMetric As Boolean = True

    ''' <summary>
    ''' The result is recomputed on every read from the current FP_Unit, MG_Unit and BP_Unit values.
    ''' Only the front plate, magnet and back plate units are checked, so inch values in the coil,
    ''' wire, cone or spider units leave it False.
    ''' </summary>
    Public ReadOnly Property NeedsConversion As Boolean
        Get
            ' OrElse stops at the first match. For example, with FP_Unit "(mm)", MG_Unit "(in)"
            ' and BP_Unit "(mm)", the second test is true, so BP_Unit is never compared and the
            ' result is True. With all three at their "(mm)" defaults, the result is False.
            Return FP_Unit = "(in)" OrElse MG_Unit = "(in)" OrElse BP_Unit = "(in)"
        End Get
    End Property

End Class
End Namespace
