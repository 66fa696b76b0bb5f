Namespace Models
''' <summary>
''' A supplier of parts and materials (Suppliers table). Supplier 1 is the default one.
''' </summary>
Public Class Supplier
    Public Property Id As Integer
    Public Property Name As String
    Public Property ShortName As String
    Public Property ContactName As String
    Public Property Email As String
    Public Property Phone As String
    Public Property Website As String
    Public Property Address As String
    Public Property Country As String
    Public Property Notes As String
    Public Property IsActive As Boolean = True
    Public Property SortOrder As Integer = 0
    Public Property CreatedDate As DateTime = DateTime.Now
    Public Property ModifiedDate As DateTime = DateTime.Now

    ''' <summary>
    ''' The supplier combo box lists suppliers without a DisplayMemberPath, so it shows this name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
