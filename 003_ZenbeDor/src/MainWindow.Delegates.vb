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

    ''' <summary>
    ''' The Soft Parts trigger (SetupSoftPartsCalculationTrigger): a selection change, leaving a box
    ''' or Enter runs Final_Check_Enough on its design. A selection is checked once the change has
    ''' settled, as the motor page's trigger does.
    ''' </summary>
    Friend NotInheritable Class CalcTriggerClosure
        Public Owner As MainWindow
        Public DesignData As DesignTabData

        Public Sub New(other As CalcTriggerClosure)
            If other IsNot Nothing Then
                Owner = other.Owner
                DesignData = other.DesignData
            End If
        End Sub

        Friend Sub OnDeviceSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Owner.Dispatcher.BeginInvoke(New Action(Sub() Owner.Final_Check_Enough(DesignData)),
                                         System.Windows.Threading.DispatcherPriority.Input)
        End Sub

        Friend Sub OnButtonClicked(s As Object, e As RoutedEventArgs)
            Owner.Final_Check_Enough(DesignData)
        End Sub

        Friend Sub OnMenuClicked(s As Object, e As RoutedEventArgs)
            Owner.Final_Check_Enough(DesignData)
        End Sub

        Friend Sub OnKeyPressed(s As Object, e As Input.KeyEventArgs)
            If e.Key = Input.Key.Enter Then Owner.Final_Check_Enough(DesignData)
        End Sub

        Friend Sub OnFinalCheckKey(s As Object, e As Input.KeyEventArgs)
            If e.Key = Input.Key.Enter Then Owner.Final_Check_Enough(DesignData)
        End Sub
    End Class

    ''' <summary>
    ''' The Misc. tile's Offset moves the coil in the gap: the motor calculation, which reads it,
    ''' runs again (and the final check after it).
    ''' </summary>
    Private Sub UpdateCoilHeightDueToOffset(designData As DesignTabData)
        Motor_Check_Enough(designData)
    End Sub

    ''' <summary>
    ''' The whole design again, as BgAdjust asks: the coil check (which solves the coil and runs the
    ''' motor and final checks when its inputs are complete), then the motor check.
    ''' </summary>
    Private Sub RunCalculations(designData As DesignTabData)
        Coil_Check_for_enough(designData)
        Motor_Check_Enough(designData)
    End Sub

End Class
