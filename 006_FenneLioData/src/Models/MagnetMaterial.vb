' Holds one magnet grade as a plain property bag with no logic; only the defaults set at
' construction act without a caller.
Namespace Models
''' <summary>
''' A permanent magnet grade (MagnetMaterials table). Br is the remanence as stored.
''' </summary>
Public Class MagnetMaterial
    Public Property Id As Integer
    Public Property CategoryName As String
    Public Property SortOrder As Integer = 0
    Public Property MaterialName As String
    Public Property MaterialFamily As String
    ''' <summary>
    ''' Unlike Br and BHmax, this and the other nullable values can stay unset for a grade.
    ''' </summary>
    Public Property MaxTemp As Double?
    Public Property Br As Double
    Public Property Ur_Override As Double?
    Public Property BHmax As Double
    Public Property Hc As Double?
    Public Property Density As Double?
    Public Property Notes As String
    Public Property IsActive As Boolean = True
    ''' <summary>
    ''' Both dates take the moment the object is built, not any stored value, until a caller sets
    ''' them.
    ''' </summary>
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now
End Class
End Namespace
