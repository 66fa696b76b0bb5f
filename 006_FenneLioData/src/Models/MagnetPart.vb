' Holds one supplier's magnet ring size as a plain property bag with no logic; callers fill and
' read its fields.
Namespace Models
''' <summary>
''' A magnet ring size offered by a supplier (MagnetParts table).
''' </summary>
Public Class MagnetPart
    Public Property Id As Integer
    ''' <summary>
    ''' A new part points at supplier 1 until a caller sets another.
    ''' </summary>
    Public Property SupplierId As Integer = 1
    Public Property CategoryName As String
    ''' <summary>
    ''' New parts count as metric until a caller sets another unit system.
    ''' </summary>
    Public Property UnitSystem As String = "Metric"
    Public Property SortOrder As Integer = 0
    Public Property PartNumber As String
    Public Property OuterDiameter As Double
    Public Property Thickness As Double
    Public Property InnerDiameter As Double
    ''' <summary>
    ''' Weight alone may stay unset; the three ring dimensions are plain numbers and start at zero.
    ''' </summary>
    Public Property Weight As Double?
    Public Property Notes As String
    Public Property ShowInGui As Boolean = True
    Public Property IsActive As Boolean = True
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now
End Class
End Namespace
