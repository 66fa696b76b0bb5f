Imports System.Globalization
Imports LicenceClient
Imports System.Net.Http
Imports System.Text.Json
Imports System.IO
Imports FenneLio.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Text
Imports System.Threading
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models

Partial Public Class MainWindow

    ''' <summary>
    ''' Separate quick-look test at x=0 (gap centre).
    ''' Single FEMM solve in AC mode at the user-specified test frequency.
    ''' Result is shown in a MessageBox AND written to the Le sweep status
    ''' label. Does NOT touch any plots or CSV outputs — purely a sanity-
    ''' check test for comparing against an external LCR meter.
    ''' </summary>
    Private Async Function RunLeAcAtX0TestAsync(designData As DesignTabData) As Task
        ' Declared outside the Try so the timing variable exists for the whole method, though it
        ' is set only just before the worker solve.
        Dim tStart As DateTime

        ' Panel reading, design building and the solve all sit in one Try, so any exception
        ' becomes an error label plus an error MessageBox and does not escape the async UI
        ' handler.
        Try
            ' Set before any work so the user sees progress; every exit path below overwrites this
            ' text.
            designData.LeSweepStatusLabel.Text = "AC test at x=0 — solving…"

            ' ── 1. Build the Le test setup from the design panel ─────────
            Dim geomName As String = GetComboValue(designData, "MotorGeometry")
            ' An empty combo value counts as the standard geometry; only the exact string "TPole"
            ' brings the TPSD dimension into the design, otherwise TPSD is 0.
            If String.IsNullOrEmpty(geomName) Then geomName = "Standard"
            Dim isTPole As Boolean = (geomName = "TPole")

            ' VCOD starts as VCID plus twice the sweep wall thickness, e.g. VCID 25.0 and
            ' thickness 0.2 give 25.4; the coil OD read below may replace it.
            Dim leDesign As New SpeakerDesign With {
                .FrontplateOD = GetNumericValue(designData, "FPOD"),
                .FrontplateID = GetNumericValue(designData, "FPID"),
                .FrontplateThickness = GetNumericValue(designData, "FPTH"),
                .MagnetOD = GetNumericValue(designData, "MGOD"),
                .MagnetID = GetNumericValue(designData, "MGID"),
                .MagnetHeight = GetNumericValue(designData, "MGTH"),
                .BackplateOD = GetNumericValue(designData, "BPOD"),
                .BackplateThickness = GetNumericValue(designData, "BPTH"),
                .PoleOD = GetNumericValue(designData, "PPOD"),
                .PoleExtension = GetNumericValue(designData, "PPEX"),
                .VentHoleID = GetNumericValue(designData, "VHID"),
                .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
                .BackplateBumpDepth = GetNumericValue(designData, "BPBD"),
                .TPSD = If(isTPole, GetNumericValue(designData, "TPSD"), 0.0),
                .WindingHeight = GetNumericValue(designData, "Winding_Height"),
                .VCID = GetNumericValue(designData, "VCID"),
                .VCOD = GetNumericValue(designData, "VCID") + 2.0 * GetLeSweepVCThick(designData)
            }

            ' Runs on the fully initialised design, before the coil OD and turns overrides that
            ' follow.
            PopulateShortingFromPanel(leDesign, designData)

            Dim initialCoilOD As Double = 0
            ' ContainsKey plus the null check cover a missing key and an unset label; either case
            ' leaves the value at 0.
            If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                ' Parsed with the current culture; a failed parse leaves initialCoilOD at 0, and
                ' the check below then skips the override.
                Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, initialCoilOD)
            End If
            ' The computed coil OD is used only when it exceeds VCID, so a zero or smaller value
            ' keeps the thickness-based VCOD.
            If initialCoilOD > leDesign.VCID Then
                leDesign.VCOD = initialCoilOD
            End If
            Dim initialCoilTurns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, initialCoilTurns)
            End If
            ' CInt rounds to the nearest integer with ties to even, e.g. 87.5 turns becomes 88; a
            ' missing or unparseable label gives 0 turns.
            leDesign.Turns = CInt(initialCoilTurns)

            ' Null-conditional access means a missing combo or an empty selection falls back to
            ' the named default grade.
            Dim steelName As String = If(designData.LeSweepSteelCombo?.SelectedItem?.ToString(), "1006 Steel")
            Dim magnetName As String = If(designData.LeSweepMagnetCombo?.SelectedItem?.ToString(), "C1")
            Dim temperatureC As Double = 20.0

            ' Optional UI temperature override (Femm Temperature field).
            Dim tempBox As TextBox = TryCast(designData.Controls.GetValueOrDefault("FemmTemperature"), TextBox)
            ' Invariant culture is used, so a decimal point is expected whatever the user's
            ' locale.
            If tempBox IsNot Nothing Then
                If Not Double.TryParse(tempBox.Text, System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, temperatureC) Then temperatureC = 20.0
            End If

            ' ── 2. AC-mode test parameters from the UI ──────────────────
            Dim testFreq As Double = 100.0
            ' If the box is absent, 100 Hz is used. A failed parse writes 0 into testFreq, and the
            ' next check turns that back into 100 Hz, as it does for negative entries.
            If designData.LeSweepFreqBox IsNot Nothing Then
                Double.TryParse(designData.LeSweepFreqBox.Text,
                        System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, testFreq)
                If testFreq <= 0 Then testFreq = 100.0
            End If
            Dim testCurrent As Double = 1.0
            ' Follows the same rule as the frequency: a missing box, unparseable text, zero or a
            ' negative value all give 1.0 A.
            If designData.LeSweepTestCurrBox IsNot Nothing Then
                Double.TryParse(designData.LeSweepTestCurrBox.Text,
                        System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, testCurrent)
                If testCurrent <= 0 Then testCurrent = 1.0
            End If

            ' ── 3. Run the test on a worker thread ───────────────────────
            tStart = DateTime.Now
            ' The solve runs on a thread-pool thread so the window stays responsive. After the
            ' Await, execution resumes on the UI context, which the label and MessageBox updates
            ' below rely on.
            Dim result As FemmInterface.LeAcResult = Await Task.Run(
                Function() FemmInterface.SolveLeAcAtXZero(New LeSweepSetup With {
                    .Design = leDesign,
                    .SteelGrade = steelName,
                    .MagnetGrade = magnetName,
                    .TemperatureC = temperatureC
                }, testFreq, testCurrent))
            ' The elapsed time covers only the worker solve, not the panel reading above it.
            Dim elapsed As TimeSpan = DateTime.Now - tStart
            Dim elapsedSec As Double = elapsed.TotalSeconds

            ' ── 4. Show a MessageBox with the result ─────────────────────
            Dim msg As New System.Text.StringBuilder
            msg.AppendLine("AC-mode Le test at x = 0 (gap centre)")
            msg.AppendLine(String.Format("Frequency: {0:F1} Hz", testFreq))
            msg.AppendLine(String.Format("Test current: {0:F3} A", testCurrent))
            msg.AppendLine(String.Format("Elapsed: {0:F1} sec", elapsedSec))
            msg.AppendLine()
            ' Raw flux-linkage and current components are listed only on success; the status line
            ' is appended in both cases.
            If result.Success Then
                ' Le_H is in henries, and multiplying by 1000 gives mH, e.g. 0.0012345 H shows as
                ' 1.2345 mH.
                msg.AppendLine(String.Format("Le = {0:F4} mH", result.Le_H * 1000))
                msg.AppendLine()
                msg.AppendLine("Raw FEMM output:")
                msg.AppendLine(String.Format("  Re(λ) = {0:E6} Wb", result.Re_Lambda))
                msg.AppendLine(String.Format("  Im(λ) = {0:E6} Wb", result.Im_Lambda))
                msg.AppendLine(String.Format("  Re(I) = {0:E6} A", result.Re_Current))
                msg.AppendLine(String.Format("  Im(I) = {0:E6} A", result.Im_Current))
            Else
                msg.AppendLine("FEMM did not return a usable result.")
            End If
            msg.AppendLine()
            msg.AppendLine(String.Format("Status: {0}", result.DiagnosticStatus))

            ' The icon tells a successful solve from a failed one; thrown exceptions get the Error
            ' icon in the Catch instead.
            MessageBox.Show(msg.ToString(),
                    "AC Test at x=0",
                    MessageBoxButton.OK,
                    If(result.Success, MessageBoxImage.Information, MessageBoxImage.Warning))

            ' The label holds a shorter summary than the MessageBox: mH to three decimals and
            ' whole seconds.
            designData.LeSweepStatusLabel.Text =
                If(result.Success,
                    String.Format("AC Test x=0: Le = {0:F3} mH ({1:F0} sec)", result.Le_H * 1000, elapsedSec),
                    String.Format("AC Test x=0 failed: {0}", result.DiagnosticStatus))

        Catch ex As Exception
            ' Only ex.Message reaches the user; the exception type and stack trace are not shown.
            designData.LeSweepStatusLabel.Text = String.Format("AC Test x=0 error: {0}", ex.Message)
            MessageBox.Show(String.Format("AC test failed: {0}", ex.Message),
                    "AC Test at x=0",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
        End Try
    End Function

    ''' <summary>
    ''' Quick-look frequency sweep at x=0 (gap centre).
    ''' Solves at log-spaced frequencies. Plot is drawn to a secondary Le
    ''' sweep plot area; full results also written to a CSV file in %TEMP%.
    ''' </summary>
    Private Async Function RunLeFreqSweepAsync(designData As DesignTabData) As Task
        Dim tStart As DateTime

        ' As in the single-point test, one Try covers everything, but the CSV write has its own
        ' inner Try further down.
        Try
            designData.LeSweepStatusLabel.Text = "Freq sweep at x=0 — solving…"

            ' ── 1. Build the Le setup (same as AC test) ─────────────────
            Dim geomName As String = GetComboValue(designData, "MotorGeometry")
            ' Uses the same geometry rule as the single-point test, so TPSD is non-zero only for
            ' "TPole".
            If String.IsNullOrEmpty(geomName) Then geomName = "Standard"
            Dim isTPole As Boolean = (geomName = "TPole")

            ' This design build matches the single-point test line for line; a change to one
            ' should be copied to the other so both checks describe the same motor.
            Dim leDesign As New SpeakerDesign With {
                .FrontplateOD = GetNumericValue(designData, "FPOD"),
                .FrontplateID = GetNumericValue(designData, "FPID"),
                .FrontplateThickness = GetNumericValue(designData, "FPTH"),
                .MagnetOD = GetNumericValue(designData, "MGOD"),
                .MagnetID = GetNumericValue(designData, "MGID"),
                .MagnetHeight = GetNumericValue(designData, "MGTH"),
                .BackplateOD = GetNumericValue(designData, "BPOD"),
                .BackplateThickness = GetNumericValue(designData, "BPTH"),
                .PoleOD = GetNumericValue(designData, "PPOD"),
                .PoleExtension = GetNumericValue(designData, "PPEX"),
                .VentHoleID = GetNumericValue(designData, "VHID"),
                .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
                .BackplateBumpDepth = GetNumericValue(designData, "BPBD"),
                .TPSD = If(isTPole, GetNumericValue(designData, "TPSD"), 0.0),
                .WindingHeight = GetNumericValue(designData, "Winding_Height"),
                .VCID = GetNumericValue(designData, "VCID"),
                .VCOD = GetNumericValue(designData, "VCID") + 2.0 * GetLeSweepVCThick(designData)
            }

            ' Runs after the initializer and before the coil OD and turns overrides, in the same
            ' order as the single-point test.
            PopulateShortingFromPanel(leDesign, designData)

            Dim initialCoilOD As Double = 0
            If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, initialCoilOD)
            End If
            ' The computed coil OD replaces the thickness-based VCOD only when it is larger than
            ' VCID.
            If initialCoilOD > leDesign.VCID Then
                leDesign.VCOD = initialCoilOD
            End If

            Dim initialCoilTurns As Double = 0
            If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
                Double.TryParse(designData.OutputLabels("CoilTurns").Text, initialCoilTurns)
            End If
            ' A missing or unparseable turns label gives 0 turns, and fractional values are
            ' rounded by CInt.
            leDesign.Turns = CInt(initialCoilTurns)

            Dim steelName As String = If(designData.LeSweepSteelCombo?.SelectedItem?.ToString(), "1006 Steel")
            Dim magnetName As String = If(designData.LeSweepMagnetCombo?.SelectedItem?.ToString(), "C1")
            Dim temperatureC As Double = 20.0

            ' Applies the same invariant-culture temperature override as the single-point test,
            ' starting from 20 °C.
            Dim tempBox As TextBox = TryCast(designData.Controls.GetValueOrDefault("FemmTemperature"), TextBox)
            If tempBox IsNot Nothing Then
                If Not Double.TryParse(tempBox.Text, System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, temperatureC) Then temperatureC = 20.0
            End If

            ' Only the test current is read here; the frequency box is ignored because the sweep
            ' uses its own fixed list.
            Dim testCurrent As Double = 1.0
            If designData.LeSweepTestCurrBox IsNot Nothing Then
                Double.TryParse(designData.LeSweepTestCurrBox.Text,
                        System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, testCurrent)
                If testCurrent <= 0 Then testCurrent = 1.0
            End If

            ' ── 2. Frequency list (fixed 25 log-spaced 10 Hz – 10 kHz) ───
            Dim freqList As New List(Of Double)
            ' Changing nPts, fMin or fMax alters the sweep; the MessageBox range line reads its
            ' values back from freqList, so it follows automatically.
            Dim nPts As Integer = 25
            Dim fMin As Double = 10.0
            Dim fMax As Double = 10000.0
            For k As Integer = 0 To nPts - 1
                ' frac runs from 0 to 1 in nPts − 1 equal steps, so k = 0 gives exactly fMin and k
                ' = 24 gives fMax.
                Dim frac As Double = CDbl(k) / CDbl(nPts - 1)
                ' The points are spaced geometrically: each step multiplies by 1000^(1/24), about
                ' 1.334, giving 8 points per decade. For example, k = 1 is about 13.3 Hz, k = 8 is
                ' 10·1000^(1/3) = 100 Hz and k = 16 is 1 kHz.
                freqList.Add(fMin * (fMax / fMin) ^ frac)
            Next

            ' ── 3. Run the frequency sweep on a worker thread ────────────
            tStart = DateTime.Now
            ' The frequency list and setup are captured by the lambda and handed to the worker
            ' thread; results come back on the UI context after the Await.
            Dim result As FemmInterface.LeFreqSweepResult = Await Task.Run(
                Function() FemmInterface.SolveLeFrequencySweepAtXZero(New LeSweepSetup With {
                    .Design = leDesign,
                    .SteelGrade = steelName,
                    .MagnetGrade = magnetName,
                    .TemperatureC = temperatureC
                }, freqList, testCurrent))
            Dim elapsed As TimeSpan = DateTime.Now - tStart
            Dim elapsedSec As Double = elapsed.TotalSeconds

            ' ── 4. Draw the plot and write the CSV ───────────────────────
            If result.Success AndAlso result.Points IsNot Nothing Then
                ' The points are stored on designData before drawing because DrawLeFreqPlot is
                ' given only designData. A failed sweep leaves the previously stored points and
                ' the plot as they were.
                designData.LastFemmFreqSweep = result.Points
                DrawLeFreqPlot(designData)
            End If

            ' Write CSV to %TEMP%\SpeaDFEMM\LeFreqSweep_<timestamp>.csv
            Dim csvPath As String = ""
            ' The CSV step has its own Try so a file error does not stop the MessageBox. Any
            ' exception here, including iterating Points when it is Nothing after a failed sweep,
            ' only replaces the path text with a marker.
            Try
                Dim tmpDir As String = Path.Combine(Path.GetTempPath(), "SpeaDFEMM")
                ' CreateDirectory does nothing if the folder already exists, so repeated sweeps
                ' reuse it.
                Directory.CreateDirectory(tmpDir)
                ' The timestamp has one-second resolution, so two sweeps finishing in the same
                ' second get the same name, and WriteAllText overwrites the earlier file.
                Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                Dim csvFile As String = Path.Combine(tmpDir, String.Format("LeFreqSweep_{0}.csv", stamp))
                Dim csv As New System.Text.StringBuilder
                ' The nine header columns must stay in the same order as the nine format arguments
                ' below.
                csv.AppendLine("f_Hz,L_eff_mH,R_L_ohm,Re_lambda_Wb,Im_lambda_Wb,Re_I_A,Im_I_A,Re_V_V,Im_V_V")
                For Each pt In result.Points
                    ' Only L_eff is converted from H to mH, to match its header; the other columns
                    ' stay in the units they are returned in.
                    csv.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:F3},{1:F6},{2:F6},{3:E6},{4:E6},{5:E6},{6:E6},{7:E6},{8:E6}",
                        pt.Frequency_Hz, pt.L_eff_H * 1000.0, pt.R_L_ohm,
                        pt.Re_Lambda, pt.Im_Lambda, pt.Re_Current, pt.Im_Current,
                        pt.Re_Voltage, pt.Im_Voltage))
                Next
                File.WriteAllText(csvFile, csv.ToString())
                ' csvPath is set only after the file is written, so on failure it holds the marker
                ' text instead.
                csvPath = csvFile
            Catch
                csvPath = "(CSV write failed)"
            End Try

            ' ── 5. Show a MessageBox with the result ─────────────────────
            Dim msg As New System.Text.StringBuilder
            msg.AppendLine("Frequency sweep at x = 0 (gap centre)")
            ' The range is read from the first and last list entries and prints here as "10 Hz to
            ' 10000 Hz, 25 log-spaced points".
            msg.AppendLine(String.Format("Range: {0:F0} Hz to {1:F0} Hz, {2} log-spaced points",
                freqList(0), freqList(freqList.Count - 1), freqList.Count))
            msg.AppendLine(String.Format("Test current: {0:F3} A", testCurrent))
            msg.AppendLine(String.Format("Elapsed: {0:F1} sec", elapsedSec))
            msg.AppendLine()

            ' Show a few key data points
            If result.Success AndAlso result.Points.Count > 0 Then
                msg.AppendLine("Key data points:")
                ' Show 10 Hz, 100 Hz, 1 kHz, 10 kHz
                Dim keyFreqs() As Double = {10.0, 100.0, 1000.0, 10000.0}
                For Each kf In keyFreqs
                    ' Each key frequency takes the sweep point with the smallest absolute
                    ' frequency difference. With the default grid, the four targets fall on k = 0,
                    ' 8, 16 and 24, up to floating-point rounding, so each line reports an actual
                    ' solved point.
                    Dim nearest = result.Points.OrderBy(Function(p) Math.Abs(p.Frequency_Hz - kf)).First()
                    msg.AppendLine(String.Format("  {0,8:F1} Hz   L_eff = {1,7:F4} mH   R_L = {2,7:F4} Ω",
                        nearest.Frequency_Hz, nearest.L_eff_H * 1000.0, nearest.R_L_ohm))
                Next
                msg.AppendLine()
                ' If the inner CSV Try failed, this shows the failure marker rather than a path.
                msg.AppendLine(String.Format("Full CSV: {0}", csvPath))
            Else
                msg.AppendLine("FEMM did not return a usable result.")
            End If
            msg.AppendLine()
            msg.AppendLine(String.Format("Status: {0}", result.DiagnosticStatus))

            ' As in the single-point test, the icon tells a successful sweep from a failed one.
            MessageBox.Show(msg.ToString(),
                    "Freq Sweep at x=0",
                    MessageBoxButton.OK,
                    If(result.Success, MessageBoxImage.Information, MessageBoxImage.Warning))

            ' The folder name in this text is a literal; the MessageBox above carries the actual
            ' CSV path.
            designData.LeSweepStatusLabel.Text =
                If(result.Success,
                    String.Format("Freq Sweep x=0: {0} points ({1:F0} sec). CSV in %TEMP%\SpeaDFEMM",
                        result.Points.Count, elapsedSec),
                    String.Format("Freq Sweep x=0 failed: {0}", result.DiagnosticStatus))

        Catch ex As Exception
            ' The sweep has no partial-result reporting, so an exception from any step ends with
            ' only this message.
            designData.LeSweepStatusLabel.Text = String.Format("Freq Sweep x=0 error: {0}", ex.Message)
            MessageBox.Show(String.Format("Freq sweep failed: {0}", ex.Message),
                    "Freq Sweep at x=0",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
        End Try
    End Function

End Class
