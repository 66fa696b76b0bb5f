Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Shell
Imports ZenbeDor.FileIO
Imports ExcelDataReader

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

    ''' <summary>
    ''' Builds the loss-parameter dialog entirely in code, pre-filled from the _defaultQl,
    ''' _defaultQmc, _defaultPFil and _defaultAutoLoss fields, and writes the edited values back
    ''' only when the user confirms with OK.
    ''' </summary>
    Private Sub btnTargets_Click(sender As Object, e As RoutedEventArgs)
        Dim win = New Window With {
                .Title = "Loss Parameters",
                .Width = 320, .Height = 280,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Background = New SolidColorBrush(Color.FromRgb(30, 41, 59)),
                .ResizeMode = ResizeMode.NoResize
            }
        ' Any failure while looking up or assigning the owner is swallowed, so the dialog still
        ' opens, just without being tied to the host window.
        Try
            win.Owner = Window.GetWindow(Me)
        Catch
        End Try

        Dim panel As New StackPanel With {.Margin = New Thickness(16)}

        ' lbl and tbx are small styling helpers applied to each caption and entry box, so all
        ' three rows share the same font, spacing and box size.
        Dim lbl = New Action(Of TextBlock)(Sub(tb)
                                               tb.Foreground = Brushes.White : tb.FontSize = 12
                                               tb.Margin = New Thickness(0, 6, 0, 2)
                                           End Sub)
        Dim tbx = New Action(Of TextBox)(Sub(tb)
                                             tb.Width = 80 : tb.Height = 22
                                             tb.HorizontalAlignment = HorizontalAlignment.Left
                                         End Sub)

        Dim ql As New TextBlock With {.Text = "Ql (Leakage Q)"}
        lbl(ql)
        ' The "G" format puts the current stored value into the box, so reopening the dialog shows
        ' whatever was last accepted.
        Dim txtQl As New TextBox With {.Text = _defaultQl.ToString("G")}
        tbx(txtQl)

        Dim qmc As New TextBlock With {.Text = "Qmc (Fill Q)"}
        lbl(qmc)
        Dim txtQmc As New TextBox With {.Text = _defaultQmc.ToString("G")}
        tbx(txtQmc)

        Dim pfill As New TextBlock With {.Text = "Fill % (0-100)"}
        lbl(pfill)
        Dim txtPFil As New TextBox With {.Text = _defaultPFil.ToString("G")}
        tbx(txtPFil)

        Dim chkAuto As New CheckBox With {
            .Content = "Auto-calculate Qmc from volume and fill",
            .Foreground = Brushes.White,
            .IsChecked = _defaultAutoLoss,
            .Margin = New Thickness(0, 10, 0, 6)
        }

        Dim bp = New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 12, 0, 0)}
        Dim bOK = New Button With {.Content = "OK", .Width = 70, .Height = 26, .Margin = New Thickness(0, 0, 8, 0)}
        Dim bCa = New Button With {.Content = "Cancel", .Width = 70, .Height = 26}

        ' Setting DialogResult closes the modal window and becomes the value returned by
        ' ShowDialog below.
        AddHandler bOK.Click, Sub() win.DialogResult = True
        AddHandler bCa.Click, Sub() win.DialogResult = False
        bp.Children.Add(bOK) : bp.Children.Add(bCa)

        panel.Children.Add(ql) : panel.Children.Add(txtQl)
        panel.Children.Add(qmc) : panel.Children.Add(txtQmc)
        panel.Children.Add(pfill) : panel.Children.Add(txtPFil)
        panel.Children.Add(chkAuto)
        panel.Children.Add(bp)
        win.Content = panel

        ' ShowDialog returns a nullable Boolean; only an explicit True from OK applies the edits,
        ' so Cancel or closing the window leaves every default untouched.
        If win.ShowDialog() = True Then
            Dim v As Double
            ' Each field is parsed on its own with the current culture. An unparsable or
            ' out-of-range entry silently keeps the old value while the other fields still apply.
            ' For example, Ql "0" or "abc" leaves _defaultQl unchanged. The Q values must be
            ' strictly positive, but the fill percentage also accepts zero.
            If Double.TryParse(txtQl.Text, v) AndAlso v > 0 Then _defaultQl = v
            If Double.TryParse(txtQmc.Text, v) AndAlso v > 0 Then _defaultQmc = v
            If Double.TryParse(txtPFil.Text, v) AndAlso v >= 0 Then _defaultPFil = v
            ' IsChecked is nullable, and GetValueOrDefault treats an indeterminate state as False.
            _defaultAutoLoss = chkAuto.IsChecked.GetValueOrDefault()
            ' Recalculates after any confirmed dialog, even if every value was rejected or
            ' unchanged.
            Calculate()
        End If
    End Sub


    Private Sub btnSPLScreen_Click(sender As Object, e As RoutedEventArgs)
        ' Toggle the caption between 2.83V and 1W·1M; sync the output unit display
        Dim tb = TryCast(DirectCast(sender, Button).Content, TextBlock)
        If tb Is Nothing Then Return
        ' The button's own caption text holds the current mode, so the check on "2.83V" decides
        ' which way to flip. Only _lastRes is consulted, so vented or band-pass results do not
        ' refresh this display here.
        If tb.Text.Contains("2.83V") Then
            tb.Text = "SPL 1W·1M"
            If _lastRes IsNot Nothing AndAlso _lastRes.IsValid Then
                lblSPLo283Disp.Text = ReverseCalcs.AutoRound(_lastRes.SPL1W)
            End If
        Else
            tb.Text = "SPL 2.83V"
            If _lastRes IsNot Nothing AndAlso _lastRes.IsValid Then
                lblSPLo283Disp.Text = ReverseCalcs.AutoRound(_lastRes.SPL283)
            End If
        End If
    End Sub

    Private Sub btnVasToggle_Click(sender As Object, e As RoutedEventArgs)
        ' Toggle Vas display between litres and cubic feet
        _vasShowCuft = Not _vasShowCuft
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        If _lastRes IsNot Nothing AndAlso _lastRes.IsValid Then
            lblVasDisp.Text = If(_vasShowCuft,
                              ReverseCalcs.AutoRound(_lastRes.VasCuft),
                              ReverseCalcs.AutoRound(_lastRes.VasL))
        ElseIf _lastVentedRes IsNot Nothing AndAlso _lastVentedRes.IsValid Then
            lblVasDisp.Text = If(_vasShowCuft,
                              ReverseCalcs.AutoRound(_lastVentedRes.VasCuft),
                              ReverseCalcs.AutoRound(_lastVentedRes.VasL))
        ElseIf _lastBPRes IsNot Nothing AndAlso _lastBPRes.IsValid Then
            lblVasDisp.Text = If(_vasShowCuft,
                              ReverseCalcs.AutoRound(_lastBPRes.VasCuft),
                              ReverseCalcs.AutoRound(_lastBPRes.VasL))
        End If
    End Sub

    Private Sub btnGraphToggle_Checked(sender As Object, e As RoutedEventArgs)
        _graphOn = True
        ' The null check lets the handler run harmlessly if the event fires before pnlGraphArea
        ' has been assigned. Plotting is skipped until a calculation has succeeded.
        If pnlGraphArea IsNot Nothing Then
            pnlGraphArea.Visibility = Visibility.Visible
            If _calculationIsOK Then
                Calculate()
            End If
        End If
    End Sub

    Private Sub btnGraphToggle_Unchecked(sender As Object, e As RoutedEventArgs)
        _graphOn = False
        ' Unchecking does not hide the graph area; it is redrawn as empty graphs instead.
        If pnlGraphArea IsNot Nothing Then
            DrawEmptyGraphs()
        End If
    End Sub

    Private Sub btnFreqGraphdB_Click(sender As Object, e As RoutedEventArgs)
        ' The index wraps back to zero past the last entry. For example, with four entries, index
        ' 3 becomes 0.
        _dbDivIndex = (_dbDivIndex + 1) Mod DB_DIV_VALUES.Length
        btnFreqGraphdB.Content = DB_DIV_VALUES(_dbDivIndex).ToString() & " dB"
        If _calculationIsOK Then Calculate()
    End Sub

    Private Sub btnOhmsPerDiv_Click(sender As Object, e As RoutedEventArgs)
        _ohmsDivIndex = (_ohmsDivIndex + 1) Mod OHMS_DIV_VALUES.Length
        Dim v = OHMS_DIV_VALUES(_ohmsDivIndex)
        ' A zero entry in OHMS_DIV_VALUES is shown with the "A Ω" caption rather than as a number.
        btnOhmsPerDiv.Content = If(v = 0, "A Ω", v.ToString("G") & " Ω")
        If _calculationIsOK Then Calculate()
    End Sub

    Private Sub btnPowerScale_Click(sender As Object, e As RoutedEventArgs)
        ' The scale button only reacts in excursion mode (1); in the other power modes a click
        ' does nothing.
        If _powerMode = 1 Then
            _excursionScaleIndex = (_excursionScaleIndex + 1) Mod EXCURSION_SCALES.Length
            Dim v = EXCURSION_SCALES(_excursionScaleIndex) ' tenths
            If v = 0 Then
                btnPowerScale.Content = "A mm"
            Else
                ' EXCURSION_SCALES holds tenths of a millimetre, so 5 gives 0.5 and the caption
                ' "0.5 mm", while 20 gives 2.0 and the caption "2 mm". The formatting here must
                ' match the mode 1 branch of SyncPowerModeCaption.
                Dim mm = v / 10.0
                btnPowerScale.Content = If(mm < 1, mm.ToString("F1") & " mm", mm.ToString("F0") & " mm")
            End If
            If _calculationIsOK Then Calculate()
        End If
    End Sub

    Private Sub btnFreqLow_Click(sender As Object, e As RoutedEventArgs)
        _freqLowIndex = (_freqLowIndex + 1) Mod FREQ_LOW_VALUES.Length
        Dim t = FREQ_LOW_VALUES(_freqLowIndex).ToString()
        ' The three low-frequency buttons share one index, so all their captions are updated
        ' together.
        btnFreqLow0.Content = t : btnFreqLow1.Content = t : btnFreqLow2.Content = t
        If _calculationIsOK Then Calculate()
    End Sub

    Private Sub btnFreqHigh_Click(sender As Object, e As RoutedEventArgs)
        _freqHighIndex = (_freqHighIndex + 1) Mod FREQ_HIGH_VALUES.Length
        Dim v = FREQ_HIGH_VALUES(_freqHighIndex)
        ' Integer division truncates, so 20000 shows as "20K" and 1500 would show as "1K".
        Dim t = If(v >= 1000, (v \ 1000).ToString() & "K", v.ToString())
        btnFreqHigh0.Content = t : btnFreqHigh1.Content = t : btnFreqHigh2.Content = t
        If _calculationIsOK Then Calculate()
    End Sub

    Private Sub HighlightFreqButtons(buttons As Button(), active As Button)
        ' Only the most recently reset button glows; others use default border
        Dim defBrush As New SolidColorBrush(Color.FromRgb(71, 85, 105))
        Dim actBrush As New SolidColorBrush(Color.FromRgb(56, 189, 248))
        For Each b In buttons
            b.BorderBrush = If(b Is active, actBrush, defBrush)
        Next
    End Sub


    Private Sub btnFreqResponseType_Click(sender As Object, e As RoutedEventArgs)
        ' Flips the mode, then rebuilds the caption before recalculating.
        _freqShowPhase = Not _freqShowPhase
        ApplyFreqPhaseCaption()
        If _calculationIsOK Then Calculate()
    End Sub

    Private Sub ApplyFreqPhaseCaption()
        If _freqShowPhase Then
            ' Two-span label: "Frequency" in green, " / Phase Response" in cyan
            Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim tF As New TextBlock With {.Text = "Frequency",
                .Foreground = New SolidColorBrush(Color.FromRgb(&H0, &HCC, &H0))}
            Dim tP As New TextBlock With {.Text = " / Phase Response",
                .Foreground = New SolidColorBrush(Colors.Cyan)}
            sp.Children.Add(tF) : sp.Children.Add(tP)
            btnFreqResponseType.Content = sp
        Else
            btnFreqResponseType.Content = "Frequency Response"
            ' Only the plain caption sets Foreground, which gives the string content the same
            ' green as the "Frequency" span.
            btnFreqResponseType.Foreground = New SolidColorBrush(Color.FromRgb(&H0, &HCC, &H0))
        End If
    End Sub

    Private Sub btnImpedResponseType_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub btnPowerResponseType_Click(sender As Object, e As RoutedEventArgs)
        ' Cycles through modes 0 to 1 to 2 and back. When the enclosure has no vent, mode 2 is
        ' skipped straight to 0; for example, from mode 1 on a type that is not listed, the next
        ' click goes to 0.
        _powerMode = (_powerMode + 1) Mod 3
        ' Skip velocity mode if the enclosure type has no port or vent
        If _powerMode = 2 AndAlso Not TypeHasVents() Then _powerMode = 0
        SyncPowerModeCaption()
        If _calculationIsOK Then Calculate()
    End Sub

    Private Function PowerIsLog() As Boolean
        ' Mode 0 is the displacement-limited power mode, and only that mode reports True.
        Return _powerMode = 0
    End Function

    Private Function TypeHasVents() As Boolean
        ' Returns True if the current enclosure type has a port or vent
        Select Case GetSelectedEnclosureType()
            Case EnclosureType.Vented,
                 EnclosureType.PassiveRadiator,
                 EnclosureType.Bandpass1Vent,
                 EnclosureType.Bandpass2Vents,
                 EnclosureType.AugmentedPR
                Return True
            ' Every enclosure type not listed above, including any added later, is treated as
            ' having no vent.
            Case Else
                Return False
        End Select
    End Function

    Private Sub SyncPowerModeCaption()
        ' Keep the graph label and scale button caption in lock-step
        Select Case _powerMode
            Case 0
                btnPowerResponseType.Content = "Displacement Limited Power Handling"
                btnPowerScale.Content = "1K W"
            Case 1
                btnPowerResponseType.Content = "Excursion (mm)"
                If _excursionScaleIndex = 0 Then
                    btnPowerScale.Content = "A mm"
                Else
                    Dim mm = EXCURSION_SCALES(_excursionScaleIndex) / 10.0
                    btnPowerScale.Content = If(mm < 1, mm.ToString("F1") & " mm", mm.ToString("F0") & " mm")
                End If
            Case 2
                btnPowerResponseType.Content = "Vent Velocity (m/s)"
                btnPowerScale.Content = "A m/s"
        End Select
    End Sub

End Class
