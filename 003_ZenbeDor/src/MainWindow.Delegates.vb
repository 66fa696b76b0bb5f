' Delegate types named by the MainWindow pieces (their callers fix the shapes), the
' per-button closure of the Motor Test Series sweep-variable buttons, and the type of
' CYokeCampaignContext.Parameters (MainWindow.FemmLxFi.vb), which nothing reads yet.

Public Delegate Sub VoidAction()
Public Delegate Function ValueProvider(Of T)() As T
Public Delegate Sub LockedChangedAction(Of T)(value As T)
Public Delegate Sub LinkedChangedAction(Of T)(value As T)
Public Delegate Sub ModeNameAction(Of T)(value As T)
Public Delegate Sub StdFlagAction(Of T)(value As T)
Public Delegate Sub ColumnTextAction(Of T1, T2)(arg1 As T1, arg2 As T2)
Public Delegate Sub PointsAction(Of T1, T2)(arg1 As T1, arg2 As T2)
Public Delegate Function TimeFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function RadiusFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function AmountFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function EffectiveDFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function ModelFunc(Of T, TResult)(arg As T) As TResult
Public Delegate Function TextSizeFunc(Of T1, T2, TResult)(arg1 As T1, arg2 As T2) As TResult

Partial Public Class MainWindow

    Friend NotInheritable Class CaseActionClosure
        Public Owner As RunSweepHandlers
        Public CaseName As String

        Public Sub New(other As CaseActionClosure)
            If other IsNot Nothing Then
                Owner = other.Owner
                CaseName = other.CaseName
            End If
        End Sub

        Friend Sub InvokeCase(s As Object, e As RoutedEventArgs)
            Owner.SetModeName.Invoke(CaseName)
        End Sub
    End Class

    Friend NotInheritable Class ProbeParams
    End Class

End Class
