Namespace Calculations

    ''' <summary>
    ''' Plain result holder: numeric fields start at zero and Curve starts as an empty list, so
    ''' points can be added without a null check.
    ''' </summary>
    Public Class LiModelResult
        Public Success As Boolean = False
        Public ErrorMessage As String = ""
        Public Topology As String = ""
        Public ModelForm As String = ""
        Public L0_mH As Double = 0.0
        Public NI95_At As Double = 0.0
        Public I95_A As Double = 0.0
        Public ValidityNI_At As Double = 0.0
        Public Clamped As Boolean = False
        Public Curve As New List(Of LiCurvePoint)
    End Class

    ''' <summary>
    ''' One curve sample; the fields have no initializers and so start at zero.
    ''' </summary>
    Public Class LiCurvePoint
        Public NIAid_At As Double
        Public ICoil_A As Double
        Public L_mH As Double
    End Class

End Namespace
