Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FenneLio.Data

Partial Public Class MainWindow
    Inherits Window

#Region "CYoke Sweep"

    ''' <summary>
    ''' Builds the CYoke sweep page as a vertical stack inside a scroll viewer and returns it. Every
    ''' control is stored on one SweepPageControls object, so the handlers bound to that object's
    ''' methods can reach the page's state.
    ''' </summary>
    Private Function CreateCYokeSweepPage(ByVal designData As DesignTabData) As UIElement

        Const MaxParams As Integer = 4
        ' The object gets its owner window and the design data before any handler is attached, so
        ' those values are set before any event can reach it.
        Dim controls As New SweepPageControls(Nothing)
        controls.Owner = Me
        controls.DesignData = designData

        Dim panel As New StackPanel() With {.Margin = New Thickness(20, 16, 20, 16), .Orientation = Orientation.Vertical}

        panel.Children.Add(New TextBlock() With {.Text = "CYoke FEMM Sweep",
                                   .FontSize = 18, .FontWeight = FontWeights.SemiBold,
                                   .Foreground = Brushes.White, .Margin = New Thickness(0, 0, 0, 4)})
        panel.Children.Add(New TextBlock() With {.Text = "Sweep up to 4 CYoke parameters as a Cartesian-product matrix. Base geometry read from Initial Design (CYoke topology required). Per case: one FEMM solve, all 7 leakage + 3 saturation terms captured. CSV output to Diagnostic Files\.",
                                   .FontSize = 12, .Foreground = Brushes.LightGray,
                                   .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 16)})


        Dim cySweepCandidates As New List(Of String) From {"(none)"}
        cySweepCandidates.AddRange(ZenbeDor.Calculations.FEMM.CYokeFemmSweepEngine.AvailableParameters)

        ' VB array bounds are upper indices, so each array has MaxParams + 1 = 5 slots (0 to 4).
        ' This matches the five-entry default arrays and the five rows made by the loop below.
        controls.ParamCombos = New ComboBox(MaxParams) {}
        controls.ParamFromBoxes = New TextBox(MaxParams) {}
        controls.ParamToBoxes = New TextBox(MaxParams) {}
        controls.ParamStepBoxes = New TextBox(MaxParams) {}

        ' The six columns are row label, parameter combo, From, To, Step and the per-row case
        ' count. The widths are fixed pixel sizes.
        controls.ParamGrid = New Grid() With {.Margin = New Thickness(0, 0, 0, 12)}
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(110)})
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(160)})
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(80)})
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(80)})
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(80)})
        controls.ParamGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(70)})

        ' Row 0 is the header row, which is why each parameter row is placed at i + 1.
        controls.ParamGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Each call passes a column index and its header text. Column 0 gets an empty header
        ' because it sits above the row labels.
        Dim addHeader As New ColumnTextAction(Of Integer, String)(AddressOf controls.AddHeaderCell)
        addHeader.Invoke(0, "")
        addHeader.Invoke(1, "Parameter")
        addHeader.Invoke(2, "From")
        addHeader.Invoke(3, "To")
        addHeader.Invoke(4, "Step")
        addHeader.Invoke(5, "Cases")

        controls.ParamResultLabels = New TextBlock(MaxParams) {}

        ' Index i in these four arrays is row i. Only row 0 gets a full default (MagnetHeight from
        ' 4 to 12 in steps of 1). The other rows start at "(none)" with empty boxes.
        Dim defParam() As String = {"MagnetHeight", "(none)", "(none)", "(none)", "(none)"}
        Dim defMin() As String = {"4", "", "", "", ""}
        Dim defMax() As String = {"12", "", "", "", ""}
        Dim defStep() As String = {"1", "", "", "", ""}
        For i As Integer = 0 To MaxParams
            controls.ParamGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Dim rowIdx = i + 1
            ' Only the first row's label gets the "  *" marker, matching the row that offers no
            ' "(none)" choice.
            Dim lbl As New TextBlock() With {.Text = $"Param {i + 1}{If(i = 0, "  *", "")}:", .Foreground = Brushes.White,
                .FontSize = 13, .VerticalAlignment = VerticalAlignment.Center,
                .Margin = New Thickness(0, 4, 8, 4)}
            Grid.SetRow(lbl, rowIdx) : Grid.SetColumn(lbl, 0)
            controls.ParamGrid.Children.Add(lbl)
            Dim paramCB As New ComboBox() With {.FontSize = 13, .Margin = New Thickness(0, 2, 8, 2)}
            If i = 0 Then
                For Each k As String In ZenbeDor.Calculations.FEMM.CYokeFemmSweepEngine.AvailableParameters
                    paramCB.Items.Add(k)
                Next
            Else
                ' "(none)" is this list's first entry, so the default selection for these rows
                ' always matches an item.
                For Each k As String In cySweepCandidates : paramCB.Items.Add(k) : Next
            End If
            paramCB.SelectedItem = defParam(i)
            Grid.SetRow(paramCB, rowIdx) : Grid.SetColumn(paramCB, 1)
            controls.ParamGrid.Children.Add(paramCB)
            controls.ParamCombos(i) = paramCB
            ' Each box is stored at index i, so row i's combo, From, To and Step entries share one
            ' index across the four arrays and the result label array.
            Dim fromTB As New TextBox() With {.Text = defMin(i), .FontSize = 13, .Margin = New Thickness(0, 2, 8, 2)}
            Grid.SetRow(fromTB, rowIdx) : Grid.SetColumn(fromTB, 2)
            controls.ParamGrid.Children.Add(fromTB)
            controls.ParamFromBoxes(i) = fromTB
            Dim toTB As New TextBox() With {.Text = defMax(i), .FontSize = 13, .Margin = New Thickness(0, 2, 8, 2)}
            Grid.SetRow(toTB, rowIdx) : Grid.SetColumn(toTB, 3)
            controls.ParamGrid.Children.Add(toTB)
            controls.ParamToBoxes(i) = toTB
            Dim stepTB As New TextBox() With {.Text = defStep(i), .FontSize = 13, .Margin = New Thickness(0, 2, 8, 2)}
            Grid.SetRow(stepTB, rowIdx) : Grid.SetColumn(stepTB, 4)
            controls.ParamGrid.Children.Add(stepTB)
            controls.ParamStepBoxes(i) = stepTB
            Dim cntLbl As New TextBlock() With {.Text = "—", .FontSize = 12, .Foreground = Brushes.LightGray,
                .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 2, 0, 2)}
            Grid.SetRow(cntLbl, rowIdx) : Grid.SetColumn(cntLbl, 5)
            controls.ParamGrid.Children.Add(cntLbl)
            controls.ParamResultLabels(i) = cntLbl
        Next

        panel.Children.Add(controls.ParamGrid)


        ' The total starts as a dash for the same reason: the first refresh fills it in.
        controls.TotalCasesLabel = New TextBlock() With {.Text = "Total cases: —", .FontSize = 13,
                                   .FontWeight = FontWeights.SemiBold, .Foreground = Brushes.White,
                                   .Margin = New Thickness(0, 4, 0, 12)}
        panel.Children.Add(controls.TotalCasesLabel)

        controls.RefreshPreview = New Action(AddressOf controls.RefreshCaseCount)
        For k As Integer = 0 To MaxParams
            ' The null checks mean each handler delegate is built on the first pass only. The same
            ' four delegate instances are then attached to all five rows.
            If controls.ParamSelectionHandler Is Nothing Then
                controls.ParamSelectionHandler = New SelectionChangedEventHandler(AddressOf controls.OnParamSelectionChanged)
            End If
            AddHandler controls.ParamCombos(k).SelectionChanged, controls.ParamSelectionHandler
            If controls.FromChangedHandler Is Nothing Then
                controls.FromChangedHandler = New TextChangedEventHandler(AddressOf controls.OnFromTextChanged)
            End If
            AddHandler controls.ParamFromBoxes(k).TextChanged, controls.FromChangedHandler
            If controls.ToChangedHandler Is Nothing Then
                controls.ToChangedHandler = New TextChangedEventHandler(AddressOf controls.OnToTextChanged)
            End If
            AddHandler controls.ParamToBoxes(k).TextChanged, controls.ToChangedHandler
            If controls.StepChangedHandler Is Nothing Then
                controls.StepChangedHandler = New TextChangedEventHandler(AddressOf controls.OnStepTextChanged)
            End If
            AddHandler controls.ParamStepBoxes(k).TextChanged, controls.StepChangedHandler
        Next
        ' Running the refresh once here makes the count labels reflect the defaults as soon as the
        ' page is shown, before the user edits anything.
        controls.RefreshPreview.Invoke()


        ' Profile saving is off unless the user ticks the box. The checkbox is kept on the
        ' controls object, so the run handler there can read its state.
        controls.SaveProfilesCheckBox = New CheckBox() With {
            .Content = "Save per-case profiles (8 PlotCYoke*.txt files per case to Case_NNNN\ subdir)",
            .Foreground = Brushes.LightGray, .FontSize = 12, .Margin = New Thickness(0, 0, 0, 12),
            .IsChecked = False}
        panel.Children.Add(controls.SaveProfilesCheckBox)

        controls.RunButton = New Button() With {
            .Content = "▶ Run CYoke Sweep",
            .Padding = New Thickness(16, 6, 16, 6), .Margin = New Thickness(0, 4, 0, 12),
            .HorizontalAlignment = HorizontalAlignment.Left, .FontSize = 13, .FontWeight = FontWeights.SemiBold,
            .MinWidth = 220}
        panel.Children.Add(controls.RunButton)

        ' The status, CSV path and results text blocks are also kept on the controls object. The
        ' run handler can update them, and the path and results start empty.
        controls.StatusLabel = New TextBlock() With {.Text = "Idle. Set parameters above and click Run.", .FontSize = 12,
                             .Foreground = Brushes.LightGray, .Margin = New Thickness(0, 0, 0, 8)}
        panel.Children.Add(controls.StatusLabel)
        controls.CsvPathLabel = New TextBlock() With {.Text = "", .FontSize = 12,
                             .Foreground = New SolidColorBrush(Color.FromRgb(120, 180, 220)), .Margin = New Thickness(0, 0, 0, 8),
                             .TextWrapping = TextWrapping.Wrap}
        panel.Children.Add(controls.CsvPathLabel)
        ' Consolas is a fixed-width font, so the columns of result text line up.
        controls.ResultsText = New TextBlock() With {.Text = "", .FontSize = 12,
                             .Foreground = Brushes.White, .FontFamily = New System.Windows.Media.FontFamily("Consolas"), .Margin = New Thickness(0, 8, 0, 0)}
        panel.Children.Add(controls.ResultsText)
        ' The click handler is wired last, after every control the page stores has been assigned.
        AddHandler controls.RunButton.Click, AddressOf controls.RunSweepAsync2
        ' Horizontal scrolling is disabled so the viewer limits content to its width. This lets
        ' the wrapped description and CSV path text wrap instead of stretching sideways, while
        ' vertical scrolling appears only when the page is too tall.
        Return New ScrollViewer() With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                                         .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                                         .Content = panel}
    End Function

#End Region

End Class
