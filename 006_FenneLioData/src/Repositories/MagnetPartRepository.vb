Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Repository for accessing magnet part data (thickness, diameter, inner diameter)
    ''' </summary>
    Public Class MagnetPartRepository
        Inherits RepositoryBase(Of MagnetPart)

        ''' <summary>
        ''' Hands the context to the base class, which exposes it as Context; every query below runs
        ''' through that shared context.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        #Region "CRUD Operations"

        ''' <summary>
        ''' Returns only active rows (IsActive = 1), grouped by category and then ordered by
        ''' SortOrder inside each category. Rows soft-deleted by Delete never appear here.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of MagnetPart)
            Dim items As New List(Of MagnetPart)()
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT * FROM MagnetParts WHERE IsActive = 1 ORDER BY CategoryName, SortOrder", Nothing)
                ' Each row is turned into a MagnetPart by MapFromReader, which reads columns by
                ' name, so the SELECT * column order does not matter.
                While reader.Read()
                    items.Add(MapFromReader(reader))
                End While
            End Using
            Return items
        End Function

        ''' <summary>
        ''' Gets all magnet parts for a specific category (e.g., "ND2D Magnets", "Alnico UA Magnets")
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of MagnetPart)
            ' Matches the category name exactly as stored and skips inactive rows. An unknown
            ' category yields an empty list, not Nothing.
            Dim items As New List(Of MagnetPart)()
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT * FROM MagnetParts WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                parameters)
                While reader.Read()
                    items.Add(MapFromReader(reader))
                End While
            End Using
            Return items
        End Function

        ''' <summary>
        ''' Gets magnet parts by supplier and category, typically for populating dropdown dimensions
        ''' </summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of MagnetPart)
            ' Both filters must match, so the result is the active parts of one category for one
            ' supplier, in SortOrder. For example, supplier 3 and category "X" returns nothing for
            ' supplier 3's rows in other categories or for other suppliers' "X" rows.
            Dim items As New List(Of MagnetPart)()
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT * FROM MagnetParts WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                parameters)
                While reader.Read()
                    items.Add(MapFromReader(reader))
                End While
            End Using
            Return items
        End Function

        ''' <summary>
        ''' Looks the row up by Id with no IsActive filter, so a part hidden by Delete is still
        ''' returned here. Returns Nothing when no row has that Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As MagnetPart
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT * FROM MagnetParts WHERE Id = @Id", parameters)
                ' Id is the table key, so at most one row is read.
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        Public Overrides Function Insert(entity As MagnetPart) As Integer
            ' The trailing SELECT last_insert_rowid() runs in the same command, so the scalar
            ' result is the Id SQLite assigned to the new row. The entity's own Id is neither sent
            ' nor updated.
            Dim sql = "INSERT INTO MagnetParts (SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, Thickness, InnerDiameter, Weight, Notes, ShowInGui, IsActive) " &
                      "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @PartNumber, @OuterDiameter, @Thickness, @InnerDiameter, @Weight, @Notes, @ShowInGui, @IsActive); " &
                      "SELECT last_insert_rowid();"
            ' Weight and Notes become DBNull when absent so the columns are stored as NULL, and
            ' the two Booleans are stored as 1 or 0. Those are the values that the IsActive = 1
            ' and ShowInGui = 1 filters elsewhere compare against.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@InnerDiameter", entity.InnerDiameter},
                {"@Weight", If(entity.Weight.HasValue, CObj(entity.Weight.Value), CObj(DBNull.Value))},
                {"@Notes", If(entity.Notes, CObj(DBNull.Value))},
                {"@ShowInGui", If(entity.ShowInGui, CObj(1), CObj(0))},
                {"@IsActive", If(entity.IsActive, CObj(1), CObj(0))}
            }
            ' The value returned is the new row's Id, which a caller needs for later GetById,
            ' Update or Delete calls.
            Return Context.ExecuteScalar(Of Integer)(sql, parameters)
        End Function

        Public Overrides Function Update(entity As MagnetPart) As Boolean
            ' Every column is overwritten from the entity, so a caller must pass a fully loaded
            ' part, for example one from GetById, or unset fields overwrite stored ones.
            ' ModifiedDate is set by SQLite's datetime('now'), which is UTC, and CreatedDate is
            ' left untouched.
            Dim sql = "UPDATE MagnetParts SET " &
                      "SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem, SortOrder=@SortOrder, " &
                      "PartNumber=@PartNumber, OuterDiameter=@OuterDiameter, Thickness=@Thickness, InnerDiameter=@InnerDiameter, " &
                      "Weight=@Weight, Notes=@Notes, ShowInGui=@ShowInGui, IsActive=@IsActive, " &
                      "ModifiedDate=datetime('now') WHERE Id=@Id"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@InnerDiameter", entity.InnerDiameter},
                {"@Weight", If(entity.Weight.HasValue, CObj(entity.Weight.Value), CObj(DBNull.Value))},
                {"@Notes", If(entity.Notes, CObj(DBNull.Value))},
                {"@ShowInGui", If(entity.ShowInGui, CObj(1), CObj(0))},
                {"@IsActive", If(entity.IsActive, CObj(1), CObj(0))}
            }
            ' True only when a row with that Id existed. An unknown Id changes nothing and returns
            ' False.
            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        ''' <summary>
        ''' Soft delete. The row stays in the table with IsActive = 0, so the list, category and
        ''' dropdown queries skip it, but GetById still finds it and Update can set IsActive back to
        ''' 1.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            Return Context.ExecuteNonQuery(
                "UPDATE MagnetParts SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id",
                parameters) > 0
        End Function

        ''' <summary>
        ''' Removes the row for good, unlike Delete. Returns False when no row had that Id.
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }
            Return Context.ExecuteNonQuery(
                "DELETE FROM MagnetParts WHERE Id = @Id", parameters) > 0
        End Function

        #End Region

        #Region "Category Operations"

        ''' <summary>
        ''' Gets all distinct category names from magnet parts
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            ' Categories are taken from active parts only, so a category whose parts are all
            ' soft-deleted drops out of the list. DISTINCT with ORDER BY gives each name once,
            ' alphabetically.
            Dim categories As New List(Of String)()
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM MagnetParts WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        ''' <summary>
        ''' Gets distinct category names for a specific supplier
        ''' </summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            ' Same as GetCategories but limited to one supplier. A supplier with no active parts
            ' gives an empty list.
            Dim categories As New List(Of String)()
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM MagnetParts WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName",
                parameters)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using
            Return categories
        End Function

        #End Region

        #Region "Dimension Queries (for UI dropdowns)"

        ''' <summary>
        ''' Gets all unique outer diameters that have ShowInGui=True (for main UI dropdown)
        ''' </summary>
        Public Function GetUniqueOuterDiameters() As List(Of Double)
            ' First step of the cascading pickers. Only parts that are both active and marked
            ' ShowInGui contribute, and each diameter appears once, in ascending order.
            Dim diameters As New List(Of Double)()
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT DISTINCT OuterDiameter FROM MagnetParts WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY OuterDiameter", Nothing)
                While reader.Read()
                    diameters.Add(reader.GetDouble(0))
                End While
            End Using
            Return diameters
        End Function

        ''' <summary>
        ''' Gets all unique thicknesses for a selected outer diameter (cascading dropdown, ShowInGui only)
        ''' </summary>
        Public Function GetThicknessesByOD(outerDiameter As Double) As List(Of Double)
            ' Second step. Pass a value taken from GetUniqueOuterDiameters, because the SQL
            ' compares the stored REAL exactly. For example, if 10.0 was returned and two visible
            ' parts have thicknesses 3.0 and 2.0, the result is [2.0, 3.0].
            Dim thicknesses As New List(Of Double)()
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT DISTINCT Thickness FROM MagnetParts WHERE OuterDiameter = @OD AND IsActive = 1 AND ShowInGui = 1 ORDER BY Thickness",
                parameters)
                While reader.Read()
                    thicknesses.Add(reader.GetDouble(0))
                End While
            End Using
            Return thicknesses
        End Function

        ''' <summary>
        ''' Gets all unique inner diameters for a selected OD and thickness (cascading dropdown, ShowInGui only)
        ''' </summary>
        Public Function GetInnerDiametersByODAndThickness(outerDiameter As Double, thickness As Double) As List(Of Double)
            ' Third step. It narrows on both the chosen diameter and the chosen thickness with
            ' exact equality, so both arguments should come from the two earlier lists.
            Dim innerDiameters As New List(Of Double)()
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness}
            }
            Using reader As SqliteDataReader = Context.ExecuteReader(
                "SELECT DISTINCT InnerDiameter FROM MagnetParts WHERE OuterDiameter = @OD AND Thickness = @TH AND IsActive = 1 AND ShowInGui = 1 ORDER BY InnerDiameter",
                parameters)
                While reader.Read()
                    innerDiameters.Add(reader.GetDouble(0))
                End While
            End Using
            Return innerDiameters
        End Function

        ''' <summary>
        ''' Gets the part number and full details for a specific combination
        ''' </summary>
        Public Function FindMatch(outerDiameter As Double, Optional thickness As Double? = Nothing, Optional innerDiameter As Double? = Nothing) As MagnetPart
            ' Unlike the dropdown queries, this filter has no ShowInGui condition, so a hidden but
            ' active part can still be matched.
            Dim sql = "SELECT * FROM MagnetParts WHERE OuterDiameter = @OD AND IsActive = 1"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter}
            }
            ' Thickness and inner diameter are added only when supplied. FindMatch(10.0) matches
            ' on outer diameter alone, while FindMatch(10.0, 2.0, 4.0) requires all three to be
            ' equal.
            If thickness.HasValue Then
                sql &= " AND Thickness = @TH"
                parameters.Add("@TH", thickness.Value)
            End If
            If innerDiameter.HasValue Then
                sql &= " AND InnerDiameter = @ID"
                parameters.Add("@ID", innerDiameter.Value)
            End If
            ' With no ORDER BY, when several rows fit the given sizes, which one is returned is
            ' not defined. Nothing is returned when none fit.
            sql &= " LIMIT 1"

            Using reader As SqliteDataReader = Context.ExecuteReader(sql, parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using
            Return Nothing
        End Function

        #End Region

        #Region "Import"

        ''' <summary>
        ''' Imports magnet parts from a legacy CSV file
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            Dim count As Integer = 0
            ' The whole file is read at once. A missing or unreadable file throws from here,
            ' before anything is inserted.
            Dim lines = System.IO.File.ReadAllLines(filePath)
            If lines.Length = 0 Then Return 0

            ' The first line holds the unit system, possibly in quotes. That value is applied to
            ' every part imported from this file.
            Dim unitSystem = lines(0).Trim().Trim(""""c)  ' First line: "Metric" or "Imperial"
            If String.IsNullOrEmpty(unitSystem) Then
                unitSystem = "Metric"
            End If

            ' Data starts on the second line, index 1. The line index becomes SortOrder, so blank
            ' or skipped lines leave gaps in the order but file order is kept.
            For i As Integer = 1 To lines.Length - 1
                Dim line = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                ' Fields are split on every comma. Field 0, the row number, is not used.
                Dim fields = line.Split(","c)
                ' Five fields are the minimum needed for part number and the three sizes. Shorter
                ' lines are skipped silently and are not counted.
                If fields.Length < 5 Then Continue For

                Try
                    ' Format: row#, PartNumber, OD, TH, ID, Weight?, Notes?
                    Dim notes = If(fields.Length > 6, fields(6).Trim().Trim(""""c), "")
                    Dim weightText = If(fields.Length > 5, fields(5).Trim().Trim(""""c), "")
                    Dim part As New MagnetPart With {
                        .SupplierId = supplierId,
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = i,
                        .PartNumber = fields(1).Trim().Trim(""""c),
                        .OuterDiameter = ParseDouble(fields(2)),
                        .Thickness = ParseDouble(fields(3)),
                        .InnerDiameter = ParseDouble(fields(4)),
                        .Weight = If(String.IsNullOrEmpty(weightText), CType(Nothing, Double?), ParseDouble(weightText)),
                        .Notes = If(String.IsNullOrEmpty(notes), Nothing, notes),
                        .IsActive = True
                    }
                    ' Any exception from building or inserting this line is swallowed by the Catch
                    ' below. That line is then not counted, and the loop moves on.
                    Insert(part)
                    count += 1
                Catch
                    ' Skip malformed lines
                End Try
            Next

            ' The count is the number of rows actually inserted, which can be less than the number
            ' of data lines.
            Return count
        End Function

        ''' <summary>
        ''' Strips surrounding spaces and quotes, then parses with Double.TryParse, which follows
        ''' the invariant culture's number format. Any failure yields 0.0, for example "\"12.5\""
        ''' gives 12.5 and "abc" gives 0.0.
        ''' </summary>
        Private Shared Function ParseDouble(value As String) As Double
            Dim cleanValue = value.Trim().Trim(""""c)
            If String.IsNullOrEmpty(cleanValue) Then Return 0.0
            Dim result As Double
            If Double.TryParse(cleanValue, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return 0.0
        End Function

        #End Region

        #Region "Mapping"

        ''' <summary>
        ''' Builds a MagnetPart from the current reader row by looking up each column by name. The
        ''' column-reading helpers it calls come from the base class. ShowInGui alone goes through
        ''' GetBooleanOrTrue, so rows lacking that value still count as visible.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As MagnetPart
            Return New MagnetPart() With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .PartNumber = GetString(reader, "PartNumber"),
                .OuterDiameter = reader.GetDouble(reader.GetOrdinal("OuterDiameter")),
                .Thickness = reader.GetDouble(reader.GetOrdinal("Thickness")),
                .InnerDiameter = reader.GetDouble(reader.GetOrdinal("InnerDiameter")),
                .Weight = GetNullableDouble(reader, "Weight"),
                .Notes = GetString(reader, "Notes"),
                .ShowInGui = GetBooleanOrTrue(reader, "ShowInGui"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

        ''' <summary>
        ''' Gets a boolean value defaulting to True when the column is missing or NULL.
        ''' Used for ShowInGui so existing records show by default.
        ''' </summary>
        Private Shared Function GetBooleanOrTrue(reader As SqliteDataReader, columnName As String) As Boolean
            ' Any failure here, including a column name the reader does not have, lands in the
            ' Catch and yields True.
            Try
                Dim ordinal = reader.GetOrdinal(columnName)
                ' A NULL value is treated as visible.
                If reader.IsDBNull(ordinal) Then
                    Return True
                End If
                Dim value = reader.GetValue(ordinal)
                ' Any nonzero stored number is True, for example 1 or 2, and only 0 is False. A
                ' value that cannot be converted throws and falls to the Catch, which returns
                ' True.
                Return Convert.ToInt32(value) <> 0
            Catch
                Return True
            End Try
        End Function

        #End Region
    End Class
End Namespace
