Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ZenbeDor.FileIO.SpdFileService
Imports ZenbeDor.FileIO.FenneLioProjectManager
Imports ZenbeDor.FileIO
Imports ZenbeDor.GUI
Imports FenneLio.Data.DataLayer
Imports FenneLio.Data.Mappers
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports FenneLio.Data.Data

Partial Public Class MainWindow
    Inherits Window

    ' The non-modal Information viewer. Kept as a reference so a second click
    ' re-focuses it rather than opening another window.

    ' The non-modal Feedback composer. Kept as a reference so a second click
    ' re-focuses it rather than opening another window.

    ' Shared Specification-tab group-band colour (pale green).

    ' Specification-tab template state. True only while the specification template
    ' is being populated programmatically - used to suppress repaint and
    ' dirty-marking that would otherwise fire during the fill.

    ' ── Cyber palette (dark futuristic) ──

    ' ── Per-group design-tab accents ──

    ' Unselected design-group tab fill = the unified Package colour (#475569).

    ' Database Context — loaded at startup.

    ' Database-backed lookup lists. Loaded once at startup by
    ' InitializeDatabase; powered by repository GetForGui methods.

    ' Developer mode: diagnostic tabs hidden unless enabled.

    ' FEA tab group visibility.

    ' Inductance (L vs x) control availability.

    ' Locations probed for FenneLio.db, reported in the load-failure diagnostic so a
    ' non-technical user can see exactly where FenneLio looked.

    ' Guards the one-time wiring of the database-status label's click handler.
    ' Full BH material lists (magnet + steel) for the Gap 1 pole picker.

    ' True while design tabs are being populated from a file load - suppresses
    ' plus-tab re-creation while the plus tab is still in the TabItems.

    ' Min window size: the window is grown at runtime so the entire ribbon fits and
    ' nothing shrinks below this size.

    ' ── Fringe sweep in-flight cancellation ──

    ' ── Le Sweep results grid constants ──
    ' Traffic-light cell shading for the Le Sweep results grid (swept Le column).
    ' Matching soft cell backgrounds (pale tints of the accents) so the filled
    ' design rows stay legible.
    ' ── Tab configuration ──


    ' ── Comparison tab accent ──
    ' Cyan/teal accent used for the Comparison tab header and selected state.

    ' SPD data per design-tab (read-only). Keyed by the design-tab data object.




    ''' <summary>
    ''' InitializeComponent runs first so lblStatus and DesignTabs exist before InitializeDatabase
    ''' reports status. A failed load shows a modal message box here, before the window itself is
    ''' shown. The blank project is created only after the database step, and _plusTab exists before
    ''' AddNewDesignTab runs.
    ''' </summary>
    Public Sub New(settings As AppSettings)
        InitializeComponent()

        ' A Nothing argument is replaced with default settings rather than rejected.
        _appSettings = If(settings, New AppSettings())

        ' Load the database for this instance of FenneLio.

        InitializeDatabase()

        ' Start with a blank project
        _currentProject = New FenneLioProject()
        ' Runs after _currentProject is assigned.
        UpdateProjectTitle()

        CreatePlusTab()
        AddNewDesignTab()
        ' Makes the first design tab the active one at startup.
        DesignTabs.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' FindResource throws if the PlusTabStyle key cannot be found, and TryCast gives Nothing if
    ''' the resource is not a Style.
    ''' </summary>
    Private Sub CreatePlusTab()
        _plusTab = New TabItem()
        _plusTab.Style = TryCast(FindResource("PlusTabStyle"), System.Windows.Style)
        _plusTab.Header = "+"
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: resolve the path, open and check the context, run migrations,
    ''' build repositories, load wire data, read preferences and lookup lists, initialise the fringe
    ''' readers, then mark the database loaded. Any exception in the outer Try goes to
    ''' HandleDatabaseUnavailable. If the user picks OK there, BrowseForDatabase calls this method
    ''' again with the chosen file, so failures can repeat until a load succeeds or the user
    ''' cancels.
    ''' </summary>
    Private Sub InitializeDatabase(Optional explicitPath As String = Nothing)

        Try
            ' An empty explicitPath is treated like Nothing and triggers the search. A supplied
            ' path skips FindDatabasePath, so _dbSearchedPaths keeps the list from the previous
            ' search.
            Dim dbPath As String = If(String.IsNullOrEmpty(explicitPath), FindDatabasePath(), explicitPath)

            ' Nothing found in any predefined location: report a load-failure
            ' diagnostic, explain the problem, and offer to locate FenneLio.db manually.
            If String.IsNullOrEmpty(dbPath) Then
                ' Returning here leaves _databaseLoaded False and every repository and lookup list
                ' untouched.
                HandleDatabaseUnavailable("No FenneLio.db file was found.")
                Return
            End If

            ' A file was found, but it may not be a usable database.
            _dbContext = New DatabaseContext(dbPath)

            ' The context is dropped so nothing later uses a connection to a file that failed the
            ' existence check.
            If Not _dbContext.DatabaseExists() Then
                _dbContext = Nothing
                HandleDatabaseUnavailable("A database file was found but could not be opened:" & vbCrLf & "  " & dbPath)
                Return
            End If

            ' Migrations run before any repository is built or queried.
            _dbContext.RunMigrations()

            _wireRepo = New WireTypeRepository(_dbContext)
            _vcidRepo = New VCIDSizeRepository(_dbContext)
            _formerRepo = New FormerMaterialRepository(_dbContext)
            _collarRepo = New CollarMaterialRepository(_dbContext)

            ' Wire conductor data — load at startup so the
            ' wire-suggestion code can read from the database rather
            ' than falling back to its hardcoded list. Wrapped in
            ' its own Try so if these tables don't exist yet (e.g.
            ' first run after upgrading), the rest of the database
            ' load is unaffected.
            Try
                Dim wCondRepo As New WireConductorRepository(_dbContext)
                Dim condRows = wCondRepo.GetConductors()
                ' Each row becomes a five-field tuple in the order Name, Rho100_uOhm_cm,
                ' Density_gcm3, DrawA, DrawB, which is the shape passed to
                ' WireCalculator.LoadFromDatabase.
                Dim conductors = condRows.Select(
                    Function(r) (r.Name, r.Rho100_uOhm_cm, r.Density_gcm3,
                                  r.DrawA, r.DrawB)).ToList()
                Dim gradeRows = wCondRepo.GetBuildGrades()
                Dim grades = gradeRows.Select(
                    Function(r) (r.GradeName, r.BuildA_um, r.BuildB_um)).ToList()
                ' Conductors and grades are handed over together, so if either query throws, the
                ' calculator is not loaded at all.
                Calculations.WireCalculator.LoadFromDatabase(conductors, grades)
                ' Loads the enamel list from the database
                _enamelTypes = wCondRepo.GetInsulationNames()
            Catch
                ' Swallow — the hardcoded fallback in WireCalculator
                ' remains active.
            End Try

            _magnetMatRepo = New MagnetMaterialRepository(_dbContext)
            _bhRepo = New MaterialBHRepository(_dbContext)
            _coneSizeRepo = New ConeSizeRepository(_dbContext)
            _supplierRepo = New SupplierRepository(_dbContext)
            _frontPlateRepo = New FrontPlateRepository(_dbContext)
            _backPlateRepo = New BackPlateRepository(_dbContext)
            _magnetPartRepo = New MagnetPartRepository(_dbContext)
            _shortingMatRepo = New ShortingMaterialRepository(_dbContext)
            _prefsRepo = New PreferencesRepository(_dbContext)
            ' Unless the user-chosen flag is exactly "1", the stored unit is reset to cm2 on every
            ' load. For example, a stored unit other than cm2 with an empty flag is overwritten,
            ' while the same unit with flag "1" is kept.
            Dim userUnitChange = _prefsRepo.GetValue("Sd_DisplayUnit_UserChosen", "")
            If userUnitChange <> "1" Then
                _prefsRepo.SetValue("Sd_DisplayUnit", "cm2", "Units")
            End If
            ' Read after the possible reset, so it reflects the value just written.
            _sdDisplayUnit = _prefsRepo.GetValue("Sd_DisplayUnit", "cm2")
            _wireTypeNames = _wireRepo.GetIncludedCategoryNames()
            _vcidSizes = _vcidRepo.GetForGui()
            _formerMaterials = _formerRepo.GetDefaultCategoryItems()
            _collarMaterials = _collarRepo.GetForGui()
            _shortingMaterials = _shortingMatRepo.GetNamesForGui()
            ' BH material lists drive the magnet Pole 1 / Pole 2 pickers in
            ' the Gap 1 Le calculator, loaded from the MaterialBHRepository.
            _magnetMaterials = _bhRepo.GetMagnetMaterialNames()
            _steelMaterials = _bhRepo.GetSteelMaterialNames()
            _coneSizes = _coneSizeRepo.GetIncludedSizeNames()

            ' "None" is added at the front only when missing, so reloading does not duplicate it.
            ' If the repository already returns it, it stays in its returned position.
            If Not _collarMaterials.Contains("None") Then
                _collarMaterials.Insert(0, "None")
            End If

            ' Initialise the fringe profile readers so they read
            ' from the database.
            Calculations.FringeProfileReader.Initialise(_dbContext)
            ' Both fringe readers receive the same context; this happens after the lists load, so
            ' a failure in a list query leaves them uninitialised.
            Calculations.CYokeFringeProfileReader.Initialise(_dbContext)
            Calculations.FEMM.FemmInterface.Initialise(_dbContext)

            ' Reached only when every step above has succeeded. Passing dbPath makes the status
            ' label show the file name, with the full path as its tooltip.
            _databaseLoaded = True
            ShowDatabaseStatus(dbPath)

        Catch ex As Exception
            ' The exception text is added to the user message and the diagnostic. Repositories and
            ' lists already assigned before the throw keep their values.
            _dbContext = Nothing
            HandleDatabaseUnavailable("The database could not be read." & vbCrLf & "  " & ex.Message)

        End Try
    End Sub

    ' Called whenever the database cannot be found or used. Records a diagnostic
    ' file, explains the situation to the user in plain terms, and - if the user
    ' chooses - opens a file browser so they can locate FenneLio.db themselves.
    Private Sub HandleDatabaseUnavailable(reason As String)
        ' The status label turns red before the modal message appears, so the warning is already
        ' visible behind the dialog and stays after Cancel.
        _databaseLoaded = False
        ShowDatabaseStatus()
        WriteDatabaseDiagnostic(reason)

        Dim msg As New Text.StringBuilder()
        msg.AppendLine("FenneLio could not load its database.")
        msg.AppendLine()
        msg.AppendLine(reason)
        msg.AppendLine()
        msg.AppendLine("Locations searched:")
        ' A placeholder keeps the section readable when no search has recorded any paths.
        If _dbSearchedPaths.Count = 0 Then
            msg.AppendLine("  (none)")
        Else
            For Each p As String In _dbSearchedPaths
                msg.AppendLine("  " & p)
            Next
        End If
        msg.AppendLine()
        msg.AppendLine("Without the database FenneLio cannot calculate. No materials, BH curves")
        msg.AppendLine("or fringe profiles are available, and the material lists will be empty.")
        msg.AppendLine()
        msg.AppendLine("Choose OK to locate FenneLio.db yourself, or Cancel to continue without it.")

        Dim result = System.Windows.MessageBox.Show(msg.ToString(),
                                                    "FenneLio — Database Not Loaded",
                                                    MessageBoxButton.OKCancel,
                                                    MessageBoxImage.Warning)
        ' Cancel leaves the application running with no database. OK starts the browse-and-reload
        ' cycle.
        If result = MessageBoxResult.OK Then
            BrowseForDatabase()
        End If
    End Sub

    ' Opens a file-browser so the user can point FenneLio at FenneLio.db manually. On a
    ' successful choice the database is re-initialised, and - if that brings the
    ' database online - the material collections are reloaded.
    Private Sub BrowseForDatabase()
        ' CheckFileExists means the dialog only returns paths to existing files, and the FenneLio.db
        ' filter is listed first so it is the default filter.
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Title = "Locate the FenneLio database",
            .Filter = "FenneLio database (FenneLio.db)|FenneLio.db|Database files (*.db)|*.db|All files (*.*)|*.*",
            .CheckFileExists = True
        }
        ' Cancelling the dialog ends here, leaving the current database state as it was.
        If dialog.ShowDialog() <> True Then Return

        ' Remember the chosen path so future startups can find it without searching.
        Try
            ' This is the file that FindDatabasePath reads in its third step. It is written before
            ' the chosen file is opened, so a file that later fails to load is still recorded.
            ' Write errors such as a read-only base directory are ignored.
            System.IO.File.WriteAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FenneLioDataManager.settings"), dialog.FileName)
        Catch
        End Try

        ' Re-enters the full load. On failure this shows the warning again and can lead back here.
        InitializeDatabase(dialog.FileName)

        ' The collections are only reloaded after a successful load, so a failed pick leaves them
        ' unchanged.
        If _databaseLoaded Then
            RefreshFromDatabase()
        End If
    End Sub

    ' Drives the database-status indicator on the main window: a faint label
    ' (lblStatus in the XAML) that names the loaded database, or - when the
    ' database could not be loaded - a red warning. Clicking the red warning opens
    ' the locate-your-database dialog. Passing Nothing for dbPath refreshes the
    ' display from the current state.
    Private Sub ShowDatabaseStatus(Optional dbPath As String = Nothing)
        ' Any error while updating the label is swallowed, so status display never interrupts
        ' loading.
        Try
            If lblStatus Is Nothing Then Return

            If _databaseLoaded Then
                ' In the shown calls, a path is passed only after a successful load; with no
                ' argument, Path.GetFileName(Nothing) would leave the label reading just
                ' "Database: ".
                lblStatus.Text = "Database: " & System.IO.Path.GetFileName(dbPath)
                lblStatus.Foreground = New System.Windows.Media.SolidColorBrush(DarkTextMuted)
                lblStatus.ToolTip = dbPath
            Else
                lblStatus.Text = "DATABASE NOT LOADED — calculations unavailable. Click here to locate FenneLio.db"
                lblStatus.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
                lblStatus.ToolTip = "FenneLio could not find its database. Click to browse for FenneLio.db"
            End If

            ' Wire the click-to-browse behaviour once.
            If Not _dbStatusClickAttached Then
                AddHandler lblStatus.MouseLeftButtonUp,
                    Sub(s As Object, e As System.Windows.Input.MouseButtonEventArgs)
                        If Not _databaseLoaded Then
                            BrowseForDatabase()
                        End If
                    End Sub
                ' The hand cursor is set once and stays even after the label switches to the
                ' loaded message.
                lblStatus.Cursor = System.Windows.Input.Cursors.Hand
                _dbStatusClickAttached = True
            End If
        Catch
        End Try
    End Sub

    ' Writes a load-failure diagnostic file so developers/debuggers can see exactly
    ' where FenneLio looked and what went wrong. Best-effort - never throws.
    Private Sub WriteDatabaseDiagnostic(reason As String)
        ' Writing happens only when the fixed diagnostic folder already exists; otherwise the
        ' method returns silently. The same file name is used every time, so each failure
        ' overwrites the previous report.
        Try
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files\"
            If Not System.IO.Directory.Exists(diagDir) Then Return

            Dim sb As New Text.StringBuilder()
            sb.AppendLine("FenneLio database load failure")
            ' Uses local time.
            sb.AppendLine("Time      : " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine("BaseDir   : " & AppDomain.CurrentDomain.BaseDirectory)
            sb.AppendLine("Reason    : " & reason)
            sb.AppendLine("Searched  :")
            For Each p As String In _dbSearchedPaths
                sb.AppendLine("  " & p)
            Next

            System.IO.File.WriteAllText(System.IO.Path.Combine(diagDir, "DatabaseLoad_Failure.txt"), sb.ToString())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The first existing file wins, so a database in the Data subfolder takes priority over one in
    ''' the base directory or a recorded path.
    ''' </summary>
    Private Function FindDatabasePath() As String
        ' Locates FenneLio.db. The Data subfolder is searched first, then the
        ' application base directory, then a path recorded by a previous manual
        ' selection. Every location tried is recorded in _dbSearchedPaths for the
        ' load-failure diagnostic.
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Clearing first makes the list describe only this search.
        _dbSearchedPaths.Clear()

        ' 1. Preferred location: FenneLio.db in the Data subfolder.
        Dim dataPath As String = System.IO.Path.Combine(baseDir, "Data", "FenneLio.db")
        _dbSearchedPaths.Add(dataPath)
        If System.IO.File.Exists(dataPath) Then Return dataPath

        ' 2. Legacy location: FenneLio.db in the application base directory.
        Dim basePath As String = System.IO.Path.Combine(baseDir, "FenneLio.db")
        _dbSearchedPaths.Add(basePath)
        If System.IO.File.Exists(basePath) Then Return basePath

        ' 3. A path recorded by a previous manual selection via BrowseForDatabase.
        Dim settingsPath As String = System.IO.Path.Combine(baseDir, "FenneLioDataManager.settings")
        ' The settings file is listed with a label. The path it records is added only when the
        ' settings file exists.
        _dbSearchedPaths.Add(settingsPath & "  (recorded last-used path)")
        If System.IO.File.Exists(settingsPath) Then
            ' Trim strips the surrounding whitespace and line breaks. An empty settings file
            ' yields an empty path, which fails the File.Exists check, so the search ends with
            ' Nothing.
            Dim recorded As String = System.IO.File.ReadAllText(settingsPath).Trim()
            _dbSearchedPaths.Add(recorded)
            If System.IO.File.Exists(recorded) Then Return recorded
        End If

        ' InitializeDatabase treats Nothing as "not found" and reports "No FenneLio.db file was
        ' found."
        Return Nothing
    End Function


End Class
