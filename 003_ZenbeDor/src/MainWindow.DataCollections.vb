Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calibration
Imports ZenbeDor.Models

Partial Public Class MainWindow
    Inherits Window

#Region "Data Collections"
    ' Individual design data

    Partial Friend Class DesignTabData
        ''' <summary>
        ''' Backing fields for the sweep and μr-mode properties below. They live on the
        ''' per-design tab object, so each open design has its own sweep controls, token source,
        ''' mode and progress widgets.
        ''' </summary>
        Private _SweepResultsStack As StackPanel
        Private _SweepWindHMinBox As TextBox
        Private _SweepWindHMaxBox As TextBox
        Private _SweepCasesBox As TextBox
        Private _SweepRunButton As Button
        Private _SweepCancelButton As Button
        Private _SweepProgressBar As ProgressBar
        Private _SweepStatusLabel As TextBlock
        Private _SweepCancelSource As System.Threading.CancellationTokenSource
        Private _SweepMode As String
        Private _SweepModeButtons As Dictionary(Of String, Button)
        Private _SweepMinLabel As TextBlock
        Private _SweepMaxLabel As TextBlock
        Private _IterativeMode As MotorCalculatorBH.IterativeMuMode
        Private _MuModeCombo As ComboBox

        ''' <summary>
        ''' Gives every collection an empty instance, so later code can add entries without null
        ''' checks. Cached results start as Nothing until a calculation stores one. The design
        ''' starts clean on the "Initial Design" page, with a fresh SpeakerDesign, a sweep mode
        ''' of "WindH" and μr mode LinearOff.
        ''' </summary>
        Public Sub New()
            CurrentPage = "Initial Design"
            IsDirty = False
            FilePath = Nothing
            DesignName = "Design"
            BackgroundColor = Colors.White
            Controls = New Dictionary(Of String, FrameworkElement)()
            OutputLabels = New Dictionary(Of String, TextBlock)()
            OutputControls = New Dictionary(Of String, TextBlock)()
            VoiceCoilTabDisplays = New Dictionary(Of String, TextBlock)()
            MotorTabDisplays = New Dictionary(Of String, TextBlock)()
            MotorTabOutputs = New Dictionary(Of String, TextBlock)()
            LastRotersResult = Nothing
            LastBHResult = Nothing
            LastFemmResult = Nothing
            LastBHCYokeResult = Nothing
            SuppressGeomChange = False
            SuppressDirty = False
            ' The cap reduction starts at zero with an empty target string.
            AppliedCapReduction = 0.0
            AppliedCapTarget = ""
            LastFemmCYokeResult = Nothing
            LiveChartRefresh = New List(Of Action)()
            LeAnalyticalResult = Nothing
            LeSweepAxisInputs = New Dictionary(Of String, LeAxisInput)()
            LeSweepCases = New List(Of LeSweepCase)()
            MeasuredBg = 0.0
            MeasuredBL = 0.0
            ' Stamped with the construction time, so a new tab counts as changed at the moment
            ' it was opened.
            LastDesignChangeTimestamp = DateTime.Now
            SweepResults = New List(Of SweepResultSet)()
            ' Must be one of the two keys the sweep code recognises, "WindH" or "Height".
            ' SweepModeButtons is keyed by these same strings.
            SweepMode = "WindH"
            SweepModeButtons = New Dictionary(Of String, Button)()
            IterativeMode = MotorCalculatorBH.IterativeMuMode.LinearOff
            ContentPanels = New Dictionary(Of String, UIElement)()
            PageButtons = New Dictionary(Of String, Button)()
            Design = New SpeakerDesign()
        End Sub

        ' ==== Parameter Sweep ====
        ' UI references — wired by BuildMotorTab, stored here so OnWindHChanged can read them.
        Public Property SweepResultsStack As StackPanel
            Get
                Return _SweepResultsStack
            End Get
            Set(value As StackPanel)
                _SweepResultsStack = value
            End Set
        End Property

        Public Property SweepWindHMinBox As TextBox
            Get
                Return _SweepWindHMinBox
            End Get
            Set(value As TextBox)
                _SweepWindHMinBox = value
            End Set
        End Property

        Public Property SweepWindHMaxBox As TextBox
            Get
                Return _SweepWindHMaxBox
            End Get
            Set(value As TextBox)
                _SweepWindHMaxBox = value
            End Set
        End Property

        Public Property SweepCasesBox As TextBox
            Get
                Return _SweepCasesBox
            End Get
            Set(value As TextBox)
                _SweepCasesBox = value
            End Set
        End Property

        Public Property SweepRunButton As Button
            Get
                Return _SweepRunButton
            End Get
            Set(value As Button)
                _SweepRunButton = value
            End Set
        End Property

        Public Property SweepCancelButton As Button
            Get
                Return _SweepCancelButton
            End Get
            Set(value As Button)
                _SweepCancelButton = value
            End Set
        End Property

        Public Property SweepProgressBar As ProgressBar
            Get
                Return _SweepProgressBar
            End Get
            Set(value As ProgressBar)
                _SweepProgressBar = value
            End Set
        End Property

        Public Property SweepStatusLabel As TextBlock
            Get
                Return _SweepStatusLabel
            End Get
            Set(value As TextBlock)
                _SweepStatusLabel = value
            End Set
        End Property

        ''' <summary>
        ''' Each DesignTabData owns its own token source, so a sweep running in one tab is
        ''' cancelled independently of sweeps in other tabs.
        ''' </summary>
        Public Property SweepCancelSource As System.Threading.CancellationTokenSource
            Get
                Return _SweepCancelSource
            End Get
            Set(value As System.Threading.CancellationTokenSource)
                _SweepCancelSource = value
            End Set
        End Property

        ' Which Y input is swept: "WindH" or "Height"
        Public Property SweepMode As String
            Get
                Return _SweepMode
            End Get
            Set(value As String)
                _SweepMode = value
            End Set
        End Property

        ''' <summary>
        ''' Keyed by sweep mode string ("WindH" / "Height"), which lets the active mode's button
        ''' be looked up from SweepMode.
        ''' </summary>
        Public Property SweepModeButtons As Dictionary(Of String, Button)
            Get
                Return _SweepModeButtons
            End Get
            Set(value As Dictionary(Of String, Button))
                _SweepModeButtons = value
            End Set
        End Property

        ' "WindH" or "Height" header for min column
        Public Property SweepMinLabel As TextBlock
            Get
                Return _SweepMinLabel
            End Get
            Set(value As TextBlock)
                _SweepMinLabel = value
            End Set
        End Property

        ' corresponding max column header
        Public Property SweepMaxLabel As TextBlock
            Get
                Return _SweepMaxLabel
            End Get
            Set(value As TextBlock)
                _SweepMaxLabel = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as LinearOff, set in the constructor; the MuModeCombo below shows this value.
        ''' </summary>
        Public Property IterativeMode As MotorCalculatorBH.IterativeMuMode
            Get
                Return _IterativeMode
            End Get
            Set(value As MotorCalculatorBH.IterativeMuMode)
                _IterativeMode = value
            End Set
        End Property

        ' μr mode combo — tracked for cross-tab sync
        Public Property MuModeCombo As ComboBox
            Get
                Return _MuModeCombo
            End Get
            Set(value As ComboBox)
                _MuModeCombo = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the tab caption from DesignName, adding " *" while the design is dirty:
        ''' DesignName "Woofer" with IsDirty True shows "Woofer *". It expects the header to be
        ''' a StackPanel whose first child is a TextBlock. With no TabItem, any other header
        ''' shape, or an empty panel, it does nothing.
        ''' </summary>
        Public Sub UpdateTabHeader()
            If TabItem IsNot Nothing Then
                Dim displayName As String = If(IsDirty, DesignName & " *", DesignName)

                ' TryCast yields Nothing rather than throwing when the header is not a
                ' StackPanel, so a plain string header is skipped.
                Dim headerPanel = TryCast(TabItem.Header, StackPanel)
                If headerPanel IsNot Nothing AndAlso headerPanel.Children.Count > 0 Then
                    Dim nameBlock = TryCast(headerPanel.Children(0), TextBlock)
                    If nameBlock IsNot Nothing Then
                        nameBlock.Text = displayName
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Acts only on the clean-to-dirty change, so repeated edits don't rewrite the header
        ''' each time.
        ''' </summary>
        Public Sub MarkDirty()
            If Not Me.IsDirty Then
                Me.IsDirty = True
                Me.UpdateTabHeader() ' Update UI immediately
            End If
        End Sub

        ''' <summary>
        ''' Mirror of MarkDirty: it refreshes the header only when the design was actually
        ''' dirty, so the " *" suffix is removed once.
        ''' </summary>
        Public Sub MarkClean()
            If Me.IsDirty Then
                Me.IsDirty = False
                Me.UpdateTabHeader() ' Update UI immediately
            End If
        End Sub
    End Class


    ' ============================================================
    ' CALIBRATION SWEEP CASE
    ' ============================================================
    Friend Class SweepCase
        ''' <summary>
        ''' One row of the calibration sweep. For a single WindH / overhang point it holds the
        ''' analytical BH results and the FEMM results side by side, plus the profiles, the
        ''' Negative Multiplier outputs and the UI cells for that row.
        ''' </summary>
        Public CaseNumber As Integer
        Public WindH As Double
        Public OverhangZ As Double      ' Overhang as fraction of FTpLength
        Public Turns As Double          ' Actual solved turns given WindH and VCOD constraint
        Public VCOD As Double           ' Fixed voice coil OD (mm)

        ' BH results
        Public BH_IntCoilB As Double
        ''' <summary>
        ''' Analytical (BH model) outputs for this case; the ratio properties below use them as
        ''' denominators.
        ''' </summary>
        Public BH_BL As Double
        Public BH_Bg As Double
        Public BH_FPSat As Double
        Public BH_BPSat As Double
        Public BH_PoleSat As Double

        ' FEMM results
        Public FM_IntCoilB As Double
        ''' <summary>
        ''' FEMM outputs for the same case; the ratio properties below use them as numerators.
        ''' The peak-B fields have no analytical counterpart.
        ''' </summary>
        Public FM_BL As Double
        Public FM_Bg As Double
        Public FM_FPSat As Double
        Public FM_BPSat As Double
        Public FM_PoleSat As Double
        Public FM_FPPeakB As Double
        Public FM_BPPeakB As Double
        Public FM_PolePeakB As Double

        ' I of x: symmetric gap-center displacement sweep (done inside FEMM runner).
        ' Arrays are populated once FEMM for this case completes.
        Public BH_ProfileX() As Double = Nothing   ' mm offsets from gap centre
        Public BH_ProfileY() As Double = Nothing   ' T at each offset (analytical)
        Public FM_ProfilePos() As Double = Nothing  ' FEMM line positions (1 per step)
        Public FM_ProfileB() As Double = Nothing    ' FEMM average |B| at each line (T)

        ' Gap axis and steel width for charting
        Public GapCenterZ As Double = 0.0   ' Gap centre Z from magnet center (mm)
        Public CWPE As Double = 0.0         ' Magnet steel width (mm)

        ' Calc Negative Multiplier outputs (populated after FEMM for this case)
        Public NegMultK As Double = 0.0     ' NegativeMultiplier K value
        Public NegMultRes As Double = 0.0   ' Negative Multiplier Res (ohms)

        ' Ratios
        Public ReadOnly Property IntCoilB_Ratio As Double
            Get
                ' FEMM value divided by BH value, e.g. FM_IntCoilB 0.95 over BH_IntCoilB 1.00
                ' gives 0.95. A BH value of zero or below returns 0 instead of dividing, so
                ' unfinished or failed cases read 0 rather than Infinity or NaN.
                Return If(BH_IntCoilB > 0, FM_IntCoilB / BH_IntCoilB, 0)
            End Get
        End Property
        Public ReadOnly Property BL_Ratio As Double
            Get
                ' Same guard as above: BH_BL 10 with FM_BL 9.2 gives 0.92, and BH_BL 0 gives
                ' 0.
                Return If(BH_BL > 0, FM_BL / BH_BL, 0)
            End Get
        End Property
        Public ReadOnly Property Bg_Ratio As Double
            Get
                ' Gap flux density ratio, with the same zero guard on the BH denominator.
                Return If(BH_Bg > 0, FM_Bg / BH_Bg, 0)
            End Get
        End Property

        ''' <summary>
        ''' Every case starts as "Pending" with no error text until the sweep processes it.
        ''' </summary>
        Public Status As String = "Pending"
        Public ErrorMsg As String = ""

        ' WPF output cell references (name → TextBlock)
        Public RowCells As New Dictionary(Of String, System.Windows.Controls.TextBlock)()
    End Class

    ' ============================================================
    ' SWEEP RESULT SET  (one entry per completed WindH sweep)
    ' ============================================================
    Friend Class SweepResultSet
        ' --- Identity ---
        Public Topology As String = "Standard"   ' "Standard" or "C-Yoke"
        ''' <summary>
        ''' SweepMode records which input the sweep varied. Col1Header and Col2Header are the
        ''' labels written into the output table, so they should agree with that mode.
        ''' </summary>
        Public SweepMode As String = "WindH"     ' "WindH" or "Height"
        Public Col1Header As String = "WindH"    ' Column 1 header text used in output table
        Public Col2Header As String = "Z"        ' Column 2 header text used in output table
        ''' <summary>
        ''' The swept input's lower and upper bounds and the number of cases run between them;
        ''' SweepMode says which input they belong to.
        ''' </summary>
        Public WindHMin As Double
        Public WindHMax As Double
        Public CaseCount As Integer
        ' --- Baseline summary ---
        Public PPEX As Double
        Public FPTH As Double
        Public MGTH As Double
        ''' <summary>
        ''' Defaults to the moment this object is created, which is when the run's result set is
        ''' built.
        ''' </summary>
        Public RunTimestamp As DateTime = DateTime.Now

        ' --- Case data ---
        Public Cases As New List(Of SweepCase)()

        ' --- WPF UI references (set after BuildResultElement) ---
        Public IsExpanded As Boolean = True
        ''' <summary>
        ''' The UI references stay Nothing until the result card is built, so code that updates
        ''' them must handle Nothing.
        ''' </summary>
        Public BodyPanel As StackPanel
        Public HeaderBorder As Border           ' Display case name on collapse
        Public SummaryLabel As TextBlock
        Public ProgressLabel As TextBlock
        Public ChartCanvas As Canvas

        ' --- Per-result case navigation (FEMM tab) ---
        Public CurrentCaseIdx As Integer = -1
        ''' <summary>
        ''' Buttons for picking a case on the FEMM tab, keyed by a string per case.
        ''' CurrentCaseIdx starts at -1, before any case is selected.
        ''' </summary>
        Public CaseBtns As New Dictionary(Of String, Button)()
        Public CaseBtnPanel As WrapPanel
        Public ExportBtn As Button

        ' --- Normalization state ---
        ' When True, all BH-derived values displayed in this result's output tables
        ' are shown normalized (FEMM-referenced) and an "Originally:" value is appended.
        Public IsNormalized As Boolean = False
        ''' <summary>
        ''' Button that flips IsNormalized for this result card only; other result sets keep
        ''' their own state.
        ''' </summary>
        Public NormalizeBtn As Button        ' Toggle button in the card header
    End Class

    ' ============================================================
    ' One entry per swept input axis on the Le Analytical input panel.
    ' Holds the UI controls and a lambda that returns a single-point baseline.
    Friend Class LeAxisInput

        ''' <summary>
        ''' Identifies the axis and labels it in the Le input panel. Min, Max and Levels are
        ''' read from the text boxes at the moment Values or LevelCount is called.
        ''' </summary>
        Public AxisName As String      ' e.g. "BLSpanFTh", "BLSpanZ", "VCOD", "Option1"
        Public DisplayLabel As String  ' e.g. "BLSpanFTh"   (shown in the input panel)
        Public Units As String
        Public EnableChk As CheckBox
        Public MinBox As TextBox       ' "low" value
        Public MaxBox As TextBox       ' "high" value
        Public LevelsBox As TextBox    ' number of evenly-spaced sweep points
        ' Returns the current baseline single value from tab data.
        Public BaselineGetter As Func(Of DesignTabData, Double)

        ' Returns the list of values for this axis.
        ' When unchecked: [baseline].  When checked: min … max evenly spaced across levels.
        Public Function Values(designData As DesignTabData) As List(Of Double)
            ' The baseline comes from BaselineGetter for the given tab. An unchecked or
            ' missing checkbox returns just that baseline. Otherwise the values run from min
            ' to max in evenly spaced steps. Example: min 10, max 20, levels 3 gives 10, 15,
            ' 20.
            Dim result As New List(Of Double)()
            Dim base As Double = BaselineGetter(designData)

            If EnableChk Is Nothing OrElse Not EnableChk.IsChecked Then
                result.Add(base)
                Return result
            End If

            Dim low As Double = base, high As Double = base
            Dim levels As Integer = 1
            Double.TryParse(MinBox.Text, low)
            Double.TryParse(MaxBox.Text, high)
            ' A levels entry that fails to parse gives 0, and any value below 1 is then forced
            ' to 1, so the axis always contributes at least one value.
            Integer.TryParse(LevelsBox.Text, levels)
            If levels < 1 Then levels = 1

            ' With a single level only the low value is used and the max box is ignored.
            If levels = 1 Then
                result.Add(low)
            Else
                For i As Integer = 0 To levels - 1
                    ' The step is (high − low) / (levels − 1). Because the division is
                    ' floating point, the last point lands exactly on high. For levels 5 over
                    ' 0–8 this gives 0, 2, 4, 6, 8.
                    result.Add(low + (high - low) * i / (levels - 1))
                Next
            End If
            Return result
        End Function

        ' How many rows does this axis contribute to the case matrix?
        Public Function LevelCount() As Integer
            ' Uses the same checkbox test and level clamping as Values, so the count returned
            ' here equals the length of the list Values would return. Multiplying these counts
            ' across axes gives the size of the case matrix.
            If EnableChk Is Nothing OrElse Not EnableChk.IsChecked Then Return 1
            Dim levels As Integer = 1
            Integer.TryParse(LevelsBox.Text, levels)
            Return If(levels < 1, 1, levels)
        End Function
    End Class


    ''' <summary>
    ''' One row of the Le sweep, pairing the geometry snapshot with its analytical and FEMM
    ''' inductance results and the summary figures shown in the Le output matrix.
    ''' </summary>
    Friend Class LeSweepCase
        Public CaseID As String            ' "Case 1", "Case 2", …

        Public GeometrySummary As String   ' Human-readable geometry description

        ' One snapshot object; only the swept fields differ between rows.
        Public LeGeom As Calculations.LeGeometry

        ''' <summary>
        ''' Topology label for this case; SweepResultSet uses "Standard" and "C-Yoke" for the
        ''' same purpose.
        ''' </summary>
        Public Topology As String

        ''' <summary>
        ''' Analytical and FEMM Le results for the same geometry. FemmDataValid and FemmStatus
        ''' tell whether the FEMM side can be used.
        ''' </summary>
        Public AnalyticalLe As Calculations.LeResult
        Public FemmLe As Calculations.LeResult

        Public FemmDataValid As Boolean
        Public FemmStatus As String

        ' Le summary values (pre-computed so the Le output matrix can use them)
        Public Le0_mH As Double
        ''' <summary>
        ''' Inductance at negative and positive displacement, in mH like Le0_mH. AsymmetryPct
        ''' and Xsym_mm summarise the difference between the two sides.
        ''' </summary>
        Public LeNegX_mH As Double
        Public LePosX_mH As Double
        Public AsymmetryPct As Double
        Public Xsym_mm As Double

        Public RunTimeSec As Double

        Public Status As String            ' Pending / Running / Done / Error
    End Class
    '=============================================================
