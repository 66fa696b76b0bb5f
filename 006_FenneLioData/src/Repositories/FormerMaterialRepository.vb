Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository for former materials.
    ''' </summary>
    Public Class FormerMaterialRepository
        Inherits RepositoryBase(Of FormerMaterial)

        ''' <summary>
        ''' The Context that every query below runs through comes from RepositoryBase, so this
        ''' repository holds no connection state of its own.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        Public Overrides Function GetAll() As List(Of FormerMaterial)
            Dim items As New List(Of FormerMaterial)
            ' Only rows with IsActive = 1 are returned, so rows soft-deleted by Delete never
            ' appear here. The rows are sorted by category and then by part number, so the list
            ' arrives already grouped by category. Each row is turned into an entity by
            ' MapFromReader, and the Using block disposes the reader after the last row.
            Using reader = Context.ExecuteReader("SELECT * FROM FormerMaterials WHERE IsActive = 1 ORDER BY CategoryName, PartNumber", Nothing)
                While reader.Read()
                    items.Add(MapFromReader(reader))
                End While
            End Using
            Return items
        End Function

        Public Overrides Function GetByCategory(categoryName As String) As List(Of FormerMaterial)
            Dim items As New List(Of FormerMaterial)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }
            ' The category must match exactly. An unknown category gives an empty list, not
            ' Nothing. Inactive rows are left out, just as in GetAll.
            Using reader = Context.ExecuteReader("SELECT * FROM FormerMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY PartNumber", parameters)
                While reader.Read()
                    items.Add(MapFromReader(reader))
                End While
            End Using
            Return items
        End Function

        Public Overrides Function GetById(id As Integer) As FormerMaterial
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            ' Unlike the other readers, this query does not filter on IsActive, so a soft-deleted
            ' row can still be loaded by its Id. Returning from inside the Using block still
            ' disposes the reader. When no row has the Id, the method falls through and returns
            ' Nothing.
            Using reader = Context.ExecuteReader("SELECT * FROM FormerMaterials WHERE Id = @Id", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        Public Overrides Function Insert(entity As FormerMaterial) As Integer
            ' Optional strings go through If(CObj(x), DBNull.Value), so a Nothing value is stored
            ' as SQL NULL rather than failing as an unbound parameter. Nullable doubles become
            ' NULL when HasValue is False. The four mechanical values are plain doubles and are
            ' always written, so an unset one is stored as 0. SQLite has no boolean type, so the
            ' flags are written as 1 or 0. Keep this map in step with the one in Update when
            ' adding a column.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@PartNumber", entity.PartNumber},
                {"@Thickness", entity.Thickness},
                {"@Density", entity.Density},
                {"@MaterialType", If(CObj(entity.MaterialType), DBNull.Value)},
                {"@ThermalClass", If(CObj(entity.ThermalClass), DBNull.Value)},
                {"@ThCond", If(entity.ThermalConductivity_WmK.HasValue, CObj(entity.ThermalConductivity_WmK.Value), DBNull.Value)},
                {"@SpHeat", If(entity.SpecificHeat_JkgK.HasValue, CObj(entity.SpecificHeat_JkgK.Value), DBNull.Value)},
                {"@Dens", If(entity.Density_kgm3.HasValue, CObj(entity.Density_kgm3.Value), DBNull.Value)},
                {"@ThExp", If(entity.ThermalExpansion_ppm.HasValue, CObj(entity.ThermalExpansion_ppm.Value), DBNull.Value)},
                {"@MaxTemp", If(entity.MaxOperatingTemp_C.HasValue, CObj(entity.MaxOperatingTemp_C.Value), DBNull.Value)},
                {"@ElasticModulus_MPa", entity.ElasticModulus_MPa},
                {"@PoissonRatio", entity.PoissonRatio},
                {"@LossFactor", entity.LossFactor},
                {"@DensityVol_kgm3", entity.DensityVol_kgm3},
                {"@Provenance", If(CObj(entity.Provenance), DBNull.Value)},
                {"@Notes", If(CObj(entity.Notes), DBNull.Value)},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)}
            }
            ' last_insert_rowid() runs in the same command and returns the new row's Id as the
            ' result. The entity's own Id is not changed, so callers must use the return value.
            ' Several parameter names (@ThCond, @SpHeat, @Dens, @ThExp, @MaxTemp) differ from
            ' their columns; only their place in VALUES ties them to the column list.
            Return Context.ExecuteScalar(Of Integer)("INSERT INTO FormerMaterials (CategoryName, UnitSystem, SortOrder, SizeIndex, PartNumber, Thickness, Density, MaterialType, ThermalClass, ThermalConductivity_WmK, SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm, MaxOperatingTemp_C, ElasticModulus_MPa, PoissonRatio, LossFactor, DensityVol_kgm3, Provenance, Notes, IsActive, ShowInGui) VALUES (@CategoryName, @UnitSystem, @SortOrder, @SizeIndex, @PartNumber, @Thickness, @Density, @MaterialType, @ThermalClass, @ThCond, @SpHeat, @Dens, @ThExp, @MaxTemp, @ElasticModulus_MPa, @PoissonRatio, @LossFactor, @DensityVol_kgm3, @Provenance, @Notes, @IsActive, @ShowInGui); SELECT last_insert_rowid();", parameters)
        End Function

        Public Overrides Function Update(entity As FormerMaterial) As Boolean
            ' Every column is overwritten from the entity, including IsActive. Saving an entity
            ' whose IsActive is False therefore hides the row in the same way Delete does.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@PartNumber", entity.PartNumber},
                {"@Thickness", entity.Thickness},
                {"@Density", entity.Density},
                {"@MaterialType", If(CObj(entity.MaterialType), DBNull.Value)},
                {"@ThermalClass", If(CObj(entity.ThermalClass), DBNull.Value)},
                {"@ThCond", If(entity.ThermalConductivity_WmK.HasValue, CObj(entity.ThermalConductivity_WmK.Value), DBNull.Value)},
                {"@SpHeat", If(entity.SpecificHeat_JkgK.HasValue, CObj(entity.SpecificHeat_JkgK.Value), DBNull.Value)},
                {"@Dens", If(entity.Density_kgm3.HasValue, CObj(entity.Density_kgm3.Value), DBNull.Value)},
                {"@ThExp", If(entity.ThermalExpansion_ppm.HasValue, CObj(entity.ThermalExpansion_ppm.Value), DBNull.Value)},
                {"@MaxTemp", If(entity.MaxOperatingTemp_C.HasValue, CObj(entity.MaxOperatingTemp_C.Value), DBNull.Value)},
                {"@ElasticModulus_MPa", entity.ElasticModulus_MPa},
                {"@PoissonRatio", entity.PoissonRatio},
                {"@LossFactor", entity.LossFactor},
                {"@DensityVol_kgm3", entity.DensityVol_kgm3},
                {"@Provenance", If(CObj(entity.Provenance), DBNull.Value)},
                {"@Notes", If(CObj(entity.Notes), DBNull.Value)},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)}
            }
            ' ModifiedDate is set by SQLite's datetime('now'), which gives UTC. The method returns
            ' True only when a row with that Id exists; an unknown Id gives False, not an
            ' exception.
            Return Context.ExecuteNonQuery("UPDATE FormerMaterials SET CategoryName=@CategoryName, UnitSystem=@UnitSystem, SortOrder=@SortOrder, SizeIndex=@SizeIndex, PartNumber=@PartNumber, Thickness=@Thickness, Density=@Density, MaterialType=@MaterialType, ThermalClass=@ThermalClass, ThermalConductivity_WmK=@ThCond, SpecificHeat_JkgK=@SpHeat, Density_kgm3=@Dens, ThermalExpansion_ppm=@ThExp, MaxOperatingTemp_C=@MaxTemp, ElasticModulus_MPa=@ElasticModulus_MPa, PoissonRatio=@PoissonRatio, LossFactor=@LossFactor, DensityVol_kgm3=@DensityVol_kgm3, Provenance=@Provenance, Notes=@Notes, IsActive=@IsActive, ShowInGui=@ShowInGui, ModifiedDate=datetime('now') WHERE Id=@Id", parameters) > 0
        End Function

        Public Overrides Function Delete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            ' This is a soft delete. The row stays in the table but drops out of GetAll,
            ' GetByCategory, GetCategories, the part-number lists and GetByPartNumber. GetById
            ' still finds it. Calling this again on an already inactive row still matches the row
            ' and returns True.
            Return Context.ExecuteNonQuery("UPDATE FormerMaterials SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id", parameters) > 0
        End Function

        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            ' The row is removed permanently and cannot be brought back. The result is False when
            ' no row had the Id.
            Return Context.ExecuteNonQuery("DELETE FROM FormerMaterials WHERE Id = @Id", parameters) > 0
        End Function

        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)
            ' Categories are taken only from active rows. A category whose rows have all been
            ' soft-deleted vanishes from this list, even though its rows remain in the table.
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM FormerMaterials WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        ''' <summary>
        ''' Import former materials from legacy text file
        ''' </summary>
        ''' <param name="filePath">Path to legacy grade_thickness.txt file</param>
        ''' <param name="categoryName">Category to assign</param>
        ''' <returns>Number of materials imported</returns>
        Public Function ImportFromLegacyFile(filePath As String, categoryName As String) As Integer
            Dim imported As Integer = 0
            ' The whole file is read before any parsing. A missing or unreadable file throws here,
            ' outside the per-line Try, so the exception reaches the caller and nothing is
            ' imported.
            Dim lines = IO.File.ReadAllLines(filePath)

            If lines.Length = 0 Then Return 0

            ' First line is unit system
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            If String.IsNullOrEmpty(unitSystem) Then unitSystem = "Metric"

            ' Parse remaining lines
            ' Supports both 4-column (legacy) and 6-column (with MaterialType/ThermalClass) formats
            For i As Integer = 1 To lines.Length - 1
                Dim line = lines(i).Trim()
                ' Blank lines are skipped without being counted. Their index is still used up,
                ' which leaves gaps in the SortOrder values set below.
                If String.IsNullOrEmpty(line) Then Continue For

                ' Fields are split on every comma, and quotes are trimmed from each field
                ' afterwards. Quoting therefore does not protect a comma inside a value.
                Dim parts = line.Split(","c)
                ' Lines with fewer than four fields are skipped silently and are not counted in
                ' the result.
                If parts.Length >= 4 Then
                    Try
                        ' Integer.Parse uses the current culture and Double.Parse the invariant
                        ' culture. A field that fails to parse throws, and the Catch below drops
                        ' just that line.
                        Dim sizeIndex As Integer = Integer.Parse(parts(0).Trim().Trim(""""c))
                        Dim partNumber As String = parts(1).Trim().Trim(""""c)
                        Dim thickness As Double = Double.Parse(parts(2).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)
                        Dim density As Double = Double.Parse(parts(3).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)

                        ' Optional columns: MaterialType (index 4) and ThermalClass (index 5)
                        Dim materialType As String = Nothing
                        Dim thermalClass As String = Nothing
                        ' A fifth or sixth field that is present but blank is turned back into
                        ' Nothing, so it is stored as NULL and not as an empty string.
                        If parts.Length >= 5 Then
                            materialType = parts(4).Trim().Trim(""""c)
                            If String.IsNullOrEmpty(materialType) Then materialType = Nothing
                        End If
                        If parts.Length >= 6 Then
                            thermalClass = parts(5).Trim().Trim(""""c)
                            If String.IsNullOrEmpty(thermalClass) Then thermalClass = Nothing
                        End If

                        Insert(New FormerMaterial With {
                            .CategoryName = categoryName,
                            .UnitSystem = unitSystem,
                            .SortOrder = i,
                            .SizeIndex = If(sizeIndex = 0, i, sizeIndex),
                            .PartNumber = partNumber,
                            .Thickness = thickness,
                            .Density = density,
                            .MaterialType = materialType,
                            .ThermalClass = thermalClass,
                            .IsActive = True
                        })
                        ' The counter rises only after Insert succeeds. A database error on one
                        ' line is caught like a parse error and leaves that line out of the total.
                        imported += 1
                    Catch
                        ' Skip malformed lines
                    End Try
                End If
            Next

            ' The result is the number of rows inserted, not the number of lines read. A file with
            ' only a header returns 0.
            Return imported
        End Function

        ''' <summary>
        ''' Maps a database row to a FormerMaterial entity.
        '''</summary>
        Private Function MapFromReader(reader As SqliteDataReader) As FormerMaterial
            ' Each column is looked up by name, so the column order of SELECT * does not matter.
            ' Id, SortOrder, SizeIndex, Thickness and Density are read directly and throw if NULL
            ' or missing. Thermal values stay nullable, the mechanical values fall back to 0, and
            ' ShowInGui falls back to True.
            Return New FormerMaterial With {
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
                .ThermalConductivity_WmK = GetNullableDouble(reader, "ThermalConductivity_WmK"),
                .SpecificHeat_JkgK = GetNullableDouble(reader, "SpecificHeat_JkgK"),
                .Density_kgm3 = GetNullableDouble(reader, "Density_kgm3"),
                .ThermalExpansion_ppm = GetNullableDouble(reader, "ThermalExpansion_ppm"),
                .MaxOperatingTemp_C = GetNullableDouble(reader, "MaxOperatingTemp_C"),
                .ElasticModulus_MPa = GetDoubleOrZero(reader, "ElasticModulus_MPa"),
                .PoissonRatio = GetDoubleOrZero(reader, "PoissonRatio"),
                .LossFactor = GetDoubleOrZero(reader, "LossFactor"),
                .DensityVol_kgm3 = GetDoubleOrZero(reader, "DensityVol_kgm3"),
                .Provenance = GetString(reader, "Provenance"),
                .Notes = GetString(reader, "Notes"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .ShowInGui = GetBooleanOrTrue(reader, "ShowInGui"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

        ''' <summary>
        ''' A missing column (GetOrdinal throws), a NULL value or any other read error all give 0.0.
        ''' A stored 0 therefore cannot be told apart from a value that was never set.
        ''' </summary>
        Private Shared Function GetDoubleOrZero(reader As SqliteDataReader, columnName As String) As Double
            Try
                Dim ordinal = reader.GetOrdinal(columnName)
                If reader.IsDBNull(ordinal) Then Return 0.0
                Return reader.GetDouble(ordinal)
            Catch
                Return 0.0
            End Try
        End Function

        ''' <summary>
        ''' Only a missing column is caught. If the column exists but GetDouble fails, the exception
        ''' reaches the caller, unlike in GetDoubleOrZero. NULL and a missing column both give
        ''' Nothing.
        ''' </summary>
        Private Function GetNullableDouble(reader As SqliteDataReader, columnName As String) As Double?
            Dim ordinal As Integer
            Try
                ordinal = reader.GetOrdinal(columnName)
            Catch
                Return Nothing
            End Try
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return reader.GetDouble(ordinal)
        End Function

        ''' <summary>
        ''' Get a boolean column value with default true if column doesn't exist or value is null.
        ''' This provides backward compatibility with databases that don't have the ShowInGui column.
        ''' </summary>
        Private Shared Function GetBooleanOrTrue(reader As SqliteDataReader, columnName As String) As Boolean
            ' The value is read with GetValue and converted with Convert.ToInt64, so any integer
            ' storage works. For example, 0 gives False, and 1 or 2 give True. NULL, a missing
            ' column or a value that cannot be converted all give True.
            Try
                Dim ordinal = reader.GetOrdinal(columnName)
                If reader.IsDBNull(ordinal) Then Return True
                Dim value = reader.GetValue(ordinal)
                Return Convert.ToInt64(value) <> 0
            Catch
                Return True ' Column doesn't exist - default to true for backward compatibility
            End Try
        End Function

        ''' <summary>
        ''' Gets the list of available material part numbers (materials with ShowInGui = 1).
        ''' Filters by both material-level ShowInGui and category-level IncludeInProgram flag.
        ''' </summary>
        ''' <returns>List of part numbers that should be shown in the GUI</returns>
        Public Function GetIncludedPartNumbers() As List(Of String)
            Dim results As New List(Of String)
            ' The LEFT JOIN keeps materials whose category has no Categories row, and the IS NULL
            ' test lets them through. Only a matching row whose IncludeInProgram is not 1 hides
            ' them. For example, a category with no Categories row is shown, but one with
            ' IncludeInProgram = 0 is hidden. DISTINCT folds together a part number that appears
            ' in several categories.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT f.PartNumber FROM FormerMaterials f " &
                "LEFT JOIN Categories c ON c.TableName = 'FormerMaterials' AND c.CategoryName = f.CategoryName " &
                "WHERE f.IsActive = 1 AND f.ShowInGui = 1 AND (c.IncludeInProgram = 1 OR c.IncludeInProgram IS NULL) " &
                "ORDER BY f.PartNumber", Nothing)
                While reader.Read()
                    results.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Gets part numbers for a specific category.
        ''' </summary>
        ''' <param name="categoryName">The category name to filter by</param>
        ''' <returns>List of part numbers in the specified category</returns>
        Public Function GetPartNumbersByCategory(categoryName As String) As List(Of String)
            Dim results As New List(Of String)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }
            ' Unlike GetIncludedPartNumbers, this does not consult Categories.IncludeInProgram. A
            ' category that is excluded from the program still returns its active, visible part
            ' numbers here.
            Using reader = Context.ExecuteReader(
                "SELECT PartNumber FROM FormerMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 AND ShowInGui = 1 ORDER BY PartNumber", parameters)
                While reader.Read()
                    results.Add(GetString(reader, "PartNumber"))
                End While
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Gets the default category's items.
        ''' </summary>
        ''' <returns>List of part numbers in the default category</returns>
        Public Function GetDefaultCategoryItems() As List(Of String)
            Dim results As New List(Of String)

            ' First, try to find the default category for Former Materials
            Dim defaultCategory As String = Nothing
            ' The default is looked up only among Categories rows for FormerMaterials with
            ' SupplierId = 1 and IsDefault = 1. At most one name is taken.
            Using reader = Context.ExecuteReader(
                "SELECT CategoryName FROM Categories WHERE TableName = 'FormerMaterials' AND SupplierId = 1 AND IsDefault = 1 LIMIT 1", Nothing)
                If reader.Read() Then
                    defaultCategory = GetString(reader, "CategoryName")
                End If
            End Using

            ' If no default category, use first available category
            If String.IsNullOrEmpty(defaultCategory) Then
                Using reader = Context.ExecuteReader(
                    "SELECT DISTINCT CategoryName FROM FormerMaterials WHERE IsActive = 1 ORDER BY CategoryName LIMIT 1", Nothing)
                    If reader.Read() Then
                        defaultCategory = reader.GetString(0)
                    End If
                End Using
            End If

            ' Get items from the default category
            If Not String.IsNullOrEmpty(defaultCategory) Then
                Dim parameters As New Dictionary(Of String, Object) From {
                    {"@CategoryName", defaultCategory}
                }
                Using reader = Context.ExecuteReader(
                    "SELECT PartNumber FROM FormerMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 AND ShowInGui = 1 ORDER BY PartNumber", parameters)
                    While reader.Read()
                        results.Add(GetString(reader, "PartNumber"))
                    End While
                End Using
            End If

            Return results
        End Function

        ''' <summary>
        ''' Gets a specific part number from database.
        ''' </summary>
        ''' <param name="partNumber">The part number to find</param>
        ''' <returns>FormerMaterial entity if found, Nothing otherwise</returns>
        Public Function GetByPartNumber(partNumber As String) As FormerMaterial
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@PartNumber", partNumber}
            }
            ' Only active rows are searched. If several active rows share the part number, LIMIT 1
            ' returns just one of them. When none match, the method returns Nothing.
            Using reader = Context.ExecuteReader(
                "SELECT * FROM FormerMaterials WHERE PartNumber = @PartNumber AND IsActive = 1 LIMIT 1", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

    End Class
End Namespace
