''' <summary>
''' A plain mutable holder: every setting is an auto-property with a starting value, so a new
''' instance is a complete input set without further setup. No property checks its range or its
''' relation to another, so any validation must happen in the code that reads them.
''' </summary>
Public Class SpiderParams
    Public Property ID As Double = 67
    Public Property OD As Double = 172
    Public Property N As Integer = 7
    Public Property FirstRollUp As Boolean = True
    Public Property H_outer As Double = 4
    Public Property TaperPct As Double = 0
    Public Property VariablePitch As Boolean = False
    Public Property PitchTaperPct As Double = 0
    Public Property LipWidth As Double = 5
    ''' <summary>
    ''' Selectors such as this one are bare Integer codes with no enum behind them here, so each
    ''' code's meaning is set only by the reading code.
    ''' </summary>
    Public Property NeckType As Integer = 0
    Public Property NeckAngle As Double = 75
    Public Property TroughWidth As Double = 2
    Public Property ProfileType As Integer = 2
    Public Property StraightLength As Double = 1
    Public Property ConnectorAngle As Double = 45
    Public Property LipNeckPos As Integer = 0
    Public Property CupHeight As Double = 0
    Public Property CupAngle As Double = 0
    Public Property T As Double = 0.42
    Public Property E As Double = 600
    Public Property Nu As Double = 0.3
    Public Property Eta As Double = 0.05
    Public Property SafetyPct As Double = 75
    ''' <summary>
    ''' The lead-wire selectors are plain Integer codes as well.
    ''' </summary>
    Public Property LeadInputs As Integer = 1
    Public Property LeadPlacement As Integer = 1
    Public Property LeadAttachment As Integer = 0
    Public Property LeadWireIndex As Integer = 1
    Public Property LeadResOhm_m As Double = 0.054
    Public Property LeadMass_g_m As Double = 6.5
    Public Property LeadLength_mm As Double = 60
End Class
