Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Text.RegularExpressions
Imports FenneLio.Data.Models

Partial Public Class MainWindow
    Inherits Window

    ' ── Comparison tab: accent colour for section headers ─────────────────────

    ''' <summary>
    ''' Parses the chosen file, resolves its wire against the database, stores the design for this
    ''' tab, then fills the grids, shows warnings, reveals the results and enables the push button.
    ''' The design is stored only after parsing succeeds, so a parse exception leaves any earlier
    ''' design for the tab in place. Any exception in the outer block ends in a message box, and the
    ''' remaining steps are skipped.
    ''' </summary>
    Private Sub OnSpdLoadClick(designData As DesignTabData)
        ' Create and configure OpenFileDialog
        Dim spdDialog As New Microsoft.Win32.OpenFileDialog() With {
            .Filter = "FenneLio Design Files (*.SPD)|*.SPD|All Files (*.*)|*.*",
            .Title = "Open SPD Design File"
        }
        ' ShowDialog returns a nullable Boolean; cancelling gives False, so nothing on the tab
        ' changes.
        If spdDialog.ShowDialog() Then
            ' The path label is set before parsing, so it shows the chosen file even when loading
            ' then fails.
            Dim spdPath = TryCast(designData.Controls("Cmp_SpdPath"), TextBlock)
            If spdPath IsNot Nothing Then spdPath.Text = spdDialog.FileName

            Try
                ' Use the magnet material names from MaterialBHRepository.
                Dim singleCpm As Comparison.SpdDesign
                ' These defaults are only overwritten when a database match is found; otherwise
                ' the design's own wire fields are left as the importer set them.
                Dim singleWireOD As Double = 0.0
                Dim singleWireRes As Double = 0.0
                Dim singleWireMat As String = ""
                ' Starts empty so the importer always gets a list, even when there is no database
                ' or the query throws and is swallowed below.
                Dim spdMaterials = New List(Of String)()
                Try
                    If _dbContext IsNot Nothing Then
                        Dim matRepo = New FenneLio.Data.Repositories.MaterialBHRepository(_dbContext)
                        spdMaterials = matRepo.GetMagnetMaterialNames()
                    End If
                Catch
                End Try
                ' Parsing must come after the material list is built, because that list is passed
                ' in.
                singleCpm = Comparison.SpdImporter.Load(spdDialog.FileName,
                        Nothing,
                        spdMaterials)

                ' ── Lookup OD from WireType database by wire name ──
                If _wireRepo IsNot Nothing AndAlso singleCpm.WireAWGOrSize > 0 Then
                    ' Any failure during lookup is swallowed, leaving the design as imported and
                    ' without a WireWarning set by this block.
                    Try
                        ' Try exact name first, then with underscore→space conversion
                        Dim searchName = Regex.Replace(singleCpm.WireFileName, "_(\d+)$", " $1").Trim()
                        ' Each attempt asks the repository for all wires in one category name; an
                        ' empty list moves on to the next form of the name.
                        Dim wires = _wireRepo.GetByCategory(searchName)
                        ' Second attempt turns every underscore into a space, e.g. "Copper_Std_2"
                        ' becomes "Copper Std 2".
                        If wires.Count = 0 Then
                            ' Try original name with underscores
                            Dim origName = singleCpm.WireFileName.Replace("_", " ").Trim()
                            wires = _wireRepo.GetByCategory(origName)
                        End If
                        ' Third attempt starts from searchName, not origName, and strips trailing
                        ' whitespace plus digits, e.g. "Copper_Std 2" becomes "Copper_Std".
                        If wires.Count = 0 Then
                            ' Strip trailing numeric suffix
                            Dim stripped = Regex.Replace(searchName, "\s+\d+$", "").Trim()
                            wires = _wireRepo.GetByCategory(stripped)
                        End If
                        If wires.Count > 0 Then
                            ' Pick best match: by gauge for Metric, by AWG number for Imperial
                            Dim selectedWire As WireType
                            ' The first row's unit system decides the sort key for the whole list.
                            ' The entry closest to the design's WireAWGOrSize is taken: its
                            ' diameter in mm for Metric, its AWG number (SizeIndex) otherwise.
                            If wires(0).UnitSystem = "Metric" Then
                                selectedWire = wires.OrderBy(Function(w) Math.Abs(w.Diameter - singleCpm.WireAWGOrSize)).First()
                            Else
                                selectedWire = wires.OrderBy(Function(w) Math.Abs(w.SizeIndex - singleCpm.WireAWGOrSize)).First()
                            End If
                            ' A database entry with no outer diameter gives 0 here, which later
                            ' makes the wire grid show the unresolved row even though resistance
                            ' and material were set.
                            singleWireOD = If(selectedWire.OuterDiameter.HasValue, selectedWire.OuterDiameter.Value, 0.0)
                            singleWireRes = selectedWire.Resistance
                            ' Material is inferred from the search name alone, with "ccaw" checked
                            ' before "alum", so "ccaw_alum" counts as CCAW and any other name
                            ' defaults to Copper.
                            Dim lowerName = searchName.ToLower()
                            singleWireMat = If(lowerName.Contains("ccaw"), "CCAW",
                                             If(lowerName.Contains("alum"), "Aluminum", "Copper"))

                            ' ── Store on CPM for calc ──
                            singleCpm.WireOD_mm = singleWireOD
                            ' Written onto the design so later steps see the resolved values with
                            ' it; the warning is cleared because a match was found.
                            singleCpm.WireResOhmPerKm = singleWireRes
                            singleCpm.WireMaterial = singleWireMat
                            singleCpm.WireWarning = ""
                        Else
                            ' The warning quotes the raw file name, not any of the three searched
                            ' forms.
                            singleCpm.WireWarning = $"'{singleCpm.WireFileName}' not found in wire database"
                        End If
                    Catch
                    End Try
                End If

                ' ── Store the imported design and populate result grids ──
                _loadedSpdDesigns(designData) = singleCpm

                ' ── Populate 4 result grids ──
                PopulateSpdResultGrids(designData, singleCpm)

                ' ── Show warning bar if anything fallback'd ──
                ShowSpdWarnings(designData, singleCpm)

                ' ── Make the result section visible ──
                Dim spdResult = TryCast(designData.Controls("Cmp_SpdResultHolder"), StackPanel)
                ' Revealed only after the grids are filled, so a failed load never shows a
                ' half-built result section.
                If spdResult IsNot Nothing Then spdResult.Visibility = Visibility.Visible

                ' ── Enable the push button ──
                Dim spdPush = TryCast(designData.Controls("Cmp_SpdPushBtn"), Button)
                ' Pushing needs a stored design, which now exists for this tab.
                If spdPush IsNot Nothing Then spdPush.IsEnabled = True

            Catch ex As Exception
                ' A parse or display failure ends here, and the push button keeps whatever state
                ' it had before.
                MessageBox.Show("Error loading SPD file:" & vbCrLf & ex.Message, "Load Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each of the four grids is cleared of both children and row definitions before refilling, so
    ''' loading another file replaces rows instead of stacking them. A grid missing from the tab's
    ''' controls is skipped. The fourth AddSpdRow argument is an optional text colour.
    ''' </summary>
    Private Sub PopulateSpdResultGrids(designData As DesignTabData, design As Comparison.SpdDesign)

        ' ── Grid 1: Identity ─────────────────────────────────────────────────────
        Dim idGrid = TryCast(designData.Controls("Cmp_SpdIdentityGrid"), Grid)
        If idGrid IsNot Nothing Then
            idGrid.Children.Clear()
            idGrid.RowDefinitions.Clear()
            ' An empty or missing design name shows as "(none)".
            AddSpdRow(idGrid, "Design Name", If(String.IsNullOrEmpty(design.DesignName), "(none)", design.DesignName), Nothing, False)
            AddSpdRow(idGrid, "Motor Geometry", design.Geometry, Nothing, False)
            AddSpdRow(idGrid, "Magnet Material", design.MagnetMaterial, Nothing, False)
            AddSpdRow(idGrid, "Steel Material", design.SteelMaterial, Nothing, False)
            AddSpdRow(idGrid, "VCID (mm)", design.VCID.ToString("F2"), Nothing, True)
        End If

        ' ── Grid 2: Wire ─────────────────────────────────────────────────────────
        Dim wireGrid = TryCast(designData.Controls("Cmp_SpdWireGrid"), Grid)
        If wireGrid IsNot Nothing Then
            wireGrid.Children.Clear()
            wireGrid.RowDefinitions.Clear()
            AddSpdRow(wireGrid, "Wire DB File", design.WireFileName, Nothing, False)
            AddSpdRow(wireGrid, "Wire Size (AWG/mm)", design.WireAWGOrSize.ToString("F3"), Nothing, False)
            AddSpdRow(wireGrid, "Winding Height (mm)", design.WindingHeight.ToString("F2"), Nothing, True)
            ' A positive OD is the only test for a resolved wire; a match whose OD was missing
            ' still takes the else branch.
            If design.WireOD_mm > 0 Then
                AddSpdRow(wireGrid, "Resolved OD (mm)", design.WireOD_mm.ToString("F4"), Color.FromRgb(110, 231, 183), False)
                AddSpdRow(wireGrid, "Resolved Ohm/km", design.WireResOhmPerKm.ToString("F2"), Color.FromRgb(110, 231, 183), False)
                AddSpdRow(wireGrid, "Wire Material", design.WireMaterial, Color.FromRgb(110, 231, 183), False)
            Else
                ' This row appears whenever OD is zero, whether the database was absent, the name
                ' was not found, or the entry had no diameter.
                AddSpdRow(wireGrid, "Wire Resolution", "Not resolved (WireDB unavailable)", Color.FromRgb(248, 180, 114), False)
            End If
        End If

        ' ── Grid 3: Motor Geometry ────────────────────────────────────────────────
        Dim mGrid = TryCast(designData.Controls("Cmp_SpdMotorGrid"), Grid)
        If mGrid IsNot Nothing Then
            mGrid.Children.Clear()
            mGrid.RowDefinitions.Clear()
            ' Each value is formatted to two decimals, e.g. 120 / 8 / 40.5 shows as "120.00 / 8.00
            ' / 40.50".
            AddSpdRow(mGrid, "FP OD / TH / ID", $"{design.FPOD:F2} / {design.FPTH:F2} / {design.FPID:F2}", Nothing, False)
            AddSpdRow(mGrid, "Magnet OD / TH / ID", $"{design.MGOD:F2} / {design.MGTH:F2} / {design.MGID:F2}", Nothing, False)
            AddSpdRow(mGrid, "BP OD / TH", $"{design.BPOD:F2} / {design.BPTH:F2}", Nothing, False)
            AddSpdRow(mGrid, "Pole OD / Extension", $"{design.PPOD:F2} / {design.PPEX:F2}", Nothing, False)
            AddSpdRow(mGrid, "Vent Hole ID", design.VHID.ToString("F2"), Nothing, False)
        End If

        ' ── Grid 4: VB6 Reference ─────────────────────────────────────────────────
        Dim vGrid = TryCast(designData.Controls("Cmp_SpdVb6Grid"), Grid)
        If vGrid IsNot Nothing Then
            vGrid.Children.Clear()
            vGrid.RowDefinitions.Clear()
            ' A positive Bg is treated as proof that the reference results were present; zero
            ' hides BL as well, even if BL is non-zero.
            If design.VB6_Bg > 0 Then
                AddSpdRow(vGrid, "VB6 Bg (kGauss)", design.VB6_Bg.ToString("F3"), Color.FromRgb(249, 124, 22), True)
                AddSpdRow(vGrid, "VB6 BL (T·m)", design.VB6_BL.ToString("F3"), Color.FromRgb(249, 124, 22), True)
            Else
                AddSpdRow(vGrid, "VB6 results", "Not found in file", Color.FromRgb(148, 163, 184), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the design's combined warning text in the tab's status bar, collapsing the bar when
    ''' there is nothing to report. Both the bar and its text block must exist, or nothing changes.
    ''' </summary>
    Private Sub ShowSpdWarnings(designData As DesignTabData, design As Comparison.SpdDesign)
        Dim statusBar = TryCast(designData.Controls("Cmp_SpdStatusBar"), Border)
        Dim statusText = TryCast(designData.Controls("Cmp_SpdStatus"), TextBlock)
        If statusBar IsNot Nothing AndAlso statusText IsNot Nothing Then
            Dim warnings = design.AllWarnings
            ' Blank or whitespace-only warnings count as none, so a cleared WireWarning with no
            ' other warnings hides the bar.
            If String.IsNullOrWhiteSpace(warnings) Then
                statusBar.Visibility = Visibility.Collapsed
            Else
                ' The two leading spaces separate the text from the bar's left edge.
                statusText.Text = "  " & warnings
                statusBar.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the stored design's identity, wire and geometry fields into a FileIO.SPDDesign and
    ''' hands it to ImportDesignFromSPD. The resolved OD, resistance, material, warnings and
    ''' reference Bg/BL are not part of that copy.
    ''' </summary>
    Private Sub OnSpdPushClick(designData As DesignTabData)
        Dim design As Comparison.SpdDesign = Nothing
        ' A missing entry or a stored Nothing both end in the same message, so pushing before a
        ' successful load never reaches the import.
        If Not _loadedSpdDesigns.TryGetValue(designData, design) OrElse design Is Nothing Then
            MessageBox.Show("No design loaded. Please load an SPD file first.", "Nothing to Load", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' ── Build in-memory FileIO.SPDDesign for ImportDesignFromSPD() ────────────
        Dim fileIOSpd As New FileIO.SPDDesign() With {
            .PrintTitle = design.DesignName,
            .VCID = design.VCID,
            .WindingHeight = design.WindingHeight,
            .WireSize = design.WireAWGOrSize,
            .WireDB = design.WireFileName,
            .FrontplateOuterDiameter = design.FPOD,
            .FrontplateThickness = design.FPTH,
            .FrontplateInnerDiameter = design.FPID,
            .MagnetOuterDiameter = design.MGOD,
            .MagnetThickness = design.MGTH,
            .MagnetInnerDiameter = design.MGID,
            .BackplateOuterDiameter = design.BPOD,
            .BackplateThickness = design.BPTH,
            .PolePieceOuterDiameter = design.PPOD,
            .PolePieceExtension = design.PPEX,
            .VentHoleDiameter = design.VHID,
            .MagnetMaterial = design.MagnetMaterial,
            .MetalMaterial = design.SteelMaterial,
            .MotorGeometry = design.Geometry
        }

        ' Everything the design inputs receive comes from the fields set just above.
        ImportDesignFromSPD(fileIOSpd)
    End Sub

    ''' <summary>
    ''' Builds the comparison tab and registers its live controls in designData.Controls under
    ''' "Cmp_" keys, so other methods can reach them by name. The table is built and filled with
    ''' placeholder cells once, here. Button handlers are attached last and capture designData, so
    ''' each tab's buttons act only on that tab.
    ''' </summary>
    Private Function CreateExcelComparisonTab(designData As DesignTabData) As UIElement
        Dim scrollViewer = New ScrollViewer() With {
        .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
        .Background = New SolidColorBrush(DarkBackground)
    }

        Dim mainPanel As New StackPanel() With {.Margin = New Thickness(12)}

        ' ── Buttons row: Load Excel file + Calculate ──────────────────────────────
        Dim btnRow As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10)}

        Dim loadBtn = New Button() With {
            .Content = "  Load Excel Comparison Sheet",
            .Padding = New Thickness(14, 7, 14, 7),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 10, 0),
            .Background = New SolidColorBrush(Color.FromRgb(59, 130, 246)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        btnRow.Children.Add(loadBtn)

        ' Enabled from the start, because the run can use the current design inputs without an
        ' Excel file.
        Dim runBtn = New Button() With {
            .Content = "  Run Both Calculations",
            .Padding = New Thickness(14, 7, 14, 7),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Background = New SolidColorBrush(Color.FromRgb(16, 185, 129)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand,
            .IsEnabled = True
        }
        ' Stored so other code can change this tab's run button by key.
        designData.Controls("Cmp_XlRunBtn") = runBtn
        btnRow.Children.Add(runBtn)

        ' ── FTB2 database status badge ───────────────────────────────────────────
        Dim dbLoaded = Calculations.FringeProfileReader.IsLoaded
        ' Green when the profile database is loaded, amber when it is not.
        Dim dbBadge = New Border() With {
        .Background = New SolidColorBrush(If(dbLoaded, Color.FromRgb(22, 163, 74), Color.FromRgb(217, 119, 6))),
        .CornerRadius = New CornerRadius(4),
        .Padding = New Thickness(10, 6, 10, 6),
        .Margin = New Thickness(12, 0, 0, 0)
    }
        Dim dbText = New TextBlock() With {
        .Text = If(dbLoaded, $"Fringe DB ✓  {Calculations.FringeProfileReader.ProfileCount} profiles", "Fringe DB ✗  Not loaded"),
        .FontSize = 11,
        .FontWeight = FontWeights.SemiBold,
        .Foreground = Brushes.White
    }
        dbBadge.Child = dbText
        designData.Controls("Cmp_FTB2Badge") = dbBadge
        designData.Controls("Cmp_FTB2BadgeText") = dbText
        btnRow.Children.Add(dbBadge)

        mainPanel.Children.Add(btnRow)

        ' ── File info label ───────────────────────────────────────────────────────
        Dim xlPathBorder = New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(51, 65, 85)),
        .CornerRadius = New CornerRadius(6),
        .Padding = New Thickness(10, 6, 10, 6),
        .Margin = New Thickness(0, 0, 0, 10)
    }
        ' The italic placeholder stays until something replaces the text held under Cmp_XlPath.
        Dim xlPathText = New TextBlock() With {
        .Text = "No Excel file loaded  —  click 'Run' to compare Roters vs B-H using current design inputs",
        .FontSize = 11,
        .Foreground = New SolidColorBrush(Color.FromRgb(148, 163, 184)),
        .FontStyle = FontStyles.Italic
    }
        designData.Controls("Cmp_XlPath") = xlPathText
        xlPathBorder.Child = xlPathText
        mainPanel.Children.Add(xlPathBorder)

        ' ── 4-column comparison table ─────────────────────────────────────────────
        Dim tableHolder = New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(30, 41, 59)),
        .BorderBrush = New SolidColorBrush(DarkBorder),
        .BorderThickness = New Thickness(1),
        .CornerRadius = New CornerRadius(8),
        .Padding = New Thickness(0)
    }
        ' Stored so later code can reach the table holder by key.
        designData.Controls("Cmp_XlTableHolder") = tableHolder

        ' Build the comparison grid once and re-use it
        Dim compGrid = BuildExcelCompGrid()
        ' The grid is kept by key and filled only once; later runs can reuse its cells instead of
        ' rebuilding it.
        designData.Controls("Cmp_XlGrid") = compGrid
        PopulateExcelCompGrid(designData, compGrid)

        tableHolder.Child = compGrid
        mainPanel.Children.Add(tableHolder)

        scrollViewer.Content = mainPanel

        ' ── Wire button actions ──────────────────────────────────────────────────
        AddHandler loadBtn.Click, Sub() OnExcelLoadClick(designData)
        ' Each lambda closes over this tab's designData, so one tab's buttons never touch another
        ' tab's grid or outputs.
        AddHandler runBtn.Click, Sub() OnExcelRunClick(designData)

        Return scrollViewer
    End Function

    ''' <summary>
    ''' Four fixed-width columns, 555 pixels in all; rows are added later by the AddXl helpers, not
    ''' here.
    ''' </summary>
    Private Function BuildExcelCompGrid() As Grid
        Dim newGrid As New Grid()
        ' Column 0: Parameter label (wide)
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(210)})
        ' Column 1: Roters
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(115)})
        ' Column 2: B-H
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(115)})
        ' Column 3: Measured
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(115)})
        Return newGrid
    End Function

    ''' <summary>
    ''' The row index r is threaded through the helpers: each adds one row definition, places its
    ''' cells and returns the next index. The resulting layout is header 0, sections at 1, 6 and 10,
    ''' and data rows at 2–5, 7–9 and 11–13, so reordering calls moves rows and their stripe
    ''' colours.
    ''' </summary>
    Private Sub PopulateExcelCompGrid(designData As DesignTabData, targetGrid As Grid)
        Dim r = 0

        ' ── Header row ──────────────────────────────────────────
        r = AddXlHeader(targetGrid, r)

        ' ── Key Motor Outputs section ───────────────────────────
        r = AddXlSection(targetGrid, r, "Key Motor Outputs")
        ' Only the two headline outputs get the green label colour; the rest use the helper's
        ' default grey.
        r = AddXlRow(designData, targetGrid, r, "XlBg", "Gap Flux Density (kGauss)", Color.FromRgb(110, 231, 183))
        r = AddXlRow(designData, targetGrid, r, "XlBL", "BL Product (T·m)", Color.FromRgb(110, 231, 183))
        r = AddXlRow(designData, targetGrid, r, "XlXmax82", "Xmax @ 82% BL (mm)")
        r = AddXlRow(designData, targetGrid, r, "XlXmax70", "Xmax @ 70% BL (mm)")

        ' ── Saturation section ──────────────────────────────────
        r = AddXlSection(targetGrid, r, "Saturation")
        r = AddXlRow(designData, targetGrid, r, "XlFPSat", "Frontplate (%)")
        r = AddXlRow(designData, targetGrid, r, "XlBPSat", "Backplate (%)")
        r = AddXlRow(designData, targetGrid, r, "XlPoleSat", "Pole (%)")

        ' ── Geometry section ────────────────────────────────────
        r = AddXlSection(targetGrid, r, "Geometry")
        r = AddXlRow(designData, targetGrid, r, "XlGapW", "Gap Width (mm)")
        r = AddXlRow(designData, targetGrid, r, "XlMagWt", "Magnet Weight (g)")
        r = AddXlRow(designData, targetGrid, r, "XlMinBP", "Min BP Thickness (mm)")
    End Sub

    ' ── Header row ────────────────────────────────────────────────────────────────
    Private Function AddXlHeader(targetGrid As Grid, rowIdx As Integer) As Integer
        ' One auto-height row holds all four column captions.
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim headers = New String() {"Parameter", "Roters", "B-H Iter.", "Measured"}
        Dim colors = New Color() {
        Color.FromRgb(45, 59, 80),       ' dark navy for Parameter
        Color.FromRgb(30, 58, 95),       ' dark blue for Roters
        Color.FromRgb(59, 30, 30),       ' dark red for B-H
        Color.FromRgb(27, 59, 42)        ' dark green for Measured
    }
        ' The headers and colors arrays must each hold four entries, one per grid column, or
        ' indexing fails.
        For col As Integer = 0 To 3
            Dim b As New Border() With {.Background = New SolidColorBrush(colors(col)), .Padding = New Thickness(8, 7, 8, 7)}
            b.Child = New TextBlock() With {
            .Text = headers(col),
            .FontWeight = FontWeights.Bold, .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240))
        }
            Grid.SetRow(b, rowIdx) : Grid.SetColumn(b, col)
            targetGrid.Children.Add(b)
        Next
        Return rowIdx + 1
    End Function

    ' ── Section sub-header (spans 4 cols) ────────────────────────────────────────
    Private Function AddXlSection(targetGrid As Grid, rowIdx As Integer, text As String) As Integer
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim b As New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(55, 65, 81)),
        .Padding = New Thickness(8, 4, 8, 4)
    }
        b.Child = New TextBlock() With {
        .Text = text, .FontWeight = FontWeights.SemiBold, .FontSize = 10,
        .Foreground = New SolidColorBrush(ComparisonAccent)
    }
        ' Spanning all four columns makes the section title one band across the table.
        Grid.SetRow(b, rowIdx) : Grid.SetColumn(b, 0) : Grid.SetColumnSpan(b, 4)
        targetGrid.Children.Add(b)
        Return rowIdx + 1
    End Function

    ' ── Data row: stores 3 TextBlocks into MotorTabOutputs: "VarName_Roters", etc.
    Private Function AddXlRow(designData As DesignTabData, targetGrid As Grid, rowIdx As Integer, varName As String, label As String, Optional labelColor As Color? = Nothing) As Integer
        ' The stripe colour follows the absolute row index, so section rows shift the pattern. Row
        ' 2 is even and darker, row 3 lighter, and after the section at row 6, row 7 starts
        ' lighter.
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim rowBg = If(rowIdx Mod 2 = 0, Color.FromRgb(30, 41, 59), Color.FromRgb(38, 51, 71))

        ' Column 0: label
        Dim lb As New Border() With {.Background = New SolidColorBrush(rowBg), .Padding = New Thickness(8, 5, 8, 5)}
        lb.Child = New TextBlock() With {
        .Text = label, .FontSize = 11,
        .Foreground = New SolidColorBrush(If(labelColor.HasValue, labelColor.Value, Color.FromRgb(203, 213, 225)))
    }
        Grid.SetRow(lb, rowIdx) : Grid.SetColumn(lb, 0)
        targetGrid.Children.Add(lb)

        ' Columns 1-3: Roters / B-H / Measured  — store in designData.MotorTabOutputs
        Dim colBgs = New Color() {
        Color.FromRgb(26, 45, 74),    ' Roters — dark blue
        Color.FromRgb(58, 26, 26),    ' B-H    — dark red
        Color.FromRgb(20, 46, 34)     ' Meas   — dark green
    }
        Dim keySuffix = New String() {"_Roters", "_BH", "_Meas"}
        ' Each value cell starts as "-" in right-aligned Consolas, so numbers line up by digit.
        For ci As Integer = 0 To 2
            Dim b As New Border() With {.Background = New SolidColorBrush(colBgs(ci)), .Padding = New Thickness(8, 5, 8, 5)}
            Dim tb As New TextBlock() With {
            .Text = "-",
            .FontFamily = New FontFamily("Consolas"), .FontSize = 11,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Foreground = New SolidColorBrush(Color.FromRgb(226, 232, 240))
        }
            b.Child = tb
            Grid.SetRow(b, rowIdx) : Grid.SetColumn(b, ci + 1)
            targetGrid.Children.Add(b)
            ' Registers the cell under varName plus a suffix, e.g. "XlGapW" gives "XlGapW_Roters",
            ' "XlGapW_BH" and "XlGapW_Meas", so it can be reached by name rather than by grid
            ' position.
            designData.MotorTabOutputs(varName & keySuffix(ci)) = tb
        Next

        ' The caller threads this return value into the next helper call.
        Return rowIdx + 1
    End Function

End Class
