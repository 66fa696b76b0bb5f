Namespace Models

    ''' <summary>
    ''' Represents a back plate configuration
    ''' </summary>
    Public Class BackPlate
        Public Property Id As Integer
        ''' <summary>
        ''' A new back plate starts with SupplierId 1, category "Standard", unit system "Metric" and
        ''' SortOrder 0 unless these are overwritten.
        ''' </summary>
        Public Property SupplierId As Integer = 1
        Public Property CategoryName As String = "Standard"
        Public Property UnitSystem As String = "Metric"
        Public Property SortOrder As Integer = 0

        ' Part information
        Public Property PartNumber As String

        ' Geometry (in mm for Metric, display in mm for Imperial - no conversion)
        Public Property OuterDiameter As Double
        Public Property Thickness As Double
        ''' <summary>
        ''' These four measures are nullable, so Nothing marks a value that was not given, while
        ''' OuterDiameter and Thickness always hold a number, 0 by default.
        ''' </summary>
        Public Property PoleOD As Double?
        Public Property VentHoleID As Double?
        Public Property PoleHeight As Double?
        Public Property BumpDepth As Double?

        ' Material
        Public Property MaterialId As Integer?

        ' Weight (calculated or manual)
        Public Property Weight As Double?

        ' Additional
        Public Property Notes As String

        ' Visibility
        Public Property ShowInGui As Boolean = True

        ' Status
        Public Property IsActive As Boolean = True

        ' Audit
        Public Property CreatedDate As DateTime = DateTime.Now
        ''' <summary>
        ''' Both audit dates take the local time at construction, so a fresh object has them nearly
        ''' equal; nothing in this class updates ModifiedDate on later changes.
        ''' </summary>
        Public Property ModifiedDate As DateTime = DateTime.Now

        ' Computed property for display
        Public ReadOnly Property DisplayName As String
            Get
                ' Returns Nothing while PartNumber has not been set.
                Return PartNumber
            End Get
        End Property
    End Class

End Namespace
