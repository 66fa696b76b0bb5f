Namespace Calculations.FEMM
''' <summary>
''' Pairs one position along a profile axis with its B value, as the constructor sets them.
''' </summary>
Public Class FemmProfilePoint
    Public Property Position As Double
    Public Property B As Double
    Public Sub New(pos As Double, bValue As Double)
        Me.Position = pos
        Me.B = bValue
    End Sub
End Class
End Namespace
