Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Repository for BackPlate operations
    ''' </summary>
    Public Class BackPlateRepository
        Inherits RepositoryBase(Of BackPlate)

        ''' <summary>
        ''' The base class keeps the context and exposes it as Context, which every query below
        ''' uses; all reads and writes go through its ExecuteReader, ExecuteScalar and
        ''' ExecuteNonQuery helpers.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Get all active backplates
        ''' </summary>
        Public Overrides Function GetAll() As List(Of BackPlate)
            Dim plates As New List(Of BackPlate)

            ' Retired plates (IsActive = 0) are left out; the result is grouped by category name
            ' and keeps each category's SortOrder, so plates imported from a file come back in
            ' their file order.
            Using reader = Context.ExecuteReader("SELECT * FROM BackPlates WHERE IsActive = 1 ORDER BY CategoryName, SortOrder", Nothing)
                While reader.Read()
                    plates.Add(MapFromReader(reader))
                End While
            End Using

            Return plates
        End Function

        ''' <summary>
        ''' Get backplates filtered by category
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of BackPlate)
            Dim plates As New List(Of BackPlate)
            Dim params As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }

            ' Matching on CategoryName is exact, so a name that differs only in spelling or spaces
            ' returns an empty list rather than an error.
            Using reader = Context.ExecuteReader(
                "SELECT * FROM BackPlates WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                params)
                While reader.Read()
                    plates.Add(MapFromReader(reader))
                End While
            End Using

            Return plates
        End Function

        ''' <summary>
        ''' Get backplates by supplier and category
        ''' </summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of BackPlate)
            Dim plates As New List(Of BackPlate)
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }

            ' Both filters must match, and retired plates are left out; an unknown supplier or
            ' category gives an empty list.
            Using reader = Context.ExecuteReader(
                "SELECT * FROM BackPlates WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder",
                params)
                While reader.Read()
                    plates.Add(MapFromReader(reader))
                End While
            End Using

            Return plates
        End Function

        ''' <summary>
        ''' Get backplate by ID
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As BackPlate
            Dim params As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }

            ' Unlike the list queries, this one does not filter on IsActive, so a soft-deleted
            ' plate can still be loaded by its Id; the Using block disposes the reader even when
            ' the method returns from inside it.
            Using reader = Context.ExecuteReader("SELECT * FROM BackPlates WHERE Id = @Id", params)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            ' Reached only when no row has this Id.
            Return Nothing
        End Function

        ''' <summary>
        ''' Insert a new backplate
        ''' </summary>
        Public Overrides Function Insert(entity As BackPlate) As Integer
            ' Id is not written, so the database assigns it. CreatedDate and ModifiedDate are not
            ' written either, so the table supplies their values. The trailing SELECT runs on the
            ' same command, so its single value is the rowid SQLite just gave the new plate.
            Dim sql = "INSERT INTO BackPlates (SupplierId, CategoryName, UnitSystem, SortOrder, PartNumber, " &
                      "OuterDiameter, Thickness, PoleOD, VentHoleID, PoleHeight, BumpDepth, Weight, Notes, ShowInGui, IsActive) " &
                      "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @PartNumber, " &
                      "@OuterDiameter, @Thickness, @PoleOD, @VentHoleID, @PoleHeight, @BumpDepth, @Weight, @Notes, @ShowInGui, @IsActive); " &
                      "SELECT last_insert_rowid();"

            ' Empty optional sizes and a Nothing Notes are sent as DBNull so the columns hold
            ' NULL, while an empty Notes string is stored as it is. The two flags are stored as 1
            ' or 0.
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@PoleOD", If(entity.PoleOD.HasValue, CType(entity.PoleOD.Value, Object), DBNull.Value)},
                {"@VentHoleID", If(entity.VentHoleID.HasValue, CType(entity.VentHoleID.Value, Object), DBNull.Value)},
                {"@PoleHeight", If(entity.PoleHeight.HasValue, CType(entity.PoleHeight.Value, Object), DBNull.Value)},
                {"@BumpDepth", If(entity.BumpDepth.HasValue, CType(entity.BumpDepth.Value, Object), DBNull.Value)},
                {"@Weight", If(entity.Weight.HasValue, CType(entity.Weight.Value, Object), DBNull.Value)},
                {"@Notes", If(Object.ReferenceEquals(entity.Notes, Nothing), DBNull.Value, CType(entity.Notes, Object))},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            ' The returned number is the new plate's Id, and callers can pass it to GetById. The
            ' entity's own Id property is not updated here.
            Return Context.ExecuteScalar(Of Integer)(sql, params)
        End Function

        ''' <summary>
        ''' Update an existing backplate
        ''' </summary>
        Public Overrides Function Update(entity As BackPlate) As Boolean
            ' Every column is overwritten from the entity, so a caller must load the plate first
            ' and change only what it needs, or any field it left unset is stored. CreatedDate is
            ' never touched, and ModifiedDate is set by SQLite's datetime('now'), which gives UTC.
            Dim sql = "UPDATE BackPlates SET SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem," &
                      " SortOrder=@SortOrder, PartNumber=@PartNumber, OuterDiameter=@OuterDiameter, Thickness=@Thickness," &
                      " PoleOD=@PoleOD, VentHoleID=@VentHoleID, PoleHeight=@PoleHeight, BumpDepth=@BumpDepth," &
                      " Weight=@Weight, Notes=@Notes, ShowInGui=@ShowInGui, IsActive=@IsActive, ModifiedDate=datetime('now') WHERE Id=@Id"

            ' The same conversions as in Insert apply here, plus @Id, which picks the row to
            ' change.
            Dim params As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@PartNumber", entity.PartNumber},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@Thickness", entity.Thickness},
                {"@PoleOD", If(entity.PoleOD.HasValue, CType(entity.PoleOD.Value, Object), DBNull.Value)},
                {"@VentHoleID", If(entity.VentHoleID.HasValue, CType(entity.VentHoleID.Value, Object), DBNull.Value)},
                {"@PoleHeight", If(entity.PoleHeight.HasValue, CType(entity.PoleHeight.Value, Object), DBNull.Value)},
                {"@BumpDepth", If(entity.BumpDepth.HasValue, CType(entity.BumpDepth.Value, Object), DBNull.Value)},
                {"@Weight", If(entity.Weight.HasValue, CType(entity.Weight.Value, Object), DBNull.Value)},
                {"@Notes", If(Object.ReferenceEquals(entity.Notes, Nothing), DBNull.Value, CType(entity.Notes, Object))},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            ' The result is True only if a row with that Id existed. An Id of 0 or a deleted Id
            ' gives False and changes nothing.
            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' Soft delete a backplate
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}
            ' The row is kept but marked inactive, which hides it from every list, dropdown and
            ' FindMatch query. GetById still returns it, and Update with IsActive = True brings it
            ' back.
            Return Context.ExecuteNonQuery(
                "UPDATE BackPlates SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id",
                params) > 0
        End Function

        ''' <summary>
        ''' Hard delete a backplate
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}
            ' The row is removed for good. The result is False when no row had that Id.
            Return Context.ExecuteNonQuery("DELETE FROM BackPlates WHERE Id = @Id", params) > 0
        End Function

        ''' <summary>
        ''' Get all unique category names
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)

            ' Only categories that still have at least one active plate are listed, in name order
            ' and without duplicates.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM BackPlates WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

        ''' <summary>
        ''' Get categories for a specific supplier
        ''' </summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            Dim categories As New List(Of String)
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }

            ' This lists the categories that have at least one active plate for this supplier, so
            ' a caller can fill a category choice once a supplier is picked and then call
            ' GetBySupplierAndCategory.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT CategoryName FROM BackPlates WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName",
                params)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

        ''' <summary>
        ''' Get all unique outer diameters (for GUI dropdown)
        ''' </summary>
        Public Function GetUniqueOuterDiameters() As List(Of Double)
            Dim outerDiameters As New List(Of Double)

            ' This is the first step of the size selection chain: outer diameter, then thickness,
            ' then bump depth, then pole diameter, then vent hole. Each step only looks at active
            ' plates with ShowInGui = 1. Later steps compare doubles exactly, so callers should
            ' pass back values taken from these lists.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT OuterDiameter FROM BackPlates WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY OuterDiameter", Nothing)
                While reader.Read()
                    outerDiameters.Add(reader.GetDouble(0))
                End While
            End Using

            Return outerDiameters
        End Function

        ''' <summary>
        ''' Get thicknesses for a specific outer diameter
        ''' </summary>
        Public Function GetThicknessesByOD(outerDiameter As Double) As List(Of Double)
            Dim thicknesses As New List(Of Double)
            Dim params As New Dictionary(Of String, Object) From {{"@OD", outerDiameter}}

            ' Each thickness is listed once even if several plates share it. An outer diameter
            ' with no visible active plates gives an empty list.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT Thickness FROM BackPlates WHERE OuterDiameter = @OD AND IsActive = 1 AND ShowInGui = 1 ORDER BY Thickness",
                params)
                While reader.Read()
                    thicknesses.Add(reader.GetDouble(0))
                End While
            End Using

            Return thicknesses
        End Function

        ''' <summary>
        ''' Get pole diameters for a specific outer diameter and thickness
        ''' </summary>
        Public Function GetPoleDiametersByODAndThickness(outerDiameter As Double, thickness As Double) As List(Of Double)
            Dim poleDiameters As New List(Of Double)
            Dim params As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness}
            }

            ' Rows with no pole diameter are left out in SQL. Bump depth is not filtered here, so
            ' this lists pole sizes across every bump depth for the chosen diameter and thickness.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT PoleOD FROM BackPlates WHERE OuterDiameter = @OD AND Thickness = @TH " &
                "AND PoleOD IS NOT NULL AND IsActive = 1 AND ShowInGui = 1 ORDER BY PoleOD",
                params)
                While reader.Read()
                    ' The IS NOT NULL condition already keeps nulls out, so this check only
                    ' protects GetDouble from a NULL value.
                    If Not reader.IsDBNull(0) Then
                        poleDiameters.Add(reader.GetDouble(0))
                    End If
                End While
            End Using

            Return poleDiameters
        End Function

        ''' <summary>
        ''' Get bump depths for a specific outer diameter and thickness
        ''' </summary>
        Public Function GetBumpDepthsByODAndThickness(outerDiameter As Double, thickness As Double) As List(Of Double)
            Dim bumpDepths As New List(Of Double)
            Dim params As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness}
            }

            ' Plates with no bump depth are not listed here, so a diameter and thickness that only
            ' have flat plates give an empty list. The next step treats 0 as "no bump", which
            ' covers that case.
            Using reader = Context.ExecuteReader(
                "SELECT DISTINCT BumpDepth FROM BackPlates WHERE OuterDiameter = @OD AND Thickness = @TH " &
                "AND BumpDepth IS NOT NULL AND IsActive = 1 AND ShowInGui = 1 ORDER BY BumpDepth",
                params)
                While reader.Read()
                    If Not reader.IsDBNull(0) Then
                        bumpDepths.Add(reader.GetDouble(0))
                    End If
                End While
            End Using

            Return bumpDepths
        End Function

        ''' <summary>
        ''' Get pole diameters filtered by OD, thickness, and bump depth
        ''' </summary>
        Public Function GetPoleDiametersByODThicknessBump(outerDiameter As Double, thickness As Double, bumpDepth As Double) As List(Of Double)
            Dim poleDiameters As New List(Of Double)
            Dim params As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness},
                {"@BD", bumpDepth}
            }

            Dim sql = "SELECT DISTINCT PoleOD FROM BackPlates WHERE OuterDiameter = @OD AND Thickness = @TH " &
                      "AND PoleOD IS NOT NULL AND IsActive = 1 AND ShowInGui = 1"
            ' Any positive bump depth must match the column exactly; for example, 1.5 only matches
            ' plates stored with 1.5.
            If bumpDepth > 0 Then
                sql &= " AND BumpDepth = @BD"
            Else
                ' A bump depth of 0 or below means "no bump" and matches plates whose BumpDepth is
                ' NULL as well as those stored as 0. Without this branch, plates with a NULL bump
                ' depth could never be found, because NULL never equals @BD.
                sql &= " AND (BumpDepth IS NULL OR BumpDepth = 0)"
            End If
            sql &= " ORDER BY PoleOD"

            Using reader = Context.ExecuteReader(sql, params)
                While reader.Read()
                    If Not reader.IsDBNull(0) Then
                        poleDiameters.Add(reader.GetDouble(0))
                    End If
                End While
            End Using

            Return poleDiameters
        End Function

        ''' <summary>
        ''' Get vent hole IDs filtered by OD, thickness, bump depth, and pole diameter
        ''' </summary>
        Public Function GetVentHoleIDsByODThicknessBumpPole(outerDiameter As Double, thickness As Double, bumpDepth As Double, poleOD As Double) As List(Of Double)
            Dim ventHoleIDs As New List(Of Double)
            Dim params As New Dictionary(Of String, Object) From {
                {"@OD", outerDiameter},
                {"@TH", thickness},
                {"@BD", bumpDepth},
                {"@PoleOD", poleOD}
            }

            Dim sql = "SELECT DISTINCT VentHoleID FROM BackPlates WHERE OuterDiameter = @OD AND Thickness = @TH " &
                      "AND PoleOD = @PoleOD AND VentHoleID IS NOT NULL AND IsActive = 1 AND ShowInGui = 1"
            ' The same bump rule as the pole diameter step applies, so both steps narrow the same
            ' set of plates. With bumpDepth 0, pole 10 and diameter 100, this lists the vent holes
            ' of flat plates that have that pole and diameter.
            If bumpDepth > 0 Then
                sql &= " AND BumpDepth = @BD"
            Else
                sql &= " AND (BumpDepth IS NULL OR BumpDepth = 0)"
            End If
            sql &= " ORDER BY VentHoleID"

            Using reader = Context.ExecuteReader(sql, params)
                While reader.Read()
                    If Not reader.IsDBNull(0) Then
                        ventHoleIDs.Add(reader.GetDouble(0))
                    End If
                End While
            End Using

            Return ventHoleIDs
        End Function

        ''' <summary>
        ''' Find a backplate that matches the given criteria
        ''' </summary>
        Public Function FindMatch(outerDiameter As Double, Optional thickness As Double? = Nothing,
                                   Optional poleOD As Double? = Nothing, Optional ventHoleID As Double? = Nothing) As BackPlate
            ' Only the outer diameter is required. Each optional value that is given adds one
            ' exact-match condition, and an omitted one matches any stored value, including NULL.
            ' Neither ShowInGui nor BumpDepth is checked, so hidden plates can match.
            Dim sql = "SELECT * FROM BackPlates WHERE OuterDiameter = @OD AND IsActive = 1"
            Dim params As New Dictionary(Of String, Object) From {{"@OD", outerDiameter}}

            ' Parameters are added only when their condition is added, so the SQL text and the
            ' parameter set always stay in step.
            If thickness.HasValue Then
                sql &= " AND Thickness = @TH"
                params.Add("@TH", thickness.Value)
            End If

            If poleOD.HasValue Then
                sql &= " AND PoleOD = @PoleOD"
                params.Add("@PoleOD", poleOD.Value)
            End If

            If ventHoleID.HasValue Then
                sql &= " AND VentHoleID = @VHID"
                params.Add("@VHID", ventHoleID.Value)
            End If

            ' When several plates match, the query has no ORDER BY, so it does not decide which
            ' one comes back.
            sql &= " LIMIT 1"

            ' The result is Nothing when no active plate matches. For example, FindMatch(100)
            ' returns the first active plate with an outer diameter of 100, whatever its
            ' thickness.
            Using reader = Context.ExecuteReader(sql, params)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Import backplates from a legacy CSV file
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            Dim importedCount As Integer = 0
            ' The whole file is read into memory at once. A missing or unreadable file throws from
            ' here and nothing is inserted.
            Dim lines = File.ReadAllLines(filePath)

            ' An empty file imports nothing and returns 0.
            If lines.Length = 0 Then
                Return 0
            End If

            ' Parse unit system from first line
            Dim headerLine = lines(0).Trim().Trim(""""c)
            ' The first line holds only the unit system, with its surrounding quotes removed; for
            ' example, a header of "Imperial" gives Imperial. A blank header falls back to Metric,
            ' and every row gets this value.
            Dim unitSystem As String = If(String.IsNullOrEmpty(headerLine), "Metric", headerLine)

            ' Import data rows (skip header at line 0)
            For i = 1 To lines.Length - 1
                ' Blank lines are skipped, but they still use up an index, and that index later
                ' becomes SortOrder.
                Dim line = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                ' The line is split on every comma and the fields are read by position. Index 0 is
                ' ignored, index 1 is the part number, indexes 2 and 3 are the outer diameter and
                ' thickness, indexes 4 to 7 are the optional sizes, and index 9 is the notes.
                ' Index 8 is never read.
                Dim parts = line.Split(","c)
                ' A row with fewer than four fields is skipped without being counted, because it
                ' cannot supply both required sizes.
                If parts.Length >= 4 Then
                    Try
                        ' parts(0) = system (ignore, we use parameter)
                        Dim partNumber = parts(1).Trim().Trim(""""c)
                        ' The two required sizes use ParseDouble, which throws on text that is not
                        ' a number, so such a row drops into the Catch and is skipped. An empty
                        ' field becomes 0.
                        Dim outerDiameter = ParseDouble(parts(2))
                        Dim thickness = ParseDouble(parts(3))

                        ' Optional sizes use ParseNullableDouble, so a missing, empty or
                        ' unreadable field is stored as NULL instead of rejecting the row.
                        Dim poleOD = If(parts.Length > 4, ParseNullableDouble(parts(4)), Nothing)
                        Dim ventHoleID = If(parts.Length > 5, ParseNullableDouble(parts(5)), Nothing)
                        Dim poleHeight = If(parts.Length > 6, ParseNullableDouble(parts(6)), Nothing)
                        Dim bumpDepth = If(parts.Length > 7, ParseNullableDouble(parts(7)), Nothing)
                        ' Notes are only read when at least ten fields exist. An empty note
                        ' becomes Nothing below, so the column holds NULL.
                        Dim notes = If(parts.Length > 9, parts(9).Trim().Trim(""""c), "")

                        ' SortOrder is the line's index in the file, so the third line after the
                        ' header gets 3. This keeps the file order when GetAll and the category
                        ' queries sort by SortOrder.
                        Dim plate As New BackPlate() With {
                            .SupplierId = supplierId,
                            .CategoryName = categoryName,
                            .UnitSystem = unitSystem,
                            .SortOrder = i,
                            .PartNumber = partNumber,
                            .OuterDiameter = outerDiameter,
                            .Thickness = thickness,
                            .PoleOD = poleOD,
                            .VentHoleID = ventHoleID,
                            .PoleHeight = poleHeight,
                            .BumpDepth = bumpDepth,
                            .Notes = If(String.IsNullOrEmpty(notes), Nothing, notes),
                            .IsActive = True
                        }

                        ' Each row is inserted on its own. A failure in Insert is also caught
                        ' below, so rows inserted earlier stay in the table.
                        Insert(plate)
                        importedCount += 1
                    Catch
                        ' Skip malformed lines
                    End Try
                End If
            Next

            ' The count only includes rows whose Insert returned without throwing.
            Return importedCount
        End Function

        ''' <summary>
        ''' The value is trimmed, and surrounding double quotes are removed before parsing.
        ''' </summary>
        Private Shared Function ParseDouble(value As String) As Double
            Dim s = value.Trim().Trim(""""c)
            ' An empty field gives 0 rather than an error, so a blank thickness is imported as 0.
            If String.IsNullOrEmpty(s) Then Return 0
            ' Double.Parse uses the invariant culture's number format and throws a FormatException
            ' on bad text; the import loop relies on that throw to skip the row.
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' This matches ParseDouble, except that empty or unreadable text gives Nothing instead of
        ''' 0 or an exception; for example, "abc" gives Nothing.
        ''' </summary>
        Private Shared Function ParseNullableDouble(value As String) As Double?
            Dim s = value.Trim().Trim(""""c)
            If String.IsNullOrEmpty(s) Then Return Nothing
            Dim result As Double
            ' TryParse also follows the invariant culture, so the decimal separator is always a
            ' dot.
            If Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then Return result
            Return Nothing
        End Function

        Private Function MapFromReader(reader As SqliteDataReader) As BackPlate
            ' Columns are looked up by name, so this relies on SELECT * returning every named
            ' column. A missing required column makes GetOrdinal throw, while ShowInGui falls back
            ' to visible instead.
            Return New BackPlate() With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .PartNumber = GetString(reader, "PartNumber"),
                .OuterDiameter = reader.GetDouble(reader.GetOrdinal("OuterDiameter")),
                .Thickness = reader.GetDouble(reader.GetOrdinal("Thickness")),
                .PoleOD = GetNullableDouble(reader, "PoleOD"),
                .VentHoleID = GetNullableDouble(reader, "VentHoleID"),
                .PoleHeight = GetNullableDouble(reader, "PoleHeight"),
                .BumpDepth = GetNullableDouble(reader, "BumpDepth"),
                .Weight = GetNullableDouble(reader, "Weight"),
                .Notes = GetString(reader, "Notes"),
                .ShowInGui = GetBooleanOrTrue(reader, "ShowInGui"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

        ''' <summary>
        ''' Get a boolean value from a column, defaulting to True if null or missing (for ShowInGui which defaults to visible)
        ''' </summary>
        Private Shared Function GetBooleanOrTrue(reader As SqliteDataReader, columnName As String) As Boolean
            ' The Try covers both GetOrdinal failing on a missing column and Convert failing on a
            ' value it cannot convert.
            Try
                Dim ordinal = reader.GetOrdinal(columnName)
                ' A NULL ShowInGui counts as visible, so older rows without a value still appear
                ' in the dropdown queries' results.
                If reader.IsDBNull(ordinal) Then Return True
                ' Any nonzero stored value counts as True; for example, 1 or 2 gives True and 0
                ' gives False.
                Return Convert.ToInt32(reader.GetValue(ordinal)) <> 0
            Catch
                ' A missing column or a value that cannot be converted also counts as visible, so
                ' the mapping never fails on this column.
                Return True
            End Try
        End Function
    End Class
End Namespace
