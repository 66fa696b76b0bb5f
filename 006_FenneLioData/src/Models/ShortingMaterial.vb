Namespace Models
''' <summary>
''' A shorting-ring material (ShortingMaterials table): conductivity in MS/m, density in kg/m3.
''' </summary>
Public Class ShortingMaterial
    Public Property Id As Integer
    Public Property Name As String
    Public Property Conductivity_MSm As Double
    Public Property Density_kgm3 As Double
    Public Property Provenance As String
    Public Property Notes As String
    Public Property SortOrder As Integer = 0
    Public Property ShowInGui As Boolean = True
    Public Property IsActive As Boolean = True
End Class
End Namespace
