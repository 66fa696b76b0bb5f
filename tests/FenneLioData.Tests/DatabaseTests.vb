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
            ' A second InitializeDatabase on the same file (the schema script, then the migrations
            ' each open in 003 and 004 runs) changes no table's row count.
            Dim tables As New List(Of String)
            Using r = db.Context.ExecuteReader("SELECT name FROM sqlite_master WHERE type = 'table'")
                While r.Read() : tables.Add(r.GetString(0)) : End While
            End Using
            Dim rowCounts = Function() tables.Select(Function(t) t & " " & db.Context.ExecuteScalar(Of Long)("SELECT COUNT(*) FROM [" & t & "]")).ToList()
            Dim before = rowCounts()
            db.Context.InitializeDatabase()
            Assert.Equal(before, rowCounts())
            Assert.Equal(13, db.Context.GetSchemaVersion())
        End Using
    End Sub

    <Fact>
    Public Sub RerunMigrationsKeepLegacyRowsAndBindings()
        Using db As New TempDatabase()
            Dim ctx = db.Context
            ' A legacy curve table that still holds rows survives Migration 11.
            ctx.ExecuteNonQuery("CREATE TABLE BHCurves (X REAL)")
            ctx.ExecuteNonQuery("INSERT INTO BHCurves VALUES (1.5)")
            ' Cone bindings without DustCap ones: Migration 23 seeds DustCap copies once, and a
            ' later start does not rename those copies to Dome.
            ctx.ExecuteNonQuery("DELETE FROM ApplicationBindings WHERE Application IN ('Dome', 'DustCap')")
            ctx.RunMigrations()
            ctx.RunMigrations()
            Assert.Equal(1L, ctx.ExecuteScalar(Of Long)("SELECT COUNT(*) FROM BHCurves"))
            Assert.Equal(0L, ctx.ExecuteScalar(Of Long)("SELECT COUNT(*) FROM ApplicationBindings WHERE Application = 'Dome'"))
        End Using
    End Sub
End Class

Public Class ProgramLoadTests
    ''' <summary>
    ''' The lists the main program fills from a new database when it loads (MainWindow.StartupAndDatabase, the
    ''' diaphragm and spider pages) all have entries.
    ''' </summary>
    <Fact>
    Public Sub NewDatabaseFillsEveryListTheProgramsRead()
        Using db As New TempDatabase()
            Dim ctx = db.Context
            Assert.Equal({"Aluminium 1350", "Copper ETP"}, New WireTypeRepository(ctx).GetIncludedCategoryNames())
            Assert.NotEmpty(New VCIDSizeRepository(ctx).GetForGui())
            Assert.NotEmpty(New FormerMaterialRepository(ctx).GetDefaultCategoryItems())
            Assert.NotEmpty(New CollarMaterialRepository(ctx).GetForGui())
            Assert.NotEmpty(New ShortingMaterialRepository(ctx).GetNamesForGui())
            Dim bh As New MaterialBHRepository(ctx)
            ' The magnets and steels 003's code names (canon, C-yoke default, calibration presets).
            Assert.Equal({"C1", "C8", "NdFeB N35", "Y35"}, bh.GetMagnetMaterialNames())
            Assert.Equal({"1006 Steel", "Vanadium Permedur"}, bh.GetSteelMaterialNames())
            Assert.NotEmpty(bh.GetSteelMaterialByName("1006 Steel").BHPoints)
            Assert.NotEmpty(bh.GetSteelMaterialByName("Vanadium Permedur").BHPoints)
            Assert.NotEmpty(New ConeSizeRepository(ctx).GetIncludedSizeNames())
            Assert.Equal(0.39, New MagnetMaterialRepository(ctx).GetByName("C8").Br)
            Assert.NotEmpty(New FrontPlateRepository(ctx).GetUniqueOuterDiameters())
            Assert.NotEmpty(New BackPlateRepository(ctx).GetUniqueOuterDiameters())
            Assert.NotEmpty(New MagnetPartRepository(ctx).GetUniqueOuterDiameters())
            Assert.NotEmpty(New LeadWireMaterialRepository(ctx).GetNames())
            Dim wires As New WireConductorRepository(ctx)
            ' 003's Wire Type starts at the first conductor and lists that category's sizes.
            Assert.NotEmpty(New WireTypeRepository(ctx).GetDiametersByCategory(wires.GetConductors()(0).Name))
            Assert.NotEmpty(wires.GetBuildGrades())
            Assert.NotEmpty(wires.GetInsulationNames())
            Assert.NotEmpty(New LiCoefficientsRepository(ctx).GetAllCoefficients())
            Assert.Equal("Default", New SupplierRepository(ctx).GetDefault().Name)

            Dim spiderMats = New SpiderMaterialRepository(ctx).GetSpiderMaterials()
            Dim cloth = Assert.Single(spiderMats, Function(m) m.Name = "Poly-Cotton Cloth A")
            Assert.True(cloth.E > 0)
            Dim diaphragm As New DiaphragmMaterialRepository(ctx)
            Assert.Contains(diaphragm.GetSurroundMaterials(), Function(m) m.Name = "Cloth Heavy Stiff" AndAlso m.E = 200)
            Assert.Empty(diaphragm.Unroutable)
            Assert.NotEmpty(diaphragm.GetConeMaterials())
            Assert.NotEmpty(diaphragm.GetDustCapMaterials())
        End Using
    End Sub
End Class
