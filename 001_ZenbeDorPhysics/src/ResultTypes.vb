Imports System.Collections.Generic

''' <summary>
''' Holds one record per load step. Its two array properties have no initializer, so they stay
''' Nothing until assigned and must be checked before indexing.
''' </summary>
Public Class AutoRow
    Public Property Step_ As Integer
    Public Property Time_frac As Double
    Public Property X_applied_mm As Double
    Public Property F_reaction_N As Double
    Public Property Kms_N_per_mm As Double
    Public Property Z_rolls As Double()
    Public Property Ratio_rolls As Double()
    Public Property vonMises_max_MPa As Double
    Public Property R_at_max_mm As Double
    Public Property Z_at_max_mm As Double
End Class

Public Class ProfileNodeRow
    Public Property R_undef_mm As Double
    Public Property Z_undef_mm As Double
    Public Property Stress_undef As Double

    ''' <summary>
    ''' These arrays also have no initializer and stay Nothing until filled, unlike the undeformed
    ''' scalar values above, which default to zero.
    ''' </summary>
    Public Property R_at As Double()
    Public Property Z_at As Double()
    Public Property Stress_at As Double()
End Class

Public Class ProfileTableData
    Public Property Levels_mm As Double()
    ''' <summary>
    ''' Each new instance gets its own empty Nodes list, so rows can be added at once; Levels_mm
    ''' starts as Nothing.
    ''' </summary>
    Public Property Nodes As New List(Of ProfileNodeRow)
End Class

Public Class ResultMeta
    Public Property ID As Double
    Public Property OD As Double
    Public Property N As Integer
    Public Property H_pp As Double
    Public Property T As Double
    Public Property E As Double
    Public Property Nu As Double
    Public Property Profile As Integer
    Public Property Angle As Double
    ''' <summary>
    ''' Material is the only property with a default value; every numeric property starts at zero.
    ''' </summary>
    Public Property Material As String = "Cloth_A_PolyCotton"

    Public Property TaperPct As Double
    Public Property PitchPct As Double
End Class
