Namespace Models

    ''' <summary>
    ''' Represents a collar material configuration
    ''' </summary>
    Public Class CollarMaterial
        Public Property Id As Integer
        ''' <summary>
        ''' New collar materials default to category "FenneLio", unlike the "Standard" used by back
        ''' plates and cone sizes.
        ''' </summary>
        Public Property CategoryName As String = "FenneLio"
        Public Property UnitSystem As String = "Metric"
        Public Property SortOrder As Integer = 0
        Public Property SizeIndex As Integer
        Public Property PartNumber As String

        Public Property Thickness As Double
        ''' <summary>
        ''' CalculateWeight multiplies the wrapped area by Density alone; Thickness and
        ''' DensityVol_kgm3 take no part in it.
        ''' </summary>
        Public Property Density As Double

        Public Property MaterialType As String
        Public Property ThermalClass As String

        Public Property ElasticModulus_MPa As Double
        Public Property PoissonRatio As Double
        Public Property LossFactor As Double
        Public Property DensityVol_kgm3 As Double
        Public Property Provenance As String
        Public Property Notes As String

        Public Property ShowInGui As Boolean = True

        Public Property IsActive As Boolean = True

        Public Property CreatedDate As DateTime = DateTime.Now
        Public Property ModifiedDate As DateTime = DateTime.Now

        ' Computed property for display
        Public ReadOnly Property DisplayName As String
            Get
                Return PartNumber
            End Get
        End Property

        ' Calculate weight based on former OD and collar height
        Public Function CalculateWeight(formerODmm As Double, collarHeightMm As Double) As Double
            ' Weight = circumference * height * Density / 1e6

            If collarHeightMm <= 0 Then Return 0

            ' Circumference of the former
            Dim odCm = Math.PI * formerODmm
            ' Only the height is checked above; a zero diameter yields 0, and otherwise the
            ' diameter is used as given.
            Dim heightCm = collarHeightMm

            ' Wrapped area of the collar
            Dim volume = odCm * heightCm
            Dim weight = volume * Density
            ' Worked example: diameter 25 and height 10 give an area of about 785.4; with Density
            ' 2 that is about 1570.8, and dividing by 1,000,000 returns about 0.0015708.
            Dim weightKg = weight / 1000000.0

            ' The result grows in direct proportion to diameter, height and Density, so doubling
            ' any one of them doubles it.
            Return weightKg
        End Function

    End Class

End Namespace