#End Region

    ' --- LxFI / Matrix mode types ---
    Public Class LxFIRow
        ''' <summary>
        ''' One inductance sample: displacement in mm, frequency in Hz, current in A, with the
        ''' resulting inductance in mH and resistance in ohms. CaseTag links the sample to its
        ''' matrix case.
        ''' </summary>
        Public Property CaseTag As String = ""
        Public Property X_mm As Double
        Public Property F_Hz As Double
        Public Property I_A As Double
        Public Property L_mH As Double
        Public Property R_ohm As Double
    End Class
    ''' <summary>
    ''' One geometry/material combination in the LxFI matrix. The cap, ring and T-pole fields
    ''' are what change from case to case, with dimensions in mm.
    ''' </summary>
    Friend Class LxFIMatrixCase
        Public Property Tag As String = ""
        Public Property CapThk As Double = 0.0    ' mm
        Public Property CapHgt As Double = 0.0    ' mm
        Public Property RingMat As String = ""
        Public Property RingThk As Double = 0.0   ' mm
        Public Property TPoleMat As String = ""
    End Class

    ''' <summary>
    ''' Runs one calibration pass for every checked preset paired with every checked material,
    ''' e.g. 3 presets × 2 materials = 6 runs. Progress, per-test results, log lines and
    ''' completion arrive through the runner's events while the run is awaited.
    ''' </summary>
    Private Async Sub OnCalSuiteStart(sender As Object, e As RoutedEventArgs)
        ' Gather run parameters from GUI selectors
        Dim presets = _calSuitePresetLibrary.Where(AddressOf IsPresetChecked).ToList()
        Dim selectedMats = _calSuiteMaterialLibrary.Where(AddressOf IsMaterialChecked).ToList()
        ' Computed before the empty check; it is used only for the initial "0 / total" label.
        Dim totalRuns = presets.Count * selectedMats.Count

        ' With nothing selected the handler leaves before touching any UI or results, so the
        ' previous run's display stays as it was.
        If presets.Count = 0 OrElse selectedMats.Count = 0 Then
            Return
        End If

        ' Reset UI
        _calSuiteResults.Clear()
        ' Resets the progress display and locks the selectors and the Validate and Start
        ' buttons, so the selection can't change and a second run can't start mid-run. Cancel
        ' is the only active control.
        _calSuiteProgressBar.Value = 0
        _calSuiteProgressLabel.Text = $"0 / {totalRuns}"
        _calSuiteCurrentTestLabel.Text = "Starting…"
        _calSuiteStatusLabel.Text = ""
        _calSuiteExportButton.IsEnabled = False
        _calSuiteOpenLogButton.IsEnabled = False
        SetCalSuiteSelectorsEnabled(False)
        _calSuiteValidateButton.IsEnabled = False
        _calSuiteStartButton.IsEnabled = False
        _calSuiteCancelButton.IsEnabled = True

        ' A fresh token source for each run; its token is what RunAsync receives.
        _calSuiteCts = New System.Threading.CancellationTokenSource()

        ' A new runner for each run, built on the shared database context and BH repository,
        ' so its event handlers are attached to this run only and never pile up across runs.
        Dim runner As New CalibrationRunner(_dbContext, _bhRepo)

        ' Attach progress/completion events
        AddHandler runner.ProgressChanged, AddressOf ReportProgress
        ' RunComplete is routed to SaveCalibrationResults, so saving happens through the
        ' runner's completion event rather than after the Await below.
        Dim runContext As New CalSuiteRunContext(Nothing) With {.Owner = Me, .GeometryPresets = presets, .TestNames = selectedMats}
        AddHandler runner.TestCompleted, AddressOf runContext.OnResultReported
        AddHandler runner.LogMessage, AddressOf ReportStatus
        AddHandler runner.RunComplete, AddressOf SaveCalibrationResults

        Try
            ' Awaiting keeps the UI thread responsive during the run. Because this is an Async
            ' Sub event handler, the Catch is what keeps an exception from RunAsync from
            ' escaping to the dispatcher.
            Await runner.RunAsync(presets, selectedMats, _calSuiteCts.Token)
        Catch ex As Exception
            ' On an exception it shows the message, clears the current-test label and zeroes
            ' the progress bar.
            Dispatcher.Invoke(Sub()
                                  _calSuiteStatusLabel.Text = $"Unexpected error: {ex.Message}"
                                  _calSuiteCurrentTestLabel.Text = ""
                                  _calSuiteProgressBar.Value = 0
                              End Sub)
        End Try
    End Sub

End Class
