Imports Microsoft.Data.Sqlite

Namespace Data
    Partial Public Class DatabaseContext
        Implements IDisposable

        Private Function ColumnExists(conn As SqliteConnection, tableName As String, columnName As String) As Boolean
            Using cmd = conn.CreateCommand()
                cmd.CommandText = $"PRAGMA table_info({tableName})"
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        If reader.GetString(1).Equals(columnName, StringComparison.OrdinalIgnoreCase) Then
                            Return True
                        End If
                    End While
                End Using
            End Using
            ' Reached when no column name matched, including when the table is missing or has no
            ' columns.
            Return False
        End Function

        ''' <summary>
        ''' Counts sqlite_master entries of type 'table' with the given name. The = comparison uses
        ''' SQLite's default binary collation, so the match is exact and case-sensitive, unlike
        ''' ColumnExists. A view with the same name does not count.
        ''' </summary>
        Private Function TableExists(conn As SqliteConnection, tableName As String) As Boolean
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@n"
                cmd.Parameters.AddWithValue("@n", tableName)
                ' COUNT(*) always returns one row, so ExecuteScalar yields a number. The result is
                ' 0 or 1, because table names are unique in the schema.
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Function

        '----------------------------------------------------------------------------------
        ' Migration v5 — DB Consolidation (two-layer materials + provenance + parts)
        ' Per DB_Migration_Spec_v1.md. Idempotent, one transaction.
        '----------------------------------------------------------------------------------
        Private Sub RunMigration11(conn As SqliteConnection)
            ' Collects one message per change actually made. The messages are written to the
            ' diagnostic file only when at least one exists, so a rerun that finds everything
            ' already done writes nothing.
            Dim log As New List(Of String)
            ' Both the success entry and the failure entry are appended to this one file.
            Dim diagFolder = "C:\Projects\FenneLioSolution\Diagnostic Files"
            Dim diagFile = System.IO.Path.Combine(diagFolder, "Migration_v5_Diag.txt")

            ' Any exception from the probes or the transaction lands in the outer Catch. Leaving
            ' the Using block for the transaction without Commit rolls every step back, so the
            ' database keeps its old shape.
            Try
                ' Capture pre-state for guards/branching
                Dim hasMaterialsTable = TableExists(conn, "Materials")
                ' Every guard is read before BeginTransaction. These probe commands carry no
                ' transaction, and reading the starting state once also decides which steps run. A
                ' rerun therefore skips the columns and rebuilds it already applied.
                Dim hasEmEta = ColumnExists(conn, "FormerMaterials", "ElecConductivity_MSm")
                Dim hasAnodised = ColumnExists(conn, "FormerMaterials", "AnodisedFlag")
                ' A table is rebuilt only if it exists and still lacks BindingId. The rebuilt
                ' shape has BindingId, so after one successful run these flags are all False.
                Dim rebuildSpiders = TableExists(conn, "Spiders") AndAlso Not ColumnExists(conn, "Spiders", "BindingId")
                Dim rebuildSurrounds = TableExists(conn, "Surrounds") AndAlso Not ColumnExists(conn, "Surrounds", "BindingId")
                Dim rebuildCones = TableExists(conn, "Cones") AndAlso Not ColumnExists(conn, "Cones", "BindingId")
                Dim hasSteelMaterials = TableExists(conn, "SteelMaterials")
                Dim curveTableNames As New List(Of String)
                ' Only the tables found here are dropped in Step 5, so a missing table never
                ' causes a DROP error. A table that still holds rows is kept, so its data stays.
                For Each ct In {"BHCurves", "DemagCurves", "MechanicalProperties", "ThermalProperties"}
                    If TableExists(conn, ct) Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = $"SELECT EXISTS(SELECT 1 FROM {ct})"
                            If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then curveTableNames.Add(ct)
                        End Using
                    End If
                Next
                ' Stays Nothing unless a rebuild is pending and the view exists. Nothing tells
                ' Step 3 to leave the view alone.
                Dim supplierSummarySql As String = Nothing
                ' The view's SQL is only needed when a table it may depend on is about to be
                ' replaced. Without a pending rebuild, the view is never read or touched.
                If rebuildSpiders OrElse rebuildSurrounds OrElse rebuildCones Then
                    Using cmd = conn.CreateCommand()
                        cmd.CommandText = "SELECT sql FROM sqlite_master WHERE type='view' AND name='vw_SupplierSummary'"
                        Dim obj = cmd.ExecuteScalar()
                        ' sqlite_master stores the full CREATE VIEW statement. Replaying this text
                        ' later recreates the view exactly as it was.
                        If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then supplierSummarySql = CStr(obj)
                    End Using
                End If

                ' Every change from here to Commit runs in this one transaction. The steps
                ' therefore succeed or fail together.
                Using tx = conn.BeginTransaction()
                    ' Each statement runs on a fresh command bound to tx. Microsoft.Data.Sqlite
                    ' rejects commands that lack the transaction while one is pending on the
                    ' connection.
                    Dim Exec = Sub(sql As String)
                                   Using execCmd = conn.CreateCommand()
                                       execCmd.Transaction = tx
                                       execCmd.CommandText = sql
                                       execCmd.ExecuteNonQuery()
                                   End Using
                               End Sub

                    '--------------------------------------------------------------
                    ' Step 1.1 + Step 2: New tables (all CREATE TABLE IF NOT EXISTS)
                    '--------------------------------------------------------------
                    If Not hasMaterialsTable Then log.Add("Created materials layer tables")

                    ' Each statement uses IF NOT EXISTS, so running the list on a database that
                    ' already has these tables changes nothing. The "Created materials layer
                    ' tables" message is logged only when Materials was absent before the run.
                    ' Materials comes first, followed by ApplicationBindings, then the tables that
                    ' reference them.
                    Dim createStatements = {
                        "CREATE TABLE IF NOT EXISTS Materials ( Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT NOT NULL UNIQUE, LegacyIds TEXT, Category TEXT, Subtype TEXT, IsotropyClass TEXT, E_x REAL, E_y REAL, E_z REAL, G_xy REAL, G_yz REAL, G_xz REAL, Nu_xy REAL, Nu_yz REAL, Nu_xz REAL, Density REAL, Grammage REAL, LossFactor_Eta REAL, TensileStrength REAL, YieldStrength REAL, ThermalConductivity REAL, SpecificHeat REAL, CTE REAL, Tg REAL, TmaxOperating REAL, ElecConductivity REAL, EmRefTable TEXT, EmRefId INTEGER, TestMethodRef TEXT, Revision INTEGER DEFAULT 1, RevisionDate TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')))",
                        "CREATE TABLE IF NOT EXISTS ApplicationBindings ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MaterialId INTEGER NOT NULL, Application TEXT NOT NULL, OrientationFrame TEXT, ConstructionForm TEXT, StrainRegime TEXT, EffectiveE REAL, ActiveModelBlockId INTEGER, ActivePropertyFlags TEXT, BindingStatus TEXT NOT NULL DEFAULT 'usable', Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (MaterialId) REFERENCES Materials(Id) ON DELETE CASCADE, UNIQUE(MaterialId, Application, ConstructionForm, StrainRegime))",
                        "CREATE TABLE IF NOT EXISTS MaterialModelBlocks ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MaterialId INTEGER NOT NULL, ModelType TEXT NOT NULL, ParamsJson TEXT, Status TEXT NOT NULL DEFAULT 'reserved', ProvenanceLevel TEXT, Source TEXT, RecordedDate TEXT, Notes TEXT, FOREIGN KEY (MaterialId) REFERENCES Materials(Id) ON DELETE CASCADE, UNIQUE(MaterialId, ModelType))",
                        "CREATE TABLE IF NOT EXISTS MaterialProvenance ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MaterialId INTEGER NOT NULL, BindingId INTEGER, ColumnName TEXT NOT NULL, ProvenanceLevel TEXT NOT NULL CHECK (ProvenanceLevel IN ('placeholder','literature','card','verified','measured','klippel_validated')), Source TEXT, Method TEXT, RecordedDate TEXT, Notes TEXT, FOREIGN KEY (MaterialId) REFERENCES Materials(Id) ON DELETE CASCADE, FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id) ON DELETE CASCADE, UNIQUE(MaterialId, BindingId, ColumnName))",
                        "CREATE TABLE IF NOT EXISTS MaterialThickness ( Id INTEGER PRIMARY KEY AUTOINCREMENT, BindingId INTEGER NOT NULL, Thickness_mm REAL NOT NULL, ShellVsSolid TEXT, SortOrder INTEGER DEFAULT 0, Notes TEXT, FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id) ON DELETE CASCADE, UNIQUE(BindingId, Thickness_mm))",
                        "CREATE TABLE IF NOT EXISTS CurveTables ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MaterialId INTEGER NOT NULL, CurveType TEXT NOT NULL, Condition TEXT NOT NULL DEFAULT '', PointIndex INTEGER NOT NULL, X REAL NOT NULL, Y REAL NOT NULL, ProvenanceLevel TEXT, Source TEXT, FOREIGN KEY (MaterialId) REFERENCES Materials(Id) ON DELETE CASCADE, UNIQUE(MaterialId, CurveType, Condition, PointIndex))",
                        "CREATE TABLE IF NOT EXISTS MagnetGradeExt ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MagnetID INTEGER NOT NULL UNIQUE, GradeNumber TEXT, TempSuffix TEXT, Hci_kAm REAL, BrTempCoeff_pctC REAL, HciTempCoeff_pctC REAL, Resistivity_uOhm_cm REAL, SecondQuadrantCurveType TEXT, RareEarthFlag INTEGER DEFAULT 0, ProvenanceLevel TEXT, Source TEXT, Notes TEXT, FOREIGN KEY (MagnetID) REFERENCES MagnetBHMaterials(ID) ON DELETE CASCADE)",
                        "CREATE TABLE IF NOT EXISTS WireConductorMaterials ( Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT NOT NULL UNIQUE, Category TEXT NOT NULL DEFAULT 'Winding', Resistivity_uOhm_cm REAL, IACS_pct REAL, Density_gcm3 REAL, TCR_perC REAL, CTE_ppm REAL, Tensile_MPa REAL, PlatingType TEXT, WireTypeMatch TEXT, ProvenanceLevel TEXT, Source TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1)",
                        "CREATE TABLE IF NOT EXISTS WireInsulation ( Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT NOT NULL UNIQUE, BuildGrade TEXT, EnamelChemistry TEXT, TempClass_C REAL, SelfBondType TEXT, BondActivation_C REAL, Notes TEXT, IsActive INTEGER DEFAULT 1)",
                        "CREATE TABLE IF NOT EXISTS VoiceCoilParts ( Id INTEGER PRIMARY KEY AUTOINCREMENT, SupplierId INTEGER NOT NULL DEFAULT 1, CategoryName TEXT NOT NULL DEFAULT 'Standard', UnitSystem TEXT NOT NULL DEFAULT 'Metric', SortOrder INTEGER NOT NULL DEFAULT 0, PartNumber TEXT NOT NULL, VCID REAL, WindingHeight REAL, OverallHeight REAL, FormerODAboveWind REAL, Layers INTEGER, SteppedConfig TEXT, WireTypeId INTEGER, FormerMaterialId INTEGER, CollarMaterialId INTEGER, LeadWireId INTEGER, DCR REAL, Mass REAL, ParamsJson TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), FOREIGN KEY (WireTypeId) REFERENCES WireTypes(Id), FOREIGN KEY (FormerMaterialId) REFERENCES FormerMaterials(Id), FOREIGN KEY (CollarMaterialId) REFERENCES CollarMaterials(Id), FOREIGN KEY (LeadWireId) REFERENCES LeadWireMaterials(Id))",
                        "CREATE TABLE IF NOT EXISTS DustCapParts ( Id INTEGER PRIMARY KEY AUTOINCREMENT, SupplierId INTEGER NOT NULL DEFAULT 1, CategoryName TEXT NOT NULL DEFAULT 'Standard', UnitSystem TEXT NOT NULL DEFAULT 'Metric', SortOrder INTEGER NOT NULL DEFAULT 0, PartNumber TEXT NOT NULL, Diameter REAL, Height REAL, Mass REAL, MaterialId INTEGER, BindingId INTEGER, ParamsJson TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), FOREIGN KEY (MaterialId) REFERENCES Materials(Id), FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id))"
                    }

                    ' Statements run in array order, within the transaction.
                    For Each stmt In createStatements
                        Exec(stmt)
                    Next

                    '--------------------------------------------------------------
                    ' Step 1.2: additive columns on existing tables (guarded)
                    '--------------------------------------------------------------
                    If Not hasEmEta Then
                        ' SQLite adds the column to every existing row with a NULL value.
                        Exec("ALTER TABLE FormerMaterials ADD COLUMN ElecConductivity_MSm REAL")
                        log.Add("FormerMaterials: added ElecConductivity_MSm")
                    End If

                    If Not hasAnodised Then
                        ' Existing rows read the declared default 0 for the new column, so no
                        ' backfill is needed.
                        Exec("ALTER TABLE FormerMaterials ADD COLUMN AnodisedFlag INTEGER DEFAULT 0")
                        log.Add("FormerMaterials: added AnodisedFlag")
                    End If

                    '--------------------------------------------------------------
                    ' Step 3: rebuild Spiders / Surrounds / Cones to parts-layer shape
                    '--------------------------------------------------------------
                    ' Drop the supplier summary view if present (recreated after rebuild)
                    If supplierSummarySql IsNot Nothing Then
                        ' Runs only when the view's SQL was captured, so the view is known to
                        ' exist and a plain DROP VIEW cannot fail on a missing view. With the view
                        ' removed, no view names the old tables while they are dropped and the new
                        ' tables are renamed.
                        Exec("DROP VIEW vw_SupplierSummary")
                    End If

                    ' Spiders: Compliance + Mass already exist in legacy form.
                    ' Add: OuterDiameter, InnerDiameter, Height, RollCount,
                    '      RollGeometryRef, MaterialId, BindingId, ParamsJson.
                    If rebuildSpiders Then
                        ' SQLite cannot add these columns, foreign keys and column order in place.
                        ' The table is therefore rebuilt: create the new shape, copy the rows,
                        ' drop the old table, then rename the new one.
                        Exec("CREATE TABLE Spiders_new ( Id INTEGER PRIMARY KEY AUTOINCREMENT, SupplierId INTEGER NOT NULL DEFAULT 1, CategoryName TEXT NOT NULL DEFAULT 'Standard', UnitSystem TEXT NOT NULL DEFAULT 'Metric', SortOrder INTEGER NOT NULL DEFAULT 0, PartNumber TEXT NOT NULL, OuterDiameter REAL, InnerDiameter REAL, Height REAL, RollCount INTEGER, RollGeometryRef TEXT, Compliance REAL, Mass REAL, MaterialType TEXT, MaterialId INTEGER, BindingId INTEGER, ParamsJson TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), FOREIGN KEY (MaterialId) REFERENCES Materials(Id), FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id))")
                        ' The INSERT copies Id explicitly, so rows elsewhere that store a spider
                        ' Id still point at the same row. RollCount, RollGeometryRef, MaterialId,
                        ' BindingId and ParamsJson start as NULL in every copied row.
                        Exec("INSERT INTO Spiders_new (Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, InnerDiameter, Height, Compliance, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate) SELECT Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, InnerDiameter, Height, Compliance, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate FROM Spiders")
                        Exec("DROP TABLE Spiders")
                        ' The rename happens only after the old table is dropped, so the new table
                        ' takes the original name that other code queries.
                        Exec("ALTER TABLE Spiders_new RENAME TO Spiders")
                        log.Add("Spiders rebuilt to parts-layer shape")
                    End If

                    If rebuildSurrounds Then
                        ' Same create, copy, drop, rename sequence as Spiders. Here the added
                        ' columns are ConstructionForm, MaterialId, BindingId and ParamsJson.
                        Exec("CREATE TABLE Surrounds_new ( Id INTEGER PRIMARY KEY AUTOINCREMENT, SupplierId INTEGER NOT NULL DEFAULT 1, CategoryName TEXT NOT NULL DEFAULT 'Standard', UnitSystem TEXT NOT NULL DEFAULT 'Metric', SortOrder INTEGER NOT NULL DEFAULT 0, PartNumber TEXT NOT NULL, OuterDiameter REAL, InnerDiameter REAL, RollWidth REAL, RollHeight REAL, ConstructionForm TEXT, Compliance REAL, Mass REAL, MaterialType TEXT, MaterialId INTEGER, BindingId INTEGER, ParamsJson TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), FOREIGN KEY (MaterialId) REFERENCES Materials(Id), FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id))")
                        ' Ids are kept as in the old table. ConstructionForm, MaterialId,
                        ' BindingId and ParamsJson are left NULL.
                        Exec("INSERT INTO Surrounds_new (Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, InnerDiameter, RollWidth, RollHeight, Compliance, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate) SELECT Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, InnerDiameter, RollWidth, RollHeight, Compliance, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate FROM Surrounds")
                        Exec("DROP TABLE Surrounds")
                        Exec("ALTER TABLE Surrounds_new RENAME TO Surrounds")
                        log.Add("Surrounds rebuilt to parts-layer shape")
                    End If

                    If rebuildCones Then
                        ' Same rebuild sequence again. The new shape adds ProfileRef, MaterialId,
                        ' BindingId and ParamsJson to the legacy cone columns.
                        Exec("CREATE TABLE Cones_new ( Id INTEGER PRIMARY KEY AUTOINCREMENT, SupplierId INTEGER NOT NULL DEFAULT 1, CategoryName TEXT NOT NULL DEFAULT 'Standard', UnitSystem TEXT NOT NULL DEFAULT 'Metric', SortOrder INTEGER NOT NULL DEFAULT 0, PartNumber TEXT NOT NULL, OuterDiameter REAL, NeckDiameter REAL, Height REAL, Mass REAL, ProfileRef TEXT, MaterialType TEXT, MaterialId INTEGER, BindingId INTEGER, ParamsJson TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id), FOREIGN KEY (MaterialId) REFERENCES Materials(Id), FOREIGN KEY (BindingId) REFERENCES ApplicationBindings(Id))")
                        ' Ids are kept. ProfileRef, MaterialId, BindingId and ParamsJson are left
                        ' NULL in every copied row.
                        Exec("INSERT INTO Cones_new (Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, NeckDiameter, Height, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate) SELECT Id, SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, NeckDiameter, Height, Mass, MaterialType, Notes, IsActive, CreatedDate, ModifiedDate FROM Cones")
                        Exec("DROP TABLE Cones")
                        Exec("ALTER TABLE Cones_new RENAME TO Cones")
                        log.Add("Cones rebuilt to parts-layer shape")
                    End If

                    ' Recreate supplier summary view if dropped
                    If supplierSummarySql IsNot Nothing Then
                        ' Replays the captured CREATE VIEW text after all rebuilds have finished,
                        ' so the view binds to the newly named tables.
                        Exec(supplierSummarySql)
                    End If

                    '--------------------------------------------------------------
                    ' Step 4: Steel consolidation — dedup SteelMaterials
                    '--------------------------------------------------------------
                    If hasSteelMaterials Then
                        Using cmd = conn.CreateCommand()
                            cmd.Transaction = tx
                            ' Keeps the lowest Id in each (SupplierId, MaterialName) group, plus
                            ' any row referenced by FrontPlates, BackPlates or TPieces. Example:
                            ' Ids 3, 7 and 9 share a supplier and name, and FrontPlates uses 9. Id
                            ' 3 survives as the group minimum, Id 9 survives as referenced, and
                            ' only Id 7 is deleted. Rows whose MaterialName is NULL form one group
                            ' per supplier. The IS NOT NULL filters matter, because NOT IN against
                            ' a list containing NULL would match nothing and delete no rows.
                            cmd.CommandText = "DELETE FROM SteelMaterials " &
                                "WHERE Id NOT IN ( " &
                                "SELECT MIN(Id) FROM SteelMaterials GROUP BY SupplierId, MaterialName" &
                                ") " &
                                "AND Id NOT IN (SELECT MaterialId FROM FrontPlates WHERE MaterialId IS NOT NULL) " &
                                "AND Id NOT IN (SELECT MaterialId FROM BackPlates WHERE MaterialId IS NOT NULL) " &
                                "AND Id NOT IN (SELECT MaterialId FROM TPieces WHERE MaterialId IS NOT NULL)"
                            ' ExecuteNonQuery returns the number of rows deleted. A clean table
                            ' gives 0, and then nothing is logged.
                            Dim removed = cmd.ExecuteNonQuery()
                            If removed > 0 Then
                                log.Add($"SteelMaterials: removed {removed} duplicate rows")
                            End If
                        End Using
                    End If

                    '--------------------------------------------------------------
                    ' Step 5: Materials subsumption — drop subsumed tables.
                    '--------------------------------------------------------------
                    For Each ct In curveTableNames
                        ' The names come from the fixed list checked before the transaction.
                        ' Interpolating them into the SQL therefore only ever produces one of
                        ' those four DROP statements.
                        Exec($"DROP TABLE {ct}")
                        log.Add($"Dropped {ct}")
                    Next

                    '--------------------------------------------------------------
                    ' Mark version
                    '--------------------------------------------------------------
                    Exec(
                        "INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description) " &
                        "VALUES (5, datetime('now')," &
                        " 'DB consolidation: two-layer materials + provenance + parts layer (DB_Migration_Spec_v1)')")

                    ' Commit happens only after every step succeeded. Any earlier exception skips
                    ' it, and disposing tx rolls back.
                    tx.Commit()
                End Using

                ' Write diagnostic
                If log.Count > 0 Then
                    ' The success entry is written after Commit. A failure here is swallowed by
                    ' the empty Catch, so it can never undo or report a failure for a migration
                    ' that was already committed.
                    Try
                        ' Creates the folder on first use, so AppendAllText has a place to write.
                        If Not System.IO.Directory.Exists(diagFolder) Then
                            System.IO.Directory.CreateDirectory(diagFolder)
                        End If
                        ' Produces a timestamped header line followed by one line per logged
                        ' change. Example: "… Migration 11 applied:" then "FormerMaterials: added
                        ' AnodisedFlag" and "Spiders rebuilt to parts-layer shape".
                        Dim entry = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 11 applied:{Environment.NewLine}{String.Join(Environment.NewLine, log)}{Environment.NewLine}"
                        ' Appends, so entries from earlier runs stay in the file.
                        System.IO.File.AppendAllText(diagFile, entry)
                    Catch
                        ' Diagnostic write should not fail the migration
                    End Try
                End If

            Catch ex As Exception
                ' Logging the failure is also wrapped, so an I/O error here cannot escape the
                ' method.
                Try
                    If Not System.IO.Directory.Exists(diagFolder) Then
                        System.IO.Directory.CreateDirectory(diagFolder)
                    End If
                    ' Only ex.Message is recorded, without the stack trace. At this point the
                    ' transaction has already been rolled back.
                    System.IO.File.AppendAllText(diagFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 11 FAILED: {ex.Message}{Environment.NewLine}")
                Catch
                End Try
                ' Do not rethrow — app continues with old schema
            End Try
        End Sub

    End Class
End Namespace
