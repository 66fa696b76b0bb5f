Imports System.Windows
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories

''' <summary>
''' Reverse FenneLio's connection to the master FenneLio.DB. Supplies the selectable
''' cone sizes (the included sizes from the database), the Sd for a chosen cone
''' size, and preference values.
''' Degrades gracefully to a built-in cone list when the DB can't be found, so
''' Reverse FenneLio still runs standalone.
''' </summary>
Public Class ReverseDB

    ''' <summary>
    ''' Last of the three locations FindDatabasePath checks, after the Data subfolder and the
    ''' application's own folder.
    ''' </summary>
    Private Const DEV_DB_PATH As String = "C:\Projects\FenneLioSolution\Data\FenneLio.DB"

    Private _dbContext As DatabaseContext
    Private _coneSizeRepo As ConeSizeRepository
    ''' <summary>
    ''' False until Initialise has built both the context and the cone-size repository. While it
    ''' stays False, every lookup below returns its fallback.
    ''' </summary>
    Private _isConnected As Boolean = False

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    Public Sub Initialise()
        ' Any exception during setup is swallowed and leaves the object disconnected, so the tool
        ' still runs with the built-in cone list and default preferences.
        Try
            Dim dbPath = FindDatabasePath()
            If String.IsNullOrEmpty(dbPath) Then Return
            _dbContext = New DatabaseContext(dbPath)
            ' When the database does not exist, this returns before the repository is created, so
            ' IsConnected stays False even though _dbContext is assigned.
            If Not _dbContext.DatabaseExists() Then Return
            _coneSizeRepo = New ConeSizeRepository(_dbContext)
            _isConnected = True
        Catch ex As Exception
        End Try
    End Sub

    Private Function FindDatabasePath() As String
        ' Search order is BaseDirectory\Data\FenneLio.DB, then BaseDirectory\FenneLio.DB, then the fixed
        ' path. The first existing file wins, and Nothing means none was found.
        Dim appDir = AppDomain.CurrentDomain.BaseDirectory
        Dim tryPath = IO.Path.Combine(appDir, "Data", "FenneLio.DB")
        If IO.File.Exists(tryPath) Then Return tryPath
        tryPath = IO.Path.Combine(appDir, "FenneLio.DB")
        If IO.File.Exists(tryPath) Then Return tryPath
        If IO.File.Exists(DEV_DB_PATH) Then Return DEV_DB_PATH
        Return Nothing
    End Function

    ''' <summary>Size names to show in the Sd combo. Falls back to a built-in list.</summary>
    Public Function GetConeSizes() As List(Of String)
        If IsConnected AndAlso _coneSizeRepo IsNot Nothing Then
            Try
                Dim names = _coneSizeRepo.GetIncludedSizeNames()
                ' A null or empty result, or an exception from the repository, falls through to
                ' the built-in list, so the combo is never left empty.
                If names IsNot Nothing AndAlso names.Count > 0 Then Return names
            Catch
            End Try
        End If
        ' Doubled quotes escape the inch mark, so the first entry is the text 4" and matches the
        ' form NormalizeConeSize produces on import.
        Return New List(Of String) From {"4""", "5.25""", "6.5""", "8""", "10""", "12""", "15""", "18"""}
    End Function

    ''' <summary>Populate a combo with sizes, preserving any typed free text.</summary>
    Public Sub PopulateConeSizeCombo(combo As Controls.ComboBox)
        ' Captured before the items are cleared so that text the user typed is put back
        ' afterwards. Empty text is not restored.
        Dim keep As String = combo.Text
        combo.Items.Clear()
        For Each s In GetConeSizes()
            ' Each name is wrapped in a ComboBoxItem, so code reading the selection gets the item
            ' and must read its Content for the size text.
            combo.Items.Add(New Controls.ComboBoxItem With {.Content = s})
        Next
        If Not String.IsNullOrEmpty(keep) Then combo.Text = keep
    End Sub

    ''' <summary>Sd for a cone size name, or Nothing.</summary>
    Public Function GetSdForConeSize(sizeName As String) As Double?
        ' Nothing, not zero, signals no answer: disconnected, a blank name, or a repository
        ' failure.
        If Not IsConnected OrElse _coneSizeRepo Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(sizeName) Then Return Nothing
        Try
            Return _coneSizeRepo.GetSdForSizeName(sizeName)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function GetPreferenceString(key As String, defaultValue As String) As String
        If Not IsConnected OrElse _dbContext Is Nothing Then Return defaultValue
        Try
            ' A fresh repository is created on every call. Any failure returns the caller's
            ' default, as does being disconnected.
            Return (New PreferencesRepository(_dbContext)).GetValue(key, defaultValue)
        Catch
            Return defaultValue
        End Try
    End Function

