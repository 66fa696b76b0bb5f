Namespace Calibration

    ''' <summary>
    ''' A complete named geometry configuration used as the starting point for speaker
    ''' design or calibration. Presets bundle dimensions, materials, and winding
    ''' parameters so they can be swapped by name.
    ''' </summary>
    Public Class GeometryPreset

        ''' <summary>
        ''' Name has no default and stays Nothing until set; every library preset assigns it, and
        ''' ToString prints it first.
        ''' </summary>
        Public Property Name As String
        Public Property Description As String = ""
        ''' <summary>
        ''' Validate rejects any value other than these two strings.
        ''' </summary>
        Public Property Topology As String = "Standard"  ' "Standard" or "TPole"
        ''' <summary>
        ''' The library derives it from PPOD and rounds to two decimals, e.g. 0.85 × 40 = 34 for the
        ''' Canon-15 TPole presets.
        ''' </summary>
        Public Property TPSD As Double = 0              ' Top Pole Saturation Diameter (TPole only)

        ' --- Flux Plates ---
        Public Property FPOD As Double      ' Outer diameter
        Public Property FPID As Double      ' Inner diameter
        Public Property FPTH As Double      ' Thickness

        ' --- Magnet ---
        Public Property MGOD As Double      ' Outer diameter
        Public Property MGID As Double      ' Inner diameter
        Public Property MGTH As Double      ' Thickness
        Public Property MagnetMaterial As String = "C1"

        ' --- Back Plate ---
        Public Property BPOD As Double      ' Outer diameter
        Public Property BPTH As Double      ' Thickness
        Public Property BumpDepth As Double = 0  ' Bump boss depth

        ' --- Pole Piece ---
        Public Property PPOD As Double      ' Outer diameter
        Public Property PPEX As Double = 3  ' Extension beyond front plate face
        ''' <summary>
        ''' When non-zero, Validate requires it below PPOD and a pole wall (PPOD - VHID)/2 of at
        ''' least 2 mm.
        ''' </summary>
        Public Property VHID As Double = 0  ' Vent hole diameter (0 = no vent)

        ' --- Pressure Vents ---
        Public Property PVDIA As Double = 5  ' Pressure vent hole diameter
        ''' <summary>
        ''' Any positive count makes Validate require PVDIA &gt; 0; the default PVDIA of 5 already
        ''' meets that.
        ''' </summary>
        Public Property PVNUM As Integer = 0 ' Number of pressure vents

        ' --- Voice Coil ---
        Public Property VCID As Double      ' Former inner diameter
        Public Property VCOD As Double = 0  ' Former outer diameter

        ' --- Winding (optional defaults) ---
        Public Property WindingHeight As Double = 25
        Public Property Turns As Double = 100
        Public Property Temperature As Double = 20

        ''' <summary>
        ''' PPEX, WindingHeight and TPSD are not printed, so presets that differ only in those
        ''' fields show the same text apart from Name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{Name} [PPOD={PPOD} MGTH={MGTH} FPTH={FPTH} BPTH={BPTH} VHID={VHID} {Topology}]"
        End Function

    End Class

End Namespace
