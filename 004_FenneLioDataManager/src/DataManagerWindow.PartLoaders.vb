Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits System.Windows.Window

#Region "Fields"

#End Region

#Region "Load - Front Plates"

    ''' <summary>
    ''' Each loader adds its columns without clearing the existing ones, then fills the category
    ''' picker for its part type.
    ''' </summary>
    Private Sub LoadFrontPlates()
        ' PropertyChanged writes each checkbox tick to ShowInGui as soon as it changes, instead of
        ' waiting for the cell edit to be committed.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
        .Header = "Show",
        .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
        .Width = 45
    })

        ' SortOrder is shown read-only, so the position cannot be edited from this grid.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Index",
        .Binding = New Binding("SortOrder"),
        .Width = 50,
        .IsReadOnly = True
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Part Number",
        .Binding = New Binding("PartNumber"),
        .Width = 120
    })

        ' F2 shows two decimals, so 0.5 displays as "0.50".
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "OD",
        .Binding = New Binding("OuterDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        ' Front plate thickness uses three decimals (0.5 shows as "0.500"), one more than the
        ' magnet part thickness column.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Thickness",
        .Binding = New Binding("Thickness") With {.StringFormat = "F3"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "ID",
        .Binding = New Binding("InnerDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Unit",
        .Binding = New Binding("UnitSystem"),
        .Width = 55
    })

        ' The star width makes Notes take whatever width the fixed columns leave.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Notes",
        .Binding = New Binding("Notes"),
        .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
    })

        ' Populate category combo
        Dim categories = _frontPlateRepo.GetCategoriesForSupplier(_currentSupplierId)
        ' The list is fetched for _currentSupplierId only, so each supplier sees its own front
        ' plate categories.
        cboCategory.ItemsSource = categories
        ' The first category is preselected only when one exists, so an empty list leaves nothing
        ' selected.
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

#End Region

#Region "Load - Magnet Parts"

    ''' <summary>
    ''' Builds the same column layout as the front plates grid, except that Thickness is shown with
    ''' two decimals instead of three.
    ''' </summary>
    Private Sub LoadMagnetParts()
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
        .Header = "Show",
        .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
        .Width = 45
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Index",
        .Binding = New Binding("SortOrder"),
        .Width = 50,
        .IsReadOnly = True
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Part Number",
        .Binding = New Binding("PartNumber"),
        .Width = 120
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "OD",
        .Binding = New Binding("OuterDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        ' F2 here, so 0.5 shows as "0.50" rather than the "0.500" of the front plates grid.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Thickness",
        .Binding = New Binding("Thickness") With {.StringFormat = "F2"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "ID",
        .Binding = New Binding("InnerDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Unit",
        .Binding = New Binding("UnitSystem"),
        .Width = 55
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Notes",
        .Binding = New Binding("Notes"),
        .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
    })

        ' Populate category combo
        Dim categories = _magnetPartRepo.GetCategoriesForSupplier(_currentSupplierId)
        cboCategory.ItemsSource = categories
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

#End Region

#Region "Load - Cones"

    ''' <summary>
    ''' Cones have no Show column; instead they add Neck Dia, Mass and Material columns between OD
    ''' and Unit.
    ''' </summary>
    Private Sub LoadCones()
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Index",
        .Binding = New Binding("SortOrder"),
        .Width = 50,
        .IsReadOnly = True
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Part Number",
        .Binding = New Binding("PartNumber"),
        .Width = 120
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "OD",
        .Binding = New Binding("OuterDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        ' The neck diameter uses the same two-decimal format as OD.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Neck Dia",
        .Binding = New Binding("NeckDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Mass",
        .Binding = New Binding("Mass") With {.StringFormat = "F2"},
        .Width = 60
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Material",
        .Binding = New Binding("MaterialType"),
        .Width = 100
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Unit",
        .Binding = New Binding("UnitSystem"),
        .Width = 55
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Notes",
        .Binding = New Binding("Notes"),
        .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
    })

        ' Populate category combo
        Dim categories = _coneRepo.GetCategoriesForSupplier(_currentSupplierId)
        cboCategory.ItemsSource = categories
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

#End Region

#Region "Load - Cone Sizes"

    ''' <summary>
    ''' Cone sizes are listed by name and area rather than part number, and their categories are not
    ''' filtered by supplier.
    ''' </summary>
    Private Sub LoadConeSizes()
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
        .Header = "Show",
        .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
        .Width = 45
    })

        ' Binds SizeIndex, not the SortOrder used by the other part types, and is read-only.
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Index",
        .Binding = New Binding("SizeIndex"),
        .Width = 50,
        .IsReadOnly = True
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Size",
        .Binding = New Binding("SizeName"),
        .Width = 80
    })

        ' Six decimals keep small areas in square metres readable: 0.0133 displays as "0.013300".
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Sd (m²)",
        .Binding = New Binding("Sd") With {.StringFormat = "F6"},
        .Width = 100
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Unit",
        .Binding = New Binding("UnitSystem"),
        .Width = 55
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Notes",
        .Binding = New Binding("Notes"),
        .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
    })

        ' Populate category combo
        _suppressCategoryChange = True
        ' Try/Finally guarantees the suppress flag is cleared even if GetCategories or setting the
        ' selection throws.
        Try
            ' Takes no supplier id, so the same cone size categories appear for every supplier.
            Dim categories = _coneSizeRepo.GetCategories()
            cboCategory.ItemsSource = categories
            If categories.Count > 0 Then
                cboCategory.SelectedIndex = 0
                ' Records the first category as the current value, matching the preselected index.
                _lastCategoryValue = categories(0)
            Else
                ' With no categories, nothing is selected and the stored value becomes an empty
                ' string.
                _lastCategoryValue = ""
            End If
        Finally
            ' Cleared before the refresh below runs, so later selection changes are handled
            ' normally.
            _suppressCategoryChange = False
        End Try
        ' Only this loader refreshes explicitly, and only after _lastCategoryValue is set and the
        ' flag is cleared.
        RefreshCurrentTableData()
    End Sub

#End Region

#Region "Load - Spiders"

    ''' <summary>
    ''' Spiders, like cones, have no Show column; they add Height and Material columns.
    ''' </summary>
    Private Sub LoadSpiders()
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Index",
        .Binding = New Binding("SortOrder"),
        .Width = 50,
        .IsReadOnly = True
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Part Number",
        .Binding = New Binding("PartNumber"),
        .Width = 120
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "OD",
        .Binding = New Binding("OuterDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "ID",
        .Binding = New Binding("InnerDiameter") With {.StringFormat = "F2"},
        .Width = 70
    })

        ' Height is shown with three decimals, so 0.5 displays as "0.500".
        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Height",
        .Binding = New Binding("Height") With {.StringFormat = "F3"},
        .Width = 70
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Material",
        .Binding = New Binding("MaterialType"),
        .Width = 100
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Unit",
        .Binding = New Binding("UnitSystem"),
        .Width = 55
    })

        dataGrid.Columns.Add(New DataGridTextColumn With {
        .Header = "Notes",
        .Binding = New Binding("Notes"),
        .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
    })

        ' Populate category combo
        Dim categories = _spiderRepo.GetCategoriesForSupplier(_currentSupplierId)
        cboCategory.ItemsSource = categories
        ' As with the other supplier-filtered loaders, the first spider category is selected only
        ' when the list is non-empty.
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

#End Region

End Class
