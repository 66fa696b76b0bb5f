Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ZenbeDor.Calculations.FEMM


Partial Public Class MainWindow
    Inherits Window


    Partial Friend NotInheritable Class CupConfigHandler
        Friend Sub OnCupSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            ' The delegate is built once and reused for every later change. Queuing it at Input
            ' priority means ApplyCupConfiguration runs after this handler has returned, not
            ' inside the selection event.
            If CupConfigCallback Is Nothing Then CupConfigCallback = New VoidAction(AddressOf ApplyCupConfigDeferred)
            Owner.Dispatcher.BeginInvoke(CupConfigCallback, DispatcherPriority.Input)
        End Sub

        Friend Sub ApplyCupConfigDeferred()
            Owner.ApplyCupConfiguration(Config)
        End Sub

        Friend Sub OnWasherFieldRouted(s As Object, e As RoutedEventArgs)
            ' The routed path updates the highlights immediately, while the selection path below
            ' queues the same update.
            Owner.UpdateWasherFieldHighlights(Config)
        End Sub

        Friend Sub OnWasherSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            ' This uses the same build-once, queue-at-Input pattern as the cup selection handler,
            ' with its own cached delegate.
            If ApplyAction Is Nothing Then ApplyAction = New VoidAction(AddressOf UpdateWasherHighlightsDeferred)
            Owner.Dispatcher.BeginInvoke(ApplyAction, DispatcherPriority.Input)
        End Sub

        Friend Sub UpdateWasherHighlightsDeferred()
            Owner.UpdateWasherFieldHighlights(Config)
        End Sub

        Friend Sub ApplyCupConfigNow()
            ' This runs synchronously, unlike the queued path through OnCupSelectionChanged.
            Owner.ApplyCupConfiguration(Config)
        End Sub

        Friend Sub CheckMotorEnough()
            Owner.Motor_Check_Enough(Config)
        End Sub

        Friend Sub CheckCoilEnough()
            Owner.Coil_Check_for_enough(Config)
        End Sub

    End Class

    ''' <summary>
    ''' Handles Motor Geometry combo changes: it confirms moves into or out of CYoke, then reloads
    ''' defaults and reruns the checks for the chosen geometry.
    ''' </summary>
    Friend NotInheritable Class MotorGeometryBinding
        Public MotorGeometryCombo As ComboBox
        Public ParentHandlers As MainWindow.CupConfigHandler

        ''' <summary>
        ''' Only the combo reference is copied, so ParentHandlers must be assigned before
        ''' OnMotorGeometryChanged can run.
        ''' </summary>
        Public Sub New(other As MotorGeometryBinding)
            If other IsNot Nothing Then
                MotorGeometryCombo = other.MotorGeometryCombo
            End If
        End Sub

        Friend Sub OnMotorGeometryChanged(s As Object, e As SelectionChangedEventArgs)
            ' The flag is raised while this handler restores a cancelled choice, and while a design
            ' file or SPD import writes its own values. Returning here stops the restore from
            ' re-entering the handler, and a load from being reset to defaults.
            If ParentHandlers.Config.SuppressGeomChange Then Return

            ' When no item is selected, the geometry is treated as Standard.
            Dim sGeom As String = If(MotorGeometryCombo.SelectedItem?.ToString(), "Standard")

            Dim previousGeom As String = ""
            ' RemovedItems is empty on the first selection, so previousGeom stays empty and no
            ' confirmation is asked.
            If e.RemovedItems IsNot Nothing AndAlso e.RemovedItems.Count > 0 AndAlso e.RemovedItems(0) IsNot Nothing Then
                previousGeom = e.RemovedItems(0).ToString()
            End If

            If sGeom = "CYoke" OrElse previousGeom = "CYoke" Then
                ' The prompt appears only for a real change that touches CYoke. For example,
                ' Standard to CYoke or CYoke to Standard both prompt, but a first selection does
                ' not. A change between two non-CYoke types never reaches this branch.
                If previousGeom <> "" AndAlso previousGeom <> sGeom AndAlso
                    MessageBox.Show(
                        $"Switching to or from CYoke will reset the motor dimensions to " &
                        $"{sGeom} defaults. Current values will be lost." & vbCrLf &
                        vbCrLf & "Continue?",
                        "Change Motor Type", MessageBoxButton.OKCancel, MessageBoxImage.Warning) <> MessageBoxResult.OK Then
                    ParentHandlers.Config.SuppressGeomChange = True
                    ' Reselecting raises SelectionChanged again, which the raised flag turns into
                    ' an early return. Text is set as well, so the displayed text matches the
                    ' restored item.
                    MotorGeometryCombo.SelectedItem = previousGeom
                    MotorGeometryCombo.Text = previousGeom
                    ParentHandlers.Config.SuppressGeomChange = False
                    Return
                End If
            End If

            MotorGeometryCombo.Text = sGeom
            ' Defaults for the new topology are loaded first, then the labels and the shaft
            ' visibility, and the two checks run last, so they see the newly loaded values.
            ParentHandlers.Owner.LoadCanonForTopology(ParentHandlers.Config, sGeom)
            ParentHandlers.Owner.UpdateMotorLabelsForGeometry(ParentHandlers.Config, sGeom)
            ParentHandlers.Owner.UpdateTPoleShaftVisibility(ParentHandlers.Config, sGeom)
            ParentHandlers.Owner.Motor_Check_Enough(ParentHandlers.Config)
            ParentHandlers.Owner.Coil_Check_for_enough(ParentHandlers.Config)
        End Sub

    End Class

    Partial Friend NotInheritable Class CalculationTriggerContext
        ''' <summary>
        ''' Routes every motor-page trigger (deferred selection, Loaded, Enter on key down or up,
        ''' click) to Motor_Check_Enough on bof.
        ''' </summary>
        Public Owner As MainWindow
        Public bof As DesignTabData

        ''' <summary>
        ''' Only bof is copied; Owner has to be set separately before any handler fires.
        ''' </summary>
        Public Sub New(other As CalculationTriggerContext)
            If other IsNot Nothing Then
                bof = other.bof
            End If
        End Sub

        Friend Sub OnMotorSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            ' The check is queued at Input priority through a delegate built on first use, so it
            ' runs after the selection event finishes.
            If MotorCheckCallback Is Nothing Then MotorCheckCallback = New VoidAction(AddressOf CheckMotorEnoughDeferred)
            Owner.Dispatcher.BeginInvoke(MotorCheckCallback, DispatcherPriority.Input)
        End Sub

        Friend Sub CheckMotorEnoughDeferred()
            Owner.Motor_Check_Enough(bof)
        End Sub

        Friend Sub OnMotorLoaded(s As Object, e As RoutedEventArgs)
            Owner.Motor_Check_Enough(bof)
        End Sub

        Public MotorCheckCallback As VoidAction
        Friend Sub OnMotorKeyDown(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter OrElse e.Key = Key.Return Then
                ' The key press is marked handled so that the Enter press stops routing to other
                ' handlers.
                Owner.Motor_Check_Enough(bof)
                e.Handled = True
            End If
        End Sub

        Public MotorCheckSelectionHandler As SelectionChangedEventHandler
        Public MotorCheckLoadedHandler As RoutedEventHandler
        Public MotorCheckKeyDownHandler As KeyEventHandler
        Friend Sub OnMotorClick(s As Object, e As RoutedEventArgs)
            Owner.Motor_Check_Enough(bof)
        End Sub

        Public MotorCheckClickHandler As RoutedEventHandler
        Public MotorCheckKeyUpHandler As KeyEventHandler
        Friend Sub OnMotorKeyUp(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter OrElse e.Key = Key.Return Then
                ' This mirrors OnMotorKeyDown for the key-up event: Enter runs the check and ends
                ' routing there.
                Owner.Motor_Check_Enough(bof)
                e.Handled = True
            End If
        End Sub

    End Class

    Partial Friend NotInheritable Class FilterValueProviders
        ''' <summary>
        ''' Supplies candidate lists for dependent dimension combos. Each method reads its parent
        ''' values from bot combos and passes them, plus its argument, to MainWindow's filter
        ''' methods.
        ''' </summary>
        Public Owner As MainWindow
        Public bot As DesignTabData

        Public Sub New()
        End Sub

        Friend Function GetFrontPlateInnerDiameters(th As String) As String()
            ' InnerDiameter candidates are narrowed by the FPOD combo value and the thickness
            ' passed in.
            Return Owner.GetFilteredValues("FrontPlate", "InnerDiameter",
                Owner.GetComboValue(bot, "FPOD"), th)
        End Function

        Friend Function GetMagnetInnerDiameters(th As String) As String()
            ' Like the front plate case, the MGOD combo value and the given thickness narrow the
            ' InnerDiameter list.
            Return Owner.GetFilteredValues("MagnetPart", "InnerDiameter",
                Owner.GetComboValue(bot, "MGOD"), th)
        End Function

        Friend Function GetBackPlateBumpDepths(th As String) As String()
            ' BumpDepth candidates depend on BPOD and the given thickness.
            Return Owner.GetFilteredValues("BackPlate", "BumpDepth",
                Owner.GetComboValue(bot, "BPOD"), th)
        End Function

        Friend Function GetBackPlatePoleValues(bd As String) As String()
            ' The chain deepens here: pole values depend on BPOD and BPTH from the combos plus the
            ' bump depth argument.
            Return Owner.GetFilteredValuesBackPlatePole(
                Owner.GetComboValue(bot, "BPOD"),
                Owner.GetComboValue(bot, "BPTH"), bd)
        End Function

        Friend Function GetBackPlateVentValues(poleOD As String) As String()
            ' This is the deepest link: vent values depend on BPOD, BPTH and BPBD from the combos
            ' plus the pole OD argument.
            Return Owner.GetFilteredValuesBackPlateVent(
                Owner.GetComboValue(bot, "BPOD"),
                Owner.GetComboValue(bot, "BPTH"),
                Owner.GetComboValue(bot, "BPBD"), poleOD)
        End Function

    End Class


    Partial Friend NotInheritable Class CascadingFilterContext
        Public PropertyName As String
        ''' <summary>
        ''' Maps the source combo's current text to the allowed values for PropertyName. It has the
        ''' same shape as the FilterValueProviders methods.
        ''' </summary>
        Public ValueSource As Func(Of String, String())
        Public SourceCombo As ComboBox
        Public Owner As MainWindow
        Public bpa As DesignTabData

        Public Sub New()
        End Sub

        Friend Sub OnSourceSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            If UpdateCallback Is Nothing Then UpdateCallback = New VoidAction(AddressOf UpdateFilteredComboDeferred)
            ' Queued at Input priority so that SourceCombo.Text, which the deferred update reads,
            ' has taken the new selection by the time the update runs.
            Owner.Dispatcher.BeginInvoke(UpdateCallback, DispatcherPriority.Input)
        End Sub

        Friend Sub UpdateFilteredComboDeferred()
            Owner.UpdateFilteredCombo(bpa, PropertyName, ValueSource(SourceCombo.Text))
        End Sub

        Public UpdateCallback As VoidAction
        Friend Sub OnSourceRouted(s As Object, e As RoutedEventArgs)
            ' The routed path refilters immediately with the same source text and provider.
            Owner.UpdateFilteredCombo(bpa, PropertyName, ValueSource(SourceCombo.Text))
        End Sub

    End Class

    Partial Friend NotInheritable Class SweepPageControls
        Public ParamGrid As Grid
        ''' <summary>
        ''' These five arrays are indexed 0 to 4, one entry per parameter row. Both the preview and
        ''' the run loop assume all five are filled.
        ''' </summary>
        Public ParamCombos As ComboBox()
        Public ParamResultLabels As TextBlock()
        Public ParamFromBoxes As TextBox()
        Public ParamToBoxes As TextBox()
        Public ParamStepBoxes As TextBox()
        Public TotalCasesLabel As TextBlock
        ''' <summary>
        ''' All four change handlers call this, so any edit to a parameter row refreshes the
        ''' preview.
        ''' </summary>
        Public RefreshPreview As Action
        Public DesignData As DesignTabData

        ''' <summary>
        ''' Copies references, so the new instance drives the same controls. Owner and the handler
        ''' fields are not copied.
        ''' </summary>
        Public Sub New(other As SweepPageControls)
            If other IsNot Nothing Then
                ParamGrid = other.ParamGrid
                ParamCombos = other.ParamCombos
                ParamResultLabels = other.ParamResultLabels
                ParamFromBoxes = other.ParamFromBoxes
                ParamToBoxes = other.ParamToBoxes
                ParamStepBoxes = other.ParamStepBoxes
                TotalCasesLabel = other.TotalCasesLabel
                RefreshPreview = other.RefreshPreview
                DesignData = other.DesignData
                SaveProfilesCheckBox = other.SaveProfilesCheckBox
                RunButton = other.RunButton
                ResultsText = other.ResultsText
                CsvPathLabel = other.CsvPathLabel
                StatusLabel = other.StatusLabel
            End If
        End Sub

        Friend Sub AddHeaderCell(col As Integer, txt As String)
            Dim lbl As New TextBlock With {
                .Text = txt, .FontSize = 11, .Foreground = Brushes.LightGray,
                .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 8, 4)}
            ' Headers always go in grid row 0, at the given column.
            Grid.SetRow(lbl, 0) : Grid.SetColumn(lbl, col) : ParamGrid.Children.Add(lbl)
        End Sub


        ''' <summary>
        ''' Recomputes each row's value count and the product of all counts, with a time estimate.
        ''' </summary>
        Friend Sub RefreshCaseCount()
            Dim total As Double = 1
            Dim hasAny As Boolean = False
            For k As Integer = 0 To 4
                Dim nm As String = TryCast(ParamCombos(k).SelectedItem, String)
                ' A row set to "(none)" or left blank shows "—" and adds nothing to the total.
                If String.IsNullOrEmpty(nm) OrElse nm = "(none)" Then
                    ParamResultLabels(k).Text = "—" : Continue For
                End If
                Dim fv, tv, sv As Double
                If Not Double.TryParse(ParamFromBoxes(k).Text, fv) OrElse
               Not Double.TryParse(ParamToBoxes(k).Text, tv) OrElse
               Not Double.TryParse(ParamStepBoxes(k).Text, sv) Then
                    ' A row whose text does not parse shows "?" and is skipped. The preview keeps
                    ' going, whereas a run rejects that row.
                    ParamResultLabels(k).Text = "?" : Continue For
                End If
                ' The count comes from the same ParameterRange type the run builds, so the preview
                ' expands ranges the way the engine does.
                Dim c As Integer = (New CYokeFemmSweepEngine.ParameterRange With {
                .Name = nm, .FromValue = fv, .ToValue = tv, .StepValue = sv}).BuildValues().Count
                ParamResultLabels(k).Text = If(c > 0, c.ToString(), "0")
                ' Only positive counts multiply into the total. For example, rows giving 5, 0 and
                ' 4 values show a total of 20, not 0.
                If c > 0 Then total *= c : hasAny = True
            Next
            If hasAny Then
                ' Time is estimated at 2.4 s per case. For example, 20 cases give Math.Round(48.0) = 48,
                ' shown as 0m 48s, and 100 cases give 240 s, shown as 4m 0s.
                Dim est As Double = Math.Round(total * 2.4)
                Dim mins As Double = Math.Floor(est / 60) : Dim secs As Double = est Mod 60
                TotalCasesLabel.Text = $"Total cases: {total}   (estimated {mins}m {secs}s at ~2.4s/case)"
            Else
                TotalCasesLabel.Text = "Total cases: 0"
            End If
        End Sub

        Public SaveProfilesCheckBox As CheckBox
        Public RunButton As Button
        Public ResultsText As TextBlock
        Public CsvPathLabel As TextBlock
        Public StatusLabel As TextBlock
        Public Owner As MainWindow
        Public ParamSelectionHandler As SelectionChangedEventHandler
        Public FromChangedHandler As TextChangedEventHandler
        Public ToChangedHandler As TextChangedEventHandler
        Public StepChangedHandler As TextChangedEventHandler
        ''' <summary>
        ''' Every parameter-row edit funnels into RefreshPreview, which the four handlers share.
        ''' </summary>
        Friend Sub OnParamSelectionChanged(s As Object, ev As SelectionChangedEventArgs)
            RefreshPreview()
        End Sub

        Friend Sub OnFromTextChanged(s As Object, ev As TextChangedEventArgs)
            RefreshPreview()
        End Sub
        Friend Sub OnToTextChanged(s As Object, ev As TextChangedEventArgs)
            RefreshPreview()
        End Sub
        Friend Sub OnStepTextChanged(s As Object, ev As TextChangedEventArgs)
            RefreshPreview()
        End Sub

        ''' <summary>
        ''' Validates the form, builds the sweep config, runs the engine on a pool thread, then
        ''' fills the status, CSV path and results table.
        ''' </summary>
        Friend Async Sub RunSweepAsync2(sender As Object, e As RoutedEventArgs)
            Try
                ' A fresh context for each run holds the config, start time and progress callback
                ' used by the worker and the ETA updates.
                Dim ctx As New SweepRunContext(Nothing)
                ctx.Panel = Me
                ' Only the CYoke geometry is accepted here, so any other value stops before the
                ' sweep is built.
                If Owner.GetComboValue(DesignData, "MotorGeometry") <> "CYoke" Then
                    MessageBox.Show("Set Motor Geometry = CYoke on Initial Design before running this sweep.",
                        "CYoke Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                Dim ranges As New List(Of CYokeFemmSweepEngine.ParameterRange)()
                For i As Integer = 0 To 4
                    Dim nm As String = TryCast(ParamCombos(i).SelectedItem, String)
                    If Not String.IsNullOrEmpty(nm) AndAlso nm <> "(none)" Then
                        Dim fv, tv, sv As Double
                        ' Unlike the preview, any non-numeric field in an active row aborts the
                        ' whole run.
                        If Not Double.TryParse(ParamFromBoxes(i).Text, fv) OrElse
                           Not Double.TryParse(ParamToBoxes(i).Text, tv) OrElse
                           Not Double.TryParse(ParamStepBoxes(i).Text, sv) Then
                            MessageBox.Show($"Param {i + 1}: From / To / Step must be numeric.",
                                "CYoke Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Return
                        End If
                        ranges.Add(New CYokeFemmSweepEngine.ParameterRange With {
                            .Name = nm, .FromValue = fv, .ToValue = tv, .StepValue = sv})
                    End If
                Next
                ' If every row is "(none)" or blank, no ranges are collected and nothing runs.
                If ranges.Count = 0 Then
                    MessageBox.Show("At least one parameter must be set (row 1 is mandatory).",
                        "CYoke Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                ' The base geometry comes from the current form values. Feature flags come from
                ' the cup configuration, and PVNUM goes through CInt, which rounds half to even
                ' (2.5 becomes 2).
                Dim baseInput As New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
                    .TopDiskOD = Owner.GetNumericValue(DesignData, "FPOD"),
                    .TopDiskTH = Owner.GetNumericValue(DesignData, "FPTH"),
                    .MagnetOD = Owner.GetNumericValue(DesignData, "MGOD"),
                    .MagnetID = Owner.GetNumericValue(DesignData, "MGID"),
                    .MagnetHeight = Owner.GetNumericValue(DesignData, "MGTH"),
                    .CupID = Owner.GetNumericValue(DesignData, "CyokeID"),
                    .WallTH = Owner.GetNumericValue(DesignData, "WallTH"),
                    .WasherID = Owner.GetNumericValue(DesignData, "WasherID"),
                    .FloorTH = Owner.GetNumericValue(DesignData, "BPTH"),
                    .WasherTH = Owner.GetNumericValue(DesignData, "WasherTH"),
                    .WasherOD = Owner.GetNumericValue(DesignData, "WasherOD"),
                    .HasExtensionFeature = Owner.CupConfigHasExtension(DesignData),
                    .HasIncutFeature = Owner.CupConfigHasIncut(DesignData),
                    .HasFlangeFeature = Owner.CupConfigHasFlange(DesignData),
                    .PerimeterVentDiameter = Owner.GetNumericValue(DesignData, "PVDIA"),
                    .PerimeterVentCount = CInt(Owner.GetNumericValue(DesignData, "PVNUM"))}
                Dim steelName As String = Owner.GetComboValue(DesignData, "MetalMaterial")
                Dim magnetName As String = Owner.GetComboValue(DesignData, "MagnetType")
                ' Temperature is fixed at 20 for every sweep.
                Dim temperature As Double = 20
                ctx.Config = New CYokeFemmSweepEngine.SweepConfig With {
                    .BaseInput = baseInput, .ParameterRanges = ranges, .SteelName = steelName,
                    .MagnetName = magnetName, .Temperature = temperature,
                    .SaveProfiles = SaveProfilesCheckBox.IsChecked.Value}

                Dim totalCases As Integer = ctx.Config.TotalCaseCount()
                ' The large-run prompt uses 10 s per case. For example, 300 cases show ~3000 \ 60
                ' = 50 minutes. Runs of 200 cases or fewer start without asking.
                If totalCases > 200 AndAlso
                    MessageBox.Show($"This sweep will run {totalCases} cases (~{totalCases * 10 \ 60} minutes). Continue?",
                        "CYoke Sweep — large run", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                    Return
                End If

                ' Disabling the button prevents a second run while this one is awaited.
                RunButton.IsEnabled = False
                RunButton.Content = "Sweeping..."
                ResultsText.Text = ""
                CsvPathLabel.Text = ""
                StatusLabel.Text = "Starting sweep..."
                ' The start time is set before the worker starts, so every progress update
                ' measures elapsed time from here.
                ctx.SweepStartTime = DateTime.Now
                ctx.ProgressCallback = New Action(Of Integer, Integer, String)(AddressOf ctx.OnCaseProgress)

                Dim result As CYokeFemmSweepEngine.SweepResult =
                    Await Task.Run(New Func(Of CYokeFemmSweepEngine.SweepResult)(AddressOf ctx.ExecuteSweep))

                If result.Success Then
                    Dim elapsed As TimeSpan = DateTime.Now - ctx.SweepStartTime
                    ' For example, 48 of 50 cases in 301 s show as "(5.0 min)".
                    StatusLabel.Text = String.Format("Sweep complete: {0} of {1} cases succeeded   ({2:F1} min).",
                        result.CasesSucceeded, result.CasesAttempted, elapsed.TotalMinutes)
                    CsvPathLabel.Text = $"CSV: {result.OutputCsvPath}"
                    Dim sb As New StringBuilder()
                    sb.AppendLine($"Swept:  {ctx.Config.SweepDescription()}")
                    sb.AppendLine()
                    Dim headers As New List(Of String)()
                    Dim shown As Integer
                    For Each range As CYokeFemmSweepEngine.ParameterRange In ctx.Config.ParameterRanges
                        ' Names are padded to 11 characters so the headers line up with the F2
                        ' values padded to the same width.
                        headers.Add(range.Name.PadRight(11))
                    Next
                    sb.AppendLine(String.Format("Case  {0}  Bg(T)    P_MgWall%  P_Ext%   P_Self%", String.Join(" ", headers)))
                    sb.AppendLine(String.Format("────  {0}  ──────   ─────────  ──────   ───────",
                        String.Join(" ", headers.Select(Function(h) New String("─"c, h.Length)))))
                    shown = 0
                    For Each row As CYokeFemmSweepEngine.SweepRow In result.Rows
                        ' Only the first 20 rows are printed. For example, 35 rows print 20, then
                        ' "... (15 more rows in CSV)".
                        If shown >= 20 Then
                            sb.AppendLine($"... ({result.Rows.Count - shown} more rows in CSV)")
                            Exit For
                        End If
                        Dim values As New List(Of String)()
                        For Each value As Double In row.ParameterValues
                            values.Add(value.ToString("F2").PadRight(11))
                        Next
                        If row.FemmResult IsNot Nothing AndAlso row.FemmResult.Success Then
                            ' Ratios print as percentages: 0.1234 becomes "12.34%". An inactive
                            ' path prints "n/a".
                            Dim magWall As String = If(row.FemmResult.P_MagWall.IsActive,
                                (row.FemmResult.P_MagWall.RatioToPg * 100).ToString("F2") & "%", "n/a")
                            Dim extension As String = If(row.FemmResult.P_Extension.IsActive,
                                (row.FemmResult.P_Extension.RatioToPg * 100).ToString("F2") & "%", "n/a")
                            Dim magSelf As String = If(row.FemmResult.P_MagSelf.IsActive,
                                (row.FemmResult.P_MagSelf.RatioToPg * 100).ToString("F2") & "%", "n/a")
                            sb.AppendLine(String.Format("{0,4}  {1}  {2,6:F4}   {3,-9}  {4,-7}  {5,-7}",
                                row.CaseNumber, String.Join(" ", values), row.FemmResult.GapFluxDensity,
                                magWall, extension, magSelf))
                        Else
                            ' Failed or missing FEMM results still list their parameter values, so
                            ' the failing case can be located.
                            sb.AppendLine(String.Format("{0,4}  {1}  FAILED", row.CaseNumber, String.Join(" ", values)))
                        End If
                        shown += 1
                    Next
                    ResultsText.Text = sb.ToString()
                Else
                    StatusLabel.Text = $"Sweep failed: {result.ErrorMessage}"
                    CsvPathLabel.Text = ""
                End If
            Catch ex As Exception
                ' Only the message is shown; the table and CSV label keep whatever they held when
                ' the error occurred.
                StatusLabel.Text = $"Error: {ex.Message}"
            Finally
                ' Finally runs on every exit, including the early Returns and exceptions, so the
                ' button is always re-enabled and relabelled.
                RunButton.IsEnabled = True
                RunButton.Content = "▶ Run CYoke Sweep"
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Shared between the UI handler and the worker for one sweep run. Panel must be set
    ''' separately, because the copy constructor does not copy it.
    ''' </summary>
    Friend NotInheritable Class SweepRunContext
        Public SweepStartTime As DateTime
        Public Config As CYokeFemmSweepEngine.SweepConfig
        Public ProgressCallback As Action(Of Integer, Integer, String)
        Public Panel As MainWindow.SweepPageControls

        Public Sub New(other As SweepRunContext)
            If other IsNot Nothing Then
                SweepStartTime = other.SweepStartTime
                Config = other.Config
                ProgressCallback = other.ProgressCallback
            End If
        End Sub

        ''' <summary>
        ''' RunSweep calls this from the pool thread. Each call builds its own report object, so a
        ''' queued update keeps its case index even if later calls arrive first.
        ''' </summary>
        Friend Sub OnCaseProgress(caseIdx As Integer, total As Integer, caseLabel As String)
            Dim report As New ProgressReportContext(Nothing)
            report.Parent = Me
            report.CaseIndex = caseIdx
            report.TotalCases = total
            report.CaseLabel = caseLabel
            ' The label is touched only through the window dispatcher, never from the worker
            ' thread directly.
            Panel.Owner.Dispatcher.BeginInvoke(New VoidAction(AddressOf report.UpdateEtaLabel))
        End Sub

        Friend Function ExecuteSweep() As CYokeFemmSweepEngine.SweepResult
            ' The config and progress callback must already be set on this context, because
            ' RunSweep receives them here.
            Return CYokeFemmSweepEngine.RunSweep(Config, Panel.Owner._bhRepo, Panel.Owner._dbContext, ProgressCallback)
        End Function
    End Class

    ''' <summary>
    ''' A snapshot of one progress report, consumed on the UI thread. Parent must be set, because
    ''' the copy constructor does not copy it.
    ''' </summary>
    Friend NotInheritable Class ProgressReportContext
        Public CaseIndex As Integer
        Public TotalCases As Integer
        Public CaseLabel As String
        Public Parent As MainWindow.SweepRunContext

        Public Sub New(other As ProgressReportContext)
            If other IsNot Nothing Then
                CaseIndex = other.CaseIndex
                TotalCases = other.TotalCases
                CaseLabel = other.CaseLabel
            End If
        End Sub

        Friend Sub UpdateEtaLabel()
            Dim elapsed As TimeSpan = DateTime.Now - Parent.SweepStartTime
            ' Before any case finishes, CaseIndex is 0, so the ETA is 0m 0s rather than a division
            ' by zero.
            Dim perCase As Double = If(CaseIndex > 0, elapsed.TotalSeconds / CaseIndex, 0.0)
            ' For example, 60 s elapsed over 10 cases gives 6 s per case. With 50 total cases, 40
            ' remain, so 240 s shows as "ETA 4m 0s".
            Dim remaining As Integer = CInt((TotalCases - CaseIndex) * perCase)
            Parent.Panel.StatusLabel.Text = String.Format("Case {0} of {1}  ({2})   ETA {3}m {4}s",
                CaseIndex, TotalCases, CaseLabel, remaining \ 60, remaining Mod 60)
        End Sub
    End Class


    Partial Friend NotInheritable Class ButtonHandlers
        ''' <summary>
        ''' Holds references to the window's action buttons and their owning MainWindow.
        ''' </summary>
        Public LeXfSweepButton As System.Windows.Controls.Button
        Public SimulateButton As System.Windows.Controls.Button
        Public SimulateAltButton As System.Windows.Controls.Button
        Public LeISweepButton As System.Windows.Controls.Button
        Public ResetButton As System.Windows.Controls.Button
        Public ExportButton As System.Windows.Controls.Button
        Public Owner As MainWindow
        Public DesignSheet As DesignTabData
    End Class


End Class
