Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class DataManagerWindow
    Inherits Window

    ' ==========================================================================
    ' SHORTING MATERIALS
    ' ==========================================================================

    Private Sub LoadShortingMaterials()
        ' Collapsed rather than Hidden, so the three header controls give up their space and the
        ' record count keeps the header to itself.
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed

        ' Columns are only ever added here, never cleared, so the grid should have no columns when
        ' this runs; otherwise these appear after the existing ones. The PropertyChanged trigger
        ' writes ShowInGui to the item as soon as the box is ticked, instead of waiting for the
        ' row edit to be committed.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Name",
            .Binding = New Binding("Name"),
            .Width = 110
        })
        ' F2 affects only the displayed text: a value of 5.8 shows as "5.80".
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Sigma (MS/m)",
            .Binding = New Binding("Conductivity_MSm") With {.StringFormat = "F2"},
            .Width = 90
        })
        ' F0 rounds the display to whole units: 7850.6 shows as "7851".
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "rho (kg/m3)",
            .Binding = New Binding("Density_kgm3") With {.StringFormat = "F0"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Provenance",
            .Binding = New Binding("Provenance"),
            .Width = 220
        })
        ' Star width gives Notes whatever width the fixed columns leave, so the grid fills the
        ' window width.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Notes",
            .Binding = New Binding("Notes"),
            .Width = New System.Windows.Controls.DataGridLength(1, System.Windows.Controls.DataGridLengthUnitType.Star)
        })

        ' The same result is used as the grid source and for the count. The label shows the count
        ' at load time and is not refreshed when rows are later added or removed.
        Dim materials = _shortingRepo.GetAll()
        dataGrid.ItemsSource = materials
        lblRecordCount.Text = $"({materials.Count} records)"
    End Sub

    ' ==========================================================================
    ' COLLAR MATERIALS
    ' ==========================================================================
    Private Sub LoadCollarMaterials()
        ' Same header layout as the shorting view. Supplier, category and include filters play no
        ' part in this table.
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed

        ' Columns are appended, as in LoadShortingMaterials, so this also expects an empty column
        ' set.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })
        ' SizeIndex is shown but cannot be edited in the grid, so users cannot renumber entries by
        ' typing here.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Index",
            .Binding = New Binding("SizeIndex"),
            .Width = 50,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Part Number",
            .Binding = New Binding("PartNumber"),
            .Width = 120
        })
        ' Three decimals: 0.5 shows as "0.500".
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Thickness",
            .Binding = New Binding("Thickness") With {.StringFormat = "F3"},
            .Width = 80
        })
        ' Two decimals for Density; the separate DensityVol_kgm3 column further on shows whole
        ' numbers.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Density",
            .Binding = New Binding("Density") With {.StringFormat = "F2"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Material",
            .Binding = New Binding("MaterialType"),
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Thermal Class",
            .Binding = New Binding("ThermalClass"),
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "E (MPa)",
            .Binding = New Binding("ElasticModulus_MPa") With {.StringFormat = "F0"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Poisson",
            .Binding = New Binding("PoissonRatio") With {.StringFormat = "F2"},
            .Width = 65
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Loss (eta)",
            .Binding = New Binding("LossFactor") With {.StringFormat = "F3"},
            .Width = 70
        })
        ' A second density figure, separate from the Density column above and shown with no
        ' decimals.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "rho (kg/m3)",
            .Binding = New Binding("DensityVol_kgm3") With {.StringFormat = "F0"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Provenance",
            .Binding = New Binding("Provenance"),
            .Width = 140
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Unit",
            .Binding = New Binding("UnitSystem"),
            .Width = 55
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Notes",
            .Binding = New Binding("Notes"),
            .Width = New System.Windows.Controls.DataGridLength(1, System.Windows.Controls.DataGridLengthUnitType.Star)
        })

        ' The label counts the list returned here: a list of 12 rows shows "(12 records)".
        Dim materials = _collarRepo.GetAll()
        dataGrid.ItemsSource = materials
        lblRecordCount.Text = $"({materials.Count} records)"
    End Sub

    ' ==========================================================================
    ' BACK PLATES
    ' ==========================================================================
    Private Sub LoadBackPlates()
        ' Unlike the two loaders above, this one leaves the supplier, category and include
        ' controls visible, because back plates are filtered by supplier category.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })
        ' Bound to SortOrder but headed "Index" to match the other tables. It is read-only, so
        ' order cannot be edited in the grid.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Index",
            .Binding = New Binding("SortOrder"),
            .Width = 50,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Part Number",
            .Binding = New Binding("PartNumber"),
            .Width = 120
        })
        ' Geometry columns OD, Pole OD, Vent Hole ID, Pole Ht and Bump Depth all show two
        ' decimals; only Thickness uses three.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "OD",
            .Binding = New Binding("OuterDiameter") With {.StringFormat = "F2"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Thickness",
            .Binding = New Binding("Thickness") With {.StringFormat = "F3"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Pole OD",
            .Binding = New Binding("PoleOD") With {.StringFormat = "F2"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Vent Hole ID",
            .Binding = New Binding("VentHoleID") With {.StringFormat = "F2"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Pole Ht",
            .Binding = New Binding("PoleHeight") With {.StringFormat = "F2"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Bump Depth",
            .Binding = New Binding("BumpDepth") With {.StringFormat = "F2"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Unit",
            .Binding = New Binding("UnitSystem"),
            .Width = 55
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Notes",
            .Binding = New Binding("Notes"),
            .Width = New System.Windows.Controls.DataGridLength(1, System.Windows.Controls.DataGridLengthUnitType.Star)
        })

        ' The categories depend on _currentSupplierId, so it must hold the intended supplier
        ' before this runs.
        Dim categories = _backPlateRepo.GetCategoriesForSupplier(_currentSupplierId)
        cboCategory.ItemsSource = categories
        ' The first category is selected so that a category is chosen from the start. With no
        ' categories the index is left untouched, which avoids an out-of-range selection.
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

End Class
