Partial Public Class BigGraphCurve
    Public SlotN As Integer
    Public Name As String
    Public SplFile As String
    Public Visible As Boolean
    Public ThirdMode As Integer  ' 0=Power(1K W), 1=Excursion (mm), 2=Res.vel. (m/s)
    ''' <summary>
    ''' Shares its index with Spl, Imp and Third, so every plotted series reads Frq(i) at each index
    ''' it draws.
    ''' </summary>
    Public Frq() As Double
    Public Spl() As Double
    Public Imp() As Double
    Public Third() As Double
End Class
