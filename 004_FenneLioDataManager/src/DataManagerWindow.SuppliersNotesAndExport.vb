Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits Window

    ' === Shift SizeIndex tracking ===

    Private Sub ClearSizeIndex(tableName As String, supplierId As Integer, categoryName As String)
        ' Only active rows of one supplier and file name are changed, and each gets minus its own
        ' Id. For example, rows with Ids 7 and 12 get SizeIndex -7 and -12, while inactive rows
        ' keep their index.
        Dim query As String = $"UPDATE {tableName} SET SizeIndex = -(Id) WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1"
        Dim params As New Dictionary(Of String, Object) From {
            {"@SupplierId", supplierId},
            {"@CategoryName", categoryName}
        }
        _context.ExecuteNonQuery(query, params)
    End Sub

    ''' <summary>
    ''' Either links an existing supplier found by name or inserts a new one, links it to the
    ''' current table if there is one, then reloads the supplier list and reselects it.
    ''' </summary>
    Private Sub NewSupplier_Click(sender As Object, e As RoutedEventArgs)
        Dim editor As New SupplierEditorWindow(Nothing)
        editor.Owner = Me
        If editor.ShowDialog() = True Then
            Try
                Dim newSupplier As Supplier = editor.SupplierData
                ' New suppliers start active before the name check, so the inserted row is active.
                newSupplier.IsActive = True

                ' Check if a supplier with this name already exists
                Dim existing As Supplier = _supplierRepo.GetByName(newSupplier.Name)

                ' If the name already exists, nothing is inserted and the other fields typed in
                ' the editor are dropped; only the existing Id is reused for linking and
                ' reselection.
                If existing IsNot Nothing Then
                    ' Supplier already exists - link it to this table instead of creating a duplicate
                    newSupplier.Id = existing.Id
                    ' With no table selected, the supplier is not linked to anything, and the
                    ' status text then shows an empty table name.
                    If Not String.IsNullOrEmpty(_currentTable) Then
                        _supplierRepo.MapToTable(existing.Id, _currentTable)
                    End If
                    lblStatus.Text = $"Linked existing supplier '{newSupplier.Name}' to {_currentTable}"
                Else
                    ' Insert returns the new row's Id, which the mapping and the reselection loop
                    ' below both need.
                    newSupplier.Id = _supplierRepo.Insert(newSupplier)
                    ' Auto-link the new supplier to the current table
                    If Not String.IsNullOrEmpty(_currentTable) Then
                        _supplierRepo.MapToTable(newSupplier.Id, _currentTable)
                    End If
                    lblStatus.Text = $"Created supplier: {newSupplier.Name} (for {_currentTable})"
                End If

                ' LoadSuppliers rebuilds the combo items, so the supplier is found again by Id and
                ' not by object reference.
                LoadSuppliers()

                ' If the supplier is not in the reloaded list, for example because no table was
                ' selected, the selection stays as LoadSuppliers left it.
                For i = 0 To cboSupplier.Items.Count - 1
                    Dim item As Supplier = TryCast(cboSupplier.Items(i), Supplier)
                    If item IsNot Nothing AndAlso item.Id = newSupplier.Id Then
                        cboSupplier.SelectedIndex = i
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ' Steps finished before the exception, such as an insert done before a failed
                ' mapping, stay in the database.
                MessageBox.Show($"Error creating supplier: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Edits the selected supplier's own record only; the editor starts from a fresh read by Id,
    ''' not from the combo item.
    ''' </summary>
    Private Sub EditSupplier_Click(sender As Object, e As RoutedEventArgs)
        Dim selected = TryCast(cboSupplier.SelectedItem, Supplier)
        If selected Is Nothing Then Return

        ' If the supplier no longer exists in the database, the handler returns without a message.
        Dim fullSupplier = _supplierRepo.GetById(selected.Id)
        If fullSupplier Is Nothing Then Return

        Dim editor As New SupplierEditorWindow(fullSupplier)
        editor.Owner = Me
        If editor.ShowDialog() = True Then
            Try
                _supplierRepo.Update(editor.SupplierData)
                ' The Id is kept so the same supplier can be reselected after LoadSuppliers
                ' replaces the combo items.
                Dim savedId = editor.SupplierData.Id

                LoadSuppliers()

                For i = 0 To cboSupplier.Items.Count - 1
                    Dim item As Supplier = TryCast(cboSupplier.Items(i), Supplier)
                    If item IsNot Nothing AndAlso item.Id = savedId Then
                        cboSupplier.SelectedIndex = i
                        Exit For
                    End If
                Next

                lblStatus.Text = $"Updated supplier: {editor.SupplierData.Name}"
            Catch ex As Exception
                MessageBox.Show($"Error updating supplier: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lists the suppliers not yet linked to the current table, asks for one by typed name, maps
    ''' it, then reloads and reselects it.
    ''' </summary>
    Private Sub LinkSupplier_Click(sender As Object, e As RoutedEventArgs)
        If _context Is Nothing OrElse String.IsNullOrEmpty(_currentTable) Then Return

        Dim allSuppliers = _supplierRepo.GetAll()
        Dim linkedSuppliers = _supplierRepo.GetForTable(_currentTable)
        ' A set of linked Ids makes the filter below a simple membership test over all suppliers.
        Dim linkedIds = linkedSuppliers.Select(Function(s) s.Id).ToHashSet()

        Dim availableSuppliers = allSuppliers.Where(Function(s) Not linkedIds.Contains(s.Id)).ToList()

        If availableSuppliers.Count = 0 Then
            MessageBox.Show("All existing suppliers are already linked to this part type.", "Link Supplier", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Ask the user to type one of the available supplier names
        Dim supplierNames = availableSuppliers.Select(Function(s) s.Name).ToList()
        ' The prompt is prefilled with the first available name; the InputBox returns an empty
        ' string on Cancel, which the next check treats as abandon.
        Dim selectedName = InputBox(
            $"Available suppliers not yet linked to {_currentTable}:{vbCrLf}{vbCrLf}" &
            String.Join(vbCrLf, supplierNames) & vbCrLf & vbCrLf &
            "Type the supplier name to link:", "Link Existing Supplier",
            If(supplierNames.Count > 0, supplierNames(0), ""))

        If String.IsNullOrWhiteSpace(selectedName) Then Return

        ' The typed text must equal one of the listed names; an already linked or misspelled name
        ' gets the not-found message.
        Dim selected = availableSuppliers.FirstOrDefault(Function(s) s.Name = selectedName)
        If selected Is Nothing Then
            MessageBox.Show($"Supplier '{selectedName}' not found.", "Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        _supplierRepo.MapToTable(selected.Id, _currentTable)
        LoadSuppliers()

        ' Select the newly linked supplier
        For i = 0 To cboSupplier.Items.Count - 1
            Dim item As Supplier = TryCast(cboSupplier.Items(i), Supplier)
            If item IsNot Nothing AndAlso item.Id = selected.Id Then
                cboSupplier.SelectedIndex = i
                Exit For
            End If
        Next

        lblStatus.Text = $"Linked '{selected.Name}' to {_currentTable}"
    End Sub

    ''' <summary>
    ''' Doubles as creation: with no file name selected it only adds the typed name to the dropdown,
    ''' and the database is not touched until data is entered.
    ''' </summary>
    Private Sub RenameCategory_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedCategory As String = If(cboCategory.SelectedItem?.ToString(), "")

        ' Set appropriate title based on mode
        Dim dialogTitle = If(String.IsNullOrEmpty(selectedCategory), "New File Name", "Rename File")

        Dim newName = InputBox("Enter file name:", dialogTitle, selectedCategory)
        ' Cancel, a blank entry, or an unchanged name ends the handler with no change.
        If String.IsNullOrWhiteSpace(newName) OrElse newName = selectedCategory Then Return

        ' For VCIDSizes, FormerMaterials, CollarMaterials, ConeSizes and MagnetMaterials the
        ' rename is scoped to SupplierId 1 whatever supplier is chosen. For example, with supplier
        ' 4 selected, a FormerMaterials rename still changes only rows with SupplierId 1.
        Try
            ' For FEA tables and FormerMaterials, CollarMaterials, MagnetMaterials, use SupplierId=1
            Dim supplierId As Integer = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

            ' Only update database if category exists (has been populated)
            If Not String.IsNullOrEmpty(selectedCategory) Then
                ' Rename in the parts table, then in the Categories table
                Dim query = $"UPDATE {_currentTable} SET CategoryName = @NewName WHERE CategoryName = @OldName AND SupplierId = @SupplierId AND IsActive = 1"
                Dim params As New Dictionary(Of String, Object) From {
                    {"@NewName", newName},
                    {"@OldName", selectedCategory},
                    {"@SupplierId", supplierId}
                }
                ' Only active parts rows are renamed; inactive rows with the old name keep it.
                _context.ExecuteNonQuery(query, params)

                Dim catQuery = "UPDATE Categories SET CategoryName = @NewName WHERE CategoryName = @OldName AND TableName = @TableName AND SupplierId = @SupplierId"
                Dim catParams As New Dictionary(Of String, Object) From {
                    {"@NewName", newName},
                    {"@OldName", selectedCategory},
                    {"@TableName", _currentTable},
                    {"@SupplierId", supplierId}
                }
                ' The Categories row is renamed too, so notes stored under the old name follow the
                ' new one.
                _context.ExecuteNonQuery(catQuery, catParams)

                lblStatus.Text = $"Renamed '{selectedCategory}' to '{newName}'"
            Else
                ' New file will be created when user enters data
                lblStatus.Text = $"Created new file: '{newName}'"
            End If

            ' Update dropdown - get existing list from ItemsSource
            Dim existingCategories = TryCast(cboCategory.ItemsSource, List(Of String))
            ' The dropdown's own list is changed in place; the new name is added only if absent
            ' and the list is re-sorted.
            If existingCategories IsNot Nothing Then
                ' Add new name to existing list
                If Not existingCategories.Contains(newName) Then
                    existingCategories.Add(newName)
                    existingCategories.Sort()
                End If
                ' Refresh dropdown by resetting ItemsSource
                cboCategory.ItemsSource = Nothing
                ' A plain List raises no change notifications, so the source is cleared to Nothing
                ' and reassigned to make the ComboBox re-read it.
                cboCategory.ItemsSource = existingCategories
                ' Setting the selection raises cboCategory_SelectionChanged as wired in the window
                ' markup.
                cboCategory.SelectedItem = newName
            Else
                ' Fallback - reload file list
                RefreshCurrentTable()
            End If

        Catch ex As Exception
            MessageBox.Show($"Error: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' === File Notes ===

    Private Sub EditNotes_Click(sender As Object, e As RoutedEventArgs)
        If cboCategory.SelectedItem Is Nothing Then
            MessageBox.Show("Please select a file name first.", "No Selection", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim category As String = cboCategory.SelectedItem.ToString()
        ' The same rule as in renaming applies: the five shared tables keep their notes under
        ' SupplierId 1.
        Dim supplierId As Integer = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

        ' Load existing notes
        Dim existingNotes As String = ""
        Try
            Dim query = "SELECT Notes FROM Categories WHERE CategoryName = @CategoryName AND TableName = @TableName AND SupplierId = @SupplierId"
            Dim params As New Dictionary(Of String, Object) From {
                {"@CategoryName", category},
                {"@TableName", _currentTable},
                {"@SupplierId", supplierId}
            }
            ' A missing row or a Nothing Notes value becomes empty text; any read error is
            ' swallowed, so the editor then opens empty.
            existingNotes = If(_context.ExecuteScalar(Of String)(query, params), "")
        Catch
        End Try

        Dim notesWindow As New NotesEditorWindow()
        notesWindow.Owner = Me
        notesWindow.FileName = category
        notesWindow.Notes = existingNotes

        If notesWindow.ShowDialog() = True Then
            Try
                ' Insert category row if it doesn't exist yet, then save notes
                Dim insertQuery = "INSERT OR IGNORE INTO Categories (SupplierId, TableName, CategoryName) VALUES (@SupplierId, @TableName, @CategoryName)"
                Dim insertParams As New Dictionary(Of String, Object) From {
                    {"@SupplierId", supplierId},
                    {"@TableName", _currentTable},
                    {"@CategoryName", category}
                }
                ' OR IGNORE skips the insert when it would break a constraint, so a file name with
                ' no Categories row gets one and the UPDATE below has a row to change.
                _context.ExecuteNonQuery(insertQuery, insertParams)

                Dim updateQuery = "UPDATE Categories SET Notes = @Notes WHERE CategoryName = @CategoryName AND TableName = @TableName AND SupplierId = @SupplierId"
                Dim updateParams As New Dictionary(Of String, Object) From {
                    {"@Notes", notesWindow.Notes},
                    {"@CategoryName", category},
                    {"@TableName", _currentTable},
                    {"@SupplierId", supplierId}
                }
                ' The UPDATE matches on file name, table and supplier together, so notes stay
                ' separate for each supplier and table.
                _context.ExecuteNonQuery(updateQuery, updateParams)

                lblStatus.Text = $"Notes saved for '{category}'"
            Catch ex As Exception
                MessageBox.Show($"Error saving notes: {ex.Message}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' CellEditEnding fires whether the edit is committed or cancelled, so the flag is set either
    ''' way until Save and Sort is used.
    ''' </summary>
    Private Sub DataGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        _hasUnsavedChanges = True
        UpdateSaveButtonState()
        lblStatus.Text = "Unsaved changes - click Save & Sort when done"
    End Sub

    ''' <summary>
    ''' A DataGrid normally needs one click to select a checkbox cell and another to toggle it; this
    ''' handler toggles on the first click.
    ''' </summary>
    Private Sub DataGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Walks up from the clicked element to its cell; clicks outside cells give Nothing and
        ' fall through untouched.
        Dim cell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))

        If cell IsNot Nothing AndAlso TypeOf cell.Column Is DataGridCheckBoxColumn Then
            dataGrid.CurrentCell = New DataGridCellInfo(cell)
            ' BeginEdit swaps in the editing template, so the checkbox found next is the one bound
            ' for editing.
            dataGrid.BeginEdit()

            Dim checkBox = FindVisualChild(Of CheckBox)(cell)
            If checkBox IsNot Nothing Then
                ' IsChecked is a nullable Boolean; Not of Nothing stays Nothing, so an
                ' indeterminate box is not toggled.
                checkBox.IsChecked = Not checkBox.IsChecked
                ' Committing the whole row pushes the new value through the binding into the row's
                ' item right away.
                dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            End If

            ' Marking the event handled stops the grid's own click handling, which would otherwise
            ' toggle or select a second time.
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Output is always CSV, named after the current table by default; errors from writing are
    ''' shown in a message box.
    ''' </summary>
    Private Sub ExportCurrentTable(format As String)
        If _context Is Nothing OrElse String.IsNullOrEmpty(_currentTable) Then Return

        Dim dialog As New SaveFileDialog()
        dialog.Filter = "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
        dialog.DefaultExt = ".csv"
        dialog.FileName = $"{_currentTable}.csv"

        If dialog.ShowDialog() = True Then
            Try
                ExportToCsv(dialog.FileName)
                lblStatus.Text = $"Exported to {System.IO.Path.GetFileName(dialog.FileName)}"
            Catch ex As Exception
                MessageBox.Show($"Error exporting: {ex.Message}", "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' StreamWriter creates or overwrites the file. Columns are written in the Columns collection
    ''' order, which user reordering does not change, since that only alters DisplayIndex.
    ''' </summary>
    Private Sub ExportToCsv(filePath As String)
        Dim headers As New List(Of String)
        Dim bindingPaths As New List(Of String)
        For Each column In dataGrid.Columns
            ' Header text is written without CSV escaping, and a column with no header would
            ' throw here.
            headers.Add(column.Header.ToString())
            Dim columnBinding = TryCast(column, DataGridBoundColumn)?.Binding
            If columnBinding IsNot Nothing Then
                Dim bindingPath = TryCast(columnBinding, Binding)?.Path.Path
                If bindingPath IsNot Nothing Then bindingPaths.Add(bindingPath)
            End If
        Next

        ' ItemsSource is the underlying collection, so sorting done by clicking grid headers
        ' does not change the exported row order.
        WriteCsv(filePath, headers, bindingPaths, dataGrid.ItemsSource)
    End Sub

    ''' <summary>
    ''' Yes saves through the Save and Sort handler before closing, No closes without saving, and
    ''' Cancel keeps the window open.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        If _hasUnsavedChanges Then
            Dim result = MessageBox.Show("You have unsaved changes. Save before closing?", "Unsaved Changes",
                                         MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

            If result = MessageBoxResult.Cancel Then
                e.Cancel = True
                ' Returning here skips the disposal below, so a cancelled close leaves the
                ' database context usable.
                Return
            ElseIf result = MessageBoxResult.Yes Then
                SaveAndSort_Click(Nothing, Nothing)
            End If
        End If

        _context?.Dispose()
        MyBase.OnClosing(e)
    End Sub
End Class
