Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Physics
Imports FenneLio.Data.Models
Imports System.Text.Json
Imports System.Net.Http
Imports System.Windows.Input
Partial Public Class SpiderDesignControl
    Inherits UserControl

    ' FEA application state — lives on the Spider control (UI owner)

    ' ── Geometry constraints ──────────────────────────────────────────────────
    Private Sub EnforceConstraints(ByVal changedControl As String)
        ' Returns before touching _suppress if any of the three combos is not yet available.
        If cbNeckType Is Nothing OrElse cbFirstRoll Is Nothing OrElse cbLipNeckPos Is Nothing Then Return
        _suppress = True
        Dim neckIdx As Int32 = cbNeckType.SelectedIndex
        Dim rollIdx As Int32 = cbFirstRoll.SelectedIndex
        Dim lipNeckIdx As Int32 = cbLipNeckPos.SelectedIndex
        ' On unparsable text TryParse leaves nVal at 0, which the clamp below lifts to 1, so bad
        ' input counts as odd; without a tbN box the literal "7" is parsed.
        Dim nVal As Int32 = 7 : Int32.TryParse(If(tbN IsNot Nothing, tbN.Text.Trim, "7"), nVal)
        If nVal < 1 Then nVal = 1
        Dim isOdd As Boolean = (nVal Mod 2 = 1)

        ' Lip/neck index 1 or 2 dictates the first roll from the parity of N: with N=7 index 2
        ' gives roll 0 and index 1 gives roll 1; with N=8 both flip.
        If lipNeckIdx = 2 Then
            rollIdx = If(isOdd, 0, 1)
        ElseIf lipNeckIdx = 1 Then
            rollIdx = If(isOdd, 1, 0)
        End If

        ' Neck index 2 forces roll 0 when lip index is 0; with any other lip index, a dictated
        ' roll of 1 makes the neck give way to index 0.
        If neckIdx = 2 Then
            If lipNeckIdx = 0 Then
                rollIdx = 0
            ElseIf rollIdx = 1 Then
                neckIdx = 0
            End If
        End If

        ' Neck 1 with roll 1 is not allowed. When the lip position dictated the roll, the neck
        ' yields. Otherwise whichever control the user did not just change yields: a roll change
        ' resets the neck, and a neck or lip change resets the roll.
        If neckIdx = 1 AndAlso rollIdx = 1 Then
            If lipNeckIdx <> 0 Then
                neckIdx = 0
            ElseIf changedControl = "roll" Then
                neckIdx = 0
            Else
                rollIdx = 0
            End If
        End If

        ' These writes raise the combos' SelectionChanged events, which return early because
        ' _suppress is set.
        cbFirstRoll.SelectedIndex = rollIdx
        cbNeckType.SelectedIndex = neckIdx
        ' The roll combo stays editable only when nothing above dictates it, that is, when lip
        ' index is 0 and neck index is not 2.
        cbFirstRoll.IsEnabled = (lipNeckIdx = 0) AndAlso (neckIdx <> 2)
        UpdateConditionalRows()
        ' Cleared before the recalculation so the calls that follow run with handlers live again.
        _suppress = False
        ResetSafetyPct() : CalculateAll()
    End Sub

    Private Sub ScaleMode_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' The Boolean? from IsChecked is converted to Boolean here.
        _actualScale = chkActualScale.IsChecked
        ' Redraws at the current displacement-slider position without recalculating.
        If _result.Valid Then RedrawAll(slDisplacement.Value)
    End Sub

    Private Sub NeckType_Changed(ByVal s As Object, ByVal e As SelectionChangedEventArgs)
        If _suppress Then Return
        EnforceConstraints("neck")
    End Sub

    Private Sub LipNeckPos_Changed(ByVal s As Object, ByVal e As SelectionChangedEventArgs)
        If _suppress Then Return
        ' Only this handler discards the FEA results; neck and roll changes keep them.
        EnforceConstraints("lip")
        ' Invalidate FEA visualization — mesh depends on geometry (blank/profile/cups)
        _feaKmsCurve = Nothing
        _feaAnimCache = Nothing
        _feaResult = Nothing
        If _result.Valid Then RedrawAll(slDisplacement.Value)
    End Sub

    Private Sub FirstRoll_Changed(ByVal s As Object, ByVal e As SelectionChangedEventArgs)
        If _suppress Then Return
        EnforceConstraints("roll")
    End Sub

    ''' <summary>
    ''' Shows or hides the geometry rows that apply to the current selections. It also locks the
    ''' taper controls to 0 while variable pitch is on.
    ''' </summary>
    Private Sub UpdateConditionalRows()
        If rowTroughWidth IsNot Nothing Then
            rowTroughWidth.Visibility = If(cbNeckType.SelectedIndex = 2, Visibility.Visible, Visibility.Collapsed)
        End If
        If rowPitchTaper IsNot Nothing Then
            rowPitchTaper.Visibility = If(chkVariablePitch.IsChecked.GetValueOrDefault(), Visibility.Visible, Visibility.Collapsed)
        End If
        If rowStraightLength IsNot Nothing Then
            Dim isStraight As Boolean = cbProfile.SelectedIndex = 2 OrElse cbProfile.SelectedIndex = 3
            rowStraightLength.Visibility = If(isStraight, Visibility.Visible, Visibility.Collapsed)
            If rowConnectorAngle IsNot Nothing Then
                ' The connector-angle row is always made visible, but only when rowStraightLength
                ' exists.
                rowConnectorAngle.Visibility = Visibility.Visible
            End If
        End If
        Dim showCups As Boolean = cbLipNeckPos IsNot Nothing AndAlso cbLipNeckPos.SelectedIndex = 2
        If rowCupHeight IsNot Nothing Then
            rowCupHeight.Visibility = If(showCups, Visibility.Visible, Visibility.Collapsed)
        End If
        If rowCupAngle IsNot Nothing Then
            rowCupAngle.Visibility = If(showCups, Visibility.Visible, Visibility.Collapsed)
        End If
        ' Falls back to False when the checkbox is absent; otherwise the nullable IsChecked value
        ' is used as it stands.
        Dim variablePitch As Boolean? = If(chkVariablePitch Is Nothing, New Boolean?(False), chkVariablePitch.IsChecked)
        If slTaperPct IsNot Nothing Then
            slTaperPct.IsEnabled = Not variablePitch
        End If
        If tbTaperPct IsNot Nothing Then
            tbTaperPct.IsEnabled = Not variablePitch
        End If
        If variablePitch.GetValueOrDefault() Then
            ' The previous flag is saved and restored rather than cleared. This method also runs
            ' inside EnforceConstraints while _suppress is already set, and that call must stay
            ' suppressed.
            Dim wasSuppressed As Boolean = _suppress
            _suppress = True
            If slTaperPct IsNot Nothing AndAlso slTaperPct.Value <> 0 Then
                slTaperPct.Value = 0
            End If
            If tbTaperPct IsNot Nothing AndAlso tbTaperPct.Text <> "0" Then
                tbTaperPct.Text = "0"
            End If
            _suppress = wasSuppressed
        End If
    End Sub

    Private Sub VariablePitch_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' Row visibility is refreshed even during suppressed updates; only the recalculation is
        ' skipped.
        UpdateConditionalRows()
        If _suppress Then Return
        ResetSafetyPct() : CalculateAll()
    End Sub

    Private Sub slPitchTaper_ValueChanged(ByVal s As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If _suppress Then Return
        ' The text shows the slider rounded by CInt, which uses banker's rounding, so 12.5 shows
        ' as "12".
        _suppress = True : tbPitchTaperPct.Text = $"{CInt(slPitchTaper.Value)}" : _suppress = False
        ResetSafetyPct() : CalculateAll()
    End Sub

    Private Sub PitchTaper_TextChanged(ByVal s As Object, ByVal e As TextChangedEventArgs)
        If _suppress Then Return
        Dim d As Double
        If Double.TryParse(tbPitchTaperPct.Text.Trim, d) AndAlso slPitchTaper IsNot Nothing Then
            ' Clamped to ±49. Typing "60" moves the slider to 49 but leaves "60" in the box.
            _suppress = True : slPitchTaper.Value = Math.Max(-49, Math.Min(49, d)) : _suppress = False
        End If
        ' Recalculates even when the text did not parse and the slider was left unchanged.
        ResetSafetyPct() : CalculateAll()
    End Sub

    Private Sub slSafetyPct_ValueChanged(ByVal s As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        ' Not yet loaded: InitializeComponent's Minimum coerces the value; the view's angle stands.
        If _suppress OrElse Not IsLoaded Then Return
        ' In angle mode the safety slider edits the connector angle instead of a percentage.
        If IsAngleSliderMode() AndAlso tbConnectorAngle IsNot Nothing AndAlso tbSafetyPct IsNot Nothing Then
            ' Angle mode: slider drives connector angle
            Dim angle As Double = Math.Max(CDbl(10), Math.Min(MaxAngleForProfile(), slSafetyPct.Value))
            _suppress = True
            tbSafetyPct.Text = $"{angle:F0}"
            tbConnectorAngle.Text = $"{angle:F1}"
            _suppress = False
            ' Angle mode skips ResetSafetyPct and recalculates directly.
            CalculateAll() : Return
        End If
        ' In percentage mode only the text is mirrored; unlike the geometry handlers,
        ' ResetSafetyPct is not called here.
        _suppress = True : tbSafetyPct.Text = $"{CInt(slSafetyPct.Value)}" : _suppress = False
        CalculateAll()
    End Sub

    Private Sub slSafetyPct_MouseDoubleClick(ByVal s As Object, ByVal e As MouseButtonEventArgs)
        ' Double-click does not check _suppress and always writes defaults, then recalculates
        ' once.
        If IsAngleSliderMode() Then
            ' Angle mode: double-click resets to 45°
            _suppress = True : slSafetyPct.Value = 45 : tbSafetyPct.Text = "45" : tbConnectorAngle.Text = "45.0" : _suppress = False
            CalculateAll() : Return
        End If
        ' Profile indices 1, 2 and 3 default to 84, and every other profile defaults to 75.
        Dim safetyDefault As Int32 = If(cbProfile IsNot Nothing AndAlso (cbProfile.SelectedIndex = 1 OrElse cbProfile.SelectedIndex = 2 OrElse cbProfile.SelectedIndex = 3), 84, 75)
        _suppress = True : tbSafetyPct.Text = $"{safetyDefault}" : slSafetyPct.Value = safetyDefault : _suppress = False
        CalculateAll()
    End Sub

    Private Sub SafetyPct_TextChanged(ByVal s As Object, ByVal e As TextChangedEventArgs)
        If _suppress Then Return
        Dim d As Double
        If Double.TryParse(tbSafetyPct.Text.Trim, d) Then
            ' In angle mode the typed value drives both the slider and the connector angle, using
            ' the same clamp as slSafetyPct_ValueChanged.
            If IsAngleSliderMode() AndAlso slSafetyPct IsNot Nothing AndAlso tbConnectorAngle IsNot Nothing Then
                ' Angle mode: text drives both slider and connector angle
                Dim angle As Double = Math.Max(CDbl(10), Math.Min(MaxAngleForProfile(), d))
                _suppress = True
                slSafetyPct.Value = angle
                tbConnectorAngle.Text = $"{angle:F1}"
                _suppress = False
            ElseIf slSafetyPct IsNot Nothing Then
                ' Percentages are clamped to 1–100 on the slider only. Typing "150" puts the
                ' slider at 100 and leaves the text as typed.
                _suppress = True : slSafetyPct.Value = Math.Max(1, Math.Min(100, d)) : _suppress = False
            End If
        End If
        ' Runs whether or not the text parsed, so partial input still triggers a recalculation.
        CalculateAll()
    End Sub

    ' ── Validation badge — click to expand/collapse ──────────────────────────
    Private Sub StatusBadge_Click(ByVal s As Object, ByVal e As MouseButtonEventArgs)
        ' The popup toggles only when there is validation text to show; with blank text a click
        ' does nothing.
        If valPopup IsNot Nothing AndAlso tbValidation IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tbValidation.Text) Then
            valPopup.IsOpen = Not valPopup.IsOpen
        End If
    End Sub

    Private Sub slTaperPct_ValueChanged(ByVal s As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If _suppress Then Return
        _suppress = True
        ' Capped at 90 while suppressed, so the ValueChanged raised by this write returns at the
        ' guard above.
        If slTaperPct.Value > 90 Then slTaperPct.Value = 90
        tbTaperPct.Text = $"{CInt(slTaperPct.Value)}" : _suppress = False
        ResetSafetyPct() : CalculateAll()
    End Sub

    Private Sub TaperPct_TextChanged(ByVal s As Object, ByVal e As TextChangedEventArgs)
        If _suppress Then Return
        Dim d As Double
        If Double.TryParse(tbTaperPct.Text.Trim, d) AndAlso slTaperPct IsNot Nothing Then
            ' Typed values are clamped to 0–90 on the slider; the text itself is not rewritten.
            _suppress = True : slTaperPct.Value = Math.Max(0, Math.Min(90, d)) : _suppress = False
        End If
        ResetSafetyPct()
        CalculateAll()
    End Sub

    Private Sub Canvas_SizeChanged(ByVal s As Object, ByVal e As SizeChangedEventArgs)
        ' Redraws only; no recalculation is needed for a resize.
        If _result.Valid Then RedrawAll(slDisplacement.Value)
    End Sub

    ' ── Material presets ─────────────────────────────────────────────────────
    Private Sub MaterialPreset_Changed(ByVal s As Object, ByVal e As SelectionChangedEventArgs)
        If _suppress Then Return
        ' Items that are not SpiderMaterial leave the material boxes untouched.
        Dim mat As SpiderMaterial = TryCast(cbMaterial.SelectedItem, SpiderMaterial) : If mat Is Nothing Then Return
        ' E is written with no decimals, Eta with three and Nu with two. All three are written
        ' under _suppress so that a single CalculateAll follows.
        _suppress = True : tbE.Text = mat.E.ToString("F0") : tbEta.Text = mat.Eta.ToString("F3") : tbNu.Text = mat.Nu.ToString("F2") : _suppress = False
        CalculateAll()
    End Sub

    ' ── AutoCAD-style dimension annotation helpers ───────────────────────────────

    Private Sub HorizDim(ByVal cv As Canvas, ByVal x1 As Double,
                         ByVal x2 As Double, ByVal y As Double, ByVal label As String)
        ' Spans shorter than 4 px are skipped so the ticks and label do not pile up.
        If Math.Abs(x2 - x1) < 4 Then Return
        ' Each end gets an 8 px tick across the dimension line.
        cv.Children.Add(MkLine(x1, y - 4, x1, y + 4, Brushes.DimGray))
        cv.Children.Add(MkLine(x2, y - 4, x2, y + 4, Brushes.DimGray))
        cv.Children.Add(MkLine(x1, y, x2, y, Brushes.DimGray))
        ' The label sits 4 px below the line, shifted 18 px left of the midpoint to centre short
        ' labels roughly.
        Lbl(cv, label, (x1 + x2) / 2 - 18, y + 4, 9, Brushes.DimGray)
    End Sub

    Private Sub VertDim(ByVal cv As Canvas, ByVal x As Double,
                        ByVal y1 As Double, ByVal y2 As Double, ByVal label As String)
        If Math.Abs(y2 - y1) < 4 Then Return
        cv.Children.Add(MkLine(x - 4, y1, x + 4, y1, Brushes.DimGray))
        cv.Children.Add(MkLine(x - 4, y2, x + 4, y2, Brushes.DimGray))
        cv.Children.Add(MkLine(x, y1, x, y2, Brushes.DimGray))
        ' The label goes 4 px right of the line and 5 px above the midpoint.
        Lbl(cv, label, x + 4, (y1 + y2) / 2 - 5, 9, Brushes.DimGray)
    End Sub

    ' ── Profile zone colour helpers (3-zone deformation classification) ──
    ' Zone thresholds: <0.70 = Safe (blue), 0.70–1.0 = Caution (amber), ≥1.0 = Critical (red)

    Private Shared Function SevColor(ByVal sev As Double) As Color
        ' Boundaries belong to the higher zone: 0.7 is amber and 1.0 is red.
        If sev < 0.7 Then Return Color.FromRgb(20, 100, 210)    ' Safe — blue
        If sev < 1.0 Then Return Color.FromRgb(220, 130, 0)     ' Caution — amber
        Return Color.FromRgb(210, 40, 40)                        ' Critical — red
    End Function

    ' Centred rectangle band for background zone fill
    Private Shared Sub ZoneBand(ByVal cv As Canvas,
                                ByVal x1 As Double, ByVal y1 As Double,
                                ByVal w As Double, ByVal h As Double, ByVal clr As Color)
        ' Bands with zero or negative width or height are skipped.
        If w <= 0 Or h <= 0 Then Return
        Dim r As New Rectangle With {.Width = w, .Height = h}
        r.Fill = New SolidColorBrush(clr)
        Canvas.SetLeft(r, x1) : Canvas.SetTop(r, y1)
        cv.Children.Add(r)
    End Sub

    ' ── Canvas shape helpers ──────────────────────────────────────────────────
    Private Shared Function MkLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                                   Optional ByVal br As Brush = Nothing,
                                   Optional ByVal thick As Double = 1.0,
                                   Optional ByVal dash As DoubleCollection = Nothing) As Line
        ' A missing brush falls back to gray, and a dash array of Nothing gives a solid stroke.
        Return New Line With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2,
                              .Stroke = If(br, Brushes.Gray),
                              .StrokeThickness = thick,
                              .StrokeDashArray = dash}
    End Function

    Private Shared Function MkPolyline(ByVal pts As PointCollection,
                                       ByVal clr As Color,
                                       ByVal thick As Double,
                                       Optional ByVal dash As DoubleCollection = Nothing) As Polyline
        Return New Polyline With {.Points = pts,
                                   .Stroke = New SolidColorBrush(clr),
                                   .StrokeThickness = thick,
                                   .StrokeDashArray = dash}
    End Function

    ''' <summary>
    ''' Maps t, clamped to 0–1, through seven linear segments. For example, t=0.5 falls in the
    ''' 0.42–0.58 segment, so s=0.5 and r=CByte(127.5)=128, giving (128,255,0).
    ''' </summary>
    Private Shared Function JetColormap(ByVal t As Double) As Color
        ' Jet colormap: [0,0.08] = dark blue, 1.0 = dark red
        t = Math.Max(0.0, Math.Min(1.0, t))
        Dim r As Byte, g As Byte, b As Byte
        If t < 0.08 Then
            ' Only this first segment starts above zero, with blue at 80 when t=0.
            Dim s = t / 0.08 : r = 0 : g = 0 : b = CByte(80 + 175 * s)
        ElseIf t < 0.25 Then
            Dim s = (t - 0.08) / 0.17 : r = 0 : g = CByte(255 * s) : b = 255
        ElseIf t < 0.42 Then
            Dim s = (t - 0.25) / 0.17 : r = 0 : g = 255 : b = CByte(255 * (1 - s))
        ElseIf t < 0.58 Then
            Dim s = (t - 0.42) / 0.16 : r = CByte(255 * s) : g = 255 : b = 0
        ElseIf t < 0.75 Then
            Dim s = (t - 0.58) / 0.17 : r = 255 : g = CByte(255 - 128 * s) : b = 0
        ElseIf t < 0.92 Then
            Dim s = (t - 0.75) / 0.17 : r = 255 : g = CByte(127 - 127 * s) : b = 0
        Else
            ' The last segment fades red from 255 down to 200 at t=1.
            Dim s = (t - 0.92) / 0.08 : r = CByte(255 - 55 * s) : g = 0 : b = 0
        End If
        Return Color.FromRgb(r, g, b)
    End Function

    Private Shared Sub Lbl(ByVal cv As Canvas, ByVal text As String,
                           ByVal x As Double, ByVal y As Double, ByVal size As Double,
                           ByVal br As Brush, Optional ByVal bold As Boolean = False)
        Dim tb As New TextBlock With {.Text = text, .FontSize = size, .Foreground = br,
                                      .FontWeight = If(bold, FontWeights.Bold, FontWeights.Normal)}
        ' Positions the label by its top-left corner, so callers offset x and y themselves.
        Canvas.SetLeft(tb, x) : Canvas.SetTop(tb, y)
        cv.Children.Add(tb)
    End Sub

    Private Sub Drawing_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' A drawing needs a valid result, because _result and _params are handed straight to the
        ' drawing window.
        If Not _result.Valid Then
            MessageBox.Show("No valid result — check inputs before creating a drawing.",
             "Drawing", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Drawing info dialog
        Dim infoWin As New Window With {
            .Title = "Drawing Information",
            .Width = 320, .Height = 320,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .ResizeMode = ResizeMode.NoResize,
            .Background = New SolidColorBrush(Color.FromRgb(242, 244, 248))
        }
        ' Any exception from assigning the Owner is swallowed, and the dialog then opens without
        ' an owner.
        Try
            infoWin.Owner = Window.GetWindow(Me)
        Catch
        End Try

        Dim sp As New StackPanel With {.Margin = New Thickness(16, 12, 16, 12)}

        Dim mkLbl = Function(txt As String) As TextBlock
                        Return New TextBlock With {.Text = txt, .FontSize = 12,
                             .Foreground = New SolidColorBrush(Color.FromRgb(51, 51, 68)),
                             .Margin = New Thickness(0, 6, 0, 2)}
                    End Function
        Dim mkTb = Function(txt As String) As TextBox
                       Return New TextBox With {.Text = txt, .FontSize = 12, .Height = 22,
                            .Margin = New Thickness(0, 0, 0, 2), .Padding = New Thickness(3, 1, 3, 1)}
                   End Function

        sp.Children.Add(mkLbl("Customer"))
        Dim tbCust = mkTb("") : sp.Children.Add(tbCust)
        sp.Children.Add(mkLbl("Project"))
        Dim tbProj = mkTb("") : sp.Children.Add(tbProj)
        sp.Children.Add(mkLbl("Part Number"))
        Dim tbPN = mkTb("") : sp.Children.Add(tbPN)
        sp.Children.Add(mkLbl("Revision"))
        ' Revision is pre-filled with "A", and blank input falls back to "A" below as well.
        Dim tbRev = mkTb("A") : sp.Children.Add(tbRev)

        Dim btnRow As New StackPanel With {.Orientation = Orientation.Horizontal,
                                            .HorizontalAlignment = HorizontalAlignment.Right,
                                            .Margin = New Thickness(0, 12, 0, 0)}
        Dim btnOk As New Button With {.Content = "Create Drawing", .Width = 110, .Height = 26, .Margin = New Thickness(0, 0, 8, 0), .IsDefault = True}
        Dim btnCancel As New Button With {.Content = "Cancel", .Width = 70, .Height = 26, .IsCancel = True}
        btnRow.Children.Add(btnOk) : btnRow.Children.Add(btnCancel)
        sp.Children.Add(btnRow)
        infoWin.Content = sp

        ' OK closes the dialog by setting DialogResult, while Cancel closes it through IsCancel.
        AddHandler btnOk.Click, Sub(sender As Object, ev As RoutedEventArgs)
                                    infoWin.DialogResult = True
                                End Sub

        ' A False result, from Cancel or from closing the window, stops here.
        If infoWin.ShowDialog() <> True Then Return   ' Cancelled

        Dim docInfo As New FenneLioDocumentInfo With {
            .Customer = tbCust.Text.Trim(),
            .Project = tbProj.Text.Trim(),
            .PartNumber = tbPN.Text.Trim(),
            .Revision = If(String.IsNullOrEmpty(tbRev.Text.Trim()), "A", tbRev.Text.Trim()),
            .DrawingDate = DateTime.Now.ToString("yyyy-MM-dd")
        }

        Dim drawingWindow As New SpiderDrawingWindow(_result, _params, docInfo)
        _drawWindow = drawingWindow
        ' Opened modeless, so the design control stays usable while the drawing is open.
        drawingWindow.Show()
    End Sub


End Class
