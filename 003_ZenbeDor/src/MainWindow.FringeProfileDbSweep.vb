Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits Window

#Region "Fringe Profile DB Sweep"

    Partial Friend NotInheritable Class FringeControlHandlers

        ''' <summary>Updates the DB profile count label. Call after DB is initialised and after each sweep.</summary>
        Friend Sub RefreshProfileCount()
            ' Returns quietly before the database exists, so calling this early leaves the
            ' label and bar untouched.
            If Owner._dbContext Is Nothing Then Return
            ' Any exception from the repository is swallowed, and the label and progress bar
            ' keep their previous values.
            Try
                Dim repo As New FringeProfileRepository(Owner._dbContext)
                Dim n As Integer = repo.CountProfiles("Pancake")
                ' Fixed denominator used only to turn the stored count into a percentage; it
                ' does not limit how many profiles can be stored.
                Dim total As Integer = 16038 ' full grid NPC + ANG + OD + ID + H (all combobox values)
                ' Rounded to one decimal, so 4010 stored profiles gives 4010 / 16038 * 100 =
                ' 25.003, shown as 25.0%.
                Dim pct As Double = Math.Round(n / total * 100, 1)
                DbStatusText.Text = $"DB: {n:N0} Pancake profiles ({pct}% of {total:N0} total grid)"
                ' Sets the bar to the raw count; the bar's Maximum is set elsewhere, for
                ' example to ProfilesTotal during a sweep.
                ProfileProgressBar.Value = n  ' reflect existing archive
            Catch
            End Try
        End Sub

        Friend Sub CheckFringeGeometry(sender As Object, e As RoutedEventArgs)
            ' A missing selection and a non-string item both become Nothing and are rejected
            ' by the next check.
            Dim selectedSteel As String = TryCast(ModeComboBox.SelectedItem, String)
            If String.IsNullOrEmpty(selectedSteel) Then
                MessageBox.Show("Select a steel material.", "Fringe Geometry Check", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' The BH repository must exist before a material can be looked up, so the user is
            ' stopped here with an error instead of getting a null reference.
            If Owner._bhRepo Is Nothing Then
                MessageBox.Show("Database not initialised.", "Fringe Geometry Check", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            Dim bhSteel As SteelBHMaterial = Owner._bhRepo.GetSteelMaterialByName(selectedSteel)
            ' Needs at least two BH points, so a material with zero or one point is rejected
            ' before FEMM is opened.
            If bhSteel Is Nothing OrElse bhSteel.BHPoints Is Nothing OrElse bhSteel.BHPoints.Count < 2 Then
                MessageBox.Show($"Steel material '{selectedSteel}' has no BH curve data.", "Fringe Geometry Check", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' T-pole check — opens FEMM with T-pole geometry and returns immediately
            If TPoleCheckBox.IsChecked = True Then
                ' An empty or Nothing return means FEMM opened; any other text is the error
                ' message, which is shown in a dialog and in the status bar.
                Dim tError As String = FringeProfileBuilder.OpenTPoleGeometryCheck(bhSteel)
                If String.IsNullOrEmpty(tError) Then
                    Owner.lblStatus.Text = "T-pole fringe geometry check: FEMM opened. Verify T-pole shape."
                    MessageBox.Show(
                        "FEMM opened with T-pole fringe geometry (FPTH=8, GR=0.30, PPEX=0.375, ShaftOD=0.75)." & vbCrLf & vbCrLf &
                        "VERIFY:" & vbCrLf &
                        "  1. Backplate spans full width (Z0 to Z1)" & vbCrLf &
                        "  2. Narrow shaft (r=ShaftR) from Z1 up to disc bottom" & vbCrLf &
                        "  3. Disc widens from ShaftR to PoleR — step clearly visible" & vbCrLf &
                        "  4. Full air gap between pole OD and frontplate ID" & vbCrLf &
                        "  5. Magnet ring is the outermost radial element" & vbCrLf &
                        "  6. Radial ordering: ShaftOD < PPOD < FPID < MGID < FPOD < MGOD" & vbCrLf & vbCrLf &
                        "Expected dimensions in diagnostic file:" & vbCrLf &
                        "C:\Projects\FenneLioSolution\Diagnostic Files\FringeTPoleGeometryCheck.txt",
                        "T-Pole Geometry Check", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    MessageBox.Show($"T-pole geometry check failed: {tError}", "T-Pole Geometry Check", MessageBoxButton.OK, MessageBoxImage.Error)
                    Owner.lblStatus.Text = $"T-pole geometry check failed: {tError}"
                End If
                ' Returning here means a T-pole check never also runs the canonical geometry
                ' check below.
                Return
            End If

            ' Same contract as the T-pole call: an empty result means success, anything else
            ' is the error text.
            Dim errMsg As String = FringeProfileBuilder.OpenFringeGeometryCheck(bhSteel)
            If String.IsNullOrEmpty(errMsg) Then
                Owner.lblStatus.Text = "Fringe geometry check: FEMM opened. Verify geometry proportions."
                MessageBox.Show(
                    "FEMM opened with canonical fringe geometry (FPTH=8, GR=0.30, PPEX=0)." & vbCrLf & vbCrLf &
                    "VERIFY:" & vbCrLf &
                    "  1. Pole ends at Z3 (frontplate top) when PPEX=0" & vbCrLf &
                    "  2. Full air gap visible between pole top and frontplate" & vbCrLf &
                    "  3. Magnet ring is the outermost radial element" & vbCrLf &
                    "  4. Radial ordering: Pole < FPID < MGID < FPOD < MGOD" & vbCrLf & vbCrLf &
                    "Expected dimensions in diagnostic file:" & vbCrLf &
                    "C:\Projects\FenneLioSolution\Diagnostic Files\FringeGeometryCheck.txt",
                    "Fringe Geometry Check", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show($"Geometry check failed: {errMsg}", "Fringe Geometry Check", MessageBoxButton.OK, MessageBoxImage.Error)
                Owner.lblStatus.Text = $"Fringe geometry check failed: {errMsg}"
            End If
        End Sub

        ''' <summary>
        ''' Only requests cancellation. The running sweep decides when to stop, and StartSweep's
        ''' code after its Await disposes the source and re-enables the controls.
        ''' </summary>
        Friend Sub CancelSweep(sender As Object, e As RoutedEventArgs)
            ' The source is Nothing when no sweep is running, so a click then does nothing.
            If Owner._fringeSweepCts IsNot Nothing Then
                Owner._fringeSweepCts.Cancel()
                InfoText.Text = "Cancelling after current profile completes…"
                ' Disabled at once so cancellation cannot be requested twice; StartSweep
                ' leaves it disabled when the sweep returns.
                CancelSweepButton.IsEnabled = False
            End If
        End Sub

        Friend Sub DeleteAllProfilesClick(sender As Object, e As RoutedEventArgs)
            Dim answer = MessageBox.Show(
                "Delete ALL Pancake fringe profiles and saturation corrections from the DB?" & vbCrLf &
                "This cannot be undone. The next sweep will rebuild from scratch.",
                "Delete All Fringe Profiles", MessageBoxButton.YesNo, MessageBoxImage.Warning)
            ' Anything other than Yes, including closing the dialog, aborts before the
            ' database is touched.
            If answer <> MessageBoxResult.Yes Then Return

            ' After a Yes with no database, this returns without any message.
            If Owner._dbContext Is Nothing Then Return
            Dim repo As New FringeProfileRepository(Owner._dbContext)
            ' Profiles are deleted before saturation corrections, both for the "Pancake" key
            ' only, and then the UI is cleared and the bar is reset to zero.
            repo.DeleteAllProfiles("Pancake")
            repo.DeleteAllSatCorrections("Pancake")
            ClearAction.Invoke()
            InfoText.Text = "All Pancake profiles deleted."
            ProfileProgressBar.Value = 0
        End Sub

        ''' <summary>
        ''' Async Sub because this is a WPF event handler. Everything before the Await runs on
        ''' the UI thread, and so does everything after it.
        ''' </summary>
        Friend Async Sub StartSweep(sender As Object, e As RoutedEventArgs)
            Dim materialName As String = TryCast(ModeComboBox.SelectedItem, String)
            If String.IsNullOrEmpty(materialName) Then
                MessageBox.Show("Select a steel material.", "Fringe Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            If Owner._dbContext Is Nothing Then
                MessageBox.Show("Database not initialised.", "Fringe Sweep", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            ' Collect selected FPTH ratio values (value = fraction of PPOD, e.g. 0.32)
            Dim fpthValues() As Double = ProfileCheckBoxes.
                Where(Function(kv) kv.Value.IsChecked = True).Select(Function(kv) kv.Key).ToArray()
            ' At least one FPTH ratio must be ticked; an empty array would give the sweep
            ' nothing to run.
            If fpthValues.Length = 0 Then
                MessageBox.Show("Select at least one FPTH value.", "Fringe Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Always holds True or False, never Nothing, so the .Value passed to RunSweepAsync
            ' is always available.
            Dim runSatPasses As Boolean? = Sat80CheckBox.IsChecked = True OrElse Sat100CheckBox.IsChecked = True OrElse Sat120CheckBox.IsChecked = True

            ' Build shaft OD ratios to sweep — extra ratios only when T-pole is enabled
            Dim shaftRatios As New List(Of Double)({1.0})   ' always include default (1.000)
            ' Without T-pole the list is just {1.0}. With T-pole, 1.0 comes first and the
            ' builder's extra ratios follow.
            If TPoleCheckBox.IsChecked = True Then
                shaftRatios.AddRange(FringeProfileBuilder.ShaftODRatioValues)
            End If

            Dim shaftODRatios As Double() = shaftRatios.ToArray()

            ' Stored on the window before the sweep starts, so CancelSweep can reach it while
            ' the sweep runs.
            Owner._fringeSweepCts = New CancellationTokenSource()
            Dim cancelToken As CancellationToken = Owner._fringeSweepCts.Token

            ' Calculate and Browse stay disabled for the whole sweep and are enabled again
            ' only after the Await returns.
            CalculateButton.IsEnabled = False
            CancelSweepButton.IsEnabled = True
            BrowseButton.IsEnabled = False
            InfoText.Text = "Starting sweep…"

            Dim repository As New FringeProfileRepository(Owner._dbContext)
            ' The tables are created before any profile is written, so the first sweep against
            ' a new database has somewhere to store results.
            repository.CreateTablesIfNotExist()

            ' Created on the UI thread, so Progress(Of T) posts each report back to that
            ' thread, and the lambda can set control properties directly.
            Dim progress As New Progress(Of FringeProfileBuilder.SweepProgress)(
                Sub(p)
                    InfoText.Text = p.StatusMessage
                    ' Maximum is reset on every report, so the bar follows ProfilesTotal even
                    ' if the builder changes it during the sweep.
                    ProfileProgressBar.Maximum = p.ProfilesTotal
                    ProfileProgressBar.Value = p.ProfilesComplete
                    ' Seconds become hours with one decimal, so 5400 s shows as ~1.5 h; 3725
                    ' elapsed seconds format as 01:02:05.
                    Dim remH As Double = p.EstimatedRemainingSeconds / 3600.0
                    Dim elapsed As TimeSpan = TimeSpan.FromSeconds(p.ElapsedSeconds)
                    HintText.Text = $"Elapsed: {elapsed:hh\:mm\:ss}   Remaining: ~{remH:F1} h   " &
                                    $"{p.ProfilesComplete}/{p.ProfilesTotal} profiles"
                    ' The repository is queried on every report, so this label shows the live
                    ' stored total rather than the sweep's own counter.
                    DbStatusText.Text = $"DB: {repository.CountProfiles("Pancake"):N0} Pancake profiles"
                End Sub)
            ' The sweep runs on a thread-pool thread and the UI thread awaits it without
            ' blocking. The returned string is the final message shown to the user.
            Dim result As String
            Try
                result = Await Task.Run(Function() FringeProfileBuilder.RunSweepAsync(materialName, "Pancake", Owner._bhRepo, repository, progress, cancelToken, runSatPasses.Value, fpthValues, shaftODRatios).Result)
            Catch ex As Exception
                result = $"Sweep failed: {ex.GetBaseException().Message}"
            End Try
            ' The B-H engine reads profiles through FringeProfileReader, which counts them when
            ' initialised: it is initialised again so the next calculation uses the stored ones.
            FringeProfileReader.Initialise(Owner._dbContext)

            ' Disposed and cleared as soon as the sweep returns, so a later CancelSweep sees
            ' Nothing and does nothing.
            Owner._fringeSweepCts.Dispose()
            Owner._fringeSweepCts = Nothing
            CalculateButton.IsEnabled = True
            CancelSweepButton.IsEnabled = False
            BrowseButton.IsEnabled = True
            ' Runs before the result text is written, so the cleared UI ends with the sweep's
            ' final message.
            ClearAction.Invoke()
            InfoText.Text = result
            Owner.lblStatus.Text = $"Fringe sweep: {result}"
        End Sub
    End Class

#End Region

    Partial Friend NotInheritable Class RunSweepHandlers
        Public ParamMinLabel As TextBlock
        Public ParamMaxLabel As TextBlock
        Public ParamMinBox As TextBox
        Public ParamMaxBox As TextBox
        Public ParamStepBox As TextBox
        Public SetModeName As ModeNameAction(Of String)
        Public StandardModeButton As Button
        Public AlternateModeButton As Button
        Public ModeSelected As StdFlagAction(Of Boolean)
        Public CancelButton As Button
        Public CancelStatusText As TextBlock
        Public ResultsProgressBar As ProgressBar
        Public Owner As MainWindow
        Public SweepState As DesignTabData

        ''' <summary>
        ''' Copies the listed fields from other by assignment; passing Nothing leaves every
        ''' field at its default.
        ''' </summary>
        Public Sub New(other As RunSweepHandlers)
            If other IsNot Nothing Then
                SweepState = other.SweepState
                ParamMinLabel = other.ParamMinLabel
                ParamMaxLabel = other.ParamMaxLabel
                ParamMinBox = other.ParamMinBox
                ParamMaxBox = other.ParamMaxBox
                ParamStepBox = other.ParamStepBox
                SetModeName = other.SetModeName
                StandardModeButton = other.StandardModeButton
                AlternateModeButton = other.AlternateModeButton
                ModeSelected = other.ModeSelected
                CancelButton = other.CancelButton
                CancelStatusText = other.CancelStatusText
                ResultsProgressBar = other.ResultsProgressBar
                Owner = other.Owner
            End If
        End Sub

        Friend Sub ApplySweepMode(modeName As String)
            ' The mode is recorded before any control changes, so SweepState holds it even
            ' when modeName matches no Case below.
            SweepState.SweepMode = modeName
            ' Every registered button is recoloured: only the one whose key equals modeName
            ' turns amber, and an unknown name leaves all buttons grey.
            For Each kvp In SweepState.SweepModeButtons
                Dim isActive = (kvp.Key = modeName)
                kvp.Value.Background = If(isActive, New SolidColorBrush(Owner.SweepAmber), New SolidColorBrush(Color.FromRgb(&HF5, &HF5, &HF5)))
                kvp.Value.Foreground = If(isActive, Brushes.White, New SolidColorBrush(Color.FromRgb(&H33, &H33, &H33)))
            Next

            ' Each Case sets labels and default range text. Modes without a ParamStepBox line
            ' (WindH, FPTH, PPEX, GapWidth) keep whatever step value was there, and an
            ' unmatched mode leaves labels and boxes unchanged.
            Select Case modeName
                Case "WindH"
                    ParamMinLabel.Text = "WindH min (mm)"
                    ParamMaxLabel.Text = "WindH max (mm)"
                    ParamMinBox.Text = "7.0"
                    ParamMaxBox.Text = "50.0"
                Case "FPTH"
                    ParamMinLabel.Text = "FPTH min (mm)"
                    ParamMaxLabel.Text = "FPTH max (mm)"
                    ParamMinBox.Text = "4.0"
                    ParamMaxBox.Text = "15.0"
                Case "PPEX"
                    ParamMinLabel.Text = "PPEX min (mm)"
                    ParamMaxLabel.Text = "PPEX max (mm)"
                    ParamMinBox.Text = "0.0"
                    ParamMaxBox.Text = "12.0"
                Case "GapWidth"
                    ParamMinLabel.Text = "FPID start (mm)"
                    ' In this mode the max box holds a step size rather than an upper bound,
                    ' which is why its label is changed.
                    ParamMaxLabel.Text = "Step size (mm)"
                    Dim currentFPID As Double = Owner.GetNumericValue(SweepState, "FPID")
                    ' Pre-fills the current FPID with two decimals; a value of zero or less
                    ' leaves the box empty for the user to fill.
                    ParamMinBox.Text = If(currentFPID > 0, currentFPID.ToString("F2"), "")
                    ParamMaxBox.Text = "0.25"  ' default step size
                Case "VentHole"
                    ParamMinLabel.Text = "VentID min (mm)"
                    ParamMaxLabel.Text = "VentID max (mm)"
                    ParamMinBox.Text = "0.0"
                    ' Constrain max to PPOD - 1 so the hole always fits within the pole
                    Dim currentPPOD As Double = Owner.GetNumericValue(SweepState, "PPOD")
                    ' Example: PPOD = 25 gives a max of 24.0. PPOD of 1.0 or less falls back
                    ' to 24.0.
                    ParamMaxBox.Text = If(currentPPOD > 1.0, (currentPPOD - 1.0).ToString("F1"), "24.0")
                    Dim ventMaxDefault As Double = If(currentPPOD > 1.0, currentPPOD - 1.0, 24.0)
                    ' One iteration per 2 mm; for fine sweeps reduce manually and increase iterations
                    ParamStepBox.Text = (CInt(Math.Floor(ventMaxDefault / 2.0)) + 1).ToString()
                Case "MagOD"
                    ParamMinLabel.Text = "MGOD min (mm)"
                    ParamMaxLabel.Text = "MGOD max (mm)"
                    Dim currentMGOD As Double = Owner.GetNumericValue(SweepState, "MGOD")
                    ' Starts at the current MGOD and ends at double it, so MGOD = 100 gives
                    ' 100.0 to 200.0; with no MGOD the range is 80.0 to 200.0.
                    ParamMinBox.Text = If(currentMGOD > 0, currentMGOD.ToString("F1"), "80.0")
                    ParamMaxBox.Text = If(currentMGOD > 0, (currentMGOD * 2.0).ToString("F1"), "200.0")
                    ParamStepBox.Text = "8"
                Case "PlateOD"
                    ParamMinLabel.Text = "PlateOD min (mm)"
                    ParamMaxLabel.Text = "PlateOD max (mm)"
                    Dim cMGOD As Double = Owner.GetNumericValue(SweepState, "MGOD")
                    Dim cFPTH As Double = Owner.GetNumericValue(SweepState, "FPTH")
                    ' The range runs from MGOD minus twice FPTH to MGOD plus FPTH, so MGOD =
                    ' 120 and FPTH = 8 give 104.0 to 128.0; if either value is missing, the
                    ' fixed 96.0 to 128.0 is used.
                    ParamMinBox.Text = If(cMGOD > 0 AndAlso cFPTH > 0, (cMGOD - 2.0 * cFPTH).ToString("F1"), "96.0")
                    ParamMaxBox.Text = If(cMGOD > 0 AndAlso cFPTH > 0, (cMGOD + cFPTH).ToString("F1"), "128.0")
                    ParamStepBox.Text = "8"
                Case "MGTH"
                    ParamMinLabel.Text = "MGTH min (mm)"
                    ParamMaxLabel.Text = "MGTH max (mm)"
                    ParamMinBox.Text = "14"
                    ParamMaxBox.Text = "30"
                    ParamStepBox.Text = "6"
                Case "BPTH"
                    ParamMinLabel.Text = "BPTH min (mm)"
                    ParamMaxLabel.Text = "BPTH max (mm)"
                    ParamMinBox.Text = "3"
                    ParamMaxBox.Text = "20"
                    ParamStepBox.Text = "9"
            End Select
        End Sub

        ''' <summary>
        ''' The two buttons always get opposite styles, so exactly one shows amber with white
        ''' text.
        ''' </summary>
        Friend Sub UpdateModeButtons(isStd As Boolean)
            StandardModeButton.Background = If(isStd, New SolidColorBrush(Owner.SweepAmber), New SolidColorBrush(Color.FromRgb(&HF1, &HF5, &HF9)))
            StandardModeButton.Foreground = If(isStd, Brushes.White, New SolidColorBrush(Color.FromRgb(&H47, &H55, &H69)))
            AlternateModeButton.Background = If(isStd, New SolidColorBrush(Color.FromRgb(&HF1, &HF5, &HF9)), New SolidColorBrush(Owner.SweepAmber))
            AlternateModeButton.Foreground = If(isStd, New SolidColorBrush(Color.FromRgb(&H47, &H55, &H69)), Brushes.White)
        End Sub

        ''' <summary>
        ''' Both select handlers only report the choice through ModeSelected; any restyling
        ''' depends on what that delegate does.
        ''' </summary>
        Friend Sub SelectStandardMode(sender As Object, e As RoutedEventArgs)
            ModeSelected.Invoke(True)
        End Sub

        Friend Sub SelectAlternateMode(sender As Object, e As RoutedEventArgs)
            ModeSelected.Invoke(False)
        End Sub

        Friend Sub IterativeModeChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim cb = TryCast(sender, ComboBox)
            ' Ignores a missing sender, a cleared selection and items without a Tag, so
            ' IterativeMode keeps its previous value in those cases.
            If cb Is Nothing OrElse cb.SelectedItem Is Nothing Then Return
            Dim selectedItem = TryCast(cb.SelectedItem, ComboBoxItem)
            If selectedItem Is Nothing OrElse selectedItem.Tag Is Nothing Then Return
            ' The Tag must hold an IterativeMuMode value; any other Tag type makes CType
            ' throw.
            SweepState.IterativeMode = CType(selectedItem.Tag, MotorCalculatorBH.IterativeMuMode)
        End Sub

        Friend Async Sub OnRunSweepClicked(sender As Object, e As RoutedEventArgs)
            Await Owner.RunSweepAsync(SweepState)
        End Sub

        Friend Sub CancelSweepClick(sender As Object, e As RoutedEventArgs)
            ' The null-conditional makes a click with no active source harmless, yet the
            ' button is still disabled and the text still says Cancelling.
            SweepState.SweepCancelSource?.Cancel()
            CancelButton.IsEnabled = False
            CancelStatusText.Text = "Cancelling…"
        End Sub

        Friend Sub ClearSweepResults(sender As Object, e As RoutedEventArgs)
            ' The results panel may be Nothing, but SweepResults is cleared directly, so it
            ' must already exist.
            SweepState.SweepResultsStack?.Children.Clear()
            SweepState.SweepResults.Clear()
            ResultsProgressBar.Value = 0
            CancelStatusText.Text = "Ready"
        End Sub
    End Class
End Class
