Namespace Models
''' <summary>
''' Represents an individual wire type with specifications
''' </summary>
Public Class WireType
    ''' <summary>
    ''' Primary key
    ''' </summary>
    Public Property Id As Integer

    ''' <summary>
    ''' Foreign key to suppliers table
    ''' </summary>
    Public Property SupplierId As Integer = 1

    ''' <summary>
    ''' Wire category (e.g., "Round Copper", "Foil", "Litz")
    ''' </summary>
    Public Property CategoryName As String = "Round Copper"

    ''' <summary>
    ''' Unit system: "Metric" or "AWG"
    ''' </summary>
    Public Property UnitSystem As String = "Metric"

    ''' <summary>
    ''' Sort order within category
    ''' </summary>
    Public Property SortOrder As Integer = 0

    ''' <summary>
    ''' Internal wire size index for lookup
    ''' </summary>
    Public Property SizeIndex As Integer

    ''' <summary>
    ''' Bare wire diameter in mm
    ''' </summary>
    Public Property Diameter As Double

    ''' <summary>
    ''' Resistance in ?/m
    ''' </summary>
    Public Property Resistance As Double

    ''' <summary>
    ''' Weight in kg/m
    ''' </summary>
    Public Property Weight As Double

    ''' <summary>
    ''' Outer diameter in mm (for insulated wire)
    ''' </summary>
    Public Property OuterDiameter As Nullable(Of Double)

    ''' <summary>
    ''' Whether to include in program lists
    ''' </summary>
    Public Property IncludeInProgram As Boolean = False

    ''' <summary>
    ''' Additional notes
    ''' </summary>
    Public Property Notes As String

    ''' <summary>
    ''' Whether this wire type is active
    ''' </summary>
    Public Property IsActive As Boolean = True

    ''' <summary>
    ''' Both stamps take the local clock time when the object is constructed; each is read
    ''' separately, so they can differ by a few ticks, and nothing in this class updates
    ''' ModifiedDate afterwards.
    ''' </summary>
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Navigation property to parent supplier
    ''' </summary>
    Public Property Supplier As Supplier

    ''' <summary>
    ''' Gets display name for this wire type
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' The comparison is exact, so any other UnitSystem value, including Nothing or a
            ' different spelling, takes the millimetre label.
            If UnitSystem = "AWG" Then
                ' In this branch Diameter is rounded to a whole number, for example 24.0 gives
                ' "AWG 24" and 23.6 also gives "AWG 24".
                Return $"AWG {Diameter:F0}"
            Else
                ' Two decimals in the current culture's number format, for example 0.5 gives "0.50
                ' mm".
                Return $"{Diameter:F2} mm"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets resistance for a given length in meters
    ''' </summary>
    Public Function GetResistance(lengthMeters As Double) As Double
        ' The stored Resistance is scaled by the length divided by 1000, for example Resistance
        ' 2.0 and 500 m give 2.0 × 0.5 = 1.0; a zero length returns zero and a negative length
        ' returns a negative value.
        Return Resistance * (lengthMeters / 1000.0)
    End Function

    ''' <summary>
    ''' Gets weight for a given length in meters
    ''' </summary>
    Public Function GetWeight(lengthMeters As Double) As Double
        ' Same scaling as GetResistance applied to Weight, for example Weight 0.2 and 250 m give
        ' 0.2 × 0.25 = 0.05.
        Return Weight * (lengthMeters / 1000.0)
    End Function
End Class
End Namespace
