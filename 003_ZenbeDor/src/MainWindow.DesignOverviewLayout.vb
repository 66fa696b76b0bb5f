Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ExcelDataReader


Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.TextFormatting
Imports ZenbeDor.Calculations
Imports FenneLio.Data
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window


#Region "8I. DESIGN TAB LAYOUT CREATION"


#Region "8B. PANEL GEOMETRY CONSTANTS"

    ' Fixed sizes (WPF DIPs) of the DESIGN worktable columns and rows.
    Private Const CALC_PANEL_HEIGHT As Double = 116     ' VC Calc + Motor Calc rows: label, grid of outputs, footer
#End Region

#Region "8B. PANEL COLORS (Dark Theme)"

    '' Blue tint for the Voice Coil (input + calc) band
#End Region

#Region "8C. DESIGN PAGE INPUT SIZING GROUP"


#End Region

#Region "8D. INPUT SIZING MEASUREMENTS"

    '' The input layout stores margins and panel sizes in WPF device-independent pixels (DIPs).


#End Region

#Region "8G. WINDOW & PAGE MINIMUM SIZING"

#Region "8G.1 Minimum Window Size Reset Controler"
    ''' <summary>
    ''' Does nothing unless both containers are registered under these exact names; the deferred
    ''' call from CreateDesignOverviewPanel depends on that registration.
    ''' </summary>
    Private Sub ApplyMeasuredMinimumWindowSize(designData As DesignTabData)
        If _minWindowSizeApplied OrElse designData Is Nothing Then Exit Sub
        If Not designData.Controls.ContainsKey("ContentContainer") OrElse
           Not designData.Controls.ContainsKey("NavPanelContainer") Then
            Exit Sub
        End If

        ' TryCast yields Nothing when a registered control is not a Grid, and the window content
        ' must also be a Grid; any miss ends the method without retrying.
        Dim contentContainer = TryCast(designData.Controls("ContentContainer"), Grid)
        Dim navPanel = TryCast(designData.Controls("NavPanelContainer"), Grid)
        Dim rootGrid As Grid = TryCast(Me.Content, Grid)
        If contentContainer Is Nothing OrElse navPanel Is Nothing OrElse rootGrid Is Nothing Then Exit Sub
        ' Layout is not finished yet: the method posts itself again at ApplicationIdle and exits.
        ' It keeps doing so until every size is positive and the root grid has at least four rows,
        ' because rows 0, 1 and 3 are read below.
        If contentContainer.ActualHeight <= 0 OrElse navPanel.ActualWidth <= 0 OrElse
           rootGrid.ActualWidth <= 0 OrElse rootGrid.ActualHeight <= 0 OrElse
           Me.ActualWidth <= 0 OrElse Me.ActualHeight <= 0 OrElse
           rootGrid.RowDefinitions.Count < 4 Then
            Dispatcher.BeginInvoke(
                Sub() ApplyMeasuredMinimumWindowSize(designData),
                DispatcherPriority.ApplicationIdle)
            Exit Sub
        End If
        '  Window chrome = window size minus the root grid size
        Dim chromeWidth As Double = Me.ActualWidth - rootGrid.ActualWidth
        Dim chromeHeight As Double = Me.ActualHeight - rootGrid.ActualHeight 'This accounts for toolbar width that is vaible not =  0
        '  Find minimum horizontal for the desing tab when desing panel at its minimum width.    
        Dim contentHorizontalMargin As Double = contentContainer.Margin.Left +
                                                contentContainer.Margin.Right
        Dim contentVerticalMargin As Double = contentContainer.Margin.Top +
                                              contentContainer.Margin.Bottom

    
        ''Measures the actual WPF tab header from the live UI heights 
        Dim topRowHeight As Double = rootGrid.RowDefinitions(0).ActualHeight
        ' Row 1 holds the tab area; the part that is not content or content margin is counted as
        ' tab chrome. Example: row 760, content 700, margins 16 gives 44. The result is clamped to
        ' 0 in case the content is taller than the row.
        Dim tabHeaderHeight As Double = rootGrid.RowDefinitions(1).ActualHeight
        Dim statusRowHeight As Double = rootGrid.RowDefinitions(3).ActualHeight
        Dim tabChromeHeight As Double = Math.Max(
            0.0,
            tabHeaderHeight - (contentContainer.ActualHeight + contentVerticalMargin))

        'Find minimum width
        Dim functionalMinWidth As Double = Math.Ceiling(chromeWidth +
                                                        contentHorizontalMargin +
                                                        contentContainer.MinWidth +
                                                        navPanel.ActualWidth +
                                                        navPanel.Margin.Left +
                                                        navPanel.Margin.Right)
        'Find minumum height
        Dim functionalMinHeight As Double = Math.Ceiling(chromeHeight +
                                                         topRowHeight +
                                                         statusRowHeight +
                                                         tabChromeHeight +
                                                         contentVerticalMargin +
                                                         contentContainer.MinHeight)
        '  Measurements outside the plausible range fall back to the default minimums.
        If functionalMinWidth < 1000 OrElse functionalMinWidth > 2400 Then
            ' Example: a measured width of 950 is outside 1000..2400 and becomes 1180, while 1300
            ' is kept as measured.
            functionalMinWidth = 1180
        End If

        ' Height uses its own plausible range the same way: for example, 650 becomes 860, while
        ' 900 is kept.
        If functionalMinHeight < 700 OrElse functionalMinHeight > 1600 Then
            functionalMinHeight = 860
        End If

        ' The extra margin is added to the width only. Example: a functional floor of 1250 becomes
        ' a minimum of 1269.
        Dim minimumWidth As Double = functionalMinWidth + DesignWindowMargin
        Dim workAreaWidth As Double = SystemParameters.WorkArea.Width
        ' If the padded minimum is wider than the screen work area, the margin is dropped.
        ' Example: floor 1250, work area 1260 gives max(1250, 1260) = 1260, which fills the
        ' screen. If the floor itself is wider than the work area, the floor wins.
        If workAreaWidth > 0 AndAlso minimumWidth > workAreaWidth Then
            minimumWidth = Math.Max(functionalMinWidth, workAreaWidth)
        End If

        Dim minimumHeight As Double = functionalMinHeight
        ' The minimum is applied first; the current size is then only ever raised to meet it,
        ' never shrunk.
        Me.MinWidth = minimumWidth
        Me.MinHeight = minimumHeight

        If Me.Width < minimumWidth Then Me.Width = minimumWidth
        If Me.Height < minimumHeight Then Me.Height = minimumHeight

        ' The latch is set before the reassert is posted, so any retry still queued from the
        ' deferral path returns immediately.
        _minWindowSizeApplied = True
        '--------------------------------------------------------------
        '  Startup window minimum: After moving / maximizing, then pressing the
        '  maximize button to restore down, the native minimum-size track uses old
        '  values (e.g. ~1406 minimum width) until the system maximize cycle refreshes.
        '  Reassert the Design minimum after WPF startup / restore events
        '  so restored size uses measured values, not stale startup/Win32 minimums.
        ' --------------------------------------------------------------
        '  Latch measured design minimums for later reassertion so restore operations
        '  cannot leave Me.MinWidth/MinHeight at stale pre-measurement values.
        ' --------------------------------------------------------------
        _minWindowTargetW = minimumWidth
        _minWindowTargetH = minimumHeight
        ' The same values are pushed again at ApplicationIdle, after the current round of window
        ' and layout work has run, through the latched targets above.
        Dispatcher.BeginInvoke(
            Sub() ReassertMinimumWindowSize(),
            DispatcherPriority.ApplicationIdle
        )
        '  The log holds the startup target written here and every later reassertion,
        '  so a later WPF/Win32 minimum-size refresh can be traced against it.
        Try
            ' The log line records every term of both sums, so a wrong minimum can be traced to
            ' the measurement that caused it. Any I/O error is swallowed.
            File.AppendAllText(
                 "C:\Projects\FenneLioSolution\Diagnostic Files\WindowMinSize.txt",
                       $"{DateTime.Now:s}  window {Me.ActualWidth:F0}x{Me.ActualHeight:F0}" +
                       $"  chrome {chromeWidth:F0}x{chromeHeight:F0}" +
                       $"  nav {(navPanel.ActualWidth + navPanel.Margin.Left + navPanel.Margin.Right):F0}" +
                       $"  rows top {topRowHeight:F0} tab {tabHeaderHeight:F0}" +
                       $" status {statusRowHeight:F0} tabChrome {tabChromeHeight:F0}" +
                       $"  content min {contentContainer.MinWidth:F0}x{contentContainer.MinHeight:F0}" +
                       $" actual {contentContainer.ActualWidth:F0}x{contentContainer.ActualHeight:F0}" +
                       $"  -> functional floor {functionalMinWidth:F0} + margin {DesignWindowMargin:F0}" +
                       $"  workarea {SystemParameters.WorkArea.Width:F0}" +
                       $"  MinWidth {minimumWidth:F0}  MinHeight {minimumHeight:F0}" & vbCrLf)
        Catch ex As Exception
            ' Diagnostic logging must never affect production startup.
        End Try
    End Sub
    ' --------------------------------------------------------------
    '  Re-assert the latched Design minimum against later WPF/Win32 resets.
    ' --------------------------------------------------------------
    Private Sub ReassertMinimumWindowSize()
        ' Guard for a call that arrives before any measurement has latched the targets.
        If _minWindowTargetW <= 0 OrElse _minWindowTargetH <= 0 Then Exit Sub
        ' The current values are read before they are overwritten, so the log shows what was in
        ' force when the reassert ran.
        Dim readMinW As Double = Me.MinWidth
        Dim readMinH As Double = Me.MinHeight
        Dim readW As Double = Me.Width
        Dim readH As Double = Me.Height
        ' Like the first application, the window size is only ever raised to the minimum, never
        ' reduced.
        Me.MinWidth = _minWindowTargetW
        Me.MinHeight = _minWindowTargetH
        If Me.Width < _minWindowTargetW Then Me.Width = _minWindowTargetW
        If Me.Height < _minWindowTargetH Then Me.Height = _minWindowTargetH

        Try
            Dim note As String = ""
            ' A difference of more than half a DIP means the minimum was changed after
            ' ApplyMeasuredMinimumWindowSize set it; smaller differences are treated as rounding,
            ' since the log prints whole numbers.
            If Math.Abs(readMinW - _minWindowTargetW) > 0.5 _
            OrElse Math.Abs(readMinH - _minWindowTargetH) > 0.5 Then

                note = "  *** SOMETHING ELSE WROTE MinWidth/MinHeight AFTER US ***"
            End If
            ' Logging errors are swallowed here too, so a failed write cannot stop the
            ' reassertion, which has already been applied above.
            File.AppendAllText(
                "C:\Projects\FenneLioSolution\Diagnostic Files\WindowMinSize.txt",
                $"{DateTime.Now:s}  reassert: found Min {readMinW:F0}x{readMinH:F0}" +
                $"  size {readW:F0}x{readH:F0}" +
                $"  -> set Min {_minWindowTargetW:F0}x{_minWindowTargetH:F0}" +
                $"  size {Me.Width:F0}x{Me.Height:F0}{note}" & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub


#End Region '------Resize Minimum 


#End Region

#End Region


#Region "8I.a CREATE DESIGN OVERVIEW PANEL"

    ''' <summary>
    ''' Creates the four-column layout for the Design sub-tab.
    ''' </summary>
    ''' <returns>New instance of UIElement, the Design overview panel</returns>
    Private Function CreateDesignOverviewPanel(designData As DesignTabData) As UIElement

#Region "8I.a.1 Create DesignOverviewPanel Grid"

        ' Fixed tracks: 4 x 255 = 1020 DIPs wide and 594 + 116 = 710 DIPs tall. The panels do not
        ' stretch with the window.
        Dim mainGrid As New Grid
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COL_WIDTH)})     ' Φcol1
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COL_WIDTH)})     ' Φcol2
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COL_WIDTH)})     ' Φcol3
        mainGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(COL_WIDTH)})     ' Φcol4
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(INPUT_PANEL_HEIGHT)})   ' Φrow1
        mainGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(CALC_PANEL_HEIGHT)}) ' Φrow2
        ' ---------------------- END GRID DEFINITION -------------
   
