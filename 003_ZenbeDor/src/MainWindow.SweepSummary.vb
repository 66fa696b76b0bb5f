Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Excel = ExcelDataReader
Imports FenneLio.Data


Partial Public Class MainWindow
    Inherits Window

    ' ════════════════════════════════════════════════════════════
    '  Sweep 헬퍼 메서드
    ' ════════════════════════════════════════════════════════════

    ''' <summary>완료 건수 요약 라벨 갱신</summary>
    Private Sub UpdateSweepSummary(rs As SweepResultSet)
        ' Only "Done" and "ot conv" cases are graded by ratio; "Error", "Pending" and "Running"
        ' are counted separately below.
        Dim done As List(Of SweepCase) = rs.Cases.Where(Function(c) c.Status = "Done" OrElse c.Status = "ot conv").ToList()
        ' Bands by distance from 1.0: 1.03 falls in A, 1.10 in B and 1.30 in C; the bounds are
        ' inclusive, so 1.05 counts as A and 1.15 as B.
        Dim catA As Integer = done.Where(Function(c) c.IntCoilB_Ratio >= 0.95 AndAlso c.IntCoilB_Ratio <= 1.05).Count()
        Dim catB As Integer = done.Where(Function(c) (c.IntCoilB_Ratio < 0.95 OrElse c.IntCoilB_Ratio > 1.05) AndAlso c.IntCoilB_Ratio >= 0.85 AndAlso c.IntCoilB_Ratio <= 1.15).Count()
        ' A finished case with a ratio of zero or below lies outside bands A and B and is excluded
        ' here too, so it is counted in no band.
        Dim catC As Integer = done.Where(Function(c) c.IntCoilB_Ratio > 0 AndAlso (c.IntCoilB_Ratio < 0.85 OrElse c.IntCoilB_Ratio > 1.15)).Count()
        Dim errCnt As Integer = rs.Cases.Where(Function(c) c.Status = "Error").Count()
        Dim pending As Integer = rs.Cases.Where(Function(c) c.Status = "Pending" OrElse c.Status = "Running").Count()
        If rs.SummaryLabel IsNot Nothing Then
            ' The err and pending parts appear only when nonzero, e.g. 3, 1, 0, no errors and 2
            ' pending give "✓3  ~1  ✗0  …2".
            rs.SummaryLabel.Text = $"✓{catA}  ~{catB}  ✗{catC}" & If(errCnt > 0, $"  err:{errCnt}", "") & If(pending > 0, $"  …{pending}", "")
        End If
    End Sub

    ''' <summary>케이스 셀렉터 하이라이트 갱신 (현재 케이스만 앰버, 나머지 기본)</summary>
    Private Sub UpdateCaseSelectorHighlight(rs As SweepResultSet)
        For Each kvp In rs.CaseBtns
            Dim parsed As Integer = 0
            ' The "All" key is current when CurrentCaseIdx is -1; any other key is a case number,
            ' current when it is CurrentCaseIdx + 1, so a non-numeric key never lights up.
            Dim isCurrent As Boolean = (kvp.Key = "All" AndAlso rs.CurrentCaseIdx = -1) OrElse
                                       (kvp.Key <> "All" AndAlso Integer.TryParse(kvp.Key, parsed) AndAlso
                                        parsed = rs.CurrentCaseIdx + 1)
            ' Every button is repainted on each call, so the previously current button reverts to
            ' the default colours without being tracked.
            kvp.Value.Background = If(isCurrent, New SolidColorBrush(SweepAmber), New SolidColorBrush(Color.FromRgb(245, 245, 245)))
            kvp.Value.Foreground = If(isCurrent, Brushes.White, New SolidColorBrush(Color.FromRgb(51, 51, 51)))
        Next
    End Sub

    ''' <summary>Sweep 설정 후 케이스 버튼 동적 생성 (최초 1회)</summary>
    Private Sub AddSweepCaseButton(rs As SweepResultSet, sc As SweepCase)
        If rs.CaseBtnPanel Is Nothing Then Return
        Dim caseKey As String = sc.CaseNumber.ToString()
        ' The first call for a case number creates its button; later calls, or calls made before
        ' the panel exists, add nothing.
        If rs.CaseBtns.ContainsKey(caseKey) Then Return

        ' Copied into a local so the click handler keeps this case's number.
        Dim targetIdx As Integer = sc.CaseNumber
        Dim btn As New Button()
        btn.Content = $"Case {sc.CaseNumber}  W={sc.WindH:F0}"
        btn.FontSize = 10
        btn.Padding = New Thickness(10, 3, 10, 3)
        btn.Margin = New Thickness(0, 0, 4, 0)
        btn.Cursor = Cursors.Hand
        btn.BorderThickness = New Thickness(1)
        btn.Background = New SolidColorBrush(Color.FromRgb(245, 245, 245))
        btn.Foreground = New SolidColorBrush(Color.FromRgb(51, 51, 51))
        btn.BorderBrush = New SolidColorBrush(Color.FromRgb(204, 204, 204))
        ' Keyed by the case number as text, which is the form the highlight method parses back to
        ' compare with CurrentCaseIdx.
        rs.CaseBtns(caseKey) = btn

        ' A click selects this case alone (CurrentCaseIdx is its place in rs.Cases, CaseNumber − 1),
        ' re-highlights the buttons and redraws the chart.
        AddHandler btn.Click, Sub()
                                  rs.CurrentCaseIdx = targetIdx - 1
                                  UpdateCaseSelectorHighlight(rs)
                                  DrawSweepBProfileChart(rs)
                              End Sub

        ' Buttons are appended in call order, so the panel lists cases in the order they were
        ' added.
        CType(rs.CaseBtnPanel, Panel).Children.Add(btn)
    End Sub

End Class
