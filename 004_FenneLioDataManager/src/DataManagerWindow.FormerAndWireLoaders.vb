Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports FenneLio.Data.Repositories
Imports FenneLio.Data.Services

Partial Public Class DataManagerWindow
    Inherits Window

#Region "Setup — Columns and Data Loading"

    ''' <summary>
    ''' Columns are appended, not replaced, so dataGrid should hold no columns when this runs;
    ''' otherwise each call adds another full set beside the old ones.
    ''' </summary>
    Private Sub LoadFormerMaterials()
        ' With PropertyChanged, the checkbox writes ShowInGui to the row as soon as it is toggled,
        ' instead of waiting for the cell edit to commit.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45})
        ' Index is the only read-only column in this layout; every other former-material column
        ' can be edited in place.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Index",
            .Binding = New Binding("SizeIndex"),
            .Width = 50,
            .IsReadOnly = True})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Part Number", .Binding = New Binding("PartNumber"), .Width = 120})
        ' F3 shows three decimals; for example, a Thickness of 0.1 displays as "0.100". The
        ' display rounds only the shown text, not the bound value.
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Thickness", .Binding = New Binding("Thickness") With {.StringFormat = "F3"}, .Width = 80})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Density", .Binding = New Binding("Density") With {.StringFormat = "F2"}, .Width = 80})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Material", .Binding = New Binding("MaterialType"), .Width = 80})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Thermal Class", .Binding = New Binding("ThermalClass"), .Width = 80})
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "k (W/mK)",
            .Binding = New Binding("ThermalConductivity_WmK") With {.StringFormat = "F2"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "cp (J/kgK)",
            .Binding = New Binding("SpecificHeat_JkgK") With {.StringFormat = "F0"},
            .Width = 75
        })
        ' This ρ column is separate from the Density column above and the rho column below; each
        ' binds its own property with its own format.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ρ (kg/m³)",
            .Binding = New Binding("Density_kgm3") With {.StringFormat = "F0"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "CTE (ppm/°C)",
            .Binding = New Binding("ThermalExpansion_ppm") With {.StringFormat = "F1"},
            .Width = 85
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Max Op °C",
            .Binding = New Binding("MaxOperatingTemp_C") With {.StringFormat = "F0"},
            .Width = 75
        })
        ' F0 rounds to a whole number, so an E of 3500.6 shows as "3501".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "E (MPa)",
            .Binding = New Binding("ElasticModulus_MPa") With {.StringFormat = "F0"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Poisson",
            .Binding = New Binding("PoissonRatio") With {.StringFormat = "F2"},
            .Width = 65
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Loss (eta)",
            .Binding = New Binding("LossFactor") With {.StringFormat = "F3"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "rho (kg/m3)",
            .Binding = New Binding("DensityVol_kgm3") With {.StringFormat = "F0"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Provenance", .Binding = New Binding("Provenance"), .Width = 140})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Unit", .Binding = New Binding("UnitSystem"), .Width = 55})
        ' Star width gives Notes whatever width the fixed columns leave, so it grows and shrinks
        ' with the window.
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Notes", .Binding = New Binding("Notes"), .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})

        ' This method fills only the category list. It sets no ItemsSource and no record count for
        ' the grid.
        Dim categories = _formerRepo.GetCategories()
        cboCategory.ItemsSource = categories
        ' Selecting index 0 raises the combo's SelectionChanged event, which the markup wires to
        ' cboCategory_SelectionChanged. An empty category list leaves the combo with no selection,
        ' so that event never fires.
        If categories.Count > 0 Then cboCategory.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The supplier, category and include-in-program filters are hidden because this table uses
    ''' none of them.
    ''' </summary>
    Private Sub LoadWireConductors()
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed
        ' With header sorting off, the grid keeps the order in which GetAllForEditor returns the
        ' rows.
        dataGrid.CanUserSortColumns = False

        ' The Show checkbox is the only editable column here; every other conductor column is
        ' read-only.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Name", .Binding = New Binding("Name"), .Width = 150, .IsReadOnly = True})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Category", .Binding = New Binding("Category"), .Width = 80, .IsReadOnly = True})
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ρ (µΩ·cm)",
            .Binding = New Binding("Rho100_uOhm_cm") With {.StringFormat = "F3"},
            .Width = 80,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Density (g/cm³)",
            .Binding = New Binding("Density_gcm3") With {.StringFormat = "F2"},
            .Width = 95,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "DrawA",
            .Binding = New Binding("DrawA") With {.StringFormat = "F3"},
            .Width = 75,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "DrawB",
            .Binding = New Binding("DrawB") With {.StringFormat = "F3"},
            .Width = 75,
            .IsReadOnly = True
        })

        Dim rows = _wireConductorRepo.GetAllForEditor()
        dataGrid.ItemsSource = rows
        ' The count comes from the loaded collection; for example, 12 rows display "(12 records)".
        lblRecordCount.Text = $"({rows.Count} records)"
    End Sub

    ''' <summary>
    ''' Same hidden filters and disabled sorting as the conductor view, so the grid keeps the
    ''' repository's row order.
    ''' </summary>
    Private Sub LoadWireInsulation()
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed
        dataGrid.CanUserSortColumns = False

        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45})
        ' Every column after the Show checkbox is read-only, including Notes, which is editable in
        ' the former-material layout.
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Name", .Binding = New Binding("Name"), .Width = 100, .IsReadOnly = True})
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Chemistry", .Binding = New Binding("EnamelChemistry"), .Width = 210, .IsReadOnly = True})
        ' F0 drops decimals, so a class of 155.0 shows as "155".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Class (°C)",
            .Binding = New Binding("TempClass_C") With {.StringFormat = "F0"},
            .Width = 75,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Self-Bond", .Binding = New Binding("SelfBondType"), .Width = 80, .IsReadOnly = True})
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Bond Act. (°C)",
            .Binding = New Binding("BondActivation_C") With {.StringFormat = "F0"},
            .Width = 90,
            .IsReadOnly = True
        })
        dataGrid.Columns.Add(New DataGridTextColumn With {.Header = "Notes", .Binding = New Binding("Notes"), .Width = New DataGridLength(1, DataGridLengthUnitType.Star), .IsReadOnly = True})

        ' Insulation rows come from the same repository as conductor rows, through its separate
        ' insulation query.
        Dim rows = _wireConductorRepo.GetAllInsulationForEditor()
        dataGrid.ItemsSource = rows
        ' The count reflects all loaded rows; no filter runs before it in this view.
        lblRecordCount.Text = $"({rows.Count} records)"
    End Sub

#End Region

End Class