#End Region      '-------------------------------------------

#Region "8I.a.2-7 PANEL INSTANCE CREATION"
        ' --------------------------
        '  Page 1 CREATE Voice Coil Input + Calc (2 Panels) 
        ' ---------------------------
        'Column 1 | Row 1 = Voice Coil Input (with the Inductance Control below it when shown)
        Dim voiceCoilInputPanel As Grid = CreateVoiceCoilInputGroup(designData) 
        Dim inductanceControlGroup As Grid = Nothing
        ' With the inductance control shown, column 1 row 1 holds a nested two-row grid. The
        ' inputs take their natural height and the inductance group fills whatever is left of the
        ' 594-DIP row.
        If _showInductanceControl Then
            Dim voiceCoilColumnStack As New Grid()
            voiceCoilColumnStack.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            voiceCoilColumnStack.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
            Grid.SetRow(voiceCoilInputPanel, 0)
            voiceCoilColumnStack.Children.Add(voiceCoilInputPanel)
            inductanceControlGroup = CreateInductanceControlGroup(designData)
            Grid.SetRow(inductanceControlGroup, 1)
            voiceCoilColumnStack.Children.Add(inductanceControlGroup)
            Grid.SetColumn(voiceCoilColumnStack, 0)
            Grid.SetRow(voiceCoilColumnStack, 0)
            mainGrid.Children.Add(voiceCoilColumnStack)
        Else
            Grid.SetColumn(voiceCoilInputPanel, 0)  'Φcol0
            Grid.SetRow(voiceCoilInputPanel, 0)     'Φrow0
            mainGrid.Children.Add(voiceCoilInputPanel)
        End If

        '----- Voice Coil Calc Group: Column 1 | Row 2
        Dim voiceCoilCalcGroup As Grid = CreateVoiceCoilCalcGroup(designData)
        Grid.SetColumn(voiceCoilCalcGroup, 0)   'Φcol0
        Grid.SetRow(voiceCoilCalcGroup, 1)      'Φrow1
        mainGrid.Children.Add(voiceCoilCalcGroup)

        ' ---------------------------
        '  Page 1 Create Motor Parts and Motor Calc (2 Panels)
        ' ---------------------------
        '----- Motor Parts Group: Column 2 | Row 1
        Dim motorPartsPanel As Grid = CreateMotorPartsGroup(designData)
        Grid.SetColumn(motorPartsPanel, 1)  'Φcol1
        Grid.SetRow(motorPartsPanel, 0)     'Φrow0
        mainGrid.Children.Add(motorPartsPanel)

        '----- Motor Calc Group: Column 2 | Row 2
        Dim motorCalcGroupPanel As Grid = CreateMotorCalcGroup(designData)
        Grid.SetColumn(motorCalcGroupPanel, 1)  'Φcol1
        Grid.SetRow(motorCalcGroupPanel, 1)     'Φrow1
        mainGrid.Children.Add(motorCalcGroupPanel)

        '| --------------------------
        '  Page 1 Create Soft Parts data and Input data (2 Panels)
        'Column 3 | Row 1 =  SoftPartsGroup, Miscellaneous Input Group
        Dim softInputStack As New StackPanel()
        ' A StackPanel is used in column 3 so the miscellaneous group sits directly under the soft
        ' parts group at their natural heights, both inside row 1.
        Dim softPartsPanel As Grid = CreateSoftPartsGroup(designData)
        softInputStack.Children.Add(softPartsPanel)
        Dim miscellaneousPanel As Grid = CreateMiscGroup(designData)
        softInputStack.Children.Add(miscellaneousPanel)
        Grid.SetColumn(softInputStack, 2)
        Grid.SetRow(softInputStack, 0)
        mainGrid.Children.Add(softInputStack)

        'Column 3 | Row 2 = Soft Parts Calculated
        Dim softPartsCalcPanel As Grid = CreateSoftPartsCalcGroup(designData)
        Grid.SetColumn(softPartsCalcPanel, 2)
        Grid.SetRow(softPartsCalcPanel, 1)
        mainGrid.Children.Add(softPartsCalcPanel)

        '| --------------------------
        '  Page 1 Create Parameters data (1 Panel)
        'Column 4 | Row 1 and 2 = Panel holds all Design State parameters 
        Dim parametersGroupPanel As Grid = CreateParametersGroup(designData)
        Grid.SetColumn(parametersGroupPanel, 3)
        Grid.SetRow(parametersGroupPanel, 0)
        ' The parameters panel spans both rows, giving it the full 710-DIP height of column 4.
        Grid.SetRowSpan(parametersGroupPanel, 2)
        mainGrid.Children.Add(parametersGroupPanel)
