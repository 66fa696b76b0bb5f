Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories

    ''' <summary>
    ''' Repository for Supplier table and supplier management
    ''' </summary>
    Public Class SupplierRepository
        Inherits RepositoryBase(Of Supplier)

        Public Sub New(context As DatabaseContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Returns active suppliers only, ordered by SortOrder and then Name, so suppliers that
        ''' share a SortOrder are listed alphabetically.
        ''' </summary>
        Public Overrides Function GetAll() As List(Of Supplier)
            Dim suppliers As New List(Of Supplier)()

            Using reader = Context.ExecuteReader("SELECT * FROM Suppliers WHERE IsActive = 1 ORDER BY SortOrder, Name", Nothing)
                While reader.Read()
                    suppliers.Add(MapFromReader(reader))
                End While
            End Using

            Return suppliers
        End Function

        ''' <summary>
        ''' Delegates to GetAll() — suppliers aren't category-scoped.
        ''' </summary>
        Public Overrides Function GetByCategory(categoryName As String) As List(Of Supplier)
            Return GetAll()
        End Function

        ''' <summary>
        ''' There is no IsActive filter, so soft-deleted suppliers are still returned. Nothing means
        ''' no row has the Id.
        ''' </summary>
        Public Overrides Function GetById(id As Integer) As Supplier
            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}

            Using reader = Context.ExecuteReader("SELECT * FROM Suppliers WHERE Id = @Id", params)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Uses SQL equality on Name with no IsActive filter, so an inactive supplier with that
        ''' name is found too. If several rows share the name, only the first row the reader returns
        ''' is used.
        ''' </summary>
        Public Function GetByName(name As String) As Supplier
            Dim params As New Dictionary(Of String, Object) From {{"@Name", name}}

            Using reader = Context.ExecuteReader("SELECT * FROM Suppliers WHERE Name = @Name", params)
                If reader.Read() Then
                    Return MapFromReader(reader)
                End If
            End Using

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the new rowid from last_insert_rowid(), which runs in the same command.
        ''' entity.Id is not set here; GetOrCreate copies the result back itself.
        ''' </summary>
        Public Overrides Function Insert(entity As Supplier) As Integer
            Const sql As String = "INSERT INTO Suppliers (Name, ShortName, ContactName, Email, Phone, Website, Address, Country, Notes, IsActive, SortOrder) VALUES (@Name, @ShortName, @ContactName, @Email, @Phone, @Website, @Address, @Country, @Notes, @IsActive, @SortOrder); SELECT last_insert_rowid();"

            Dim params As New Dictionary(Of String, Object) From {
                {"@Name", entity.Name},
                {"@ShortName", entity.ShortName},
                {"@ContactName", entity.ContactName},
                {"@Email", entity.Email},
                {"@Phone", entity.Phone},
                {"@Website", entity.Website},
                {"@Address", entity.Address},
                {"@Country", entity.Country},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@SortOrder", entity.SortOrder}
            }

            Return Context.ExecuteScalar(Of Integer)(sql, params)
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row with the matching Id and returns False when
        ''' none matched. Unlike the spider update, this statement does not set ModifiedDate.
        ''' </summary>
        Public Overrides Function Update(entity As Supplier) As Boolean
            Const sql As String = "UPDATE Suppliers SET Name = @Name, ShortName = @ShortName, ContactName = @ContactName, Email = @Email, Phone = @Phone, Website = @Website, Address = @Address, Country = @Country, Notes = @Notes, IsActive = @IsActive, SortOrder = @SortOrder WHERE Id = @Id"

            Dim params As New Dictionary(Of String, Object) From {
                {"@Id", entity.Id},
                {"@Name", entity.Name},
                {"@ShortName", entity.ShortName},
                {"@ContactName", entity.ContactName},
                {"@Email", entity.Email},
                {"@Phone", entity.Phone},
                {"@Website", entity.Website},
                {"@Address", entity.Address},
                {"@Country", entity.Country},
                {"@Notes", entity.Notes},
                {"@IsActive", If(entity.IsActive, 1, 0)},
                {"@SortOrder", entity.SortOrder}
            }

            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' This soft delete only clears IsActive. The supplier's table mappings and its spiders are
        ''' left unchanged, so IsMappedToTable, GetTablesForSupplier and
        ''' SpiderRepository.GetBySupplierAndCategory still see them, while GetAll and GetForTable
        ''' leave the supplier out.
        ''' </summary>
        Public Overrides Function Delete(id As Integer) As Boolean
            Const sql As String = "UPDATE Suppliers SET IsActive = 0 WHERE Id = @Id"

            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}

            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' The statement names only the Suppliers table. Rows in SupplierTableMap or Spiders that
        ''' refer to this Id are not deleted by this code.
        ''' </summary>
        Public Overrides Function HardDelete(id As Integer) As Boolean
            Const sql As String = "DELETE FROM Suppliers WHERE Id = @Id"

            Dim params As New Dictionary(Of String, Object) From {{"@Id", id}}

            Return Context.ExecuteNonQuery(sql, params) > 0
        End Function

        ''' <summary>
        ''' Returns a new empty list on each call, never Nothing.
        ''' </summary>
        Public Overrides Function GetCategories() As List(Of String)
            ' Suppliers repository doesn't manage categories
            Return New List(Of String)()
        End Function

        ''' <summary>
        ''' Gets or creates a supplier by name. If supplier exists, returns it; otherwise creates a new one.
        ''' </summary>
        Public Function GetOrCreate(name As String, Optional shortName As String = Nothing) As Supplier
            ' The lookup goes through GetByName, so a soft-deleted supplier with the same name is
            ' returned as it is, still inactive, and no new row is created.
            Dim existing = GetByName(name)
            If existing IsNot Nothing Then
                Return existing
            End If

            ' Create new supplier
            Dim newSupplier As New Supplier() With {
                .Name = name,
                .ShortName = shortName,
                .IsActive = True
            }
            ' Only Name, ShortName and IsActive are set; the other properties keep the Supplier
            ' defaults. The Id from Insert is copied back so callers such as GetOrCreateForTable
            ' can use it at once.
            newSupplier.Id = Insert(newSupplier)
            Return newSupplier
        End Function

        ''' <summary>
        ''' Gets the default supplier (Id 1)
        ''' </summary>
        Public Function GetDefault() As Supplier
            ' Looks up Id 1 directly, so the result may be an inactive supplier, and it is Nothing
            ' when no row with Id 1 exists.
            Return GetById(1)
        End Function

        ''' <summary>
        ''' Gets suppliers mapped to a specific table
        ''' </summary>
        Public Function GetForTable(tableName As String) As List(Of Supplier)
            Dim suppliers As New List(Of Supplier)()

            Dim params As New Dictionary(Of String, Object) From {
                {"@TableName", tableName}
            }

            ' The inner join returns only active suppliers that have a map row for this table
            ' name. A table with no mappings gives an empty list.
            Using reader = Context.ExecuteReader(
                "SELECT s.* FROM Suppliers s INNER JOIN SupplierTableMap m ON s.Id = m.SupplierId WHERE m.TableName = @TableName AND s.IsActive = 1 ORDER BY s.SortOrder, s.Name",
                params)
                While reader.Read()
                    suppliers.Add(MapFromReader(reader))
                End While
            End Using

            Return suppliers
        End Function

        ''' <summary>
        ''' Maps a supplier to a table
        ''' </summary>
        Public Sub MapToTable(supplierId As Integer, tableName As String)
            ' OR IGNORE makes SQLite skip the insert instead of raising when it conflicts with a
            ' constraint on SupplierTableMap. The affected-row count is discarded, so callers
            ' cannot tell whether a row was added.
            Const sql As String = "INSERT OR IGNORE INTO SupplierTableMap (SupplierId, TableName) VALUES (@SupplierId, @TableName)"

            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@TableName", tableName}
            }

            Context.ExecuteNonQuery(sql, params)
        End Sub

        ''' <summary>
        ''' Unmaps a supplier from a table
        ''' </summary>
        Public Sub UnmapFromTable(supplierId As Integer, tableName As String)
            ' Removing a pair that does not exist affects no rows and raises nothing; the count is
            ' discarded.
            Const sql As String = "DELETE FROM SupplierTableMap WHERE SupplierId = @SupplierId AND TableName = @TableName"

            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@TableName", tableName}
            }

            Context.ExecuteNonQuery(sql, params)
        End Sub

        ''' <summary>
        ''' Checks if a supplier is mapped to a table
        ''' </summary>
        Public Function IsMappedToTable(supplierId As Integer, tableName As String) As Boolean
            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@TableName", tableName}
            }

            ' Counts map rows only and ignores the supplier's IsActive flag, so a soft-deleted
            ' supplier still reports True here even though GetForTable omits it.
            Dim count = Context.ExecuteScalar(Of Integer)(
                "SELECT COUNT(*) FROM SupplierTableMap WHERE SupplierId = @SupplierId AND TableName = @TableName",
                params)

            Return count > 0
        End Function

        ''' <summary>
        ''' Gets or creates a supplier and maps it to a table
        ''' </summary>
        Public Function GetOrCreateForTable(name As String, tableName As String, Optional shortName As String = Nothing) As Supplier
            ' GetOrCreate must run first so MapToTable receives a real Id, including one just
            ' created. The returned supplier may be an existing inactive one.
            Dim mappedSupplier = GetOrCreate(name, shortName)
            MapToTable(mappedSupplier.Id, tableName)
            Return mappedSupplier
        End Function

        ''' <summary>
        ''' Gets the table names a supplier is mapped to
        ''' </summary>
        Public Function GetTablesForSupplier(supplierId As Integer) As List(Of String)
            Dim tables As New List(Of String)()

            Dim params As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId}
            }

            ' Like IsMappedToTable, this reads only the map table, so table names are listed even
            ' for an inactive supplier, sorted by TableName.
            Using reader = Context.ExecuteReader(
                "SELECT TableName FROM SupplierTableMap WHERE SupplierId = @SupplierId ORDER BY TableName",
                params)
                While reader.Read()
                    tables.Add(reader.GetString(0))
                End While
            End Using

            Return tables
        End Function

        ''' <summary>
        ''' Columns are read by name, so the column order from SELECT * or s.* does not matter. Id
        ''' and SortOrder are read directly with GetInt32; the rest go through the inherited
        ''' helpers.
        ''' </summary>
        Private Function MapFromReader(reader As SqliteDataReader) As Supplier
            Return New Supplier() With {
                .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                .Name = GetString(reader, "Name"),
                .ShortName = GetString(reader, "ShortName"),
                .ContactName = GetString(reader, "ContactName"),
                .Email = GetString(reader, "Email"),
                .Phone = GetString(reader, "Phone"),
                .Website = GetString(reader, "Website"),
                .Address = GetString(reader, "Address"),
                .Country = GetString(reader, "Country"),
                .Notes = GetString(reader, "Notes"),
                .IsActive = GetBoolean(reader, "IsActive"),
                .SortOrder = reader.GetInt32(reader.GetOrdinal("SortOrder")),
                .CreatedDate = GetDateTime(reader, "CreatedDate"),
                .ModifiedDate = GetDateTime(reader, "ModifiedDate")
            }
        End Function

    End Class

End Namespace
