Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Calculations.FEMM.FemmLuaBuilder_CYoke
Imports FenneLio.Data.Repositories

''' <summary>
''' Sweep campaign window for the <c>Le(x,f)</c> pipeline.  Users enable/disable each
''' driver row and supply its (From, To, Step) range.  On Run, the window constructs a
''' <see cref="CYokeFemmSweepEngine.ParameterRange"/> for every enabled driver and
''' calls <see cref="CYokeLeXFSweepEngine.RunSweep"/> with the full Cartesian matrix.
''' </summary>
Public Class CYokeLeXFCampaignWindow
    Inherits Window

    ''' <summary>
    ''' Geometry and coil values are stored unchanged at construction and copied into the sweep
    ''' config on every run, so each run of this window starts from the same base design.
    ''' </summary>
    Private ReadOnly _baseInput As CYokeGeometryInput
    Private ReadOnly _coilInR As Double
    Private ReadOnly _coilOutR As Double
    ''' <summary>
    ''' Holds half of the winding height, so the WindingHeight row's base value is this field
    ''' doubled.
    ''' </summary>
    Private ReadOnly _coilHalf As Double
    Private ReadOnly _turns As Double
    Private ReadOnly _steelName As String
    Private ReadOnly _magnetName As String
    Private ReadOnly _temperature As Double
    Private ReadOnly _repo As MaterialBHRepository

    ''' The five sweepable drivers.
    Private Shared ReadOnly ParamNames As String() = {"TopDiskTH", "MagnetHeight", "FloorTH", "WallTH", "WindingHeight"}
    ''' Enable the three defaults (top disk, magnet, winding); floor/wall off to start,
    ''' user can toggle in.
    Private Shared ReadOnly DefaultOn As String() = {"TopDiskTH", "MagnetHeight", "WindingHeight"}

    ''' <summary>
    ''' These four arrays run parallel to ParamNames: index i in each holds the check box and
    ''' From/To/Step boxes for driver ParamNames(i), and both UpdateEstimate and BuildRanges walk
    ''' them by that shared index.
    ''' </summary>
    Private chk(ParamNames.Length - 1) As CheckBox
    Private txtFrom(ParamNames.Length - 1) As TextBox
    Private txtTo(ParamNames.Length - 1) As TextBox
    Private txtStep(ParamNames.Length - 1) As TextBox

    Private txtFreqs As TextBox
    Private txtXPoints As TextBox
    Private txtXDown As TextBox
    Private txtXUp As TextBox

    Private lblEstimate As TextBlock
    Private lblProg As TextBlock
    Private btnRun As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Set from the UI thread by OnCancel and read by the cancel delegate given to the background
    ''' sweep, which returns whatever value the flag holds at the moment it is called.
    ''' </summary>
    Private _cancelRequested As Boolean

    Public Sub New(baseInput As CYokeGeometryInput,
                   coilInR As Double,
                   coilOutR As Double,
                   coilHalf As Double,
                   turns As Double,
                   steelName As String,
                   magnetName As String,
                   temperature As Double,
                   repo As MaterialBHRepository)
        _baseInput = baseInput
        _coilInR = coilInR
        _coilOutR = coilOutR
        _coilHalf = coilHalf
        _turns = turns
        _steelName = steelName
        _magnetName = magnetName
        _temperature = temperature
        _repo = repo
        ' Builds the whole control tree in code, and BuildUi ends with a first UpdateEstimate so
        ' the estimate label is filled before the window is shown.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Title = "CYoke Le(x,f) Campaign (matrix)"
        Width = 560 : Height = 520
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize

        Dim panel As New StackPanel() With {.Margin = New Thickness(14)}

        ' --- header blurb ---
        panel.Children.Add(New TextBlock() With {
            .Text = "Enable drivers to sweep. Engine runs the full matrix (Cartesian product).",
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 4)})
        panel.Children.Add(New TextBlock() With {
            .Text = "Radial gap (CupID/TopDiskOD) and VCID/VCOD stay fixed; turns scale by N² in the model.",
            .Foreground = Brushes.Gray,
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 10)})

        ' --- header row (columns) ---
        Dim hdr As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 2)}
        ' An empty 130-wide cell matches the check box column width, and each 70-wide header
        ' matches a 64-wide text box plus its 6 right margin, so the headers line up above the
        ' input columns.
        hdr.Children.Add(New TextBlock() With {.Text = "", .Width = 130})
        hdr.Children.Add(New TextBlock() With {.Text = "From", .Width = 70, .FontWeight = FontWeights.SemiBold})
        hdr.Children.Add(New TextBlock() With {.Text = "To", .Width = 70, .FontWeight = FontWeights.SemiBold})
        hdr.Children.Add(New TextBlock() With {.Text = "Step", .Width = 70, .FontWeight = FontWeights.SemiBold})
        panel.Children.Add(hdr)

        ' --- one row per driver: [check] [name] [from] [to] [step] ---
        For i As Integer = 0 To ParamNames.Length - 1
            Dim rowName = ParamNames(i)
            Dim row As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 4)}

            ' IsChecked is set in the initializer before the handlers are attached, so setting the
            ' defaults does not raise OnAnyChange.
            chk(i) = New CheckBox With {
                .Content = rowName,
                .Width = 130,
                .VerticalAlignment = VerticalAlignment.Center,
                .IsChecked = DefaultOn.Contains(rowName)
            }
            AddHandler chk(i).Checked, AddressOf OnAnyChange
            AddHandler chk(i).Unchecked, AddressOf OnAnyChange

            ' Default range: base ± 2 mm with step 2 (so 3 values, keeps run short).
            Dim baseV = BaseValueOf(rowName)
            ' Example: a base of 5 gives From 3, To 7, Step 2, which is 3 values; a base of 1.5
            ' clamps From to 0.5 with To 3.5, so (3.5 - 0.5) / 2 = 1.5 floors to 1, giving 2
            ' values. An unknown name has base 0 and ends as 0.5 to 2.
            Dim lo = baseV - 2
            If lo < 0.5 Then lo = 0.5

            txtFrom(i) = New TextBox() With {.Width = 64, .Margin = New Thickness(0, 0, 6, 0),
                                             .Text = lo.ToString("G6", CultureInfo.InvariantCulture)}
            txtTo(i) = New TextBox() With {.Width = 64, .Margin = New Thickness(0, 0, 6, 0),
                                           .Text = (baseV + 2).ToString("G6", CultureInfo.InvariantCulture)}
            txtStep(i) = New TextBox() With {.Width = 64, .Text = "2"}

            ' Text edits only refresh the estimate on LostFocus, not on every keystroke, so the
            ' estimate can lag until focus leaves the box or Recalc is pressed.
            For Each t In {txtFrom(i), txtTo(i), txtStep(i)}
                AddHandler t.LostFocus, AddressOf OnAnyChange
            Next

            row.Children.Add(chk(i))
            row.Children.Add(txtFrom(i))
            row.Children.Add(txtTo(i))
            row.Children.Add(txtStep(i))
            panel.Children.Add(row)
        Next

        ' --- frequencies + grid ---
        txtFreqs = New TextBox With {.Text = "20,100,500,1000,5000,10000", .Width = 300,
                                     .Margin = New Thickness(0, 8, 0, 0)}
        AddHandler txtFreqs.LostFocus, AddressOf OnAnyChange
        panel.Children.Add(LabelledRow("Freqs (Hz):", txtFreqs))

        txtXPoints = New TextBox With {.Text = "9", .Width = 60}
        txtXDown = New TextBox With {.Text = "3", .Width = 60}
        txtXUp = New TextBox With {.Text = "10", .Width = 60}
        ' Only x-points feeds the estimate, so x-down and x-up have no change handler; they are
        ' read only when Run is pressed.
        AddHandler txtXPoints.LostFocus, AddressOf OnAnyChange
        Dim gridRow As New StackPanel With {.Orientation = Orientation.Horizontal}
        gridRow.Children.Add(New TextBlock With {.Text = "x-points", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 4, 0)})
        gridRow.Children.Add(txtXPoints)
        gridRow.Children.Add(New TextBlock With {.Text = "  x-down (mm, clamped)", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 4, 0)})
        gridRow.Children.Add(txtXDown)
        gridRow.Children.Add(New TextBlock With {.Text = "  x-up (mm, clamped)", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 4, 0)})
        gridRow.Children.Add(txtXUp)
        panel.Children.Add(LabelledRow("Grid:", gridRow))

        ' --- estimate + progress ---
        lblEstimate = New TextBlock With {.Text = "", .Margin = New Thickness(0, 10, 0, 4), .FontWeight = FontWeights.SemiBold}
        panel.Children.Add(lblEstimate)
        lblProg = New TextBlock With {.Text = "", .Margin = New Thickness(0, 2, 0, 6),
                                      .TextWrapping = TextWrapping.Wrap,
                                      .MinHeight = 34}
        panel.Children.Add(lblProg)

        ' --- buttons ---
        btnRun = New Button With {.Content = "Run Matrix", .Width = 120, .Height = 28,
                                  .Margin = New Thickness(0, 0, 8, 0),
                                  .Background = New SolidColorBrush(Color.FromRgb(12, 74, 110)), ' Tailwind sky-900
                                  .Foreground = Brushes.White, .BorderThickness = New Thickness(0)}
        AddHandler btnRun.Click, AddressOf OnRun

        btnCancel = New Button With {.Content = "Cancel", .Width = 80, .Height = 28,
                                     .Margin = New Thickness(0, 0, 8, 0),
                                     .IsEnabled = False}
        AddHandler btnCancel.Click, AddressOf OnCancel

        Dim btnRecalc As New Button With {.Content = "Recalc estimate", .Width = 120, .Height = 28, .Margin = New Thickness(0, 0, 8, 0)}
        AddHandler btnRecalc.Click, AddressOf OnAnyChange

        Dim btnClose As New Button With {.Content = "Close", .Width = 80, .Height = 28}
        AddHandler btnClose.Click, Sub(s, e) Close()

        Dim btnRow As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        btnRow.Children.Add(btnRun)
        btnRow.Children.Add(btnCancel)
        btnRow.Children.Add(btnRecalc)
        btnRow.Children.Add(btnClose)
        panel.Children.Add(btnRow)

        Content = panel
        UpdateEstimate()
    End Sub

    Private Function LabelledRow(label As String, control As UIElement) As UIElement
        ' The label is docked left at a fixed width and LastChildFill makes the supplied control
        ' take the rest of the row.
        Dim dp As New DockPanel With {.Margin = New Thickness(0, 0, 0, 6), .LastChildFill = True}
        Dim tb As New TextBlock With {.Text = label, .Width = 90, .VerticalAlignment = VerticalAlignment.Center}
        DockPanel.SetDock(tb, Dock.Left)
        dp.Children.Add(tb)
        dp.Children.Add(control)
        Return dp
    End Function

    ''' Map a parameter name to its current base-value in the loaded geometry.
    Private Function BaseValueOf(paramName As String) As Double
        Select Case paramName
            Case "TopDiskTH" : Return _baseInput.TopDiskTH
            Case "MagnetHeight" : Return _baseInput.MagnetHeight
            Case "FloorTH" : Return _baseInput.FloorTH
            Case "WallTH" : Return _baseInput.WallTH
            ' WindingHeight is not a field of the geometry input; it is derived as the full coil
            ' height from the stored half height.
            Case "WindingHeight" : Return _coilHalf * 2.0
            Case Else : Return 0.0
        End Select
    End Function

    Private Function CountValues(fromV As Double, toV As Double, stepV As Double) As Integer
        ' A zero or negative step yields one value only when From and To match within 1e-6,
        ' otherwise none. The 1e-6 added before Floor absorbs floating error: (0.3 - 0.1) / 0.1
        ' evaluates just under 2, which would floor to 1 without it; with it the result is 2 + 1 =
        ' 3 values. Example: 8 to 12 step 2 gives 2 + 1 = 3.
        If stepV <= 0 Then Return If(Math.Abs(toV - fromV) < 1.0E-6, 1, 0)
        If toV < fromV Then Return 0
        Return CInt(Math.Floor((toV - fromV) / stepV + 1.0E-6)) + 1
    End Function

    Private Function ParseFreqs(text As String) As List(Of Double)
        Dim items As New List(Of Double)
        ' Entries that fail to parse or are not positive are dropped silently, so "20,abc,-5,100"
        ' yields 20 and 100; duplicates are kept.
        If String.IsNullOrWhiteSpace(text) Then Return items
        For Each part In text.Split(","c)
            Dim v As Double
            If Double.TryParse(part.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
                items.Add(v)
            End If
        Next
        Return items
    End Function

    Private Sub OnAnyChange(sender As Object, e As RoutedEventArgs)
        UpdateEstimate()
    End Sub

    Private Sub UpdateEstimate()
        ' Makes the method a no-op until BuildUi has created the estimate label.
        If lblEstimate Is Nothing Then Exit Sub
        Dim nCases As Integer = 1
        Dim someEnabled As Boolean = False
        For i As Integer = 0 To ParamNames.Length - 1
            If chk(i).IsChecked Then
                someEnabled = True
                Dim fromV As Double, toV As Double, stepV As Double
                ' A failed TryParse leaves the value at 0, so a blank or invalid Step becomes 0
                ' and CountValues then returns 0 unless From equals To.
                Double.TryParse(txtFrom(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, fromV)
                Double.TryParse(txtTo(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, toV)
                Double.TryParse(txtStep(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, stepV)
                Dim nv = CountValues(fromV, toV, stepV)
                ' The first enabled driver with an empty range replaces the estimate with an error
                ' message and stops, so later rows are not checked.
                If nv < 1 Then
                    lblEstimate.Text = $"{ParamNames(i)}: range produces 0 values — check From/To/Step."
                    Return
                End If
                nCases *= nv
            End If
        Next
        If Not someEnabled Then
            lblEstimate.Text = "No drivers enabled."
            Exit Sub
        End If

        ' With no valid frequencies the estimate shows 0 solves; OnRun rejects that case
        ' separately.
        Dim nFreq = ParseFreqs(txtFreqs.Text).Count
        Dim nXpts As Integer
        ' The fallback of 9 is the same one OnRun uses, so the estimate and the actual run agree
        ' on the grid size.
        If Not Integer.TryParse(txtXPoints.Text.Trim(), nXpts) OrElse nXpts < 1 Then nXpts = 9

        ' Multiplying as Long keeps the solve count from overflowing Integer. Example with the
        ' defaults: 3 drivers of 3 values give 27 cases, times 9 x-points times 6 frequencies =
        ' 1458 solves, times 2.5 s = 3645 s, shown as 1.0 h.
        Dim totalSolves As Long = CLng(nCases) * CLng(nFreq) * CLng(nXpts)
        Dim estSec As Double = totalSolves * 2.5
        lblEstimate.Text = $"{nCases} cases × {nXpts} x × {nFreq} f = {totalSolves} solves  " &
                           $"≈ {estSec / 3600.0:F1} h (@2.5 s/solve)"
    End Sub

    ''' <summary>
    ''' Only checked drivers are included, in ParamNames order; unparseable text is passed through
    ''' as 0 rather than rejected here, leaving validation to the case count check in OnRun.
    ''' </summary>
    Private Function BuildRanges() As List(Of CYokeFemmSweepEngine.ParameterRange)
        Dim list As New List(Of CYokeFemmSweepEngine.ParameterRange)
        For i As Integer = 0 To ParamNames.Length - 1
            If Not chk(i).IsChecked.GetValueOrDefault() Then Continue For
            Dim fromV As Double, toV As Double, stepV As Double
            Double.TryParse(txtFrom(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, fromV)
            Double.TryParse(txtTo(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, toV)
            Double.TryParse(txtStep(i).Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, stepV)
            list.Add(New CYokeFemmSweepEngine.ParameterRange With {
                .Name = ParamNames(i), .FromValue = fromV, .ToValue = toV, .StepValue = stepV})
        Next
        Return list
    End Function

    Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
        ' Sets only the flag; the running sweep is not interrupted here, and the Run button is
        ' restored by OnRun's Finally once the engine returns.
        _cancelRequested = True
        btnCancel.IsEnabled = False
        lblProg.Text = "Cancelling after the current case finishes..."
    End Sub

    Private Async Sub OnRun(sender As Object, e As RoutedEventArgs)
        Try
            ' Validation happens in order: at least one driver, at least one positive frequency,
            ' then a nonzero case count, each showing a warning and returning before any UI state
            ' is changed.
            Dim ranges = BuildRanges()
            If ranges.Count = 0 Then
                MessageBox.Show("Enable at least one driver to sweep.", "Le(x,f) Campaign",
                                MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If
            Dim freqs = ParseFreqs(txtFreqs.Text)
            If freqs.Count = 0 Then
                MessageBox.Show("Enter at least one positive frequency.", "Le(x,f) Campaign",
                                MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            Dim xPts As Integer
            ' Invalid or nonpositive grid entries fall back to 9 points, 3 down and 10 up rather
            ' than blocking the run.
            If Not Integer.TryParse(txtXPoints.Text.Trim(), xPts) OrElse xPts < 1 Then xPts = 9
            Dim xDown As Double
            If Not Double.TryParse(txtXDown.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, xDown) OrElse xDown <= 0 Then xDown = 3.0
            Dim xUp As Double
            If Not Double.TryParse(txtXUp.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, xUp) OrElse xUp <= 0 Then xUp = 10.0

            ' The test current is fixed at 1.0 and is not exposed in the UI.
            Dim cfg As New CYokeLeXFSweepEngine.LeXFSweepConfig With {
                .BaseInput = _baseInput,
                .SteelName = _steelName,
                .MagnetName = _magnetName,
                .Temperature = _temperature,
                .CoilInR = _coilInR,
                .CoilOutR = _coilOutR,
                .CoilHalf = _coilHalf,
                .Turns = _turns,
                .XPoints = xPts,
                .XDownRequest = xDown,
                .XUpRequest = xUp,
                .TestCurrent = 1.0
            }
            cfg.FrequenciesHz.AddRange(freqs)
            cfg.ParameterRanges.AddRange(ranges)

            ' The case count is taken from the config because BuildRanges can pass zero or
            ' reversed ranges that produce no cases.
            Dim totalCases = cfg.GeometryCaseCount()
            If totalCases < 1 Then
                MessageBox.Show("Matrix produces zero cases — check ranges.", "Le(x,f) Campaign",
                                MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            ' Run is disabled for the duration so a second sweep cannot be started while this one
            ' is awaited.
            btnRun.IsEnabled = False
            btnRun.Content = "Running..."
            btnCancel.IsEnabled = True
            ' The flag is cleared before starting so a cancel left over from a previous run does
            ' not stop this one.
            _cancelRequested = False
            lblProg.Text = $"Starting {totalCases} cases..."

            ' The engine calls this from the background thread, so the label update is marshalled
            ' to the UI thread with Dispatcher.Invoke, which waits for it to finish.
            Dim progress As Action(Of Integer, Integer, String) =
                Sub(i, n, lbl)
                    Dispatcher.Invoke(Sub() lblProg.Text = $"Case {i}/{n}: {lbl}")
                End Sub

            ' Task.Run moves the sweep off the UI thread; after Await the code continues on the UI
            ' thread, so the label and message boxes below are updated from there.
            Dim res = Await System.Threading.Tasks.Task.Run(Function() CYokeLeXFSweepEngine.RunSweep(cfg, _repo, progress,
                                                                                                     Function() _cancelRequested))
            ' Cancelled is tested before Success, so a cancelled run is always reported as a
            ' cancellation with its partial counts and CSV path.
            If res.Cancelled Then
                lblProg.Text = $"Cancelled after {res.GeometryCasesAttempted} cases ({res.TotalRowsWritten} rows). Partial CSV saved — press Run Matrix to start a fresh run."
                MessageBox.Show("Campaign cancelled." & vbCrLf & vbCrLf &
                                $"Cases completed: {res.GeometryCasesSucceeded}/{res.GeometryCasesAttempted}" & vbCrLf &
                                $"Rows written: {res.TotalRowsWritten}" & vbCrLf & vbCrLf &
                                "The partial CSV is saved. Press Run Matrix to start a new run." & vbCrLf & vbCrLf &
                                res.OutputCsvPath,
                                "Le(x,f) Campaign", MessageBoxButton.OK, MessageBoxImage.Information)
            ElseIf res.Success Then
                lblProg.Text = $"Done: {res.GeometryCasesSucceeded}/{res.GeometryCasesAttempted} cases, {res.TotalRowsWritten} rows."
                MessageBox.Show("Matrix campaign complete." & vbCrLf & vbCrLf &
                                $"Cases: {res.GeometryCasesSucceeded}/{res.GeometryCasesAttempted}" & vbCrLf &
                                $"Rows: {res.TotalRowsWritten}" & vbCrLf & vbCrLf &
                                res.OutputCsvPath,
                                "Le(x,f) Campaign", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                lblProg.Text = "Failed: " & res.ErrorMessage
                MessageBox.Show("Campaign failed:" & vbCrLf & res.ErrorMessage,
                                "Le(x,f) Campaign", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Catching here keeps an exception from escaping the Async Sub event handler and
            ' reports it in both the progress label and a message box.
            lblProg.Text = "Exception: " & ex.Message
            MessageBox.Show("Exception:" & vbCrLf & ex.Message,
                            "Le(x,f) Campaign", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Finally also runs on the early validation exits, where it just restores the buttons
            ' to their idle state.
            btnRun.IsEnabled = True
            btnRun.Content = "Run Matrix"
            btnCancel.IsEnabled = False
        End Try
    End Sub

End Class
