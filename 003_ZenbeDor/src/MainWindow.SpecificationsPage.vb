Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ' ── Specifications tab ───────────────────


    ' CreateSpecificationsPage builds (once per design) the left selection
    ' rail + the right "paper" sheet shell.
    ' ══════════════════════════════════════════════════════════════════════════
    Private Function CreateSpecificationsPage(ByVal designData As DesignTabData) As UIElement

        ' Column 0 is Auto, so the rail takes the width of its content (the fixed 210-wide panel
        ' plus padding and margins); column 1 is Star and gives the sheet all remaining width.
        Dim specGrid As New Grid
        specGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        specGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' ── Left rail: template selector + grouped selection checkboxes ──
        Dim specBorder As New Border With {
            .Background = New SolidColorBrush(DarkPanel),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(10),
            .Margin = New Thickness(6)
        }
        ' Horizontal scrolling is disabled so the fixed-width panel and the wrapped status text
        ' only scroll vertically when many groups are expanded.
        Dim specRailScroll As New ScrollViewer With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        Dim specSelPanel As New StackPanel With {.Width = 210}

        ' Template label + combo + Save-As / Save / Delete
        specSelPanel.Children.Add(New TextBlock With {
            .Text = "Template",
            .FontWeight = FontWeights.SemiBold,
            .FontSize = 12,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(0, 0, 0, 4)
        })
        ' Only font and margin are set here; items and the initial selection come from
        ' PopulateTemplateCombo.
        Dim specTemplate As New ComboBox With {
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 6)
        }
        ' Registered before PopulateTemplateCombo runs, because that call is handed only
        ' designData and a template name, so the combo must already be reachable through Controls.
        designData.Controls("SPEC_Template") = specTemplate
        PopulateTemplateCombo(designData, "Klippel LPM")
        ' Attached after populating, so selecting the initial "Klippel LPM" entry during
        ' PopulateTemplateCombo does not reach SpecTemplateChanged.
        AddHandler specTemplate.SelectionChanged, Sub(s, e) SpecTemplateChanged(designData)
        specSelPanel.Children.Add(specTemplate)

        ' ── Template row: Save As / Save / Delete ──
        Dim specTemplateBtns As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .Margin = New Thickness(0, 0, 0, 4)
        }
        Dim btnTemplateSaveAs As New Button With {.Content = "Save As...", .FontSize = 11, .Padding = New Thickness(6, 1, 6, 1), .Margin = New Thickness(0, 0, 4, 0)}
        Dim btnTemplateSave As New Button With {.Content = "Save", .FontSize = 11, .Padding = New Thickness(6, 1, 6, 1), .Margin = New Thickness(0, 0, 4, 0)}
        Dim btnTemplateDelete As New Button With {.Content = "Delete", .FontSize = 11, .Padding = New Thickness(6, 1, 6, 1)}
        ' Save and Delete are registered in Controls so code working from designData, such as
        ' UpdateTemplateButtons, can reach them; Save As is kept only as a local here.
        designData.Controls("SPEC_TemplateSave") = btnTemplateSave
        designData.Controls("SPEC_TemplateDelete") = btnTemplateDelete
        AddHandler btnTemplateSaveAs.Click, Sub(s, e) SpecTemplateSaveAs(designData)
        AddHandler btnTemplateSave.Click, Sub(s, e) SpecTemplateSave(designData)
        AddHandler btnTemplateDelete.Click, Sub(s, e) SpecTemplateDelete(designData)
        specTemplateBtns.Children.Add(btnTemplateSaveAs)
        specTemplateBtns.Children.Add(btnTemplateSave)
        specTemplateBtns.Children.Add(btnTemplateDelete)
        specSelPanel.Children.Add(specTemplateBtns)

        ' ── Status line ──
        Dim specTemplateStatus As New TextBlock With {
            .FontSize = 10,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(0, 0, 0, 10),
            .TextWrapping = TextWrapping.Wrap
        }
        ' Registered under SPEC_TemplateStatus; it wraps within the 210-unit panel, so long status
        ' messages grow downward instead of widening the rail.
        designData.Controls("SPEC_TemplateStatus") = specTemplateStatus
        specSelPanel.Children.Add(specTemplateStatus)

        ' ── Specifications heading ──
        specSelPanel.Children.Add(New TextBlock With {
            .Text = "Specifications",
            .FontWeight = FontWeights.SemiBold,
            .FontSize = 12,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(0, 0, 0, 4)
        })

        ' ── One Expander per group; rows are checkboxes, ordered per SPEC_INTRO ──
        Dim allSpecRows As List(Of SpecRowDef) = SpecMasterRows()
        ' Only these five groups start expanded; every other group returned by SpecGroupOrder
        ' starts collapsed.
        Dim defaultExpanded As HashSet(Of SpecGroup) = New HashSet(Of SpecGroup) From {SpecGroup.Electrical, SpecGroup.Mechanical, SpecGroup.LossFactors, SpecGroup.Efficiency, SpecGroup.Displacement}
        ' Group order comes from SpecGroupOrder; within a group, rows keep their SpecMasterRows
        ' order because the Where filter preserves sequence.
        For Each previewGroup As SpecGroup In SpecGroupOrder()
            Dim group1 As SpecGroup = previewGroup
            ' ToList runs the query at once, so each pass gets its own list filtered on that
            ' pass's group1.
            Dim groupRows As List(Of SpecRowDef) = (From r As SpecRowDef In allSpecRows Where r.Group = group1).ToList
            ' A group with no rows gets no Expander at all, so it never appears on the rail.
            If groupRows.Count = 0 Then Continue For

            Dim groupStack As New StackPanel With {.Margin = New Thickness(8, 2, 0, 4)}
            For Each rowDef As SpecRowDef In groupRows
                ' Availability is evaluated once here for the initial state;
                ' RefreshSpecRowAvailability recomputes IsEnabled and ToolTip on each render.
                Dim rowEnabled As Boolean = SpecRowEnabled(designData, rowDef)
                ' Every row starts unticked; ApplySpecTemplate below ticks the default set once
                ' all rows exist. An enabled row shows its Comment as tooltip, a greyed row shows
                ' the SpecGreyReason text instead.
                Dim rowCheck As New CheckBox With {
                    .Content = SpecRowRailLabel(rowDef),
                    .IsChecked = False,
                    .IsEnabled = rowEnabled,
                    .FontSize = 11,
                    .Foreground = New SolidColorBrush(DarkTextMuted),
                    .Margin = New Thickness(0, 1, 0, 1),
                    .Tag = rowDef.Key,
                    .ToolTip = If(rowEnabled, rowDef.Comment, SpecGreyReason(rowDef))
                }
                ' The "SPEC_Row_" + Key name is the lookup key that RefreshSpecRowAvailability and
                ' ApplySpecTemplate rebuild to find this checkbox again.
                designData.Controls("SPEC_Row_" & rowDef.Key) = rowCheck
                ' Both directions go to the same handler, so unticking a row counts as an edit
                ' just like ticking one.
                AddHandler rowCheck.Checked, Sub(s, e) SpecRowToggled(designData)
                AddHandler rowCheck.Unchecked, Sub(s, e) SpecRowToggled(designData)
                groupStack.Children.Add(rowCheck)
            Next

            ' The Expander holds the group's row stack; its header text comes from
            ' SpecGroupDisplay.
            Dim groupHeader As New Expander With {
                .Header = SpecGroupDisplay(group1),
                .IsExpanded = defaultExpanded.Contains(group1),
                .Foreground = New SolidColorBrush(DarkTextMuted),
                .FontSize = 12,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 2, 0, 2),
                .Content = groupStack
            }
            specSelPanel.Children.Add(groupHeader)
        Next

        ' Runs only after every row checkbox is registered, since ApplySpecTemplate skips rows it
        ' cannot find in Controls. The Checked events it raises reach the handlers attached above,
        ' but the guard flag makes SpecRowToggled return early, so the combo keeps its template.
        ApplySpecTemplate(designData, LpmTemplateKeys())
        ' Called after the default ticks are in place, so it runs against the rail's final initial
        ' state.
        UpdateTemplateButtons(designData)

        specRailScroll.Content = specSelPanel
        specBorder.Child = specRailScroll
        Grid.SetColumn(specBorder, 0)
        specGrid.Children.Add(specBorder)

        ' ── Right: the "paper" sheet in its own zoom/pan viewer ──
        Dim specSheetScroll As New ScrollViewer With {
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .Background = Brushes.Transparent
        }
        ' Left/Top alignment keeps the sheet at its content size inside the scroll viewer instead
        ' of stretching to fill it, so scrollbars appear when the table is wider or taller than
        ' the view.
        Dim specSheetBorder As New Border With {
            .Background = Brushes.White,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(160, 160, 160)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(6),
            .Padding = New Thickness(20),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .MinWidth = 720
        }
        Dim specSheetStack As New StackPanel
        ' RefreshSpecificationsTab looks the stack up by this key and exits early if the entry is
        ' not a StackPanel.
        designData.Controls("SPEC_Sheet") = specSheetStack
        ' The sheet is populated on render (RefreshSpecificationsTab).
        specSheetBorder.Child = specSheetStack
        specSheetScroll.Content = specSheetBorder
        Grid.SetColumn(specSheetScroll, 1)
        specGrid.Children.Add(specSheetScroll)

        Return specGrid
    End Function

    ''' <summary>Renders the Specifications sheet and updates row availability.</summary>
    Private Sub RefreshSpecificationsTab(ByVal designData As DesignTabData)
        ' Runs before the sheet lookup, so row enabled states and tooltips update even when no
        ' sheet is found.
        RefreshSpecRowAvailability(designData)
        Dim sheet As StackPanel = TryCast(designData.Controls("SPEC_Sheet"), StackPanel)
        If sheet Is Nothing Then Exit Sub

        ' The sheet is rebuilt from scratch on every call, so repeated renders replace rather than
        ' append blocks.
        sheet.Children.Clear()
        sheet.Children.Add(New TextBlock With {
            .Text = "Linear Parameters",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .Foreground = Brushes.Black
        })
        ' The timestamp is taken at render time, so it changes on every refresh.
        sheet.Children.Add(New TextBlock With {
            .Text = designData.DesignName & "   —   FenneLio predicted parameters   —   " & Date.Now.ToString("yyyy-MM-dd HH:mm"),
            .FontSize = 10,
            .Foreground = Brushes.Gray,
            .Margin = New Thickness(0, 2, 0, 10)
        })
        ' Show the LPM block only when its "Linear Parameters" tick is set
        ' (the sheet is a gallery of checked blocks — see SPEC_INTRO.txt).
        Dim lpmTick As CheckBox = Nothing
        ' ContainsKey is checked first so a design with no block tick registered still renders.
        If designData.Controls.ContainsKey("SPEC_Blk_LinearParameters") Then
            lpmTick = TryCast(designData.Controls("SPEC_Blk_LinearParameters"), CheckBox)
        End If
        ' With no tick control, or one that is not a CheckBox, the block is always shown. An
        ' indeterminate tick (IsChecked is Nothing) counts as False in this If and hides the
        ' block.
        If lpmTick Is Nothing OrElse lpmTick.IsChecked Then
            sheet.Children.Add(BuildLpmLinearParametersBlock(designData))
        End If
        ' This footer is appended on every render, even when the block above is hidden.
        sheet.Children.Add(New TextBlock With {
            .Text = "L2, R2, Lambda s and Qtp populate when the impedance-ladder + creep engine lands.",
            .FontSize = 9,
            .Foreground = Brushes.Gray,
            .Margin = New Thickness(0, 10, 0, 0)
        })
    End Sub


    ''' <summary>The LPM "Linear Parameters" block (the IEC 62458 table, ordered
    ''' and tiered as in SPEC_INTRO.txt). Numbers come from the latest prediction
    ''' (OutputLabels); derived ones are computed from those + imported Sd.</summary>
    Private Function BuildLpmLinearParametersBlock(ByVal designData As DesignTabData) As UIElement

        ' SpecParam yields 0 for any missing or unparsable label, and every 0 later renders as a
        ' dash; the derived values below also stay 0 unless all of their inputs are positive.
        Dim re As Double = SpecParam(designData, "ReSeries")
        Dim fo As Double = SpecParam(designData, "Fo")
        Dim mms As Double = SpecParam(designData, "MmsFA")
        Dim mmd As Double = SpecParam(designData, "Mmd")
        Dim qms As Double = SpecParam(designData, "Qms")
        Dim qes As Double = SpecParam(designData, "Qes")
        Dim qts As Double = SpecParam(designData, "Qts")
        Dim bl As Double = SpecParam(designData, "BL_TmS")
        Dim cms As Double = SpecParam(designData, "CmsUmN")
        Dim vas As Double = SpecParam(designData, "VasLiters")
        Dim lmRe As Double = SpecParam(designData, "SPL_1W1M_Re")
        Dim lnom As Double = SpecParam(designData, "SPL_1W1M_Nom")
        ' Sd is the only input not taken from OutputLabels.
        Dim sd As Double = GetNumericValue(designData, "Sd")   ' imported
        Dim le As Double = SpecParam(designData, "Le_mH")
        ' Fallback when the prediction gives no positive Le: the last BH result's Le_H is
        ' converted from henries to millihenries, e.g. 0.00045 H becomes 0.45 mH.
        If le <= 0 AndAlso designData.LastBHResult IsNot Nothing AndAlso designData.LastBHResult.Le_H > 0 Then
            le = designData.LastBHResult.Le_H * 1000
        End If

        ' Derived values (Cmes uF, Lces mH)
        Dim rms As Double = 0
        ' Rms = 2π·fs·Mms/Qms with Mms converted from grams to kilograms: fs 50 Hz, Mms 20 g and
        ' Qms 4 give 2π·50·0.02/4 ≈ 1.571 kg/s.
        If fo > 0 AndAlso mms > 0 AndAlso qms > 0 Then rms = 2 * Math.PI * fo * (mms / 1000) / qms
        Dim cmes As Double = 0
        ' Cmes = Mms/Bl² in farads, scaled by 10⁶ to µF: Mms 20 g and Bl 8 give 0.02/64 =
        ' 0.0003125 F = 312.5 µF.
        If mms > 0 AndAlso bl > 0 Then cmes = mms / 1000 / (bl * bl) * 1000000
        Dim lces As Double = 0                                   ' mH = Cms[m/N] * Bl^2 * 1000
        ' Cms arrives in µm/N (CmsUmN): 500 µm/N and Bl 8 give 0.0005·64 = 0.032 H = 32 mH.
        If cms > 0 AndAlso bl > 0 Then lces = cms * 0.000001 * (bl * bl) * 1000
        Dim res As Double = 0
        ' Res = Bl²/Rms, so it is 0 whenever fs, Mms or Qms is missing: with the numbers above,
        ' 64/1.571 ≈ 40.74 Ohm.
        If bl > 0 AndAlso rms > 0 Then res = bl * bl / rms
        Dim kms As Double = 0
        ' Reciprocal of a µm/N compliance expressed in N/mm: 500 µm/N gives 1000/500 = 2 N/mm.
        If cms > 0 Then kms = 1000 / cms                         ' N/mm
        Dim n0 As Double = 0                                        ' reference efficiency, % (2π path, Re)
        ' Lm at Re mapped to percent: Lm 88 dB gives 10^((88 − 112.02)/10) ≈ 0.003963, shown as
        ' 0.396 %.
        If lmRe > 0 Then n0 = Math.Pow(10, (lmRe - 112.02) / 10) * 100

        ' Universal value formatter — any value that has not been computed renders
        ' as a clean em-dash "—".
        Dim fv As Func(Of Double, String, String) =
            Function(v As Double, f As String) If(v > 0, v.ToString(f), "—")
        ' fv renders zero, negative and NaN values as the same dash, so a genuinely zero result
        ' looks the same as a missing one; notAvailable is used for rows with no source value at
        ' all.
        Dim notAvailable As String = "—"
        Dim unitMicroFarad As String = "µF"
        Dim unitSquareCm As String = "cm²"

        ' Four-column grid: Name | Value | Unit | Comment
        Dim colUnitW As Double = 70
        ' Name 95, Value 70, Unit 50, and the Comment column takes what is left of the sheet
        ' width.
        Dim table As New Grid
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(COMBO_WIDTH_NARROW)})   ' Name
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(colUnitW)})   ' Value
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(50)})   ' Unit
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})   ' Comment
        ' ri is the next free row index; each helper adds a RowDefinition, places its cells at ri
        ' and increments it ByRef, so call order is the on-paper order.
        Dim ri As Integer = 0
        SpecHeaderRow(table, ri, "Name", "Value", "Unit", "Comment")

        SpecBandRow(table, ri, "Electrical Parameters")
        SpecRow(table, ri, "Re", fv(re, "F2"), "Ohm", "electrical voice coil resistance at DC")
        SpecRow(table, ri, "Le", fv(le, "F3"), "mH", "frequency independent part of voice coil inductance")
        SpecRow(table, ri, "L2", notAvailable, "mH", "para-inductance of voice coil")
        SpecRow(table, ri, "R2", notAvailable, "Ohm", "electrical resistance due to eddy current losses")
        SpecRow(table, ri, "Cmes", fv(cmes, "F2"), unitMicroFarad, "electrical capacitance representing moving mass")
        SpecRow(table, ri, "Lces", fv(lces, "F2"), "mH", "electrical inductance representing driver compliance")
        SpecRow(table, ri, "Res", fv(res, "F2"), "Ohm", "resistance due to mechanical losses")
        SpecRow(table, ri, "fs", fv(fo, "F1"), "Hz", "driver resonance frequency")

        SpecBandRow(table, ri, "Mechanical Parameters")
        SpecRow(table, ri, "Mms", fv(mms, "F3"), "g", "mechanical mass of driver diaphragm assembly including air load and voice coil")
        SpecRow(table, ri, "Mmd (Sd)", fv(mmd, "F3"), "g", "mechanical mass of voice coil and diaphragm without air load")
        SpecRow(table, ri, "Rms", fv(rms, "F3"), "kg/s", "mechanical resistance of total-driver losses")
        ' Dividing by 1000 turns µm/N into mm/N, e.g. 500 becomes 0.5.
        SpecRow(table, ri, "Cms", fv(cms / 1000, "F3"), "mm/N", "mechanical compliance of driver suspension")
        SpecRow(table, ri, "Kms", fv(kms, "F2"), "N/mm", "mechanical stiffness of driver suspension")
        SpecRow(table, ri, "Bl", fv(bl, "F3"), "N/A", "force factor (Bl product)")
        ' Lambda s, like L2, R2 and Qtp, always shows the dash because no value is read for it.
        SpecRow(table, ri, "Lambda s", notAvailable, "", "suspension creep factor")

        SpecBandRow(table, ri, "Loss factors")
        SpecRow(table, ri, "Qtp", notAvailable, "", "total Q-factor considering all losses")
        SpecRow(table, ri, "Qms", fv(qms, "F3"), "", "mechanical Q-factor of driver in free air considering Rms only")
        SpecRow(table, ri, "Qes", fv(qes, "F3"), "", "electrical Q-factor of driver in free air considering Re only")
        SpecRow(table, ri, "Qts", fv(qts, "F3"), "", "total Q-factor considering Re and Rms only")

        SpecBandRow(table, ri, "Other Parameters")
        SpecRow(table, ri, "Vas", fv(vas, "F2"), "l", "equivalent air volume of suspension")
        SpecRow(table, ri, "n0", fv(n0, "F3"), "%", "reference efficiency (2 pi-radiation using Re)")
        SpecRow(table, ri, "Lm", fv(lmRe, "F2"), "dB", "characteristic sound pressure level (at 1 m for 1 W @ Re)")
        SpecRow(table, ri, "Lnom", fv(lnom, "F2"), "dB", "nominal sensitivity (SPL at 1 m for 1 W @ Zn)")
        SpecRow(table, ri, "Sd", fv(sd, "F2"), unitSquareCm, "diaphragm area")

        Return table
    End Function

    ''' <summary>Reads one numeric parameter from the prediction output labels.</summary>
    Private Function SpecParam(ByVal designData As DesignTabData, ByVal key As String) As Double
        ' Double.TryParse uses the current culture; label text carrying units or other letters
        ' fails to parse, and a failed parse leaves v at 0, the same as a missing key or a null
        ' label.
        Dim v As Double = 0
        If designData.OutputLabels.ContainsKey(key) Then
            Dim lbl As TextBlock = designData.OutputLabels(key)
            If lbl IsNot Nothing Then Double.TryParse(lbl.Text.Trim(), v)
        End If
        Return v
    End Function

    ' ── Four-column layout with banded category rows ──
    Private Sub SpecHeaderRow(ByVal target As Grid, ByRef rowIdx As Integer, ByVal c0 As String, ByVal c1 As String, ByVal c2 As String, ByVal c3 As String)
        target.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim cells As String() = {c0, c1, c2, c3}
        For col As Integer = 0 To 3
            ' Header cells are bold, with a larger bottom margin than data rows to set them off.
            Dim t As New TextBlock With {.Text = cells(col), .FontSize = 12, .FontWeight = FontWeights.Bold, .Foreground = Brushes.Black, .Margin = New Thickness(4, 2, 8, 4)}
            Grid.SetRow(t, rowIdx) : Grid.SetColumn(t, col) : target.Children.Add(t)
        Next
        rowIdx += 1
    End Sub

    Private Sub SpecBandRow(ByVal target As Grid, ByRef rowIdx As Integer, ByVal title As String)
        target.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' The band is one Border spanning all four columns; its 8-unit top margin separates it
        ' from the previous group's rows.
        Dim band As New Border With {.Background = New SolidColorBrush(SpecGroupBand), .Margin = New Thickness(0, 8, 0, 2), .Padding = New Thickness(4, 1, 4, 1)}
        band.Child = New TextBlock With {.Text = title, .FontSize = 12, .FontWeight = FontWeights.SemiBold, .Foreground = Brushes.Black}
        Grid.SetRow(band, rowIdx) : Grid.SetColumn(band, 0) : Grid.SetColumnSpan(band, 4)
        target.Children.Add(band)
        rowIdx += 1
    End Sub

    Private Sub SpecRow(ByVal target As Grid, ByRef rowIdx As Integer, ByVal name As String, ByVal value As String, ByVal unit As String, ByVal comment As String)
        target.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Builds one wrapped black TextBlock; only the Value cell is made SemiBold, and wrapping
        ' lets long comments grow the row height instead of overflowing the Star column.
        Dim lbl As Func(Of String, Boolean, TextBlock) =
            Function(txt As String, bold As Boolean) New TextBlock With {
                .Text = txt, .FontSize = 12, .FontWeight = If(bold, FontWeights.SemiBold, FontWeights.Normal),
                .Foreground = Brushes.Black, .Margin = New Thickness(4, 1, 8, 1), .TextWrapping = TextWrapping.Wrap}
        Dim cells As TextBlock() = {lbl(name, False), lbl(value, True), lbl(unit, False), lbl(comment, False)}
        For col As Integer = 0 To 3
            Grid.SetRow(cells(col), rowIdx) : Grid.SetColumn(cells(col), col) : target.Children.Add(cells(col))
        Next
        rowIdx += 1
    End Sub


    ''' <summary>A row's selection-rail label: the formula symbol (LPM preferred),
    ''' with a small "(cold)" / "(warm)" suffix for split-op-point rows.</summary>
    Private Shared Function SpecRowRailLabel(ByVal row As SpecRowDef) As String
        ' The LPM symbol wins; an empty or null SymLPM falls back to SymLSI.
        Dim t As String = If(String.IsNullOrEmpty(row.SymLPM), row.SymLSI, row.SymLPM)
        ' Only the two large-signal operating points get a suffix, e.g. a warm row with symbol Re
        ' reads "Re (warm)"; other rows show the bare symbol.
        Select Case row.Op
            Case SpecOpPoint.LargeCold : t &= " (cold)"
            Case SpecOpPoint.LargeWarm : t &= " (warm)"
        End Select
        Return t
    End Function

    ''' <summary>Is a SPEC row selectable in this design right now? — spec
    ''' Availability: Steady rows are always selectable, Warm rows need a
    ''' Thermal run already done for the design, Cold rows require the
    ''' not-yet-built large-excursion engine.</summary>
    Private Function SpecRowEnabled(ByVal designData As DesignTabData, ByVal row As SpecRowDef) As Boolean
        ' These six availability kinds are always selectable; Warm depends on a Thermal readback;
        ' Cold and every other kind are never selectable here.
        Select Case row.Avail
            Case SpecAvail.Always, SpecAvail.PendingEngine, SpecAvail.GraphLive,
                 SpecAvail.PartText, SpecAvail.DrawDesignDriven, SpecAvail.NotesText
                Return True
            Case SpecAvail.Warm
                Return SpecThermalHasRun(designData)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>The SPEC row's availability reason, shown as the greyed row's
    ''' tool-tip, in FenneLio terms.</summary>
    Private Shared Function SpecGreyReason(ByVal row As SpecRowDef) As String
        ' Only consulted for rows SpecRowEnabled rejects, so the Warm message disappears once a
        ' Thermal readback exists.
        Select Case row.Avail
            Case SpecAvail.Warm : Return "Needs a Thermal run for this design"
            Case SpecAvail.Cold : Return "Large-excursion engine not yet available"
            Case SpecAvail.GraphFramed : Return "Graph is framed (not yet live)"
            Case SpecAvail.GraphSpeaDA : Return "FenneLio A feature"
            Case SpecAvail.GraphPending : Return "Not yet available"
            Case SpecAvail.DrawLinked : Return "Link box on the part page not yet available"
            Case SpecAvail.DrawAssembly : Return "Needs spider and diaphragm linked"
            Case Else : Return "Not available"
        End Select
    End Function

    ''' <summary>Has the design come through Thermal? — i.e. does a Thermal-run
    ''' readback exist (ReHot), the way a switch-on design's inputs exist only
    ''' after its Thermal has been done.</summary>
    Private Function SpecThermalHasRun(ByVal designData As DesignTabData) As Boolean
        ' The readback comes from the ThR_ReHot label; a missing control, a non-TextBlock or blank
        ' text all mean no Thermal run.
        If Not designData.Controls.ContainsKey("ThR_ReHot") Then Return False
        Dim lbl As TextBlock = TryCast(designData.Controls("ThR_ReHot"), TextBlock)
        If lbl Is Nothing OrElse String.IsNullOrWhiteSpace(lbl.Text) Then Return False
        ' Only a leading number counts: "6.8 Ohm" gives 6.8 and passes, "-1.2" fails the v > 0
        ' test, and text such as a dash or ".5" does not match, so the result is False.
        Dim m = System.Text.RegularExpressions.Regex.Match(lbl.Text.Trim(), "^-?\d+(\.\d+)?")
        Dim v As Double
        Return m.Success AndAlso Double.TryParse(m.Value, v) AndAlso v > 0
    End Function

    ''' <summary>Re-sets every row checkbox's enabled state + tooltip. Called on
    ''' every Specifications-page render so a mid-session change is reflected.</summary>
    Private Sub RefreshSpecRowAvailability(ByVal designData As DesignTabData)
        ' Walks the master row list rather than the rail, skipping rows whose checkbox is not
        ' registered; because it runs on every render, Warm rows become selectable as soon as a
        ' Thermal readback appears. Existing ticks are left as they are, even on rows that become
        ' disabled.
        For Each row As SpecRowDef In SpecMasterRows()
            Dim key As String = "SPEC_Row_" & row.Key
            If designData.Controls.ContainsKey(key) Then
                Dim cb As CheckBox = TryCast(designData.Controls(key), CheckBox)
                If cb IsNot Nothing Then
                    Dim en As Boolean = SpecRowEnabled(designData, row)
                    cb.IsEnabled = en
                    cb.ToolTip = If(en, row.Comment, SpecGreyReason(row))
                End If
            End If
        Next
    End Sub

    ''' <summary>Ticks exactly the rows named in the template (silently — no
    ''' drift flagging while a template is being written to the rail).</summary>
    Private Sub ApplySpecTemplate(ByVal designData As DesignTabData, ByVal keys As HashSet(Of String))
        ' While the flag is True, SpecRowToggled ignores the Checked/Unchecked events these
        ' assignments raise.
        _specApplyingTemplate = True
        For Each row As SpecRowDef In SpecMasterRows()
            Dim key As String = "SPEC_Row_" & row.Key
            If designData.Controls.ContainsKey(key) Then
                Dim cb As CheckBox = TryCast(designData.Controls(key), CheckBox)
                ' Rows absent from keys are unticked, so the result is exactly the template, not a
                ' union with earlier ticks; keys with no registered row are ignored, and disabled
                ' rows are ticked too since IsEnabled is not checked.
                If cb IsNot Nothing Then cb.IsChecked = keys.Contains(row.Key)   ' ← Unchecked handler: no-op while _specApplyingTemplate
            End If
        Next
        _specApplyingTemplate = False
    End Sub

    ''' <summary>Any rail-tick toggle: while a fixed template is selected,
    ''' hand-editing it drifts the combo to "Custom" (design-desktop behavior).</summary>
    Private Sub SpecRowToggled(ByVal designData As DesignTabData)
        If _specApplyingTemplate Then Exit Sub
        Dim cbo As ComboBox = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cbo Is Nothing Then Exit Sub
        ' A selected item that is not a String yields Nothing, which matches neither branch; the
        ' buttons are still refreshed.
        Dim tpl As String = TryCast(cbo.SelectedItem, String)
        ' Hand-editing a built-in Klippel template switches the combo to "Custom". Setting
        ' SelectedItem raises SelectionChanged synchronously, so the guard is already True while
        ' SpecTemplateChanged runs for this switch.
        If tpl = "Klippel LPM" OrElse tpl = "Klippel LSI" Then
            _specApplyingTemplate = True
            cbo.SelectedItem = "Custom"
            _specApplyingTemplate = False
            ' "Custom" is never marked modified, so any earlier dirty state is dropped with the
            ' switch.
            _specTemplateDirty = False
        ElseIf tpl IsNot Nothing AndAlso tpl <> "Custom" Then
            _specTemplateDirty = True   ' "(modified)" flag; the Custom entry stays clean
        End If
        ' Runs on every hand toggle, including ones that leave the template selection unchanged.
        UpdateTemplateButtons(designData)
    End Sub

End Class
