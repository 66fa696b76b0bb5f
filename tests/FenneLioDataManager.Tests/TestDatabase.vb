Imports FenneLio.Data.Data
Imports Microsoft.Data.Sqlite

''' <summary>
''' A database file in the temp folder, made the way File > New Database makes one: a path that
''' does not exist yet, so OpenDatabase runs InitializeDatabase (006's shipped schema, then the
''' migrations).
''' </summary>
Public NotInheritable Class TestDatabase
    Implements IDisposable

    Public ReadOnly Property FilePath As String = Path.Combine(Path.GetTempPath(), $"dm-test-{Guid.NewGuid():N}.db")
    Public ReadOnly Property Context As DatabaseContext

    Public Sub New()
        Context = New DatabaseContext(FilePath)
        Context.InitializeDatabase()
    End Sub

    ''' <summary>The supplier LoadSuppliers selects first, or 1 when there is none.</summary>
    Public Function FirstSupplierId() As Integer
        Dim suppliers = New FenneLio.Data.Repositories.SupplierRepository(Context).GetAll()
        Return If(suppliers.Count > 0, suppliers(0).Id, 1)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Context.Dispose()
        SqliteConnection.ClearAllPools()
        File.Delete(FilePath)
    End Sub

End Class
