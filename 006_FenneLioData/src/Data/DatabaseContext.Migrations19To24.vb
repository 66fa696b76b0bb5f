Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace Data
    Partial Public Class DatabaseContext
        Implements IDisposable

        ''' <summary>
        ''' Adds five mechanical columns to FormerMaterials and, when a Materials table exists,
        ''' copies property values from its 'Aluminium' and 'Kapton Film' rows onto the matching
        ''' former rows. All of it runs in one transaction recorded as schema version 10. Every
        ''' exception is caught and only written to the diagnostic log, so control always returns
        ''' normally to the caller, whether the step ran, was skipped or was rolled back.
        ''' </summary>
        Private Sub RunMigration19(conn As SqliteConnection)
            ' Every migration here builds the same directory and file name, so all of them append
            ' to one shared log.
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            Try
                ' FormerMaterials mechanical columns + library fold-in.
                ' Adds the mechanical columns to FormerMaterials and folds the
                ' canonical values from the Materials library onto each former
                ' aluminum / Kapton material without re-running an Excel ingest.

                If ColumnExists(conn, "FormerMaterials", "ElasticModulus_MPa") Then
                    ' Only the first new column is checked. All five ALTERs run in one transaction
                    ' and SQLite rolls schema changes back with it, so either all five columns
                    ' exist or none do.
                    Return ' already migrated
                End If

                ' Checked before the transaction opens. When Materials is missing, the columns are
                ' still added but no values are folded in.
                Dim materialsPresent As Boolean = TableExists(conn, "Materials")

                ' Disposing the transaction without reaching Commit rolls back every statement, so
                ' a throw from any ALTER or UPDATE leaves FormerMaterials unchanged.
                Using tx = conn.BeginTransaction()
                    ' Each command is bound to tx explicitly. Microsoft.Data.Sqlite refuses to run
                    ' a command on a connection with a pending transaction unless the command
                    ' carries that transaction.
                    Dim exec = Sub(sql As String)
                                   Using cmd = conn.CreateCommand()
                                       cmd.Transaction = tx
                                       cmd.CommandText = sql
                                       cmd.ExecuteNonQuery()
                                   End Using
                               End Sub

                    ' Schema additions.
                    exec("ALTER TABLE FormerMaterials ADD COLUMN ElasticModulus_MPa REAL")
                    exec("ALTER TABLE FormerMaterials ADD COLUMN PoissonRatio REAL")
                    exec("ALTER TABLE FormerMaterials ADD COLUMN LossFactor REAL")
                    exec("ALTER TABLE FormerMaterials ADD COLUMN DensityVol_kgm3 REAL")
                    ' The five columns are added with no defaults, so existing rows read NULL
                    ' until the fold-in below sets them, and rows of any other MaterialType stay
                    ' NULL.
                    exec("ALTER TABLE FormerMaterials ADD COLUMN Provenance TEXT")

                    ' Each UPDATE fills every former row of one MaterialType from a single library
                    ' row through scalar subqueries. E_x is divided by 1000000.0 to land in the
                    ' MPa column, so an E_x of 70000000000 stores 70000. Library rows are matched
                    ' by Name ('Aluminium', 'Kapton Film') and former rows by MaterialType
                    ' ('Aluminum', 'Kapton'). If no library row has that Name, the subqueries
                    ' yield NULL and only Provenance receives a value.
                    If materialsPresent Then
                        ' Fold the Aluminium card from the Materials library.
                        exec("UPDATE FormerMaterials " &
                             "SET ElasticModulus_MPa = (SELECT E_x/1000000.0 FROM Materials WHERE Name = 'Aluminium'), " &
                             "PoissonRatio = (SELECT Nu_xy FROM Materials WHERE Name = 'Aluminium'), " &
                             "LossFactor = (SELECT LossFactor_Eta FROM Materials WHERE Name = 'Aluminium'), " &
                             "DensityVol_kgm3 = (SELECT Density FROM Materials WHERE Name = 'Aluminium'), " &
                             "Provenance = 'Materials-library fold-in: Aluminium (card - MaterialLibrary.vb per roster)' " &
                             "WHERE MaterialType = 'Aluminum'")

                        ' Fold the Kapton Film card from the Materials library.
                        exec("UPDATE FormerMaterials " &
                             "SET ElasticModulus_MPa = (SELECT E_x/1000000.0 FROM Materials WHERE Name = 'Kapton Film'), " &
                             "PoissonRatio = (SELECT Nu_xy FROM Materials WHERE Name = 'Kapton Film'), " &
                             "LossFactor = (SELECT LossFactor_Eta FROM Materials WHERE Name = 'Kapton Film'), " &
                             "DensityVol_kgm3 = (SELECT Density FROM Materials WHERE Name = 'Kapton Film'), " &
                             "Provenance = 'Materials-library fold-in: Kapton Film (literature - DuPont Kapton DS)' " &
                             "WHERE MaterialType = 'Kapton'")
                    End If

                    ' Inserts the version row inside the same transaction, so the version row and
                    ' the schema change commit or roll back together. OR IGNORE skips the insert
                    ' instead of failing when it conflicts with a table constraint.
                    Using verCmd = conn.CreateCommand()
                        verCmd.Transaction = tx
                        verCmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                             "VALUES (10, datetime('now'), 'FormerMaterials mechanical columns (Materials-library fold-in)')"
                        verCmd.ExecuteNonQuery()
                    End Using

                    ' Nothing from this step is persisted before this Commit.
                    tx.Commit()
                End Using

                ' Logging has its own Try. If the log cannot be written after a successful commit,
                ' the error is ignored here and never reaches the outer Catch, which would record
                ' the committed step as FAILED.
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    ' Success entries end with a blank line and failure entries with a single
                    ' newline, which separates the runs in the shared log.
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 19 applied: FormerMaterials mechanical columns + library fold-in{Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                ' Only ex.Message is logged and the exception is then dropped, so the caller
                ' continues as if the migration had finished.
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 19 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Creates ShortingMaterials, seeds copper and aluminum rows, and fills Conductivity on
        ''' NdFeB rows of MagnetBHMaterials. All of it runs in one transaction recorded as schema
        ''' version 11. Failures are logged and swallowed as in the other steps.
        ''' </summary>
        Private Sub RunMigration20(conn As SqliteConnection)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            ' If ShortingMaterials already exists, the whole step is skipped, and that includes
            ' the NdFeB back-fill.
            Try
                ' Add ShortingMaterials as a sibling of the MagnetBHMaterials
                ' table. Metal conductors referenced as shorting caps / rings
                ' live here. This migration also back-fills the Conductivity
                ' column on the NdFeB rows in MagnetBHMaterials.

                If TableExists(conn, "ShortingMaterials") Then Return

                Using tx = conn.BeginTransaction()
                    Dim exec = Sub(sql As String)
                                   Using cmd = conn.CreateCommand()
                                       cmd.Transaction = tx
                                       cmd.CommandText = sql
                                       cmd.ExecuteNonQuery()
                                   End Using
                               End Sub

                    ' New sibling table — same shape family as MagnetBHMaterials
                    exec("CREATE TABLE ShortingMaterials (" &
                         "Id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                         "Name TEXT NOT NULL UNIQUE, " &
                         "Conductivity_MSm REAL NOT NULL DEFAULT 0, " &
                         "Density_kgm3 REAL, " &
                         "Provenance TEXT, " &
                         "Notes TEXT, " &
                         "SortOrder INTEGER NOT NULL DEFAULT 0, " &
                         "ShowInGui INTEGER NOT NULL DEFAULT 1, " &
                         "IsActive INTEGER NOT NULL DEFAULT 1, " &
                         "CreatedDate TEXT DEFAULT (datetime('now')), " &
                         "ModifiedDate TEXT DEFAULT (datetime('now')))")

                    ' Seed the two conductor metals referenced by shorting
                    ' caps and rings (Cu, Al). Conductivity values in
                    ' Mega Siemens per meter, density in kg/m^3.
                    exec("INSERT OR IGNORE INTO ShortingMaterials (Name, Conductivity_MSm, Density_kgm3, Provenance, Notes, SortOrder, ShowInGui, IsActive) VALUES " &
                         "('Copper', 58.14, 8960, 'PJ conductor table: Copper ETP rho=1.72 uOhm-cm (sigma=100/rho)', 'Shorting cap / ring stock. Annealed ETP basis.', 1, 1, 1)")
                    ' Name is UNIQUE, so OR IGNORE leaves any existing row with the same name
                    ' untouched instead of failing. The conductivities follow the sigma = 100/rho
                    ' rule quoted in their Provenance text: 100/1.72 ≈ 58.14 and 100/2.83 ≈ 35.34
                    ' MS/m.
                    exec("INSERT OR IGNORE INTO ShortingMaterials (Name, Conductivity_MSm, Density_kgm3, Provenance, Notes, SortOrder, ShowInGui, IsActive) VALUES " &
                         "('Aluminum', 35.34, 2700, 'PJ conductor table: Aluminium 1350 rho=2.83 uOhm-cm (sigma=100/rho)', 'Shorting ring stock. EC-grade 1350 basis.', 2, 1, 1)")

                    ' Back-fill Conductivity on the existing NdFeB rows in
                    ' MagnetBHMaterials. Touches only rows where
                    ' Conductivity is NULL or 0 — idempotent.
                    exec("UPDATE MagnetBHMaterials SET Conductivity = 0.694 " &
                         "WHERE Category = 'NdFeB' AND (Conductivity IS NULL OR Conductivity = 0)")

                    ' Runs in the same transaction as the table creation, the seeds and the NdFeB
                    ' update. That update sets 0.694 only where Category is 'NdFeB' and
                    ' Conductivity is NULL or 0, so any nonzero value already present is kept, and
                    ' repeating the update changes nothing.
                    Using verCmd = conn.CreateCommand()
                        verCmd.Transaction = tx
                        verCmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                             "VALUES (11, datetime('now'), 'ShortingMaterials table + NdFeB conductivity fill')"
                        verCmd.ExecuteNonQuery()
                    End Using

                    ' The table, both seeds, the back-fill and the version row all become visible
                    ' together at this Commit.
                    tx.Commit()
                End Using

                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 20 applied: ShortingMaterials (Cu/Al seed) + NdFeB conductivity fill{Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 20 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Creates the AppPreferences key-value table and seeds clearance and identity keys,
        ''' recorded as schema version 12. The table's existence is the guard, so the seeds are
        ''' written only in the run that creates the table.
        ''' </summary>
        Private Sub RunMigration21(conn As SqliteConnection)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            Try
                ' AppPreferences key-value table for app-level user
                ' preferences. Initial consumers: Clearance defaults
                ' (delta-T, inner/outer dry mm), Identity (Designer/Company for
                ' documentation reports). Seeded with locked defaults so
                ' the GUI loads cleanly on first open.

                If TableExists(conn, "AppPreferences") Then Return

                ' Same transaction pattern as the other steps: a throw before Commit leaves no
                ' table and no seeds behind.
                Using tx = conn.BeginTransaction()
                    Dim exec = Sub(sql As String)
                                   Using cmd = conn.CreateCommand()
                                       cmd.Transaction = tx
                                       cmd.CommandText = sql
                                       cmd.ExecuteNonQuery()
                                   End Using
                               End Sub

                    ' PrefKey is the primary key, so each setting has exactly one row. Every value
                    ' is stored as TEXT, so readers must parse numbers such as '150' or '0.12'.
                    ' ModifiedDate is filled by its default at insert only; these statements never
                    ' refresh it.
                    exec("CREATE TABLE AppPreferences (" &
                         "PrefKey TEXT PRIMARY KEY, " &
                         "PrefValue TEXT, " &
                         "Category TEXT, " &
                         "ModifiedDate TEXT DEFAULT (datetime('now')))")

                    ' Clearance defaults
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Clearance_DeltaT_C', '150', 'Clearances')")
                    ' The two static clearance keys seeded here are deleted again by
                    ' RunMigration22, which replaces them with Clearance_Schedule.
                    ' Clearance_DeltaT_C survives that step.
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Clearance_StaticOuter_mm', '0.12', 'Clearances')")
                    ' Because PrefKey is the primary key, OR IGNORE keeps an existing row for the
                    ' same key instead of overwriting it.
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Clearance_StaticInner_mm', '0.15', 'Clearances')")

                    ' Identity placeholders (to be filled by user in GUI)
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Identity_DesignerName', '', 'Identity')")
                    ' The identity keys are seeded with empty strings rather than left absent, so
                    ' after this step a lookup finds a row for every key.
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Identity_CompanyName', '', 'Identity')")
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Identity_ContactInfo', '', 'Identity')")
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Identity_LogoPath', '', 'Identity')")

                    ' Version 12 is written in the same transaction as the table and its seeds.
                    Using verCmd = conn.CreateCommand()
                        verCmd.Transaction = tx
                        verCmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                             "VALUES (12, datetime('now'), 'AppPreferences key-value table')"
                        verCmd.ExecuteNonQuery()
                    End Using

                    ' The table and all seven preference rows appear together at this Commit.
                    tx.Commit()
                End Using

                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 21 applied: AppPreferences (clearance + identity seeds){Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 21 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the two static clearance preferences with one Clearance_Schedule string,
        ''' recorded as schema version 13. It reads and writes AppPreferences without checking that
        ''' the table exists, so it must run after RunMigration21. If the table is absent, the first
        ''' query throws and the failure is only logged.
        ''' </summary>
        Private Sub RunMigration22(conn As SqliteConnection)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            Try
                ' Coil-relative clearance schedule. The frame-relative
                ' Clearance_StaticOuter_mm / Clearance_StaticInner_mm
                ' scalars are replaced by a step schedule keyed on gap wire
                ' diameter: 25 -> 0.15, 50 -> 0.27, 75 -> 0.38, 100 -> 0.50 mm
                ' dry guard. Stored as a "dia:clearance;dia:clearance" string.

                Dim exists As Boolean = False
                ' This check runs on the bare connection, before any transaction is opened.
                Using chkCmd = conn.CreateCommand()
                    chkCmd.CommandText = "SELECT COUNT(*) FROM AppPreferences WHERE PrefKey = 'Clearance_Schedule'"
                    ' COUNT(*) always returns one row, so ExecuteScalar yields a number and the
                    ' conversion never sees a null here.
                    exists = Convert.ToInt32(chkCmd.ExecuteScalar()) > 0
                End Using

                ' A Clearance_Schedule row means this step already ran, so the old keys are not
                ' touched again.
                If exists Then Return

                ' The insert, the delete and the version row share this transaction, so they
                ' commit together.
                Using tx = conn.BeginTransaction()
                    Dim exec = Sub(sql As String)
                                   Using cmd = conn.CreateCommand()
                                       cmd.Transaction = tx
                                       cmd.CommandText = sql
                                       cmd.ExecuteNonQuery()
                                   End Using
                               End Sub

                    ' The value holds diameter:clearance pairs separated by ';'. For example,
                    ' '50:0.27' pairs a gap wire diameter of 50 with a 0.27 mm clearance. Readers
                    ' have to split on ';' and then on ':'.
                    exec("INSERT OR IGNORE INTO AppPreferences (PrefKey, PrefValue, Category) " &
                         "VALUES ('Clearance_Schedule', '25:0.15;50:0.27;75:0.38;100:0.5', 'Clearances')")
                    ' Deletes in the same transaction as the insert, so after commit the schedule
                    ' and the old scalar keys never coexist. If either key is already gone, the
                    ' DELETE simply affects fewer rows.
                    exec("DELETE FROM AppPreferences WHERE PrefKey IN " &
                         "('Clearance_StaticOuter_mm', 'Clearance_StaticInner_mm')")

                    ' Version 13 commits together with the schedule swap.
                    Using verCmd = conn.CreateCommand()
                        verCmd.Transaction = tx
                        verCmd.CommandText = "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                                             "VALUES (13, datetime('now'), 'Coil-relative clearance schedule')"
                        verCmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                End Using

                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 22 applied: clearance schedule (25:0.15 .. 100:0.5){Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 22 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Renames every 'DustCap' binding to 'Dome', then inserts a new 'DustCap' binding for each
        ''' 'Cone' binding, copying its fields, all in one transaction. This step writes no
        ''' SchemaVersion row. The presence of any 'Dome' binding or of a seeded 'DustCap' copy is
        ''' its only guard against running again.
        ''' </summary>
        Private Sub RunMigration23(conn As SqliteConnection)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            Try
                ' DustCap renamed to Dome, and DustCap duplicated from Cone.
                ' The "DustCap" material-binding Application is now "Dome" to match the
                ' Dome theoretical module. A fresh "DustCap" binding set is seeded as a
                ' copy of Cone because DustCap and Cone share the same isotropy profile.
                ' Future customization can diverge.

                If Not TableExists(conn, "ApplicationBindings") Then Return

                ' Skip if the migration has already run (Dome or a seeded DustCap copy exists already)
                Dim domeExists As Boolean = False
                ' COUNT(*) always returns one row, so the conversion gets a number even when no
                ' binding matches.
                Using chkCmd = conn.CreateCommand()
                    chkCmd.CommandText = "SELECT COUNT(*) FROM ApplicationBindings WHERE Application = 'Dome' " &
                                         "OR (Application = 'DustCap' AND Notes = 'Duplicated from Cone (DM-5, 2026-07-14)')"
                    domeExists = Convert.ToInt32(chkCmd.ExecuteScalar()) > 0
                End Using

                ' Returning here skips both the rename and the seeding on any later run.
                If domeExists Then Return

                ' These counters are filled from ExecuteNonQuery's affected-row counts and are
                ' used only in the log line.
                Dim renamed As Integer = 0
                Dim seeded As Integer = 0

                Using tx = conn.BeginTransaction()
                    ' The rename must run before the copy. In the other order, this UPDATE would
                    ' also move the freshly seeded DustCap copies to Dome.
                    Using renCmd = conn.CreateCommand()
                        renCmd.Transaction = tx
                        renCmd.CommandText = "UPDATE ApplicationBindings SET Application = 'Dome', ModifiedDate = datetime('now') " &
                                             "WHERE Application = 'DustCap'"
                        renamed = renCmd.ExecuteNonQuery()
                    End Using

                    Using seedCmd = conn.CreateCommand()
                        seedCmd.Transaction = tx
                        ' The copy's Notes take a fixed literal instead of the Cone row's notes.
                        ' MaterialId is copied unchanged, so each new DustCap binding points at
                        ' the same Materials row as its Cone source. RunMigration24 treats that
                        ' pair as a single group.
                        seedCmd.CommandText = "INSERT INTO ApplicationBindings " &
                                              "(MaterialId, Application, OrientationFrame, ConstructionForm, StrainRegime, " &
                                              " EffectiveE, ActiveModelBlockId, ActivePropertyFlags, BindingStatus, Notes, IsActive) " &
                                              "SELECT MaterialId, 'DustCap', OrientationFrame, ConstructionForm, StrainRegime, " &
                                              " EffectiveE, ActiveModelBlockId, ActivePropertyFlags, BindingStatus, " &
                                              " 'Duplicated from Cone (DM-5, 2026-07-14)', IsActive " &
                                              "FROM ApplicationBindings WHERE Application = 'Cone'"
                        ' INSERT ... SELECT reports one affected row per Cone binding copied. With
                        ' no Cone bindings it inserts nothing and seeded stays 0.
                        seeded = seedCmd.ExecuteNonQuery()
                    End Using

                    ' The rename and the seeding become visible together, or not at all.
                    tx.Commit()
                End Using

                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    ' The log records both counts, for example "renamed 3, ... duplicated from
                    ' Cone 5".
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 23 applied: DustCap->Dome renamed {renamed}, new DustCap duplicated from Cone {seeded}{Environment.NewLine}{Environment.NewLine}")
                Catch
                End Try

            Catch ex As Exception
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 23 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Adds ShowInGui to ApplicationBindings, then finds Materials rows bound by more than one
        ''' binding group and gives each extra group its own copied row. The copy carries the
        ''' provenance history and takes over that group's bindings. Cone and DustCap count as one
        ''' group. Nothing is deleted: originals stay in place, bound by the first group.
        ''' </summary>
        Private Sub RunMigration24(conn As SqliteConnection)
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagPath As String = System.IO.Path.Combine(diagDir, "Migration_v5_Diag.txt")
            Try
                ' Shared-materials overhaul. This migration
                ' 1) adds ApplicationBindings.ShowInGui (default 1), used to
                '    decide which rows appear in material pickers, and
                ' 2) un-shares cross-group materials: where two or more
                '    binding groups (Cone and DustCap collapse to one group,
                '    "CONE_DUSTCAP") bind the same Materials row, the later
                '    group(s) are given their own copy (Name + " (" + group + ")"),
                '    bindings re-pointed, provenance rows carried. Never delete
                '    history — copy.

                If Not TableExists(conn, "ApplicationBindings") Then Return
                ' Both tables are required. If either is missing, nothing is changed and nothing
                ' is logged.
                If Not TableExists(conn, "Materials") Then Return

                ' 1) Add ShowInGui when absent (re-runs are safe).
                If Not ColumnExists(conn, "ApplicationBindings", "ShowInGui") Then
                    ' The ALTER runs outside the split transaction and commits on its own. If the
                    ' split later rolls back, the column stays and the ColumnExists check skips it
                    ' on the next run. Existing rows take 1 from the default.
                    Using addCmd = conn.CreateCommand()
                        addCmd.CommandText = "ALTER TABLE ApplicationBindings ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                        addCmd.ExecuteNonQuery()
                    End Using
                End If

                ' 2) Read the bindings, tally cross-group materials.
                Dim bindingsByMaterial As New Dictionary(Of Long, List(Of String))
                ' Reads every binding without a filter into a map from MaterialId to Application
                ' names. A material bound twice by the same Application appears twice in its list.
                Using selCmd = conn.CreateCommand()
                    selCmd.CommandText = "SELECT MaterialId, Application FROM ApplicationBindings"
                    Using rdr = selCmd.ExecuteReader()
                        While rdr.Read()
                            Dim matId As Long = rdr.GetInt64(0)
                            Dim appName As String = rdr.GetString(1)
                            Dim list As List(Of String) = Nothing
                            ' TryGetValue hands back the list already stored in the dictionary, so
                            ' the Add below grows that stored list.
                            If Not bindingsByMaterial.TryGetValue(matId, list) Then
                                list = New List(Of String)
                                bindingsByMaterial(matId) = list
                            End If
                            list.Add(appName)
                        End While
                    End Using
                End Using

                ' Group keys: more than one group key among a material's
                ' bindings = cross-group.
                Dim crossGroup As New Dictionary(Of Long, List(Of String))
                ' The HashSet collapses repeated Application names, so duplicate bindings never
                ' count as extra groups.
                For Each kvp In bindingsByMaterial
                    Dim groupKeys As New HashSet(Of String)
                    For Each appName In kvp.Value
                        ' Cone and DustCap fold into one key, so a material shared only between
                        ' them is not split. Any other Application is its own group. For example,
                        ' bindings Cone, DustCap and Spider on one material give the two groups
                        ' CONE_DUSTCAP and Spider.
                        If appName = "Cone" OrElse appName = "DustCap" Then
                            groupKeys.Add("CONE_DUSTCAP")
                        Else
                            groupKeys.Add(appName)
                        End If
                    Next
                    Dim groups As New List(Of String)(groupKeys)
                    ' The ordinal sort decides which group keeps the original row. It compares
                    ' character codes, so 'CONE_DUSTCAP' precedes 'Spider' because 'C' < 'S', but
                    ' it would follow 'Basket'.
                    groups.Sort(StringComparer.Ordinal)
                    ' Every material gets an entry here, including single-group ones. The loop
                    ' below filters them out.
                    crossGroup(kvp.Key) = groups
                Next

                Dim splitIds As New List(Of Long)
                For Each kvp In crossGroup
                    ' Only materials whose bindings span two or more groups are split. After a
                    ' successful run every material is bound by a single group, so a repeat run
                    ' finds nothing to split.
                    If kvp.Value.Count > 1 Then splitIds.Add(kvp.Key)
                Next

                ' ShowInGui has already been committed at this point, so this early exit leaves it
                ' in place.
                If splitIds.Count = 0 Then
                    ' Nothing to split — record the ShowInGui change and exit.
                    Try
                        If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                        File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 24: ShowInGui ensured; no cross-group materials to split{Environment.NewLine}{Environment.NewLine}")
                    Catch
                    End Try
                    Return
                End If

                ' Duplicate each cross-group material once per extra group.
                Dim copiesMade As New List(Of String)
                ' All copies and re-pointings for every split material share one transaction. A
                ' failure on any material rolls back every split, while the ShowInGui column
                ' remains.
                Using tx = conn.BeginTransaction()
                    For Each oldId In splitIds
                        Dim baseName As String = ""
                        Using nameCmd = conn.CreateCommand()
                            nameCmd.Transaction = tx
                            nameCmd.CommandText = "SELECT Name FROM Materials WHERE Id = @id"
                            nameCmd.Parameters.AddWithValue("@id", oldId)
                            ' The name is read once per original material and reused as the base
                            ' of every copy's name.
                            baseName = Convert.ToString(nameCmd.ExecuteScalar())
                        End Using

                        Dim groups = crossGroup(oldId)
                        ' Copy for every group except the first (lowest sort order).
                        For gi As Integer = 1 To groups.Count - 1
                            ' gi starts at 1. groups(0) keeps the original row and its bindings,
                            ' and each later group receives its own copy, so a material with three
                            ' groups produces two copies.
                            Dim groupKey As String = groups(gi)
                            ' The CONE_DUSTCAP key is shown as 'Cone/DustCap' and any other key is
                            ' used as it is. For example, "Paper" split for Spider becomes "Paper
                            ' (Spider)".
                            Dim suffix As String = If(groupKey = "CONE_DUSTCAP", "Cone/DustCap", groupKey)
                            Dim newName As String = baseName & " (" & suffix & ")"

                            ' Copy the Materials row (column-list clone; the Id
                            ' column auto-assigns).
                            Dim newId As Long
                            ' The column list names every copied column except Id. SQLite assigns
                            ' the new Id, and only Name differs from the source row.
                            Using cpCmd = conn.CreateCommand()
                                cpCmd.Transaction = tx
                                cpCmd.CommandText =
                                    "INSERT INTO Materials (Name, LegacyIds, Category, Subtype, IsotropyClass, " &
                                    "E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, Grammage, " &
                                    "LossFactor_Eta, TensileStrength, YieldStrength, ThermalConductivity, " &
                                    "SpecificHeat, CTE, Tg, TmaxOperating, ElecConductivity, " &
                                    "EmRefTable, EmRefId, TestMethodRef, Revision, RevisionDate, Notes, IsActive) " &
                                    "SELECT @newName, LegacyIds, Category, Subtype, IsotropyClass, " &
                                    "E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, Grammage, " &
                                    "LossFactor_Eta, TensileStrength, YieldStrength, ThermalConductivity, " &
                                    "SpecificHeat, CTE, Tg, TmaxOperating, ElecConductivity, " &
                                    "EmRefTable, EmRefId, TestMethodRef, Revision, RevisionDate, Notes, IsActive " &
                                    "FROM Materials WHERE Id = @old"
                                cpCmd.Parameters.AddWithValue("@newName", newName)
                                cpCmd.Parameters.AddWithValue("@old", oldId)
                                cpCmd.ExecuteNonQuery()
                            End Using

                            ' last_insert_rowid reports the most recent insert on this connection.
                            ' It must be read here, before the provenance INSERT below replaces
                            ' it.
                            Using idCmd = conn.CreateCommand()
                                idCmd.Transaction = tx
                                idCmd.CommandText = "SELECT last_insert_rowid()"
                                newId = Convert.ToInt64(idCmd.ExecuteScalar())
                            End Using

                            ' Carry the provenance history onto the copy.
                            Using pvCmd = conn.CreateCommand()
                                ' Copies every provenance row of the original onto the new Id,
                                ' with BindingId and the dates unchanged. The original rows stay,
                                ' so both materials keep the same history.
                                pvCmd.Transaction = tx
                                pvCmd.CommandText =
                                    "INSERT INTO MaterialProvenance (MaterialId, BindingId, ColumnName, " &
                                    "ProvenanceLevel, Source, Method, RecordedDate, Notes) " &
                                    "SELECT @new, BindingId, ColumnName, ProvenanceLevel, Source, Method, " &
                                    "RecordedDate, Notes FROM MaterialProvenance WHERE MaterialId = @old"
                                pvCmd.Parameters.AddWithValue("@new", newId)
                                pvCmd.Parameters.AddWithValue("@old", oldId)
                                pvCmd.ExecuteNonQuery()
                            End Using

                            ' Re-point this group's bindings to the copy.
                            Using bpCmd = conn.CreateCommand()
                                bpCmd.Transaction = tx
                                ' CONE_DUSTCAP moves both Cone and DustCap bindings. Other groups
                                ' match only their own Application. Only rows still pointing at
                                ' oldId move, so the bindings of groups(0) stay on the original.
                                If groupKey = "CONE_DUSTCAP" Then
                                    bpCmd.CommandText = "UPDATE ApplicationBindings SET MaterialId = @new " &
                                                        "WHERE MaterialId = @old AND Application IN ('Cone','DustCap')"
                                Else
                                    bpCmd.CommandText = "UPDATE ApplicationBindings SET MaterialId = @new " &
                                                        "WHERE MaterialId = @old AND Application = @app"
                                    bpCmd.Parameters.AddWithValue("@app", groupKey)
                                End If
                                ' Parameters are matched by name, so the order in which @new, @old
                                ' and @app are added does not matter.
                                bpCmd.Parameters.AddWithValue("@new", newId)
                                bpCmd.Parameters.AddWithValue("@old", oldId)
                                bpCmd.ExecuteNonQuery()
                            End Using

                            ' Adds a log entry such as "Paper -> 'Paper (Spider)'".
                            copiesMade.Add(String.Format("{0} -> '{1}'", baseName, newName))
                        Next gi
                    Next oldId

                    ' The new rows, provenance copies and re-pointed bindings all become visible
                    ' at this Commit.
                    tx.Commit()
                End Using

                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    ' The log reports how many original materials were split and how many copies
                    ' were made, followed by one line per copy.
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 24 applied: ShowInGui added; un-shared {splitIds.Count} materials into {copiesMade.Count} copies:{Environment.NewLine}" & String.Join(Environment.NewLine, copiesMade) & Environment.NewLine & Environment.NewLine)
                Catch
                End Try

            Catch ex As Exception
                ' A failure here means the split transaction rolled back. ShowInGui may already be
                ' present, because it committed separately.
                Try
                    If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
                    File.AppendAllText(diagPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 24 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
            End Try
        End Sub

    End Class
End Namespace
