Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports FenneLio.Data
Imports ZenbeDor.Physics
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits Window

    Partial Friend NotInheritable Class CrossSectionContext
        ''' <summary>
        ''' Canvas x in pixels where radius zero sits; ToCanvasX adds r times PixelsPerMm to it.
        ''' </summary>
        Public OriginX As Double
        ''' <summary>
        ''' One scale serves both axes and the sizes in DrawCell, so a cell keeps its true
        ''' radial-to-axial aspect ratio on screen.
        ''' </summary>
        Public PixelsPerMm As Double
        ''' <summary>
        ''' Canvas y in pixels of axial position zero; ToCanvasY subtracts from it because canvas y
        ''' grows downward while the axial coordinate grows upward.
        ''' </summary>
        Public OriginY As Double
        ''' <summary>
        ''' TemperatureMin and TemperatureMax bound the colour ramp in TemperatureToColor;
        ''' temperatures outside them are clamped to the end colours.
        ''' </summary>
        Public TemperatureMin As Double
        Public TemperatureMax As Double
        ''' <summary>
        ''' When Nothing, ColorFor returns the caller's default colour and FormatTemperatureLabel
        ''' returns an empty string, so only the geometry is shown.
        ''' </summary>
        Public Results As ThermalResults
        ''' <summary>
        ''' ColorFor calls this delegate, not TemperatureToColor directly, so whatever is assigned
        ''' here decides the cell colours.
        ''' </summary>
        Public TemperatureColor As TimeFunc(Of Double, Color)
        ''' <summary>
        ''' Outline thickness given to every rectangle DrawCell adds.
        ''' </summary>
        Public StrokeWidth As Double
        ''' <summary>
        ''' DrawCell places cells through RadiusToX and AxialToY but sizes them with PixelsPerMm, so
        ''' these delegates must use the same scale for outlines to line up.
        ''' </summary>
        Public RadiusToX As RadiusFunc(Of Double, Double)
        Public AxialToY As AmountFunc(Of Double, Double)
        ''' <summary>
        ''' Every shape and label made by this class is appended here; none of these methods remove
        ''' children.
        ''' </summary>
        Public PlotCanvas As Canvas
        ''' <summary>
        ''' PlaceLabelCentered reads DesiredSize straight after this delegate returns, so the block
        ''' it returns must already be measured, as CreateLabel's is.
        ''' </summary>
        Public LabelFactory As TextSizeFunc(Of String, Double, TextBlock)
        ''' <summary>
        ''' Needed by ReadPositiveNumber for GetNumericValue.
        ''' </summary>
        Public Owner As MainWindow
        Public Tab As DesignTabData

        ''' <summary>
        ''' Copies every field from other except Owner, which must be assigned before
        ''' ReadPositiveNumber is used; references such as Results and PlotCanvas are shared, and a
        ''' Nothing argument leaves all fields at their defaults.
        ''' </summary>
        Public Sub New(other As CrossSectionContext)
            If other IsNot Nothing Then
                Tab = other.Tab
                OriginX = other.OriginX
                PixelsPerMm = other.PixelsPerMm
                OriginY = other.OriginY
                TemperatureMin = other.TemperatureMin
                TemperatureMax = other.TemperatureMax
                Results = other.Results
                TemperatureColor = other.TemperatureColor
                StrokeWidth = other.StrokeWidth
                RadiusToX = other.RadiusToX
                AxialToY = other.AxialToY
                PlotCanvas = other.PlotCanvas
                LabelFactory = other.LabelFactory
            End If
        End Sub

        ''' <summary>
        ''' Any value not greater than zero fails the test, NaN included, so 0 or -3 give def while
        ''' 2.5 gives 2.5.
        ''' </summary>
        Friend Function ReadPositiveNumber(key As String, def As Double) As Double
            Dim value As Double = Owner.GetNumericValue(Tab, key)
            If Not (value > 0) Then Return def
            Return value
        End Function

        ''' <summary>
        ''' Reads the TextBox named "Th_" plus k; def is returned when the control is absent, is not
        ''' a TextBox, fails to parse in the current culture, or parses to zero or less. For example
        ''' " 40 " trims and gives 40, while "-5" gives def.
        ''' </summary>
        Friend Function ReadThermalInput(k As String, def As Double) As Double
            Dim result As Double
            Dim name As String = "Th_" & k
            If Not Tab.Controls.ContainsKey(name) Then
                result = def
            Else
                Dim tb As TextBox = TryCast(Tab.Controls(name), TextBox)
                If tb Is Nothing Then
                    result = def
                Else
                    Dim d As Double
                    result = If(Double.TryParse(tb.Text.Trim(), d) AndAlso d > 0, d, def)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' With OriginX 50 and PixelsPerMm 4, r = 10 mm gives x = 90.
        ''' </summary>
        Friend Function ToCanvasX(r As Double) As Double
            Return OriginX + r * PixelsPerMm
        End Function

        ''' <summary>
        ''' With OriginY 400 and PixelsPerMm 4, a = 10 mm gives y = 360, so larger axial values
        ''' appear higher on screen.
        ''' </summary>
        Friend Function ToCanvasY(a As Double) As Double
            Return OriginY - a * PixelsPerMm
        End Function

        ''' <summary>
        ''' Four equal segments of the normalised fraction run blue, cyan, green, yellow, red. With
        ''' min 20 and max 120, t = 45 gives frac 0.25, which falls in the second segment with s = 0
        ''' and yields cyan; t = 95 gives frac 0.75 and yields yellow.
        ''' </summary>
        Friend Function TemperatureToColor(t As Double) As Color
            ' Clamping to 0..1 keeps every colour channel inside the Byte range for any t.
            Dim frac As Double = If(TemperatureMax <> TemperatureMin, Math.Max(0, Math.Min(1, (t - TemperatureMin) / (TemperatureMax - TemperatureMin))), 0)
            Dim red, green, blue As Byte
            If frac < 0.25 Then
                Dim s As Double = frac / 0.25
                red = 0
                ' Green rises from 0 to 255 while blue stays full, moving from blue to cyan.
                green = CByte(s * 255)
                blue = 255
            ElseIf frac < 0.5 Then
                Dim s As Double = (frac - 0.25) / 0.25
                red = 0
                green = 255
                ' Blue falls from 255 to 0 across 0.25 to 0.5, moving from cyan to green.
                blue = CByte((1 - s) * 255)
            ElseIf frac < 0.75 Then
                ' Red rises across 0.5 to 0.75 with green held full, moving from green to yellow.
                red = CByte((frac - 0.5) / 0.25 * 255)
                green = 255
                blue = 0
            Else
                ' Green falls over the last quarter, so frac 1 gives pure red.
                Dim s As Double = (frac - 0.75) / 0.25
                red = 255
                green = CByte((1 - s) * 255)
                blue = 0
            End If
            Return Color.FromRgb(red, green, blue)
        End Function

        ''' <summary>
        ''' Returns dc when there are no results, even if TemperatureColor is set.
        ''' </summary>
        Friend Function ColorFor(t As Double, dc As Color) As Color
            Return If(Results IsNot Nothing, TemperatureColor.Invoke(t), dc)
        End Function

        ''' <summary>
        ''' A cell spans innerR to outerR and bottomMm to topMm. Cells under half a pixel in either
        ''' direction, or inverted ones, are skipped: innerR 10 and outerR 10.1 at 4 px/mm give w =
        ''' 0.4, so nothing is drawn.
        ''' </summary>
        Friend Sub DrawCell(innerR As Double, outerR As Double, bottomMm As Double, topMm As Double, fill As Color, strokeCol As Color)
            Dim w As Double = (outerR - innerR) * PixelsPerMm
            Dim h As Double = (topMm - bottomMm) * PixelsPerMm
            If w < 0.5 OrElse h < 0.5 Then Return
            Dim rect As New Rectangle With {
                .Width = w,
                .Height = h,
                .Fill = New SolidColorBrush(fill),
                .Stroke = New SolidColorBrush(strokeCol),
                .StrokeThickness = StrokeWidth
            }
            Canvas.SetLeft(rect, RadiusToX.Invoke(innerR))
            ' The top edge uses topMm because the higher axial value maps to the smaller canvas y.
            Canvas.SetTop(rect, AxialToY.Invoke(topMm))
            PlotCanvas.Children.Add(rect)
        End Sub

        Friend Function FormatTemperatureLabel(t As Double) As String
            ' The two leading spaces separate the reading from text before it; "F1" rounds to one
            ' decimal in the current culture, so 85.26 shows as 85.3°C where the decimal separator
            ' is a point.
            Return If(Results IsNot Nothing, "  " & t.ToString("F1") & "°C", "")
        End Function

        Friend Function CreateLabel(text As String, fs As Double) As TextBlock
            ' The white background at alpha 210 keeps text readable over coloured cells.
            Dim tb As New TextBlock With {
                .Text = text,
                .FontSize = fs,
                .Foreground = Brushes.Black,
                .Background = New SolidColorBrush(Color.FromArgb(210, 255, 255, 255))
            }
            ' Measuring with unbounded space fills DesiredSize before the block is added, which
            ' PlaceLabelCentered relies on for positioning.
            tb.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            PlotCanvas.Children.Add(tb)
            Return tb
        End Function

        ''' <summary>
        ''' Centres a 10-point label on a pixel point: a 40 by 14 label at (200, 100) gets left 180
        ''' and top 93.
        ''' </summary>
        Friend Sub PlaceLabelCentered(text As String, cxPx As Double, cyPx As Double)
            Dim tb As TextBlock = LabelFactory.Invoke(text, 10)
            Canvas.SetLeft(tb, cxPx - tb.DesiredSize.Width / 2)
            Canvas.SetTop(tb, cyPx - tb.DesiredSize.Height / 2)
        End Sub

        ''' <summary>
        ''' Coordinates are canvas pixels, not millimetres, so callers convert with ToCanvasX and
        ''' ToCanvasY first.
        ''' </summary>
        Friend Sub DrawGridLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            Dim children As UIElementCollection = PlotCanvas.Children
            Dim ln As New Line With {
                .X1 = x1,
                .Y1 = y1,
                .X2 = x2,
                .Y2 = y2,
                .Stroke = Brushes.DimGray,
                .StrokeThickness = 0.7
            }
            children.Add(ln)
        End Sub
    End Class

    Partial Friend NotInheritable Class ThermalInputReader
        ''' <summary>
        ''' Needed by ReadPositiveNumber for GetNumericValue.
        ''' </summary>
        Public Owner As MainWindow
        Public Tab As DesignTabData

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unlike ReadThermalInput, zero and negative numbers are kept; only a missing control, a
        ''' non-TextBox or unparseable text falls back to def, so "-5" gives -5.
        ''' </summary>
        Friend Function ReadDoubleInput(key As String, def As Double) As Double
            Dim result As Double
            Dim name As String = "Th_" & key
            If Not Tab.Controls.ContainsKey(name) Then
                result = def
            Else
                Dim tb As TextBox = TryCast(Tab.Controls(name), TextBox)
                If tb Is Nothing Then
                    result = def
                Else
                    Dim d As Double
                    result = If(Double.TryParse(tb.Text.Trim(), d), d, def)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns the trimmed text, or an empty string when the control is missing or is not a
        ''' TextBox, so callers cannot tell an empty field from an absent one.
        ''' </summary>
        Friend Function ReadTextInput(key As String) As String
            Dim result As String
            Dim name As String = "Th_" & key
            If Not Tab.Controls.ContainsKey(name) Then
                result = ""
            Else
                Dim tb As TextBox = TryCast(Tab.Controls(name), TextBox)
                result = If(tb IsNot Nothing, tb.Text.Trim(), "")
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same rule as in CrossSectionContext: anything not greater than zero, NaN included,
        ''' returns def.
        ''' </summary>
        Friend Function ReadPositiveNumber(key As String, def As Double) As Double
            Dim value As Double = Owner.GetNumericValue(Tab, key)
            If Not (value > 0) Then Return def
            Return value
        End Function

        ''' <summary>
        ''' Writes to the TextBlock named "ThR_" plus key; an unknown key or another control type is
        ''' ignored silently.
        ''' </summary>
        Friend Sub SetResultLabel(key As String, text As String)
            Dim name As String = "ThR_" & key
            If Tab.Controls.ContainsKey(name) Then
                Dim tb As TextBlock = TryCast(Tab.Controls(name), TextBlock)
                If tb IsNot Nothing Then
                    tb.Text = text
                End If
            End If
        End Sub
    End Class

    '── Le Sweep / LeFEMM handlers ──────────────
    Partial Friend NotInheritable Class SweepEventHandlers
        ''' <summary>
        ''' Every handler forwards to a method on Owner, passing Tab.
        ''' </summary>
        Public Owner As MainWindow
        Public StartButtonHandler As RoutedEventHandler
        Public CancelButtonHandler As RoutedEventHandler
        Public BudgetTextHandler As TextChangedEventHandler
        Public Tab As DesignTabData

        ''' <summary>
        ''' Only Tab is copied from other; Owner and the three handler fields keep their defaults
        ''' and must be set separately.
        ''' </summary>
        Public Sub New(other As SweepEventHandlers)
            If other IsNot Nothing Then
                Tab = other.Tab
            End If
        End Sub

        ''' <summary>
        ''' All the time-budget handlers ignore their arguments and make the same call, so each can
        ''' be attached to any input whose change should refresh the estimate.
        ''' </summary>
        Friend Sub OnTimeBudgetInputChanged(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetToggled(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetTextChanged(s As Object, e As TextChangedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetCommitted(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetReset(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetApplied(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetRefreshed(s As Object, e As RoutedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        Friend Sub OnTimeBudgetEdited(s As Object, e As TextChangedEventArgs)
            Owner.UpdateLeSweepTimeBudget(Tab)
        End Sub

        ''' <summary>
        ''' Being an Async Sub, it returns to the dispatcher at the Await and keeps the window
        ''' responsive; an exception from the sweep is raised on the UI context, not to the caller.
        ''' </summary>
        Friend Async Sub OnFemmSweepClicked(s As Object, e As RoutedEventArgs)
            Await Owner.RunLeFemmSweepAsync(Tab)
        End Sub

        ''' <summary>
        ''' The null-conditional call skips Cancel when no source exists, yet the button is still
        ''' disabled and the status still changed; nothing here re-enables the button.
        ''' </summary>
        Friend Sub OnCancelSweepClicked(s As Object, e As RoutedEventArgs)
            ' Trip the cancellation token.
            Tab.LeSweepCancelSource?.Cancel()
            Tab.LeSweepCancelButton.IsEnabled = False
            Tab.LeSweepStatusLabel.Text = "Cancelling…"
        End Sub

        Friend Sub OnClearResultsClicked(s As Object, e As RoutedEventArgs)
            Owner.ClearLeSweepResults(Tab)
        End Sub

        Friend Sub OnExportCsvClicked(s As Object, e As RoutedEventArgs)
            Owner.ExportLeSweepCsv(Tab)
        End Sub

        Friend Async Sub OnAcAtX0TestClicked(s As Object, e As RoutedEventArgs)
            Await Owner.RunLeAcAtX0TestAsync(Tab)
        End Sub

        Friend Async Sub OnFreqSweepClicked(s As Object, e As RoutedEventArgs)
            Await Owner.RunLeFreqSweepAsync(Tab)
        End Sub

        ''' <summary>
        ''' Called without Await, so this handler finishes only when RunAnalyticalLeFreq returns.
        ''' </summary>
        Friend Sub OnAnalyticalFreqClicked(s As Object, e As RoutedEventArgs)
            Owner.RunAnalyticalLeFreq(Tab)
        End Sub

        Friend Sub OnLoadFemmCsvClicked(s As Object, e As RoutedEventArgs)
            Owner.LoadFemmFreqCsv(Tab)
        End Sub

        Friend Sub OnShowFreqPlotClicked(s As Object, e As RoutedEventArgs)
            Owner.ShowLeFreqPlotWindow(Tab)
        End Sub

        Friend Async Sub OnMatrixFreqSweepClicked(s As Object, e As RoutedEventArgs)
            Await Owner.RunLeMatrixFreqSweepAsync(Tab)
        End Sub

        Friend Sub OnBatchBhAnalysisClicked(s As Object, e As RoutedEventArgs)
            ' Called without Await, unlike the FEMM sweep handlers above.
            Owner.RunBatchBhAnalysis(Tab)
        End Sub
    End Class

    Partial Friend NotInheritable Class ClickHandlers
        ''' <summary>
        ''' The single feedback line for all three handlers, including the text of any failure.
        ''' </summary>
        Public StatusLabel As TextBlock
        Public MaterialCombo As ComboBox
        Public CircuitCombo As ComboBox
        Public ShowDetailsCheck As CheckBox
        Public GeometryCheckButton As Button
        Public CancelButton As Button
        Public ExportCsvButton As Button
        Public RunButton As Button
        Public ClearButton As Button
        Public BrowseButton As Button
        ''' <summary>
        ''' Each entry is written as a line starting with "# " ahead of the CSV header.
        ''' </summary>
        Public CommentLines As List(Of String)
        ''' <summary>
        ''' Exported in list order, one CSV line per row.
        ''' </summary>
        Public ResultRows As List(Of LxFIRow)
        Public ResultGrid As DataGrid
        Public StartFreqBox As TextBox
        Public StopFreqBox As TextBox
        Public StepBox As TextBox
        Public UnitCombo As ComboBox
        Public AutoRangeCheck As CheckBox
        Public CoilTurnsBox As TextBox
        Public WireDiameterBox As TextBox
        Public LengthBox As TextBox
        Public WidthBox As TextBox
        Public HeightBox As TextBox
        Public GapBox As TextBox
        Public OffsetBox As TextBox
        Public UseSymmetryCheck As CheckBox
        Public ShowMeshCheck As CheckBox
        Public MaterialMuBox As TextBox
        Public SaveResultsCheck As CheckBox
        Public Owner As MainWindow
        Public DesignData As DesignTabData

        ''' <summary>
        ''' Copies everything except Owner, which OnGeometryCheckClicked needs; CommentLines and
        ''' ResultRows are shared with other, so additions through either copy are seen by both.
        ''' </summary>
        Public Sub New(other As ClickHandlers)
            If other IsNot Nothing Then
                StatusLabel = other.StatusLabel
                DesignData = other.DesignData
                MaterialCombo = other.MaterialCombo
                CircuitCombo = other.CircuitCombo
                ShowDetailsCheck = other.ShowDetailsCheck
                GeometryCheckButton = other.GeometryCheckButton
                CancelButton = other.CancelButton
                ExportCsvButton = other.ExportCsvButton
                RunButton = other.RunButton
                ClearButton = other.ClearButton
                BrowseButton = other.BrowseButton
                CommentLines = other.CommentLines
                ResultRows = other.ResultRows
                ResultGrid = other.ResultGrid
                StartFreqBox = other.StartFreqBox
                StopFreqBox = other.StopFreqBox
                StepBox = other.StepBox
                UnitCombo = other.UnitCombo
                AutoRangeCheck = other.AutoRangeCheck
                CoilTurnsBox = other.CoilTurnsBox
                WireDiameterBox = other.WireDiameterBox
                LengthBox = other.LengthBox
                WidthBox = other.WidthBox
                HeightBox = other.HeightBox
                GapBox = other.GapBox
                OffsetBox = other.OffsetBox
                UseSymmetryCheck = other.UseSymmetryCheck
                ShowMeshCheck = other.ShowMeshCheck
                MaterialMuBox = other.MaterialMuBox
                SaveResultsCheck = other.SaveResultsCheck
            End If
        End Sub

        Friend Sub OnGeometryCheckClicked(s As Object, e As RoutedEventArgs)
            Try
                StatusLabel.Text = "Opening FEMM for geometry check…"
                Dim win As MainWindow = Owner
                Dim ds As DesignTabData = DesignData
                ' With no selection the defaults "1006 Steel" and "C1" are passed.
                Dim coreMat As String = If(MaterialCombo.SelectedItem?.ToString(), "1006 Steel")
                Dim coilMatD As String = If(CircuitCombo.SelectedItem?.ToString(), "C1")
                Dim err As String = win.LaunchLxFIGeometryCheck(ds, coreMat, coilMatD, CBool(ShowDetailsCheck.IsChecked))
                ' An empty or Nothing return means the launch succeeded; any other string is the
                ' message shown.
                StatusLabel.Text = If(String.IsNullOrEmpty(err), "FEMM opened — inspect, then close FEMM.", err)
            Catch ex As Exception
                StatusLabel.Text = $"Geometry check failed: {ex.Message}"
            End Try
        End Sub

        Friend Sub OnCancelGeometryCheckClicked(s As Object, e As RoutedEventArgs)
            StatusLabel.Text = "Cancelling — killing FEMM…"
            ' Only the status text and this call happen here; whatever runs the sweep sees the
            ' cancellation through FemmInterface.
            FemmInterface.CancelLxFISweep()
        End Sub

        Friend Sub OnExportResultsClicked(s As Object, e As RoutedEventArgs)
            Try
                Dim outDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                If Not Directory.Exists(outDir) Then Directory.CreateDirectory(outDir)
                ' The name has one-second resolution, so two exports within the same second share
                ' a path and the later write replaces the earlier file.
                Dim fname = $"LxFI_Result_{DateTime.Now:yyyyMMdd_HHmmss}.csv"
                Dim fullPath = System.IO.Path.Combine(outDir, fname)

                Dim sb As New StringBuilder
                For Each line In CommentLines
                    sb.AppendLine("# " & line)
                Next
                ' Comments come first, then this header, then one line per row in the same column
                ' order.
                sb.AppendLine("x_mm,f_Hz,i_A,L_mH,R_ohm")
                For Each row In ResultRows
                    ' InvariantCulture keeps the decimal point a period in any locale, so commas
                    ' only separate fields; a row of 12.5, 50, 2, 3.75 and 0.4 writes
                    ' 12.5,50,2,3.75,0.4.
                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", row.X_mm, row.F_Hz, row.I_A, row.L_mH, row.R_ohm))
                Next
                File.WriteAllText(fullPath, sb.ToString())

                StatusLabel.Text = $"Exported: {fullPath}"
            Catch ex As Exception
                ' Any failure in creating the directory or writing the file ends here as a status
                ' message instead of propagating.
                StatusLabel.Text = $"Export failed: {ex.Message}"
            End Try
        End Sub
    End Class

End Class
