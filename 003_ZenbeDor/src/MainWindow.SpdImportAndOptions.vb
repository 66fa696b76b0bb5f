Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports ZenbeDor.Calculations
Imports ZenbeDor.FileIO

Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories

Partial Public Class MainWindow
    Inherits Window

    ' === Design tabs ===

    ' Loaded combo box data from database

    ' --- SPD Import ---

    Private Sub WriteControlText(designData As DesignTabData, key As String, value As String)
        ' A null value or an unknown key leaves the control untouched, so missing data never
        ' clears a field.
        If value Is Nothing OrElse Not designData.Controls.ContainsKey(key) Then Return
        Dim ctrl = designData.Controls(key)
        If ctrl Is Nothing Then Return
        Try
            If TypeOf ctrl Is TextBox Then
                CType(ctrl, TextBox).Text = value
            ElseIf TypeOf ctrl Is CheckBox Then
                ' The box is checked only for "True", in any letter case. Any other text, such as
                ' "1" or "yes", unchecks it.
                CType(ctrl, CheckBox).IsChecked = String.Equals(value, "True", StringComparison.OrdinalIgnoreCase)
            ElseIf TypeOf ctrl Is ComboBox Then
                Dim combo = CType(ctrl, ComboBox)
                Dim found = False
                ' Matches item text ignoring case and selects the first hit. If nothing matches,
                ' only an editable combo gets the raw text; a read-only combo keeps its current
                ' selection.
                For Each item In combo.Items
                    If item IsNot Nothing AndAlso String.Equals(item.ToString(), value, StringComparison.OrdinalIgnoreCase) Then
                        combo.SelectedItem = item
                        found = True
                        Exit For
                    End If
                Next
                If Not found AndAlso combo.IsEditable Then combo.Text = value
            End If
        Catch ex As Exception
            ' Safety net - don't crash on a control that can't be set
        End Try
    End Sub

    Private Sub UpdateProjectTitle()
        If _currentProject IsNot Nothing Then
            Dim appName = $"FenneLio {AppVersionDisplay()}"
            ' For example, an unsaved untitled project gives "FenneLio <version> — Untitled*". The
            ' asterisk appears only while IsDirty is set.
            Dim projName = If(_currentProject.IsUntitled, "Untitled", _currentProject.ProjectName)
            Dim dirtyMark = If(_currentProject.IsDirty, "*", "")
            Title = $"{appName} — {projName}{dirtyMark}"
        End If
    End Sub

    Private Sub FileImportSPD(sender As Object, e As RoutedEventArgs)

        ' The import window is modeless. Each ImportRequested it raises creates one more tab, so
        ' several designs can be imported from one window.
        Dim importWindow As New SPDImportWindow()
        AddHandler importWindow.ImportRequested, Sub(s, design)
                                                     ImportDesignFromSPD(design)
                                                 End Sub
        importWindow.Show()
    End Sub

    Private Sub ImportDesignFromSPD(design As SPDDesign)
        ' Create a new tab for the imported design (selected, placed before the "+" tab), named
        ' by the print title; an empty or missing print title gives "Imported".
        Dim designData = AddNewDesignTabForLoad(If(String.IsNullOrEmpty(design.PrintTitle), "Imported", design.PrintTitle))

        ' Populate design fields from SPD data
        PopulateDesignFromSPD(design, designData)

        ' Let the UI settle (combos committed, bindings applied), then rebuild the coil and run
        ' the motor check on the imported values, as the Excel import does.
        ' Dispatcher priority: Loaded (after rendering)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded,
            New Action(Sub()
                CalculateCoil(designData, False)
                Motor_Check_Enough(designData)
            End Sub))

        ' Shown right away. The queued work above runs only at Loaded priority, so calculations
        ' are still pending while this box is open.
        MessageBox.Show(
            $"Successfully imported '{design.PrintTitle}'" & vbCrLf & vbCrLf &
            "Calculations are running..." & vbCrLf &
            "Results may differ from VB6 due to improved material modeling.",
            "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Every value is written through SetControlValue or SetComboValue, which swallow their own
    ''' errors. The outer Try catches failures elsewhere, such as in the mapping or inference calls.
    ''' Fields after the failing line are then not set, while earlier ones keep their values.
    ''' </summary>
    Private Sub PopulateDesignFromSPD(design As SPDDesign, designData As DesignTabData)
        Try
            ' Winding
            SetControlValue(designData, "VCID", design.VCID.ToString("F2"))
            SetControlValue(designData, "Winding_Height", design.WindingHeight.ToString("F2"))
            SetControlValue(designData, "WireSize", design.WireSize.ToString("F3"))
            SetControlValue(designData, "WireOval", design.WireOval.ToString("F2"))
            Dim formerHgt = design.FormerHeight
            ' A zero or negative former height is replaced by 1.5 times the winding height. For
            ' example, a winding height of 10 gives "15.00".
            If formerHgt <= 0.0 Then formerHgt = design.WindingHeight * 1.5
            SetControlValue(designData, "FormerHgt", formerHgt.ToString("F2"))
            SetComboValue(designData, "FormerPartNumber", design.FormerPartNumber, "Former Material")
            SetComboValue(designData, "Coil_Layer", design.CoilLayer, "Coil Layer")

            ' Wire type - map VB6 database filename to display name
            Dim wireDbName = Path.GetFileNameWithoutExtension(design.WireDB)
            If Not String.IsNullOrEmpty(wireDbName) Then
                SetComboValue(designData, "WireType", wireDbName, "Wire Type")
            End If

            ' Mechanical Parts
            SetControlValue(designData, "FPOD", design.FrontplateOuterDiameter.ToString("F2"))
            SetControlValue(designData, "FPTH", design.FrontplateThickness.ToString("F2"))
            SetControlValue(designData, "FPID", design.FrontplateInnerDiameter.ToString("F2"))
            SetControlValue(designData, "MGOD", design.MagnetOuterDiameter.ToString("F2"))
            SetControlValue(designData, "MGTH", design.MagnetThickness.ToString("F2"))
            SetControlValue(designData, "MGID", design.MagnetInnerDiameter.ToString("F2"))
            SetControlValue(designData, "BPOD", design.BackplateOuterDiameter.ToString("F2"))
            SetControlValue(designData, "BPTH", design.BackplateThickness.ToString("F2"))
            SetControlValue(designData, "PPOD", design.PolePieceOuterDiameter.ToString("F2"))
            SetControlValue(designData, "PPEX", design.PolePieceExtension.ToString("F2"))
            SetControlValue(designData, "VHID", design.VentHoleDiameter.ToString("F2"))

            ' Cone
            SetControlValue(designData, "Sd", SdM2ToDisplayText(design.ConeSd))
            SetControlValue(designData, "ConeFo", design.ConeFo.ToString("F1"))
            SetControlValue(designData, "ConeEdgeMass", design.ConeEdgeWeight.ToString("F1"))

            ' Spider
            SetControlValue(designData, "SpiderDeflection", design.SpiderDeflection.ToString("F2"))
            ' "F0" rounds the spider deflection mass to a whole number.
            SetControlValue(designData, "SpiderDeflMass", design.SpiderDeflectionWeight.ToString("F0"))
            SetControlValue(designData, "MiscMass", design.MiscWeight.ToString("F1"))

            ' Motor geometry → CupConfiguration + ring visibility
            If designData.Controls.ContainsKey("MotorGeometry") Then
                Dim geoCtrl = designData.Controls("MotorGeometry")
                Dim geoValue = "Standard"
                ' The comparison ignores case. A null geometry, like any unrecognised text, ends
                ' up as "Standard".
                Dim lowerGeo = design.MotorGeometry?.ToLower()
                Select Case lowerGeo
                    Case "tpole" : geoValue = "TPole"
                    Case "cyoke" : geoValue = "CYoke"
                    Case "extended" : geoValue = "Extended"
                    Case Else : geoValue = "Standard"
                End Select
                ' MotorGeometry control may be a Button (actual type) or ComboBox. SuppressGeomChange
                ' keeps the geometry handler from prompting and loading its defaults over the
                ' file's values; the labels and rows are updated below.
                designData.SuppressGeomChange = True
                If TypeOf geoCtrl Is ComboBox Then
                    Dim combo = CType(geoCtrl, ComboBox)
                    For Each item In combo.Items
                        ' This match is exact and case-sensitive, unlike SetComboValue. It works
                        ' because geoValue is always one of four fixed spellings.
                        If item?.ToString() = geoValue Then
                            combo.SelectedItem = item
                            Exit For
                        End If
                    Next
                ElseIf TypeOf geoCtrl Is Button Then
                    ' When the control is a button, the geometry is shown only as its caption.
                    CType(geoCtrl, Button).Content = geoValue
                End If
                designData.SuppressGeomChange = False
                ' Update label text ("Cup Height" vs "Pole Height") and ring row visibility
                UpdateMotorLabelsForGeometry(designData, geoValue)
                UpdateTPoleShaftVisibility(designData, geoValue)
                ' If CYoke, infer CupConfiguration from cup dimension fields
                If geoValue = "CYoke" Then
                    ' Reads the cup dimension fields written earlier in this method. That is why
                    ' this step comes after the mechanical parts.
                    Dim cupConfig = InferCupConfigurationFromFields(designData)
                    SetControlValue(designData, "CupConfiguration", cupConfig)
                End If
            End If

            ' Materials
            Dim magnetMat = SPDFileReader.MapMagnetMaterial(design.MagnetMaterial)
            Dim metalMat = SPDFileReader.MapSteelMaterial(design.MetalMaterial)
            SetComboValue(designData, "MagnetType", magnetMat, "Magnet Material")
            SetComboValue(designData, "MetalMaterial", metalMat, "Steel Material")

        Catch ex As System.Exception
            ' Some fields failed to import - show warning but don't stop
            MessageBox.Show(
                $"Some fields could not be imported: {ex.Message}",
                "Import Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ' Helper to set control value by name (TextBox or ComboBox)
    Private Sub SetControlValue(designData As DesignTabData, controlName As String, value As String)
        ' For combos, the text goes into editable ones as is. Read-only ones try an exact,
        ' case-sensitive item match and then a "contains" match. With no match, the selection is
        ' left as it was.
        Try
            If Not designData.Controls.ContainsKey(controlName) Then Return
            Dim element = designData.Controls(controlName)

            ' Checked before TextBox, so a key that maps to a combo never falls through to the
            ' text branch.
            If TypeOf element Is ComboBox Then
                Dim combo = CType(element, ComboBox)
                ' For editable combos, set text directly
                If combo.IsEditable Then
                    combo.Text = value
                Else
                    ' For readonly combos, try exact match in items
                    For Each item In combo.Items
                        If item?.ToString() = value Then
                            combo.SelectedItem = item
                            Return
                        End If
                    Next
                    ' Fallback: try contains match
                    For Each item In combo.Items
                        ' This pass is case-sensitive. An empty value is contained in every
                        ' string, so it selects the first non-null item.
                        If item?.ToString()?.Contains(value) Then
                            combo.SelectedItem = item
                            Return
                        End If
                    Next
                End If
            ElseIf TypeOf element Is TextBox Then
                CType(element, TextBox).Text = value
            End If
        Catch ex As System.Exception
            ' Skip controls that don't exist or can't be set
        End Try
    End Sub

    ' Helper to set ComboBox value with fallback matching parts
    Private Sub SetComboValue(designData As DesignTabData, controlName As String, value As String, displayName As String)
        ' Matching runs in stages and stops at the first hit: exact ignoring case, then substring,
        ' then word parts, then raw text for editable combos. An empty value returns at once.
        Try
            If String.IsNullOrEmpty(value) Then Return
            If Not designData.Controls.ContainsKey(controlName) Then Return
            Dim combo = TryCast(designData.Controls(controlName), ComboBox)
            If combo Is Nothing Then Return

            ' Try exact match first
            For Each item In combo.Items
                If item?.ToString()?.Equals(value, StringComparison.OrdinalIgnoreCase) Then
                    combo.SelectedItem = item
                    Return
                End If
            Next

            ' Try contains match
            For Each item In combo.Items
                ' Picks the first item that contains the value anywhere, ignoring case. For
                ' example, "Nylon" selects "2.5 Nylon".
                If item?.ToString()?.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    combo.SelectedItem = item
                    Return
                End If
            Next

            ' Try part matching (e.g., "2.0 Nylon" might match "2.5 Nylon" if no exact match)
            Dim valueParts = value.Split(" "c, "."c)
            For Each item In combo.Items
                Dim itemStr = item?.ToString()
                If itemStr IsNot Nothing Then
                    Dim allPartsMatch = True
                    For Each part In valueParts
                        ' Every part longer than one character must appear in the item. If the
                        ' value has no such part, the first non-null item matches.
                        If part.Length > 1 AndAlso itemStr.IndexOf(part, StringComparison.OrdinalIgnoreCase) < 0 Then
                            allPartsMatch = False
                            Exit For
                        End If
                    Next
                    If allPartsMatch Then
                        combo.SelectedItem = item
                        Return
                    End If
                End If
            Next

            ' If editable, just set the text
            If combo.IsEditable Then
                combo.Text = value
            End If
        Catch ex As System.Exception
            ' Skip controls that don't exist or can't be set
        End Try
    End Sub

    ' --- Print ---

    Private Sub FilePrint(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Print will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ' --- Exit ---

    Private Sub FileExit(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ' --- Preferences Dialog ---

    Private Sub ShowOptions(sender As Object, e As RoutedEventArgs)
        Try
            ' Without a database the dialog is not opened, and the unit is not re-read.
            If _dbContext Is Nothing Then
                MessageBox.Show("Database is not available.", "Preferences", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Captured before the dialog so a change made inside it can be detected afterwards.
            Dim oldUnit = _sdDisplayUnit
            Dim dlg As New PreferencesWindow(_dbContext) With {.Owner = Me}
            ' ShowDialog blocks until the dialog closes. Its result is not checked, so the
            ' preference is read again whether the user confirmed or cancelled.
            dlg.ShowDialog()

            ' Read the (possibly changed) display unit preference
            Try
                ' Any failure here, including a missing repository, sets the unit back to "cm2".
                _sdDisplayUnit = _prefsRepo.GetValue("Sd_DisplayUnit", "cm2")
            Catch
                _sdDisplayUnit = "cm2"
            End Try

            ' If Sd display unit changed, convert displayed values in all tabs
            If oldUnit <> _sdDisplayUnit Then
                ApplySdUnitChange(oldUnit, _sdDisplayUnit)
            End If

        Catch ex As System.Exception
            MessageBox.Show($"Could not open Preferences: {ex.Message}",
                           "Preferences", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' Convert displayed Sd values when the unit preference changes
    Private Sub ApplySdUnitChange(oldUnit As String, newUnit As String)
        ' Every open design tab is updated, not just the selected one.
        For Each designData In _designs
            ' Update Sd_Label text
            If designData.Controls.ContainsKey("Sd_Label") Then
                Dim sdLabel = TryCast(designData.Controls("Sd_Label"), TextBlock)
                If sdLabel IsNot Nothing Then
                    sdLabel.Text = SdLabelText()
                End If
            End If

            ' Convert and update Sd value
            If designData.Controls.ContainsKey("Sd") Then
                Dim elem = designData.Controls("Sd")
                Dim tb = TryCast(elem, TextBox)
                Dim combo = TryCast(elem, ComboBox)
                ' Reads from either a TextBox or a ComboBox. Any other control type leaves the
                ' text empty, and the value is not changed.
                Dim currentText As String = ""
                If tb IsNot Nothing Then currentText = tb.Text
                If combo IsNot Nothing Then currentText = combo.Text

                If Not String.IsNullOrWhiteSpace(currentText) Then
                    Dim currentVal As Double
                    ' Parsed with the invariant culture. Text that does not parse leaves the field
                    ' as it was.
                    If Double.TryParse(currentText, System.Globalization.NumberStyles.Float,
                                      System.Globalization.CultureInfo.InvariantCulture, currentVal) Then
                        Dim newDisplayVal As Double
                        ' Example: 150 shown in cm² becomes 0.015 m². For any other old unit, the
                        ' shown number is taken as already in m².
                        If oldUnit = "cm2" Then
                            ' Was displaying cm², converting to m²
                            newDisplayVal = currentVal / 10000.0
                        Else
                            ' Was displaying m², already in m²
                            newDisplayVal = currentVal
                        End If
                        ' The m² value is turned back into display text by SdM2ToDisplayText, the
                        ' same formatter the import uses.
                        SetControlValue(designData, "Sd", SdM2ToDisplayText(newDisplayVal))
                    End If
                End If
            End If

            ' Update reverse mode display
            Dim revCtrl = TryGetReverseFenneLioControl(designData)
            If revCtrl IsNot Nothing Then
                revCtrl.RefreshFromDatabase()
            End If
        Next
    End Sub

    ' --- Database Manager ---

    Private Sub OpenDatabaseManager(sender As Object, e As RoutedEventArgs)
        Try
            Dim appDir = AppDomain.CurrentDomain.BaseDirectory
            ' The second candidate swaps the "\ZenbeDor\" folder in the app path for
            ' "\FenneLioDataManager\". For example, "...\ZenbeDor\bin\Debug\" becomes
            ' "...\FenneLioDataManager\bin\Debug\". If the path lacks that segment, both candidates
            ' are the same.
            Dim exePaths = {
                Path.Combine(appDir, "FenneLioDataManager.exe"),
                Path.Combine(appDir.Replace("\ZenbeDor\", "\FenneLioDataManager\"), "FenneLioDataManager.exe")
            }
            Dim exePath = exePaths.FirstOrDefault(Function(p) File.Exists(p))
            ' With neither file present, the first path is used, File.Exists fails below, and the
            ' user is asked to browse.
            If exePath Is Nothing Then exePath = Path.Combine(appDir, "FenneLioDataManager.exe")

            If File.Exists(exePath) Then
                ' Use the same database path as ZenbeDor to avoid lock conflicts: the loaded one, else
                ' the preferred location.
                Dim dbPath = If(_dbContext?.DatabasePath, Path.Combine(appDir, "Data", "FenneLio.db"))
                Dim psi As New ProcessStartInfo()
                psi.FileName = exePath
                If File.Exists(dbPath) Then
                    ' The path is wrapped in quotes so a directory with spaces stays one argument.
                    psi.Arguments = $"--database ""{dbPath}"""
                End If
                psi.UseShellExecute = False

                ' Exited is raised only when EnableRaisingEvents is True. Without it the lists
                ' would never reload after the manager closes.
                Dim managerProcess As New Process() With {
                    .StartInfo = psi,
                    .EnableRaisingEvents = True
                }

                ' Refresh database when Database Manager closes
                AddHandler managerProcess.Exited, Sub(s, args)
                    ' Exited arrives on a background thread, so the UI work is marshalled onto the
                    ' window's dispatcher.
                    Me.Dispatcher.Invoke(Sub()
                                             ' Refresh all combo boxes that might have been modified
                                             RefreshFromDatabase()
                                         End Sub)
                    managerProcess.Dispose()
                End Sub

                ' The handler is attached before Start, so the exit is seen even if the manager
                ' closes quickly.
                managerProcess.Start()
                ' This status stays until the refresh run by the Exited handler reports its own
                ' outcome.
                lblStatus.Text = "Database Manager opened - will refresh on close"
            Else
                ' Ask user to locate the executable
                Dim result = MessageBox.Show(
                       "FenneLioDataManager.exe was not found in the application directory." & vbCrLf & vbCrLf &
                       "Would you like to browse for it?",
                       "Database Manager Not Found",
                       MessageBoxButton.YesNo, MessageBoxImage.Question)

                If result = MessageBoxResult.Yes Then
                    ' A manager picked by browsing starts without the --database argument, but
                    ' still triggers a refresh when it exits.
                    Dim dlg As New Microsoft.Win32.OpenFileDialog()
                    dlg.Filter = "FenneLio Data Manager (FenneLioDataManager.exe)|FenneLioDataManager.exe|All Executables (*.exe)|*.exe"
                    dlg.Title = "Locate FenneLio Data Manager"
                    If dlg.ShowDialog() = True Then
                        Dim browseProcess As New Process() With {
                            .StartInfo = New ProcessStartInfo() With {
                                .FileName = dlg.FileName,
                                .UseShellExecute = False
                            },
                            .EnableRaisingEvents = True
                        }
                        AddHandler browseProcess.Exited, Sub(s, args)
                                                             Me.Dispatcher.Invoke(Sub()
                                                                                      RefreshFromDatabase()
                                                                                  End Sub)
                                                             browseProcess.Dispose()
                                                         End Sub
                        browseProcess.Start()
                    End If
                End If
            End If
        Catch ex As System.Exception
            MessageBox.Show($"Error launching Database Manager: {ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' Refresh all combo boxes and calculations from database
    Private Sub RefreshFromDatabase()
        ' Everything runs inside one Try. An error in any repository call stops the remaining
        ' updates, and the status text reports the failure.
        Try
            If _dbContext Is Nothing Then Return

            ' Reload wire types, VCID sizes, and update combos
            _wireTypeNames = _wireRepo.GetIncludedCategoryNames()
            _vcidSizes = _vcidRepo.GetForGui()

            ' Reload former materials, collar materials, shorting materials, BH materials
            _formerMaterials = _formerRepo.GetDefaultCategoryItems()
            _collarMaterials = _collarRepo.GetForGui()
            _shortingMaterials = _shortingMatRepo.GetNamesForGui()
            _magnetMaterials = _bhRepo.GetMagnetMaterialNames()
            _steelMaterials = _bhRepo.GetSteelMaterialNames()
            _coneSizes = _coneSizeRepo.GetIncludedSizeNames()

            ' Ensure "None" option is available for collar materials (not stored in database)
            If Not _collarMaterials.Contains("None") Then
                _collarMaterials.Insert(0, "None")
            End If

            ' Reload dynamic wire data from database
            Try
                ' This block has its own Try. If the wire tables fail, WireCalculator and
                ' _enamelTypes keep their previous data, and the rest of the refresh still runs.
                Dim wireCondRepo As New WireConductorRepository(_dbContext)
                Dim condRows = wireCondRepo.GetConductors()
                ' Extended tuple: Name, Rho, Density, DrawA, DrawB
                Dim conductors = condRows.Select(Function(r) (r.Name, r.Rho100_uOhm_cm, r.Density_gcm3, r.DrawA, r.DrawB)).ToList()
                Dim buildRows = wireCondRepo.GetBuildGrades()
                Dim buildGrades = buildRows.Select(Function(r) (r.GradeName, r.BuildA_um, r.BuildB_um)).ToList()
                WireCalculator.LoadFromDatabase(conductors, buildGrades)
                _enamelTypes = wireCondRepo.GetInsulationNames()
            Catch
                ' Wire data tables may not exist in older DBs - use built-in defaults
            End Try

            For Each designData In _designs
                ' Update all combos with fresh data
                UpdateComboItems(designData, "WireType", WireCalculator.ConductorNames.ToList())
                UpdateComboItems(designData, "VCID", _vcidSizes)
                UpdateComboItems(designData, "FormerPartNumber", _formerMaterials)
                UpdateComboItems(designData, "CollarPartNumber", _collarMaterials)
                UpdateComboItems(designData, "Enamel", _enamelTypes)
                UpdateComboItems(designData, "IndMagRing_Material", _shortingMaterials)
                ' Both shorting-ring material combos share one list.
                UpdateComboItems(designData, "IndTPoleRing_Material", _shortingMaterials)
                UpdateComboItems(designData, "LxFI_Steel", _steelMaterials)
                UpdateComboItems(designData, "LxFI_Magnet", _magnetMaterials)
                UpdateComboItems(designData, "MagnetType", _magnetMaterials)
                UpdateComboItems(designData, "MetalMaterial", _steelMaterials)
                UpdateComboItems(designData, "ConeSize", _coneSizes)

                ' Reverse mode
                Dim revCtrl = TryGetReverseFenneLioControl(designData)
                ' Reverse-mode panels reload their own data, because their controls are not
                ' covered by the combo updates above.
                If revCtrl IsNot Nothing Then
                    revCtrl.RefreshFromDatabase()
                End If

                ' Refresh mechanical part OD combos (loaded from ComboMotorPart)
                UpdateComboItems(designData, "FPOD", GetMotorPartODs("FrontPlate").ToList())
                UpdateComboItems(designData, "MGOD", GetMotorPartODs("MagnetPart").ToList())
                UpdateComboItems(designData, "BPOD", GetMotorPartODs("BackPlate").ToList())
            Next

            ' Reached only when every step above succeeded.
            lblStatus.Text = "Database refreshed"
        Catch ex As System.Exception
            ' Report errors during refresh in the status bar
            lblStatus.Text = $"Database refresh failed: {ex.Message}"
        End Try
    End Sub

End Class
