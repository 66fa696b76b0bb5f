' Holds one supplier's spider as a plain property bag with no logic; unlike a magnet ring, every
' physical value here may be missing.
Namespace Models
''' <summary>
''' A spider (damper) offered by a supplier (Spiders table); dimensions may be unknown.
''' </summary>
Public Class Spider
    Public Property Id As Integer
    ''' <summary>
    ''' A new spider points at supplier 1 and counts as metric until a caller sets otherwise.
    ''' </summary>
    Public Property SupplierId As Integer = 1
    Public Property CategoryName As String
    Public Property UnitSystem As String = "Metric"
    Public Property SortOrder As Integer = 0
    Public Property PartNumber As String
    ''' <summary>
    ''' Any of the three dimensions can stay unset, so readers must handle Nothing before using
    ''' them.
    ''' </summary>
    Public Property OuterDiameter As Double?
    Public Property InnerDiameter As Double?
    Public Property Height As Double?
    ''' <summary>
    ''' Compliance and Mass are optional as well, so a row can name a part with no measured values.
    ''' </summary>
    Public Property Compliance As Double?
    Public Property Mass As Double?
    Public Property MaterialType As String
    Public Property Notes As String
    Public Property IsActive As Boolean = True
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now
End Class
End Namespace
