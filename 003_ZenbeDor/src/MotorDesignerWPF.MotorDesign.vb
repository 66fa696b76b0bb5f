Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports ZenbeDor.Calculations

Partial Public Class MainWindow
    Inherits Window

#Region "Le(x) Sweep — UI helpers (Le_x_sweep_guide.md Section 7.2)"

    ''' <summary>
    ''' Build the Le(x) sweep results table: creates the header row, then
    ''' <see cref="UpdateLeSweepCaseRow"/> is invoked per case to add a row
    ''' and paint its values.
    ''' </summary>
    Private Sub BuildLeSweepResultsTable(designData As DesignTabData,
                                          targetGrid As Grid,
                                          cases As List(Of LeSweepCase))
        ' Children, columns and rows are all cleared so a rebuild starts from an empty grid;
        ' otherwise each call would append another full set of column and row definitions.
        targetGrid.Children.Clear()
        targetGrid.ColumnDefinitions.Clear()
        targetGrid.RowDefinitions.Clear()

        ' Define columns once.
        For Each columnName As String In LeSweepColumns
            ' Auto width sizes each column to its widest cell, so header and data cells line up
            ' without fixed widths.
            targetGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        Next

        ' Header row (row 0).
        targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' One bordered header cell per column name, all placed in row 0, which
        ' UpdateLeSweepCaseRow never uses for data.
        For c As Integer = 0 To LeSweepColumns.Length - 1
            Dim bdr As New Border() With {
                .Background = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
                .Padding = New Thickness(8, 4, 8, 4),
                .BorderBrush = Brushes.White,
                .BorderThickness = New Thickness(0, 0, 1, 1)
            }
            ' The header TextBlock is bold at size 11, matching the size of the data cells painted
            ' later.
            bdr.Child = New TextBlock() With {
                .Text = LeSweepColumns(c),
                .FontSize = 11,
                .FontWeight = FontWeights.Bold,
                .Foreground = New SolidColorBrush(Color.FromRgb(120, 53, 15))
            }
            ' Row and column are attached properties, so they must be set before the Border is
            ' added for the Grid to place it.
            Grid.SetRow(bdr, 0)
            Grid.SetColumn(bdr, c)
            targetGrid.Children.Add(bdr)
        Next

        ' Pre-add rows for any cases already in the list (useful when the caller
        ' passes a fully-populated list on first build).
        For i As Integer = 0 To cases.Count - 1
            ' A row definition is added before each case is painted, so case i lands in grid row
            ' i+1 and the header keeps row 0.
            targetGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            ' Each case is painted through the same routine used for later in-place repaints, so
            ' first builds and updates look identical.
            UpdateLeSweepCaseRow(designData, targetGrid, i, cases(i))
        Next
    End Sub

    ''' <summary>
    ''' Paint (or re-paint) one row of the sweep results table in place of
    ''' the row holding case index <paramref name="idx"/>. Row index inside
    ''' the Grid is idx+1 (row 0 is the header). Alternates background
    ''' color for readability.
    ''' </summary>
    Private Sub UpdateLeSweepCaseRow(designData As DesignTabData,
                                     targetGrid As Grid,
                                     idx As Integer,
                                     sc As LeSweepCase)
        ' Grid row is offset by one for the header, e.g. idx 0 paints row 1 and idx 4 paints row
        ' 5.
        Dim rowNum As Integer = idx + 1

        ' Remove any existing children in this data row.
        For i As Integer = targetGrid.Children.Count - 1 To 0 Step -1
            ' Only cells whose attached row equals this case's row are removed, so the header and
            ' other cases stay untouched.
            If Grid.GetRow(targetGrid.Children(i)) = rowNum Then
                targetGrid.Children.RemoveAt(i)
            End If
        Next

        ' Inductance, asymmetry and Xsym are shown only when Status begins with "Done"; a null
        ' status counts as not done.
        Dim doneOk As Boolean = (sc.Status IsNot Nothing AndAlso sc.Status.StartsWith("Done"))
        ' Nine values in column order. Unfinished cases show a dash in the numeric columns, and
        ' run time shows a dash while it is zero or less, independently of status.
        Dim cellVals As String() = {
            sc.CaseID,
            sc.GeometrySummary,   ' combined "Cases" column
            If(doneOk, sc.Le0_mH.ToString("F3"), "—"),
            If(doneOk, sc.LeNegX_mH.ToString("F3"), "—"),
            If(doneOk, sc.LePosX_mH.ToString("F3"), "—"),
            If(doneOk, sc.AsymmetryPct.ToString("F1"), "—"),
            If(doneOk, sc.Xsym_mm.ToString("F2"), "—"),
            If(sc.RunTimeSec > 0, sc.RunTimeSec.ToString("F1"), "—"),
            sc.Status
        }
        ' Background alternates on the grid row number: even rows such as row 2 get the first
        ' colour, odd rows such as row 1 the second. One brush is shared by every cell of the row.
        Dim bg As New SolidColorBrush(If(rowNum Mod 2 = 0,
                                         Color.FromRgb(255, 251, 245),
                                         Color.FromRgb(255, 247, 237)))
        ' One cell per value, placed in column c of this row.
        For c As Integer = 0 To cellVals.Length - 1
            Dim cellTb As New TextBlock() With {.Text = cellVals(c), .FontSize = 11}
            ' Only the last cell, the Status column, gets a tooltip, and only when FemmStatus has
            ' text.
            If c = cellVals.Length - 1 AndAlso Not String.IsNullOrEmpty(sc.FemmStatus) Then
                cellTb.ToolTip = sc.FemmStatus
            End If
            ' Only the right and bottom edges are drawn, so neighbouring cells form single-width
            ' grid lines rather than doubled borders.
            Dim cellBdr As New Border() With {
                .Background = bg,
                .Padding = New Thickness(8, 3, 8, 3),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(253, 186, 116)),
                .BorderThickness = New Thickness(0, 0, 1, 1)
            }
            cellBdr.Child = cellTb
            Grid.SetRow(cellBdr, rowNum)
            Grid.SetColumn(cellBdr, c)
            targetGrid.Children.Add(cellBdr)
        Next
    End Sub

    ''' <summary>
    ''' Wipe the sweep results and reset the progress bar and status label.
    ''' </summary>
    Private Sub ClearLeSweepResults(designData As DesignTabData)
        ' The results panel may be absent, hence the null-conditional; the case list itself is
        ' cleared directly.
        designData.LeSweepResultsStack?.Children.Clear()
        designData.LeSweepCases.Clear()
        ' Progress bar and status label are optional controls, so each is reset only if it exists.
        If designData.LeSweepProgressBar IsNot Nothing Then
            designData.LeSweepProgressBar.Value = 0
        End If
        If designData.LeSweepStatusLabel IsNot Nothing Then
            designData.LeSweepStatusLabel.Text = "Ready"
        End If
    End Sub

    ''' <summary>
    ''' Export the current sweep's dense Le(x) curves to CSV. One file per
    ''' sweep; a summary row per case, then per case an x_mm row and an
    ''' analytical Le row. FEMM values are included in an extra row when valid.
    ''' </summary>
    Private Sub ExportLeSweepCsv(designData As DesignTabData)
        ' A missing or empty case list shows an information message and returns before any file
        ' dialog appears.
        If designData.LeSweepCases Is Nothing OrElse designData.LeSweepCases.Count = 0 Then
            MessageBox.Show("No sweep results to export.",
                            "Le(x) Sweep Export",
                            MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' The suggested file name carries the current date and time to the second, so repeated
        ' exports do not collide by default.
        Dim dlg As New SaveFileDialog With {
            .Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*",
            .DefaultExt = "csv",
            .FileName = "LeSweep_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
        }
        ' Cancelling the dialog leaves without writing anything.
        If dlg.ShowDialog() <> True Then Return

        ' Any failure while creating or writing the file is reported in an error dialog instead of
        ' propagating.
        Try
            ' The Using block closes the writer even when a write throws, before the Catch shows
            ' the error.
            Using writer As New StreamWriter(dlg.FileName)
                ' Summary CSV (one row per case).
                writer.WriteLine("CaseID,Topology,FPTH,BPTH,MGTH,PPEX,VHID,WindH,VCThick,NTurns,Le0_mH,LeNegX_mH,LePosX_mH,Asym_pct,Xsym_mm,Sec,Status,FemmStatus")
                For Each sc In designData.LeSweepCases
                    Dim g = sc.LeGeom
                    ' Commas in FemmStatus are turned into semicolons so the free text stays one
                    ' CSV field; a null status becomes empty.
                    Dim femmStatusClean As String = If(sc.FemmStatus, "").Replace(",", ";")
                    ' Geometry comes from LeGeom and is formatted to two decimals, three for
                    ' VCThick. The VHID column is always written as 0. Unlike the on-screen table,
                    ' inductance values are written for every case whatever its status.
                    writer.WriteLine(FormattableString.Invariant($"{sc.CaseID},{sc.Topology},{g.FPTH:F2},{g.BPTH:F2},{g.MGTH:F2},{g.PPEX:F2},0,{g.CoilHeight:F2},{g.VCThick:F3},{g.NTurns},{sc.Le0_mH:F4},{sc.LeNegX_mH:F4},{sc.LePosX_mH:F4},{sc.AsymmetryPct:F2},{sc.Xsym_mm:F2},{sc.RunTimeSec:F1},{sc.Status},{femmStatusClean}"))
                Next

                ' Dense curves section — one block per case, x_mm row + analytical
                ' Le row (+ FEMM Le row if valid).
                writer.WriteLine()
                ' A blank line and this marker separate the summary table from the per-case curve
                ' blocks.
                writer.WriteLine("--- Full Le(x) curves (mH) ---")
                For Each sc In designData.LeSweepCases
                    ' Cases with no analytical curve or no x positions are skipped entirely,
                    ' including any FEMM row.
                    If sc.AnalyticalLe Is Nothing OrElse sc.AnalyticalLe.X_mm Is Nothing Then Continue For
                    ' x_mm row
                    writer.Write($"{sc.CaseID},x_mm")
                    ' Each curve row starts with the CaseID and a label, then one value per
                    ' position, so a spreadsheet reads x values across the row.
                    For Each xv As Double In sc.AnalyticalLe.X_mm : writer.Write("," & xv.ToString("F3", Globalization.CultureInfo.InvariantCulture)) : Next
                    writer.WriteLine()
                    ' Le_analytical_mH row
                    writer.Write($"{sc.CaseID},Le_analytical_mH")
                    ' Values are stored in henries and written in millihenries, e.g. 0.00052 H
                    ' becomes 0.520000.
                    For Each lv As Double In sc.AnalyticalLe.Le_H : writer.Write("," & (lv * 1000.0).ToString("F6", Globalization.CultureInfo.InvariantCulture)) : Next
                    writer.WriteLine()
                    ' The FEMM row is written only when the case is flagged valid and both the
                    ' FEMM object and its Le_H array exist.
                    If sc.FemmDataValid AndAlso sc.FemmLe IsNot Nothing AndAlso sc.FemmLe.Le_H IsNot Nothing Then
                        writer.Write($"{sc.CaseID},Le_femm_mH")
                        ' Uses the same henry-to-millihenry conversion as the analytical row.
                        For Each lv As Double In sc.FemmLe.Le_H : writer.Write("," & (lv * 1000.0).ToString("F6", Globalization.CultureInfo.InvariantCulture)) : Next
                        writer.WriteLine()
                    End If
                Next
            End Using
            ' The reported count is every case in the list, including those whose curve block was
            ' skipped.
            MessageBox.Show($"Exported {designData.LeSweepCases.Count} cases to:" & vbCrLf & dlg.FileName,
                            "Le(x) Sweep Export",
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' Only the exception message is shown; no log is written for export failures.
            MessageBox.Show($"Export error: {ex.Message}",
                            "Le(x) Sweep Export",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Le Analytical from LeAC"
    ''' <summary>
    ''' Builds the same motor geometry the FEMM flow reads and derives LR-N model parameters from
    ''' it. It then rescales the supplied BH result in place so its Le_H equals the model's L_DC_H
    ''' while its Le(x) shape is kept. Missing turns, a null result or a non-positive or non-finite
    ''' L_DC_H leave bhResult unchanged, and exceptions are logged through WriteLeDiag rather than
    ''' raised.
    ''' </summary>
    Private Sub RecomputeLeFromLeAC(designData As DesignTabData, bhResult As MotorCalculatorBH.MotorResultBH)
        If bhResult Is Nothing Then Return
        Try
            ' Read all geometry & circuit params from the same input controls
            ' that the FEMM flow uses, so Le matches the simulated motor.
            Dim VCID_val As Double = GetNumericValue(designData, "VCID")
            ' Outer diameter and turn count are read from output label text; TryParse leaves 0
            ' when the text is missing or not numeric.
            Dim VCOD_val As Double = 0
            If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, VCOD_val)
            End If
            Dim NTurns_val As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, NTurns_val)
            End If
            ' Without a positive turn count the model has nothing to scale, so bhResult is left
            ' exactly as passed in.
            If NTurns_val <= 0 Then Return
            ' Radial wall thickness is half the diameter difference, e.g. VCID 50 and VCOD 51.2
            ' give 0.6. If the outer diameter is not larger or the inner is not positive, 0.3 is
            ' used.
            Dim VCThick_val As Double = If(VCOD_val > VCID_val AndAlso VCID_val > 0, (VCOD_val - VCID_val) / 2, 0.3)

            ' Le-specific topology: anything other than TPole maps to Standard.
            Dim leTopoKey As String = "Standard"
            ' Case-insensitive match: only a "TPole" selection picks the T-pole model, and every
            ' other value falls back to Standard.
            If String.Equals(GetComboValue(designData, "MotorGeometry"), "TPole", StringComparison.OrdinalIgnoreCase) Then
                leTopoKey = "TPole"
            End If
            Dim leTPSD_val As Double = GetNumericValue(designData, "TPSD")

            Dim leGeom As New LeGeometry With {
                .PPOD = GetNumericValue(designData, "PPOD"),
                .FPID = GetNumericValue(designData, "FPID"),
                .FPTH = GetNumericValue(designData, "FPTH"),
                .PPEX = GetNumericValue(designData, "PPEX"),
                .MGTH = GetNumericValue(designData, "MGTH"),
                .BPTH = GetNumericValue(designData, "BPTH"),
                .VCID = VCID_val,
                .VCThick = VCThick_val,
                .CoilHeight = GetNumericValue(designData, "Winding_Height"),
                .NTurns = CInt(NTurns_val),
                .Topology = leTopoKey,
                .TPSD = leTPSD_val
            }

            ' The topology key and TPSD are read again for the LeAC call; they come from the same
            ' controls, so they match the values placed in leGeom.
            Dim leMGOD As Double = GetNumericValue(designData, "MGOD")
            Dim leAcTopoKey As String = "Standard"
            If String.Equals(GetComboValue(designData, "MotorGeometry"), "TPole", StringComparison.OrdinalIgnoreCase) Then
                leAcTopoKey = "TPole"
            End If
            Dim leAcTPSD As Double = GetNumericValue(designData, "TPSD")
            ' Called with the same fixed arguments as RunAnalyticalLeFreq, so both paths derive
            ' identical model parameters from the same inputs.
            Dim leAcParams As LeAcModelParams = MotorCalculations_LeAC.ComputeLrNFromGeometry(
                leGeom, leMGOD, 0.0, 0.0, 3, leAcTopoKey, leAcTPSD)

            ' Diagnostic for NaN/∞
            If leAcParams IsNot Nothing Then
                ' A NaN or infinite L_DC_H is logged with the geometry inputs that produced it,
                ' and the method returns before bhResult is changed.
                If Double.IsNaN(leAcParams.L_DC_H) OrElse Double.IsInfinity(leAcParams.L_DC_H) Then
                    WriteLeDiag("RecomputeLeFromLeAC NON-FINITE L_DC_H=" & leAcParams.L_DC_H.ToString() & vbCrLf &
                        "  FPTH=" & leGeom.FPTH & "  MGTH=" & leGeom.MGTH & "  PPEX=" & leGeom.PPEX &
                        "  BPTH=" & leGeom.BPTH & "  WH=" & leGeom.CoilHeight &
                        "  TPSD=" & leAcTPSD & "  topo=" & leAcTopoKey & "  MGOD=" & leMGOD)
                    Return
                End If
            End If
            ' Also covers a null result and a zero or negative L_DC_H, both of which would give a
            ' meaningless scale.
            If leAcParams Is Nothing OrElse leAcParams.L_DC_H <= 0 Then Return

            ' Replace MotorCalculatorBH FEMM-based Le(x) with analytical LeAC results.
            ' Scale each Le(x) value by the ratio of LeAC L_DC_H to the BH Le,
            ' then set BH Le_H to the LeAC L_DC_H. This gives a physics-based
            ' absolute inductance while preserving the spatial variation (x dependence).
            If bhResult.LeX_Array IsNot Nothing AndAlso bhResult.LeX_Array.Length > 0 AndAlso
               bhResult.Le_H > 0 Then
                ' Every position is multiplied by one ratio, e.g. BH Le 0.5 mH and L_DC 0.6 mH
                ' give 1.2, so 0.45 mH becomes 0.54 mH; ratios between positions are unchanged.
                Dim scale As Double = leAcParams.L_DC_H / bhResult.Le_H
                For ii As Integer = 0 To bhResult.LeX_Array.Length - 1
                    bhResult.LeX_Array(ii) = bhResult.LeX_Array(ii) * scale
                Next
            End If
            ' Le_H is replaced even when the array was absent or the old Le_H was zero and no
            ' scaling ran.
            bhResult.Le_H = leAcParams.L_DC_H
        Catch ex As Exception
            ' The full exception text, with stack trace, goes to the diagnostic log and is not
            ' rethrown, so callers continue with whatever bhResult holds.
            WriteLeDiag("RecomputeLeFromLeAC EXCEPTION" & vbCrLf & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped entry, followed by a blank line, to a fixed diagnostic file and
    ''' creates its folder when needed. Every IO error is swallowed, so logging can never interrupt
    ''' a calculation.
    ''' </summary>
    Private Sub WriteLeDiag(text As String)
        Try
            Dim diagDir As String = "C:\Projects\FenneLioSolution\Diagnostic Files"
            If Not Directory.Exists(diagDir) Then Directory.CreateDirectory(diagDir)
            File.AppendAllText(System.IO.Path.Combine(diagDir, "LeAnalyticalDiag.txt"), "[" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & text & vbCrLf & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Analytical replacement for the old FEMM frequency Le(f) sweep.
    ''' Computes L_e(f) from the shorted-secondary R-Ls / R-L model at x = 0,
    ''' using the current geometry inputs. Plots the curve, displays a summary
    ''' dialog and writes the full curve to a CSV file in the temp folder.
    ''' </summary>
    Private Sub RunAnalyticalLeFreq(designData As DesignTabData)
        Try
            ' The same 25 log-spaced frequencies from 10 Hz to 10 kHz are used for every run,
            ' which the summary text relies on for row-by-row comparison.
            Dim freqs As List(Of Double) = MotorCalculations_LeAC.LogSpacedFrequencies(10, 10000, 25)

            Dim winH_val As Double = GetNumericValue(designData, "Winding_Height")
            Dim VCID_val As Double = GetNumericValue(designData, "VCID")
            ' Thickness comes from GetLeSweepVCThick here, not from the VCOD/VCID difference used
            ' in RecomputeLeFromLeAC.
            Dim VCThick_val As Double = GetLeSweepVCThick(designData)
            ' A missing or unparsable turn count stays 0; unlike RecomputeLeFromLeAC there is no
            ' early return for it here.
            Dim NTurns_val As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, NTurns_val)
            End If
            Dim leTopoKey As String = "Standard"
            If String.Equals(GetComboValue(designData, "MotorGeometry"), "TPole", StringComparison.OrdinalIgnoreCase) Then
                leTopoKey = "TPole"
            End If
            Dim leTPSD_val As Double = GetNumericValue(designData, "TPSD")

            Dim leGeom As New LeGeometry With {
                .PPOD = GetNumericValue(designData, "PPOD"),
                .FPID = GetNumericValue(designData, "FPID"),
                .FPTH = GetNumericValue(designData, "FPTH"),
                .PPEX = GetNumericValue(designData, "PPEX"),
                .MGTH = GetNumericValue(designData, "MGTH"),
                .BPTH = GetNumericValue(designData, "BPTH"),
                .VCID = VCID_val,
                .VCThick = VCThick_val,
                .CoilHeight = winH_val,
                .NTurns = CInt(NTurns_val),
                .Topology = leTopoKey,
                .TPSD = leTPSD_val
            }

            Dim leMGOD As Double = GetNumericValue(designData, "MGOD")
            Dim leAcTopoKey As String = "Standard"
            If String.Equals(GetComboValue(designData, "MotorGeometry"), "TPole", StringComparison.OrdinalIgnoreCase) Then
                leAcTopoKey = "TPole"
            End If
            Dim leAcTPSD As Double = GetNumericValue(designData, "TPSD")
            Dim leAcParams As LeAcModelParams = MotorCalculations_LeAC.ComputeLrNFromGeometry(
                leGeom, leMGOD, 0.0, 0.0, 3, leAcTopoKey, leAcTPSD)

            ' The curve is stored on designData before drawing, because DrawLeFreqPlot receives
            ' only designData.
            Dim curve As List(Of LeAcPoint) = MotorCalculations_LeAC.ComputeLeAcCurve(leAcParams, freqs)
            designData.LastAnalyticalFreqSweep = curve
            DrawLeFreqPlot(designData)

            ' Dump CSV for archival / comparison with FEMM freq sweep if needed.
            Dim csvOut As String = ""
            ' The CSV write has its own Try so a file failure still lets the plot and summary
            ' dialog appear; csvOut then holds a failure note instead of a path.
            Try
                ' CreateDirectory does nothing when the folder already exists, so repeated runs
                ' reuse it.
                Dim csvDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SpeaDFEMM")
                System.IO.Directory.CreateDirectory(csvDir)
                Dim ts As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                Dim csvPath As String = System.IO.Path.Combine(csvDir, $"LeFreqSweep_Analytical_{ts}.csv")
                Dim sb As New StringBuilder
                ' Model parameters go in lines starting with "#" above the column header, keeping
                ' the numeric table below them contiguous.
                sb.AppendLine("# Analytical LR-N shorted-secondary model")
                sb.AppendLine($"# R_e_ohm = {leAcParams.R_e_ohm:F6}")
                sb.AppendLine($"# L_e_H   = {leAcParams.L_e_H:F8}  ({leAcParams.L_e_H * 1000:F4} mH HF asymptote)")
                For bi As Integer = 0 To leAcParams.Branches.Count - 1
                    Dim br = leAcParams.Branches(bi)
                    ' Corner frequency of each R-L branch is R/(2πL), e.g. R 2 Ω with L 1 mH gives
                    ' about 318.3 Hz.
                    Dim fcorner = br.R_ohm / (2 * Math.PI * br.L_H)
                    sb.AppendLine($"# branch[{bi}] {br.Name}: R={br.R_ohm:F4} Ω, L={br.L_H * 1000:F4} mH, f_corner={fcorner:F1} Hz")
                Next
                sb.AppendLine("f_Hz,L_eff_mH,R_L_ohm")
                For Each pt As LeAcPoint In curve
                    ' Effective inductance is written in mH, while frequency and resistance keep
                    ' their own units.
                    sb.AppendLine(FormattableString.Invariant($"{pt.Frequency_Hz:F3},{pt.L_eff_H * 1000:F6},{pt.R_L_ohm:F6}"))
                Next
                System.IO.File.WriteAllText(csvPath, sb.ToString())
                csvOut = csvPath
            Catch
                csvOut = "(CSV write failed)"
            End Try

            ' Print summary dialog — key low/mid/high-freq values + CSV path.
            Dim summary As New StringBuilder
            summary.AppendLine("Analytical Le(f) at x = 0 - LR-N shorted-secondary model")
            summary.AppendLine($"L_e (HF asymptote) = {leAcParams.L_e_H * 1000:F4} mH")
            ' Branch numbering here starts at 1, whereas the CSV header labels branches from 0.
            For bi As Integer = 0 To leAcParams.Branches.Count - 1
                Dim br = leAcParams.Branches(bi)
                Dim fcorner = br.R_ohm / (2 * Math.PI * br.L_H)
                summary.AppendLine($"  branch {bi + 1} ({br.Name}): R={br.R_ohm:F3} Ω, L={br.L_H * 1000:F4} mH, f_corner={fcorner:F1} Hz")
            Next
            summary.AppendLine()
            summary.AppendLine("Key data points:")
            For Each targetF As Double In {10.0, 100.0, 1000.0, 10000.0}
                ' Picks the computed point closest to each target frequency by absolute
                ' difference, so the listed frequency may differ from the round target.
                Dim pt As LeAcPoint = curve.OrderBy(Function(p) Math.Abs(p.Frequency_Hz - targetF)).First()
                ' The width specifiers right-align the numbers so the dialog shows them as
                ' columns.
                summary.AppendLine($"  {pt.Frequency_Hz,8:F1} Hz   L_eff = {pt.L_eff_H * 1000,7:F4} mH   R_L = {pt.R_L_ohm,7:F4} Ω")
            Next
            summary.AppendLine()
            summary.AppendLine($"CSV: {csvOut}")
            summary.AppendLine()
            summary.AppendLine("Same 25 log-spaced frequencies as the Freq Sweep x=0 button — both CSVs align row-by-row for Excel comparison.")
            MessageBox.Show(summary.ToString(), "Analytical Le(f)", MessageBoxButton.OK, MessageBoxImage.Information)

            ' The status label reports the point count and the folder that holds the CSV.
            designData.LeSweepStatusLabel.Text = $"Analytical Le(f): {curve.Count} points. CSV in %TEMP%\SpeaDFEMM"
        Catch ex As Exception
            ' Any failure, including in the model calls or plotting, is shown both in the status
            ' label and in an error dialog.
            designData.LeSweepStatusLabel.Text = $"Analytical Le(f) error: {ex.Message}"
            MessageBox.Show($"Analytical Le(f) failed: {ex.Message}", "Analytical Le(f)", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
