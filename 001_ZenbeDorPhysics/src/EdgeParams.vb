''' <summary>
''' Edge type codes as EdgeGeometry.Calculate and EdgeKmsData.ProfileKey read them.
''' </summary>
Public Enum EdgeType
    HalfRoll = 0
    InvRoll = 1
    Cloth = 2
    Accordion = 3
    TriRadius = 4
    DoubleRoll = 5
    NRoll = 6
End Enum

''' <summary>
''' One (x, y) sample of an EdgeResult curve.
''' </summary>
Public Structure PointD
    Public Property X As Double
    Public Property Y As Double

    Public Sub New(x As Double, y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

''' <summary>
''' Input set of EdgeGeometry.Calculate. Units are mm, MPa and kg/m^3. Type holds an EdgeType code.
''' </summary>
Public Class EdgeParams
    Public Property Type As Integer = EdgeType.HalfRoll
    Public Property ID As Double
    Public Property OD As Double
    Public Property InnerLip As Double
    Public Property OuterLip As Double
    Public Property H_pp As Double
    Public Property SafetyPct As Double
    Public Property FirstRollUp As Boolean = True
    Public Property N_pleats As Integer
    Public Property PleatProfile As Integer
    Public Property R2Rad As Double
    Public Property R2Ctr As Double
    Public Property N_rolls As Integer
    Public Property NRollProfile As Integer
    Public Property CenterFlat As Double = 0.0
    Public Property T As Double
    Public Property E As Double
    Public Property Eta As Double
    Public Property Nu As Double
    Public Property Rho As Double
    Public Property MaterialCard As String = ""
    Public Property C_break_pos As Double
    Public Property C_break_neg As Double
    Public Property K2_scale As Double = 1.0
    Public Property Xmax_criterion As Double
    Public Property X_max_plot As Double = 10.0
    Public Property X_steps As Integer = 50
End Class
