Namespace Models
''' <summary>
''' A surround (edge) material for the diaphragm designer: E in MPa (the stored E_x / 1e6), Nu,
''' the loss factor Eta, the density Rho and the material category.
''' </summary>
Public Class SurroundMaterial
    Public Property Name As String
    Public Property E As Double
    Public Property Nu As Double
    Public Property Eta As Double
    Public Property Rho As Double
    Public Property Category As String
End Class
End Namespace
