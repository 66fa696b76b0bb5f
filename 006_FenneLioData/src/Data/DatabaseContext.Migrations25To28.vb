Imports Microsoft.Data.Sqlite

Namespace Data
    Partial Public Class DatabaseContext
        Implements IDisposable


        ''' <summary>
        ''' Merges the duplicate PEEK Film coil-former material into PEEK, renames two Former
        ''' materials to their canonical names, and seeds MaterialThickness rows for seven Former
        ''' families. All of these changes run in one transaction. The method runs only while the
        ''' PEEK Film Former binding exists, so a second run returns before it touches anything.
        ''' Every exception is caught and written to the diagnostic log, so the caller never sees a
        ''' failure.
        ''' </summary>
        Private Sub RunMigration25(
        ByVal conn As SqliteConnection)

            ' The success and failure paths both append to this one file, which migrations 26 to
            ' 28 also use. The directory is created on demand before each write.
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")

            ' Anything thrown below, including inside the transaction, lands in the outer Catch.
            ' Leaving the transaction's Using block without Commit rolls the transaction back, so
            ' a failed run changes nothing.
            Try

                ' --- Idempotency guard. Skip when the ApplicationBindings,
                '     Materials or MaterialThickness table is absent. ---
                If Not TableExists(conn, "ApplicationBindings") Then
                    ' A Return inside the Try skips the diagnostic log, so a skipped run leaves no
                    ' entry in the file.
                    Return
                End If
                If Not TableExists(conn, "Materials") Then
                    Return
                End If
                If Not TableExists(conn, "MaterialThickness") Then
                    Return
                End If

                ' Detect whether the legacy duplicate PEEK Film still exists
                ' (binding with Application = 'Former'). If not, this DB is
                ' already past this migration and there is nothing to do.
                Dim hasPeekFilm As Boolean = False
                Using cmd As SqliteCommand = conn.CreateCommand()
                    ' This count runs outside any transaction and is the real idempotency gate.
                    ' After a successful run the PEEK Film Former binding is gone, so the count is
                    ' 0.
                    cmd.CommandText = "SELECT COUNT(*) FROM ApplicationBindings b " &
                    "JOIN Materials m ON b.MaterialId = m.Id " &
                    "WHERE b.Application = 'Former' AND m.Name = 'PEEK Film'"
                    hasPeekFilm = (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
                End Using
                If Not hasPeekFilm Then
                    Return
                End If

                ' Holds one line per change actually made. The log prints these lines under its
                ' header line, and an empty list leaves only the header.
                Dim steps As New List(Of String)()

                ' One transaction covers the dedup, the renames and the fold, so a failure in any
                ' step discards all three.
                Using txn As SqliteTransaction = conn.BeginTransaction()

                    ' ---------------------------------------------------------
                    ' DEDUPLICATE: delete the PEEK Film Former binding and its
                    ' orphan provenance/material rows. Do NOT touch PEEK.
                    ' ---------------------------------------------------------
                    Dim peekFilmId As Long = -1
                    ' -1 means "not found". The later test treats only a positive Id as a real
                    ' row.
                    Dim peekFilmBindingId As Long = -1
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = txn
                        ' This is the detection join again, repeated inside the transaction to
                        ' read both the binding Id and the material Id.
                        cmd.CommandText = "SELECT b.Id, m.Id FROM ApplicationBindings b " &
                        "JOIN Materials m ON b.MaterialId = m.Id " &
                        "WHERE b.Application = 'Former' AND m.Name = 'PEEK Film'"
                        Using r As SqliteDataReader = cmd.ExecuteReader()
                            ' Only the first matching row is read. If several PEEK Film Former
                            ' bindings existed, one is removed per run, and the detection count
                            ' would trigger the migration again on the next run.
                            If r.Read() Then
                                peekFilmBindingId = r.GetInt64(0)
                                peekFilmId = r.GetInt64(1)
                            End If
                        End Using
                    End Using

                    ' If no row was read, the dedup is skipped while the renames and the fold
                    ' still run.
                    If peekFilmId > 0 Then
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' The binding is deleted first because the next two deletes test NOT
                            ' EXISTS against ApplicationBindings. While the binding is still
                            ' present, they would match nothing.
                            cmd.CommandText = "DELETE FROM ApplicationBindings WHERE Id = @b"
                            cmd.Parameters.AddWithValue("@b", peekFilmBindingId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Remove orphan provenance rows (no remaining ApplicationBindings)
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' If the PEEK Film material still has a binding under another
                            ' Application, this delete and the next one match no rows, and the
                            ' material and its provenance stay.
                            cmd.CommandText = "DELETE FROM MaterialProvenance " &
                            "WHERE MaterialId = @m " &
                            "AND NOT EXISTS (SELECT 1 FROM ApplicationBindings " &
                            "WHERE MaterialId = @m)"
                            cmd.Parameters.AddWithValue("@m", peekFilmId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Remove the orphan Materials row (no remaining bindings)
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' Provenance rows are removed before the material row, so no
                            ' provenance row is left referring to a removed Materials Id.
                            cmd.CommandText = "DELETE FROM Materials WHERE Id = @m " &
                            "AND NOT EXISTS (SELECT 1 FROM ApplicationBindings " &
                            "WHERE MaterialId = @m)"
                            cmd.Parameters.AddWithValue("@m", peekFilmId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' This step is recorded whenever a PEEK Film binding was found, even if
                        ' the material row survived because of another binding.
                        steps.Add("dedup: PEEK Film merged into PEEK")
                    End If

                    ' ---------------------------------------------------------
                    ' RENAME: Former material names to their canonical form.
                    ' Updates Materials.Name for Former bindings.
                    ' ---------------------------------------------------------
                    Dim renames As New List(Of String())()
                    ' The renames run before the fold below so that its lookups by "Kapton
                    ' (Former)" and "Nylon PA" find the renamed rows within the same transaction.
                    renames.Add(New String() {"Kapton Film (Former)", "Kapton (Former)"})
                    renames.Add(New String() {"Nylon PA Film", "Nylon PA"})
                    For Each ren As String() In renames
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' The subquery limits each rename to materials with at least one
                            ' Former binding. A material with the same name that is used only by
                            ' other applications keeps its name.
                            cmd.CommandText = "UPDATE Materials SET Name = @new " &
                            "WHERE Name = @old " &
                            "AND Id IN (SELECT MaterialId FROM ApplicationBindings " &
                            "WHERE Application = 'Former')"
                            cmd.Parameters.AddWithValue("@new", ren(1))
                            cmd.Parameters.AddWithValue("@old", ren(0))
                            ' ExecuteNonQuery returns the number of renamed rows, so a step is
                            ' logged only when the legacy name was present. A rerun logs nothing
                            ' here.
                            If cmd.ExecuteNonQuery() > 0 Then
                                steps.Add(String.Format("rename: {0} -> {1}", ren(0), ren(1)))
                            End If
                        End Using
                    Next

                    ' ---------------------------------------------------------
                    ' FOLD: 7 Former families and their thickness sets.
                    ' ---------------------------------------------------------
                    Dim formerThicknesses As New Dictionary(Of String, Double())()
                    ' Each key must equal Materials.Name as stored after the renames above. Each
                    ' array is that family's thickness set in millimetres.
                    formerThicknesses.Add("Aluminium (Former)", New Double() {0.1, 0.12, 0.13, 0.15, 0.2})
                    formerThicknesses.Add("Kapton (Former)", New Double() {0.05, 0.1, 0.13, 0.16})
                    formerThicknesses.Add("Nomex Paper", New Double() {0.13, 0.18, 0.25})
                    formerThicknesses.Add("Glass Fibre", New Double() {0.15, 0.2, 0.25})
                    formerThicknesses.Add("PEEK", New Double() {0.05, 0.1, 0.15, 0.25})
                    formerThicknesses.Add("PEI Ultem", New Double() {0.1, 0.15, 0.25})
                    formerThicknesses.Add("Nylon PA", New Double() {0.1, 0.15, 0.2})

                    Dim folded As Integer = 0
                    For Each kvp As KeyValuePair(Of String, Double()) In formerThicknesses
                        ' binding id for this Former material
                        Dim bindingId As Long = -1
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' ExecuteScalar returns the first matching binding Id, or Nothing when
                            ' the family has no Former binding. The DBNull test covers a null
                            ' value.
                            cmd.CommandText = "SELECT b.Id FROM ApplicationBindings b " &
                            "JOIN Materials m ON b.MaterialId = m.Id " &
                            "WHERE b.Application = 'Former' AND m.Name = @name"
                            cmd.Parameters.AddWithValue("@name", kvp.Key)
                            Dim bobj As Object = cmd.ExecuteScalar()
                            If bobj IsNot Nothing AndAlso Not TypeOf bobj Is DBNull Then
                                bindingId = Convert.ToInt64(bobj)
                            End If
                        End Using
                        ' A family with no Former binding in this database is skipped silently and
                        ' adds nothing to the count.
                        If bindingId < 0 Then Continue For

                        For Each th As Double In kvp.Value
                            Using cmd As SqliteCommand = conn.CreateCommand()
                                cmd.Transaction = txn
                                ' INSERT OR IGNORE skips any row that MaterialThickness's
                                ' constraints would reject, and ExecuteNonQuery then returns 0, so
                                ' folded counts only new rows. For example, PEEK has four
                                ' thicknesses; if a constraint rejects 0.1 as already present,
                                ' folded rises by 3.
                                cmd.CommandText = "INSERT OR IGNORE INTO MaterialThickness " &
                                "(BindingId, Thickness_mm, Notes) " &
                                "VALUES (@b, @t, 'Former merge (TR, 2026-07-14): folded/seeded')"
                                cmd.Parameters.AddWithValue("@b", bindingId)
                                cmd.Parameters.AddWithValue("@t", th)
                                folded += cmd.ExecuteNonQuery()
                            End Using
                        Next
                    Next
                    ' The thickness count is logged even when it is 0, unlike the rename steps.
                    steps.Add(String.Format("thickness rows added: {0}", folded))

                    ' Commit comes before logging, so a failure to write the log cannot undo the
                    ' migration.
                    txn.Commit()
                End Using

                ' This inner Try with an empty Catch keeps a log-write failure out of the outer
                ' Catch. Otherwise the outer Catch would record a FAILED entry for changes that
                ' were already committed.
                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    ' The entry uses a local-time stamp, a header line, one line per step and a
                    ' trailing blank line, which separates runs in the shared file.
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 25 applied (Former merge):{1}", DateTime.Now, Environment.NewLine) & String.Join(Environment.NewLine, steps) & Environment.NewLine & Environment.NewLine)
                Catch
                End Try

            Catch ex As Exception
                ' Only ex.Message is written, not the stack trace or any inner exception.
                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 25 FAILED: {1}{2}", DateTime.Now, ex.Message, Environment.NewLine))
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Adds a ShowInGui column to FormerMaterials and LeadWireMaterials, then seeds
        ''' FormerMaterials with one row per material family and thickness, then rewrites fixed
        ''' values on Nomex rows. The column additions run outside the transaction, so they persist
        ''' even if seeding later fails. A row is inserted only when no row with the same
        ''' MaterialType and thickness exists, so reruns add nothing new. Exceptions are logged and
        ''' not rethrown.
        ''' </summary>
        Private Sub RunMigration26(
        ByVal conn As SqliteConnection)

            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")

            Try

                ' --- Idempotency guard. FormerMaterials is required; if it
                '     is missing we simply skip (nothing to seed). ---
                If Not TableExists(conn, "FormerMaterials") Then
                    ' Without FormerMaterials nothing in this method applies, including the
                    ' LeadWireMaterials column, so the whole method returns.
                    Return
                End If

                ' --- ShowInGui flag on FormerMaterials and LeadWireMaterials.
                '     NOT NULL DEFAULT 1 matches every existing row. ---
                If Not ColumnExists(conn, "FormerMaterials", "ShowInGui") Then
                    Using cmdAlter As SqliteCommand = conn.CreateCommand()
                        ' SQLite requires a non-null default to add a NOT NULL column, and that
                        ' default fills every existing row, so every current material starts out
                        ' shown.
                        cmdAlter.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                        cmdAlter.ExecuteNonQuery()
                    End Using
                End If
                ' LeadWireMaterials is optional here. When it is absent, only FormerMaterials gets
                ' the column.
                If TableExists(conn, "LeadWireMaterials") AndAlso Not ColumnExists(conn, "LeadWireMaterials", "ShowInGui") Then
                    Using cmdAlter As SqliteCommand = conn.CreateCommand()
                        cmdAlter.CommandText = "ALTER TABLE LeadWireMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                        cmdAlter.ExecuteNonQuery()
                    End Using
                End If

                ' --- Seed FormerMaterials: one row per material family and
                '     thickness.
                '
                '     Tuple: (MaterialType, ThermalClass, ThermalCond, SpecHeat,
                '             Density_kgm3, ThermalExp, MaxTemp, ElecCond,
                '             AnodisedFlag, EModulus, Poisson, LossFactor,
                '             areal density factor, Thickness_mm[])
                '
                '     Part number: "<Type> <thickness 0.00>".
                '     Areal Density = areal density factor * Thickness. ---
                Dim specs As New List(Of Object())()
                ' Aluminum's areal factor equals its volumetric density. For example, 0.12 mm
                ' gives a Density of 2700 × 0.12 = 324. Aluminum is the only entry with
                ' AnodisedFlag 1 and a nonzero electrical conductivity.
                specs.Add(New Object() {"Aluminum", "300 C", 205.0, 900.0, 2700.0, 23.6, 300.0, 37.0, 1, 69000.0, 0.33, 0.001, 2700.0, New Double() {0.1, 0.12, 0.15, 0.2}})
                specs.Add(New Object() {"Kapton", "400 C", 0.12, 1090.0, 1420.0, 20.0, 400.0, 0.0, 0, 2500.0, 0.34, 0.02, 1420.0, New Double() {0.05, 0.1, 0.13, 0.16}})
                ' Nomex is the only family whose areal factor (756) differs from its volumetric
                ' density (800). The Nomex UPDATE after the loop applies the same pair to every
                ' Nomex row in the filtered category.
                specs.Add(New Object() {"Nomex", "220 C", 0.14, 1200.0, 800.0, 15.0, 220.0, 0.0, 0, 3000.0, 0.3, 0.02, 756.0, New Double() {0.13, 0.18, 0.25}})
                specs.Add(New Object() {"Glass Fibre", "180 C", 0.3, 1000.0, 1800.0, 10.0, 180.0, 0.0, 0, 18000.0, 0.2, 0.005, 1800.0, New Double() {0.15, 0.2, 0.25}})
                specs.Add(New Object() {"PEEK", "250 C", 0.25, 1340.0, 1320.0, 47.0, 250.0, 0.0, 0, 3700.0, 0.4, 0.005, 1320.0, New Double() {0.05, 0.1, 0.15, 0.25}})
                specs.Add(New Object() {"PEI", "170 C", 0.22, 1300.0, 1270.0, 56.0, 170.0, 0.0, 0, 2000.0, 0.4, 0.001, 1270.0, New Double() {0.1, 0.15, 0.25}})
                specs.Add(New Object() {"Nylon PA", "120 C", 0.25, 1700.0, 1140.0, 80.0, 120.0, 0.0, 0, 3000.0, 0.4, 0.02, 1140.0, New Double() {0.1, 0.15, 0.2}})

                ' sizeIdx fills both SortOrder and SizeIndex, and new rows continue after the
                ' highest existing index. For example, an existing maximum of 12 makes the first
                ' new row 13 and the second 14.
                Dim sizeIdx As Integer = 1
                ' Start after existing FenneLio Former rows to avoid (SupplierId,
                ' CategoryName, SizeIndex, PartNumber) collisions.
                Using cmdMax As SqliteCommand = conn.CreateCommand()
                    ' COALESCE turns MAX over no rows (NULL) into 0, so an empty supplier and
                    ' category starts at 1. This read runs before the transaction opens.
                    cmdMax.CommandText = "SELECT COALESCE(MAX(SizeIndex), 0) FROM FormerMaterials " &
                "WHERE SupplierId = 1 AND CategoryName = 'FenneLio'"
                    sizeIdx = Convert.ToInt32(cmdMax.ExecuteScalar()) + 1
                End Using

                Dim inserted As Integer = 0
                Using txn As SqliteTransaction = conn.BeginTransaction()
                    ' s is inferred as Object(), and each field is cast back by position. An entry
                    ' whose order differs from the tuple layout either fails a cast or writes
                    ' values into the wrong columns.
                    For Each s In specs
                        Dim matType As String = CStr(s(0))
                        Dim rho As Double = CDbl(s(4))
                        Dim arealRho As Double = CDbl(s(12))
                        Dim thicknesses() As Double = DirectCast(s(13), Double())

                        For Each th As Double In thicknesses
                            ' idempotency: skip if a row with this type+thickness exists
                            Dim existing As Integer = 0
                            Using cmdChk As SqliteCommand = conn.CreateCommand()
                                cmdChk.Transaction = txn
                                ' The existence check is not limited by supplier or category, so a
                                ' row of the same MaterialType and thickness from any source
                                ' blocks the insert. The 0.0001 tolerance absorbs floating-point
                                ' differences between stored and literal thicknesses.
                                cmdChk.CommandText = "SELECT COUNT(*) FROM FormerMaterials " &
                                "WHERE MaterialType = @mt AND ABS(Thickness - @th) < 0.0001"
                                cmdChk.Parameters.AddWithValue("@mt", matType)
                                cmdChk.Parameters.AddWithValue("@th", th)
                                existing = Convert.ToInt32(cmdChk.ExecuteScalar())
                            End Using
                            ' A skipped thickness does not advance sizeIdx, so the indexes of new
                            ' rows stay contiguous.
                            If existing > 0 Then Continue For

                            ' For example, Kapton at 0.13 mm gives 1420 × 0.13 = 184.6, and Nomex
                            ' at 0.25 mm gives 756 × 0.25 = 189.
                            Dim dens As Double = arealRho * th
                            Using cmd As SqliteCommand = conn.CreateCommand()
                                cmd.Transaction = txn
                                ' @si is used for both SortOrder and SizeIndex, and @rho for both
                                ' Density_kgm3 and DensityVol_kgm3. IsActive and ShowInGui are
                                ' always 1 for seeded rows.
                                cmd.CommandText = "INSERT INTO FormerMaterials " &
                                "(SupplierId, CategoryName, UnitSystem, SortOrder, " &
                                "SizeIndex, PartNumber, Thickness, Density, MaterialType, " &
                                "ThermalClass, IsActive, ThermalConductivity_WmK, " &
                                "SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm, " &
                                "MaxOperatingTemp_C, ElecConductivity_MSm, AnodisedFlag, " &
                                "ElasticModulus_MPa, PoissonRatio, LossFactor, " &
                                "DensityVol_kgm3, Provenance, ShowInGui) " &
                                "VALUES (1, 'FenneLio', 'Metric', @si, @si, @pn, @th, @dens, " &
                                "@mt, @tc, 1, @k, @cp, @rho, @cte, @maxop, @sigma, @anod, " &
                                "@e, @nu, @loss, @rho, " &
                                "'TR Former expansion 2026-07-14: areal=rho*t computed; " &
                                "constants from material data/literature', 1)"
                                cmd.Parameters.AddWithValue("@si", sizeIdx)
                                ' The part number is the type followed by the thickness to two
                                ' decimals, for example "PEEK 0.05" or "Aluminum 0.12".
                                cmd.Parameters.AddWithValue("@pn", String.Format("{0} {1:0.00}", matType, th))
                                cmd.Parameters.AddWithValue("@th", th)
                                cmd.Parameters.AddWithValue("@dens", dens)
                                cmd.Parameters.AddWithValue("@mt", matType)
                                cmd.Parameters.AddWithValue("@tc", CStr(s(1)))
                                cmd.Parameters.AddWithValue("@k", CDbl(s(2)))
                                cmd.Parameters.AddWithValue("@cp", CDbl(s(3)))
                                cmd.Parameters.AddWithValue("@rho", rho)
                                cmd.Parameters.AddWithValue("@cte", CDbl(s(5)))
                                cmd.Parameters.AddWithValue("@maxop", CDbl(s(6)))
                                cmd.Parameters.AddWithValue("@sigma", CDbl(s(7)))
                                cmd.Parameters.AddWithValue("@anod", CInt(s(8)))
                                cmd.Parameters.AddWithValue("@e", CDbl(s(9)))
                                cmd.Parameters.AddWithValue("@nu", CDbl(s(10)))
                                cmd.Parameters.AddWithValue("@loss", CDbl(s(11)))
                                cmd.ExecuteNonQuery()
                            End Using
                            ' sizeIdx advances only after a row is inserted and carries across
                            ' families, so numbering runs through all seven families in list
                            ' order.
                            sizeIdx += 1
                            inserted += 1
                        Next
                    Next

                    ' --- Correct Nomex values on FenneLio rows: Density =
                    '     756 * Thickness; Density_kgm3 = DensityVol_kgm3 = 800;
                    '     ElasticModulus = 3000 MPa; LossFactor = 0.02. ---
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = txn
                        ' This update runs whenever the method gets past its guard, even when
                        ' nothing was inserted, and it also rewrites Nomex rows that existed
                        ' before this run. For example, a 0.18 mm row gets a Density of 756 × 0.18
                        ' = 136.08.
                        cmd.CommandText = "UPDATE FormerMaterials SET " &
                    "Density = 756.0 * Thickness, " &
                    "Density_kgm3 = 800, " &
                    "DensityVol_kgm3 = 800, " &
                    "ElasticModulus_MPa = 3000, " &
                    "LossFactor = 0.02 " &
                    "WHERE CategoryName = 'FenneLio' AND MaterialType = 'Nomex'"
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The seeded rows and the Nomex correction commit together, while the
                    ' ShowInGui columns were already applied outside this transaction.
                    txn.Commit()
                End Using

                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    ' inserted counts only rows added in this run, so a rerun logs +0.
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 26 applied: ShowInGui on Former/LeadWire; FormerMaterials expanded (+{1} material x thickness rows){2}{3}", DateTime.Now, inserted, Environment.NewLine, Environment.NewLine))
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 26 FAILED: {1}{2}", DateTime.Now, ex.Message, Environment.NewLine))
                Catch
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Renames three legacy FormerMaterials part numbers to the "&lt;Type&gt;
        ''' &lt;thickness&gt;" form and deletes every Aluminum row at 0.13 mm, in one transaction. A
        ''' pre-check counts either condition and gates the work. Once both are gone, the method
        ''' returns without writing to the database or the log. Failures are logged and swallowed.
        ''' </summary>
        Private Sub RunMigration27(
        ByVal conn As SqliteConnection)

            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")

            Try

                If Not TableExists(conn, "FormerMaterials") Then
                    Return
                End If

                ' --- Naming cleanup: apply when the legacy naming is present. ---
                Dim needsWork As Integer = 0
                Using cmdChk As SqliteCommand = conn.CreateCommand()
                    ' One match on any of the three legacy part numbers, or on any Aluminum 0.13
                    ' row, is enough to run both steps.
                    cmdChk.CommandText = "SELECT COUNT(*) FROM FormerMaterials " &
                "WHERE PartNumber IN ('AL .10', 'AL .12', 'Kapton .16') " &
                "OR (MaterialType = 'Aluminum' AND ABS(Thickness - 0.13) < 0.0001)"
                    needsWork = Convert.ToInt32(cmdChk.ExecuteScalar())
                End Using
                If needsWork = 0 Then
                    Return
                End If

                Dim steps As New List(Of String)()

                Using txn As SqliteTransaction = conn.BeginTransaction()

                    ' --- Rename legacy part numbers. Only the PartNumber is
                    '     renamed. ---
                    Dim renames As New List(Of String())()
                    renames.Add(New String() {"AL .10", "Aluminum 0.10"})
                    renames.Add(New String() {"AL .12", "Aluminum 0.12"})
                    renames.Add(New String() {"Kapton .16", "Kapton 0.16"})
                    For Each ren As String() In renames
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' The rename matches on PartNumber alone, across every supplier and
                            ' category, and does not check whether the new part number is already
                            ' used.
                            cmd.CommandText = "UPDATE FormerMaterials SET PartNumber = @new " &
                        "WHERE PartNumber = @old"
                            cmd.Parameters.AddWithValue("@new", ren(1))
                            cmd.Parameters.AddWithValue("@old", ren(0))
                            If cmd.ExecuteNonQuery() > 0 Then
                                steps.Add(String.Format("rename: {0} -> {1}", ren(0), ren(1)))
                            End If
                        End Using
                    Next

                    ' --- Delete the Aluminum 0.13 row (adhesive). ---
                    Using cmdDel As SqliteCommand = conn.CreateCommand()
                        cmdDel.Transaction = txn
                        ' The delete covers all suppliers and categories. Its 0.0001 tolerance
                        ' matches the thickness comparison used when seeding.
                        cmdDel.CommandText = "DELETE FROM FormerMaterials " &
                    "WHERE MaterialType = 'Aluminum' AND ABS(Thickness - 0.13) < 0.0001"
                        ' The deleted-row count goes into the log only when rows were actually
                        ' removed.
                        Dim deleted As Integer = cmdDel.ExecuteNonQuery()
                        If deleted > 0 Then
                            steps.Add(String.Format("delete: Aluminum 0.13 / adhesive ({0} row(s))", deleted))
                        End If
                    End Using

                    ' The renames and the delete commit together. If the delete throws, the
                    ' renames are rolled back as well.
                    txn.Commit()
                End Using

                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 27 applied (Former naming):{1}", DateTime.Now, Environment.NewLine) & String.Join(Environment.NewLine, steps) & Environment.NewLine & Environment.NewLine)
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 27 FAILED: {1}{2}", DateTime.Now, ex.Message, Environment.NewLine))
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Creates LiModelCoefficients when it is missing and seeds 17 reference constants keyed by
        ''' topology and coefficient name. An existing table is reseeded only while it holds fewer
        ''' than 17 rows. INSERT OR IGNORE on the unique (Topology, CoefName) pair fills gaps
        ''' without changing existing values. Creation, seeding and commit share one transaction,
        ''' and failures are logged and swallowed.
        ''' </summary>
        Private Sub RunMigration28(
        ByVal conn As SqliteConnection)

            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")

            Try

                ' --- Create LiModelCoefficients if it is missing. ---
                Dim needsCreate As Boolean = Not TableExists(conn, "LiModelCoefficients")
                ' A newly created table always needs seeding. For an existing table, the row count
                ' decides.
                Dim needsSeed As Boolean = needsCreate
                If Not needsCreate Then
                    ' Existing DB: (re)seed if the reference set is incomplete
                    ' (fewer than the full 17 model constants present).
                    Using cmdChk As SqliteCommand = conn.CreateCommand()
                        cmdChk.CommandText = "SELECT COUNT(*) FROM LiModelCoefficients"
                        ' The test uses the total row count, not which names are present, so a
                        ' table holding 17 or more rows of any content is left as it is. For
                        ' example, with 15 seeded rows present, the 15 inserts are ignored and the
                        ' 2 missing constants are added.
                        needsSeed = Convert.ToInt32(cmdChk.ExecuteScalar()) < 17
                    End Using
                End If
                If Not needsCreate AndAlso Not needsSeed Then
                    Return
                End If

                Using txn As SqliteTransaction = conn.BeginTransaction()

                    If needsCreate Then
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' UNIQUE(Topology, CoefName) is what lets the INSERT OR IGNORE below
                            ' skip existing constants. Because the CREATE runs inside the
                            ' transaction, a later failure rolls back the new table too.
                            cmd.CommandText = "CREATE TABLE IF NOT EXISTS LiModelCoefficients ( " &
                                "ID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                                "Topology TEXT NOT NULL, " &
                                "CoefName TEXT NOT NULL, " &
                                "CoefValue REAL NOT NULL, " &
                                "Notes TEXT, " &
                                "UNIQUE(Topology, CoefName))"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' --- Seed the reference Li model constants. INSERT OR
                    '     IGNORE on (Topology, CoefName) leaves existing rows
                    '     untouched. ---
                    Dim seed As New List(Of String())()
                    ' Each entry is Topology, CoefName, the value as text, and Notes. The entry
                    ' count must stay at the threshold of 17 used above: an entry added without
                    ' raising that threshold never reaches a database that already holds 17 rows.
                    seed.Add(New String() {"CYoke", "AnchorK", "126.2", "NI95=K*Br^BrExp*FPSat^(SatExpA+SatExpB*lnBr); 11 pts C1/Y35/N35 rms 1.26%"})
                    seed.Add(New String() {"CYoke", "AnchorBrExp", "-0.656", ""})
                    seed.Add(New String() {"CYoke", "AnchorSatExpA", "0.852", ""})
                    seed.Add(New String() {"CYoke", "AnchorSatExpB", "-0.241", ""})
                    seed.Add(New String() {"CYoke", "ShapeMA", "3.613", "m=MA+MB*Br; recon <=0.8% of L0, 28 cases"})
                    seed.Add(New String() {"CYoke", "ShapeMB", "-1.764", ""})
                    seed.Add(New String() {"Standard", "AnchorK", "13960", "NI95=K*PoleSat^SatExp; ~8100 A-t near-flat; 3 pts C1"})
                    seed.Add(New String() {"Standard", "AnchorSatExp", "-0.15", ""})
                    seed.Add(New String() {"Standard", "ShapeM", "6.05", "recon <=1.7%, 3 cases"})
                    seed.Add(New String() {"TPole", "X0A", "4.2156", "x0=X0A+X0B*PoleSat; tanh sigmoid full flank, refit 2026-07-18"})
                    seed.Add(New String() {"TPole", "X0B", "-0.054717", ""})
                    seed.Add(New String() {"TPole", "WK", "21837", "w=WK*PoleSat^WExp (A-t)"})
                    seed.Add(New String() {"TPole", "WExp", "-0.6694", ""})
                    seed.Add(New String() {"TPole", "RhoA", "0.0664", "rho=RhoA+RhoB*PPOD (Lfloor/Lpk); C1 canon axis, 3 disc pts"})
                    seed.Add(New String() {"TPole", "RhoB", "0.008801", ""})
                    seed.Add(New String() {"Shared", "SagFrac", "0.05", "knee sag fraction"})
                    seed.Add(New String() {"Shared", "UMax", "1.2", "PowerSag validity ceiling in u=NI/NI95"})

                    ' The invariant culture parses strings such as "-0.656" with a dot separator,
                    ' whatever the machine's regional settings.
                    Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
                    Dim inserted As Integer = 0
                    For Each c As String() In seed
                        Using cmdIns As SqliteCommand = conn.CreateCommand()
                            cmdIns.Transaction = txn
                            cmdIns.CommandText = "INSERT OR IGNORE INTO LiModelCoefficients (Topology, CoefName, CoefValue, Notes) " &
                                "VALUES (@t, @n, @v, @notes)"
                            cmdIns.Parameters.AddWithValue("@t", c(0))
                            cmdIns.Parameters.AddWithValue("@n", c(1))
                            ' A malformed value string throws here. The outer Catch then logs it,
                            ' and the rollback also removes a table created in this run.
                            cmdIns.Parameters.AddWithValue("@v", Double.Parse(c(2), ci))
                            ' An empty Notes string is stored as NULL rather than as an empty
                            ' string.
                            cmdIns.Parameters.AddWithValue("@notes", If(String.IsNullOrEmpty(c(3)), DBNull.Value, CObj(c(3))))
                            ' ExecuteNonQuery returns 0 for an ignored duplicate, so inserted
                            ' counts only new rows.
                            inserted += cmdIns.ExecuteNonQuery()
                        End Using
                    Next

                    txn.Commit()

                    Try
                        If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                        ' This log write runs inside the transaction's Using block but after
                        ' Commit, so a logging failure cannot affect the data. The entry reports
                        ' whether the table was created or already existed.
                        System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 28 applied (LiModelCoefficients): table {1}, {2} row(s) seeded{3}", DateTime.Now, If(needsCreate, "created", "existing"), inserted, Environment.NewLine))
                    Catch
                    End Try
                End Using

            Catch ex As Exception
                Try
                    If Not System.IO.Directory.Exists(diagDir) Then System.IO.Directory.CreateDirectory(diagDir)
                    ' Only ex.Message is recorded. A skipped run returns earlier and writes
                    ' nothing.
                    System.IO.File.AppendAllText(diagPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} Migration 28 FAILED: {1}{2}", DateTime.Now, ex.Message, Environment.NewLine))
                Catch
                End Try
            End Try
        End Sub

    End Class
End Namespace
