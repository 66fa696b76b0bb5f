Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' =========================================================================
    '   • L(i) — Le(x=0,i) coil-inductance-vs-current generator & window.
    '   • NLC — suspension "Kms window": spider / surround / driver Kms(x), the driver
    '     compliance Cms(x) = 1/Kms(x), plus the derived system Fs(x) and Qts(x).
    ' =========================================================================

    ' Number of stroke points each NLC curve is sampled at.
    ' Title-bar font size of the popup chart windows.

    ' =========================================================================
    ' L(i) — Le(x=0,i) COIL-INDUCTANCE-VS-CURRENT WINDOW
    '   The voice-coil inductance (mH) with the coil at rest, plotted against the
    '   coil current (+i = saturating/aiding).
    ' =========================================================================

    ' Build a LiModelResult from the most recent motor solution (BH-standard or BH+CYoke).
    Private Function TryComputeLiModel(designData As DesignTabData, ByRef res As Calculations.LiModelResult, ByRef errMsg As String) As Boolean
        ' Both outputs are cleared first, so every early failure returns with res still Nothing
        ' and errMsg holding only the message set on that path.
        res = Nothing : errMsg = ""

        ' A missing or empty MotorGeometry counts as "Standard", and any value other than "CYoke"
        ' takes the BH branch below.
        Dim geometry As String = GetComboValue(designData, "MotorGeometry")
        If String.IsNullOrEmpty(geometry) Then geometry = "Standard"

        Dim ppd As Double = 0.0, brU As Double = 0.0
        ' The CYoke result must exist and have converged. The standard branch further down only
        ' checks that its result exists.
        If geometry = "CYoke" Then
            Dim rB As Calculations.MotorCalculatorBH_CYoke.MotorResultBH_CYoke = designData.LastBHCYokeResult
            If rB Is Nothing OrElse Not rB.Converged Then errMsg = "No L(i) yet — run a CYoke motor calculation." : Return False
            ' PoleSaturation = TopDiskSaturation for the CYoke motor
            ppd = rB.TopDiskSaturation : brU = rB.Br_Used
        Else
            ' The standard motor supplies PoleSaturation and Br_Used as the two saturation inputs
            ' (ppd, brU) for ComputeLiCurve.
            Dim rB As Calculations.MotorCalculatorBH.MotorResultBH = designData.LastBHResult
            If rB Is Nothing Then errMsg = "No L(i) yet — run a motor calculation." : Return False
            ppd = rB.PoleSaturation : brU = rB.Br_Used
        End If

        ' Coil turns are read back from the displayed output label text. A missing label or
        ' unparsable text leaves coilTurns at 0, which the next check rejects.
        Dim coilTurns As Double = 0.0
        If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("CoilTurns").Text, coilTurns)
        End If
        ' Any count below one turn fails here. Fractional counts pass and are later rounded by
        ' CInt, for example 120.5 becomes 120 under banker's rounding.
        If coilTurns < 1 Then errMsg = "No L(i) yet — coil turns not available (run a motor calculation)." : Return False

        ' L0 = Le(x) at the point nearest x=0
        Dim xArr As Double() = Nothing, leArr As Double() = Nothing
        ' TryGetActiveLeCurves supplies paired position and inductance arrays. The nearest-to-zero
        ' search below indexes both with the same index.
        If Not TryGetActiveLeCurves(designData, xArr, leArr) Then errMsg = "No L(i) yet — Le(x) not available (run a motor calculation)." : Return False
        ' The scan finds the sample closest to x = 0. Because the comparison is strict, a tie
        ' keeps the earlier index: for xs {-1, -0.25, 0.25, 1}, iZero ends at 1.
        Dim iZero As Integer = 0
        For k As Integer = 1 To xArr.Length - 1
            If Math.Abs(xArr(k)) < Math.Abs(xArr(iZero)) Then iZero = k
        Next
        Dim le0 As Double = leArr(iZero)
        ' A rest inductance of zero or less cannot scale the L(i) curve, so the model is not run.
        If le0 <= 0 Then errMsg = "No L(i) yet — Le at rest is zero." : Return False

        ' The current span passed on is ±20 times the turn count, sampled at 201 points. For
        ' example, 100 turns gives a span from -2000 to +2000, using the PPOD value and the
        ' current Li coefficients.
        Dim xMax_mm As Double = 20.0
        res = Calculations.LiModel.ComputeLiCurve(geometry, le0, CInt(coilTurns), _
                                                  ppd, brU, GetNumericValue(designData, "PPOD"), _
                                                  xMax_mm * coilTurns, 201, -xMax_mm * coilTurns, GetLiCoefficients())

        ' An unsuccessful model, or one with fewer than two points, cannot be plotted. Here res
        ' stays set, but the caller only sees False and the prefixed model message.
        If Not res.Success OrElse res.Curve.Count < 2 Then errMsg = "L(i) unavailable: " & res.ErrorMessage : Return False
        Return True
    End Function

    ' Build the L(i) info line shown on the L(i) window.
    Private Function BuildLiInfoText(res As Calculations.LiModelResult) As String
        ' A positive NI95_At means the 5% knee fell inside the computed range, so the current and
        ' ampere-turns at the knee are printed. Otherwise the line says the knee lies beyond the
        ' plotted range.
        Dim kneeTxt As String = If(res.NI95_At > 0.0, $"5% knee: {res.I95_A:F1} A ({res.NI95_At:F0} A{ChrW(183)}t)", "5% knee: beyond plotted range")
        ' Only the "TanhSigmoid" form is labelled tanh. Every other ModelForm is reported as
        ' power-sag and also gets the note that negative current is held at L0.
        Dim formTxt As String = If(res.ModelForm = "TanhSigmoid", "tanh full-flank", "power-sag")
        Dim negTxt As String = If(res.ModelForm = "TanhSigmoid", "", $"   {ChrW(8722)}i held at L0")
        ' The clamp note reads UMax afresh from GetLiCoefficients when the text is built, and it
        ' appears only when the result reports Clamped.
        Dim clampTxt As String = If(res.Clamped, $"   {ChrW(9888)} held flat past u={GetLiCoefficients().UMax:F1} validity", "")
        Return $"+i = saturating (aiding)   {formTxt}   {kneeTxt}   L0 = {res.L0_mH:F3} mH{negTxt}{clampTxt}"
    End Function

    ' Draws the L(i) chart onto the design tab's NLC_LiCanvas.  Returns False when there
    ' is no canvas or the model is unavailable.
    Private Function RefreshNLCLiCurve(designData As DesignTabData) As Boolean
        ' TryCast yields Nothing when the control is not of the expected type. Only the canvas is
        ' required; the info TextBlock is optional.
        Dim chartCanvas As Canvas = TryCast(designData.Controls("NLC_LiCanvas"), Canvas)
        Dim infoText As TextBlock = TryCast(designData.Controls("NLC_LiInfo"), TextBlock)
        If chartCanvas Is Nothing Then Return False

        Dim res As Calculations.LiModelResult = Nothing, errMsg As String = ""
        ' On failure, the old chart is replaced by a grey wrapping message and the info line is
        ' blanked. The tile therefore never shows a stale curve beside an error.
        If Not TryComputeLiModel(designData, res, errMsg) Then
            chartCanvas.Children.Clear()
            chartCanvas.Children.Add(New TextBlock() With {.Text = errMsg, .FontSize = 11, .Foreground = Brushes.Gray, _
                .Margin = New Thickness(12), .TextWrapping = TextWrapping.Wrap})
            If infoText IsNot Nothing Then infoText.Text = ""
            Return False
        End If

        ' The curve's points are split into parallel current and inductance arrays, which is the
        ' form DrawNLCurve takes.
        Dim xs_i(res.Curve.Count - 1) As Double
        Dim ys_mH(res.Curve.Count - 1) As Double
        For ii As Integer = 0 To res.Curve.Count - 1
            xs_i(ii) = res.Curve(ii).ICoil_A : ys_mH(ii) = res.Curve(ii).L_mH
        Next

        ' reuse the shared NL plotter — one data series (Le), inductance on the Y axis
        DrawNLCurve(chartCanvas, xs_i, ys_mH, "mH", Colors.LimeGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "Current / A", Nothing, Nothing, Nothing, Nothing)
        ' The info line is built from the same result that was just drawn, so the text and the
        ' chart always agree.
        If infoText IsNot Nothing Then infoText.Text = BuildLiInfoText(res)
        Return True
    End Function

    ' L(i) — Le(x=0,i) popup window; redraws while it is open whenever the design changes.
    Private Sub ShowLiCurveWindow(designData As DesignTabData)
        ' The model is computed once before any window is created. A failure shows an information
        ' box and no popup opens.
        Dim res As Calculations.LiModelResult = Nothing, errMsg As String = ""
        If Not TryComputeLiModel(designData, res, errMsg) Then
            MessageBox.Show(errMsg, "L(i)", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Setting Owner ties the popup to the main window, so WPF keeps it above its owner and
        ' closes it when the owner closes.
        Dim win As New Window() With {.Title = "L(i) — mH vs A", .Width = 700, .Height = 560, _
            .WindowStartupLocation = WindowStartupLocation.CenterScreen, .Background = Brushes.White, .Owner = Me}
        ' There are three rows: an auto-sized title, a star-sized chart row that takes the
        ' remaining height, and an auto-sized info line.
        Dim layoutGrid As New Grid : layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto}) : layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)}) : layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim titleText As New TextBlock With {.Text = "Le(x=0,i) Voice Coil Inductance  —  mH vs coil current (A)", .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold, .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(titleText, 0) : layoutGrid.Children.Add(titleText)
        ' The chart area is a fixed 640×400. ClipToBounds hides any drawing that falls outside it.
        Dim chartCanvas As New Canvas With {.Width = 640, .Height = 400, .Background = Brushes.White}
        chartCanvas.ClipToBounds = True
        Dim frame As New Border With {.BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)), .BorderThickness = New Thickness(1), .Margin = New Thickness(20, 5, 20, 5), .Child = chartCanvas}
        Grid.SetRow(frame, 1) : layoutGrid.Children.Add(frame)
        Dim infoTxt As New TextBlock With {.FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(24, 0, 24, 12), .TextWrapping = TextWrapping.Wrap}
        Grid.SetRow(infoTxt, 2) : layoutGrid.Children.Add(infoTxt)

        ' Show is non-modal, so the design stays editable while the popup is open, which the live
        ' hook below depends on.
        win.Content = layoutGrid : win.Show()

        ' data-driven redraw — redraws the L(i) curve from the data handed to it
        Dim Refresh As Action(Of Calculations.LiModelResult) = Sub(r As Calculations.LiModelResult)
            ' The closure captures this window's chartCanvas and infoTxt, so every later call
            ' redraws the same popup rather than the design tab tile.
            Dim xs_i(r.Curve.Count - 1) As Double, ys_mH(r.Curve.Count - 1) As Double
            For ii As Integer = 0 To r.Curve.Count - 1
                xs_i(ii) = r.Curve(ii).ICoil_A : ys_mH(ii) = r.Curve(ii).L_mH
            Next
            DrawNLCurve(chartCanvas, xs_i, ys_mH, "mH", Colors.LimeGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "Current / A", Nothing, Nothing, Nothing, Nothing)
            infoTxt.Text = BuildLiInfoText(r)
        End Sub
        ' The first draw reuses the result computed before the window opened, with no second model
        ' run.
        Refresh.Invoke(res)

        ' live refresh — recompute the L(i) curve and redraw it
        Dim LiLiveHook As Action = Sub()
            ' If the live recompute fails, the hook returns without drawing, so the popup keeps
            ' its last good curve and info text. The tab tile instead shows the error.
            Dim liveRes As Calculations.LiModelResult = Nothing, liveErr As String = ""
            If Not TryComputeLiModel(designData, liveRes, liveErr) Then Return
            Refresh.Invoke(liveRes)
        End Sub
        ' The hook is registered per window. The same delegate instance is removed on Closed, so a
        ' closed popup is no longer recomputed on design changes.
        designData.LiveChartRefresh.Add(LiLiveHook)
        AddHandler win.Closed, Sub()
                                   designData.LiveChartRefresh.Remove(LiLiveHook)
                               End Sub
    End Sub

    ' =========================================================================
    ' NLC — suspension "Kms window"
    '   Spider Kms(x) and surround Kms(x) are sampled from the linked Spider and
    '   Diaphragm designers, added into the driver Kms(x) and inverted into the
    '   driver compliance Cms(x) = 1 / [Kms_Spider(x) + Kms_Surround(x)].
    '   From the driver Kms(x) the system curves are derived:
    '     Fs(x)  = 159.155·√(Kms(x)/Mms)        (Kms in N/mm, Mms in g)
    '     Qts(x) = Qms(x)·Qes(x) / (Qms(x) + Qes(x))
    ' =========================================================================

    ' Samples f over the closed interval [xLo, xHi] at NLC_KmsPoints points;
    ' NaN / Infinity values become 0.  An empty interval gives an invalid curve.
    Private Shared Function SampleNLC(xLo As Double, xHi As Double, f As Func(Of Double, Double)) As NLCCurve
        Dim result As New NLCCurve()
        ' With xHi equal to or below xLo, the fresh curve is returned untouched and no arrays are
        ' allocated.
        If xHi <= xLo Then Return result
        ReDim result.Xs(NLC_KmsPoints - 1) : ReDim result.Ys(NLC_KmsPoints - 1)
        For i As Integer = 0 To NLC_KmsPoints - 1
            ' Points are evenly spaced with step (xHi - xLo)/240. For example, -6 to 6 mm gives
            ' 0.05 mm steps, and i = 240 lands on xHi.
            Dim xi As Double = xLo + (xHi - xLo) * i / (NLC_KmsPoints - 1)
            Dim yi As Double = f.Invoke(xi)
            ' Non-finite values are stored as 0. Later min/max scans, the 1/Kms inversion and the
            ' Fs formula therefore treat such points as zero stiffness.
            If Double.IsNaN(yi) OrElse Double.IsInfinity(yi) Then yi = 0.0
            result.Xs(i) = xi : result.Ys(i) = yi
        Next
        ' The range is recorded together with Valid only after every point is filled.
        result.XLo = xLo : result.XHi = xHi : result.Valid = True
        Return result
    End Function

    ' The spider's x-extent on one side: taken off the measured push / pull Kms curve
    ' when the spider uses data, else the spider result's XC50.
    Private Shared Function NLCSpiderXC50(r As Physics.SpiderResult, positive As Boolean) As Double
        ' With measured data, the push curve gives the positive side and the pull curve the
        ' negative side, each at the 0.5 level. A side whose curve is Nothing falls back to the
        ' modelled XC50.
        If r.UsingData Then
            Dim c As Physics.KmsCurve = If(positive, r.PushKms, r.PullKms)
            If c IsNot Nothing Then Return Physics.SpiderGeometry.XCfromCurve(c, 0.5, False)
        End If
        Return r.XC50
    End Function

    ' Builds the spider, surround, driver Kms(x) and driver Cms(x) curves.
    ' A section that fails leaves its curve(s) empty.
    Private Function BuildNLCSuspension(designData As DesignTabData) As NLCSuspension
        Dim s As New NLCSuspension()

        ' === Spider — Kms(x) ===
        Dim spD As SpiderDesignControl = Nothing, spP As Physics.SpiderParams = Nothing
        Dim spR As Physics.SpiderResult = Nothing
        ' The spider is used only when both its designer control and its link checkbox exist and
        ' the box is ticked. A Nothing IsChecked counts as unticked in VB.
        spD = TryGetSpiderDesignControl(designData)
        Dim spInput As CheckBox = TryGetSpiderLinkBarCheck(designData)
        If spD IsNot Nothing AndAlso spInput IsNot Nothing Then
            If spInput.IsChecked Then
                ' Result and parameters are read once here. The driver section below reuses these
                ' same spR and spP in its own sampling lambda.
                spR = spD.GetResult() : spP = spD.GetParameters()
                If spR IsNot Nothing AndAlso spP IsNot Nothing AndAlso spR.Valid Then
                    ' Each side spans 115% of the spider's x-extent, with a floor of 0.1 mm. For
                    ' example, XC50 of 8 mm on both sides gives -9.2 to 9.2 mm, and kmsEndMax
                    ' samples ±8.74 mm.
                    Try
                        ' POSITIVE x-extent
                        Dim xHi As Double = Math.Max(0.1, NLCSpiderXC50(spR, True) * 1.15)
                        ' NEGATIVE x-extent
                        Dim xLo As Double = -Math.Max(0.1, NLCSpiderXC50(spR, False) * 1.15)
                        ' Kms near both ends of the range, for the Y scale
                        Dim kmsEndMax As Double = Math.Max(Physics.SpiderGeometry.Kms_at(xHi * 0.95, spR, spP), Physics.SpiderGeometry.Kms_at(xLo * 0.95, spR, spP))
                        ' The sampler calls the spider model directly at every x, so the curve
                        ' follows the current spider result and parameters.
                        s.Spider = SampleNLC(xLo, xHi, Function(x As Double) (Physics.SpiderGeometry.Kms_at(x, spR, spP)))
                        If s.Spider.Valid Then
                            ' The Y range runs from 85% of Kms(0) up to 110% of the larger of
                            ' Kms(0) and the end stiffness. For example, Kms0 = 2 and ends at 6
                            ' give 1.7 to 6.6 N/mm.
                            s.Spider.YHi = Math.Max(kmsEndMax, spR.Kms) * 1.1
                            s.Spider.YLo = spR.Kms * 0.85
                            s.Spider.K0 = spR.Kms    ' kms0
                        End If
                    Catch ex As Exception
                        ' Any exception leaves the spider invalid, which also skips the driver and
                        ' Cms curves below.
                        s.Spider = New NLCCurve()
                    End Try
                End If
            End If
        End If

        ' === Surround — kms(x) ===
        Dim eD As EdgeDesignControl = Nothing, eR As Physics.EdgeResult = Nothing
        ' The surround needs only a linked diaphragm designer. Unlike the spider, it has no
        ' checkbox gate.
        eD = TryGetDiaphragmDesignControl(designData)
        If eD IsNot Nothing AndAlso eD.IsLinkDesign Then
            eR = eD.EdgeResult
            ' Each side spans 130% of the surround's Xmax, with a floor of 0.5 mm. For example,
            ' Xmax_pos = 5 gives xHi = 6.5.
            If eR IsNot Nothing AndAlso eR.IsValid Then
                Try
                    Dim xHi As Double = Math.Max(0.5, eR.Xmax_pos * 1.3)
                    Dim xLo As Double = -Math.Max(0.5, eR.Xmax_neg * 1.3)
                    ' With measured data, a data curve's own positive Xmax replaces the modelled
                    ' extent on that side only.
                    If eR.UsingData Then
                        If eR.PushKms IsNot Nothing AndAlso eR.PushKms.Xmax > 0.0 Then xHi = eR.PushKms.Xmax
                        If eR.PullKms IsNot Nothing AndAlso eR.PullKms.Xmax > 0.0 Then xLo = -eR.PullKms.Xmax
                    End If
                    s.Edge = SampleNLC(xLo, xHi, Function(x As Double) (Physics.EdgeGeometry.Kms_At(eR, x)))
                    If s.Edge.Valid Then
                        ' The min/max scan starts YHi at 1e-6, so an all-zero curve still gets a
                        ' positive top.
                        Dim xYHi As Double = 0.000001, xYLo As Double = Double.MaxValue
                        For Each v As Double In s.Edge.Ys : xYHi = Math.Max(xYHi, v) : xYLo = Math.Min(xYLo, v) : Next
                        ' YLo is never above zero: a minimum of 0.3 gives 0, while a negative
                        ' minimum of -0.2 gives -0.22.
                        s.Edge.YHi = xYHi * 1.1 : s.Edge.YLo = Math.Min(0.0, xYLo * 1.1)
                        s.Edge.K0 = eR.Kms
                    End If
                Catch ex As Exception
                    s.Edge = New NLCCurve()
                End Try
            End If
        End If

        ' === Driver (spider + edge), Kms_Driver(x) — [N/mm] ===
        If s.Spider.Valid AndAlso s.Edge.Valid Then
            Try
                ' The driver window is the overlap of the two ranges. For example, spider
                ' -9.2..9.2 and surround -6.5..6.5 give -6.5..6.5. Without an overlap, the driver
                ' stays as built.
                Dim xLo As Double = Math.Max(s.Spider.XLo, s.Edge.XLo)
                Dim xHi As Double = Math.Min(s.Spider.XHi, s.Edge.XHi)
                If xHi > xLo Then
                    ' Both models are evaluated directly at each new x rather than interpolated
                    ' from the two sampled curves, so the different grids do not matter.
                    s.Driver = SampleNLC(xLo, xHi, Function(x As Double) (Physics.SpiderGeometry.Kms_at(x, spR, spP) + _
                                                                          Physics.EdgeGeometry.Kms_At(eR, x)))
                    If s.Driver.Valid Then
                        Dim xYHi As Double = 0.000001, xYLo As Double = Double.MaxValue
                        For Each v As Double In s.Driver.Ys : xYHi = Math.Max(xYHi, v) : xYLo = Math.Min(xYLo, v) : Next
                        ' The lower bound is 85% of the smallest stiffness, floored at zero.
                        s.Driver.YHi = xYHi * 1.1 : s.Driver.YLo = Math.Max(0.0, xYLo * 0.85)
                        ' Kms(0) of the driver is the sum of the spider and surround rest values,
                        ' for example 2 + 0.5 = 2.5 N/mm.
                        s.Driver.K0 = s.Spider.K0 + s.Edge.K0
                        ' Cms(x) = 1/Kms_Driver(x) — the mechanical compliance curve
                        Dim xCms As New NLCCurve() With {.Valid = True, .Xs = s.Driver.Xs, .XLo = s.Driver.XLo, .XHi = s.Driver.XHi}
                        Dim xCmsTmp(s.Driver.Ys.Length - 1) As Double, cYHi As Double = 0.000001, cYLo As Double = Double.MaxValue
                        For i As Integer = 0 To s.Driver.Ys.Length - 1
                            ' Each point is inverted, for example 2.5 N/mm gives 0.4 mm/N.
                            ' Stiffness at or below 1e-6 maps to 0 instead of a huge compliance.
                            xCmsTmp(i) = If(s.Driver.Ys(i) > 0.000001, 1.0 / s.Driver.Ys(i), 0.0) : cYHi = Math.Max(cYHi, xCmsTmp(i)) : cYLo = Math.Min(cYLo, xCmsTmp(i))
                        Next
                        ' The rest compliance is inverted the same way, for example K0 = 2.5 gives
                        ' 0.4 mm/N, with the same zero guard.
                        xCms.Ys = xCmsTmp : xCms.YHi = cYHi * 1.1 : xCms.YLo = Math.Max(0.0, cYLo * 0.85) : xCms.K0 = If(s.Driver.K0 > 0.000001, 1.0 / s.Driver.K0, 0.0)
                        s.Cms = xCms
                    End If
                End If
            Catch ex As Exception
                ' A failure here clears both driver and Cms but leaves the spider and surround
                ' curves already built.
                s.Driver = New NLCCurve()
                s.Cms = New NLCCurve()
            End Try
        End If
        ' Each section writes only its own curve, so one failing section never blanks another.
        Return s
    End Function

    ' Draws the 4 suspension curves into the tile canvases.
    Private Function RefreshNLCSuspension(designData As DesignTabData) As Boolean
        ' The suspension is rebuilt from the designers' current state on every refresh. Nothing is
        ' cached between calls.
        Dim nlcS As NLCSuspension = BuildNLCSuspension(designData)

        ' A canvas that is missing or not a Canvas is skipped. An invalid curve clears its canvas,
        ' so a tile never keeps an outdated plot.
        Dim updateTile = Sub(tileName As String, canvasName As String, curve As NLCCurve, unit As String, clr As Color)
                             Dim tileCanvas As Canvas = TryCast(designData.Controls(canvasName), Canvas)
                             If tileCanvas Is Nothing Then Return
                             Dim tile = TryCast(designData.Controls(tileName), UIElement)
                             If tile IsNot Nothing Then tile.Visibility = If(curve.Valid, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                             If curve.Valid Then
                                 DrawNLCurve(tileCanvas, curve.Xs, curve.Ys, unit, clr, Nothing, Nothing, Nothing, False, Nothing, Nothing, "Coil position x / mm", Nothing, Nothing, Nothing, Nothing)
                             Else
                                 tileCanvas.Children.Clear()
                             End If
                         End Sub

        ' Driver Kms and Cms are plotted on the driver's overlap window; spider and surround use
        ' their own ranges.
        updateTile.Invoke("NLC_KmsDriverTile", "NLC_KmsDriverCanvas", nlcS.Driver, "N/mm", Colors.MediumBlue)
        updateTile.Invoke("NLC_CmsDriverTile", "NLC_CmsDriverCanvas", nlcS.Cms, "mm/N", Colors.DarkCyan)
        updateTile.Invoke("NLC_KmsSpiderTile", "NLC_KmsSpiderCanvas", nlcS.Spider, "N/mm", Colors.DarkOrange)
        updateTile.Invoke("NLC_KmsEdgeTile", "NLC_KmsEdgeCanvas", nlcS.Edge, "N/mm", Colors.SeaGreen)

        ' Reports success when either the spider or the surround was built, even if the driver and
        ' Cms curves could not be made.
        Return (nlcS.Spider.Valid OrElse nlcS.Edge.Valid)
    End Function

    ' Pops up the chart window of one suspension curve ("Driver", "Cms", "Spider" or the surround).
    Private Sub ShowNLCKmsWindow(designData As DesignTabData, which As String)
        ' This build only checks that the requested curve exists before opening the window; the
        ' same result is then used for the first draw.
        Dim nlcS As NLCSuspension = BuildNLCSuspension(designData)

        ' An invalid curve shows an information box and no popup opens.
        Dim knlc As NLCCurve = PickNLCCurve(nlcS, which)
        If Not knlc.Valid Then
            MessageBox.Show("No curve yet — link the Spider and Diaphragm designers to Initial Design.", "Suspension", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim xTitle As String, yUnits As String, yClr As Color
        ' Any name other than the three listed falls to the surround, matching the Case Else in
        ' PickNLCCurve.
        Select Case which
            Case "Driver"
                xTitle = "Driver Kms(x) — spider + surround" : yUnits = "N/mm" : yClr = Colors.MediumBlue
            Case "Cms"
                xTitle = "Driver Cms(x) — mechanical compliance" : yUnits = "mm/N" : yClr = Colors.DarkCyan
            Case "Spider"
                xTitle = "Spider Kms(x)" : yUnits = "N/mm" : yClr = Colors.DarkOrange
            Case Else
                xTitle = "Surround Kms(x)" : yUnits = "N/mm" : yClr = Colors.SeaGreen
        End Select

        Dim win As New Window() With {.Title = xTitle, .Width = 700, .Height = 560, _
            .WindowStartupLocation = WindowStartupLocation.CenterScreen, .Background = Brushes.White, .Owner = Me}
        Dim layoutGrid As New Grid()
        layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        layoutGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim titleText As New TextBlock With {.Text = xTitle, .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold, _
                                             .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(0, 10, 0, 5)}
        Grid.SetRow(titleText, 0) : layoutGrid.Children.Add(titleText)

        Dim xCanvas As New Canvas With {.Width = 640, .Height = 400, .Background = Brushes.White}
        xCanvas.ClipToBounds = True

        Dim frame As New Border With {.BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)), .BorderThickness = New Thickness(1), _
                                      .Margin = New Thickness(20, 5, 20, 5), .Child = xCanvas}
        Grid.SetRow(frame, 1) : layoutGrid.Children.Add(frame)

        Dim xInfoText As New TextBlock With {.FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(24, 0, 24, 12), .TextWrapping = TextWrapping.Wrap}
        Grid.SetRow(xInfoText, 2) : layoutGrid.Children.Add(xInfoText)

        ' Non-modal, so live refreshes can redraw the popup while the design is edited.
        win.Content = layoutGrid : win.Show()

        ' Data-driven redraw.
        Dim Refresh As Action(Of NLCSuspension) = Sub(s As NLCSuspension)
                                                      ' If a refresh finds the curve invalid, the old plot
                                                      ' stays on the canvas while the info line turns
                                                      ' empty.
                                                      Dim xN As NLCCurve = PickNLCCurve(s, which)
                                                      If xN.Valid Then
                                                          DrawNLCurve(xCanvas, xN.Xs, xN.Ys, yUnits, yClr, Nothing, Nothing, Nothing, False, Nothing, Nothing, "Coil position x / mm", Nothing, Nothing, Nothing, Nothing)
                                                      End If
                                                      xInfoText.Text = BuildNLCSuspensionInfo(s, which)
                                                  End Sub
        Refresh.Invoke(nlcS)

        ' live refresh — rebuild the suspension curves and redraw
        Dim nlcSysHook As Action = Sub()
                                       ' Each design change rebuilds all four suspension curves
                                       ' and redraws only the one this window shows.
                                       Refresh.Invoke(BuildNLCSuspension(designData))
                                   End Sub
        ' The same delegate instance is removed on Closed, so the closed window stops being
        ' rebuilt.
        designData.LiveChartRefresh.Add(nlcSysHook)
        AddHandler win.Closed, Sub()
                                   designData.LiveChartRefresh.Remove(nlcSysHook)
                               End Sub
    End Sub

    ' Picks the suspension curve named by which.
    Private Shared Function PickNLCCurve(s As NLCSuspension, which As String) As NLCCurve
        ' Any unrecognised name, including Nothing, returns the surround curve.
        Select Case which
            Case "Driver" : Return s.Driver
            Case "Cms" : Return s.Cms
            Case "Spider" : Return s.Spider
            Case Else : Return s.Edge
        End Select
    End Function

    ' Info text shown under a suspension curve's chart.
    Private Function BuildNLCSuspensionInfo(s As NLCSuspension, which As String) As String
        Dim knlc As NLCCurve = PickNLCCurve(s, which)
        ' An invalid curve yields empty text, which blanks the info line during a live refresh.
        If Not knlc.Valid Then Return ""
        ' The "+" is literal, so a window of -6.5..6.5 reads "x -6.5 to +6.5 mm".
        Dim rgeTxt As String = $"x {knlc.XLo:F1} to +{knlc.XHi:F1} mm"
        Select Case which
            Case "Driver"
                ' The driver line repeats both rest stiffnesses, which add up to its own Kms(0).
                Return $"Kms(0) = {knlc.K0:F3} N/mm   " & _
                    $"(spider {s.Spider.K0:F3} + surround {s.Edge.K0:F3})   {rgeTxt}   " & _
                    "window = overlap of the two designer plots"
            Case "Cms"
                ' Compliance is printed with four decimals, since values are small, for example
                ' 0.4000 mm/N.
                Return $"Cms(0) = {knlc.K0:F4} mm/N   = 1 / Kms(x)   {rgeTxt}"
            Case "Spider"
                Return $"Kms(0) = {knlc.K0:F3} N/mm   spider alone   {rgeTxt}   " & _
                    "same window as the Spider tab"
            Case Else
                Return $"Kms(0) = {knlc.K0:F3} N/mm   surround alone   {rgeTxt}   " & _
                    "same window as the Diaphragm tab"
        End Select
    End Function

    ' Linear interpolation through (Xs, Ys) data, held flat beyond both ends.
    Private Shared Function NLCInterp(xs() As Double, ys() As Double, x As Double) As Double
        ' Fewer than two points gives 0. The search below expects xs ascending, with ys at least
        ' as long as xs.
        If xs Is Nothing OrElse ys Is Nothing OrElse xs.Length < 2 Then Return 0.0
        ' Outside the data, the end values are held, so Bl beyond its measured span stays at the
        ' edge value.
        If x <= xs(0) Then Return ys(0)
        If x >= xs(xs.Length - 1) Then Return ys(ys.Length - 1)
        ' This is a linear search for the bracketing segment. For xs {0, 1, 2}, ys {1, 3, 7} and x
        ' = 1.5, the result is 3 + 4·0.5 = 5.
        For i As Integer = 0 To xs.Length - 2
            If x >= xs(i) AndAlso x <= xs(i + 1) Then
                Dim dx As Double = xs(i + 1) - xs(i)
                ' A zero-width segment from a duplicated x returns the left value instead of
                ' dividing by zero.
                If Math.Abs(dx) < 0.000000001 Then Return ys(i)
                Return ys(i) + (ys(i + 1) - ys(i)) * (x - xs(i)) / dx
            End If
        Next
        ' This is reached only when no segment brackets x, for example a NaN x, whose comparisons
        ' are all false, or xs that are not ascending.
        Return ys(ys.Length - 1)
    End Function

    ' Builds the NLC system curves from the driver Kms(x):
    '   Fs(x)  = 159.155·√(Kms(x)/Mms)                     [Hz]
    '   Qms(x) = Qms0·Fs(x)/Fs(0)
    '   Qes(x) = 2·π·Fs(x)·Mms·Re / Bl(x)²
    '   Qts(x) = Qms(x)·Qes(x) / (Qms(x) + Qes(x))
    Private Function BuildNLCSystem(designData As DesignTabData, s As NLCSuspension) As NLCSystem
        Dim sys As New NLCSystem()
        ' Without a valid driver curve the system object is returned empty, with no Fs or Qts.
        If s Is Nothing OrElse Not s.Driver.Valid Then Return sys

        ' the driver moving mass Mms [g]
        If designData.OutputLabels.ContainsKey("MmsFA") AndAlso designData.OutputLabels("MmsFA") IsNot Nothing Then Double.TryParse(designData.OutputLabels("MmsFA").Text, sys.Mms_g)

        ' the coil DC resistance Re [ohm]
        If designData.OutputLabels.ContainsKey("ReSeries") AndAlso designData.OutputLabels("ReSeries") IsNot Nothing Then Double.TryParse(designData.OutputLabels("ReSeries").Text, sys.Re)

        ' the Qms at rest
        sys.Qms0 = GetNumericValue(designData, "Qms")

        ' A missing or unparsable moving mass leaves Mms_g at 0, so only Mms, Re and Qms0 are set
        ' and no curves are built.
        If sys.Mms_g <= 0.001 Then Return sys

        ' Fs(x)
        Dim n As Integer = s.Driver.Xs.Length
        ' 159.155 comes from converting N/mm to N/m (×1000) and g to kg (÷1000), then dividing by
        ' 2π. For example, Kms = 2.5 N/mm and Mms = 20 g give 159.155·√0.125 ≈ 56.3 Hz.
        Dim xFs() As Double = New Double(n - 1) {}
        Dim axFsYLo As Double = Double.MaxValue, axFsYHi As Double = Double.MinValue
        For i As Integer = 0 To n - 1
            Dim K As Double = s.Driver.Ys(i)
            ' a zero Kms gives fs = 0.0
            If K > 0.000001 Then xFs(i) = 159.155 * Math.Sqrt(K / sys.Mms_g) Else xFs(i) = 0.0
            axFsYLo = Math.Min(axFsYLo, xFs(i)) : axFsYHi = Math.Max(axFsYHi, xFs(i))
        Next
        ' Fs shares the driver's x samples. Its Y range is 90% of the minimum, floored at zero, up
        ' to 110% of the maximum.
        sys.Fs = New NLCCurve() With {.Valid = True, .Xs = s.Driver.Xs, .Ys = xFs, .XLo = s.Driver.XLo, .XHi = s.Driver.XHi, _
                                      .YLo = Math.Max(0.0, axFsYLo * 0.9), .YHi = axFsYHi * 1.1}

        ' Fs(0) = resonance at the sample point nearest x = 0
        Dim midLo As Integer = 0
        For k As Integer = 1 To n - 1
            If Math.Abs(s.Driver.Xs(k)) < Math.Abs(s.Driver.Xs(midLo)) Then midLo = k
        Next
        sys.Fs0 = xFs(midLo) : sys.Fs.K0 = sys.Fs0

        ' Bl(x) — needed for Qts(x)
        Dim xBlX() As Double = Nothing, xBlY() As Double = Nothing
        ' Without Bl curves, the result keeps Fs but HaveBl stays False and Qts is not built.
        If Not TryGetActiveBLCurves(designData, xBlX, xBlY) Then Return sys
        ' Re, Qms0 and Fs0 must exceed 0.001. Fs0 is the divisor of the Qms scaling below.
        If sys.Re <= 0.001 OrElse sys.Qms0 <= 0.001 OrElse sys.Fs0 <= 0.001 Then Return sys
        sys.HaveBl = True

        ' Qes uses the moving mass in kilograms, for example 20 g becomes 0.02.
        Dim xMmsKg As Double = sys.Mms_g / 1000.0
        Dim xQts() As Double = New Double(n - 1) {}
        Dim axQtsLo As Double = Double.MaxValue, axQtsHi As Double = Double.MinValue
        For i As Integer = 0 To n - 1
            ' Bl is interpolated onto the driver grid and held flat beyond the ends of its own
            ' range.
            Dim iBl As Double = NLCInterp(xBlX, xBlY, s.Driver.Xs(i))   ' Bl at x
            ' Qms scales with the resonance ratio. For example, Qms0 = 3 with Fs = 60 Hz against
            ' Fs0 = 50 Hz gives 3.6.
            Dim iRes As Double = sys.Qms0 * xFs(i) / sys.Fs0              ' Qms(x)
            Dim iLes As Double = 0.0                                      ' Qes(x)
            ' For example, Fs = 50, Mms = 0.02 kg, Re = 6 and Bl = 6 give 2π·50·0.02·6/36 ≈ 1.047.
            ' A Bl at or below 1e-6 leaves Qes at 0.
            If iBl > 0.000001 Then iLes = 2.0 * Math.PI * xFs(i) * xMmsKg * sys.Re / (iBl * iBl)
            Dim iQts As Double = 0.0                                      ' Qts(x)
            ' This is the parallel combination of the two Qs, so 3 and 1.047 give 3.141/4.047 ≈
            ' 0.776. A zero in either factor gives Qts = 0.
            If iRes > 0.000001 AndAlso iLes > 0.000001 Then iQts = iRes * iLes / (iRes + iLes)
            xQts(i) = iQts
            axQtsLo = Math.Min(axQtsLo, iQts) : axQtsHi = Math.Max(axQtsHi, iQts)
        Next
        ' The rest value is taken at midLo, the sample nearest x = 0, so Fs0 and this K0 belong
        ' to the rest position even when XLo differs from -XHi.
        sys.Qts = New NLCCurve() With {.Valid = True, .Xs = s.Driver.Xs, .Ys = xQts, .XLo = s.Driver.XLo, .XHi = s.Driver.XHi, _
                                       .YLo = Math.Max(0.0, axQtsLo * 0.9), .YHi = axQtsHi * 1.1, .K0 = xQts(midLo)}

        ' On this path both Fs and Qts are built and HaveBl is True.
        Return sys
    End Function

End Class
