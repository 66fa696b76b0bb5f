Imports System
Imports System.Data
Imports System.IO
Imports System.Reflection
Imports Microsoft.Data.Sqlite

Namespace Data
Partial Public Class DatabaseContext
    Implements IDisposable

    ''' <summary>
    ''' Migration 29: seed ConeSizes reference table and register initial categories.
    ''' Idempotent: skips if ConeSizes already has rows. Seeds 7 categories and 53 sizes.
    ''' </summary>
    Private Sub RunMigration29(conn As SqliteConnection)
        ' Migrations 29, 30 and 31 all append to this one log file. Each migration creates the
        ' folder on demand before every write.
        Const DiagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
        Dim diagPath = Path.Combine(DiagDir, "Migration_v5_Diag.txt")

        ' Every failure, including a missing ConeSizes table in the count query below, is caught
        ' and logged rather than rethrown. The caller therefore carries on even when the seed did
        ' not happen.
        Try
            ' Bail if ConeSizes already has rows.
            Dim existingCount As Integer = 0
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM ConeSizes"
                existingCount = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Any existing row, even one added by a user, skips the whole migration, categories
            ' included. A partly seeded table is never topped up.
            If existingCount > 0 Then Return

            ' Categories and sizes go in under one transaction. If any insert throws, the
            ' transaction is disposed without Commit and rolled back, so ConeSizes stays empty and
            ' the next run retries from scratch.
            Using tx = conn.BeginTransaction()
                ' 1. Categories.
                Dim categories As New List(Of Object())
                ' Each entry is {CategoryName, IsDefault, IncludeInProgram}. Only this category is
                ' flagged as the default, and all seven are included in the program.
                categories.Add(New Object() {"Round Imperial (Standard)", 1, 1})
                categories.Add(New Object() {"Tweeter/Dome", 0, 1})
                categories.Add(New Object() {"Round Imperial (Small)", 0, 1})
                categories.Add(New Object() {"Round Metric", 0, 1})
                categories.Add(New Object() {"Oval Imperial", 0, 1})
                categories.Add(New Object() {"Oval Metric", 0, 1})
                categories.Add(New Object() {"Rectangle", 0, 1})

                For Each cat In categories
                    Using cmd = conn.CreateCommand()
                        ' Microsoft.Data.Sqlite will not run a command on a connection with a
                        ' pending transaction unless the command is enlisted in it, so every
                        ' command created here sets Transaction.
                        cmd.Transaction = tx
                        ' The upsert lets a rerun succeed when a category row already exists.
                        ' SQLite accepts this ON CONFLICT target only if (SupplierId, TableName,
                        ' CategoryName) has a unique index or constraint. On a clash, only the two
                        ' flags are overwritten.
                        cmd.CommandText =
                            "INSERT INTO Categories " &
                            "(SupplierId, TableName, CategoryName, IsDefault, IncludeInProgram) " &
                            "VALUES (1, 'ConeSizes', @n, @d, @i) " &
                            "ON CONFLICT(SupplierId, TableName, CategoryName) " &
                            "DO UPDATE SET IsDefault = excluded.IsDefault, " &
                            "IncludeInProgram = excluded.IncludeInProgram"
                        cmd.Parameters.AddWithValue("@n", cat(0))
                        cmd.Parameters.AddWithValue("@d", cat(1))
                        cmd.Parameters.AddWithValue("@i", cat(2))
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' 2. Seed ConeSizes.
                Dim dq As String = """"

                ' SortOrder and SizeIndex are both integers scoped per (SupplierId, CategoryName).
                ' UnitSystem: "Standard" for Imperial rows, "Metric" for Metric rows.
                ' OD is empty ("") for rows where outer diameter is not specified.
                Dim coneSizes As New List(Of String())
                ' Each entry is {CategoryName, UnitSystem, index, SizeName, Sd, DiameterOD}. dq
                ' appends a literal double-quote character, so this SizeName is stored as 1/2
                ' followed by ". The category name must match a category registered above exactly.
                coneSizes.Add(New String() {"Tweeter/Dome", "Standard", "1", "1/2" & dq, "0.00005", "12.7"})
                coneSizes.Add(New String() {"Tweeter/Dome", "Standard", "2", "3/4" & dq, "0.00015", "19.05"})
                coneSizes.Add(New String() {"Tweeter/Dome", "Standard", "3", "1" & dq, "0.00025", "25.4"})
                coneSizes.Add(New String() {"Tweeter/Dome", "Standard", "4", "1.25" & dq, "0.0004", "31.75"})
                coneSizes.Add(New String() {"Tweeter/Dome", "Standard", "5", "1.5" & dq, "0.0006", "38.1"})
                coneSizes.Add(New String() {"Round Imperial (Small)", "Standard", "1", "2" & dq, "0.0012", "50.8"})
                coneSizes.Add(New String() {"Round Imperial (Small)", "Standard", "2", "2.5" & dq, "0.0018", "63.5"})
                coneSizes.Add(New String() {"Round Imperial (Small)", "Standard", "3", "3" & dq, "0.0028", "76.2"})
                coneSizes.Add(New String() {"Round Imperial (Small)", "Standard", "4", "3.5" & dq, "0.0039", "88.9"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "1", "4" & dq, "0.0055", "101.6"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "2", "5.25" & dq, "0.0087", "133.35"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "3", "6" & dq, "0.011", "152.4"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "4", "6.5" & dq, "0.0132", "165.1"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "5", "7" & dq, "0.0165", "177.8"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "6", "8" & dq, "0.022", "203.2"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "7", "9" & dq, "0.03", "228.6"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "8", "10" & dq, "0.0348", "254.0"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "9", "12" & dq, "0.0505", "304.8"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "10", "15" & dq, "0.085", "381.0"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "11", "18" & dq, "0.12", "457.2"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "12", "21" & dq, "0.165", "533.4"})
                coneSizes.Add(New String() {"Round Imperial (Standard)", "Standard", "13", "23" & dq, "0.198", "584.2"})

                ' Metric rows carry an mm suffix in SizeName instead of dq. Their index restarts
                ' at 1, because numbering is per category.
                coneSizes.Add(New String() {"Round Metric", "Metric", "1", "25mm", "0.00025", "25.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "2", "50mm", "0.0012", "50.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "3", "76mm", "0.0028", "76.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "4", "100mm", "0.0055", "100.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "5", "130mm", "0.0087", "130.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "6", "150mm", "0.011", "150.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "7", "165mm", "0.0132", "165.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "8", "175mm", "0.0148", "175.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "9", "180mm", "0.0165", "180.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "10", "200mm", "0.022", "200.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "11", "220mm", "0.0268", "220.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "12", "250mm", "0.0348", "250.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "13", "300mm", "0.0505", "300.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "14", "380mm", "0.085", "380.0"})
                coneSizes.Add(New String() {"Round Metric", "Metric", "15", "460mm", "0.12", "460.0"})

                ' Oval and rectangular rows leave the last field empty, and the insert below turns
                ' that into NULL DiameterOD.
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "1", "3x5" & dq, "0.0045", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "2", "4x6" & dq, "0.0065", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "3", "5x7" & dq, "0.010", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "4", "6x8" & dq, "0.0155", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "5", "6x9" & dq, "0.0207", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "6", "7x10" & dq, "0.026", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "7", "4x10" & dq, "0.013", ""})
                coneSizes.Add(New String() {"Oval Imperial", "Standard", "8", "8x12" & dq, "0.04", ""})

                coneSizes.Add(New String() {"Oval Metric", "Metric", "1", "100x150mm", "0.010", ""})
                coneSizes.Add(New String() {"Oval Metric", "Metric", "2", "130x180mm", "0.0155", ""})
                coneSizes.Add(New String() {"Oval Metric", "Metric", "3", "150x200mm", "0.0195", ""})
                coneSizes.Add(New String() {"Oval Metric", "Metric", "4", "150x230mm", "0.0207", ""})
                coneSizes.Add(New String() {"Oval Metric", "Metric", "5", "175x250mm", "0.026", ""})

                coneSizes.Add(New String() {"Rectangle", "Standard", "1", "1.75x4" & dq, "0.0024", ""})
                coneSizes.Add(New String() {"Rectangle", "Standard", "2", "2x5" & dq, "0.004", ""})
                coneSizes.Add(New String() {"Rectangle", "Standard", "3", "2x6" & dq, "0.005", ""})

                Dim seeded As Integer = 0
                For Each row In coneSizes
                    ' row(0)=CategoryName, row(1)=UnitSystem, row(2)=SortOrder/SizeIndex (int string),
                    ' row(3)=SizeName, row(4)=Sd, row(5)=DiameterOD (empty string means NULL)
                    Using cmd = conn.CreateCommand()
                        cmd.Transaction = tx
                        cmd.CommandText =
                            "INSERT INTO ConeSizes " &
                            "(SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, " &
                            "SizeName, Sd, DiameterOD, IsActive) " &
                            "VALUES (1, @cat, @units, @sort, @idx, @name, @sd, @od, 1)"
                        cmd.Parameters.AddWithValue("@cat", row(0))
                        cmd.Parameters.AddWithValue("@units", row(1))
                        ' The same parsed integer feeds both SortOrder and SizeIndex, so the two
                        ' columns are equal for every seeded row. InvariantCulture keeps parsing
                        ' independent of the machine's locale, which matters for the Sd and
                        ' diameter text such as "0.00005".
                        cmd.Parameters.AddWithValue("@sort", Integer.Parse(row(2), Global.System.Globalization.CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@idx", Integer.Parse(row(2), Global.System.Globalization.CultureInfo.InvariantCulture))
                        cmd.Parameters.AddWithValue("@name", row(3))
                        cmd.Parameters.AddWithValue("@sd", Double.Parse(row(4), Global.System.Globalization.CultureInfo.InvariantCulture))
                        ' An empty string becomes NULL instead of being parsed, because
                        ' Double.Parse would throw on "" and abort the whole seed.
                        If String.IsNullOrEmpty(row(5)) Then
                            cmd.Parameters.AddWithValue("@od", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@od", Double.Parse(row(5), Global.System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        ' Each insert adds 1 when it succeeds, so seeded is 53 after a full run.
                        ' That value is what the log reports.
                        seeded += cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Commit comes before the log write. A failure writing the log is swallowed and
                ' cannot undo the seed.
                tx.Commit()

                Try
                    If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                    File.AppendAllText(diagPath,
                        $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 29 applied (ConeSizes seed): " &
                        $"{categories.Count} categories registered, {seeded} sizes seeded" &
                        $"{Environment.NewLine}")
                Catch
                    ' Diagnostic write failure is non-fatal.
                End Try
            End Using
        Catch ex As Exception
            ' The failure message is the only record of a failed seed. A failure to write it is
            ' also swallowed.
            Try
                If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                File.AppendAllText(diagPath,
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 29 FAILED: {ex.Message}" &
                    $"{Environment.NewLine}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Migration 30: add ShowInGui column to ConeSizes for Source Database GUI visibility filtering.
    ''' Default value 1 (visible) preserves GUI behavior after migration for existing rows.
    ''' </summary>
    Private Sub RunMigration30(conn As SqliteConnection)
        ' Uses the same log file as migrations 29 and 31.
        Const DiagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
        Dim diagPath = Path.Combine(DiagDir, "Migration_v5_Diag.txt")

        Try
            ' The existence check makes this migration safe to call on every start. SQLite has no
            ' ADD COLUMN IF NOT EXISTS, and a second ALTER would throw on the duplicate column.
            If ColumnExists(conn, "ConeSizes", "ShowInGui") Then Return

            Using cmd = conn.CreateCommand()
                ' SQLite only allows adding a NOT NULL column when it has a non-NULL default. That
                ' default also fills every existing row with 1. This runs outside any transaction.
                cmd.CommandText =
                    "ALTER TABLE ConeSizes ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
            End Using

            Try
                If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                File.AppendAllText(diagPath,
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 30 applied: " &
                    $"ShowInGui column added to ConeSizes (default 1){Environment.NewLine}")
            Catch
            End Try
        Catch ex As Exception
            ' Failure is logged and swallowed, leaving the table without the column until a later
            ' call succeeds.
            Try
                If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                File.AppendAllText(diagPath,
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 30 FAILED: {ex.Message}" &
                    $"{Environment.NewLine}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Migration 31: Data migration: populate Materials.Nu_xy for Surround-bound rows
    ''' and deactivate duplicate active Surround bindings.
    ''' </summary>
    Private Sub RunMigration31(conn As SqliteConnection)
        ' Uses the same log file as migrations 29 and 30.
        Const DiagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
        Dim diagPath = Path.Combine(DiagDir, "Migration_v5_Diag.txt")

        Try
            ' Precondition checks: bail if target tables/columns don't exist yet.
            If Not TableExists(conn, "ApplicationBindings") Then Return
            ' Each missing prerequisite returns silently with nothing logged, so on an older
            ' schema this migration does nothing until the table and column exist.
            If Not TableExists(conn, "Materials") Then Return
            If Not ColumnExists(conn, "Materials", "Nu_xy") Then Return

            ' Idempotency check: count usable Surround bindings with NULL Nu_xy
            ' AND collect duplicate bindings (more than 1 active binding per MaterialId)
            Dim nullNuCount As Integer = 0
            ' Counts active, usable Surround bindings whose material still has NULL Nu_xy. Only
            ' these rows drive the decision below.
            Using cmd = conn.CreateCommand()
                cmd.CommandText =
                    "SELECT COUNT(*) FROM ApplicationBindings b " &
                    "JOIN Materials m ON m.Id = b.MaterialId " &
                    "WHERE b.Application = 'Surround' " &
                    "AND b.IsActive = 1 " &
                    "AND b.BindingStatus = 'usable' " &
                    "AND m.Nu_xy IS NULL"
                nullNuCount = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            Dim duplicateIds As New List(Of Long)
            Using cmd = conn.CreateCommand()
                ' Returns every active Surround binding except the lowest Id for each MaterialId.
                ' For example, if material 7 has active Surround bindings with Ids 12, 15 and 20,
                ' MIN is 12, so 15 and 20 are returned and later deactivated. This list is built
                ' before the transaction, so the deactivation works from this snapshot.
                cmd.CommandText =
                    "SELECT Id FROM ApplicationBindings WHERE Application = 'Surround' AND IsActive = 1 AND " &
                    "Id NOT IN (SELECT MIN(Id) FROM ApplicationBindings " &
                    "               WHERE Application = 'Surround' AND IsActive = 1 " &
                    "               GROUP BY MaterialId)"
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        duplicateIds.Add(reader.GetInt64(0))
                    End While
                End Using
            End Using

            ' If nothing to fix, exit idempotently
            If nullNuCount = 0 AndAlso duplicateIds.Count = 0 Then Return

            ' Poisson's ratio (Nu_xy, dimensionless) per material name
            Dim materialNuGuesses As New Dictionary(Of String, Double) From {
                {"Butyl Rubber", 0.49},
                {"Natural Rubber", 0.49},
                {"Halobutyl Rubber", 0.49},
                {"Silicone Rubber", 0.49},
                {"EPDM Rubber", 0.49},
                {"Neoprene Rubber", 0.49},
                {"SBR Rubber", 0.49},
                {"Rubber DKM 2005", 0.49},
                {"Rubber DKM 2006", 0.49},
                {"Rubber DKM 2007", 0.49},
                {"SEBS TPE", 0.49},
                {"Santoprene TPE", 0.49},
                {"TPU", 0.49},
                {"Pebax", 0.49},
                {"PU Foil", 0.48},
                {"PET-PEN Film", 0.37},
                {"Cloth Heavy Stiff", 0.3},
                {"Cloth Light Stiff", 0.3},
                {"PU Foam Polyether Generic", 0.3}
            }

            Dim nuUpdates As New List(Of String)
            Dim rowsUpdated As Integer = 0
            ' Both phases share one transaction, so a failure in either one rolls back all Nu_xy
            ' fills and all deactivations together.
            Using tx = conn.BeginTransaction()
                ' Phase 1: UPDATE NULL Nu_xy for Surround-bound materials
                For Each kvp In materialNuGuesses
                    Using cmd = conn.CreateCommand()
                        cmd.Transaction = tx
                        ' This filter is wider than the count above. Any material with a Surround
                        ' binding qualifies, whether active, usable or not. The Nu_xy IS NULL
                        ' condition means a value that is already set is never overwritten.
                        cmd.CommandText =
                            "UPDATE Materials SET Nu_xy = @nu, " &
                            "ModifiedDate = datetime('now') " &
                            "WHERE Name = @name AND Nu_xy IS NULL AND " &
                            "Id IN (SELECT MaterialId FROM ApplicationBindings " &
                            "           WHERE Application = 'Surround')"
                        cmd.Parameters.AddWithValue("@nu", kvp.Value)
                        cmd.Parameters.AddWithValue("@name", kvp.Key)
                        ' One name can match several material rows, so changed may be above 1, and
                        ' rowsUpdated sums them all.
                        Dim changed = cmd.ExecuteNonQuery()
                        If changed > 0 Then
                            rowsUpdated += changed
                            ' F2 formats the ratio with two decimals, so 0.3 is logged as 0.30 and
                            ' 0.49 as 0.49.
                            nuUpdates.Add($"Nu_xy {kvp.Value:F2} -> {kvp.Key}")
                        End If
                    End Using
                Next

                ' Phase 2: Deactivate duplicate rows, keep MIN(Id) per MaterialId
                For Each dupId In duplicateIds
                    Using cmd = conn.CreateCommand()
                        cmd.Transaction = tx
                        ' COALESCE keeps existing notes. If Notes is 'old', the result is 'old |
                        ' Migration 31: ...'. If Notes is NULL, Notes || ' | ' is also NULL, so
                        ' the message is stored alone. Setting BindingStatus to 'duplicate' also
                        ' takes the row out of the usable filter used by the count and
                        ' verification queries.
                        cmd.CommandText =
                            "UPDATE ApplicationBindings SET IsActive = 0, " &
                            "BindingStatus = 'duplicate', " &
                            "Notes = COALESCE(Notes || ' | ', '') || " &
                            "        'Migration 31: duplicate Surround binding deactivated', " &
                            "ModifiedDate = datetime('now') " &
                            "WHERE Id = @id"
                        cmd.Parameters.AddWithValue("@id", dupId)
                        ' Deactivation messages go into the same list as the Nu_xy messages, so
                        ' the log shows both phases under one heading.
                        If cmd.ExecuteNonQuery() > 0 Then
                            nuUpdates.Add($"duplicate Surround binding deactivated: Id {dupId}")
                        End If
                    End Using
                Next

                ' Nothing is written until this point. An exception before Commit leaves the
                ' transaction uncommitted, and disposal rolls it back.
                tx.Commit()
            End Using

            ' Verify: list usable Surround rows still lacking Nu_xy
            Dim postNullList As New List(Of String)
            ' Runs after commit and outside the transaction, so it sees the final state. It uses
            ' the same filter as the idempotency count, so an empty list means the next call will
            ' find no NULL work left.
            Using cmd = conn.CreateCommand()
                cmd.CommandText =
                    "SELECT m.Name FROM ApplicationBindings b " &
                    "JOIN Materials m ON m.Id = b.MaterialId " &
                    "WHERE b.Application = 'Surround' " &
                    "AND b.IsActive = 1 " &
                    "AND b.BindingStatus = 'usable' " &
                    "AND m.Nu_xy IS NULL " &
                    "ORDER BY m.Name"
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        postNullList.Add(reader.GetString(0))
                    End While
                End Using
            End Using

            ' Write diagnostic output
            Try
                If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                ' An empty list is reported as success. Otherwise the remaining material names are
                ' listed in alphabetical order.
                Dim nullStatus = If(postNullList.Count = 0,
                    "all usable Surround rows now routable",
                    $"STILL UNROUTABLE (Nu_xy NULL): {String.Join(", ", postNullList)}")
                File.AppendAllText(diagPath,
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 31 applied " &
                    $"(Surround Nu_xy + duplicate binding); Nu_xy rows written: {rowsUpdated}" &
                    $"{Environment.NewLine}" &
                    $"{String.Join(Environment.NewLine, nuUpdates)}" &
                    $"{Environment.NewLine}" &
                    $"{nullStatus}" &
                    $"{Environment.NewLine}{Environment.NewLine}")
            Catch
                ' Diagnostic write failure is non-fatal
            End Try
        Catch ex As Exception
            ' Any failure, including a rolled-back transaction, ends up only in this log line and
            ' is not rethrown.
            Try
                If Not Directory.Exists(DiagDir) Then Directory.CreateDirectory(DiagDir)
                File.AppendAllText(diagPath,
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 31 FAILED: {ex.Message}" &
                    $"{Environment.NewLine}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Loads the schema script from the application folder, or from an embedded resource.
    ''' </summary>
    Private Function GetEmbeddedSchema() As String
        ' A CreateSchema.sql file next to the executable takes precedence over the copy built into
        ' the assembly, so it can be replaced without rebuilding.
        Dim schemaPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CreateSchema.sql")
        If File.Exists(schemaPath) Then
            Return File.ReadAllText(schemaPath)
        Else
            Dim asm = Assembly.GetExecutingAssembly()
            For Each resourceName In asm.GetManifestResourceNames()
                ' Resource names carry a namespace prefix, so the match is a case-insensitive
                ' suffix test. The first matching resource with a readable stream wins.
                If resourceName.EndsWith("CreateSchema.sql", StringComparison.OrdinalIgnoreCase) Then
                    Using stream = asm.GetManifestResourceStream(resourceName)
                        If stream IsNot Nothing Then
                            Using reader As New StreamReader(stream)
                                Return reader.ReadToEnd()
                            End Using
                        End If
                    End Using
                End If
            Next
            ' Reached only when neither the file nor any matching resource could be read. The
            ' message names the file path that was checked.
            Throw New FileNotFoundException("Schema file 'CreateSchema.sql' not found." & vbCrLf & vbCrLf &
                $"Expected location: {schemaPath}")
        End If
    End Function

    Public Function DatabaseExists() As Boolean
        ' Only tests that the file at DatabasePath is present. It says nothing about whether the
        ' schema inside is valid or up to date.
        Return File.Exists(DatabasePath)
    End Function

    Public Function GetSchemaVersion() As Integer
        ' A missing SchemaVersion table makes the query throw, and the empty Catch turns that into
        ' version 0. An empty table makes MAX return NULL, which also yields 0.
        Try
            Using conn = GetConnection()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "SELECT MAX(Version) FROM SchemaVersion"
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                        Return Convert.ToInt32(result)
                    End If
                End Using
            End Using
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns the number of rows affected. Uses a connection from GetConnection for the duration
    ''' of the call.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As Integer
        Using conn = GetConnection()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                If parameters IsNot Nothing Then
                    For Each kvp In parameters
                        ' A Nothing value in the dictionary is sent as DBNull.Value, so it is
                        ' stored as SQL NULL.
                        cmd.Parameters.AddWithValue(kvp.Key, If(kvp.Value, DBNull.Value))
                    Next
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Converts the first column of the first row to T.
    ''' </summary>
    Public Function ExecuteScalar(Of T)(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As T
        Using conn = GetConnection()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Dim result As Object
                If parameters IsNot Nothing Then
                    For Each kvp In parameters
                        cmd.Parameters.AddWithValue(kvp.Key, If(kvp.Value, DBNull.Value))
                    Next
                End If
                result = cmd.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then
                    ' A NULL or empty result returns Nothing, which for a value type is its
                    ' default. For example, ExecuteScalar(Of Integer) on a query that returns no
                    ' row gives 0, not an exception.
                    Return Nothing
                End If
                ' ChangeType bridges SQLite's storage types. A COUNT(*) comes back as Int64 and is
                ' converted here to Integer when T is Integer. A value that does not fit T throws.
                Return CType(Convert.ChangeType(result, GetType(T)), T)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this neither wraps the connection nor the command in Using, so the
    ''' returned reader must stay open while it is read. The caller owns the reader and must dispose
    ''' it.
    ''' </summary>
    Public Function ExecuteReader(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As SqliteDataReader
        Dim cmd = GetConnection().CreateCommand()
        cmd.CommandText = sql
        If parameters IsNot Nothing Then
            For Each kvp In parameters
                cmd.Parameters.AddWithValue(kvp.Key, If(kvp.Value, DBNull.Value))
            Next
        End If
        Return cmd.ExecuteReader()
    End Function

    Public Function BeginTransaction() As SqliteTransaction
        ' The caller must Commit or dispose the transaction. Commands run on that connection must
        ' set their Transaction to it, as the migrations above do.
        Return GetConnection().BeginTransaction()
    End Function

    ''' <summary>
    ''' Only the disposing path touches the connection. A call with disposing False just marks the
    ''' instance disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing AndAlso _connection IsNot Nothing Then
                ' Closing first is guarded by State, so an already closed connection is simply
                ' disposed.
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                _connection.Dispose()
                _connection = Nothing
            End If
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize tells the runtime no finalizer pass is needed, because cleanup has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
