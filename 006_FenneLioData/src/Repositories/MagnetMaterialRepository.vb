Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models

Namespace Repositories
''' <summary>
''' Repository for the MagnetMaterials table built on RepositoryBase. Every query goes through the
''' inherited Context. Most reads filter on IsActive = 1, so soft-deleted rows stay hidden from
''' lists, while GetById still finds them.
''' </summary>
Public Class MagnetMaterialRepository
    Inherits RepositoryBase(Of MagnetMaterial)

    ''' <summary>
    ''' Hands the shared database context to the base class, which exposes it as Context for every
    ''' query below.
    ''' </summary>
    Public Sub New(context As Data.DatabaseContext)
        MyBase.New(context)
    End Sub

    Public Overrides Function GetAll() As List(Of MagnetMaterial)
        Dim results As New List(Of MagnetMaterial)

        ' Sorting by category, then SortOrder, then name keeps each category's rows together in
        ' their configured order, with the name breaking ties between equal SortOrder values.
        Using reader = Context.ExecuteReader("SELECT * FROM MagnetMaterials WHERE IsActive = 1 ORDER BY CategoryName, SortOrder, MaterialName", Nothing)
            While reader.Read()
                results.Add(MapFromReader(reader))
            End While
        End Using

        Return results
    End Function

    Public Overrides Function GetByCategory(categoryName As String) As List(Of MagnetMaterial)
        Dim results As New List(Of MagnetMaterial)
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@CategoryName", categoryName}
        }

        ' The category name is bound as a parameter rather than spliced into the SQL; a category
        ' with no active rows simply yields an empty list.
        Using reader = Context.ExecuteReader("SELECT * FROM MagnetMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder, MaterialName", parameters)
            While reader.Read()
                results.Add(MapFromReader(reader))
            End While
        End Using

        Return results
    End Function

    Public Function GetByFamily(family As String) As List(Of MagnetMaterial)
        Dim results As New List(Of MagnetMaterial)
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Family", family}
        }

        ' Within a family the materials with the highest BHmax come first; rows with equal BHmax
        ' have no defined order between them.
        Using reader = Context.ExecuteReader("SELECT * FROM MagnetMaterials WHERE MaterialFamily = @Family AND IsActive = 1 ORDER BY BHmax DESC", parameters)
            While reader.Read()
                results.Add(MapFromReader(reader))
            End While
        End Using

        Return results
    End Function

    Public Function GetByName(name As String) As MagnetMaterial
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Name", name}
        }

        ' A match on either MaterialName or CategoryName counts. Because LIMIT 1 has no ORDER BY,
        ' the query does not fix which row is returned when several active rows match. No match
        ' returns Nothing.
        Using reader = Context.ExecuteReader("SELECT * FROM MagnetMaterials WHERE (MaterialName = @Name OR CategoryName = @Name) AND IsActive = 1 LIMIT 1", parameters)
            If reader.Read() Then
                Return MapFromReader(reader)
            End If
        End Using

        Return Nothing
    End Function

    Public Overrides Function GetById(id As Integer) As MagnetMaterial
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Id", id}
        }

        ' No IsActive filter here, so a record hidden by Delete is still returned by its id.
        Using reader = Context.ExecuteReader("SELECT * FROM MagnetMaterials WHERE Id = @Id", parameters)
            If reader.Read() Then
                Return MapFromReader(reader)
            End If
        End Using

        Return Nothing
    End Function

    Public Overrides Function Insert(entity As MagnetMaterial) As Integer
        ' The schema is probed on every call, so databases without an Ur_Override column still
        ' accept inserts, only without that value.
        Dim hasUr_Override = ColumnExists("MagnetMaterials", "Ur_Override")
        Dim sql As String
        Dim parameters As New Dictionary(Of String, Object)

        If hasUr_Override Then
            ' Each placeholder must have a matching dictionary key. A Ur_Override with no value is
            ' sent as DBNull so the column stores NULL rather than a number. The trailing SELECT
            ' last_insert_rowid() makes the scalar result the Id of the row just added.
            sql = "INSERT INTO MagnetMaterials (CategoryName, SortOrder, MaterialName, MaterialFamily, MaxTemp, Br, Ur_Override, BHmax, Hc, Density, Notes, IsActive) VALUES (@CategoryName, @SortOrder, @MaterialName, @MaterialFamily, @MaxTemp, @Br, @Ur_Override, @BHmax, @Hc, @Density, @Notes, @IsActive); SELECT last_insert_rowid();"
            parameters = New Dictionary(Of String, Object) From {
                {"@CategoryName", entity.CategoryName},
                {"@SortOrder", entity.SortOrder},
                {"@MaterialName", entity.MaterialName},
                {"@MaterialFamily", entity.MaterialFamily},
                {"@MaxTemp", entity.MaxTemp},
                {"@Br", entity.Br},
                {"@Ur_Override", If(entity.Ur_Override.HasValue, CObj(entity.Ur_Override.Value), DBNull.Value)},
                {"@BHmax", entity.BHmax},
                {"@Hc", entity.Hc},
                {"@Density", entity.Density},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
        Else
            ' Same statement without Ur_Override; both branches must be kept in step whenever a
            ' column is added or renamed.
            sql = "INSERT INTO MagnetMaterials (CategoryName, SortOrder, MaterialName, MaterialFamily, MaxTemp, Br, BHmax, Hc, Density, Notes, IsActive) VALUES (@CategoryName, @SortOrder, @MaterialName, @MaterialFamily, @MaxTemp, @Br, @BHmax, @Hc, @Density, @Notes, @IsActive); SELECT last_insert_rowid();"
            parameters = New Dictionary(Of String, Object) From {
                {"@CategoryName", entity.CategoryName},
                {"@SortOrder", entity.SortOrder},
                {"@MaterialName", entity.MaterialName},
                {"@MaterialFamily", entity.MaterialFamily},
                {"@MaxTemp", entity.MaxTemp},
                {"@Br", entity.Br},
                {"@BHmax", entity.BHmax},
                {"@Hc", entity.Hc},
                {"@Density", entity.Density},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
        End If

        Return Context.ExecuteScalar(Of Integer)(sql, parameters)
    End Function

    Private Function ColumnExists(tableName As String, columnName As String) As Boolean
        Try
            Using conn = Context.GetConnection()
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
            End Using
        Catch
            ' If we can't check, pass the error on instead of assuming the column is missing
            Throw
        End Try
        Return False
    End Function

    Public Overrides Function Update(entity As MagnetMaterial) As Boolean
        ' Same probe as Insert; when the column is absent, the stored Ur_Override is neither
        ' written nor cleared.
        Dim hasUr_Override = ColumnExists("MagnetMaterials", "Ur_Override")
        Dim ur_OverrideClause As String
        Dim parameters As New Dictionary(Of String, Object)

        If hasUr_Override Then
            ' The leading comma lets this fragment slot in directly after the Br assignment in the
            ' SQL built below; when it is empty, the statement stays valid.
            ur_OverrideClause = ", Ur_Override = @Ur_Override"
            parameters = New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@CategoryName", entity.CategoryName},
                {"@SortOrder", entity.SortOrder},
                {"@MaterialName", entity.MaterialName},
                {"@MaterialFamily", entity.MaterialFamily},
                {"@MaxTemp", entity.MaxTemp},
                {"@Br", entity.Br},
                {"@Ur_Override", If(entity.Ur_Override.HasValue, CObj(entity.Ur_Override.Value), DBNull.Value)},
                {"@BHmax", entity.BHmax},
                {"@Hc", entity.Hc},
                {"@Density", entity.Density},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
        Else
            ur_OverrideClause = ""
            parameters = New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@CategoryName", entity.CategoryName},
                {"@SortOrder", entity.SortOrder},
                {"@MaterialName", entity.MaterialName},
                {"@MaterialFamily", entity.MaterialFamily},
                {"@MaxTemp", entity.MaxTemp},
                {"@Br", entity.Br},
                {"@BHmax", entity.BHmax},
                {"@Hc", entity.Hc},
                {"@Density", entity.Density},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
        End If

        ' Every field is overwritten from the entity, so any property left unset on it replaces
        ' the stored value. The result is True when a row with that Id existed.
        Dim sql = $"UPDATE MagnetMaterials SET CategoryName = @CategoryName, SortOrder = @SortOrder, MaterialName = @MaterialName, MaterialFamily = @MaterialFamily, MaxTemp = @MaxTemp, Br = @Br{ur_OverrideClause}, BHmax = @BHmax, Hc = @Hc, Density = @Density, Notes = @Notes, IsActive = @IsActive WHERE Id = @Id"
        Return Context.ExecuteNonQuery(sql, parameters) > 0
    End Function

    Public Overrides Function Delete(id As Integer) As Boolean
        ' Soft delete: the row stays in the table with IsActive 0. List queries skip it, but
        ' GetById can still load it and Update can restore it by setting IsActive back to True.
        ' Returns True whenever the Id exists, even if the row was already inactive.
        Dim sql = "UPDATE MagnetMaterials SET IsActive = 0 WHERE Id = @Id"
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Id", id}
        }
        Return Context.ExecuteNonQuery(sql, parameters) > 0
    End Function

    Public Overrides Function HardDelete(id As Integer) As Boolean
        ' Removes the row permanently; returns False when no row has that Id.
        Dim sql = "DELETE FROM MagnetMaterials WHERE Id = @Id"
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Id", id}
        }
        Return Context.ExecuteNonQuery(sql, parameters) > 0
    End Function

    Public Overrides Function GetCategories() As List(Of String)
        Dim categories As New List(Of String)

        ' Only categories that still hold at least one active material appear.
        Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM MagnetMaterials WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
            While reader.Read()
                categories.Add(reader.GetString(0))
            End While
        End Using

        Return categories
    End Function

    Public Function GetFamilies() As List(Of String)
        Dim families As New List(Of String)

        ' Rows whose MaterialFamily is NULL are left out of the list.
        Using reader = Context.ExecuteReader("SELECT DISTINCT MaterialFamily FROM MagnetMaterials WHERE IsActive = 1 AND MaterialFamily IS NOT NULL ORDER BY MaterialFamily", Nothing)
            While reader.Read()
                families.Add(reader.GetString(0))
            End While
        End Using

        Return families
    End Function

    ''' <summary>
    ''' Reads the whole file at once and treats each non-blank line as one record. The field order
    ''' is sort order, name, family, max temp, Ur override, Br, and optional notes; anything past
    ''' the seventh field is ignored. Every record goes into the given categoryName, and each line
    ''' is inserted on its own, so earlier rows remain even if later ones fail.
    ''' </summary>
    Public Function ImportFromLegacyFile(filePath As String, categoryName As String) As Integer
        Dim imported = 0
        Dim errors As New List(Of String)
        Dim lines = IO.File.ReadAllLines(filePath)

        For i = 0 To lines.Length - 1
            Dim line = lines(i).Trim()
            If String.IsNullOrEmpty(line) Then Continue For

            ' Fields are cut at every comma, so a line needs at least six pieces. Shorter lines
            ' are recorded as errors under their 1-based line number and skipped.
            Dim fields = line.Split(","c)
            If fields.Length < 6 Then
                errors.Add($"Line {i + 1}: Not enough fields ({fields.Length})")
                Continue For
            End If

            Try
                Dim sortOrder = ParseInt(fields(0))
                Dim materialName = CleanString(fields(1))
                Dim family = CleanString(fields(2))
                Dim maxTemp = ParseDouble(fields(3))
                Dim ur_override = ParseDouble(fields(4))
                Dim br = ParseDouble(fields(5))
                Dim notes = ""
                If fields.Length > 6 Then
                    notes = CleanString(fields(6))
                End If

                ' A sort order of 0, whether written or produced by unparsable text, becomes the
                ' 1-based line number, so index 4 gives SortOrder 5. Br is divided by 10, so 12.5
                ' in the file is stored as 1.25. BHmax is set to 0 and Hc and Density are left
                ' unset. A blank Ur field parses to 0 and is stored as 0 rather than NULL.
                Dim entity As New MagnetMaterial With {
                    .CategoryName = categoryName,
                    .SortOrder = If(sortOrder = 0, i + 1, sortOrder),
                    .MaterialName = materialName,
                    .MaterialFamily = family,
                    .MaxTemp = maxTemp,
                    .Br = br / 10.0,
                    .Ur_Override = ur_override,
                    .BHmax = 0,
                    .Notes = notes,
                    .IsActive = True
                }
                Insert(entity)
                imported += 1
            Catch ex As Exception
                errors.Add($"Line {i + 1}: {ex.Message}")
            End Try
        Next

        ' Errors surface only when nothing was imported. With at least one success the count is
        ' returned and the messages are dropped. The exception lists at most the first ten errors,
        ' and an empty or all-blank file returns 0 without throwing.
        If imported = 0 AndAlso errors.Count > 0 Then
            Throw New Exception($"Import failed. Errors:{vbCrLf}{String.Join(vbCrLf, errors.Take(10))}")
        End If

        Return imported
    End Function

    Private Function CleanString(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        ' Trims whitespace, then surrounding double quotes, then whitespace again, so  " N52 "
        ' becomes N52.
        Return value.Trim().Trim(""""c).Trim()
    End Function

    Private Function ParseDouble(value As String) As Double
        Dim cleaned = CleanString(value)
        If String.IsNullOrEmpty(cleaned) Then Return 0
        ' Use InvariantCulture to handle decimal points correctly regardless of locale
        Dim result As Double = 0
        ' The invariant culture is tried first, so 3.5 reads as three and a half on any machine.
        ' The current-culture attempt runs only if that fails, and text that neither accepts gives
        ' 0.
        If Double.TryParse(cleaned, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        ' Fallback to current culture
        If Double.TryParse(cleaned, result) Then
            Return result
        End If
        Return 0
    End Function

    Private Function ParseInt(value As String) As Integer
        Dim cleaned = CleanString(value)
        If String.IsNullOrEmpty(cleaned) Then Return 0
        Dim result As Integer = 0
        ' Unparsable or blank text yields 0, which ImportFromLegacyFile turns into the line
        ' number.
        If Integer.TryParse(cleaned, result) Then
            Return result
        End If
        Return 0
    End Function

    Private Function MapFromReader(reader As SqliteDataReader) As MagnetMaterial
        ' Id, SortOrder, Br and BHmax are read directly with typed getters, while the other
        ' columns go through the inherited helper readers.
        Dim material = New MagnetMaterial With {
            .Id = reader.GetInt32(reader.GetOrdinal("Id")),
            .CategoryName = GetString(reader, "CategoryName"),
            .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
            .MaterialName = GetString(reader, "MaterialName"),
            .MaterialFamily = GetString(reader, "MaterialFamily"),
            .MaxTemp = GetNullableDouble(reader, "MaxTemp"),
            .Br = reader.GetDouble(reader.GetOrdinal("Br")),
            .BHmax = reader.GetDouble(reader.GetOrdinal("BHmax")),
            .Hc = GetNullableDouble(reader, "Hc"),
            .Density = GetNullableDouble(reader, "Density"),
            .Notes = GetString(reader, "Notes"),
            .IsActive = GetBoolean(reader, "IsActive"),
            .CreatedDate = GetDateTime(reader, "CreatedDate"),
            .ModifiedDate = GetDateTime(reader, "ModifiedDate")
        }

        ' Safely try to read Ur_Override (might not exist in database schema)
        Try
            ' GetOrdinal throws when the column is absent, and the catch absorbs that. A NULL
            ' value is skipped as well, so in both cases Ur_Override stays unset.
            Dim ur_Override_Ordinal = reader.GetOrdinal("Ur_Override")
            If Not reader.IsDBNull(ur_Override_Ordinal) Then
                material.Ur_Override = reader.GetDouble(ur_Override_Ordinal)
            End If
        Catch
            ' Column doesn't exist in this database schema - that's OK
        End Try

        Return material
    End Function

    ''' <summary>
    ''' Gets material names that should be included in the program,
    ''' filtering by Categories.IncludeInProgram flag for MagnetMaterials table
    ''' </summary>
    Public Function GetIncludedMaterialNames() As List(Of String)
        Dim names As New List(Of String)

        ' Query: Get materials where their category is marked for inclusion
        Dim sql = "SELECT DISTINCT m.MaterialName FROM MagnetMaterials m LEFT JOIN Categories c ON c.TableName = 'MagnetMaterials' AND c.CategoryName = m.CategoryName WHERE m.IsActive = 1 AND (c.IncludeInProgram = 1 OR c.IncludeInProgram IS NULL) ORDER BY m.MaterialName"

        ' The LEFT JOIN gives NULL for a category that has no Categories row for this table, and
        ' that category is still included. Only a matching row whose IncludeInProgram is non-NULL
        ' and not 1 excludes it. DISTINCT merges a name shared by several categories into one
        ' entry.
        Using reader = Context.ExecuteReader(sql, Nothing)
            While reader.Read()
                names.Add(GetString(reader, "MaterialName"))
            End While
        End Using

        Return names
    End Function

    ''' <summary>
    ''' Gets the default category and returns its material items
    ''' </summary>
    Public Function GetDefaultCategoryItems() As List(Of String)
        Dim items As New List(Of String)

        ' First find the default category name
        Dim defaultCategoryName As String = Nothing
        ' An explicitly flagged default is looked up first. If there is none or its name is empty,
        ' the alphabetically first category holding an active material is used instead.
        Using reader = Context.ExecuteReader("SELECT CategoryName FROM Categories WHERE TableName = 'MagnetMaterials' AND IsDefault = 1 LIMIT 1", Nothing)
            If reader.Read() Then
                defaultCategoryName = GetString(reader, "CategoryName")
            End If
        End Using

        If String.IsNullOrEmpty(defaultCategoryName) Then
            ' If no default set, use first category
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM MagnetMaterials WHERE IsActive = 1 ORDER BY CategoryName LIMIT 1", Nothing)
                If reader.Read() Then
                    defaultCategoryName = reader.GetString(0)
                End If
            End Using
        End If

        ' Returns an empty list when no category can be found. A flagged default that holds no
        ' active materials also yields an empty list, because the fallback runs only when the name
        ' itself is missing.
        If String.IsNullOrEmpty(defaultCategoryName) Then Return items

        ' Get materials in the default category
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@CategoryName", defaultCategoryName}
        }

        ' Items come back in SortOrder alone, so rows with equal SortOrder have no fixed order
        ' between them.
        Using reader = Context.ExecuteReader("SELECT MaterialName FROM MagnetMaterials WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder", parameters)
            While reader.Read()
                items.Add(GetString(reader, "MaterialName"))
            End While
        End Using

        Return items
    End Function
End Class

End Namespace
