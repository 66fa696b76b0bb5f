Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

''' <summary>
''' Keeps its own list of curves and redraws every shape from scratch whenever the list, a
''' visibility toggle, a scale preset or the window size changes. The curve list comes from the
''' delegate passed to the constructor, or from the per-slot update, remove and rename calls.
''' </summary>
Public Class BigGraphWindow
    Inherits Window

    ''' <summary>
    ''' Kept in SlotN order by UpdateCurve; the window owns each curve's Visible flag and carries it
    ''' across refreshes by SlotN.
    ''' </summary>
    Private ReadOnly _curves As New List(Of BigGraphCurve)
    ''' <summary>
    ''' Supplies the complete curve list on each RefreshCurvesCore call; returning Nothing empties
    ''' the chart.
    ''' </summary>
    Private ReadOnly _refresh As Func(Of List(Of BigGraphCurve))
    Private _canvas As Canvas
    Private _yLabels As Canvas
    Private _designPanel As StackPanel
    ''' <summary>
    ''' One button per entry in _curves; each button's Tag is the same curve object, so toggling
    ''' through the button changes what Redraw sees.
    ''' </summary>
    Private _designButtons As New List(Of Button)
    Private _btnLow As Button
    Private _btnHigh As Button
    Private _btnDiv As Button
    ''' <summary>
    ''' Each preset index steps forward on a click and wraps with Mod back to the first entry.
    ''' </summary>
    Private ReadOnly LOW_VALUES() As Integer = {10, 20, 30, 40, 50}
    Private ReadOnly HIGH_VALUES() As Integer = {100, 200, 300, 400, 500}
    Private ReadOnly DIV_VALUES() As Integer = {3, 5, 6, 10, 20}
    Private _lowIdx As Integer = 1        ' default 20
    Private _highIdx As Integer = 4       ' default 500
    Private _divIdx As Integer = 0        ' default 3
    Private _graphKind As Integer = 0     ' 0=Frequency,1=Impedance,2=3rd mode
    Private _caption As Button
    ''' <summary>
    ''' Index 0 selects auto scaling in DrawImpedance; any other entry is the number of ohms per
    ''' grid division.
    ''' </summary>
    Private ReadOnly OHMS_VALUES() As Double = {0, 2, 4, 6, 8, 10, 12, 15, 20}
    ''' <summary>
    ''' The nonzero entries are shown divided by 10, so 5 reads "0.5 mm" and 20 reads "2 mm"; the
    ''' raw entry goes to ComputeExcursionScale.
    ''' </summary>
    Private ReadOnly EXC_VALUES() As Integer = {0, 5, 10, 15, 20, 30, 50}
    Private _ohmsIdx As Integer = 0
    Private _excIdx As Integer = 0   ' 0 = auto scale

    ''' <summary>
    ''' Picked by (SlotN - 1) Mod 6, so slot 1 is red and slot 7 wraps back to red; SlotN must be at
    ''' least 1, because VB Mod keeps the sign and slot 0 would index -1.
    ''' </summary>
    Private Shared ReadOnly CurveColors() As Color = {
        Color.FromRgb(255, 60, 60),
        Color.FromRgb(0, 255, 80),
        Color.FromRgb(255, 255, 50),
        Color.FromRgb(80, 200, 255),
        Color.FromRgb(255, 120, 255),
        Color.FromRgb(255, 150, 50)
    }

    Public Sub New(refreshCurves As Func(Of List(Of BigGraphCurve)))
        MyBase.New()
        _refresh = refreshCurves
        Title = "Reverse FenneLio — Design Overview"
        Width = 900 : Height = 520 : MinWidth = 640 : MinHeight = 360
        Background = New SolidColorBrush(Color.FromRgb(30, 41, 59))
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        ' Layout: left pane (design selector) | Y scale labels | graph
        Dim g As New Grid() With {.Margin = New Thickness(8)}
        ' Columns are the 130-pixel design selector, the 40-pixel Y label strip, then the chart,
        ' which takes the remaining width.
        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(130)})
        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(40)})   ' Y scale labels
        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        g.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        g.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Left pane: design toggle buttons (dynamic list)
        _designPanel = New StackPanel() With {.Margin = New Thickness(0, 0, 8, 0)}
        ' Spans both rows so the selector runs the full window height beside the chart and its
        ' button bar.
        Grid.SetColumn(_designPanel, 0) : Grid.SetRow(_designPanel, 0) : Grid.SetRowSpan(_designPanel, 2)
        g.Children.Add(_designPanel)

        ' Y-axis scale labels column (left of the graph)
        _yLabels = New Canvas() With {.ClipToBounds = True}
        Grid.SetColumn(_yLabels, 1) : Grid.SetRow(_yLabels, 0)
        g.Children.Add(_yLabels)

        ' Canvas in center with bottom bar below it
        Dim bgBorder As New Border() With {.Background = Brushes.Black,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(51, 65, 85)), .BorderThickness = New Thickness(1)}
        ' Clipping matters because the Y mappings can place points above or below the canvas, for
        ' example SPL more than nine divisions below the peak or impedance beyond a fixed ohms
        ' scale.
        _canvas = New Canvas() With {.ClipToBounds = True, .Background = Brushes.Black}
        bgBorder.Child = _canvas
        Grid.SetColumn(bgBorder, 2) : Grid.SetRow(bgBorder, 0)
        g.Children.Add(bgBorder)

        Dim btnPanel As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Left,
            .Margin = New Thickness(0, 4, 0, 0)}
        ' Spans the label and chart columns so the Y-scale button sits under the labels, with the
        ' Low button to its right.
        Grid.SetColumn(btnPanel, 1) : Grid.SetColumnSpan(btnPanel, 2) : Grid.SetRow(btnPanel, 1)
        g.Children.Add(btnPanel)
        ' The initial text must match the format UpdateYButton writes for the default graph kind.
        _btnDiv = MakeScaleButton(DIV_VALUES(_divIdx).ToString() & " dB", AddressOf DivClick)
        btnPanel.Children.Add(_btnDiv)
        _btnLow = MakeScaleButton(LOW_VALUES(_lowIdx).ToString(), AddressOf LowClick)
        _btnLow.Margin = New Thickness(8, 0, 0, 0) : btnPanel.Children.Add(_btnLow)

        ' Bottom row: caption button centered, High Hz button right-aligned to chart edge
        Dim bottomGrid As New Grid() With {.Margin = New Thickness(0, 4, 0, 0)}
        ' Shares the chart column of the bottom row with btnPanel; the caption is centred and the
        ' High button is right-aligned, so they do not overlap the left-aligned buttons.
        Grid.SetColumn(bottomGrid, 2) : Grid.SetRow(bottomGrid, 1)
        g.Children.Add(bottomGrid)
        _caption = New Button() With {.Content = "Frequency Response", .Background = Brushes.Transparent, .BorderThickness = New Thickness(0),
            .Foreground = New SolidColorBrush(Color.FromRgb(0, 204, 0)), .FontSize = 12, .Cursor = System.Windows.Input.Cursors.Hand,
            .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center,
            .ToolTip = "Click to cycle: Frequency → Impedance → Power/Excursion/Velocity"}
        AddHandler _caption.Click, AddressOf CaptionClick
        bottomGrid.Children.Add(_caption)
        _btnHigh = MakeScaleButton(HighCaption(), AddressOf HighClick)
        _btnHigh.HorizontalAlignment = HorizontalAlignment.Right
        bottomGrid.Children.Add(_btnHigh)
        Content = g

        ' Every coordinate is computed from the canvas's ActualWidth and ActualHeight, so a resize
        ' needs a full redraw.
        AddHandler SizeChanged, Sub() Redraw()
        AddHandler Loaded, Sub() RefreshCurves()
    End Sub

    ''' <summary>
    ''' Any exception from the delegate or the rebuild ends in an error box instead of propagating
    ''' to the caller.
    ''' </summary>
    Public Sub RefreshCurves()
        Try
            RefreshCurvesCore()
        Catch ex As Exception
            MessageBox.Show("Big Graph refresh failed: " + ex.Message, "Reverse FenneLio", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RefreshCurvesCore()
        ' This call happens before _curves is touched, so if the delegate throws, the previous
        ' list stays as it was.
        Dim newCurves = _refresh.Invoke()
        ' Preserve hidden state by SlotN
        Dim hidden As New HashSet(Of Integer)
        For Each old In _curves
            If Not old.Visible Then hidden.Add(old.SlotN)
        Next
        _curves.Clear()
        If newCurves IsNot Nothing Then
            For Each c In newCurves
                ' Writes Visible onto the objects the delegate returned, so those instances become
                ' the window's own entries.
                c.Visible = Not hidden.Contains(c.SlotN)
                _curves.Add(c)
            Next
        End If
        BuildDesignButtons()
        Redraw()
        ' The immediate Redraw returns early while the canvas is still unmeasured (under 20
        ' pixels), so a second one is queued to run once layout has finished.
        Dispatcher.BeginInvoke(New Action(AddressOf Redraw), DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Replaces the entry with the same SlotN and keeps its visibility, or inserts a new one; with
    ''' slots 1 and 3 present, slot 2 goes in at index 1.
    ''' </summary>
    Public Sub UpdateCurve(c As BigGraphCurve)
        Dim found As Boolean = False
        For i = 0 To _curves.Count - 1
            If _curves(i).SlotN = c.SlotN Then
                c.Visible = _curves(i).Visible
                _curves(i) = c
                found = True
                Exit For
            End If
        Next
        If Not found Then
            ' Insert in SlotN order so a late-arriving slot keeps its numbered position
            Dim idx = _curves.Count
            For i = 0 To _curves.Count - 1
                If _curves(i).SlotN > c.SlotN Then
                    idx = i
                    Exit For
                End If
            Next
            _curves.Insert(idx, c)
        End If
        BuildDesignButtons()
        Redraw()
    End Sub

    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift entries still to be checked; every entry
    ''' with that SlotN is removed.
    ''' </summary>
    Public Sub RemoveCurve(slotN As Integer)
        For i = _curves.Count - 1 To 0 Step -1
            If _curves(i).SlotN = slotN Then _curves.RemoveAt(i)
        Next
        BuildDesignButtons()
        Redraw()
    End Sub

    ''' <summary>
    ''' Renames in place; the buttons are rebuilt because their Content was copied from Name when
    ''' they were created.
    ''' </summary>
    Public Sub RenameCurve(slotN As Integer, name As String)
        For Each c In _curves
            If c.SlotN = slotN Then c.Name = name
        Next
        BuildDesignButtons()
        Redraw()
    End Sub

    ''' <summary>
    ''' Discards and recreates every button, so no button can keep a Tag pointing at a curve object
    ''' that has been replaced.
    ''' </summary>
    Private Sub BuildDesignButtons()
        _designPanel.Children.Clear()
        _designButtons.Clear()
        ' With no curves the loop below adds nothing, so this text is the only content of the
        ' pane.
        If _curves.Count = 0 Then
            _designPanel.Children.Add(New TextBlock() With {.Text = "No calculated designs", .Foreground = New SolidColorBrush(Color.FromRgb(148, 163, 184)), .FontSize = 11, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 6)})
        End If
        For Each c In _curves
            Dim col As Color = CurveColors((c.SlotN - 1) Mod CurveColors.Length)
            Dim btn As New Button() With {
                .Content = c.Name,
                .Tag = c,
                .Margin = New Thickness(0, 0, 0, 6),
                .Padding = New Thickness(6, 4, 6, 4),
                .FontSize = 11,
                .Cursor = System.Windows.Input.Cursors.Hand,
                .Background = New SolidColorBrush(Color.FromRgb(0, 0, 0)),
                .BorderBrush = New SolidColorBrush(col),
                .BorderThickness = New Thickness(1),
                .Foreground = New SolidColorBrush(col)
            }
            AddHandler btn.Click, AddressOf DesignToggle_Click
            _designPanel.Children.Add(btn)
            _designButtons.Add(btn)
        Next
        ' The buttons are first built in full colour; this pass dims the ones whose curves are
        ' hidden.
        StyleDesignButtons()
    End Sub

    Private Sub StyleDesignButtons()
        For Each btn In _designButtons
            Dim c = CType(btn.Tag, BigGraphCurve)
            Dim col As Color = CurveColors((c.SlotN - 1) Mod CurveColors.Length)
            ' Integer-divides each channel by 3, so the red (255, 60, 60) dims to (85, 20, 20).
            Dim dim2 As Color = Color.FromRgb(CByte(col.R \ 3), CByte(col.G \ 3), CByte(col.B \ 3))
            btn.Foreground = New SolidColorBrush(If(c.Visible, col, dim2))
            btn.BorderBrush = New SolidColorBrush(If(c.Visible, col, dim2))
        Next
    End Sub

    ''' <summary>
    ''' Flips the shared curve object directly; Redraw reads the same instance from _curves, so no
    ''' list update is needed.
    ''' </summary>
    Private Sub DesignToggle_Click(sender As Object, e As RoutedEventArgs)
        Dim c = CType(CType(sender, Button).Tag, BigGraphCurve)
        c.Visible = Not c.Visible
        StyleDesignButtons() : Redraw()
    End Sub

    Private Sub LowClick(sender As Object, e As RoutedEventArgs)
        ' Steps 10, 20, 30, 40, 50, then back to 10.
        _lowIdx = (_lowIdx + 1) Mod LOW_VALUES.Length
        _btnLow.Content = LOW_VALUES(_lowIdx).ToString() : Redraw()
    End Sub

    Private Sub HighClick(sender As Object, e As RoutedEventArgs)
        _highIdx = (_highIdx + 1) Mod HIGH_VALUES.Length
        _btnHigh.Content = HighCaption() : Redraw()
    End Sub

    ''' <summary>
    ''' One button steps a different preset for each graph kind; in third-mode power and velocity
    ''' views the click changes nothing and only relabels.
    ''' </summary>
    Private Sub DivClick(sender As Object, e As RoutedEventArgs)
        Select Case _graphKind
            Case 0 : _divIdx = (_divIdx + 1) Mod DIV_VALUES.Length
            Case 1 : _ohmsIdx = (_ohmsIdx + 1) Mod OHMS_VALUES.Length
            ' Only the excursion view has presets to step through.
            Case 2 : If ThirdModeNow() = 1 Then _excIdx = (_excIdx + 1) Mod EXC_VALUES.Length
        End Select
        UpdateYButton() : Redraw()
    End Sub

    ''' <summary>
    ''' Reads only the first curve, so the third-mode view and its labels follow whatever mode that
    ''' curve carries; with no curves it falls back to power.
    ''' </summary>
    Private Function ThirdModeNow() As Integer
        If _curves.Count > 0 Then Return _curves(0).ThirdMode
        Return 0
    End Function

    Private Sub UpdateYButton()
        Select Case _graphKind
            Case 0
                _btnDiv.Content = DIV_VALUES(_divIdx).ToString() & " dB"
            Case 1
                Dim v = OHMS_VALUES(_ohmsIdx)
                ' Index 0 shows "A" followed by the ohm sign for auto; 15 shows "15" followed by
                ' the ohm sign.
                _btnDiv.Content = If(v = 0, "A " & ChrW(&H3A9), v.ToString("G") & " " & ChrW(&H3A9))
            Case 2
                Select Case ThirdModeNow()
                    Case 0 : _btnDiv.Content = "1K W"
                    Case 1                                          ' excursion
                        If _excIdx = 0 Then
                            _btnDiv.Content = "A mm"
                        Else
                            ' The raw preset is divided by 10, so 5 becomes 0.5 and uses one
                            ' decimal, while 20 becomes 2 and shows "2 mm".
                            Dim ev = EXC_VALUES(_excIdx) / 10.0
                            _btnDiv.Content = If(ev < 1, ev.ToString("F1") & " mm", ev.ToString("F0") & " mm")
                        End If
                    Case 2 : _btnDiv.Content = "A m/s"
                End Select
        End Select
    End Sub

    Private Sub CaptionClick(sender As Object, e As RoutedEventArgs)
        ' Cycles frequency, impedance, third mode, then back to frequency.
        _graphKind = (_graphKind + 1) Mod 3
        UpdateCaption() : Redraw()
    End Sub

    ''' <summary>
    ''' Also refreshes the Y-scale button, so the caption and the scale button always change
    ''' together.
    ''' </summary>
    Private Sub UpdateCaption()
        Select Case _graphKind
            Case 0 : _caption.Content = "Frequency Response" : _caption.Foreground = New SolidColorBrush(Color.FromRgb(0, 204, 0))
            Case 1 : _caption.Content = "Impedance Response" : _caption.Foreground = New SolidColorBrush(Color.FromRgb(255, 60, 60))
            Case 2
                ' The same first-curve rule as ThirdModeNow, written inline.
                Select Case If(_curves.Count > 0, _curves(0).ThirdMode, 0)
                    Case 0 : _caption.Content = "Displacement Limited Power Handling"
                    Case 1 : _caption.Content = "Excursion (mm)"
                    Case 2 : _caption.Content = "Vent Velocity (m/s)"
                End Select
                _caption.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 50))
        End Select
        UpdateYButton()
    End Sub

    Private Function HighCaption() As String
        Dim hz = HIGH_VALUES(_highIdx)
        ' Every preset here is below 1000, so the "K" form (2000 would read "2K") is not reached
        ' with these values.
        Return If(hz < 1000, hz.ToString(), (hz \ 1000).ToString() & "K")
    End Function

    ''' <summary>
    ''' Gives every scale button the same look and wires its Click handler.
    ''' </summary>
    Private Function MakeScaleButton(text As String, handler As RoutedEventHandler) As Button
        Dim b As New Button() With {.Content = text, .Padding = New Thickness(8, 2, 8, 2), .FontSize = 11, .Cursor = System.Windows.Input.Cursors.Hand,
            .Background = New SolidColorBrush(Color.FromRgb(0, 0, 0)), .BorderBrush = New SolidColorBrush(Color.FromRgb(71, 85, 105)),
            .Foreground = New SolidColorBrush(Color.FromRgb(0, 204, 0))}
        AddHandler b.Click, handler : Return b
    End Function

    ' ---- Drawing ----
    Private Sub Redraw()
        ' Called after every state change; it clears both canvases and rebuilds all grid lines,
        ' labels and curves.
        If _canvas Is Nothing Then Return
        _canvas.Children.Clear()
        If _yLabels IsNot Nothing Then _yLabels.Children.Clear()
        Dim w = _canvas.ActualWidth, h = _canvas.ActualHeight
        ' An unmeasured or collapsed canvas draws nothing; the queued Loaded-priority call or
        ' SizeChanged draws it later.
        If w < 20 OrElse h < 20 Then Return

        Dim lowF As Double = LOW_VALUES(_lowIdx)
        Dim highF As Double = HIGH_VALUES(_highIdx)
        ' Keeps the log span positive; with these presets the low end is at most 50 and the high
        ' end at least 100, so this does not fire.
        If highF <= lowF Then highF = lowF * 2
        Dim dbprdv As Double = DIV_VALUES(_divIdx)

        ' Grid lines on canvas
        Dim gridBrush As New SolidColorBrush(Color.FromRgb(40, 50, 64))
        ' Pixels per decade: for 20 to 500 Hz the span is log10(25), about 1.398, so a 700-pixel
        ' canvas gives about 500.7 pixels per decade.
        Dim screenmult As Double = w / (Log10(highF) - Log10(lowF))
        ' Draws lines at whole multiples of the current decade: from 20 Hz with step 10 it draws
        ' 20 through 90, then at 100 the step becomes 100, giving 100 through 500; 600 ends the
        ' loop.
        Dim fr As Double = lowF, dec As Double = 10 ^ Math.Floor(Log10(lowF))
        While fr <= highF + 0.001
            Dim xg = (Log10(fr) - Log10(lowF)) * screenmult
            AddLine(xg, 0, xg, h, gridBrush, 1)
            fr += dec : If fr >= dec * 10 - 0.001 Then dec *= 10
        End While
        ' Eleven lines, so the height has ten divisions, which every Y mapping below assumes.
        For g = 0 To 10
            Dim y = h * g / 10.0
            AddLine(0, y, w, y, gridBrush, 1)
        Next

        ' Runs on each redraw because the third-mode caption depends on the first curve, which can
        ' change between redraws.
        UpdateCaption()  ' renders caption text; Y labels drawn per-mode below
        Select Case _graphKind
            Case 0 : DrawSpl(w, h, lowF, highF, dbprdv, screenmult)
            Case 1 : DrawImpedance(w, h, lowF, highF, screenmult)
            Case 2
                Select Case ThirdModeNow()
                    Case 0 : DrawPowerLog(w, h, lowF, highF, screenmult)
                    Case 1 : DrawExcursion(w, h, lowF, highF, screenmult)
                    Case 2 : DrawVelocity(w, h, lowF, highF, screenmult)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Pins the loudest visible in-band SPL to the second grid line; labels step down dbprdv per
    ''' division, so with a peak of 92.4 and 3 dB the top label is "95", the second "92" and the
    ''' bottom "65".
    ''' </summary>
    Private Sub DrawSpl(w As Double, h As Double, lowF As Double, highF As Double, dbprdv As Double, screenmult As Double)
        Dim top As Double = Double.MinValue
        For Each c In _curves
            If c.Visible AndAlso c.Spl IsNot Nothing Then
                For i = 0 To c.Spl.Length - 1
                    ' Only points inside the frequency band count, so narrowing the band can move
                    ' the top of the scale.
                    If c.Frq(i) >= lowF AndAlso c.Frq(i) <= highF AndAlso c.Spl(i) > top Then top = c.Spl(i)
                Next
            End If
        Next
        ' Double.MinValue still here means no visible curve had a point in the band.
        If top = Double.MinValue Then DrawEmptyMessage(w, h) : Return
        For g = 0 To 10 : AddYLabel((top - (g - 1) * dbprdv).ToString("F0"), h * g / 10.0 - 6, Color.FromRgb(0, 204, 0)) : Next
        DrawCurves(w, h, lowF, highF, screenmult, Function(c) c.Spl, Function(v As Double) h * 0.1 + (top - v) / dbprdv * (h / 10.0))
    End Sub

    ''' <summary>
    ''' Starts at 0, so no in-band points, or only zero or negative values, return 0, which the
    ''' callers treat as empty.
    ''' </summary>
    Private Function VisibleMax(lowF As Double, highF As Double, series As Func(Of BigGraphCurve, Double())) As Double
        Dim top As Double = 0
        For Each c In _curves
            Dim s = series(c)
            If c.Visible AndAlso s IsNot Nothing Then
                For i = 0 To s.Length - 1
                    If c.Frq(i) >= lowF AndAlso c.Frq(i) <= highF AndAlso s(i) > top Then top = s(i)
                Next
            End If
        Next
        Return top
    End Function

    ''' <summary>
    ''' Labels fall linearly from top at the upper edge to 0 at the bottom; with top 20 and everyN 2
    ''' they read 20, 16, 12, 8, 4 and 0.
    ''' </summary>
    Private Sub DrawScaleLabels(h As Double, top As Double, everyN As Integer, fmt As String, col As Color)
        For g = 0 To 10 Step everyN
            AddYLabel((top * (10 - g) / 10.0).ToString(fmt), h * g / 10.0 - 6, col)
        Next
    End Sub

    ''' <summary>
    ''' Right-anchored so the text sits against the chart edge whatever its width; callers pass y
    ''' six pixels above the grid line.
    ''' </summary>
    Private Sub AddYLabel(text As String, y As Double, col As Color)
        ' Y scale labels go to the labels column just left of the graph area (not inside the chart)
        Dim tb As New TextBlock() With {.Text = text, .FontSize = 9, .Foreground = New SolidColorBrush(col)}
        Canvas.SetRight(tb, 4) : Canvas.SetTop(tb, y) : _yLabels.Children.Add(tb)
    End Sub

    Private Sub DrawImpedance(w As Double, h As Double, lowF As Double, highF As Double, screenmult As Double)
        Dim impTop As Double = VisibleMax(lowF, highF, Function(c) c.Imp)
        If impTop <= 0 Then DrawEmptyMessage(w, h) : Return
        Dim impdv As Double
        If _ohmsIdx > 0 Then
            impdv = OHMS_VALUES(_ohmsIdx)
        Else
            impdv = 1.0
            ' Auto mode picks the first step whose ten divisions reach 2% above the peak: a 38-ohm
            ' peak needs 38.76 and gets 4 ohms (40 full scale), while a 40-ohm peak needs 40.8 and
            ' gets 6.
            For Each o In {1.0, 2, 4, 6, 8, 10, 12, 15, 20, 30, 50, 100}
                impdv = o
                If impdv * 10 >= impTop * 1.02 Then Exit For
            Next
        End If
        ' Full-scale value: ten divisions, with 0 ohms at the bottom edge.
        Dim impTop15 As Double = impdv * 10
        DrawScaleLabels(h, impTop15, 1, "F0", Color.FromRgb(255, 60, 60))
        DrawCurves(w, h, lowF, highF, screenmult, Function(c) c.Imp, Function(v As Double) h - v / impTop15 * h)
    End Sub

    Private Sub DrawExcursion(w As Double, h As Double, lowF As Double, highF As Double, screenmult As Double)
        Dim mmx = VisibleMax(lowF, highF, Function(c) c.Third)
        If mmx <= 0 Then DrawEmptyMessage(w, h) : Return
        ' Zero asks for auto scaling; otherwise the raw preset entry is passed through.
        Dim em As Integer = If(_excIdx = 0, 0, EXC_VALUES(_excIdx))   ' 0 = auto
        Dim excScale = ReverseCalcs.ComputeExcursionScale(mmx, em)
        ' Labels only every second grid line, with one decimal place.
        DrawScaleLabels(h, excScale, 2, "F1", Color.FromRgb(204, 204, 48))
        DrawCurves(w, h, lowF, highF, screenmult, Function(c) c.Third, Function(v As Double) h - v / excScale * h)
    End Sub

    Private Sub DrawVelocity(w As Double, h As Double, lowF As Double, highF As Double, screenmult As Double)
        Dim vmx = VisibleMax(lowF, highF, Function(c) c.Third)
        If vmx <= 0 Then DrawEmptyMessage(w, h) : Return
        ' Full scale comes from ComputeVelScale, given the highest visible in-band velocity.
        Dim vscale = ReverseCalcs.ComputeVelScale(vmx)
        DrawScaleLabels(h, vscale, 2, "F0", Color.FromRgb(255, 150, 50))
        ' 17 m/s threshold line
        Dim lf As Double = h - ReverseCalcs.VENT_VEL_LIMIT / vscale * h
        AddLine(0, lf, w, lf, New SolidColorBrush(Color.FromRgb(255, 60, 60)), 1)
        DrawCurves(w, h, lowF, highF, screenmult, Function(c) c.Third, Function(v As Double) h - v / vscale * h)
    End Sub

    Private Sub DrawPowerLog(w As Double, h As Double, lowF As Double, highF As Double, screenmult As Double)
        ' A fixed log axis from 5 at the bottom to 1000 at the top, independent of the data; 100
        ' lands about 56.5% of the way up, since 1.301 divided by 2.301 is about 0.565.
        Dim top As Double = h, scr As Double = top / (Log10(1000) - Log10(5))
        ' The bottom value of 5 gets no label.
        For Each hz In {10, 50, 100, 500, 1000}
            Dim py As Double = top - (Log10(hz) - Log10(5)) * scr
            AddYLabel(If(hz = 1000, "1K", hz.ToString()), py - 6, Color.FromRgb(204, 204, 48))
        Next
        ' Values below 5 are clamped to 5, so they sit on the bottom edge; this view draws no
        ' empty message.
        DrawCurves(w, h, lowF, highF, screenmult, Function(c) c.Third, Function(v As Double) top - (Log10(Math.Max(v, 5)) - Log10(5)) * scr)
    End Sub

    ''' <summary>
    ''' Joins consecutive in-band points of each visible curve with straight segments; Frq must be
    ''' at least as long as the series, and series with fewer than two points are skipped.
    ''' </summary>
    Private Sub DrawCurves(w As Double, h As Double, lowF As Double, highF As Double, screenmult As Double,
            series As Func(Of BigGraphCurve, Double()), yMap As Func(Of Double, Double))
        For Each c In _curves
            Dim s = series(c)
            If Not c.Visible OrElse s Is Nothing OrElse s.Length < 2 Then Continue For
            Dim col As Color = CurveColors((c.SlotN - 1) Mod CurveColors.Length)
            Dim brush As New SolidColorBrush(col)
            ' NaN in plotted means there is no previous in-band point to join to.
            Dim plotted As Double = Double.NaN, prX As Double = Double.NaN, prY As Double = Double.NaN
            For i = 0 To s.Length - 1
                Dim f = c.Frq(i)
                ' An out-of-band point resets the chain, so no segment bridges across a gap in the
                ' band.
                If f < lowF OrElse f > highF Then plotted = Double.NaN : Continue For
                Dim x As Double = (Log10(f) - Log10(lowF)) * screenmult
                Dim y As Double = yMap(s(i))
                If Not Double.IsNaN(plotted) Then AddLine(prX, prY, x, y, brush, 1.6)
                plotted = x : prX = x : prY = y
            Next
        Next
    End Sub

    ''' <summary>
    ''' The fixed offsets only roughly centre the text; it is clipped on a narrow canvas.
    ''' </summary>
    Private Sub DrawEmptyMessage(w As Double, h As Double)
        Dim tb As New TextBlock() With {.Text = "No visible design curves — calculate a design, then Refresh", .Foreground = New SolidColorBrush(Color.FromRgb(100, 116, 139)), .FontSize = 12}
        Canvas.SetLeft(tb, w / 2 - 160) : Canvas.SetTop(tb, h / 2 - 8) : _canvas.Children.Add(tb)
    End Sub

    ''' <summary>
    ''' Every shape goes onto _canvas, so the Clear at the start of Redraw removes all of them.
    ''' </summary>
    Private Sub AddLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, b As Brush, thick As Double)
        Dim coll = _canvas.Children
        coll.Add(New Line() With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2, .Stroke = b, .StrokeThickness = thick})
    End Sub

    ''' <summary>
    ''' The ratio of natural logs gives base 10; a zero input yields negative infinity, which is why
    ''' power values are clamped before use.
    ''' </summary>
    Private Shared Function Log10(v As Double) As Double
        Return Math.Log(v) / Math.Log(10)
    End Function
End Class
