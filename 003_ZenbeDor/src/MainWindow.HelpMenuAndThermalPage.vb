Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports FenneLio.Converters
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations
Imports ZenbeDor.Controls


Partial Public Class MainWindow
    Inherits Window


    ' ══════════════════════════════════════════════════════════════════════
    '  Pure-WPF FenneLio UI
    ' ══════════════════════════════════════════════════════════════════════

    Private Sub UpdateComboItems(designData As DesignTabData, controlName As String, newItems As List(Of String))
        ' Does nothing when the name is not registered or the control is not a ComboBox, so
        ' callers can refresh lists for controls a tab may lack.
        If Not designData.Controls.ContainsKey(controlName) Then Return
        Dim cb As ComboBox = TryCast(designData.Controls(controlName), ComboBox)
        If cb Is Nothing Then Return

        ' Text and selection are captured before Items.Clear, because clearing the items drops the
        ' current selection.
        Dim existingText As String = cb.Text
        Dim existingSelection As String = TryCast(cb.SelectedItem, String)

        cb.Items.Clear()
        For Each item In newItems
            cb.Items.Add(item)
        Next

        ' Example: with "B" selected, the new list {"B","C"} reselects "B". If "A" was selected
        ' and is gone, its text is written back into the editable box. With nothing selected and
        ' empty text, the first new item is chosen; an empty new list then leaves the box blank.
        If existingSelection IsNot Nothing AndAlso newItems.Contains(existingSelection) Then
            cb.SelectedItem = existingSelection
        ElseIf Not String.IsNullOrEmpty(existingText) Then
            cb.Text = existingText
        ElseIf newItems.Count > 0 Then
            cb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>Set a numeric field if FenneLio computed a non-zero value. 
    ''' Works with both TextBox (text input) and ComboBox (editable dropdown).</summary>
    Private Sub SetNumericControl(designData As DesignTabData, controlName As String, value As Double)
        ' Zero means "not computed" here, so a genuine zero never overwrites what is in the box;
        ' negative values are written.
        If value = 0 OrElse Not designData.Controls.ContainsKey(controlName) Then Return
        ' G6 with the invariant culture keeps six significant digits and a dot decimal separator
        ' in any locale, e.g. 0.123456789 becomes "0.123457" and 1234567 becomes "1.23457E+06".
        Dim txt As String = value.ToString("G6", Globalization.CultureInfo.InvariantCulture)
        Dim tb As TextBox = TryCast(designData.Controls(controlName), TextBox)
        If tb IsNot Nothing Then
            tb.Text = txt
        Else
            Dim cb As ComboBox = TryCast(designData.Controls(controlName), ComboBox)
            If cb IsNot Nothing Then cb.Text = txt
        End If
    End Sub

    ''' <summary>Update Motor Performance tab with measured BL (if available from LD/LDR/CSD tabs).</summary>
    Private Sub UpdateMotorTabMeasured(designData As DesignTabData)
        ' The whole update sits in one Try with an empty Catch. An exception ends it where it
        ' occurs: earlier fields are already written and later ones stay as they were.
        Try
            ' Writes plain text into the Measured cell of the motor comparison row of that name and
            ' into a named TextBox; missing names or non-TextBox controls are skipped.
            Dim setText = Sub(name As String, value As String)
                              Dim measCell As TextBlock = Nothing
                              If designData.MotorTabOutputs.TryGetValue(name & "_Meas", measCell) AndAlso measCell IsNot Nothing Then measCell.Text = value
                              If designData.Controls.ContainsKey(name) Then
                                  Dim tb As TextBox = TryCast(designData.Controls(name), TextBox)
                                  If tb IsNot Nothing Then tb.Text = value
                              End If
                          End Sub
            ' Compare-box updater: writes the FenneLio value and recolours the
            ' (Result) box by comparison with the measured value.
            Dim setCompare = Sub(name As String, fenneLioValue As Double, measuredValue As Double)
                                 If designData.Controls.ContainsKey(name) Then
                                     Dim tb As TextBox = TryCast(designData.Controls(name), TextBox)
                                     If tb IsNot Nothing Then tb.Text = AppDefaults.FormatSD(fenneLioValue)
                                 End If
                                 ' The partner box is the same key with "Result" appended, e.g.
                                 ' "Bg" pairs with "BgResult". ApplyCompareColor gets the computed
                                 ' value first and the measured one second.
                                 Dim resKey = name & "Result"
                                 If designData.Controls.ContainsKey(resKey) Then
                                     Dim resTb As TextBox = TryCast(designData.Controls(resKey), TextBox)
                                     If resTb IsNot Nothing Then ApplyCompareColor(resTb, fenneLioValue, measuredValue)
                                 End If
                             End Sub

            ' BL measured from LD/LDR/CSD tab (direct entry)
            If designData.MeasuredBL > 0 Then
                ' Only a positive measured BL starts this chain; zero or negative leaves every
                ' Motor-tab field unchanged.
                setText("BL", designData.MeasuredBL.ToString("F4"))

                ' Derive IntB from BL using VC diameter & turns
                Dim vcMm As Double = GetNumericValue(designData, "VCID") / 1000.0
                Dim turns As Double = 0
                If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                    ' Turns come from the CoilTurns output label, parsed with the current culture.
                    ' A missing or unparsable label leaves turns at 0, which skips every derived
                    ' value below.
                    Double.TryParse(designData.OutputLabels("CoilTurns").Text, turns)
                End If

                If vcMm > 0 AndAlso turns > 0 Then
                    ' BL equals B times wire length, and wire length is turns × π × diameter, so
                    ' IntB = BL / (turns·π·D). Example: BL 10, 100 turns and VCID 32 mm give 10 /
                    ' (100 × π × 0.032) ≈ 0.995.
                    Dim intB As Double = designData.MeasuredBL / (turns * Math.PI * vcMm)
                    setText("IntB", intB.ToString("F4"))

                    ' Derive Bg from IntB
                    Dim bgAxialAvg As Double = intB * 10000.0
                    setText("Bg", bgAxialAvg.ToString("F1"))

                    ' Compare-box update for Bg (FenneLio vs measured)
                    If designData.LastFemmResult IsNot Nothing AndAlso designData.LastFemmResult.Success Then
                        ' setCompare writes the computed value into "Bg", replacing the derived
                        ' text set above. It then colours "BgResult" against the derived value.
                        setCompare("Bg", designData.LastFemmResult.IntGapB * 10000.0, bgAxialAvg)
                    ElseIf designData.LastBHResult IsNot Nothing Then
                        setCompare("Bg", designData.LastBHResult.GapFluxDensity, bgAxialAvg)
                    End If

                    ' Compare-box update for IntB (FenneLio vs measured/derived)
                    If designData.LastFemmResult IsNot Nothing AndAlso designData.LastFemmResult.Success Then
                        setCompare("IntB", designData.LastFemmResult.IntCoilB, intB)
                    ElseIf designData.LastBHResult IsNot Nothing Then
                        setCompare("IntB", designData.LastBHResult.IntegratedCoilB, intB)
                    End If

                    ' Compare-box update for BL (FenneLio vs LD measured)
                    ' FenneLio's computed BL = IntB * pi * Dvc * turns.
                    If designData.LastFemmResult IsNot Nothing AndAlso designData.LastFemmResult.Success Then
                        ' BL is compared only when a successful LastFemmResult exists; there is no
                        ' LastBHResult fallback, so the BL box otherwise keeps the measured value.
                        Dim bl As Double = designData.LastFemmResult.IntCoilB * Math.PI * vcMm * turns
                        ' Writes the computed BL over the measured figure placed in "BL" earlier.
                        ' The measured value survives only as the reference for colouring
                        ' BLResult.
                        setCompare("BL", bl, designData.MeasuredBL)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Colours a (Result) box by the deviation of the computed value from the measured
    ''' one: within 5 % green, within 15 % amber, beyond that red.</summary>
    Private Shared Sub ApplyCompareColor(tb As TextBox, computed As Double, measured As Double)
        If measured = 0 Then Return
        Dim dev As Double = Math.Abs(computed - measured) / Math.Abs(measured)
        tb.Background = New SolidColorBrush(If(dev <= 0.05, Color.FromRgb(&HC8, &HF0, &HC8),
                                            If(dev <= 0.15, Color.FromRgb(&HFF, &HE8, &HB0), Color.FromRgb(&HF8, &HC0, &HC0))))
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Top Menu
    ' ══════════════════════════════════════════════════════════════════════

#Region " Help Menu "

    Private Sub HelpAbout(sender As Object, e As RoutedEventArgs)
        ' Version and date are worked out again each time the dialog opens.
        MessageBox.Show(
            "FenneLio - Speaker Designer" & vbCrLf & vbCrLf &
            $"Version {AppVersionDisplay()}    {AppVersionDate()}" & vbCrLf &
            $"Licence: {AppLicence}" & vbCrLf & vbCrLf &
            "© 2026 LorroNex Acoustics",
            "About FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Tries the informational version attribute first, then the assembly version, then AppVersion.
    ''' Any reflection exception goes straight to AppVersion.
    ''' </summary>
    Private Function AppVersionDisplay() As String
        Try
            Dim asm = Reflection.Assembly.GetExecutingAssembly()

            ' Prefer the InformationalVersion (e.g. "1.0.0-beta").
            ' Strip any build-metadata suffix that begins with "+" (SemVer 2.0).
            Dim infoAttr = TryCast(Attribute.GetCustomAttribute(asm, GetType(Reflection.AssemblyInformationalVersionAttribute)),
                                   Reflection.AssemblyInformationalVersionAttribute)
            If infoAttr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(infoAttr.InformationalVersion) Then
                Dim v = infoAttr.InformationalVersion
                ' Example: "1.0.0-beta+a1b2c3" becomes "1.0.0-beta". Because plusIdx must be
                ' greater than 0, a "+" in first position leaves the string unchanged.
                Dim plusIdx = v.IndexOf("+"c)
                If plusIdx > 0 Then v = v.Substring(0, plusIdx)
                Return v
            End If

            Dim ver = asm.GetName().Version
            ' Only major, minor and build are shown; the revision number is dropped.
            If ver IsNot Nothing Then Return $"{ver.Major}.{ver.Minor}.{ver.Build}"
        Catch
        End Try
        Return AppVersion
    End Function

    ''' <summary>
    ''' The date is the assembly file's last write time in local time, not a build stamp. "-" is
    ''' returned when the location is empty, the file is missing or reading throws.
    ''' </summary>
    Private Function AppVersionDate() As String
        Try
            Dim loc = Reflection.Assembly.GetExecutingAssembly().Location
            If Not String.IsNullOrEmpty(loc) AndAlso IO.File.Exists(loc) Then
                Return IO.File.GetLastWriteTime(loc).ToString("yyyy-MM-dd")
            End If
        Catch
        End Try
        Return "-"
    End Function

#End Region

    ''' <summary>
    ''' Builds a fixed 250-px scrolling list of inputs and results on the left and a tab with the
    ''' cross-section drawing on the right. Controls needed later are stored in designData.Controls
    ''' so RunThermalCalc and ThermalAutoFill can reach them.
    ''' </summary>
    Private Function CreateThermalPage(designData As DesignTabData) As UIElement
        Dim root As New Grid() With {.Margin = New Thickness(12)}
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(250)})
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Horizontal scrolling is disabled, so rows are squeezed to the 250-px column instead of
        ' scrolling sideways.
        Dim leftScroll = New ScrollViewer With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled, .Margin = New Thickness(0, 0, 8, 0)}
        Grid.SetColumn(leftScroll, 0)
        root.Children.Add(leftScroll)
        Dim leftPanel As New StackPanel() : leftScroll.Content = leftPanel

        ' Header colour for readable dark panel headers
        Dim headerFg = New SolidColorBrush(Color.FromRgb(&HCB, &HD5, &HE1))
        Dim sectionFg = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8))

        ' SL adds a section caption. FR adds an editable input row through specGrid, and FRO a
        ' result row through resGrid; each takes a label and a key. specGrid registers its TextBox
        ' as "Th_" + key and resGrid its value as "ThR_" + key, the names RunThermalCalc reads.
        Dim specGrid = Function(l As String, k As String, unit As String, value As String, items As String(), tt As String) As Grid
                           Dim g As New Grid With {.Margin = New Thickness(0, 1, 0, 1), .ToolTip = tt}
                           g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(140)})
                           g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
                           g.Children.Add(New TextBlock With {.Text = l, .Foreground = headerFg, .FontSize = 11, .VerticalAlignment = VerticalAlignment.Center})
                           Dim tb As New TextBox With {.Text = value, .FontSize = 11}
                           Grid.SetColumn(tb, 1) : g.Children.Add(tb)
                           designData.Controls("Th_" & k) = tb
                           Return g
                       End Function
        Dim resGrid = Function(l As String, k As String) As Grid
                          Dim g As New Grid With {.Margin = New Thickness(0, 1, 0, 1)}
                          g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(140)})
                          g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
                          g.Children.Add(New TextBlock With {.Text = l, .Foreground = headerFg, .FontSize = 11})
                          Dim vTb As New TextBlock With {.Text = "", .Foreground = headerFg, .FontSize = 11, .FontWeight = FontWeights.SemiBold}
                          Grid.SetColumn(vTb, 1) : g.Children.Add(vTb)
                          designData.Controls("ThR_" & k) = vTb
                          Return g
                      End Function
        Dim SL = Sub(t As String) leftPanel.Children.Add(New TextBlock() With {.Text = t, .FontSize = 10.92, .Foreground = sectionFg, .Margin = New Thickness(0, 5.2, 0, 2)})

        Dim FR = Sub(l As String, k As String, def As String, tt As String)
                     Dim c = specGrid(l, k, "varies", "", Nothing, tt)
                     ' The default goes into the row's second child only when that child is a
                     ' TextBox. A Nothing default leaves what specGrid put there, while "" writes
                     ' empty text.
                     If def IsNot Nothing AndAlso c.Children.Count > 0 AndAlso TypeOf c.Children(1) Is TextBox Then CType(c.Children(1), TextBox).Text = def
                     leftPanel.Children.Add(c)
                 End Sub

        Dim FRO = Sub(l As String, k As String) leftPanel.Children.Add(resGrid(l, k))

        leftPanel.Children.Add(New TextBlock() With {.Text = "Thermal Analysis", .FontSize = HEADER_FONT_SIZE, .FontWeight = FontWeights.Bold, .Foreground = New SolidColorBrush(Color.FromRgb(&HE2, &HE8, &HF0)), .Margin = New Thickness(0, 0, 0, 6)})

        ' POWER INPUT
        SL("Power  (fill one, leave other blank)")
        ' Watts and Vrms state the same drive in two ways; the handlers below keep the two boxes
        ' consistent.
        FR("Input Power (W)", "Watts", "", "Direct watts input.")
        FR("Drive Voltage Vrms", "Vrms", "", "RMS drive voltage.")

        ' ENVIRONMENT
        SL("Environment")
        FR("Ambient Temp (°C)", "Tamb", "25", "Ambient temperature.")

        ' ELECTRICAL — cold resistance & alpha on the input side
        SL("Electrical")
        FR("Cold DCR Re (Ω)", "DCR", "", "Voice coil DC resistance at ambient.")
        ' Default alpha is the copper value given in the tooltip.
        FR("Alpha (/K)", "Alpha", "0.00393", "Resistance temp coeff. Cu=0.00393")
        FRO("Hot DCR Re (Ω)", "ReHot")
        FRO("Power Compression", "PwrComp")

        ' MAGNET
        SL("Magnet")
        FR("Demag Knee Temp (°C)", "KneeTmp", "120", "Demagnetisation knee for selected grade.")

        ' STRUCTURE — basket mass feeds Ctm
        SL("Structure")
        FR("Basket Mass (g)", "BasketMass", "250", "Basket/frame mass. Feeds Ctm and tau m.")

        ' Power and voltage are linked only when both boxes are registered under these keys as
        ' TextBoxes; otherwise each is edited on its own.
        If designData.Controls.ContainsKey("Th_Watts") AndAlso designData.Controls.ContainsKey("Th_Vrms") Then
            Dim wC = TryCast(designData.Controls("Th_Watts"), TextBox)
            Dim vC = TryCast(designData.Controls("Th_Vrms"), TextBox)
            If wC IsNot Nothing AndAlso vC IsNot Nothing Then
                ' Shared by both handlers. It is set while one box is being written, so the other
                ' box's TextChanged returns at once instead of recomputing back and forth.
                Dim syncing = False
                ' Uses the cold DCR typed on this page when it parses as positive, otherwise
                ' DCRdisp with a default of 0. With no usable resistance, neither handler
                ' converts.
                Dim getDcr = Function() As Double
                                 Dim re As Double
                                 If designData.Controls.ContainsKey("Th_DCR") Then
                                     Dim dcrTb = TryCast(designData.Controls("Th_DCR"), TextBox)
                                     If dcrTb IsNot Nothing AndAlso Double.TryParse(dcrTb.Text, re) AndAlso re > 0 Then Return re
                                 End If
                                 Return GetDoubleValue(designData, "DCRdisp", 0)
                             End Function
                ' The box the user types in loses the "auto" Tag; the box a handler writes gets it,
                ' so RunThermalCalc takes the typed one as the drive.
                AddHandler wC.TextChanged, Sub(s, ev)
                                               If syncing Then Return
                                               wC.Tag = Nothing
                                               Dim w As Double
                                               Dim re = getDcr()
                                               If Double.TryParse(wC.Text, w) AndAlso w > 0 AndAlso re > 0 Then
                                                   syncing = True
                                                   ' V = √(P·Re). Example: 10 W into 6.4 Ω gives √64 =
                                                   ' 8.00 Vrms.
                                                   vC.Text = Math.Sqrt(w * re).ToString("F2")
                                                   vC.Tag = "auto"
                                                   syncing = False
                                               End If
                                           End Sub
                AddHandler vC.TextChanged, Sub(s, ev)
                                               If syncing Then Return
                                               vC.Tag = Nothing
                                               Dim vr As Double
                                               Dim re = getDcr()
                                               If Double.TryParse(vC.Text, vr) AndAlso vr > 0 AndAlso re > 0 Then
                                                   syncing = True
                                                   ' P = V²/Re. Example: 8 Vrms across 6.4 Ω gives 64 /
                                                   ' 6.4 = 10.00 W.
                                                   wC.Text = (vr * vr / re).ToString("F2")
                                                   wC.Tag = "auto"
                                                   syncing = False
                                               End If
                                           End Sub
            End If
        End If

        leftPanel.Children.Add(New Separator() With {.Margin = New Thickness(0, 8, 0, 8)})
        Dim runBtn As New Button() With {.Content = "Run Thermal", .Padding = New Thickness(12, 8, 12, 8), .FontWeight = FontWeights.SemiBold, .FontSize = 13, .Background = New SolidColorBrush(Color.FromRgb(&H1D, &H4E, &HD8)), .Foreground = Brushes.White, .Cursor = Cursors.Hand}
        ' The click passes the same designData to RunThermalCalc. Until then the result rows and
        ' the status line below are empty placeholders.
        AddHandler runBtn.Click, Sub(s, ev) RunThermalCalc(designData)
        leftPanel.Children.Add(runBtn)

        SL("Results")
        FRO("Demag margin", "DemagMargin")
        FRO("tau Short", "TauShort")
        FRO("tau Long", "TauLong")

        ' Klippel LTN section
        SL("Klippel LTN (LSI-aligned)")
        FRO("Rtv (K/W)", "Rtv")
        FRO("Ctv (J/K)", "Ctv")
        FRO("Rtm (K/W)", "Rtm")
        FRO("Ctm (J/K)", "Ctm")
        FRO("tau v", "TauV")
        FRO("tau m", "TauM")
        FRO("R0 total (K/W)", "R0")

        ' Demag warning (collapsed until needed) and status line
        Dim dw = New TextBlock() With {.Text = "", .FontWeight = FontWeights.Bold, .Foreground = Brushes.Red, .FontSize = 11, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0), .Visibility = Visibility.Collapsed}
        ' Registered by key so later code can show or hide it; it starts collapsed and takes no
        ' space. The indexer replaces any entry from an earlier build of this page.
        leftPanel.Children.Add(dw) : designData.Controls("ThR_DemagWarn") = dw

        Dim stTb = New TextBlock() With {.Text = "", .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(&H94, &HA3, &HB8)), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
        leftPanel.Children.Add(stTb) : designData.Controls("ThR_Status") = stTb

        Dim tabs = New TabControl() : Grid.SetColumn(tabs, 1) : root.Children.Add(tabs)

        Dim diagTab = New TabItem() With {.Header = "Thermal Calculations"} : tabs.Items.Add(diagTab)

        ' Diagram canvas — Viewbox + Stretch=Uniform auto-fits the viewer.
        Dim thCanvas = New Canvas() With {.Width = 500, .Height = 520, .Background = Brushes.White}
        Dim thViewbox = New Viewbox() With {.Stretch = Stretch.Uniform}
        thViewbox.Child = thCanvas
        diagTab.Content = thViewbox
        designData.Controls("ThCanvas") = thCanvas
        ' The first draw passes no results, so parts show material colours and labels carry no
        ' temperatures.
        DrawThermalCrossSection(thCanvas, designData, Nothing)

        Return root
    End Function

    ''' <summary>
    ''' Clears and redraws the whole drawing on each call. With res Nothing it draws material
    ''' colours; with results it draws temperature tints, temperatures in the labels and a scale
    ''' bar. Parts are added in order, so later ones paint over earlier ones where they overlap.
    ''' </summary>
    Private Sub DrawThermalCrossSection(xCanvas As Canvas, designData As DesignTabData, res As ThermalResults)
        xCanvas.Children.Clear()

        ' ── Motor part dimensions (mm); defaults when a field is empty ───────
        Dim readDim = Function(key As String, def As Double) As Double
                          Dim v = GetNumericValue(designData, key)
                          Return If(v > 0, v, def)
                      End Function

        Dim fpOD = readDim("FPOD", 110)
        Dim fpTh = readDim("FPTH", 6)
        Dim fpID = readDim("FPID", 52.5)
        Dim magOD = readDim("MGOD", 95)
        Dim magTh = readDim("MGTH", 20)
        Dim magID = readDim("MGID", 0)
        Dim bpOD = readDim("BPOD", 110)
        Dim bpTh = readDim("BPTH", 12)
        Dim pdOD = readDim("PPOD", 51)
        ' With no voice-coil ID, the coil is placed at the pole diameter.
        Dim vcID = readDim("VCID", pdOD)

        ' Winding height in mm
        Dim windingHeight = GetDoubleValue(designData, "Winding_Height", 0)
        If windingHeight <= 0 Then windingHeight = GetNumericValue(designData, "Winding_Height")
        If windingHeight <= 0 Then windingHeight = fpTh + 8
        Dim vcOD = GetOutputValue(designData, "VoiceCoilOD")
        ' A missing or too small coil OD becomes the ID plus 3 mm, a 1.5 mm radial build.
        If vcOD <= vcID Then vcOD = vcID + 3

        ' ── Former thickness from the selected former material ───────────────
        Dim formerThickness As Double = 0.15
        Dim formerPartNumber As String = GetComboText(designData, "FormerPartNumber")
        If Not String.IsNullOrEmpty(formerPartNumber) AndAlso _formerRepo IsNot Nothing Then
            Try
                Dim selectedFormer = _formerRepo.GetByPartNumber(formerPartNumber)
                If selectedFormer IsNot Nothing AndAlso selectedFormer.Thickness > 0 Then
                    formerThickness = selectedFormer.Thickness
                End If
            Catch
            End Try
        End If
        ' Radial coil build minus the former wall, never below 0.1 mm. Example: ID 51, OD 54 and a
        ' 0.15 mm former give 1.5 − 0.15 = 1.35 mm.
        Dim windingDepth = Math.Max(0.1, (vcOD - vcID) / 2.0 - formerThickness)

        ' ── Axial layout (mm from the bottom of the backplate) ───────────────
        ' The winding is centred on the frontplate (gap) band.
        Dim bpY1 As Double = 0, bpY2 As Double = bpTh
        ' Parts stack upward: backplate, magnet, frontplate. With the default 12, 20 and 6 mm they
        ' span 0–12, 12–32 and 32–38, with the gap centre at 35 and a 14 mm winding at 28–42.
        Dim mgY1 As Double = bpTh, mgY2 As Double = bpTh + magTh
        Dim fpY1 As Double = bpTh + magTh, fpY2 As Double = bpTh + magTh + fpTh
        Dim gapH As Double = fpTh
        Dim gapCentre As Double = fpY1 + gapH / 2.0
        Dim vcY1 As Double = gapCentre - windingHeight / 2.0, vcY2 As Double = gapCentre + windingHeight / 2.0

        ' ── Canvas layout ─────────────────────────────────────────────────────
        Dim bpPxMargin As Double = 45, bpPxMax As Double = 130
        Dim diamPxMargin As Double = 20, heightPxMargin As Double = 30
        Dim maxRadiusMm As Double = Math.Max(bpOD, Math.Max(magOD, fpOD)) / 2.0
        ' 4 mm of headroom above the frontplate leaves room for the centre-line marker drawn
        ' there.
        Dim totalHeightMm = fpY2 + 4
        ' Relies on the canvas having an explicit Width and Height. 45 px is reserved left of the
        ' axis and 130 px on the right for labels.
        Dim availW = xCanvas.Width - bpPxMargin - bpPxMax
        Dim availH = xCanvas.Height - diamPxMargin - heightPxMargin
        ' One scale for both axes keeps the section undistorted. Defaults: 325 px / 55 mm = 5.91
        ' and 470 px / 42 mm = 11.19; the smaller times 0.88 gives 5.2 px per mm.
        Dim scale As Double = Math.Min(availH / totalHeightMm, availW / maxRadiusMm) * 0.88
        Dim scaledTotalH = totalHeightMm * scale
        Dim bpPxLeft As Double = bpPxMargin
        ' caY0 is the pixel row of y = 0 and centres the drawing vertically in the space left.
        ' Defaults give 500 − (470 − 218.4) / 2 = 374.2.
        Dim caY0 As Double = xCanvas.Height - diamPxMargin - (availH - scaledTotalH) / 2.0

        ' CanvasX(r) maps radius r (mm) to pixel X; CanvasY(y) maps axial height y (mm) to pixel Y.
        Dim CanvasX = Function(r As Double) bpPxLeft + r * scale
        ' Canvas Y grows downward, so axial height is subtracted. In the default case CanvasY(42)
        ' = 374.2 − 42 × 5.2 = 155.8.
        Dim CanvasY = Function(y As Double) caY0 - y * scale

        ' ── Temperature color map ────────────────────────────────────────────
        Dim T_Ambient As Double = If(res IsNot Nothing, res.T_Ambient, 25.0)
        ' T_Max is at least one degree above ambient, so the colour map never divides by zero.
        Dim T_Max As Double = T_Ambient + 1.0
        If res IsNot Nothing Then
            T_Max = Math.Max(T_Max, res.T_Coil)
            T_Max = Math.Max(T_Max, res.T_Former)
            T_Max = Math.Max(T_Max, res.T_GapAir)
            T_Max = Math.Max(T_Max, res.T_Magnet)
            T_Max = Math.Max(T_Max, res.T_Backplate)
            T_Max = Math.Max(T_Max, res.T_Frontplate)
        End If

        ' Red and green stay fixed while blue falls from 255 at ambient to 0 at T_Max, so hotter
        ' parts move from pale blue-white towards yellow. Example: ambient 25, max 125 and a part
        ' at 75 give v = 0.5 and blue 128.
        Dim cTempMap = Function(tAbs As Double) As Color
                           If T_Max <= T_Ambient Then Return Color.FromRgb(220, 225, 230)
                           Dim v = (tAbs - T_Ambient) / (T_Max - T_Ambient)
                           v = Math.Max(0.0, Math.Min(1.0, v))
                           Return Color.FromRgb(210, 230, CByte(Math.Round((1.0 - v) * 255)))
                       End Function

        ' ── Material base colours ─────────────────────────────────────────────
        Dim bpBaseCave = Color.FromRgb(&H69, &H73, &H82)   ' steel grey (backplate, pole, frontplate)
        Dim magBaseCave = Color.FromRgb(&H50, &H52, &H5C)   ' dark grey (magnet)
        Dim gapBaseCave = Color.FromRgb(210, 235, 255)
        Dim formBaseCave = Color.FromRgb(210, 130, 40)           ' bronze former
        Dim coilBaseCave = Color.FromRgb(172, 90, 15)            ' darker bronze coil

        ' Material colour until results exist, temperature colour afterwards
        Dim tintFor = Function(tAbs As Double, baseCol As Color) As Color
                          If res Is Nothing Then Return baseCol
                          Return cTempMap(tAbs)
                      End Function

        ' ── Per-part temperatures (ambient when no result is available) ──────
        Dim bpT As Double = If(res IsNot Nothing, res.T_Backplate, T_Ambient)
        Dim fpT As Double = If(res IsNot Nothing, res.T_Frontplate, T_Ambient)
        Dim magT As Double = If(res IsNot Nothing, res.T_Magnet, T_Ambient)
        Dim gapT As Double = If(res IsNot Nothing, res.T_GapAir, T_Ambient)
        Dim formT As Double = If(res IsNot Nothing, res.T_Former, T_Ambient)
        Dim coilT As Double = If(res IsNot Nothing, res.T_Coil, T_Ambient)

        Dim strokeWidth As Double = 0.8

        ' ── Cell fill helper: radial band r1..r2, axial band y1..y2 ──────────
        Dim SolidStrips = Sub(r1 As Double, r2 As Double, y1 As Double, y2 As Double,
                               fillCol As Color, edgeCol As Color)
                              ' Min and Abs give a valid rectangle whichever order y1 and y2 come
                              ' in. A zero or negative radial width draws nothing, e.g. a magnet
                              ' whose ID exceeds its OD.
                              Dim sy1 = Math.Min(CanvasY(y1), CanvasY(y2))
                              Dim sh = Math.Abs(CanvasY(y2) - CanvasY(y1))
                              Dim inner = CanvasX(r1), w = CanvasX(r2) - inner
                              If w <= 0 Then Return
                              Dim cell As New Rectangle() With
                                  {.Width = w, .Height = sh, .Fill = New SolidColorBrush(fillCol),
                                   .Stroke = New SolidColorBrush(edgeCol), .StrokeThickness = strokeWidth}
                              Canvas.SetLeft(cell, inner)
                              Canvas.SetTop(cell, sy1)
                              xCanvas.Children.Add(cell)
                          End Sub

        Dim poleR = pdOD / 2.0
        Dim vcInnerR = vcID / 2.0

        ' ── Pole (backplate temperature), up to the top of the frontplate ────
        SolidStrips(0, poleR, bpY1, fpY2, tintFor(bpT, bpBaseCave), Colors.Black)

        ' ── Backplate ring ───────────────────────────────────────────────────
        SolidStrips(poleR, bpOD / 2.0, bpY1, bpY2, tintFor(bpT, bpBaseCave), Colors.Black)

        ' ── Magnet ───────────────────────────────────────────────────────────
        Dim magFrontX As Double = If(magID > 1, magID / 2.0, poleR)
        SolidStrips(magFrontX, magOD / 2.0, mgY1, mgY2, tintFor(magT, magBaseCave), Colors.DarkSlateBlue)

        ' ── Gap air between the pole and the frontplate bore ─────────────────
        SolidStrips(poleR, fpID / 2.0, fpY1, fpY2, tintFor(gapT, gapBaseCave), Colors.CornflowerBlue)

        ' ── Former: at least 1.2 px wide, reaching 12 mm above the winding ──
        Dim formerW As Double = Math.Max(formerThickness, 1.2 / scale)
        ' The former runs 12 mm above the top of the winding; its bottom stays level with the
        ' winding's bottom.
        Dim formerTopY As Double = vcY2 + 12
        SolidStrips(vcInnerR, vcInnerR + formerW, vcY1, formerTopY, tintFor(formT, formBaseCave), Colors.DarkOrange)

        ' ── Coil winding outside the former ──────────────────────────────────
        Dim coilInnerR As Double = vcInnerR + formerW
        Dim coilOuterR As Double = coilInnerR + windingDepth
        SolidStrips(coilInnerR, coilOuterR, vcY1, vcY2, tintFor(coilT, coilBaseCave), Colors.SaddleBrown)

        ' ── Dashed gap edges when the winding overhangs the frontplate ──────
        If vcY1 < fpY1 OrElse vcY2 > fpY2 Then
            For Each chk In {fpY1, fpY2}
                xCanvas.Children.Add(New Line() With
                    {.X1 = CanvasX(poleR), .Y1 = CanvasY(chk),
                     .X2 = CanvasX(fpID / 2.0), .Y2 = CanvasY(chk),
                     .Stroke = Brushes.DarkRed, .StrokeThickness = 0.8, .StrokeDashArray = New DoubleCollection From {4, 2}})
            Next
        End If

        ' ── Frontplate ───────────────────────────────────────────────────────
        SolidStrips(fpID / 2.0, fpOD / 2.0, fpY1, fpY2, tintFor(fpT, bpBaseCave), Colors.Black)

        ' ── CL (centre line) dashed vertical marker at r = 0 ────────────────
        xCanvas.Children.Add(New Line() With
            {.X1 = CanvasX(0), .Y1 = CanvasY(fpY2 + 4),
             .X2 = CanvasX(0), .Y2 = CanvasY(bpY1) + 8,
             .Stroke = Brushes.Gray, .StrokeThickness = 1.0,
             .StrokeDashArray = New DoubleCollection From {6, 3}})
        Dim clLbl = New TextBlock() With {.Text = "CL", .FontSize = 8, .Foreground = Brushes.Gray}
        ' The label is offset 14 px left of the marker and the same distance above
        ' its top end.
        Canvas.SetLeft(clLbl, CanvasX(0) - 14.0)
        Canvas.SetTop(clLbl, CanvasY(fpY2 + 4) - 14.0)
        xCanvas.Children.Add(clLbl)

        ' ── Part labels with temperatures ────────────────────────────────────
        Dim tempSubStr = Function(tAbs As Double) If(res Is Nothing, "", " (" & tAbs.ToString("F1") & ")")
        Dim makeLabel = Function(text As String, fontSz As Double) As TextBlock
                            Dim tb As New TextBlock() With {.Text = text, .FontSize = fontSz, .Foreground = Brushes.Black}
                            ' Measuring with unlimited size fills DesiredSize before any layout
                            ' pass. AddLbl and the leader lines need it for centring and start
                            ' points.
                            tb.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                            xCanvas.Children.Add(tb)
                            Return tb
                        End Function
        Dim AddLbl = Sub(text As String, cx As Double, cy As Double)
                         Dim tb = makeLabel(text, 10.0)
                         Canvas.SetLeft(tb, cx - tb.DesiredSize.Width / 2.0)
                         Canvas.SetTop(tb, cy - tb.DesiredSize.Height / 2.0)
                     End Sub
        Dim leader = Sub(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
                         xCanvas.Children.Add(New Line() With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2, .Stroke = Brushes.DimGray, .StrokeThickness = strokeWidth})
                     End Sub

        ' Same bore rule as magFrontX, so the label centres on the ring as drawn.
        Dim magInnerR As Double = If(magID > 1, magID / 2.0, poleR)
        AddLbl("Frontplate" & tempSubStr(fpT), CanvasX((fpID / 2.0 + fpOD / 2.0) / 2.0), CanvasY((fpY1 + fpY2) / 2.0))
        AddLbl("Magnet" & tempSubStr(magT), CanvasX((magInnerR + magOD / 2.0) / 2.0), CanvasY((mgY1 + mgY2) / 2.0))
        AddLbl("Backplate" & tempSubStr(bpT), CanvasX((poleR + bpOD / 2.0) / 2.0), CanvasY((bpY1 + bpY2) / 2.0))
        ' The pole label sits halfway between the backplate top and the frontplate bottom, inside
        ' the pole column level with the magnet.
        AddLbl("Pole" & tempSubStr(bpT), CanvasX(poleR / 2.0), CanvasY((bpY2 + fpY1) / 2.0))

        ' Former / Gap Air / Coil labels with leader lines
        Dim lblX As Double = bpPxLeft + 4
        Dim rowH As Double = 16
        ' The Former and Gap Air labels stack 16 px apart above the frontplate top, near the axis,
        ' with leaders drawn to their parts.
        Dim formerLblY As Double = CanvasY(fpY2) - 2 * rowH - 14.0
        Dim gapLblY As Double = formerLblY + rowH

        Dim formerLbl = makeLabel("Former" & tempSubStr(formT), 10)
        Canvas.SetLeft(formerLbl, lblX)
        Canvas.SetTop(formerLbl, formerLblY)
        ' The leader starts 2 px right of the label and 7 px below its top. It ends at the
        ' former's inner face, 6 mm above the winding top.
        leader(lblX + formerLbl.DesiredSize.Width + 2, formerLblY + 7, CanvasX(vcInnerR), CanvasY(vcY2 + 6))

        Dim gapLbl = makeLabel("Gap Air" & tempSubStr(gapT), 10)
        Canvas.SetLeft(gapLbl, lblX)
        Canvas.SetTop(gapLbl, gapLblY)
        ' The Gap Air leader ends midway between the coil's outer face and the frontplate bore, at
        ' the gap's mid-height.
        leader(lblX + gapLbl.DesiredSize.Width + 2, gapLblY + 7, CanvasX((coilOuterR + fpID / 2.0) / 2.0), CanvasY(fpY1 + gapH / 2.0))

        Dim coilLbl = makeLabel("Coil" & tempSubStr(coilT), 10)
        ' The coil label sits 8 px right of the coil's outer face, near the winding top. Its
        ' leader runs back to the middle of the winding, 2 mm below its top.
        Dim coilLblX As Double = CanvasX(coilOuterR) + 8
        Dim coilLblY As Double = CanvasY(vcY2) - 4
        Canvas.SetLeft(coilLbl, coilLblX)
        Canvas.SetTop(coilLbl, coilLblY)
        leader(coilLblX - 2, coilLblY + 7, CanvasX((coilInnerR + coilOuterR) / 2.0), CanvasY(vcY2 - 2))

        Dim titleLbl As New TextBlock() With {.Text = "MOTOR CROSS SECTION  (Right Half)", .FontSize = 11, .FontWeight = FontWeights.Bold, .Foreground = Brushes.Black}
        Canvas.SetLeft(titleLbl, bpPxLeft)
        Canvas.SetTop(titleLbl, 6)
        xCanvas.Children.Add(titleLbl)

        ' ── Temperature scale bar ────────────────────────────────────────────
        If res IsNot Nothing Then
            ' The bar sits 20 px from the right edge and its swatches are 10 px wide.
            Dim barX As Double = xCanvas.Width - 20
            Dim barY As Double = heightPxMargin + 10
            Dim barH As Double = 80
            Dim steps As Integer = 20
            For i As Integer = 0 To steps - 1
                ' The top swatch is T_Max (frac 1) and the bottom one is ambient (frac 0). With 20
                ' steps each is 4 px high, plus 0.5 px of overlap to hide seams.
                Dim frac As Double = 1.0 - i / (steps - 1)
                Dim tBar As Double = T_Ambient + frac * (T_Max - T_Ambient)
                Dim swatch As New Rectangle() With {.Width = 10, .Height = barH / steps + 0.5, .Fill = New SolidColorBrush(cTempMap(tBar))}
                Canvas.SetLeft(swatch, barX)
                Canvas.SetTop(swatch, barY + i * barH / steps)
                xCanvas.Children.Add(swatch)
            Next
            Dim hiLbl As New TextBlock() With {.Text = T_Max.ToString("F0") & "°C", .FontSize = 8, .Foreground = Brushes.Black}
            Canvas.SetLeft(hiLbl, barX - 26)
            Canvas.SetTop(hiLbl, barY)
            xCanvas.Children.Add(hiLbl)
            Dim loLbl As New TextBlock() With {.Text = T_Ambient.ToString("F0") & "°C", .FontSize = 8, .Foreground = Brushes.Black}
            Canvas.SetLeft(loLbl, barX - 26)
            Canvas.SetTop(loLbl, barY + barH - 8)
            xCanvas.Children.Add(loLbl)
        End If
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Fill from FenneLio results
    ' ══════════════════════════════════════════════════════════════════════

    Private Sub ThermalAutoFill(designData As DesignTabData)
        ' The DCR box is filled only when blank, so a typed value is kept. G6 here formats with
        ' the current culture, unlike SetNumericControl.
        If designData.Controls.ContainsKey("Th_DCR") Then
            Dim tb = TryCast(designData.Controls("Th_DCR"), TextBox)
            If tb IsNot Nothing AndAlso String.IsNullOrWhiteSpace(tb.Text) Then
                Dim rv = GetDoubleValue(designData, "DCRdisp", 0)
                If rv > 0 Then tb.Text = rv.ToString("G6")
            End If
        End If
        If designData.Controls.ContainsKey("ThCanvas") Then
            Dim cv = TryCast(designData.Controls("ThCanvas"), Canvas)
            ' Redrawing with no results returns the diagram to material colours and removes
            ' temperatures from any earlier run.
            If cv IsNot Nothing Then DrawThermalCrossSection(cv, designData, Nothing)
        End If
    End Sub

End Class

Friend Module AppDefaults
    ''' <summary>Four significant digits without exponent: 10234.5 gives "10230", 0.0123456 gives
    ''' "0.01235".</summary>
    Friend Function FormatSD(v As Double) As String
        If v = 0 OrElse Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return v.ToString()
        Dim mag As Integer = CInt(Math.Floor(Math.Log10(Math.Abs(v))))
        Dim decimals As Integer = Math.Min(15, Math.Max(0, 3 - mag))
        Dim scale As Double = 10 ^ (3 - mag)
        Return (Math.Round(v * scale) / scale).ToString("F" & decimals)
    End Function
End Module
