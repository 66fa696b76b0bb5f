Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Net.Mail
Imports FenneLio.Data
Imports Licence
Imports ExcelDataReader
Imports ZenbeDor.Physics



Partial Public Class MainWindow
    Inherits Window


    '=======================================================================================================================
    '> UI REFRESH
    '=======================================================================================================================
    'NEW DESIGN PROPERTIES CANVAS
    ''' <summary>Refreshes the New Design Km(x), Qts(x) and fs(x) canvases 
    ''' This is called when the Design Properties are selected.
    ''' </summary>
    Private Function RefreshNLCSystem(designData As DesignTabData) As Boolean
        ' The suspension is built first because BuildNLCSystem takes it as input. All three charts
        ' in one refresh therefore come from one snapshot of designData.
        Dim susp As NLCSuspension = BuildNLCSuspension(designData)
        ' The result carries the fs and Qts curves. Each curve has its own Valid flag, Xs/Ys
        ' arrays and YLo/YHi bounds, all of which are used below.
        Dim sys As NLCSystem = BuildNLCSystem(designData, susp)

        ' ── Explicit empty states (distinct from widget hidden;
        '          plot canvases could not safely carry the generic
        '          explanatory overlay). ──
        SetWidgetEmptyState(
            DirectCast(designData.Controls("NLC_KmSymTile"), Border),
            susp.Driver.Valid AndAlso Not (susp.Driver.Xs.Length < 5),
            $"Km(x) curve requires both designers linked and Re, LE, and Bl params on Initial Design.{vbLf}Adjust Initial Design params to identify curve.")

        ' This is the same test the Km tile's empty state used just above, so the chart is drawn
        ' exactly when the tile is marked as populated. Five points is the minimum: a valid driver
        ' with, say, 4 samples shows the empty message and gets no draw call.
        If susp.Driver.Valid AndAlso Not (susp.Driver.Xs.Length < 5) Then
            ' TryCast lets an absent or non-Canvas control skip the draw quietly. The tile lookups
            ' use DirectCast instead, and would throw InvalidCastException if their key held a
            ' control other than a Border.
            Dim c As Canvas = TryCast(designData.Controls("NLC_KmSymCanvas"), Canvas)
            ' Km is drawn from the raw driver arrays with its own routine. Unlike fs and Qts, it
            ' passes no explicit y-range.
            If c IsNot Nothing Then DrawBLSymRangeOnCanvas(c, susp.Driver.Xs, susp.Driver.Ys)
        End If

        ' fs has no minimum point count here. Both the tile state and the draw rest only on
        ' sys.Fs.Valid.
        SetWidgetEmptyState(
            DirectCast(designData.Controls("NLC_FsTile"), Border),
            sys.Fs.Valid, FS_EMPTY_MESSAGE)
        If sys.Fs.Valid Then
            Dim c As Canvas = TryCast(designData.Controls("NLC_FsCanvas"), Canvas)
            If c IsNot Nothing Then
                ' The y-axis bounds come from the curve's own YLo and YHi, and the x label names
                ' millimetres of excursion. The enlarged window repeats this exact call, so keep
                ' the two in step if tile and window should look alike.
                DrawNLCurve(c, sys.Fs.Xs, sys.Fs.Ys, "Hz", Colors.DarkOliveGreen,
                        Nothing, Nothing, Nothing, False, Nothing, Nothing,
                        "x (mm)", sys.Fs.YLo, sys.Fs.YHi)
            End If
        End If

        ' Qts follows the fs pattern, with its own empty message and its own Valid flag deciding
        ' both the tile state and the draw.
        SetWidgetEmptyState(
            DirectCast(designData.Controls("NLC_QtsTile"), Border),
            sys.Qts.Valid, QTS_EMPTY_MESSAGE)
        If sys.Qts.Valid Then
            Dim c As Canvas = TryCast(designData.Controls("NLC_QtsCanvas"), Canvas)
            If c IsNot Nothing Then
                ' Qts uses DarkSlateBlue with the axis unit "Qts", while fs uses DarkOliveGreen
                ' with "Hz". The enlarged window reuses these same pairs.
                DrawNLCurve(c, sys.Qts.Xs, sys.Qts.Ys, "Qts", Colors.DarkSlateBlue,
                        Nothing, Nothing, Nothing, False, Nothing, Nothing,
                        "x (mm)", sys.Qts.YLo, sys.Qts.YHi)
            End If
        End If
        ' Returns True when fs is valid or the driver is valid; Qts never affects the result. For
        ' example, Fs invalid, Qts valid and Driver invalid returns False even though the Qts
        ' chart was drawn. A valid driver with only 3 points returns True even though its tile
        ' shows the empty state.
        Return sys.Fs.Valid OrElse susp.Driver.Valid
    End Function

    Private Const FS_EMPTY_MESSAGE As String = "fs(x) curve requires both designers linked and Mms on Initial Design." & vbLf & "Adjust Initial Design params to identify curve."
    Private Const QTS_EMPTY_MESSAGE As String = "Qts(x) curve requires both designers linked and Mms, Re, Qms and Bl params on Initial Design." & vbLf & "Adjust Initial Design params to identify curve."

    ''' <summary>Shows the tile either way; an empty tile has its canvas cleared and the message
    ''' shown in a note line below it, which a populated tile hides.</summary>
    Private Sub SetWidgetEmptyState(tile As Border, populated As Boolean, message As String)
        If tile Is Nothing Then Return
        tile.Visibility = System.Windows.Visibility.Visible
        Dim body = TryCast(tile.Child, Panel)
        If body Is Nothing Then Return
        Dim note = body.Children.OfType(Of TextBlock)().FirstOrDefault(Function(t) "EmptyState".Equals(t.Tag))
        If note Is Nothing Then
            note = New TextBlock With {.Tag = "EmptyState", .TextWrapping = TextWrapping.Wrap, .FontSize = 11, .Foreground = Brushes.Gray, .MaxWidth = NLC_TileW}
            body.Children.Add(note)
        End If
        note.Text = message
        note.Visibility = If(populated, System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
        If Not populated Then
            For Each cv In body.Children.OfType(Of Canvas)() : cv.Children.Clear() : Next
        End If
    End Sub


    ''' <summary>Enlargement window for a live Initial Design chart, 760x580.
    ''' The chart is redrawn whenever the design refreshes, until the window closes.
    ''' </summary>
    ''' <param name="which">"Fs" -> fs(x); "Qts" -> Qts(x); anything else -> Km(x)
    ''' symmetry range.</param>
    Private Sub ShowNLCSystemWindow(designData As DesignTabData, which As String)
        ' Built once here only to decide whether to open the window at all. The chart itself is
        ' drawn by rebuild, which builds both models again from the design as it stands then.
        Dim susp As NLCSuspension = BuildNLCSuspension(designData)
        Dim sys As NLCSystem = BuildNLCSystem(designData, susp)

        ' Only a curve with data offers a chart.
        Dim hasData As Boolean
        ' The chart is chosen by a string. "Fs" and "Qts" are the two recognised values; every
        ' other value, including Nothing, is treated as a Km request.
        Select Case which
            Case "Fs" : hasData = sys.Fs.Valid
            Case "Qts" : hasData = sys.Qts.Valid
            ' Km also needs a non-null Xs before its Length is read, plus at least five points.
            ' rebuild repeats this same test on every redraw.
            Case Else : hasData = susp.Driver.Valid AndAlso susp.Driver.Xs IsNot Nothing AndAlso Not (susp.Driver.Xs.Length < 5)
        End Select
        ' Without data the method opens no window and registers no refresh action, so the user
        ' only sees the information box.
        If Not hasData Then
            MessageBox.Show("No curve yet — this needs both designers linked, a motor result, and Mms / Re / Qms on Initial Design.",
                            "System", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim title As String
        ' The title follows the same three-way choice. It serves both as the window caption and as
        ' the header text.
        Select Case which
            Case "Fs" : title = "fs(x) — resonance frequency"
            Case "Qts" : title = "Qts(x) — total loss factor (derived)"
            Case Else : title = "Km(x) Symmetry Range"
        End Select

        ' Setting Owner to Me centres the window over the main window. As WPF does for owned
        ' windows, it is also closed when the main window closes, which raises Closed and
        ' unregisters the refresh action below.
        Dim win As New Window With {.Title = title, .Width = 760, .Height = 580,
                                     .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                     .Background = Brushes.White, .Owner = Me}

        ' Three rows: the header and the info line size to their content (Auto), while the star
        ' row gives the chart holder all the remaining height.
        Dim g As New Grid
        g.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        g.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        g.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ' The window title IS the parameter label (formatted, e.g.
        ' "fs(x) — resonance frequency"). Window headers normalize to
        ' HEADER_FONT_SIZE.
        Dim header As New TextBlock With {.Text = title, .FontSize = HEADER_FONT_SIZE,
                                          .FontWeight = FontWeights.Bold,
                                          .HorizontalAlignment = HorizontalAlignment.Center,
                                          .Margin = New Thickness(0, 10, 0, 4)}
        Grid.SetRow(header, 0)
        g.Children.Add(header)

        ' 700x420 chart canvas, clipped to its bounds.
        Dim bigCanvas As New Canvas With {.Width = 700, .Height = 420, .Background = Brushes.White, .ClipToBounds = True}
        ' The 700-wide canvas, plus 20 px margins on each side and a 1 px border on each side,
        ' takes 700 + 40 + 2 = 742 px of the 760 px window width. ClipToBounds on the canvas keeps
        ' any out-of-range plotting inside this frame.
        Dim holder As New Border With {.BorderBrush = New SolidColorBrush(Color.FromRgb(180, 180, 180)),
                                       .BorderThickness = New Thickness(1),
                                       .Margin = New Thickness(20, 5, 20, 5),
                                       .Child = bigCanvas}
        Grid.SetRow(holder, 1)
        g.Children.Add(holder)

        ' Row 2: info line below the chart.
        Dim extra As New TextBlock With {.FontSize = 11, .Foreground = Brushes.Gray,
                                         .Margin = New Thickness(24, 0, 24, 12), .TextWrapping = TextWrapping.Wrap}
        ' The info line sits in the Auto row under the chart and wraps. Longer text therefore
        ' grows that row and shrinks the star row rather than widening the window.
        Grid.SetRow(extra, 2)
        g.Children.Add(extra)

        ' Content is assigned before Show. Show is non-modal, so this method returns straight
        ' after registering the refresh, and the main window stays usable so its edits can drive
        ' live redraws.
        win.Content = g
        win.Show()

        ' Redraws the chart from the current design; registered as a live
        ' refresh action until the window closes.
        Dim rebuild As Action =
            Sub()
                ' Both models are rebuilt from designData on every call rather than reusing susp
                ' and sys from above, so each redraw reflects the design at refresh time. The
                ' lambda captures which, bigCanvas and extra, which ties this action to this one
                ' window.
                Dim s As NLCSuspension = BuildNLCSuspension(designData)
                Dim y As NLCSystem = BuildNLCSystem(designData, s)
                ' Uses the same branch rules as the hasData check. A curve that has become invalid
                ' since the window opened simply gets no draw call in that round, and the window
                ' stays open.
                Select Case which
                    Case "Fs"
                        If y.Fs.Valid Then
                            ' Drawn with the same arguments as the fs tile in RefreshNLCSystem,
                            ' only onto the larger canvas.
                            DrawNLCurve(bigCanvas, y.Fs.Xs, y.Fs.Ys, "Hz", Colors.DarkOliveGreen,
                                    Nothing, Nothing, Nothing, False, Nothing, Nothing,
                                    "x (mm)", y.Fs.YLo, y.Fs.YHi)
                        End If
                    Case "Qts"
                        If y.Qts.Valid Then
                            ' Same arguments as the Qts tile, redirected to bigCanvas.
                            DrawNLCurve(bigCanvas, y.Qts.Xs, y.Qts.Ys, "Qts", Colors.DarkSlateBlue,
                                    Nothing, Nothing, Nothing, False, Nothing, Nothing,
                                    "x (mm)", y.Qts.YLo, y.Qts.YHi)
                        End If
                    Case Else
                        ' The null check comes before the Length read, so a driver with no sample
                        ' array does not throw inside a refresh.
                        If s.Driver.Valid AndAlso s.Driver.Xs IsNot Nothing AndAlso Not (s.Driver.Xs.Length < 5) Then
                            ' The Km chart uses the same routine as the tile, drawn on the big
                            ' canvas.
                            DrawBLSymRangeOnCanvas(bigCanvas, s.Driver.Xs, s.Driver.Ys)
                        End If
                End Select
                ' The info line is reset to empty on every redraw, after whichever branch ran.
                extra.Text = ""
            End Sub
        ' Called once directly so the window shows its chart immediately instead of waiting for
        ' the next design refresh.
        rebuild()
        ' From here on, the action sits in LiveChartRefresh alongside the other entries. Opening
        ' the same chart twice adds two separate actions, one per window.
        designData.LiveChartRefresh.Add(rebuild)
        ' Remove finds the entry by the very delegate instance captured here, so each window
        ' unregisters only its own action. Without this handler the list would keep the closed
        ' window's canvas and label referenced.
        AddHandler win.Closed, Sub() designData.LiveChartRefresh.Remove(rebuild)
    End Sub


    ''' <summary>
    ''' Fixed display order of the specification sheet's groups. A new array is returned on each
    ''' call, so a caller can reorder its copy without affecting anyone else. The rows in
    ''' SpecMasterRows are written in this same group order.
    ''' </summary>
    Private Shared Function SpecGroupOrder() As SpecGroup()
        Return {SpecGroup.Electrical, SpecGroup.Mechanical, SpecGroup.LossFactors,
                SpecGroup.Efficiency, SpecGroup.Displacement, SpecGroup.Motor,
                SpecGroup.VoiceCoil, SpecGroup.Intermediate, SpecGroup.LargeSignal,
                SpecGroup.Graphs, SpecGroup.PartsDescriptions, SpecGroup.PartsDrawings,
                SpecGroup.Notes}
    End Function

    ''' <summary>
    ''' Maps each group to its heading text. Case Else returns the enum member's name, so a group
    ''' added to SpecGroup without a case here still gets its identifier as a label instead of an
    ''' error.
    ''' </summary>
    Private Shared Function SpecGroupDisplay(g As SpecGroup) As String
        Select Case g
            Case SpecGroup.Electrical : Return "Electrical"
            Case SpecGroup.Mechanical : Return "Mechanical"
            Case SpecGroup.LossFactors : Return "Loss factors"
            Case SpecGroup.Efficiency : Return "Efficiency / SPL"
            Case SpecGroup.Displacement : Return "Displacement limits"
            Case SpecGroup.Motor : Return "Motor / magnetic"
            Case SpecGroup.VoiceCoil : Return "Voice coil build"
            Case SpecGroup.Intermediate : Return "Intermediate / build detail"
            Case SpecGroup.LargeSignal : Return "Large-signal parameters"
            Case SpecGroup.Graphs : Return "Graphs"
            Case SpecGroup.PartsDescriptions : Return "Parts descriptions"
            Case SpecGroup.PartsDrawings : Return "Parts drawings"
            Case SpecGroup.Notes : Return "Notes"
            Case Else : Return g.ToString()
        End Select
    End Function

    ''' <summary>The KNOWN master row list -- every documented driver parameter
    ''' (ref: DriversDatabase page "COMPREHENSIVE LIST OF SPEADDRIVERS PARAMETERS",
    ''' plus the screenshot rows), whether built or pending an engine block.
    ''' The Dynamic Design Specification tab renders EVERY row here, not just
    ''' the built/shipped ones: a row whose source is absent ships with SR empty
    ''' (built column pre-checked) and stays visible so its absence is an
    ''' informed choice the user makes. UniqueKey -- never FieldPath, whose
    ''' resolution is the shared probe's job -- carries the link to
    ''' DatabaseColumnMap for rows that do ship.</summary>
    Private Shared Function SpecMasterRows() As List(Of SpecRowDef)
        ' Returns a fresh list on each call, with rows in SpecGroupOrder's order and every key
        ' distinct. LargeSignal rows leave the first label empty and reuse the plain symbol (ReTv
        ' shows "Re"), so their labels collide with small-signal rows and only the key and op
        ' point keep them apart. LargeWarm always pairs with Warm and LargeCold with Cold; all
        ' other rows are Small. The last argument is empty for PendingEngine, large-signal, graph,
        ' part, drawing and notes rows and for some Always rows such as Cmes. XmaxPhys and Xprot
        ' share "XmaxPhysical".
        Return New List(Of SpecRowDef) From {
            New SpecRowDef(SpecGroup.Electrical, "Re", "Re", "Re", "Ohm", "electrical voice coil resistance at DC", SpecOpPoint.Small, SpecAvail.Always, "ReSeries"),
            New SpecRowDef(SpecGroup.Electrical, "RePar", "Re (par)", "Re (par)", "Ohm", "voice coil resistance, coils in parallel", SpecOpPoint.Small, SpecAvail.Always, "ReParallel"),
            New SpecRowDef(SpecGroup.Electrical, "Le", "Le", "Le", "mH", "frequency independent part of voice coil inductance", SpecOpPoint.Small, SpecAvail.Always, "Le_mH"),
            New SpecRowDef(SpecGroup.Electrical, "L2", "L2", "L2", "mH", "para-inductance of voice coil", SpecOpPoint.Small, SpecAvail.PendingEngine, ""),
            New SpecRowDef(SpecGroup.Electrical, "R2", "R2", "R2", "Ohm", "electrical resistance due to eddy current losses", SpecOpPoint.Small, SpecAvail.PendingEngine, ""),
            New SpecRowDef(SpecGroup.Electrical, "Cmes", "Cmes", "Cmes", "uF", "electrical capacitance representing moving mass", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Electrical, "Lces", "Lces", "Lces", "mH", "electrical inductance representing driver compliance", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Electrical, "Res", "Res", "Res", "Ohm", "resistance due to mechanical losses", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Electrical, "fs", "fs", "fs", "Hz", "driver resonance frequency", SpecOpPoint.Small, SpecAvail.Always, "Fo"),
            New SpecRowDef(SpecGroup.Mechanical, "Mms", "Mms", "Mms", "g", "mechanical mass incl air load and voice coil (free air)", SpecOpPoint.Small, SpecAvail.Always, "MmsFA"),
            New SpecRowDef(SpecGroup.Mechanical, "MmsIB", "Mms (IB)", "Mms (IB)", "g", "moving mass in infinite baffle", SpecOpPoint.Small, SpecAvail.Always, "MmsIB"),
            New SpecRowDef(SpecGroup.Mechanical, "Mmd", "Mmd", "Mmd", "g", "mechanical mass of voice coil and diaphragm without air load", SpecOpPoint.Small, SpecAvail.Always, "Mmd"),
            New SpecRowDef(SpecGroup.Mechanical, "Rms", "Rms", "Rms", "kg/s", "mechanical resistance of total-driver losses", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Mechanical, "Cms", "Cms", "Cms", "mm/N", "mechanical compliance of driver suspension", SpecOpPoint.Small, SpecAvail.Always, "CmsUmN"),
            New SpecRowDef(SpecGroup.Mechanical, "Kms", "Kms", "Kms", "N/mm", "mechanical stiffness of driver suspension", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Mechanical, "Bl", "Bl", "Bl", "N/A", "force factor (Bl product)", SpecOpPoint.Small, SpecAvail.Always, "BL_TmS"),
            New SpecRowDef(SpecGroup.Mechanical, "BlPar", "Bl (par)", "Bl (par)", "N/A", "force factor, coils in parallel", SpecOpPoint.Small, SpecAvail.Always, "BL_TmP"),
            New SpecRowDef(SpecGroup.Mechanical, "Sd", "Sd", "Sd", "cm2", "diaphragm area", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Mechanical, "LambdaS", "Lambda s", "Lambda s", "", "suspension creep factor", SpecOpPoint.Small, SpecAvail.PendingEngine, ""),
            New SpecRowDef(SpecGroup.LossFactors, "Qms", "Qms", "Qms", "", "mechanical Q-factor (Rms only)", SpecOpPoint.Small, SpecAvail.Always, "Qms"),
            New SpecRowDef(SpecGroup.LossFactors, "Qes", "Qes", "Qes", "", "electrical Q-factor (Re only)", SpecOpPoint.Small, SpecAvail.Always, "Qes"),
            New SpecRowDef(SpecGroup.LossFactors, "Qts", "Qts", "Qts", "", "total Q-factor (Re and Rms)", SpecOpPoint.Small, SpecAvail.Always, "Qts"),
            New SpecRowDef(SpecGroup.LossFactors, "Qtp", "Qtp", "Qtp", "", "total Q-factor considering all losses", SpecOpPoint.Small, SpecAvail.PendingEngine, ""),
            New SpecRowDef(SpecGroup.Efficiency, "n0", "n0", "n0", "%", "reference efficiency (2 pi radiation using Re)", SpecOpPoint.Small, SpecAvail.Always, ""),
            New SpecRowDef(SpecGroup.Efficiency, "Lm", "Lm", "Lm", "dB", "characteristic SPL (1 m, 1 W @ Re)", SpecOpPoint.Small, SpecAvail.Always, "SPL_1W1M_Re"),
            New SpecRowDef(SpecGroup.Efficiency, "Lnom", "Lnom", "Lnom", "dB", "nominal sensitivity (1 m, 1 W @ Zn)", SpecOpPoint.Small, SpecAvail.Always, "SPL_1W1M_Nom"),
            New SpecRowDef(SpecGroup.Efficiency, "SPL283S", "Lm (2.83V)", "Lm (2.83V)", "dB", "SPL at 2.83 V, coils series", SpecOpPoint.Small, SpecAvail.Always, "SPL_283V_S"),
            New SpecRowDef(SpecGroup.Efficiency, "SPL283P", "Lm (2.83V par)", "Lm (2.83V par)", "dB", "SPL at 2.83 V, coils parallel", SpecOpPoint.Small, SpecAvail.Always, "SPL_283V_P"),
            New SpecRowDef(SpecGroup.Efficiency, "Vas", "Vas", "Vas", "l", "equivalent air volume of suspension", SpecOpPoint.Small, SpecAvail.Always, "VasLiters"),
            New SpecRowDef(SpecGroup.Efficiency, "VasFt3", "Vas (ft3)", "Vas (ft3)", "ft3", "equivalent air volume of suspension (cubic feet)", SpecOpPoint.Small, SpecAvail.Always, "VasFt3"),
            New SpecRowDef(SpecGroup.Displacement, "XmaxPhys", "Xmax", "Xmax", "mm", "physical maximum linear excursion", SpecOpPoint.Small, SpecAvail.Always, "XmaxPhysical"),
            New SpecRowDef(SpecGroup.Displacement, "Xmax10", "Xmax (10%)", "Xmax (10%)", "mm", "excursion at 10% distortion criterion", SpecOpPoint.Small, SpecAvail.Always, "Xmax10"),
            New SpecRowDef(SpecGroup.Displacement, "Xmax20", "Xmax (20%)", "Xmax (20%)", "mm", "excursion at 20% distortion criterion", SpecOpPoint.Small, SpecAvail.Always, "Xmax20"),
            New SpecRowDef(SpecGroup.Displacement, "Xprot", "Xprot", "Xprot", "mm", "protection limit (= physical Xmax until Displacement Limits block lands)", SpecOpPoint.Small, SpecAvail.Always, "XmaxPhysical"),
            New SpecRowDef(SpecGroup.Motor, "Bg", "Bg", "Bg", "T", "gap flux density", SpecOpPoint.Small, SpecAvail.Always, "GapB"),
            New SpecRowDef(SpecGroup.Motor, "IntCoilB", "B (coil)", "B (coil)", "T", "coil-integrated flux density", SpecOpPoint.Small, SpecAvail.Always, "IntegratedCoilB"),
            New SpecRowDef(SpecGroup.Motor, "GapWidth", "g", "g", "mm", "magnetic gap width", SpecOpPoint.Small, SpecAvail.Always, "GapWidth"),
            New SpecRowDef(SpecGroup.Motor, "GapSymOffset", "offset", "offset", "mm", "Bl symmetry offset", SpecOpPoint.Small, SpecAvail.Always, "GapSymOffset"),
            New SpecRowDef(SpecGroup.Motor, "MagWeight", "m (mag)", "m (mag)", "g", "magnet mass", SpecOpPoint.Small, SpecAvail.Always, "MagnetWeight"),
            New SpecRowDef(SpecGroup.Motor, "BgLoss", "Bg loss", "Bg loss", "%", "gap flux loss from saturation", SpecOpPoint.Small, SpecAvail.Always, "BgLoss"),
            New SpecRowDef(SpecGroup.Motor, "FPSat", "FP sat", "FP sat", "%", "front plate saturation", SpecOpPoint.Small, SpecAvail.Always, "FPSaturation"),
            New SpecRowDef(SpecGroup.Motor, "BPSat", "BP sat", "BP sat", "%", "back plate saturation", SpecOpPoint.Small, SpecAvail.Always, "BPSaturation"),
            New SpecRowDef(SpecGroup.Motor, "PoleSat", "Pole sat", "Pole sat", "%", "pole saturation", SpecOpPoint.Small, SpecAvail.Always, "PoleSaturation"),
            New SpecRowDef(SpecGroup.Motor, "MinBPTh", "BP min", "BP min", "mm", "minimum back plate thickness", SpecOpPoint.Small, SpecAvail.Always, "MinBPThickness"),
            New SpecRowDef(SpecGroup.Motor, "MinWallTh", "wall min", "wall min", "mm", "minimum wall thickness", SpecOpPoint.Small, SpecAvail.Always, "MinWallThickness"),
            New SpecRowDef(SpecGroup.Motor, "CupOD", "Cup OD", "Cup OD", "mm", "CYoke cup outer diameter", SpecOpPoint.Small, SpecAvail.Always, "CupOD"),
            New SpecRowDef(SpecGroup.VoiceCoil, "CoilOD", "VC OD", "VC OD", "mm", "voice coil outer diameter", SpecOpPoint.Small, SpecAvail.Always, "VoiceCoilOD"),
            New SpecRowDef(SpecGroup.VoiceCoil, "Turns", "N", "N", "", "total voice coil turns", SpecOpPoint.Small, SpecAvail.Always, "CoilTurns"),
            New SpecRowDef(SpecGroup.VoiceCoil, "WireLen", "L (wire)", "L (wire)", "m", "total conductor length", SpecOpPoint.Small, SpecAvail.Always, "TotalWireLength"),
            New SpecRowDef(SpecGroup.VoiceCoil, "CoilMass", "m (coil)", "m (coil)", "g", "voice coil mass", SpecOpPoint.Small, SpecAvail.Always, "CoilTotalMass"),
            New SpecRowDef(SpecGroup.VoiceCoil, "DCRL1", "Re (L1)", "Re (L1)", "Ohm", "layer 1 DC resistance", SpecOpPoint.Small, SpecAvail.Always, "DCRL1"),
            New SpecRowDef(SpecGroup.VoiceCoil, "DCRL2", "Re (L2)", "Re (L2)", "Ohm", "layer 2 DC resistance", SpecOpPoint.Small, SpecAvail.Always, "DCRL2"),
            New SpecRowDef(SpecGroup.VoiceCoil, "DCRL3", "Re (L3)", "Re (L3)", "Ohm", "layer 3 DC resistance", SpecOpPoint.Small, SpecAvail.Always, "DCRL3"),
            New SpecRowDef(SpecGroup.VoiceCoil, "DCRL4", "Re (L4)", "Re (L4)", "Ohm", "layer 4 DC resistance", SpecOpPoint.Small, SpecAvail.Always, "DCRL4"),
            New SpecRowDef(SpecGroup.VoiceCoil, "WireLenL1", "L (L1)", "L (L1)", "m", "layer 1 wire length", SpecOpPoint.Small, SpecAvail.Always, "WireLenL1"),
            New SpecRowDef(SpecGroup.VoiceCoil, "WireLenL2", "L (L2)", "L (L2)", "m", "layer 2 wire length", SpecOpPoint.Small, SpecAvail.Always, "WireLenL2"),
            New SpecRowDef(SpecGroup.VoiceCoil, "WireLenL3", "L (L3)", "L (L3)", "m", "layer 3 wire length", SpecOpPoint.Small, SpecAvail.Always, "WireLenL3"),
            New SpecRowDef(SpecGroup.VoiceCoil, "WireLenL4", "L (L4)", "L (L4)", "m", "layer 4 wire length", SpecOpPoint.Small, SpecAvail.Always, "WireLenL4"),
            New SpecRowDef(SpecGroup.Intermediate, "Rme", "Rme", "Rme", "", "mechanical resistance (model internal) - confirm unit", SpecOpPoint.Small, SpecAvail.Always, "Rme"),
            New SpecRowDef(SpecGroup.Intermediate, "Fme", "Fme", "Fme", "", "(model internal) - confirm unit", SpecOpPoint.Small, SpecAvail.Always, "Fme"),
            New SpecRowDef(SpecGroup.Intermediate, "ConeCms", "Cms (cone)", "Cms (cone)", "um/N", "cone/surround compliance - confirm unit", SpecOpPoint.Small, SpecAvail.Always, "ConeCms"),
            New SpecRowDef(SpecGroup.Intermediate, "SpiderCms", "Cms (spider)", "Cms (spider)", "um/N", "spider compliance - confirm unit", SpecOpPoint.Small, SpecAvail.Always, "SpiderCms"),
            New SpecRowDef(SpecGroup.Intermediate, "NonCoilMass", "m (non-coil)", "m (non-coil)", "g", "moving mass excluding coil", SpecOpPoint.Small, SpecAvail.Always, "NonCoilMass"),
            New SpecRowDef(SpecGroup.Intermediate, "MaFA", "Ma (FA)", "Ma (FA)", "g", "air load mass, free air", SpecOpPoint.Small, SpecAvail.Always, "MaFreeAir"),
            New SpecRowDef(SpecGroup.Intermediate, "MaIB", "Ma (IB)", "Ma (IB)", "g", "air load mass, infinite baffle", SpecOpPoint.Small, SpecAvail.Always, "MaInfiniteBaffle"),
            New SpecRowDef(SpecGroup.Intermediate, "FoQts", "fs*Qts", "fs*Qts", "", "resonance-Q product", SpecOpPoint.Small, SpecAvail.Always, "FoQts"),
            New SpecRowDef(SpecGroup.LargeSignal, "dTv", "", "dTv", "K", "voice coil temperature rise (warm)", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "ReTv", "", "Re", "Ohm", "voice coil resistance at operating temperature", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "QesTv", "", "Qes", "", "electrical Q-factor at operating temperature", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "QtsTv", "", "Qts", "", "total Q-factor at operating temperature", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "n0Tv", "", "n0", "%", "reference efficiency at operating temperature", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "LmTv", "", "Lm", "dB", "characteristic SPL at operating temperature", SpecOpPoint.LargeWarm, SpecAvail.Warm, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "fsCold", "", "fs", "Hz", "resonance at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "QmsCold", "", "Qms", "", "mechanical Q-factor at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "QesCold", "", "Qes", "", "electrical Q-factor at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "QtsCold", "", "Qts", "", "total Q-factor at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "CmsCold", "", "Cms", "mm/N", "compliance at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "KmsCold", "", "Kms", "N/mm", "stiffness at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "BlCold", "", "Bl", "N/A", "force factor at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.LargeSignal, "VasCold", "", "Vas", "l", "equivalent air volume at large excursion", SpecOpPoint.LargeCold, SpecAvail.Cold, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphBlx", "Bl(x)", "Bl(x)", "", "force factor vs excursion", SpecOpPoint.Small, SpecAvail.GraphLive, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphLex", "Le(x)", "Le(x)", "", "inductance vs excursion", SpecOpPoint.Small, SpecAvail.GraphLive, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphKmsx", "Kms(x)", "Kms(x)", "", "stiffness vs excursion", SpecOpPoint.Small, SpecAvail.GraphFramed, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphLi", "L(i)", "L(i)", "", "inductance vs current", SpecOpPoint.Small, SpecAvail.GraphFramed, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphZ", "Z(f)", "Z(f)", "", "impedance magnitude vs frequency", SpecOpPoint.Small, SpecAvail.GraphSpeaDA, ""),
            New SpecRowDef(SpecGroup.Graphs, "GraphIBFR", "SPL(f)", "SPL(f)", "", "infinite-baffle frequency response", SpecOpPoint.Small, SpecAvail.GraphPending, ""),
            New SpecRowDef(SpecGroup.PartsDescriptions, "PartVC", "Voice coil", "Voice coil", "", "voice coil dimensional / material description", SpecOpPoint.Small, SpecAvail.PartText, ""),
            New SpecRowDef(SpecGroup.PartsDescriptions, "PartMotor", "Motor", "Motor", "", "motor dimensional / material description", SpecOpPoint.Small, SpecAvail.PartText, ""),
            New SpecRowDef(SpecGroup.PartsDescriptions, "PartSpider", "Spider", "Spider", "", "spider dimensional / material description", SpecOpPoint.Small, SpecAvail.PartText, ""),
            New SpecRowDef(SpecGroup.PartsDescriptions, "PartSurround", "Surround", "Surround", "", "surround dimensional / material description", SpecOpPoint.Small, SpecAvail.PartText, ""),
            New SpecRowDef(SpecGroup.PartsDescriptions, "PartCone", "Cone / cap", "Cone / cap", "", "cone and dust cap dimensional / material description", SpecOpPoint.Small, SpecAvail.PartText, ""),
            New SpecRowDef(SpecGroup.PartsDrawings, "DrawVC", "Voice coil drawing", "Voice coil drawing", "", "voice coil drawing", SpecOpPoint.Small, SpecAvail.DrawDesignDriven, ""),
            New SpecRowDef(SpecGroup.PartsDrawings, "DrawMotor", "Motor drawing", "Motor drawing", "", "motor cross-section drawing", SpecOpPoint.Small, SpecAvail.DrawDesignDriven, ""),
            New SpecRowDef(SpecGroup.PartsDrawings, "DrawSpider", "Spider drawing", "Spider drawing", "", "spider drawing (link box on Spider page)", SpecOpPoint.Small, SpecAvail.DrawLinked, ""),
            New SpecRowDef(SpecGroup.PartsDrawings, "DrawCone", "Diaphragm drawing", "Diaphragm drawing", "", "cone / diaphragm drawing (link box on Diaphragm page)", SpecOpPoint.Small, SpecAvail.DrawLinked, ""),
            New SpecRowDef(SpecGroup.PartsDrawings, "DrawAssembly", "Assembly drawing", "Assembly drawing", "", "assembly cross-section (needs spider and diaphragm linked)", SpecOpPoint.Small, SpecAvail.DrawAssembly, ""),
            New SpecRowDef(SpecGroup.Notes, "Notes", "Notes", "Notes", "", "free-text notes (per design)", SpecOpPoint.Small, SpecAvail.NotesText, "")
        }
    End Function


End Class
