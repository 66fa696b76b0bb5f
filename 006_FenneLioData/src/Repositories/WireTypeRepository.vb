Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Repository for WireType entities
    ''' </summary>
    Public Class WireTypeRepository
        Inherits RepositoryBase(Of WireType)

        ''' <summary>
        ''' Every query below runs through the Context handed to the base class here; the repository
        ''' keeps no other state between calls.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

#Region "Read Operations"

        ''' <summary>
        ''' Get all wire types
        ''' </summary>
        Public Overrides Function GetAll() As List(Of WireType)
            ' Soft-deleted rows (IsActive = 0) are left out, and the rows come back grouped by
            ' supplier, then category, then SortOrder, with Diameter breaking ties.
            Dim wireTypes As New List(Of WireType)

            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE IsActive = 1 ORDER BY SupplierId, CategoryName, SortOrder, Diameter", Nothing)
                While reader.Read()
                    wireTypes.Add(MapFromReader(reader))
                End While
            End Using

            Return wireTypes
        End Function

        ''' <summary>
        ''' Get wire types by supplier ID
        ''' </summary>
        Public Function GetBySupplier(supplierId As Integer) As List(Of WireType)
            Dim wireTypes As New List(Of WireType)
            ' Values travel as named parameters rather than being spliced into the SQL text, and
            ' the same pattern is used by every filtered query in this class.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }

            ' Within one supplier, rows are ordered by category first, so all the wires of a
            ' category stay together in their SortOrder sequence.
            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName, SortOrder, Diameter", parameters)
                While reader.Read()
                    wireTypes.Add(MapFromReader(reader))
                End While
            End Using

            Return wireTypes
        End Function

        ''' <summary>
        ''' Get wire types by supplier ID and category
        ''' </summary>
        Public Function GetBySupplierAndCategory(supplierId As Integer, categoryName As String) As List(Of WireType)
            ' Both keys must match exactly, so a category name that differs only in spacing or
            ' spelling returns an empty list, not an error.
            Dim wireTypes As New List(Of WireType)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1 ORDER BY SortOrder, Diameter", parameters)
                While reader.Read()
                    wireTypes.Add(MapFromReader(reader))
                End While
            End Using

            Return wireTypes
        End Function

        ''' <summary>
        ''' Get wire types by category name
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of WireType)
            ' The category filter spans all suppliers, so two suppliers that use the same category
            ' name both contribute rows, grouped by SupplierId.
            Dim wireTypes As New List(Of WireType)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY SupplierId, SortOrder, Diameter", parameters)
                While reader.Read()
                    wireTypes.Add(MapFromReader(reader))
                End While
            End Using

            Return wireTypes
        End Function

        ''' <summary>
        ''' Get wire type by ID
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As WireType
            ' Unlike the list queries, this lookup has no IsActive filter, so a soft-deleted row
            ' is still returned by its Id.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }

            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE Id = @Id", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            ' Nothing means no row with that Id exists at all, whether active or not.
            Return Nothing
        End Function

#End Region

#Region "Write Operations"

        ''' <summary>
        ''' Insert a new wire type
        ''' </summary>
        Public Overrides Function Insert(entity As WireType) As Integer
            ' Booleans are written as 1 or 0 because the read queries filter on IsActive = 1 and
            ' IncludeInProgram = 1; Id, CreatedDate and ModifiedDate are not supplied and are left
            ' to the table.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@Diameter", entity.Diameter},
                {"@Resistance", entity.Resistance},
                {"@Weight", entity.Weight},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@IncludeInProgram", If(entity.IncludeInProgram, 1, 0)},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            ' The trailing SELECT last_insert_rowid() runs in the same command, so the scalar
            ' result is the Id of the row just inserted, and that Id is what Insert returns.
            Dim sql As String = "INSERT INTO WireTypes (SupplierId, CategoryName, UnitSystem, SortOrder, SizeIndex, " &
                                "Diameter, Resistance, Weight, OuterDiameter, IncludeInProgram, Notes, IsActive) " &
                                "VALUES (@SupplierId, @CategoryName, @UnitSystem, @SortOrder, @SizeIndex, " &
                                "@Diameter, @Resistance, @Weight, @OuterDiameter, @IncludeInProgram, @Notes, @IsActive); " &
                                "SELECT last_insert_rowid();"

            Return Context.ExecuteScalar(Of Integer)(sql, parameters)
        End Function

        ''' <summary>
        ''' Update an existing wire type
        ''' </summary>
        Public Overrides Function Update(entity As WireType) As Boolean
            ' Every column is overwritten from the entity, so the caller must pass a fully loaded
            ' object; passing IsActive = True here also brings a soft-deleted row back into the
            ' read queries.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@SupplierId", entity.SupplierId},
                {"@CategoryName", entity.CategoryName},
                {"@UnitSystem", entity.UnitSystem},
                {"@SortOrder", entity.SortOrder},
                {"@SizeIndex", entity.SizeIndex},
                {"@Diameter", entity.Diameter},
                {"@Resistance", entity.Resistance},
                {"@Weight", entity.Weight},
                {"@OuterDiameter", entity.OuterDiameter},
                {"@IncludeInProgram", If(entity.IncludeInProgram, 1, 0)},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)}
            }

            Dim sql As String = "UPDATE WireTypes SET " &
                                "SupplierId = @SupplierId, " &
                                "CategoryName = @CategoryName, " &
                                "UnitSystem = @UnitSystem, " &
                                "SortOrder = @SortOrder, " &
                                "SizeIndex = @SizeIndex, " &
                                "Diameter = @Diameter, " &
                                "Resistance = @Resistance, " &
                                "Weight = @Weight, " &
                                "OuterDiameter = @OuterDiameter, " &
                                "IncludeInProgram = @IncludeInProgram, " &
                                "Notes = @Notes, " &
                                "IsActive = @IsActive " &
                                "WHERE Id = @Id"

            ' True only when the WHERE clause matched a row; an unknown Id gives False rather than
            ' an exception.
            Return Context.ExecuteNonQuery(sql, parameters) > 0
        End Function

        ''' <summary>
        ''' Delete a wire type (soft delete)
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }

            ' Soft delete keeps the row so GetById still finds it, and the result is True whenever
            ' the Id exists, even if the row was already inactive.
            Return Context.ExecuteNonQuery("UPDATE WireTypes SET IsActive = 0 WHERE Id = @Id", parameters) > 0
        End Function

        ''' <summary>
        ''' Permanently delete a wire type
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Id", id}
            }

            ' Removes the row outright, so after this GetById returns Nothing for the same Id.
            Return Context.ExecuteNonQuery("DELETE FROM WireTypes WHERE Id = @Id", parameters) > 0
        End Function

#End Region

#Region "Category Management"

        ''' <summary>
        ''' Get all category names
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            Dim categories As New List(Of String)

            ' DISTINCT collapses the category names of all suppliers into one list, so a name used
            ' by two suppliers appears once; a category survives only while at least one of its
            ' rows is active.
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM WireTypes WHERE IsActive = 1 ORDER BY CategoryName", Nothing)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

        ''' <summary>
        ''' Get category names for a specific supplier
        ''' </summary>
        Public Function GetCategoriesForSupplier(supplierId As Integer) As List(Of String)
            Dim categories As New List(Of String)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }

            ' Same as GetCategories but limited to one supplier, so the result can be empty for a
            ' supplier that has no active rows.
            Using reader = Context.ExecuteReader("SELECT DISTINCT CategoryName FROM WireTypes WHERE SupplierId = @SupplierId AND IsActive = 1 ORDER BY CategoryName", parameters)
                While reader.Read()
                    categories.Add(reader.GetString(0))
                End While
            End Using

            Return categories
        End Function

