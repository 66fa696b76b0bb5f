Imports System.IO
Imports System.Text.Json

Namespace FileIO
''' <summary>
''' One design tab as a *.FenneLioDesign file: the design name and the text of each input control,
''' grouped by page section. Written as indented JSON; key order follows the key lists below, so a
''' load applies the geometry selectors before the dimensions that depend on them.
''' </summary>
Public Class FenneLioDesignFile

    Public Shared ReadOnly MotorFieldKeys As String() = {
        "MotorGeometry", "CupConfiguration", "MetalMaterial", "MagnetType",
        "FPOD", "FPTH", "FPID", "MGOD", "MGTH", "MGID", "BPOD", "BPTH", "BPBD",
        "CyokeID", "WallTH", "WasherID", "WasherTH", "WasherOD",
        "PVDIA", "PVNUM", "PPOD", "TPSD", "PPEX", "VHID", "BgAdjust", "Offset",
        "IndCap_Present", "IndCap_Thickness", "IndCap_Height",
        "IndMagRing_Present", "IndMagRing_Material", "IndMagRing_Thickness",
        "IndTPoleRing_Present", "IndTPoleRing_Material", "IndTPoleRing_Thickness"}

    Public Shared ReadOnly VoiceCoilFieldKeys As String() = {
        "Coil_Layer", "VCID", "FormerPartNumber", "FormerHgt", "CollarPartNumber",
        "WireType", "Enamel", "WireBuildGrade", "NestingFactor", "WireOval", "Stretch",
        "WireStepMode", "Winding_Height", "DCRdisp", "WireSize"}

    Public Shared ReadOnly ThermalFieldKeys As String() = {
        "Th_Watts", "Th_Vrms", "Th_Tamb", "Th_DCR", "Th_Alpha", "Th_KneeTmp", "Th_BasketMass"}

    Public Shared ReadOnly SoftPartsFieldKeys As String() = {
        "DeviceType", "DiaphragmMaterial", "SurroundType", "ConeSize", "Sd", "ConeFo",
        "ConeEdgeMass", "DustCapMass", "DustCapMaterial", "DiaphragmLinkDesign",
        "SpiderDeflection", "SpiderDeflMass", "SpiderLinkDesign", "MiscMass", "Qms"}

    Public Property DesignName As String = ""
    Public Property Motor As New Dictionary(Of String, String)
    Public Property VoiceCoil As New Dictionary(Of String, String)
    Public Property Thermal As New Dictionary(Of String, String)
    Public Property SoftParts As New Dictionary(Of String, String)
    Public Property Spider As New Dictionary(Of String, String)
    Public Property Diaphragm As New Dictionary(Of String, String)

    Public Sub SaveToFile(path As String)
        File.WriteAllText(path, JsonSerializer.Serialize(Me, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ''' <summary>
    ''' A missing file or malformed JSON throws; a file holding only null is refused as invalid.
    ''' </summary>
    Public Shared Function LoadFromFile(path As String) As FenneLioDesignFile
        Dim f = JsonSerializer.Deserialize(Of FenneLioDesignFile)(File.ReadAllText(path),
                    New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        If f Is Nothing Then Throw New InvalidDataException($"{IO.Path.GetFileName(path)} holds no design.")
        Return f
    End Function

End Class

''' <summary>
''' DriversState.json in a project's Drivers folder: the design files open as tabs, in tab order,
''' and the one that was active.
''' </summary>
Public Class DriversStateFile

    Public Property OpenDrivers As New List(Of String)
    Public Property ActiveDriver As String = ""

    Public Sub SaveToFile(path As String)
        File.WriteAllText(path, JsonSerializer.Serialize(Me, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ''' <summary>
    ''' A project saved without the state file gives an empty state, so the caller opens every
    ''' design file in the folder instead.
    ''' </summary>
    Public Shared Function LoadFromFile(path As String) As DriversStateFile
        If Not File.Exists(path) Then Return New DriversStateFile()
        Return If(JsonSerializer.Deserialize(Of DriversStateFile)(File.ReadAllText(path)), New DriversStateFile())
    End Function

End Class
End Namespace
