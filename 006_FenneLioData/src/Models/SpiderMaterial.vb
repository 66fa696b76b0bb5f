Namespace Models
''' <summary>
''' A structural material for the spider designer: E in MPa (the stored E_x / 1e6), Nu (Nu_xy)
''' and the loss factor Eta (LossFactor_Eta).
''' </summary>
Public Class SpiderMaterial
    Public Property Name As String
    Public Property E As Double
    Public Property Nu As Double
    Public Property Eta As Double
End Class
End Namespace
