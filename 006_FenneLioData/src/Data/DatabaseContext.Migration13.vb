' Adds two cloth materials to a SQLite database, plus a Surround application binding for each,
' using the connection the caller passes in. A count query on the first name decides whether
' anything runs. When it does, all four inserts share one transaction. A timestamped line is then
' appended to a diagnostic text file, both on success and on failure, and no exception reaches the
' caller.
Imports Microsoft.Data.Sqlite
Imports System.IO

Namespace Data
Partial Public Class DatabaseContext

    ''' <summary>
    ''' Migration 13: seeds the stiff-cloth cards 'Cloth Light Stiff' (80 MPa) and 'Cloth Heavy
    ''' Stiff' (200 MPa), bound to Surround as 'blocked_conflict' (C6 open), which Migration 14
    ''' resolves; Nu_xy is left NULL for Migration 31 to fill. Idempotent: skips when 'Cloth Light
    ''' Stiff' exists.
    ''' </summary>
    Private Sub RunMigration13(conn As SqliteConnection)
        Dim logDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
        Dim logPath = Path.Combine(logDir, "Migration_v5_Diag.txt")
        Try
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM Materials WHERE Name = 'Cloth Light Stiff'"
                ' Only the light card's name is checked; when it exists, the method returns before
                ' any transaction and writes no log line.
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Exit Sub
            End Using

            Using tx = conn.BeginTransaction()
                Dim exec = Sub(sql As String, name As String, eMod As Double)
                               Using cmd = conn.CreateCommand()
                                   ' Microsoft.Data.Sqlite requires the command to be enlisted in
                                   ' the connection's open transaction, so omitting this makes
                                   ' ExecuteNonQuery throw.
                                   cmd.Transaction = tx
                                   cmd.CommandText = sql
                                   cmd.Parameters.AddWithValue("@name", name)
                                   cmd.Parameters.AddWithValue("@e", eMod)
                                   cmd.ExecuteNonQuery()
                               End Using
                           End Sub
                ' One value fills E_x, E_y and E_z, e.g. 80000000.0 for the light card, which is
                ' 80 MPa expressed in pascals.
                For Each card In {("Cloth Light Stiff", 80000000.0), ("Cloth Heavy Stiff", 200000000.0)}
                    exec("INSERT OR IGNORE INTO Materials (Name, Category, IsotropyClass, E_x, E_y, E_z, Notes, IsActive) VALUES (@name, 'Cloth', 'Isotropic', @e, @e, @e, 'C6 OPEN: stiff-cloth surround class vs accordion treated cloth unresolved', 1)", card.Item1, card.Item2)
                    ' MaterialId comes from the Materials row inserted just above, so this
                    ' statement must run after the material insert.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', '', '', 'blocked_conflict', 'C6: separate stiff-cloth surround class unresolved' FROM Materials WHERE Name = @name", card.Item1, card.Item2)
                Next
                ' If any insert throws, Commit is skipped and disposing tx rolls back all four
                ' rows.
                tx.Commit()
            End Using

            ' Errors from this success log are swallowed here, so they never reach the outer Catch
            ' and are never recorded as a failed migration.
            Try
                If Not Directory.Exists(logDir) Then Directory.CreateDirectory(logDir)
                File.AppendAllText(logPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 13 applied:{Environment.NewLine}Stiff-cloth cards seeded (2 materials, 2 bindings){Environment.NewLine}")
            Catch
            End Try
        Catch ex As Exception
            Try
                If Not Directory.Exists(logDir) Then Directory.CreateDirectory(logDir)
                File.AppendAllText(logPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 13 FAILED: {ex.Message}{Environment.NewLine}")
            Catch
            End Try
        End Try
    End Sub

End Class
End Namespace
