Imports System.IO
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Models
Imports FenneLio.Data.Data

Namespace Repositories

    ''' <summary>
    ''' Every listing query filters on IsActive = 1, so rows removed through Delete stay in the
    ''' table but vanish from lists, categories and lookups; GetById alone does not filter and still
    ''' returns them.
    ''' </summary>
    Public Class ConeSizeRepository
        Inherits RepositoryBase(Of ConeSize)

        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Rows come back grouped by CategoryName, then by SortOrder within each category, with
        ''' SizeName breaking ties between equal SortOrder values.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of ConeSize)
            Dim results As New List(Of ConeSize)()
            Dim sql As String = "SELECT * FROM ConeSizes WHERE IsActive = 1 ORDER BY CategoryName, SortOrder, SizeName"

            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    results.Add(MapFromReader(reader))
                End While
            End Using

            Return results
        End Function

        ''' <summary>
        ''' An unknown category or one whose rows are all inactive yields an empty list rather than
        ''' Nothing.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of ConeSize)
            Dim results As New List(Of ConeSize)()
            Dim sql As String = "SELECT * FROM ConeSizes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder, SizeName"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader(sql, parameters)
                While reader.Read()
                    results.Add(MapFromReader(reader))
                End While
            End Using

            Return results
        End Function

        ''' <summary>
        ''' Reads at most one row and has no IsActive filter, so a soft-deleted size is still found
        ''' here; Nothing comes back only when no row has that Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As ConeSize
            Dim sql As String = "SELECT * FROM ConeSizes WHERE Id = @Id"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }

            Using reader = Context.ExecuteReader(sql, parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' The batch runs the INSERT and then SELECT last_insert_rowid(), so the scalar returned is
        ''' the Id SQLite assigned to the new row; entity.Id is neither sent nor written back here.
        ''' </summary>
        Public Overrides Function Insert(entity As ConeSize) As Integer
            Dim sql As String = "INSERT INTO ConeSizes (SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, SizeName, Sd, DiameterOD, DiameterID, Notes, IsActive, ShowInGui) " &
                                "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @SizeIndex, @SizeName, @Sd, @DiameterOD, @DiameterID, @Notes, @IsActive, @ShowInGui); SELECT last_insert_rowid();"

            ' Nullable diameters without a value and a Notes of Nothing are sent as DBNull so the
            ' columns hold NULL; both Boolean flags are stored as 1 or 0, matching the = 1 tests
            ' in the read queries.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@SizeName", entity.SizeName},
                {"@Sd", entity.Sd},
                {"@DiameterOD", If(entity.DiameterOD.HasValue, CType(entity.DiameterOD.Value, Object), DBNull.Value)},
                {"@DiameterID", If(entity.DiameterID.HasValue, CType(entity.DiameterID.Value, Object), DBNull.Value)},
                {"@Notes", If(entity.Notes, CType(DBNull.Value, Object))},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)}
            }

            Return Context.ExecuteScalar(Of Integer)(sql, parameters)
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row with the matching Id and stamps ModifiedDate
        ''' with SQLite's current UTC time, leaving CreatedDate untouched; returns False when no row
        ''' has that Id.
        ''' </summary>
        Public Overrides Function Update(entity As ConeSize) As Boolean
            Dim sql As String = "UPDATE ConeSizes SET SupplierId=@SupplierId, CategoryName=@CategoryName, UnitSystem=@UnitSystem, " &
                                "SortOrder=@SortOrder, SizeIndex=@SizeIndex, SizeName=@SizeName, Sd=@Sd, DiameterOD=@DiameterOD, " &
                                "DiameterID=@DiameterID, Notes=@Notes, IsActive=@IsActive, ShowInGui=@ShowInGui, ModifiedDate=datetime('now') WHERE Id=@Id"

            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@SizeName", entity.SizeName},
                {"@Sd", entity.Sd},
                {"@DiameterOD", If(entity.DiameterOD.HasValue, CType(entity.DiameterOD.Value, Object), DBNull.Value)},
                {"@DiameterID", If(entity.DiameterID.HasValue, CType(entity.DiameterID.Value, Object), DBNull.Value)},
                {"@Notes", If(entity.Notes, CType(DBNull.Value, Object))},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@ShowInGui", If(entity.ShowInGui, 1, 0)}
            }

            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        Public Overrides Function Delete(id As Integer) As Boolean
            ' Soft delete
            Dim sql As String = "UPDATE ConeSizes SET IsActive = 0, ModifiedDate = datetime('now') WHERE Id = @Id"
            Dim parameters As New Dictionary(Of String, Object) From {{"@Id", id}}
            ' True when a row matched; the row keeps all its data, and an Update with IsActive set
            ' to True makes it visible to the listing queries again.
            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        Public Overrides Function HardDelete(id As Integer) As Boolean
            ' Removes the row itself, unlike Delete, so afterwards GetById returns Nothing for
            ' this Id as well.
            Dim sql As String = "DELETE FROM ConeSizes WHERE Id = @Id"
            Dim parameters As New Dictionary(Of String, Object) From {{"@Id", id}}
            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        Public Overrides Function GetCategories() As List(Of String)
            Dim results As New List(Of String)()
            ' DISTINCT collapses the many size rows of a category into one name, and a category
            ' whose rows are all inactive drops out of the list.
            Dim sql As String = "SELECT DISTINCT CategoryName FROM ConeSizes WHERE IsActive = 1 ORDER BY CategoryName"

            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    results.Add(reader.GetString(0))
                End While
            End Using

            Return results
        End Function

        ''' <summary>
        ''' Import from legacy text file format
        ''' Format: Line 1 = unit system, Lines 2+: index, sizename, sd
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, categoryName As String) As Integer
            Dim imported As Integer = 0
            ' A missing or unreadable file throws here, before anything is inserted; later, each
            ' accepted line is written by its own Insert call, so rows stored before a later
            ' failure stay in the table.
            Dim lines As String() = File.ReadAllLines(filePath)

            If lines.Length = 0 Then Return 0

            ' First line is unit system
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            ' Only surrounding spaces and double quotes are stripped, so a quoted first line
            ' reading Imperial yields Imperial, while a blank or quote-only first line falls back
            ' to Metric.
            If String.IsNullOrEmpty(unitSystem) Then
                unitSystem = "Metric"
            End If

            ' Remaining lines are data
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                Dim parts As String() = line.Split(","c)
                ' Lines with fewer than three comma-separated fields are passed over silently, and
                ' any fields after the third are ignored.
                If parts.Length >= 3 Then
                    Try
                        Dim sizeIndex As Integer = Integer.Parse(parts(0).Trim().Trim(""""c))
                        Dim sizeName As String = parts(1).Trim().Trim(""""c)
                        Dim sd As Double = Double.Parse(parts(2).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)

                        Dim item As New ConeSize With {
                            .CategoryName = categoryName,
                            .UnitSystem = unitSystem,
                            .SortOrder = i,
                            .SizeIndex = If(sizeIndex = 0, i, sizeIndex),
                            .SizeName = sizeName,
                            .Sd = sd,
                            .IsActive = True
                        }

                        Insert(item)
                        ' The count grows only after Insert returns, so lines that fail either to
                        ' parse or to insert are left out of the returned total.
                        imported += 1
                    Catch
                        ' Skip invalid lines
                    End Try
                End If
            Next

            Return imported
        End Function

        ''' <summary>
        ''' Columns are found by name through GetOrdinal, so the column order that SELECT * produces
        ''' does not matter.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As ConeSize
            Return New ConeSize With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .SizeIndex = reader.GetInt32(reader.GetOrdinal("SizeIndex")),
                .SizeName = GetString(reader, "SizeName"),
                .Sd = reader.GetDouble(reader.GetOrdinal("Sd")),
                .DiameterOD = GetNullableDouble(reader, "DiameterOD"),
                .DiameterID = GetNullableDouble(reader, "DiameterID"),
                .Notes = GetString(reader, "Notes"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .ShowInGui = GetBoolean(reader, "ShowInGui"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

        ''' <summary>
        ''' Get distinct size names from ConeSizes that are included in the program.
        ''' </summary>
        Public Function GetIncludedSizeNames() As List(Of String)
            Dim results As New List(Of String)()
            ' Join with Categories table to filter by IncludeInProgram for the 'ConeSizes' category
            Dim sql As String = "SELECT DISTINCT cs.SizeName FROM ConeSizes cs " &
                                "LEFT JOIN Categories c ON c.TableName = 'ConeSizes' AND c.CategoryName = cs.CategoryName " &
                                "WHERE cs.IsActive = 1 AND cs.ShowInGui = 1 " &
                                "AND (c.IncludeInProgram = 1 OR c.IncludeInProgram IS NULL) " &
                                "ORDER BY cs.Sd"

            ' The LEFT JOIN keeps sizes whose category has no Categories row, and the IS NULL test
            ' lets them through, while a category listed with IncludeInProgram = 0 is left out;
            ' DISTINCT merges a size name found in several categories into one entry, and names
            ' run from smallest to largest Sd.
            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    results.Add(GetString(reader, "SizeName"))
                End While
            End Using

            Return results
        End Function

        ''' <summary>
        ''' Get default category items from ConeSizes.
        ''' Returns SizeNames from the ConeSizes for the category marked as default,
        ''' or from the first category found in ConeSizes if no default is marked.
        ''' </summary>
        Public Function GetDefaultCategoryItems() As List(Of String)
            Dim results As New List(Of String)()
            Dim defaultCategory As String = Nothing

            ' First, try to find a category marked as default in the Categories table
            Dim categorySql As String = "SELECT CategoryName FROM Categories WHERE TableName = 'ConeSizes' AND IsDefault = 1 LIMIT 1"
            ' With LIMIT 1 and no ORDER BY, when several ConeSizes categories carry IsDefault = 1,
            ' the one SQLite returns first wins.
            Using reader = Context.ExecuteReader(categorySql, Nothing)
                If reader.Read() Then
                    defaultCategory = GetString(reader, "CategoryName")
                End If
            End Using

            ' If no default is marked, fall back to the first category in ConeSizes
            If String.IsNullOrEmpty(defaultCategory) Then
                ' Takes the alphabetically first category among active rows, ignoring ShowInGui,
                ' so a category whose rows are all hidden can be chosen and give an empty list.
                ' Example: active categories Metric and Imperial give Imperial.
                Dim firstCategorySql As String = "SELECT DISTINCT CategoryName FROM ConeSizes WHERE IsActive = 1 ORDER BY CategoryName LIMIT 1"
                Using reader = Context.ExecuteReader(firstCategorySql, Nothing)
                    If reader.Read Then
                        defaultCategory = reader.GetString(0)
                    End If
                End Using
            End If

            ' If we still have no category, return empty list
            If String.IsNullOrEmpty(defaultCategory) Then
                Return results
            End If

            ' Get all size names for the default category, ordered by SizeIndex
            Dim sql As String = "SELECT SizeName FROM ConeSizes WHERE CategoryName = @CategoryName AND IsActive = 1 AND ShowInGui = 1 ORDER BY SizeIndex"
            ' A default taken from Categories is not checked against ConeSizes, so a default with
            ' no active, shown rows returns an empty list without trying the fallback; names come
            ' in SizeIndex order, unlike GetIncludedSizeNames, which sorts by Sd.
            Dim parameters As New Dictionary(Of String, Object) From {{"@CategoryName", defaultCategory}}

            Using reader = Context.ExecuteReader(sql, parameters)
                While reader.Read()
                    results.Add(GetString(reader, "SizeName"))
                End While
            End Using

            Return results
        End Function

        ''' <summary>
        ''' Look up the Sd for a given size name.
        ''' Returns Nothing if no row matches.
        ''' </summary>
        Public Function GetSdForSizeName(sizeName As String) As Double?
            ' Null, empty or whitespace names return Nothing without querying the database.
            If String.IsNullOrWhiteSpace(sizeName) Then Return Nothing

            ' With LIMIT 1 and no ORDER BY, a size name present in more than one active row
            ' returns the Sd of whichever row SQLite reads first.
            Dim sql As String = "SELECT Sd FROM ConeSizes WHERE SizeName = @Name AND IsActive = 1 LIMIT 1"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Name", sizeName}
            }

            Using reader = Context.ExecuteReader(sql, parameters)
                If reader.Read() Then
                    Return reader.GetDouble(0)
                End If
            End Using

            Return Nothing
        End Function

    End Class

End Namespace
