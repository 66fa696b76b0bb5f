Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds the L(x,F,I) sweep page as a tree of WPF controls and hands every input, button,
    ''' status label and the results grid to one ClickHandlers object, which holds the page's state
    ''' between clicks. The two material lists must already be filled before the page is built,
    ''' because the steel and magnet dropdowns are loaded from them. Control flows only through the
    ''' six button Click events wired at the end of the builder. The handler object is reachable
    ''' only through those delegates, so it lives as long as the buttons do. Results go to
    ''' ResultRows and CommentLines, which start empty.
    ''' </summary>

    ' ============================================================================
    '  L(x, F, I) sweep page.
    '
    '  Runs a single-case L(x,F,I) campaign on the geometry and topology of the
    '  live Initial Design (Standard / T-Pole / C-Yoke from the Motor Geometry
    '  dropdown), with optional L(i) probe and shorting-structure matrix runs.
    ' ============================================================================

    Private Function CreateLxFISweepPage(designData As DesignTabData) As UIElement
        ' The constructor gets Nothing, and the owner window and design data are set afterwards,
        ' so handler code that runs before these two assignments would see neither.
        Dim handlers As New ClickHandlers(Nothing)
        handlers.Owner = Me
        handlers.DesignData = designData

        ' With horizontal scrolling disabled, the content is measured at the viewport width, so
        ' the long wrapping description below actually wraps instead of running off as one line.
        Dim scrollViewer As New ScrollViewer With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        scrollViewer.Margin = New Thickness(10)

        Dim mainStack As New StackPanel()

        mainStack.Children.Add(New TextBlock With {
            .Text = "L(x,F,I) Sweep — Inductance Campaign Runner",
            .FontSize = 16, .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Segoe UI"),
            .Margin = New Thickness(0, 0, 0, 6)})
        ' This text is static, so a change in the run behaviour is not reflected here unless it is
        ' edited by hand.
        mainStack.Children.Add(New TextBlock With {
            .Text = "Runs one L(x,F,I) case on the CURRENT Initial Design geometry and topology (Standard / T-Pole / C-Yoke from the Motor Geometry dropdown). Per point: coil translated to x, harmonic solve at F with test current I; f = 0 rows are magnetostatic (L = lambda/I). PM OFF replaces magnetisation with a linear mu_rec conductive magnet body. Shorting structures come from the Inductance Control panel when enabled below. Steel / magnet / shorting conductivities are read from the database and echoed in the export.",
            .FontSize = 11, .TextWrapping = TextWrapping.Wrap,
            .Foreground = New SolidColorBrush(Color.FromRgb(100, 116, 139)),
            .Margin = New Thickness(0, 0, 0, 12)})

        ' ---- Fields panel ----
        Dim fieldsBorder As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(255, 247, 237)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(12, 10, 12, 10),
            .Margin = New Thickness(0, 0, 0, 10)}
        Dim fieldsStack As New StackPanel With {.Orientation = Orientation.Vertical}

        ' Materials and excitation
        fieldsStack.Children.Add(CreateLeSectionHeader("Materials and excitation"))
        Dim matExRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        ' The handler field named MaterialCombo holds the steel choice for this page.
        handlers.MaterialCombo = New ComboBox With {.FontSize = 11, .Width = 150, .Margin = New Thickness(0, 0, 12, 0)}
        For Each st In _steelMaterials
            handlers.MaterialCombo.Items.Add(st)
        Next
        ' The item match is an exact string comparison. For example, if the steel list has "1010
        ' Steel" but no "1006 Steel", the first list entry is selected; an empty list leaves
        ' SelectedItem as Nothing.
        If handlers.MaterialCombo.Items.Contains("1006 Steel") Then
            handlers.MaterialCombo.SelectedItem = "1006 Steel"
        ElseIf handlers.MaterialCombo.Items.Count > 0 Then
            handlers.MaterialCombo.SelectedIndex = 0
        End If

        ' CircuitCombo holds the magnet choice, and its default follows the same fallback as the
        ' steel combo, with "C1" preferred.
        handlers.CircuitCombo = New ComboBox With {.FontSize = 11, .Width = 150, .Margin = New Thickness(0, 0, 12, 0)}
        For Each mg In _magnetMaterials
            handlers.CircuitCombo.Items.Add(mg)
        Next
        If handlers.CircuitCombo.Items.Contains("C1") Then
            handlers.CircuitCombo.SelectedItem = "C1"
        ElseIf handlers.CircuitCombo.Items.Count > 0 Then
            handlers.CircuitCombo.SelectedIndex = 0
        End If

        ' Both combos are also registered by fixed key in the design's Controls collection, so
        ' code that holds designData, not the handlers, can read the current material picks.
        handlers.DesignData.Controls("LxFI_Steel") = handlers.MaterialCombo
        handlers.DesignData.Controls("LxFI_Magnet") = handlers.CircuitCombo

        ' AutoRangeCheck carries the PM bias switch; it is off by default, which per its tooltip
        ' gives a linear, non-magnetised magnet body.
        handlers.AutoRangeCheck = New CheckBox With {
            .Content = "PM bias ON", .FontSize = 11, .IsChecked = False,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 16, 0),
            .ToolTip = "Unchecked (first cut): magnet emitted with Hc = 0 — linear mu_rec conductive body."}

        ' ShowDetailsCheck carries the include-shorting-structures switch and defaults to on.
        handlers.ShowDetailsCheck = New CheckBox With {
            .Content = "Include shorting structures (from Initial Design)", .FontSize = 11, .IsChecked = True,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 0, 0),
            .ToolTip = "Copper Cap / Magnet ID Ring / T-Pole Ring per the Inductance Control panel, topology grey-out respected."}

        matExRow.Children.Add(CreateLeFieldLabel("Steel:"))
        matExRow.Children.Add(handlers.MaterialCombo)
        matExRow.Children.Add(CreateLeFieldLabel("Magnet:"))
        matExRow.Children.Add(handlers.CircuitCombo)
        matExRow.Children.Add(handlers.AutoRangeCheck)
        matExRow.Children.Add(handlers.ShowDetailsCheck)
        fieldsStack.Children.Add(matExRow)

        ' Sweep axes
        fieldsStack.Children.Add(CreateLeSectionHeader("Sweep axes"))
        Dim sweepRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 4)}
        ' CoilTurnsBox, WireDiameterBox and LengthBox hold x_min, x_max and the point count. The
        ' defaults span 16 mm with 17 points, so evenly spaced points land on whole millimetres
        ' from -8 to 8, with 0 in the middle.
        handlers.CoilTurnsBox = CreateLeNumBox("-8.0", 50)
        handlers.WireDiameterBox = CreateLeNumBox("8.0", 50)
        handlers.LengthBox = CreateLeNumBox("17", 40)
        sweepRow.Children.Add(CreateLeFieldLabel("x_min (mm):")) : sweepRow.Children.Add(handlers.CoilTurnsBox)
        sweepRow.Children.Add(CreateLeFieldLabel("x_max (mm):")) : sweepRow.Children.Add(handlers.WireDiameterBox)
        sweepRow.Children.Add(CreateLeFieldLabel("n points:")) : sweepRow.Children.Add(handlers.LengthBox)
        fieldsStack.Children.Add(sweepRow)

        Dim fiRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        ' WidthBox holds the frequency list and HeightBox the current list, both as raw
        ' comma-separated text; nothing here parses or checks them.
        handlers.WidthBox = New TextBox With {.Text = "0, 100, 1000, 10000", .Width = 220,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0), .Padding = New Thickness(4, 2, 4, 2),
            .ToolTip = "Comma-separated frequencies in Hz. 0 = magnetostatic point."}
        handlers.HeightBox = New TextBox With {.Text = "1", .Width = COMBO_WIDTH,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 0, 0), .Padding = New Thickness(4, 2, 4, 2),
            .ToolTip = "Comma-separated test currents in A (harmonic magnitude)."}
        fiRow.Children.Add(CreateLeFieldLabel("F list (Hz):")) : fiRow.Children.Add(handlers.WidthBox)
        fiRow.Children.Add(CreateLeFieldLabel("I list (A):")) : fiRow.Children.Add(handlers.HeightBox)
        fieldsStack.Children.Add(fiRow)

        ' L(i) probe — nonlinear DC bias + incremental probe
        fieldsStack.Children.Add(CreateLeSectionHeader("L(i) probe — nonlinear DC bias + incremental probe (PM always ON)"))
        Dim liProbeRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        ' StartFreqBox holds the signed ampere-turn bias list. The tooltip says these values are
        ' divided by the design's turns, so with 100 turns the default -800 would become -8 A.
        handlers.StartFreqBox = New TextBox With {.Text = "-800, -400, -200, 0, 200, 400, 800", .Width = 230,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0), .Padding = New Thickness(4, 2, 4, 2),
            .ToolTip = "Comma-separated DC bias levels in AMPERE-TURNS (N·i). Converted to coil amps via the design's turns. Negative = opposing polarity."}
        ' StopFreqBox holds the probe frequencies; its tooltip requires every entry to be above
        ' zero.
        handlers.StopFreqBox = New TextBox With {.Text = "1, 1000", .Width = 90,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0), .Padding = New Thickness(4, 2, 4, 2),
            .ToolTip = "Probe frequencies in Hz, all > 0 (this FEMM build has no DC-incremental mode). Static L(i) is computed automatically as FD of the DC pass and shown as f = 0 rows."}
        ' StepBox holds the probe amplitude; changing it and re-running is the tooltip's own
        ' invariance check on L.
        handlers.StepBox = New TextBox With {.Text = "0.25", .Width = 50,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Padding = New Thickness(4, 2, 4, 2),
            .ToolTip = "Probe amplitude in A. L must NOT depend on this (probe solve is linearised) — change it and re-run to confirm invariance."}
        liProbeRow.Children.Add(CreateLeFieldLabel("NI bias list (A·t):")) : liProbeRow.Children.Add(handlers.StartFreqBox)
        liProbeRow.Children.Add(CreateLeFieldLabel("Probe F (Hz):")) : liProbeRow.Children.Add(handlers.StopFreqBox)
        liProbeRow.Children.Add(CreateLeFieldLabel("Probe I (A):")) : liProbeRow.Children.Add(handlers.StepBox)
        fieldsStack.Children.Add(liProbeRow)

        ' Matrix (optional)
        fieldsStack.Children.Add(CreateLeSectionHeader("Matrix (optional)"))
        Dim modeRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 4)}
        ' UnitCombo picks the matrix mode. Index 0 is a single case and indexes 1 to 3 are the
        ' cap, magnet-ring and T-Pole-ring matrices, so the item order here must stay in step with
        ' any code that reads the index.
        handlers.UnitCombo = New ComboBox With {.FontSize = 11, .Width = 190, .Margin = New Thickness(0, 0, 12, 0)}
        handlers.UnitCombo.Items.Add("Single case")
        handlers.UnitCombo.Items.Add("Copper cap (Thk × Hgt)")
        handlers.UnitCombo.Items.Add("Magnet ID ring (Mat × Thk)")
        handlers.UnitCombo.Items.Add("T-Pole ring (Material)")
        handlers.UnitCombo.SelectedIndex = 0
        ' SaveResultsCheck carries the option to add a no-shorting baseline case to a matrix run.
        handlers.SaveResultsCheck = New CheckBox With {.Content = "Include no-shorting baseline case", .FontSize = 11, .IsChecked = True, .VerticalAlignment = VerticalAlignment.Center}
        modeRow.Children.Add(CreateLeFieldLabel("Mode:"))
        modeRow.Children.Add(handlers.UnitCombo)
        modeRow.Children.Add(handlers.SaveResultsCheck)
        fieldsStack.Children.Add(modeRow)

        Dim capMatrixRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 4)}
        ' GapBox holds the cap thickness list and OffsetBox the cap height list. With the
        ' defaults, 4 thicknesses times 3 heights form a 12-case grid.
        handlers.GapBox = New TextBox With {.Text = "0.5, 1, 1.5, 2", .Width = 130,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0), .Padding = New Thickness(4, 2, 4, 2)}
        handlers.OffsetBox = New TextBox With {.Text = "4, 8, 12", .Width = 110,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 0, 0), .Padding = New Thickness(4, 2, 4, 2)}
        capMatrixRow.Children.Add(CreateLeFieldLabel("Cap Thk list (mm):")) : capMatrixRow.Children.Add(handlers.GapBox)
        capMatrixRow.Children.Add(CreateLeFieldLabel("Cap Hgt list (mm):")) : capMatrixRow.Children.Add(handlers.OffsetBox)
        fieldsStack.Children.Add(capMatrixRow)

        Dim magMatrixRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 2)}
        ' UseSymmetryCheck and ShowMeshCheck are the Cu and Al ring-material toggles, and
        ' MaterialMuBox holds the ring thickness list. With both metals and three thicknesses,
        ' that gives 6 magnet-ring combinations.
        handlers.UseSymmetryCheck = New CheckBox With {.Content = "Cu", .FontSize = 11, .IsChecked = True, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0)}
        handlers.ShowMeshCheck = New CheckBox With {.Content = "Al", .FontSize = 11, .IsChecked = True, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)}
        handlers.MaterialMuBox = New TextBox With {.Text = "0.5, 1, 1.5", .Width = 110,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Padding = New Thickness(4, 2, 4, 2)}
        magMatrixRow.Children.Add(CreateLeFieldLabel("Ring materials:")) : magMatrixRow.Children.Add(handlers.UseSymmetryCheck) : magMatrixRow.Children.Add(handlers.ShowMeshCheck)
        magMatrixRow.Children.Add(CreateLeFieldLabel("Ring Thk list (mm):")) : magMatrixRow.Children.Add(handlers.MaterialMuBox)
        fieldsStack.Children.Add(magMatrixRow)

        fieldsBorder.Child = fieldsStack
        mainStack.Children.Add(fieldsBorder)

        ' ---- Run row ----
        Dim runRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        ' The button fields do not match their captions: CancelButton shows "Check Geometry",
        ' GeometryCheckButton shows "Run L(x,F,I)", ExportCsvButton shows "Verify L(i) Probe",
        ' BrowseButton shows "Cancel" and ClearButton shows "Export CSV". The wiring below follows
        ' the captions.
        handlers.CancelButton = New Button With {.Content = "Check Geometry", .FontSize = 11, .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 8, 0)}
        handlers.GeometryCheckButton = New Button With {.Content = "Run L(x,F,I)", .FontSize = 11, .FontWeight = FontWeights.SemiBold, .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(0, 0, 8, 0)}
        handlers.ExportCsvButton = New Button With {
            .Content = "Verify L(i) Probe", .FontSize = 11,
            .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 8, 0),
            .ToolTip = "Nonlinear-DC-bias + incremental-probe recipe on the CURRENT design. PM always ON. Standard / T-Pole / C-Yoke. Results auto-save to Diagnostic Files."}
        handlers.RunButton = New Button With {
            .Content = "Run L(i) Campaign", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 8, 0),
            .ToolTip = "Overnight L(i) campaign: canon (current design) + 2 contrasting variants (pole for Standard/T-Pole; wall/floor return path for C-Yoke), signed NI grid to ±8000 A·t, 6 probe frequencies, PM always ON, no shorting. Streams one CSV per case + an index to Diagnostic Files."}
        ' The Cancel and Export CSV buttons start disabled, and nothing in this builder enables
        ' them, so any run code must turn them on.
        handlers.BrowseButton = New Button With {.Content = "Cancel", .FontSize = 11, .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 8, 0), .IsEnabled = False, .ToolTip = "Kills the FEMM sweep process. Points already solved are kept and shown."}
        handlers.ClearButton = New Button With {.Content = "Export CSV", .FontSize = 11, .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 12, 0), .IsEnabled = False}
        ' StatusLabel starts at "Idle" and is the only text feedback on this page during runs.
        handlers.StatusLabel = New TextBlock With {.Text = "Idle", .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center, .Foreground = New SolidColorBrush(Color.FromRgb(100, 116, 139))}
        runRow.Children.Add(handlers.CancelButton)
        runRow.Children.Add(handlers.GeometryCheckButton)
        runRow.Children.Add(handlers.ExportCsvButton)
        runRow.Children.Add(handlers.RunButton)
        runRow.Children.Add(handlers.BrowseButton)
        runRow.Children.Add(handlers.ClearButton)
        runRow.Children.Add(handlers.StatusLabel)
        mainStack.Children.Add(runRow)

        ' ---- DataGrid ----
        handlers.ResultGrid = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .FontSize = 11, .MaxHeight = 420, .Margin = New Thickness(0, 0, 0, 8), .HeadersVisibility = DataGridHeadersVisibility.Column}
        ' The columns bind by property name to the row objects, so renaming a property on LxFIRow
        ' leaves its column silently blank. ItemsSource is not set here.
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "Case", .Binding = New Binding("CaseTag"), .Width = 110})
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "x (mm)", .Binding = New Binding("X_mm") With {.StringFormat = "F2"}, .Width = 80})
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "F (Hz)", .Binding = New Binding("F_Hz") With {.StringFormat = "F1"}, .Width = 80})
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "I (A)", .Binding = New Binding("I_A") With {.StringFormat = "F3"}, .Width = 70})
        ' The F5 format rounds for display only. For example, L = 0.1234567 mH shows as 0.12346,
        ' while the underlying value stays unrounded.
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "L (mH)", .Binding = New Binding("L_mH") With {.StringFormat = "F5"}, .Width = 100})
        handlers.ResultGrid.Columns.Add(New DataGridTextColumn With {.Header = "R_L (ohm)", .Binding = New Binding("R_ohm") With {.StringFormat = "F5"}, .Width = 100})
        mainStack.Children.Add(handlers.ResultGrid)

        ' Both collections start empty on every build of the page, so results from an earlier page
        ' instance are not carried over.
        handlers.CommentLines = New List(Of String)()
        handlers.ResultRows = New List(Of LxFIRow)()

        ' Every handler field is filled before any Click is wired, so each handler can read all
        ' page controls from its own fields.
        AddHandler handlers.CancelButton.Click, AddressOf handlers.OnGeometryCheckClicked
        AddHandler handlers.BrowseButton.Click, AddressOf handlers.OnCancelGeometryCheckClicked
        AddHandler handlers.RunButton.Click, AddressOf handlers.RunLiCampaignClick
        AddHandler handlers.ExportCsvButton.Click, AddressOf handlers.RunLiProbeVerifyClick
        ' The main sweep is triggered by GeometryCheckButton, which carries the "Run L(x,F,I)"
        ' caption.
        AddHandler handlers.GeometryCheckButton.Click, AddressOf handlers.RunLxFISweepClick
        AddHandler handlers.ClearButton.Click, AddressOf handlers.OnExportResultsClicked

        scrollViewer.Content = mainStack
        ' The caller owns placement of the returned ScrollViewer; the handlers object is kept
        ' alive only through the button event subscriptions made above.
        Return scrollViewer
    End Function

End Class
