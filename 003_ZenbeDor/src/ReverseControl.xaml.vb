Imports System.Globalization
Imports System.IO
Imports System.ComponentModel
Imports System.Text
Imports FenneLio.Data
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports ZenbeDor.Physics
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Input

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

    Private Const IMPORT_FILTER As String = "Legacy Reverse FenneLio Design — VB6 (*.rsd)|*.rsd|All Files (*.*)|*.*"

    ' Graph-control constant tables (mirror the VB6 array indices 0..n).

    ' -----------------------------------------------------------------------
    '  State
    ' -----------------------------------------------------------------------

    ' Display unit for Sd: "m2" (metres²) or "cm2"

    ' --- per-design graph settings ---
    ' The values above are the ACTIVE working copies; they are captured into and
    ' applied from the set's graph settings via Capture/ApplyGraphSettings.

    ' Impedance ohms/div values. "0" = A Ω (auto)

    ' Excursion full-scale values

    ' Unit flag for the Vas TextBlock: True = ft³, False = L

    ' Backing design store — Sd lookup by cone size.

    ''' <summary>
    ''' Kept so the big-graph button can reuse an open window; IsLoaded is False once it has closed,
    ''' and then a new window is built.
    ''' </summary>
    Private _bigGraphWin As BigGraphWindow


    ' -----------------------------------------------------------------------
    '  Design set save/load  (VB6 RSveso/RSapri equivalent)
    ' -----------------------------------------------------------------------
    Public Sub LoadSetFromFolder(ByVal folderPath As String)
        ' The folder is recognised only by this manifest file name; the design files it lists are
        ' resolved relative to the folder.
        Dim manifestFile As String = IO.Path.Combine(folderPath, "RSState.json")
        If Not IO.File.Exists(manifestFile) Then
            Throw New Exception("No RSState.json found — not a Reverse FenneLio design set folder")
        End If
        Dim manifest As RSStateFile = ReverseFileIO.StateFromJson(IO.File.ReadAllText(manifestFile))
        If manifest Is Nothing OrElse manifest.Slots Is Nothing Then
            Throw New Exception("Invalid RSState.json")
        End If

        ' Every slot is reset first, so a slot the manifest does not list ends up empty and closed
        ' rather than keeping the previous set's design.
        For i As Integer = 1 To 6
            _slots(i) = New DesignSlotData()
            _slotOpen(i) = False
        Next

        Dim missing As New List(Of String)
        For Each ss As RSStateSlot In manifest.Slots
            ' Entries outside 1..6 are skipped silently. If two entries name the same slot, the
            ' later one overwrites the earlier.
            If ss.Slot < 1 OrElse ss.Slot > 6 Then Continue For
            Dim designPath As String = IO.Path.Combine(folderPath, ss.File)
            ' A missing or unreadable design does not abort the load; its name is collected and
            ' reported in one warning at the end.
            If Not IO.File.Exists(designPath) Then
                missing.Add(ss.File)
                Continue For
            End If

            Dim df As RSDesignFile = ReverseFileIO.LoadDesign(designPath)
            If df Is Nothing OrElse df.Design Is Nothing Then
                missing.Add(ss.File)
                Continue For
            End If

            ' Loaded designs carry their full path and are flagged saved, so the status bar shows
            ' no " *" marker and the file can be written back under the same name.
            df.Design.FileName = designPath
            df.Design.IsSaved = True
            df.Design.HasInformation = True
            _slots(ss.Slot) = df.Design
            _slotOpen(ss.Slot) = True
        Next

        ' set-level config comes from the manifest
        ApplyLossSettings(manifest.Losses)
        ' Passing Nothing to either Apply method keeps the current loss and graph values.
        ApplyGraphSettings(manifest.Graph)

        ' Out-of-range active slots are clamped, e.g. ActiveSlot 0 becomes 1 and 9 becomes 6.
        _currentSlot = CInt(Math.Max(1, Math.Min(6, manifest.ActiveSlot)))
        ' The active slot is opened even when the manifest filled nothing there, so the user
        ' always sees one open slot.
        _slotOpen(_currentSlot) = True

        SlotDataToUI(_currentSlot)
        HighlightActiveSlot()
        UpdateStatusBar()
        Calculate()

        ' The big graph is refreshed only if it is still open; otherwise it would keep curves from
        ' the previous set.
        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then _bigGraphWin.RefreshCurves()

        If missing.Count > 0 Then
            MessageBox.Show("Some designs listed in the set were not found: " & String.Join(", ", missing), "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If


    End Sub


    ' Load a Reverse design set from JSON (used by OpenLinked).
    Public Sub LoadSet(ByVal json As String)
        Dim setFile As RSSetFile = ReverseFileIO.SetFromJson(json)
        If setFile Is Nothing OrElse setFile.Designs Is Nothing Then
            Throw New Exception("Invalid Reverse FenneLio design set data")
        End If

        ' Initialise all slots to empty
        For i As Integer = 1 To 6
            ' Design list index 0 maps to slot 1. With 4 designs, slots 5 and 6 become empty;
            ' Nothing entries also give empty slots, and entries past the sixth are ignored.
            If i <= setFile.Designs.Count AndAlso setFile.Designs(i - 1) IsNot Nothing Then
                _slots(i) = setFile.Designs(i - 1)
            Else
                _slots(i) = New DesignSlotData()
            End If
        Next

        ApplyLossSettings(setFile.Losses)
        ApplyGraphSettings(setFile.Graph)
        _currentSlot = CInt(Math.Max(1, Math.Min(6, setFile.ActiveSlot)))

        ' VB6 slotpieno(): a slot is filled if it has information
        For i As Integer = 1 To 6
            ' Unlike the folder load, which opens every file it read, here a slot counts as open
            ' only if its stored design has information.
            _slotOpen(i) = _slots(i).HasInformation
        Next
        _slotOpen(_currentSlot) = True

        ' Load current slot into UI
        SlotDataToUI(_currentSlot)
        HighlightActiveSlot()
        UpdateStatusBar()
        Calculate()

        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then _bigGraphWin.RefreshCurves()


    End Sub

    ''' <summary>
    ''' Snapshot counterpart of ApplyLossSettings; it returns a new object each call, so later edits
    ''' to the defaults do not change an earlier snapshot.
    ''' </summary>
    Private Function CaptureLossSettings() As RSLossSettings
        Return New RSLossSettings With {
            .Ql = _defaultQl,
            .Qb = _defaultQb,
            .Qmc = _defaultQmc,
            .PFill = _defaultPFil,
            .AutoLoss = _defaultAutoLoss
        }
    End Function

    Private Sub ApplyLossSettings(ByVal ls As RSLossSettings)
        ' Values are copied without range checks, unlike the legacy import, which only adopts
        ' positive Q values.
        If ls Is Nothing Then Return
        _defaultQl = ls.Ql
        _defaultQb = ls.Qb
        _defaultQmc = ls.Qmc
        _defaultPFil = ls.PFill
        _defaultAutoLoss = ls.AutoLoss
    End Sub

    ' The active graph settings, as stored with the design set.
    Private Function CaptureGraphSettings() As RSGraphSettings
        ' Indices are stored rather than display values; ApplyGraphSettings range-checks them on
        ' the way back.
        Return New RSGraphSettings With {
            .GraphOn = _graphOn,
            .FreqShowPhase = _freqShowPhase,
            .ImpedShowPhase = _impedShowPhase,
            .PowerMode = _powerMode,
            .DbDivIndex = _dbDivIndex,
            .OhmsDivIndex = _ohmsDivIndex,
            .FreqLowIndex = _freqLowIndex,
            .FreqHighIndex = _freqHighIndex,
            .ExcursionScaleIndex = _excursionScaleIndex,
            .VasShowCuft = _vasShowCuft
        }
    End Function

    ' Adopt stored graph settings and reflect them onto the controls / captions.
    Private Sub ApplyGraphSettings(ByVal gs As RSGraphSettings)
        If gs Is Nothing Then Return
        _freqShowPhase = gs.FreqShowPhase
        _impedShowPhase = gs.ImpedShowPhase
        ' Out-of-range modes are clamped, e.g. 5 becomes 2 and -1 becomes 0.
        _powerMode = Math.Max(0, Math.Min(2, gs.PowerMode))
        ' An index outside its table is ignored and the current index is kept, so the table reads
        ' further down always stay in bounds.
        If gs.DbDivIndex >= 0 AndAlso gs.DbDivIndex < DB_DIV_VALUES.Length Then _dbDivIndex = gs.DbDivIndex
        If gs.OhmsDivIndex >= 0 AndAlso gs.OhmsDivIndex < OHMS_DIV_VALUES.Length Then _ohmsDivIndex = gs.OhmsDivIndex
        If gs.FreqLowIndex >= 0 AndAlso gs.FreqLowIndex < FREQ_LOW_VALUES.Length Then _freqLowIndex = gs.FreqLowIndex
        If gs.FreqHighIndex >= 0 AndAlso gs.FreqHighIndex < FREQ_HIGH_VALUES.Length Then _freqHighIndex = gs.FreqHighIndex
        If gs.ExcursionScaleIndex >= 0 AndAlso gs.ExcursionScaleIndex < EXCURSION_SCALES.Length Then _excursionScaleIndex = gs.ExcursionScaleIndex
        _vasShowCuft = gs.VasShowCuft

        ' Captions are refreshed after the flags above are set, so they reflect the adopted
        ' values.
        ApplyFreqPhaseCaption()
        SyncPowerModeCaption()

        ' ── write settings onto the graph-control buttons/label ──
        btnFreqGraphdB.Content = CStr(DB_DIV_VALUES(_dbDivIndex)) & " dB"
        ' An entry of 0 shows "A Ω"; any other value uses the "G" format, e.g. 2.5 shows "2.5 Ω".
        Dim d As Double = OHMS_DIV_VALUES(_ohmsDivIndex)
        btnOhmsPerDiv.Content = If(d = 0, "A Ω", d.ToString("G") & " Ω")
        Dim fl As String = FREQ_LOW_VALUES(_freqLowIndex).ToString()
        ' The same low-frequency caption goes onto all three graph button sets so they always
        ' agree.
        btnFreqLow0.Content = fl : btnFreqLow1.Content = fl : btnFreqLow2.Content = fl
        Dim fh As Integer = FREQ_HIGH_VALUES(_freqHighIndex)
        ' Integer division gives whole kilohertz captions: 20000 shows "20K" and 1500 shows "1K",
        ' while 999 stays "999".
        Dim fhTxt As String = If(fh >= 1000, (fh \ 1000).ToString() & "K", fh.ToString())
        btnFreqHigh0.Content = fhTxt : btnFreqHigh1.Content = fhTxt : btnFreqHigh2.Content = fhTxt
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        ' The toggle state comes from the stored GraphOn value, not from _graphOn.
        btnGraphToggle.IsChecked = gs.GraphOn

    End Sub

    ' Import of a FenneLio .SPD design file: only asks for the file.
    Private Sub ImportSPDClick()

        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = IMPORT_FILTER
        dlg.Title = "Import FenneLio .SPD Design File"
        Dim result = dlg.ShowDialog()
        If Not result Then Return

    End Sub

    ' Show the current design name and active slot in the status bar (Label_Status)


    Private Sub UpdateStatusBar()

        ' A trailing " *" appears only for a slot that has information and is unsaved, e.g. "Slot
        ' 3:  Woofer *"; a nameless slot shows "New Design".
        Dim s As DesignSlotData = _slots(_currentSlot)
        Dim name As String = If(s.DesignName <> "", s.DesignName, "New Design")
        Dim marker As String = If(s.HasInformation AndAlso Not s.IsSaved, " *", "")
        lblStatus.Text = $"Slot {_currentSlot}:  {name}{marker}"
        ' Only the file name is shown, without its folder, and it is blank for a slot that was
        ' never saved or was imported.
        lblFilePath.Text = If(s.FileName <> "", IO.Path.GetFileName(s.FileName), "")
        HighlightActiveSlot()

    End Sub

    Private Shared Function GetComboText(ByVal combo As System.Windows.Controls.ComboBox) As String

        ' A selected ComboBoxItem gives its Content text. A selected item of any other type, or no
        ' selection in an editable combo, falls back to the typed Text.
        If combo.SelectedItem IsNot Nothing Then
            Dim item = TryCast(combo.SelectedItem, ComboBoxItem)
            Return If(item IsNot Nothing, item.Content?.ToString(), combo.Text)
        End If
        Return combo.Text

    End Function

    ''' <summary>Format a physics result for display — 3 decimal places</summary>
    Friend Shared Function FormatResult(ByVal value As Double, Optional ByVal decimals As Integer = 3) As String
        ' Formats with the current culture, so the decimal separator follows the user's locale,
        ' unlike the Sd helpers, which always use the invariant culture. For example, 12.3456
        ' gives "12.346".
        Return value.ToString($"F{decimals}")
    End Function


    ' -----------------------------------------------------------------------
    '  Button / menu handlers
    ' -----------------------------------------------------------------------
    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Same action as Ctrl+N in Control_KeyDown.
        NewDesign()

    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        OpenDesignClick()

    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        SaveDesignClick()

    End Sub

    Private Sub btnSaveAs_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        SaveDesignAsClick()

    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = IMPORT_FILTER
        dlg.Title = "Import Legacy Reverse FenneLio Design (VB6 .rsd)"
        If dlg.ShowDialog() <> True Then Return
        ' JSON files are turned away before parsing, so a current-format design never goes through
        ' the legacy importer.
        If LooksLikeJsonDesign(dlg.FileName) Then
            MessageBox.Show("This is a current-format design file — use File → Open Design… instead.", "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        ImportLegacyFromFile(dlg.FileName)

    End Sub

    ' A current-format design file is raw JSON ("{" …). JSON designs belong to
    ' Open Design, never to Import Legacy Design.
    Private Function LooksLikeJsonDesign(ByVal path As String) As Boolean
        Try
            ' Reads the whole file as text and ignores leading whitespace, e.g. "  {…" counts as
            ' JSON. Any read error returns False, and the legacy import then reports its own
            ' failure.
            Return IO.File.ReadAllText(path).TrimStart().StartsWith("{")
        Catch
            Return False
        End Try
    End Function

    ' Import a VB6 Reverse FenneLio .rsd file into the currently active slot.
    Private Sub ImportLegacyFromFile(ByVal fileName As String)
        Try
            Dim imp As RSLegacyImport = ReverseFileIO.ImportLegacySynth(fileName)
            Dim d As DesignSlotData = imp.Design
            ' The imported design is flagged unsaved with no path, so the status bar shows " *"
            ' and the first save has to ask for a new file.
            d.HasInformation = True
            d.IsSaved = False
            d.FileName = ""   ' imported: a first save writes a new design file
            ' An unnamed design takes its file name, e.g. "woofer.rsd" becomes "woofer".
            If d.DesignName = "" Then d.DesignName = IO.Path.GetFileNameWithoutExtension(fileName)

            ' The active slot is overwritten without a prompt, even if it held unsaved work.
            _slots(_currentSlot) = d

            ' Adopt the legacy design's loss settings for subsequent new designs
            If imp.Ql > 0 Then _defaultQl = imp.Ql
            If imp.Qb > 0 Then _defaultQb = imp.Qb
            If imp.Qmc > 0 Then _defaultQmc = imp.Qmc
            If imp.PFill >= 0 Then _defaultPFil = imp.PFill
            _defaultAutoLoss = imp.AutoLoss

            ' Refresh UI
            SlotDataToUI(_currentSlot)
            lblDesignName.Text = d.DesignName
            HighlightActiveSlot()
            UpdateStatusBar()
            Calculate()
            If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then _bigGraphWin.RefreshCurves()

            ' Replaces the status text that UpdateStatusBar has just written, until the next
            ' status update.
            lblStatus.Text = $"Imported legacy design '{d.DesignName}' ({imp.LegacyTypeName})"

        Catch ex As Exception
            ' Any exception in the block ends up here. If it comes after the slot assignment, the
            ' slot already holds the imported design.
            MessageBox.Show("Import failed: " & ex.Message, "Reverse FenneLio",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Delete — VB6 _Menu_click: deletes the active slot's file.
        Dim s As DesignSlotData = _slots(_currentSlot)
        ' Only a design with a recorded path can be deleted; imported and never-saved designs get
        ' the information box instead.
        If s.FileName <> "" Then
            If MessageBox.Show("Are you sure you want to delete this design?", "Reverse FenneLio",
                               MessageBoxButton.OKCancel, MessageBoxImage.Question) = MessageBoxResult.OK Then
                ' A path whose file is already gone is tolerated, and the slot is still cleared
                ' through NewDesign.
                If IO.File.Exists(s.FileName) Then
                    IO.File.Delete(s.FileName)
                End If
                NewDesign()   ' New = clean slot (VB6 cancstep())
            End If
        Else
            MessageBox.Show("No saved file is associated with this design.", "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Nothing is printed unless the last calculation succeeded.
        If Not _calculationIsOK Then
            MessageBox.Show("You cannot print an incomplete design.", "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

    End Sub

    Private Sub btnBigGraph_Click(sender As Object, e As RoutedEventArgs)

        ' A live window is brought forward and refreshed rather than duplicated.
        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then
            _bigGraphWin.Activate()
            _bigGraphWin.RefreshCurves()
            Return
        End If

        ' The big graph overlays the curves of all 6 buffers.
        _bigGraphWin = New BigGraphWindow(AddressOf CaptureDesignCurves) With {.Owner = Window.GetWindow(Me)}
        _bigGraphWin.Show()
        _bigGraphWin.RefreshCurves()

    End Sub

    ' Replace the big graph's current-slot curve entry (called after each CALCULATE).
    Private Sub PushActiveCurveToBigGraph()
        ' Copies the shared LastSweep arrays with Clone, so a later calculation that refills them
        ' does not change the curve the graph holds.
        If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded AndAlso _calculationIsOK AndAlso ReverseCalcs.LastSweepSpl IsNot Nothing Then
            Dim s As DesignSlotData = _slots(_currentSlot)
            _bigGraphWin.UpdateCurve(New BigGraphCurve With {
                .SlotN = _currentSlot,
                .Name = If(s.DesignName <> "", s.DesignName, $"Design {_currentSlot}"),
                .Frq = CType(ReverseCalcs.LastSweepFrq.Clone(), Double()),
                .Spl = CType(ReverseCalcs.LastSweepSpl.Clone(), Double()),
                .Imp = If(ReverseCalcs.LastSweepImp Is Nothing, Nothing, CType(ReverseCalcs.LastSweepImp.Clone(), Double())),
                .Third = If(ReverseCalcs.LastSweepThird Is Nothing, Nothing, CType(ReverseCalcs.LastSweepThird.Clone(), Double())),
                .ThirdMode = ReverseCalcs.LastSweepThirdMode})
        End If
    End Sub

    ' Recalculate all 6 buffers and collect their up-to-date curves for the big graph.
    Private Function CaptureDesignCurves() As List(Of BigGraphCurve)
        ' Reads the shared ReverseCalcs.LastSweep arrays after switching to each slot, so it
        ' depends on SetActiveSlot leaving slot n's sweep in them.
        Dim list As New List(Of BigGraphCurve)
        ' Remembered so the visible slot ends where it started after the loop has switched through
        ' the others.
        Dim saved As Integer = _currentSlot
        For n As Integer = 1 To 6
            If _slotOpen(n) AndAlso _slots(n).HasInformation Then
                SetActiveSlot(n)
                ' An empty delegate invoked at Background priority blocks until pending dispatcher
                ' work of higher priority has run, letting the slot switch finish before its
                ' results are read.
                Dispatcher.Invoke(Sub()
                                  End Sub, System.Windows.Threading.DispatcherPriority.Background)  ' let the UI settle
                ' A slot whose calculation failed is simply left out of the list rather than
                ' aborting the capture.
                If _calculationIsOK AndAlso ReverseCalcs.LastSweepSpl IsNot Nothing Then
                    Dim s As DesignSlotData = _slots(n)
                    list.Add(New BigGraphCurve With {
                        .SlotN = n,
                        .Name = If(s.DesignName <> "", s.DesignName, $"Design {n}"),
                        .Frq = CType(ReverseCalcs.LastSweepFrq.Clone(), Double()),
                        .Spl = CType(ReverseCalcs.LastSweepSpl.Clone(), Double()),
                        .Imp = If(ReverseCalcs.LastSweepImp Is Nothing, Nothing, CType(ReverseCalcs.LastSweepImp.Clone(), Double())),
                        .Third = If(ReverseCalcs.LastSweepThird Is Nothing, Nothing, CType(ReverseCalcs.LastSweepThird.Clone(), Double())),
                        .ThirdMode = ReverseCalcs.LastSweepThirdMode})
                End If
            End If
        Next
        ' The visible slot is switched back last, so its own sweep is the one left in the shared
        ' arrays afterwards.
        SetActiveSlot(saved)                              ' restore the visible slot
        Dispatcher.Invoke(Sub()
                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
        Return list
    End Function


    ' Handles SelectionChanged for both Enclosure Type combos

    Private Sub cboEnclosureType_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Ignored during loads and before the control is loaded, when selection changes come from
        ' code.
        If Not Me.IsLoaded OrElse _isLoading Then Return
        UpdateEnclosureUI()
        Calculate()
    End Sub

    ' Fires on any TextBox LostFocus or CheckBox Checked/Unchecked
    Private Sub AnyInput_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _isLoading OrElse Not Me.IsLoaded Then Return
        If _slots Is Nothing OrElse _slots(_currentSlot) Is Nothing Then Return
        ' Any input event marks the slot dirty, even if the value did not actually change.
        _slots(_currentSlot).HasInformation = True
        _slots(_currentSlot).IsSaved = False
        Calculate()
        UpdateStatusBar()
    End Sub

    ' Reads the cone size, looks up Sd and writes it into txtTargetSd;
    ' with or without a match it is then treated as an ordinary input change.
    Private Sub cboConeSize_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The same guards as AnyInput_Changed, so filling from code during a load does not
        ' overwrite Sd.
        If _isLoading OrElse Not Me.IsLoaded OrElse _slots Is Nothing OrElse _slots(_currentSlot) Is Nothing Then Return
        Dim coneText As String = GetComboText(cboConeSize)
        ' The database lookup is tried first; the built-in diameter map is only a fallback.
        Dim sd As Double? = _db.GetSdForConeSize(coneText)
        If Not sd.HasValue Then sd = GetSdFromConeSize(coneText)
        If sd.HasValue Then
            ' With a match this method rewrites the Sd box in the current display unit, then
            ' treats it as an ordinary input change.
            txtTargetSd.Text = FormatSdForDisplay(sd.Value)
            AnyInput_Changed(sender, e)
        Else
            AnyInput_Changed(sender, e)
        End If
    End Sub

    ' The Sd TextBox shows m² or cm² per _sdDisplayUnit; these convert its text
    ' to/from the stored m² string used elsewhere (slot UI values, calculator input).
    Private Function SdBoxToStoredM2(ByVal boxText As String) As String
        ' In cm² mode, "530" becomes 0.053 m² and is stored as "0.053". Empty, unparseable, zero
        ' or negative text is returned unchanged apart from trimming.
        Dim t As String = If(boxText, "").Trim
        If t.Length = 0 Then Return t
        Dim m2 As Double
        If TryParseSdToM2(t, m2) AndAlso m2 > 0 Then Return m2.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        Return t
    End Function
    Private Function StoredM2ToSdBox(ByVal stored As String) As String
        Dim t As String = If(stored, "").Trim
        If t.Length = 0 Then Return t
        Dim m2 As Double
        ' Inverse of SdBoxToStoredM2: in cm² mode, a stored "0.053" shows as "530".
        If Double.TryParse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, m2) AndAlso m2 > 0 Then Return FormatSdForDisplay(m2)
        Return t
    End Function
    Private Function ParseSdToM2(ByVal text As String) As Double
        ' Unlike TryParseSdToM2, this throws on text that is not a number in the invariant
        ' culture.
        Dim v As Double = Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
        If _sdDisplayUnit = "cm2" Then v /= 10000.0
        Return v
    End Function
    Private Function TryParseSdToM2(ByVal text As String, ByRef m2 As Double) As Boolean
        Dim v As Double
        If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return False
        ' Zero and negative values are accepted here; the callers above reject them themselves.
        If _sdDisplayUnit = "cm2" Then v /= 10000.0
        m2 = v
        Return True
    End Function
    Private Function FormatSdForDisplay(ByVal m2 As Double) As String
        ' Trailing zeros are dropped. 0.0531234 m² shows as "531.23" in cm² mode and "0.0531" in
        ' m² mode.
        If _sdDisplayUnit = "cm2" Then Return (m2 * 10000.0).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        Return m2.ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Derives Sd from a cone-size string (e.g. "12 in", "8 inch", "15in").
    ' Extracts the numeric portion, then looks up the ConeSizeSdMap.
    ' Returns Nothing if no match found.
    Private Shared Function GetSdFromConeSize(ByVal coneSize As String) As Double?
        If String.IsNullOrWhiteSpace(coneSize) Then Return Nothing
        Dim sb As New StringBuilder
        ' Every digit and dot is kept, wherever it is: "15in" gives 15 and "6.5 inch" gives 6.5,
        ' while "6x9" gives 69.
        For Each c As Char In coneSize
            If Char.IsDigit(c) OrElse c = "."c Then sb.Append(c)
        Next
        If sb.Length = 0 Then Return Nothing
        Dim diameter As Double
        ' Text with two dots, such as "1.2.3", fails to parse and returns Nothing.
        If Not Double.TryParse(sb.ToString, NumberStyles.Any, CultureInfo.InvariantCulture, diameter) Then Return Nothing
        Dim sd As Double
        If ConeSizeSdMap.TryGetValue(diameter, sd) Then Return sd
        Return Nothing
    End Function

    ' -----------------------------------------------------------------------
    '  Focus helpers
    ' -----------------------------------------------------------------------
    Private Sub InputBox_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim fe As FrameworkElement = TryCast(sender, FrameworkElement)
        If fe IsNot Nothing Then
            _lastControl = fe.Name
        End If

        Dim tb As TextBox = TryCast(sender, TextBox)
        ' Selecting all lets typing replace the whole value rather than insert into it.
        If tb IsNot Nothing Then tb.SelectAll()
    End Sub

    Private Sub InputBox_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' no-op for generic input boxes
    End Sub

    Private Sub txtEginput_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        txtEginput.SelectAll()
    End Sub

    Private Sub txtEginput_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim val As Double
        ' Parsed with the invariant culture. Empty, unreadable, zero or negative input is reset to
        ' 2.83, and the design is recalculated either way.
        If Not Double.TryParse(txtEginput.Text, NumberStyles.Float, CultureInfo.InvariantCulture, val) OrElse val <= 0 Then
            txtEginput.Text = "2.83"
        End If
        Calculate()
    End Sub

    Private Sub lblVoltageReset_DblClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Only a double click resets the drive voltage; single clicks also reach this handler and
        ' are ignored.
        If e.ClickCount = 2 Then
            txtEginput.Text = "2.83"
            Calculate()
        End If
    End Sub

    Private Sub Control_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        ' Shift+Enter recalculates and keeps focus. Plain Enter first moves focus on, so the left
        ' box's LostFocus handler runs before the recalculation. Enter is marked handled in both
        ' cases.
        If e.Key = Key.Enter Then
            Dim modifiers = Keyboard.Modifiers
            If (modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                Calculate()
            Else
                TryCast(Keyboard.FocusedElement, FrameworkElement)?.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                Calculate()
            End If
            e.Handled = True
        End If

        ' Checked after the Enter branch, so Ctrl+Enter both recalculates and runs this Select,
        ' which has no case for Enter.
        If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            Select Case e.Key
                Case Key.N
                    NewDesign() : e.Handled = True
                Case Key.O
                    OpenDesignClick() : e.Handled = True
                Case Key.S
                    SaveDesignClick() : e.Handled = True
            End Select
        End If

    End Sub

    ' -----------------------------------------------------------------------
    '  Button / menu handlers
    ' -----------------------------------------------------------------------
    Private Sub btnParameters_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub btnEnclosureResults_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' "Enclosure Results" — VB6: MainWin AZ.BtnB
    End Sub

End Class
