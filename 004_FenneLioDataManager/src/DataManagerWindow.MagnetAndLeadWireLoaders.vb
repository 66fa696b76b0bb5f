Imports FenneLio.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class DataManagerWindow
    Inherits Window

#Region "Fields"

#End Region

#Region "Controls"

#End Region

#Region "Load Data - Magnet Materials"

    ''' <summary>
    ''' Builds the magnet column set, then binds the repository list. Columns are appended, not
    ''' replaced, so the grid must start with no columns; a second call on the same grid would show
    ''' every column twice.
    ''' </summary>
    Private Sub LoadMagnetBHMaterials()
        ' Hide filter controls not relevant for magnet materials
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        ' Unlike the lead wire view, this method leaves chkDefault untouched, so it stays visible
        ' if it already was.
        chkIncludeInProgram.Visibility = Visibility.Collapsed

        ' With sorting off, rows stay in the order GetAllMagnetMaterials returned them.
        dataGrid.CanUserSortColumns = False

        ' Show In GUI checkbox
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Show",
            .Binding = New System.Windows.Data.Binding("ShowInGui") With {.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })

        ' ID
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ID",
            .Binding = New System.Windows.Data.Binding("ID"),
            .Width = 40,
            .IsReadOnly = True,
            .Visibility = Visibility.Collapsed
        })

        ' Name
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Name",
            .Binding = New System.Windows.Data.Binding("Name"),
            .Width = 140
        })

        ' Category
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Category",
            .Binding = New System.Windows.Data.Binding("Category"),
            .Width = 80
        })

        ' Br (T)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Br (T)",
            .Binding = New System.Windows.Data.Binding("Br_Tesla") With {.StringFormat = "F4"},
            .Width = 70
        })

        ' Hc (A/m)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Hc (A/m)",
            .Binding = New System.Windows.Data.Binding("Hc_Am") With {.StringFormat = "F0"},
            .Width = 90
        })

        ' MuRec
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "MuRec",
            .Binding = New System.Windows.Data.Binding("MuRec") With {.StringFormat = "F3"},
            .Width = 65
        })

        ' BHmax (kJ/m³)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "BHmax (kJ/m³)",
            .Binding = New System.Windows.Data.Binding("BHmax_kJm3") With {.StringFormat = "F1"},
            .Width = 95
        })

        ' Curie Temperature (°C)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Curie °C",
            .Binding = New System.Windows.Data.Binding("CurieTemp_C") With {.StringFormat = "F0"},
            .Width = 70
        })

        ' Max Operating Temperature (°C)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Max Op °C",
            .Binding = New System.Windows.Data.Binding("MaxOperatingTemp_C") With {.StringFormat = "F0"},
            .Width = 75
        })

        ' Thermal Conductivity (W/m·K)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "k (W/mK)",
            .Binding = New System.Windows.Data.Binding("ThermalConductivity_WmK") With {.StringFormat = "F2"},
            .Width = 70
        })

        ' Specific Heat (J/kg·K)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "cp (J/kgK)",
            .Binding = New System.Windows.Data.Binding("SpecificHeat_JkgK") With {.StringFormat = "F0"},
            .Width = 75
        })

        ' Density (kg/m³)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ρ (kg/m³)",
            .Binding = New System.Windows.Data.Binding("Density_kgm3") With {.StringFormat = "F0"},
            .Width = 70
        })

        ' Thermal Expansion (ppm/°C)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "CTE (ppm/°C)",
            .Binding = New System.Windows.Data.Binding("ThermalExpansion_ppm") With {.StringFormat = "F1"},
            .Width = 85
        })

        ' Notes column
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Notes",
            .Binding = New System.Windows.Data.Binding("Notes"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
        })

        ' Add "Edit BH Curve" button column
        AddCurvePointsButton("MagnetBHMaterials")

        ' The result is a plain List, so later adds or removes in it do not refresh the grid; cell
        ' edits go through the bindings to these same objects.
        Dim materials As List(Of MagnetBHMaterial) = _bhRepo.GetAllMagnetMaterials()
        dataGrid.ItemsSource = materials
        ' Takes the count once at load time, so a 12-item list shows "(12 records)"; the text is
        ' not updated if the list changes afterwards.
        lblRecordCount.Text = $"({materials.Count} records)"
    End Sub

#End Region

#Region "Load Data - LeadWire Materials"

    ''' <summary>
    ''' Follows the same pattern as the magnet loader, appending columns and then binding, so it
    ''' also needs an empty column collection on entry.
    ''' </summary>
    Private Sub LoadLeadWireMaterials()
        ' Hide filter combos not relevant for leadwires
        cboSupplier.Visibility = Visibility.Collapsed
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed
        ' chkDefault is hidden here as well, so none of the toolbar filters or toggles are visible
        ' for lead wires.
        chkDefault.Visibility = Visibility.Collapsed

        ' Sorting reorders only the grid's view; the bound list keeps its original order.
        dataGrid.CanUserSortColumns = True

        ' ID column (hidden)
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ID",
            .Binding = New System.Windows.Data.Binding("Id"),
            .Width = 40,
            .IsReadOnly = True,
            .Visibility = Visibility.Collapsed
        })

        ' PropertyChanged pushes each click to ShowInGui at once instead of waiting for the row
        ' edit to commit.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Show",
            .Binding = New System.Windows.Data.Binding("ShowInGui") With {.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })

        ' The Name column is wider here than in the magnet view (200 against 140).
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Name",
            .Binding = New System.Windows.Data.Binding("Name"),
            .Width = 200
        })

        ' F1 shows one decimal, so an OD of 2.46 appears as "2.5"; the stored value keeps its full
        ' precision until the cell is edited and the text is parsed back.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "OD (mm)",
            .Binding = New System.Windows.Data.Binding("OD_mm") With {.StringFormat = "F1"},
            .Width = 70
        })

        ' Like the Show column, toggling this box writes IsJacketed immediately.
        dataGrid.Columns.Add(New DataGridCheckBoxColumn With {
            .Header = "Jacketed",
            .Binding = New System.Windows.Data.Binding("IsJacketed") With {.UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged},
            .Width = 65
        })

        ' F2 shows the jacket wall to two decimals, e.g. 0.384 appears as "0.38".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Jacket Wall",
            .Binding = New System.Windows.Data.Binding("JacketWall_mm") With {.StringFormat = "F2"},
            .Width = 75
        })

        ' F2 rounds to two places, so 0.857 displays as "0.86".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Cond. Fill",
            .Binding = New System.Windows.Data.Binding("ConductorFillFactor") With {.StringFormat = "F2"},
            .Width = 70
        })

        ' Core fill uses the same two-decimal format as conductor fill.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Core Fill",
            .Binding = New System.Windows.Data.Binding("CoreFillFactor") With {.StringFormat = "F2"},
            .Width = 65
        })

        ' The conductor, core and jacket columns are plain text bound without a format string.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Conductor",
            .Binding = New System.Windows.Data.Binding("ConductorMaterial"),
            .Width = 90
        })

        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Core",
            .Binding = New System.Windows.Data.Binding("CoreMaterial"),
            .Width = 70
        })

        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Jacket",
            .Binding = New System.Windows.Data.Binding("JacketMaterial"),
            .Width = 70
        })

        ' There is no format string, so the count shows exactly as the property returns it.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Strands",
            .Binding = New System.Windows.Data.Binding("StrandCount"),
            .Width = 60
        })

        ' F0 drops all decimals, so 12.7 W displays as "13".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Pwr (W)",
            .Binding = New System.Windows.Data.Binding("PowerRating_W") With {.StringFormat = "F0"},
            .Width = 60
        })

        ' This column and the next two are read-only in the grid and display only; F4 shows
        ' 0.12346 as "0.1235".
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Cond. Area (mm²)",
            .Binding = New System.Windows.Data.Binding("ConductorArea_mm2") With {.StringFormat = "F4"},
            .Width = 105,
            .IsReadOnly = True
        })

        ' Resistance per metre is shown to four decimals and cannot be typed into.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "DCR (Ω/m)",
            .Binding = New System.Windows.Data.Binding("Resistance_Ohm_m") With {.StringFormat = "F4"},
            .Width = 80,
            .IsReadOnly = True
        })

        ' Mass per metre is shown to three decimals and, like the two columns before it, cannot be
        ' edited here.
        dataGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Mass (g/m)",
            .Binding = New System.Windows.Data.Binding("MassTotal_g_m") With {.StringFormat = "F3"},
            .Width = 80,
            .IsReadOnly = True
        })

        ' Lead wire rows come from GetAll; as with the magnet list, the bound List raises no
        ' change notifications.
        Dim leadWireMaterials As List(Of LeadWireMaterialData) = _leadWireRepo.GetAll()

        ' Setting ItemsSource after all columns exist means each row is rendered with the full
        ' column set.
        dataGrid.ItemsSource = leadWireMaterials
        ' The count is taken once at bind time, in the same "(N records)" form as the magnet view.
        lblRecordCount.Text = $"({leadWireMaterials.Count} records)"
    End Sub

#End Region

End Class
