''' <summary>
''' Plain record filled by ExcelImporter.Load; each length stays 0 and each text stays empty when
''' its keyword row is not found in the sheet.
''' </summary>
Public Class ExcelDesign
    ' Identity
    Public Property PartName As String = ""
    ''' <summary>
    ''' Kept as the raw cell text and never parsed as a date.
    ''' </summary>
    Public Property Date_ As String = ""

    ' Front Plate
    Public Property FPOD As Double = 0
    Public Property FrontPlateThickness As Double = 0
    Public Property FPID As Double = 0

    ' Magnet
    Public Property MGOD As Double = 0
    Public Property MagnetThickness As Double = 0
    Public Property MGID As Double = 0

    ' Back Plate
    Public Property BPOD As Double = 0
    Public Property BackPlateThickness As Double = 0
    Public Property PPOD As Double = 0
    ''' <summary>
    ''' Read from the "Extention Height" row by the importer.
    ''' </summary>
    Public Property PPEX As Double = 0
    Public Property VentHoleInnerDiameter As Double = 0

    ' VC Former
    Public Property VCID As Double = 0
    Public Property WindingHeight As Double = 0

    ' Wire
    Public Property WireTypeName As String = ""
    Public Property WireSize As Double = 0

    ' Former
    Public Property FormerMaterial As String = ""
    Public Property LayerType As String = ""

    ' Magnet material
    Public Property MagnetMaterialName As String = ""

    ' Field data
    Public Property MeasuredBg As Double = 0
    Public Property MeasuredBL As Double = 0

    Public Property LoadError As String = ""
    ''' <summary>
    ''' True only when both FPOD and MGOD were read as positive; otherwise LoadError explains the
    ''' failure.
    ''' </summary>
    Public Property IsValid As Boolean = False
End Class
