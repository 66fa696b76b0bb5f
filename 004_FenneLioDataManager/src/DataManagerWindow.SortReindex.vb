Imports System.Windows
Imports System.Windows.Controls
Imports FenneLio.Data.Models

Partial Public Class DataManagerWindow
    Inherits Window

    ''' <summary>
    ''' Branch order matters: every "Cons_App_" name also starts with "Cons_", so the save-only test
    ''' must come before the read-only refusal, or those tables could never be saved. The save-only
    ''' path ends without reloading the grid or setting the status text.
    ''' </summary>
    Private Sub SortReindex_Click(sender As Object, e As RoutedEventArgs)
        ' Handle consolidated application materials - save only
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_App_") Then
            ' Passing True ends edit mode as well as committing the row, so a value still being
            ' typed in a cell reaches the bound item before the save reads the grid.
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            SaveCurrentTableData()
            _hasUnsavedChanges = False
            UpdateSaveButtonState()
            Return
        End If
        
        ' Any other consolidated table is refused outright, and nothing is committed or saved for
        ' it.
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            lblStatus.Text = "Consolidated materials are read-only in this view"
            Return
        End If
        
        ' With no context or nothing bound to the grid there is nothing to save or sort, so the
        ' handler exits silently.
        If _context Is Nothing OrElse dataGrid.ItemsSource Is Nothing Then Return
        
        ' First commit any pending edits, then save
        If _currentTable = "MagnetBHMaterials" OrElse _currentTable = "SteelBHMaterials" OrElse _currentTable = "LeadWireMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "WireConductors" OrElse _currentTable = "WireInsulation" OrElse _currentTable = "ShortingMaterials" OrElse _currentTable = "VCIDSizes" Then
            ' These tables are saved but never renumbered. Unlike the consolidated path, they are
            ' reloaded afterwards and the status is set.
            dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            SaveCurrentTableData()
            RefreshCurrentTableData()
            _hasUnsavedChanges = False
            UpdateSaveButtonState()
            lblStatus.Text = "Saved"
            Return
        End If
        
        ' Renumbering is scoped to the selected category, so without one the handler stops before
        ' committing or saving anything.
        If cboCategory.SelectedItem Is Nothing Then Return
        
        ' Commit edits and save before sorting
        dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
        ' The records below are read back through the repositories rather than from the grid, so
        ' the save must happen first for the edits to take part in the sort and for the reload at
        ' the end not to lose them.
        SaveCurrentTableData()
        
        Dim category = cboCategory.SelectedItem.ToString()
        ' If the table matches none of the cases, count stays 0 and the status still reads "Saved
        ' and sorted 0 records".
        Dim count As Integer = 0
        
        Try
            Select Case _currentTable
                Case "WireTypes"
                    ' Only the current supplier's records in this category are fetched, so each
                    ' supplier keeps its own 1-based numbering.
                    Dim records = _wireRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    ' An empty result returns before the reload at the end, so the unsaved-changes
                    ' flag and save button keep their earlier state even though the save already
                    ' ran.
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' LINQ OrderBy is a stable sort, so records with equal diameters keep the
                    ' order the repository returned them in. Diameters 0.3, 0.1, 0.2 get SizeIndex
                    ' and SortOrder 3, 1, 2 respectively.
                    records = records.OrderBy(Function(x) x.Diameter).ToList()
                    ' ClearSizeIndex runs for the same table, supplier and category before any
                    ' record receives its new index.
                    ClearSizeIndex("WireTypes", _currentSupplierId, category)
                    ' Each record is written with its own Update call, and this method undoes
                    ' nothing. If one call throws, earlier records keep their new numbers while
                    ' later ones keep the old.
                    For i = 0 To records.Count - 1
                        records(i).SizeIndex = i + 1
                        records(i).SortOrder = i + 1
                        _wireRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "VCIDSizes"
                    Dim records = _vcidRepo.GetByCategory(category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    records = records.OrderBy(Function(x) x.Diameter).ToList()
                    ClearSizeIndex("VCIDSizes", 1, category)
                    For i = 0 To records.Count - 1
                        records(i).SizeIndex = i + 1
                        records(i).SortOrder = i + 1
                        _vcidRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "FormerMaterials"
                    ' These records are fetched by category alone, and ClearSizeIndex below gets 1
                    ' in place of a supplier id.
                    Dim records = _formerRepo.GetByCategory(category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Part numbers sort as text with the default string comparer, not numerically,
                    ' so "F10" comes before "F2".
                    records = records.OrderBy(Function(x) x.PartNumber).ToList()
                    ClearSizeIndex("FormerMaterials", 1, category)
                    For i = 0 To records.Count - 1
                        records(i).SizeIndex = i + 1
                        records(i).SortOrder = i + 1
                        _formerRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "CollarMaterials"
                    Dim records = _collarRepo.GetByCategory(category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    records = records.OrderBy(Function(x) x.Thickness).ToList()
                    ClearSizeIndex("CollarMaterials", 1, category)
                    For i = 0 To records.Count - 1
                        records(i).SizeIndex = i + 1
                        records(i).SortOrder = i + 1
                        _collarRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "ConeSizes"
                    Dim records = _coneSizeRepo.GetByCategory(category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    records = records.OrderBy(Function(x) x.Sd).ToList()
                    ClearSizeIndex("ConeSizes", 1, category)
                    For i = 0 To records.Count - 1
                        records(i).SizeIndex = i + 1
                        records(i).SortOrder = i + 1
                        _coneSizeRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "MagnetMaterials"
                    Dim records = _magnetMatRepo.GetByCategory(category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Magnet materials are ordered alphabetically by name. Only SortOrder is
                    ' renumbered here; SizeIndex is neither cleared nor set.
                    records = records.OrderBy(Function(x) x.MaterialName).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _magnetMatRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "BackPlates"
                    Dim records = _backPlateRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Ties are broken key by key. GetValueOrDefault turns a missing optional
                    ' dimension into 0, so with equal outer diameter and thickness, a plate with
                    ' no PoleOD sorts before one with PoleOD 30.
                    records = records.OrderBy(Function(x) x.OuterDiameter).ThenBy(Function(x) x.Thickness).ThenBy(Function(x) x.PoleOD.GetValueOrDefault()).ThenBy(Function(x) x.VentHoleID.GetValueOrDefault()).ThenBy(Function(x) x.PoleHeight.GetValueOrDefault()).ThenBy(Function(x) x.BumpDepth.GetValueOrDefault()).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _backPlateRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "FrontPlates"
                    Dim records = _frontPlateRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Front plates order by outer diameter, then thickness, then inner diameter,
                    ' and only SortOrder is renumbered.
                    records = records.OrderBy(Function(x) x.OuterDiameter).ThenBy(Function(x) x.Thickness).ThenBy(Function(x) x.InnerDiameter).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _frontPlateRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "MagnetParts"
                    Dim records = _magnetPartRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Magnet parts use the same three keys as front plates and likewise renumber
                    ' only SortOrder.
                    records = records.OrderBy(Function(x) x.OuterDiameter).ThenBy(Function(x) x.Thickness).ThenBy(Function(x) x.InnerDiameter).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _magnetPartRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "Cones"
                    Dim records = _coneRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Missing numeric values count as 0 and a missing MaterialType as an empty
                    ' string, so incomplete cones sort ahead of complete ones that share the
                    ' earlier keys.
                    records = records.OrderBy(Function(x) x.OuterDiameter.GetValueOrDefault()).ThenBy(Function(x) x.NeckDiameter.GetValueOrDefault()).ThenBy(Function(x) x.Mass.GetValueOrDefault()).ThenBy(Function(x) If(x.MaterialType, "")).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _coneRepo.Update(records(i))
                    Next
                    count = records.Count
                    
                Case "Spiders"
                    Dim records = _spiderRepo.GetBySupplierAndCategory(_currentSupplierId, category)
                    If records.Count = 0 Then
                        lblStatus.Text = "No records to sort"
                        Return
                    End If
                    ' Spiders follow the cone pattern: missing dimensions count as 0 and a missing
                    ' material as an empty string when breaking ties.
                    records = records.OrderBy(Function(x) x.OuterDiameter.GetValueOrDefault()).ThenBy(Function(x) x.InnerDiameter.GetValueOrDefault()).ThenBy(Function(x) x.Height.GetValueOrDefault()).ThenBy(Function(x) If(x.MaterialType, "")).ToList()
                    For i = 0 To records.Count - 1
                        records(i).SortOrder = i + 1
                        _spiderRepo.Update(records(i))
                    Next
                    count = records.Count
                    
            End Select
            
            ' The reload happens only after every Update has finished, so the grid shows the new
            ' order. The unsaved flag is cleared only on this success path.
            RefreshCurrentTableData()
            _hasUnsavedChanges = False
            UpdateSaveButtonState()
            lblStatus.Text = $"Saved and sorted {count} records in '{category}'"
            
        Catch ex As Exception
            ' Only failures inside the Try reach this dialog. The commit and save above it run
            ' outside the Try, and after an error here the status text, the unsaved flag and the
            ' grid are left as they were.
            MessageBox.Show($"Error sorting: {ex.Message}", "Sort Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
