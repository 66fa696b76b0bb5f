Imports System.IO
Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository for Cone entity operations
    ''' </summary>
    Public Class ConeRepository
        Inherits RepositoryBase(Of Cone)

        ''' <summary>
        ''' Hands the context to the base class. All queries below run through that Context, and the
        ''' class holds no other state.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Returns active cones only, grouped by category name and then SortOrder. There is no
        ''' SizeIndex here, so SortOrder alone sets the order inside a category.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of Cone)
            Dim cones As New List(Of Cone)
            Using reader = Context.ExecuteReader("SELECT * FROM Cones WHERE IsActive = 1 ORDER BY CategoryName, SortOrder", Nothing)
                While reader.Read()
                    cones.Add(MapFromReader(reader))
                End While
            End Using
            Return cones
        End Function

        ''' <summary>
        ''' Does not filter on SupplierId, so cones of every supplier that use this category name
        ''' come back together, ordered by SortOrder.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of Cone)
            Dim cones As New List(Of Cone)
            Dim parameters = New Dictionary(Of String, Object) From {{"@CategoryName", categoryName}}
            Using reader = Context.ExecuteReader("SELECT * FROM Cones WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder", parameters)
                While reader.Read()
                    cones.Add(MapFromReader(reader))
                End While
            End Using
            Return cones
        End Function

        ''' <summary>
        ''' Gets cones filtered by both supplier and category.
        ''' </summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of Cone)
            ' Both filters must match and only active cones count. An unknown supplier, or a
            ' category that supplier does not use, gives an empty list.
            Dim cones As New List(Of Cone)
            Dim parameters = New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            Using reader = Context.ExecuteReader("SELECT * FROM Cones WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder", parameters)
                While reader.Read()
                    cones.Add(MapFromReader(reader))
                End While
            End Using
            Return cones
        End Function

        ''' <summary>
        ''' Does not check IsActive, so soft-deleted cones are still returned by Id. Nothing is
        ''' returned only when the Id is absent.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As Cone
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Using reader = Context.ExecuteReader("SELECT * FROM Cones WHERE Id = @Id", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Nullable measurements without a value, and optional text fields that are Nothing, are
        ''' sent as DBNull. The trailing SELECT last_insert_rowid() makes the scalar result the new
        ''' row's Id. ImportFromLegacyFile ignores that result.
        ''' </summary>
        Public Overrides Function Insert(entity As Cone) As Integer
            Dim sql As String = "INSERT INTO Cones (SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, " &
                                "OuterDiameter, NeckDiameter, Height, Mass, MaterialType, Notes, IsActive) " &
                                "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @PartNumber, " &
                                "@OuterDiameter, @NeckDiameter, @Height, @Mass, @MaterialType, @Notes, @IsActive); " &
                                "SELECT last_insert_rowid();"

            Dim parameters = New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", If(entity.OuterDiameter.HasValue, entity.OuterDiameter.Value, DBNull.Value)},
                {"@NeckDiameter", If(entity.NeckDiameter.HasValue, entity.NeckDiameter.Value, DBNull.Value)},
                {"@Height", If(entity.Height.HasValue, entity.Height.Value, DBNull.Value)},
                {"@Mass", If(entity.Mass.HasValue, entity.Mass.Value, DBNull.Value)},
                {"@MaterialType", If(entity.MaterialType, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
            Return Context.ExecuteScalar(Of Integer)(sql, parameters)
        End Function

        ''' <summary>
        ''' Writes every column, including SupplierId and IsActive, and stamps ModifiedDate with
        ''' datetime('now'). Setting IsActive = True reactivates a soft-deleted cone.
        ''' </summary>
        Public Overrides Function Update(entity As Cone) As Boolean
            Dim sql As String = "UPDATE Cones SET SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem, " &
                                "SortOrder=@SortOrder, PartNumber=@PartNumber, OuterDiameter=@OuterDiameter, " &
                                "NeckDiameter=@NeckDiameter, Height=@Height, Mass=@Mass, MaterialType=@MaterialType, " &
                                "Notes=@Notes, IsActive=@IsActive, ModifiedDate=datetime('now') WHERE Id=@Id"

            Dim parameters = New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", If(entity.OuterDiameter.HasValue, entity.OuterDiameter.Value, DBNull.Value)},
                {"@NeckDiameter", If(entity.NeckDiameter.HasValue, entity.NeckDiameter.Value, DBNull.Value)},
                {"@Height", If(entity.Height.HasValue, entity.Height.Value, DBNull.Value)},
                {"@Mass", If(entity.Mass.HasValue, entity.Mass.Value, DBNull.Value)},
                {"@MaterialType", If(entity.MaterialType, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
            ' Returns True only when a row with the entity's Id was changed; an Id with no row
            ' gives False.
            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        ''' <summary>
        ''' Soft delete: IsActive is set to 0, so the list and category queries skip the cone while
        ''' GetById still returns it. Returns False when no row has the Id.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery("UPDATE Cones SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Removes the row permanently. After this, GetById returns Nothing for the Id.
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery("DELETE FROM Cones WHERE Id = @Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Derived from active cones, not from a Categories table, so category names from every
        ''' supplier are merged. A category appears only while it has at least one active cone.
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM Cones WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        ''' <summary>
        ''' Gets unique cone category names for a specific supplier.
        ''' </summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            ' Works like GetCategories but is limited to one supplier. A supplier with no active
            ' cones gives an empty list.
            Dim categories As New List(Of String)
            Dim parameters = New Dictionary(Of String, Object) From {{"@SupplierId", supplierId}}
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM Cones WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName", parameters)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        ''' <summary>
        ''' Imports cones from a legacy Data.csv file format.
        ''' Format: first row = unit system header, then one CSV row per cone.
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            ' ReadAllLines sits outside the Try, so a missing or unreadable file throws to the
            ' caller instead of returning 0. An empty file returns 0.
            Dim imported As Integer = 0
            Dim lines() As String = System.IO.File.ReadAllLines(filePath)
            If lines.Length = 0 Then Return 0

            ' First line is the unit system header (Metric or English)
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            ' Whitespace and surrounding double quotes are stripped, so a header of "Metric" in
            ' quotes becomes Metric. A blank header defaults to Metric. The value is not checked
            ' further and is stored on every imported cone.
            If String.IsNullOrEmpty(unitSystem) Then unitSystem = "Metric"

            ' The loop starts at 1 to skip the header. Blank lines, and lines with fewer than two
            ' comma-separated fields, are skipped without being counted.
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                Dim fields() As String = line.Split(","c)
                If fields.Length < 2 Then Continue For

                ' An exception from any one row, such as a failed Insert, is swallowed so that the
                ' remaining rows still import. The imported count includes only rows whose Insert
                ' returned.
                Try
                    Dim partNumber As String = fields(1).Trim().Trim(""""c)
                    ' Columns used: [1]=PartNumber, [2]=OuterDiameter, [4]=NeckDiameter, [5]=Mass, [7]=Material, [10]=Notes
                    Dim outerDia As Double? = If(fields.Length > 2, ParseNullableDouble(fields(2)), Nothing)
                    ' Worked example: the row X,"12-345",100,,30,12.5 splits into six fields. It
                    ' gives PartNumber 12-345, OuterDiameter 100, NeckDiameter 30 and Mass 12.5.
                    ' Fields 7 and 10 do not exist, so MaterialType and Notes end up Nothing.
                    Dim neckDia As Double? = If(fields.Length > 4, ParseNullableDouble(fields(4)), Nothing)
                    Dim mass As Double? = If(fields.Length > 5, ParseNullableDouble(fields(5)), Nothing)
                    Dim materialType As String = If(fields.Length > 7, fields(7).Trim().Trim(""""c), Nothing)
                    Dim notes As String = If(fields.Length > 10, fields(10).Trim().Trim(""""c), "")

                    ' Blank material text is turned into Nothing, as notes are below, so Insert
                    ' stores DBNull rather than empty text.
                    If String.IsNullOrEmpty(materialType) Then materialType = Nothing

                    ' SortOrder takes the line index, so the first data row gets 1 and skipped
                    ' lines leave gaps in the sequence. Height is never set here.
                    Insert(New Cone() With {
                        .SupplierId = supplierId,
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = i,
                        .PartNumber = partNumber,
                        .OuterDiameter = outerDia,
                        .NeckDiameter = neckDia,
                        .Mass = mass,
                        .MaterialType = materialType,
                        .Notes = If(String.IsNullOrEmpty(notes), Nothing, notes),
                        .IsActive = True
                    })
                    imported += 1
                Catch
                    ' Skip invalid rows
                End Try
            Next

            Return imported
        End Function

        ''' <summary>
        ''' Trims whitespace and surrounding quotes. Empty text, or text that Double.TryParse
        ''' rejects such as abc, gives Nothing instead of throwing. A bad number therefore empties
        ''' that one measurement rather than losing the whole row.
        ''' </summary>
        Private Shared Function ParseNullableDouble(value As String) As Double?
            Dim trimmed As String = value.Trim().Trim(""""c)
            If String.IsNullOrEmpty(trimmed) Then Return Nothing
            Dim d As Double
            If Double.TryParse(trimmed, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>
        ''' Columns are read by name. Id, SupplierId and SortOrder use GetInt32, which throws on
        ''' NULL. The four measurements are read through GetNullableDouble, the counterpart of the
        ''' DBNull values that Insert and Update write for missing numbers.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As Cone
            Return New Cone With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .PartNumber = GetString(reader, "PartNumber"),
                .OuterDiameter = GetNullableDouble(reader, "OuterDiameter"),
                .NeckDiameter = GetNullableDouble(reader, "NeckDiameter"),
                .Height = GetNullableDouble(reader, "Height"),
                .Mass = GetNullableDouble(reader, "Mass"),
                .MaterialType = GetString(reader, "MaterialType"),
                .Notes = GetString(reader, "Notes"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

    End Class
End Namespace
