Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository for CollarMaterial entity operations
    ''' </summary>
    Public Class CollarMaterialRepository
        Inherits RepositoryBase(Of CollarMaterial)

        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Soft-deleted rows (IsActive = 0) are left out. Rows come back grouped by category name,
        ''' then ordered by SortOrder and then SizeIndex. The reader is closed by the Using block
        ''' before the list is returned.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of CollarMaterial)
            Dim materials As New List(Of CollarMaterial)
            Using reader = Context.ExecuteReader("SELECT * FROM CollarMaterials WHERE IsActive = 1 ORDER BY CategoryName, SortOrder, SizeIndex", Nothing)
                While reader.Read()
                    materials.Add(MapFromReader(reader))
                End While
            End Using
            Return materials
        End Function

        ''' <summary>
        ''' The category name must match exactly as stored. An unknown name gives an empty list, not
        ''' an error. Within the category, rows are ordered by SortOrder and then SizeIndex.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of CollarMaterial)
            Dim materials As New List(Of CollarMaterial)
            Dim parameters = New Dictionary(Of String, Object) From {{"@CategoryName", categoryName}}
            Using reader = Context.ExecuteReader("SELECT * FROM CollarMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder, SizeIndex", parameters)
                While reader.Read()
                    materials.Add(MapFromReader(reader))
                End While
            End Using
            Return materials
        End Function

        ''' <summary>
        ''' Unlike the list methods, this does not filter on IsActive, so a soft-deleted row can
        ''' still be fetched by Id. Nothing is returned only when no row has that Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As CollarMaterial
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Using reader = Context.ExecuteReader("SELECT * FROM CollarMaterials WHERE Id = @Id", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Optional text fields are stored as DBNull when they are Nothing, and booleans are stored
        ''' as 1 or 0. The batch ends with SELECT last_insert_rowid(), so the scalar result is the
        ''' Id of the new row. CreatedDate and ModifiedDate are not written here.
        ''' </summary>
        Public Overrides Function Insert(entity As CollarMaterial) As Integer
            ' CollarMaterials table uses ShowInGui instead of IncludeInProgram
            Dim parameters = New Dictionary(Of String, Object) From {
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@PartNumber", entity.PartNumber},
                {"@Thickness", entity.Thickness},
                {"@Density", entity.Density},
                {"@MaterialType", If(entity.MaterialType, DBNull.Value)},
                {"@ThermalClass", If(entity.ThermalClass, DBNull.Value)},
                {"@ElasticModulus_MPa", entity.ElasticModulus_MPa},
                {"@PoissonRatio", entity.PoissonRatio},
                {"@LossFactor", entity.LossFactor},
                {"@DensityVol_kgm3", entity.DensityVol_kgm3},
                {"@Provenance", If(entity.Provenance, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            Return Context.ExecuteScalar(Of Integer)("INSERT INTO CollarMaterials (CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, Thickness, Density, MaterialType, ThermalClass, ElasticModulus_MPa, PoissonRatio, LossFactor, DensityVol_kgm3, Provenance, Notes, ShowInGui, IsActive) VALUES (@CategoryName, @UnitSystem, @SortOrder, @SizeIndex, @PartNumber, @Thickness, @Density, @MaterialType, @ThermalClass, @ElasticModulus_MPa, @PoissonRatio, @LossFactor, @DensityVol_kgm3, @Provenance, @Notes, @ShowInGui, @IsActive); SELECT last_insert_rowid();", parameters)
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row that has the entity's Id, and stamps
        ''' ModifiedDate with SQLite's datetime('now'). IsActive is written as well, so passing
        ''' IsActive = True brings a soft-deleted row back into the lists.
        ''' </summary>
        Public Overrides Function Update(entity As CollarMaterial) As Boolean
            Dim parameters = New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@PartNumber", entity.PartNumber},
                {"@Thickness", entity.Thickness},
                {"@Density", entity.Density},
                {"@MaterialType", If(entity.MaterialType, DBNull.Value)},
                {"@ThermalClass", If(entity.ThermalClass, DBNull.Value)},
                {"@ElasticModulus_MPa", entity.ElasticModulus_MPa},
                {"@PoissonRatio", entity.PoissonRatio},
                {"@LossFactor", entity.LossFactor},
                {"@DensityVol_kgm3", entity.DensityVol_kgm3},
                {"@Provenance", If(entity.Provenance, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            ' Returns True only when a row with that Id exists. For example, an entity whose Id is
            ' 0 matches nothing and gives False.
            Return Context.ExecuteNonQuery("UPDATE CollarMaterials SET CategoryName=@CategoryName, UnitSystem=@UnitSystem, SortOrder=@SortOrder, SizeIndex=@SizeIndex, PartNumber=@PartNumber, Thickness=@Thickness, Density=@Density, MaterialType=@MaterialType, ThermalClass=@ThermalClass, ElasticModulus_MPa=@ElasticModulus_MPa, PoissonRatio=@PoissonRatio, LossFactor=@LossFactor, DensityVol_kgm3=@DensityVol_kgm3, Provenance=@Provenance, Notes=@Notes, ShowInGui=@ShowInGui, IsActive=@IsActive, ModifiedDate=datetime('now') WHERE Id=@Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Soft delete: the row stays in the table with IsActive = 0. The list, category and
        ''' part-number queries then stop returning it, while GetById still finds it. Returns False
        ''' when no row has the Id.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery("UPDATE CollarMaterials SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Removes the row permanently. Unlike after Delete, GetById then returns Nothing for this
        ''' Id.
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim parameters = New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery("DELETE FROM CollarMaterials WHERE Id = @Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Built from the active collar rows themselves, not from the Categories table. A category
        ''' whose items are all soft-deleted therefore drops out of this list.
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM CollarMaterials WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        ''' <summary>
        ''' Gets distinct part numbers where the category has IncludeInProgram = 1 (or has no category entry)
        ''' </summary>
        Public Function GetIncludedPartNumbers() As List(Of String)
            Dim partNumbers As New List(Of String)
            ' The LEFT JOIN keeps collar rows whose category has no Categories entry; their
            ' IncludeInProgram is NULL, so they pass the filter. A category with IncludeInProgram
            ' = 0 is excluded. The join does not filter on SupplierId, so if several Categories
            ' rows share the name, one with IncludeInProgram = 1 is enough. DISTINCT removes the
            ' duplicates the join produces, as well as part numbers repeated across categories.
            Dim sql As String = "SELECT DISTINCT c.PartNumber FROM CollarMaterials c " &
                                "LEFT JOIN Categories cat ON cat.TableName = 'CollarMaterials' AND cat.CategoryName = c.CategoryName " &
                                "WHERE c.IsActive = 1 AND (cat.IncludeInProgram = 1 OR cat.IncludeInProgram IS NULL) " &
                                "ORDER BY c.PartNumber"
            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    partNumbers.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return partNumbers
        End Function

        ''' <summary>
        ''' Ordered by SizeIndex only, not by SortOrder, so the list runs from the lowest size index
        ''' upward within the category. Inactive rows are skipped.
        ''' </summary>
        Public Function GetPartNumbersByCategory(categoryName As String) As List(Of String)
            Dim partNumbers As New List(Of String)
            Dim parameters = New Dictionary(Of String, Object) From {{"@CategoryName", categoryName}}
            Using reader = Context.ExecuteReader("SELECT PartNumber FROM CollarMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SizeIndex", parameters)
                While reader.Read()
                    partNumbers.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return partNumbers
        End Function

        ''' <summary>
        ''' Gets part numbers for the default collar material category.
        ''' Uses SupplierId=1 (default supplier) and IsDefault=1 to find the default category.
        ''' Falls back to first available category if no default is set.
        ''' </summary>
        Public Function GetDefaultCategoryItems() As List(Of String)
            Dim items As New List(Of String)

            ' Find default category for collar materials
            Dim defaultCategory As String = Nothing
            ' The first choice is the category flagged IsDefault for SupplierId 1 in the
            ' Categories table. Because of LIMIT 1 without ORDER BY, if several rows are flagged,
            ' the one returned is whichever SQLite reads first.
            Using reader = Context.ExecuteReader("SELECT CategoryName FROM Categories WHERE TableName = 'CollarMaterials' AND SupplierId = 1 AND IsDefault = 1 LIMIT 1", Nothing)
                If reader.Read() Then
                    defaultCategory = GetString(reader, "CategoryName")
                End If
            End Using

            ' Fallback: the alphabetically first category that has at least one active collar
            ' material. It runs only when no default row exists or its name is empty.
            If String.IsNullOrEmpty(defaultCategory) Then
                Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM CollarMaterials WHERE IsActive = 1 ORDER BY CategoryName LIMIT 1", Nothing)
                    If reader.Read() Then
                        defaultCategory = reader.GetString(0)
                    End If
                End Using
            End If

            ' With no default and no active materials at all, return the empty list rather than
            ' query with an empty name.
            If String.IsNullOrEmpty(defaultCategory) Then Return items

            ' If a default category exists but has no active materials, this query yields an empty
            ' list. The fallback above is not tried a second time.
            Dim parameters = New Dictionary(Of String, Object) From {{"@CategoryName", defaultCategory}}
            Using reader = Context.ExecuteReader("SELECT PartNumber FROM CollarMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SizeIndex", parameters)
                While reader.Read()
                    items.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return items
        End Function

        ''' <summary>
        ''' This code does not force part numbers to be unique. If several active rows share one,
        ''' LIMIT 1 without ORDER BY returns whichever SQLite reads first. Inactive rows are never
        ''' returned.
        ''' </summary>
        Public Function GetByPartNumber(partNumber As String) As CollarMaterial
            Dim parameters = New Dictionary(Of String, Object) From {{"@PartNumber", partNumber}}
            Using reader = Context.ExecuteReader("SELECT * FROM CollarMaterials WHERE PartNumber = @PartNumber AND IsActive = 1 LIMIT 1", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Imports collar materials from a legacy .clr file, laid out as the former materials' legacy
        ''' file: a unit-system line, then SizeIndex, PartNumber, Thickness, Density and optionally
        ''' MaterialType and ThermalClass per line. Short or malformed lines, and lines the
        ''' database refuses, are skipped; the result is the number of rows inserted.
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, categoryName As String) As Integer
            Dim imported As Integer = 0
            Dim lines = IO.File.ReadAllLines(filePath)
            If lines.Length = 0 Then Return 0
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            If String.IsNullOrEmpty(unitSystem) Then unitSystem = "Metric"
            For i As Integer = 1 To lines.Length - 1
                Dim parts = lines(i).Split(","c).Select(Function(p) p.Trim().Trim(""""c)).ToArray()
                If parts.Length < 4 Then Continue For
                Try
                    Dim sizeIndex As Integer = Integer.Parse(parts(0))
                    Insert(New CollarMaterial With {
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = i,
                        .SizeIndex = If(sizeIndex = 0, i, sizeIndex),
                        .PartNumber = parts(1),
                        .Thickness = Double.Parse(parts(2), Globalization.CultureInfo.InvariantCulture),
                        .Density = Double.Parse(parts(3), Globalization.CultureInfo.InvariantCulture),
                        .MaterialType = If(parts.Length >= 5 AndAlso parts(4) <> "", parts(4), Nothing),
                        .ThermalClass = If(parts.Length >= 6 AndAlso parts(5) <> "", parts(5), Nothing),
                        .IsActive = True
                    })
                    imported += 1
                Catch
                    ' Skip malformed lines
                End Try
            Next
            Return imported
        End Function

        ''' <summary>
        ''' Columns are read by name, so the column order of SELECT * does not matter. Id,
        ''' SortOrder, SizeIndex, Thickness and Density use the strict typed getters, which throw on
        ''' NULL. The material-property columns go through GetDoubleOrZero and ShowInGui through
        ''' GetBooleanOrTrue, so a row with NULL in those columns, or a table lacking them, still
        ''' maps.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As CollarMaterial
            Return New CollarMaterial With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .SizeIndex = reader.GetInt32(reader.GetOrdinal("SizeIndex")),
                .PartNumber = GetString(reader, "PartNumber"),
                .Thickness = reader.GetDouble(reader.GetOrdinal("Thickness")),
                .Density = reader.GetDouble(reader.GetOrdinal("Density")),
                .MaterialType = GetString(reader, "MaterialType"),
                .ThermalClass = GetString(reader, "ThermalClass"),
                .ElasticModulus_MPa = GetDoubleOrZero(reader, "ElasticModulus_MPa"),
                .PoissonRatio = GetDoubleOrZero(reader, "PoissonRatio"),
                .LossFactor = GetDoubleOrZero(reader, "LossFactor"),
                .DensityVol_kgm3 = GetDoubleOrZero(reader, "DensityVol_kgm3"),
                .Provenance = GetString(reader, "Provenance"),
                .Notes = GetString(reader, "Notes"),
                .ShowInGui = GetBooleanOrTrue(reader, "ShowInGui"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

        ''' <summary>
        ''' Gets part numbers for GUI display (ShowInGui = 1)
        ''' </summary>
        Public Function GetForGui() As List(Of String)
            ' Uses the same ordering as GetAll but returns only part numbers, and it also drops
            ' rows with ShowInGui = 0. A NULL ShowInGui does not equal 1 in SQL, so such rows are
            ' left out here even though MapFromReader reads them as True.
            Dim partNumbers As New List(Of String)
            Using reader = Context.ExecuteReader("SELECT PartNumber FROM CollarMaterials WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY CategoryName, SortOrder, SizeIndex", Nothing)
                While reader.Read()
                    partNumbers.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return partNumbers
        End Function

        ''' <summary>
        ''' Gets a boolean value, defaulting to True if NULL (for columns added with DEFAULT 1)
        ''' </summary>
        Private Shared Function GetBooleanOrTrue(reader As SqliteDataReader, columnName As String) As Boolean
            ' GetOrdinal throws when the column is absent. The Catch turns that, and any
            ' conversion failure, into True.
            Try
                Dim ordinal As Integer = reader.GetOrdinal(columnName)
                If reader.IsDBNull(ordinal) Then Return True
                ' Going through Int32 accepts the 0/1 integers written by Insert and Update. Any
                ' nonzero value, for example 2, counts as True.
                Return Convert.ToInt32(reader.GetValue(ordinal)) <> 0
            Catch
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Gets a double value, defaulting to 0 if NULL or column doesn't exist
        ''' </summary>
        Private Shared Function GetDoubleOrZero(reader As SqliteDataReader, columnName As String) As Double
            ' Follows the same pattern as GetBooleanOrTrue: a missing column, a NULL value or a
            ' failed read all give 0.0. A stored zero therefore cannot be told apart from absent
            ' data.
            Try
                Dim ordinal As Integer = reader.GetOrdinal(columnName)
                If reader.IsDBNull(ordinal) Then Return 0.0
                Return reader.GetDouble(ordinal)
            Catch
                Return 0.0
            End Try
        End Function
    End Class
End Namespace
