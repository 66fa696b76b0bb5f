Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenbeDor.Models

Partial Public Class MainWindow
    Inherits System.Windows.Window

    'Window bounds data for store per tab
    Partial Private Class WindowBoundsData
        ''' <summary>
        ''' The four backing fields start at 0.0 and False, so a bounds record that was never filled
        ''' describes a zero-height window at the screen origin that is not maximized.
        ''' </summary>
        Private _height As Double
        Private _left As Double
        Private _top As Double
        Private _Maximized As Boolean

        ''' <summary>
        ''' Height, Left and Top are plain pass-through properties: each setter stores whatever
        ''' Double it receives, so negative, zero, NaN or off-screen values are kept as given, and
        ''' any checking has to happen where the bounds are applied to a window.
        ''' </summary>
        Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
            End Set
        End Property
        Property Left As Double
            Get
                Return _left
            End Get
            Set(value As Double)
                _left = value
            End Set
        End Property
        Property Top As Double
            Get
                Return _top
            End Get
            Set(value As Double)
                _top = value
            End Set
        End Property
        ''' <summary>
        ''' Maximized is kept apart from the coordinates, so one record can hold the maximized flag
        ''' and the last Left, Top and Height values at the same time.
        ''' </summary>
        Property Maximized As Boolean
            Get
                Return _Maximized
            End Get
            Set(value As Boolean)
                _Maximized = value
            End Set
        End Property
    End Class

    'Tab data model
    Partial Friend Class DesignTabData
        ''' <summary>
        ''' Links this state record to its WPF tab page, and the members below hold everything that
        ''' tab needs, so each open design keeps its own copy instead of sharing window-level
        ''' fields.
        ''' </summary>
        Property TabItem As TabItem
        ''' <summary>
        ''' The design model edited in this tab; like every auto-property here it has no initializer
        ''' and stays Nothing until assigned.
        ''' </summary>
        Property Design As SpeakerDesign
        ''' <summary>
        ''' PageButtons and ContentPanels are both keyed by string, so one page key can select both
        ''' its navigation button and its content element; the dictionaries start as Nothing and
        ''' must be created before entries are added.
        ''' </summary>
        Property PageButtons As Dictionary(Of String, Button)
        Property ContentPanels As Dictionary(Of String, UIElement)
        ''' <summary>
        ''' Stores a page key as a plain string, and nothing here ties it to the dictionary keys, so
        ''' a value that is missing from PageButtons or ContentPanels is not rejected at this point.
        ''' </summary>
        Property CurrentPage As String
        ''' <summary>Scaled background fill colour for the voice-coil schematic cross-section.</summary>
        Property BackgroundColor As Color
        ''' <summary>
        ''' Defaults to False, so a newly built record reads as unchanged until something sets it.
        ''' </summary>
        Property IsDirty As Boolean
        ''' <summary>
        ''' FilePath and DesignName are stored separately, so the name shown for a design need not
        ''' match its file, and FilePath stays Nothing until one is assigned.
        ''' </summary>
        Property FilePath As String
        Property DesignName As String
        ''' <summary>
        ''' Keyed by string and typed as FrameworkElement, so one dictionary can hold TextBoxes,
        ''' ComboBoxes and other controls together, and readers must cast each entry back to its
        ''' concrete type.
        ''' </summary>
        Property Controls As Dictionary(Of String, FrameworkElement)
        'Gain Output data collection
        Property OutputLabels As Dictionary(Of String, TextBlock)
        ''' <summary>
        ''' Paired with OutputLabels: both map string keys to TextBlocks, so the same key can
        ''' address a label and its value text separately.
        ''' </summary>
        Property OutputControls As Dictionary(Of String, TextBlock)
        ''' <summary>TextBlock references on the VoiceCoil tab table display, keyed by output name.</summary>
        Property VoiceCoilTabDisplays As Dictionary(Of String, TextBlock)
        ''' <summary>TextBlock references on the Motor tab table display, keyed by output name.</summary>
        Property MotorTabDisplays As Dictionary(Of String, TextBlock)
        ''' <summary>Small indicator dot that flashes green briefly each time the motor outputs recalculate.</summary>
        Property MotorRefreshIndicator As TextBlock
        ''' <summary>TextBlock references on the Motor table's OUTPUT Value column, keyed by output name. Used to poll &amp; show the FEMM operating point.</summary>
        Property MotorTabOutputs As Dictionary(Of String, TextBlock)
        ''' <summary>Voice-coil drawing canvas.</summary>
        Property VoiceCoilDrawingCanvas As Canvas
        ''' <summary>Motor-specific drawing canvas (X/Y centred), created by CreateMotorDrawingCanvas.</summary>
        Property MotorDrawingCanvas As Canvas
        ''' <summary>Last Roters motor calculation result.</summary>
        Property LastRotersResult As Calculations.MotorCalculator.MotorResult
        ''' <summary>Last BH motor calculation result (CoreCapShapeSX or CircularCross).</summary>
        Property LastBHResult As Calculations.MotorCalculatorBH.MotorResultBH
        ''' <summary>Last FEMM results (most recent solve). Kept for the live-chart chart-refresh path.</summary>
        Property LastFemmResult As Calculations.FEMM.FemmResults
        ''' <summary>Last BH C-Yoke motor calculation result (CircularCyoke).</summary>
        Property LastBHCYokeResult As Calculations.MotorCalculatorBH_CYoke.MotorResultBH_CYoke
        ''' <summary>Re-entrance guard for LiveGeomParam_Changed: set True
        ''' while one of the cap-reduction buttons is programmatically writing
        ''' its target TextBoxes (AH/Al) so the cascaded TextChanged events
        ''' don't recurse back into LiveGeomParam_Changed.</summary>
        Property SuppressGeomChange As Boolean

        ''' <summary>Re-entrance guard for SetDesignDirty. Used when the
        ''' lat-cap button attaches an unchanged recalc to IsTapered=1 —
        ''' we want the displays refreshed (so Saturation Loss Position
        ''' can update) but we don't want an on/off toggle to mark the
        ''' design dirty. The bool is checked at the top of SetDesignDirty
        ''' and cleared after each call.</summary>
        Property SuppressDirty As Boolean

        ''' <summary>Fraction of WindingRadialThickness consumed by the last
        ''' lat-cap apply. 0.0 = no reduction this run; 0.5 = AH/Al were
        ''' each shortened by 50% of wind radial; 1.0 = the cap consumed
        ''' the entire winding. Set by DoLatCapReduction, read by
        ''' DoLatCapRecalcAndRefresh to drive the AHout/Alout output
        ''' strings. Defaults to 0 so totals are unchanged when no
        ''' cap is applied.</summary>
        Property AppliedCapReduction As Double

        ''' <summary>Which geometry parameter the WindRadLength cap reduced
        ''' by the last apply: "AH" if AH absorbed what fit, "Al" if the
        ''' chain reached down because AH hit zero, "" if nothing was
        ''' applied. Drives the AHout/Alout "(capped due to wind rad
        ''' length)" suffix.</summary>
        Property AppliedCapTarget As String
        ''' <summary>Last FEMM C-Yoke results, kept so the plotting / gap-sweep path can reuse them.</summary>
        Property LastFemmCYokeResult As Calculations.FEMM.FemmCYokeResults

        ''' <summary>List of highchart refresh actions (a list so different actions can be added if need be)</summary>
        Property LiveChartRefresh As List(Of System.Action)

        ''' <summary>Last DC L(x) sweep result from the Analytical Le design tab.
        ''' Null until the user runs a solve with non-uniform geometry.</summary>
        Property LeAnalyticalResult As Calculations.LeResult

        ''' <summary>Per-tab Le-design sweep state. Keeps each tab's
        ''' sweep configuration independent so multiple design tabs
        ''' (one per speaker geometry) don't share sweep blocks or
        ''' overwrite one another's results.</summary>
        Property LeSweepAxisInputs As Dictionary(Of String, MainWindow.LeAxisInput)
        ''' <summary>
        ''' The Le-sweep lists and control references here have no initializers, so each tab's sweep
        ''' UI must be built and assigned before any of them is read.
        ''' </summary>
        Property LeSweepCases As List(Of MainWindow.LeSweepCase)
        ''' <summary>
        ''' The Run, Cancel and Clear buttons are stored per tab so that their enabled state can be
        ''' switched for the sweep of this tab alone.
        ''' </summary>
        Property LeSweepRunButton As System.Windows.Controls.Button
        Property LeSweepCancelButton As System.Windows.Controls.Button
        Property LeSweepClearButton As System.Windows.Controls.Button
        Property LeSweepProgressBar As System.Windows.Controls.ProgressBar
        Property LeSweepStatusLabel As System.Windows.Controls.TextBlock
        Property LeSweepCaseCountLbl As System.Windows.Controls.TextBlock
        Property LeSweepTimeEstLbl As System.Windows.Controls.TextBlock
        Property LeSweepResultsStack As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' A CancellationTokenSource cannot be reset once it has been cancelled, so each sweep run
        ''' needs a new one; it also implements IDisposable.
        ''' </summary>
        Property LeSweepCancelSource As System.Threading.CancellationTokenSource
        ''' <summary>
        ''' The sweep setting TextBoxes hold raw text, so any reader has to parse them and handle
        ''' empty or non-numeric input.
        ''' </summary>
        Property LeSweepXMinBox As System.Windows.Controls.TextBox
        Property LeSweepXMaxBox As System.Windows.Controls.TextBox
        Property LeSweepXPointsBox As System.Windows.Controls.TextBox
        Property LeSweepTestCurrBox As System.Windows.Controls.TextBox
        Property LeSweepFreqBox As System.Windows.Controls.TextBox
        ''' <summary>
        ''' IsChecked on a RadioButton is a Nullable(Of Boolean), so a check of the chosen method
        ''' has to treat Nothing as not selected.
        ''' </summary>
        Property LeSweepMethodMagRadio As System.Windows.Controls.RadioButton
        Property LeSweepMethodAcRadio As System.Windows.Controls.RadioButton
        Property LeSweepSecPerSolveBx As System.Windows.Controls.TextBox
        ''' <summary>
        ''' The topology choices are CheckBoxes rather than radio buttons, so both can be ticked at
        ''' once, or neither.
        ''' </summary>
        Property LeSweepTopologyStd As System.Windows.Controls.CheckBox
        Property LeSweepTopologyTPole As System.Windows.Controls.CheckBox
        ''' <summary>
        ''' The steel and magnet choices come from ComboBoxes, whose SelectedItem is Nothing while
        ''' no entry is chosen.
        ''' </summary>
        Property LeSweepSteelCombo As System.Windows.Controls.ComboBox
        Property LeSweepMagnetCombo As System.Windows.Controls.ComboBox
        ''' <summary>
        ''' FEMM and analytical frequency sweeps are kept in separate lists of different point
        ''' types, so both results can exist for the same tab at once.
        ''' </summary>
        Property LastFemmFreqSweep As List(Of Calculations.FEMM.FemmInterface.LeFreqSweepPoint)
        Property LastAnalyticalFreqSweep As List(Of Calculations.LeAcPoint)
        ''' <summary>
        ''' The plot canvas and its host Window are held together so the plot can be reached again
        ''' after it has been opened; the Window reference is Nothing until one is created.
        ''' </summary>
        Property LeFreqPlotCanvas As System.Windows.Controls.Canvas
        Property LeFreqPlotWindow As System.Windows.Window

        ''' <summary>Last measured Bg (data-m column on Tab 2) in Tesla.
        ''' Used by the Mmf-out row to form "defined B / measured B" on
        ''' the next recalc. Zero means "no measurement entered".</summary>
        Property MeasuredBg As Double
        ''' <summary>Last measured BL (data-m column on Tab 4) in Tesla-metres.
        ''' Same role as MeasuredBg but for the B-field × Length product.</summary>
        Property MeasuredBL As Double
        'Voice Coil spec-table tab (full layout: spec table, drawing,
        'and the same axis/gain/gap sweep right-pane as the geometry tab).
        Property VoiceCoilSpecTable As System.Windows.Controls.Grid
        ''' <summary>
        ''' Stored beside VoiceCoilSpecTable so the voice-coil tab has its own indicator, separate
        ''' from MotorRefreshIndicator.
        ''' </summary>
        Property VoiceCoilRefreshIndicator As System.Windows.Controls.TextBlock
        'Local refresh flag shared between the design's two free-positioned
        'drawing surfaces (VC schematic + motor consolidated cross-section +
        'BL curve). Lazily allocated on the first outline-only creation,
        'stays Nothing when every panel carries the labels.
        Property VoiceCoilDrawingTimestamp As System.Nullable(Of DateTime)
        'TImestamp that is set when changing a parameter
        'Mainly used for timer event that needs to fire for freefloating canvas/tables to update theirvalues
        Property LastDesignChangeTimestamp As DateTime
        ''' <summary>Cached sweep result sets for this design.</summary>
        Property SweepResults As List(Of SweepResultSet)
    End Class

End Class
