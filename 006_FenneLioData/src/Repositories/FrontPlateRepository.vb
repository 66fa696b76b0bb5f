Imports System.IO
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Repository for front plate lookup data.
    ''' 
    ''' Table: FrontPlates
    '''   Hierarchy: Supplier → CategoryName → OuterDiameter → Thickness → InnerDiameter → PartNumber
    '''   Linked to: Suppliers table via SupplierId
    ''' 
    ''' Design note: The hierarchy (Category → OD → TH → ID) represents the physical
    ''' part family. A given OD/TH combination may have several compatible inner
    ''' diameters. Once the user selects all four, exactly one PartNumber is expected.
    ''' 
    ''' Part-number matching uses OD / TH / ID.
    ''' </summary>
    Public Class FrontPlateRepository
        Inherits RepositoryBase(Of FrontPlate)

        ''' <summary>
        ''' Hands the shared DatabaseContext to the base class, whose Context property every query
        ''' below runs through.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ' ---------------------------------------------------------------
        ' Query overrides / additions
        ' ---------------------------------------------------------------

        Public Overrides Function GetAll() As List(Of FrontPlate)
            ' Only active rows come back, so plates hidden by Delete vanish here while GetById
            ' still finds them; rows sort by category first, then by SortOrder within each
            ' category.
            Dim results As New List(Of FrontPlate)
            Using reader = Context.ExecuteReader(
                "SELECT * FROM FrontPlates WHERE IsActive = 1 ORDER BY CategoryName, SortOrder", Nothing)
                While reader.Read()
                    results.Add(MapFromReader(reader))
                End While
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Matches the category across every supplier, so use GetBySupplierAndCategory when two
        ''' suppliers share a category name; an unknown name gives an empty list, not Nothing.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of FrontPlate)
            Dim results As New List(Of FrontPlate)
            Dim p As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }
            Using reader = Context.ExecuteReader(
                "SELECT * FROM FrontPlates WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                p)
                While reader.Read()
                    results.Add(MapFromReader(reader))
                End While
            End Using
            Return results
        End Function

        ''' <summary>Get front plates filtered by supplier and category.</summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of FrontPlate)
            ' Both filters must match exactly, so the same category under another supplier is left
            ' out; the order follows SortOrder, which ImportFromLegacyFile takes from file line
            ' positions.
            Dim results As New List(Of FrontPlate)
            Dim p As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            Using reader = Context.ExecuteReader(
                "SELECT * FROM FrontPlates WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                p)
                While reader.Read()
                    results.Add(MapFromReader(reader))
                End While
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Unlike the list queries this one ignores IsActive, so a soft-deleted plate is still
        ''' returned; Nothing means no row has that Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As FrontPlate
            Dim p As New Dictionary(Of String, Object) From {{"@Id", id}}
            Using reader = Context.ExecuteReader("SELECT * FROM FrontPlates WHERE Id = @Id", p)
                If reader.Read() Then Return MapFromReader(reader)
            End Using
            Return Nothing
        End Function

        Public Overrides Function Insert(entity As FrontPlate) As Integer
            ' The trailing SELECT last_insert_rowid() runs in the same command, so ExecuteScalar
            ' returns the Id SQLite gave the new row; CreatedDate and ModifiedDate are not written
            ' by this statement.
            Const sql = "INSERT INTO FrontPlates (SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, OuterDiameter, " & _
                        "Thickness, InnerDiameter, Weight, Notes, ShowInGui, IsActive) " & _
                        "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @PartNumber, @OuterDiameter, " & _
                        "@Thickness, @InnerDiameter, @Weight, @Notes, @ShowInGui, @IsActive); " & _
                        "SELECT last_insert_rowid();"

            ' Nothing in Weight or Notes becomes DBNull so the column stores NULL, and the flags
            ' go in as 1 or 0 because SQLite has no boolean type; a plate with Weight Nothing and
            ' ShowInGui True is written as NULL and 1.
            Dim p As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@InnerDiameter", entity.InnerDiameter},
                {"@Weight", If(entity.Weight, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
            Return Context.ExecuteScalar(Of Integer)(sql, p)
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row with entity.Id and stamps ModifiedDate with
        ''' SQLite's current UTC time; False means no row had that Id.
        ''' </summary>
        Public Overrides Function Update(entity As FrontPlate) As Boolean
            Const sql = "UPDATE FrontPlates SET " & _
                        "SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem, SortOrder=@SortOrder, " & _
                        "PartNumber=@PartNumber, OuterDiameter=@OuterDiameter, Thickness=@Thickness, InnerDiameter=@InnerDiameter, " & _
                        "Weight=@Weight, Notes=@Notes, ShowInGui=@ShowInGui, IsActive=@IsActive, " & _
                        "ModifiedDate=datetime('now') WHERE Id=@Id"

            ' Same bindings as Insert plus @Id, so a column added to one dictionary must be added
            ' to the other.
            Dim p As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@InnerDiameter", entity.InnerDiameter},
                {"@Weight", If(entity.Weight, DBNull.Value)},
                {"@Notes", If(entity.Notes, DBNull.Value)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }
            Return Context.ExecuteNonQuery(sql, p) > 0
        End Function

        ''' <summary>
        ''' Soft delete: the row stays with IsActive = 0, which hides it from GetAll, the category
        ''' lists and every dimension lookup, while GetById still returns it and an Update with
        ''' IsActive True brings it back.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Return Context.ExecuteNonQuery(
                "UPDATE FrontPlates SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id",
                New Dictionary(Of String, Object) From {{"@Id", id}}) > 0
        End Function

        ''' <summary>
        ''' Removes the row for good, unlike Delete; False when the Id was not found.
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Return Context.ExecuteNonQuery(
                "DELETE FROM FrontPlates WHERE Id = @Id",
                New Dictionary(Of String, Object) From {{"@Id", id}}) > 0
        End Function

        ''' <summary>
        ''' Each category of active plates from all suppliers appears once, sorted by name;
        ''' GetString(0) throws if a CategoryName is NULL.
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim cats As New List(Of String)
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM FrontPlates WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    cats.Add(reader.GetString(0))
                End While
            End Using
            Return cats
        End Function

        ''' <summary>Get distinct categories for a specific supplier.</summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            ' A supplier whose plates are all soft-deleted yields an empty list.
            Dim cats As New List(Of String)
            Dim p As New Dictionary(Of String, Object) From {{"@SupplierId", supplierId}}
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM FrontPlates WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName",
                p)
                While reader.Read()
                    cats.Add(reader.GetString(0))
                End While
            End Using
            Return cats
        End Function

        ''' <summary>Get all distinct outer diameters from parts visible in the GUI.</summary>
        Public Function GetUniqueOuterDiameters() As List(Of Double)
            ' First step of the dimension cascade: these diameters feed GetThicknessesByOD, then
            ' GetInnerDiametersByODAndThickness, then FindMatch; rows with ShowInGui = 0 are left
            ' out of every step but FindMatch.
            Dim ods As New List(Of Double)
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT OuterDiameter FROM FrontPlates WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY OuterDiameter", Nothing)
                While reader.Read()
                    ods.Add(reader.GetDouble(0))
                End While
            End Using
            Return ods
        End Function

        ''' <summary>Get distinct thicknesses for a given outer diameter.</summary>
        Public Function GetThicknessesByOD(outerDiameter As Double) As List(Of Double)
            ' The OD is compared with = on a double, so pass a value read from
            ' GetUniqueOuterDiameters; 25.4 read back from the table matches, while a computed
            ' 25.400000000000002 matches nothing.
            Dim ths As New List(Of Double)
            Dim p As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter}
            }
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT Thickness FROM FrontPlates WHERE OuterDiameter = @OD AND IsActive = 1 AND ShowInGui = 1 ORDER BY Thickness",
                p)
                While reader.Read()
                    ths.Add(reader.GetDouble(0))
                End While
            End Using
            Return ths
        End Function

        ''' <summary>Get compatible inner diameters for the selected OD and thickness.</summary>
        Public Function GetInnerDiametersByODAndThickness(outerDiameter As Double, thickness As Double) As List(Of Double)
            ' Every inner diameter stocked for the pair, each once and ascending: with OD 100 and
            ' thickness 8, two plates of ID 40 and one of 50 give [40, 50].
            Dim ids As New List(Of Double)
            Dim p As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness}
            }
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT InnerDiameter FROM FrontPlates WHERE OuterDiameter = @OD AND Thickness = @TH AND IsActive = 1 AND ShowInGui = 1 ORDER BY InnerDiameter",
                p)
                While reader.Read()
                    ids.Add(reader.GetDouble(0))
                End While
            End Using
            Return ids
        End Function

        ''' <summary>
        ''' Find a matching front plate by physical dimensions.
        ''' </summary>
        Public Function FindMatch(outerDiameter As Double,
                                  Optional thickness As Double? = Nothing,
                                  Optional innerDiameter As Double? = Nothing) As FrontPlate

            ' Starts from the required OD filter and appends only the dimensions supplied, each as
            ' a parameter: FindMatch(100) matches any active plate of OD 100, while FindMatch(100,
            ' 8, 40) needs that exact triple.
            Dim sql = "SELECT * FROM FrontPlates WHERE OuterDiameter = @OD AND IsActive = 1"
            Dim p As New Dictionary(Of String, Object) From {{"@OD", outerDiameter}}

            If thickness.HasValue Then
                sql &= " AND Thickness = @TH"
                p.Add("@TH", thickness.Value)
            End If
            If innerDiameter.HasValue Then
                sql &= " AND InnerDiameter = @ID"
                p.Add("@ID", innerDiameter.Value)
            End If
            ' One row at most; with no ORDER BY, SQLite chooses which of several matching plates
            ' comes back, and ShowInGui is not checked.
            sql &= " LIMIT 1"

            Using reader = Context.ExecuteReader(sql, p)
                If reader.Read() Then Return MapFromReader(reader)
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Import front plates from a legacy file format.
        ''' Format: First line = unit system (e.g., "Metric"), then CSV rows:
        '''   SocketFPDevice, PartNumber, OuterDiameter, Thickness, InnerDiameter, "", Notes
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            ' ReadAllLines sits outside the Try below, so a missing or unreadable file raises to
            ' the caller rather than returning 0.
            Dim count As Integer = 0
            Dim lines = File.ReadAllLines(filePath)
            If lines.Length = 0 Then Return 0

            ' First line is the unit system header
            Dim unitSystem = lines(0).Trim().Trim(""""c)
            ' The header is trimmed and unquoted, a blank one falls back to Metric, and every row
            ' of the file takes this single unit system.
            If String.IsNullOrEmpty(unitSystem) Then unitSystem = "Metric"

            For idx = 1 To lines.Length - 1
                Dim line = lines(idx).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                ' The split happens at every comma regardless of quotes, so a field's position is
                ' just its comma count.
                Dim parts = line.Split(","c)
                ' Need at least: DeviceName, PartNumber, OD
                If parts.Length < 3 Then Continue For

                ' parts(0) is ignored in favour of the categoryName argument; an absent or
                ' unparseable thickness or inner diameter becomes 0.0 through ParseDouble.
                Try
                    ' parts(0) = category name (we already have it)
                    Dim partNum = parts(1).Trim().Trim(""""c)
                    Dim od = ParseDouble(parts(2))
                    Dim th = If(parts.Length > 3, ParseDouble(parts(3)), 0.0)
                    Dim id = If(parts.Length > 4, ParseDouble(parts(4)), 0.0)
                    ' parts(5) is empty string ""
                    Dim notes = If(parts.Length > 6, parts(6).Trim().Trim(""""c), "")

                    ' IsActive is set so imported rows appear in GetAll at once; ShowInGui and
                    ' Weight keep whatever FrontPlate starts with.
                    Dim fp As New FrontPlate With {
                        .SupplierId = supplierId,
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = idx,
                        .PartNumber = partNum,
                        .OuterDiameter = od,
                        .Thickness = th,
                        .InnerDiameter = id,
                        .Notes = If(String.IsNullOrEmpty(notes), Nothing, notes),
                        .IsActive = True
                    }

                    ' Each row is inserted separately with no enclosing transaction, so rows
                    ' stored before a failure stay; a row whose Insert throws is dropped by the
                    ' empty Catch and not counted, so the return value is the number of rows
                    ' actually stored.
                    Insert(fp)
                    count += 1
                Catch
                End Try
            Next

            Return count
        End Function

        ''' <summary>
        ''' Surrounding spaces and quotes are removed first, so a quoted "12.5" and a bare 12.5 both
        ''' give 12.5; blank or unparseable text gives 0.0 instead of throwing, and TryParse uses
        ''' the invariant culture.
        ''' </summary>
        Private Shared Function ParseDouble(value As String) As Double
            Dim v = value.Trim().Trim(""""c)
            If String.IsNullOrEmpty(v) Then Return 0.0
            Dim result As Double
            If Double.TryParse(v, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, result) Then Return result
            Return 0.0
        End Function

        ''' <summary>
        ''' Columns are read by name, so the SELECT * queries work whatever the table's column
        ''' order; only ShowInGui goes through GetBooleanOrTrue.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As FrontPlate
            Return New FrontPlate With {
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

        ''' <summary>Read a boolean column, defaulting to True when NULL.</summary>
        Private Shared Function GetBooleanOrTrue(reader As SqliteDataReader, columnName As String) As Boolean
            ' Any exception, such as GetOrdinal failing on a table without the column, also gives
            ' True, so such a database shows every plate; a stored nonzero value such as 2 reads
            ' as True.
            Try
                Dim ordinal = reader.GetOrdinal(columnName)
                If reader.IsDBNull(ordinal) Then Return True
                Return Convert.ToInt32(reader.GetValue(ordinal)) <> 0
            Catch
                Return True
            End Try
        End Function
    End Class
End Namespace
