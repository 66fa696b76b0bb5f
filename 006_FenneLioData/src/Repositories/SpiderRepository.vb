Imports System.IO
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories

    ''' <summary>
    ''' Repository for Spiders table with support for multiple unit systems
    ''' </summary>
    Public Class SpiderRepository
        Inherits RepositoryBase(Of Spider)

        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Lists only active spiders (IsActive = 1), grouped by category name and then by SortOrder
        ''' within each category, so rows soft-deleted by Delete never appear here.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of Spider)
            Dim spiders As New List(Of Spider)()

            Using reader = Context.ExecuteReader("SELECT * FROM Spiders WHERE IsActive = 1 ORDER BY CategoryName, SortOrder", Nothing)
                While reader.Read()
                    spiders.Add(MapFromReader(reader))
                End While
            End Using

            Return spiders
        End Function

        ''' <summary>
        ''' Uses the same filter as GetAll but for one category, and orders by SortOrder only. The
        ''' name is bound as a parameter and compared with SQL equality against the stored
        ''' CategoryName.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of Spider)
            Dim spiders As New List(Of Spider)()
            Dim params As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader("SELECT * FROM Spiders WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder", params)
                While reader.Read()
                    spiders.Add(MapFromReader(reader))
                End While
            End Using

            Return spiders
        End Function

        ''' <summary>
        ''' Gets spiders by supplier and category
        ''' </summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of Spider)
            ' Both filters must match. Only the spider's own IsActive flag is checked, so spiders
            ' of a supplier that was soft-deleted in SupplierRepository are still returned here.
            Dim spiders As New List(Of Spider)()
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader("SELECT * FROM Spiders WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder", params)
                While reader.Read()
                    spiders.Add(MapFromReader(reader))
                End While
            End Using

            Return spiders
        End Function

        ''' <summary>
        ''' Unlike the list methods this does not filter on IsActive, so a soft-deleted spider is
        ''' still returned. Nothing means no row has that Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As Spider
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}

            Using reader = Context.ExecuteReader("SELECT * FROM Spiders WHERE Id = @Id", params)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Writes every column except Id, CreatedDate and ModifiedDate and returns the new row's
        ''' Id. entity.Id is neither read nor set here, so callers must assign the result
        ''' themselves.
        ''' </summary>
        Public Overrides Function Insert(entity As Spider) As Integer
            ' The trailing SELECT last_insert_rowid() runs in the same command, so ExecuteScalar
            ' returns the rowid of the row just inserted rather than a row count.
            Const sql As String = "INSERT INTO Spiders (SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, InnerDiameter, Height, Compliance, Mass, MaterialType, Notes, IsActive) VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @PartNumber, @OuterDiameter, @InnerDiameter, @Height, @Compliance, @Mass, @MaterialType, @Notes, @IsActive); SELECT last_insert_rowid();"

            ' Empty nullable numbers become DBNull, and the two-argument If turns a Nothing string
            ' into DBNull, so missing values are stored as SQL NULL. IsActive is stored as 1 or 0
            ' to match the IsActive = 1 filters.
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", If(entity.OuterDiameter.HasValue, CObj(entity.OuterDiameter.Value), DBNull.Value)},
                {"@InnerDiameter", If(entity.InnerDiameter.HasValue, CObj(entity.InnerDiameter.Value), DBNull.Value)},
                {"@Height", If(entity.Height.HasValue, CObj(entity.Height.Value), DBNull.Value)},
                {"@Compliance", If(entity.Compliance.HasValue, CObj(entity.Compliance.Value), DBNull.Value)},
                {"@Mass", If(entity.Mass.HasValue, CObj(entity.Mass.Value), DBNull.Value)},
                {"@MaterialType", If(entity.MaterialType, CObj(DBNull.Value))},
                {"@Notes", If(entity.Notes, CObj(DBNull.Value))},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            Return Context.ExecuteScalar(Of Integer)(sql, params)
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row whose Id matches, so a partly filled entity
        ''' clears the columns it leaves empty. Returns False when no row has entity.Id, for example
        ''' an Id of 0 that no row uses.
        ''' </summary>
        Public Overrides Function Update(entity As Spider) As Boolean
            ' SQLite's datetime('now') stamps ModifiedDate as UTC text, and CreatedDate is left
            ' untouched.
            Const sql As String = "UPDATE Spiders SET SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem, SortOrder=@SortOrder, PartNumber=@PartNumber, OuterDiameter=@OuterDiameter, InnerDiameter=@InnerDiameter, Height=@Height, Compliance=@Compliance, Mass=@Mass, MaterialType=@MaterialType, Notes=@Notes, IsActive=@IsActive, ModifiedDate=datetime('now') WHERE Id=@Id"

            Dim params As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", If(entity.OuterDiameter.HasValue, CObj(entity.OuterDiameter.Value), DBNull.Value)},
                {"@InnerDiameter", If(entity.InnerDiameter.HasValue, CObj(entity.InnerDiameter.Value), DBNull.Value)},
                {"@Height", If(entity.Height.HasValue, CObj(entity.Height.Value), DBNull.Value)},
                {"@Compliance", If(entity.Compliance.HasValue, CObj(entity.Compliance.Value), DBNull.Value)},
                {"@Mass", If(entity.Mass.HasValue, CObj(entity.Mass.Value), DBNull.Value)},
                {"@MaterialType", If(entity.MaterialType, CObj(DBNull.Value))},
                {"@Notes", If(entity.Notes, CObj(DBNull.Value))},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' This is a soft delete: the row stays and only IsActive and ModifiedDate change. It drops
        ''' out of the list and category queries, but GetById still finds it, and Update with
        ''' IsActive True brings it back.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Const sql As String = "UPDATE Spiders SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id"
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        Public Overrides Function HardDelete(id As Integer) As Boolean
            Const sql As String = "DELETE FROM Spiders WHERE Id = @Id"
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' Returns distinct category names of active spiders only, so a category vanishes once all
        ''' its spiders are soft-deleted and reappears when one is reactivated.
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)()

            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM Spiders WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

        ''' <summary>
        ''' Gets categories for a supplier
        ''' </summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            Dim categories As New List(Of String)()

            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }

            ' An unknown supplier Id, or one whose spiders are all inactive, yields an empty list
            ' rather than Nothing.
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM Spiders WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName", params)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

        ''' <summary>
        ''' Import data from a legacy flat text file
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            ' Returns how many rows were inserted. ReadAllLines sits outside the Try below, so a
            ' missing or unreadable file raises to the caller, while a bad data line is only
            ' skipped.
            Dim imported As Integer = 0
            Dim lines = System.IO.File.ReadAllLines(filePath)

            If lines.Length = 0 Then Return 0

            ' First line is the unit system
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            ' Surrounding spaces and quotes are removed, so a quoted Imperial on the first line
            ' yields Imperial. A blank first line falls back to Metric. The value is stored
            ' unchecked on every imported row.
            If String.IsNullOrEmpty(unitSystem) Then unitSystem = "Metric"

            ' Process data lines (skip first line which is unit system)
            For i As Integer = 1 To lines.Length - 1
                Dim line = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                ' Fields are split on every comma and quotes are trimmed only afterwards, so a
                ' comma inside a quoted value shifts all later columns. Columns 0, 5, 6 and 8 are
                ' never read.
                Dim parts = line.Split(","c)
                ' A line needs at least column 1, the part number. Shorter lines are skipped and
                ' not counted.
                If parts.Length < 2 Then Continue For

                Try
                    Dim partNumber = parts(1).Trim().Trim(""""c)
                    ' Numeric columns are optional: a short line, an empty field or non-numeric
                    ' text gives Nothing and a NULL column instead of rejecting the line. Example:
                    ' 1,"SP-100",50.8,25.4,,x,x,"Cotton",x,"Soft" gives outer 50.8, inner 25.4,
                    ' height Nothing, material Cotton and notes Soft.
                    Dim outerDiameter As Double? = If(parts.Length > 2, ParseNullableDouble(parts(2)), Nothing)
                    Dim innerDiameter As Double? = If(parts.Length > 3, ParseNullableDouble(parts(3)), Nothing)
                    Dim height As Double? = If(parts.Length > 4, ParseNullableDouble(parts(4)), Nothing)
                    Dim materialType As String = If(parts.Length > 7, parts(7).Trim().Trim(""""c), Nothing)
                    Dim notes As String = If(parts.Length > 9, parts(9).Trim().Trim(""""c), "")

                    ' An empty material field becomes Nothing so it is stored as NULL, the same as
                    ' a missing column. Notes get the same treatment below.
                    If String.IsNullOrEmpty(materialType) Then materialType = Nothing

                    ' SortOrder takes the file line index, so rows keep the file order and skipped
                    ' lines leave gaps. With a blank third line, the parts on lines two and four
                    ' get SortOrder 1 and 3. Compliance and Mass are not in the file and stay
                    ' Nothing.
                    Dim oring As New Spider() With {
                        .SupplierId = supplierId,
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = i,
                        .PartNumber = partNumber,
                        .OuterDiameter = outerDiameter,
                        .InnerDiameter = innerDiameter,
                        .Height = height,
                        .MaterialType = materialType,
                        .Notes = If(String.IsNullOrEmpty(notes), Nothing, notes),
                        .IsActive = True
                    }

                    ' Each row is inserted by its own call, so rows inserted before a failing line
                    ' remain. Any exception from parsing or inserting lands in the Catch, and the
                    ' loop moves on without counting the line.
                    Insert(oring)
                    imported += 1
                Catch
                    ' Skip invalid lines
                End Try
            Next

            Return imported
        End Function

        ''' <summary>
        ''' Spaces and quotes are trimmed first, so a quoted 12.5 parses to 12.5. Empty or
        ''' unparseable text gives Nothing instead of an exception. Double.TryParse here follows the
        ''' invariant culture's number format.
        ''' </summary>
        Private Shared Function ParseNullableDouble(value As String) As Double?
            Dim cleaned = value.Trim().Trim(""""c)
            If String.IsNullOrEmpty(cleaned) Then Return Nothing
            Dim result As Double
            If Double.TryParse(cleaned, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, result) Then Return result
            Return Nothing
        End Function

        ''' <summary>
        ''' Columns are read by name through GetOrdinal, so the column order of SELECT * does not
        ''' matter, but each named column must exist. Id, SupplierId and SortOrder are read directly
        ''' with GetInt32; the rest go through the inherited helpers.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As Spider
            Return New Spider() With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .PartNumber = GetString(reader, "PartNumber"),
                .OuterDiameter = GetNullableDouble(reader, "OuterDiameter"),
                .InnerDiameter = GetNullableDouble(reader, "InnerDiameter"),
                .Height = GetNullableDouble(reader, "Height"),
                .Compliance = GetNullableDouble(reader, "Compliance"),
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
