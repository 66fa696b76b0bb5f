Imports System.Windows

Partial Public Class DataManagerWindow
    Inherits Window

    ''' <summary>
    ''' Walks up the visual tree from child and returns the first ancestor of type T, or Nothing
    ''' when there is none (or child is Nothing).
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim current = child
        While current IsNot Nothing
            Dim match = TryCast(current, T)
            If match IsNot Nothing Then Return match
            ' A click on text can come from a content element (a Run), which has only a logical parent.
            current = If(TypeOf current Is System.Windows.Media.Visual,
                         System.Windows.Media.VisualTreeHelper.GetParent(current),
                         LogicalTreeHelper.GetParent(current))
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the visual tree below parent, depth first, and returns the first descendant of
    ''' type T, or Nothing when there is none.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        For i = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = System.Windows.Media.VisualTreeHelper.GetChild(parent, i)
            Dim match = If(TryCast(child, T), FindVisualChild(Of T)(child))
            If match IsNot Nothing Then Return match
        Next
        Return Nothing
    End Function

End Class
