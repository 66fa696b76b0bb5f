Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ''' <summary>
    ''' Handlers receive a status message string as their only argument.
    ''' </summary>
    Delegate Sub StatusChangedEventHandler(ByVal msg As String)

    ''' <summary>
    ''' Both link delegates share one shape, passing the new linked state as a Boolean.
    ''' </summary>
    Delegate Sub LinkDesignChangedEventHandler(ByVal linked As Boolean)
    Delegate Sub LinkSpiderChangedEventHandler(ByVal linked As Boolean)

    ''' <summary>
    ''' Handlers receive an EdgeFeedData instance as their only argument.
    ''' </summary>
    Delegate Sub DesignComputedEventHandler(ByVal feed As EdgeFeedData)
End Class
