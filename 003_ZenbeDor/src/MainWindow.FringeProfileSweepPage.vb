Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Fringe Profile Sweep management page.
    ''' Top-level sidebar Tool button that opens a tab containing:
    '''   1. Recipe picker — steel material picker, saturation passes (base/80%/
    '''      100%/120%), FPTH subset checkboxes (all checked by default), T-pole toggle
    '''   2. Live sweep progress — status text + progress bar + ETA
    '''   3. Four action buttons: Check Geometry / Run Sweep / Cancel / Delete All
    ''' </summary>
    Private Function CreateFringeProfileSweepPage(designData As DesignTabData) As UIElement
        ' ── Outer ScrollViewer so the whole page scrolls on small monitors ──
        Dim scrollViewer As New ScrollViewer()
        ' Vertical scrolling appears only when the content is taller than the tab.
        scrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        ' With horizontal scrolling disabled, the ScrollViewer gives the content only the viewport
        ' width, so the wrapping description text wraps instead of growing past the window edge.
        scrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        scrollViewer.Margin = New Thickness(10)

        ' The stack sets the page order from top to bottom: title, description, recipe box, button
        ' row, then the progress box.
        Dim panel As New StackPanel()
        panel.Children.Add(New TextBlock() With {
            .Text = "Fringe Profile Sweep — Build FringeProfiles DB Table",
            .FontSize = 16, .FontWeight = FontWeights.Bold, .FontFamily = New FontFamily("Segoe UI"),
            .Margin = New Thickness(0, 0, 0, 6)})
        ' The counts in this text are fixed, not computed: 9 × 18 × 9 = 1,458 base profiles, and
        ' 10 ShaftOD ratios × 1,458 = 14,580 T-pole profiles. The live estimate below comes from
        ' EstimateProfileCount instead.
        panel.Children.Add(New TextBlock() With {
            .Text = "Runs the canonical FEMM sweep to populate the FringeProfiles SQLite table. " &
                    "1,458 base profiles (9 FPTH × 18 GapRatio × 9 PPEX). Optional: T-pole profiles " &
                    "(10 ShaftOD ratios × base grid = 14,580). ~13 s/profile. Resume-safe: skips existing rows.",
            .FontSize = 11, .TextWrapping = TextWrapping.Wrap,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B)),
            .Margin = New Thickness(0, 0, 0, 12)})

        ' ── Recipe picker panel ──
        Dim recipeBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(&HFF, &HF7, &HED)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HFD, &HBA, &H74)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(12, 10, 12, 10),
            .Margin = New Thickness(0, 0, 0, 10)}
        ' Holds the recipe rows in order: material, saturation passes, FPTH subset, T-pole,
        ' estimate. The whole stack becomes the bordered box's child once the estimate handlers
        ' are wired.
        Dim recipeStack As New StackPanel With {.Orientation = Orientation.Vertical}

        ' Steel material picker ──
        Dim matRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        matRow.Children.Add(New TextBlock() With {
            .Text = "Steel material:", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center, .Width = 110})
        ' ModeComboBox holds plain strings, so each item's ToString is the material name itself.
        Dim ModeComboBox As New ComboBox() With {
            .FontSize = 11, .Width = 180, .Margin = New Thickness(0, 0, 16, 0),
            .VerticalAlignment = VerticalAlignment.Center}
        ' Populate from _steelMaterials
        If _steelMaterials IsNot Nothing Then
            For Each mat In _steelMaterials
                ModeComboBox.Items.Add(mat)
            Next
            ' Index 0 is only a fallback default; the search below replaces it when a name
            ' matches.
            If _steelMaterials.Count > 0 Then ModeComboBox.SelectedIndex = 0
        End If
        ' Default-pick the first material containing "1006"
        For matIdx = 0 To ModeComboBox.Items.Count - 1
            ' Picks the first name containing "1006". With no match, index 0 stays selected. With
            ' a null or empty list, the combo has no items, the loop runs zero times, and nothing
            ' is selected.
            If ModeComboBox.Items(matIdx).ToString().Contains("1006") Then
                ModeComboBox.SelectedIndex = matIdx
                Exit For
            End If
        Next
        matRow.Children.Add(ModeComboBox)
        ' This label is fixed text only and does not change with any selection.
        matRow.Children.Add(New TextBlock() With {
            .Text = "Topology: Pancake (C-Yoke pending FemmLuaBuilder_CYoke.vb)",
            .FontSize = 10, .Foreground = System.Windows.Media.Brushes.Gray,
            .VerticalAlignment = VerticalAlignment.Center})
        recipeStack.Children.Add(matRow)

        ' Saturation passes ─
        Dim satRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        satRow.Children.Add(New TextBlock() With {
            .Text = "Saturation passes:", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center, .Width = 110})
        ' The base pass is always checked and cannot be unchecked. It is not counted in satCount
        ' below, which tallies only the three optional passes.
        Dim satBase As New CheckBox() With {
            .Content = "Base (unsaturated)", .IsChecked = True, .IsEnabled = False,
            .FontSize = 11, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        Dim sat80 As New CheckBox() With {
            .Content = "80% Bknee", .IsChecked = True,
            .FontSize = 11, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        Dim sat100 As New CheckBox() With {
            .Content = "100% Bknee", .IsChecked = True,
            .FontSize = 11, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        Dim sat120 As New CheckBox() With {
            .Content = "120% Bknee", .IsChecked = True,
            .FontSize = 11, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        satRow.Children.Add(satBase)
        satRow.Children.Add(sat80)
        satRow.Children.Add(sat100)
        satRow.Children.Add(sat120)
        recipeStack.Children.Add(satRow)

        ' FPTH subset checkboxes ─
        Dim fpthRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        fpthRow.Children.Add(New TextBlock() With {
            .Text = "FPTH subset (mm):", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center, .Width = 110})
        ' Maps each thickness value to its checkbox, so the estimate can turn checked boxes back
        ' into thickness values.
        Dim ProfileCheckBoxes As New Dictionary(Of Double, CheckBox)
        For Each fpth In ZenbeDor.Calculations.FEMM.FringeProfileBuilder.FpthValues
            ' "F0" rounds only the label; the dictionary key keeps the full Double value.
            Dim fpthText As String = fpth.ToString("F0")
            Dim cb As New CheckBox() With {
                .Content = fpthText, .IsChecked = True, .FontSize = 11,
                .Margin = New Thickness(0, 0, 10, 0), .VerticalAlignment = VerticalAlignment.Center}
            ' Indexer assignment means a repeated value in FpthValues replaces the earlier entry.
            ' Both checkboxes still appear in the row, but only the last one affects the estimate.
            ProfileCheckBoxes(fpth) = cb
            fpthRow.Children.Add(cb)
        Next
        recipeStack.Children.Add(fpthRow)

        ' T-pole toggle ─
        Dim tpoleRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        tpoleRow.Children.Add(New TextBlock() With {
            .Text = "T-pole profiles:", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center, .Width = 110})
        ' Off by default, so the first estimate covers only the base grid.
        Dim TPoleCheckBox As New CheckBox() With {
            .Content = "Include T-pole sweep (10 ShaftOD ratios: 0.50-0.95)",
            .IsChecked = False, .FontSize = 11,
            .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        tpoleRow.Children.Add(TPoleCheckBox)
        tpoleRow.Children.Add(New TextBlock() With {
            .Text = "(14,580 additional profiles)", .FontSize = 10,
            .Foreground = System.Windows.Media.Brushes.Gray, .VerticalAlignment = VerticalAlignment.Center})
        recipeStack.Children.Add(tpoleRow)

        ' Estimate display ──
        Dim estimateRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 0)}
        estimateRow.Children.Add(New TextBlock() With {
            .Text = "Estimated time:", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center, .Width = 110})
        Dim ProfileCountText As New TextBlock() With {
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H92, &H40, &HE))}
        estimateRow.Children.Add(ProfileCountText)
        recipeStack.Children.Add(estimateRow)

        ' Update estimate whenever selections change ──
        Dim RefreshAction As Action = Sub()
                                          ' Comparing IsChecked to True keeps only boxes whose
                                          ' nullable value is True; False and Nothing both drop
                                          ' out.
                                          Dim selectedFpths = ProfileCheckBoxes.Where(Function(kv) kv.Value.IsChecked = True).Select(Function(kv) kv.Key).ToList()
                                          Dim satCount As Integer = 0
                                          ' In an If test, VB treats a Nothing from the nullable
                                          ' IsChecked as False, so only a checked box adds to
                                          ' satCount (0 to 3).
                                          If sat80.IsChecked Then satCount += 1
                                          If sat100.IsChecked Then satCount += 1
                                          If sat120.IsChecked Then satCount += 1
                                          ' The T-pole flag is passed as the nullable IsChecked
                                          ' value exactly as it is, not converted first.
                                          Dim n = ZenbeDor.Calculations.FEMM.FringeProfileBuilder.EstimateProfileCount(selectedFpths, satCount, TPoleCheckBox.IsChecked)
                                          ' Uses the same 13 seconds per profile as the
                                          ' description. Example: 1,458 profiles × 13 = 18,954 s,
                                          ' which falls in the hours branch as 5.3 hours.
                                          Dim totalSec As Double = n * 13.0
                                          Dim estStr As String
                                          ' Picks the unit by size. Under 60 s shows seconds, for
                                          ' example 4 profiles = 52 s. Under 3,600 s shows
                                          ' minutes, for example 100 profiles = 1,300 s ≈ 21.7
                                          ' minutes. Anything larger shows hours.
                                          If totalSec < 60 Then
                                              estStr = $"{n:N0} profiles ≈ {totalSec:N0} seconds (<1 min)"
                                          ElseIf totalSec < 3600 Then
                                              estStr = $"{n:N0} profiles ≈ {totalSec / 60:N1} minutes"
                                          Else
                                              estStr = $"{n:N0} profiles ≈ {totalSec / 3600:N1} hours"
                                          End If
                                          ProfileCountText.Text = estStr
                                      End Sub
        ' Runs once before any handler is attached, so the estimate line has text when the page
        ' first appears.
        RefreshAction()
        ' Both Checked and Unchecked are wired because a toggle either way changes the count. Each
        ' lambda captures the local checkboxes, so the estimate stays tied to this page's
        ' controls.
        For Each kv In ProfileCheckBoxes
            AddHandler kv.Value.Checked, Sub() RefreshAction()
            AddHandler kv.Value.Unchecked, Sub() RefreshAction()
        Next
        AddHandler sat80.Checked, Sub() RefreshAction()
        AddHandler sat80.Unchecked, Sub() RefreshAction()
        AddHandler sat100.Checked, Sub() RefreshAction()
        AddHandler sat100.Unchecked, Sub() RefreshAction()
        AddHandler sat120.Checked, Sub() RefreshAction()
        AddHandler sat120.Unchecked, Sub() RefreshAction()
        AddHandler TPoleCheckBox.Checked, Sub() RefreshAction()
        AddHandler TPoleCheckBox.Unchecked, Sub() RefreshAction()

        ' The recipe box is added only after all its rows and handlers are set up.
        recipeBorder.Child = recipeStack
        panel.Children.Add(recipeBorder)

        ' ── Button row ──
        Dim buttonRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10)}
        ' Its click goes to CheckFringeGeometry, wired at the end of this function.
        Dim checkGeoBtn As New Button() With {
            .Content = "Check Geometry",
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(16, 6, 16, 6),
            .Margin = New Thickness(0, 0, 8, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B)), .Foreground = System.Windows.Media.Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = System.Windows.Input.Cursors.Hand}
        ' Its click goes to StartSweep, wired at the end of this function.
        Dim CalculateButton As New Button() With {
            .Content = "▶ Run Sweep",
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(16, 6, 16, 6),
            .Margin = New Thickness(0, 0, 8, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H22, &H8B, &H3C)), .Foreground = System.Windows.Media.Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = System.Windows.Input.Cursors.Hand}
        ' Starts disabled, so this function alone never makes cancelling available. Clicks go to
        ' CancelSweep once the button is enabled.
        Dim CancelSweepButton As New Button() With {
            .Content = "⏹ Cancel",
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(16, 6, 16, 6),
            .Margin = New Thickness(0, 0, 8, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&HB4, &H28, &H28)), .Foreground = System.Windows.Media.Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = System.Windows.Input.Cursors.Hand,
            .IsEnabled = False}
        ' BrowseButton is the delete-all button; its click goes to DeleteAllProfilesClick.
        Dim BrowseButton As New Button() With {
            .Content = "🗑 Delete All Profiles",
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(16, 6, 16, 6),
            .Margin = New Thickness(0, 0, 8, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF)), .Foreground = System.Windows.Media.Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = System.Windows.Input.Cursors.Hand}
        buttonRow.Children.Add(checkGeoBtn)
        buttonRow.Children.Add(CalculateButton)
        buttonRow.Children.Add(CancelSweepButton)
        buttonRow.Children.Add(BrowseButton)
        panel.Children.Add(buttonRow)

        ' ── Progress + log panel ──
        Dim progressBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(&HF8, &HF9, &HFA)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HDE, &HE2, &HE6)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(4),
            .Padding = New Thickness(12, 8, 12, 8),
            .Margin = New Thickness(0, 0, 0, 0)}
        Dim progressStack As New StackPanel()

        ' Status text
        Dim InfoText As New TextBlock() With {
            .Text = "Ready.", .FontSize = 11, .Margin = New Thickness(0, 0, 0, 6),
            .FontFamily = New FontFamily("Consolas")}
        progressStack.Children.Add(InfoText)

        ' Progress bar
        Dim ProfileProgressBar As New ProgressBar() With {
            .Height = 18, .Minimum = 0, .Maximum = 100, .Value = 0,
            .Margin = New Thickness(0, 0, 0, 6)}
        progressStack.Children.Add(ProfileProgressBar)

        ' ETA / rate text
        Dim HintText As New TextBlock() With {
            .FontSize = 11, .Margin = New Thickness(0, 0, 0, 4),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B))}
        progressStack.Children.Add(HintText)

        ' Database status text
        Dim DbStatusText As New TextBlock() With {
            .FontSize = 11, .FontWeight = FontWeights.SemiBold}
        progressStack.Children.Add(DbStatusText)

        progressBorder.Child = progressStack
        panel.Children.Add(progressBorder)

        ' Binds RefreshProfileCount as an Action and calls it once while the page is built.
        Dim fringe As New FringeControlHandlers(Nothing) With {.Owner = Me, .ProfileCheckBoxes = ProfileCheckBoxes,
            .Sat80CheckBox = sat80, .Sat100CheckBox = sat100, .Sat120CheckBox = sat120, .TPoleCheckBox = TPoleCheckBox,
            .ProfileCountText = ProfileCountText, .RefreshAction = RefreshAction, .DbStatusText = DbStatusText,
            .ProfileProgressBar = ProfileProgressBar, .ModeComboBox = ModeComboBox, .CalculateButton = CalculateButton,
            .CancelSweepButton = CancelSweepButton, .BrowseButton = BrowseButton, .InfoText = InfoText, .HintText = HintText}
        Dim ClearAction As Action = AddressOf fringe.RefreshProfileCount
        fringe.ClearAction = ClearAction
        ClearAction()

        ' ── Button click handlers ──
        AddHandler CalculateButton.Click, AddressOf fringe.StartSweep
        AddHandler CancelSweepButton.Click, AddressOf fringe.CancelSweep
        AddHandler BrowseButton.Click, AddressOf fringe.DeleteAllProfilesClick
        AddHandler checkGeoBtn.Click, AddressOf fringe.CheckFringeGeometry

        ' The page returned is the ScrollViewer wrapping everything, so callers place one element
        ' that scrolls on its own.
        scrollViewer.Content = panel
        Return scrollViewer
    End Function

End Class
