Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Windows.Controls
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.Windows.Media            ' needed for Color / Brush
Imports System.Windows.Input
Imports ZenbeDor.Calibration
Imports ZenbeDor.Calculations ' for loudspeaker maths
Imports Microsoft.Win32
Imports System.Windows
Imports ExcelDataReader


Partial Public Class MainWindow
    Inherits Window

#Region "Excel Load & Run"

    ''' <summary>
    ''' Asks for a comparison workbook, shows its path and copies any measured Bg and BL into the
    ''' "_Meas" cells; OnExcelRunClick later fills the "_Roters" and "_BH" cells of the same rows.
    ''' </summary>
    Private Sub OnExcelLoadClick(designData As DesignTabData)
        ' The selected path is shown in the "Cmp_XlPath" TextBlock
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
        .Filter = "Excel Files (*.xls;*.xlsx)|*.xls;*.xlsx|All Files (*.*)|*.*",
        .Title = "Open FenneLio Comparison Excel Sheet"
    }
        ' A cancelled dialog returns before anything changes, so the path label and measured cells
        ' keep their old text.
        If dlg.ShowDialog() <> True Then Return

        ' Show the selected path in the comparison label
        Dim lbl = TryCast(designData.Controls("Cmp_XlPath"), TextBlock)
        ' The path is written before the import, so it stays shown even when reading the workbook
        ' fails.
        If lbl IsNot Nothing Then lbl.Text = dlg.FileName

        ' Load and populate baseline columns from Excel
        Try
            Dim importer As New ExcelImporter()
            Dim xlDes = ExcelImporter.Load(dlg.FileName)
            ' Populate XlBg/XlBL from Excel baseline measurements
            If xlDes.MeasuredBg > 0 Then SetXlMeas(designData, "XlBg", xlDes.MeasuredBg.ToString("F3"))
            If xlDes.MeasuredBL > 0 Then SetXlMeas(designData, "XlBL", xlDes.MeasuredBL.ToString("F3"))
        Catch ex As Exception
            ' A failed read is only a warning, because the Roters and B-H comparison does not
            ' depend on the workbook.
            MessageBox.Show("Could not read the Excel file." & vbCrLf & vbCrLf &
                        "You can still click 'Run Both Calculations' to compare Roters vs B-H." & vbCrLf & vbCrLf &
                        "Detail: " & ex.Message, "Excel Load Warning",
                        MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Runs both motor models on the tab's part sizes and writes their results side by side. Roters
    ''' values always fill the "_Roters" cells, and B-H values fill the "_BH" cells only when the
    ''' solver converges. The method then updates the fringe database note and badge.
    ''' </summary>
    Private Sub OnExcelRunClick(designData As DesignTabData)
        Try
            ' ── Collect motor part values ────────────────────────────────
            Dim fpOD = GetNumericValue(designData, "FPOD")
            Dim fpID = GetNumericValue(designData, "FPID")
            Dim fpTH = GetNumericValue(designData, "FPTH")
            Dim mgOD = GetNumericValue(designData, "MGOD")
            Dim mgID = GetNumericValue(designData, "MGID")
            Dim mgTH = GetNumericValue(designData, "MGTH")
            Dim bpOD = GetNumericValue(designData, "BPOD")
            Dim bpTH = GetNumericValue(designData, "BPTH")
            Dim ppOD = GetNumericValue(designData, "PPOD")
            Dim ppEx = GetNumericValue(designData, "PPEX")
            Dim vhID = GetNumericValue(designData, "VHID")

            ' Only the four outer diameters are checked; a zero in any of them stops the run
            ' before either calculator is called, while zero IDs, thicknesses or pole extension
            ' pass through.
            If fpOD = 0 OrElse mgOD = 0 OrElse bpOD = 0 OrElse ppOD = 0 Then
                MessageBox.Show("Please fill in Motor Parts on the Initial Design page first.",
                            "No Motor Data", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            ' ── Resolve Br from database ─────────────────────────────────
            Dim Br As Double = 3900
            ' The recoil permeability is fixed here and is never read from the database.
            Dim Ur As Double = 1.05
            Dim magnetTypeName = GetComboValue(designData, "MagnetType")

            ' The Br default is kept when the repository is missing, no magnet type is chosen, the
            ' name is not found, or the lookup throws, because the empty Catch swallows the error.
            If _magnetMatRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(magnetTypeName) Then
                Try
                    Dim mm = _magnetMatRepo.GetByName(magnetTypeName)
                    If mm IsNot Nothing Then
                        ' Scales the stored Br by size. A value of 1.2 is below 2, so it becomes
                        ' 12000; 39 is below 100, so it becomes 39000; 3900 is kept as it is.
                        Br = If(mm.Br < 2, mm.Br * 10000, If(mm.Br < 100, mm.Br * 1000, mm.Br))
                    End If
                Catch
                End Try
            End If

            ' ── Roters calculation ───────────────────────────────────────
            Dim rotersInput = New MotorCalculator.MotorInput With {
            .FPOD = fpOD, .FPID = fpID, .FrontplateThickness = fpTH,
            .MGOD = mgOD, .MGID = mgID, .MagnetThickness = mgTH,
            .BPOD = bpOD, .BackplateThickness = bpTH,
            .PPOD = ppOD, .PPEX = ppEx, .PoleVentHoleID = vhID,
            .RemanentFluxInput = Br, .RecoilPermeability = Ur, .Bmax = 20160, .KneeFluxDensity = 16431,
            .SafetyFactor = 1.15, .Geometry = MotorCalculator.MotorGeometry.Standard
        }
            ' The Roters model takes Br as a number, while the B-H model below takes the magnet
            ' material by name and resolves it through _dbContext.
            Dim rotersResult = New MotorCalculator().Calculate(rotersInput)

            ' XlBg = Gap Flux density in Tesla
            ' XlBL = BL response in Tm
            Dim xlBg_T As Double = rotersResult.GapFluxDensity / 10000.0   ' G → T
            ' BL is not taken from rotersResult; it comes from whatever the "BL_TmS" output label
            ' currently shows, so it reflects the last calculation that filled that label.
            Dim xlBL_Tm As Double = 0
            ' BL_Tm is already computed — read from display
            If designData.OutputLabels.ContainsKey("BL_TmS") Then
                ' If the label is missing or its text does not parse, xlBL_Tm stays 0. The BL cell
                ' then shows "-", and ColorXlPair leaves the BL pair uncoloured.
                Double.TryParse(designData.OutputLabels("BL_TmS").Text, xlBL_Tm)
            End If

            ' ── B-H approach (same function for all, single solver) ──────
            Dim bhInput = New MotorCalculatorBH.MotorInputBH With {
            .FrontplateOD = fpOD, .FrontplateID = fpID, .FrontplateThickness = fpTH,
            .MagnetOD = mgOD, .MagnetID = mgID, .MagnetThickness = mgTH,
            .BackplateOD = bpOD, .BackplateThickness = bpTH,
            .PoleDiameter = ppOD, .PoleExtension = ppEx, .VentHoleID = vhID,
            .SteelMaterialName = "1010 Steel",
            .MagnetMaterialName = If(String.IsNullOrEmpty(magnetTypeName), "Ceramic 8", magnetTypeName),
            .Geometry = MotorCalculatorBH.MotorGeometry.Standard
        }
            ' The steel is always "1010 Steel", and the magnet falls back to "Ceramic 8" when no
            ' type is chosen, whereas the Roters run used the Br default in that case.
            Dim bhResult = MotorCalculatorBH.Calculate(bhInput, _dbContext)

            ' ── Populate baseline columns (XlBg / XlBL) ──────────────────
            ' These ALWAYS show from the Roters calc so users see a value
            ' even without loading an Excel file.
            SetXlRoters(designData, "XlBg", xlBg_T.ToString("F3"))
            ' Roters cells are written before the B-H result is checked, so they are filled even
            ' when the B-H solver fails.
            SetXlRoters(designData, "XlBL", If(xlBL_Tm > 0, xlBL_Tm.ToString("F3"), "-"))

            ' Xmax at low/high Re heating
            SetXlRoters(designData, "XlXmax82", If(rotersResult.Xmax82 > 0, rotersResult.Xmax82.ToString("F2"), "-"))
            SetXlRoters(designData, "XlXmax70", If(rotersResult.Xmax70 > 0, rotersResult.Xmax70.ToString("F2"), "-"))

            ' Saturations (%)
            SetXlRoters(designData, "XlFPSat", rotersResult.FrontplateSaturation.ToString("F1"))
            SetXlRoters(designData, "XlBPSat", rotersResult.BackplateSaturation.ToString("F1"))
            SetXlRoters(designData, "XlPoleSat", rotersResult.PoleSaturation.ToString("F1"))

            ' Gap W mm / Mag kg / Min BP mm
            SetXlRoters(designData, "XlGapW", rotersResult.GapWidth.ToString("F3"))
            SetXlRoters(designData, "XlMagWt", rotersResult.MagnetWeight.ToString("F1"))
            SetXlRoters(designData, "XlMinBP", rotersResult.MinimumBackplateThickness.ToString("F2"))

            ' When the solver does not converge, only the XlBg B-H cell gets the error text. The
            ' other B-H cells show "-" and the Bg and BL pairs lose their colours.
            If bhResult.Converged Then
                Dim bhBg_T As Double = bhResult.GapFluxDensity / 10000.0   ' G → T
                Dim bhBLx As Double = bhResult.IntegratedCoilB           ' Tm

                SetXlBH(designData, "XlBg", bhBg_T.ToString("F3"))
                SetXlBH(designData, "XlBL", bhBLx.ToString("F3"))

                ' Same row: B-H Xmax at low/high Re
                SetXlBH(designData, "XlXmax82", bhResult.Xmax82.ToString("F2"))
                SetXlBH(designData, "XlXmax70", bhResult.Xmax70.ToString("F2"))

                ' Same row: B-H Saturations
                SetXlBH(designData, "XlFPSat", bhResult.FrontplateSaturation.ToString("F1"))
                SetXlBH(designData, "XlBPSat", bhResult.BackplateSaturation.ToString("F1"))
                SetXlBH(designData, "XlPoleSat", bhResult.PoleSaturation.ToString("F1"))

                ' Same row: B-H Gap W / Mag kg / Min BP
                SetXlBH(designData, "XlGapW", bhResult.GapWidth.ToString("F3"))
                SetXlBH(designData, "XlMagWt", bhResult.MagnetWeight.ToString("F1"))
                SetXlBH(designData, "XlMinBP", bhResult.MinimumBackplateThickness.ToString("F2"))

                ' Color only Bg and BL pairs (the key validation values)
                ColorXlPair(designData, "XlBg", xlBg_T, bhBg_T, 3.0)
                ' BL uses a wider tolerance than Bg (5% against 3%), so each pair is graded in its
                ' own bands; for example, BL values of 2.000 and 2.080 differ by 4% and fall in
                ' BL's first band.
                ColorXlPair(designData, "XlBL", xlBL_Tm, bhBLx, 5.0)
            Else
                ' Shows the solver's own message when it gives one, otherwise a generic "No
                ' converge".
                SetXlBH(designData, "XlBg", If(String.IsNullOrEmpty(bhResult.ErrorMessage), "No converge", bhResult.ErrorMessage))
                For Each rowKey In {"XlBL", "XlXmax82", "XlXmax70", "XlFPSat", "XlBPSat", "XlPoleSat", "XlGapW", "XlMagWt", "XlMinBP"}
                    SetXlBH(designData, rowKey, "-")
                Next
                ' Give the Bg and BL pairs the foreground of a cell that is never coloured
                If designData.MotorTabOutputs.ContainsKey("XlGapW_Roters") Then
                    Dim plainBrush = designData.MotorTabOutputs("XlGapW_Roters").Foreground
                    For Each cellKey In {"XlBg_Roters", "XlBg_BH", "XlBL_Roters", "XlBL_BH"}
                        If designData.MotorTabOutputs.ContainsKey(cellKey) Then
                            designData.MotorTabOutputs(cellKey).Foreground = plainBrush
                        End If
                    Next
                End If
            End If

            ' ── Fringe profile source note ───────────────────────────────
            Dim lblPath = TryCast(designData.Controls("Cmp_XlPath"), TextBlock)
            If lblPath IsNot Nothing Then
                ' FringeProfileReader's loaded state is shared, so this note reflects whatever
                ' loaded it before this run.
                Dim fringeInfo = If(FringeProfileReader.IsLoaded,
                    $"Fringe DB: {FringeProfileReader.ProfileCount} profiles",
                    "Fringe DB: not loaded — approximation used")

                ' Replace or append the fringe info to the file path text
                Dim existingText As String = lblPath.Text
                ' Keeps a single fringe note on the label. For example, "a file name  |  Fringe
                ' DB: 12 profiles" is cut back to "a file name" and the current note is appended,
                ' so repeated runs do not stack notes.
                If existingText.Contains("|  Fringe DB:") Then
                    ' Already has fringe info — strip and re-add
                    lblPath.Text = existingText.Substring(0,
                existingText.IndexOf("|  Fringe DB:")).TrimEnd() &
                "  |  " & fringeInfo
                ElseIf existingText.Contains("|  FTB2:") Then
                    ' Backward compat: strip old FTB2 text
                    lblPath.Text = existingText.Substring(0,
                existingText.IndexOf("|  FTB2:")).TrimEnd() &
                "  |  " & fringeInfo
                ElseIf String.IsNullOrWhiteSpace(existingText) OrElse
               existingText.StartsWith("No Excel") Then
                    lblPath.Text = fringeInfo
                Else
                    lblPath.Text = existingText & "  |  " & fringeInfo
                End If
            End If
            ' Fringe badge
            Dim fb = TryCast(designData.Controls("Cmp_FTB2Badge"), Border)
            Dim fbt = TryCast(designData.Controls("Cmp_FTB2BadgeText"), TextBlock)
            ' The badge is updated only when both its border and its text controls exist on this
            ' tab.
            If fb IsNot Nothing AndAlso fbt IsNot Nothing Then
                Dim loaded = FringeProfileReader.IsLoaded
                fb.Background = New SolidColorBrush(
                If(loaded, Color.FromRgb(22, 163, 74), Color.FromRgb(217, 119, 6)))
                fbt.Text = If(loaded,
                    $"Fringe DB ✓  {FringeProfileReader.ProfileCount} profiles",
                    "Fringe DB ✗  Not loaded")
            End If

        Catch ex As Exception
            ' Any exception aborts the rest of the run, and cells already written in this run keep
            ' their new values.
            MessageBox.Show("Calculation error: " & ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Writes to the "_Roters" cell for a row key; a missing cell is skipped without error, which
    ''' lets tabs omit rows.
    ''' </summary>
    Private Sub SetXlRoters(dd As DesignTabData, key As String, val As String)
        If dd.MotorTabOutputs.ContainsKey(key & "_Roters") Then
            dd.MotorTabOutputs(key & "_Roters").Text = val
        End If
    End Sub

    ''' <summary>
    ''' Same as SetXlRoters, but for the "_BH" cell of the row.
    ''' </summary>
    Private Sub SetXlBH(dd As DesignTabData, key As String, val As String)
        If dd.MotorTabOutputs.ContainsKey(key & "_BH") Then
            dd.MotorTabOutputs(key & "_BH").Text = val
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the "_Meas" cell, which holds the value read from the comparison workbook.
    ''' </summary>
    Private Sub SetXlMeas(dd As DesignTabData, key As String, val As String)
        If dd.MotorTabOutputs.ContainsKey(key & "_Meas") Then
            dd.MotorTabOutputs(key & "_Meas").Text = val
        End If
    End Sub

    ''' <summary>
    ''' Grades how far the B-H value is from the Roters value and gives both cells of the row the
    ''' same foreground brush.
    ''' </summary>
    Private Sub ColorXlPair(dd As DesignTabData, key As String,
                        rotersVal As Double, bhVal As Double, warnPct As Double)
        ' A zero Roters value would divide by zero, so the pair keeps its current colours.
        If rotersVal = 0 Then Return
        ' The difference is relative to the Roters value. For example, 1.000 against 1.040 gives
        ' 4%; with warnPct 3 that is neither below 3 nor at or above 9, so the middle colour is
        ' used.
        Dim pctDiff = Math.Abs((bhVal - rotersVal) / rotersVal) * 100
        Dim col As Color
        If pctDiff < warnPct Then
            col = Color.FromRgb(110, 231, 183)
        ElseIf pctDiff < warnPct * 3 Then
            col = Color.FromRgb(245, 166, 35)
        Else
            col = Color.FromRgb(248, 113, 113)
        End If
        For Each suffix In {"_Roters", "_BH"}
            If dd.MotorTabOutputs.ContainsKey(key & suffix) Then
                dd.MotorTabOutputs(key & suffix).Foreground = New SolidColorBrush(col)
            End If
        Next
    End Sub
#End Region

#Region "Layout"

    Public Sub InitializeComponent()
        AddHandler Me.SourceInitialized, AddressOf RestoreWindowBounds
        AddHandler Me.Loaded, AddressOf MainWindow_Loaded
        AddHandler Me.Closing, AddressOf SaveWindowBounds

        ' Every TextBox selects its content on focus
        Dim textBoxStyle As New Style(GetType(TextBox))
        textBoxStyle.Setters.Add(New EventSetter(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf TextBox_Universal_GotFocus)))
        Resources.Add(GetType(TextBox), textBoxStyle)

        Dim addItem = Sub(parent As MenuItem, header As String, handler As RoutedEventHandler)
                          Dim item As New MenuItem With {.Header = header}
                          AddHandler item.Click, handler
                          parent.Items.Add(item)
                      End Sub

        Dim mainMenu As New Menu()

        Dim fileMenu As New MenuItem With {.Header = "_File"}
        addItem(fileMenu, "_New", New RoutedEventHandler(AddressOf FileNew))
        addItem(fileMenu, "_Open Design...", New RoutedEventHandler(AddressOf FileOpenDesign))
        addItem(fileMenu, "_Save Design", New RoutedEventHandler(AddressOf FileSaveDesign))
        addItem(fileMenu, "Save Design _As...", New RoutedEventHandler(AddressOf FileSaveDesignAs))
        addItem(fileMenu, "Open...", New RoutedEventHandler(AddressOf FileOpen))
        addItem(fileMenu, "Save", New RoutedEventHandler(AddressOf FileSave))
        addItem(fileMenu, "Save As...", New RoutedEventHandler(AddressOf FileSaveAs))
        addItem(fileMenu, "_Import SPD...", New RoutedEventHandler(AddressOf FileImportSPD))
        addItem(fileMenu, "E_xit", New RoutedEventHandler(AddressOf FileExit))
        mainMenu.Items.Add(fileMenu)

        Dim editMenu As New MenuItem With {.Header = "_Edit"}
        addItem(editMenu, "_Copy", New RoutedEventHandler(AddressOf EditCopy))
        addItem(editMenu, "_Paste", New RoutedEventHandler(AddressOf EditPaste))
        mainMenu.Items.Add(editMenu)

        Dim viewMenu As New MenuItem With {.Header = "_View"}
        addItem(viewMenu, "Toggle _Overview", New RoutedEventHandler(AddressOf ViewToggleOverview))
        addItem(viewMenu, "_Reset Layout", New RoutedEventHandler(AddressOf ViewResetLayout))
        mainMenu.Items.Add(viewMenu)

        Dim toolsMenu As New MenuItem With {.Header = "_Tools"}
        addItem(toolsMenu, "_Database Manager...", New RoutedEventHandler(AddressOf OpenDatabaseManager))
        addItem(toolsMenu, "_Options...", New RoutedEventHandler(AddressOf ShowOptions))
        mainMenu.Items.Add(toolsMenu)

        Dim helpMenu As New MenuItem With {.Header = "_Help"}
        addItem(helpMenu, "_User Guide", New RoutedEventHandler(AddressOf HelpUserGuide))
        addItem(helpMenu, "Keyboard _Shortcuts", New RoutedEventHandler(AddressOf HelpShortcuts))
        addItem(helpMenu, "_Report a Bug...", New RoutedEventHandler(AddressOf HelpReportBug))
        addItem(helpMenu, "Request a _Feature...", New RoutedEventHandler(AddressOf HelpRequestFeature))
        addItem(helpMenu, "_Known Issues", New RoutedEventHandler(AddressOf HelpKnownIssues))
        addItem(helpMenu, "_About", New RoutedEventHandler(AddressOf HelpAbout))
        mainMenu.Items.Add(helpMenu)

        DesignTabs = New TabControl()
        AddHandler DesignTabs.SelectionChanged, AddressOf DesignTabs_SelectionChanged

        Dim statusBar As New System.Windows.Controls.Primitives.StatusBar()
        lblStatus = New TextBlock()
        statusBar.Items.Add(New System.Windows.Controls.Primitives.StatusBarItem With {.Content = lblStatus})
        lblStatusGapB = New TextBlock()
        statusBar.Items.Add(New System.Windows.Controls.Primitives.StatusBarItem With {.Content = lblStatusGapB})

        Dim root As New Grid()
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        ' Four rows, status bar last in row 3: ApplyMeasuredMinimumWindowSize reads rows 0, 1 and 3
        ' and re-queues itself until the root grid has four.
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Grid.SetRow(mainMenu, 0)
        Grid.SetRow(DesignTabs, 1)
        Grid.SetRow(statusBar, 3)
        root.Children.Add(mainMenu)
        root.Children.Add(DesignTabs)
        root.Children.Add(statusBar)
        Content = root
    End Sub

#End Region

#Region "Range filters — suggest values within standard after OD entry"

    ''' <summary>
    ''' Asks GetFilteredValues for front plate thickness suggestions matching the entered OD; the
    ''' magnet and back plate versions below differ only in the category name.
    ''' </summary>
    Private Function GetFrontPlateThicknesses(od As String) As String()
        Return GetFilteredValues("FrontPlate", "Thickness", od, Nothing)
    End Function

    Private Function GetMagnetThicknesses(od As String) As String()
        Return GetFilteredValues("MagnetPart", "Thickness", od, Nothing)
    End Function

    Private Function GetBackPlateThicknesses(od As String) As String()
        Return GetFilteredValues("BackPlate", "Thickness", od, Nothing)
    End Function

#End Region

#Region "Calibration repository helpers"

    ''' <summary>
    ''' A checkbox must be registered under the preset's Name, or the dictionary lookup throws;
    ''' IsChecked also must hold a value, since .Value is read directly.
    ''' </summary>
    Private Function IsPresetChecked(p As GeometryPreset) As Boolean
        Return _calSuitePresetChecks(p.Name).IsChecked.Value
    End Function

    ''' <summary>
    ''' The same rules as IsPresetChecked apply, using the material name as the key.
    ''' </summary>
    Private Function IsMaterialChecked(m As String) As Boolean
        Return _calSuiteMaterialChecks(m).IsChecked.Value
    End Function

    ''' <summary>
    ''' Can be called from a worker thread. Dispatcher.Invoke runs the update on the UI thread and
    ''' blocks the caller until it has finished, so progress appears in order.
    ''' </summary>
    Private Sub ReportProgress(currentTest As Integer, totalTests As Integer, label As String)
        Dim updater As New CalibrationProgressUpdater(Nothing) With {
            .Owner = Me,
            .CurrentIndex = currentTest,
            .TotalTests = totalTests,
            .TestName = label
        }
        Dispatcher.Invoke(New Action(AddressOf updater.UpdateProgress))
    End Sub

    ''' <summary>
    ''' Marshals a status message to the UI thread in the same blocking way as ReportProgress.
    ''' </summary>
    Private Sub ReportStatus(msg As String)
        Dim updater As New CalibrationStatusUpdater(Nothing) With {
            .Owner = Me,
            .StatusText = msg
        }
        Dispatcher.Invoke(New Action(AddressOf updater.ApplyStatus))
    End Sub

    ''' <summary>
    ''' Hands the finished results and output paths to the UI thread through a blocking
    ''' Dispatcher.Invoke.
    ''' </summary>
    Private Sub SaveCalibrationResults(results As List(Of CalibrationResult), csvPath As String, logPath As String)
        Dim completion As New CalibrationCompletion(Nothing) With {
            .Owner = Me,
            .Results = results,
            .CsvPath = csvPath,
            .LogPath = logPath
        }
        Dispatcher.Invoke(New Action(AddressOf completion.ApplyCompletion))
    End Sub

    ''' <summary>
    ''' Returns the repository's Sd for a cone size name; the Double? result lets callers see when
    ''' no value is found.
    ''' </summary>
    Private Function GetConeSdForSize(sizeName As String) As Double?
        Return _coneSizeRepo.GetSdForSizeName(sizeName)
    End Function

    Private Function GetDatabasePath() As String
        Return FindDatabasePath()
    End Function

    ''' <summary>
    ''' Returns the text "Yes" or "No" rather than a Boolean, ready for display.
    ''' </summary>
    Private Function HasDatabaseContext() As String
        Return If(Not _dbContext Is Nothing, "Yes", "No")
    End Function

#End Region

    Private Function GetManifestProjectPath() As String
        Return ProjectPathForManifest()
    End Function

    ''' <summary>
    ''' Returns the count as text and uses "0" when the design list has not been created.
    ''' </summary>
    Private Function GetDesignCount() As String
        If _designs IsNot Nothing Then
            Return _designs.Count.ToString()
        End If
        Return "0"
    End Function

    Private Sub ClearFeedbackWindow()
        _feedbackWindow = Nothing
    End Sub

    Private Sub OnUpdateNoticeClosed(sender As Object, e As EventArgs)
        ClearUpdateNotice()
    End Sub

    Private Sub ClearUpdateNotice()
        _updateNotice = Nothing
    End Sub

    Private Sub OnRefreshTabBackgrounds(s As Object, ev As RoutedEventArgs)
        UpdateTabBackgrounds()
    End Sub

    Private Sub EnforceMinimumWindowSize()
        ReassertMinimumWindowSize()
    End Sub

    Private Function GetFrontPlateThickness(d As DesignTabData) As Double
        Return GetNumericValue(d, "FPTH")
    End Function

    Private Function GetBackPlateThickness(d As DesignTabData) As Double
        Return GetNumericValue(d, "BPTH")
    End Function

    Private Function GetMagnetThickness(d As DesignTabData) As Double
        Return GetNumericValue(d, "MGTH")
    End Function

    Private Function GetPoleExtension(d As DesignTabData) As Double
        Return GetNumericValue(d, "PPEX")
    End Function

    Private Function GetVentHoleId(d As DesignTabData) As Double
        Return GetNumericValue(d, "VHID")
    End Function

    Private Function GetWindingHeight(d As DesignTabData) As Double
        Return GetNumericValue(d, "Winding_Height")
    End Function

    Private Function GetLeSweepVcThickness(d As DesignTabData) As Double
        Return GetLeSweepVCThick(d)
    End Function

    Private Function GetTpsdValue(d As DesignTabData) As Double
        Return GetNumericValue(d, "TPSD")
    End Function

    ''' <summary>
    ''' Returns the database conductivity only when the material is found and its value is above
    ''' zero; a missing repository, an unknown name, a zero value or a thrown lookup all give the
    ''' fallback. For example, a stored 0 returns the fallback.
    ''' </summary>
    Private Function GetShortingConductivity(matName As String, fallback As Double) As Double
        Try
            Dim material = _shortingMatRepo?.GetByName(matName)
            If material IsNot Nothing AndAlso material.Conductivity_MSm > 0 Then
                Return material.Conductivity_MSm
            End If
        Catch
        End Try
        Return fallback
    End Function

    ''' <summary>
    ''' Uses the same lookup and fallback rules as GetShortingConductivity.
    ''' </summary>
    Private Function GetShortingConductivityFallback(matName As String, fallback As Double) As Double
        Try
            Dim material = _shortingMatRepo?.GetByName(matName)
            If material IsNot Nothing AndAlso material.Conductivity_MSm > 0 Then
                Return material.Conductivity_MSm
            End If
        Catch
        End Try
        Return fallback
    End Function

    ''' <summary>
    ''' Every property starts as an empty string or False, so a snapshot that is never filled reads
    ''' as not available.
    ''' </summary>
    Public Class FeedbackDesignSnapshot
        Public Property DesignName As String = ""
        Public Property DesignJson As String = ""
        Public Property Manifest As String = ""
        Public Property Available As Boolean = False
        Public Property Reason As String = ""
    End Class

    ''' <summary>
    ''' Starts with Valid False and null arrays, so code reading a curve should check Valid before
    ''' using Xs and Ys.
    ''' </summary>
    Private Class NLCCurve
        Public Valid As Boolean = False
        Public Xs As Double() = Nothing
        Public Ys As Double() = Nothing
        Public XLo As Double = 0
        Public XHi As Double = 0
        Public YLo As Double = 0
        Public YHi As Double = 0
        Public K0 As Double = 0
    End Class

    ''' <summary>
    ''' Each curve is created up front, so none of these fields is Nothing, though each starts not
    ''' valid.
    ''' </summary>
    Private Class NLCSuspension
        Public Spider As New NLCCurve()
        Public Edge As New NLCCurve()
        Public Driver As New NLCCurve()
        Public Cms As New NLCCurve()
    End Class

    ''' <summary>
    ''' Numeric fields start at 0 and HaveBl starts as False until they are filled.
    ''' </summary>
    Private Class NLCSystem
        Public Fs As New NLCCurve()
        Public Qts As New NLCCurve()
        Public Mms_g As Double = 0
        Public Re As Double = 0
        Public Qms0 As Double = 0
        Public Fs0 As Double = 0
        Public HaveBl As Boolean = False
    End Class

    Partial Private Class WindowBoundsData
        ''' <summary>
        ''' Only the width is declared in this part of the class.
        ''' </summary>
        Public Property Width As Double
    End Class

End Class
