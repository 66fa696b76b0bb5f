Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ZenbeDor.Calculations

Partial Public Class MainWindow
    Inherits Window

    ' ════════════════════════════════════════════════════════════════════
    ' CONSTANTS
    ' ════════════════════════════════════════════════════════════════════

    ' ════════════════════════════════════════════════════════════════════
    ' MOTOR TEST SERIES — PAGE BUILDER AND COLOR HELPER
    ' ════════════════════════════════════════════════════════════════════

    ' ── Sweep sub-tab colors ─────────────────────────────────────────────
    ' 3-zone color convention for both Test Series and Sweep sub-tab results.
    ' Ratio = sweep_value / last_valid_case_value (for the swept variable).
    '   Green  (0.95 ≤ r ≤ 1.05) — representative case (±5%)
    '   Amber  (0.85 ≤ r ≤ 1.15) — interpolable case
    '   Red    (r < 0.85 or r > 1.15) — far-out extrapolation case
    '   Grey   (ratio == 0)       — base_ref == 0, ratio not computable

    ' ── Sweep sub-tab: background zone tints ──

    ''' <summary>
    ''' Returns (SweepColor, SweepBgColor) for the given ratio.
    ''' ratio == 0 → grey (base_ref==0, no reference possible).
    ''' Otherwise → GRN/AMB/RED based on |ratio − 1|.
    ''' </summary>
    Private Function SweepRatioColor(ratio As Double) As (Color, Color)
        ' The exact-zero test must come first: without it a ratio of 0 would give a deviation of
        ' 1.0 and fall through to red instead of the grey no-value pair.
        If ratio = 0 Then
            ' Base ref = 0: ratio not computable — use grey "no-value" colors
            Return (Color.FromRgb(&H94, &HA3, &HB8), Color.FromRgb(&HF1, &HF5, &HF9))
        End If
        ' The zones are symmetric around 1, so 0.96 and 1.04 land in the same zone. The ratio is
        ' compared with the bounds directly, since ratio - 1 for exactly 1.05 comes out a little
        ' above 0.05. The bounds are inclusive, so exactly 1.05 is still green, and 1.15 is
        ' still amber.
        If ratio >= 0.95 AndAlso ratio <= 1.05 Then Return (SweepGreen, SweepBgGrn)
        If ratio >= 0.85 AndAlso ratio <= 1.15 Then Return (SweepAmber, SweepBgAmb)
        ' Everything past 15% ends here. For example, 1.2, a negative ratio such as -0.5, and a
        ' NaN ratio, which fails both comparisons above, all come back red.
        Return (SweepRed, SweepBgRed)
    End Function


    ''' <summary>
    ''' Builds the full Motor Test Series page.
    ''' </summary>
    Private Function CreateMotorTestSeriesPage(designData As DesignTabData) As UIElement

        ' sweepHandlers is created before any control so each control can be stored on it as soon
        ' as it is built, and the event handlers wired below all run against this one object and
        ' the designData it holds.
        Dim sweepHandlers As RunSweepHandlers = Nothing
        sweepHandlers = New RunSweepHandlers(sweepHandlers)
        sweepHandlers.Owner = Me
        sweepHandlers.SweepState = designData

        '  Scrollable container
        Dim content As New ScrollViewer() With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}
        content.Margin = New Thickness(10)

        ' Children are stacked top to bottom in the order they are added: title, then the bordered
        ' sweep panel, then the results container.
        Dim page = New StackPanel()

        ' ── Page title ──────────────────────────────────────────────────
        Dim title As New TextBlock With {.Text = "Motor Test Series — FTB2 Sweep Engine",
            .FontSize = 16, .FontWeight = FontWeights.Bold,
            .FontFamily = New FontFamily("Segoe UI"),
            .Margin = New Thickness(0, 0, 0, 10)}
        page.Children.Add(title)

        ' ── Sweep sub-tab panel ──────────────────────────────────────────
        ' Orange-tinted background.
        Dim sweepPanel As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(&HFF, &HF7, &HED)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HFD, &HBA, &H74)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10, 8, 10, 8),
            .Margin = New Thickness(0, 0, 0, 8)}
        ' sweepInner holds the three rows of the panel in order: variable buttons, range and mode
        ' inputs, then run, cancel and progress.
        Dim sweepInner = New StackPanel()

        ' Helpers for sweep row labels and input boxes
        Dim MakeSweepLabel = Function(t As String) New TextBlock With {.Text = t, .FontSize = 11,
            .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 5, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF))}
        ' The 16-unit right margin on every box leaves a gap before the next label, so label and
        ' box pairs read as separate groups inside the WrapPanel.
        Dim MakeSweepBox = Function(val As String, w As Double) New TextBox With {.Text = val, .Width = w,
            .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 16, 0), .Padding = New Thickness(4, 2, 4, 2)}

        ' Sweep variable mode selector
        Dim sweepModePanel As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 6)}
        sweepModePanel.Children.Add(MakeSweepLabel("Sweep variable:"))
        Dim _sweepVars = {"WindH", "FPTH", "PPEX", "Gap Width", "Vent Hole", "Mag OD", "Plate OD", "MGTH", "BPTH"}

        ' The labels start with WindH text because WindH is the button highlighted as active
        ' below; they are kept on both sweepHandlers and designData so their text can be rewritten
        ' when another variable is chosen.
        sweepHandlers.ParamMinLabel = MakeSweepLabel("WindH min (mm)")
        sweepHandlers.ParamMaxLabel = MakeSweepLabel("WindH max (mm)")
        designData.SweepMinLabel = sweepHandlers.ParamMinLabel         ' store so population method can update text
        designData.SweepMaxLabel = sweepHandlers.ParamMaxLabel
        ' Defaults give a range of 7.0 to 50.0 with 6 cases; only these two range boxes are
        ' created, and they are reused whichever variable button is pressed.
        sweepHandlers.ParamMinBox = MakeSweepBox("7.0", 58)
        sweepHandlers.ParamMaxBox = MakeSweepBox("50.0", 58)
        sweepHandlers.ParamStepBox = MakeSweepBox("6", 40)
        ' The boxes are stored under WindH-named fields even though they serve every sweep
        ' variable.
        designData.SweepWindHMinBox = sweepHandlers.ParamMinBox    ' explicit store for the min box
        designData.SweepWindHMaxBox = sweepHandlers.ParamMaxBox    ' explicit store for the max box
        designData.SweepCasesBox = sweepHandlers.ParamStepBox

        ' SetModeName is bound before the button loop runs, so it is already set by the time any
        ' variable button exists.
        sweepHandlers.SetModeName = New ModeNameAction(Of String)(AddressOf sweepHandlers.ApplySweepMode)
        Dim caseAction As CaseActionClosure = Nothing
        ' Each pass makes a fresh closure object, so every button keeps its own CaseName; each new
        ' closure is constructed from the one made on the previous pass.
        For Each sv In _sweepVars
            caseAction = New CaseActionClosure(caseAction)
            caseAction.Owner = sweepHandlers
            ' Spaces are removed to form the key, so "Gap Width" becomes "GapWidth" and "Vent
            ' Hole" becomes "VentHole"; the WindH comparison and the SweepModeButtons entry both
            ' use this stripped name.
            caseAction.CaseName = sv.Replace(" ", "")
            Dim btn As New Button() With {.Content = sv, .FontSize = 11, .Padding = New Thickness(12, 3, 12, 3), .Margin = New Thickness(0, 0, 3, 0), .BorderThickness = New Thickness(1), .Cursor = Cursors.Hand}
            Dim isActive = (caseAction.CaseName = "WindH")
            ' Only WindH starts with the amber fill and white text; the other eight get the
            ' neutral fill, matching the WindH labels set above.
            btn.Background = If(isActive, New SolidColorBrush(SweepAmber), New SolidColorBrush(Color.FromRgb(&HF5, &HF5, &HF5)))
            btn.Foreground = If(isActive, Brushes.White, New SolidColorBrush(Color.FromRgb(&H33, &H33, &H33)))
            btn.BorderBrush = New SolidColorBrush(Color.FromRgb(&HCC, &HCC, &HCC))
            ' The button is registered by its stripped name before its click is wired, so it can
            ' be found through designData.SweepModeButtons.
            caseAction.Owner.SweepState.SweepModeButtons(caseAction.CaseName) = btn
            AddHandler btn.Click, AddressOf caseAction.InvokeCase
            sweepModePanel.Children.Add(btn)
        Next

        sweepInner.Children.Add(sweepModePanel)

        ' ── Sweep inputs row ──────────────────────────────────────────────
        ' Build WrapPanel and add range fields

        Dim sweepRow As New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 6)}
        sweepRow.Children.Add(sweepHandlers.ParamMinLabel)
        sweepRow.Children.Add(sweepHandlers.ParamMinBox)
        sweepRow.Children.Add(sweepHandlers.ParamMaxLabel)
        sweepRow.Children.Add(sweepHandlers.ParamMaxBox)
        ' The cases box is the third input and defaults to "6".
        sweepRow.Children.Add(MakeSweepLabel("Cases (2–20)"))
        sweepRow.Children.Add(sweepHandlers.ParamStepBox)

        ' Topology selector
        sweepRow.Children.Add(MakeSweepLabel("Topology:"))

        ' The Standard button starts filled amber as the selected topology, while TPole starts in
        ' the neutral style with the orange border.
        sweepHandlers.StandardModeButton = New Button() With {.Content = "Standard", .FontSize = 11, .Padding = New Thickness(10, 2, 10, 2), .Margin = New Thickness(0, 0, 3, 0), .BorderThickness = New Thickness(1), .Cursor = Cursors.Hand}
        sweepHandlers.AlternateModeButton = New Button() With {.Content = "TPole", .FontSize = 11, .Padding = New Thickness(10, 2, 10, 2), .Margin = New Thickness(0, 0, 16, 0), .BorderThickness = New Thickness(1), .Cursor = Cursors.Hand}
        sweepHandlers.StandardModeButton.Background = New SolidColorBrush(SweepAmber)
        sweepHandlers.StandardModeButton.Foreground = Brushes.White
        sweepHandlers.StandardModeButton.BorderBrush = New SolidColorBrush(SweepAmber)
        sweepHandlers.AlternateModeButton.Background = New SolidColorBrush(Color.FromRgb(&HF1, &HF5, &HF9))
        sweepHandlers.AlternateModeButton.Foreground = New SolidColorBrush(Color.FromRgb(&H47, &H55, &H69))
        sweepHandlers.AlternateModeButton.BorderBrush = New SolidColorBrush(Color.FromRgb(&HFD, &HBA, &H74))

        ' Both topology buttons are also kept in designData.Controls under the "SweepTopoStd" and
        ' "SweepTopoTPole" keys.
        designData.Controls("SweepTopoStd") = sweepHandlers.StandardModeButton
        designData.Controls("SweepTopoTPole") = sweepHandlers.AlternateModeButton
        ' ModeSelected is bound to UpdateModeButtons before the two click handlers are attached.
        sweepHandlers.ModeSelected = New StdFlagAction(Of Boolean)(AddressOf sweepHandlers.UpdateModeButtons)
        AddHandler sweepHandlers.StandardModeButton.Click, AddressOf sweepHandlers.SelectStandardMode
        AddHandler sweepHandlers.AlternateModeButton.Click, AddressOf sweepHandlers.SelectAlternateMode

        sweepRow.Children.Add(sweepHandlers.StandardModeButton)
        sweepRow.Children.Add(sweepHandlers.AlternateModeButton)

        ' BH mu mode selector — sweep sub-tab
        sweepRow.Children.Add(MakeSweepLabel("BH μ:"))

        Dim sweepMuModeCombo As New ComboBox() With {
            .FontSize = 11, .Padding = New Thickness(6, 1, 6, 1),
            .Margin = New Thickness(0, 0, 16, 0), .VerticalAlignment = VerticalAlignment.Center,
            .MinWidth = 180}

        ' Mu mode choices
        For Each _muItem In {(MotorCalculatorBH.IterativeMuMode.LinearOff, "Linear")}
            Dim _cbi As New ComboBoxItem() With {.Content = _muItem.Item2,
                                               .Tag = _muItem.Item1, .FontSize = 11}
            sweepMuModeCombo.Items.Add(_cbi)
        Next
        ' designData.IterativeMode is set directly to LinearOff so that it matches item 0.
        designData.IterativeMode = MotorCalculatorBH.IterativeMuMode.LinearOff
        ' The index is selected before the SelectionChanged handler is attached below, so this
        ' initial selection does not raise IterativeModeChanged.
        sweepMuModeCombo.SelectedIndex = 0

        ' Store the dropdown in designData
        designData.MuModeCombo = sweepMuModeCombo

        ' From here on, only selections made after the page is built reach IterativeModeChanged.
        AddHandler sweepMuModeCombo.SelectionChanged, AddressOf sweepHandlers.IterativeModeChanged

        sweepRow.Children.Add(sweepMuModeCombo)
        sweepInner.Children.Add(sweepRow)


        ' ── Run / Cancel / Progress row ───────────────────────────────────
        Dim sweepActionRow = New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 0)}

        ' Run button
        Dim sweepRunBtn = New Button() With {.Content = "▶ Run Sweep", .FontSize = 11, .FontWeight = FontWeights.SemiBold,
            .Padding = New Thickness(14, 4, 14, 4), .Margin = New Thickness(0, 0, 6, 0),
            .Background = New SolidColorBrush(SweepAmber), .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand}

        ' Cancel button
        sweepHandlers.CancelButton = New Button() With {.Content = "■ Cancel", .FontSize = 11,
            .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H6B, &H72, &H80)), .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand, .IsEnabled = False}

        ' Clear all button

        Dim sweepClearBtn = New Button() With {.Content = "✕ Clear all", .FontSize = 11,
            .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 16, 0),
            .Background = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)), .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand}

        ' Progress bar, label

        sweepHandlers.CancelStatusText = New TextBlock() With {.FontSize = 11, .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF)), .Text = "Ready",
            .Margin = New Thickness(0, 0, 12, 0)}
        ' With a 0 to 100 range, the bar's Value reads as a percentage; it starts empty, next to
        ' the "Ready" status text.
        sweepHandlers.ResultsProgressBar = New ProgressBar() With {.Height = 8, .Minimum = 0, .Maximum = 100, .Value = 0,
            .Width = 220, .VerticalAlignment = VerticalAlignment.Center,
            .Background = New SolidColorBrush(Color.FromRgb(&HFD, &HBA, &H74)),
            .Foreground = New SolidColorBrush(SweepAmber)}


        ' Store sweep controls in designData and wire the buttons
        designData.SweepRunButton = sweepRunBtn
        ' Cancel is stored enabled-false as built, so the page opens with only Run and Clear all
        ' usable.
        designData.SweepCancelButton = sweepHandlers.CancelButton
        designData.SweepProgressBar = sweepHandlers.ResultsProgressBar
        designData.SweepStatusLabel = sweepHandlers.CancelStatusText
        ' Run, Cancel and Clear all are wired to methods on the same sweepHandlers object, which
        ' holds the progress bar, status text and cancel button they share.
        AddHandler sweepRunBtn.Click, AddressOf sweepHandlers.OnRunSweepClicked
        AddHandler sweepHandlers.CancelButton.Click, AddressOf sweepHandlers.CancelSweepClick
        AddHandler sweepClearBtn.Click, AddressOf sweepHandlers.ClearSweepResults

        ' Left-to-right order: run, cancel, clear, status text, progress bar.
        sweepActionRow.Children.Add(sweepRunBtn)
        sweepActionRow.Children.Add(sweepHandlers.CancelButton)
        sweepActionRow.Children.Add(sweepClearBtn)
        sweepActionRow.Children.Add(sweepHandlers.CancelStatusText)
        sweepActionRow.Children.Add(sweepHandlers.ResultsProgressBar)
        sweepInner.Children.Add(sweepActionRow)

        ' The panel border wraps all three rows as a single child.
        sweepPanel.Child = sweepInner
        page.Children.Add(sweepPanel)

        ' ── Sweep results container ──────────────────────────────────────
        Dim SweepResultsStack = New StackPanel()
        ' The results stack is empty when built and sits below the sweep panel;
        ' designData.SweepResultsStack is the only reference kept to it.
        designData.SweepResultsStack = SweepResultsStack
        page.Children.Add(SweepResultsStack)

        ' The whole page sits in a ScrollViewer with automatic bars on both axes, so content that
        ' grows taller or wider than the window can be scrolled.
        content.Content = page
        Return content
    End Function

End Class
