Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports FenneLio.Data.Models
Imports ZenbeDor.Calibration

Partial Public Class MainWindow
    Inherits Window

#Region "Design Tab Binding"

    Partial Friend NotInheritable Class DesignTabBinder
        ''' <summary>
        ''' When this box is unchecked, UpdateSeedDiameter, SeedOuterDiameter and
        ''' UpdateSpiderDeflection return without touching any field.
        ''' </summary>
        Public LinkCheckBox As CheckBox
        Public DesignControl As SpiderDesignControl
        ''' <summary>
        ''' One-shot guard for SeedOuterDiameter. It is set after any seeding attempt, including one
        ''' that is refused for lack of roll span, and only ApplyLinkedState(False) clears it, so
        ''' the user's own OD entry is not overwritten on later changes.
        ''' </summary>
        Public OdSeeded As Boolean
        ''' <summary>
        ''' Multiplier applied to the effective piston diameter to get the spider OD. It is
        ''' evaluated at that same diameter, so the ratio can vary with driver size.
        ''' </summary>
        Public OdFactor As EffectiveDFunc(Of Double, Double)
        ''' <summary>
        ''' Holds the last covered feed. ApplyFeedData ignores uncovered or null feeds, so an
        ''' earlier good feed stays in use.
        ''' </summary>
        Public FeedData As SpiderDesignControl.SpiderFeedData
        ''' <summary>
        ''' Applied to FeedData.MassG before the deflection formula; its result is also the mass
        ''' shown in SpiderDeflMass.
        ''' </summary>
        Public MassConverter As ModelFunc(Of Double, Double)
        ''' <summary>
        ''' True only once all three input controls were found and wired; otherwise
        ''' WireInputChangeHandlers tries again on its next call.
        ''' </summary>
        Public HandlersWired As Boolean
        ''' <summary>
        ''' Run on every VCID, former or collar edit and as the second step of linking.
        ''' </summary>
        Public ChangeAction As VoidAction
        Public BoolSetter As LockedChangedAction(Of Boolean)
        Public CheckBoxSetter As ValueProvider(Of CheckBox)
        Public RefreshSeedCallback As VoidAction
        Public RefreshDeflectionCallback As VoidAction
        Public ApplyAction As VoidAction
        Public BoolCallback As LinkedChangedAction(Of Boolean)
        Public Owner As MainWindow
        Public TextChangedHandler As TextChangedEventHandler
        Public SelectionChangedHandler As SelectionChangedEventHandler
        Public DesignTab As DesignTabData

        Public Sub New(other As DesignTabBinder)
            If other IsNot Nothing Then
                DesignTab = other.DesignTab
            End If
        End Sub

        Friend Function FindSpiderLinkCheckBox() As CheckBox
            Return Owner.TryGetSpiderLinkBarCheck(DesignTab)
        End Function

        ''' <summary>
        ''' Enables or disables the two deflection fields together. Names missing from
        ''' DesignTab.Controls, or entries that are not Controls, are skipped without error.
        ''' </summary>
        Friend Sub SetDeflectionControlsLocked(locked As Boolean)
            For Each name As String In New String() {"SpiderDeflection", "SpiderDeflMass"}
                If DesignTab.Controls.ContainsKey(name) Then
                    Dim ctl As Control = TryCast(DesignTab.Controls(name), Control)
                    If ctl IsNot Nothing Then
                        ctl.IsEnabled = Not locked
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Derives the spider neck ID from the coil: VCID plus the former and collar walls on both
        ''' sides. Example: VCID 25.5 with the default former 0.1 and no collar gives 25.5 + 2 × 0.1
        ''' = 25.7, written as "25.7".
        ''' </summary>
        Friend Sub UpdateSeedDiameter()
            If Not LinkCheckBox.IsChecked Then Return
            Dim vcid As Double = Owner.GetDoubleValue(DesignTab, "VCID", 0)
            ' A missing or non-positive VCID leaves the current neck ID untouched.
            If vcid <= 0 Then Return
            ' Default wall when no former repository, part number or matching part is available.
            Dim formerThickness As Double = 0.1
            Dim formerPartNumber As String = Owner.GetComboText(DesignTab, "FormerPartNumber")
            If Owner._formerRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(formerPartNumber) Then
                Dim former As FormerMaterial = Owner._formerRepo.GetByPartNumber(formerPartNumber)
                If former IsNot Nothing Then
                    formerThickness = former.Thickness
                End If
            End If
            ' A collar adds nothing unless a real part is chosen; "None" is treated like an empty
            ' selection.
            Dim collarThickness As Double = 0
            Dim collarPartNumber As String = Owner.GetComboText(DesignTab, "CollarPartNumber")
            If Owner._collarRepo IsNot Nothing AndAlso Not String.IsNullOrEmpty(collarPartNumber) AndAlso collarPartNumber <> "None" Then
                Dim collar As CollarMaterial = Owner._collarRepo.GetByPartNumber(collarPartNumber)
                If collar IsNot Nothing Then
                    collarThickness = collar.Thickness
                End If
            End If
            Dim neckId As Double = vcid + 2 * (formerThickness + collarThickness)
            Dim idText As String = neckId.ToString("0.0##")
            ' Assigns only when the formatted text differs, so the box is touched only when the
            ' value actually changes.
            If DesignControl.tbID.Text <> idText Then
                DesignControl.tbID.Text = idText
            End If
        End Sub

        ''' <summary>
        ''' Proposes a spider OD once from the cone area. Sd is converted to m², turned into an
        ''' equivalent circle diameter in mm, and scaled by OdFactor. Example: Sd 0.0133 m² gives 2
        ''' × sqrt(0.0133 / π) × 1000 ≈ 130.1 mm before the factor. Whatever the outcome past the
        ''' early guards, OdSeeded ends up True.
        ''' </summary>
        Friend Sub SeedOuterDiameter()
            If OdSeeded Then Return
            If Not LinkCheckBox.IsChecked Then Return
            Dim sdM2 As Double = Owner.SdDisplayToM2(Owner.GetNumericValue(DesignTab, "Sd"))
            ' Treats an unset or near-zero Sd as no data instead of seeding a meaningless
            ' diameter.
            If sdM2 <= 0.0000001 Then Return
            Dim effectiveD As Double = 2 * Math.Sqrt(sdM2 / Math.PI) * 1000
            If effectiveD <= 1 Then Return
            Dim od As Double = effectiveD * OdFactor.Invoke(effectiveD)
            Dim neckId As Double = 0
            ' If the ID text does not parse, TryParse leaves neckId at 0, so the span check runs
            ' against the bare OD.
            Double.TryParse(DesignControl.tbID.Text, neckId)
            ' Requires more than 8 mm of annulus, which is over 4 mm of roll span per side. A
            ' refused seed still sets OdSeeded, so the warning is not repeated on every change.
            If od <= neckId + 8 Then
                If Owner.lblStatus IsNot Nothing Then
                    Owner.lblStatus.Text = String.Format("Spider OD not seeded: {0:F1} mm leaves no roll span ", od) & String.Format("against a neck ID of {0:F1} mm.", neckId)
                End If
                OdSeeded = True
                Return
            End If
            ' Rounds to whole millimetres before writing and before computing the span, so the
            ' warning below matches the OD the user sees.
            od = Math.Round(od, 0)
            Dim odText As String = od.ToString("F0")
            If DesignControl.tbOD.Text <> odText Then
                DesignControl.tbOD.Text = odText
            End If
            OdSeeded = True
            ' Radial width on one side. Example: OD 120 and neck ID 30 give (120 − 30) / 2 = 45
            ' mm.
            Dim rollSpan As Double = (od - neckId) / 2
            Dim xmax As Double = 0
            ' Xmax20 is read back as an output. An unparseable or non-positive value skips the
            ' excursion check entirely.
            Double.TryParse(CStr(Owner.GetOutputValue(DesignTab, "Xmax20")), xmax)
            If xmax > 0 AndAlso rollSpan > 0 Then
                ' Estimated reach is 0.4 of the roll span. Example: span 10 mm reaches 4 mm, so an
                ' Xmax(20) of 5 mm triggers the status warning. When no warning applies, the
                ' status text is left as it was.
                Dim reach As Double = 0.5 * rollSpan * 0.8
                If reach < xmax AndAlso Owner.lblStatus IsNot Nothing Then
                    Owner.lblStatus.Text = String.Format("Spider OD seeded {0:F1} mm. Roll span {1:F1} mm ", od, rollSpan) & String.Format("reaches about {0:F1} mm against Xmax(20) of ", reach) & String.Format("{0:F1} mm — consider a wider OD or more rolls.", xmax)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Static sag of the spider under the moving mass: grams are divided by 1000, multiplied by
        ''' 9.8, then divided by KmsAvg. Example: 500 g with KmsAvg 2.45 gives 500 × 9.8 / 2450 =
        ''' 2.000. Final_Check_Enough runs afterwards so the checks see the new values.
        ''' </summary>
        Friend Sub UpdateSpiderDeflection()
            If Not LinkCheckBox.IsChecked Then Return
            ' A positive KmsAvg is required, which also keeps the division defined.
            If FeedData Is Nothing OrElse Not FeedData.Covered OrElse FeedData.KmsAvg <= 0 Then Return
            Dim massG As Double = MassConverter.Invoke(FeedData.MassG)
            Dim deflection As Double = massG * 9.8 / (1000 * FeedData.KmsAvg)
            Owner.SetControlValue(DesignTab, "SpiderDeflection", deflection.ToString("F3"))
            Owner.SetControlValue(DesignTab, "SpiderDeflMass", massG.ToString("F0"))
            Owner.Final_Check_Enough(DesignTab)
        End Sub

        ''' <summary>
        ''' Subscribes the three inputs that feed the neck ID so that any edit runs ChangeAction.
        ''' The handler delegates are created once and shared by all controls.
        ''' </summary>
        Friend Sub WireInputChangeHandlers()
            If HandlersWired Then Return
            Dim allFound As Boolean = True
            For Each name As String In New String() {"VCID", "FormerPartNumber", "CollarPartNumber"}
                If Not DesignTab.Controls.ContainsKey(name) Then
                    allFound = False
                Else
                    Dim ctl As Control = TryCast(DesignTab.Controls(name), Control)
                    If ctl Is Nothing Then
                        allFound = False
                    Else
                        If TextChangedHandler Is Nothing Then
                            TextChangedHandler = New TextChangedEventHandler(AddressOf OnInputTextChanged)
                        End If
                        ' TextChanged is a routed event, so attaching it through AddHandler also
                        ' catches text typed into an editable ComboBox's inner box.
                        ctl.AddHandler(TextBoxBase.TextChangedEvent, TextChangedHandler)
                        ' ComboBoxes also get SelectionChanged, which covers picks made from the
                        ' drop-down list.
                        Dim combo As ComboBox = TryCast(ctl, ComboBox)
                        If combo IsNot Nothing Then
                            If SelectionChangedHandler Is Nothing Then
                                SelectionChangedHandler = New SelectionChangedEventHandler(AddressOf OnInputSelectionChanged)
                            End If
                            AddHandler combo.SelectionChanged, SelectionChangedHandler
                        End If
                    End If
                End If
            Next
            ' A partial wiring leaves the flag False, so a later call after the missing controls
            ' exist will run the loop again.
            HandlersWired = allFound
        End Sub

        Friend Sub OnInputTextChanged(s As Object, e As TextChangedEventArgs)
            ChangeAction.Invoke()
        End Sub

        Friend Sub OnInputSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            ChangeAction.Invoke()
        End Sub

        ''' <summary>
        ''' Switches between a neck ID derived from the coil and one the user types. Linking
        ''' disables manual ID entry, publishes the flag, mirrors it on the checkbox, and then
        ''' refreshes seed, change, deflection and apply in that order, so deflection is computed
        ''' after the ID is current.
        ''' </summary>
        Friend Sub ApplyLinkedState(linked As Boolean)
            DesignControl.tbID.IsEnabled = Not linked
            BoolSetter.Invoke(linked)
            Dim box As CheckBox = CheckBoxSetter.Invoke()
            If box IsNot Nothing Then
                box.IsChecked = linked
            End If
            If linked Then
                RefreshSeedCallback.Invoke()
                ChangeAction.Invoke()
                RefreshDeflectionCallback.Invoke()
                ApplyAction.Invoke()
                Return
            End If
            ' Unlinking re-arms OD seeding for the next time the link is turned on.
            OdSeeded = False
        End Sub

        ''' <summary>
        ''' Locking and unlocking tuning both go through BoolCallback, with True and False
        ''' respectively.
        ''' </summary>
        Friend Sub OnTuningLocked(s As Object, e As RoutedEventArgs)
            BoolCallback.Invoke(True)
        End Sub

        Friend Sub OnTuningUnlocked(s As Object, e As RoutedEventArgs)
            BoolCallback.Invoke(False)
        End Sub

        ''' <summary>
        ''' Always refreshes deflection and re-applies, even when the incoming feed was rejected,
        ''' using the previously stored feed.
        ''' </summary>
        Friend Sub ApplyFeedData(feed As SpiderDesignControl.SpiderFeedData)
            If feed IsNot Nothing AndAlso feed.Covered Then
                FeedData = feed
            End If
            RefreshDeflectionCallback.Invoke()
            ApplyAction.Invoke()
        End Sub
    End Class

    Partial Friend NotInheritable Class CloseTabHandler
        Public Owner As MainWindow
        Public DesignTab As DesignTabData

        ''' <summary>
        ''' Copies only DesignTab; Owner must be assigned separately before OnCloseTabClicked is
        ''' used.
        ''' </summary>
        Public Sub New(other As CloseTabHandler)
            If other IsNot Nothing Then
                DesignTab = other.DesignTab
            End If
        End Sub

        Friend Sub OnCloseTabClicked(s As Object, e As RoutedEventArgs)
            ' Marks the click handled so elements further up the tree do not also react to it.
            e.Handled = True
            Owner.CloseDesignTab(DesignTab)
        End Sub
    End Class

    Friend NotInheritable Class PageButtonContext
        Public PageName As String
        Public Tab As CloseTabHandler

        ''' <summary>
        ''' Copies only PageName; Tab must be set before OnPageSelected runs, because that method
        ''' reaches both the owner and the design tab through it.
        ''' </summary>
        Public Sub New(other As PageButtonContext)
            If other IsNot Nothing Then
                PageName = other.PageName
            End If
        End Sub

        Friend Sub OnPageSelected(s As Object, e As RoutedEventArgs)
            Tab.Owner.SelectPage(Tab.DesignTab, PageName)
        End Sub
    End Class

    Partial Friend NotInheritable Class DesignOverviewContext
        Public Owner As MainWindow
        Public DesignTab As DesignTabData

        ''' <summary>
        ''' Dirty tracking is switched back on before MarkClean, so edits made while it was
        ''' suppressed do not leave the tab marked dirty. The window is then sized to the tab's
        ''' measured minimum.
        ''' </summary>
        Friend Sub ApplyMinimumSizeAndClean()
            DesignTab.SuppressDirty = False
            DesignTab.MarkClean()
            Owner.ApplyMeasuredMinimumWindowSize(DesignTab)
        End Sub
    End Class

    Partial Friend NotInheritable Class MinimumSizeApplier
        Public Owner As MainWindow
        Public DesignTab As DesignTabData

        Friend Sub ApplyMinimumSize()
            Owner.ApplyMeasuredMinimumWindowSize(DesignTab)
        End Sub
    End Class

#End Region

#Region "Input Helpers"

    Friend NotInheritable Class InputBoxFocusHandler
        Public InputBox As TextBox

        ''' <summary>
        ''' Selecting everything on focus lets a new value replace the old one by simply typing.
        ''' </summary>
        Friend Sub OnGotFocusSelectAll(s As Object, e As RoutedEventArgs)
            InputBox.SelectAll()
        End Sub

        ''' <summary>
        ''' When the box is not yet focused, swallowing the press keeps the mouse from placing a
        ''' caret and undoing the select-all. Calling Focus then raises GotFocus, which selects the
        ''' text.
        ''' </summary>
        Friend Sub OnPreviewMouseDown(s As Object, e As MouseButtonEventArgs)
            If Not InputBox.IsKeyboardFocusWithin Then
                e.Handled = True
                InputBox.Focus()
            End If
        End Sub
    End Class

    Friend NotInheritable Class WireSelectionContext
        Public FirstCombo As ComboBox
        Public SecondCombo As ComboBox
        Public Owner As MainWindow

        ''' <summary>
        ''' Any selection change hands both combos to PopulateWireSizeCombo.
        ''' </summary>
        Friend Sub PopulateWireSizes(s As Object, e As SelectionChangedEventArgs)
            Owner.PopulateWireSizeCombo(FirstCombo, SecondCombo)
        End Sub
    End Class

    Friend NotInheritable Class CoilLayerUpdater
        Public LayerName As String
        Public Context As CoilCheckHandlers
        Public UpdateCallback As VoidAction

        ''' <summary>
        ''' Copies only LayerName; Context must be set before a selection change arrives.
        ''' </summary>
        Public Sub New(other As CoilLayerUpdater)
            If other IsNot Nothing Then
                LayerName = other.LayerName
            End If
        End Sub

        ''' <summary>
        ''' The update is queued at Input priority rather than run inside the event, so it executes
        ''' after the selection change has finished processing. The delegate is created on first use
        ''' and reused.
        ''' </summary>
        Friend Sub OnLayerSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            If UpdateCallback Is Nothing Then
                UpdateCallback = New VoidAction(AddressOf RunLayerUpdate)
            End If
            Context.Owner.Dispatcher.BeginInvoke(UpdateCallback, DispatcherPriority.Input)
        End Sub

        Friend Sub RunLayerUpdate()
            ' Only the Coil_Layer combo affects the DCR label; every layer change still re-runs
            ' the coil check.
            If LayerName = "Coil_Layer" Then
                Context.Owner.UpdateDCRLabel(Context.Page)
            End If
            Context.Owner.Coil_Check_for_enough(Context.Page)
        End Sub
    End Class

    Partial Friend NotInheritable Class CoilCheckHandlers
        Public Owner As MainWindow
        Public Page As DesignTabData
        Public KeyDownHandler As KeyEventHandler
        Public ClickHandler As RoutedEventHandler
        Public ValueChangedHandler As RoutedEventHandler
        Public KeyUpHandler As KeyEventHandler
        Public SelectionHandler As RoutedEventHandler

        ''' <summary>
        ''' Copies only Page; Owner and the handler fields are assigned by the caller.
        ''' </summary>
        Public Sub New(other As CoilCheckHandlers)
            If other IsNot Nothing Then
                Page = other.Page
            End If
        End Sub

        Friend Sub OnKeyDownCheck(s As Object, e As KeyEventArgs)
            ' Enter and Tab are the keys that commit an entry, so other keystrokes do not trigger
            ' the check.
            If e.Key = Key.Enter OrElse e.Key = Key.Tab Then
                Owner.Coil_Check_for_enough(Page)
            End If
        End Sub

        Friend Sub OnClickCheck(s As Object, e As RoutedEventArgs)
            Owner.Coil_Check_for_enough(Page)
        End Sub

        Friend Sub OnValueChangedCheck(s As Object, e As RoutedEventArgs)
            Owner.Coil_Check_for_enough(Page)
        End Sub

        Friend Sub OnKeyUpCheck(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter OrElse e.Key = Key.Tab Then
                Owner.Coil_Check_for_enough(Page)
            End If
        End Sub

        ''' <summary>
        ''' Optimizer labels are updated before the check so that the check runs against the current
        ''' labels.
        ''' </summary>
        Friend Sub OnOptimizerChanged(s As Object, e As RoutedEventArgs)
            Owner.UpdateOptimizerLabels(Page)
            Owner.Coil_Check_for_enough(Page)
        End Sub

        Friend Sub OnSelectionCheck(s As Object, e As RoutedEventArgs)
            Owner.Coil_Check_for_enough(Page)
        End Sub

        ''' <summary>
        ''' Unlike the other key handlers, this one marks Enter handled, so the key goes no further
        ''' after the check.
        ''' </summary>
        Friend Sub OnEnterKeyHandled(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                e.Handled = True
                Owner.Coil_Check_for_enough(Page)
            End If
        End Sub
    End Class

#End Region

#Region "Calibration Suite Updates"

    ''' <summary>
    ''' Carries one progress snapshot to the UI. CurrentIndex is 1-based, and the bar shows tests
    ''' finished before the current one.
    ''' </summary>
    Friend NotInheritable Class CalibrationProgressUpdater
        Public CurrentIndex As Integer
        Public TotalTests As Integer
        Public TestName As String
        Public Owner As MainWindow

        Public Sub New(other As CalibrationProgressUpdater)
            If other IsNot Nothing Then
                CurrentIndex = other.CurrentIndex
                TotalTests = other.TotalTests
                TestName = other.TestName
            End If
        End Sub

        Friend Sub UpdateProgress()
            ' Example: test 3 of 10 sets the bar to (3 − 1) × 100 / 10 = 20 and the label to "3 /
            ' 10".
            Owner._calSuiteProgressBar.Value = (CurrentIndex - 1) * 100.0R / TotalTests
            Owner._calSuiteProgressLabel.Text = String.Format("{0} / {1}", CurrentIndex, TotalTests)
            Owner._calSuiteCurrentTestLabel.Text = "Current: " & TestName
        End Sub
    End Class

    Friend NotInheritable Class CalibrationResultReporter
        Public Result As CalibrationResult
        Public Context As CalSuiteRunContext

        Public Sub New(other As CalibrationResultReporter)
            If other IsNot Nothing Then
                Result = other.Result
            End If
        End Sub

        ''' <summary>
        ''' Runs on the UI thread through OnResultReported. Progress is the share of all
        ''' preset-and-test combinations reported so far. Example: 2 presets × 5 tests = 10 runs, so
        ''' the fourth result sets 40.
        ''' </summary>
        Friend Sub AddResult()
            Context.Owner._calSuiteResults.Add(Result)
            Context.Owner._calSuiteProgressBar.Value = Context.Owner._calSuiteResults.Count * 100.0R / (Context.GeometryPresets.Count * Context.TestNames.Count)
        End Sub
    End Class

    Friend NotInheritable Class CalSuiteRunContext
        Public GeometryPresets As List(Of GeometryPreset)
        Public TestNames As List(Of String)
        Public Owner As MainWindow

        Public Sub New(other As CalSuiteRunContext)
            If other IsNot Nothing Then
                GeometryPresets = other.GeometryPresets
                TestNames = other.TestNames
            End If
        End Sub

        ''' <summary>
        ''' A fresh reporter per result keeps each result separate. Dispatcher.Invoke is
        ''' synchronous, so the caller waits until the result is in the list and the bar is updated.
        ''' </summary>
        Friend Sub OnResultReported(result As CalibrationResult)
            Dim reporter As New CalibrationResultReporter(Nothing)
            reporter.Context = Me
            reporter.Result = result
            Owner.Dispatcher.Invoke(New Action(AddressOf reporter.AddResult))
        End Sub
    End Class

    Friend NotInheritable Class CalibrationStatusUpdater
        Public StatusText As String
        Public Owner As MainWindow

        Public Sub New(other As CalibrationStatusUpdater)
            If other IsNot Nothing Then
                StatusText = other.StatusText
            End If
        End Sub

        ''' <summary>
        ''' Applied through the owner so the label is only written from wherever the caller
        ''' dispatches it.
        ''' </summary>
        Friend Sub ApplyStatus()
            Owner._calSuiteStatusLabel.Text = StatusText
        End Sub
    End Class

    Friend NotInheritable Class CalibrationCompletion
        Public CsvPath As String
        Public LogPath As String
        Public Results As List(Of CalibrationResult)
        Public Owner As MainWindow

        Public Sub New(other As CalibrationCompletion)
            If other IsNot Nothing Then
                CsvPath = other.CsvPath
                LogPath = other.LogPath
                Results = other.Results
            End If
        End Sub

        ''' <summary>
        ''' Ends a run: it stores the output paths, counts only results with Success status,
        ''' restores the selectors and buttons, and disables Cancel. Export and Open Log are enabled
        ''' only when their path is non-empty and the file exists.
        ''' </summary>
        Friend Sub ApplyCompletion()
            Owner._calSuiteLastCsvPath = CsvPath
            Owner._calSuiteLastLogPath = LogPath
            Owner._calSuiteCurrentTestLabel.Text = "Run complete."
            Dim succeeded As Integer = 0
            For Each r As CalibrationResult In Results
                If r.Status = CalibrationStatus.Success Then
                    succeeded += 1
                End If
            Next
            Owner._calSuiteStatusLabel.Text = String.Format("Finished: {0} of {1} succeeded.", succeeded, Results.Count)
            Owner.SetCalSuiteSelectorsEnabled(True)
            Owner._calSuiteValidateButton.IsEnabled = True
            Owner._calSuiteStartButton.IsEnabled = True
            Owner._calSuiteCancelButton.IsEnabled = False
            Owner._calSuiteExportButton.IsEnabled = Not String.IsNullOrEmpty(CsvPath) AndAlso File.Exists(CsvPath)
            Owner._calSuiteOpenLogButton.IsEnabled = Not String.IsNullOrEmpty(LogPath) AndAlso File.Exists(LogPath)
        End Sub
    End Class

    Friend NotInheritable Class CalSuiteFailureContext
        Public [Error] As Exception
        Public Context As CalSuiteRunContext

        Public Sub New(other As CalSuiteFailureContext)
            If other IsNot Nothing Then
                [Error] = other.Error
            End If
        End Sub

        ''' <summary>
        ''' Restores the same controls as a completed run except Export and Open Log, which keep
        ''' whatever state they had before.
        ''' </summary>
        Friend Sub ApplyFailure()
            Context.Owner._calSuiteStatusLabel.Text = String.Format("Run failed: {0}", [Error].Message)
            Context.Owner.SetCalSuiteSelectorsEnabled(True)
            Context.Owner._calSuiteValidateButton.IsEnabled = True
            Context.Owner._calSuiteStartButton.IsEnabled = True
            Context.Owner._calSuiteCancelButton.IsEnabled = False
        End Sub
    End Class

#End Region

#Region "Coil DCR Functions"

    Partial Friend NotInheritable Class CoilDcrTrialFunction
        Public FixedValue As Double
        Public Owner As MainWindow
        Public Page As DesignTabData

        ''' <summary>
        ''' Gives CoilDcrForTrialDiameter a single-argument form: the diameter varies and FixedValue
        ''' stays as the third argument.
        ''' </summary>
        Friend Function CalculateDcr(dTrial As Double) As Double
            Return Owner.CoilDcrForTrialDiameter(Page, dTrial, FixedValue)
        End Function
    End Class

    Friend NotInheritable Class CoilDcrWhFunction
        Public TrialValue As Double
        Public Context As CoilDcrTrialFunction

        ''' <summary>
        ''' The mirror of CalculateDcr: the diameter is held at TrialValue while whTrial varies in
        ''' the third argument, using the page and owner of the linked context.
        ''' </summary>
        Friend Function CalculateDcrFromWh(whTrial As Double) As Double
            Return Context.Owner.CoilDcrForTrialDiameter(Context.Page, TrialValue, whTrial)
        End Function
    End Class

#End Region

#Region "Page Handlers"

    Partial Friend NotInheritable Class VoiceCoilTabHandlers
        Public Owner As MainWindow
        Public Page As DesignTabData

        Friend Sub OnDrawingClicked(s As Object, e As RoutedEventArgs)
            Owner.CreateVoiceCoilDrawingWindow(Page)
        End Sub

        Friend Sub On3DClicked(s As Object, e As RoutedEventArgs)
            Owner.CreateVoiceCoil3DWindow(Page)
        End Sub
    End Class

    Partial Friend NotInheritable Class DcrRangeUpdater
        Public Owner As MainWindow
        Public Page As DesignTabData

        Friend Sub OnDcrRangeChanged(s As Object, e As TextChangedEventArgs)
            Owner.UpdateDCRRange(Page)
        End Sub
    End Class

    Partial Friend NotInheritable Class NonLinearPageRefresher
        Public TopLabel As TextBlock
        Public PlotCanvas As Canvas
        Public AxisCanvas As Canvas
        Public BottomLabel As TextBlock
        Public Owner As MainWindow
        Public Page As DesignTabData

        Friend Sub OnPageLoaded(s As Object, e As RoutedEventArgs)
            Owner.RefreshNonLinearPage(Page, TopLabel, PlotCanvas, AxisCanvas, BottomLabel)
        End Sub
    End Class

    ''' <summary>
    ''' Maps data values into canvas pixels for plotting. X runs from OutputMin to OutputMax −
    ''' OutputInset. Y is inverted, so YInputMax lands at YOutputStart and YInputMin at YOutputEnd −
    ''' YOutputInset.
    ''' </summary>
    Friend NotInheritable Class LinearMapper
        Public OutputMin As Double
        Public InputMin As Double
        Public InputMax As Double
        Public OutputMax As Double
        Public OutputInset As Double
        Public YOutputStart As Double
        Public YInputMin As Double
        Public YInputMax As Double
        Public YOutputEnd As Double
        Public YOutputInset As Double

        Public Sub New(other As LinearMapper)
            If other IsNot Nothing Then
                OutputMin = other.OutputMin
                InputMin = other.InputMin
                InputMax = other.InputMax
                OutputMax = other.OutputMax
                OutputInset = other.OutputInset
                YOutputStart = other.YOutputStart
                YInputMin = other.YInputMin
                YInputMax = other.YInputMax
                YOutputEnd = other.YOutputEnd
                YOutputInset = other.YOutputInset
            End If
        End Sub

        ''' <summary>
        ''' Example: inputs 0..100 onto 40..440 with an inset of 20 give a span of 380, so 50 maps
        ''' to 40 + 0.5 × 380 = 230.
        ''' </summary>
        Friend Function MapX(v As Double) As Double
            Return OutputMin + (v - InputMin) / (InputMax - InputMin) * (OutputMax - OutputMin - OutputInset)
        End Function

        ''' <summary>
        ''' Example: inputs 0..10 onto 10..310 with no inset map 2.5 to 10 + (1 − 0.25) × 300 = 235,
        ''' below the midpoint, because canvas Y grows downward.
        ''' </summary>
        Friend Function MapY(v As Double) As Double
            Return YOutputStart + (1 - (v - YInputMin) / (YInputMax - YInputMin)) * (YOutputEnd - YOutputStart - YOutputInset)
        End Function
    End Class

    Partial Friend NotInheritable Class MotorPageContext
        Public Owner As MainWindow
        Public Page As DesignTabData

        Friend Sub OnMotor3DClicked(s As Object, e As RoutedEventArgs)
            Owner.CreateMotor3DWindow(Page)
        End Sub

        Friend Sub OnBProfileClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowBProfileWindow(Page)
        End Sub

        Friend Sub OnBLCurveClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowBLCurveWindow(Page)
        End Sub

        Friend Sub OnLeCurveClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowLeCurveWindow(Page)
        End Sub

        Friend Sub OnLiCurveClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowLiCurveWindow(Page)
        End Sub

        Friend Sub OnBLSymmetryClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowBLSymmetryWindow(Page)
        End Sub

        Friend Sub OnBLSymRangeClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowBLSymRangeWindow(Page)
        End Sub
    End Class

