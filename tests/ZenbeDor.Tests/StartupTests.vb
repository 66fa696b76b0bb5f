' Creates a database in a temporary folder, then reopens it as startup does. The reopened database
' is migrated, its wire-conductor and build-grade rows are loaded into WireCalculator's shared
' name lists, and the test checks that the VCID sizes, the steel materials and the fringe profile
' readers all load from it.
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations

''' <summary>
''' What the MainWindow constructor (MainWindow.StartupAndDatabase InitializeDatabase) runs before any window exists.
''' The refusal Application.OnStartup acts on, CheckLicence("FENNELIO") without a licence file, is
''' tested in tests/GalneLia.Tests (NoLicenceFileIsRefused).
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub DatabaseLoadsAsTheMainWindowLoadsIt()
        Dim dir = Path.Combine(Path.GetTempPath(), "zd-db-" & Guid.NewGuid().ToString("N"))
        Dim dbPath = Path.Combine(dir, "Data", "FenneLio.db")
        Try
            ' The first context creates the database file and is disposed, so the second context
            ' opens an existing database, as the application does after its first run.
            Using setup As New DatabaseContext(dbPath)
                setup.InitializeDatabase()
            End Using

            Using ctx As New DatabaseContext(dbPath)
                Assert.True(ctx.DatabaseExists())
                ctx.RunMigrations()

                Dim wCondRepo As New WireConductorRepository(ctx)
                ' Each row is projected to a tuple in the field order that LoadFromDatabase takes.
                Dim conductors = wCondRepo.GetConductors().Select(
                    Function(r) (r.Name, r.Rho100_uOhm_cm, r.Density_gcm3, r.DrawA, r.DrawB)).ToList()
                Dim grades = wCondRepo.GetBuildGrades().Select(
                    Function(r) (r.GradeName, r.BuildA_um, r.BuildB_um)).ToList()
                WireCalculator.LoadFromDatabase(conductors, grades)
                Assert.NotEmpty(conductors)
                ' The calculator's names must come out in the same order as the repository rows.
                Assert.Equal(conductors.Select(Function(c) c.Name), WireCalculator.ConductorNames)
                Assert.Equal(grades.Select(Function(g) g.GradeName), WireCalculator.GradeNames)

                Assert.NotEmpty(New VCIDSizeRepository(ctx).GetForGui())
                Assert.NotEmpty(New MaterialBHRepository(ctx).GetSteelMaterialNames())

                ' Both readers are initialised against the same context, but only
                ' FringeProfileReader's status is checked for an error.
                FringeProfileReader.Initialise(ctx)
                CYokeFringeProfileReader.Initialise(ctx)
                Assert.DoesNotContain("error", FringeProfileReader.StatusMessage)
            End Using
        Finally
            ' Pooled SQLite connections can keep the database file open after Dispose, so the
            ' pools are cleared before the folder is deleted.
            Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

End Class
