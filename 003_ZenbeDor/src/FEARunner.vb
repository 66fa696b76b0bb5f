Imports ZenbeDor.Physics

''' <summary>
''' The context of one finite-element run: the spider control that started it, the parameter set
''' and result it ran on, and the displacement it was solved at.
''' </summary>
Public NotInheritable Class DesignContext
    Public ReadOnly Owner As SpiderDesignControl
    Public ReadOnly Params As SpiderParams
    Public ReadOnly Result As SpiderResult
    Public ReadOnly Displacement As Double

    Public Sub New(owner As SpiderDesignControl, p As SpiderParams, r As SpiderResult, disp As Double)
        Me.Owner = owner : Params = p : Result = r : Displacement = disp
    End Sub
End Class

''' <summary>
''' Runs the spider's finite-element solver (FEASolver) over a displacement sweep or at one
''' displacement, for SpiderDesignControl's FEA mode.
''' </summary>
Public Module FEARunner

    ''' <summary>The sweep displacements: 2·halfSteps + 1 evenly spaced values from −range to +range.</summary>
    Public Function SweepDisp(p As SpiderParams, r As SpiderResult, range As Double, halfSteps As Integer) As Double()
        Dim n As Integer = Math.Max(1, halfSteps)
        Dim d(2 * n) As Double
        For i As Integer = -n To n
            d(i + n) = range * i / n
        Next
        Return d
    End Function

    ''' <summary>
    ''' Solves every displacement of dList. The frames become the animation cache; the reaction
    ''' stiffness of each frame becomes the Kms curve. Both are valid only when every frame solved.
    ''' </summary>
    Public Function RunFEACurveWithAnim(p As SpiderParams, r As SpiderResult, dList As Double(),
                                        ByRef animCache As FEAAnimCache, ByRef kmsCurveValid As Boolean) As FEAKmsCurve
        Dim n As Integer = dList.Length
        Dim frames(n - 1) As FEAResult
        Dim kms(n - 1) As Double
        Dim err As String = ""
        For i As Integer = 0 To n - 1
            frames(i) = FEASolver.Solve(p, r, dList(i))
            kms(i) = frames(i).Kms_FEA
            If Not frames(i).Valid AndAlso err = "" Then
                err = If(frames(i).ErrorMessage <> "", frames(i).ErrorMessage, $"no solution at x = {dList(i):F2} mm")
            End If
        Next
        kmsCurveValid = (n > 0 AndAlso err = "")
        animCache = New FEAAnimCache() With {.Valid = kmsCurveValid, .X = dList, .Frames = frames, .Count = n}
        Return New FEAKmsCurve() With {.Valid = kmsCurveValid, .ErrorMessage = err, .X = dList, .Kms = kms,
                                      .Count = n, .AnimCache = animCache}
    End Function

    ''' <summary>
    ''' Solves the one displacement of ctx in the background and hands the outcome back to the
    ''' owning control on its UI thread through a FeaCompletion.
    ''' </summary>
    Public Sub SolveFrame(ctx As DesignContext)
        Task.Run(Sub()
                     Dim c As New SpiderDesignControl.FeaCompletion() With {.Context = ctx}
                     Try
                         c.FeaResult = FEASolver.Solve(ctx.Params, ctx.Result, ctx.Displacement)
                         If Not c.FeaResult.Valid Then
                             c.StatusMessage = If(c.FeaResult.ErrorMessage <> "", c.FeaResult.ErrorMessage, "FEA: no solution")
                         End If
                     Catch ex As Exception
                         c.StatusMessage = "FEA failed: " & ex.Message
                     End Try
                     ctx.Owner.Dispatcher.Invoke(AddressOf c.OnFeaCompleted)
                 End Sub)
    End Sub

End Module
