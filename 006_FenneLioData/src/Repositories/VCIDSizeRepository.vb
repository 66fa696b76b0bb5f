Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Namespace Repositories
''' <summary>
''' Repository for VCIDSizes — wire gauge/size definitions stored in a dedicated table.
''' </summary>
Public Class VCIDSizeRepository
    Inherits RepositoryBase(Of VCIDSize)

    ''' <summary>
    ''' Holds no state of its own; every query below runs through the Context that this passes to
    ''' the base class.
    ''' </summary>
    Public Sub New(context As DatabaseContext)
        MyBase.New(context)
    End Sub

    ''' <summary>Get all active records (all categories)</summary>
    Public Overrides Function GetAll() As List(Of VCIDSize)
        ' Only soft-deleted rows are filtered out, so ShowInGui has no effect here; rows are
        ' grouped by category, then ordered by SortOrder, with Diameter breaking ties.
        Dim result As New List(Of VCIDSize)
        Using reader = Context.ExecuteReader("SELECT * FROM VCIDSizes WHERE IsActive = 1 ORDER BY CategoryName, SortOrder, Diameter", Nothing)
            While reader.Read()
                result.Add(MapFromReader(reader))
            End While
        End Using
        Return result
    End Function

    ''' <summary>Get all records in a specific category group</summary>
    Public Overrides Function GetByCategory(categoryName As String) As List(Of VCIDSize)
        ' Orders by SortOrder within the category; an unknown or empty category name yields an
        ' empty list rather than an error.
        Dim result As New List(Of VCIDSize)
        Dim parameters As New Dictionary(Of String, Object) From {{"@CategoryName", categoryName}}
        Using reader = Context.ExecuteReader(
            "SELECT * FROM VCIDSizes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder, Diameter",
            parameters)
            While reader.Read()
                result.Add(MapFromReader(reader))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Does not filter on IsActive, so a row hidden by Delete is still returned by its Id; Nothing
    ''' means no row has that Id.
    ''' </summary>
    Public Overrides Function GetById(id As Integer) As VCIDSize
        Dim parameters As New Dictionary(Of String, Object) From {{"@Id", id}}
        Using reader = Context.ExecuteReader("SELECT * FROM VCIDSizes WHERE Id = @Id", parameters)
            If reader.Read() Then Return MapFromReader(reader)
        End Using
        Return Nothing
    End Function

    Public Overrides Function Insert(entity As VCIDSize) As Integer
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@CategoryName", entity.CategoryName},
            {"@UnitSystem", entity.UnitSystem},
            {"@SortOrder", entity.SortOrder},
            {"@SizeIndex", entity.SizeIndex},
            {"@Diameter", entity.Diameter},
            {"@Description", entity.Description},
            {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
            {"@IsActive", If(entity.IsActive, 1, 0)}
        }
        ' The trailing SELECT last_insert_rowid() makes the scalar result the new row's Id, which
        ' becomes the return value; booleans are stored as 1/0.
        Return Context.ExecuteScalar(Of Integer)(
            "INSERT INTO VCIDSizes (CategoryName, UnitSystem, SortOrder, SizeIndex, Diameter, Description, ShowInGui, IsActive) " &
            "VALUES (@CategoryName, @UnitSystem, @SortOrder, @SizeIndex, @Diameter, @Description, @ShowInGui, @IsActive); " &
            "SELECT last_insert_rowid();",
            parameters)
    End Function

    Public Overrides Function Update(entity As VCIDSize) As Boolean
        Dim parameters As New Dictionary(Of String, Object) From {
            {"@Id", entity.Id},
            {"@CategoryName", entity.CategoryName},
            {"@UnitSystem", entity.UnitSystem},
            {"@SortOrder", entity.SortOrder},
            {"@SizeIndex", entity.SizeIndex},
            {"@Diameter", entity.Diameter},
            {"@Description", entity.Description},
            {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
            {"@IsActive", If(entity.IsActive, 1, 0)}
        }
        ' Overwrites every editable column of the row matching entity.Id; returns False when no
        ' row has that Id.
        Return Context.ExecuteNonQuery(
            "UPDATE VCIDSizes SET CategoryName = @CategoryName, UnitSystem = @UnitSystem, " &
            "SortOrder = @SortOrder, SizeIndex = @SizeIndex, Diameter = @Diameter, " &
            "Description = @Description, ShowInGui = @ShowInGui, IsActive = @IsActive WHERE Id = @Id",
            parameters) > 0
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table with IsActive = 0, so every active-only query here
    ''' stops returning it while GetById still finds it.
    ''' </summary>
    Public Overrides Function Delete(id As Integer) As Boolean
        Dim parameters As New Dictionary(Of String, Object) From {{"@Id", id}}
        Return Context.ExecuteNonQuery("UPDATE VCIDSizes SET IsActive = 0 WHERE Id = @Id", parameters) > 0
    End Function

    ''' <summary>
    ''' Removes the row permanently, unlike Delete; returns False when no row has that Id.
    ''' </summary>
    Public Overrides Function HardDelete(id As Integer) As Boolean
        Dim parameters As New Dictionary(Of String, Object) From {{"@Id", id}}
        Return Context.ExecuteNonQuery("DELETE FROM VCIDSizes WHERE Id = @Id", parameters) > 0
    End Function

    ''' <summary>Returns distinct category names present in the table</summary>
    Public Overrides Function GetCategories() As List(Of String)
        Dim result As New List(Of String)
        ' DISTINCT collapses the many size rows of a category into one name; categories whose rows
        ' are all soft-deleted do not appear.
        Using reader = Context.ExecuteReader(
            "SELECT DISTINCT CategoryName FROM VCIDSizes WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
            While reader.Read()
                result.Add(reader.GetString(0))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Import wire sizes from a legacy comma-delimited file.
    ''' First line is the unit system ("Metric"/"Imperial"); remaining lines are SizeIndex,Diameter.
    ''' </summary>
    Public Function ImportFromLegacyFile(filePath As String, categoryName As String) As Integer
        ' Counts only rows that parsed and inserted without an exception, so skipped or failed
        ' lines are not included in the returned total.
        Dim imported As Integer = 0
        Dim lines = System.IO.File.ReadAllLines(filePath)
        If lines.Length = 0 Then Return 0

        ' Surrounding whitespace and double quotes are stripped, so a header of "Imperial" in
        ' quotes is accepted; any other value falls back to Metric.
        Dim unitSystem As String = lines(0).Trim().Trim(""""c)
        If unitSystem <> "Metric" AndAlso unitSystem <> "Imperial" Then unitSystem = "Metric"

        ' Starts at 1 to skip the header; the file line index i doubles as SortOrder, so rows keep
        ' the file's order, and a blank line leaves a gap in SortOrder.
        For i As Integer = 1 To lines.Length - 1
            Dim line = lines(i).Trim()
            If String.IsNullOrEmpty(line) Then Continue For

            Dim parts = line.Split(","c)
            ' Lines with fewer than two comma-separated fields are skipped; fields after the
            ' second are ignored.
            If parts.Length < 2 Then Continue For

            Try
                Dim sizeIndex = Integer.Parse(parts(0).Trim().Trim(""""c))
                Dim diameter = Double.Parse(parts(1).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)

                Dim record As New VCIDSize() With {
                    .CategoryName = categoryName,
                    .UnitSystem = unitSystem,
                    .SortOrder = i,
                    .SizeIndex = If(sizeIndex = 0, i, sizeIndex),
                    .Diameter = diameter,
                    .IsActive = True
                }
                Insert(record)
                imported += 1
            Catch
                ' Any parse or insert exception skips just this line and the import continues with
                ' the next.
                Continue For
            End Try
        Next

        Return imported
    End Function

    ''' <summary>
    ''' Columns are looked up by name, so SELECT * column order does not matter; Id, SortOrder,
    ''' SizeIndex and Diameter are read directly and must not be NULL.
    ''' </summary>
    Private Function MapFromReader(reader As SqliteDataReader) As VCIDSize
        Return New VCIDSize() With {
            .Id = reader.GetInt32(reader.GetOrdinal("Id")),
            .CategoryName = GetString(reader, "CategoryName"),
            .UnitSystem = GetString(reader, "UnitSystem"),
            .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
            .SizeIndex = reader.GetInt32(reader.GetOrdinal("SizeIndex")),
            .Diameter = reader.GetDouble(reader.GetOrdinal("Diameter")),
            .Description = GetString(reader, "Description"),
            .ShowInGui = GetVcidShowInGui(reader),
            .IsActive = GetBoolean(reader, "IsActive"),
            .CreatedDate = GetDateTime(reader, "CreatedDate"),
            .ModifiedDate = GetDateTime(reader, "ModifiedDate")
        }
    End Function

    ''' <summary>Handles NULL or missing column for rows inserted before ShowInGui was defined.</summary>
    Private Shared Function GetVcidShowInGui(reader As SqliteDataReader) As Boolean
        Try
            Dim ord As Integer = reader.GetOrdinal("ShowInGui")
            ' A NULL value counts as visible; otherwise any nonzero stored value means True, e.g.
            ' 0 gives False and 2 gives True.
            If reader.IsDBNull(ord) Then Return True
            Return Convert.ToInt32(reader.GetValue(ord)) <> 0
        Catch
            ' GetOrdinal throws when the column does not exist, and that case also defaults to
            ' visible.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct category names for categories marked IncludeInProgram = 1 (or not in Categories table).
    ''' </summary>
    Public Function GetIncludedCategoryNames() As List(Of String)
        ' A category name is returned once even if several size rows share it; only active size
        ' rows make a category appear.
        Dim result As New List(Of String)
        ' Exclude any category explicitly marked IncludeInProgram = 0
        ' Left-join handles case where Categories table has no row for this category yet
        Using reader = Context.ExecuteReader(
                "SELECT DISTINCT v.CategoryName FROM VCIDSizes v " &
                "LEFT JOIN Categories c ON c.TableName = 'VCIDSizes' AND c.CategoryName = v.CategoryName " &
                "WHERE v.IsActive = 1 AND (c.IncludeInProgram = 1 OR c.IncludeInProgram IS NULL) " &
                "ORDER BY v.CategoryName", Nothing)
            While reader.Read()
                result.Add(GetString(reader, "CategoryName"))
            End While
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Returns the diameter strings of all active wire sizes in a category, ordered by size index.
    ''' </summary>
    Public Function GetSizesByCategory(categoryName As String) As List(Of String)
        ' Orders by SizeIndex, not by SortOrder as GetByCategory does, and does not filter on
        ' ShowInGui.
        Dim result As New List(Of String)
        Dim parameters As New Dictionary(Of String, Object) From {{"@CategoryName", categoryName}}
        Using reader = Context.ExecuteReader(
            "SELECT Diameter FROM VCIDSizes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SizeIndex",
            parameters)
            While reader.Read()
                ' Default double formatting keeps full precision, so 0.125 stays "0.125", unlike
                ' the two-decimal format used by GetForGui.
                result.Add(reader.GetDouble(0).ToString())
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns diameter strings (format "0.##") for all visible wire sizes (ShowInGui = 1),
    ''' ordered by category, sort order and diameter.
    ''' </summary>
    Public Function GetForGui() As List(Of String)
        ' The SQL requires ShowInGui = 1, so rows whose ShowInGui is NULL are left out here,
        ' although MapFromReader reads NULL as visible.
        Dim result As New List(Of String)
        Using reader = Context.ExecuteReader(
            "SELECT Diameter FROM VCIDSizes " &
            "WHERE IsActive = 1 AND ShowInGui = 1 " &
            "ORDER BY CategoryName, SortOrder, Diameter", Nothing)
            While reader.Read()
                ' Format "0.##" keeps at most two decimals and drops trailing zeros, e.g. 1.0
                ' gives "1", 0.2 gives "0.2" and 0.1234 gives "0.12".
                result.Add(reader.GetDouble(0).ToString("0.##"))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the diameter strings for the default category (IsDefault=1 in Categories),
    ''' or the first alphabetically if none is marked as default.
    ''' </summary>
    Public Function GetDefaultCategoryItems() As List(Of String)
        Dim result As New List(Of String)
        ' Resolved in up to two steps below: a Categories row flagged IsDefault, otherwise the
        ' alphabetically first active category.
        Dim defaultCategory As String = Nothing

        Using reader = Context.ExecuteReader(
                "SELECT CategoryName FROM Categories " &
                "WHERE TableName = 'VCIDSizes' AND IsDefault = 1 LIMIT 1", Nothing)
            If reader.Read() Then
                defaultCategory = GetString(reader, "CategoryName")
            End If
        End Using

        ' The fallback runs only when no default is flagged; a flagged default whose sizes are all
        ' inactive still wins and gives an empty list.
        If String.IsNullOrEmpty(defaultCategory) Then
            Using reader = Context.ExecuteReader(
                    "SELECT DISTINCT CategoryName FROM VCIDSizes WHERE IsActive = 1 ORDER BY CategoryName LIMIT 1", Nothing)
                If reader.Read() Then
                    defaultCategory = reader.GetString(0)
                End If
            End Using
        End If

        ' No flagged default and no active rows at all means an empty result.
        If String.IsNullOrEmpty(defaultCategory) Then Return result

        Dim parameters As New Dictionary(Of String, Object) From {{"@CategoryName", defaultCategory}}
        ' Same query and formatting as GetSizesByCategory, so both return identical lists for the
        ' same category.
        Using reader = Context.ExecuteReader(
                "SELECT Diameter FROM VCIDSizes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SizeIndex",
                parameters)
            While reader.Read()
                result.Add(reader.GetDouble(0).ToString())
            End While
        End Using
        Return result
    End Function

End Class
End Namespace
