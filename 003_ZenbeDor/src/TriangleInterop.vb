Public Class TriangleInterop
    ''' <summary>
    ''' Always returns the same fixed text; no check is actually run.
    ''' </summary>
    Public Shared Function SelfTest() As String
        Return "FEA disabled (stub)"
    End Function
End Class
