Option Strict On
Option Explicit On

Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports Microsoft.Win32

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

    ' ════════════════════════════════════════════════════════════════════════
    '  SLOT RENDERING
    '  These subs handle the current ↔ stored transfer and tab UI.
    ' ════════════════════════════════════════════════════════════════════════

    ' Read all current UI field values into _slots(_currentSlot).
    ' Call this before switching away from a slot.
    Private Sub CurrentToSlotData()
        ' Before the control has loaded, nothing is copied, so the slot keeps the values it
        ' already holds instead of taking whatever the unloaded controls contain.
        If Not IsLoaded Then Exit Sub
        Dim d As DesignSlotData = _slots(_currentSlot)
        d.TargetRe = txtTargetRe.Text.Trim()
        d.ConeSize = GetComboText(cboConeSize)
        ' Sd is stored in square metres. SdBoxToStoredM2 converts from the unit shown in the box,
        ' and SlotDataToUI reverses this with StoredM2ToSdBox, so the two conversions must stay
        ' inverse for a slot to survive a round trip.
        d.TargetSd = SdBoxToStoredM2(txtTargetSd.Text)
        d.TargetQms = txtTargetQms.Text.Trim()
        d.TargetTotalVol = txtTargetTotalVol.Text.Trim()
        d.TargetQrip = txtTargetQrip.Text.Trim()
        ' The vented box type index is always stored as 0, whatever the UI shows.
        d.VentedBoxTypeIndex = 0
        d.VentedAlignmentIndex = cboVentedAlignment.SelectedIndex
        d.TargetMmd = txtTargetMmd.Text.Trim()
        d.TargetXmax = txtTargetXmax.Text.Trim()
        d.TargetF3Low = txtTargetF3Low.Text.Trim()
        d.TargetF3High = txtTargetF3High.Text.Trim()
        d.PRSd = SdBoxToStoredM2(txtPR_SdPR.Text)
        d.VentDia = txtVentDia.Text.Trim()
        d.VentDia2 = txtVentDia2.Text.Trim()
        d.EncType = GetSelectedEnclosureType()
        Dim ginput As Double
        ' The input voltage is only overwritten when the box parses to a positive number. Blank,
        ' zero, negative or unparsable text leaves the slot's previous voltage in place.
        If Double.TryParse(txtEginput.Text, NumberStyles.Float, CultureInfo.InvariantCulture, ginput) AndAlso ginput > 0 Then d.InputVoltage = ginput
    End Sub

    ' Write _slots(slotIndex) values into all UI controls.
    ' Suppresses _isLoading so combo-change events do not recalculate.
    Private Sub SlotDataToUI(slotIndex As Integer)
        ' While _isLoading is True, Calculate returns at once. Each control assignment below can
        ' fire change events, and without this flag they would recalculate on a half-loaded mix of
        ' old and new values.
        _isLoading = True
        Dim d As DesignSlotData = _slots(slotIndex)
        Try
            txtTargetRe.Text = d.TargetRe
            cboConeSize.Text = d.ConeSize
            txtTargetSd.Text = StoredM2ToSdBox(d.TargetSd)
            txtTargetQms.Text = d.TargetQms
            txtTargetTotalVol.Text = d.TargetTotalVol
            txtTargetQrip.Text = d.TargetQrip
            If cboVentedAlignment IsNot Nothing Then
                ' A stored index of -1, meaning no selection, is clamped to 0 so the combo always
                ' shows the first alignment.
                cboVentedAlignment.SelectedIndex = Math.Max(0, d.VentedAlignmentIndex)
            End If
            txtTargetMmd.Text = d.TargetMmd
            txtTargetXmax.Text = d.TargetXmax
            txtTargetF3Low.Text = d.TargetF3Low
            txtTargetF3High.Text = d.TargetF3High
            txtPR_SdPR.Text = StoredM2ToSdBox(d.PRSd)
            txtVentDia.Text = d.VentDia
            txtVentDia2.Text = d.VentDia2
            SetEnclosureType(d.EncType)
            ' The "G" format gives the shortest round-trip text, so 2.83 is written back as
            ' "2.83".
            txtEginput.Text = d.InputVoltage.ToString("G", CultureInfo.InvariantCulture)
            ' An unnamed slot is labelled by its number, for example "Slot 3".
            lblDesignName.Text = If(d.DesignName <> "", d.DesignName, $"Slot {slotIndex}")
        Finally
            ' Finally resets the flag even if a setter throws; otherwise every later Calculate
            ' call would be silently skipped.
            _isLoading = False
        End Try
    End Sub

    ' ── Tab switching ─────────────────────────────────────────────────────

    ' Switch to slot n (1–6): save current → load target → calculate.
    Private Sub SetActiveSlot(slotIndex As Integer)
        ' Slots are numbered 1 to 6, and any other index is ignored. _slots and _slotOpen are
        ' indexed directly by slot number.
        If slotIndex < 1 OrElse slotIndex > 6 Then Return
        ' The current form must be flushed before _currentSlot changes. If the order were
        ' reversed, the edits would be written into the slot being switched to.
        CurrentToSlotData()
        _currentSlot = slotIndex
        _slotOpen(slotIndex) = True
        ' A slot with data is loaded and recalculated. An empty slot gets defaults from NewDesign,
        ' which runs Calculate itself.
        If _slots(_currentSlot).HasInformation Then
            SlotDataToUI(_currentSlot)
            Calculate()
        Else
            NewDesign()
        End If
        HighlightActiveSlot()
        UpdateStatusBar()
    End Sub

    ' Restyle the visible tab chips: bright for active, muted for inactive,
    ' hidden for closed slots.
    Private Sub HighlightActiveSlot()
        ' The chip array may not exist yet while the tabs are still being built, so restyling is
        ' skipped.
        If _tabChips Is Nothing Then Return
        Dim activeBrush = New SolidColorBrush(Color.FromRgb(CByte(14), CByte(165), CByte(233)))   ' #0EA5E9
        Dim notActiveBrush = New SolidColorBrush(Color.FromRgb(CByte(51), CByte(65), CByte(85)))    ' #334155
        ' Chip and button index i belong to slot i + 1.
        For i As Integer = 0 To _tabChips.Length - 1
            Dim slotIndex As Integer = i + 1
            Dim d As DesignSlotData = _slots(slotIndex)

            ' Show/hide the chip (closing hides a slot).
            _tabChips(i).Visibility = If(_slotOpen(slotIndex), Visibility.Visible, Visibility.Collapsed)

            ' Update label: Content holds the text, with a marker for unsaved changes.
            Dim label As String = If(d.DesignName <> "", d.DesignName, $"Design {slotIndex}")
            ' A slot with content that has not been saved gets a trailing marker, so a design
            ' named "Bass" shows as "Bass *".
            Dim dirty As String = If(d.HasInformation AndAlso Not d.IsSaved, " *", "")
            _tabButtons(i).Content = label & dirty
            ' The tooltip shows the full file path when the design has one; otherwise it repeats
            ' the label.
            _tabButtons(i).ToolTip = If(d.FileName <> "", d.FileName, label)

            ' Only the chip of _currentSlot gets the bright brush and white text; all other
            ' visible chips get the muted pair.
            If slotIndex = _currentSlot Then
                _tabChips(i).Background = activeBrush
                _tabButtons(i).Foreground = Brushes.White
            Else
                _tabChips(i).Background = notActiveBrush
                _tabButtons(i).Foreground = New SolidColorBrush(Color.FromRgb(CByte(203), CByte(213), CByte(225)))
            End If
        Next
    End Sub

    ' ── Button handlers ───────────────────────────────────────────────────

    Private Sub btnTab_Click(sender As Object, e As RoutedEventArgs)
        ' Tag holds slotIndex 1–6.
        Dim slotIndex As Integer = CInt(CType(sender, Button).Tag)
        ' The Tag value is converted with CInt, so each tab button's Tag must hold its slot
        ' number.
        SetActiveSlot(slotIndex)
    End Sub

    ''' <summary>
    ''' The lowest-numbered closed slot is reused. SetActiveSlot saves the current tab first, then
    ''' fills the new slot with defaults because its data is empty.
    ''' </summary>
    Private Sub btnTabAdd_Click(sender As Object, e As RoutedEventArgs)
        ' Open the first closed slot.
        For i As Integer = 1 To 6
            If Not _slotOpen(i) Then
                _slotOpen(i) = True
                SetActiveSlot(i)
                Return
            End If
        Next
        ' This is reached only when every slot from 1 to 6 is already open.
        MessageBox.Show($"All {6} design slots are open.", "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub btnTabClose_Click(sender As Object, e As RoutedEventArgs)
        ' The close button's Tag carries its slot number. CloseTab itself rejects numbers outside
        ' 1–6 and slots that are already closed.
        CloseTab(CInt(CType(sender, Button).Tag))
    End Sub

    ' ── Per-tab context menu (rename) ─────────────────────────────────────

    Private Sub AttachTabContextMenus()
        ' Each menu item carries its slot number in Tag, so a tab can be renamed without first
        ' making it the active one.
        For i As Integer = 0 To _tabButtons.Length - 1
            Dim slotIndex As Integer = i + 1
            Dim cm As New ContextMenu()
            Dim miRename As New MenuItem() With {.Header = "Rename…", .Tag = slotIndex}
            AddHandler miRename.Click, AddressOf RenameTab_Click
            cm.Items.Add(miRename)
            _tabButtons(i).ContextMenu = cm
        Next
    End Sub

    Private Sub RenameTab_Click(sender As Object, e As RoutedEventArgs)
        ' The slot comes from the menu item, not from _currentSlot, so renaming an inactive tab
        ' edits that tab's data directly.
        Dim slotIndex As Integer = CInt(CType(sender, MenuItem).Tag)
        Dim d As DesignSlotData = _slots(slotIndex)
        Dim current As String = If(d.DesignName <> "", d.DesignName, $"Design {slotIndex}")

        ' Simple inline rename dialog.
        Dim dlg As New Window() With {
            .Title = "Rename Design",
            .Width = 300,
            .Height = 140,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Owner = Window.GetWindow(Me),
            .Background = New SolidColorBrush(Color.FromRgb(CByte(30), CByte(41), CByte(59))),
            .ResizeMode = ResizeMode.NoResize
        }
        ' The dialog is built in code: a label, a text box and an OK/Cancel row stacked
        ' vertically.
        Dim sp As New StackPanel With {.Margin = New Thickness(14)}
        Dim lbl As New TextBlock With {
            .Text = "Design name",
            .Foreground = New SolidColorBrush(Color.FromRgb(CByte(203), CByte(213), CByte(225))),
            .Margin = New Thickness(0, 0, 0, 4)
        }
        Dim tb As New TextBox With {.Text = current, .FontSize = 13}
        Dim btnRow As New StackPanel With {.Orientation = Orientation.Horizontal,
                                            .HorizontalAlignment = HorizontalAlignment.Right,
                                            .Margin = New Thickness(0, 12, 0, 0)}
        ' IsDefault makes Enter press OK, and IsCancel makes Esc or Cancel close the dialog with a
        ' False result, so only OK needs a handler.
        Dim ok As New Button With {.Content = "OK", .Width = 64, .Margin = New Thickness(0, 0, 8, 0), .IsDefault = True}
        Dim cancel As New Button With {.Content = "Cancel", .Width = 64, .IsCancel = True}
        ' Setting DialogResult closes the modal window and makes ShowDialog return True.
        AddHandler ok.Click, Sub(o As Object, args As RoutedEventArgs) dlg.DialogResult = True
        btnRow.Children.Add(ok) : btnRow.Children.Add(cancel)
        sp.Children.Add(lbl) : sp.Children.Add(tb) : sp.Children.Add(btnRow)
        dlg.Content = sp
        ' The existing name is selected so typing replaces it outright.
        tb.SelectAll() : tb.Focus()
        ' ShowDialog returns a nullable Boolean, so comparing with True treats both a False result
        ' and Nothing as cancel. A blank or whitespace-only name is ignored and the old name kept.
        If dlg.ShowDialog() = True AndAlso tb.Text.Trim() <> "" Then
            d.DesignName = tb.Text.Trim()
            ' A rename counts as an unsaved edit: the tab gains the "*" marker, and closing the
            ' tab will prompt to save.
            d.HasInformation = True
            d.IsSaved = False
            ' The header label shows only the active design, so it is updated only when the
            ' renamed slot is current.
            If slotIndex = _currentSlot Then lblDesignName.Text = d.DesignName
            If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then
                ' The Big Graph curve for this slot is renamed so its legend matches the tab.
                _bigGraphWin.RenameCurve(slotIndex, d.DesignName)
            End If
            HighlightActiveSlot() : UpdateStatusBar()
        End If
    End Sub

    ' Prompt save if needed, then set _slotOpen(n)=False, reset data to
    ' default, hide the chip. If n was _currentSlot, finds the next open
    ' slot to switch to; if none, opens slot 1 with fresh defaults.
    Private Sub CloseTab(n As Integer)
        ' Out-of-range numbers and slots that are already closed are ignored, so a repeated close
        ' does nothing.
        If n < 1 OrElse n > 6 OrElse Not _slotOpen(n) Then Exit Sub

        ' Flush form state into the slot before we inspect it.
        ' Without this, typed-but-uncalculated changes would be invisible to the
        ' prompt, and NewDesign() on activation could overwrite a freshly-saved
        ' file on disk (because _slots(n).FileName would be stale/default).
        If n = _currentSlot Then CurrentToSlotData()
        Dim d As DesignSlotData = _slots(n)

        ' Prompt save if the design has been edited but never saved.
        If d.HasInformation AndAlso Not d.IsSaved Then
            Dim design As String = If(d.DesignName <> "", d.DesignName, $"Design {n}")
            Dim res As MessageBoxResult =
                MessageBox.Show($"Save changes to '{design}' before closing this design?",
                                "Reverse FenneLio", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

            ' Cancel leaves the slot open and untouched.
            If res = MessageBoxResult.Cancel Then Exit Sub

            If res = MessageBoxResult.Yes Then
                ' Save in place if the design already has a known file;
                ' otherwise prompt for a location.
                If d.FileName <> "" Then
                    ' A design that already has a file is overwritten in place without asking for
                    ' a location.
                    WriteDesignFile(d, d.FileName)
                Else
                    Dim sfd As New SaveFileDialog() With {
                        .Filter = FILE_FILTER, .DefaultExt = FILE_EXT,
                        .Title = $"Save '{design}'"
                    }
                    ' Cancelling the file picker aborts the whole close, so the unsaved design
                    ' stays open.
                    If sfd.ShowDialog() <> True Then Exit Sub   ' cancelled → abort close
                    WriteDesignFile(d, sfd.FileName)
                End If
                ' If the save itself did not complete (e.g. file write error),
                ' d.IsSaved remains False and we abort so the user does not
                ' lose their design without knowing the save failed.
                If Not d.IsSaved Then Exit Sub
            End If
        End If

        ' ── Close the slot ──────────────────────────────────────────────
        _slots(n) = New DesignSlotData()
        ' The slot was replaced above with fresh default data, so its name, file name and saved
        ' state are gone. Reopening the slot later starts from defaults.
        _slotOpen(n) = False

        ' Remove the curve from Big Graph if the window is open.
        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then
            ' The closed slot's curve is removed so the Big Graph shows only open designs.
            _bigGraphWin.RemoveCurve(n)
        End If

        ' Closing an inactive tab leaves the current design and the form as they are.
        If n = _currentSlot Then
            ' Find next open slot to switch to.
            Dim nextOpen As Integer = 0
            ' The lowest-numbered open slot becomes the new current one; for example, closing slot
            ' 2 while slots 4 and 5 are open switches to slot 4.
            For i As Integer = 1 To 6
                If _slotOpen(i) Then
                    nextOpen = i : Exit For
                End If
            Next
            ' If no slot is left open, slot 1 is reopened with defaults, so there is always
            ' exactly one active design.
            If nextOpen = 0 Then
                _slotOpen(1) = True
                _currentSlot = 1
                NewDesign()
            Else
                _currentSlot = nextOpen
                If _slots(nextOpen).HasInformation Then
                    SlotDataToUI(nextOpen) : Calculate()
                Else
                    NewDesign()
                End If
            End If
        End If

        ' Chips are restyled in every case, because the closed chip must be hidden even when the
        ' current slot did not change.
        HighlightActiveSlot()
        UpdateStatusBar()
    End Sub


    ' ── New design ────────────────────────────────────────────────────────

    Private Sub NewDesign()
        ' Prompt-or-discard any unsaved changes in the current tab so the
        ' design isn't silently lost when the controls revert to defaults.
        If Not CheckForUnsavedChanges() Then Return

        ' Reset the controls to fresh defaults.
        _isLoading = True
        ' _isLoading suppresses recalculation while the defaults below are written one by one; a
        ' single Calculate runs at the end.
        Try
            cboEnclosureType.SelectedIndex = 1
            txtTargetRe.Text = "6"
            ' A doubled quote inside a Visual Basic string gives one literal quote, so this sets
            ' the text to 10" (inches).
            cboConeSize.Text = "10"""
            ' The default Sd is given in square metres, and FormatSdForDisplay converts it to the
            ' unit the box currently shows.
            txtTargetSd.Text = FormatSdForDisplay(0.034)
            txtTargetQms.Text = "4.5"
            txtTargetTotalVol.Text = "1.5"
            txtTargetQrip.Text = "0.707"
            If cboVentedAlignment IsNot Nothing Then cboVentedAlignment.SelectedIndex = 0
            txtTargetMmd.Text = "50"
            txtTargetXmax.Text = "8"
            txtTargetF3Low.Text = "45"
            txtTargetF3High.Text = "200"
            txtEginput.Text = "2.83"
        Finally
            _isLoading = False
        End Try
        ' The slot is marked as used so tab tracking treats it as a live design. Clearing FileName
        ' means a later save asks for a location instead of overwriting a file from the previous
        ' design in this slot.
        _slots(_currentSlot).HasInformation = True
        _slots(_currentSlot).FileName = ""
        _slots(_currentSlot).DesignName = ""
        lblDesignName.Text = "New Design"
        ' This runs after _isLoading is cleared, so the enclosure-specific controls match the
        ' default type before Calculate reads them.
        UpdateEnclosureUI()
        Calculate()
        HighlightActiveSlot() : UpdateStatusBar()
        txtTargetRe.Focus()
    End Sub

    ' ── Result helpers (used internally before/after calculation) ─────────

    Private Sub ClearResults()
        ' Clearing this flag marks that no valid result is on screen; SetCalculationStatus(False)
        ' below updates the status display to match.
        _calculationIsOK = False
        lblDCRdisp.Text = "—"
        lblFoDisp.Text = "—"
        lblQtsDisp.Text = "—"
        lblQesDisp.Text = "—"
        lblQmsDisp.Text = "—"
        lblVasDisp.Text = "—"
        lblBLTMDisp.Text = "—"
        lblXmaxDisp.Text = "—"
        lblBLReDisp.Text = "—"
        lblMmsDisp.Text = "—"
        lblCmsNMDisp.Text = "—"
        lblSPLo283Disp.Text = "—"
        lblEnc1Disp.Text = "—"
        lblEnc2Disp.Text = "—"
        lblEnc3Disp.Text = "—"
        lblEnc4Disp.Text = "—"
        lblEnc5Disp.Text = "—"
        lblEnc6Disp.Text = "—"
        lblEnc7Disp.Text = "—"
        ' This label is cleared to an empty string rather than the dash used for the result cells.
        lblSPLzero.Text = ""
        SetCalculationStatus(False)
        DrawEmptyGraphs()
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    '  MAIN CALCULATION DISPATCHER  (called by all event handlers)
    ' ════════════════════════════════════════════════════════════════════════

    Public Sub Calculate()
        ' Calculate does nothing while controls are being loaded programmatically or before the
        ' control is in the visual tree. This is the guard that SlotDataToUI and NewDesign rely
        ' on.
        If _isLoading OrElse Not IsLoaded Then Return
        ' Mark this design slot as having visible information (used by tab tracking).
        _slots(_currentSlot).HasInformation = True
        ' Vented, passive radiator and augmented PR share VentedCalc, and both bandpass types
        ' share BandpassCalc. An enclosure type not listed here leaves the previous results on
        ' screen.
        Select Case GetSelectedEnclosureType()
            Case EnclosureType.InfiniteBaffle : InfiniteBaffleCalc()
            Case EnclosureType.Sealed : SealedCalc()
            Case EnclosureType.SealedActiveEQ : SealedActiveEQCalc()
            Case EnclosureType.HighBL : HighBLCalc()
            Case EnclosureType.CurrentOptBW : CurrentOptBWCalc()
            Case EnclosureType.TransmissionLine : TransmissionLineCalc()
            Case EnclosureType.TappedHorn : TappedHornCalc()
            Case EnclosureType.Vented,
                 EnclosureType.PassiveRadiator,
                 EnclosureType.AugmentedPR : VentedCalc()
            Case EnclosureType.Bandpass1Vent,
                 EnclosureType.Bandpass2Vents : BandpassCalc()
        End Select
        ' Update Big Graph if it is open, using a low-priority dispatcher
        ' callback so the graph is drawn after the status bar has been updated.
        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then
            ' Background priority runs after pending layout and render work on the dispatcher, so
            ' the main labels appear first and the Big Graph catches up afterwards.
            Dispatcher.BeginInvoke(New Action(AddressOf PushActiveCurveToBigGraph),
                                   System.Windows.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    '  INFINITE BAFFLE
    ' ════════════════════════════════════════════════════════════════════════

    Private Sub InfiniteBaffleCalc()
        ' Total volume is not required for an infinite baffle. Any blank required field clears the
        ' results without a status message; only parse and calculation errors write to lblStatus.
        If String.IsNullOrWhiteSpace(txtTargetF3Low.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetRe.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetSd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQms.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetMmd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetXmax.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQrip.Text) Then
            ClearResults()
            Return
        End If

        Dim inp As New ReverseCalcs.SealedInputs()
        Try
            ' Invariant culture means a dot is always the decimal separator, so "0.707" parses on
            ' any locale. Text with a comma decimal throws and is caught below as a parse error.
            inp.F3 = Double.Parse(txtTargetF3Low.Text, CultureInfo.InvariantCulture)
            inp.Vab = 0 ' Vab is not used here
            inp.Re = Double.Parse(txtTargetRe.Text, CultureInfo.InvariantCulture)
            ' ParseSdToM2 turns the displayed Sd into square metres, the same unit the slot
            ' stores.
            inp.Sd = ParseSdToM2(txtTargetSd.Text)
            inp.Qms = Double.Parse(txtTargetQms.Text, CultureInfo.InvariantCulture)
            inp.Mmd = Double.Parse(txtTargetMmd.Text, CultureInfo.InvariantCulture)
            inp.Xmax = Double.Parse(txtTargetXmax.Text, CultureInfo.InvariantCulture)
            ' The rip factor from the Qrip box is passed in the Qtc field.
            inp.Qtc = Double.Parse(txtTargetQrip.Text, CultureInfo.InvariantCulture)  ' Rip factor
            Dim ginput As Double
            ' The voltage box is parsed with the invariant culture. When it does not parse, 2.83 is
            ' used without any error shown.
            inp.Eg = If(Double.TryParse(txtEginput.Text, NumberStyles.Float, CultureInfo.InvariantCulture, ginput), ginput, 2.83)
            ' The axis settings come from lookup tables by index. An index outside a table throws
            ' inside this Try and is reported as a parse error.
            inp.LowFreq = FREQ_LOW_VALUES(_freqLowIndex)
            inp.HighFreq = FREQ_HIGH_VALUES(_freqHighIndex)
            inp.DbPerDiv = DB_DIV_VALUES(_dbDivIndex)
            inp.OhmsPerDivOverride = OHMS_DIV_VALUES(_ohmsDivIndex)
            ' Index 0 passes 0 instead of the table's first entry; any other index passes the
            ' table value.
            inp.ExcursionScale = If(_excursionScaleIndex > 0, EXCURSION_SCALES(_excursionScaleIndex), 0)
        Catch ex As Exception
            lblStatus.Text = "Parse error: " & ex.Message
            ClearResults()
            Return
        End Try

        Dim res As ReverseCalcs.SealedResults = ReverseCalcs.CalculateInfiniteBaffle(inp)
        ' A result marked invalid shows its own message and blanks every result cell, so no stale
        ' figures remain next to the error.
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults()
            Return
        End If

        ' AutoRound returns display text, so every cell goes through the same rounding rule.
        lblDCRdisp.Text = ReverseCalcs.AutoRound(res.Re)
        lblFoDisp.Text = ReverseCalcs.AutoRound(res.Fo)
        lblQtsDisp.Text = ReverseCalcs.AutoRound(res.Qts)
        lblQesDisp.Text = ReverseCalcs.AutoRound(res.Qes)
        lblQmsDisp.Text = ReverseCalcs.AutoRound(res.Qms)
        ' The same result is shown in cubic feet or litres depending on _vasShowCuft, and the unit
        ' label is switched to match.
        lblVasDisp.Text = If(_vasShowCuft, ReverseCalcs.AutoRound(res.VasCuft), ReverseCalcs.AutoRound(res.VasL))
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        lblBLTMDisp.Text = ReverseCalcs.AutoRound(res.BL)
        lblXmaxDisp.Text = ReverseCalcs.AutoRound(res.Xmax)
        lblBLReDisp.Text = ReverseCalcs.AutoRound(res.BLRe)
        lblMmsDisp.Text = ReverseCalcs.AutoRound(res.MmsG)
        lblCmsNMDisp.Text = ReverseCalcs.AutoRound(res.CmsUMN)
        lblSPLo283Disp.Text = ReverseCalcs.AutoRound(res.SPL283)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Pemax)    ' Pemax displayed in enc1 cell for InfBaffle
        SetCalculationStatus(True)
        ' The last inputs and results are cached for later use, and the vented and bandpass caches
        ' are cleared so only the sealed-family pair is current.
        _lastInp = inp : _lastRes = res
        _lastVentedInp = Nothing : _lastVentedRes = Nothing
        _lastBPInp = Nothing : _lastBPRes = Nothing

        ' The graph is drawn on a later dispatcher pass so the figures update first. The lambda
        ' captures this run's inp, so the graph matches the labels just written.
        If _graphOn Then
            Dispatcher.BeginInvoke(New Action(Sub() DrawGraph(inp, res)))
        End If
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    '  SEALED
    ' ════════════════════════════════════════════════════════════════════════

    Private Sub SealedCalc()
        ' Unlike the infinite baffle, the sealed calculation also requires the total box volume.
        If String.IsNullOrWhiteSpace(txtTargetF3Low.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetTotalVol.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetRe.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetSd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQms.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetMmd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetXmax.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQrip.Text) Then
            ClearResults()
            Return
        End If

        Dim inp As New ReverseCalcs.SealedInputs()
        Try
            inp.F3 = Double.Parse(txtTargetF3Low.Text, CultureInfo.InvariantCulture)
            ' Vab is taken from the total-volume box; the infinite baffle sets it to 0.
            inp.Vab = Double.Parse(txtTargetTotalVol.Text, CultureInfo.InvariantCulture)
            inp.Re = Double.Parse(txtTargetRe.Text, CultureInfo.InvariantCulture)
            inp.Sd = ParseSdToM2(txtTargetSd.Text)
            inp.Qms = Double.Parse(txtTargetQms.Text, CultureInfo.InvariantCulture)
            inp.Mmd = Double.Parse(txtTargetMmd.Text, CultureInfo.InvariantCulture)
            inp.Xmax = Double.Parse(txtTargetXmax.Text, CultureInfo.InvariantCulture)
            inp.Qtc = Double.Parse(txtTargetQrip.Text, CultureInfo.InvariantCulture)  ' Rip factor
            ' The box loss and fill settings come from stored defaults, not from any field on this
            ' form.
            inp.Ql = _defaultQl
            inp.Qmc = _defaultQmc
            inp.Pfill = _defaultPFil
            inp.AutoLoss = _defaultAutoLoss
            Dim ginput As Double
            inp.Eg = If(Double.TryParse(txtEginput.Text, NumberStyles.Float, CultureInfo.InvariantCulture, ginput), ginput, 2.83)
            inp.LowFreq = FREQ_LOW_VALUES(_freqLowIndex)
            inp.HighFreq = FREQ_HIGH_VALUES(_freqHighIndex)
            inp.DbPerDiv = DB_DIV_VALUES(_dbDivIndex)
            inp.OhmsPerDivOverride = OHMS_DIV_VALUES(_ohmsDivIndex)
            inp.ExcursionScale = If(_excursionScaleIndex > 0, EXCURSION_SCALES(_excursionScaleIndex), 0)
        Catch ex As Exception
            lblStatus.Text = "Parse error: " & ex.Message
            ClearResults()
            Return
        End Try

        Dim res As ReverseCalcs.SealedResults = ReverseCalcs.CalculateSealed(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults()
            Return
        End If

        lblDCRdisp.Text = ReverseCalcs.AutoRound(res.Re)
        lblFoDisp.Text = ReverseCalcs.AutoRound(res.Fo)
        lblQtsDisp.Text = ReverseCalcs.AutoRound(res.Qts)
        lblQesDisp.Text = ReverseCalcs.AutoRound(res.Qes)
        lblQmsDisp.Text = ReverseCalcs.AutoRound(res.Qms)
        lblVasDisp.Text = If(_vasShowCuft, ReverseCalcs.AutoRound(res.VasCuft), ReverseCalcs.AutoRound(res.VasL))
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        lblBLTMDisp.Text = ReverseCalcs.AutoRound(res.BL)
        lblXmaxDisp.Text = ReverseCalcs.AutoRound(res.Xmax)
        lblBLReDisp.Text = ReverseCalcs.AutoRound(res.BLRe)
        lblMmsDisp.Text = ReverseCalcs.AutoRound(res.MmsG)
        lblCmsNMDisp.Text = ReverseCalcs.AutoRound(res.CmsUMN)
        lblSPLo283Disp.Text = ReverseCalcs.AutoRound(res.SPL283)
        ' For sealed, the first enclosure cell shows Alpha and Pemax moves to the second cell; the
        ' infinite baffle puts Pemax in the first.
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Alpha)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        SetCalculationStatus(True)
        _lastInp = inp : _lastRes = res
        ' The shape and drive gain caches are cleared along with the vented and bandpass caches.
        _lastShapeGain = Nothing : _lastDriveGain = Nothing
        _lastVentedInp = Nothing : _lastVentedRes = Nothing
        _lastBPInp = Nothing : _lastBPRes = Nothing

        If _graphOn Then
            Dispatcher.BeginInvoke(New Action(Sub() DrawGraph(inp, res)))
        End If
    End Sub


End Class
