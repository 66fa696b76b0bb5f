Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace Data

    Partial Public Class DatabaseContext
        Implements IDisposable

#Region "Migrations 14-18"

        ''' <summary>
        ''' Migration 14: 2026-07-04 Complete Intake reconciliation.
        '''
        ''' C1 (2026-07-04 ruling): NBR-SBR as-run adopted (12/0.47/1100, verified
        ''' provenance); roster 16/0.49/1200 retained as card record only.
        ''' C6 (2026-07-04 ruling): Cloth Light/Heavy Stiff kept as separate
        ''' stiff-cloth-surround class (C4's 200 MPa SBA.1 figure stays rejected).
        ''' This migration flips the blocked_conflict bindings of these materials to usable.
        ''' </summary>
        Private Sub RunMigration14(conn As SqliteConnection)
            ' Gathers one readable line per resolved conflict. The lines are written to the
            ' diagnostics log only after the commit, so a rolled-back run never produces an
            ' "applied" entry.
            Dim jobNotes As New List(Of String)()

            ' Migrations 14 to 18 all use the same folder and file name, so every run appends to
            ' one shared diagnostics file. The folder is created on demand right before each
            ' write.
            Dim logPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim logFile As String = System.IO.Path.Combine(logPath, "Migration_v5_Diag.txt")

            Try
                ' Without the ApplicationBindings table there is nothing to resolve, so the method
                ' returns without touching data, logging anything or recording a version.
                If Not TableExists(conn, "ApplicationBindings") Then Exit Sub

                Dim pendingCount As Integer
                Using chk As SqliteCommand = conn.CreateCommand()
                    ' This count makes the migration safe to call repeatedly. Example: one blocked
                    ' NBR-SBR binding and two blocked cloth bindings give 3, so the transaction
                    ' runs. Afterwards the same query returns 0, and a second call stops at the
                    ' next check.
                    chk.CommandText = "SELECT COUNT(*) FROM ApplicationBindings ab " &
                                      "JOIN Materials m ON m.Id = ab.MaterialId " &
                                      "WHERE ab.BindingStatus = 'blocked_conflict' " &
                                      "AND m.Name IN ('NBR-SBR Rubber', 'Cloth Light Stiff', 'Cloth Heavy Stiff')"
                    pendingCount = Convert.ToInt32(chk.ExecuteScalar())
                End Using

                ' A zero count means the bindings were already flipped or were never blocked. In
                ' either case the method returns without a log entry.
                If pendingCount = 0 Then Exit Sub

                ' All three updates share one transaction, so the statuses and the note change
                ' together or not at all. If a statement throws, the Using disposes the
                ' uncommitted transaction and it rolls back.
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    ' The helper ties every command to the open transaction. Microsoft.Data.Sqlite
                    ' refuses to execute a command on a connection with a pending transaction
                    ' unless the command's Transaction property is set.
                    Dim Run = Sub(sql As String)
                                  Using cmd As SqliteCommand = conn.CreateCommand()
                                      cmd.Transaction = transaction
                                      cmd.CommandText = sql
                                      cmd.ExecuteNonQuery()
                                  End Using
                              End Sub

                    ' C1: adopt the as-run NBR-SBR binding.
                    Run("UPDATE ApplicationBindings SET BindingStatus = 'usable', " &
                        "Notes = 'C1 RESOLVED 2026-07-04 (Dana ruling): as-run adopted " &
                        "(12 MPa/0.47/1100, verified provenance); roster 16/0.49/1200 retained " &
                        "as card record' " &
                        "WHERE BindingStatus = 'blocked_conflict' " &
                        "AND MaterialId IN (SELECT Id FROM Materials WHERE Name = 'NBR-SBR Rubber')")

                    ' Only a Materials note that still starts with 'C1 OPEN' is rewritten, so a
                    ' note already changed by hand survives. If no row matches, nothing changes
                    ' and the migration still continues.
                    Run("UPDATE Materials SET Notes = 'C1 RESOLVED 2026-07-04 (Dana ruling): " &
                        "as-run values adopted (Intake 03, 12 MPa/0.47/1100); roster card record " &
                        "16 MPa/0.49/1200 not adopted. eta 0.010 tagged UNVERIFIED (GUI) in Intake 03.' " &
                        "WHERE Name = 'NBR-SBR Rubber' AND Notes LIKE 'C1 OPEN%'")
                    ' This note is added however many rows the updates above affected, so the log
                    ' states the intended change, not an affected-row count.
                    jobNotes.Add("C1: NBR-SBR Rubber Surround binding -> usable (as-run adopted)")

                    ' C6: keep the cloth-light/-heavy surround class separate. Only the
                    ' binding rows flip - the Materials are shared with the Accordion
                    ' (Treated cloth) application, whose 80/200 bindings stay untouched.
                    Run("UPDATE ApplicationBindings SET BindingStatus = 'usable', " &
                        "Notes = 'C6 RESOLVED 2026-07-04 (Dana ruling): kept as separate " &
                        "stiff-cloth-surround class, distinct from accordion treated cloth; " &
                        "C4 200 MPa figure stays rejected' " &
                        "WHERE BindingStatus = 'blocked_conflict' " &
                        "AND MaterialId IN (SELECT Id FROM Materials WHERE Name IN " &
                        "('Cloth Light Stiff', 'Cloth Heavy Stiff'))")
                    ' Like the C1 note, this entry is added even if the update matched zero
                    ' binding rows.
                    jobNotes.Add("C6: Cloth Light/Heavy Stiff Surround bindings -> usable (separate class)")

                    ' This migration writes no SchemaVersion row. The blocked_conflict count
                    ' checked above is the only sign that it has already run.
                    transaction.Commit()

                    ' The log write comes after the commit and has its own empty Catch. A
                    ' file-system error therefore cannot undo the committed changes or be mistaken
                    ' for a migration failure.
                    Try
                        If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                        ' The entry is a timestamped header line followed by one line per note,
                        ' ending with a single newline. Migrations 15 to 18 add a blank separator
                        ' line instead.
                        Dim logContent As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 14 applied:{Environment.NewLine}" &
                                                   String.Join(Environment.NewLine, jobNotes) & Environment.NewLine
                        File.AppendAllText(logFile, logContent)
                    Catch
                    End Try
                End Using

            Catch ex As Exception
                ' Any exception from the check, the updates or the commit ends up here, after the
                ' Using has rolled the transaction back. The error is only logged, not rethrown,
                ' so the caller carries on as if the method had returned normally.
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 14 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Migration 15: Voice Coil Input data roster (2026-04-24), Jobs 15a/15b/15c.
        ''' Purely additive; old columns kept for back-compat.
        '''
        '''  15a - WireConductorMaterials gains DrawA/DrawB (Cu eq. 4.707, Al eq. 6.908
        '''        back-solved from roster EtaDrawn2/COR) and the Cu/Al price families
        '''        are populated (Copper long-crystal = price 9 COR 0.958;
        '''        2026-04-24 decisions 2/3).
        '''  15b - WireBuildGrade table created and seeded from the IEC 60317-0-1 type
        '''        fits; named BUILD GRADES (1/1A/2), not tempers.
        '''  15c - CollarMaterials gains mechanical columns + ThermalClass; rows
        '''        accumulated from the roster get their roster 8b values written back,
        '''        plus two +5 material-library additions (Spun Nomex E88C .004 =
        '''        datasheet rho + estimated E; Ceramic Paper = rho-only placeholder per
        '''        entry 22 policy: missing value = design failure, not a software gap).
        '''
        ''' Schema version 6.
        ''' </summary>
        Private Sub RunMigration15(conn As SqliteConnection)
            ' Receives a line only for each sub-job that actually ran, so the log lists exactly
            ' the jobs this call performed.
            Dim jobNotes As New List(Of String)()

            ' Same shared diagnostics file as the other migrations.
            Dim logPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim logFile As String = System.IO.Path.Combine(logPath, "Migration_v5_Diag.txt")

            Try
                ' Each sub-job has its own schema marker: the DrawA column, the WireBuildGrade
                ' table and the ElasticModulus_MPa column. A database that already has some of
                ' these changes gets only the missing ones.
                Dim needsDrawCoeffs As Boolean = Not ColumnExists(conn, "WireConductorMaterials", "DrawA")
                Dim needsBuildGrade As Boolean = Not TableExists(conn, "WireBuildGrade")
                Dim needsCollarCols As Boolean = Not ColumnExists(conn, "CollarMaterials", "ElasticModulus_MPa")
                ' When all three markers are present, the method returns before opening a
                ' transaction. In that case no version-6 row is inserted.
                If Not needsDrawCoeffs AndAlso Not needsBuildGrade AndAlso Not needsCollarCols Then Exit Sub

                ' SQLite DDL is transactional, so the table drops, renames and inserts below all
                ' roll back together if any statement fails.
                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    ' Same helper as in Migration 14; each command must carry the open transaction
                    ' before it executes.
                    Dim Run = Sub(sql As String)
                                  Using cmd As SqliteCommand = conn.CreateCommand()
                                      cmd.Transaction = transaction
                                      cmd.CommandText = sql
                                      cmd.ExecuteNonQuery()
                                  End Using
                              End Sub

                    ' --- 15a: WireConductorMaterials add DrawA/DrawB ---
                    If needsDrawCoeffs Then
                        ' The table is rebuilt rather than extended in place. A new table with
                        ' DrawA/DrawB placed before IsActive is created, filled and then swapped
                        ' in by the drop and rename below. Any old column left out of this
                        ' definition or the copy is lost.
                        Run("CREATE TABLE WireConductorMaterials_new (" &
                            "Id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "Name TEXT NOT NULL UNIQUE, " &
                            "Category TEXT NOT NULL DEFAULT 'Winding', " &
                            "Resistivity_uOhm_cm REAL, " &
                            "IACS_pct REAL, " &
                            "Density_gcm3 REAL, " &
                            "TCR_perC REAL, " &
                            "CTE_ppm REAL, " &
                            "Tensile_MPa REAL, " &
                            "PlatingType TEXT, " &
                            "WireTypeMatch TEXT, " &
                            "ProvenanceLevel TEXT, " &
                            "Source TEXT, " &
                            "Notes TEXT, " &
                            "DrawA REAL, " &
                            "DrawB REAL, " &
                            "IsActive INTEGER DEFAULT 1)")

                        ' Rows are copied with their Id values, so references by Id stay valid.
                        ' Every named source column must exist in the old table, or the SELECT
                        ' fails and the whole migration rolls back. DrawA/DrawB start as NULL
                        ' here.
                        Run("INSERT INTO WireConductorMaterials_new " &
                            "(Id, Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, " &
                            "Tensile_MPa, PlatingType, WireTypeMatch, ProvenanceLevel, Source, Notes, IsActive) " &
                            "SELECT Id, Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, " &
                            "Tensile_MPa, PlatingType, WireTypeMatch, ProvenanceLevel, Source, Notes, IsActive " &
                            "FROM WireConductorMaterials")

                        ' Matching is by exact name. A conductor not listed here or in the next
                        ' update keeps NULL coefficients, because an UPDATE that matches zero rows
                        ' raises no error.
                        Run("UPDATE WireConductorMaterials_new SET DrawA = 87.844, DrawB = 16.348 " &
                            "WHERE Name IN ('Copper ETP','Copper OF','Copper long-crystal'," &
                            "'Nickel-plated Cu','Silver-plated Cu','Silver','Gold')")

                        ' The second coefficient pair goes to the aluminium names, including the
                        ' three CCAW entries.
                        Run("UPDATE WireConductorMaterials_new SET DrawA = 86.407, DrawB = 7.265 " &
                            "WHERE Name IN ('Aluminium 1350','Aluminium 6101'," &
                            "'CCAW 10% (Japan)','CCAW 15% (USA)','CCAW 30% (HCCAW)')")

                        ' The old table must be dropped before the rename, because renaming onto
                        ' an existing name fails. SQLite also drops the old table's indexes and
                        ' triggers with it. The rebuilt table has only the constraints in its own
                        ' definition.
                        Run("DROP TABLE WireConductorMaterials")
                        ' After the rename the table keeps its original name. Later probes such as
                        ' ColumnExists(..., "DrawA") in this method's early exit, and Migration
                        ' 17's check, see the new layout.
                        Run("ALTER TABLE WireConductorMaterials_new RENAME TO WireConductorMaterials")
                        jobNotes.Add("15a: WireConductorMaterials +DrawA/DrawB, populated Cu/Al families")
                    End If

                    ' --- 15b: WireBuildGrade ---
                    If needsBuildGrade Then
                        ' GradeName is UNIQUE, and BuildA_um and BuildB_um are NOT NULL, so every
                        ' seeded grade must supply both fit values.
                        Run("CREATE TABLE WireBuildGrade (" &
                            "Id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "GradeName TEXT NOT NULL UNIQUE, " &
                            "BuildA_um REAL NOT NULL, " &
                            "BuildB_um REAL NOT NULL, " &
                            "IecGrade TEXT, " &
                            "NemaGrade TEXT, " &
                            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
                            "Source TEXT, " &
                            "Notes TEXT, " &
                            "IsActive INTEGER DEFAULT 1, " &
                            "CreatedDate TEXT DEFAULT (datetime('now')), " &
                            "ModifiedDate TEXT DEFAULT (datetime('now')))")

                        ' These are plain INSERTs because the table was just created empty. A
                        ' repeated GradeName would throw and roll back all of Migration 15.
                        ' SortOrder 1, 2, 3 orders the grades single, intermediate, heavy.
                        Run("INSERT INTO WireBuildGrade " &
                            "(GradeName, BuildA_um, BuildB_um, IecGrade, NemaGrade, SortOrder, Source, Notes) VALUES " &
                            "('Grade 1 (single)', 7.898, 41.188, 'Grade 1', 'Single Build', 1, " &
                            "'Fitted from WireTypes M_Copper 1 / Copper Class 1 (29 rows)', " &
                            "'Single enamel build')")
                        Run("INSERT INTO WireBuildGrade " &
                            "(GradeName, BuildA_um, BuildB_um, IecGrade, NemaGrade, SortOrder, Source, Notes) VALUES " &
                            "('Grade 1A', 9.979, 32.071, 'Grade 1A', 'Intermediate', 2, " &
                            "'Fitted from WireTypes Copper Class 1A (28 rows)', " &
                            "'Intermediate build')")
                        Run("INSERT INTO WireBuildGrade " &
                            "(GradeName, BuildA_um, BuildB_um, IecGrade, NemaGrade, SortOrder, Source, Notes) VALUES " &
                            "('Grade 2 (heavy)', 8.131, 23.589, 'Grade 2', 'Heavy Build', 3, " &
                            "'Fitted from WireTypes M_Copper 2 / Copper Class 2 (27 rows)', " &
                            "'Heavy enamel build')")
                        ' Written only when the table was created in this call.
                        jobNotes.Add("15b: WireBuildGrade created, 3 grades seeded")
                    End If

                    ' --- 15c: CollarMaterials mechanical props + ThermalClass + new rows ---
                    If needsCollarCols Then
                        ' The rebuild adds ElasticModulus_MPa, PoissonRatio, LossFactor,
                        ' DensityVol_kgm3 and Provenance. The UNIQUE(SupplierId, CategoryName,
                        ' SizeIndex) constraint is what lets the INSERT OR IGNORE statements below
                        ' skip rows that would duplicate an existing entry.
                        Run("CREATE TABLE CollarMaterials_new (" &
                            "Id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                            "SupplierId INTEGER NOT NULL DEFAULT 1, " &
                            "CategoryName TEXT NOT NULL, " &
                            "UnitSystem TEXT NOT NULL DEFAULT 'Metric', " &
                            "SortOrder INTEGER NOT NULL DEFAULT 0, " &
                            "SizeIndex INTEGER NOT NULL, " &
                            "PartNumber TEXT NOT NULL, " &
                            "Thickness REAL NOT NULL, " &
                            "Density REAL NOT NULL, " &
                            "MaterialType TEXT, " &
                            "ThermalClass TEXT, " &
                            "ElasticModulus_MPa REAL, " &
                            "PoissonRatio REAL, " &
                            "LossFactor REAL, " &
                            "DensityVol_kgm3 REAL, " &
                            "Provenance TEXT, " &
                            "Notes TEXT, " &
                            "IsActive INTEGER DEFAULT 1, " &
                            "CreatedDate TEXT DEFAULT (datetime('now')), " &
                            "ModifiedDate TEXT DEFAULT (datetime('now')), " &
                            "FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), " &
                            "UNIQUE(SupplierId, CategoryName, SizeIndex))")

                        ' The copy reads ThermalClass and the other listed columns from the old
                        ' table, so they must already exist there. Otherwise the SELECT fails and
                        ' 15a and 15b roll back along with this step. The new mechanical columns
                        ' start as NULL.
                        Run("INSERT INTO CollarMaterials_new " &
                            "(Id, SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, " &
                            "Thickness, Density, MaterialType, ThermalClass, Notes, IsActive, " &
                            "CreatedDate, ModifiedDate) " &
                            "SELECT Id, SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, " &
                            "Thickness, Density, MaterialType, ThermalClass, Notes, IsActive, " &
                            "CreatedDate, ModifiedDate FROM CollarMaterials")

                        ' The drop removes the old table's indexes, which is why both indexes are
                        ' created after the rename. CREATE INDEX without IF NOT EXISTS throws if
                        ' an index with that name still exists.
                        Run("DROP TABLE CollarMaterials")
                        Run("ALTER TABLE CollarMaterials_new RENAME TO CollarMaterials")
                        Run("CREATE INDEX idx_collar_supplier ON CollarMaterials(SupplierId)")
                        Run("CREATE INDEX idx_collar_category ON CollarMaterials(SupplierId, CategoryName)")

                        ' ThermalClass is set by MaterialType and overwrites any copied value for
                        ' these four types. Rows of other types keep whatever ThermalClass they
                        ' had before.
                        Run("UPDATE CollarMaterials SET ThermalClass = '150 C' WHERE MaterialType = 'Paper'")
                        Run("UPDATE CollarMaterials SET ThermalClass = '150 C' WHERE MaterialType = 'Fish Paper'")
                        Run("UPDATE CollarMaterials SET ThermalClass = '220 C' WHERE MaterialType = 'Nomex'")
                        Run("UPDATE CollarMaterials SET ThermalClass = '240 C' WHERE MaterialType = 'Kapton'")

                        ' Only Nomex and Paper rows receive mechanical values. Fish Paper and
                        ' Kapton rows get a ThermalClass only, and their E, Poisson, loss and
                        ' volumetric density stay NULL.
                        Run("UPDATE CollarMaterials SET " &
                            "ElasticModulus_MPa = 3000, PoissonRatio = 0.30, LossFactor = 0.02, " &
                            "DensityVol_kgm3 = 800, " &
                            "Provenance = 'Roster 8b (datasheet-ish)' " &
                            "WHERE MaterialType = 'Nomex'")

                        Run("UPDATE CollarMaterials SET " &
                            "ElasticModulus_MPa = 2500, PoissonRatio = 0.30, LossFactor = 0.03, " &
                            "DensityVol_kgm3 = 800, " &
                            "Provenance = 'Roster 8b (representative)' " &
                            "WHERE MaterialType = 'Paper'")

                        ' Uses supplier 1 and SizeIndex 1. If supplier 1 already has a 'Spun
                        ' Nomex' row with SizeIndex 1, the unique constraint makes this insert
                        ' skip silently; the existing row is not updated. If foreign keys are
                        ' enforced, Suppliers row 1 must exist.
                        Run("INSERT OR IGNORE INTO CollarMaterials " &
                            "(SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, Thickness, Density, " &
                            "MaterialType, ThermalClass, ElasticModulus_MPa, PoissonRatio, LossFactor, DensityVol_kgm3, " &
                            "Provenance, Notes) VALUES " &
                            "(1, 'Spun Nomex', 'Metric', 0, 1, 'Spun Nomex E88C .004', 0.10, 55.0, " &
                            "'Spun Nomex', '220 C', 200, 0.30, 0.08, 550, " &
                            "'Roster 8b: rho datasheet, E ESTIMATE (pin by DMA on doped sample)', " &
                            "'Spunlace aramid; compliant saturable nonwoven, stiffens sharply once resin-doped')")

                        ' The mechanical columns are nullable, so this row is stored with NULL E,
                        ' Poisson ratio, loss factor and volumetric density. Code that reads these
                        ' columns must handle NULL for it.
                        Run("INSERT OR IGNORE INTO CollarMaterials " &
                            "(SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, Thickness, Density, " &
                            "MaterialType, ThermalClass, ElasticModulus_MPa, PoissonRatio, LossFactor, DensityVol_kgm3, " &
                            "Provenance, Notes) VALUES " &
                            "(1, 'Ceramic Paper', 'Metric', 0, 1, 'Ceramic Paper (Tufquin/CeQUIN)', 0.13, 100.0, " &
                            "'Ceramic Paper', '300 C', NULL, NULL, NULL, NULL, " &
                            "'Roster 8b PLACEHOLDER: no verified E/rho/eta yet [pull-source]', " &
                            "'High-temp option; mechanical properties unverified')")
                        ' Written only when the collar table was rebuilt in this call.
                        jobNotes.Add("15c: CollarMaterials +mechanical cols, ThermalClass, roster 8b values, +2 materials")
                    End If

                    ' This row is inserted in the same transaction, so version 6 appears only if
                    ' every sub-job that ran succeeded. It is written whichever subset of jobs
                    ' ran. OR IGNORE skips only on a constraint conflict, so whether a repeated
                    ' version is skipped depends on SchemaVersion's own constraints.
                    Run("INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                        "VALUES (6, datetime('now'), " &
                        "'Voice Coil: wire draw coefficients, WireBuildGrade table, collar mechanical properties (roster 8b)')")

                    ' Commits the three sub-jobs and the version row as one unit.
                    transaction.Commit()

                    Try
                        If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                        ' Ends with an extra newline, so each entry is followed by a blank
                        ' separator line.
                        Dim logContent As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 15 applied:{Environment.NewLine}" &
                                                   String.Join(Environment.NewLine, jobNotes) & Environment.NewLine & Environment.NewLine
                        File.AppendAllText(logFile, logContent)
                    Catch
                    End Try
                End Using

            Catch ex As Exception
                ' The transaction has already been rolled back by its Using. The message is logged
                ' and swallowed, so the caller cannot tell this failed.
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 15 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Migration 16: adds ShowInGui to CollarMaterials (2026-04-25).
        ''' The Voice Coil dropdown must show only verified parts 1..M by default,
        ''' hiding estimated/intel entries. Default 1 so existing rows stay
        ''' visible until explicitly hidden. Schema version 7.
        ''' </summary>
        Private Sub RunMigration16(conn As SqliteConnection)
            ' Same shared diagnostics file.
            Dim logPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim logFile As String = System.IO.Path.Combine(logPath, "Migration_v5_Diag.txt")

            Try
                ' The column itself is the marker. If ShowInGui already exists, the method returns
                ' without writing version 7, even if that version row is absent.
                If ColumnExists(conn, "CollarMaterials", "ShowInGui") Then Exit Sub

                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = transaction
                        ' SQLite requires a non-null default when ADD COLUMN declares NOT NULL.
                        ' DEFAULT 1 fills every existing row, so all current collars stay visible.
                        cmd.CommandText = "ALTER TABLE CollarMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = transaction
                        ' Recorded in the same transaction as the ALTER, so version 7 appears only
                        ' together with the column.
                        cmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                          "VALUES (7, datetime('now'), 'CollarMaterials ShowInGui flag')"
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Nothing is written to disk until this commit.
                    transaction.Commit()
                End Using

                ' The log write runs after the transaction block has closed but still inside the
                ' outer Try. Its own empty Catch keeps a file error from reaching the outer
                ' handler and being logged as a migration failure.
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 16 applied: CollarMaterials +ShowInGui{Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                ' Reached if the probe, the ALTER, the version insert or the commit throws. The
                ' error is logged only.
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 16 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Migration 17: adds ShowInGui to VCIDSizes and WireConductorMaterials
        ''' (2026-04-25). Mirrors Migration 16 (collars). Default 1 so
        ''' existing rows stay visible until explicitly hidden. Schema version 8.
        ''' </summary>
        Private Sub RunMigration17(conn As SqliteConnection)
            ' Same shared diagnostics file.
            Dim logPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim logFile As String = System.IO.Path.Combine(logPath, "Migration_v5_Diag.txt")

            Try
                ' The two tables are probed separately, so a database where only one of them has
                ' the column gets just the other one added.
                Dim needVCID As Boolean = Not ColumnExists(conn, "VCIDSizes", "ShowInGui")
                Dim needWire As Boolean = Not ColumnExists(conn, "WireConductorMaterials", "ShowInGui")
                ' With both columns present, the method exits without writing version 8.
                If Not needVCID AndAlso Not needWire Then Exit Sub

                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    If needVCID Then
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = transaction
                            ' NOT NULL DEFAULT 1 keeps every existing ID size visible.
                            cmd.CommandText = "ALTER TABLE VCIDSizes ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    If needWire Then
                        Using cmd As SqliteCommand = conn.CreateCommand()
                            cmd.Transaction = transaction
                            ' Migration 15's rebuild does not include ShowInGui. This column is
                            ' added to whatever WireConductorMaterials table exists when this
                            ' method runs.
                            cmd.CommandText = "ALTER TABLE WireConductorMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = transaction
                        ' Version 8 is recorded whenever at least one column was added, in the
                        ' same transaction as the ALTERs.
                        cmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                          "VALUES (8, datetime('now'), 'ShowInGui on VCIDSizes + WireConductorMaterials')"
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Both ALTERs and the version row commit together or not at all.
                    transaction.Commit()
                End Using

                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    ' Logged after the commit, and a file error is swallowed.
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 17 applied: ShowInGui on VCIDSizes + WireConductorMaterials{Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    ' The rolled-back failure is logged, not rethrown.
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 17 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub


        ''' <summary>
        ''' Migration 18: motor parts ShowInGui + seed WireInsulation with the
        ''' PJ Part1 p.33 enamel classes (2026-04-25). Schema version 9.
        ''' </summary>
        Private Sub RunMigration18(conn As SqliteConnection)
            ' Same shared diagnostics file.
            Dim logPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim logFile As String = System.IO.Path.Combine(logPath, "Migration_v5_Diag.txt")

            Try
                ' Four independent column probes, one per table, so any subset of the tables can
                ' be brought up to date.
                Dim needBack As Boolean = Not ColumnExists(conn, "BackPlates", "ShowInGui")
                Dim needFront As Boolean = Not ColumnExists(conn, "FrontPlates", "ShowInGui")
                Dim needMagnet As Boolean = Not ColumnExists(conn, "MagnetParts", "ShowInGui")
                Dim needInsu As Boolean = Not ColumnExists(conn, "WireInsulation", "ShowInGui")

                ' Seeding depends only on the table being empty, not on which names it holds.
                ' Example: a table with three user-entered rows is never seeded, even if none of
                ' the seven classes is present. If the table does not exist, needSeed stays False.
                Dim needSeed As Boolean = False
                If TableExists(conn, "WireInsulation") Then
                    Using c As SqliteCommand = conn.CreateCommand()
                        c.CommandText = "SELECT COUNT(*) FROM WireInsulation"
                        ' The count runs before the transaction opens, so it sees the committed
                        ' state that the seed decision is based on.
                        needSeed = (Convert.ToInt32(c.ExecuteScalar()) = 0)
                    End Using
                End If

                ' Returns only when every column exists and no seed is needed. Version 9 is then
                ' not written.
                If Not needBack AndAlso Not needFront AndAlso Not needMagnet AndAlso Not needInsu AndAlso Not needSeed Then Exit Sub

                ' Gathers one line per action that ran, in execution order, for the log entry.
                Dim notes As New List(Of String)()

                Using transaction As SqliteTransaction = conn.BeginTransaction()
                    ' Same transaction-bound helper as in Migrations 14 and 15.
                    Dim Run = Sub(sql As String)
                                  Using cmd As SqliteCommand = conn.CreateCommand()
                                      cmd.Transaction = transaction
                                      cmd.CommandText = sql
                                      cmd.ExecuteNonQuery()
                                  End Using
                              End Sub

                    If needBack Then
                        ' Each motor-part table gets ShowInGui NOT NULL DEFAULT 1, so existing
                        ' plates and magnets stay visible.
                        Run("ALTER TABLE BackPlates ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1")
                        notes.Add("BackPlates: added ShowInGui")
                    End If

                    If needFront Then
                        Run("ALTER TABLE FrontPlates ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1")
                        notes.Add("FrontPlates: added ShowInGui")
                    End If

                    If needMagnet Then
                        Run("ALTER TABLE MagnetParts ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1")
                        notes.Add("MagnetParts: added ShowInGui")
                    End If

                    ' This ALTER must run before the seed. The seed inserts name the ShowInGui
                    ' column and would fail if the column were not yet there.
                    If needInsu Then
                        Run("ALTER TABLE WireInsulation ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1")
                        notes.Add("WireInsulation: added ShowInGui")
                    End If

                    If needSeed Then
                        ' Seven rows with BuildGrade NULL and SelfBondType 'None'. All have
                        ' ShowInGui 1 except Formvar-105, which has 0, so it starts hidden while
                        ' still IsActive 1.
                        Dim seedRows As String() = {
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PU-155', NULL, 'Polyurethane (Polysol / Estersol)', 155, 'None', NULL, " &
                            "'Base-grade PU enamel; solder-strippable at termination (burns off in the solder pot). " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PU-180', NULL, 'Polyurethane (Polysol / Estersol)', 180, 'None', NULL, " &
                            "'Higher-class PU enamel; solder-strippable at termination. " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PEI-180', NULL, 'Polyesterimide (Estersol-180)', 180, 'None', NULL, " &
                            "'Aggressive stripping required (caustic salt bath, mechanical abrasion, or ultrasonic welding). " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PEI-200', NULL, 'Polyesterimide (Amidester-200)', 200, 'None', NULL, " &
                            "'Aggressive stripping required (caustic salt bath, mechanical abrasion, or ultrasonic welding). " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PAI-220', NULL, 'Polyamideimide (I220)', 220, 'None', NULL, " &
                            "'Highest temperature classes; compression drivers and high-power professional bass coils. " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('PI-240', NULL, 'Polyimide (ML240)', 240, 'None', NULL, " &
                            "'Highest temperature classes; compression drivers and high-power professional bass coils. " &
                            "PJ VC Part1 p.33.', 1, 1)",
                            "INSERT OR IGNORE INTO WireInsulation " &
                            "(Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, IsActive, ShowInGui) " &
                            "VALUES ('Formvar-105', NULL, 'Polyvinyl formal (Formvar)', 105, 'None', NULL, " &
                            "'Legacy 1950s-60s enamel class; kept for reference. " &
                            "PJ VC Part1 p.10. Hidden from the dropdown by default.', 1, 0)"
                        }
                        ' The table was empty when counted, so OR IGNORE only matters if two seed
                        ' rows conflict on a constraint of the table.
                        For Each s As String In seedRows
                            Run(s)
                        Next
                        ' The note hard-codes the count and the hidden entry, so it must be edited
                        ' if seedRows changes.
                        notes.Add("WireInsulation: seeded 7 PJ enamel classes (Formvar-105 hidden)")
                    End If

                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = transaction
                        ' Version 9 is recorded in the same transaction as the ALTERs and the
                        ' seed, once any of them was needed.
                        cmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                          "VALUES (9, datetime('now'), 'ShowInGui on motor parts; WireInsulation PJ enamel seed')"
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The column additions, seed rows and version row commit as one unit.
                    transaction.Commit()
                End Using

                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    ' Writes a timestamped header, then the notes, then a blank separator line. A
                    ' file error is swallowed.
                    File.AppendAllText(logFile,
                        $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 18 applied:{Environment.NewLine}" &
                        String.Join(Environment.NewLine, notes) & Environment.NewLine & Environment.NewLine)
                Catch
                End Try

            Catch ex As Exception
                ' The failure is logged after the rollback, and the exception does not propagate
                ' to the caller.
                Try
                    If Not Directory.Exists(logPath) Then Directory.CreateDirectory(logPath)
                    File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 18 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub
#End Region

    End Class

End Namespace
