''' <summary>
''' A new database file built by InitializeDatabase (shipped schema plus every migration).
''' </summary>
Public Class TempDatabase
    Implements IDisposable

    Public ReadOnly Property Path As String
    Public ReadOnly Property Context As DatabaseContext

    Public Sub New()
        Path = IO.Path.Combine(IO.Path.GetTempPath(), $"fennelio-test-{Guid.NewGuid():N}", "FenneLio.db")
        Context = New DatabaseContext(Path)
        Context.InitializeDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Context.Dispose()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Try
            Directory.Delete(IO.Path.GetDirectoryName(Path), True)
        Catch
        End Try
    End Sub
End Class

Public Class DatabaseTests
    <Fact>
    Public Sub NewDatabaseReachesNewestSchemaVersion()
        Using db As New TempDatabase()
            Assert.Equal(13, db.Context.GetSchemaVersion())
            ' RunMigrations stops at its first failing step, so the last migration's work shows
            ' that every step ran: M31 fills Nu_xy of the stiff-cloth cards seeded by M13.
            Dim nu = db.Context.ExecuteScalar(Of Double)("SELECT Nu_xy FROM Materials WHERE Name = 'Cloth Heavy Stiff'")
            Assert.Equal(0.3, nu)
            ' A second run on the same file changes nothing and does not fail.
            db.Context.InitializeDatabase()
            Assert.Equal(13, db.Context.GetSchemaVersion())
        End Using
    End Sub
End Class
