Imports System.Data
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32
Imports FenneLio.Data
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits Window

    ' ===== STATE =====

    ' Repositories

    ' ===== RECORD OPERATIONS =====

    Private Sub NewRecord_Click(sender As Object, e As RoutedEventArgs)
        ' Add new record based on current table type
        If _context Is Nothing OrElse String.IsNullOrEmpty(_currentTable) Then Return

        ' Prevent adding records to consolidated tables
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            ' Checked before any database work, so consolidated views never gain rows from this
            ' handler.
            lblStatus.Text = "Consolidated materials are read-only in this view"
            Return
        End If

        ' The selected file name becomes the new row's CategoryName. With nothing selected, the
        ' row goes into "Standard".
        Dim selectedFile As String = cboCategory.SelectedItem?.ToString()
        If selectedFile Is Nothing Then selectedFile = "Standard"
        ' VCIDSizes always uses SupplierId=1 (shared data), others use secondary supplier
        Dim supplierId As Integer = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

        Try
            ' The sort order is computed under the same supplier used for the row's table. Shared
            ' tables therefore count among their SupplierId 1 rows, so an existing maximum of 4
            ' gives 5. Where the model has a SizeIndex, it gets the same number.
            Dim nextOrder = GetNextSortOrder(_currentTable, supplierId, selectedFile)

            ' Each case fills the required columns with placeholders, such as zero sizes, "NEW"
            ' part numbers and metric units, for the user to overwrite in the grid before saving.
            Select Case _currentTable
                Case "WireTypes"
                    _wireRepo.Insert(New WireType With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .SizeIndex = nextOrder,
                        .Diameter = 0.0,
                        .Resistance = 0.0,
                        .Weight = 0.0,
                        .OuterDiameter = 0.0
                    })

                Case "VCIDSizes"
                    _vcidRepo.Insert(New VCIDSize With {
                        .SupplierId = 1,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .SizeIndex = nextOrder,
                        .Diameter = 0.0
                    })

                Case "FormerMaterials"
                    _formerRepo.Insert(New FormerMaterial With {
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .SizeIndex = nextOrder,
                        .PartNumber = "NEW",
                        .Thickness = 0.0,
                        .Density = 0.0
                    })

                Case "CollarMaterials"
                    _collarRepo.Insert(New CollarMaterial With {
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .SizeIndex = nextOrder,
                        .PartNumber = "NEW",
                        .Thickness = 0.0,
                        .Density = 0.0
                    })

                Case "ShortingMaterials"
                    ' This record is not filed under the selected category. Its name carries the
                    ' insert time instead, so an insert at 14:03:27 is named "NEW 140327". Clicks
                    ' in different seconds therefore give different names.
                    _shortingRepo.Insert(New ShortingMaterial With {
                        .Name = "NEW " & DateTime.Now.ToString("HHmmss"),
                        .Conductivity_MSm = 0.0,
                        .Density_kgm3 = 0.0,
                        .SortOrder = nextOrder,
                        .ShowInGui = True,
                        .IsActive = True
                    })

                Case "MagnetMaterials"
                    _magnetMatRepo.Insert(New MagnetMaterial With {
                        .CategoryName = selectedFile,
                        .SortOrder = nextOrder,
                        .MaterialName = "NEW",
                        .MaterialFamily = "",
                        .Br = 0.0
                    })

                Case "BackPlates"
                    _backPlateRepo.Insert(New BackPlate With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .PartNumber = "NEW",
                        .OuterDiameter = 0.0,
                        .Thickness = 0.0
                    })

                Case "FrontPlates"
                    _frontPlateRepo.Insert(New FrontPlate With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .PartNumber = "NEW",
                        .OuterDiameter = 0.0,
                        .Thickness = 0.0,
                        .InnerDiameter = 0.0
                    })

                Case "MagnetParts"
                    _magnetPartRepo.Insert(New MagnetPart With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .PartNumber = "NEW",
                        .OuterDiameter = 0.0,
                        .Thickness = 0.0,
                        .InnerDiameter = 0.0
                    })

                Case "Cones"
                    _coneRepo.Insert(New Cone With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .PartNumber = "NEW",
                        .OuterDiameter = 0.0
                    })

                Case "ConeSizes"
                    _coneSizeRepo.Insert(New ConeSize With {
                        .SupplierId = 1,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .SizeIndex = nextOrder,
                        .SizeName = "NEW",
                        .Sd = 0.0
                    })

                Case "Spiders"
                    _spiderRepo.Insert(New Spider With {
                        .SupplierId = _currentSupplierId,
                        .CategoryName = selectedFile,
                        .UnitSystem = "Metric",
                        .SortOrder = nextOrder,
                        .PartNumber = "NEW",
                        .OuterDiameter = 0.0
                    })

                Case "MagnetBHMaterials"
                    ' Magnet and steel BH rows go through the shared BH repository. Defaults such
                    ' as MuRec 1.05, InitialMu 1000 and Bsat 2.0 start these rows with nonzero
                    ' values rather than all zeros.
                    _bhRepo.InsertMagnetMaterial(New MagnetBHMaterial With {
                        .Name = "New Magnet " & DateTime.Now.ToString("HHmmss"),
                        .Category = "Ferrite",
                        .Hc_Am = 0.0,
                        .MuRec = 1.05,
                        .Br_Tesla = 0.0,
                        .BHmax_kJm3 = 0.0,
                        .Source = "",
                        .Notes = ""
                    })

                Case "SteelBHMaterials"
                    _bhRepo.InsertSteelMaterial(New SteelBHMaterial With {
                        .Name = "New Steel " & DateTime.Now.ToString("HHmmss"),
                        .Category = "Low Carbon",
                        .InitialMu = 1000.0,
                        .Bsat = 2.0,
                        .Conductivity = 0.0,
                        .Source = "",
                        .Notes = ""
                    })

                Case "LeadWireMaterials"
                    ' Lead wire rows start with an OD_mm of 1.0, fill factors of 0.35 and 0.15,
                    ' and 14 strands, so the new row already holds plausible nonzero figures.
                    _leadWireRepo.Insert(New LeadWireMaterialData With {
                        .Name = "New Lead Wire " & DateTime.Now.ToString("HHmmss"),
                        .OD_mm = 1.0,
                        .IsJacketed = False,
                        .JacketWall_mm = 0.0,
                        .ConductorFillFactor = 0.35,
                        .CoreFillFactor = 0.15,
                        .ConductorMaterial = "Copper",
                        .CoreMaterial = "Nylon",
                        .JacketMaterial = "None",
                        .StrandCount = 14,
                        .PowerRating_W = 0.0
                    })

                ' An unrecognised table inserts nothing and returns before the grid is reloaded or
                ' the unsaved flag is set.
                Case Else
                    Return
            End Select

            ' The grid is reloaded so the inserted row appears. The unsaved flag is set because
            ' the row still holds placeholder values that are meant to be edited and then saved.
            RefreshCurrentTableData()
            _hasUnsavedChanges = True
            UpdateSaveButtonState()
            lblStatus.Text = "New record added - edit values then Save & Sort"

        Catch ex As Exception
            ' Insert failures surface here. The grid is not reloaded and the unsaved flag keeps
            ' its previous value.
            MessageBox.Show($"Error adding record: {ex.Message}",
                          "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one more than the largest SortOrder among active rows of the given supplier and
    ''' category, so active orders 1, 2 and 7 give 8. With no matching rows, COALESCE turns the NULL
    ''' maximum into 0, giving 1.
    ''' </summary>
    Private Function GetNextSortOrder(tableName As String, supplierId As Integer, categoryName As String) As Integer
        Try
            ' A table name cannot be a SQL parameter, so it is written into the text. Supplier and
            ' category are bound as parameters.
            Dim sql As String = $"SELECT COALESCE(MAX(SortOrder), 0) + 1 FROM {tableName} " &
                               "WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1"
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@SupplierId", supplierId},
                {"@CategoryName", categoryName}
            }
            Return _context.ExecuteScalar(Of Integer)(sql, parameters)
        Catch
            ' Any failure of the query falls back to 1, so the caller's insert still goes ahead
            ' with a usable sort order.
            Return 1
        End Try
    End Function

    ''' <summary>Delete selected record(s) from current table</summary>
    Private Sub DeleteRecord_Click(sender As Object, e As RoutedEventArgs)
        ' The read-only check comes before the selection check, so the status message appears even
        ' when no rows are selected.
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            lblStatus.Text = "Consolidated materials are read-only in this view"
            Return
        End If

        If _context Is Nothing OrElse dataGrid.SelectedItems.Count = 0 Then Return

        Dim result = MessageBox.Show($"Delete {dataGrid.SelectedItems.Count} selected record(s)?",
                                     "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question)

        If result <> MessageBoxResult.Yes Then Return

        Try
            ' Get selected items
            Dim selectedIds As New List(Of Integer)

            ' Grid items are of a different model type for each table, so the key is read by
            ' reflection, trying "Id" and then "ID". Items with neither property are skipped and
            ' not deleted.
            For Each item In dataGrid.SelectedItems
                ' Extract ID from the item using reflection
                Dim idProp = item.GetType().GetProperty("Id")
                If idProp Is Nothing Then idProp = item.GetType().GetProperty("ID")
                If idProp IsNot Nothing Then
                    selectedIds.Add(CInt(idProp.GetValue(item)))
                End If
            Next

            ' Delete from appropriate repository (hard delete)
            For Each id In selectedIds
                ' Rows are removed permanently one at a time. An exception part-way through keeps
                ' the deletions already done, skips the remaining ids and jumps to the error
                ' message without reloading.
                Select Case _currentTable
                    Case "WireTypes"
                        _wireRepo.HardDelete(id)
                    Case "VCIDSizes"
                        _vcidRepo.HardDelete(id)
                    Case "FormerMaterials"
                        _formerRepo.HardDelete(id)
                    Case "CollarMaterials"
                        _collarRepo.HardDelete(id)
                    Case "ShortingMaterials"
                        _shortingRepo.HardDelete(id)
                    Case "MagnetMaterials"
                        _magnetMatRepo.HardDelete(id)
                    Case "BackPlates"
                        _backPlateRepo.HardDelete(id)
                    Case "FrontPlates"
                        _frontPlateRepo.HardDelete(id)
                    Case "MagnetParts"
                        _magnetPartRepo.HardDelete(id)
                    Case "Cones"
                        _coneRepo.HardDelete(id)
                    Case "ConeSizes"
                        _coneSizeRepo.HardDelete(id)
                    Case "Spiders"
                        _spiderRepo.HardDelete(id)
                    Case "MagnetBHMaterials"
                        _bhRepo.DeleteMagnetMaterial(id)
                    Case "SteelBHMaterials"
                        _bhRepo.DeleteSteelMaterial(id)
                    Case "LeadWireMaterials"
                        _leadWireRepo.HardDelete(id)
                End Select
            Next

            ' The status count is the number of ids collected. It can be lower than the number
            ' confirmed if some selected items had no id property.
            RefreshCurrentTableData()
            lblStatus.Text = $"Deleted {selectedIds.Count} record(s)"

        Catch ex As Exception
            MessageBox.Show($"Error deleting records: {ex.Message}",
                          "Delete Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>Delete ALL records in the currently selected category/filename</summary>
    Private Sub DeleteAllRecords_Click(sender As Object, e As RoutedEventArgs)
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            lblStatus.Text = "Consolidated materials are read-only in this view"
            Return
        End If

        If _context Is Nothing OrElse String.IsNullOrEmpty(_currentTable) Then Return

        ' Get the selected filename - this is the CategoryName value in the DB
        Dim selectedFileName As String = cboCategory.SelectedItem?.ToString()
        ' The selected file name is the CategoryName that every matching row is deleted by, so the
        ' action is refused without one.
        If String.IsNullOrEmpty(selectedFileName) Then
            MessageBox.Show("Please select a file name first.", "No Selection",
                          MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Count records to show in confirmation
        Dim recordCount As Integer = 0
        ' ItemsSource is an untyped enumerable, so rows are counted by walking it. This count only
        ' feeds the confirmation and status text. The DELETE itself removes every database row
        ' with this category and supplier.
        Dim itemsSource = dataGrid.ItemsSource
        If itemsSource IsNot Nothing Then
            For Each item In itemsSource
                recordCount += 1
            Next
        End If

        If recordCount = 0 Then
            MessageBox.Show("No records to delete.", "Delete All",
                          MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Confirm
        Dim result = MessageBox.Show(
            $"Delete ALL {recordCount} records in '{selectedFileName}'?" & vbCrLf & vbCrLf &
            "This cannot be undone!",
            "Confirm Delete All", MessageBoxButton.YesNo, MessageBoxImage.Warning)

        If result <> MessageBoxResult.Yes Then Return

        Try
            ' VCIDSizes and FormerMaterials always use SupplierId=1 (shared)
            Dim supplierId As Integer = If(_currentTable = "VCIDSizes" OrElse _currentTable = "FormerMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "ConeSizes" OrElse _currentTable = "MagnetMaterials", 1, _currentSupplierId)

            ' Delete by category name (hard delete)
            Dim sql As String = $"DELETE FROM {_currentTable} WHERE CategoryName = @CategoryName AND SupplierId = @SupplierId"
            ' The supplier chosen above is 1 for the listed shared tables and the current supplier
            ' for every other table. Both values are bound as parameters, while the table name is
            ' placed in the text.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"@CategoryName", selectedFileName},
                {"@SupplierId", supplierId}
            }

            _context.ExecuteNonQuery(sql, parameters)

            ' The grid is reloaded to show the now-empty category. Clearing the unsaved flag means
            ' Refresh will not prompt afterwards.
            RefreshCurrentTableData()
            _hasUnsavedChanges = False
            UpdateSaveButtonState()
            lblStatus.Text = $"Deleted all {recordCount} records from '{selectedFileName}'"

        Catch ex As Exception
            MessageBox.Show($"Error deleting records: {ex.Message}",
                          "Delete Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub SaveChanges()
        If _context Is Nothing OrElse String.IsNullOrEmpty(_currentTable) Then Return

        Try
            ' Commit any pending DataGrid edits first
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)

            ' Saving runs only after the row commit above, so a value still being typed in a cell
            ' reaches its bound item first. The flag is cleared only if saving does not throw.
            SaveCurrentTableData()
            _hasUnsavedChanges = False
            UpdateSaveButtonState()
        Catch ex As Exception
            ' On failure the unsaved flag stays set, so the save can be retried and Refresh still
            ' warns.
            MessageBox.Show($"Error saving changes: {ex.Message}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RefreshData_Click(sender As Object, e As RoutedEventArgs)
        ' The prompt appears only while the flag is set. Answering No keeps the current grid and
        ' its edits untouched.
        If _hasUnsavedChanges Then
            Dim result = MessageBox.Show("Discard unsaved changes?",
                                        "Unsaved Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If result = MessageBoxResult.No Then Return
        End If

        ' The view is reloaded, and clearing the flag afterwards means the discarded edits no
        ' longer count as pending.
        RefreshCurrentTable()
        _hasUnsavedChanges = False
        UpdateSaveButtonState()
    End Sub

    ''' <summary>Import one or more data files into the current table/category</summary>
    Private Sub ImportData_Click(sender As Object, e As RoutedEventArgs)
        If _context Is Nothing Then
            MessageBox.Show("Please open or create a database first.", "No Database",
                          MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If String.IsNullOrEmpty(_currentTable) Then
            MessageBox.Show("Please select a data type from the tree first.", "No Table Selected",
                          MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Get files to import
        Dim filter = GetImportFilterForTable(_currentTable)
        Dim friendlyName = GetTableFriendlyName(_currentTable)

        ' The file filter and dialog title depend on the current table. Several files can be
        ' chosen, and each is imported on its own.
        Dim openDialog As New OpenFileDialog With {
            .Filter = filter,
            .Multiselect = True,
            .Title = $"Import {friendlyName}"
        }

        ' ShowDialog returns a nullable Boolean. Cancelling gives False or nothing, and
        ' GetValueOrDefault turns both into an early return.
        If Not openDialog.ShowDialog().GetValueOrDefault() Then Return

        Dim totalImported As Integer = 0

        For Each filePath In openDialog.FileNames
            ' The extension is lowercased so ".CSV" and ".csv" both take the CSV path. The file
            ' name without extension becomes the CategoryName, so "Standard.csv" imports into
            ' category "Standard". Any other extension goes to the legacy importer.
            Dim ext = IO.Path.GetExtension(filePath).ToLower()
            Dim categoryName = IO.Path.GetFileNameWithoutExtension(filePath)

            ' A failing file is reported and skipped without stopping the loop, and it adds
            ' nothing to the total.
            Try
                If ext = ".csv" Then
                    totalImported += ImportCsvFile(filePath, categoryName)
                Else
                    totalImported += ImportLegacyFile(filePath, ext, categoryName)
                End If
            Catch ex As Exception
                MessageBox.Show($"Error importing {IO.Path.GetFileName(filePath)}: {ex.Message}",
                              "Import Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        Next

        ' The file count includes every file chosen, even ones that failed, while the record total
        ' counts only successful imports.
        MessageBox.Show($"Imported {totalImported} records from {openDialog.FileNames.Length} file(s).",
                       "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)

        ' Refresh the view
        RefreshCurrentTable()
    End Sub

End Class
