Imports ZenbeDor.Physics

''' <summary>
''' Every entry point ignores its arguments and returns a newly constructed result object.
''' </summary>
Public Class FEASolver
    Public Shared Function Solve(p As SpiderParams, r As SpiderResult, disp As Double) As FEAResult
        Return New FEAResult()
    End Function

    ''' <summary>
    ''' xMax and steps never shape the returned curve.
    ''' </summary>
    Public Shared Function SolveKmsCurve(p As SpiderParams, r As SpiderResult,
                                         xMax As Double, steps As Integer) As FEAKmsCurve
        Return New FEAKmsCurve()
    End Function
End Class
