Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits System.Windows.Controls.UserControl

    ' ══════════════════════════════════════════════════════════════════════════════
    ' Fields
    ' ══════════════════════════════════════════════════════════════════════════════

    ' ══════════════════════════════════════════════════════════════════════════════
    ' Link design / link spider events
    ' ══════════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' The largest arch height depends on p.Type: half the active width for types 0 and 1, the
    ''' width per pleat for type 3, H_pp as given for type 4, and half of a roll's width after the
    ''' flats for types 5 and 6. Any other type gets 2.0, and every result is raised to at least
    ''' 2.0.
    ''' </summary>
    Private Function MaxArchHeight(ByVal p As EdgeParams, ByVal activeW As Double) As Double
        Dim hp As Double
        Select Case p.Type
            Case 0, 1
                hp = activeW / 2.0
            Case 3
                ' N_pleats is raised to at least 1, so a zero or negative count cannot divide by
                ' zero.
                Dim nPleats As Integer = Math.Max(1, p.N_pleats)
                hp = activeW / nPleats
            Case 4
                hp = p.H_pp
            Case 5
                ' For example, activeW 10 and CenterFlat 2 give (10 − 2) / 2 = 4, so hp = 2.0. A
                ' negative flat counts as 0.
                hp = 0.5 * Math.Max(0.5, (activeW - Math.Max(0.0, p.CenterFlat)) / 2.0)
            Case 6
                Dim nRolls As Integer = Math.Max(2, p.N_rolls)
                ' For example, activeW 20, 3 rolls and CenterFlat 2 give (20 − 2 × 2) / 3 ≈ 5.33,
                ' so hp ≈ 2.67. The roll count is raised to at least 2.
                hp = 0.5 * Math.Max(0.5, (activeW - (nRolls - 1) * Math.Max(0.0, p.CenterFlat)) / nRolls)
            Case Else
                hp = 2.0
        End Select
        Return Math.Max(hp, 2.0)
    End Function

    ' ══════════════════════════════════════════════════════════════════════════════
    ' Shared animation tick handler
    ' ══════════════════════════════════════════════════════════════════════════════
    Private Sub OnAnimTick(ByVal s As Object, ByVal e As EventArgs)
        ' Without a valid result there is no Xmax to sweep to, so the tick does nothing.
        If _edgeResult Is Nothing OrElse Not _edgeResult.IsValid Then Return
        ' The sweep reaches 10% beyond Xmax, so the drawing also shows displacements past the
        ' rated limit.
        Dim reachX As Double = _edgeResult.Xmax * 1.1
        ' Each tick moves 4% of the reach times the speed slider. With Xmax 5 and speed 1, reach
        ' is 5.5 and the step is 0.22, so going from 0 to the limit takes 25 ticks.
        _animX += _animDir * reachX * 0.04 * slSpeed.Value
        ' Overshoot is clamped to the limit and the direction flips, so _animX never leaves
        ' ±reachX.
        If _animX > reachX Then
            _animX = reachX
            _animDir = -1
        End If
        If _animX < -reachX Then
            _animX = -reachX
            _animDir = 1
        End If
        ' The slider, both drawings and the readout all show the same _animX.
        slDisplacement.Value = _animX
        DrawAll(_animX)
        UpdateDisplReadout(_animX)
    End Sub

    ''' <summary>
    ''' Without a valid result, only the displacement text changes and tbFvalue keeps whatever it
    ''' last showed.
    ''' </summary>
    Private Sub UpdateDisplReadout(ByVal x As Double)
        tbDisplValue.Text = String.Format("{0:F2} mm", x)
        If _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid Then
            ' The force is the value from Kms_At at x multiplied by x, so its sign follows x. For
            ' example, 1.2 at x = 3 gives "F = 3.600 N".
            Dim kms As Double = EdgeGeometry.Kms_At(_edgeResult, x)
            Dim f As Double = kms * x
            tbFvalue.Text = String.Format("F = {0:F3} N", f)
        End If
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════
    ' Helpers
    ' ══════════════════════════════════════════════════════════════════════════════
    Private Function SeverityBrush(ByVal xAbs As Double, ByVal xBrkPos As Double,
                                    ByVal xBrkNeg As Double) As Brush
        ' The zone limit is the mean of the positive and negative breakpoints. Below 70% of it the
        ' first colour is used, below 100% the second, and from there on the third. With
        ' breakpoints 6 and 4 the limit is 5, so the cut points are 3.5 and 5.
        Dim xBrkSym As Double = (xBrkPos + xBrkNeg) / 2.0
        If xAbs < xBrkSym * 0.7 Then
            Return New SolidColorBrush(Color.FromRgb(51, 187, 68))
        ElseIf xAbs < xBrkSym Then
            Return New SolidColorBrush(Color.FromRgb(255, 170, 0))
        Else
            Return New SolidColorBrush(Color.FromRgb(221, 51, 51))
        End If
    End Function

    Private Function ZoneLabel(ByVal xAbs As Double, ByVal xBrkPos As Double,
                                ByVal xBrkNeg As Double) As String
        ' The thresholds match SeverityBrush, so a zone's label and its colour always agree.
        Dim xBrkSym As Double = (xBrkPos + xBrkNeg) / 2.0
        If xAbs < xBrkSym * 0.7 Then Return "[linear]"
        If xAbs < xBrkSym Then Return "[transition]"
        Return "[nonlinear]"
    End Function

    Private Shared Function MkLine(ByVal x1 As Double, ByVal y1 As Double,
                             ByVal x2 As Double, ByVal y2 As Double,
                             ByVal br As Brush, ByVal thick As Double) As Line
        Dim l As New Line()
        l.X1 = x1 : l.Y1 = y1 : l.X2 = x2 : l.Y2 = y2
        l.Stroke = br : l.StrokeThickness = thick
        Return l
    End Function

    Private Shared Function MkDash(ByVal x1 As Double, ByVal y1 As Double,
                             ByVal x2 As Double, ByVal y2 As Double,
                             ByVal br As Brush, ByVal thick As Double) As Line
        Dim l As Line = MkLine(x1, y1, x2, y2, br, thick)
        ' WPF dash lengths are multiples of the stroke thickness, so the dashes scale with line
        ' width.
        l.StrokeDashArray = New DoubleCollection(New Double() {4, 3})
        Return l
    End Function

    ''' <summary>
    ''' t is clamped to 0..1 and each channel is a clamped linear ramp offset from the others. After
    ''' CByte rounding, t = 0 gives (0, 0, 128), 0.5 gives (128, 255, 128) and 1 gives (128, 0, 0).
    ''' </summary>
    Private Shared Function JetColormap(ByVal t As Double) As Color
        Dim c As Double = Math.Max(0, Math.Min(1, t))
        Dim r As Double = Math.Max(0, Math.Min(1, Math.Min(4 * c - 1.5, -4 * c + 4.5)))
        Dim g As Double = Math.Max(0, Math.Min(1, Math.Min(4 * c - 0.5, -4 * c + 3.5)))
        Dim b As Double = Math.Max(0, Math.Min(1, Math.Min(4 * c + 0.5, -4 * c + 2.5)))
        Return Color.FromRgb(CByte(r * 255), CByte(g * 255), CByte(b * 255))
    End Function

    ''' <summary>
    ''' Returns the normalised height, from 0 to 1, at position r_loc across a span hp whose crest
    ''' height is H. When H exceeds half the span, the shape is a sine half-wave. Otherwise it is a
    ''' circular arc with sagitta H through both ends.
    ''' </summary>
    Private Shared Function ArcHalfWave(ByVal r_loc As Double, ByVal hp As Double,
                                  ByVal H As Double) As Double
        If H <= 0 OrElse hp <= 0 Then Return 0.0
        Dim a As Double = hp / 2.0
        If H > a Then
            Return Math.Sin(Math.PI * r_loc / hp)
        Else
            ' R_arc is the radius of the circle through the two ends and the crest. R = H − R_arc
            ' puts the centre below the base line. For example, hp 10 and H 2 give a = 5, R_arc =
            ' 7.25 and R = −5.25, so the result is 1 at r_loc 5 and 0 at r_loc 0.
            Dim R As Double = (H * H - a * a) / (2 * H)
            Dim R_arc As Double = (H * H + a * a) / (2 * H)
            Dim u As Double = r_loc - a
            Dim disc As Double = R_arc * R_arc - u * u
            ' Positions beyond the span would give a negative root, so the discriminant is clamped
            ' to 0 and the final value to 0..1.
            If disc < 0 Then disc = 0
            Return Math.Max(0.0, Math.Min(1.0, (R + Math.Sqrt(disc)) / H))
        End If
    End Function

    ''' <summary>
    ''' Returns N + 1 points on a circle of radius R about (Cx, Cy). They run from the start point's
    ''' angle to the end point's angle, with the angle always decreasing. The endpoints' own
    ''' distances are not used, only their directions.
    ''' </summary>
    Private Shared Function SampleArcCW(ByVal Cx As Double, ByVal Cy As Double,
                                  ByVal R As Double,
                                  ByVal PsX As Double, ByVal PsY As Double,
                                  ByVal PeX As Double, ByVal PeY As Double,
                                  ByVal N As Integer) As List(Of Point)
        Dim tS As Double = Math.Atan2(PsY - Cy, PsX - Cx)
        Dim tE As Double = Math.Atan2(PeY - Cy, PeX - Cx)
        ' Moving the end angle a full turn down when it lies above the start makes the sweep
        ' decrease by less than one full turn. For example, a start of 0 and an end of π/2 become
        ' a sweep to −3π/2.
        If tE > tS Then tE -= (2 * Math.PI)
        Dim pts As New List(Of Point)()
        For i As Integer = 0 To N
            Dim t As Double = CDbl(i) / CDbl(N)
            Dim a As Double = tS + (tE - tS) * t
            pts.Add(New Point(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a)))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Builds an unfilled circular arc from (x1, y1) to (x2, y2). WPF picks one of the two possible
    ''' circles from the sweep direction and the large-arc flag, and invertSweep switches the sweep
    ''' to counterclockwise.
    ''' </summary>
    Private Shared Function MkArc(ByVal x1 As Double, ByVal y1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double,
                            ByVal radiusPx As Double, ByVal invertSweep As Boolean,
                            ByVal br As Brush, ByVal thick As Double,
                            Optional ByVal isLargeArc As Boolean = False) As Path
        Dim fig As New PathFigure()
        fig.StartPoint = New Point(x1, y1)
        Dim seg As New ArcSegment()
        seg.Point = New Point(x2, y2)
        seg.Size = New Size(radiusPx, radiusPx)
        seg.IsLargeArc = isLargeArc
        seg.SweepDirection = If(invertSweep, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
        fig.Segments.Add(seg)
        Dim geo As New PathGeometry()
        geo.Figures.Add(fig)
        Dim pth As New Path()
        pth.Data = geo
        pth.Stroke = br
        pth.StrokeThickness = thick
        pth.Fill = Nothing
        Return pth
    End Function

    Private Shared Sub AddLabel(ByVal cvs As Canvas, ByVal text As String,
                          ByVal x As Double, ByVal y As Double,
                          ByVal br As Brush, ByVal fontSize As Double,
                          ByVal centre As Boolean)
        Dim tb As New TextBlock()
        tb.Text = text
        tb.FontSize = fontSize
        tb.Foreground = br
        ' Centring assumes each character is 0.6 × fontSize wide and shifts left by half that
        ' width. For example, "10 mm" at size 12 moves 18 units left.
        Canvas.SetLeft(tb, If(centre, x - text.Length * fontSize * 0.3, x))
        Canvas.SetTop(tb, y)
        cvs.Children.Add(tb)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════
    ' File operations
    ' ══════════════════════════════════════════════════════════════════════════════
    Private Sub File_New_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' Clearing the path means the next Save asks for a file name instead of overwriting the
        ' previous design.
        _currentFile = Nothing
        LoadEdgeExample(Physics.EdgeExamples.HalfRollFoam_Woofer8())
    End Sub

    Private Sub File_Open_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Edge files (*.edg)|*.edg|All files|*.*"
        ' ShowDialog returns a Nullable Boolean, so the comparison with True fails on Cancel as
        ' well as on Nothing.
        If dlg.ShowDialog() = True Then LoadFromFile(dlg.FileName)
    End Sub

    Private Sub File_Save_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        If String.IsNullOrEmpty(_currentFile) Then
            File_SaveAs_Click(s, e)
        Else
            SaveToFile(_currentFile)
        End If
    End Sub

    Private Sub File_SaveAs_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "Edge files (*.edg)|*.edg|All files|*.*"
        dlg.DefaultExt = "edg"
        If dlg.ShowDialog() = True Then
            ' The path is stored before writing, so later plain Saves go to this file.
            _currentFile = dlg.FileName
            SaveToFile(dlg.FileName)
        End If
    End Sub

    Private Sub File_Export_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' Export runs only with a valid solved result; otherwise no dialog opens.
        If _edgeResult Is Nothing OrElse Not _edgeResult.IsValid Then Return
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "CSV files (*.csv)|*.csv"
        dlg.DefaultExt = "csv"
        If dlg.ShowDialog() = True Then ExportCSV(dlg.FileName)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════
    ' UI events
    ' ══════════════════════════════════════════════════════════════════════════════
    Private Sub Mode_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' Radio buttons raise Checked while the XAML loads, and these are ignored until the
        ' control has loaded.
        If Not IsLoaded Then Return
        If modeAssembly IsNot Nothing AndAlso modeAssembly.IsChecked.GetValueOrDefault() Then
            _designMode = 1
        Else
            _designMode = 0
        End If

        If pnlSurroundInputs IsNot Nothing Then
            pnlSurroundInputs.Visibility = If(_designMode = 0, Visibility.Visible, Visibility.Collapsed)
        End If
        If pnlConeInputs IsNot Nothing Then
            pnlConeInputs.Visibility = If(_designMode = 1, Visibility.Visible, Visibility.Collapsed)
        End If

        ' The assembly is seeded each time assembly mode is entered, before the dust rows and the
        ' redraw read the inputs.
        If _designMode = 1 Then SeedAssemblyCanon()
        UpdateDustRows()

        Dim isAsm As Boolean = (_designMode = 1)
        ' Static canvas: hidden in assembly mode
        If StaticDrawCanvas IsNot Nothing Then
            StaticDrawCanvas.Visibility = If(isAsm, Visibility.Collapsed, Visibility.Visible)
        End If
        If rowStaticCanvas IsNot Nothing Then
            ' A zero-height row collapses the static area completely, and a star-height row shares
            ' the remaining space with the dynamic canvas.
            rowStaticCanvas.Height = If(isAsm, New GridLength(0), New GridLength(1, GridUnitType.Star))
        End If
        ' Dynamic canvas: always visible
        If hdrDynamic IsNot Nothing Then hdrDynamic.Visibility = Visibility.Visible
        If MainDrawCanvas IsNot Nothing Then MainDrawCanvas.Visibility = Visibility.Visible
        If rowDynHdr IsNot Nothing Then rowDynHdr.Height = GridLength.Auto
        If rowDynCanvas IsNot Nothing Then rowDynCanvas.Height = New GridLength(1, GridUnitType.Star)
        ' Title text
        If tbStaticTitle IsNot Nothing Then
            tbStaticTitle.Text = If(_designMode = 1, "Cone Assembly", "Surround — Neutral Geometry")
        End If

        If sectionToggle IsNot Nothing Then
            sectionToggle.Visibility = If(_designMode = 1, Visibility.Visible, Visibility.Collapsed)
        End If
        If pnlDispLegend IsNot Nothing Then
            pnlDispLegend.Visibility = If(_designMode = 1, Visibility.Collapsed, Visibility.Visible)
        End If
        If pnlMassRight IsNot Nothing Then
            pnlMassRight.Visibility = If(_designMode = 1, Visibility.Collapsed, Visibility.Visible)
        End If
        If barSurround IsNot Nothing Then
            barSurround.Visibility = If(_designMode = 0, Visibility.Visible, Visibility.Collapsed)
        End If
        If barAssembly IsNot Nothing Then
            barAssembly.Visibility = If(_designMode = 1, Visibility.Visible, Visibility.Collapsed)
        End If

        ' Every mode switch redraws at zero displacement, whatever the slider or animation last
        ' showed.
        DrawAll(0)
    End Sub

    ''' <summary>
    ''' Only user edits mark the assembly dirty. The curvature slider is enabled only for profile
    ''' indices above 0. In surround mode the derived area and dust rows update but nothing is
    ''' redrawn.
    ''' </summary>
    Private Sub ConeInput_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        If Not _initialized Then Return
        If Not _suppress Then _asmDirty = True
        If slConeCurv IsNot Nothing AndAlso cbConeProfile IsNot Nothing Then
            slConeCurv.IsEnabled = (cbConeProfile.SelectedIndex > 0)
        End If
        UpdateConeDerived()
        UpdateDustRows()
        If _designMode <> 0 Then DrawAll(0)
    End Sub

    Private Sub ConeSlider_Changed(ByVal s As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _initialized Then Return
        If tbConeCurvVal IsNot Nothing AndAlso slConeCurv IsNot Nothing Then
            ' The curvature value is shown with two decimals.
            tbConeCurvVal.Text = slConeCurv.Value.ToString("F2")
        End If
        If Not _suppress Then _asmDirty = True
        If _designMode <> 0 Then DrawAll(0)
    End Sub

    Private Sub DustDia_Changed(ByVal s As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        ' Returning while suppressed stops programmatic slider moves from marking the assembly
        ' dirty or echoing back into the text box.
        If Not _initialized OrElse _suppress Then Return
        If slDustDia IsNot Nothing AndAlso tbDustDia IsNot Nothing Then
            ' The text box is written under suppression, so handlers that check _suppress ignore
            ' this echo.
            _suppress = True
            tbDustDia.Text = slDustDia.Value.ToString("F1")
            _suppress = False
        End If
        _asmDirty = True
        If _designMode <> 0 Then DrawAll(0)
    End Sub

    ''' <summary>
    ''' Dust profile index 1 shows the lip row and index 2 shows the sandwich checkbox. The sandwich
    ''' row appears only when that checkbox is also ticked. Any other index hides all three.
    ''' </summary>
    Private Sub UpdateDustRows()
        If cbDustProfile Is Nothing Then Return
        Dim idx As Integer = cbDustProfile.SelectedIndex
        If rowDustLip IsNot Nothing Then
            rowDustLip.Visibility = If(idx = 1, Visibility.Visible, Visibility.Collapsed)
        End If
        Dim isSandwich As Boolean = (idx = 2)
        If chkSandwich IsNot Nothing Then
            chkSandwich.Visibility = If(isSandwich, Visibility.Visible, Visibility.Collapsed)
        End If
        If rowSandwich IsNot Nothing Then
            rowSandwich.Visibility = If(isSandwich AndAlso chkSandwich IsNot Nothing AndAlso chkSandwich.IsChecked.GetValueOrDefault(), Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    Private Sub ConeMaterial_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        If Not _initialized OrElse cbConeMaterial Is Nothing OrElse tbConeRho Is Nothing Then Return
        Dim m As FenneLio.Data.Models.ConeMaterial = SelectedPartMaterial(cbConeMaterial)
        If m IsNot Nothing Then
            _suppress = True
            ' The density is copied under suppression, so cone handlers do not count it as a user
            ' edit. This handler does not set _asmDirty itself.
            tbConeRho.Text = m.Rho.ToString("F0")
            _suppress = False
        End If
        UpdateConeDerived()
    End Sub

    ''' <summary>
    ''' The effective area uses a radius halfway into the surround: ID/2 plus a quarter of (OD −
    ''' ID). With the fallback values 165 and 207, h = 21 and Rc = 93, giving π × 93² ≈ 27171.6 mm²,
    ''' shown as 271.7 cm².
    ''' </summary>
    Private Sub UpdateConeDerived()
        If tbConeSd Is Nothing Then Return
        Dim cd_mm As Double = ParseSafe(tbID, 165.0)
        Dim h_cone_mm As Double = 0.0
        Dim cd_v As Double = ParseSafe(tbOD, 207.0)
        Dim cd_i As Double = ParseSafe(tbID, 165.0)
        h_cone_mm = (cd_v - cd_i) / 2.0
        Dim Rc_mm As Double = cd_mm / 2.0 + h_cone_mm / 2.0
        Dim A_total_mm2 As Double = Math.PI * Rc_mm * Rc_mm
        Dim Sd_cm2 As Double = A_total_mm2 / 100.0
        tbConeSd.Text = Sd_cm2.ToString("F1") & " cm²"
    End Sub

    Private Sub LinkDesign_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        If Not IsLoaded Then Return
        RaiseEvent LinkDesignChanged(Me.IsLinkDesign)
    End Sub

    Private Sub LinkSpider_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        If Not IsLoaded Then Return
        RaiseEvent LinkSpiderChanged(Me.IsLinkSpider)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════════════
    ' "Drawing" buttons
    ' ══════════════════════════════════════════════════════════════════════════════
    Private Sub DrawingSurround_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' False opens the surround drawing and True opens the cone-assembly drawing.
        ShowDrawingWindow(False)
    End Sub

    Private Sub DrawingAssembly_Click(ByVal s As Object, ByVal e As RoutedEventArgs)
        ShowDrawingWindow(True)
    End Sub

End Class
