Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class SpiderDesignControl
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' SpiderFeedData is a nested Public class with public fields and no checks, so any value,
    ''' including negative or NaN, is stored as given.
    ''' </summary>
    Public Class SpiderFeedData
        ''' <summary>
        ''' A new instance starts with Covered set to False and all Double fields at 0, so unset
        ''' values read as zero.
        ''' </summary>
        Public Covered As Boolean = False
        Public Xmax20 As Double
        Public KmsAvg As Double
        Public DeflectionMm As Double
        Public MassG As Double
    End Class

End Class
