Namespace Models
''' <summary>
''' Represents a VCID outer diameter size option
''' </summary>
Public Class VCIDSize
    ''' <summary>
    ''' Defaults give a new size supplier 1, the Standard category, the Metric system and sort
    ''' position 0 until they are set.
    ''' </summary>
    Public Property Id As Integer
    Public Property SupplierId As Integer = 1
    Public Property CategoryName As String = "Standard"
    Public Property UnitSystem As String = "Metric"
    Public Property SortOrder As Integer = 0

    ''' <summary>
    ''' Size index value (internal lookup)
    ''' </summary>
    Public Property SizeIndex As Integer

    ''' <summary>
    ''' Diameter in mm
    ''' </summary>
    Public Property Diameter As Double

    ''' <summary>
    ''' Manufacturer description/name
    ''' </summary>
    Public Property Description As String

    ''' <summary>
    ''' Whether to show in GUI
    ''' </summary>
    Public Property ShowInGui As Boolean = True

    ''' <summary>
    ''' Whether this size is active
    ''' </summary>
    Public Property IsActive As Boolean = True

    ''' <summary>
    ''' Both stamps take the local clock time at construction, and this class never changes them
    ''' afterwards.
    ''' </summary>
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Navigation property
    ''' </summary>
    Public Property Supplier As Supplier

    ''' <summary>
    ''' Gets display name
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Nothing and an empty Description are treated alike, while a description of only
            ' spaces still takes the first branch.
            If Not String.IsNullOrEmpty(Description) Then
                ' For example, Diameter 12.5 with Description "Std" gives "12.50 - Std".
                Return $"{Diameter:F2} - {Description}"
            Else
                ' Diameter alone with two decimals, for example 12.5 gives "12.50".
                Return $"{Diameter:F2}"
            End If
        End Get
    End Property
End Class
End Namespace
