Imports ZenbeDor.Calculations
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports MenuItem = System.Windows.Controls.MenuItem
Imports MessageBox = System.Windows.MessageBox
Imports Panel = System.Windows.Controls.Panel


Partial Public Class MainWindow
    Inherits Window

End Class

''' <summary>
''' A plain data holder: every property stays publicly settable after construction, and no argument
''' is checked, so null or empty strings are stored as given.
''' </summary>
Public Class SpecRowDef
    Public Property Group As SpecGroup
    Public Property Key As String
    Public Property SymLPM As String
    Public Property SymLSI As String
    Public Property Unit As String
    Public Property Comment As String
    Public Property Op As SpecOpPoint
    Public Property Avail As SpecAvail
    Public Property Src As String

    ''' <summary>
    ''' Assigns each argument straight to its matching property; callers for ordinary rows can pass
    ''' only the first six arguments and let the three optional ones take their declared defaults.
    ''' </summary>
    Public Sub New(grp As SpecGroup, k As String, lpmSymbol As String, lsiSymbol As String, u As String, cmt As String, Optional opPoint As SpecOpPoint = SpecOpPoint.Small, Optional av As SpecAvail = SpecAvail.Always, Optional source As String = "")
        Group = grp
        Key = k
        SymLPM = lpmSymbol
        SymLSI = lsiSymbol
        Unit = u
        Comment = cmt
        Op = opPoint
        Avail = av
        Src = source
    End Sub
End Class
