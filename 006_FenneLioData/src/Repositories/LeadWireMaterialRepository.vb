Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository for LeadWireMaterials lookup table.
    ''' </summary>
    Public Class LeadWireMaterialRepository

        Private ReadOnly _context As DatabaseContext

        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        ''' <summary>
        ''' Every public method takes its connection from here and disposes it when its Using block
        ''' ends, so none is kept between calls.
        ''' </summary>
        Private Function GetConnection() As SqliteConnection
            Return _context.GetConnection()
        End Function

        ''' <summary>Get all materials ordered by OD ascending.</summary>
        Public Function GetAll() As List(Of Models.LeadWireMaterialData)
            ' The SELECT's column order must match the ordinals MapRow reads, Id at 0 through
            ' ShowInGui at 12. Rows sort by OD, and at equal OD unjacketed (0) comes before
            ' jacketed (1), so a 1.2 mm unjacketed wire precedes a 1.2 mm jacketed one.
            Dim list As New List(Of Models.LeadWireMaterialData)
            Using conn = GetConnection()
                Dim sql = "SELECT Id, Name, OD_mm, IsJacketed, JacketWall_mm, ConductorFillFactor, CoreFillFactor, ConductorMaterial, CoreMaterial, JacketMaterial, StrandCount, PowerRating_W, ShowInGui FROM LeadWireMaterials ORDER BY OD_mm ASC, IsJacketed ASC"
                Using cmd As New SqliteCommand(sql, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            list.Add(MapRow(reader))
                        End While
                    End Using
                End Using
            End Using
            Return list
        End Function

        ''' <summary>Get material by Id.</summary>
        Public Function GetById(id As Integer) As Models.LeadWireMaterialData
            ' Nothing when no row has the Id; no row is filtered out by an active flag or by
            ' ShowInGui.
            Using conn = GetConnection()
                Dim sql = "SELECT Id, Name, OD_mm, IsJacketed, JacketWall_mm, ConductorFillFactor, CoreFillFactor, ConductorMaterial, CoreMaterial, JacketMaterial, StrandCount, PowerRating_W, ShowInGui FROM LeadWireMaterials WHERE Id = @id"
                Using cmd As New SqliteCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using reader = cmd.ExecuteReader()
                        If reader.Read() Then
                            Return MapRow(reader)
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>Get material by Name.</summary>
        Public Function GetByName(name As String) As Models.LeadWireMaterialData
            ' When several rows share the name, the first row read is the one returned; Nothing
            ' when none match.
            Using conn = GetConnection()
                Dim sql = "SELECT Id, Name, OD_mm, IsJacketed, JacketWall_mm, ConductorFillFactor, CoreFillFactor, ConductorMaterial, CoreMaterial, JacketMaterial, StrandCount, PowerRating_W, ShowInGui FROM LeadWireMaterials WHERE Name = @name"
                Using cmd As New SqliteCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@name", name)
                    Using reader = cmd.ExecuteReader()
                        If reader.Read() Then
                            Return MapRow(reader)
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>Get material names ordered by OD ascending.</summary>
        Public Function GetNames() As List(Of String)
            ' Sorted the same way as GetAll; neither method filters on ShowInGui, so hidden
            ' materials are listed too.
            Dim list As New List(Of String)
            Using conn = GetConnection()
                Dim sql = "SELECT Name FROM LeadWireMaterials ORDER BY OD_mm ASC, IsJacketed ASC"
                Using cmd As New SqliteCommand(sql, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            list.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            Return list
        End Function

        ''' <summary>Insert a material. Returns the new Id.</summary>
        Public Function Insert(item As Models.LeadWireMaterialData) As Integer
            ' The INSERT and last_insert_rowid() run as one command on the same connection; SQLite
            ' returns the Id as a 64-bit integer, which Convert.ToInt32 narrows to the return
            ' type.
            Using conn = GetConnection()
                Dim sql = "INSERT INTO LeadWireMaterials (Name, OD_mm, IsJacketed, JacketWall_mm, ConductorFillFactor, CoreFillFactor, " & _
                          " ConductorMaterial, CoreMaterial, JacketMaterial, StrandCount, PowerRating_W, ShowInGui) " & _
                          "VALUES (@Name, @OD, @IsJacketed, @JacketWall, @CFF, @CoreFF, " & _
                          "        @ConductorMat, @CoreMat, @JacketMat, @StrandCount, @PowerRating, @ShowInGui);" & _
                          "SELECT last_insert_rowid();"
                Using cmd As New SqliteCommand(sql, conn)
                    BindParams(cmd, item)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End Function

        ''' <summary>Update an existing material entry.</summary>
        Public Sub Update(item As Models.LeadWireMaterialData)
            ' Writes every column from item into the row with item.Id; nothing is returned, so an
            ' Id with no row changes nothing and raises no error.
            Using conn = GetConnection()
                Dim sql = "UPDATE LeadWireMaterials SET " & _
                          "Name = @Name, OD_mm = @OD, IsJacketed = @IsJacketed, JacketWall_mm = @JacketWall, " & _
                          "ConductorFillFactor = @CFF, CoreFillFactor = @CoreFF, " & _
                          "ConductorMaterial = @ConductorMat, CoreMaterial = @CoreMat, JacketMaterial = @JacketMat, " & _
                          "StrandCount = @StrandCount, PowerRating_W = @PowerRating, ShowInGui = @ShowInGui " & _
                          "WHERE Id = @Id"
                Using cmd As New SqliteCommand(sql, conn)
                    ' BindParams supplies the parameters shared with Insert; @Id is added
                    ' separately because only the UPDATE uses it.
                    BindParams(cmd, item)
                    cmd.Parameters.AddWithValue("@Id", item.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>Hard-delete a material entry by Id.</summary>
        Public Sub HardDelete(id As Integer)
            ' Permanent delete, as this repository has no soft delete; an unknown Id changes
            ' nothing.
            Using conn = GetConnection()
                Using cmd As New SqliteCommand("DELETE FROM LeadWireMaterials WHERE Id = @id", conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>Map a data reader row to a LeadWireMaterialData object (ShowInGui defaults to True when the column is missing or NULL).</summary>
        Private Shared Function MapRow(reader As SqliteDataReader) As Models.LeadWireMaterialData
            ' Reads by position, so the column order of the three SELECTs above is binding. NULL
            ' optional columns fall back to fixed defaults, e.g. a NULL StrandCount reads as 12
            ' and a NULL JacketMaterial as None, while Id, Name, OD_mm and IsJacketed have none,
            ' so a NULL there throws.
            Return New Models.LeadWireMaterialData With {
                .Id = reader.GetInt32(0),
                .Name = reader.GetString(1),
                .OD_mm = reader.GetDouble(2),
                .IsJacketed = reader.GetInt32(3) <> 0,
                .JacketWall_mm = If(reader.IsDBNull(4), 0.0, reader.GetDouble(4)),
                .ConductorFillFactor = If(reader.IsDBNull(5), 0.35, reader.GetDouble(5)),
                .CoreFillFactor = If(reader.IsDBNull(6), 0.15, reader.GetDouble(6)),
                .ConductorMaterial = If(reader.IsDBNull(7), "Copper", reader.GetString(7)),
                .CoreMaterial = If(reader.IsDBNull(8), "Nylon", reader.GetString(8)),
                .JacketMaterial = If(reader.IsDBNull(9), "None", reader.GetString(9)),
                .StrandCount = If(reader.IsDBNull(10), 12, reader.GetInt32(10)),
                .PowerRating_W = If(reader.IsDBNull(11), 0.0, reader.GetDouble(11)),
                .ShowInGui = If(reader.FieldCount > 12 AndAlso Not reader.IsDBNull(12), reader.GetInt32(12) <> 0, True)
            }
        End Function

        ''' <summary>Bind item properties to SQL command parameters.</summary>
        Private Shared Sub BindParams(cmd As SqliteCommand, item As Models.LeadWireMaterialData)
            ' Shared by Insert and Update, so every name bound here must appear in both
            ' statements; the two flags go in as 1 or 0.
            cmd.Parameters.AddWithValue("@Name", item.Name)
            cmd.Parameters.AddWithValue("@OD", item.OD_mm)
            cmd.Parameters.AddWithValue("@IsJacketed", If(item.IsJacketed, 1, 0))
            cmd.Parameters.AddWithValue("@JacketWall", item.JacketWall_mm)
            cmd.Parameters.AddWithValue("@CFF", item.ConductorFillFactor)
            cmd.Parameters.AddWithValue("@CoreFF", item.CoreFillFactor)
            cmd.Parameters.AddWithValue("@ConductorMat", item.ConductorMaterial)
            cmd.Parameters.AddWithValue("@CoreMat", item.CoreMaterial)
            cmd.Parameters.AddWithValue("@JacketMat", item.JacketMaterial)
            cmd.Parameters.AddWithValue("@StrandCount", item.StrandCount)
            cmd.Parameters.AddWithValue("@PowerRating", item.PowerRating_W)
            cmd.Parameters.AddWithValue("@ShowInGui", If(item.ShowInGui, 1, 0))
        End Sub

    End Class
End Namespace
