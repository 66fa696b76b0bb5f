Imports System
Imports System.Data
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports FenneLio.Data.Services.Interfaces
Imports FenneLio.Data.Services.Importers
Imports FenneLioDataManager.Services

Partial Public Class DataManagerWindow
    Inherits Window

    ' Database context and repositories for new tables

    ' ==========================================
    ' NEW REPOSITORIES
    ' ==========================================

    ' ==========================================
    ' MAGNET REPOSITORIES
    ' ==========================================

    ' ==========================================
    ' CONES AND SPIDERS REPOSITORIES
    ' ==========================================

    ' Current table being displayed/edited

    ' ==========================================
    ' IMPORT HELPER METHODS
    ' ==========================================

    ''' <summary>
    ''' Gets the file filter string for import dialog based on table type
    ''' </summary>
    Private Function GetImportFilterForTable(ByVal tableName As String) As String
        ' Each filter is a run of label|pattern pairs for the open dialog, and the first pair is
        ' the default. The legacy extension comes first, CSV second, and every case ends with All
        ' Files so any file can still be chosen.
        Select Case tableName
            Case "WireTypes"
                Return "Wire Files (*.wir)|*.wir|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "VCIDSizes"
                Return "VCID Files (*.vci)|*.vci|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "FormerMaterials"
                Return "Former Files (*.frm)|*.frm|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "CollarMaterials"
                Return "Collar Files (*.clr)|*.clr|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "MagnetMaterials"
                Return "Magnet Material Files (*.mgl)|*.mgl|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "BackPlates"
                Return "Back Plate Files (*.bp)|*.bp|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "FrontPlates"
                Return "Front Plate Files (*.fp)|*.fp|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "MagnetParts"
                Return "Magnet Part Files (*.mg)|*.mg|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "Cones"
                Return "Cone Files (*.cn)|*.cn|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "ConeSizes"
                Return "Cone Size Files (*.csd)|*.csd|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "Spiders"
                Return "Spider Files (*.sp)|*.sp|CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            ' The B-H curve tables have no legacy extension, so CSV is their default entry.
            Case "MagnetBHMaterials", "SteelBHMaterials"
                Return "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            Case "LeadWireMaterials"
                Return "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
            ' Unknown table names fall back to a single All Files entry.
            Case Else
                Return "All Files (*.*)|*.*"
        End Select
    End Function

    ''' <summary>
    ''' Gets the friendly name for a table
    ''' </summary>
    Private Function GetTableFriendlyName(ByVal tableName As String) As String
        ' Maps table tags to display labels. Any unlisted tag, including every Cons_ tag, is
        ' returned unchanged, so "Foo" gives "Foo".
        Select Case tableName
            Case "WireTypes" : Return "Wire Types"
            Case "VCIDSizes" : Return "VCID Sizes"
            Case "FormerMaterials" : Return "Former Materials"
            Case "CollarMaterials" : Return "Collar Materials"
            Case "MagnetMaterials" : Return "Magnet Materials"
            Case "BackPlates" : Return "Back Plates"
            Case "FrontPlates" : Return "Front Plates"
            Case "MagnetParts" : Return "Magnet Parts"
            Case "Cones" : Return "Cones"
            Case "ConeSizes" : Return "Cone Sizes"
            Case "Spiders" : Return "Spiders"
            Case "MagnetBHMaterials" : Return "Magnet B-H Curves"
            Case "SteelBHMaterials" : Return "Steel B-H Curves"
            Case "LeadWireMaterials" : Return "Lead Wire Materials"
            Case "WireConductors" : Return "Wire Conductors"
            Case "WireInsulation" : Return "Wire Insulation"
            Case "ShortingMaterials" : Return "Shorting Materials"
            Case Else : Return tableName
        End Select
    End Function

    ''' <summary>
    ''' Routes import to appropriate format-specific method
    ''' </summary>
    Private Function ImportLegacyFile(ByVal filePath As String, ByVal ext As String, ByVal categoryName As String) As Integer
        ' ext must be in dotted lowercase form such as ".wir". Under the default binary string
        ' comparison, ".WIR" would fall through to Case Else.
        Select Case ext
            ' Wire, plate, magnet part, cone and spider imports also pass _currentSupplierId. The
            ' VCID, magnet material, former, collar and cone size stores take only the category.
            Case ".wir"
                Return _wireRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".vci"
                Return _vcidRepo.ImportFromLegacyFile(filePath, categoryName)
            Case ".mgl"
                Return _magnetMatRepo.ImportFromLegacyFile(filePath, categoryName)
            Case ".frm"
                Return _formerRepo.ImportFromLegacyFile(filePath, categoryName)
            Case ".clr"
                Return _collarRepo.ImportFromLegacyFile(filePath, categoryName)
            Case ".bp"
                Return _backPlateRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".fp"
                Return _frontPlateRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".mg"
                Return _magnetPartRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".cn"
                Return _coneRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".sp"
                Return _spiderRepo.ImportFromLegacyFile(filePath, _currentSupplierId, categoryName)
            Case ".csd"
                Return _coneSizeRepo.ImportFromLegacyFile(filePath, categoryName)
            ' Any other extension, including .csv, returns 0, which the caller sees as zero
            ' records imported.
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Imports from CSV format - placeholder for future implementation
    ''' </summary>
    Private Function ImportCsvFile(ByVal filePath As String, ByVal categoryName As String) As Integer
        ' Note: CSV import for new tables not yet implemented
        ' Maintain backward compatibility: Legacy import is primary mechanism
        MessageBox.Show("CSV import is not yet implemented. Please use legacy format files for now.",
                       "Coming Soon", MessageBoxButton.OK, MessageBoxImage.Information)
        Return 0
    End Function

    ' ==========================================
    ' EXPORT METHODS
    ' ==========================================

    Private Sub ExportData_Click(sender As Object, e As RoutedEventArgs)
        ' Export currently displayed table to CSV
        ExportCurrentTable("csv")
    End Sub

    ' ==========================================
    ' TREE CATEGORIES SELECTION HANDLER
    ' ==========================================

    Private Sub TreeCategories_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        ' Only items carrying a Tag name a table. Selecting an item without one changes nothing
        ' and raises no prompt.
        Dim selectedItem = TryCast(e.NewValue, TreeViewItem)
        If selectedItem IsNot Nothing AndAlso selectedItem.Tag IsNot Nothing Then
            ' Check for unsaved changes before switching
            If _hasUnsavedChanges Then
                ' The prompt runs before _currentTable changes, so a save chosen here still
                ' applies to the table being left.
                Dim result = MessageBox.Show(
                    "You have unsaved changes. Do you want to save them first?",
                    "Unsaved Changes",
                    MessageBoxButton.YesNoCancel,
                    MessageBoxImage.Question)

                Select Case result
                    Case MessageBoxResult.Yes
                        ' sender and args are passed as Nothing, so SaveAndSort_Click must not
                        ' depend on them. After it returns, the switch goes ahead.
                        SaveAndSort_Click(Nothing, Nothing) ' triggers save + sort
                    Case MessageBoxResult.No
                        ' Clearing the flag discards the edits, because the grid is reloaded from
                        ' the store just below.
                        _hasUnsavedChanges = False
                        UpdateSaveButtonState()
                    Case MessageBoxResult.Cancel
                        ' Returning here leaves _currentTable and the grid on the previous table.
                        Return
                End Select
            End If

            _currentTable = selectedItem.Tag.ToString()
            LoadTableData(_currentTable)
        End If
    End Sub

    Private Sub LoadTableData(ByVal tableName As String)
        ' Without a context nothing can be fetched, so even the label is left as it was.
        If _context Is Nothing Then Return

        lblTableName.Text = tableName
        ' Each loader builds its own column set. With AutoGenerateColumns turned off below,
        ' columns from the previous table would otherwise remain.
        dataGrid.Columns.Clear()

        ' Re-enable sorting and make grid editable (may have been disabled by consolidated views)
        dataGrid.CanUserSortColumns = True
        ' LoadConsolidatedQuery turns auto-generation on and the grid read-only, so every load
        ' resets both to the editable defaults before dispatching.
        dataGrid.AutoGenerateColumns = False
        dataGrid.IsReadOnly = False

        ' Populate supplier dropdown (shared across all tables)
        LoadSuppliers()

        ' This check must come before the broader Cons_ check, since every Cons_App_ tag also
        ' starts with Cons_. For example, "Cons_App_Cone" passes "Cone" to
        ' LoadAppMaterialsEditable.
        If tableName.StartsWith("Cons_App_") Then
            LoadAppMaterialsEditable(tableName.Substring("Cons_App_".Length))
            UpdateIncludeCheckbox()
            Return
        End If

        ' The remaining Cons_ tags go to the read-only joined views. UpdateIncludeCheckbox is
        ' called on each early return as well, so the checkbox matches whichever view was loaded.
        If tableName.StartsWith("Cons_") Then
            LoadConsolidatedTable(tableName)
            UpdateIncludeCheckbox()
            Return
        End If

        ' Normal table: ensure all controls are visible
        cboSupplier.Visibility = System.Windows.Visibility.Visible
        cboCategory.Visibility = System.Windows.Visibility.Visible
        chkIncludeInProgram.Visibility = System.Windows.Visibility.Visible

        ' Load table-specific category filter and data
        Select Case tableName
            Case "WireTypes"
                LoadWireTypes()
            Case "VCIDSizes"
                LoadVCIDSizes()
            Case "MagnetMaterials"
                LoadMagnetMaterials()
            Case "FormerMaterials"
                LoadFormerMaterials()
            Case "CollarMaterials"
                LoadCollarMaterials()
            Case "BackPlates"
                LoadBackPlates()
            Case "FrontPlates"
                LoadFrontPlates()
            Case "MagnetParts"
                LoadMagnetParts()
            Case "Cones"
                LoadCones()
            Case "ConeSizes"
                LoadConeSizes()
            Case "Spiders"
                LoadSpiders()
            Case "MagnetBHMaterials"
                LoadMagnetBHMaterials()
            Case "SteelBHMaterials"
                LoadSteelBHMaterials()
            Case "LeadWireMaterials"
                LoadLeadWireMaterials()
            Case "WireConductors"
                LoadWireConductors()
            Case "WireInsulation"
                LoadWireInsulation()
            Case "ShortingMaterials"
                LoadShortingMaterials()
            Case Else
                ' Table not yet implemented
                dataGrid.ItemsSource = Nothing
                lblRecordCount.Text = ""
                lblStatus.Text = $"Table '{tableName}' not yet implemented"
        End Select

        ' Runs after the loader so the checkbox reflects the table that was just loaded.
        UpdateIncludeCheckbox()
    End Sub

    ''' <summary>
    ''' Loads a consolidated 'Cons_*' tree item: dispatches to the PJ or
    ''' app-materials view. Sets an appropriate friendly name.
    ''' </summary>
    Private Sub LoadConsolidatedTable(ByVal tag As String)
        ' Every branch assigns both sql and friendly before the shared LoadConsolidatedQuery call,
        ' and the Case Else ensures neither is left unset.
        Dim sql As String
        Dim friendly As String

        If tag.StartsWith("Cons_App_") Then
            Dim app As String = tag.Substring("Cons_App_".Length)
            friendly = $"{app} Materials"
            sql = "SELECT m.Id, m.Name, m.Category, b.BindingStatus AS Status, b.ConstructionForm AS Form, " &
                  "m.IsotropyClass, m.E_x/1000000.0 AS E_MPa, m.E_y/1000000.0 AS Ey_MPa, m.Nu_xy AS Nu, " &
                  "m.G_xy/1000000.0 AS G_MPa, m.Density AS Rho_kgm3, m.LossFactor_Eta AS Eta, " &
                  "m.IsActive, m.LegacyIds, m.Notes " &
                  "FROM Materials m JOIN ApplicationBindings b ON b.MaterialId = m.Id" &
                  $" WHERE b.Application = '{app.Replace("'", "''")}'" &
                  " ORDER BY m.Category, m.Name"
            LoadConsolidatedQuery(sql, friendly)
            Return
        End If

        Select Case tag
            Case "Cons_MotorMech"
                friendly = "Motor & Wire (mech)"
                ' Dividing by 1000000.0 rather than 1000000 makes SQLite do real rather than
                ' integer division. A stored E_x of 2.0E11 therefore shows as 200000 in the E_MPa
                ' column.
                sql = "SELECT Id, Name, Category, E_x/1000000.0 AS E_MPa, Nu_xy AS Nu, " &
                      "Density AS Rho_kgm3, LossFactor_Eta AS Eta, Notes " &
                      "FROM Materials WHERE Category IN ('Magnet-mech','Steel-mech','Wire conductor') " &
                      "ORDER BY Category, Name"
            Case "Cons_ApplicationBindings"
                friendly = "Application Bindings"
                ' The inner join drops any binding whose MaterialId has no row in Materials.
                sql = "SELECT b.Id, m.Name AS Material, b.Application, b.ConstructionForm, " &
                      "b.BindingStatus, b.EffectiveE, b.Notes " &
                      "FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id " &
                      "ORDER BY m.Name, b.Application"
            Case "Cons_MaterialProvenance"
                friendly = "Provenance"
                ' Ordered by material and then by column name, so all provenance rows for one
                ' material sit together.
                sql = "SELECT p.Id, m.Name AS Material, p.ColumnName, p.ProvenanceLevel, " &
                      "p.Source, p.Method, p.RecordedDate " &
                      "FROM MaterialProvenance p JOIN Materials m ON p.MaterialId = m.Id " &
                      "ORDER BY m.Name, p.ColumnName"
            Case "Cons_MaterialModelBlocks"
                friendly = "Model Blocks"
                sql = "SELECT k.Id, m.Name AS Material, k.ModelType, k.Status, k.ProvenanceLevel, " &
                      "k.Source, k.Notes " &
                      "FROM MaterialModelBlocks k JOIN Materials m ON k.MaterialId = m.Id " &
                      "ORDER BY m.Name, k.ModelType"
            Case "Cons_MaterialThickness"
                friendly = "Thickness Options"
                ' Thickness rows reach their material only through the binding. A thickness
                ' without a binding, or a binding without a material, is left out.
                sql = "SELECT t.Id, m.Name AS Material, b.Application, b.ConstructionForm, " &
                      "t.Thickness_mm " &
                      "FROM MaterialThickness t " &
                      "JOIN ApplicationBindings b ON t.BindingId = b.Id " &
                      "JOIN Materials m ON b.MaterialId = m.Id " &
                      "ORDER BY m.Name, b.ConstructionForm, t.Thickness_mm"
            Case "Cons_WireConductorMaterials"
                friendly = "Wire Conductors (PJ)"
                ' Sorted by resistivity within each category, so the most conductive entry in a
                ' category comes first.
                sql = "SELECT Id, Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, " &
                      "DrawA, DrawB, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, Notes " &
                      "FROM WireConductorMaterials ORDER BY Category, Resistivity_uOhm_cm"
            Case "Cons_MagnetGradeExt"
                friendly = "Magnet Grade Ext (PJ)"
                ' The inner join excludes grades whose MagnetID has no matching MagnetBHMaterials
                ' row.
                sql = "SELECT g.Id, mb.Name AS Magnet, g.GradeNumber, g.TempSuffix, g.Hci_kAm, " &
                      "g.BrTempCoeff_pctC, g.HciTempCoeff_pctC, g.Resistivity_uOhm_cm, " &
                      "g.SecondQuadrantCurveType, g.RareEarthFlag, g.Notes " &
                      "FROM MagnetGradeExt g JOIN MagnetBHMaterials mb ON g.MagnetID = mb.ID " &
                      "ORDER BY mb.Name"
            Case Else
                ' Cons_WireInsulation - single flat table
                friendly = "Wire Insulation"
                ' Every unmatched Cons_ tag ends up here, so an unknown tag shows the wire
                ' insulation table rather than an error.
                sql = "SELECT Id, Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, " &
                      "BondActivation_C, Notes FROM WireInsulation ORDER BY Name"
        End Select

        LoadConsolidatedQuery(sql, friendly)
    End Sub

    ''' <summary>
    ''' Executes a read-only consolidated query and binds it to the data grid.
    ''' </summary>
    Private Sub LoadConsolidatedQuery(ByVal sql As String, ByVal friendly As String)
        ' Any failure while opening, querying or reading is caught below. In that case the grid is
        ' cleared and the message appears in the status bar instead of being thrown.
        Try
            ' Columns are typed Object so that a column holding mixed SQLite storage classes, such
            ' as an integer in one row and text in another, loads without conversion errors.
            Dim table As New DataTable()
            ' A new connection is opened for each query and disposed by Using, so no connection
            ' stays open once the view is filled.
            Using conn = _context.GetNewConnection()
                conn.Open()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = sql
                    Using reader = cmd.ExecuteReader()
                        ' The schema is taken from the reader's field names, so grid headers show
                        ' the SQL aliases such as E_MPa or Rho_kgm3.
                        For i As Integer = 0 To reader.FieldCount - 1
                            table.Columns.Add(reader.GetName(i), GetType(Object))
                        Next
                        Do While reader.Read()
                            ' VB array bounds are upper indices, so FieldCount - 1 gives exactly
                            ' FieldCount slots. For example, 8 columns give indices 0 to 7, and
                            ' NULL fields arrive as DBNull.
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            table.Rows.Add(values)
                        Loop
                    End Using
                End Using
            End Using

            ' Auto-generation is needed because the columns were cleared and none were defined for
            ' this view. Read-only stays in force until LoadTableData resets it on the next load.
            dataGrid.AutoGenerateColumns = True
            dataGrid.IsReadOnly = True
            ' Binding the DefaultView lets header clicks sort the rows, since LoadTableData
            ' re-enabled column sorting.
            dataGrid.ItemsSource = table.DefaultView
            lblTableName.Text = friendly
            ' The count covers every row returned, because consolidated views apply no category
            ' filter.
            lblRecordCount.Text = $"{table.Rows.Count} records"
            lblStatus.Text = $"{friendly}: read-only view (editing UI is later work)"
            ' Clear the category filter, which does not apply to consolidated views
            cboCategory.ItemsSource = Nothing
        Catch ex As Exception
            ' On error, lblTableName keeps the raw tag set by LoadTableData, because friendly is
            ' applied to it only on success.
            dataGrid.ItemsSource = Nothing
            lblRecordCount.Text = ""
            lblStatus.Text = $"Error loading {friendly}: {ex.Message}"
        End Try
    End Sub

End Class
