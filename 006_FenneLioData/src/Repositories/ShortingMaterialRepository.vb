Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Works on the ShortingMaterials table without RepositoryBase, and also reads conductivities
    ''' from the steel and magnet material tables; every call opens and disposes its own connection.
    ''' </summary>
    Public Class ShortingMaterialRepository
        Private ReadOnly _context As DatabaseContext
        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        Private Function GetConnection() As SqliteConnection
            Return _context.GetConnection()
        End Function

        Public Function GetAll() As List(Of ShortingMaterial)
            Dim result As New List(Of ShortingMaterial)
            Using conn = GetConnection()
                conn.Open()
                ' Only active rows are listed; ordering by SortOrder then Id keeps rows with equal
                ' SortOrder in a fixed order.
                Dim SQL As String =
                    "SELECT Id, Name, Conductivity_MSm, Density_kgm3, Provenance, Notes, " &
                    "SortOrder, ShowInGui, IsActive FROM ShortingMaterials WHERE IsActive = 1 " &
                    "ORDER BY SortOrder, Id"
                Using cmd = New SqliteCommand(SQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            ' MapRow reads by column position, so this SELECT list and the one in
                            ' GetByName must keep the same column order.
                            result.Add(MapRow(reader))
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        Public Function GetNamesForGui() As List(Of String)
            Dim result As New List(Of String)
            Using conn = GetConnection()
                conn.Open()
                ' Filters on both IsActive and ShowInGui with the same ordering as GetAll, so the
                ' GUI list is the active list minus hidden rows.
                Dim SQL As String =
                    "SELECT Name FROM ShortingMaterials WHERE IsActive = 1 AND ShowInGui = 1 " &
                    "ORDER BY SortOrder, Id"
                Using cmd = New SqliteCommand(SQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            ' Rows with a NULL Name are skipped rather than added as empty
                            ' entries.
                            If Not reader.IsDBNull(0) Then result.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        Public Function GetByName(name As String) As ShortingMaterial
            Using conn = GetConnection()
                conn.Open()
                ' No IsActive filter, so an inactive material is still found by name; if several
                ' rows share a name, LIMIT 1 returns just one.
                Dim SQL As String =
                    "SELECT Id, Name, Conductivity_MSm, Density_kgm3, Provenance, Notes, " &
                    "SortOrder, ShowInGui, IsActive FROM ShortingMaterials WHERE Name = @n LIMIT 1"
                Using cmd = New SqliteCommand(SQL, conn)
                    cmd.Parameters.AddWithValue("@n", name)
                    Using reader = cmd.ExecuteReader()
                        If reader.Read() Then Return MapRow(reader)
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        Public Function Insert(entity As ShortingMaterial) As Integer
            Using conn = GetConnection()
                conn.Open()
                ' Both statements run in one command on one connection, which last_insert_rowid()
                ' needs because it reports the latest insert on that connection; ExecuteScalar
                ' returns it as the new Id, and entity.Id is neither sent nor updated.
                Dim SQL As String =
                    "INSERT INTO ShortingMaterials (Name, Conductivity_MSm, Density_kgm3, " &
                    "Provenance, Notes, SortOrder, ShowInGui, IsActive) " &
                    "VALUES (@Name, @Cond, @Dens, @Prov, @Notes, @Sort, @Show, @Active); " &
                    "SELECT last_insert_rowid();"
                Using cmd As New SqliteCommand(SQL, conn)
                    AddParams(cmd, entity)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End Function

        Public Function Update(entity As ShortingMaterial) As Boolean
            Using conn = GetConnection()
                conn.Open()
                ' ModifiedDate is set by the database on every update; Insert does not set it.
                Dim SQL As String =
                    "UPDATE ShortingMaterials SET Name=@Name, Conductivity_MSm=@Cond, " &
                    "Density_kgm3=@Dens, Provenance=@Prov, Notes=@Notes, " &
                    "SortOrder=@Sort, ShowInGui=@Show, IsActive=@Active, " &
                    "ModifiedDate=datetime('now') WHERE Id=@Id"
                Using cmd As New SqliteCommand(SQL, conn)
                    AddParams(cmd, entity)
                    cmd.Parameters.AddWithValue("@Id", entity.Id)
                    ' False means no row has entity.Id.
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            End Using
        End Function

        ''' <summary> Conductivity by steel Name from SteelBHMaterials, or the 6.0 MS/m default if absent. </summary>
        Public Function GetSteelConductivity_MSm(steelName As String, Optional fallback As Double = 6.0) As Double
            ' Steel and magnet lookups share ScalarSigma and differ only in table and default: a
            ' missing steel gives 6.0 and a missing magnet 0.0, unless the caller passes another
            ' fallback.
            Return ScalarSigma(
                "SELECT Conductivity FROM SteelBHMaterials WHERE Name = @n LIMIT 1",
                steelName, fallback)
        End Function

        ''' <summary> Conductivity by magnet Name from MagnetBHMaterials; 0.0 if absent. </summary>
        Public Function GetMagnetConductivity_MSm(magnetName As String, Optional fallback As Double = 0.0) As Double
            Return ScalarSigma(
                "SELECT Conductivity FROM MagnetBHMaterials WHERE Name = @n LIMIT 1",
                magnetName, fallback)
        End Function

        Private Function ScalarSigma(sql As String, name As String, fallback As Double) As Double
            Try
                Using conn = GetConnection()
                    conn.Open()
                    Using cmd As New SqliteCommand(sql, conn)
                        ' A null name becomes an empty string, which matches only rows whose Name
                        ' is empty.
                        cmd.Parameters.AddWithValue("@n", If(name, ""))
                        Dim v As Object = cmd.ExecuteScalar()
                        If v Is Nothing OrElse v Is DBNull.Value Then Return fallback
                        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    End Using
                End Using
            Catch
                ' Any failure, including a missing table or a value that cannot be converted,
                ' returns the fallback instead of throwing.
                Return fallback
            End Try
        End Function

        Public Sub HardDelete(id As Integer)
            Using conn = GetConnection()
                conn.Open()
                ' Removes the row permanently, whereas setting IsActive to 0 through Update only
                ' hides it from GetAll and GetNamesForGui; nothing reports whether a row existed.
                Using cmd As New SqliteCommand("DELETE FROM ShortingMaterials WHERE Id = @Id", conn)
                    cmd.Parameters.AddWithValue("@Id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Shared Sub AddParams(cmd As SqliteCommand, entity As ShortingMaterial)
            ' Shared by Insert and Update, so both SQL texts must use these parameter names; null
            ' strings go in as NULL and the two flags as 1 or 0.
            cmd.Parameters.AddWithValue("@Name", If(CObj(entity.Name), DBNull.Value))
            cmd.Parameters.AddWithValue("@Cond", entity.Conductivity_MSm)
            cmd.Parameters.AddWithValue("@Dens", entity.Density_kgm3)
            cmd.Parameters.AddWithValue("@Prov", If(CObj(entity.Provenance), DBNull.Value))
            cmd.Parameters.AddWithValue("@Notes", If(CObj(entity.Notes), DBNull.Value))
            cmd.Parameters.AddWithValue("@Sort", entity.SortOrder)
            cmd.Parameters.AddWithValue("@Show", If(entity.ShowInGui, 1, 0))
            cmd.Parameters.AddWithValue("@Active", If(entity.IsActive, 1, 0))
        End Sub

        Private Shared Function MapRow(reader As SqliteDataReader) As ShortingMaterial
            ' Ordinals follow the SELECT lists in GetAll and GetByName. NULL text becomes an empty
            ' string and NULL numbers 0, but a NULL ShowInGui or IsActive reads as True, as does
            ' any non-zero stored value.
            Return New ShortingMaterial() With {
                .Id = reader.GetInt32(0),
                .Name = If(reader.IsDBNull(1), "", reader.GetString(1)),
                .Conductivity_MSm = If(reader.IsDBNull(2), CDbl(0), reader.GetDouble(2)),
                .Density_kgm3 = If(reader.IsDBNull(3), CDbl(0), reader.GetDouble(3)),
                .Provenance = If(reader.IsDBNull(4), "", reader.GetString(4)),
                .Notes = If(reader.IsDBNull(5), "", reader.GetString(5)),
                .SortOrder = If(reader.IsDBNull(6), 0, reader.GetInt32(6)),
                .ShowInGui = reader.IsDBNull(7) OrElse Convert.ToInt32(reader.GetValue(7)) <> 0,
                .IsActive = reader.IsDBNull(8) OrElse Convert.ToInt32(reader.GetValue(8)) <> 0
            }
        End Function
    End Class
End Namespace
