Imports System.IO
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports ZenbeDor.FileIO

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Adds one auto-height row. Column 0 holds val1, and column 1 holds a horizontal panel with
    ''' val2 and a muted labelText. The row argument should equal the index of the row just added
    ''' (the old RowDefinitions count). Otherwise the elements land in another row.
    ''' </summary>
    Private Sub AddOutputRowDual(targetGrid As Grid, designData As DesignTabData, row As Integer,
                                 name1 As String, val1 As String, name2 As String, val2 As String, labelText As String)
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim txt1 As New System.Windows.Controls.TextBlock()
        txt1.Text = val1
        txt1.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
        txt1.FontSize = 12
        txt1.FontWeight = FontWeights.Bold
        txt1.Foreground = New SolidColorBrush(DarkTextLight)
        txt1.Margin = New Thickness(2, 1, 0, 1)
        Grid.SetRow(txt1, row)
        Grid.SetColumn(txt1, 0)
        targetGrid.Children.Add(txt1)
        ' The name-to-TextBlock map lets later updates change the value by name. Reusing a name
        ' replaces the earlier entry, so only the newest TextBlock is reachable.
        designData.OutputLabels(name1) = txt1

        Dim dualPanel As New System.Windows.Controls.StackPanel() With {.Orientation = System.Windows.Controls.Orientation.Horizontal}

        Dim txt2 As New System.Windows.Controls.TextBlock()
        txt2.Text = val2
        txt2.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
        txt2.FontSize = 12
        txt2.FontWeight = FontWeights.Bold
        txt2.Foreground = New SolidColorBrush(DarkTextLight)
        ' The fixed width of 36 keeps the trailing labels lined up from row to row, whatever the
        ' length of val2.
        txt2.Width = 36
        dualPanel.Children.Add(txt2)
        designData.OutputLabels(name2) = txt2

        dualPanel.Children.Add(New System.Windows.Controls.TextBlock With {
            .Text = labelText,
            .FontFamily = New System.Windows.Media.FontFamily("Segoe UI"),
            .FontSize = 12,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(4, 0, 0, 0)
        })
        Grid.SetRow(dualPanel, row)
        Grid.SetColumn(dualPanel, 1)
        targetGrid.Children.Add(dualPanel)
    End Sub

    ''' <summary>
    ''' Adds a two-column header row under the same row-index rule as AddOutputRowDual. The top
    ''' margin of 5 instead of 1 leaves a gap above each header. Headers are not put in
    ''' OutputLabels, so they cannot be updated by name later.
    ''' </summary>
    Private Sub AddOutputHeader(targetGrid As Grid, row As Integer, col1Header As String, col2Header As String)
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim h1 As New System.Windows.Controls.TextBlock()
        h1.Text = col1Header
        h1.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
        h1.FontSize = 12
        h1.FontWeight = FontWeights.Bold
        h1.Foreground = New SolidColorBrush(DarkTextMuted)
        h1.Margin = New Thickness(2, 5, 0, 1)
        Grid.SetRow(h1, row)
        Grid.SetColumn(h1, 0)
        targetGrid.Children.Add(h1)
        Dim h2 As New System.Windows.Controls.TextBlock()
        h2.Text = col2Header
        h2.FontFamily = New System.Windows.Media.FontFamily("Segoe UI")
        h2.FontSize = 12
        h2.Foreground = New SolidColorBrush(DarkTextMuted)
        h2.FontWeight = FontWeights.Bold
        h2.Margin = New Thickness(4, 5, 0, 1)
        Grid.SetRow(h2, row)
        Grid.SetColumn(h2, 1)
        targetGrid.Children.Add(h2)
    End Sub

    ''' <summary>
    ''' Runs on tab changes. It either turns a click on the plus tab into a new design, or makes the
    ''' chosen design active, shows only its popups, and refreshes the status text and tab styling.
    ''' </summary>
    Private Sub DesignTabs_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from nested selectors such as combo boxes inside a design
        ' page. Only changes raised by DesignTabs itself are handled.
        If Not e.Source Is DesignTabs Then Return
        ' Returns in both branches, so the plus tab's index is never stored as the active design
        ' index.
        If _plusTab IsNot Nothing AndAlso DesignTabs.SelectedItem Is _plusTab Then
            If Not _suppressPlusTab Then
                e.Handled = True
                AddNewDesignTab()
            End If
            Return
        End If
        _activeDesignIndex = DesignTabs.SelectedIndex
        ' WPF popups live in their own windows and do not hide with their tab. Every design's
        ' spider and edge popups are therefore switched on for the active design and off for all
        ' the others.
        For i As Integer = 0 To _designs.Count - 1
            Dim isActive As Boolean = (i = _activeDesignIndex)
            Dim spd As SpiderDesignControl = TryGetSpiderDesignControl(_designs(i))
            If spd IsNot Nothing Then spd.SetPopupsVisible(isActive)
            Dim edge As EdgeDesignControl = TryGetDiaphragmDesignControl(_designs(i))
            If edge IsNot Nothing Then edge.SetPopupsVisible(isActive)
        Next
        ' SelectedIndex is -1 when nothing is selected, for example after the tab items are
        ' cleared. In that case the status reports that no designs are open.
        If _activeDesignIndex >= 0 AndAlso _activeDesignIndex < _designs.Count Then
            Dim design As DesignTabData = _designs(_activeDesignIndex)
            lblStatus.Text = $"Active: {design.DesignName}"
            UpdateTabBackgrounds()
        Else
            lblStatus.Text = "No designs open"
        End If
    End Sub

    ''' <summary>
    ''' Restyles every design tab. Loaded tabs get their design's background colour and a bold
    ''' header when active. Every design's page panel border gets the dark panel colour.
    ''' </summary>
    Private Sub UpdateTabBackgrounds()
        For i As Integer = 0 To _designs.Count - 1
            Dim design As DesignTabData = _designs(i)
            Dim tab As TabItem = design.TabItem
            ' A tab that is not loaded has no applied template, so there is no Path to find. Its
            ' styling is left until a later call.
            If tab.IsLoaded Then
                ' The first Path found in the tab's visual tree is taken to be the tab shape that
                ' gets filled.
                Dim tabPath As Shapes.Path = FindVisualChild(Of Shapes.Path)(tab)
                If tabPath IsNot Nothing Then
                    tabPath.Fill = New SolidColorBrush(design.BackgroundColor)
                End If
                Dim headerPanel As Controls.StackPanel = TryCast(tab.Header, Controls.StackPanel)
                If headerPanel IsNot Nothing AndAlso headerPanel.Children.Count > 0 Then
                    ' The header is expected to be a StackPanel whose first child is the name
                    ' TextBlock. AddNewDesignTabForLoad relies on the same layout.
                    Dim headerText As Controls.TextBlock = TryCast(headerPanel.Children(0), Controls.TextBlock)
                    If headerText IsNot Nothing Then
                        headerText.FontWeight = If(i = _activeDesignIndex, FontWeights.Bold, FontWeights.Normal)
                    End If
                End If
            End If

            ' This runs for loaded and unloaded tabs alike, because it uses the stored control
            ' rather than the visual tree.
            If design.Controls.ContainsKey("PagePanelBorder") Then
                Dim pagePanelBorder As Controls.Border = TryCast(design.Controls("PagePanelBorder"), Controls.Border)
                If pagePanelBorder IsNot Nothing Then
                    pagePanelBorder.Background = New SolidColorBrush(DarkPanel)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Depth-first search. Each child is tested before its own descendants are searched, so the
    ''' first match in that order is returned. It returns Nothing when the subtree holds no T.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        Dim count As Integer = System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To count - 1
            Dim child As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T Then Return CType(child, T)
            Dim descendant As T = FindVisualChild(Of T)(child)
            If descendant IsNot Nothing Then Return descendant
        Next
        Return Nothing
    End Function

    Private Sub AddNewDesign(sender As Object, e As RoutedEventArgs)
        AddNewDesignTab()
    End Sub

    Private Sub FileNew(sender As Object, e As RoutedEventArgs)
        AddNewDesignTab()
    End Sub

    Private Sub FileOpen(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFolderDialog() With {
            .Title = "Open FenneLio Project",
            .Multiselect = False
        }
        ' Starts the folder dialog in the parent of the current project folder, so the user sees
        ' the sibling projects.
        If Not String.IsNullOrEmpty(_currentProject.FolderPath) Then
            dlg.InitialDirectory = Path.GetDirectoryName(_currentProject.FolderPath)
        End If
        If dlg.ShowDialog() <> True Then Return
        Dim folder As String = dlg.FolderName
        ' A folder counts as a project only if FenneLioProject.IsProjectFolder accepts it. Otherwise
        ' nothing is loaded and the current tabs stay.
        If Not FenneLioProject.IsProjectFolder(folder) Then
            MessageBox.Show(
            $"The folder does not contain a FenneLio project (Project.json missing):{Environment.NewLine}{Environment.NewLine}{folder}",
            "FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Try
            ' The new project must be in place before loading drivers, because
            ' LoadAllDriversFromProject reads its DriversPath.
            _currentProject = FenneLioProject.Load(folder)
            LoadAllDriversFromProject()
            UpdateProjectTitle()
        Catch ex As Exception
            MessageBox.Show(
                $"Failed to open project:{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "FenneLio", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FileSave(sender As Object, e As RoutedEventArgs)
        ' An untitled project has no folder yet, so saving goes through Save As to choose one.
        If _currentProject.IsUntitled Then
            FileSaveAs(sender, e)
            Return
        End If
        Try
            ' Creates the folders first, then writes the design files, and writes the manifest
            ' last.
            _currentProject.EnsureFolders()
            SaveAllDriversToProject()
            _currentProject.WriteManifest()
            _currentProject.IsDirty = False
            UpdateProjectTitle()
        Catch ex As Exception
            MessageBox.Show(
                $"Failed to save project:{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "FenneLio", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses a file dialog only to pick a name. The chosen path becomes the project folder, which is
    ''' why the dialog's own overwrite prompt is off and a check covering both files and folders is
    ''' done below.
    ''' </summary>
    Private Sub FileSaveAs(sender As Object, e As RoutedEventArgs)
        Dim dlg As New SaveFileDialog() With {
            .Title = "Save FenneLio Project As",
            .Filter = "FenneLio Project|*.FenneLioProject",
            .DefaultExt = ".FenneLioProject",
            .AddExtension = True,
            .OverwritePrompt = False,
            .FileName = If(_currentProject.IsUntitled, "MyProject", _currentProject.ProjectName)
        }
        If Not String.IsNullOrEmpty(_currentProject.FolderPath) Then
            dlg.InitialDirectory = Path.GetDirectoryName(_currentProject.FolderPath)
        End If
        If dlg.ShowDialog() <> True Then Return
        Dim projectPath As String = dlg.FileName
        ' Adds the extension if it is missing. Typing "Demo" gives a path ending in
        ' "Demo.FenneLioProject", and ProjectName becomes "Demo".
        If Not projectPath.EndsWith(".FenneLioProject", StringComparison.OrdinalIgnoreCase) Then
            projectPath &= ".FenneLioProject"
        End If
        If Directory.Exists(projectPath) OrElse File.Exists(projectPath) Then
            Dim answer As MessageBoxResult = MessageBox.Show(
                $"A project already exists at:{Environment.NewLine}{Environment.NewLine}{projectPath}{Environment.NewLine}{Environment.NewLine}Overwrite?",
                "FenneLio", MessageBoxButton.YesNo, MessageBoxImage.Warning)
            If answer <> MessageBoxResult.Yes Then Return
        End If
        Try
            ' FolderPath is set before EnsureFolders, so the folders and all drivers are written
            ' at the new location.
            _currentProject.FolderPath = projectPath
            _currentProject.ProjectName = Path.GetFileNameWithoutExtension(projectPath)
            _currentProject.EnsureFolders()
            SaveAllDriversToProject()
            _currentProject.WriteManifest()
            _currentProject.IsDirty = False
            UpdateProjectTitle()
        Catch ex As Exception
            MessageBox.Show(
                $"Failed to save project:{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "FenneLio", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one design file per tab into the drivers folder, plus a reverse-design set where a
    ''' tab has one. It then deletes leftover files from earlier saves and records the tab order and
    ''' active tab in DriversState.json.
    ''' </summary>
    Private Sub SaveAllDriversToProject()
        Dim driversFolder As String = _currentProject.DriversPath
        Directory.CreateDirectory(driversFolder)

        Dim user_stems As New List(Of String)
        Dim actual_stems_design As New List(Of String)
        Dim actual_stems_reverse_fennelio As New List(Of String)
        For Each i As DesignTabData In _designs
            ' The stem is a file-safe form of the design name, made distinct from stems already
            ' used in this save. Two designs with the same name therefore never overwrite each
            ' other's files.
            Dim safeStem As String = DesignFileNaming.UniqueStem(DesignFileNaming.SafeFileStem(i.DesignName), user_stems)
            user_stems.Add(safeStem)
            Dim designFileName As String = safeStem & ".FenneLioDesign"
            Dim designFilePath As String = Path.Combine(driversFolder, designFileName)
            Dim designFile As FenneLioDesignFile = BuildFenneLioDesignFile(i)
            designFile.SaveToFile(designFilePath)
            i.MarkClean()
            ' Stores full file names, not stems. Exactly one entry is added per design, so this
            ' list stays parallel to _designs.
            actual_stems_design.Add(designFileName)
            Dim rs As ReverseFenneLioControl = TryGetReverseFenneLioControl(i)
            If rs IsNot Nothing Then
                ' If serialising or writing a set fails, a warning is shown and the set stays
                ' listed, so the cleanup below keeps any older set file for that design.
                Dim setFileName As String = safeStem & ".ReverseFenneLioSet"
                actual_stems_reverse_fennelio.Add(setFileName)
                Try
                    Dim setJson As String = rs.SerializeSet()
                    Dim setFilePath As String = Path.Combine(driversFolder, setFileName)
                    File.WriteAllText(setFilePath, setJson)
                Catch ex As Exception
                    MessageBox.Show(
                        $"'{i.DesignName}' saved, but the Reverse FenneLio data could not be written:{Environment.NewLine}{ex.Message}",
                        "FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
                End Try
            End If
        Next

        ' Removes design files that no open tab wrote in this save, such as the old file of a
        ' renamed design. The match ignores case, as Windows file names do.
        For Each f As String In Directory.GetFiles(driversFolder, "*.FenneLioDesign")
            Dim fn As String = Path.GetFileName(f)
            If Not actual_stems_design.Contains(fn, StringComparer.OrdinalIgnoreCase) Then
                Try
                    File.Delete(f)
                Catch
                    ' If is being used, leave
                End Try
            End If
        Next

        For Each f As String In Directory.GetFiles(driversFolder, "*.ReverseFenneLioSet")
            Dim fn As String = Path.GetFileName(f)
            If Not actual_stems_reverse_fennelio.Contains(fn, StringComparer.OrdinalIgnoreCase) Then
                Try
                    File.Delete(f)
                Catch
                    ' File in use somehow, skip it
                End Try
            End If
        Next

        ' OpenDrivers keeps tab order. ActiveDriver can be taken by index because the design list
        ' is parallel to _designs. If the active index is out of range, the first file is used.
        Dim state As New DriversStateFile()
        state.OpenDrivers = actual_stems_design
        If _activeDesignIndex >= 0 AndAlso _activeDesignIndex < actual_stems_design.Count Then
            state.ActiveDriver = actual_stems_design(_activeDesignIndex)
        ElseIf actual_stems_design.Count > 0 Then
            state.ActiveDriver = actual_stems_design(0)
        End If
        state.SaveToFile(Path.Combine(driversFolder, "DriversState.json"))
    End Sub

    ''' <summary>
    ''' Reads every design file first, and only then replaces the open tabs. If nothing can be read,
    ''' the current tabs are left as they were.
    ''' </summary>
    Private Sub LoadAllDriversFromProject()
        Dim driversFolder As String = _currentProject.DriversPath
        If Not Directory.Exists(driversFolder) Then Return

        Dim state As DriversStateFile = DriversStateFile.LoadFromFile(Path.Combine(driversFolder, "DriversState.json"))

        Dim driverFiles As List(Of String) = state.OpenDrivers
        ' If the state file lists no drivers, every design file in the folder is used instead, in
        ' the order Directory.GetFiles returns them.
        If driverFiles Is Nothing OrElse driverFiles.Count = 0 Then
            driverFiles = New List(Of String)
            For Each f As String In Directory.GetFiles(driversFolder, "*.FenneLioDesign")
                driverFiles.Add(Path.GetFileName(f))
            Next
        End If

        If driverFiles.Count = 0 Then Return

        Dim loadedData As New List(Of Tuple(Of String, FenneLioDesignFile))
        Dim errors As New List(Of String)
        For Each fileName As String In driverFiles
            Dim fullPath As String = Path.Combine(driversFolder, fileName)
            Try
                Dim df As FenneLioDesignFile = FenneLioDesignFile.LoadFromFile(fullPath)
                loadedData.Add(Tuple.Create(fileName, df))
            Catch ex As Exception
                errors.Add($"{fileName}: {ex.Message}")
            End Try
        Next

        If errors.Count > 0 Then
            MessageBox.Show(
                $"Some driver files could not be loaded:{Environment.NewLine}{Environment.NewLine}{String.Join(Environment.NewLine, errors)}",
                "FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If

        ' Tabs are cleared only after at least one file has parsed, so a project with no readable
        ' designs never empties the window.
        If loadedData.Count = 0 Then Return

        ' Clearing the designs list before the tab items means any SelectionChanged raised by the
        ' clear sees an empty list.
        ClearAllDesignTabs()

        For Each i As Tuple(Of String, FenneLioDesignFile) In loadedData
            Dim designData As DesignTabData = AddNewDesignTabForLoad(i.Item2.DesignName)
            ApplyFenneLioDesignFile(designData, i.Item2)
            ' The set name comes from the design file name in the same way saving builds it.
            ' "Woofer.FenneLioDesign" pairs with "Woofer.ReverseFenneLioSet".
            Dim setFileName As String = Path.GetFileNameWithoutExtension(i.Item1) & ".ReverseFenneLioSet"
            Dim setFPath As String = Path.Combine(driversFolder, setFileName)
            If File.Exists(setFPath) Then
                Dim rses As ReverseFenneLioControl = TryGetReverseFenneLioControl(designData)
                If rses IsNot Nothing Then
                    Try
                        Dim setJson As String = File.ReadAllText(setFPath)
                        ' The new tab's control may not be loaded yet, so applying the set may be
                        ' deferred until it is.
                        QueueRSLoad(rses, setJson)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        ' The active driver is matched against loadedData rather than driverFiles, so files that
        ' failed to load do not shift the index. With no match, the first tab is selected.
        Dim activeIndex As Integer = 0
        If Not String.IsNullOrEmpty(state.ActiveDriver) Then
            For i As Integer = 0 To loadedData.Count - 1
                If String.Equals(loadedData(i).Item1, state.ActiveDriver, StringComparison.OrdinalIgnoreCase) Then
                    activeIndex = i
                    Exit For
                End If
            Next
        End If
        If activeIndex < DesignTabs.Items.Count Then
            DesignTabs.SelectedIndex = activeIndex
        End If
    End Sub

    ''' <summary>
    ''' Resets the window to having no designs, with no active index, before a project's designs are
    ''' added.
    ''' </summary>
    Private Sub ClearAllDesignTabs()
        _designs.Clear()
        DesignTabs.Items.Clear()
        _designCounter = 0
        _activeDesignIndex = -1
    End Sub

    ''' <summary>
    ''' Relies on AddNewDesignTab appending its design to the end of _designs. It then sets the
    ''' loaded name in the data and in the header's first TextBlock.
    ''' </summary>
    Private Function AddNewDesignTabForLoad(designName As String) As DesignTabData
        AddNewDesignTab()
        Dim designData As DesignTabData = _designs(_designs.Count - 1)
        designData.DesignName = designName
        If designData.TabItem IsNot Nothing Then
            Dim headerPanel As Controls.StackPanel = TryCast(designData.TabItem.Header, Controls.StackPanel)
            If headerPanel IsNot Nothing AndAlso headerPanel.Children.Count > 0 Then
                Dim headerText As Controls.TextBlock = TryCast(headerPanel.Children(0), Controls.TextBlock)
                If headerText IsNot Nothing Then headerText.Text = designName
            End If
        End If
        Return designData
    End Function

    ''' <summary>
    ''' Copies the text of every control named in each field-key group into the matching section. A
    ''' key without a control gives "".
    ''' </summary>
    Private Function BuildFenneLioDesignFile(designData As DesignTabData) As FenneLioDesignFile
        Dim df As New FenneLioDesignFile() With {.DesignName = designData.DesignName}
        For Each k As String In FenneLioDesignFile.MotorFieldKeys
            df.Motor(k) = ReadControlText(designData, k)
        Next
        For Each k As String In FenneLioDesignFile.VoiceCoilFieldKeys
            df.VoiceCoil(k) = ReadControlText(designData, k)
        Next
        For Each k As String In FenneLioDesignFile.ThermalFieldKeys
            df.Thermal(k) = ReadControlText(designData, k)
        Next
        For Each k As String In FenneLioDesignFile.SoftPartsFieldKeys
            df.SoftParts(k) = ReadControlText(designData, k)
        Next
        ' Overwrites the Sd text with its value in m², formatted in invariant culture with up to
        ' six decimals. A result of 0.0132 is stored as "0.0132", independent of display unit and
        ' locale.
        df.SoftParts("Sd") = SdDisplayToM2(GetNumericValue(designData, "Sd")).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        df.Spider = BuildSpiderSection(designData)
        df.Diaphragm = BuildDiaphragmSection(designData)
        Return df
    End Function

    ''' <summary>
    ''' SuppressDirty stays True while values are written, so loading does not mark the design as
    ''' changed; SuppressGeomChange keeps the geometry handler from prompting and loading its
    ''' defaults over the file's values. The Finally block clears both even if a write throws.
    ''' </summary>
    Private Sub ApplyFenneLioDesignFile(designData As DesignTabData, file As FenneLioDesignFile)
        designData.SuppressDirty = True
        designData.SuppressGeomChange = True
        Try
            ' Motor, voice coil and thermal sections write every key present in the file. Soft
            ' parts write only keys listed in SoftPartsFieldKeys.
            If file.Motor IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In file.Motor
                    WriteControlText(designData, kvp.Key, kvp.Value)
                Next
            End If
            If file.VoiceCoil IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In file.VoiceCoil
                    WriteControlText(designData, kvp.Key, kvp.Value)
                Next
            End If
            If file.Thermal IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In file.Thermal
                    WriteControlText(designData, kvp.Key, kvp.Value)
                Next
            End If

            If file.SoftParts IsNot Nothing Then
                For Each k As String In FenneLioDesignFile.SoftPartsFieldKeys
                    Dim v As String = Nothing
                    If file.SoftParts.TryGetValue(k, v) Then
                        If k = "Sd" Then
                            Dim sdM2 As Double
                            ' Sd is stored in m². A positive parsed value is converted back to
                            ' display text. Anything else, such as empty or unparsable text, is
                            ' written as it is.
                            If Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sdM2) AndAlso sdM2 > 0 Then
                                WriteControlText(designData, k, SdM2ToDisplayText(sdM2))
                            Else
                                WriteControlText(designData, k, v)
                            End If
                        Else
                            WriteControlText(designData, k, v)
                        End If
                    End If
                Next
            End If

            ' Spider and diaphragm sections are applied only when they contain entries, so empty
            ' sections leave the tab's defaults.
            If file.Spider IsNot Nothing AndAlso file.Spider.Count > 0 Then ApplySpiderSection(designData, file.Spider)
            If file.Diaphragm IsNot Nothing AndAlso file.Diaphragm.Count > 0 Then ApplyDiaphragmSection(designData, file.Diaphragm)

        Finally
            designData.SuppressDirty = False
            designData.SuppressGeomChange = False
        End Try
        ' The motor labels and T-pole/shaft rows follow the loaded geometry.
        Dim geometry As String = GetComboText(designData, "MotorGeometry")
        UpdateMotorLabelsForGeometry(designData, geometry)
        UpdateTPoleShaftVisibility(designData, geometry)

        ' Row stretching is queued on the dispatcher to run after this call returns, once the new
        ' values are in the controls.
        Dispatcher.BeginInvoke(DispatcherPriority.Render, New Action(Sub()
                                                              AutoStretchOutputRows(designData)
                                                          End Sub))
    End Sub

    ''' <summary>
    ''' Output rows hold their value in a fixed first column (AddOutputRow); a column too narrow for
    ''' the value it now shows is widened to fit it, so loaded values are not clipped.
    ''' </summary>
    Private Sub AutoStretchOutputRows(designData As DesignTabData)
        For Each tb As TextBlock In designData.OutputControls.Values
            Dim row As Grid = TryCast(tb?.Parent, Grid)
            If row Is Nothing OrElse row.ColumnDefinitions.Count = 0 OrElse Not row.ColumnDefinitions(0).Width.IsAbsolute Then Continue For
            tb.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            If tb.DesiredSize.Width > row.ColumnDefinitions(0).Width.Value Then
                row.ColumnDefinitions(0).Width = New GridLength(Math.Ceiling(tb.DesiredSize.Width))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the design has no "Reverse FenneLio" panel, or when that panel is not a
    ''' ReverseFenneLioControl.
    ''' </summary>
    Private Function TryGetReverseFenneLioControl(designData As DesignTabData) As ReverseFenneLioControl
        If designData Is Nothing OrElse designData.ContentPanels Is Nothing Then Return Nothing
        If Not designData.ContentPanels.ContainsKey("Reverse FenneLio") Then Return Nothing
        Return TryCast(designData.ContentPanels("Reverse FenneLio"), ReverseFenneLioControl)
    End Function

    ''' <summary>
    ''' Applies a set now if the control is loaded. Otherwise it waits for the control's first
    ''' Loaded event. Null or empty JSON is ignored, and load errors are swallowed.
    ''' </summary>
    Private Sub QueueRSLoad(rs As ReverseFenneLioControl, json As String)
        If rs Is Nothing OrElse String.IsNullOrEmpty(json) Then Return
        If rs.IsLoaded Then
            Try
                rs.LoadSet(json)
            Catch ex As Exception

            End Try
        Else
            ' The handler variable is declared before the lambda so the lambda can remove itself.
            ' The set is then applied once, not every time the control loads again. Until then the
            ' control holds the JSON, so a save in between writes the set as it was read.
            rs.PendingSetJson = json
            Dim h As RoutedEventHandler = Nothing
            h = Sub(s, e)
                    RemoveHandler rs.Loaded, h
                    rs.PendingSetJson = Nothing
                    Try
                        rs.LoadSet(json)
                    Catch ex As Exception

                    End Try
                End Sub
            AddHandler rs.Loaded, h
        End If
    End Sub

    ''' <summary>
    ''' Returns a control's value as text: TextBox text, "True" or "False" for a CheckBox, and for a
    ''' ComboBox the selected item's ToString or else its typed text. A missing key, a null control
    ''' or another control type gives "".
    ''' </summary>
    Private Function ReadControlText(designData As DesignTabData, key As String) As String
        If Not designData.Controls.ContainsKey(key) Then Return ""
        Dim control As FrameworkElement = designData.Controls(key)
        If control Is Nothing Then Return ""
        If TypeOf control Is Controls.TextBox Then Return DirectCast(control, Controls.TextBox).Text
        ' An indeterminate CheckBox has IsChecked Nothing, which If treats as False, so it is
        ' saved as "False".
        If TypeOf control Is Controls.CheckBox Then Return If(DirectCast(control, Controls.CheckBox).IsChecked, "True", "False")
        If TypeOf control Is Controls.ComboBox Then
            Dim cb As Controls.ComboBox = DirectCast(control, Controls.ComboBox)
            If cb.SelectedItem IsNot Nothing Then Return cb.SelectedItem.ToString()
            Return If(cb.Text, "")
        End If
        Return ""
    End Function

End Class