#End Region

#Region "Migration & Import"

        ''' <summary>
        ''' Import wire data from a legacy .dat file
        ''' Expected format: first line is "Metric" or "AWG", followed by rows:
        ''' SizeIndex, Diameter (mm), Resistance (Ohm/m*100), Weight (g/m*100), OuterDiameter (mm)
        ''' </summary>
        Public Function ImportFromLegacyFile(filePath As String, supplierId As Integer, categoryName As String) As Integer
            Dim importCount As Integer = 0
            ' The whole file is read into memory at once; a missing file throws from here before
            ' anything is inserted.
            Dim lines() As String = System.IO.File.ReadAllLines(filePath)

            ' An empty file imports nothing and returns zero without touching the database.
            If lines.Length = 0 Then Return 0

            ' First line contains the unit system
            Dim unitSystem As String = lines(0).Trim().Trim(""""c)
            ' The comparison is exact, so any first line other than Metric or AWG (after quotes
            ' are stripped) falls back to Metric; for example a first line of "AWG" with its
            ' quotes becomes AWG.
            If unitSystem <> "Metric" AndAlso unitSystem <> "AWG" Then
                unitSystem = "Metric" ' Default to Metric
            End If

            ' Process data lines (skip header)
            For i As Integer = 1 To lines.Length - 1
                ' Blank lines are skipped but still use up an index i, so the SortOrder values of
                ' later rows keep their line positions and can have gaps.
                Dim line As String = lines(i).Trim()
                If String.IsNullOrEmpty(line) Then Continue For

                ' Parse CSV line: Index, Diameter, Resistance, Weight, [OuterDiameter]
                Dim parts() As String = line.Split(","c)
                ' Rows with fewer than four fields are skipped silently and are not counted; a
                ' fifth field is optional.
                If parts.Length < 4 Then Continue For

                ' Each row has its own Try, so one bad row does not stop the import; because
                ' Insert sits inside it, a row rejected by the database is also skipped rather
                ' than aborting the loop.
                Try
                    Dim sizeIndex As Integer = Integer.Parse(parts(0).Trim().Trim(""""c))
                    Dim diameter As Double = Double.Parse(parts(1).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)
                    Dim resistance As Double = Double.Parse(parts(2).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)
                    Dim weight As Double = Double.Parse(parts(3).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)
                    Dim outerDiameter As Double? = Nothing

                    ' An empty or missing fifth field leaves OuterDiameter as Nothing instead of
                    ' zero; for example "3, 0.5, 8.9, 1.75," yields a null outer diameter.
                    If parts.Length > 4 AndAlso Not String.IsNullOrEmpty(parts(4).Trim().Trim(""""c)) Then
                        outerDiameter = Double.Parse(parts(4).Trim().Trim(""""c), System.Globalization.CultureInfo.InvariantCulture)
                    End If

                    Dim wireType As New WireType() With {
                        .SupplierId = supplierId,
                        .CategoryName = categoryName,
                        .UnitSystem = unitSystem,
                        .SortOrder = i,
                        .SizeIndex = If(sizeIndex = 0, i, sizeIndex),
                        .Diameter = diameter,
                        .Resistance = resistance,
                        .Weight = weight,
                        .OuterDiameter = outerDiameter,
                        .IncludeInProgram = True,
                        .IsActive = True
                    }

                    ' Rows are inserted one by one with no surrounding transaction, so rows
                    ' inserted before a later failure stay in the table.
                    Insert(wireType)
                    importCount += 1
                Catch ex As Exception
                    ' Skip malformed lines
                End Try
            Next

            ' The count covers only rows that parsed and inserted without an exception.
            Return importCount
        End Function

#End Region

#Region "Program Wire Types"

        ''' <summary>
        ''' Get unique wire types (by category) that are included in optimization
        ''' Returns distinct categories with one row each
        ''' </summary>
        Public Function GetIncludedInProgram() As List(Of WireType)
            ' The query yields one row per supplier-and-category pair that has at least one active
            ' row flagged for inclusion.
            Dim wireTypes As New List(Of WireType)

            ' Get distinct categories that have wires marked for inclusion
            Dim sql As String = "SELECT DISTINCT w.SupplierId, w.CategoryName, s.Name as SupplierName " &
                                "FROM WireTypes w " &
                                "LEFT JOIN Suppliers s ON w.SupplierId = s.Id " &
                                "WHERE w.IncludeInProgram = 1 AND w.IsActive = 1 " &
                                "GROUP BY w.SupplierId, w.CategoryName " &
                                "ORDER BY s.Name, w.CategoryName"

            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    ' Only SupplierId, CategoryName and IncludeInProgram are filled; Id, Diameter
                    ' and the other measurements keep their defaults, so these objects identify a
                    ' category and do not describe a real wire row.
                    wireTypes.Add(New WireType() With {
                        .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                        .CategoryName = GetString(reader, "CategoryName"),
                        .IncludeInProgram = True
                    })
                End While
            End Using

            Return wireTypes
        End Function

        ''' <summary>
        ''' Get the category names that should be displayed in Program form wire selection
        ''' </summary>
        Public Function GetIncludedCategoryNames() As List(Of String)
            ' This query keeps the same grouping and ordering as GetIncludedInProgram, so the two
            ' lists line up when they are built from the same data.
            Dim categoryNames As New List(Of String)

            Dim sql As String = "SELECT DISTINCT s.Name as SupplierName, w.CategoryName " &
                                "FROM WireTypes w " &
                                "LEFT JOIN Suppliers s ON w.SupplierId = s.Id " &
                                "WHERE w.IncludeInProgram = 1 AND w.IsActive = 1 " &
                                "GROUP BY w.SupplierId, w.CategoryName " &
                                "ORDER BY s.Name, w.CategoryName"

            Using reader = Context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    Dim supplierName As String = GetString(reader, "SupplierName")
                    Dim categoryName As String = GetString(reader, "CategoryName")

                    ' Categories of the supplier named Default appear bare, and all others are
                    ' prefixed, so "Enamel" from supplier "Acme" becomes "Acme - Enamel"; a caller
                    ' splitting these labels must handle both forms.
                    If supplierName = "Default" Then
                        ' Default supplier - just show category name
                        categoryNames.Add(categoryName)
                    Else
                        ' Other suppliers - show Supplier - Category format
                        categoryNames.Add($"{supplierName} - {categoryName}")
                    End If
                End While
            End Using

            Return categoryNames
        End Function

        ''' <summary>
        ''' Set include in program status for all wires in a category
        ''' </summary>
        Public Sub SetIncludeInProgram(supplierId As Integer, categoryName As String, include As Boolean)
            ' The flag applies to a whole supplier-and-category group rather than to single rows,
            ' which is how the grouped queries above decide what to list.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Include", If(include, 1, 0)},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            ' Inactive rows are not touched, so a row that is later reactivated keeps whatever
            ' flag it had when it was soft-deleted.
            Context.ExecuteNonQuery("UPDATE WireTypes SET IncludeInProgram = @Include WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1", parameters)
        End Sub

        ''' <summary>
        ''' Get the material type for a specific category
        ''' </summary>
        Public Function GetCategoryMaterial(supplierId As Integer, categoryName As String) As String
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }

            ' Materials live in the shared Categories table, keyed by supplier, the fixed table
            ' name 'WireTypes' and the category name, not on the wire rows themselves.
            Using reader = Context.ExecuteReader("SELECT MaterialType FROM Categories WHERE SupplierId = @SupplierId AND TableName = 'WireTypes' AND CategoryName = @CategoryName", parameters)
                ' Nothing is returned both when no Categories row exists and when its MaterialType
                ' is null; callers cannot tell the two cases apart.
                If reader.Read() AndAlso Not reader.IsDBNull(0) Then
                    Return reader.GetString(0)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Set the material type for a specific category
        ''' </summary>
        Public Sub SetCategoryMaterial(supplierId As Integer, categoryName As String, materialType As String)
            ' One parameter dictionary serves both the UPDATE and the possible INSERT, so both
            ' statements must keep using the same three parameter names.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@Material", materialType},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }

            ' Update existing or insert if doesn't exist
            Dim rowsAffected = Context.ExecuteNonQuery("UPDATE Categories SET MaterialType = @Material WHERE SupplierId = @SupplierId AND TableName = 'WireTypes' AND CategoryName = @CategoryName", parameters)

            ' Zero affected rows means no Categories entry exists yet for this key, so one is
            ' created; the update and insert run as two separate statements.
            If rowsAffected = 0 Then
                ' Category doesn't exist in table, insert it
                Context.ExecuteNonQuery("INSERT INTO Categories (SupplierId, TableName, CategoryName, MaterialType) VALUES (@SupplierId, 'WireTypes', @CategoryName, @Material)", parameters)
            End If
        End Sub

#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Map a data reader row to a WireType object
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As WireType
            ' Columns are looked up by name through GetOrdinal, so this mapper depends on every
            ' caller selecting all WireTypes columns, as the SELECT * queries do; OuterDiameter
            ' uses the nullable helper because imports can store it as null.
            Return New WireType() With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .SupplierId = reader.GetInt32(reader.GetOrdinal("SupplierId")),
                .CategoryName = GetString(reader, "CategoryName"),
                .UnitSystem = GetString(reader, "UnitSystem"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .SizeIndex = reader.GetInt32(reader.GetOrdinal("SizeIndex")),
                .Diameter = reader.GetDouble(reader.GetOrdinal("Diameter")),
                .Resistance = reader.GetDouble(reader.GetOrdinal("Resistance")),
                .Weight = reader.GetDouble(reader.GetOrdinal("Weight")),
                .OuterDiameter = GetNullableDouble(reader, "OuterDiameter"),
                .IncludeInProgram = GetBoolean(reader, "IncludeInProgram"),
                .Notes = GetString(reader, "Notes"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

#End Region

        ''' <summary>
        ''' Get all diameters for a specific category, formatted to 3 decimal places
        ''' </summary>
        Public Function GetDiametersByCategory(categoryName As String) As List(Of String)
            ' Diameters are matched across all suppliers sharing the category name, so the list
            ' can contain repeated values when suppliers offer the same size.
            Dim diameters As New List(Of String)
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName}
            }

            Using reader = Context.ExecuteReader("SELECT Diameter FROM WireTypes WHERE CategoryName = @CategoryName AND IsActive = 1 ORDER BY Diameter", parameters)
                While reader.Read()
                    ' F3 fixes three decimals, so 0.25 becomes "0.250" and 1.23456 becomes
                    ' "1.235"; the strings are for display, and GetByCategoryAndDiameter compares
                    ' with a tolerance rather than needing the exact value.
                    diameters.Add(reader.GetDouble(0).ToString("F3"))
                End While
            End Using

            Return diameters
        End Function

        ''' <summary>
        ''' Get a specific wire type by category and diameter
        ''' </summary>
        Public Function GetByCategoryAndDiameter(categoryName As String, diameter As Double) As WireType
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", categoryName},
                {"@Diameter", diameter}
            }

            ' Matching within 0.0001, or on the same value rounded to three decimals, rather than by
            ' equality lets a diameter parsed back from a formatted string, such as 0.5, still find a
            ' stored 0.50004 or 0.5004; the closest row comes first, and LIMIT 1 returns a single
            ' row even when several suppliers match.
            Using reader = Context.ExecuteReader("SELECT * FROM WireTypes WHERE CategoryName = @CategoryName AND (ABS(Diameter - @Diameter) < 0.0001 OR ROUND(Diameter, 3) = ROUND(@Diameter, 3)) AND IsActive = 1 ORDER BY ABS(Diameter - @Diameter) LIMIT 1", parameters)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            ' Nothing means no active row in the category lies within the tolerance of the
            ' requested diameter or rounds to the same three decimals.
            Return Nothing
        End Function
    End Class
End Namespace
