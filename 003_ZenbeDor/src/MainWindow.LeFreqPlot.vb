Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

#Region "Le(f) AC resistance plot - L and R_L vs. frequency"

    ''' <summary>
    ''' Draw the Le(f) and R_L(f) vs. frequency plot on the dedicated LeFreqPlotCanvas.
    ''' Top panel = L_eff (mH), bottom panel = R_L (Ω, logarithmic).  Both panels share a common
    ''' logarithmic X axis (Hz).  FEMM and analytical sweeps are drawn as separate curves.
    ''' </summary>
    Private Sub DrawLeFreqPlot(designData As DesignTabData)
        ' Each call removes every child and rebuilds the whole plot, so repeated redraws never
        ' stack old curves or grid lines. With no canvas there is nothing to draw into.
        Dim Canvas As Canvas = designData.LeFreqPlotCanvas
        If Canvas Is Nothing Then Return
        Canvas.Children.Clear()

        ' Layout uses the canvas's explicit Width and Height. WPF leaves both as NaN unless they
        ' are set, and then every position below becomes NaN.
        Dim canvasWidth As Double = Canvas.Width
        Dim canvasHeight As Double = Canvas.Height

        Dim marginLeft As Double = 56.0
        Dim marginRight As Double = 18.0
        Dim marginTop As Double = 26.0
        Dim panelGap As Double = 44.0
        Dim marginBottom As Double = 30.0

        Dim PlotWidth As Double = canvasWidth - marginLeft - marginRight
        ' Two panels of equal height are stacked with a gap between them. For a 600 px canvas:
        ' (600 - 26 - 30 - 44) / 2 = 250 px each, and the R_L panel starts at 26 + 250 + 44 = 320.
        Dim PlotHeight As Double = (canvasHeight - marginTop - marginBottom - panelGap) / 2.0
        Dim PlotLeft As Double = marginLeft
        Dim PlotTop As Double = marginTop
        Dim resistanceLeft As Double = marginLeft

        Dim ResistanceTop As Double = marginTop + PlotHeight + panelGap

        Dim GridBrush As New SolidColorBrush(Color.FromRgb(31, 41, 55))
        Dim gridLineBrush As New SolidColorBrush(Color.FromRgb(229, 231, 235))
        Dim femmBrush As New SolidColorBrush(Color.FromRgb(31, 111, 235))
        Dim analyticalBrush As New SolidColorBrush(Color.FromRgb(217, 119, 6))

        ' The X range is fixed at three decades, 10 Hz to 10 kHz. Sweep data never rescales it.
        Dim MinFrequency As Double = 10.0
        Dim maxFrequency As Double = 10000.0
        Dim LogMinFrequency As Double = Math.Log10(MinFrequency)
        Dim LogMaxFrequency As Double = Math.Log10(maxFrequency)

        ' These defaults apply when there is no sweep data: 0 to 2.5 mH, and R_L from 10^-3 to
        ' 10^2 Ω. The resistance bounds are base-10 exponents.
        Dim MaxInductance As Double = 2.5
        Dim LogMinResistance As Double = -3.0
        Dim LogMaxResistance As Double = 2.0

        ' The FEMM sweep sets the axis limits. L gets 15 % headroom, rounded up to a 0.5 mH step:
        ' a 3.0 mH peak gives 3.45, then Ceiling(6.9) / 2 = 3.5. The R_L bounds are replaced
        ' outright and can shrink, each padded by a factor of 2 and rounded out to a whole decade.
        ' A 4 Ω maximum gives Ceiling(log10 8) = 1. A 0.02 Ω minimum gives Floor(log10 0.01) = -2.
        ' If no R_L value is positive, the 0.001 fallback gives Floor(log10 0.0005) = -4.
        If designData.LastFemmFreqSweep IsNot Nothing AndAlso designData.LastFemmFreqSweep.Count > 0 Then
            Dim femmMaxL As Double = designData.LastFemmFreqSweep.Max(Function(p) p.L_eff_H * 1000.0)
            Dim femmMaxRl As Double = designData.LastFemmFreqSweep.Max(Function(p) p.R_L_ohm)
            Dim femmMinRl As Double = designData.LastFemmFreqSweep.Where(Function(p) p.R_L_ohm > 0).DefaultIfEmpty(New Calculations.FEMM.FemmInterface.LeFreqSweepPoint() With {.R_L_ohm = 0.001}).Min(Function(p) p.R_L_ohm)
            If femmMaxL * 1.15 > MaxInductance Then MaxInductance = Math.Ceiling(femmMaxL * 1.15 * 2.0) / 2.0
            If femmMaxRl > 0 Then LogMaxResistance = Math.Ceiling(Math.Log10(femmMaxRl * 2.0))
            If femmMinRl > 0 Then LogMinResistance = Math.Floor(Math.Log10(femmMinRl / 2.0))
        End If
        ' The analytical sweep can only raise the L and upper R_L limits that are already set. It
        ' never lowers them and never touches the lower R_L bound.
        If designData.LastAnalyticalFreqSweep IsNot Nothing AndAlso designData.LastAnalyticalFreqSweep.Count > 0 Then
            Dim analyticalMaxL As Double = designData.LastAnalyticalFreqSweep.Max(Function(p) p.L_eff_H * 1000.0)
            Dim analyticalMaxRl As Double = designData.LastAnalyticalFreqSweep.Max(Function(p) p.R_L_ohm)
            If analyticalMaxL * 1.15 > MaxInductance Then MaxInductance = Math.Ceiling(analyticalMaxL * 1.15 * 2.0) / 2.0
            If analyticalMaxRl > 0 AndAlso Math.Log10(analyticalMaxRl * 2.0) > LogMaxResistance Then LogMaxResistance = Math.Ceiling(Math.Log10(analyticalMaxRl * 2.0))
        End If
        ' The R_L axis always spans at least three decades, widened downward. With FEMM values of
        ' 1 to 4 Ω the bounds come out as -1 and 1, so the lower bound becomes -2.
        If LogMaxResistance - LogMinResistance < 3.0 Then LogMinResistance = LogMaxResistance - 3.0

        ' Frequencies below 10 Hz are clamped to the left edge. Frequencies above 10 kHz are not
        ' clamped and land right of the box. Example: 100 Hz maps to (2 - 1) / 3, a third of the
        ' plot width.
        Dim FrequencyToX As New Func(Of Double, Double)(Function(fHz)
            Return PlotLeft + (Math.Log10(Math.Max(fHz, MinFrequency)) - LogMinFrequency) / (LogMaxFrequency - LogMinFrequency) * PlotWidth
        End Function)
        ' The L axis is linear, with 0 mH at the panel bottom and MaxInductance at its top.
        ' Negative values fall below the panel.
        Dim InductanceToY As New Func(Of Double, Double)(Function(inductanceMh)
            Return PlotTop + PlotHeight - (inductanceMh / MaxInductance) * PlotHeight
        End Function)
        ' Values at or below 10^LogMinResistance, including zero and negatives, are pinned to the
        ' panel bottom, which keeps Log10 defined. With bounds -3 and 2, 1 Ω maps to (0 + 3) / 5 =
        ' 60 % of the way up.
        Dim ResistanceToY As New Func(Of Double, Double)(Function(resistanceOhm)
            Dim logResistance As Double = Math.Log10(Math.Max(resistanceOhm, Math.Pow(10, LogMinResistance)))
            Return ResistanceTop + PlotHeight - ((logResistance - LogMinResistance) / (LogMaxResistance - LogMinResistance)) * PlotHeight
        End Function)

        ' All drawing helpers append to the same canvas, so z-order follows call order. Grid and
        ' boxes come first and the curves are drawn over them.
        Dim DrawBox As New Action(Of Double, Double, Double, Double)(
            Sub(boxLeft, boxTop, boxWidth, boxHeight)
                Dim box As New Rectangle() With {
                    .Width = boxWidth, .Height = boxHeight,
                    .Stroke = GridBrush, .StrokeThickness = 1}
                System.Windows.Controls.Canvas.SetLeft(box, boxLeft) : System.Windows.Controls.Canvas.SetTop(box, boxTop)
                Canvas.Children.Add(box)
            End Sub)
        DrawBox(PlotLeft, PlotTop, PlotWidth, PlotHeight)
        DrawBox(resistanceLeft, ResistanceTop, PlotWidth, PlotHeight)

        Dim DrawLine As New Action(Of Double, Double, Double, Double, SolidColorBrush, Double)(
            Sub(x1, y1, x2, y2, brush, thick)
                Dim line As New Line() With {
                    .X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2,
                    .Stroke = brush, .StrokeThickness = thick}
                Canvas.Children.Add(line)
            End Sub)
        Dim DrawText As New Action(Of String, Double, Double, Double, SolidColorBrush)(
            Sub(text, textX, textY, size, brush)
                Dim textBlock As New TextBlock() With {.Text = text, .FontSize = size, .Foreground = brush}
                System.Windows.Controls.Canvas.SetLeft(textBlock, textX) : System.Windows.Controls.Canvas.SetTop(textBlock, textY)
                Canvas.Children.Add(textBlock)
            End Sub)

        ' Each decade gets a full-weight line and a label in both panels. The label is shifted 12
        ' px left so it sits roughly centred under its line.
        For Each decade In {10.0, 100.0, 1000.0, 10000.0}
            Dim decadeX = FrequencyToX(decade)
            DrawLine(decadeX, PlotTop, decadeX, PlotTop + PlotHeight, gridLineBrush, 1)
            DrawLine(decadeX, ResistanceTop, decadeX, ResistanceTop + PlotHeight, gridLineBrush, 1)
            DrawText(decade.ToString("0"), decadeX - 12, PlotTop + PlotHeight + 3, 9, GridBrush)
            DrawText(decade.ToString("0"), decadeX - 12, ResistanceTop + PlotHeight + 3, 9, GridBrush)
            ' Minor lines are drawn at 2× to 9× each decade. They stop once they reach 10 kHz, so
            ' the 10 kHz decade adds none, because 20 kHz is already past the end.
            For Each multiplier In {2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0, 9.0}
                Dim minorFrequency As Double = decade * multiplier
                If minorFrequency >= maxFrequency Then Exit For
                Dim minorX = FrequencyToX(minorFrequency)
                DrawLine(minorX, PlotTop, minorX, PlotTop + PlotHeight, gridLineBrush, 0.4)
                DrawLine(minorX, ResistanceTop, minorX, ResistanceTop + PlotHeight, gridLineBrush, 0.4)
            Next
        Next
        DrawText("Frequency (Hz)", PlotLeft + PlotWidth / 2 - 36, ResistanceTop + PlotHeight + 15, 10, GridBrush)

        ' Six ticks split the L axis into fifths. With MaxInductance 3.5 they read 0.00, 0.70, ...
        ' 3.50.
        For Each inductanceStep In Enumerable.Range(0, 6)
            Dim inductanceMh = CDbl(inductanceStep) * MaxInductance / 5.0
            Dim inductanceY = InductanceToY(inductanceMh)
            DrawLine(PlotLeft, inductanceY, PlotLeft + PlotWidth, inductanceY, gridLineBrush, 1)
            DrawText((inductanceMh).ToString("0.00"), PlotLeft - 38, inductanceY - 7, 9, GridBrush)
        Next
        Dim inductanceTitle As New TextBlock() With {.Text = "L_eff (mH)", .FontSize = 10, .FontWeight = FontWeights.SemiBold, .Foreground = GridBrush}
        System.Windows.Controls.Canvas.SetLeft(inductanceTitle, PlotLeft) : System.Windows.Controls.Canvas.SetTop(inductanceTitle, PlotTop - 16) : Canvas.Children.Add(inductanceTitle)

        ' Enumerable.Range(start, count) gives one major line per integer exponent. Both bounds
        ' are whole numbers, because they come from Floor, Ceiling or integer defaults. Bounds -3
        ' to 2 give six lines.
        For Each exponent In Enumerable.Range(CInt(LogMinResistance), CInt(LogMaxResistance - LogMinResistance + 1))
            Dim resistanceY = ResistanceToY(Math.Pow(10, exponent))
            DrawLine(resistanceLeft, resistanceY, resistanceLeft + PlotWidth, resistanceY, gridLineBrush, 1)
            ' Negative exponents are formatted with that many decimals, so 10^-2 prints as "0.01".
            ' Exponents of 0 and above print as whole numbers.
            Dim resistanceLabel As String = If(exponent >= 0, (Math.Pow(10, exponent)).ToString("0"), (Math.Pow(10, exponent)).ToString("0." & New String("0"c, -exponent)))
            DrawText(resistanceLabel, resistanceLeft - 38, resistanceY - 7, 9, GridBrush)
            For Each multiplier In {2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0, 9.0}
                Dim minorResistance = Math.Pow(10, exponent) * multiplier
                ' Minor lines stop once they pass the top bound. At the top exponent even the 2×
                ' line is already outside, so none are drawn there.
                If Math.Log10(minorResistance) > LogMaxResistance Then Exit For
                Dim minorY = ResistanceToY(minorResistance)
                DrawLine(resistanceLeft, minorY, resistanceLeft + PlotWidth, minorY, gridLineBrush, 0.4)
            Next
        Next
        Dim resistanceTitle As New TextBlock() With {.Text = "R_L (Ω)", .FontSize = 10, .FontWeight = FontWeights.SemiBold, .Foreground = GridBrush}
        System.Windows.Controls.Canvas.SetLeft(resistanceTitle, resistanceLeft) : System.Windows.Controls.Canvas.SetTop(resistanceTitle, ResistanceTop - 16) : Canvas.Children.Add(resistanceTitle)

        ' The X and Y lists must be the same length, because the loop counts only the X list.
        Dim DrawPolyline As New Action(Of List(Of Double), List(Of Double), SolidColorBrush, Double)(
            Sub(pointXs, pointYs, brush, thick)
                Dim polyline As New Polyline() With {.Stroke = brush, .StrokeThickness = thick, .StrokeLineJoin = PenLineJoin.Round}
                For index = 0 To pointXs.Count - 1
                    polyline.Points.Add(New Point(pointXs(index), pointYs(index)))
                Next
                Canvas.Children.Add(polyline)
            End Sub)

        ' A curve needs at least two points. A one-point sweep still takes part in autoscaling but
        ' draws nothing. Points are sorted by frequency so the polyline runs left to right instead
        ' of zigzagging.
        If designData.LastFemmFreqSweep IsNot Nothing AndAlso designData.LastFemmFreqSweep.Count > 1 Then
            Dim sortedFemm = designData.LastFemmFreqSweep.OrderBy(Function(p) p.Frequency_Hz).ToList()
            Dim femmXs As New List(Of Double)()
            Dim femmInductanceYs As New List(Of Double)()
            For Each point In sortedFemm
                femmXs.Add(FrequencyToX(point.Frequency_Hz))
                ' The sweep stores L_eff in henries, so it is converted to mH to match the axis.
                femmInductanceYs.Add(InductanceToY(point.L_eff_H * 1000.0))
            Next
            DrawPolyline(femmXs, femmInductanceYs, femmBrush, 2.0)

            ' The R_L curve reuses the same sorted order, so both panels trace the points in the
            ' same sequence.
            Dim femmResistanceXs As New List(Of Double)()
            Dim femmResistanceYs As New List(Of Double)()
            For Each point In sortedFemm
                femmResistanceXs.Add(FrequencyToX(point.Frequency_Hz))
                femmResistanceYs.Add(ResistanceToY(point.R_L_ohm))
            Next
            DrawPolyline(femmResistanceXs, femmResistanceYs, femmBrush, 2.0)
        End If

        ' The analytical sweep is drawn the same way in its own brush. Because it is added after
        ' FEMM, it is painted on top where the two overlap.
        If designData.LastAnalyticalFreqSweep IsNot Nothing AndAlso designData.LastAnalyticalFreqSweep.Count > 1 Then
            Dim sortedAnalytical = designData.LastAnalyticalFreqSweep.OrderBy(Function(p) p.Frequency_Hz).ToList()
            Dim analyticalXs As New List(Of Double)()
            Dim analyticalInductanceYs As New List(Of Double)()
            For Each point In sortedAnalytical
                analyticalXs.Add(FrequencyToX(point.Frequency_Hz))
                analyticalInductanceYs.Add(InductanceToY(point.L_eff_H * 1000.0))
            Next
            DrawPolyline(analyticalXs, analyticalInductanceYs, analyticalBrush, 2.0)

            Dim analyticalResistanceXs As New List(Of Double)()
            Dim analyticalResistanceYs As New List(Of Double)()
            For Each point In sortedAnalytical
                analyticalResistanceXs.Add(FrequencyToX(point.Frequency_Hz))
                analyticalResistanceYs.Add(ResistanceToY(point.R_L_ohm))
            Next
            DrawPolyline(analyticalResistanceXs, analyticalResistanceYs, analyticalBrush, 2.0)
        End If

        ' --- Legend ---
        Dim legendX As Double = PlotLeft + PlotWidth - 130.0 : Dim legendY As Double = PlotTop + 6.0
        ' The legend sits in the top-right corner of the L_eff panel, 130 px in from the right
        ' edge. It is always drawn, even with no data.
        DrawLine(legendX, legendY + 6, legendX + 22, legendY + 6, femmBrush, 2.0)
        DrawText("FEMM", legendX + 26, legendY, 10, GridBrush)
        DrawLine(legendX, legendY + 22, legendX + 22, legendY + 22, analyticalBrush, 2.0)
        DrawText("Analytical", legendX + 26, legendY + 16, 10, GridBrush)

        ' --- Empty-state hint ---
        If (designData.LastFemmFreqSweep Is Nothing OrElse designData.LastFemmFreqSweep.Count = 0) Then
            ' The hint appears only when both sweeps are missing or empty. A sweep with a single
            ' point shows neither the hint nor a curve.
            If designData.LastAnalyticalFreqSweep Is Nothing OrElse designData.LastAnalyticalFreqSweep.Count = 0 Then
                DrawText("Click ""Freq Sweep x=0"" (FEMM) or ""Analytical Le(f)"" to populate this plot.", PlotLeft + 10, PlotTop + PlotHeight / 2 - 6, 10,
                    New SolidColorBrush(Color.FromRgb(148, 163, 184)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Load a FEMM Le(f) sweep CSV from disk and refresh the Le(f) plot (no FEMM required).
    ''' Preselects the most recent matching CSV in %TEMP%\SpeaDFEMM in the file dialog.
    ''' </summary>
    Private Sub LoadFemmFreqCsv(designData As DesignTabData)
        ' Any failure in the listing, dialog, file read or redraw lands in the outer Catch. It is
        ' reported both in the status label and in a message box.
        Try
            Dim defaultDir = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM")
            ' The folder is created if missing so the dialog can always open in it.
            If Not IO.Directory.Exists(defaultDir) Then IO.Directory.CreateDirectory(defaultDir)

            Dim latestCsv As String = ""
            ' Errors while listing candidates are swallowed, which just means no file is
            ' preselected. The newest LeFreqSweep_*.csv by write time is chosen, skipping any name
            ' containing "Analytical". Only the file name is set, because InitialDirectory already
            ' supplies the folder.
            Try
                Dim sweepFiles = IO.Directory.GetFiles(defaultDir, "LeFreqSweep_*.csv") _
                    .Where(Function(f) Not IO.Path.GetFileName(f).Contains("Analytical")) _
                    .OrderByDescending(Function(f) IO.File.GetLastWriteTime(f)).ToList()
                If sweepFiles.Count > 0 Then latestCsv = sweepFiles(0)
            Catch
            End Try

            Dim ofd As New OpenFileDialog() With {
                .Filter = "FEMM freq sweep CSV (LeFreqSweep_*.csv)|LeFreqSweep_*.csv|All CSV|*.csv|All files|*.*",
                .InitialDirectory = defaultDir,
                .Title = "Load FEMM Le(f) sweep CSV"
            }
            If Not String.IsNullOrEmpty(latestCsv) Then ofd.FileName = IO.Path.GetFileName(latestCsv)
            If ofd.ShowDialog().Equals(False) Then Return

            ' Parse the chosen CSV.  Expected header lines start with '#' or 'f_Hz'.
            Dim femmPoints As New List(Of Calculations.FEMM.FemmInterface.LeFreqSweepPoint)()
            Dim invariant As CultureInfo = CultureInfo.InvariantCulture
            Const numberStyle As NumberStyles = NumberStyles.Float

            ' Only the first row containing "f_hz", ignoring case, is treated as the column
            ' header. Blank rows and '#' rows are skipped everywhere.
            Dim headerRead As Boolean = False
            Dim lines = IO.File.ReadAllLines(ofd.FileName)
            For Each rawLine As String In lines
                Dim trimmed = rawLine.Trim()
                If String.IsNullOrWhiteSpace(trimmed) OrElse trimmed.StartsWith("#") Then Continue For
                ' Column header row
                If Not headerRead AndAlso (trimmed.StartsWith("f_Hz") OrElse trimmed.ToLowerInvariant().Contains("f_hz")) Then
                    headerRead = True
                    Continue For
                End If
                ' A row counts as data only if it has at least two comma fields and the first two
                ' parse as invariant-culture floats. Other rows are silently dropped. A missing or
                ' unparsable third column leaves R_L at 0.
                Dim parts = trimmed.Split(","c)
                If parts.Length < 2 Then Continue For
                Dim frequency As Double = 0.0, inductance As Double = 0.0, resistance As Double = 0.0
                If Double.TryParse(parts(0).Trim(), numberStyle, invariant, frequency) AndAlso
                   Double.TryParse(parts(1).Trim(), numberStyle, invariant, inductance) Then
                    If parts.Length >= 3 Then Double.TryParse(parts(2).Trim(), numberStyle, invariant, resistance)
                    ' L_eff is written in mH (column L_eff_mH) and converted to H
                    Dim inductanceH As Double = inductance / 1000.0
                    Dim point As New Calculations.FEMM.FemmInterface.LeFreqSweepPoint() With {
                        .Frequency_Hz = frequency,
                        .L_eff_H = inductanceH,
                        .R_L_ohm = resistance
                    }
                    ' The optional columns come in real/imaginary pairs and are read only when the
                    ' whole pair is present. Fields that fail to parse come out as 0.
                    If parts.Length >= 5 Then
                        Double.TryParse(parts(3).Trim(), numberStyle, invariant, point.Re_Lambda)
                        Double.TryParse(parts(4).Trim(), numberStyle, invariant, point.Im_Lambda)
                    End If
                    If parts.Length >= 7 Then
                        Double.TryParse(parts(5).Trim(), numberStyle, invariant, point.Re_Current)
                        Double.TryParse(parts(6).Trim(), numberStyle, invariant, point.Im_Current)
                    End If
                    If parts.Length >= 9 Then
                        Double.TryParse(parts(7).Trim(), numberStyle, invariant, point.Re_Voltage)
                        Double.TryParse(parts(8).Trim(), numberStyle, invariant, point.Im_Voltage)
                    End If
                    femmPoints.Add(point)
                End If
            Next
            ' Fewer than two rows is rejected because the plot needs at least two points to draw a
            ' FEMM curve.
            If femmPoints.Count < 2 Then
                MessageBox.Show($"Could not parse any data rows from:{vbCrLf}{ofd.FileName}", "Load FEMM CSV", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' The loaded points replace any previous FEMM sweep, stored sorted by frequency. The
            ' analytical sweep is left as is, and the plot is redrawn with both.
            designData.LastFemmFreqSweep = femmPoints.OrderBy(Function(p) p.Frequency_Hz).ToList()
            DrawLeFreqPlot(designData)
            designData.LeSweepStatusLabel.Text = $"FEMM CSV loaded: {femmPoints.Count} points from {IO.Path.GetFileName(ofd.FileName)}"
        Catch loadErr As Exception
            designData.LeSweepStatusLabel.Text = $"Load FEMM CSV error: {loadErr.Message}"
            MessageBox.Show($"Failed to load CSV: {loadErr.Message}", "Load FEMM CSV", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
