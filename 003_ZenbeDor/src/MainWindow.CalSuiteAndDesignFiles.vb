Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports ZenbeDor.FileIO

Partial Public Class MainWindow
    Inherits Window

    ' =========================================================
    '  CALIBRATION SUITE PRE-FLIGHT VALIDATION
    ' =========================================================

''' <summary>
''' Runs every check even after one fails, so a single report lists all problems. Only a fully clean
''' plan with at least one test enables Start.
''' </summary>
Private Sub OnCalSuiteValidate(sender As Object, e As RoutedEventArgs)

        ' IsChecked is a nullable Boolean. Comparing it with True yields Nothing for an
        ' indeterminate box, which Where treats as not selected.
        Dim selectedPresets = _calSuitePresetLibrary.Where(
            Function(p) _calSuitePresetChecks(p.Name).IsChecked = True).ToList()

        Dim selectedMaterials = _calSuiteMaterialLibrary.Where(
            Function(m) _calSuiteMaterialChecks(m).IsChecked = True).ToList()

        Dim sb = New System.Text.StringBuilder()
        ' Cleared by any hard failure: an empty selection, an invalid preset, a missing solver, or
        ' an output folder that cannot be created.
        Dim allOk = True

        ' 1. Selection non-empty
        If selectedPresets.Count = 0 Then
            sb.AppendLine("❌ No presets selected.")
            allOk = False
        End If
        If selectedMaterials.Count = 0 Then
            sb.AppendLine("❌ No materials selected.")
            allOk = False
        End If

        ' Each selected preset runs against each selected material: 3 presets and 2 materials give
        ' 6 tests. If either list is empty, the count is 0.
        Dim totalTests = selectedPresets.Count * selectedMaterials.Count

        ' 2. Geometry validation
        For Each p In selectedPresets
            Dim result = Calibration.GeometryValidator.Validate(p)
            ' Three outcomes per preset: valid and clean, valid with warnings (listed but not
            ' blocking), or invalid (errors listed, and the run is blocked).
            If result.IsValid AndAlso result.Warnings.Count = 0 Then
                sb.AppendLine($"✓ {p.Name}: OK")
            ElseIf result.IsValid AndAlso result.Warnings.Count > 0 Then
                sb.AppendLine($"⚠ {p.Name}: OK with warnings —")
                For Each warn In result.Warnings
                    sb.AppendLine($"    {warn}")
                Next
            Else
                sb.AppendLine($"❌ {p.Name}: INVALID —")
                For Each err As String In result.Errors
                    sb.AppendLine($"    {err}")
                Next
                ' Only errors clear allOk. Warnings alone leave the Start button eligible.
                allOk = False
            End If
        Next

        ' 3. FEMM accessible
        Dim femmPath = Calculations.FEMM.FemmInterface.FemmExePath
        ' File.Exists also returns False when the path cannot be accessed, so that case is
        ' reported as not found.
        If File.Exists(femmPath) Then
            sb.AppendLine($"✓ FEMM accessible at {femmPath}")
        Else
            sb.AppendLine($"❌ FEMM not found at {femmPath}")
            allOk = False
        End If

        ' 4. Output directory writable
        Dim outputDir = "C:\Projects\FenneLioSolution\Diagnostic Files\CalibrationSuite\"
        Try
            ' CreateDirectory does nothing when the folder already exists. It throws on an invalid
            ' path or denied access, and that exception's message goes into the report.
            Directory.CreateDirectory(outputDir)
            sb.AppendLine($"✓ Output directory writable: {outputDir}")
        Catch ex As Exception
            sb.AppendLine($"❌ Cannot write to {outputDir}: {ex.Message}")
            allOk = False
        End Try

        ' 5. Test count + estimated runtime
        sb.AppendLine()
        sb.AppendLine($"Total tests planned: {totalTests}")
        ' Each test is budgeted at 2 to 4 minutes: 6 tests print "12-24 minutes". An empty plan
        ' prints "0-0 minutes".
        sb.AppendLine($"Estimated time: {totalTests * 2}-{totalTests * 4} minutes")
        sb.AppendLine("(2-4 min per test based on typical FEMM solve time)")

        _calSuiteValidationBox.Text = sb.ToString()
        If _calSuiteValidationBorder IsNot Nothing Then _calSuiteValidationBorder.Visibility = Visibility.Visible

        ' Recomputed on every validation, so a failing re-check disables a button enabled by an
        ' earlier one.
        _calSuiteStartButton.IsEnabled = allOk AndAlso totalTests > 0

    End Sub

    Private Sub OnCalSuiteCancel(sender As Object, e As RoutedEventArgs)
        If _calSuiteCts IsNot Nothing Then
            _calSuiteCts.Cancel()
            ' The Cancel button is disabled after one click, so the token is signalled once per
            ' run from here.
            _calSuiteStatusLabel.Text = "Cancelling (current test will finish)…"
            _calSuiteCancelButton.IsEnabled = False
        End If
    End Sub

