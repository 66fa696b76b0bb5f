Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits Window

    ' =========================================================================
    ' Field declarations
    ' =========================================================================

    ' Repository instances

    ' Controls

    ' =========================================================================
    ' Supplier / Category selection
    ' =========================================================================


    Private Sub Supplier_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Both the selection and the context must exist. A selection change that arrives before
        ' _context is assigned is ignored.
        If cboSupplier.SelectedItem IsNot Nothing AndAlso _context IsNot Nothing Then
            Dim selected = TryCast(cboSupplier.SelectedItem, Supplier)
            If selected IsNot Nothing Then
                If _hasUnsavedChanges Then
                    If MessageBox.Show("You have unsaved changes. Do you want to save them first?", "Unsaved Changes", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                        SaveAndSort_Click(Nothing, Nothing)
                    Else
                        _hasUnsavedChanges = False
                        UpdateSaveButtonState()
                    End If
                End If
                _currentSupplierId = selected.Id
                ' A new supplier can have a different set of categories, so the category list is
                ' rebuilt, which also reloads the grid.
                LoadCategoriesForCurrentTable()
            End If
        End If
    End Sub

    Private Sub Category_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Set while LoadCategoriesForCurrentTable fills the combo and during the Cancel revert
        ' below. This stops those changes from prompting again or reloading twice.
        If _suppressCategoryChange Then Return
        If cboCategory.SelectedItem IsNot Nothing AndAlso _context IsNot Nothing Then
            ' Check for unsaved changes before switching category
            If _hasUnsavedChanges Then
                Dim result = MessageBox.Show("You have unsaved changes. Do you want to save them first?", "Unsaved Changes", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                Select Case result
                    Case MessageBoxResult.Yes
                        ' Yes runs the save handler with no sender or event args, and the switch
                        ' then goes ahead to the newly selected category.
                        SaveAndSort_Click(Nothing, Nothing)
                    Case MessageBoxResult.Cancel
                        ' Setting SelectedItem raises SelectionChanged again. The flag makes that
                        ' nested call return at once, and Finally makes sure it is cleared even if
                        ' the assignment throws.
                        _suppressCategoryChange = True
                        Try
                            cboCategory.SelectedItem = _lastCategoryValue
                        Finally
                            _suppressCategoryChange = False
                        End Try
                        Return
                    Case MessageBoxResult.No
                        ' No discards the edits: the flag is cleared and the save button state is
                        ' refreshed before the new category is loaded over the grid.
                        _hasUnsavedChanges = False
                        UpdateSaveButtonState()
                End Select
            End If
            ' Records the category now being shown, so that a later Cancel can return to it.
            _lastCategoryValue = If(cboCategory.SelectedItem?.ToString(), "")
            RefreshCurrentTableData()
            UpdateIncludeCheckbox()
        End If
    End Sub

    Private Sub RefreshCurrentTableData()
        ' The order of the checks matters. Cons_App_ tables come first, then the tables that are
        ' not filtered by category, and only after those is a selected category required.
        If String.IsNullOrEmpty(_currentTable) Then Return

        ' Handle dynamic Cons_App_ tables
        If _currentTable.StartsWith("Cons_App_") Then
            ' The part after the prefix is the application type. For example, "Cons_App_X" has the
            ' 9-character prefix removed and gives "X".
            Dim appType = _currentTable.Substring("Cons_App_".Length)
            LoadAppMaterialsEditable(appType)
            Return
        End If

        ' Handle non-category-based tables
        If _currentTable = "MagnetBHMaterials" Then
            ' These tables ignore both the category and the supplier, so the whole table is loaded
            ' whatever cboCategory shows.
            Dim data = _bhRepo.GetAllMagnetMaterials()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "SteelBHMaterials" Then
            Dim data = _bhRepo.GetAllSteelMaterials()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "LeadWireMaterials" Then
            Dim data = _leadWireRepo.GetAll()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "CollarMaterials" Then
            Dim data = _collarRepo.GetAll()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "WireConductors" Then
            Dim data = _wireConductorRepo.GetAllForEditor()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "WireInsulation" Then
            Dim data = _wireConductorRepo.GetAllInsulationForEditor()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "ShortingMaterials" Then
            Dim data = _shortingRepo.GetAll()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        If _currentTable = "VCIDSizes" Then
            Dim data = _vcidRepo.GetAll()
            dataGrid.ItemsSource = data
            lblRecordCount.Text = $"({data.Count} records)"
            Return
        End If

        ' Every table from here on is filtered by category. With no category selected the grid
        ' keeps what it had; LoadCategoriesForCurrentTable clears it first when the list is empty.
        If cboCategory.SelectedItem Is Nothing Then Return
        Dim categoryName = cboCategory.SelectedItem.ToString()

        ' WireTypes, BackPlates, FrontPlates, MagnetParts, Cones and Spiders are filtered by both
        ' supplier and category. The other cases filter by category alone and count their rows
        ' through UpdateRecordCount.
        Select Case _currentTable
            Case "WireTypes"
                Dim data = _wireRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
            Case "VCIDSizes"
                dataGrid.ItemsSource = _vcidRepo.GetByCategory(categoryName)
                UpdateRecordCount()
            Case "MagnetMaterials"
                dataGrid.ItemsSource = _magnetMatRepo.GetByCategory(categoryName)
                UpdateRecordCount()
            Case "FormerMaterials"
                dataGrid.ItemsSource = _formerRepo.GetByCategory(categoryName)
                UpdateRecordCount()
            Case "CollarMaterials"
                dataGrid.ItemsSource = _collarRepo.GetByCategory(categoryName)
                UpdateRecordCount()
            Case "BackPlates"
                Dim data = _backPlateRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
            Case "FrontPlates"
                Dim data = _frontPlateRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
            Case "MagnetParts"
                Dim data = _magnetPartRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
            Case "Cones"
                Dim data = _coneRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
            Case "ConeSizes"
                dataGrid.ItemsSource = _coneSizeRepo.GetByCategory(categoryName)
                UpdateRecordCount()
            Case "Spiders"
                Dim data = _spiderRepo.GetBySupplierAndCategory(_currentSupplierId, categoryName)
                dataGrid.ItemsSource = data
                lblRecordCount.Text = $"({data.Count} records)"
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds cboCategory for the current table and supplier, selects the first entry, and then
    ''' does one explicit refresh of the grid and the checkboxes.
    ''' </summary>
    Private Sub LoadCategoriesForCurrentTable()
        If String.IsNullOrEmpty(_currentTable) Then Return

        ' Keeps the ItemsSource and SelectedIndex changes below from going through
        ' Category_SelectionChanged, so no unsaved-changes prompt appears and the data loads only
        ' once, at the end.
        _suppressCategoryChange = True

        ' Get distinct categories for this table (filtered by supplier)
        Dim categories As New List(Of String)
        Select Case _currentTable
            Case "WireTypes"
                categories.AddRange(_wireRepo.GetCategoriesForSupplier(_currentSupplierId))
            Case "VCIDSizes"
                categories.AddRange(_vcidRepo.GetCategories())
            Case "MagnetMaterials"
                categories.AddRange(_magnetMatRepo.GetCategories())
            Case "FormerMaterials"
                categories.AddRange(_formerRepo.GetCategories())
            Case "CollarMaterials"
                categories.AddRange(_collarRepo.GetCategories())
            Case "BackPlates"
                categories.AddRange(_backPlateRepo.GetCategoriesForSupplier(_currentSupplierId))
            Case "FrontPlates"
                categories.AddRange(_frontPlateRepo.GetCategoriesForSupplier(_currentSupplierId))
            Case "MagnetParts"
                categories.AddRange(_magnetPartRepo.GetCategoriesForSupplier(_currentSupplierId))
            Case "Cones"
                categories.AddRange(_coneRepo.GetCategoriesForSupplier(_currentSupplierId))
            Case "ConeSizes"
                categories.AddRange(_coneSizeRepo.GetCategories())
            Case "Spiders"
                categories.AddRange(_spiderRepo.GetCategoriesForSupplier(_currentSupplierId))
        End Select

        ' A table with no case below gets an empty list, and the grid is then cleared.
        cboCategory.ItemsSource = categories

        ' Set default selection to first item
        If categories.Count > 0 Then
            cboCategory.SelectedIndex = 0
            _lastCategoryValue = categories(0)
        Else
            ' With no categories the grid is cleared here. The refresh that follows still loads
            ' the tables that do not use categories, while the category-based ones return early
            ' and stay empty.
            dataGrid.ItemsSource = Nothing
            lblRecordCount.Text = "(0 records)"
        End If

        ' The flag is cleared before the explicit refresh, so any later selection by the user goes
        ' through the normal handler again.
        _suppressCategoryChange = False

        ' Refresh data for the newly selected category
        RefreshCurrentTableData()

        ' Update Include checkbox visibility and state
        UpdateIncludeCheckbox()
    End Sub

    ''' <summary>
    ''' Counts the grid's rows for sources given without a count. A null source shows an empty label
    ''' instead of "(0 records)".
    ''' </summary>
    Private Sub UpdateRecordCount()
        If dataGrid.ItemsSource Is Nothing Then
            lblRecordCount.Text = ""
            Return
        End If
        Dim count As Integer = 0
        ' ItemsSource is a plain IEnumerable with no Count property, so the items are enumerated
        ' one at a time.
        For Each item In dataGrid.ItemsSource
            count += 1
        Next
        lblRecordCount.Text = $"({count} records)"
    End Sub

    ''' <summary>
    ''' Chooses which of the two category checkboxes to show and loads its stored value: Include for
    ''' WireTypes, Default for the other tables, and neither for Cons_ tables or when no category is
    ''' selected.
    ''' </summary>
    Private Sub UpdateIncludeCheckbox()
        ' Hide checkboxes for Cons_ tables (include doesn't apply)
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            chkIncludeInProgram.Visibility = Visibility.Collapsed
            chkDefault.Visibility = Visibility.Collapsed
            Return
        End If

        ' Hide both checkboxes if no category is selected
        If _context Is Nothing OrElse cboCategory.SelectedItem Is Nothing Then
            ' Unchecking both boxes before hiding them means a stale tick is not shown the next
            ' time a box becomes visible.
            chkIncludeInProgram.IsChecked = False
            chkDefault.IsChecked = False
            chkIncludeInProgram.Visibility = Visibility.Collapsed
            chkDefault.Visibility = Visibility.Collapsed
            Return
        End If

        ' The shared tables are VCIDSizes, FormerMaterials, CollarMaterials, ConeSizes and
        ' MagnetMaterials. For these the lookup uses supplier 1 whatever supplier is selected. For
        ' example, with supplier 3 selected, ConeSizes is looked up under 1 but Cones under 3.
        Dim categoryName = cboCategory.SelectedItem.ToString()
        ' Shared tables always use supplier_id=1 for category lookups
        Dim lookupSupplierId = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

        ' Toggle between Include in FenneLio (WireTypes) and Default (other tables)
        If _currentTable = "WireTypes" Then
            chkIncludeInProgram.Visibility = Visibility.Visible
            chkDefault.Visibility = Visibility.Collapsed
            ' A category with no row in Categories reads as unchecked, because the getter returns
            ' False when nothing is found.
            chkIncludeInProgram.IsChecked = GetCategoryIncludeInProgram(_currentTable, lookupSupplierId, categoryName)
        Else
            chkIncludeInProgram.Visibility = Visibility.Collapsed
            chkDefault.Visibility = Visibility.Visible
            chkDefault.IsChecked = GetCategoryIsDefault(_currentTable, lookupSupplierId, categoryName)
        End If
    End Sub

    ''' <summary>
    ''' Stores the include flag for the selected WireTypes category in two places: the Categories
    ''' row, and the wire type rows through the repository.
    ''' </summary>
    Private Sub IncludeInProgram_Changed(sender As Object, e As RoutedEventArgs)
        If _context Is Nothing OrElse cboCategory.SelectedItem Is Nothing Then Return
        ' The include flag is written only for WireTypes. Because WireTypes is not a shared table,
        ' _currentSupplierId here matches the supplier that UpdateIncludeCheckbox used to read the
        ' flag.
        If _currentTable <> "WireTypes" Then Return

        Dim isChecked = chkIncludeInProgram.IsChecked
        Dim categoryName = cboCategory.SelectedItem.ToString()

        ' Save to Categories table
        SetCategoryIncludeInProgram(_currentTable, _currentSupplierId, categoryName, isChecked.Value)

        ' Also update the WireTypes table for FenneLio program filtering
        _wireRepo.SetIncludeInProgram(_currentSupplierId, categoryName, isChecked.Value)

        ' The status text is built from the checkbox value and does not depend on whether either
        ' write succeeded.
        lblStatus.Text = If(isChecked.Value, $"'{categoryName}' will appear in FenneLio Wire Type combo", $"'{categoryName}' removed from FenneLio Wire Type combo")
    End Sub

    ''' <summary>
    ''' Marks or unmarks the selected category as the default for the current table and its lookup
    ''' supplier.
    ''' </summary>
    Private Sub Default_Changed(sender As Object, e As RoutedEventArgs)
        If _context Is Nothing OrElse cboCategory.SelectedItem Is Nothing Then Return
        If _currentTable = "WireTypes" Then Return

        Dim isChecked = chkDefault.IsChecked
        Dim categoryName = cboCategory.SelectedItem.ToString()
        ' This must use the same supplier rule as UpdateIncludeCheckbox, or the flag would be
        ' written to a different row from the one that is read back.
        Dim lookupSupplierId = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

        ' If setting as default, clear any existing default for this table
        If isChecked.GetValueOrDefault() Then
            ' Clearing comes before setting, so at most one category per table and supplier ends
            ' up with IsDefault = 1. In the reverse order the new default would be wiped out.
            ' Unchecking skips this step and resets only the selected row.
            ClearDefaultForTable(_currentTable, lookupSupplierId)
        End If

        SetCategoryIsDefault(_currentTable, lookupSupplierId, categoryName, isChecked.Value)
        lblStatus.Text = If(isChecked.Value, $"'{categoryName}' is now the default for {GetTableFriendlyName(_currentTable)}", $"'{categoryName}' is no longer the default")
    End Sub

    ' =========================================================================
    ' Category helper methods
    ' =========================================================================

    Private Function GetCategoryIncludeInProgram(tableName As String, supplierId As Integer, categoryName As String) As Boolean
        ' Any failure, such as a missing table or a query error, is swallowed, and the method
        ' falls through to return False.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@TableName", tableName},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            ' The table, supplier and category are passed as parameters, not joined into the SQL
            ' text.
            Using reader As SqliteDataReader = _context.ExecuteReader("SELECT IncludeInProgram FROM Categories WHERE TableName = @TableName AND SupplierId = @SupplierId AND CategoryName = @CategoryName", parameters)
                If reader.Read() Then
                    ' Only a stored 1 counts as included; 0 or any other integer reads as False.
                    Return reader.GetInt32(0) = 1
                End If
            End Using
        Catch
        End Try
        ' Reached when no row matches or when the query failed, so a category with no row reads as
        ' not included.
        Return False
    End Function

    ''' <summary>
    ''' Same lookup as GetCategoryIncludeInProgram but reads IsDefault: only a stored 1 is True, and
    ''' a missing row or an error gives False.
    ''' </summary>
    Private Function GetCategoryIsDefault(tableName As String, supplierId As Integer, categoryName As String) As Boolean
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@TableName", tableName},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            Using reader As SqliteDataReader = _context.ExecuteReader("SELECT IsDefault FROM Categories WHERE TableName = @TableName AND SupplierId = @SupplierId AND CategoryName = @CategoryName", parameters)
                If reader.Read() Then
                    Return reader.GetInt32(0) = 1
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Upserts the IncludeInProgram flag for one category, creating its Categories row if there is
    ''' none yet.
    ''' </summary>
    Private Sub SetCategoryIncludeInProgram(tableName As String, supplierId As Integer, categoryName As String, include As Boolean)
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@TableName", tableName},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName},
                {"@Include", If(include, 1, 0)}
            }
            ' SQLite's ON CONFLICT target needs a unique index on (SupplierId, TableName,
            ' CategoryName). A new row gets only this flag, and IsDefault takes the column's
            ' default. Any error is swallowed.
            _context.ExecuteNonQuery("INSERT INTO Categories (SupplierId, TableName, CategoryName, IncludeInProgram) VALUES (@SupplierId, @TableName, @CategoryName, @Include) ON CONFLICT(SupplierId, TableName, CategoryName) DO UPDATE SET IncludeInProgram = @Include", parameters)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Upserts the IsDefault flag for one category, creating its row if needed. Other categories
    ''' are left as they are; Default_Changed calls ClearDefaultForTable first.
    ''' </summary>
    Private Sub SetCategoryIsDefault(tableName As String, supplierId As Integer, categoryName As String, isDefault As Boolean)
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@TableName", tableName},
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName},
                {"@IsDefault", If(isDefault, 1, 0)}
            }
            ' A newly inserted row sets only IsDefault; IncludeInProgram takes the column's
            ' default.
            _context.ExecuteNonQuery("INSERT INTO Categories (SupplierId, TableName, CategoryName, IsDefault) VALUES (@SupplierId, @TableName, @CategoryName, @IsDefault) ON CONFLICT(SupplierId, TableName, CategoryName) DO UPDATE SET IsDefault = @IsDefault", parameters)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resets IsDefault to 0 for every category of one table and supplier. It is called just before
    ''' a new default is set.
    ''' </summary>
    Private Sub ClearDefaultForTable(tableName As String, supplierId As Integer)
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@TableName", tableName},
                {"@SupplierId", supplierId}
            }
            ' This covers all rows for the table and supplier, including the category about to be
            ' marked, which SetCategoryIsDefault then sets back to 1.
            _context.ExecuteNonQuery("UPDATE Categories SET IsDefault = 0 WHERE TableName = @TableName AND SupplierId = @SupplierId", parameters)
        Catch
        End Try
    End Sub

End Class
