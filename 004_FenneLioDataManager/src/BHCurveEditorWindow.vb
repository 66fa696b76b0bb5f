Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports FenneLio.Data.Repositories

''' <summary>
''' B-H Curve editor window — supports curves at multiple temperatures
''' (e.g. −25 °C, 25 °C, 100 °C) via a Temperature column.
''' Chart draws one line per temperature group, colour-coded.
''' </summary>
Public Class BHCurveEditorWindow
    Inherits Window

    ''' <summary>
    ''' The material whose curve is loaded at startup and overwritten on Save; Copy From looks up a
    ''' different ID for reading only and never changes this one.
    ''' </summary>
    Private ReadOnly _materialId As Integer
    ''' <summary>
    ''' Selects the repository family: exactly "MagnetBHMaterials" uses the magnet methods, and any
    ''' other value falls through to the steel methods in every branch of this class.
    ''' </summary>
    Private ReadOnly _tableType As String
    Private ReadOnly _bhRepo As MaterialBHRepository
    ''' <summary>
    ''' The one working list shared by the grid (as its ItemsSource), the chart and Save. Import and
    ''' Copy replace it with a new list object, while Add and Delete change it in place; each path
    ''' then rebinds the grid and redraws so rows, indices and plot agree.
    ''' </summary>
    Private _points As List(Of BHCurvePoint)
    Private _chartCanvas As Canvas
    Private _dataGrid As DataGrid

    ' Palette of colours for up to 7 temperature curves
    Private Shared ReadOnly TempColors As Color() = {
        Color.FromRgb(&H1A, &H56, &HC4), ' blue
        Color.FromRgb(&H00, &HA0, &HA0), ' teal
        Color.FromRgb(&H22, &H8B, &H22), ' green
        Color.FromRgb(&H8C, &H78, &H00), ' gold
        Color.FromRgb(&HC4, &H50, &H00), ' orange
        Color.FromRgb(&HB4, &H1E, &H64), ' pink
        Color.FromRgb(&H78, &H14, &HB4)  ' purple
    }

    ''' <summary>
    ''' Handlers are wired before any data exists, and the constructor ends with LoadPoints then
    ''' RefreshGrid. The chart is not drawn here but on the canvas's first SizeChanged.
    ''' </summary>
    Public Sub New(materialId As Integer, materialName As String,
                   tableType As String, bhRepo As MaterialBHRepository)
        _materialId = materialId
        _tableType = tableType
        _bhRepo = bhRepo

        ' Copy From rebuilds the title by keeping only the text before the first em dash, so "B-H
        ' Curve" is the part that survives those rewrites.
        Title = $"B-H Curve — {materialName}"
        Width = 900 : Height = 620
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.CanResize
        Background = New SolidColorBrush(Color.FromRgb(&HF5, &HF5, &HF5))

        ' Three columns (320 px table, 5 px splitter, star-sized chart) over two rows (star-sized
        ' content, auto-sized button bar).
        Dim root As New Grid()
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(320)})
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(5)})
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Content = root

        ' ── Left: DataGrid with Temperature, B, H columns ────────────────────
        Dim gridSplitter As New GridSplitter() With {
            .Width = 5, .HorizontalAlignment = HorizontalAlignment.Stretch,
            .Background = New SolidColorBrush(Color.FromRgb(200, 200, 200))}
        ' Placed in the 5 px middle column, so dragging it trades width between the table and the
        ' chart.
        Grid.SetColumn(gridSplitter, 1) : Grid.SetRow(gridSplitter, 0)
        root.Children.Add(gridSplitter)

        Dim gridBorder As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(200, 200, 200)),
            .BorderThickness = New Thickness(1), .Background = Brushes.White,
            .Margin = New Thickness(6, 6, 3, 0)}
        Grid.SetColumn(gridBorder, 0) : Grid.SetRow(gridBorder, 0)
        root.Children.Add(gridBorder)

        ' The grid itself cannot add or delete rows, so the Add and Delete buttons are the only
        ' paths, and they keep PointIndex in step with list position.
        _dataGrid = New DataGrid() With {
            .AutoGenerateColumns = False, .CanUserAddRows = False,
            .CanUserDeleteRows = False, .SelectionMode = DataGridSelectionMode.Single,
            .GridLinesVisibility = DataGridGridLinesVisibility.All,
            .AlternatingRowBackground = New SolidColorBrush(Color.FromRgb(248, 248, 248))}

        ' Index column (read-only)
        _dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "#",
            .Binding = New System.Windows.Data.Binding("PointIndex"),
            .Width = 36, .IsReadOnly = True})

        ' Temperature column
        _dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Temp °C",
            .Binding = New System.Windows.Data.Binding("Temperature_C") With {.StringFormat = "F0"},
            .Width = 60})

        ' B column
        _dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "B (Tesla)",
            .Binding = New System.Windows.Data.Binding("B_Tesla") With {.StringFormat = "F4"},
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})

        ' H column
        _dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "H (A/m)",
            .Binding = New System.Windows.Data.Binding("H_Am") With {.StringFormat = "F1"},
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})

        ' Cell edits write straight into the bound BHCurvePoint objects through the column
        ' bindings; this handler only schedules a redraw.
        AddHandler _dataGrid.CellEditEnding, AddressOf OnCellEditEnding
        gridBorder.Child = _dataGrid

        ' ── Right: chart canvas ───────────────────────────────────────────────
        Dim chartBorder As New Border() With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(200, 200, 200)),
            .BorderThickness = New Thickness(1), .Background = Brushes.White,
            .Margin = New Thickness(3, 6, 6, 0)}
        Grid.SetColumn(chartBorder, 2) : Grid.SetRow(chartBorder, 0)
        root.Children.Add(chartBorder)

        _chartCanvas = New Canvas() With {.Background = Brushes.White}
        chartBorder.Child = _chartCanvas
        ' The chart's first plot appears when layout gives the canvas a size, and every later
        ' resize redraws from scratch.
        AddHandler _chartCanvas.SizeChanged, Sub(s, e) DrawCurve()

        ' ── Buttons ──────────────────────────────────────────────────────────
        Dim btns As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Margin = New Thickness(6, 4, 6, 6),
            .HorizontalAlignment = HorizontalAlignment.Right}
        ' Spanning all three columns lets the right-aligned buttons sit under both the table and
        ' the chart.
        Grid.SetColumnSpan(btns, 3)
        Grid.SetRow(btns, 1)
        root.Children.Add(btns)

        Dim btnAdd = New Button() With {.Content = "➕ Add Row", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0)}
        Dim btnDel = New Button() With {.Content = "➖ Delete Row", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0)}
        Dim btnCopy = New Button() With {.Content = "📋 Copy From...", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0)}
        Dim btnImport = New Button() With {.Content = "📂 Import CSV", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0)}
        Dim btnSave = New Button() With {.Content = "💾 Save", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 6, 0), .FontWeight = FontWeights.Bold}
        Dim btnCancel = New Button() With {.Content = "Cancel", .Padding = New Thickness(10, 4, 10, 4)}

        btns.Children.Add(btnAdd)
        btns.Children.Add(btnDel)
        btns.Children.Add(btnCopy)
        btns.Children.Add(btnImport)
        btns.Children.Add(btnSave)
        btns.Children.Add(btnCancel)

        ' ── Import CSV ────────────────────────────────────────────────────────
        AddHandler btnImport.Click,
            Sub(s, e)
                Dim dlg As New Microsoft.Win32.OpenFileDialog() With {
                    .Title = "Import B-H Curve CSV",
                    .Filter = "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
                }
                ' ShowDialog returns a Nullable(Of Boolean); comparing it with True treats both
                ' False and Nothing as cancel.
                If dlg.ShowDialog() <> True Then Exit Sub
                Try
                    ' Reading happens inside the Try, so a missing or unreadable file ends in the
                    ' error message box and the current points stay untouched.
                    Dim lines = System.IO.File.ReadAllLines(dlg.FileName)
                    Dim newPoints As New List(Of BHCurvePoint)
                    For Each line In lines
                        If String.IsNullOrWhiteSpace(line) Then Continue For
                        ' Expected column order is H then B, e.g. "1200, 1.45" gives H_Am 1200 and
                        ' B_Tesla 1.45; extra columns are ignored and no temperature is read.
                        Dim parts = line.Split(","c)
                        If parts.Length >= 2 Then
                            Dim h, b As Double, ok As Boolean = True
                            ' AndAlso skips the B parse once H fails. Invariant culture means the
                            ' decimal separator is always a period, and a header row such as "H,B"
                            ' fails to parse and is dropped without error.
                            ok = ok AndAlso Double.TryParse(parts(0).Trim(),
                                 NumberStyles.Float, CultureInfo.InvariantCulture, h)
                            ok = ok AndAlso Double.TryParse(parts(1).Trim(),
                                 NumberStyles.Float, CultureInfo.InvariantCulture, b)
                            If ok Then
                                ' No PointIndex or Temperature_C is set here; Renumber assigns
                                ' indices after confirmation, and every imported point keeps the
                                ' temperature a new BHCurvePoint starts with, so they all share
                                ' one temperature.
                                newPoints.Add(New BHCurvePoint With {.H_Am = h, .B_Tesla = b})
                            End If
                        End If
                    Next
                    ' An empty file, or one with no parsable line, leaves the current points as
                    ' they were.
                    If newPoints.Count = 0 Then
                        MessageBox.Show("No valid data found in file.",
                            "Import Failed", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If
                    Dim answer = MessageBox.Show(
                        $"Replace current points with {newPoints.Count} imported points?",
                        "Confirm Import", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If answer = MessageBoxResult.Yes Then
                        ' The list object is replaced rather than filled, so the grid must be
                        ' rebound by RefreshGrid to show it.
                        _points = newPoints
                        Renumber()
                        RefreshGrid()
                        DrawCurve()
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error reading CSV: " & ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Sub

        ' ── Copy From... ──────────────────────────────────────────────────────
        AddHandler btnCopy.Click,
            Sub(s, e)
                Dim allNames As List(Of String)
                ' The picker offers only materials of the same kind as the one being edited,
                ' matching the lookup and load calls further down.
                If _tableType = "MagnetBHMaterials" Then
                    allNames = _bhRepo.GetMagnetMaterialNames()
                Else
                    allNames = _bhRepo.GetSteelMaterialNames()
                End If

                ' A modal picker built on the fly; setting Owner is what lets CenterOwner place it
                ' over this editor.
                Dim dlg As New Window() With {
                    .Title = "Copy Curve From...",
                    .Width = 340, .Height = 420,
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .Owner = Me,
                    .ResizeMode = ResizeMode.NoResize}
                Dim dlgGrid As New Grid()
                dlgGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
                dlgGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
                dlg.Content = dlgGrid

                Dim lb As New ListBox() With {.Margin = New Thickness(8, 8, 8, 4)}
                lb.ItemsSource = allNames
                Grid.SetRow(lb, 0) : dlgGrid.Children.Add(lb)

                Dim dlgBtns As New StackPanel() With {.Orientation = Orientation.Horizontal,
                    .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(8, 4, 8, 8)}
                Grid.SetRow(dlgBtns, 1) : dlgGrid.Children.Add(dlgBtns)

                Dim okBtn = New Button() With {.Content = "Copy", .Padding = New Thickness(16, 4, 16, 4), .Margin = New Thickness(0, 0, 6, 0), .IsDefault = True}
                Dim cancelBtn = New Button() With {.Content = "Cancel", .Padding = New Thickness(16, 4, 16, 4), .IsCancel = True}
                dlgBtns.Children.Add(okBtn)
                dlgBtns.Children.Add(cancelBtn)
                ' Only Copy sets DialogResult explicitly; Cancel relies on IsCancel, and closing
                ' with the title bar also yields False.
                AddHandler okBtn.Click, Sub(sz, ez) dlg.DialogResult = True

                Dim ok = dlg.ShowDialog()
                ' Pressing Copy with nothing selected is treated the same as cancelling.
                If Not ok.GetValueOrDefault() OrElse lb.SelectedItem Is Nothing Then Exit Sub

                Dim srcName = lb.SelectedItem.ToString()
                Dim answer = MessageBox.Show(
                    $"Replace current curve points with those from '{srcName}'?",
                    "Confirm Copy", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If answer <> MessageBoxResult.Yes Then Exit Sub

                Try
                    ' Stays 0 when the name lookup finds no material, in which case the handler
                    ' exits without any message.
                    Dim srcId As Integer = 0
                    If _tableType = "MagnetBHMaterials" Then
                        Dim mat = _bhRepo.GetMagnetMaterialByName(srcName)
                        If mat IsNot Nothing Then srcId = mat.ID
                    Else
                        Dim mat = _bhRepo.GetSteelMaterialByName(srcName)
                        If mat IsNot Nothing Then srcId = mat.ID
                    End If
                    If srcId <= 0 Then Exit Sub

                    Dim copiedPoints As List(Of BHCurvePoint)
                    If _tableType = "MagnetBHMaterials" Then
                        copiedPoints = _bhRepo.GetMagnetCurvePoints(srcId)
                    Else
                        copiedPoints = _bhRepo.GetSteelCurvePoints(srcId)
                    End If

                    ' Checked before replacing anything, so copying from an empty material never
                    ' wipes the current points.
                    If copiedPoints.Count = 0 Then
                        MessageBox.Show($"'{srcName}' has no curve points to copy.",
                            "Nothing to Copy", MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                    ' The repository's list becomes the working list; nothing is written for this
                    ' material until Save.
                    _points = copiedPoints
                    Renumber()
                    RefreshGrid()
                    DrawCurve()
                    ' Example: "B-H Curve — Steel A" becomes "B-H Curve — 42 pts copied from
                    ' 'Steel B' (unsaved)". Because only the text before the first em dash is
                    ' kept, a second copy replaces this suffix instead of adding another.
                    Title = Title.Split("—"c)(0).Trim() &
                            $" — {copiedPoints.Count} pts copied from '{srcName}' (unsaved)"
                Catch ex As Exception
                    MessageBox.Show("Error copying: " & ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Sub

        ' ── Add Row ───────────────────────────────────────────────────────────
        AddHandler btnAdd.Click,
            Sub(s, e)
                ' Commits any cell still in edit mode so its value reaches its point before
                ' RefreshGrid rebinds the grid.
                _dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
                ' Renumber keeps indices at 0..n−1, so Count is exactly the next index (five
                ' points give index 5). The new row starts at the origin, and its temperature is
                ' left unset.
                _points.Add(New BHCurvePoint With {.PointIndex = _points.Count, .B_Tesla = 0, .H_Am = 0})
                RefreshGrid()
                DrawCurve()
            End Sub

        ' ── Delete Row ────────────────────────────────────────────────────────
        AddHandler btnDel.Click,
            Sub(s, e)
                ' SelectedItem is Nothing when no row is selected, which makes the button do
                ' nothing.
                Dim sel = TryCast(_dataGrid.SelectedItem, BHCurvePoint)
                If sel IsNot Nothing Then
                    _points.Remove(sel)
                    ' Closes the gap left by the removal, e.g. deleting index 2 of five rows turns
                    ' 0,1,3,4 into 0,1,2,3.
                    Renumber()
                    RefreshGrid()
                    DrawCurve()
                End If
            End Sub

        ' ── Save ─────────────────────────────────────────────────────────────
        AddHandler btnSave.Click,
            Sub(s, e)
                ' Without this commit, a value still being typed in a cell would not be in _points
                ' when the list is saved.
                _dataGrid.CommitEdit(DataGridEditingUnit.Row, True)
                Try
                    If _tableType = "MagnetBHMaterials" Then
                        _bhRepo.SaveMagnetCurvePoints(_materialId, _points)
                    Else
                        _bhRepo.SaveSteelCurvePoints(_materialId, _points)
                    End If
                    MessageBox.Show($"Saved {_points.Count} curve points.", "Saved",
                        MessageBoxButton.OK, MessageBoxImage.Information)
                    ' Setting DialogResult closes the window and returns True to the caller; a
                    ' failed save keeps the window open with the edits intact.
                    DialogResult = True
                Catch ex As Exception
                    MessageBox.Show("Error saving: " & ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Sub

        ' Closes with False; the in-memory list is simply dropped and nothing is written.
        AddHandler btnCancel.Click, Sub(s, e) DialogResult = False

        ' LoadPoints must come before RefreshGrid so the grid binds to the loaded list rather than
        ' Nothing.
        LoadPoints()
        RefreshGrid()
    End Sub

    ''' <summary>
    ''' Fills _points from the repository for _materialId without renumbering, so the indices shown
    ''' are whatever the repository returned.
    ''' </summary>
    Private Sub LoadPoints()
        If _tableType = "MagnetBHMaterials" Then
            _points = _bhRepo.GetMagnetCurvePoints(_materialId)
        Else
            _points = _bhRepo.GetSteelCurvePoints(_materialId)
        End If
    End Sub

    Private Sub RefreshGrid()
        ' List(Of T) raises no change notifications, so clearing and resetting ItemsSource is what
        ' makes the grid regenerate its rows after an add, remove or replacement.
        _dataGrid.ItemsSource = Nothing
        _dataGrid.ItemsSource = _points
    End Sub

    Private Sub Renumber()
        ' Makes each PointIndex equal to its list position, which Add Row relies on when it uses
        ' Count as the next index.
        For i As Integer = 0 To _points.Count - 1
            _points(i).PointIndex = i
        Next
    End Sub

    Private Sub OnCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' CellEditEnding fires before the edited text is pushed into the bound property, so the
        ' redraw is queued at Background priority to run after the commit and plot the new value.
        Dispatcher.BeginInvoke(New Action(AddressOf DrawCurve), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ' ── Multi-temperature chart drawing ──────────────────────────────────────
    Private Sub DrawCurve()
        ' Every call rebuilds all shapes, so repeated redraws never stack old curves.
        _chartCanvas.Children.Clear()
        Dim w As Double = _chartCanvas.ActualWidth
        Dim h As Double = _chartCanvas.ActualHeight
        ' Below 50 px the margins leave no useful plot area; this also covers the zero size before
        ' the first layout.
        If w < 50 OrElse h < 50 Then Exit Sub

        ' A single point cannot form a line. The hint is roughly centred by subtracting an
        ' estimated half text width and half line height.
        If _points Is Nothing OrElse _points.Count < 2 Then
            Dim hint As New TextBlock() With {
                .Text = "No curve data — add points in the table",
                .Foreground = Brushes.Gray, .FontSize = 12}
            Canvas.SetLeft(hint, w / 2 - 140) : Canvas.SetTop(hint, h / 2 - 8)
            _chartCanvas.Children.Add(hint)
            Exit Sub
        End If

        ' ── Group by temperature ──────────────────────────────────────────────
        Dim groups = _points _
            .GroupBy(Function(p) p.Temperature_C) _
            .OrderBy(Function(g) g.Key) _
            .ToList()

        ' Grouping uses exact Double equality, so 25 and 25.0001 make two curves; one group means
        ' no legend and the first colour.
        Dim singleTemp As Boolean = (groups.Count <= 1)

        ' Margins: left leaves room for Y labels; extra right margin when multi-temp legend is shown
        Dim legendW As Double = If(singleTemp, 0, 72)
        Dim marginLeft As Double = 60
        ' The legend reserves 72 px; e.g. a 600 px canvas with three temperatures leaves plotW =
        ' 600 − 60 − 86 = 454.
        Dim marginRight As Double = 14 + legendW
        Dim marginTop As Double = 14
        Dim marginBot As Double = 46
        Dim plotW As Double = w - marginLeft - marginRight
        Dim plotH As Double = h - marginTop - marginBot

        ' Ranges cover all points, not each group, so every temperature curve shares the same
        ' axes.
        Dim xMin As Double = _points.Min(Function(p) p.H_Am)
        Dim xMax As Double = _points.Max(Function(p) p.H_Am)
        Dim yMin As Double = _points.Min(Function(p) p.B_Tesla)
        Dim yMax As Double = _points.Max(Function(p) p.B_Tesla)
        ' Prevents division by zero in toX and toY: if every H is 500, the range becomes 500..501
        ' before padding.
        If xMax = xMin Then xMax = xMin + 1
        If yMax = yMin Then yMax = yMin + 0.1

        ' Add 5 % breathing room
        Dim xPad = (xMax - xMin) * 0.05
        ' Example: B from 0 to 2 gives a pad of 0.1, so the axis runs from −0.1 to 2.1 and no
        ' marker sits on the border.
        Dim yPad = (yMax - yMin) * 0.05
        xMin -= xPad : xMax += xPad
        yMin -= yPad : yMax += yPad

        ' Linear map from H to pixels: with xMin −100, xMax 2100 and plotW 440, H = 1000 lands at
        ' 60 + 1100/2200 × 440 = 280.
        Dim toX As Func(Of Double, Double) = Function(hv) marginLeft + (hv - xMin) / (xMax - xMin) * plotW
        ' The 1 − fraction flips the axis because canvas Y grows downward, putting yMin on the
        ' bottom edge and yMax on the top.
        Dim toY As Func(Of Double, Double) = Function(bv) marginTop + (1 - (bv - yMin) / (yMax - yMin)) * plotH

        ' ── Plot background ───────────────────────────────────────────────────
        Dim plotBg As New Rectangle() With {
            .Width = plotW, .Height = plotH,
            .Fill = New SolidColorBrush(Color.FromRgb(&HF8, &HFB, &HFF)),
            .Stroke = New SolidColorBrush(Color.FromRgb(180, 180, 190)), .StrokeThickness = 1}
        ' Drawn first so the gridlines, curves and markers added later are painted on top of it.
        Canvas.SetLeft(plotBg, marginLeft) : Canvas.SetTop(plotBg, marginTop)
        _chartCanvas.Children.Add(plotBg)

        ' ── Gridlines + axis labels (5 divisions each axis) ─────────────────
        Dim gridBrush As New SolidColorBrush(Color.FromRgb(215, 220, 230))
        Dim labelBrush As New SolidColorBrush(Color.FromRgb(70, 70, 80))

        ' i runs 0 to 5 inclusive, giving six lines with the first and last on the plot edges,
        ' i.e. five divisions per axis.
        For i As Integer = 0 To 5
            Dim frac = i / 5
            ' Y gridlines (B axis — horizontal)
            Dim yv = yMin + (yMax - yMin) * frac
            Dim py = toY(yv)
            _chartCanvas.Children.Add(New Line() With {
                .X1 = marginLeft, .Y1 = py,
                .X2 = marginLeft + plotW, .Y2 = py,
                .Stroke = gridBrush, .StrokeThickness = 0.7, .StrokeDashArray = New DoubleCollection({4.0, 3.0})})
            Dim yLbl As New TextBlock() With {
                .Text = yv.ToString("F3"),
                .FontSize = 9, .Foreground = labelBrush}
            ' Labels start at x = 2 inside the 60 px left margin; the −7 roughly centres 9 pt text
            ' vertically on its gridline.
            Canvas.SetLeft(yLbl, 2) : Canvas.SetTop(yLbl, py - 7)
            _chartCanvas.Children.Add(yLbl)

            ' X gridlines (H axis — vertical)
            Dim xv = xMin + (xMax - xMin) * frac
            Dim px = toX(xv)
            _chartCanvas.Children.Add(New Line() With {
                .X1 = px, .Y1 = marginTop,
                .X2 = px, .Y2 = marginTop + plotH,
                .Stroke = gridBrush, .StrokeThickness = 0.7, .StrokeDashArray = New DoubleCollection({4.0, 3.0})})
            ' The threshold tests the padded xMax: with xMax 21000 a tick at 10500 reads "10.5k",
            ' while with xMax 2100 ticks print whole A/m.
            Dim hLbl As String = If(Math.Abs(xMax) >= 5000,
                (xv / 1000).ToString("F1") & "k",
                xv.ToString("F0"))
            Dim xLbl As New TextBlock() With {
                .Text = hLbl, .FontSize = 9,
                .Foreground = labelBrush
            }
            ' The −14 roughly centres a short label under its tick; the +4 drops it just below the
            ' axis into the bottom margin.
            Canvas.SetLeft(xLbl, px - 14) : Canvas.SetTop(xLbl, marginTop + plotH + 4)
            _chartCanvas.Children.Add(xLbl)
        Next

        ' ── Axes ─────────────────────────────────────────────────────────────
        _chartCanvas.Children.Add(New Line() With {
            .X1 = marginLeft, .Y1 = marginTop + plotH,
            .X2 = marginLeft + plotW, .Y2 = marginTop + plotH,
            .Stroke = labelBrush, .StrokeThickness = 1.5})
        _chartCanvas.Children.Add(New Line() With {
            .X1 = marginLeft, .Y1 = marginTop,
            .X2 = marginLeft, .Y2 = marginTop + plotH,
            .Stroke = labelBrush, .StrokeThickness = 1.5})

        ' ── Axis titles ───────────────────────────────────────────────────────
        Dim xTitle As New TextBlock() With {
            .Text = "H  (A/m)", .FontSize = 10,
            .Foreground = labelBrush}
        Canvas.SetLeft(xTitle, marginLeft + plotW / 2 - 22)
        ' 16 px above the canvas bottom, inside the 46 px bottom margin and below the tick labels.
        Canvas.SetTop(xTitle, h - 16)
        _chartCanvas.Children.Add(xTitle)
        Dim yTitle As New TextBlock() With {
            .Text = "B  (T)", .FontSize = 10, .Foreground = labelBrush}
        yTitle.RenderTransformOrigin = New Point(0, 0)
        ' Rotating −90° about the top-left corner makes the text read bottom to top and extend
        ' upward from its anchor, which is why Top is set below the vertical centre.
        yTitle.RenderTransform = New RotateTransform(-90)
        Canvas.SetLeft(yTitle, 10) : Canvas.SetTop(yTitle, marginTop + plotH / 2 + 18)
        _chartCanvas.Children.Add(yTitle)

        ' ── One curve per temperature group ──────────────────────────────────

        ' Groups are already sorted ascending, so colours follow temperature: −25, 25 and 100 °C
        ' get blue, teal and green.
        For gi As Integer = 0 To groups.Count - 1
            Dim grp = groups(gi)
            ' From the eighth group on, the index clamps, so all later groups share the last
            ' palette colour.
            Dim colorIdx = If(singleTemp, 0, Math.Min(gi, TempColors.Length - 1))
            Dim clr = TempColors(colorIdx)
            Dim brush = New SolidColorBrush(clr)

            ' Sorted H values for this group
            Dim sorted = grp.OrderBy(Function(p) p.H_Am).ToList()

            ' ── Main polyline ─────────────────────────────────────────────
            Dim pl As New Polyline() With {
                .Stroke = brush, .StrokeThickness = 2,
                .StrokeLineJoin = PenLineJoin.Round}
            ' The points are sorted by H, so the polyline runs left to right whatever order the
            ' table rows are in.
            For Each p In sorted
                pl.Points.Add(New Point(toX(p.H_Am), toY(p.B_Tesla)))
            Next
            _chartCanvas.Children.Add(pl)

            ' ── Data point markers ────────────────────────────────────────
            For Each p In sorted
                Dim ell As New Ellipse() With {
                    .Width = 6, .Height = 6, .Fill = brush,
                    .Stroke = Brushes.White, .StrokeThickness = 1}
                ' Subtracting half the 6 px diameter centres each marker on its data point.
                Canvas.SetLeft(ell, toX(p.H_Am) - 3) : Canvas.SetTop(ell, toY(p.B_Tesla) - 3)
                _chartCanvas.Children.Add(ell)
            Next
        Next

        ' ── Legend (multi-temperature only) ──────────────────────────────────
        If Not singleTemp Then
            ' The legend sits in the reserved right margin, 8 px clear of the plot border.
            Dim lx As Double = marginLeft + plotW + 8
            Dim ly As Double = marginTop + 4
            For gi As Integer = 0 To groups.Count - 1
                Dim grp = groups(gi)
                ' Same clamp as the curve loop, so each swatch and label matches the colour of its
                ' curve.
                Dim colorIdx = Math.Min(gi, TempColors.Length - 1)
                Dim clr = TempColors(colorIdx)

                ' Coloured line swatch
                Dim swatch As New Rectangle() With {
                    .Width = 18, .Height = 3,
                    .Fill = New SolidColorBrush(clr)}
                Canvas.SetLeft(swatch, lx) : Canvas.SetTop(swatch, ly + 7)
                _chartCanvas.Children.Add(swatch)

                ' Temperature label
                Dim tLabel As New TextBlock() With {
                    .Text = grp.Key.ToString("F0") & "°C",
                    .FontSize = 9,
                    .Foreground = New SolidColorBrush(clr)}
                Canvas.SetLeft(tLabel, lx + 22) : Canvas.SetTop(tLabel, ly)
                _chartCanvas.Children.Add(tLabel)

                ' Each legend entry takes 16 px, and entries keep stacking downward with no limit
                ' on their number.
                ly += 16
            Next
        End If

    End Sub
End Class
