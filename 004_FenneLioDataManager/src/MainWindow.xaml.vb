Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports FenneLio.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits Window

    ''' <summary>
    ''' Special loader for Steel B-H Materials library
    ''' </summary>
    Private Sub LoadSteelBHMaterials()
        ' Hide irrelevant controls
        cboSupplier.Visibility = Visibility.Collapsed
        ' Hiding the category box does not block saving this table, because UpdateSaveButtonState
        ' enables the button for SteelBHMaterials whether or not a category is selected.
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed

        ' Disable column sorting on the initial DataGrid - sort happens only in Sort & Reindex
        dataGrid.CanUserSortColumns = False

        ' Setup columns for steel materials
        dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })
        ' The ID column is hidden and read-only, so users cannot change the key.
        ' OpenCurvePointsEditor takes the ID from the selected row object, not from this column.
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "ID", .Binding = New Binding("ID"), .Width = 40, .IsReadOnly = True, .Visibility = Visibility.Collapsed})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Name", .Binding = New Binding("Name"), .Width = 160})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Category", .Binding = New Binding("Category"), .Width = 120})
        ' The StringFormat values change only how numbers are shown. For example, F0 shows 1234.6
        ' as 1235, while the bound property keeps 1234.6 until the cell is edited.
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Initial µ", .Binding = New Binding("InitialMu") With {.StringFormat = "F0"}, .Width = 70})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Bsat (T)", .Binding = New Binding("Bsat") With {.StringFormat = "F4"}, .Width = 70})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Conductivity", .Binding = New Binding("Conductivity") With {.StringFormat = "F2"}, .Width = 90})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "k (W/mK)", .Binding = New Binding("ThermalConductivity_WmK") With {.StringFormat = "F2"}, .Width = 70})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "cp (J/kgK)", .Binding = New Binding("SpecificHeat_JkgK") With {.StringFormat = "F0"}, .Width = 75})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "ρ (kg/m³)", .Binding = New Binding("Density_kgm3") With {.StringFormat = "F0"}, .Width = 70})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "CTE (ppm/°C)", .Binding = New Binding("ThermalExpansion_ppm") With {.StringFormat = "F1"}, .Width = 85})
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Max Op °C", .Binding = New Binding("MaxOperatingTemp_C") With {.StringFormat = "F0"}, .Width = 75})
        ' The star width lets Notes take whatever width the fixed-width columns leave over.
        dataGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Notes", .Binding = New Binding("Notes"), .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})

        ' Add curve points edit button
        AddCurvePointsButton("SteelBHMaterials")

        ' The grid is bound directly to the list the repository returns. SaveCurrentTableData
        ' later writes back every item of this same list.
        Dim steelMaterials = _bhRepo.GetAllSteelMaterials()
        dataGrid.ItemsSource = steelMaterials
        ' The count is read from the list just bound, so it shows the rows loaded, not the rows
        ' visible after any filtering.
        lblRecordCount.Text = $"({steelMaterials.Count} records)"
    End Sub

    ''' <summary>
    ''' Add a "Edit Curve Points" button to the toolbar for BH materials
    ''' </summary>
    Private Sub AddCurvePointsButton(tableType As String)
        ' Any exception is swallowed so the table still loads, just without the curve button.
        Try
            ' Find the save/sort button's parent stack panel
            Dim btnSaveSort As Object = FindName("btnSaveSort")
            ' If btnSaveSort is not found, the null-conditional skips reading Parent, stackPanel
            ' ends up Nothing, and no button is added.
            Dim stackPanel = TryCast(btnSaveSort?.Parent, StackPanel)
            If stackPanel Is Nothing Then Return

            ' Remove any existing curve points button
            Dim existingBtn = stackPanel.Children.OfType(Of Button)().FirstOrDefault(Function(b) b.Tag?.ToString() = "CurvePointsBtn")
            ' Finding the old button by its Tag keeps at most one curve button in the panel.
            ' Without this, each reload of a BH table would insert another one.
            If existingBtn IsNot Nothing Then stackPanel.Children.Remove(existingBtn)

            ' Create new button with styling matching the app's toolbar buttons
            Dim curveBtn As New Button() With {
            .Content = "📈 Edit Curve Points",
            .Tag = "CurvePointsBtn",
            .Padding = New Thickness(8, 4, 8, 4),
            .Margin = New Thickness(10, 0, 2, 0),
            .ToolTip = "Edit B-H curve data points for selected material"
        }
            ' The lambda captures tableType, so the button opens the editor for the table it was
            ' created for.
            AddHandler curveBtn.Click, Sub(s, ev) OpenCurvePointsEditor(tableType)
            ' Inserting at index 0 places the button before every other child of the panel,
            ' including the save button.
            stackPanel.Children.Insert(0, curveBtn)
        Catch ex As Exception
            ' Silently fail if the button's panel can't be found
        End Try
    End Sub

    ''' <summary>
    ''' Opens the BH Curve Editor for the currently selected material
    ''' </summary>
    Private Sub OpenCurvePointsEditor(tableType As String)
        ' These defaults never reach the editor, because both branches below either overwrite them
        ' or return.
        Dim materialId As Integer = 0
        Dim materialName As String = ""

        ' Only the exact name MagnetBHMaterials takes this branch. Every other tableType, such as
        ' SteelBHMaterials, is treated as a steel material.
        If tableType = "MagnetBHMaterials" Then
            Dim mat = TryCast(dataGrid.SelectedItem, MagnetBHMaterial)
            If mat Is Nothing Then
                MessageBox.Show("Select a material first.", "No Selection", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            materialId = mat.ID
            materialName = mat.Name
        Else
            ' TryCast gives Nothing when no row is selected or when the selected item is not a
            ' SteelBHMaterial. In either case the user gets a message and no editor opens.
            Dim mat = TryCast(dataGrid.SelectedItem, SteelBHMaterial)
            If mat Is Nothing Then
                MessageBox.Show("Select a material first.", "No Selection", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            materialId = mat.ID
            materialName = mat.Name
        End If

        ' The editor gets the same _bhRepo instance this window uses. Setting Owner ties the
        ' dialog to this window.
        Dim editorWindow As New BHCurveEditorWindow(materialId, materialName, tableType, _bhRepo) With {
            .Owner = Me
        }
        ' ShowDialog blocks until the editor closes. Nothing in this method reloads the grid
        ' afterwards.
        editorWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Refreshes the current table data grid
    ''' </summary>
    Private Sub RefreshCurrentTable()
        ' A Nothing or empty _currentTable means no table is loaded, so there is nothing to
        ' reload.
        If Not String.IsNullOrEmpty(_currentTable) Then
            LoadTableData(_currentTable)
        End If
    End Sub

    ''' <summary>
    ''' Saves the current table data from the DataGrid
    ''' </summary>
    Private Sub SaveCurrentTableData()
        ' Handle consolidated materials read-only view - still allow saving ShowInGui
        If _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_App_") Then
            ' Save ShowInGui changes for consolidated materials
            SaveAppMaterialsShowInGui()
            ' Returning here skips the ItemsSource check, the clearing of _hasUnsavedChanges and
            ' the status message further down.
            Return
        ElseIf _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_") Then
            lblStatus.Text = "Consolidated materials are read-only in this view"
            Return
        End If

        ' With no bound items, the method returns before clearing the unsaved flag or changing the
        ' status text.
        If dataGrid.ItemsSource Is Nothing Then Return

        ' saved counts rows sent to a repository, not rows that changed. Every row in the grid is
        ' written on each save.
        Dim saved As Integer = 0

        ' A table name that matches no case saves nothing, yet still clears the unsaved flag and
        ' reports "Saved 0 record(s)".
        Select Case _currentTable
            Case "WireTypes"
                ' For Each with an As type converts each item to that type, so an item of another
                ' type in the grid would raise InvalidCastException and stop the save partway
                ' through.
                For Each item As WireType In dataGrid.ItemsSource
                    _wireRepo.Update(item)
                    saved += 1
                Next
            Case "VCIDSizes"
                For Each item As VCIDSize In dataGrid.ItemsSource
                    _vcidRepo.Update(item)
                    saved += 1
                Next
            Case "FormerMaterials"
                For Each item As FormerMaterial In dataGrid.ItemsSource
                    _formerRepo.Update(item)
                    saved += 1
                Next
            Case "CollarMaterials"
                For Each item As CollarMaterial In dataGrid.ItemsSource
                    _collarRepo.Update(item)
                    saved += 1
                Next
            Case "WireConductors"
                ' For conductor and insulation rows, only ShowInGui is written, keyed by Name.
                ' Other values edited in these rows are not saved here.
                For Each item As WireConductorEditRow In dataGrid.ItemsSource
                    _wireConductorRepo.SetShowInGui(item.Name, item.ShowInGui)
                    saved += 1
                Next
            Case "WireInsulation"
                For Each item As WireInsulationEditRow In dataGrid.ItemsSource
                    _wireConductorRepo.SetInsulationShowInGui(item.Name, item.ShowInGui)
                    saved += 1
                Next
            Case "ShortingMaterials"
                For Each item As ShortingMaterial In dataGrid.ItemsSource
                    _shortingRepo.Update(item)
                    saved += 1
                Next
            Case "MagnetMaterials"
                For Each item As MagnetMaterial In dataGrid.ItemsSource
                    _magnetMatRepo.Update(item)
                    saved += 1
                Next
            Case "BackPlates"
                For Each item As BackPlate In dataGrid.ItemsSource
                    _backPlateRepo.Update(item)
                    saved += 1
                Next
            Case "FrontPlates"
                For Each item As FrontPlate In dataGrid.ItemsSource
                    _frontPlateRepo.Update(item)
                    saved += 1
                Next
            Case "MagnetParts"
                For Each item As MagnetPart In dataGrid.ItemsSource
                    _magnetPartRepo.Update(item)
                    saved += 1
                Next
            Case "Cones"
                For Each item As Cone In dataGrid.ItemsSource
                    _coneRepo.Update(item)
                    saved += 1
                Next
            Case "ConeSizes"
                For Each item As ConeSize In dataGrid.ItemsSource
                    _coneSizeRepo.Update(item)
                    saved += 1
                Next
            Case "Spiders"
                For Each item As Spider In dataGrid.ItemsSource
                    _spiderRepo.Update(item)
                    saved += 1
                Next
            ' Magnet and steel B-H rows are saved through the shared _bhRepo, which also backs the
            ' curve-point editor.
            Case "MagnetBHMaterials"
                For Each item As MagnetBHMaterial In dataGrid.ItemsSource
                    _bhRepo.UpdateMagnetMaterial(item)
                    saved += 1
                Next
            Case "SteelBHMaterials"
                For Each item As SteelBHMaterial In dataGrid.ItemsSource
                    _bhRepo.UpdateSteelMaterial(item)
                    saved += 1
                Next
            Case "LeadWireMaterials"
                For Each item As LeadWireMaterialData In dataGrid.ItemsSource
                    _leadWireRepo.Update(item)
                    saved += 1
                Next
        End Select

        ' Mark as saved
        _hasUnsavedChanges = False
        ' The flag is cleared first, then the button's enabled state is recalculated.
        UpdateSaveButtonState()

        ' For example, a grid of 12 rows shows "Saved 12 record(s)".
        lblStatus.Text = $"Saved {saved} record(s)"
    End Sub

    ''' <summary>
    ''' Saves and sorts the data, reindexing the ID field
    ''' </summary>
    Private Sub SaveAndSort_Click(sender As Object, e As RoutedEventArgs)
        ' Saves, sorts, and reindexes
        SortReindex_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Enables the save/sort button only when a context exists, a table is loaded, and that table
    ''' is either exempt from the category rule or a category is selected.
    ''' </summary>
    Private Sub UpdateSaveButtonState()
        ' Returns without changes when the button is not available.
        If btnSaveSort Is Nothing Then Return

        ' The tables SortReindex_Click saves without a category enable the button without a
        ' category selection; their loaders hide the category box, so it could not be selected anyway.
        Dim isSteelMagnet = (_currentTable = "MagnetBHMaterials" OrElse _currentTable = "SteelBHMaterials" OrElse _currentTable = "LeadWireMaterials" OrElse _currentTable = "CollarMaterials" OrElse _currentTable = "WireConductors" OrElse _currentTable = "WireInsulation" OrElse _currentTable = "ShortingMaterials" OrElse _currentTable = "VCIDSizes")
        ' Only the Cons_App_ prefix counts here. For example, Cons_App_X is enabled with just a
        ' context, while any other Cons_ table still needs a selected category.
        Dim isConsolidated = _currentTable IsNot Nothing AndAlso _currentTable.StartsWith("Cons_App_")

        ' Enable button if connected and for a table saved without a category OR consolidated OR if a category is selected
        btnSaveSort.IsEnabled = _context IsNot Nothing AndAlso
                              Not String.IsNullOrEmpty(_currentTable) AndAlso
                              (isSteelMagnet OrElse isConsolidated OrElse cboCategory.SelectedItem IsNot Nothing)
    End Sub

End Class
