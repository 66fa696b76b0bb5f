Namespace Models

    ''' <summary>
    ''' Represents a cone configuration
    ''' </summary>
    Public Class Cone
        Public Property Id As Integer
        ''' <summary>
        ''' A new cone defaults to SupplierId 1, category "Paper", unit system "Metric" and
        ''' SortOrder 0.
        ''' </summary>
        Public Property SupplierId As Integer = 1
        Public Property CategoryName As String = "Paper"
        Public Property UnitSystem As String = "Metric"
        Public Property SortOrder As Integer = 0

        ' Part information
        Public Property PartNumber As String

        ' Geometry
        Public Property OuterDiameter As Double?
        ''' <summary>
        ''' All geometry values and the mass are nullable, so any of them may be Nothing when
        ''' unknown; unlike in BackPlate, even the outer diameter is optional here.
        ''' </summary>
        Public Property NeckDiameter As Double?
        Public Property Height As Double?
        Public Property Mass As Double?


        ' Material
        Public Property MaterialType As String

        ' Additional
        Public Property Notes As String

        ' Status
        Public Property IsActive As Boolean = True

        ' Audit
        Public Property CreatedDate As DateTime = DateTime.Now
        ''' <summary>
        ''' Both dates take the local time when the object is built; a Cone has no ShowInGui flag,
        ''' unlike ConeSize and BackPlate.
        ''' </summary>
        Public Property ModifiedDate As DateTime = DateTime.Now

        ' Computed property for display
        Public ReadOnly Property DisplayName As String
            Get
                ' Gives Nothing while PartNumber is unset.
                Return PartNumber
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Represents a cone material configuration
    ''' </summary>
    Public Class ConeMaterial
        ''' <summary>
        ''' ConeMaterial holds only a name, Rho and a category, with no Id, defaults, status or
        ''' audit fields, so each value stays Nothing or 0 until the caller sets it.
        ''' </summary>
        Public Property Name As String
        Public Property Rho As Double
        Public Property Category As String
    End Class

    ''' <summary>
    ''' Represents a cone size configuration
    ''' </summary>
    Public Class ConeSize
        Public Property Id As Integer
        ''' <summary>
        ''' ConeSize starts with SupplierId 1, category "Standard", unit system "Metric" and
        ''' SortOrder 0.
        ''' </summary>
        Public Property SupplierId As Integer = 1
        Public Property CategoryName As String = "Standard"
        Public Property UnitSystem As String = "Metric"
        Public Property SortOrder As Integer = 0

        ' Size information
        Public Property SizeIndex As Integer
        Public Property SizeName As String

        ' Measurements (NO conversion - stored and displayed in mm or decimal inches)
        Public Property Sd As Double
        ''' <summary>
        ''' Sd always holds a number, 0 by default, while the two diameters may be Nothing.
        ''' </summary>
        Public Property DiameterOD As Double?
        Public Property DiameterID As Double?

        ' Additional
        Public Property Notes As String

        ' Status
        Public Property IsActive As Boolean = True
        Public Property ShowInGui As Boolean = True

        ' Audit
        Public Property CreatedDate As DateTime = DateTime.Now
        Public Property ModifiedDate As DateTime = DateTime.Now

        ' Computed property for display
        Public ReadOnly Property DisplayName As String
            Get
                ' Unlike the other models, the display text comes from SizeName rather than from a
                ' part number.
                Return SizeName
            End Get
        End Property
    End Class

End Namespace
