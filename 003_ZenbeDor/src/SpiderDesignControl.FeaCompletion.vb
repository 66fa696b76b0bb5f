Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports FenneLio
Imports ZenbeDor.Physics


Partial Public Class SpiderDesignControl
    Inherits UserControl

    ''' <summary>
    ''' Hands a finished finite-element run back to its owning control: fields hold an error
    ''' message, the result and the context of the run, and OnFeaCompleted applies them. A non-empty
    ''' message is shown in dark red and the result is discarded; otherwise the result is stored,
    ''' the status is refreshed and the cross-section is redrawn only if the slider still matches
    ''' the run's displacement.
    ''' </summary>
    Friend NotInheritable Class FeaCompletion
        Public StatusMessage As String
        Public FeaResult As FEAResult
        Public Context As DesignContext

        Public Sub New()
        End Sub

        Friend Sub OnFeaCompleted()
            ' The busy flag is cleared before branching so that every outcome clears it, including
            ' an error with no status text block, which otherwise changes nothing.
            Context.Owner._feaBusy = False
            If StatusMessage <> "" Then
                If Context.Owner.tbFEAStatus IsNot Nothing Then
                    Context.Owner.tbFEAStatus.Text = StatusMessage
                    Context.Owner.tbFEAStatus.Foreground = New SolidColorBrush(Color.FromRgb(180, 20, 20))
                    Return
                End If
            Else
                Context.Owner._feaResult = FeaResult
                Context.Owner.UpdateFEAStatus()
                ' A slider that has moved is left alone: at 2.005 against a run at 2.0 the gap is
                ' 0.005, so it redraws, but at 2.5 it does not.
                If Math.Abs(Context.Owner.slDisplacement.Value - Context.Displacement) < 0.01 Then
                    Context.Owner.DrawDynamicCrossSection(Context.Displacement)
                End If
            End If
        End Sub
    End Class

    Public Delegate Sub DesignComputedEventHandler(feed As SpiderFeedData)
    Public Delegate Sub StatusChangedEventHandler(msg As String)

End Class
