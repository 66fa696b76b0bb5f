Imports System.Collections.ObjectModel
Imports FenneLio.Data.Repositories

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Calibration Suite state — preset library, per-preset checkbox lookup,
    ''' result table, progress and status controls, in-flight cancel token.
    ''' </summary>
    Private _calSuitePresetChecks As Dictionary(Of String, CheckBox)
    ''' <summary>
    ''' Keyed by string, parallel to _calSuitePresetChecks; a Dictionary holds one value per key, so
    ''' each name maps to at most one checkbox.
    ''' </summary>
    Private _calSuiteMaterialChecks As Dictionary(Of String, CheckBox)
    ''' <summary>
    ''' Whole list of geometry presets, separate from the checkbox lookup, which holds only the
    ''' controls.
    ''' </summary>
    Private _calSuitePresetLibrary As List(Of Calibration.GeometryPreset)
    ''' <summary>
    ''' Material names as plain strings; any matching with _calSuiteMaterialChecks keys is by exact
    ''' string.
    ''' </summary>
    Private _calSuiteMaterialLibrary As List(Of String)
    ''' <summary>
    ''' An ObservableCollection raises collection-changed notifications, so a grid bound to it picks
    ''' up each result as it is added, without rebinding.
    ''' </summary>
    Private _calSuiteResults As ObservableCollection(Of Calibration.CalibrationResult)
    Private _calSuiteResultGrid As DataGrid
    Private _calSuiteProgressBar As ProgressBar
    Private _calSuiteProgressLabel As TextBlock
    Private _calSuiteCurrentTestLabel As TextBlock
    Private _calSuiteStatusLabel As TextBlock
    Private _calSuiteValidateButton As Button
    Private _calSuiteStartButton As Button
    Private _calSuiteCancelButton As Button
    Private _calSuiteExportButton As Button
    Private _calSuiteOpenLogButton As Button
    Private _calSuiteValidationBox As TextBlock
    Private _calSuiteValidationBorder As Border
    Private _calSuitePresetCountLabel As TextBlock
    ''' <summary>
    ''' A single field holds only one token source at a time, so a new source assigned here drops
    ''' the reference to any earlier one.
    ''' </summary>
    Private _calSuiteCts As Threading.CancellationTokenSource

    ' Update-check bookkeeping. The dialog is started once per app session;
    ' subsequent Updates-menu clicks re-show the existing window instead of
    ' spawning a new one.
    ''' <summary>
    ''' Holds Nothing until a notice window is assigned, which is the default for a reference field.
    ''' </summary>
    Private _updateNotice As UpdateNoticeWindow
    ' Singleton — created on first Feedback-menu click, show/activate thereafter
    ' so the user's draft survives toggling the window away and back.
    Private _feedbackWindow As FeedbackWindow

    ' -----------------------------------------------------------------------
    ' Niche Li Characterization constants and state.
    ' -----------------------------------------------------------------------
    Private Const NLC_TileW As Double = 292.0
    ''' <summary>
    ''' With NLC_TileW, three columns of 292-wide tiles come to 876 across before any spacing.
    ''' </summary>
    Private Const NLC_TileH As Double = 185.0
    Private Const NLC_TileChrome As Double = 26.0
    Private Const NLC_Cols As Integer = 3
    ''' <summary>
    ''' An odd count such as 241 gives a centre point with 120 points on each side.
    ''' </summary>
    Private Const NLC_KmsPoints As Integer = 241

#Region "Grid UI Constants"
    ''' <summary>
    ''' Sizes are in WPF device-independent units.
    ''' </summary>
    Private Const COL_WIDTH As Double = 255.0
    Private Const INPUT_PANEL_HEIGHT As Double = 594.0
    Private Const SOFT_PARTS_HEIGHT As Double = 449.0
    Private Const MISC_HEIGHT As Double = 124.0
    Private Const PARAMS_HEIGHT As Double = 720.0
    ''' <summary>
    ''' Three combo widths, 125, 120 and 95, share the single COMBO_HEIGHT of 22.
    ''' </summary>
    Private Const COMBO_WIDTH_WIDE As Double = 125.0
    Private Const COMBO_WIDTH As Double = 120.0
    Private Const COMBO_WIDTH_NARROW As Double = 95.0
    Private Const COMBO_HEIGHT As Double = 22.0

    ''' Header/label font sizes: titles (the tab-header rows and section
    ''' captions) use 14; every value inside the grid (text boxes, combo boxes,
    ''' checkboxes, result labels) uses 12.
    Private Const HEADER_FONT_SIZE As Double = 14.0
    Private Const LABEL_FONT_SIZE As Double = 12.0
    ''' <summary>
    ''' Kept as a separate constant from LABEL_FONT_SIZE, so changing one leaves the other at 12.
    ''' </summary>
    Private Const VALUE_FONT_SIZE As Double = 12.0
#End Region

    Private _appSettings As AppSettings
    Private _currentProject As FileIO.FenneLioProject
    ''' <summary>
    ''' Reference to one TabItem kept apart from _designs.
    ''' </summary>
    Private _plusTab As TabItem
    Private _vcidRepo As VCIDSizeRepository
    Private _magnetMatRepo As MagnetMaterialRepository
    Private _bhRepo As MaterialBHRepository
    Private _coneSizeRepo As ConeSizeRepository
    Private _supplierRepo As SupplierRepository
    Private _frontPlateRepo As FrontPlateRepository
    Private _backPlateRepo As BackPlateRepository
    Private _magnetPartRepo As MagnetPartRepository
    Private _shortingMatRepo As ShortingMaterialRepository
    ''' <summary>
    ''' Unit-bearing sizes here are Double constants in WPF device-independent units.
    ''' </summary>
    Private Const DesignWindowMargin As Double = 19.0
    ''' <summary>
    ''' The inner and outer diameter defaults are named as offsets, while thickness at 2.0 is named
    ''' as a value in its own right.
    ''' </summary>
    Private Const WASHER_ID_DEFAULT_OFFSET As Double = 1.0
    Private Const WASHER_TH_DEFAULT As Double = 2.0
    Private Const WASHER_OD_DEFAULT_OFFSET As Double = 5.0

    ' ----------------------------------------------------------------
    ' Fringe-Sweep tab state
    ' ----------------------------------------------------------------
    ' CancellationTokenSource for the in-flight Run-Sweep worker task;
    ' Nothing when no sweep is active.
    Private _fringeSweepCts As Threading.CancellationTokenSource

    ' Color palette used for the per-row L-difference cell. Green = FEMM
    ' and analytical agree to the configured tolerance. Amber = within a
    ' wider band. Red = beyond it.

#Region "Private Fields"
#End Region

#Region "Constants"
    ' Public-facing version + licence stamp shown in title bars, feedback
    ' email, update check, and exports. AppLicence is a free-text tier label.
    Private Const AppVersion As String = "1.0.0"
    ''' <summary>
    ''' A free-text string rather than an enum, so any label can be set here.
    ''' </summary>
    Private Const AppLicence As String = "Beta"

    ' Per-point drive current used during a Niche Li Campaign. Single value
    ' intentionally (not a sweep list): a low-signal current is the right
    ' operating point for niche Li capture.
    Private Const LiCampaignProbeI As Double = 0.25

    ''' Niche Li Characterization: the positive +Ni values (in Ampere-turns)
    ''' used to capture inductance at the calibration frequencies.
    Private Shared ReadOnly LiCampaignNiPositive As Double() = New Double() {
        100.0, 200.0, 300.0, 400.0, 500.0, 600.0, 700.0, 800.0,
        1000.0, 1200.0, 1600.0, 2000.0, 2400.0, 2800.0, 3200.0,
        4000.0, 4800.0, 5600.0, 6400.0, 7200.0, 8000.0
    }

    ''' Niche Li Characterization: the six calibration frequencies, including
    ''' the 1 Hz baseline. The list index (0..5) identifies each frequency.
    Private Shared ReadOnly LiCampaignFreqs As Double() = New Double() {
        1.0, 100.0, 300.0, 1000.0, 3000.0, 10000.0
    }

    ' Comparison tab element accent — reused for the Foreign-Import button and
    ' drop-zone border so analytic-vs-foreign accents stay consistent.

#End Region

#Region "Fields Part 2"
    ''' <summary>
    ''' WithEvents lets methods attach to this control's events with Handles clauses; Friend makes
    ''' it visible anywhere in the assembly.
    ''' </summary>
    Friend WithEvents DesignTabs As TabControl
    ''' <summary>
    ''' Two separate status TextBlocks, each declared WithEvents like DesignTabs.
    ''' </summary>
    Friend WithEvents lblStatus As TextBlock
    Friend WithEvents lblStatusGapB As TextBlock
#End Region

End Class
