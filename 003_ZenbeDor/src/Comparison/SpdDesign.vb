Namespace Comparison
''' <summary>
''' Plain record filled in by SpdImporter.Load. It does no checking of its own, so every value is
''' whatever the importer parsed, or the default when the token was missing or unreadable.
''' </summary>
Public Class SpdDesign

    ' ── Design metadata ──────────────────────────────────────────────────
    Public Property DesignName     As String = ""
    ''' <summary>
    ''' The importer only ever stores one of the three listed names here; any text it does not
    ''' recognise, including an empty one, becomes "Standard".
    ''' </summary>
    Public Property Geometry       As String = "Standard"   ' Standard | CYoke | TPole

    ' ── Dimensions (converted to mm from the SPD units) ──────────────────
    Public Property VCID As Double = 0    ' Voice coil ID
    Public Property WindingHeight As Double = 0    ' Winding height
    Public Property FPOD As Double = 0    ' First pole OD
    Public Property FPTH As Double = 0    ' First pole thickness
    Public Property FPID As Double = 0    ' First pole ID
    Public Property MGOD As Double = 0    ' Magnet OD
    Public Property MGTH As Double = 0    ' Magnet thickness
    Public Property MGID As Double = 0    ' Magnet ID
    Public Property BPOD As Double = 0    ' Back plate OD
    Public Property BPTH As Double = 0    ' Back plate thickness
    Public Property PPEX As Double = 0    ' Pressplate pole extension
    Public Property VHID As Double = 0    ' Vapor hole ID
    Public Property PPOD As Double = 0    ' Pressplate OD (= VCID)
    ''' <summary>
    ''' Starts as the raw name from the file and is replaced by the database name only when the
    ''' magnet lookup returns a non-empty match.
    ''' </summary>
    Public Property MagnetMaterial   As String = ""
    Public Property SteelMaterial    As String = ""
    Public Property VB6_Bg           As Double = 0   ' target gap flux density (T) - for comparison
    Public Property VB6_BL           As Double = 0   ' actual voice coil length (mm)

    ' ── Cone and spider (soft parts) ─────────────────────────────────────
    Public Property ConeDB           As String = ""
    Public Property ConePartNumber   As String = ""
    Public Property ConeSize         As String = ""
    Public Property ConeSd           As Double = 0   ' m²
    Public Property ConeFo           As Double = 0   ' Hz
    Public Property ConeEdgeWeight   As Double = 0   ' g
    Public Property SpiderDB         As String = ""
    Public Property SpiderPartNumber As String = ""
    Public Property SpiderDeflection As Double = 0   ' mm
    Public Property SpiderDeflectionWeight As Double = 0   ' g
    Public Property MiscWeight       As Double = 0   ' g

    ' ── Wire ──────────────────────────────────────────────────────────────
    Public Property WireFileName   As String = ""   ' .wir basename (e.g. "AWG_Round")
    Public Property WireAWGOrSize  As Double = 0    ' AWG number (metric) or wire size value (Imperial)
    ''' <summary>
    ''' This and the three wire fields below stay at their defaults unless the wire lookup ran and
    ''' found an entry.
    ''' </summary>
    Public Property WireOD_mm      As Double = 0    ' resolved from database (mm), 0 if not found
    Public Property WireResOhmPerKm As Double = 0   ' Ohm/km, resolved from database
    Public Property WireIsMetric   As Boolean = False
    Public Property WireMaterial   As String = ""   ' Cu, Al, etc. from database
    Public Property WireWarning    As String = ""   ' non-empty if database lookup failed

    ' ── Magnet ────────────────────────────────────────────────────────────
    Public Property MagnetMaterialSpd  As String = ""   ' raw name from SPD
    Public Property MagnetMaterialDb   As String = ""   ' matched database name (may be "")
    Public Property MagnetMatchType    As String = ""   ' "" (exact) / "~" (fuzzy) / "!" (no match)
    Public Property MagnetWarning      As String = ""   ' non-empty if lookup failed

    ' Parse info (set by loader)
    Public Property SourceUnits    As String = "(in)"   ' "(in)" or "(mm)"
    Public Property LoadError      As String = ""
    ''' <summary>
    ''' Becomes True only when the whole parse finishes without an exception. A missing file or a
    ''' parse error leaves it False and fills LoadError instead.
    ''' </summary>
    Public Property IsValid        As Boolean = False

    ' ── Summary ───────────────────────────────────────────────────────────
    Public ReadOnly Property AllWarnings As String
        Get
            ' Wire comes before magnet. With neither warning set, the join gives an empty string,
            ' so callers can test for "" to mean no warnings.
            Dim w As New List(Of String)
            If WireWarning    <> "" Then w.Add("Wire: " & WireWarning)
            If MagnetWarning  <> "" Then w.Add("Magnet: " & MagnetWarning)
            Return String.Join(Environment.NewLine, w)
        End Get
    End Property

End Class
End Namespace
