Namespace Calculations
''' <summary>
''' Indices run contiguously from zero, so each node fits a slot in a NodeCount-length array.
''' </summary>
Public Module ThermalNodeIndex
    Public Const Coil As Integer = 0
    Public Const Former As Integer = 1
    Public Const GapAir As Integer = 2
    Public Const Magnet As Integer = 3
    Public Const Backplate As Integer = 4
    Public Const Frontplate As Integer = 5
    Public Const Basket As Integer = 6
    ''' <summary>
    ''' Must stay one above Basket.
    ''' </summary>
    Public Const NodeCount As Integer = 7
End Module
End Namespace