#End Region

#Region "Canvas Layout"

    Partial Friend NotInheritable Class CanvasLayout
        ''' <summary>
        ''' Scales millimetres of radius and axial height into canvas pixels for the motor
        ''' cross-section. ToCanvasY subtracts from HeaderTop so that larger axial values are drawn
        ''' higher.
        ''' </summary>
        Public OriginX As Double
        Public Scale As Double
        Public HeaderTop As Double
        Public StrokeWidth As Double
        ''' <summary>
        ''' Used for a block's left edge; DrawBlock sizes the block with Scale, so this map must use
        ''' the same scale for edges to line up.
        ''' </summary>
        Public RadiusMap As RadiusFunc(Of Double, Double)
        ''' <summary>
        ''' Converts an axial position to canvas Y; DrawBlock and DrawDimension rely on it for every
        ''' vertical coordinate.
        ''' </summary>
        Public YScaler As AmountFunc(Of Double, Double)
        Public PlotCanvas As Canvas
        Public AxisX As Double
        Public BottomY As Double

        Friend Function ToCanvasX(r As Double) As Double
            Return OriginX + r * Scale
        End Function

        Friend Function ToCanvasY(a As Double) As Double
            Return HeaderTop - a * Scale
        End Function

        ''' <summary>
        ''' Draws one annular part as a rectangle spanning innerR..outerR and bottomMm..topMm. The
        ''' top edge comes from topMm because the higher axial value sits nearer the canvas top.
        ''' </summary>
        Friend Sub DrawBlock(innerR As Double, outerR As Double, bottomMm As Double, topMm As Double, fill As SolidColorBrush, stroke As SolidColorBrush)
            Dim blockWidth As Double = (outerR - innerR) * Scale
            Dim blockHeight As Double = (topMm - bottomMm) * Scale
            ' Skips blocks under half a pixel in either direction, which also drops inverted
            ' ranges whose size comes out negative.
            If blockWidth < 0.5 OrElse blockHeight < 0.5 Then Return
            Dim rect As New Rectangle() With {
                .Width = blockWidth,
                .Height = blockHeight,
                .Fill = fill,
                .Stroke = stroke,
                .StrokeThickness = StrokeWidth
            }
            Canvas.SetLeft(rect, RadiusMap.Invoke(innerR))
            Canvas.SetTop(rect, YScaler.Invoke(topMm))
            PlotCanvas.Children.Add(rect)
        End Sub

        ''' <summary>
        ''' Draws a vertical dimension at AxisX between two axial positions, with 10-pixel ticks at
        ''' each end and the label placed to the right.
        ''' </summary>
        Friend Sub DrawDimension(text As String, yBot As Double, yTop As Double)
            Dim topY As Double = YScaler.Invoke(yTop)
            Dim botY As Double = YScaler.Invoke(yBot)
            PlotCanvas.Children.Add(New Line() With {
                .X1 = AxisX, .Y1 = topY, .X2 = AxisX, .Y2 = botY,
                .Stroke = Brushes.DimGray, .StrokeThickness = 0.6
            })
            PlotCanvas.Children.Add(New Line() With {
                .X1 = AxisX - 5, .Y1 = topY, .X2 = AxisX + 5, .Y2 = topY,
                .Stroke = Brushes.DimGray, .StrokeThickness = 0.6
            })
            PlotCanvas.Children.Add(New Line() With {
                .X1 = AxisX - 5, .Y1 = botY, .X2 = AxisX + 5, .Y2 = botY,
                .Stroke = Brushes.DimGray, .StrokeThickness = 0.6
            })
            Dim label As New TextBlock() With {
                .Text = text,
                .FontSize = 12,
                .Foreground = Brushes.DimGray
            }
            Canvas.SetLeft(label, AxisX + 7)
            ' The label is centred between the ticks, moved up 7 pixels to roughly centre the
            ' 12-size text on that point.
            Canvas.SetTop(label, (topY + botY) / 2 - 7)
            PlotCanvas.Children.Add(label)
        End Sub
    End Class

#End Region

End Class
