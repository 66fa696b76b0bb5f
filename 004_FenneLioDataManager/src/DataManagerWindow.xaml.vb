Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

Partial Public Class DataManagerWindow
    Inherits Window

    ''' <summary>
    ''' The one open database connection. OpenDatabase disposes and replaces it, and every
    ''' repository below is built on it, so the repositories must be rebuilt whenever it
    ''' changes.
    ''' </summary>
    Private _context As DatabaseContext
    ''' <summary>
    ''' Used by LoadSuppliers to narrow the supplier list; when empty or Nothing, all suppliers
    ''' are listed. The constructor sets it from the "InitialTable" application property only
    ''' after it has tried to open a database, so the supplier list loaded at startup is not
    ''' filtered by it.
    ''' </summary>
    Private _currentTable As String
    ''' <summary>
    ''' Supplier id given to the legacy importers that take one. It starts at 1, and
    ''' LoadSuppliers overwrites it with the first listed supplier's id whenever the list is not
    ''' empty.
    ''' </summary>
    Private _currentSupplierId As Integer = 1
    ''' <summary>
    ''' When True, Exit_Click asks whether to save before it closes the window.
    ''' </summary>
    Private _hasUnsavedChanges As Boolean = False

    ' Repositories
    Private _supplierRepo As SupplierRepository
    ''' <summary>
    ''' One repository per kind of part or material, all built on _context. They stay Nothing
    ''' until a database opens, so code that uses them must first check _context, as
    ''' ImportLegacy_Click does.
    ''' </summary>
    Private _wireRepo As WireTypeRepository
    Private _vcidRepo As VCIDSizeRepository
    Private _magnetMatRepo As MagnetMaterialRepository
    Private _formerRepo As FormerMaterialRepository
    Private _collarRepo As CollarMaterialRepository
    Private _backPlateRepo As BackPlateRepository
    Private _frontPlateRepo As FrontPlateRepository
    Private _magnetPartRepo As MagnetPartRepository
    Private _coneRepo As ConeRepository
    Private _coneSizeRepo As ConeSizeRepository
    Private _spiderRepo As SpiderRepository
    Private _bhRepo As MaterialBHRepository
    Private _leadWireRepo As LeadWireMaterialRepository
    Private _wireConductorRepo As WireConductorRepository
    Private _shortingRepo As ShortingMaterialRepository

    ''' <summary>
    ''' Plain-text file kept next to the executable; its whole content is the path of the last
    ''' database that opened successfully.
    ''' </summary>
    Private Const SETTINGS_FILE As String = "FenneLioDataManager.settings"

    Private _suppressCategoryChange As Boolean = False
    Private _lastCategoryValue As String = ""

    ''' <summary>
    ''' Adds extra category nodes to the tree, then opens a database. A path in the
    ''' "DatabasePath" application property wins; otherwise the path from the settings file is
    ''' used. If the chosen file does not exist, the window starts with no database and its
    ''' controls keep their initial state.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        AddHandler dataGrid.PreviewMouseLeftButtonUp, AddressOf DataGrid_PreviewMouseLeftButtonDown

        ' Position Lead Wire Materials under Voice Coil
        Dim voiceCoilItem As TreeViewItem = Nothing
        ' Only top-level items are searched, and the first one whose header contains "Voice
        ' Coil" is used. Entries that are not TreeViewItem become Nothing through TryCast and
        ' are skipped.
        For Each obj As Object In treeCategories.Items
            Dim item As TreeViewItem = TryCast(obj, TreeViewItem)
            If item IsNot Nothing AndAlso item.Header IsNot Nothing AndAlso item.Header.ToString().Contains("Voice Coil") Then
                voiceCoilItem = item
                Exit For
            End If
        Next

        Dim leadWireItem As New TreeViewItem With {
            .Header = "Lead Wire Materials",
            .Tag = "LeadWireMaterials"
        }

        Dim wireConductorItem As New TreeViewItem With {
            .Header = "Wire Conductors",
            .Tag = "WireConductors"
        }

        Dim wireInsulationItem As New TreeViewItem With {
            .Header = "Wire Insulation",
            .Tag = "WireInsulation"
        }
        ' With no Voice Coil node, only the lead-wire node is added, at the top level, and the
        ' conductor and insulation nodes are not placed in the tree at all.
        If voiceCoilItem IsNot Nothing Then
            ' Add to Voice Coil node: Wire Conductors, Wire Insulation, then Lead Wire Materials
            voiceCoilItem.Items.Add(wireConductorItem)
            voiceCoilItem.Items.Add(wireInsulationItem)
            voiceCoilItem.Items.Add(leadWireItem)
        Else
            ' Fallback: add at the top level of the tree
            treeCategories.Items.Add(leadWireItem)
        End If

        ' Add Shorting and Basket Materials under the Materials group
        Dim materialLibraryItem As TreeViewItem = Nothing
        For Each obj As Object In treeCategories.Items
            Dim item As TreeViewItem = TryCast(obj, TreeViewItem)
            ' The header must contain "Materials" but not "Library", so "Materials" matches
            ' and "Materials Library" is passed over. Because the lead-wire fallback above
            ' appends "Lead Wire Materials" at the top level, that node becomes the parent
            ' here when no earlier top-level header matches.
            If item IsNot Nothing AndAlso item.Header IsNot Nothing AndAlso item.Header.ToString().Contains("Materials") AndAlso Not item.Header.ToString().Contains("Library") Then
                materialLibraryItem = item
                Exit For
            End If
        Next

        ' If no group matches, the shorting and basket nodes are not added anywhere.
        If materialLibraryItem IsNot Nothing Then
            materialLibraryItem.Items.Add(New TreeViewItem With {
                .Header = "Shorting Materials",
                .Tag = "ShortingMaterials"
            })
            materialLibraryItem.Items.Add(New TreeViewItem With {
                .Header = "Basket Materials",
                .Tag = "Cons_App_Basket"
            })
        End If

        ' Add soft part materials under Soft Parts group
        Dim softPartsItem As TreeViewItem = Nothing
        For Each obj As Object In treeCategories.Items
            Dim item As TreeViewItem = TryCast(obj, TreeViewItem)
            If item IsNot Nothing AndAlso item.Header IsNot Nothing AndAlso item.Header.ToString().Contains("Soft Parts") Then
                softPartsItem = item
                Exit For
            End If
        Next

        ' There is no fallback here: without a "Soft Parts" group the five material nodes are
        ' left out. When the group exists, they appear in the order they are added.
        If softPartsItem IsNot Nothing Then
            softPartsItem.Items.Add(New TreeViewItem With {
                .Header = "Spider Materials",
                .Tag = "Cons_App_Spider"
            })
            softPartsItem.Items.Add(New TreeViewItem With {
                .Header = "Surround Materials",
                .Tag = "Cons_App_Surround"
            })
            softPartsItem.Items.Add(New TreeViewItem With {
                .Header = "Cone Materials",
                .Tag = "Cons_App_Cone"
            })
            softPartsItem.Items.Add(New TreeViewItem With {
                .Header = "Dome Materials",
                .Tag = "Cons_App_Dome"
            })
            softPartsItem.Items.Add(New TreeViewItem With {
                .Header = "Dust Cap Materials",
                .Tag = "Cons_App_DustCap"
            })
        End If

        ' Check for database path and table name from application properties
        Dim app = Application.Current
        ' Once the property is present, the settings file is never consulted, even if the
        ' property names a missing file; in that case no database opens.
        If app.Properties.Contains("DatabasePath") Then
            Dim dbPath As String = CStr(app.Properties("DatabasePath"))
            If File.Exists(dbPath) Then
                OpenDatabase(dbPath)
            End If
        Else
            ' Try to load last database
            Dim lastDbPath As String = GetLastDatabasePath()
            If Not String.IsNullOrEmpty(lastDbPath) AndAlso File.Exists(lastDbPath) Then
                OpenDatabase(lastDbPath)
            End If
        End If

        ' This runs after any OpenDatabase call above, so only later LoadSuppliers calls
        ' filter by this table.
        If app.Properties.Contains("InitialTable") Then
            _currentTable = CStr(app.Properties("InitialTable"))
            ' Selecting the tree item that carries this Tag loads the table through
            ' TreeCategories_SelectedItemChanged; a name no item carries selects nothing.
            For Each group As TreeViewItem In treeCategories.Items
                For Each item As TreeViewItem In group.Items
                    If CStr(item.Tag) = _currentTable Then
                        group.IsExpanded = True
                        item.IsSelected = True
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed content of the settings file, or Nothing when the file is missing or
    ''' cannot be read. Any exception is swallowed so that startup continues without a database.
    ''' </summary>
    Private Function GetLastDatabasePath() As String
        Try
            Dim settingsPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SETTINGS_FILE)
            If File.Exists(settingsPath) Then
                Return File.ReadAllText(settingsPath).Trim()
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the settings file with this single path. A failed write is ignored, and the
    ''' path is simply not remembered.
    ''' </summary>
    Private Sub SaveLastDatabasePath(dbPath As String)
        Try
            Dim settingsPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SETTINGS_FILE)
            File.WriteAllText(settingsPath, dbPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: close the old connection, create the new context, build or
    ''' migrate its schema, rebuild every repository on it, fill the supplier list, then enable
    ''' the controls and remember the path. If a step throws, the error box is shown, any new
    ''' context is closed, _context is left Nothing and the controls are disabled.
    ''' </summary>
    Private Sub OpenDatabase(path As String)
        Try
            ' Edits still pending belong to the database being closed, so the supplier list refilled
            ' below must not offer to save them into the new one.
            _hasUnsavedChanges = False
            ' Disposing first releases the previous connection before a new one is made, which
            ' also lets the same path be reopened.
            If _context IsNot Nothing Then
                _context.Dispose()
                _context = Nothing
            End If

            _context = New DatabaseContext(path)

            ' A file with no schema gets a full schema. An existing one is migrated and then
            ' reports the version read back afterwards, for example "Database loaded (schema
            ' v3)" when GetSchemaVersion returns 3.
            If Not _context.DatabaseExists() Then
                _context.InitializeDatabase()
                lblStatus.Text = "Created new database"
            Else
                _context.RunMigrations()
                Dim version = _context.GetSchemaVersion()
                lblStatus.Text = $"Database loaded (schema v{version})"
            End If

            ' Initialize repositories
            _supplierRepo = New SupplierRepository(_context)
            ' Every repository is recreated on the new context so that none keeps using the
            ' disposed one.
            _wireRepo = New WireTypeRepository(_context)
            _vcidRepo = New VCIDSizeRepository(_context)
            _magnetMatRepo = New MagnetMaterialRepository(_context)
            _formerRepo = New FormerMaterialRepository(_context)
            _collarRepo = New CollarMaterialRepository(_context)
            _backPlateRepo = New BackPlateRepository(_context)
            _frontPlateRepo = New FrontPlateRepository(_context)
            _magnetPartRepo = New MagnetPartRepository(_context)
            _coneRepo = New ConeRepository(_context)
            _coneSizeRepo = New ConeSizeRepository(_context)
            _spiderRepo = New SpiderRepository(_context)
            _bhRepo = New MaterialBHRepository(_context)
            _leadWireRepo = New LeadWireMaterialRepository(_context)
            _wireConductorRepo = New WireConductorRepository(_context)
            _shortingRepo = New ShortingMaterialRepository(_context)

            ' Load suppliers
            LoadSuppliers()

            ' These three steps run only when everything above succeeded, so a failed open
            ' never replaces the saved path or enables the controls.
            lblDatabasePath.Text = path
            EnableControls(True)
            SaveLastDatabasePath(path)

        Catch ex As Exception
            If _context IsNot Nothing Then
                _context.Dispose()
                _context = Nothing
            End If
            _supplierRepo = Nothing
            EnableControls(False)
            MessageBox.Show($"Error opening database: {ex.Message}", "Error",
                           MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub LoadSuppliers()
        ' No repository means no database is open; the combo box is left unchanged.
        If _supplierRepo Is Nothing Then Return

        Dim suppliers As List(Of Supplier)

        ' Filter suppliers by category if provided
        If Not String.IsNullOrEmpty(_currentTable) Then
            ' Asks the repository only for suppliers tied to _currentTable.
            suppliers = _supplierRepo.GetForTable(_currentTable)
        Else
            suppliers = _supplierRepo.GetAll()
        End If

        cboSupplier.ItemsSource = suppliers
        ' With an empty list, the combo box is emptied but _currentSupplierId keeps its
        ' previous value, and later imports still use that id.
        If suppliers.Count > 0 Then
            cboSupplier.SelectedIndex = 0
            _currentSupplierId = suppliers(0).Id
        End If
    End Sub

    ''' <summary>
    ''' Switches the editing buttons, the category tree and the supplier combo box together. The
    ''' notes button, the check boxes and the category combo box are not touched.
    ''' </summary>
    Private Sub EnableControls(enabled As Boolean)
        btnNew.IsEnabled = enabled
        btnDelete.IsEnabled = enabled
        btnDeleteAll.IsEnabled = enabled
        btnSaveSort.IsEnabled = enabled
        btnImport.IsEnabled = enabled
        btnExport.IsEnabled = enabled
        treeCategories.IsEnabled = enabled
        cboSupplier.IsEnabled = enabled
    End Sub

    ''' <summary>
    ''' The Data folder under the executable is created if needed so that the dialog can start
    ''' there. OpenDatabase builds the schema for a new path; if an existing file is chosen,
    ''' that file is opened and migrated, not emptied.
    ''' </summary>
    Private Sub NewDatabase_Click(sender As Object, e As RoutedEventArgs)
        ' Create dialog to name new database
        Dim dataDir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        If Not Directory.Exists(dataDir) Then
            Directory.CreateDirectory(dataDir)
        End If

        Dim dialog As New SaveFileDialog With {
            .Filter = "FenneLio Database (*.db)|*.db|All Files (*.*)|*.*",
            .DefaultExt = ".db",
            .FileName = "FenneLio.db",
            .InitialDirectory = dataDir
        }

        If dialog.ShowDialog() = True Then
            OpenDatabase(dialog.FileName)
        End If
    End Sub

    Private Sub OpenDatabase_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Filter = "FenneLio Database (*.db)|*.db|All Files (*.*)|*.*",
            .DefaultExt = ".db"
        }

        ' Any file the user picks goes through OpenDatabase, so a file without the schema is
        ' initialised and one with it is migrated.
        If dialog.ShowDialog() = True Then
            OpenDatabase(dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Each selected file is sent to a repository chosen by its extension, and the record
    ''' counts the repositories return are added up. The supplier name is used only in the
    ''' messages; importers that take a supplier receive _currentSupplierId.
    ''' </summary>
    Private Sub ImportLegacy_Click(sender As Object, e As RoutedEventArgs)
        If _context Is Nothing Then
            MessageBox.Show("Please open or create a database first.", "No Database",
                           MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Get selected supplier
        Dim supplier = TryCast(cboSupplier.SelectedItem, Supplier)
        ' Shows "Default" when nothing is selected in the combo box.
        Dim supplierName = If(supplier?.Name, "Default")

        ' Confirm import into selected supplier
        Dim result = MessageBox.Show(
            $"Import files into supplier: {supplierName}" & vbCrLf & vbCrLf &
            "To import for a different supplier, cancel and select another supplier first.",
            "Confirm Import",
            MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If result <> MessageBoxResult.OK Then Return

        Dim dialog As New OpenFileDialog With {
            .Filter = "Legacy FenneLio Files (*.wir;*.vci;*.frm;*.mgl;*.bp;*.fp;*.mg;*.cn;*.sp;*.csd)|*.wir;*.vci;*.frm;*.mgl;*.bp;*.fp;*.mg;*.cn;*.sp;*.csd|All Files (*.*)|*.*",
            .Multiselect = True,
            .Title = "Import Legacy Files"
        }

        If dialog.ShowDialog() <> True Then Return

        Dim totalRecords As Integer = 0

        For Each filename In dialog.FileNames
            ' The extension is lowercased so that ".WIR" matches ".wir". The file name without
            ' its extension becomes tableName, so "Copper.wir" is imported with tableName
            ' "Copper".
            Dim ext = IO.Path.GetExtension(filename).ToLower()
            Dim tableName = IO.Path.GetFileNameWithoutExtension(filename)

            Try
                ' Only .wir, .bp, .fp, .mg, .cn and .sp pass a supplier id; .vci, .mgl, .frm
                ' and .csd do not. Files picked through "All Files" with any other extension
                ' match no case and are skipped without a message.
                Select Case ext
                    Case ".wir"
                        totalRecords += _wireRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".vci"
                        totalRecords += _vcidRepo.ImportFromLegacyFile(filename, tableName)
                    Case ".mgl"
                        totalRecords += _magnetMatRepo.ImportFromLegacyFile(filename, tableName)
                    Case ".frm"
                        totalRecords += _formerRepo.ImportFromLegacyFile(filename, tableName)
                    Case ".bp"
                        totalRecords += _backPlateRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".fp"
                        totalRecords += _frontPlateRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".mg"
                        totalRecords += _magnetPartRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".cn"
                        totalRecords += _coneRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".sp"
                        totalRecords += _spiderRepo.ImportFromLegacyFile(filename, _currentSupplierId, tableName)
                    Case ".csd"
                        totalRecords += _coneSizeRepo.ImportFromLegacyFile(filename, tableName)
                End Select
            Catch ex As Exception
                MessageBox.Show($"Error importing {IO.Path.GetFileName(filename)}: {ex.Message}",
                               "Import Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        Next

        ' FileNames.Length counts every selected file, including failed or skipped ones. For
        ' example, 12 records from one good .wir file plus one failing .cn file reports
        ' "Imported 12 records ... from 2 file(s)".
        MessageBox.Show($"Imported {totalRecords} records into '{supplierName}' from {dialog.FileNames.Length} file(s).",
                       "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)

        ' Refresh the current view
        RefreshCurrentTable()
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        ' Yes runs SaveAndSort_Click with no sender or arguments and then closes without
        ' checking the result. Cancel returns and leaves the window open; No closes straight
        ' away.
        If _hasUnsavedChanges Then
            Dim result = MessageBox.Show("You have unsaved changes. Save before exiting?",
                                        "Unsaved Changes", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            If result = MessageBoxResult.Cancel Then Return
            If result = MessageBoxResult.Yes Then SaveAndSort_Click(Nothing, Nothing)
        End If
        Me.Close()
    End Sub

    Private Sub ExportCSV_Click(sender As Object, e As RoutedEventArgs)
        ' Passes "csv" as the format to the shared export routine.
        ExportCurrentTable("csv")
    End Sub

    Private Sub ExportExcel_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Excel export will be implemented in a future version.",
                       "Coming Soon", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub CompactDatabase_Click(sender As Object, e As RoutedEventArgs)
        ' Does nothing, without a message, when no database is open.
        If _context Is Nothing Then Return

        Try
            ' SQLite's VACUUM rewrites the whole database file and drops free pages, so the
            ' file can shrink. It fails while a transaction is open on the connection, and
            ' that error reaches the catch below.
            _context.ExecuteNonQuery("VACUUM", Nothing)
            MessageBox.Show("Database compacted successfully.", "Compact Complete",
                           MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show($"Error compacting database: {ex.Message}", "Error",
                           MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("FenneLio Data Manager v1.0" & vbCrLf & vbCrLf &
                       "Database editor for FenneLio loudspeaker design data." & vbCrLf & vbCrLf &
                       "© 2025 Example Audio Works",
                       "About", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class
