Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Win32
Imports ZenbeDor.Physics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Color = System.Windows.Media.Color
Imports Line = System.Windows.Shapes.Line

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

#Region "UI layout"

    ' Updates which parameter rows (labels and displays) are visible and sets their label texts.
    ' Mapping:
    '   Param 1  -> lblEnc1Disp / lblEnc1Label
    '   Param 2  -> lblEnc2Disp / lblEnc2Label
    '   Param 3  -> lblEnc3Disp / lblEnc3Label
    '   Param 4  -> lblEnc4Disp / lblEnc4Label
    '   Param 5  -> lblEnc5Disp / lblEnc5Label
    '   Param 6  -> lblEnc6Disp / lblEnc6Label
    '   Param 7  -> lblEnc7Disp / lblEnc7Label
    Private Sub UpdateEnclosureUI()
        ' The selected enclosure type drives everything below. Each Case only overrides the
        ' defaults that follow, so a type matched by no Case keeps the volume and Qtc rows and
        ' hides all seven parameter rows.
        Dim et = GetSelectedEnclosureType()

        ' Defaults
        Dim showTotalVol As Boolean = True
        Dim totalVolLabel As String = "Box Volume (ft³)"
        Dim showQtRipple As Boolean = True
        Dim qtrLabel As String = "Qtc"
        Dim showF3HighRow As Boolean = False
        Dim showVentAlign As Boolean = False
        Dim showPRSdPR As Boolean = False
        Dim showEQBoost As Boolean = False
        Dim showAmpZ As Boolean = False
        Dim p1 As String = "", p2 As String = "", p3 As String = ""
        Dim p4 As String = "", p5 As String = "", p6 As String = "", p7 As String = ""
        ' e1..e7 are row switches passed to ShowEnclosureRows, where 1 shows a row and any other
        ' value collapses it. p1..p7 are the matching label texts.
        Dim e1 As Integer = 0, e2 As Integer = 0, e3 As Integer = 0, e4 As Integer = 0, e5 As Integer = 0, e6 As Integer = 0, e7 As Integer = 0

        Dim showVentDia As Boolean = False
        Dim showVentDia2 As Boolean = False
        Dim ventDiaLabel As String = "Vent Dia (in)"

        Select Case et
            Case EnclosureType.InfiniteBaffle
                ' An infinite baffle has no box, so the volume row is hidden. The ripple row is
                ' relabelled Qts.
                showTotalVol = False
                qtrLabel = "Qts"
                p1 = "Pemax" : e1 = 1

            Case EnclosureType.Sealed
                p1 = "Alpha" : e1 = 1
                p2 = "Pemax" : e2 = 1

            Case EnclosureType.Vented
                ' Vented, passive radiator and tapped or transmission line types hide the
                ' Qtc/ripple row. Vented and PR types show the alignment row instead.
                showQtRipple = False
                showVentAlign = True
                showVentDia = True
                p1 = "Alpha" : e1 = 1
                p2 = "Fb (Hz)" : e2 = 1
                p3 = "Pemax" : e3 = 1
                p4 = "Ripple (dB)" : e4 = 1
                p5 = "Vent D×L (in)" : e5 = 1

            ' PassiveRadiator and AugmentedPR share one layout. They are also grouped together
            ' when the graphs are redrawn on resize.
            Case EnclosureType.PassiveRadiator,
                EnclosureType.AugmentedPR
                showQtRipple = False
                showVentAlign = True
                showPRSdPR = True
                p1 = "Alpha" : e1 = 1
                p2 = "Fb (Hz)" : e2 = 1
                p3 = "PR Mass (g)" : e3 = 1
                p4 = "Fp (Hz)" : e4 = 1
                p5 = "Pemax" : e5 = 1

            Case EnclosureType.Bandpass1Vent
                ' For bandpass types the volume row holds the total of the front and rear
                ' chambers, and the ripple row is reused for ripple in dB.
                totalVolLabel = "Total Volume (ft³)"
                qtrLabel = "Ripple (dB)"
                showF3HighRow = True
                showVentDia = True
                p1 = "Front Vol (ft³)" : e1 = 1
                p2 = "Rear Vol (ft³)" : e2 = 1
                p3 = "Fc (Hz)" : e3 = 1
                p4 = "Pemax" : e4 = 1
                p5 = "System SPL" : e5 = 1
                p6 = "Vent D×L (in)" : e6 = 1

            Case EnclosureType.Bandpass2Vents
                totalVolLabel = "Total Volume (ft³)"
                qtrLabel = "Ripple (dB)"
                showF3HighRow = True
                showVentDia = True
                ' Only the two-vent bandpass shows the second vent diameter row. The first row is
                ' relabelled as the front vent.
                showVentDia2 = True
                ventDiaLabel = "Front Vent Dia (in)"
                p1 = "Front Vol (ft³)" : e1 = 1
                p2 = "Rear Vol (ft³)" : e2 = 1
                p3 = "Fb Front (Hz)" : e3 = 1
                p4 = "Fb Rear (Hz)" : e4 = 1
                p5 = "Pemax" : e5 = 1
                p6 = "F Vent D×L (in)" : e6 = 1
                p7 = "R Vent D×L (in)" : e7 = 1

            Case EnclosureType.SealedActiveEQ
                showEQBoost = True
                p1 = "Alpha" : e1 = 1
                p2 = "EQ Boost dB" : e2 = 1
                p3 = "Pemax" : e3 = 1
                p4 = "LT f0/Q0" : e4 = 1
                p5 = "LT fp/Qp" : e5 = 1

            Case EnclosureType.HighBL
                p1 = "Alpha" : e1 = 1
                p2 = "BL target" : e2 = 1
                p3 = "EQ Boost dB" : e3 = 1
                p4 = "Pemax" : e4 = 1
                p5 = "LT f0/Q0" : e5 = 1
                p6 = "LT fp/Qp" : e6 = 1

            Case EnclosureType.CurrentOptBW
                showAmpZ = True
                p1 = "Alpha" : e1 = 1
                p2 = "Re target" : e2 = 1
                p3 = "Pemax" : e3 = 1

            Case EnclosureType.TransmissionLine
                ' The volume row is reused for a length in metres on the line and horn types.
                totalVolLabel = "Line Length (m)"
                showQtRipple = False
                p1 = "Fq (Hz)" : e1 = 1
                p2 = "Pemax" : e2 = 1

            Case EnclosureType.TappedHorn
                totalVolLabel = "Horn Length (m)"
                showQtRipple = False
                p1 = "F low (Hz)" : e1 = 1
                p2 = "Pemax" : e2 = 1
        End Select

        ' ---- Total Volume / Length row ----
        Dim tvPanel As StackPanel = TryCast(txtTargetTotalVol.Parent, StackPanel)
        ' The row is found through the parent of its TextBox. If that parent is not a StackPanel,
        ' its visibility is left unchanged, but the label text is still set.
        If tvPanel IsNot Nothing Then
            tvPanel.Visibility = If(showTotalVol, Visibility.Visible, Visibility.Collapsed)
        End If
        If showTotalVol Then lblTotalVol.Text = totalVolLabel

        ' ---- Qtc / Max ripple / Qts row ----
        Dim qrPanel As StackPanel = TryCast(txtTargetQrip.Parent, StackPanel)
        If qrPanel IsNot Nothing Then
            qrPanel.Visibility = If(showQtRipple, Visibility.Visible, Visibility.Collapsed)
            If showQtRipple Then
                ' Every TextBlock in the row's panel gets the label, so the panel is expected to
                ' hold a single caption TextBlock.
                For Each child In qrPanel.Children
                    Dim tb As TextBlock = TryCast(child, TextBlock)
                    If tb IsNot Nothing Then tb.Text = qtrLabel
                Next
            End If
        End If

        ' ---- Vented alignment row ----
        pnlVentedAlignment.Visibility =
            If(showVentAlign, Visibility.Visible, Visibility.Collapsed)

        ' ---- Sd PR row ----
        pnlPR_SdPR.Visibility = If(showPRSdPR, Visibility.Visible, Visibility.Collapsed)
        ' Defaults are filled only into blank fields, so switching types never overwrites a value
        ' the user typed. The PR area defaults to 1.5 times the parsed Sd, in the same units as
        ' the Sd field; for example, Sd 200 gives 300.
        If showPRSdPR AndAlso String.IsNullOrWhiteSpace(txtPR_SdPR.Text) Then
            Dim sd As Double
            If Double.TryParse(txtTargetSd.Text, NumberStyles.Float, CultureInfo.InvariantCulture, sd) AndAlso
               sd > 0 Then
                txtPR_SdPR.Text = (1.5 * sd).ToString("0.####", CultureInfo.InvariantCulture)
            End If
        End If

        ' ---- EQ Boost row ----
        pnlEQBoost.Visibility = If(showEQBoost, Visibility.Visible, Visibility.Collapsed)
        ' The EQ boost limit defaults to 6 and the minimum amp impedance to 2. Both are set only
        ' when their rows are shown and the fields are empty.
        If showEQBoost AndAlso String.IsNullOrWhiteSpace(txtMaxEQBoost.Text) Then txtMaxEQBoost.Text = "6"

        ' ---- Amp Z row ----
        pnlAmpZ.Visibility = If(showAmpZ, Visibility.Visible, Visibility.Collapsed)
        If showAmpZ AndAlso String.IsNullOrWhiteSpace(txtAmpMinZ.Text) Then txtAmpMinZ.Text = "2"

        ' ---- F3 High row ----
        ShowF3High(showF3HighRow)
        ' The high-corner target defaults to 200 for bandpass types, again only when the field is
        ' blank.
        If showF3HighRow AndAlso String.IsNullOrWhiteSpace(txtTargetF3High.Text) Then _
            txtTargetF3High.Text = "200"

        ' ---- Vent diameter row(s) ----
        tbVentDiaLabel.Text = ventDiaLabel
        pnlVentDia.Visibility = If(showVentDia, Visibility.Visible, Visibility.Collapsed)
        pnlVentDia2.Visibility = If(showVentDia2, Visibility.Visible, Visibility.Collapsed)

        If showVentDia OrElse showVentDia2 Then
            Dim sdM2 As Double
            If TryParseSdToM2(txtTargetSd.Text, sdM2) AndAlso sdM2 > 0 Then
                ' sdM2 is treated as an area in square metres. The square root of sdM2/π is the
                ' radius of a circle of that area, 0.8 scales it, and 39.3701 converts metres to
                ' inches. For Sd = 0.05 m²: radius 0.1262 m, times 0.8 gives 0.1009 m, which is
                ' 3.97 in and is shown as "4.0".
                Dim optDiaIn As Double = 0.8 * Math.Sqrt(sdM2 / Math.PI) * 39.3701
                Dim optStr = optDiaIn.ToString("0.0", CultureInfo.InvariantCulture)
                ' One suggested diameter fills both vent fields. Each field is filled only when
                ' its row is visible and still empty.
                If showVentDia AndAlso String.IsNullOrWhiteSpace(txtVentDia.Text) Then
                    txtVentDia.Text = optStr
                End If
                If showVentDia2 AndAlso String.IsNullOrWhiteSpace(txtVentDia2.Text) Then
                    txtVentDia2.Text = optStr
                End If
            End If
        End If

        ' Power Mode "Vel" only valid for vented-type enclosures (those with vents).
        If _powerMode = 2 AndAlso Not TypeHasVents() Then
            ' _powerMode 2 is the velocity view, which only vented types can draw. Any other type
            ' drops back to mode 0, and the caption is resynced so the button matches the mode.
            _powerMode = 0
            SyncPowerModeCaption()
        End If

        ' ---- Param 1 ----
        lblEnc1Label.Text = p1
        ' ---- Param 1..7 visibility ----
        ShowEnclosureRows(e1, e2, e3, e4, e5, e6, e7)
        ' ---- Param 2..7 labels ----
        If e2 = 1 Then lblEnc2Label.Text = p2
        ' Labels 2–7 are written only for rows that are shown, so a hidden row keeps its previous
        ' text. Label 1 is always overwritten, even when it is an empty string.
        If e3 = 1 Then lblEnc3Label.Text = p3
        If e4 = 1 Then lblEnc4Label.Text = p4
        If e5 = 1 Then lblEnc5Label.Text = p5
        If e6 = 1 Then lblEnc6Label.Text = p6
        If e7 = 1 Then lblEnc7Label.Text = p7
    End Sub

    ' Toggles visibility of the F3 High row (panel + TextBox).
    ' Both elements are always collapsed or visible together.
    Private Sub ShowF3High(show As Boolean)
        ' A single Visibility value is applied to both elements so they cannot drift apart.
        Dim vis = If(show, Visibility.Visible, Visibility.Collapsed)
        pnlF3High.Visibility = vis
        txtTargetF3High.Visibility = vis
    End Sub

    ' Toggles visibility of rows 1–7 (display + label pair).
    ' Value 1 = visible, anything else = collapsed.
    Private Sub ShowEnclosureRows(r1 As Integer, r2 As Integer, r3 As Integer, r4 As Integer, r5 As Integer,
                              Optional r6 As Integer = 0, Optional r7 As Integer = 0)
        ' Rows 6 and 7 default to 0, so a caller with only five rows leaves them collapsed.
        Dim v As Func(Of Integer, Visibility) =
        Function(r) If(r = 1, Visibility.Visible, Visibility.Collapsed)

        '   lblEnc1Disp / lblEnc1Label
        lblEnc1Disp.Visibility = v(r1) : lblEnc1Label.Visibility = v(r1)
        '   lblEnc2Disp / lblEnc2Label
        lblEnc2Disp.Visibility = v(r2) : lblEnc2Label.Visibility = v(r2)
        '   lblEnc3Disp / lblEnc3Label
        lblEnc3Disp.Visibility = v(r3) : lblEnc3Label.Visibility = v(r3)
        '   lblEnc4Disp / lblEnc4Label
        lblEnc4Disp.Visibility = v(r4) : lblEnc4Label.Visibility = v(r4)
        '   lblEnc5Disp / lblEnc5Label
        lblEnc5Disp.Visibility = v(r5) : lblEnc5Label.Visibility = v(r5)
        '   lblEnc6Disp / lblEnc6Label
        lblEnc6Disp.Visibility = v(r6) : lblEnc6Label.Visibility = v(r6)
        '   lblEnc7Disp / lblEnc7Label  (Bandpass 2 rows)
        lblEnc7Disp.Visibility = v(r7) : lblEnc7Label.Visibility = v(r7)
    End Sub

    ''' <summary>
    ''' Draws bare grids on the three graph canvases, each in its own tint. It is used whenever
    ''' there is no valid result to plot.
    ''' </summary>
    Private Sub DrawEmptyGraphs()
        DrawGrid(canvasFrequency, "#00ff00")
        DrawGrid(canvasImpedance, "#4466ff")
        DrawGrid(canvasPower, "#ff8800")
    End Sub

    Private Sub DrawGrid(targetCanvas As Canvas, colorHex As String)
        ' The canvas is cleared before the size check, so a canvas too small to draw on still ends
        ' up empty rather than keeping stale curves.
        targetCanvas.Children.Clear()  ' empty canvas → gridlines only

        ' Before layout, ActualWidth and ActualHeight are 0. The size-changed handler redraws once
        ' the canvas has a real size.
        If targetCanvas.ActualWidth < 10 OrElse targetCanvas.ActualHeight < 10 Then Return

        ' The line colour is parsed from a hex string, and one brush at 10% opacity is shared by
        ' every grid line on this canvas.
        Dim br As New SolidColorBrush(CType(ColorConverter.ConvertFromString(colorHex), Color))
        br.Opacity = 0.1

        ' width and height of canvas
        Dim w = targetCanvas.ActualWidth, h = targetCanvas.ActualHeight
        ' ten divisions horizontally (11 lines across)
        For i = 0 To 10
            ' Lines sit at equal fractions of the current size. For a 500-pixel-wide canvas, the
            ' vertical lines fall every 50 pixels, from x = 0 to x = 500.
            Dim vl As New Line() With {.X1 = i * w / 10, .Y1 = 0, .X2 = i * w / 10, .Y2 = h}
            vl.Stroke = br : vl.StrokeThickness = 1
            targetCanvas.Children.Add(vl)
        Next

        ' six divisions vertically (7 lines down)
        For i = 0 To 6
            Dim hl As New Line() With {.X1 = 0, .Y1 = i * h / 6, .X2 = w, .Y2 = i * h / 6}
            hl.Stroke = br : hl.StrokeThickness = 1
            targetCanvas.Children.Add(hl)
        Next
    End Sub

    ''' <summary>
    ''' Graphs are redrawn from the last cached inputs and results rather than by recalculating. If
    ''' the last calculation failed, or the cache for the current type is empty, only the empty
    ''' grids are drawn.
    ''' </summary>
    Private Sub GraphCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If Not _calculationIsOK Then
            DrawEmptyGraphs()
            Return
        End If
        ' The dB-per-division step comes from the table entry picked by _dbDivIndex.
        ' UpdateGraphLabels uses it to place the SPL axis.
        Dim dbprdv = DB_DIV_VALUES(_dbDivIndex)
        Select Case GetSelectedEnclosureType()
            Case EnclosureType.Bandpass1Vent, EnclosureType.Bandpass2Vents
                If _lastBPInp IsNot Nothing AndAlso _lastBPRes IsNot Nothing Then
                    ' Both bandpass types use the bandpass cache. The TwoVents flag from the
                    ' cached input, not the current type selection, tells the plot whether a
                    ' second vent exists. _powerMode = 2 asks for the velocity view.
                    ReverseCalcs.BandpassFreqResponse(_lastBPInp, _lastBPRes,
                                         canvasFrequency, canvasImpedance, canvasPower,
                                         _freqShowPhase, _impedShowPhase, PowerIsLog(),
                                         _lastBPInp.TwoVents, _powerMode = 2)
                    UpdateGraphLabels(_lastBPRes.SPLGraphZero, _lastBPRes.OhmsPerDiv, dbprdv,
                                      _lastBPRes.MaxXd, _lastBPRes.MaxVentVel)
                Else
                    DrawEmptyGraphs()
                End If
            Case EnclosureType.InfiniteBaffle
                If _lastInp IsNot Nothing AndAlso _lastRes IsNot Nothing Then
                    ' The infinite baffle shares _lastInp and _lastRes with the sealed-family
                    ' types handled in Case Else.
                    ReverseCalcs.InfiniteBaffleFreqResponse(_lastInp, _lastRes,
                                               canvasFrequency, canvasImpedance, canvasPower,
                                               _freqShowPhase, _impedShowPhase, PowerIsLog())
                    UpdateGraphLabels(_lastRes.SPLGraphZero, _lastRes.OhmsPerDiv, dbprdv, _lastRes.MaxXd)
                Else
                    DrawEmptyGraphs()
                End If
            Case EnclosureType.Vented, EnclosureType.PassiveRadiator, EnclosureType.AugmentedPR
                If _lastVentedInp IsNot Nothing AndAlso _lastVentedRes IsNot Nothing Then
                    ' Vented and both PR types share one cache. The literal True is passed in the
                    ' same argument position where the bandpass call passes its TwoVents flag.
                    ReverseCalcs.VentedFreqResponse(_lastVentedInp, _lastVentedRes,
                                       canvasFrequency, canvasImpedance, canvasPower,
                                       _freqShowPhase, _impedShowPhase, PowerIsLog(),
                                       True, _powerMode = 2)
                    UpdateGraphLabels(_lastVentedRes.SPLGraphZero, _lastVentedRes.OhmsPerDiv, dbprdv,
                                      _lastVentedRes.MaxXd, _lastVentedRes.MaxVentVel)
                Else
                    DrawEmptyGraphs()
                End If
            ' Every remaining type — Sealed, SealedActiveEQ, HighBL, CurrentOptBW,
            ' TransmissionLine and TappedHorn — is drawn with the sealed response. That call also
            ' takes the last shape and drive gains.
            Case Else
                If _lastInp IsNot Nothing AndAlso _lastRes IsNot Nothing Then
                    ReverseCalcs.SealedFreqResponse(_lastInp, _lastRes,
                                       canvasFrequency, canvasImpedance, canvasPower,
                                       _freqShowPhase, _impedShowPhase, PowerIsLog(),
                                       _lastShapeGain, _lastDriveGain)
                    UpdateGraphLabels(_lastRes.SPLGraphZero, _lastRes.OhmsPerDiv, dbprdv, _lastRes.MaxXd)
                Else
                    DrawEmptyGraphs()
                End If
        End Select
    End Sub

    ' Draw one run's curves and axis labels; the same route GraphCanvas_SizeChanged takes for a
    ' redraw, but with the run's own inputs and results.
    Private Sub DrawGraph(inp As ReverseCalcs.VentedInputs, res As ReverseCalcs.VentedResults)
        ReverseCalcs.VentedFreqResponse(inp, res, canvasFrequency, canvasImpedance, canvasPower,
                                        _freqShowPhase, _impedShowPhase, PowerIsLog(), True, _powerMode = 2)
        UpdateGraphLabels(res.SPLGraphZero, res.OhmsPerDiv, DB_DIV_VALUES(_dbDivIndex), res.MaxXd, res.MaxVentVel)
    End Sub

    Private Sub DrawGraph(inp As ReverseCalcs.BandpassInputs, res As ReverseCalcs.BandpassResults)
        ReverseCalcs.BandpassFreqResponse(inp, res, canvasFrequency, canvasImpedance, canvasPower,
                                          _freqShowPhase, _impedShowPhase, PowerIsLog(), inp.TwoVents, _powerMode = 2)
        UpdateGraphLabels(res.SPLGraphZero, res.OhmsPerDiv, DB_DIV_VALUES(_dbDivIndex), res.MaxXd, res.MaxVentVel)
    End Sub

    ' Infinite baffle and every sealed-family type; only the infinite baffle has its own sweep.
    Private Sub DrawGraph(inp As ReverseCalcs.SealedInputs, res As ReverseCalcs.SealedResults,
                          Optional shapeGain As Func(Of Double, Double) = Nothing,
                          Optional driveGain As Func(Of Double, Double) = Nothing)
        If GetSelectedEnclosureType() = EnclosureType.InfiniteBaffle Then
            ReverseCalcs.InfiniteBaffleFreqResponse(inp, res, canvasFrequency, canvasImpedance, canvasPower,
                                                    _freqShowPhase, _impedShowPhase, PowerIsLog())
        Else
            ReverseCalcs.SealedFreqResponse(inp, res, canvasFrequency, canvasImpedance, canvasPower,
                                            _freqShowPhase, _impedShowPhase, PowerIsLog(), shapeGain, driveGain)
        End If
        UpdateGraphLabels(res.SPLGraphZero, res.OhmsPerDiv, DB_DIV_VALUES(_dbDivIndex), res.MaxXd)
    End Sub

#End Region

    ' ================================================================
    ' Graph 
    ' ================================================================
    Private Sub UpdateGraphLabels(splGraphZero As Double,
                              ohmsPerDiv As Double,
                              dbprdv As Double,
                              Optional maxXd As Double = 0,
                              Optional maxVel As Double = 0)
        ' The SPL reference value is shown as a whole number above the frequency graph.
        lblSPLzero.Text = splGraphZero.ToString("F0")

        ' The ohms-per-division button text follows the result only while _ohmsDivIndex is 0. Any
        ' other index keeps the user's chosen scale on the button.
        If _ohmsDivIndex = 0 Then btnOhmsPerDiv.Content = ohmsPerDiv.ToString("F0") & " Ω"

        ' SPL labels on the left: top = zero + 3 divisions, ten divisions down
        cvFreqYL.Children.Clear()
        ' The top of the SPL axis is three divisions above the reference, and the bottom is ten
        ' divisions below the top. With a reference of 90 and 5 dB per division, the labels run
        ' from 105 down to 55.
        Dim yMax_SPL As Double = splGraphZero + 3 * dbprdv
        ReverseCalcs.DrawYLabels(cvFreqYL, yMax_SPL, yMax_SPL - 10 * dbprdv, 10, Color.FromRgb(0, 255, 80), "F0", False, 9)

        ' -180 to +180
        cvFreqYR.Children.Clear()
        ' Phase labels span ±180° over six divisions and are drawn only when phase is shown. The
        ' axis is cleared either way, so hiding phase also removes the labels.
        If _freqShowPhase Then ReverseCalcs.DrawYLabels(cvFreqYR, 180, -180, 6, Color.FromRgb(0, 200, 200), "F0", True, 8)

        ' 0 to 10 * ohmsPerDiv
        cvImpYL.Children.Clear()
        ' Impedance labels run from 0 to ten divisions. For example, 5 Ω per division gives a 0–50
        ' Ω scale.
        ReverseCalcs.DrawYLabels(cvImpYL, ohmsPerDiv * 10, 0, 10, Color.FromRgb(255, 50, 50), "F0", False, 9)

        ' Power graph vertical scale
        cvPowYL.Children.Clear()
        Dim cvH = cvPowYL.ActualHeight
        ' The power axis is sized from its own canvas height. Before layout it stays cleared and
        ' the scale button is left unchanged.
        If cvH <= 10 Then Return

        If _powerMode = 2 Then
            ' Velocity: top label from ComputeVelScale's pick.
            Dim showY = ReverseCalcs.ComputeVelScale(maxVel)
            ' In velocity mode the axis top comes from ComputeVelScale, and the button shows one
            ' tenth of that top value per division.
            ReverseCalcs.DrawYLabels(cvPowYL, showY, 0, 10, Color.FromRgb(255, 150, 50), "F0", False, 9)
            btnPowerScale.Content = (showY / 10).ToString("F0") & " m/s"
        ElseIf _powerMode = 0 Then
            ' Power axis: log scale from 5 to 1000, ticks at 10, 50, 100 and 500.
            Dim spl5V As Brush = New SolidColorBrush(Color.FromRgb(255, 255, 50))
            spl5V.Opacity = 0.9
            ' log10 range from 5 to 1000
            Dim logRange = ReverseCalcs.RealLog(1000) - ReverseCalcs.RealLog(5)
            For Each wTick In {10.0, 50.0, 100.0, 500.0}
                ' Each tick's height is its log position between 5 and 1000. The ratio is the same
                ' for any log base. With cvH = 200, the 100 tick is at (2 − 0.699) / 2.301 = 0.565
                ' of the height, so tickY = 86.9 and the label top is 80.9; the −6 roughly centres
                ' the 9-point text on the tick.
                Dim tickY = cvH - ((ReverseCalcs.RealLog(wTick) - ReverseCalcs.RealLog(5)) / logRange) * cvH
                Dim lbl As New TextBlock() With {
                    .Text = If(wTick >= 1000, "1K", wTick.ToString("F0")),
                    .FontSize = 9,
                    .FontFamily = New FontFamily("Segoe UI"),
                    .Foreground = spl5V
                }
                Canvas.SetRight(lbl, 3)
                Canvas.SetTop(lbl, tickY - 6)
                cvPowYL.Children.Add(lbl)
            Next
            ' The power axis is fixed, so the button always shows its 1 kW top.
            btnPowerScale.Content = "1K W"
        Else
            Dim showY As Integer
            ' A nonzero _excursionScaleIndex selects a fixed scale from EXCURSION_SCALES. Index 0
            ' means automatic, derived from the largest excursion in the result.
            If _excursionScaleIndex > 0 Then
                showY = EXCURSION_SCALES(_excursionScaleIndex)
            Else
                showY = CInt(ReverseCalcs.ComputeExcursionScale(maxXd, 0))
            End If
            ' The chosen scale is kept in _autoExcursionScale, whether it came from the table or
            ' the automatic pick.
            _autoExcursionScale = showY
            ReverseCalcs.DrawYLabels(cvPowYL, showY, 0, 10, Color.FromRgb(255, 255, 50), If(showY <= 5, "F1", "F0"), False, 9)
            ' Display as 1 decimal below 1 mm, integer mm above.
            Dim showMm = showY / 10
            ' showY is divided by 10 to give millimetres per division. A top of 5 gives "0.5 mm"
            ' with one-decimal axis labels, and a top of 120 gives "12 mm".
            btnPowerScale.Content = If(showMm < 1, showMm.ToString("F1") & " mm", showMm.ToString("F0") & " mm")
        End If
    End Sub

#Region "File Menu"
    ''' <summary>
    ''' Only the current slot is checked, and the prompt appears only when it holds information that
    ''' is not saved. Yes saves through the normal Save path; No goes on without saving. Cancel, or a
    ''' save that was cancelled or failed, returns False so the caller stops.
    ''' </summary>
    Private Function CheckForUnsavedChanges() As Boolean
        Dim s = _slots(_currentSlot)
        If s.HasInformation AndAlso Not s.IsSaved Then
            Select Case MessageBox.Show("The current design has unsaved changes. Save before continuing?",
                               "Reverse FenneLio",
                                MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Cancel : Return False
                Case MessageBoxResult.Yes
                    SaveDesignClick()
                    Return s.IsSaved
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' CurrentToSlotData is called before the slot is read, so whatever it stores is part of what
    ''' gets written.
    ''' </summary>
    Private Sub SaveDesignClick()
        CurrentToSlotData()
        Dim s = _slots(_currentSlot)
        ' A slot with no file name has never been saved, so it goes through Save As. Save As calls
        ' CurrentToSlotData again before showing its dialog.
        If s.FileName = "" Then
            Call SaveDesignAsClick()
            Return
        End If
        WriteDesignFile(s, s.FileName)
    End Sub

    Private Sub SaveDesignAsClick()
        CurrentToSlotData()
        Dim dlg As New SaveFileDialog With {
            .Filter = FILE_FILTER,
            .DefaultExt = FILE_EXT,
            .Title = "Save Reverse FenneLio Design"
        }
        ' A cancelled dialog writes nothing and leaves the slot's saved flag as it was.
        If dlg.ShowDialog() = True Then WriteDesignFile(_slots(_currentSlot), dlg.FileName)
    End Sub

    Private Sub WriteDesignFile(s As DesignSlotData, path As String)
        Try
            ' Every design file carries the current loss and graph settings along with the design,
            ' so opening it restores them too.
            Dim f As New RSDesignFile() With {
                .Design = s,
                .Losses = CaptureLossSettings(),
                .Graph = CaptureGraphSettings()
            }
            ReverseFileIO.SaveDesign(f, path)
            ' The slot's file name, design name and saved flag are updated only after SaveDesign
            ' returns. A failed write leaves the slot marked unsaved and shows the error.
            s.FileName = path
            s.DesignName = System.IO.Path.GetFileNameWithoutExtension(path)
            s.IsSaved = True
            lblDesignName.Text = s.DesignName
            lblFilePath.Text = path
            UpdateStatusBar()
        Catch ex As Exception
            MessageBox.Show("Save failed: " & ex.Message, "Reverse FenneLio",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OpenDesignClick()
        Dim dlg As New OpenFileDialog With {
            .Filter = FILE_FILTER,
            .Title = "Open Reverse FenneLio Design"
        }
        If dlg.ShowDialog() = True Then
            ' A file that does not look like a JSON design goes to the legacy importer, outside
            ' the try block, so its errors are not reported by this method's message box.
            If Not LooksLikeJsonDesign(dlg.FileName) Then
                ' Not our file type: hand it to the legacy importer.
                ImportLegacyFromFile(dlg.FileName)
                Return
            End If
            Try
                Dim f = ReverseFileIO.LoadDesign(dlg.FileName)
                ' A file that parses but has no design section is rejected with a warning, and the
                ' current slot is not touched.
                If f Is Nothing OrElse f.Design Is Nothing Then
                    MessageBox.Show("Not a valid Reverse FenneLio design file.", "Reverse FenneLio",
                                    MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                ' The file's own path and name overwrite whatever the file stored. The design is
                ' marked saved and as holding information, so the unsaved-changes checks treat it
                ' as clean.
                f.Design.FileName = dlg.FileName
                f.Design.DesignName = System.IO.Path.GetFileNameWithoutExtension(dlg.FileName)
                f.Design.IsSaved = True
                f.Design.HasInformation = True
                ' The loaded design replaces the current slot outright. There is no prompt here,
                ' so callers that care must check for unsaved changes first.
                _slots(_currentSlot) = f.Design

                ' Loss and graph settings are applied before the slot is pushed to the UI and
                ' Calculate runs, so the recalculation sees the settings stored in the file.
                ApplyLossSettings(f.Losses)
                ApplyGraphSettings(f.Graph)

                SlotDataToUI(_currentSlot)
                lblFilePath.Text = dlg.FileName
                HighlightActiveSlot()
                UpdateStatusBar()
                Calculate()
                ' The large graph window is refreshed only if it exists and is still loaded.
                If _bigGraphWin IsNot Nothing AndAlso _bigGraphWin.IsLoaded Then _bigGraphWin.RefreshCurves()
            Catch ex As Exception
                MessageBox.Show("Open failed: " & ex.Message, "Reverse FenneLio",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ' ================================================================
    '  SET SAVE / LOAD
    '  A design Set is a whole presentation: every design slot, the loss profile, the
    '  graph settings and the active slot.
    '  Each slot's design is its OWN file inside the chosen folder; RSState.json ties
    '  them together. The user picks the FOLDER and we write fixed filenames inside it.
    ' ================================================================

    Private Sub btnSaveSet_Click(sender As Object, e As RoutedEventArgs)
        ' Native WPF folder picker. "Save Set" lands the user in a folder of THEIR
        ' choosing: pick an existing one or create one. We never create a subfolder for them.
        Dim dlg As New OpenFolderDialog With {
            .Title = "Save Reverse FenneLio Design Set — choose or create a folder"
        }
        ' Cancelling the folder picker does nothing. Any exception from the set save is shown in a
        ' message box instead of propagating.
        If dlg.ShowDialog() = True Then
            Try
                ' The path label shows the folder itself, since a set has no single file.
                SaveSetToFolder(dlg.FolderName)
                lblFilePath.Text = dlg.FolderName
                UpdateStatusBar()
            Catch ex As Exception
                MessageBox.Show("Save Set failed: " & ex.Message, "Reverse FenneLio",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub btnLoadSet_Click(sender As Object, e As RoutedEventArgs)
        If HasUnsavedChanges() Then
            Select Case MessageBox.Show("Some open designs have unsaved changes. Save them as a set before loading another?",
                                        "Reverse FenneLio", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Cancel : Return
                Case MessageBoxResult.Yes
                    ' A cancelled or failed set save leaves designs unsaved, and the load stops.
                    btnSaveSet_Click(sender, e)
                    If HasUnsavedChanges() Then Return
            End Select
        End If
        Dim dlg As New OpenFolderDialog With {
            .Title = "Load Reverse FenneLio Design Set — choose its folder"
        }
        If dlg.ShowDialog() = True Then
            Try
                ' On success the path label shows the chosen folder. A failure leaves it unchanged
                ' and reports the error.
                LoadSetFromFolder(dlg.FolderName)
                lblFilePath.Text = dlg.FolderName
            Catch ex As Exception
                MessageBox.Show("Load Set failed: " & ex.Message, "Reverse FenneLio",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Capture the FULL live set as a JSON string — every in-memory slot (designs +
    ''' names, incl. unsaved edits) plus the active slot, the losses and the graph settings.
    ''' </summary>
    Public Function SerializeSet() As String
        ' Unlike SaveSetToFolder, all six slots are captured here, whether open or empty, in slot
        ' order 1 to 6, and nothing is written to disk.
        If PendingSetJson IsNot Nothing Then Return PendingSetJson
        CurrentToSlotData()
        Dim s As New RSSetFile() With {
            .ActiveSlot = _currentSlot,
            .Designs = New List(Of DesignSlotData),
            .Losses = CaptureLossSettings(),
            .Graph = CaptureGraphSettings()
        }
        For i As Integer = 1 To 6
            s.Designs.Add(_slots(i))
        Next
        Return ReverseFileIO.SetToJson(s)
    End Function

    ''' <summary>True if any open slot has info that is not yet saved — checked before a
    ''' Load Set, so unsaved work gets a chance to be saved first.</summary>
    Public Function HasUnsavedChanges() As Boolean
        ' Only open slots count. A closed slot with unsaved information does not make this return
        ' True.
        CurrentToSlotData()
        For i = 1 To 6
            If _slotOpen(i) AndAlso _slots(i).HasInformation AndAlso Not _slots(i).IsSaved Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Write the whole set into <paramref name="folderPath"/> (the folder the user
    ''' chose): each loaded slot gets its own design file (named from its design name,
    ''' made unique), plus RSState.json tying them together. Existing design files no
    ''' longer referenced are swept away, so the folder exactly mirrors the in-memory set.
    ''' </summary>
    Public Sub SaveSetToFolder(folderPath As String)
        ' CreateDirectory does nothing if the folder already exists, so an existing folder is
        ' reused as it is.
        CurrentToSlotData()
        System.IO.Directory.CreateDirectory(folderPath)

        Dim state As New RSStateFile() With {
            .ActiveSlot = _currentSlot,
            .Losses = CaptureLossSettings(),
            .Graph = CaptureGraphSettings()
        }

        ' Both sets compare names case-insensitively, matching how Windows treats file names.
        ' usedNames is shared across slots so that each SafeFileStem call can see the stems
        ' already taken.
        Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)   ' design-name file stems
        Dim writtenFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) ' every design file in the folder
        For slot = 1 To 6
            ' Only open slots with information get a file and an entry in the state list. Any
            ' other slot's old file is removed by the sweep below.
            If _slotOpen(slot) AndAlso _slots(slot).HasInformation Then
                Dim s = _slots(slot)
                Dim designFileName As String = ReverseFileIO.SafeFileStem(
                    If(s.DesignName <> "", s.DesignName, $"Design {slot}"), usedNames) & FILE_EXT
                Dim designPath As String = System.IO.Path.Combine(folderPath, designFileName)
                ' Every design file gets the same loss and graph settings that go into the state
                ' file.
                Dim f As New RSDesignFile() With {.Design = s, .Losses = state.Losses, .Graph = state.Graph}
                ReverseFileIO.SaveDesign(f, designPath)
                ' The slot now points at its file inside the set folder and is marked saved. Its
                ' design name is left as it was.
                s.FileName = designPath
                s.IsSaved = True
                ' Bare file names are recorded, not full paths. That is why the sweep compares
                ' only the file-name part of each path it finds.
                writtenFiles.Add(designFileName)
                state.Slots.Add(New RSStateSlot() With {.Slot = slot, .File = designFileName})
            End If
        Next

        ' Sweep any design files left over from a previous set (a design deleted or renamed)
        ' so the folder mirrors the live set exactly.
        For Each stale As String In System.IO.Directory.GetFiles(folderPath, "*.ReverseFenneLio")
            ' Any file matching the pattern that this save did not write is deleted. Files of
            ' other types in the folder are not touched.
            If Not writtenFiles.Contains(System.IO.Path.GetFileName(stale)) Then
                System.IO.File.Delete(stale)
            End If
        Next

        ' The state file is written last, after all design files and the sweep. An exception
        ' earlier in the method leaves the previous RSState.json unchanged.
        System.IO.File.WriteAllText(System.IO.Path.Combine(folderPath, "RSState.json"), ReverseFileIO.StateToJson(state))
        HighlightActiveSlot()
        UpdateStatusBar()
    End Sub

#End Region

End Class