End Class

''' <summary>
''' Minimal, dependency-free complex number. Division by zero yields zero.
''' </summary>
Public Structure Complex
    Public Real As Double
    Public Imaginary As Double

    Public Sub New(realPart As Double, imag As Double)
        Real = realPart
        Imaginary = imag
    End Sub

    Public Shared Function FromReal(r As Double) As Complex
        Return New Complex(r, 0)
    End Function

    Public ReadOnly Property Abs As Double
        Get
            Return Math.Sqrt(Real * Real + Imaginary * Imaginary)
        End Get
    End Property

    Public ReadOnly Property PhaseDeg As Double
        Get
            If Real = 0 AndAlso Imaginary = 0 Then Return 0
            ' Atan2 returns radians from -π to π with the correct quadrant, and the factor
            ' converts that to degrees, so the result lies between -180 and 180.
            Return Math.Atan2(Imaginary, Real) * 57.29577951308232
        End Get
    End Property

    Public Shared Operator +(a As Complex, b As Complex) As Complex
        Return New Complex(a.Real + b.Real, a.Imaginary + b.Imaginary)
    End Operator

    Public Shared Operator +(a As Complex, b As Double) As Complex
        Return New Complex(a.Real + b, a.Imaginary)
    End Operator

    Public Shared Operator +(a As Double, b As Complex) As Complex
        Return New Complex(a + b.Real, b.Imaginary)
    End Operator

    Public Shared Operator -(a As Complex, b As Complex) As Complex
        Return New Complex(a.Real - b.Real, a.Imaginary - b.Imaginary)
    End Operator

    Public Shared Operator -(a As Complex, b As Double) As Complex
        Return New Complex(a.Real - b, a.Imaginary)
    End Operator

    Public Shared Operator *(a As Complex, b As Complex) As Complex
        Return New Complex(a.Real * b.Real - a.Imaginary * b.Imaginary, a.Imaginary * b.Real + a.Real * b.Imaginary)
    End Operator

    Public Shared Operator *(a As Complex, b As Double) As Complex
        Return New Complex(a.Real * b, a.Imaginary * b)
    End Operator

    Public Shared Operator *(a As Double, b As Complex) As Complex
        Return New Complex(a * b.Real, a * b.Imaginary)
    End Operator

    Public Shared Operator /(a As Complex, b As Complex) As Complex
        ' d is the squared magnitude of the divisor, and the numerator is a times the conjugate of
        ' b. For example, (1+2i)/(3+4i) gives d = 25 and ((3+8)/25, (6-4)/25) = 0.44 + 0.08i.
        Dim d As Double = b.Real * b.Real + b.Imaginary * b.Imaginary
        ' A zero divisor returns 0 + 0i instead of infinities or NaN.
        If d = 0 Then Return New Complex(0, 0)
        Return New Complex((a.Real * b.Real + a.Imaginary * b.Imaginary) / d, (a.Imaginary * b.Real - a.Real * b.Imaginary) / d)
    End Operator

    Public Shared Operator /(a As Complex, b As Double) As Complex
        If b = 0 Then Return New Complex(0, 0)
        Return New Complex(a.Real / b, a.Imaginary / b)
    End Operator

    Public Shared Operator /(a As Double, b As Complex) As Complex
        ' Routed through complex division, so a zero complex divisor also yields 0 + 0i.
        Return FromReal(a) / b
    End Operator

    Public Shared Operator -(a As Complex) As Complex
        Return New Complex(-a.Real, -a.Imaginary)
    End Operator
End Structure