#End Region     '---------------------------------

        ' The measurement needs real ActualWidth and ActualHeight values, which only exist after
        ' this grid has been returned, placed and laid out. Posting at ContextIdle delays it until
        ' then, and the method posts itself again if layout still is not ready. The same post ends
        ' the start-up SuppressDirty, so later edits mark the tab dirty.
        Dim overview As New DesignOverviewContext With {.Owner = Me, .DesignTab = designData}
        Dispatcher.BeginInvoke(Sub()
                                   '________________________________________________________________________
                                   overview.ApplyMinimumSizeAndClean()
                               End Sub,
                               DispatcherPriority.ContextIdle)

        '_________________________________________________________________________
        '
        Return mainGrid

    End Function

#End Region


#Region "8I.a: "

    ''' Creates the Helper visually wrapped tooltip popup, generating Tooltip with wrapping (width-bounded textblock).
    Private Function MakeWrappedTip(text As String) As ToolTip
        ' The TextBlock's 420-DIP MaxWidth makes long tip text wrap instead of forming one wide
        ' line. Each call builds a new ToolTip, so every element gets its own instance.
        Dim tip As New ToolTip()
        tip.Content = New TextBlock() With {
            .Text = text,
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420.0
        }
        Return tip
    End Function

    ''' Tooltip text for the "Solve for Wire Size (hold one)" group and its held rows.
    Private Function SolveGroupTipText() As String
        ' Shared by the solver header and by the radio, box and label of both held rows (Wind
        ' Height and DCR).
        Return "Solve — hold one." & vbCrLf & vbCrLf &
               "Wire Size is always calculated; you never type it in." & vbCrLf & vbCrLf &
               "Use the radio buttons to hold either Wind Height or DCR. The held value is kept exactly as you entered it. The wire diameter is then solved so the coil reaches the DCR you entered." & vbCrLf & vbCrLf &
               "Hold Wind Height: the coil height stays as entered and only the wire diameter is solved." & vbCrLf & vbCrLf &
               "Hold DCR: the winding height is solved as well and written back into its box." & vbCrLf & vbCrLf &
               "In both cases the DCR box then shows the DCR the coil actually achieves. It can differ slightly from the figure you typed, because the solved diameter is snapped to a real wire size."
    End Function

    ''' Tooltip text for the read-only Wire Size row.
    Private Function WireSizeTipText() As String
        ' Used only for the three parts of the Wire Size row.
        Return "Wire Size — calculated, not an input." & vbCrLf & vbCrLf &
               "The wire diameter is solved so the coil reaches the DCR you entered at the winding height in force, then snapped to a real wire size using the Step setting above." & vbCrLf & vbCrLf &
               "To change it, change the DCR, the winding height, the wire type or the layer type."
    End Function

#Region "8I.a.2: =================================== PANEL (Voice Coil Input)"

    ''' <summary>
    ''' Creates the Voice Coil input panel.
    ''' This input group also establishes the blue left-column layout band that
    ''' the Voice Coil calculated panel later continues below.
    ''' </summary>
    Private Function CreateVoiceCoilInputGroup(designData As DesignTabData) As Grid
        ' The returned grid layers two children in a single cell: the filled border holding the
        ' rows, and the header tab drawn over its top edge.
        _tabIndex = 0  'To reste incase of reopen again
        Dim vcInGroup As New Grid
        ' The 8-DIP top margin makes room for the header tab, which its own -8 top margin lifts
        ' above the border.
        vcInGroup.Margin = New Thickness(2, 8, 2, 2)
        ' Background border (Voice Coil Input)
        Dim voiceCoilBorder As New Border With {
            .Background = New SolidColorBrush(VoiceCoilColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(5, 14, 3, 3)
        }
        ' The rows are not attached yet; the input stack is assigned as this border's child after
        ' all rows and WireUpWireTypeSelection are done.
        vcInGroup.Children.Add(voiceCoilBorder)

        ' The "Voice Coil Inputs" header tab extends the same filled Voice Coil band.
        Dim headerTab As New Border With {
            .Background = New SolidColorBrush(VoiceCoilColor),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(12, -8, 0, 0),
            .Padding = New Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }
        Dim headerText As New TextBlock With {
            .Text = "Voice Coil",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New SolidColorBrush(VoiceCoilAccent)
        }
        headerTab.Child = headerText
        ' Added after the border so it renders on top and covers the border line behind the "Voice
        ' Coil" text.
        vcInGroup.Children.Add(headerTab)

        ' Content stack for input rows
        Dim inputStack As New StackPanel With {
            .Margin = New Thickness(0)
        }

        ' --- Layer Type ---
        ' Begin with an initializer for listing of Layers
        Dim layerTypes As New List(Of String)(CoilCalculator.LayerTypes)
        ' add the stepped layer types after the standard layers
        layerTypes.AddRange(CoilCalculator.SteppedLayerTypes)
        '_____________Place control
        AddInputRow(inputStack, designData, "Coil_Layer", "Layer Type", "2 SVC", layerTypes.ToArray, True, False, False, False, False)
        ' --- VCID (mm) ---
        AddInputRow(inputStack, designData, "VCID", "VCID (mm)", "40.3", _vcidSizes.ToArray, True, False, False, True, False)

        ' --- Former Mat. ---
        AddInputRow(inputStack, designData, "FormerPartNumber", "Former Mat.", "AL .10", _formerMaterials.ToArray, True, False, False, False, False)

        ' --- Former Height (mm) ---
        AddInputRow(inputStack, designData, "FormerHgt", "Former Height (mm)", "40", Nothing, True, False, False, False, True)

        ' --- Collar Mat. ---
        AddInputRow(inputStack, designData, "CollarPartNumber", "Collar Mat.", "None", _collarMaterials.ToArray, True, False, False, False, False)

        ' --- Wire Type ---
        Dim conductorOptions() As String = WireCalculator.ConductorNames
        ' The first conductor name becomes the default, so the order of
        ' WireCalculator.ConductorNames decides the initial wire type.
        AddInputRow(inputStack, designData, "WireType", "Wire Type", conductorOptions(0), conductorOptions, True, False, False, False, False)

        ' --- Enamel ---
        AddInputRow(inputStack, designData, "Enamel", "Enamel", If(_enamelTypes.Count > 0, _enamelTypes(0), "PU-155"), _enamelTypes.ToArray, True, False, False, False, False)

        ' --- Build --- (wire insulation grade; per-LayerType default in RefreshForLayer)
        ' the Grade names are matched to the Conductor Types
        AddInputRow(inputStack, designData, "WireBuildGrade", "Build", "Grade 2 (heavy)", WireCalculator.GradeNames, True, False, False, False, False)

        ' --- Nesting ---
        Dim nestingOptions() As String = {"Precision (0.87)", "Standard (0.90)", "Adhesive (0.93)", "Flat Wire (1.0)"}
        ' The combo entries carry the factor in parentheses, and "Standard (0.90)" is preselected.
        AddInputRowWithTooltip(inputStack, designData, "NestingFactor", "Nesting", "Standard (0.90)",
                               nestingOptions,
                               "Wire nesting factor affects coil build height:" & vbCrLf &
                               "• Precision wound: 0.87 (tight hexagonal packing)" & vbCrLf &
                               "• Standard: 0.90 (typical production winding)" & vbCrLf &
                               "• Adhesive bonded: 0.93 (adhesive between layers)" & vbCrLf &
                               "• Flat/rectangular wire: 1.0 (no nesting)")

        ' --- Oval Ratio ---
        AddInputRow(inputStack, designData, "WireOval", "Oval Ratio", "", Nothing, False, False, False, False, True)
        ' --- Elongation% ---
        Dim stretchOptions() As String = {"0%", "1%", "2%", "3%"}
        ' Elongation choices run from 0% to 3%, with 0% as the default.
        AddInputRowWithTooltip(inputStack, designData, "Stretch", "Elongation%", "0%",
                    stretchOptions,
                    "Wire elongation during winding:" & vbCrLf &
                    "• 0%: Precision/low-tension winding (recommended)" & vbCrLf &
                    "• 1%: Moderate tension" & vbCrLf &
                    "• 2%: Tight winding (use caution)" & vbCrLf &
                    "• 3%: Aggressive winding (risk of insulation damage)" & vbCrLf & vbCrLf &
                    "Effect: 2% stretch → ~1% diameter reduction, ~2% higher DCR")

        ' --- Step Mode ---( constant stepping of layers)  
        Dim stepModeOptions() As String = WireCalculator.StepModeNames
        ' The Step setting chosen here is the one the Wire Size tooltip refers to for snapping to
        ' a real wire size.
        AddInputRow(inputStack, designData, "WireStepMode", "Step", "Standard steps", stepModeOptions, True, False, False, False, False)

        ' --- Solve for Wire Size (hold one) ---
        ' This group box determines how the solver will converge by holding Wind Height or DCR
        ' and finding the unknown variable while holding the steady state variable according to wire step size. 
        Dim optimizerHeader As New TextBlock With {
            .Text = "Solve for Wire Size (hold one)",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(VoiceCoilAccent),
            .Margin = New Thickness(0, 6, 0, 2),
            .TextWrapping = TextWrapping.Wrap,
            .Background = Brushes.Transparent
        }
        '     ''---- Increased synopsis for how the radio selected value relates to calculation methodology 
        optimizerHeader.ToolTip = MakeWrappedTip(SolveGroupTipText())
        ' The header is added before the three solver rows, so it sits above them in the stack.
        inputStack.Children.Add(optimizerHeader)

        ' --- Winding Height Optimizer Row ---
        AddOptimizableRow(inputStack, designData, "Winding_Height", "Wind Height (mm)", "25", isCombo:=False, startDisabled:=False)
        ' --- DCR Optimizer Row ---
        AddOptimizableRow(inputStack, designData, "DCRdisp", "DCR (Ω)", "3.98", isCombo:=False, startDisabled:=False)
        ' --- Wire Size Display Row (read-only, linked to radio) ---
        AddOptimizableRow(inputStack, designData, "WireSize", "Wire Size (mm)", "0.450", isCombo:=False, startDisabled:=True)

        ' Called only after every row above has been stored in designData.Controls.
        WireUpWireTypeSelection(designData)

        ' The stack becomes the border's child last, so the rows render inside the padded, rounded
        ' border.
        voiceCoilBorder.Child = inputStack


        ' Returned without a grid row or column set; CreateDesignOverviewPanel places it, either
        ' directly or inside the inductance stack.
        Return vcInGroup

    End Function

#Region "8I.a.2.a: ROW (Voice Coil Optimizer)"

    ''' Creates the helper wire size input row (Standard Helper Helper)
    Private Sub AddOptimizableRow(parent As StackPanel, designData As DesignTabData,
                                  controlName As String, labelText As String,
                                  defaultVal As String, Optional isCombo As Boolean = False,
                                  Optional startDisabled As Boolean = False)
        ' Three columns: an 18-DIP radio slot, a 110-DIP slot for the input box, and a star column
        ' for the label. The label therefore sits to the right of the box.
        Dim newGrid As New Grid()
        newGrid.Margin = New Thickness(0, 1, 0, 1)    '****** Vertical *************
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(18)})
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(110)})
        newGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Every row except Wire Size is a held-value candidate with a visible radio; the Wire Size
        ' radio is still created and registered, but collapsed.
        Dim isSearchControl As Boolean = controlName <> "WireSize"

        ' All three radios share the "OptimizerSearch" group, so checking one unchecks the others.
        ' Only the DCR radio starts checked, so holding DCR is the initial mode.
        Dim searchRadio As New RadioButton() With {
            .GroupName = "OptimizerSearch",
            .IsChecked = (controlName = "DCRdisp"),
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 3, 0),
            .Visibility = If(isSearchControl, Visibility.Visible, Visibility.Collapsed)
        }

        ' Keys follow the pattern name + "_Radio" and name + "_Label"; ToggleOptimizer and
        ' UpdateOptimizerLabels rebuild exactly these strings.
        designData.Controls(controlName & "_Radio") = searchRadio
        Grid.SetColumn(searchRadio, 0)
        newGrid.Children.Add(searchRadio)

        Dim lbl As New TextBlock() With {
            .Text = labelText,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .Margin = New Thickness(5, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = New SolidColorBrush(DarkTextMuted)
        }
        designData.OutputLabels(controlName & "_Label") = lbl
        Grid.SetColumn(lbl, 2)
        newGrid.Children.Add(lbl)

        ' Create input control — either TextBox or ComboBox
        If isCombo Then
            ' IsEditable together with IsReadOnly shows the selected text in a text area but
            ' blocks typing, so only list items can be chosen.
            Dim cb As New ComboBox()
            cb.Width = COMBO_WIDTH_NARROW
            cb.Height = COMBO_HEIGHT
            cb.IsEditable = True
            cb.IsReadOnly = True
            cb.FontFamily = New FontFamily("Segoe UI")
            cb.FontSize = 12
            cb.HorizontalAlignment = HorizontalAlignment.Right

            ' The tab index is taken before the increment, so consecutive rows get consecutive
            ' numbers.
            cb.TabIndex = _tabIndex
            cb.Background = Brushes.White
            _tabIndex += 1

            designData.Controls(controlName) = cb
            Grid.SetColumn(cb, 1)
            newGrid.Children.Add(cb)
        Else
            ' startDisabled maps to IsReadOnly, so the Wire Size box shows solved values but
            ' cannot be typed into; it stays a tab stop.
            Dim tb As New TextBox With {
            .Width = COMBO_WIDTH_NARROW,
            .Height = COMBO_HEIGHT,
            .Text = defaultVal,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .IsReadOnly = startDisabled,
            .IsTabStop = True,
            .TabIndex = _tabIndex,
            .Background = Brushes.White
        }
            _tabIndex += 1

            ' Auto-select text content on focus
            AddHandler tb.GotFocus, Sub(sender As Object, evtArgs As RoutedEventArgs)
                                        Dim tbinput As TextBox = TryCast(sender, TextBox)
                                        If tbinput IsNot Nothing Then
                                            ' SelectAll is deferred so the pending focus and mouse
                                            ' handling finishes first and does not replace the
                                            ' selection with a caret.
                                            Dispatcher.BeginInvoke(Sub()
                                                                       tbinput.SelectAll()
                                                                   End Sub, DispatcherPriority.Input)
                                        End If
                                    End Sub

            ' Select entire text on mouse click 1 time own event control gets focus
            ' note, click event is the one that fires the final selection 
            ' gets fired in response to mouse hold and release
            AddHandler tb.PreviewMouseLeftButtonDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                                          Dim tbClicked As TextBox = TryCast(sender, TextBox)
                                                          ' The first click on an unfocused box only focuses
                                                          ' it and is marked handled, so the caret is not
                                                          ' placed and the GotFocus selection stays. Clicks on
                                                          ' a box that already has focus behave normally.
                                                          If tbClicked IsNot Nothing AndAlso Not tbClicked.IsKeyboardFocusWithin Then
                                                              'If the textbox isn't focused yet, set focus and prevent default
                                                              tbClicked.Focus()
                                                              e.Handled = True
                                                          End If
                                                      End Sub

            ' This Prevents non-numeric input
            AddHandler tb.PreviewTextInput, AddressOf NumericOnly_PreviewTextInput
            ' The box is registered under the bare control name; the DCR box is later found as
            ' "DCRdisp" by ToggleOptimizer.
            designData.Controls(controlName) = tb
            Grid.SetColumn(tb, 1)
            newGrid.Children.Add(tb)

            'Lower input box background and show an arrow cursor in Wire Size
            If Not isSearchControl Then
                ' A grey background and arrow cursor mark the Wire Size box as output only.
                tb.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
                tb.Cursor = Cursors.Arrow
            End If
        End If
        Dim toolTexting As String

        ' Wire Size gets its own tip; both held rows share the solver tip.
        If controlName <> "WireSize" Then
            toolTexting = SolveGroupTipText()
        Else
            toolTexting = WireSizeTipText()
        End If
        ''--   Create toolTip for ComboBox, Radio button Textbox and Labels 
        searchRadio.ToolTip = MakeWrappedTip(toolTexting)
        ' Both branches above store the control under controlName, so this lookup always finds the
        ' control that was just built.
        If designData.Controls.ContainsKey(controlName) Then
            Dim inputControl = designData.Controls(controlName)
            If inputControl IsNot Nothing Then
                inputControl.ToolTip = MakeWrappedTip(toolTexting)
            End If
        End If
        lbl.Background = Brushes.Transparent 'MUST be set for hit-testing which allows mouse enter event
        lbl.ToolTip = MakeWrappedTip(toolTexting)

        ' The row is appended last, so rows appear in the order AddOptimizableRow is called.
        parent.Children.Add(newGrid)
    End Sub

#End Region     '-----------------------------------------------------------------------------

#Region "08I.a.2.b: Toggle Optimizer"

    ''' Toggles the winding optimizer mode and updates the labels.
    Private Sub ToggleOptimizer(designData As DesignTabData)
        ' The button is looked up by the name "btnOptimizer"; its Tag holds the on/off state as a
        ' Boolean.
        Dim toggleBtn As Button = TryCast(designData.Controls("btnOptimizer"), Button)

        ' A Tag of Nothing counts as off, so the first toggle always switches the solver on.
        Dim isOn As Boolean = CBool(If(toggleBtn.Tag IsNot Nothing, CBool(toggleBtn.Tag), False))

        ' Toggle state
        isOn = Not isOn
        toggleBtn.Tag = isOn

        ' Update toggle button background to indicate active state
        If isOn Then
            toggleBtn.Background = New SolidColorBrush(Colors.LightGreen)
        Else
            ' ClearValue drops the local background, so the button goes back to its style or
            ' default look instead of a fixed colour.
            toggleBtn.ClearValue(System.Windows.Controls.Control.BackgroundProperty)
        End If

        ' Show/hide the three card radio buttons and manage TextBox state
        Dim radioNames() As String = {"WireSize_Radio", "Winding_Height_Radio", "DCRdisp_Radio"}
        ' Visibility of all three radios follows the solver state; when it is turned off their
        ' checked state is left as it is, only hidden.
        For Each rname In radioNames
            If designData.Controls.ContainsKey(rname) Then
                Dim rb As RadioButton = TryCast(designData.Controls(rname), RadioButton)
                If rb IsNot Nothing Then
                    rb.Visibility = If(isOn, Visibility.Visible, Visibility.Collapsed)
                End If
            End If
        Next
        'Toggle turns on the Wire Size radio
        If isOn Then
            ' Because the three radios share one group, checking Wire Size unchecks Wind Height
            ' and DCR, so UpdateOptimizerLabels then highlights neither label.
            Dim activeRadio As RadioButton = TryCast(designData.Controls("WireSize_Radio"), RadioButton)
            If activeRadio IsNot Nothing Then
                activeRadio.IsChecked = True
            End If
        End If

        ' Set DCR TextBox to editable when optimizer is ON, read-only when OFF
        If designData.Controls.ContainsKey("DCRdisp") Then
            ' With the solver off, the DCR box is read-only and left out of tab navigation;
            ' turning it on makes it editable again.
            Dim dcrTb As TextBox = TryCast(designData.Controls("DCRdisp"), TextBox)
            If dcrTb IsNot Nothing Then
                dcrTb.IsReadOnly = Not isOn
                'When read-only, take the control out of the tab order
                dcrTb.IsTabStop = isOn
            End If
        End If

        ' Update labels with visual focus indication
        UpdateOptimizerLabels(designData)

        ' When turning OFF the optimizer, trigger Adequacy Check (recalculation)
        If Not isOn Then
            ' Only the off transition runs Coil_Check_for_enough; turning the solver on triggers
            ' no calculation here.
            Coil_Check_for_enough(designData)
        End If
    End Sub


#End Region     '-----------------------------------------------------------------------------

#Region "08I.a.2.c: Update Optimizer Labels"

    ''' Updates optimizer field labels to show blue/bold when the radio card is selected ("being found"),
    ''' dark/normal when not selected ("values to find").
    Private Sub UpdateOptimizerLabels(designData As DesignTabData)
        ' Only the two held-value rows are styled; Wire Size has no highlight state.
        Dim fieldNames() As String = {"Winding_Height", "DCRdisp"}

        For Each fname In fieldNames 'No wire size radio button
            If designData.OutputLabels.ContainsKey(fname & "_Label") AndAlso
               designData.Controls.ContainsKey(fname & "_Radio") Then

                Dim lbl As TextBlock = designData.OutputLabels(fname & "_Label")
                Dim rb As RadioButton = TryCast(designData.Controls(fname & "_Radio"), RadioButton)

                If lbl IsNot Nothing AndAlso rb IsNot Nothing Then
                    ' IsChecked is a nullable Boolean; comparing it with True treats both False
                    ' and Nothing as not held.
                    If rb.IsChecked = True Then
                        lbl.Foreground = New SolidColorBrush(VoiceCoilAccent)
                        lbl.FontWeight = FontWeights.Bold
                    Else
                        lbl.Foreground = New SolidColorBrush(DarkTextMuted)
                        lbl.FontWeight = FontWeights.Normal
                    End If
                End If
            End If
        Next
    End Sub

#End Region


#End Region

#End Region

End Class    'Main Window Partial
