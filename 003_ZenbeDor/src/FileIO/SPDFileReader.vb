Namespace FileIO
''' <summary>
''' Reads a VB6 .SPD design into an SPDDesign for the import window. The file itself is parsed by
''' Comparison.SpdImporter, which already converts every length to mm, so a design read here is
''' metric; ConvertToMetric converts any part group still marked "(in)". An AWG wire size above 0
''' becomes its diameter in mm by the wire database's AWG rule; a size of 0 (none given) stays 0.
''' </summary>
Public Class SPDFileReader

    Private Const InToMm As Double = 25.4

    Public Shared Function ReadFile(path As String) As SPDDesign
        Dim src As Comparison.SpdDesign = Comparison.SpdImporter.Load(path)
        If Not src.IsValid Then Throw New IO.InvalidDataException(src.LoadError)
        Return New SPDDesign() With {
            .PrintTitle = src.DesignName,
            .FileName = path,
            .VCID = src.VCID,
            .WindingHeight = src.WindingHeight,
            .WireSize = If(Data.WireDatabase.IsMetricByName(src.WireFileName) OrElse src.WireAWGOrSize <= 0, src.WireAWGOrSize, Data.WireDatabase.AwgToDiamMm(src.WireAWGOrSize)),
            .WireDB = src.WireFileName,
            .FrontplateOuterDiameter = src.FPOD,
            .FrontplateThickness = src.FPTH,
            .FrontplateInnerDiameter = src.FPID,
            .MagnetOuterDiameter = src.MGOD,
            .MagnetThickness = src.MGTH,
            .MagnetInnerDiameter = src.MGID,
            .BackplateOuterDiameter = src.BPOD,
            .BackplateThickness = src.BPTH,
            .PolePieceOuterDiameter = src.PPOD,
            .PolePieceExtension = src.PPEX,
            .VentHoleDiameter = src.VHID,
            .ConeDB = src.ConeDB,
            .ConePartNumber = src.ConePartNumber,
            .ConeSize = src.ConeSize,
            .ConeSd = src.ConeSd,
            .ConeFo = src.ConeFo,
            .ConeEdgeWeight = src.ConeEdgeWeight,
            .SpiderDB = src.SpiderDB,
            .SpiderPartNumber = src.SpiderPartNumber,
            .SpiderDeflection = src.SpiderDeflection,
            .SpiderDeflectionWeight = src.SpiderDeflectionWeight,
            .MiscWeight = src.MiscWeight,
            .MagnetMaterial = src.MagnetMaterial,
            .MetalMaterial = src.SteelMaterial,
            .MotorGeometry = src.Geometry,
            .FP_Unit = "(mm)", .MG_Unit = "(mm)", .BP_Unit = "(mm)",
            .IsMetric = True
        }
    End Function

    ''' <summary>Legacy magnet name to the FenneLio database name (alias table); unknown names stay as they are.</summary>
    Public Shared Function MapMagnetMaterial(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return ""
        Dim r = Data.MagnetMaterialMapper.Lookup(name, Nothing)
        Return If(r.DatabaseName <> "", r.DatabaseName, name.Trim())
    End Function

    ''' <summary>Legacy steel name carrying an SAE/AISI grade ("1010", "SAE 1008") to the database form "1010 Steel".</summary>
    Public Shared Function MapSteelMaterial(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return ""
        Dim m = Text.RegularExpressions.Regex.Match(name, "\b(1\d{3})\b")
        If m.Success Then Return m.Groups(1).Value & " Steel"
        Return name.Trim()
    End Function

    ''' <summary>
    ''' Converts, in place, each part group whose unit is "(in)" to mm, with the same groups as the
    ''' .SPD file: front plate (with VCID, winding height and pole OD), magnet, back plate (with pole
    ''' extension and vent hole).
    ''' </summary>
    Public Shared Sub ConvertToMetric(design As SPDDesign)
        If design.FP_Unit = "(in)" Then
            design.FrontplateOuterDiameter *= InToMm
            design.FrontplateThickness *= InToMm
            design.FrontplateInnerDiameter *= InToMm
            design.VCID *= InToMm
            design.WindingHeight *= InToMm
            design.PolePieceOuterDiameter *= InToMm
            design.FP_Unit = "(mm)"
        End If
        If design.MG_Unit = "(in)" Then
            design.MagnetOuterDiameter *= InToMm
            design.MagnetThickness *= InToMm
            design.MagnetInnerDiameter *= InToMm
            design.MG_Unit = "(mm)"
        End If
        If design.BP_Unit = "(in)" Then
            design.BackplateOuterDiameter *= InToMm
            design.BackplateThickness *= InToMm
            design.PolePieceExtension *= InToMm
            design.VentHoleDiameter *= InToMm
            design.BP_Unit = "(mm)"
        End If
        design.IsMetric = True
    End Sub

End Class
End Namespace
