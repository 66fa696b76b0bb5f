Option Strict On
Imports System.Diagnostics.Process
Imports System.Net.Http
Imports System.Printing
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading
Imports LicenceClient
Imports FenneLio.Data
Imports FenneLio.Data.Excel
Imports FenneLio.Data.Geometry
Imports FenneLio.Data.PhoenixGeometry
Imports ZenbeDor.PhysicsTopLevel
Imports WpfTabControl = System.Windows.Controls.TabControl

Partial Public Class MainWindow
    Inherits Window

    Private Function CreateLeFemmSweepPage(ByVal designData As DesignTabData) As UIElement
        ' Builds the calibration-matrix sweep page for one design tab and returns its root
        ' element. Every input, label, radio, status line, progress bar and results panel that
        ' a handler must read or update later is stored on designData, so the click and change
        ' handlers wired below reach this page's state only through that object, never through
        ' locals of this method.
        Dim root = New ScrollViewer() With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        Dim sweepEvents As New SweepEventHandlers(Nothing) With {.Owner = Me, .Tab = designData}
        ' Horizontal scrolling is disabled, so the content is measured at the viewer's width
        ' and the wrapping description text wraps instead of stretching; only vertical
        ' scrolling is offered.
        root.Margin = New Thickness(10)
        ' All sections stack top to bottom in mainPanel, which becomes the viewer's only child
        ' at the end.
        Dim mainPanel As New StackPanel()

        mainPanel.Children.Add(New TextBlock() With {
.Text = "Motor Le(x) FEMM Sweep — Calibration Matrix",
.FontSize = 16,
.FontWeight = FontWeights.Bold,
.FontFamily = New FontFamily("Segoe UI"),
.Margin = New Thickness(0, 0, 0, 6)
})
        mainPanel.Children.Add(New TextBlock() With {
.Text = "Sweeps motor geometry over a matrix of axes.  At each case, runs an x-position sub-sweep with PM bias ON (differential Le extraction — 2 nonlinear solves per x point).  Currently the FEMM call is stubbed with the analytical Le; orchestration, matrix, and CSV export are live.  FEMM Lua hookup is the next session.",
.FontSize = 11,
.TextWrapping = TextWrapping.Wrap,
.Foreground = New SolidColorBrush(Color.FromRgb(100, 116, 139)),
.Margin = New Thickness(0, 0, 0, 12)
})

        ' -------- Outer sweep axes (per-case x sub-sweep) --------
        Dim xSweepSection As New Border() With {
.Background = New SolidColorBrush(Color.FromRgb(255, 247, 237)),   ' amber tint
.BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
.BorderThickness = New Thickness(1),
.CornerRadius = New CornerRadius(6),
.Padding = New Thickness(12, 10, 12, 10),
.Margin = New Thickness(0, 0, 0, 10)
}
        ' Every sweep control goes into this one panel, which becomes the amber Border's
        ' single child near the end, so a new row must be added to xSweepPanel to appear
        ' inside the tinted section.
        Dim xSweepPanel As New StackPanel() With {.Orientation = Orientation.Vertical}
        xSweepPanel.Children.Add(CreateLeSectionHeader("Per-case x sweep"))

        ' One horizontal row of label and box pairs; CreateLeFieldLabel supplies the captions
        ' and CreateLeNumBox supplies boxes holding default text at the given pixel width.
        Dim xSweepGrid As New StackPanel() With {.Orientation = Orientation.Horizontal}
        xSweepGrid.Margin = New Thickness(0, 0, 0, 8)
        ' These five boxes only carry default text; nothing here parses or range-checks them,
        ' so whatever reads them at run time sees the raw strings. With the defaults, -8 to 8
        ' mm in 17 points gives 1 mm steps if both ends are sampled.
        designData.LeSweepXMinBox = CreateLeNumBox("-8.0", 50)
        designData.LeSweepXMaxBox = CreateLeNumBox("8.0", 50)
        designData.LeSweepXPointsBox = CreateLeNumBox("17", 40)
        designData.LeSweepTestCurrBox = CreateLeNumBox("0.01", 50)
        ' The magnetostatic radio's tooltip tells the user this frequency is ignored by that
        ' method; nothing in this method ties the box to either radio.
        designData.LeSweepFreqBox = CreateLeNumBox("100", 50)
        xSweepGrid.Children.Add(CreateLeFieldLabel("x_min (mm):"))
        xSweepGrid.Children.Add(designData.LeSweepXMinBox)
        xSweepGrid.Children.Add(CreateLeFieldLabel("x_max (mm):"))
        xSweepGrid.Children.Add(designData.LeSweepXMaxBox)
        xSweepGrid.Children.Add(CreateLeFieldLabel("n points:"))
        xSweepGrid.Children.Add(designData.LeSweepXPointsBox)
        xSweepGrid.Children.Add(CreateLeFieldLabel("Test I (A):"))
        xSweepGrid.Children.Add(designData.LeSweepTestCurrBox)
        xSweepGrid.Children.Add(CreateLeFieldLabel("AC Freq (Hz):"))
        xSweepGrid.Children.Add(designData.LeSweepFreqBox)
        xSweepPanel.Children.Add(xSweepGrid)

        ' Method-selection radios (MagnetoStatic diff vs AC).
        Dim methodRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        methodRow.Margin = New Thickness(0, 0, 0, 8)
        methodRow.Children.Add(New TextBlock() With {
.Text = "Sweep method:",
.FontSize = 11,
.FontWeight = FontWeights.SemiBold,
.VerticalAlignment = VerticalAlignment.Center,
.Margin = New Thickness(0, 0, 12, 0)
})
        ' Both radios share the GroupName "LeSweepMethod", so checking one unchecks the other.
        ' The magnetostatic radio starts checked, so LeSweepMethodMagRadio.IsChecked is True
        ' and the AC radio's is False until the user picks.
        designData.LeSweepMethodMagRadio = New RadioButton() With {
.Content = "Magnetostatic differential (2 solves/pt, DC limit)",
.GroupName = "LeSweepMethod",
.IsChecked = True,
.FontSize = 11,
.Margin = New Thickness(0, 0, 18, 0),
.VerticalAlignment = VerticalAlignment.Center,
.ToolTip = "Two magnetostatic solves per position (I=I_test and I=2·I_test). Δλ/I_test = Le. Frequency input ignored. Uses full nonlinear solver; saturation captured exactly at the PM operating point."
}
        designData.LeSweepMethodAcRadio = New RadioButton() With {
.Content = "AC nonlinear time-harmonic (1 solve/pt, freq-aware)",
.GroupName = "LeSweepMethod",
.IsChecked = False,
.FontSize = 11,
.VerticalAlignment = VerticalAlignment.Center,
.ToolTip = "Single AC solve per position at AC Freq. Le = |λ|/|I|. Effective-μ approximation for saturation. Required for future Le(f) work when iron conductivity is enabled."
}
        methodRow.Children.Add(designData.LeSweepMethodMagRadio)
        methodRow.Children.Add(designData.LeSweepMethodAcRadio)
        ' Neither the x-sweep boxes nor the method radios are wired to the case-count recompute,
        ' so editing n points or switching method leaves the Cases and Estimated labels
        ' unchanged until one of the wired controls below changes.
        xSweepPanel.Children.Add(methodRow)

        ' -------- General toggle list (outer-matrix axes) --------
        xSweepPanel.Children.Add(CreateLeSectionHeader("Outer matrix — geometry axes"))
        ' The hint says unchecked axes keep the Initial Design value; this method only builds
        ' each checkbox, and that holding behaviour belongs to the code that later reads
        ' EnableChk.
        xSweepPanel.Children.Add(New TextBlock() With {
.Text = "Check an axis to include it in the sweep matrix.  Unchecked axes hold at the current Initial Design value.",
.FontSize = 10,
.Foreground = New SolidColorBrush(Color.FromRgb(120, 53, 15)),
.Margin = New Thickness(0, 0, 0, 6)
})

        ' Header row
        Dim axisGrid As New Grid()
        ' Seven fixed-width columns: checkbox, axis label, Min, Max, Levels, baseline text and
        ' a COMBO_WIDTH column. The header row and the axis loop fill only columns 0 to 5, so
        ' the last column stays empty.
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(28)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(110)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(70)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(70)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(50)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(60)})
        axisGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(COMBO_WIDTH)})

        ' The checkbox column gets an empty header so it has no caption but still holds a cell
        ' in row 0.
        Dim hdrChk = New TextBlock() With {.Text = "", .FontSize = 10}
        Dim hdrName = New TextBlock() With {.Text = "Axis", .FontSize = 10, .FontWeight = FontWeights.SemiBold}
        Dim hdrMin = New TextBlock() With {.Text = "Min", .FontSize = 10, .FontWeight = FontWeights.SemiBold}
        Dim hdrMax = New TextBlock() With {.Text = "Max", .FontSize = 10, .FontWeight = FontWeights.SemiBold}
        Dim hdrLvl = New TextBlock() With {.Text = "Levels", .FontSize = 10, .FontWeight = FontWeights.SemiBold}
        Dim hdrBase = New TextBlock() With {.Text = "Baseline", .FontSize = 10, .FontWeight = FontWeights.SemiBold}
        ' Row 0 is the header row. The loop below adds one Auto-height row per axis before
        ' placing that axis's controls. In WPF a child whose row index is past the last
        ' RowDefinition is drawn in the last existing row, so skipping the row add would pile
        ' every axis onto one line.
        axisGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Grid.SetRow(hdrChk, 0) : Grid.SetColumn(hdrChk, 0)
        axisGrid.Children.Add(hdrChk)
        Grid.SetRow(hdrName, 0) : Grid.SetColumn(hdrName, 1)
        axisGrid.Children.Add(hdrName)
        Grid.SetRow(hdrMin, 0) : Grid.SetColumn(hdrMin, 2)
        axisGrid.Children.Add(hdrMin)
        Grid.SetRow(hdrMax, 0) : Grid.SetColumn(hdrMax, 3)
        axisGrid.Children.Add(hdrMax)
        Grid.SetRow(hdrLvl, 0) : Grid.SetColumn(hdrLvl, 4)
        axisGrid.Children.Add(hdrLvl)
        Grid.SetRow(hdrBase, 0) : Grid.SetColumn(hdrBase, 5)
        axisGrid.Children.Add(hdrBase)

        ' Axis definitions: AxisName, Display label, Units, default Min, default Max, default Levels, baseline getter
        Dim axisDefs = New List(Of (AxisName As String, DisplayLabel As String, Units As String,
                                    DefaultMin As String, DefaultMax As String, DefaultLvl As String,
                                    BaselineGetter As Func(Of DesignTabData, Double)))
        ' Each tuple gives the short axis key, the grid caption, units, default Min, Max and
        ' Levels text, and a function that reads the design's current value. For FPTH, Levels
        ' "3" over 4.0 to 14.0 would give 4, 9 and 14 mm if levels are spaced evenly with both
        ' ends included.
        axisDefs.Add((
"FPTH", "FPTH", "mm", "4.0", "14.0", "3",
Function(d) GetNumericValue(d, "FPTH")))
        axisDefs.Add((
"BPTH", "BPTH", "mm", "5.0", "20.0", "3",
Function(d) GetNumericValue(d, "BPTH")))
        axisDefs.Add((
"MGTH", "MGTH", "mm", "10.0", "30.0", "3",
Function(d) GetNumericValue(d, "MGTH")))
        axisDefs.Add((
"PPEX", "PPEX", "mm", "0.0", "8.0", "3",
Function(d) GetNumericValue(d, "PPEX")))
        axisDefs.Add((
"VHID", "VHID", "mm", "0.0", "20.0", "3",
Function(d) GetNumericValue(d, "VHID")))
        ' WindH is keyed and labelled differently from the design field it reads. Lookups in
        ' LeSweepAxisInputs use "WindH", while the getter asks GetNumericValue for
        ' "Winding_Height".
        axisDefs.Add((
"WindH", "Winding H.", "mm", "5.0", "14.0", "2",
Function(d) GetNumericValue(d, "Winding_Height")))
        ' VCThick is the only axis whose baseline comes from GetLeSweepVCThick rather than
        ' GetNumericValue.
        axisDefs.Add((
"VCThick", "VC thick.", "mm", "0.2", "0.6", "2",
Function(d) GetLeSweepVCThick(d)))
        axisDefs.Add((
"TPSD", "TPSD", "mm", "15.0", "35.0", "3",
Function(d) GetNumericValue(d, "TPSD")))

        ' Starts at 1 because row 0 holds the headers; it goes up by one per axis, so axis k
        ' (from 0) lands in row k+1.
        Dim axisRow = 1
        For Each a In axisDefs
            axisGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            ' Every axis starts unchecked, so a freshly built page has no outer geometry axis
            ' enabled.
            Dim chk = New CheckBox() With {.IsChecked = False, .VerticalAlignment = VerticalAlignment.Center}
            ' Units are appended in parentheses, so the WindH row reads "Winding H. (mm)".
            Dim lbl = New TextBlock() With {
    .Text = a.DisplayLabel & " (" & a.Units & ")",
    .FontSize = 11,
    .VerticalAlignment = VerticalAlignment.Center
}
            ' Min and Max boxes are 56 px wide and Levels is 36 px, matching the fixed column
            ' widths of 70, 70 and 50 set above.
            Dim minBox = CreateLeNumBox(a.DefaultMin, 56)
            Dim maxBox = CreateLeNumBox(a.DefaultMax, 56)
            Dim lvlBox = CreateLeNumBox(a.DefaultLvl, 36)
            ' The baseline column only ever shows the fixed text "(read at run)". No value is
            ' computed here; only the getter is kept on the LeAxisInput. The baseline
            ' therefore reflects the design as it stands whenever BaselineGetter is called,
            ' not when the page was built.
            Dim baseLbl = New TextBlock() With {
    .Text = "(read at run)",
    .FontSize = 10,
    .Foreground = Brushes.Gray,
    .VerticalAlignment = VerticalAlignment.Center,
    .Margin = New Thickness(6, 0, 0, 0)
}

            Grid.SetRow(chk, axisRow) : Grid.SetColumn(chk, 0)
            axisGrid.Children.Add(chk)
            Grid.SetRow(lbl, axisRow) : Grid.SetColumn(lbl, 1)
            axisGrid.Children.Add(lbl)
            Grid.SetRow(minBox, axisRow) : Grid.SetColumn(minBox, 2)
            axisGrid.Children.Add(minBox)
            Grid.SetRow(maxBox, axisRow) : Grid.SetColumn(maxBox, 3)
            axisGrid.Children.Add(maxBox)
            Grid.SetRow(lvlBox, axisRow) : Grid.SetColumn(lvlBox, 4)
            axisGrid.Children.Add(lvlBox)
            Grid.SetRow(baseLbl, axisRow) : Grid.SetColumn(baseLbl, 5)
            axisGrid.Children.Add(baseLbl)

            ' LeAxisInput bundles the live controls, not their contents, so a later reader
            ' gets whatever is in the checkbox and boxes at that moment.
            Dim axInput As New LeAxisInput() With {
    .AxisName = a.AxisName,
    .DisplayLabel = a.DisplayLabel,
    .Units = a.Units,
    .EnableChk = chk,
    .MinBox = minBox,
    .MaxBox = maxBox,
    .LevelsBox = lvlBox,
    .BaselineGetter = a.BaselineGetter
}
            ' The entry is stored under AxisName, so handlers must use the short key, such as
            ' "WindH" or "VCThick", not the display label or the design field name.
            designData.LeSweepAxisInputs(a.AxisName) = axInput

            ' Wire checkbox → case-count recompute
            AddHandler chk.Checked, AddressOf sweepEvents.OnTimeBudgetInputChanged
            ' Handlers are attached only after IsChecked and the box text were set at
            ' creation. Building the page therefore raises no Checked or TextChanged event,
            ' and the count and estimate labels keep their placeholders.
            AddHandler chk.Unchecked, AddressOf sweepEvents.OnTimeBudgetInputChanged
            ' Only Levels is wired, not Min or Max, so editing a range never triggers a
            ' recompute; only toggling an axis or changing its level count does.
            AddHandler lvlBox.TextChanged, AddressOf sweepEvents.OnTimeBudgetTextChanged

            axisRow += 1
        Next
        ' The finished grid is added once, after every axis row is in place.
        xSweepPanel.Children.Add(axisGrid)

        ' -------- Topology axis --------
        Dim topoRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        topoRow.Margin = New Thickness(0, 8, 0, 8)
        topoRow.Children.Add(CreateLeFieldLabel("Topology:"))
        ' Topology uses two independent checkboxes rather than radios, so both, either or
        ' neither can be on. The Matrix Freq Sweep tooltip counts topologies as a factor of
        ' the case matrix, so checking both would double the cases.
        designData.LeSweepTopologyStd = New CheckBox() With {
.Content = "Standard",
.IsChecked = True,
.FontSize = 11,
.Margin = New Thickness(0, 0, 12, 0),
.VerticalAlignment = VerticalAlignment.Center
}
        designData.LeSweepTopologyTPole = New CheckBox() With {
.Content = "T-Pole",
.IsChecked = False,
.FontSize = 11,
.Margin = New Thickness(0, 0, 12, 0),
.VerticalAlignment = VerticalAlignment.Center
}
        ' Both Checked and Unchecked are wired on each box because either transition changes
        ' the topology set; with only Checked wired, the count would go stale after an
        ' uncheck.
        AddHandler designData.LeSweepTopologyStd.Checked, AddressOf sweepEvents.OnTimeBudgetInputChanged
        AddHandler designData.LeSweepTopologyStd.Unchecked, AddressOf sweepEvents.OnTimeBudgetInputChanged
        AddHandler designData.LeSweepTopologyTPole.Checked, AddressOf sweepEvents.OnTimeBudgetInputChanged
        AddHandler designData.LeSweepTopologyTPole.Unchecked, AddressOf sweepEvents.OnTimeBudgetInputChanged
        topoRow.Children.Add(designData.LeSweepTopologyStd)
        topoRow.Children.Add(designData.LeSweepTopologyTPole)
        xSweepPanel.Children.Add(topoRow)

        ' -------- Steel / Magnet combos --------
        Dim matRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        matRow.Margin = New Thickness(0, 0, 0, 8)
        matRow.Children.Add(CreateLeFieldLabel("Steel:"))
        ' The combo holds the material objects themselves, so SelectedItem is a material, and
        ' the default search below matches on each item's ToString.
        designData.LeSweepSteelCombo = New ComboBox() With {.FontSize = 11, .Width = 150, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        ' If _steelMaterials is Nothing the combo stays empty with SelectedIndex -1, so
        ' anything reading the steel selection has to cope with none.
        If _steelMaterials IsNot Nothing Then
            For Each m In _steelMaterials
                designData.LeSweepSteelCombo.Items.Add(m)
            Next
            ' default to 1006 substring match (same convention as 4.5T tab)
            For i = 0 To designData.LeSweepSteelCombo.Items.Count - 1
                If designData.LeSweepSteelCombo.Items(i).ToString().Contains("1006") Then
                    designData.LeSweepSteelCombo.SelectedIndex = i
                    Exit For
                End If
            Next
            ' When nothing matched but the list has entries, the first entry is selected. A
            ' non-empty list therefore always leaves a selection, and -1 remains only when the
            ' list is empty.
            If designData.LeSweepSteelCombo.SelectedIndex < 0 AndAlso _steelMaterials.Count > 0 Then
                designData.LeSweepSteelCombo.SelectedIndex = 0
            End If
        End If
        matRow.Children.Add(designData.LeSweepSteelCombo)
        matRow.Children.Add(CreateLeFieldLabel("Magnet:"))
        designData.LeSweepMagnetCombo = New ComboBox() With {.FontSize = 11, .Width = 150, .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        If _magnetMaterials IsNot Nothing Then
            For Each m In _magnetMaterials
                designData.LeSweepMagnetCombo.Items.Add(m)
            Next
            ' Same search for magnets with two patterns. The first item whose text contains
            ' "C1" or "Ceramic" wins, and "C1" is a plain substring test that can hit any name
            ' containing those two characters.
            For i = 0 To designData.LeSweepMagnetCombo.Items.Count - 1
                If designData.LeSweepMagnetCombo.Items(i).ToString().Contains("C1") OrElse designData.LeSweepMagnetCombo.Items(i).ToString().Contains("Ceramic") Then
                    designData.LeSweepMagnetCombo.SelectedIndex = i
                    Exit For
                End If
            Next
            ' Same fallback to the first entry when neither pattern matched.
            If designData.LeSweepMagnetCombo.SelectedIndex < 0 AndAlso _magnetMaterials.Count > 0 Then
                designData.LeSweepMagnetCombo.SelectedIndex = 0
            End If
        End If
        matRow.Children.Add(designData.LeSweepMagnetCombo)
        xSweepPanel.Children.Add(matRow)

        ' -------- Time estimate numeric box + live counter --------
        Dim estRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        estRow.Margin = New Thickness(0, 0, 0, 8)
        estRow.Children.Add(CreateLeFieldLabel("Sec/nonlinear solve (estimate):"))
        ' Wired to recompute on every TextChanged, which fires per keystroke, so partial text
        ' such as "4." or an empty box reaches the case-count recompute while the user is still
        ' typing.
        designData.LeSweepSecPerSolveBx = CreateLeNumBox("4.0", 44)
        AddHandler designData.LeSweepSecPerSolveBx.TextChanged, AddressOf sweepEvents.OnTimeBudgetTextChanged
        estRow.Children.Add(designData.LeSweepSecPerSolveBx)
        estRow.Children.Add(New TextBlock() With {.Text = "  →  ", .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center})
        ' Both labels start with "—" placeholders. No wired control fires during construction,
        ' so the placeholders stay until the user touches an axis checkbox, a Levels box, a
        ' topology box or the seconds-per-solve box.
        designData.LeSweepCaseCountLbl = New TextBlock() With {
.Text = "Cases: —",
.FontSize = 11,
.FontWeight = FontWeights.SemiBold,
.Margin = New Thickness(0, 0, 14, 0),
.VerticalAlignment = VerticalAlignment.Center
}
        designData.LeSweepTimeEstLbl = New TextBlock() With {
.Text = "Estimated: —",
.FontSize = 11,
.FontWeight = FontWeights.SemiBold,
.VerticalAlignment = VerticalAlignment.Center
}
        ' The count label sits first and the estimate second, after the arrow, so the row
        ' reads left to right as input, cases, time.
        estRow.Children.Add(designData.LeSweepCaseCountLbl)
        estRow.Children.Add(designData.LeSweepTimeEstLbl)
        xSweepPanel.Children.Add(estRow)

        ' -------- Run/Cancel/Clear + status + progress --------
        Dim runRow As New StackPanel() With {.Orientation = Orientation.Horizontal}
        runRow.Margin = New Thickness(0, 8, 0, 0)

        ' Run, Cancel and Clear are stored on designData because handlers need to change their
        ' state later, unlike the buttons kept as locals below.
        designData.LeSweepRunButton = New Button() With {
.Content = "▶ Run sweep",
.FontSize = 11,
.Padding = New Thickness(12, 4, 12, 4),
.Margin = New Thickness(0, 0, 6, 0),
.Background = New SolidColorBrush(Color.FromRgb(217, 119, 6)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand
}
        ' Cancel starts disabled because nothing is running when the page is built; nothing in
        ' this method enables it.
        designData.LeSweepCancelButton = New Button() With {
.Content = "■ Cancel",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 6, 0),
.Background = New SolidColorBrush(Color.FromRgb(107, 114, 128)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.IsEnabled = False
}
        designData.LeSweepClearButton = New Button() With {
.Content = "✕ Clear",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 6, 0),
.Background = New SolidColorBrush(Color.FromRgb(148, 163, 184)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand
}
        ' Export and every button after it are locals. Once this method returns, they are
        ' reachable only as the sender of their own Click, so their IsEnabled can't be toggled
        ' through designData.
        Dim btnExport As New Button() With {
.Content = "Export CSV",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(45, 127, 88)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand
}
        ' The tooltip marks this as a single diagnostic point at x=0 that leaves the sweep
        ' results alone, so LeSweepResultsStack isn't its destination.
        Dim btnAcLeTest As New Button() With {
.Content = "AC Test x=0",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(124, 58, 237)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Single-point AC-mode Le test at gap centre. Uses FEMM's nonlinear time-harmonic formulation (frequency=100 Hz). Diagnostic only — does not modify sweep results."
}
        Dim btnAcFreqSweep As New Button() With {
.Content = "Freq Sweep x=0",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(5, 150, 105)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Frequency sweep at x=0 from 10 Hz to 10 kHz (log-spaced, ~25 points). AC nonlinear time-harmonic with σ ON. Outputs L_eff(f) and R_L(f) — the §4.4 design diagnostic. Writes CSV to %TEMP%\SpeaDFEMM\."
}
        ' Analytical Le(f) tool — runs the LR-N shorted-secondary §4.1 model
        ' at x=0, no FEMM. Side-by-side with btnAcFreqSweep's CSV gives a direct read on
        ' whether the v4 analytical replicates FEMM's strong low-mid frequency content
        ' rolloff (1314→194 mH across 10 Hz–1.2 kHz). Uses the same 25 log-spaced
        ' frequencies so the CSVs align row-by-row for Excel comparison.
        Dim btnAnalyticalLeFreq As New Button() With {
.Content = "Analytical Le(f)",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(217, 119, 6)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Run analytical LR-N shorted-secondary Le(ω) model at x=0. Instant — no FEMM solve. Same 25 log-spaced frequencies (10 Hz - 10 kHz) as the Freq Sweep button so the CSVs align row-by-row for Excel comparison. Default parameters are a hand-fit of canon FEMM data."
}
        ' Load any previously-saved FEMM freq sweep CSV (LeFreqSweep_*.csv
        ' from %TEMP%\SpeaDFEMM\) so we don't have to re-run the ~40 min sweep every
        ' time we want to look at yesterday's data. Auto-pops the file dialog at the
        ' CSV folder on first click.
        Dim btnLoadFreqCsv As New Button() With {
.Content = "Load FEMM CSV",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(31, 111, 235)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Load a previously-saved FEMM freq sweep CSV (LeFreqSweep_*.csv from %TEMP%\SpeaDFEMM\). Brings back yesterday's data without re-running the ~40 min sweep. Auto-selects the newest file in that folder if it exists."
}
        ' Launch the Le(f) plot in a separate WPF window with
        ' auto-refresh on each new FEMM sweep / analytical model run. Single instance shared.
        Dim btnShowPlot As New Button() With {
.Content = "Show Le(f) Plot",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(71, 85, 105)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Open the Le(f) plot in a separate window. Window stays open and auto-refreshes when new FEMM or analytical data is computed."
}
        ' Launches a multi-case FEMM AC freq sweep at x=0 for every case
        ' in the matrix, writing per-case CSVs. Overnight unattended data harvester
        ' with the same matrix axes UI as the orange btnRun.
        Dim btnMatrixFreqSweep As New Button() With {
.Content = "Matrix Freq Sweep",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(194, 65, 14)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Runs a FEMM AC freq sweep at x=0 for every case in the matrix (checked axes × levels × topologies). Writes per-case CSV to %TEMP%\SpeaDFEMM\. For unattended overnight runs — uses the same matrix axes UI as the orange Run sweep button."
}

        ' Batch BH calibration harvester. Consumes LeDiag_*.csv
        ' from the Le_Validation folder; produces a joint calibration CSV with FEMM
        ' Le(0) alongside the SAT engine's v4 analytical Le(0) and residuals.
        Dim btnBatchBH As New Button() With {
.Content = "Phase 3 Batch BH",
.FontSize = 11,
.Padding = New Thickness(10, 4, 10, 4),
.Margin = New Thickness(0, 0, 16, 0),
.Background = New SolidColorBrush(Color.FromRgb(15, 118, 110)),
.Foreground = Brushes.White,
.BorderThickness = New Thickness(0),
.Cursor = Cursors.Hand,
.ToolTip = "Phase 3 calibration tool. Walks C:\Projects\FenneLioSolution\Diagnostic Files\Le_Validation\ for LeDiag_*.csv files, runs the BH engine on each geometry (canon non-swept defaults), and writes a joint CSV with FEMM Le(0), v4 analytical Le(0), residual, and Pole saturation indicators (Pole_sat%, PoleSat_Curve%, PoleMu) to C:\Projects\FenneLioSolution\Diagnostic Files\Phase3_Calibration\. Handles the June 1-2 TPole-tagged dispatch-bug batch (FEMM ran Standard) by tagging EffectiveTopology=Standard for files without a _T<value> suffix. No FEMM time — runs in seconds."
}

        ' Starts at "Ready" and is kept on designData so handlers can report progress and
        ' failures in the same place.
        designData.LeSweepStatusLabel = New TextBlock() With {
.FontSize = 11,
.VerticalAlignment = VerticalAlignment.Center,
.Foreground = New SolidColorBrush(Color.FromRgb(120, 53, 15)),
.Text = "Ready",
.Margin = New Thickness(0, 0, 12, 0)
}
        ' With a 0 to 100 range, Value is a percentage: 9 of 36 cases done would show as 25 if
        ' progress is set as completed over total times 100.
        designData.LeSweepProgressBar = New ProgressBar() With {
.Height = 8,
.Minimum = 0, .Maximum = 100, .Value = 0,
.Width = 220,
.VerticalAlignment = VerticalAlignment.Center,
.Background = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
.Foreground = New SolidColorBrush(Color.FromRgb(217, 119, 6))
}

        ' All handlers go through this page's SweepEventHandlers, which passes its designData on.
        AddHandler designData.LeSweepRunButton.Click, AddressOf sweepEvents.OnFemmSweepClicked
        AddHandler designData.LeSweepCancelButton.Click, AddressOf sweepEvents.OnCancelSweepClicked
        AddHandler designData.LeSweepClearButton.Click, AddressOf sweepEvents.OnClearResultsClicked
        AddHandler btnExport.Click, AddressOf sweepEvents.OnExportCsvClicked
        AddHandler btnAcLeTest.Click, AddressOf sweepEvents.OnAcAtX0TestClicked
        AddHandler btnAcFreqSweep.Click, AddressOf sweepEvents.OnFreqSweepClicked
        AddHandler btnAnalyticalLeFreq.Click, AddressOf sweepEvents.OnAnalyticalFreqClicked
        AddHandler btnLoadFreqCsv.Click, AddressOf sweepEvents.OnLoadFemmCsvClicked
        AddHandler btnShowPlot.Click, AddressOf sweepEvents.OnShowFreqPlotClicked
        AddHandler btnMatrixFreqSweep.Click, AddressOf sweepEvents.OnMatrixFreqSweepClicked
        AddHandler btnBatchBH.Click, AddressOf sweepEvents.OnBatchBhAnalysisClicked

        ' Adding order sets the left-to-right order, with status and progress last. In a
        ' horizontal StackPanel inside a viewer with horizontal scrolling disabled, controls
        ' past the visible width are clipped rather than wrapped onto a new line.
        runRow.Children.Add(designData.LeSweepRunButton)
        runRow.Children.Add(designData.LeSweepCancelButton)
        runRow.Children.Add(designData.LeSweepClearButton)
        runRow.Children.Add(btnExport)
        runRow.Children.Add(btnAcLeTest)
        runRow.Children.Add(btnAcFreqSweep)
        runRow.Children.Add(btnAnalyticalLeFreq)
        runRow.Children.Add(btnLoadFreqCsv)
        runRow.Children.Add(btnShowPlot)
        runRow.Children.Add(btnMatrixFreqSweep)
        runRow.Children.Add(btnBatchBH)
        runRow.Children.Add(designData.LeSweepStatusLabel)
        runRow.Children.Add(designData.LeSweepProgressBar)
        xSweepPanel.Children.Add(runRow)

        ' A Border takes a single child, so the whole sweep panel goes in as that child.
        xSweepSection.Child = xSweepPanel
        mainPanel.Children.Add(xSweepSection)

        ' -------- Results stack (filled by the runner) --------
        designData.LeSweepResultsStack = New StackPanel()
        ' Starts empty and sits below the sweep section. Because the instance is stored on
        ' designData, the runner can fill or clear this same panel later.
        mainPanel.Children.Add(designData.LeSweepResultsStack)

        ' The viewer's only content is mainPanel; the caller places the returned element into
        ' the tab.
        root.Content = mainPanel
        Return root
    End Function

End Class
