Namespace Models
''' <summary>
''' Represents a front plate type in the joule heating module
''' Includes physical dimensions and thermal material properties for simulation
''' </summary>
Public Class FrontPlate
    Public Property Id As Integer
    Public Property SupplierId As Integer = 1  ' Default supplier ID = 1

    ' Organization
    Public Property CategoryName As String = "Standard"
    Public Property UnitSystem As String = "Metric"
    Public Property SortOrder As Integer = 0

    ' Physical dimensions
    Public Property PartNumber As String             ' SKU/Part Number (e.g., "FP-100")
    Public Property OuterDiameter As Double          ' OD in mm (Y)
    Public Property Thickness As Double              ' Plate thickness in mm (Z)
    Public Property InnerDiameter As Double          ' ID in mm (X) - typically 0 for solid plates

    ' Material and calculated properties (for display)
    Public Property MaterialId As Integer?           ' Optional reference to FormerMaterial
    ''' <summary>
    ''' Nullable and never filled in by this class, so Nothing means no weight has been stored;
    ''' MaterialId is likewise Nothing when no material is linked.
    ''' </summary>
    Public Property Weight As Double?                ' Calculated weight in grams

    ' Metadata
    Public Property Notes As String
    ''' <summary>
    ''' ShowInGui and IsActive are separate flags, and both start True for new instances.
    ''' </summary>
    Public Property ShowInGui As Boolean = True
    Public Property IsActive As Boolean = True
    ''' <summary>
    ''' Both timestamps take the local clock time when the instance is constructed, so a loader must
    ''' overwrite them to keep the stored values.
    ''' </summary>
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Returns the part number as the display name
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' PartNumber has no default, so this is Nothing until a part number is assigned.
            Return PartNumber
        End Get
    End Property
End Class
End Namespace
