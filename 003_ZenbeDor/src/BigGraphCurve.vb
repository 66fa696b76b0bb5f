''' <summary>
''' One cached pass curve held in the application-wide multi-slot
''' comparison set (linked to <see cref="BigGraphWindow"/>). Each loaded
''' or saved design owns a slot; the big graph overlays every visible
''' slot. The arrays are independent copies, so later edits to the
''' owning design never reach into the big graph's data set.
''' </summary>
Public Class BigGraphCurve
    ''' <summary>
    ''' Slot number of the pass file that owns this curve.
    ''' </summary>
    Public SlotN As Integer    ' owning pass file slot number
    Public Name As String = ""
    Public Frq As Double()
    Public Spl As Double()
    Public Imp As Double()
    Public Third As Double()   ' third graph, as ThirdMode tells; null = not current
    ''' <summary>
    ''' Tells which of the three quantities the values in Third hold.
    ''' </summary>
    Public ThirdMode As Integer = 0  ' 0=Power(1K W), 1=Excursion (mm), 2=Res.vel. (m/s)
    ''' <summary>
    ''' Clearing this drops the curve from the overlay while keeping its arrays cached.
    ''' </summary>
    Public Visible As Boolean = True
End Class
