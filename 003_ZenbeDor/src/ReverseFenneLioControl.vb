Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

    ' CONSTANTS.
    Public Const Pi As Double = 3.14159265358979
    Public Const AirDensity As Double = 1.18                ' Kg/M3
    Public Const SpeedOfSound As Double = 345               ' metres/sec
    ''' <summary>
    ''' Reciprocal of Convinmm, 1 / 25.4 ≈ 0.03937, so multiplying millimetres by it gives inches
    ''' and the two constants round-trip.
    ''' </summary>
    Public Const Convmmin As Double = 0.039370078           ' mm to in.
    Public Const Convinmm As Double = 25.4                  ' inch to mm.

    ' ── File dialog constants ────────────────────────────────────────────────
    Private Const FILE_EXT As String = ".ReverseFenneLio"     ' Single design file
    ''' <summary>
    ''' File dialog filters are pipe-separated pairs of display text and wildcard pattern, so this
    ''' string offers two entries, design files first and then all files, and the first pair is the
    ''' one selected by default.
    ''' </summary>
    Private Const FILE_FILTER As String = "Reverse FenneLio Design (*.ReverseFenneLio)|*.ReverseFenneLio|All Files (*.*)|*.*"
    Private Const SET_EXT As String = ".rss"               ' Design set / batch file
    Private Const SET_FILTER As String = "Reverse FenneLio Design Set (*.rss)|*.rss|All Files (*.*)|*.*"
    ''' <summary>
    ''' Arrays sized with this bound have seven elements, indices 0 to 6; slots are used from 1 to 6
    ''' (InitialiseSlots and _currentSlot start at 1), so index 0 of _slots and _slotOpen is never
    ''' filled.
    ''' </summary>
    Private Const MAX_DESIGN_SLOTS As Integer = 6

    ' ── Control constants ────────────────────────────────────────────────────
    Private ReadOnly DB_DIV_VALUES As Integer() = {3, 5, 6, 10, 20}
    Private ReadOnly FREQ_LOW_VALUES As Integer() = {20, 30, 40}
    Private ReadOnly FREQ_HIGH_VALUES As Integer() = {200, 500, 1000, 2000}

    ' ── Slot storage ────────────────────────────────────────────────────────
    Private _slots(MAX_DESIGN_SLOTS) As DesignSlotData
    ''' <summary>
    ''' One-based index into _slots, matching the tab numbers 1 to 6.
    ''' </summary>
    Private _currentSlot As Integer = 1
    Private _isLoading As Boolean = False
    Private _calculationIsOK As Boolean = False
    Private _lastControl As String = ""
    ''' <summary>
    ''' Holds "m2" or "cm2"; every check here compares against "cm2" only, so any other stored value
    ''' is treated as square metres.
    ''' </summary>
    Private _sdDisplayUnit As String = "m2"

    ' ── Graph state variables ───────────────────────────────────────────────
    Private _graphOn As Boolean = True
    ''' <summary>
    ''' Index into DB_DIV_VALUES, so the starting entry is 3.
    ''' </summary>
    Private _dbDivIndex As Integer = 0
    ''' <summary>
    ''' Index into FREQ_LOW_VALUES: 0 gives 20 at start, and valid indices run 0 to 2.
    ''' </summary>
    Private _freqLowIndex As Integer = 0
    ''' <summary>
    ''' Index into FREQ_HIGH_VALUES: 1 gives 500 at start, and valid indices run 0 to 3.
    ''' </summary>
    Private _freqHighIndex As Integer = 1
    ''' <summary>
    ''' The first entry is 0 and _ohmsDivIndex starts on it, so the initial choice is that zero
    ''' entry rather than a fixed step.
    ''' </summary>
    Private ReadOnly OHMS_DIV_VALUES As Double() = {0, 2, 4, 6, 8, 10, 12, 15, 20}
    Private _ohmsDivIndex As Integer = 0
    ''' <summary>
    ''' As with OHMS_DIV_VALUES, the table opens with 0 and _excursionScaleIndex starts there, while
    ''' _autoExcursionScale holds a separate value of 10.
    ''' </summary>
    Private ReadOnly EXCURSION_SCALES As Integer() = {0, 5, 10, 15, 20, 30, 50}
    Private _excursionScaleIndex As Integer = 0
    Private _autoExcursionScale As Double = 10
    Private _vasShowCuft As Boolean = False
    Private _defaultQl As Double = 7
    Private _defaultQb As Double = 50
    Private _defaultQmc As Double = 4.5
    Private _defaultPFil As Double = 0
    Private _defaultAutoLoss As Boolean = True
    ''' <summary>
    ''' Stays Nothing until Control_Loaded fills it; unlike the slot arrays it is zero-based, so
    ''' element 0 is tab 1.
    ''' </summary>
    Private _tabChips As Border()
    Private _tabButtons As Button()
    ''' <summary>
    ''' One-based like _slots; at load only element 1 is set True, so a single tab is open.
    ''' </summary>
    Private _slotOpen(MAX_DESIGN_SLOTS) As Boolean
    Private _setUpDone As Boolean = False
    ''' <summary>
    ''' A set queued (QueueRSLoad) before the control first loads; SerializeSet returns it until the
    ''' control has loaded it, so a save keeps it as it was read.
    ''' </summary>
    Friend PendingSetJson As String = Nothing

    ' ── Computation engine instances & stored results ────────────────────────
    ' _db holds the ReverseDB instance. Initialise() is called in
    ' Control_Loaded.
    Private _db As New ReverseDB()

    ' Stored calculation inputs and results for each enclosure type.

    ' Gain functions for passive radiator enclosures.

    ' Big-graph window reference

    ' ── Toggle state variables ──────────────────────────────────────────────
    Private _freqShowPhase As Boolean = False
    Private _impedShowPhase As Boolean = False
    Private _powerMode As Integer = 0

    ' ── Controls ────────────────────────────────────────────────────────────

    ' Nominal cone size (inches) to Sd (m2).
    Private Shared ReadOnly ConeSizeSdMap As New Dictionary(Of Double, Double) From {
        {4, 0.0055}, {5.25, 0.0087}, {6.5, 0.0132}, {8, 0.022},
        {10, 0.0348}, {12, 0.0505}, {15, 0.085}, {18, 0.12}}

    ''' <summary>
    ''' The constructor fills every slot before InitializeComponent builds the controls, so all six
    ''' DesignSlotData objects already exist when the visual tree is created.
    ''' </summary>
    Public Sub New()
        ' Creates slots 1 to 6 only; see InitialiseSlots.
        InitialiseSlots()
        InitializeComponent()
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════
    '  STARTUP / SHUTDOWN
    ' ══════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Declares corresponding chips and tab labels for ReverseFenneLio sheets
    ''' </summary>
    Private Sub Control_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded fires again each time the page is shown after a switch between design tabs; the
        ' set-up runs once, so the slots and the active design are kept.
        If _setUpDone Then Return
        _setUpDone = True
        ' The chip and button arrays are built here, after the controls exist, so that a tab
        ' number n maps to element n - 1 in both arrays.
        _tabChips = {tabChip1, tabChip2, tabChip3, tabChip4, tabChip5, tabChip6}
        _tabButtons = {btnTab1, btnTab2, btnTab3, btnTab4, btnTab5, btnTab6}

        ' Marks only the first tab open at startup; the other slots exist but are shown as closed.
        _slotOpen(1) = True
        AttachTabContextMenus()
        ' Must run before the cone-size combo is filled and before any preference is read, since
        ' both go through _db.
        _db.Initialise()
        _db.PopulateConeSizeCombo(cboConeSize)

        ' Read the user's preferred Sd display unit and apply it to the label.
        ' The preference is stored in the database as "Sd_DisplayUnit".
        _sdDisplayUnit = _db.GetPreferenceString("Sd_DisplayUnit", "m2")
        ' Anything other than "cm2", including the "m2" default returned when no preference is
        ' stored, gives the square-metre label.
        lblSdUnit.Text = If(_sdDisplayUnit = "cm2", "Sd (cm^2)", "Sd (m^2)")

        ' Trigger enclosure-specific UI update & clean calculations.
        cboEnclosureType.SelectedIndex = 1
        SetActiveSlot(1)
        ' Assigning the index it already holds raises no SelectionChanged in WPF, which is why
        ' UpdateEnclosureUI is then called explicitly rather than left to the event.
        cboEnclosureType.SelectedIndex = 1
        UpdateEnclosureUI()
        UpdateStatusBar()
    End Sub

    ' Updates database values on change
    Public Sub RefreshFromDatabase()
        ' Before Loaded has run, _db has not been initialised and the tab arrays are still
        ' Nothing, so a refresh requested that early does nothing.
        If Not IsLoaded Then Exit Sub
        ' Any exception is swallowed, so a failure part-way can leave the combo repopulated while
        ' the unit label or Sd text is unchanged.
        Try
            _db.PopulateConeSizeCombo(cboConeSize)

            ' Re-read the Sd display unit preference.
            Dim oldUnit As String = _sdDisplayUnit
            ' Falls back to "m2" when no preference is stored, matching the startup default.
            _sdDisplayUnit = _db.GetPreferenceString("Sd_DisplayUnit", "m2")
            lblSdUnit.Text = If(_sdDisplayUnit = "cm2", "Sd (cm^2)", "Sd (m^2)")

            ' If the unit preference changed and txtTargetSd has a value,
            ' convert it so it stays physically meaningful.
            If oldUnit <> _sdDisplayUnit AndAlso Not String.IsNullOrWhiteSpace(txtTargetSd.Text) Then
                Dim sdRaw As Double
                ' Parsing uses the invariant culture, so a comma decimal separator fails the
                ' parse; unparsable, zero or negative text is left untouched rather than
                ' converted.
                If Double.TryParse(txtTargetSd.Text, NumberStyles.Float, CultureInfo.InvariantCulture, sdRaw) AndAlso sdRaw > 0 Then
                    ' oldUnit is what txtTargetSd.Text currently holds; convert to m2
                    Dim sdm2 As Double = If(oldUnit = "cm2", sdRaw / 10000.0, sdRaw)
                    ' Now display in the new unit
                    txtTargetSd.Text = FormatSdForDisplay(sdm2)
                End If
            End If

        Catch ex As Exception
            ' ignore refresh failures
        End Try
    End Sub

    ''' <summary>
    ''' Index 0 is never assigned and stays Nothing, so code must keep slot numbers within 1 to
    ''' MAX_DESIGN_SLOTS.
    ''' </summary>
    Private Sub InitialiseSlots()
        For i = 1 To MAX_DESIGN_SLOTS
            _slots(i) = New DesignSlotData()
        Next
    End Sub

End Class
