Namespace Models
''' <summary>
''' Plain mutable record: every property is public read-write with an initializer, so a new instance
''' starts at these defaults, and nothing here validates or links one value to another.
''' </summary>
Public Class SpeakerDesign

    ' File Header Info
    Public Property DesignName As String = "New Design"
    Public Property DesignerName As String = ""
    ''' <summary>
    ''' Date.Now is read once per instance at construction, so DateCreated and DateModified start
    ''' nearly equal, and nothing in this class refreshes DateModified when a value changes.
    ''' </summary>
    Public Property DateCreated As Date = Date.Now
    Public Property DateModified As Date = Date.Now
    Public Property Notes As String = ""
    Public Property FileVersion As String = "3.0"

    ' Cone Info
    Public Property ConeOD As Double = 0.0            'mm
    Public Property Sd As Double = 0.0               'sqrcm  SurfaceArea
    Public Property ConeMass As Double = 0.0
    Public Property ConeMaterial As String = ""

    Public Property EdgeType As String = "" '"Roll" "Half"
    Public Property VCID As Double = 0.0             'mm
    Public Property VCOD As Double = 0.0             'mm
    Public Property WindingHeight As Double = 0.0     'mm

    ' Former Info
    Public Property FormerHeight As Double = 0.0      'mm
    Public Property FormerThickness As Double = 0.0   'mm
    Public Property FormerMaterial As String = ""

    ' Winding
    Public Property Layers As Integer = 2
    Public Property WireSize As Double = 0.0       'gauge mm
    Public Property WireType As String = "Round"
    Public Property WireMaterial As String = "Copper"
    Public Property DCR As Double = 0.0               'ohms
    Public Property Le As Double = 0.0                 'mH 
    ''' <summary>
    ''' Like the other fields without a trailing comment, its unit is not stated in this class.
    ''' </summary>
    Public Property CoilWeight As Double = 0.0
    Public Property WireLength As Double = 0.0        'meters
    Public Property Turns As Double = 0.0

    ' Magnet Info
    Public Property MagnetOD As Double = 0.0
    Public Property MagnetID As Double = 0.0
    Public Property MagnetHeight As Double = 0.0
    Public Property MagnetMaterial As String = ""
    Public Property MagnetBr As Double = 0.0

    ' Plates
    Public Property FrontplateOD As Double = 0.0
    Public Property FrontplateID As Double = 0.0
    Public Property FrontplateThickness As Double = 0.0
    Public Property BackplateOD As Double = 0.0
    Public Property BackplateThickness As Double = 0.0

    Public Property PoleOD As Double = 0.0
    Public Property PoleExtension As Double = 0.0     'mm
    Public Property VentHoleID As Double = 0.0
    Public Property BackplateBumpDepth As Double = 0.0
    Public Property PerimeterVentDiameter As Double = 0.0 'mm
    ''' <summary>
    ''' Nothing here ties the count to PerimeterVentDiameter, so either can be nonzero while the
    ''' other is zero.
    ''' </summary>
    Public Property PerimeterVentCount As Integer = 0

    Public Property GapHeight As Double = 0.0
    Public Property GapWidth As Double = 0.0

    ' T-Pole Info
    Public Property UseTPole As Boolean = False
    ''' <summary>
    ''' This keeps its value whatever UseTPole says, because the flag and the T-pole fields are not
    ''' linked here.
    ''' </summary>
    Public Property TPoleDiameter As Double = 0.0
    Public Property TPSD As Double = 0.0    'Ring Area Square cm
    Public Property CopperCapPresent As Boolean = False
    Public Property CopperCapThickness As Double = 0.0
    Public Property CopperCapHeight As Double = 0.0

    ''' <summary>
    ''' As with CopperCapPresent and TPoleRingPresent, the flag is independent of its material and
    ''' thickness fields, which keep their values even when it is False.
    ''' </summary>
    Public Property IDRingPresent As Boolean = False
    Public Property IDRingMaterial As String = "Copper"
    Public Property IDRingThickness As Double = 0.0

    Public Property TPoleRingPresent As Boolean = False
    Public Property TPoleRingMaterial As String = "Copper"
    Public Property TPoleRingThickness As Double = 0.0


    ''' <summary>
    ''' MemberwiseClone copies every backing field, including the calculated values below. Every
    ''' property is a Double, Integer, Boolean, Date or immutable String, so assigning a property on
    ''' the copy leaves the original unchanged.
    ''' </summary>
    Public Function ShallowCopy() As SpeakerDesign
        Return DirectCast(Me.MemberwiseClone, SpeakerDesign)
    End Function


    ' Calculated Values

    Public Property SpiderOD As Double = 0.0         'mm
    ''' <summary>
    ''' Like SpiderOD above and every property below, this starts at 0.0, and no code in this class
    ''' derives it from the dimensions.
    ''' </summary>
    Public Property SpiderID As Double = 0.0         'mm
    Public Property SpiderCms As Double = 0.0        'm/N
    Public Property SurroundCms As Double = 0.0      'm/N
    ''' <summary>
    ''' This is stored apart from SpiderCms and SurroundCms, and the class never combines them, so
    ''' the three can hold unrelated values.
    ''' </summary>
    Public Property Cms As Double = 0.0              'm/N
    Public Property Xmax As Double = 0.0             'mm
    Public Property Bg As Double = 0.0               'Tm
    Public Property BL As Double = 0.0               'Tm
    ''' <summary>
    ''' The trailing formula is not evaluated; the property only stores whatever Double is assigned.
    ''' </summary>
    Public Property MotorEfficiency As Double = 0.0  ' (1000 / 45.2 * Bl ^ 2 * Sd / (Re + Math.Pow(Bl, 2) * Sd / Cms / Rms))

    Public Property Fs As Double = 0.0               'Hz
    ''' <summary>
    ''' This is kept as its own value rather than derived from Qes and Qms, so the three agree only
    ''' if they are assigned together.
    ''' </summary>
    Public Property Qts As Double = 0.0              'total Q
    Public Property Qes As Double = 0.0              'electric Q
    Public Property Qms As Double = 0.0              'mechanical Q
    Public Property Vas As Double = 0.0              'volume of air
    Public Property Mms As Double = 0.0              'kg
    Public Property Efficiency As Double = 0.0       'percent
    Public Property Sensitivity As Double = 0.0      'db
    Public Property Rms As Double = 0.0
    Public Property AirLoadMass As Double = 0.0      'kg
    ''' <summary>
    ''' This is separate from Mms and AirLoadMass, and nothing sums them, so each must be assigned
    ''' on its own.
    ''' </summary>
    Public Property TotalMovingMass As Double = 0.0  'kg
    Public Property EBP As Double = 0.0
    Public Property PowerHandling As Double = 0.0    'W


End Class
End Namespace
