Namespace Calculations.FEMM
''' <summary>
''' Data holder for one named term, filled from outside; numbers start at zero, IsActive at False
''' and Name empty.
''' </summary>
Public Class CYokePermeanceTerm
    Public Property Name As String = String.Empty
    Public Property IsActive As Boolean
    Public Property SampleCount As Integer
    Public Property AvgB As Double
    Public Property PeakB As Double
    Public Property ContourLength_mm As Double
    Public Property SurfaceArea_m2 As Double
    Public Property Flux As Double
    Public Property RatioToPg As Double
End Class
End Namespace
