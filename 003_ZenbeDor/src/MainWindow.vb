Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports FenneLio.Data.Interfaces
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations
Imports ZenbeDor.Helpers
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window

    ' True once the startup update check has been started this session.

    ' Canvas tile dimensions shared by BuildLiTileBody, BuildCanvasTile, and the
    ' chart drawing helpers (matches the Results Dashboard tiles).

    Private _liCoefs As LiCoefficientSet
    Private _dbContext As FenneLio.Data.Data.DatabaseContext

    ''' <summary>
    ''' Opens the issues board in the system's default handler, using FeedbackConfig.BoardUrl when
    ''' it holds text and the built-in board address when it is empty or whitespace.
    ''' </summary>
    Private Sub HelpKnownIssues(sender As Object, e As RoutedEventArgs)
        Dim url As String = FeedbackConfig.BoardUrl
        If String.IsNullOrWhiteSpace(url) Then url = "https://licence.vendor.example/board"
        Try
            ' UseShellExecute must be True on .NET 8, where it defaults to False; without it,
            ' Process.Start would treat the address as an executable path and fail instead of
            ' handing it to the default browser.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Passing Me as the owner makes the warning modal to this window. The message shows
            ' the address that was tried and the exception text, so the user can open it by hand.
            MessageBox.Show(Me, $"Could not open {url}:{vbLf}{ex.Message}", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    '===========================================================================
    '  STARTUP UPDATE CHECK
    '  On first load, run the update check once.
    '===========================================================================
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' WPF can raise Loaded more than once for the same window, for example when it is re-added
        ' to the visual tree. This flag keeps the update check to a single run per session.
        If _updateCheckStarted Then Return
        ' The flag is set before RunUpdateCheck is called, so a second Loaded that arrives while
        ' the check is still running also returns early.
        _updateCheckStarted = True
        RunUpdateCheck()
    End Sub

    '===========================================================================
    '  COPY-DATA / VIEW PLACEHOLDERS
    '  Edit→Copy Data / Paste Data and View menu items.
    '===========================================================================
    Private Sub EditCopy(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Copy will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub EditPaste(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Paste will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub ViewToggleOverview(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Toggle Overview panel will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub ViewResetLayout(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Reset Layout will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    '===========================================================================
    '  BETA-NOTES PLACEHOLDERS
    '  Help menu items for the user guide and keyboard shortcut list.
    '===========================================================================
    Private Sub HelpUserGuide(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("The user guide is being written and will arrive in a later beta.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub HelpShortcuts(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Keyboard Shortcuts will be implemented.", "FenneLio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    '===========================================================================
    '  NONLINEAR CURVES TAB
    '===========================================================================

    ''' <summary>
    ''' Build the page content for the Nonlinear Curves tab.
    ''' All curve canvases use the same fixed tile size as the simulated frequency response
    ''' tiles on the Results Dashboard (292 w × 185 h), laid out in wrapping rows of three.
    ''' Returns a ScrollViewer to be set as the tab content.
    ''' </summary>
    Private Function CreateNonlinearCurvesPage(designData As DesignTabData) As UIElement
        ' Main page container
        Dim pageScroller As New ScrollViewer With {
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .Background = Brushes.Transparent,
            .FlowDirection = FlowDirection.RightToLeft,
            .MaxHeight = 700
        }

        ' The ScrollViewer is RightToLeft only so that its vertical scrollbar sits on the left
        ' edge. This panel switches back to LeftToRight so the tiles, text and canvases inside are
        ' not mirrored.
        Dim mainStack As New StackPanel With {
            .Margin = New Thickness(10),
            .FlowDirection = FlowDirection.LeftToRight
        }

        ' Status / instructions
        Dim statusText As New TextBlock With {
            .Text = "Curves refresh automatically when you open this page.",
            .FontSize = 11,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(4, 0, 0, 8)
        }
        ' The status text is registered under "NLC_Status" so RefreshNonlinearCurvesTab can find
        ' it later and rewrite the caption after each redraw.
        designData.Controls("NLC_Status") = statusText
        mainStack.Children.Add(statusText)

        ' WrapPanel holds all tiles; fixed Width so exactly 3 fit per row
        Dim tileWrapPanel As New WrapPanel With {
            .Orientation = Orientation.Horizontal,
            .Width = (NLC_TileW + NLC_TileChrome) * NLC_Cols, ' tile + padding (8×2) + border (1×2) + margin (4×2)
            .HorizontalAlignment = HorizontalAlignment.Left
        }

        ' Helper lambda: builds one Border tile with a fixed-size Canvas
        ' whose name is stored in designData.Controls; adds the tile to the
        ' wrap panel and returns the tile Border.
        Dim BuildCanvasTile =
            Function(headerText As String, canvasKey As String, tileKey As String, onOpen As Action) As Border
                ' The lambda captures designData and tileWrapPanel. Each call registers its canvas
                ' and adds its tile to the panel, so the order of the calls below sets each tile's
                ' position in the three-column grid.
                Dim bodyPanel As New StackPanel
                Dim headerTB As New TextBlock With {
                    .Text = headerText,
                    .FontFamily = New FontFamily("Segoe UI"),
                    .FontSize = 12,
                    .FontWeight = FontWeights.SemiBold,
                    .Foreground = New SolidColorBrush(DarkTextMuted),
                    .Margin = New Thickness(2, 0, 0, 4)
                }
                bodyPanel.Children.Add(headerTB)

                ' Every curve canvas gets the same fixed 292 × 185 size, so the tiles line up in
                ' the wrap panel whatever is drawn inside them. The chart helpers draw into this
                ' fixed area.
                Dim cv As New Canvas With {
                    .Width = NLC_TileW,
                    .Height = NLC_TileH,
                    .Background = Brushes.White
                }
                ' Register the canvas so the orchestrator can find it
                designData.Controls(canvasKey) = cv
                bodyPanel.Children.Add(cv)

                Dim tile As New Border With {
                    .Background = New SolidColorBrush(DarkPanel),
                    .BorderBrush = New SolidColorBrush(DarkBorder),
                    .BorderThickness = New Thickness(1),
                    .CornerRadius = New CornerRadius(12),
                    .Padding = New Thickness(8),
                    .Margin = New Thickness(4),
                    .Child = bodyPanel
                }
                ' An empty tileKey skips registering the tile. The Bl(x) and Le(x,i=0) tiles pass
                ' "" because no code here ever changes their visibility. The B(z), symmetry and
                ' suspension tiles are registered so the refresh can show or hide them.
                If Not String.IsNullOrEmpty(tileKey) Then designData.Controls(tileKey) = tile
                If onOpen IsNot Nothing Then
                    tile.Cursor = Cursors.Hand
                    ' A Border is not a Control, so it has no MouseDoubleClick event. A
                    ' double-click is detected from the ClickCount of MouseLeftButtonDown instead.
                    AddHandler tile.MouseLeftButtonDown,
                        Sub(s, ev)
                            ' ClickCount counts 2, 3 and so on within the system double-click
                            ' time. A triple-click therefore calls onOpen a second time.
                            If ev.ClickCount >= 2 Then onOpen()
                        End Sub
                End If
                ' The wrap panel is (292 + 26) × 3 = 954 wide. Each tile needs 292 for the canvas,
                ' 16 for padding, 2 for the border and 8 for margin, which is 318. Three tiles fit
                ' in one row, and the fourth would need 1272, so it wraps.
                tileWrapPanel.Children.Add(tile)
                Return tile
            End Function

        '── B-Field & Inductance panel (Section 1): field plot + inductance curves.
        Dim blProfTile = BuildCanvasTile("B(z)  —  T  (gap profile)", "NLC_BProfCanvas", "NLC_BProfTile",
                     Sub() ShowBProfileWindow(designData))
        ' Each tooltip wraps a TextBlock capped at 420 wide so the long explanation wraps instead
        ' of stretching across the screen. The last paragraph tells the user about the
        ' double-click behaviour.
        blProfTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "B(z) Gap Field Profile — flux density along the gap axis at the gap radius. Shows how the field is concentrated across the front plate thickness and how it fringes above and below the gap. The coil turns outside the concentrated region contribute less force, which is what shapes Bl(x)." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        ' The Bl(x) tile passes no tileKey, so it stays visible at all times. When there is no
        ' data, the refresh writes a message into its canvas rather than hiding the tile.
        Dim blTile = BuildCanvasTile("Bl(x)  —  T·m", "NLC_BlCanvas", "",
                     Sub() ShowBLCurveWindow(designData))
        blTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Bl(x) Force Factor — the force on the coil per ampere as a function of coil displacement, in T·m. Falls off as the winding leaves the gap field. Its asymmetry generates even-order distortion and a DC displacement component; its curvature sets Xmax at the 82% and 70% criteria (Xmax10 / Xmax20)." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim blSymTile = BuildCanvasTile("Bl(x) Symmetry Range  —  mm", "NLC_BlSymCanvas", "NLC_BlSymTile",
                     Sub() ShowBLSymRangeWindow(designData))
        blSymTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Bl(x) Symmetry Range — the coil offset that would make Bl(x) symmetric, plotted against excursion amplitude. Read it as the optimal coil rest position: a constant offset across amplitude indicates a plain coil-position error that can be corrected in manufacture; an amplitude-dependent offset indicates a field-geometry asymmetry in the motor itself." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim leTile = BuildCanvasTile("Le(x,i=0) Voice Coil Inductance  —  mH", "NLC_LeCanvas", "",
                     Sub() ShowLeCurveWindow(designData))
        leTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Le(x,i=0) — voice coil inductance vs displacement at rest current. The inductance of most drivers is strongly asymmetric: as the coil moves toward the backplate the inductance rises, because the magnetic field generated by the coil current sees a shorter air path and therefore a lower magnetic resistance; moving outward it falls. This asymmetry generates even-order harmonic distortion and a DC component above the resonance frequency, and its direction can be used to check driver polarity. The x=0 value is the Le figure quoted on the Initial Design and Voice Coil pages." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        ' This tile uses BuildNLCTile instead of BuildCanvasTile because its body is a bordered
        ' panel holding both a canvas and a readout line, not a bare canvas. The open action
        ' receives designData so the full window can use the same data.
        Dim liTile = BuildNLCTile("Le(x=0,i) Voice Coil Inductance  —  mH vs A",
                     BuildLiTileBody(designData), Sub() ShowLiCurveWindow(designData))
        ' BuildNLCTile has already set a short string tooltip because onOpen is non-null. This
        ' assignment replaces it with the fuller explanation.
        liTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Le(x=0,i) — voice coil inductance vs coil current with the coil at rest. This nonlinearity follows the permeability of the iron in the pole and plates: positive current aids the magnet and pushes the iron toward saturation, reducing inductance; the variation stays small when the static flux already holds the iron well up its BH curve. Contributes to harmonic distortion above the resonance frequency. L0 is read from the Le(x) curve at x=0, so it always matches the quoted Le figure." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}
        ' Unlike BuildCanvasTile, BuildNLCTile does not add the tile to the wrap panel, so it is
        ' added here. That places it fifth, right after the Le(x,i=0) tile.
        tileWrapPanel.Children.Add(liTile)

        ' ── Suspension panel (Section 2): tiles remain hidden until the solver populates them
        Dim kmsDrvTile = BuildCanvasTile("Driver Kms(x)  —  N/mm", "NLC_KmsDriverCanvas", "NLC_KmsDriverTile",
                     Sub() ShowNLCKmsWindow(designData, "Driver"))
        ' The "Driver", "Cms", "Spider" and "Edge" strings passed to ShowNLCKmsWindow, and "Km",
        ' "Fs" and "Qts" passed to ShowNLCSystemWindow, pick which curve the full window plots.
        kmsDrvTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Driver Kms(x) — total suspension stiffness vs displacement: spider and surround combined, per-direction blend from the linked designers. Its asymmetry generates even-order distortion and shifts the coil rest position under drive; its rise at the extremes is what limits excursion at the 10% and 20% distortion criteria." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim cmsDrvTile = BuildCanvasTile("Driver Cms(x)  —  mm/N", "NLC_CmsDriverCanvas", "NLC_CmsDriverTile",
                     Sub() ShowNLCKmsWindow(designData, "Cms"))
        cmsDrvTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Driver Cms(x) — total suspension compliance vs displacement, the inverse of Kms(x). Klippel presents suspensions as compliance; a flat wide Cms(x) means low suspension distortion across travel." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim kmsSpiderTile = BuildCanvasTile("Spider Kms(x)  —  N/mm", "NLC_KmsSpiderCanvas", "NLC_KmsSpiderTile",
                     Sub() ShowNLCKmsWindow(designData, "Spider"))
        kmsSpiderTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Spider Kms(x) — the spider's stiffness contribution alone, from the linked Spider designer. Compare against Surround Kms(x) to see which part of the suspension dominates, and where each hardens." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim kmsSymTile = BuildCanvasTile("Km(x) Symmetry Range  —  mm", "NLC_KmSymCanvas", "NLC_KmSymTile",
                     Sub() ShowNLCSystemWindow(designData, "Km"))
        kmsSymTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Kms(x) Symmetry Range — the rest-position offset that would make the suspension stiffness symmetric, vs excursion amplitude. A constant offset indicates the coil sitting away from the suspension's mechanical centre; an amplitude-dependent offset indicates asymmetry in the parts themselves." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim kmsEdgeTile = BuildCanvasTile("Surround Kms(x)  —  N/mm", "NLC_KmsEdgeCanvas", "NLC_KmsEdgeTile",
                     Sub() ShowNLCKmsWindow(designData, "Edge"))
        kmsEdgeTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Surround Kms(x) — the surround's stiffness contribution alone, from the linked Surround designer. Membrane tension on the push side typically hardens a half-roll surround well before the pull side; that asymmetry shows here." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim fsTile = BuildCanvasTile("fs(x)  —  Hz", "NLC_FsCanvas", "NLC_FsTile",
                     Sub() ShowNLCSystemWindow(designData, "Fs"))
        fsTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "fs(x) — resonance frequency vs displacement, following the stiffness: fs(x) = sqrt(Kms(x)/Mms)/2π. Rising fs at the extremes is the suspension hardening; asymmetry mirrors the Kms(x) asymmetry." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        Dim qtsTile = BuildCanvasTile("Qts(x)  —  derived", "NLC_QtsCanvas", "NLC_QtsTile",
                     Sub() ShowNLCSystemWindow(designData, "Qts"))
        qtsTile.ToolTip = New ToolTip With {.Content = New TextBlock With {
            .Text = "Qts(x) — total Q vs displacement, derived from Kms(x) with Bl(x) at the same displacement. Shows how damping and control change across travel as both the motor and the suspension leave their small-signal values." & vbCrLf & vbCrLf & "Double-click opens the full window.",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 420}}

        ' Hide all Suspension panel tiles initially; they are revealed by
        ' RefreshNLCSuspension when suspension data is available.
        Dim suspTiles As Border() = {kmsDrvTile, cmsDrvTile, kmsSpiderTile,
                                     kmsSymTile, kmsEdgeTile, fsTile, qtsTile}
        ' Collapsed takes no layout space, unlike Hidden, so the wrap panel reflows without gaps.
        ' With every suspension tile collapsed, the page shows B(z), Bl(x) and Bl symmetry in the
        ' first row, and Le(x) and Le(i) in the second.
        For Each t In suspTiles
            t.Visibility = System.Windows.Visibility.Collapsed
        Next

        mainStack.Children.Add(tileWrapPanel)

        ' Provide the live-chart-refresh hook so other pages can refresh this tab
        ' when their calculations run.
        designData.LiveChartRefresh.Add(
            Sub() RefreshNonlinearCurvesTab(designData))

        ' Nothing is drawn while the page is built. Every canvas stays empty until
        ' RefreshNonlinearCurvesTab runs, either when the page opens or through the
        ' LiveChartRefresh hook registered above.
        pageScroller.Content = mainStack
        Return pageScroller
    End Function

    ''' <summary>
    ''' Wrap a NLC canvas tile in a titled, styled border so it matches the
    ''' Physics-tab tile appearance (dark theme, rounded corners, bold title).
    ''' </summary>
    Private Function BuildNLCTile(headerText As String, body As UIElement, onOpen As Action) As Border
        ' The header and border styling repeat what BuildCanvasTile does, so a tile with an
        ' arbitrary body looks the same as the canvas tiles next to it.
        Dim bodyPanel As New StackPanel
        Dim headerTB As New TextBlock With {
            .Text = headerText,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(DarkTextMuted),
            .Margin = New Thickness(2, 0, 0, 4)
        }
        bodyPanel.Children.Add(headerTB)
        ' The body is added below the header as given. Its size sets the tile size, which is why
        ' BuildLiTileBody fixes its outer Border at 292 × 185.
        bodyPanel.Children.Add(body)

        Dim tile As New Border With {
            .Background = New SolidColorBrush(DarkPanel),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(8),
            .Margin = New Thickness(4),
            .Child = bodyPanel
        }
        ' With no open action, the tile gets no tooltip, no hand cursor and no double-click
        ' handler.
        If onOpen IsNot Nothing Then
            tile.ToolTip = "Double-click to open in its own window"
            tile.Cursor = Cursors.Hand
            AddHandler tile.MouseLeftButtonDown,
                Sub(s, ev)
                    If ev.ClickCount >= 2 Then onOpen()
                End Sub
        End If
        ' The caller has to place the returned tile itself. This function adds it to no panel.
        Return tile
    End Function

    ''' <summary>
    ''' Build the contents of the small Le(x=0,i) tile: a compact white canvas with
    ''' the Le-vs-current curve, and a readout line giving the L0 value and current
    ''' range. The control names match those used by the full graph window so the
    ''' generic chart helpers draw into it unchanged.
    ''' </summary>
    Private Function BuildLiTileBody(designData As DesignTabData) As UIElement
        ' Outer Border: registered so DrawLiCurve can set its Width/Height to the
        ' computed preserve-aspect size. An un-sized Border shrinks to nothing, so the
        ' fixed tile dimensions are applied up front.
        Dim body As New Border With {.Width = NLC_TileW, .Height = NLC_TileH, .Background = Brushes.White}
        ' The body is registered under "NLC_LiBody" so the drawing code can find and resize it.
        ' Its fixed size keeps this tile the same height as the canvas tiles even before any curve
        ' is drawn.
        designData.Controls("NLC_LiBody") = body

        ' The margin takes 6 + 6 horizontally and 4 + 2 vertically out of the 292 × 185 body. The
        ' canvas and readout below must fit in what remains.
        Dim bodyPanel As New StackPanel With {.Margin = New Thickness(6, 4, 6, 2)}

        ' Size the canvas to fill the tile (NLC_TileW × NLC_TileH minus margins, header and readout).
        Dim cv As New Canvas With {
            .Width = NLC_TileW - 14,
            .Height = NLC_TileH - 46,
            .Background = Brushes.White,
            .ClipToBounds = True
        }
        ' The canvas is 278 × 139 (292 − 14 by 185 − 46). Horizontally, that leaves 2 beyond the
        ' 12 of margin. Vertically, it leaves the 40 below the 6 of margin for the readout.
        ' ClipToBounds keeps a curve that overruns the plot area from drawing over the readout.
        designData.Controls("NLC_LiCanvas") = cv
        bodyPanel.Children.Add(cv)

        ' Compact readout line below the chart, matching the full graph window so the
        ' chart helpers use the small font, Gray brush and 4pt top margin uniformly.
        Dim infoTB As New TextBlock With {
            .Text = "",
            .FontSize = 10,
            .Foreground = Brushes.Gray,
            .Margin = New Thickness(2, 4, 0, 0),
            .TextWrapping = TextWrapping.Wrap
        }
        ' The readout starts empty and is registered under "NLC_LiInfo" for the drawing code to
        ' fill. TextWrapping lets a long L0 and current-range line wrap onto a second line inside
        ' the tile.
        designData.Controls("NLC_LiInfo") = infoTB
        bodyPanel.Children.Add(infoTB)

        body.Child = bodyPanel
        Return body
    End Function

    '──────────────────────────────────────────────────────────────────────────
    '  Orchestrator
    '──────────────────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Redraw every Nonlinear Curves canvas.
    ''' B(z), Bl(x), Le(x,i=0) require a converged motor result.
    ''' Suspension curves (Kms, Cms, fs, Qts) are shown only once the linked
    ''' Spider and/or Edge designer has been activated; they remain hidden until
    ''' suspension data is available.
    ''' Called on page open and via the LiveChartRefresh hook.
    ''' </summary>
    Private Sub RefreshNonlinearCurvesTab(designData As DesignTabData)
        ' The controls are looked up by the keys CreateNonlinearCurvesPage registered. TryCast
        ' gives Nothing where a key holds something other than the expected type.
        Dim statusTB = TryCast(designData.Controls("NLC_Status"), TextBlock)
        Dim cvBl = TryCast(designData.Controls("NLC_BlCanvas"), Canvas)
        Dim cvLe = TryCast(designData.Controls("NLC_LeCanvas"), Canvas)
        ' If either the Bl or Le canvas is missing, the method returns without touching any tile
        ' or the status text, so calling it before the page is built does nothing.
        If cvBl Is Nothing OrElse cvLe Is Nothing Then Return

        ' anyData becomes True when any single curve is drawn. It decides whether the footer shows
        ' a timestamp or the "No motor result yet" prompt.
        Dim anyData As Boolean = False

        '── per-curve data extraction ──────────────────────────────────────────
        Dim hasBl As Boolean = False, hasLe As Boolean = False
        Dim blXs As Double() = Nothing, blYs As Double() = Nothing, leXs As Double() = Nothing, leYs As Double() = Nothing
        ' Both Try functions return False with their arrays left empty when no usable result
        ' exists. The has-flags decide below whether each canvas draws a curve or shows a message.
        hasBl = TryGetActiveBLCurves(designData, blXs, blYs)
        hasLe = TryGetActiveLeCurves(designData, leXs, leYs)

        Dim bpRs As Double() = Nothing, bpBs As Double() = Nothing, bpGaps As Double() = Nothing, bpBnd As Double() = Nothing
        ' The B(z) profile returns four arrays. Only bpRs and bpBs are plotted here, as the x and
        ' y values of the gap-field curve.
        Dim hasBProf = TryGetActiveBProfile(designData, bpRs, bpBs, bpGaps, bpBnd)

        '── compute shared X range across every available measurement curve ─────
        Dim globalXmin As Double = Double.MaxValue
        Dim globalXmax As Double = Double.MinValue
        ' An absent curve contributes Nothing, so the loop always visits three entries and only
        ' real data widens the range.
        For Each xs In {If(hasBl, blXs, Nothing),
                        If(hasLe, leXs, Nothing),
                        If(hasBProf, bpRs, Nothing)}
            ' Arrays with fewer than two points are left out of the range. For example, Bl from −8
            ' to 8, Le from −10 to 10 and B(z) from −12 to 6 give a shared range of −12 to 10.
            If xs IsNot Nothing AndAlso xs.Length >= 2 Then
                globalXmin = Math.Min(globalXmin, xs.Min())
                globalXmax = Math.Max(globalXmax, xs.Max())
            End If
        Next
        ' When no array qualifies, globalXmax stays at Double.MinValue and globalXmin at
        ' Double.MaxValue, so the test is False. The same happens when every value is identical,
        ' because the minimum then equals the maximum.
        Dim hasXRange As Boolean = globalXmax > globalXmin
        ' Without a valid range, xMinArg and xMaxArg are Nothing, so DrawNLCurve receives no
        ' shared x bounds.
        Dim xMinArg = If(hasXRange, CType(globalXmin, Double?), Nothing)
        Dim xMaxArg = If(hasXRange, CType(globalXmax, Double?), Nothing)

        '── measurement curves: shared range ─────────────────────────────────────

        Dim cvBProf = TryCast(designData.Controls("NLC_BProfCanvas"), Canvas)
        Dim tileBProf = designData.Controls("NLC_BProfTile")
        If cvBProf IsNot Nothing Then
            If hasBProf Then
                ' The same xMinArg and xMaxArg go to the B(z), Bl(x) and Le(x) plots, so their
                ' horizontal axes line up tile to tile.
                DrawNLCurve(cvBProf, bpRs, bpBs, "T", Colors.DarkRed, Nothing, Nothing, Nothing, False, Nothing, Nothing, "z (mm)", Nothing, Nothing, xMinArg, xMaxArg)
                anyData = True
            Else
                ' The canvas is cleared first so a curve from an earlier calculation is removed
                ' before the message is shown.
                cvBProf.Children.Clear()
                cvBProf.Children.Add(New TextBlock With {
                    .Text = "No B(z) profile — run a motor calculation.",
                    .FontSize = 11,
                    .Foreground = Brushes.Gray,
                    .Margin = New Thickness(12)})
            End If
            ' The B(z) tile is shown whether or not a profile exists, so the message stays visible
            ' when there is no data.
            If tileBProf IsNot Nothing Then tileBProf.Visibility = System.Windows.Visibility.Visible
        End If

        If hasBl Then
            ' Bl(x) needs no canvas check here because cvBl was already confirmed non-null before
            ' any drawing began.
            DrawNLCurve(cvBl, blXs, blYs, "T·m", Colors.SteelBlue, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, xMinArg, xMaxArg)
            anyData = True
        Else
            cvBl.Children.Clear()
            cvBl.Children.Add(New TextBlock With {
                .Text = "No Bl(x) data — run a motor calculation.",
                .FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(12)})
        End If

        Dim cvBlSym = TryCast(designData.Controls("NLC_BlSymCanvas"), Canvas)
        Dim tileBlSym = designData.Controls("NLC_BlSymTile")
        If cvBlSym IsNot Nothing Then
            ' The symmetry range is drawn only when Bl(x) has at least five points. A shorter
            ' curve gets the same "run a motor calculation" message as missing data.
            If hasBl AndAlso blXs.Length >= 5 Then
                DrawBLSymRangeOnCanvas(cvBlSym, blXs, blYs)
                anyData = True
            Else
                cvBlSym.Children.Clear()
                cvBlSym.Children.Add(New TextBlock With {
                    .Text = "No Bl(x) data — run a motor calculation.",
                    .FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(12)})
            End If
            ' Like the B(z) tile, the symmetry tile is made visible on every refresh that finds
            ' its canvas, whether it shows a plot or a message.
            If tileBlSym IsNot Nothing Then tileBlSym.Visibility = System.Windows.Visibility.Visible
        End If

        If hasLe Then
            ' Le(x) is drawn in millihenries because TryGetActiveLeCurves has already scaled the
            ' stored henry values by 1000.
            DrawNLCurve(cvLe, leXs, leYs, "mH", Colors.DarkGreen, Nothing, Nothing, Nothing, False, Nothing, Nothing, "x (mm)", Nothing, Nothing, xMinArg, xMaxArg)
            anyData = True
        Else
            cvLe.Children.Clear()
            cvLe.Children.Add(New TextBlock With {
                .Text = "No Le(x) data — run a motor calculation" & vbCrLf &
                        "(coil turns required).",
                .FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(12)})
        End If

        '── Le(x=0,i) curve ─────────────────────────────────────────────────────
        If RefreshNLCLiCurve(designData) Then anyData = True

        '── Suspension curves ───────────────────────────────────────────────────
        Dim hasSusp = RefreshNLCSuspension(designData)
        ' hasSusp is kept, not just folded into anyData, because the footer uses it to decide
        ' whether to add the hint about linking the suspension designers.
        If hasSusp Then anyData = True

        ' Each Refresh helper reports whether it drew something, and any True sets the data flag.
        If RefreshNLCSystem(designData) Then anyData = True

        '── footer caption ─────────────────────────────────────────────────────
        If statusTB IsNot Nothing Then
            ' The caption changes only when the status TextBlock was found.
            If anyData Then
                Dim suspHint = If(Not hasSusp,
                    "   —   link the Spider / Diaphragm designers to show the suspension curves",
                    "")
                ' The timestamp uses the 24-hour HH:mm:ss pattern with the current culture's time
                ' separator, so two refreshes in the same minute can still be told apart.
                statusTB.Text = "Updated " & DateTime.Now.ToString("HH:mm:ss") &
                           "   —   double-click any tile to open it in its own window." & suspHint
            Else
                ' This prompt appears only when every curve, including Le(i), suspension and
                ' system, drew nothing.
                statusTB.Text = "No motor result yet — run a calculation on" &
                           " Initial Design or Motor, then reopen this page."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Extract the latest Le(x) curve into raw xs/ys arrays.
    ''' CYoke: compute Le(x) from the LastBHCYokeResult geometry directly.
    ''' Other geometries: use the stored analytical Le result.
    ''' </summary>
    Private Function TryGetActiveLeCurves(designData As DesignTabData,
                                          ByRef xs() As Double,
                                          ByRef ys() As Double) As Boolean
        ' Both outputs are cleared first, so every path that returns False leaves the caller with
        ' Nothing rather than arrays from an earlier call.
        xs = Nothing : ys = Nothing

        ' For the CYoke geometry, Le(x) is recomputed from the last converged C-yoke result on
        ' every refresh. Any other geometry uses the stored analytical Le result.
        If GetComboValue(designData, "MotorGeometry") = "CYoke" Then
            Dim r = designData.LastBHCYokeResult
            ' A missing or unconverged C-yoke result yields no curve, and the tile shows its
            ' message.
            If r Is Nothing OrElse Not r.Converged Then Return False
            Dim g = r.GapWidth
            Dim fpth = GetNumericValue(designData, "FPTH") ' front plate thickness (mm)
            Dim mgth = GetNumericValue(designData, "MGTH") ' magnet thickness (mm)
            Dim bpth = GetNumericValue(designData, "BPTH") ' back plate thickness (mm)
            Dim wallth = GetNumericValue(designData, "WallTH") ' vent wall thickness (mm)
            Dim winH = GetDoubleValue(designData, "Winding_Height", 0) ' Winding height (mm)
            ' The default half-range is front plate thickness plus winding height plus 4 mm. For
            ' example, 6 + 12 + 4 gives 22 mm.
            Dim xMax = fpth + winH + 4 ' default excursion range (mm)
            ' A positive Xmax70 can only widen the range. With Xmax70 = 20, 1.2 × 20 = 24 is
            ' larger than 22, so the curve spans ±24 mm. With Xmax70 = 15, 18 is smaller, so ±22
            ' mm stays.
            If r.Xmax70 > 0 Then xMax = Math.Max(xMax, 1.2 * r.Xmax70)
            Dim leResult As Calculations.LeResult = Nothing
            Try
                ' The 121 points span −xMax to +xMax evenly, giving 120 steps with one point
                ' exactly at x = 0. At ±24 mm the step is 0.4 mm.
                leResult = MotorCalculations_Le_CYoke.ComputeLeCYoke(g, fpth, mgth,
                                                     fpth, mgth, bpth, wallth,
                                                                     winH, -xMax, xMax, 121)
            Catch
                ' Any exception from the calculation is caught and reported as no curve, so a
                ' failed Le computation never stops the refresh of the other tiles.
                Return False
            End Try
            ' The result is rejected unless both arrays exist, hold at least two points and have
            ' equal lengths, so the plot never pairs x and y values out of range.
            If leResult Is Nothing OrElse leResult.Le_H Is Nothing OrElse
               leResult.Le_H.Length < 2 OrElse leResult.X_mm Is Nothing OrElse
               leResult.X_mm.Length <> leResult.Le_H.Length Then Return False
            xs = leResult.X_mm
            ' The y values are rebuilt in a new array converted from henries to millihenries, for
            ' example 0.00125 H becomes 1.25 mH. The result's own Le_H values are left as they
            ' are.
            Dim mhArr(leResult.Le_H.Length - 1) As Double
            For i = 0 To leResult.Le_H.Length - 1
                mhArr(i) = leResult.Le_H(i) * 1000 ' H → mH
            Next
            ys = mhArr : Return True
        End If

        ' The same length and null checks guard the stored analytical result, so both branches
        ' hand back data of the same shape and units.
        Dim leRes = designData.LeAnalyticalResult
        If leRes Is Nothing OrElse leRes.Le_H Is Nothing OrElse
           leRes.Le_H.Length < 2 OrElse leRes.X_mm Is Nothing OrElse
           leRes.X_mm.Length <> leRes.Le_H.Length Then Return False

        xs = leRes.X_mm
        Dim mhArr2(leRes.Le_H.Length - 1) As Double
        For i = 0 To leRes.Le_H.Length - 1
            mhArr2(i) = leRes.Le_H(i) * 1000 ' H → mH
        Next
        ys = mhArr2 : Return True
    End Function

    ''' <summary>
    ''' Li coefficient set, created on first use and overridden from the database
    ''' when one is available.
    ''' </summary>
    Private Function GetLiCoefficients() As LiCoefficientSet
        ' The set is built only once. After the first call, later calls return the cached
        ' instance, even if the database context changes afterwards.
        If _liCoefs Is Nothing Then
            _liCoefs = New LiCoefficientSet()
            Try
                ' With no database context, the set keeps its built-in coefficients.
                If _dbContext IsNot Nothing Then
                    Dim repo As New LiCoefficientsRepository(_dbContext)
                    ' An exception from the repository or from ApplyOverrides is caught and
                    ' ignored. Because _liCoefs is already assigned, the set is still returned,
                    ' and loading the overrides is not tried again.
                    _liCoefs.ApplyOverrides(repo.GetAllCoefficients())
                End If
            Catch ex As Exception
            End Try
        End If
        Return _liCoefs
    End Function

End Class