Private Sub OnCalSuiteOpenCsv(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(_calSuiteLastCsvPath) AndAlso File.Exists(_calSuiteLastCsvPath) Then
            Try
                ' .NET 8 defaults UseShellExecute to False. Setting it True hands the CSV to its
                ' associated application instead of trying to run it as an executable.
                Process.Start(New ProcessStartInfo(_calSuiteLastCsvPath) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show($"Could not open CSV: {ex.Message}", "Calibration Suite",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

Private Sub OnCalSuiteOpenLog(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(_calSuiteLastLogPath) AndAlso File.Exists(_calSuiteLastLogPath) Then
            Try
                ' Same shell-open approach as the CSV handler. Failures surface as an error box
                ' rather than escaping the click handler.
                Process.Start(New ProcessStartInfo(_calSuiteLastLogPath) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show($"Could not open log: {ex.Message}", "Calibration Suite",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Toggles every preset and material checkbox together, so the selection lists are either fully
    ''' editable or fully locked.
    ''' </summary>
    Private Sub SetCalSuiteSelectorsEnabled(enabled As Boolean)
        For Each cb In _calSuitePresetChecks.Values
            cb.IsEnabled = enabled
        Next
        For Each cb In _calSuiteMaterialChecks.Values
            cb.IsEnabled = enabled
        Next
    End Sub

    ''' <summary>
    ''' Each button gets its own freshly built flat style, with white semibold text over the given
    ''' brush.
    ''' </summary>
    Private Function MakeButton(text As String, brush As SolidColorBrush) As Button
        Dim btn = New Button With {
            .Content = text,
            .MinWidth = 110,
            .Margin = New Thickness(0, 0, 8, 0),
            .Background = brush,
            .Foreground = Brushes.White,
            .FontWeight = FontWeights.SemiBold,
            .Cursor = Cursors.Hand,
            .Style = BuildFlatButtonStyle()
        }
        Return btn
    End Function

    ''' <summary>
    ''' Replacing the template removes the default button chrome, including its disabled look. The
    ''' trigger below restores a visible disabled state.
    ''' </summary>
    Private Function BuildFlatButtonStyle() As Style
        Dim s = New Style(GetType(Button))

        Dim tpl = New ControlTemplate(GetType(Button))
        Dim border = New FrameworkElementFactory(GetType(Border))
        ' The template binding makes the border paint whatever Background is set on the button
        ' itself, such as the brush passed to MakeButton.
        border.SetValue(System.Windows.Controls.Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        border.SetValue(System.Windows.Controls.Border.CornerRadiusProperty, New CornerRadius(3))
        Dim presenter = New FrameworkElementFactory(GetType(ContentPresenter))
        presenter.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        presenter.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        ' The inner margin acts as button padding: 12 px left and right, 6 px top and bottom.
        presenter.SetValue(FrameworkElement.MarginProperty, New Thickness(12, 6, 12, 6))
        border.AppendChild(presenter)
        tpl.VisualTree = border
        s.Setters.Add(New Setter(Control.TemplateProperty, tpl))

        ' When IsEnabled = False → opacity 0.4 (native disabled behavior)
        Dim disabledTrigger = New Trigger() With {.Property = UIElement.IsEnabledProperty, .Value = False}
        ' At opacity 0.4, a disabled button is drawn at 40% strength over whatever lies behind it.
        disabledTrigger.Setters.Add(New Setter(UIElement.OpacityProperty, 0.4))
        s.Triggers.Add(disabledTrigger)

        Return s
    End Function

    ''' <summary>
    ''' The binding path is resolved against each row's item. A property that does not exist leaves
    ''' the cell blank rather than throwing.
    ''' </summary>
    Private Sub AddCalGridTextColumn(grid As DataGrid, header As String, propPath As String, widthPx As Double)
        Dim col = New DataGridTextColumn With {
            .Header = header,
            .Binding = New Binding(propPath),
            .Width = New DataGridLength(widthPx)
        }
        grid.Columns.Add(col)
    End Sub

    Private Sub AddCalGridNumericColumn(grid As DataGrid, header As String, propPath As String,
                                         format As String, widthPx As Double)
        ' A format of "F2" becomes "{0:F2}", so a value of 1.2345 displays as 1.23.
        Dim bind = New Binding(propPath) With {.StringFormat = "{0:" & format & "}"}
        Dim col = New DataGridTextColumn With {
            .Header = header,
            .Binding = bind,
            .Width = New DataGridLength(widthPx)
        }
        Dim centerStyle = New Style(GetType(DataGridCell))
        ' Despite the variable name, the cells are right-aligned, so numbers line up on their last
        ' digit.
        centerStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Right))
        col.CellStyle = centerStyle
        grid.Columns.Add(col)
    End Sub

''' <summary>
''' Reuses the tab's linked path when it has one. Otherwise it hands over to Save As, which also
''' links the path.
''' </summary>
Private Sub FileSaveDesign(sender As Object, e As RoutedEventArgs)

        ' ── SAVE: silent to the linked path; falls back to "Save As" ──
        ' for a design that has never been saved. Also writes the sibling
        ' .ReverseFenneLioSet file when the tab hosts a Reverse FenneLio control,
        ' so each design keeps its own Reverse FenneLio set data self-contained.

        ' ── 1. ACTIVE DESIGN GUARD ──
        Dim designData = GetActiveDesignOrWarn("Save Design")
        If designData Is Nothing Then Return

        ' ── 2. NEVER SAVED → delegate to Save As ──
        If String.IsNullOrEmpty(designData.FilePath) Then
            ' Passes the same sender and args through, so Save As applies its own active-design
            ' guard and dialog.
            FileSaveDesignAs(sender, e)
            Return
        End If

        ' ── 3. SAVE TO THE LINKED PATH ──
        SaveDesignToPath(designData, designData.FilePath, "Save Design")

    End Sub

    Private Sub FileSaveDesignAs(sender As Object, e As RoutedEventArgs)

        ' ── SAVE AS: always prompts for a path and (re)links the tab to it ──

        ' ── 1. ACTIVE DESIGN GUARD ──
        Dim designData = GetActiveDesignOrWarn("Save Design As")
        If designData Is Nothing Then Return

        ' Gives a default file name built from the design name for designs that have never been
        ' saved.
        Dim defaultStem = DesignFileNaming.SafeFileStem(designData.DesignName)

        ' ── 2. SAVE FILE DIALOG ──
        Dim dlg As New Microsoft.Win32.SaveFileDialog With {
            .Title = "Save Design As",
            .FileName = defaultStem & ".FenneLioDesign",
            .Filter = "FenneLio Design (*.FenneLioDesign)|*.FenneLioDesign|All Files (*.*)|*.*",
            .DefaultExt = ".FenneLioDesign",
            .AddExtension = True
        }
        ' A design saved before opens the dialog at its current folder and file name, replacing
        ' the default built from the design name.
        If Not String.IsNullOrEmpty(designData.FilePath) Then
            dlg.InitialDirectory = IO.Path.GetDirectoryName(designData.FilePath)
            dlg.FileName = IO.Path.GetFileName(designData.FilePath)
        End If

        ' ShowDialog returns a nullable Boolean. Anything but True, including Nothing, counts as
        ' cancelled.
        If dlg.ShowDialog() <> True Then Return

        ' ── 3. SAVE TO THE CHOSEN PATH ──
        If SaveDesignToPath(designData, dlg.FileName, "Save Design As") Then
            ' The tab is relinked only after a successful write, so a failed Save As keeps the
            ' previous path.
            designData.FilePath = dlg.FileName
        End If

    End Sub

    ''' <summary>
    ''' Opens each file into a new tab, even when that file is already open, giving it a name that
    ''' differs from every open tab.
    ''' </summary>
    Private Sub FileOpenDesign(sender As Object, e As RoutedEventArgs)

        ' ── 1. FILE DIALOG ──

        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Open Design",
            .Filter = "FenneLio Design (*.FenneLioDesign)|*.FenneLioDesign|All Files (*.*)|*.*",
            .DefaultExt = ".FenneLioDesign",
            .Multiselect = False
        }

        If dlg.ShowDialog() <> True Then Return

        ' ── 2. LOAD FILE ──

        Try

            ' Load errors reach the outer Catch before any tab is created.
            Dim designFile = FenneLioDesignFile.LoadFromFile(dlg.FileName)

            ' A blank stored name falls back to the file name without its extension:
            ' "Woofer.FenneLioDesign" gives "Woofer".
            Dim baseName As String = If(String.IsNullOrWhiteSpace(designFile.DesignName),
                                        IO.Path.GetFileNameWithoutExtension(dlg.FileName),
                                        designFile.DesignName)

            Dim existingNames As New List(Of String)
            For Each d In _designs
                existingNames.Add(d.DesignName)
            Next
            ' Compared against the names of all open tabs, so the new tab's name is derived with
            ' every existing name in view.
            Dim designName = DesignFileNaming.UniqueStem(baseName, existingNames)

            Dim designData = AddNewDesignTabForLoad(designName)
            ApplyFenneLioDesignFile(designData, designFile)
            ' The tab is linked to the opened file, so a later Save writes straight back to it
            ' without a dialog.
            designData.FilePath = dlg.FileName

            ' ── 2b. RESTORE THE REVERSE FENNELIO SET DATA ──
            ' The design's own sibling .ReverseFenneLioSet file carries its
            ' Reverse FenneLio magnet list set. Restored through the standard
            ' set-list load path (QueueRSLoad).

            Dim rsPath = SiblingRSPath(dlg.FileName)
            ' A missing sibling set file is not an error. The design opens without set data.
            If File.Exists(rsPath) Then
                Dim rsControl = TryGetReverseFenneLioControl(designData)
                If rsControl IsNot Nothing Then
                    Try
                        ' The inner Try keeps a set-file failure as a warning. The design tab
                        ' stays open.
                        QueueRSLoad(rsControl, File.ReadAllText(rsPath))
                    Catch rsEx As Exception
                        MessageBox.Show(
                            $"Design opened, but its Reverse FenneLio data could not be loaded:{Environment.NewLine}{rsEx.Message}",
                            "Open Design", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End Try
                End If
            End If

            If lblStatus IsNot Nothing Then lblStatus.Text = $"Opened design: {designName}"

        Catch ex As Exception

            ' Any failure during loading, naming or applying the file ends here as a single error
            ' box.
            MessageBox.Show(
                $"Could not open design:{Environment.NewLine}{ex.Message}",
                "Open Design", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    ''' <summary>
    ''' The range test covers both -1 and an index left stale by a shrunken design list.
    ''' </summary>
    Private Function GetActiveDesignOrWarn(caption As String) As DesignTabData

        If _activeDesignIndex < 0 OrElse _activeDesignIndex >= _designs.Count Then
            MessageBox.Show("No active design.", caption,
                            MessageBoxButton.OK, MessageBoxImage.Information)
            Return Nothing
        End If

        Return _designs(_activeDesignIndex)

    End Function

    ''' <summary>
    ''' "Designs\Woofer.FenneLioDesign" maps to "Designs\Woofer.ReverseFenneLioSet". Only the extension
    ''' changes, so Save As to a new name also moves the set data to a new name.
    ''' </summary>
    Private Function SiblingRSPath(designPath As String) As String

        ' The Reverse FenneLio set list sits next to its design file with a matching
        ' base name and the Reverse FenneLio list extension — one self-contained set.

        Return IO.Path.Combine(IO.Path.GetDirectoryName(designPath),
                               IO.Path.GetFileNameWithoutExtension(designPath) &
                               ".ReverseFenneLioSet")

    End Function

    ''' <summary>
    ''' Returns True whenever the design file itself was written, even if the sibling set file
    ''' failed with a warning.
    ''' </summary>
    Private Function SaveDesignToPath(designData As DesignTabData,
                                      path As String,
                                      caption As String) As Boolean

        ' ── Write the design file to an explicit path and, if the tab hosts a
        ' Reverse FenneLio control, its sibling set file. The design file is the
        ' unit of record — a companion set-file failure is a warning, not fatal.

        Try

            ' The design file is written first. If it throws, the set file is not attempted and
            ' the result is False.
            BuildFenneLioDesignFile(designData).SaveToFile(path)

            Dim rsControl = TryGetReverseFenneLioControl(designData)
            If rsControl IsNot Nothing Then
                Try
                    ' The sibling path follows the target path, so Save As writes a new set file
                    ' beside the new design and leaves the old one untouched.
                    File.WriteAllText(SiblingRSPath(path), rsControl.SerializeSet())
                Catch rsEx As Exception
                    MessageBox.Show(
                        $"Design saved, but the Reverse FenneLio data could not be written:{Environment.NewLine}{rsEx.Message}",
                        caption, MessageBoxButton.OK, MessageBoxImage.Warning)
                End Try
            End If

            designData.MarkClean()
            ' Shows the file name only, not the full folder path.
            If lblStatus IsNot Nothing Then lblStatus.Text = $"Saved design: {IO.Path.GetFileName(path)}"
            Return True

        Catch ex As Exception

            MessageBox.Show(
                $"Could not save design:{Environment.NewLine}{ex.Message}",
                caption, MessageBoxButton.OK, MessageBoxImage.Error)
            ' Callers use False to keep their previous file link unchanged.
            Return False

        End Try

    End Function

    Private Sub WireDesignRename(designData As DesignTabData,
                                 headerPanel As StackPanel,
                                 headerText As TextBlock)

        ' Right-clicking the tab header opens a small context menu with a
        ' "Rename Design..." item. The menu is opened only once the right
        ' click has been confirmed to land on the tab that owns this
        ' designData, so a stale or mis-routed menu can never pop up on the
        ' wrong tab. The headers sit on the designs tab strip's template
        ' background; their own backgrounds are made transparent so that
        ' background shows through — the same look as every other tab.

        If designData Is Nothing Then Return

        ' Tabs without a TabItem get no context menu and no header changes.
        Dim DesignTab = designData.TabItem
        If DesignTab Is Nothing Then Return

        If headerPanel IsNot Nothing Then
            ' Transparent rather than left unset, so the header still catches the right click
            ' while the strip background shows through.
            headerPanel.Background = Brushes.Transparent
        End If
        If headerText IsNot Nothing Then
            headerText.Background = Brushes.Transparent
            headerText.ToolTip = "Right-click to rename this design"
        End If

        ' Each tab gets its own menu instance, so items never refer to another design.
        Dim menu As New ContextMenu()

        Dim renameItem As New MenuItem With {.Header = "Rename Design..."}
        AddHandler renameItem.Click,
            Sub(s, e) RenameDesignTab(designData)
        menu.Items.Add(renameItem)

        DesignTab.ContextMenu = menu

        ' Cancelling the opening event is what keeps the menu shut for clicks that originate
        ' outside this tab.
        AddHandler DesignTab.ContextMenuOpening,
            Sub(s, e)
                ' Suppress the menu unless the right click landed within this
                ' exact design's tab.
                If Not IsWithinElement(TryCast(e.OriginalSource, DependencyObject), DesignTab) Then
                    ' Handled = True stops this menu from opening for the current right click.
                    e.Handled = True
                End If
            End Sub

    End Sub

    ''' <summary>
    ''' Walks visual parents until the target is found or the tree ends. Nothing inputs return
    ''' False, and so does a non-Visual source such as a text element inside content.
    ''' </summary>
    Private Function IsWithinElement(node As DependencyObject, target As DependencyObject) As Boolean

        ' Upward visual-tree walk confirming that a right-click was delivered to
        ' the design tab that owns the right-clicked header.

        If node Is Nothing OrElse target Is Nothing Then Return False

        While node IsNot Nothing
            ' Compares by reference: only the exact target instance counts, not an equal or
            ' similar element.
            If Object.ReferenceEquals(node, target) Then Return True
            ' VisualTreeHelper.GetParent accepts only Visual or Visual3D nodes. Any other node
            ' stops the walk and the method returns False.
            If TypeOf node Is Visual Then
                node = VisualTreeHelper.GetParent(node)
            Else
                Exit While
            End If
        End While
        Return False

    End Function

    Private Sub RenameDesignTab(designData As DesignTabData)

        ' ── Renames an open design tab. The design's in-memory name and all
        ' header labels update instantly; the new name takes effect on the
        ' .FenneLioDesign file at the next save. If the new name is not
        ' filename-safe, the design file will be written under a sanitized
        ' stem — the user is told before committing.

        If designData Is Nothing Then Return

        ' Nothing means the dialog was cancelled.
        Dim newName = PromptForDesignName(designData.DesignName)
        If newName Is Nothing Then Return
        newName = newName.Trim()
        ' The unchanged-name test is case-sensitive, so a case-only edit such as "woofer" to
        ' "Woofer" continues.
        If newName.Length = 0 OrElse String.Equals(newName, designData.DesignName, StringComparison.Ordinal) Then Return

        For Each existing In _designs
            ' Case-insensitive, and the tab being renamed is excluded: "WOOFER" is refused when
            ' another tab is named "Woofer", but a case change of its own name is allowed.
            If Not Object.ReferenceEquals(existing, designData) AndAlso String.Equals(existing.DesignName, newName, StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show($"Another open design is already named ""{newName}"".",
                                "Rename Design", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        Next

        Dim safeStem = DesignFileNaming.SafeFileStem(newName)
        ' A name that sanitizes to itself needs no confirmation. Otherwise the user sees the exact
        ' stem the file would get.
        If Not String.Equals(safeStem, newName, StringComparison.Ordinal) Then
            Dim proceed = MessageBox.Show(
                $"""{newName}"" contains characters that cannot be used in a filename." & Environment.NewLine & Environment.NewLine &
                $"The design file will be saved as:  {safeStem}.FenneLioDesign" & Environment.NewLine & Environment.NewLine &
                "Use this name anyway?",
                "Rename Design", MessageBoxButton.OKCancel, MessageBoxImage.Information)
            If proceed <> MessageBoxResult.OK Then Return
        End If

        ' The name changes before the header refresh, so the header shows the new value.
        designData.DesignName = newName
        designData.UpdateTabHeader()
        ' The status bar is updated only when the renamed tab is the active one.
        If _activeDesignIndex >= 0 AndAlso _activeDesignIndex < _designs.Count AndAlso
           Object.ReferenceEquals(_designs(_activeDesignIndex), designData) AndAlso lblStatus IsNot Nothing Then
            lblStatus.Text = $"Active: {designData.DesignName}"
        End If

        If _currentProject IsNot Nothing Then
            ' The project title is refreshed after the flag is set, so it reflects the unsaved
            ' change.
            _currentProject.IsDirty = True
            UpdateProjectTitle()
        End If
        ' Only in-memory state changes here. No file on disk is renamed or written until the next
        ' save.
        designData.MarkDirty()

    End Sub

    Private Function PromptForDesignName(currentName As String) As String

        ' ── Builds and shows a small rename dialog. Returns the entered name,
        ' or Nothing if the user cancels. ──

        Dim EnteredText As String = Nothing

        ' The dialog is built in code each time and is discarded after it closes.
        Dim DialogWindow As New Window() With {.Title = "Rename Design"}
        DialogWindow.Width = 400
        DialogWindow.SizeToContent = SizeToContent.Height
        DialogWindow.ResizeMode = ResizeMode.NoResize
        DialogWindow.ShowInTaskbar = False
        DialogWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' With Owner set, CenterOwner places the dialog over the main window, and the dialog stays
        ' on top of it while open.
        DialogWindow.Owner = Me
        DialogWindow.Background = New SolidColorBrush(Color.FromRgb(242, 244, 248))

        Dim stack As New StackPanel() With {.Margin = New Thickness(14)}

        stack.Children.Add(New TextBlock() With {.Text = "Design name:", .FontSize = 12, .Margin = New Thickness(0, 0, 0, 5)})

        ' A Nothing current name shows as an empty box rather than failing.
        Dim InputBox As New TextBox() With {.Text = If(currentName, ""), .FontSize = 13, .Padding = New Thickness(4, 3, 4, 3), .Margin = New Thickness(0, 0, 0, 12)}
        stack.Children.Add(InputBox)

        Dim btns As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        ' IsDefault lets Enter trigger OK. IsCancel lets Escape close the dialog with a False
        ' result.
        Dim okBtn As New Button() With {.Content = "OK", .Width = 78, .Height = 24, .IsDefault = True, .Margin = New Thickness(0, 0, 8, 0)}
        Dim cancelBtn As New Button() With {.Content = "Cancel", .Width = 78, .Height = 24, .IsCancel = True}
        btns.Children.Add(okBtn)
        btns.Children.Add(cancelBtn)
        stack.Children.Add(btns)

        AddHandler okBtn.Click, Sub()
                                    ' The text is captured before DialogResult is set, because
                                    ' setting it closes the window.
                                    EnteredText = InputBox.Text
                                    DialogWindow.DialogResult = True
                                End Sub
        ' Focus and select-all wait until the dialog is loaded, so typing immediately replaces the
        ' old name.
        AddHandler DialogWindow.Loaded, Sub()
                                            InputBox.Focus()
                                            InputBox.SelectAll()
                                        End Sub

        DialogWindow.Content = stack

        Dim result = DialogWindow.ShowDialog()
        ' Closing with the title-bar button or Cancel yields False, which maps to Nothing, just
        ' like a cancel.
        Return If(result = True, EnteredText, Nothing)

    End Function


End Class
