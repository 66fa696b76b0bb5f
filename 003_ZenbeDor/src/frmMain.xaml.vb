Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports LicenceClient
Imports FenneLio.Data
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models
Imports ZenbeDor.Physics
Imports ZenbeDor.Services

Partial Public Class MainWindow
    Inherits Window

#Region "SweepTab"

#Region "Sweep Run"

    ''' <summary>
    ''' Runs one sweep. It reads the sweep range and the base geometry, builds every case up front
    ''' for the chosen mode, then processes the cases one by one. Each case runs the coil
    ''' calculation, the BH pre-analysis and FEMM, and the results are written into the case, its
    ''' row, the summary and the chart. Returns early, before any sweep UI state changes, when the
    ''' database, the geometry or the materials are missing.
    ''' </summary>
    Private Async Function RunSweepAsync(designData As DesignTabData) As Task
        ' Both checks come before any result panel is created or any button is toggled, so an
        ' early return leaves the tab untouched.
        If _dbContext Is Nothing OrElse _bhRepo Is Nothing Then
            MessageBox.Show("Database not available.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' The mode string selects both the case-building branch and the per-case override branch
        ' below, so a mode added in one Select Case must also be added in the other.
        Dim sweepMode = designData.SweepMode

        ' ── Read sweep range from UI (same pattern as InputBox defaults) ──
        Dim wHMin As Double = 7.0
        Dim wHMax As Double = 50.0
        Dim nCases As Integer = 6

        ' The same two boxes give min and max for every sweep mode, not only WindH. In GapWidth
        ' mode the max is used as the FPID step instead. Unparsable text falls back to 7 and 50.
        If Not Double.TryParse(designData.SweepWindHMinBox?.Text, Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, wHMin) Then wHMin = 7.0
        If Not Double.TryParse(designData.SweepWindHMaxBox?.Text, Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, wHMax) Then wHMax = 50.0
        ' This parse uses the current culture, unlike the Double parses above, which use the
        ' invariant culture.
        If Not Integer.TryParse(designData.SweepCasesBox?.Text, nCases) Then nCases = 6
        ' Keeps the case count within 2..20, so 1 becomes 2 and 50 becomes 20. The division by
        ' nCases - 1 below therefore never hits zero here, although GapWidth can clamp the count
        ' again later.
        nCases = Math.Max(2, Math.Min(20, nCases))

        ' Get current geometry
        Dim fpod = GetNumericValue(designData, "FPOD")
        Dim fpid = GetNumericValue(designData, "FPID")
        Dim fpth = GetNumericValue(designData, "FPTH")
        Dim mgod = GetNumericValue(designData, "MGOD")
        Dim mgid = GetNumericValue(designData, "MGID")
        Dim mgth = GetNumericValue(designData, "MGTH")
        Dim bpod = GetNumericValue(designData, "BPOD")
        Dim bpth = GetNumericValue(designData, "BPTH")
        Dim ppod = GetNumericValue(designData, "PPOD")
        Dim ppex = GetNumericValue(designData, "PPEX")
        Dim vhid = GetNumericValue(designData, "VHID")
        Dim vcid = GetNumericValue(designData, "VCID")
        Dim tpsd = GetNumericValue(designData, "TPSD")

        ' isTPole comes from the MotorGeometry combo and drives the BH and FEMM geometry. The
        ' topology recorded on the result comes separately from the toggle button below.
        Dim motorGeo = GetComboValue(designData, "MotorGeometry")
        Dim isTPole = (motorGeo = "TPole")

        Dim magTypeName = GetComboValue(designData, "MagnetType")
        Dim steelName = GetComboValue(designData, "MetalMaterial")

        ' The default of 20 is used when the FemmTemperature box is absent or its text does not parse.
        Dim femmTemp = 20.0
        Dim tempBox = TryCast(designData.Controls.GetValueOrDefault("FemmTemperature"), TextBox)
        If tempBox IsNot Nothing AndAlso Not Double.TryParse(tempBox.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, femmTemp) Then femmTemp = 20.0

        ' Only front plate thickness, pole diameter and front plate ID are validated. These three
        ' appear as divisors or limits in the case arithmetic below.
        If fpth <= 0 OrElse ppod <= 0 OrElse fpid <= 0 Then
            MessageBox.Show("Motor geometry incomplete. Fill all fields before running sweep.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If String.IsNullOrEmpty(magTypeName) OrElse String.IsNullOrEmpty(steelName) Then
            MessageBox.Show("Please select magnet and steel materials.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' ── Determine topology from design tab toggle buttons ──
        Dim topo As String = "Standard"
        ' The TPole toggle counts as selected when its background is a solid brush of exactly the
        ' SweepAmber colour. Any other brush, or a missing button, leaves the topology as
        ' "Standard".
        Dim tpBtn = TryCast(designData.Controls.GetValueOrDefault("SweepTopoTPole"), Button)
        If tpBtn IsNot Nothing Then
            Dim bg = TryCast(tpBtn.Background, SolidColorBrush)?.Color
            If bg.HasValue AndAlso bg = SweepAmber Then topo = "TPole"
        End If

        ' FPTH and MGTH are stored here from the base snapshot, even in modes that sweep those
        ' dimensions.
        Dim result As New SweepResultSet()
        result.Topology = topo
        result.SweepMode = sweepMode
        result.CaseCount = nCases
        result.PPEX = ppex
        result.FPTH = fpth
        result.MGTH = mgth
        ' GapWidth mode later replaces these two with the FPID range that is actually run.
        result.WindHMin = wHMin       ' store original requested min
        result.WindHMax = wHMax       ' store original requested max

        ' ── Pre-compute CasedWindH sweep range ──
        Dim oh As Double = (GetNumericValue(designData, "Winding_Height") - fpth) / 2.0
        ' oh is the per-side coil overhang beyond the front plate. For example, WindH 10 and FPTH
        ' 6 give oh = 2. A winding shorter than the plate gives 0. Only FPTH mode uses it.
        If oh < 0 Then oh = 0

        ' Pre-compute WindH per case based on sweep mode (CasedWindH for air-gap modes)
        Select Case sweepMode
            ' Every SweepCase reuses WindH and OverhangZ as generic column 1 and column 2 values,
            ' and what they mean depends on the mode. The per-case override block below must read
            ' them with the same meaning.
            Case "WindH"
                result.Col1Header = "WindH" : result.Col2Header = "Z"
                ' The min/max winding heights are converted to overhang ratio Z = (WindH - FPTH) /
                ' (2·FPTH) and interpolated linearly. Since Z is linear in WindH, the cases are
                ' evenly spaced winding heights. With FPTH 6, 7..50 and 6 cases, that gives 7,
                ' 15.6, 24.2, 32.8, 41.4 and 50.
                Dim zMin As Double = (wHMin - fpth) / (2.0 * fpth)
                Dim zMax As Double = (wHMax - fpth) / (2.0 * fpth)
                For i = 0 To nCases - 1
                    Dim z = If(nCases > 1, zMin + (zMax - zMin) * i / (nCases - 1), zMin)
                    ' The winding height is kept at least 1 mm. Z is then recomputed from the
                    ' rounded height, so the Z column matches the stored WindH.
                    Dim wh = Math.Max(1.0, Math.Round(fpth * (1.0 + 2 * z), 2))
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = wh, .OverhangZ = Math.Round((wh - fpth) / (2.0 * fpth), 3)})
                Next
            ' FPTH mode puts the plate thickness in WindH and the resulting winding height in
            ' OverhangZ.
            Case "FPTH"
                result.Col1Header = "FPTH" : result.Col2Header = "WindH"
                If wHMax <= wHMin Then
                    MessageBox.Show("FPTH max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim v = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 3)
                    ' The winding height keeps the original overhang constant. With oh = 2 and
                    ' FPTH 8, WindH becomes 12.
                    Dim wh = Math.Round(v + 2.0 * oh, 2)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = v, .OverhangZ = wh})
                Next
            ' PPEX mode changes only the pole extension, so every case shows the same Z taken from
            ' the current winding height.
            Case "PPEX"
                result.Col1Header = "PPEX" : result.Col2Header = "Z"
                If wHMax <= wHMin Then
                    MessageBox.Show("PPEX max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim p = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 3)
                    Dim wh0 = GetNumericValue(designData, "Winding_Height")
                    Dim z0 = If(fpth > 0, Math.Round((wh0 - fpth) / (2.0 * fpth), 3), 0.0)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = p, .OverhangZ = z0})
                Next
            ' GapWidth mode steps the front plate ID. The gap (FPID - PPOD)/2 goes in WindH and
            ' the FPID value in OverhangZ.
            Case "GapWidth"
                result.Col1Header = "Gap W" : result.Col2Header = "FPID"
                ' FPID increments by the step size, gap = (FPID - PPOD) / 2
                Dim fpidStep As Double = If(wHMax > 0, wHMax, LiCampaignProbeI)
                ' A min that is not above the pole diameter is replaced by PPOD plus two steps.
                ' With PPOD 30 and step 0.5, the start is 31, which gives a first gap of 0.5.
                Dim fpidStart As Double = If(wHMin > ppod, wHMin, ppod + 2 * fpidStep)

                ' Cap cases so last FPID doesn't exceed MagID
                Dim fpidEnd As Double = mgid - 0.5
                ' The sweep stops 0.5 mm inside the magnet ID. With start 31, step 0.5 and MGID
                ' 40, maxCases = floor(8.5/0.5) + 1 = 18, so 6 requested cases stay 6.
                If fpidEnd > fpidStart Then
                    Dim maxCases As Integer = CInt(Math.Floor((fpidEnd - fpidStart) / fpidStep)) + 1
                    If nCases > maxCases Then
                        ' The clamped count is written back to the cases box and reported in the
                        ' status label, so the user sees why fewer cases run.
                        nCases = Math.Max(2, maxCases)
                        If designData.SweepCasesBox IsNot Nothing Then designData.SweepCasesBox.Text = nCases.ToString()
                        designData.SweepStatusLabel.Text = $"Cases clamped to {nCases} — FPID limit at MGID {mgid:F2} mm"
                    End If
                Else
                    MessageBox.Show($"FPID start ({fpidStart:F2} mm) already at or above magnet ID limit ({fpidEnd:F2} mm). Reduce FPID start.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                ' The clamped nCases also sets the progress bar maximum and the loop count later,
                ' because totalCases is taken from it.
                result.CaseCount = nCases  ' update result with clamped count
                ' Store computed actual range so chart X-axis matches actual FPID range
                result.WindHMin = fpidStart
                ' Range for the chart X axis, for example 31 to 33.5 for six cases of 0.5.
                result.WindHMax = fpidStart + (nCases - 1) * fpidStep
                For i = 0 To nCases - 1
                    Dim fpidVal As Double = Math.Round(fpidStart + i * fpidStep, 3)
                    Dim gapVal As Double = Math.Round((fpidVal - ppod) / 2.0, 3)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = gapVal, .OverhangZ = fpidVal})
                Next
            ' VentHole mode puts the vent ID in WindH and the remaining pole wall (PPOD -
            ' VentID)/2 in OverhangZ.
            Case "VentHole"
                result.Col1Header = "VentID" : result.Col2Header = "Wall"
                If wHMax <= wHMin Then
                    MessageBox.Show("VentID max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                ' Clamp to pole diameter to prevent negative wall
                Dim ventMaxDia As Double = ppod
                ' A max at or above the pole diameter is pulled to PPOD - 1. With PPOD 30 the
                ' largest vent is 29 and the thinnest wall is 0.5.
                If wHMax >= ventMaxDia Then wHMax = ventMaxDia - 1.0
                For i = 0 To nCases - 1
                    Dim ventDia = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 2)
                    Dim trueWall = Math.Round((ppod - ventDia) / 2.0, 2)  ' (PPOD - VentID) / 2
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = ventDia, .OverhangZ = trueWall})
                Next
            ' MagOD mode puts MGOD in WindH and a plate OD of MGOD - FPTH in OverhangZ. That plate
            ' OD is applied to both front and back plates below. MGOD 100 with FPTH 6 gives 94.
            Case "MagOD"
                result.Col1Header = "MGOD" : result.Col2Header = "PlateOD"
                If wHMax <= wHMin Then
                    MessageBox.Show("MGOD max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim v = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 1)
                    Dim po = Math.Round(v - fpth, 1)  ' PlateOD = MagOD - FPTH
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = v, .OverhangZ = po})
                Next
            ' PlateOD mode puts the plate OD in WindH and its inset from the base MGOD in
            ' OverhangZ. For example, MGOD 100 and plate OD 96 give an inset of 4.
            Case "PlateOD"
                result.Col1Header = "PlateOD" : result.Col2Header = "Inset"
                If wHMax <= wHMin Then
                    MessageBox.Show("PlateOD max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim pv = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 1)
                    Dim ins = Math.Round(mgod - pv, 1)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = pv, .OverhangZ = ins})
                Next
            ' MGTH mode holds the back plate thickness fixed and shows it in column 2. BPTH mode
            ' below does the mirror image with the magnet thickness.
            Case "MGTH"
                result.Col1Header = "MGTH" : result.Col2Header = "BPTH"
                If wHMax <= wHMin Then
                    MessageBox.Show("MGTH max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim v = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 2)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = v, .OverhangZ = bpth})
                Next
            Case "BPTH"
                result.Col1Header = "BPTH" : result.Col2Header = "MGTH"
                If wHMax <= wHMin Then
                    MessageBox.Show("BPTH max must be greater than min.", "Sweep", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                For i = 0 To nCases - 1
                    Dim v = Math.Round(wHMin + (wHMax - wHMin) * i / Math.Max(nCases - 1, 1), 2)
                    result.Cases.Add(New SweepCase With {.CaseNumber = i + 1, .WindH = v, .OverhangZ = mgth})
                Next
        End Select

        ' The result is registered and its panel is shown before any case runs. Rows and buttons
        ' then fill in as each case finishes. Inserting at index 0 puts the newest sweep on top.
        designData.SweepResults.Add(result)
        Dim resultPanel = CreateSweepResultPanel(designData, result)
        designData.SweepResultsStack.Children.Insert(0, resultPanel)
        ' Run stays disabled for the whole sweep and is re-enabled only in the Finally block.
        designData.SweepRunButton.IsEnabled = False
        designData.SweepCancelButton.IsEnabled = True
        designData.SweepProgressBar.Value = 0
        designData.SweepProgressBar.Maximum = nCases

        ' ── CancellationToken ──
        Dim cts = New System.Threading.CancellationTokenSource()
        ' The token source is stored on designData so code outside this method can request
        ' cancellation. The loop polls the token at the start of each case and again after FEMM.
        designData.SweepCancelSource = cts

        ' ── Save original UI values ──
        Dim whBox = TryCast(designData.Controls.GetValueOrDefault("Winding_Height"), TextBox)
        ' The current texts of every box a mode may override are captured here, so the Finally
        ' block can put them back whether the sweep completes, is cancelled or throws.
        Dim fpidBox = TryCast(designData.Controls.GetValueOrDefault("FPID"), TextBox)
        Dim ppexBox = TryCast(designData.Controls.GetValueOrDefault("PPEX"), TextBox)
        Dim vhidBox = TryCast(designData.Controls.GetValueOrDefault("VHID"), TextBox)
        Dim mgodBox = TryCast(designData.Controls.GetValueOrDefault("MGOD"), TextBox)
        Dim fpodBox = TryCast(designData.Controls.GetValueOrDefault("FPOD"), TextBox)
        Dim bpodBox = TryCast(designData.Controls.GetValueOrDefault("BPOD"), TextBox)
        Dim mgthBox = TryCast(designData.Controls.GetValueOrDefault("MGTH"), TextBox)
        Dim bpthBox = TryCast(designData.Controls.GetValueOrDefault("BPTH"), TextBox)
        Dim origWH = If(whBox IsNot Nothing, whBox.Text, Nothing)
        Dim origFPID = If(fpidBox IsNot Nothing, fpidBox.Text, Nothing)
        Dim origPPEX = If(ppexBox IsNot Nothing, ppexBox.Text, Nothing)
        Dim origVHID = If(vhidBox IsNot Nothing, vhidBox.Text, Nothing)
        Dim origMGOD = If(mgodBox IsNot Nothing, mgodBox.Text, Nothing)
        Dim origFPOD = If(fpodBox IsNot Nothing, fpodBox.Text, Nothing)
        Dim origBPOD = If(bpodBox IsNot Nothing, bpodBox.Text, Nothing)
        Dim origMGTH = If(mgthBox IsNot Nothing, mgthBox.Text, Nothing)
        Dim origBPTH = If(bpthBox IsNot Nothing, bpthBox.Text, Nothing)

        Dim totalCases As Integer = nCases
        Dim sweepFailed As Boolean = False

        Try
            For caseIdx = 0 To totalCases - 1
                ' Cancellation is honoured only between steps. A BH or FEMM run already in
                ' progress finishes first.
                If cts.Token.IsCancellationRequested Then Exit For

                Dim sweepCase = result.Cases(caseIdx)

                ' Status moves from "Running" to "Done", "ot conv" or "Error". A case abandoned by
                ' cancellation after FEMM keeps "Running".
                sweepCase.Status = "Running"
                ' Update status cell
                If sweepCase.RowCells.ContainsKey("Status") Then
                    sweepCase.RowCells("Status").Text = "⏳"
                    sweepCase.RowCells("Status").Foreground = New SolidColorBrush(SweepAmber)
                End If

                ' ── Compute effective geometry for this case ──
                Dim caseFPTH = fpth
                Dim caseFPID = fpid
                Dim casePPEX = ppex
                Dim caseVHID = vhid
                Dim caseMGOD = mgod
                Dim caseFPOD = fpod
                Dim caseBPOD = bpod
                Dim caseMGTH = mgth
                Dim caseBPTH = bpth
                ' Winding height is re-read each case. In WindH and FPTH modes the box was
                ' overwritten by the previous case, but those modes replace caseWindH right away.
                Dim caseWindH = GetNumericValue(designData, "Winding_Height")
                Dim overrideDesc As String = ""  ' single-value label for chart

                ' Each mode overrides the case locals used to build the BH and FEMM inputs, and
                ' also writes the matching text box. CalculateCoil receives only designData, so
                ' the box holds the case value the coil step can see.
                Select Case sweepMode
                    Case "WindH"
                        caseWindH = sweepCase.WindH
                        overrideDesc = $"WindH={sweepCase.WindH:F1} mm"
                        If whBox IsNot Nothing Then whBox.Text = caseWindH.ToString("F2", CultureInfo.InvariantCulture)
                    Case "FPTH"
                        ' FPTH mode stores the plate thickness in WindH and the derived winding
                        ' height in OverhangZ, so both swap back here.
                        caseFPTH = sweepCase.WindH
                        caseWindH = sweepCase.OverhangZ
                        overrideDesc = $"FPTH={caseFPTH:F2} mm  WindH={caseWindH:F2} mm"
                        If whBox IsNot Nothing Then whBox.Text = caseWindH.ToString("F2", CultureInfo.InvariantCulture)
                    Case "PPEX"
                        casePPEX = sweepCase.WindH
                        overrideDesc = $"PPEX={casePPEX:F2} mm"
                        If ppexBox IsNot Nothing Then ppexBox.Text = casePPEX.ToString("F2", CultureInfo.InvariantCulture)
                    Case "GapWidth"
                        ' GapWidth keeps the gap in WindH for display. The geometry uses the FPID
                        ' from OverhangZ.
                        caseFPID = sweepCase.OverhangZ  ' FPID stored in OverhangZ
                        overrideDesc = $"FPID={caseFPID:F2} mm  Gap={sweepCase.WindH:F2} mm"
                        If fpidBox IsNot Nothing Then fpidBox.Text = caseFPID.ToString("F2", CultureInfo.InvariantCulture)
                    Case "VentHole"
                        caseVHID = sweepCase.WindH
                        overrideDesc = $"VentID={caseVHID:F1} mm  Wall={sweepCase.OverhangZ:F1} mm"
                        If vhidBox IsNot Nothing Then vhidBox.Text = caseVHID.ToString("F2", CultureInfo.InvariantCulture)
                    Case "MagOD"
                        ' In MagOD mode both plate ODs follow the magnet OD, through the OverhangZ
                        ' value computed when the cases were built.
                        caseMGOD = sweepCase.WindH
                        caseFPOD = sweepCase.OverhangZ  ' FPOD = MGOD - FPTH (set in sweepCase.OverhangZ)
                        caseBPOD = sweepCase.OverhangZ  ' BPOD = FPOD
                        overrideDesc = $"MGOD={caseMGOD:F1} mm  PlateOD={caseFPOD:F1} mm"
                        If mgodBox IsNot Nothing Then mgodBox.Text = caseMGOD.ToString("F1", CultureInfo.InvariantCulture)
                        If fpodBox IsNot Nothing Then fpodBox.Text = caseFPOD.ToString("F1", CultureInfo.InvariantCulture)
                        If bpodBox IsNot Nothing Then bpodBox.Text = caseBPOD.ToString("F1", CultureInfo.InvariantCulture)
                    Case "PlateOD"
                        caseFPOD = sweepCase.WindH
                        caseBPOD = sweepCase.WindH
                        overrideDesc = $"PlateOD={caseFPOD:F1} mm  Inset={sweepCase.OverhangZ:F1} mm"
                        If fpodBox IsNot Nothing Then fpodBox.Text = caseFPOD.ToString("F1", CultureInfo.InvariantCulture)
                        If bpodBox IsNot Nothing Then bpodBox.Text = caseBPOD.ToString("F1", CultureInfo.InvariantCulture)
                    Case "MGTH"
                        caseMGTH = sweepCase.WindH
                        overrideDesc = $"MGTH={caseMGTH:F2} mm"
                        If mgthBox IsNot Nothing Then mgthBox.Text = caseMGTH.ToString("F2", CultureInfo.InvariantCulture)
                    Case "BPTH"
                        caseBPTH = sweepCase.WindH
                        overrideDesc = $"BPTH={caseBPTH:F2} mm"
                        If bpthBox IsNot Nothing Then bpthBox.Text = caseBPTH.ToString("F2", CultureInfo.InvariantCulture)
                End Select

                ' ── Step 1: Calculate coil with modified geometry ──
                designData.SweepStatusLabel.Text = $"Case {caseIdx + 1}/{totalCases}  {overrideDesc} — coil…"
                ' The coil is calculated after the box override and before BH and FEMM, because
                ' both use the turns and voice coil OD it produces.
                CalculateCoil(designData, True)

                ' Turns and VCOD stay 0 when a label is missing or its text does not parse. In
                ' that case BL becomes 0 and the Turns cell shows "?".
                Dim coilTurns As Double = 0
                Dim coilVCOD As Double = 0
                If designData.OutputLabels.ContainsKey("CoilTurns") Then
                    Double.TryParse(designData.OutputLabels("CoilTurns")?.Text, Globalization.NumberStyles.Float,
                                     Globalization.CultureInfo.InvariantCulture, coilTurns)
                End If
                If designData.OutputLabels.ContainsKey("VoiceCoilOD") Then
                    Double.TryParse(designData.OutputLabels("VoiceCoilOD")?.Text, Globalization.NumberStyles.Float,
                                     Globalization.CultureInfo.InvariantCulture, coilVCOD)
                End If

                sweepCase.Turns = coilTurns
                sweepCase.VCOD = coilVCOD
                If sweepCase.RowCells.ContainsKey("Turns") Then
                    sweepCase.RowCells("Turns").Text = If(coilTurns > 0, coilTurns.ToString("F0"), "?")
                End If

                ' ── Step 2: BH Pre-Analysis — integrates over the WindH air window ──
                designData.SweepStatusLabel.Text = $"Case {caseIdx + 1}/{totalCases}  {overrideDesc} — BH…"

                ' Magnet ID, pole diameter and VCID always come from the base snapshot. Vent
                ' count, vent diameter and bump depth are read live from the design fields.
                Dim bhInput As New MotorCalculatorBH.MotorInputBH With {
                    .Geometry = If(isTPole, MotorCalculatorBH.MotorGeometry.TPole, MotorCalculatorBH.MotorGeometry.Standard),
                    .TPoleShaftID = If(isTPole, tpsd, 0),
                    .FrontplateOD = caseFPOD, .FrontplateID = caseFPID, .FrontplateThickness = caseFPTH,
                    .MagnetOD = caseMGOD, .MagnetID = mgid, .MagnetThickness = caseMGTH,
                    .BackplateOD = caseBPOD, .BackplateThickness = caseBPTH,
                    .PoleDiameter = ppod, .PoleExtension = casePPEX, .VentHoleID = caseVHID,
                    .WindingHeight = caseWindH, .VCID = vcid,
                    .NVentHoles = CInt(GetNumericValue(designData, "PVNUM")),
                    .VentHoleDiam = GetNumericValue(designData, "PVDIA"),
                    .BumpDepth = GetNumericValue(designData, "BPBD"),
                    .MagnetMaterialName = magTypeName,
                    .SteelMaterialName = steelName,
                    .OperatingTemp = femmTemp
                }

                ' Task.Run keeps the BH calculation off the UI thread. The Await resumes on the
                ' WPF dispatcher, so the control updates after it run on the UI thread.
                Dim bhOut = Await Task.Run(Function() MotorCalculatorBH.Calculate(bhInput, _dbContext))

                ' A BH error does not stop the case. The message is kept, and the case is later
                ' marked "ot conv" instead of "Done" if FEMM succeeds.
                Dim bhHadError As Boolean = Not String.IsNullOrEmpty(bhOut.ErrorMessage)
                If bhHadError Then
                    sweepCase.ErrorMsg = bhOut.ErrorMessage
                End If

                Dim vcidM2 As Double = vcid / 1000.0
                sweepCase.BH_IntCoilB = bhOut.IntegratedCoilB
                ' BL is IntegratedCoilB × turns × π × VCID in metres, i.e. times the total wire
                ' length. For example, 1.0 × 100 × π × 0.0254 ≈ 7.98. A zero turn count or zero
                ' VCID gives 0.
                sweepCase.BH_BL = If(coilTurns > 0 AndAlso vcidM2 > 0, bhOut.IntegratedCoilB * coilTurns * Math.PI * vcidM2, 0)
                sweepCase.BH_Bg = bhOut.GapFluxDensity
                sweepCase.BH_FPSat = bhOut.FrontplateSaturation
                sweepCase.BH_BPSat = bhOut.BackplateSaturation
                sweepCase.BH_PoleSat = bhOut.PoleSaturation
                sweepCase.BH_ProfileX = bhOut.BCurveX
                sweepCase.BH_ProfileY = bhOut.BCurveY

                ' ── Step 3: Run FEMM with modified geometry ──
                designData.SweepStatusLabel.Text = $"Case {caseIdx + 1}/{totalCases}  {overrideDesc} — FEMM…"

                ' Build a full SpeakerDesign with modified geometry for this case
                Dim sweepDesign As New SpeakerDesign With {
                    .FrontplateOD = caseFPOD, .FrontplateID = caseFPID, .FrontplateThickness = caseFPTH,
                    .MagnetOD = caseMGOD, .MagnetID = mgid, .MagnetHeight = caseMGTH,
                    .BackplateOD = caseBPOD, .BackplateThickness = caseBPTH,
                    .PoleOD = ppod, .PoleExtension = casePPEX, .VentHoleID = caseVHID,
                    .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
                    .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
                    .BackplateBumpDepth = GetNumericValue(designData, "BPBD"),
                    .TPSD = If(isTPole, tpsd, 0), .WindingHeight = caseWindH,
                    .VCID = vcid, .VCOD = coilVCOD, .Turns = coilTurns
                }

                ' FEMM gets the same case geometry as the BH step, plus the coil VCOD and turns
                ' from step 1.
                Dim dxf = Await Task.Run(Function() FemmInterface.RunSimulation(sweepDesign, steelName, magTypeName, femmTemp, _bhRepo))

                ' If cancellation arrives while FEMM runs, the loop exits before storing its
                ' output, so that case's row is never updated.
                If cts.Token.IsCancellationRequested Then Exit For

                If dxf.Success Then
                    sweepCase.FM_IntCoilB = dxf.IntCoilB
                    sweepCase.FM_BL = If(coilTurns > 0 AndAlso vcidM2 > 0, dxf.IntCoilB * coilTurns * Math.PI * vcidM2, 0)
                    ' The FEMM gap value is scaled by 10000 before storing.
                    sweepCase.FM_Bg = dxf.IntGapB * 10000
                    sweepCase.FM_FPSat = dxf.FrontplateSaturation
                    sweepCase.FM_BPSat = dxf.BackplateSaturation
                    sweepCase.FM_PoleSat = dxf.PoleSaturation
                    sweepCase.FM_FPPeakB = dxf.FPFluxBPeak
                    sweepCase.FM_BPPeakB = dxf.BPFluxBPeak
                    sweepCase.FM_PolePeakB = dxf.PoleFluxBPeak
                    sweepCase.GapCenterZ = dxf.GapCenterZ

                    ' The flux profile is stored only when it has at least two points. Otherwise
                    ' the profile arrays are left unset for that case.
                    If dxf.TotalBProfile IsNot Nothing AndAlso dxf.TotalBProfile.Count > 1 Then
                        sweepCase.FM_ProfilePos = dxf.TotalBProfile.Select(Function(p) p.Position).ToArray()
                        sweepCase.FM_ProfileB = dxf.TotalBProfile.Select(Function(p) p.B).ToArray()
                    End If
                    ' BH outcome takes priority over FEMM — once FEMM updates Status the BH "ot conv" info is lost
                    sweepCase.Status = If(bhHadError, "ot conv", "Done")
                Else
                    ' A FEMM failure marks the case "Error" and replaces any BH error text. When
                    ' FEMM gives no message, "FEMM failed" is used.
                    sweepCase.Status = "Error"
                    sweepCase.ErrorMsg = If(String.IsNullOrEmpty(dxf.ErrorMessage), "FEMM failed", dxf.ErrorMessage)
                End If

                ' ── Step 4: CWPE and negative multiplier K, R ──
                If sweepCase.Status = "Done" OrElse sweepCase.Status = "ot conv" Then
                    ' CWPE and the K, R multiplier are computed only for cases with FEMM results,
                    ' using that case's winding height and plate thicknesses rather than the base
                    ' values.
                    sweepCase.CWPE = ComputeCWPE(sweepCase, caseWindH)
                    Dim kr = ComputeNegMultiplier(sweepCase, caseFPTH, caseBPTH)
                    sweepCase.NegMultK = kr.K
                    sweepCase.NegMultRes = kr.R

                    ' Diagnostic output for this case's profile
                    WriteProfileDiagnostic(sweepCase, result, caseWindH)
                End If

                ' Row, summary and chart are refreshed after every case, so partial results stay
                ' visible if the sweep is cancelled later.
                UpdateSweepCaseRow(result, sweepCase)
                UpdateSweepSummary(result)
                If sweepCase.Status = "Done" OrElse sweepCase.Status = "ot conv" Then
                    ' The per-case button is added only for cases that produced results.
                    AddSweepCaseButton(result, sweepCase)
                End If
                DrawSweepBProfileChart(result)

                ' The bar counts processed cases, including failed ones, up to the maximum set
                ' from nCases.
                designData.SweepProgressBar.Value += 1
            Next

        Catch ex As Exception
            ' An exception ends the remaining cases. The Finally block still restores the inputs
            ' and buttons.
            sweepFailed = True
            designData.SweepStatusLabel.Text = $"Error: {ex.Message}"
        Finally
            ' Restore original values — the sweep modes set these boxes directly as case overrides
            ' and they must revert when the sweep ends (cancellation or completion).
            If whBox IsNot Nothing AndAlso origWH IsNot Nothing Then
                ' Restoring Winding_Height is followed by a fresh coil calculation, so the coil
                ' outputs go back to the original design rather than the last case.
                whBox.Text = origWH
                CalculateCoil(designData, True)
            End If
            ' The remaining boxes are restored as text only, with no recalculation.
            If fpidBox IsNot Nothing AndAlso origFPID IsNot Nothing Then fpidBox.Text = origFPID
            If ppexBox IsNot Nothing AndAlso origPPEX IsNot Nothing Then ppexBox.Text = origPPEX
            If vhidBox IsNot Nothing AndAlso origVHID IsNot Nothing Then vhidBox.Text = origVHID
            If mgodBox IsNot Nothing AndAlso origMGOD IsNot Nothing Then mgodBox.Text = origMGOD
            If fpodBox IsNot Nothing AndAlso origFPOD IsNot Nothing Then fpodBox.Text = origFPOD
            If bpodBox IsNot Nothing AndAlso origBPOD IsNot Nothing Then bpodBox.Text = origBPOD
            If mgthBox IsNot Nothing AndAlso origMGTH IsNot Nothing Then mgthBox.Text = origMGTH
            If bpthBox IsNot Nothing AndAlso origBPTH IsNot Nothing Then bpthBox.Text = origBPTH

            ' Run and Cancel are swapped back so a new sweep can start.
            designData.SweepRunButton.IsEnabled = True
            designData.SweepCancelButton.IsEnabled = False

            ' A cancelled or failed sweep leaves the export button disabled. Only an uncancelled
            ' sweep that ended without an exception enables it.
            If cts.Token.IsCancellationRequested Then
                designData.SweepStatusLabel.Text = "Cancelled"
            ElseIf Not sweepFailed Then
                ' Cases marked "ot conv" count as completed along with "Done". The total is the
                ' possibly clamped nCases.
                Dim completed = result.Cases.Where(Function(c) c.Status = "Done" OrElse c.Status = "ot conv").Count()
                designData.SweepStatusLabel.Text = $"Complete — {completed}/{nCases} cases done"
                If result.ExportBtn IsNot Nothing Then result.ExportBtn.IsEnabled = True
            End If

            ' The chart is redrawn once more after the run, which also covers a sweep that stopped
            ' early.
            DrawSweepBProfileChart(result)
        End Try
    End Function

    ''' <summary>
    ''' Writes one finished case's B profile, the B-H curve with the FEMM curve interpolated at the same
    ''' offsets, to Diagnostic Files\SweepProfiles (invariant culture). A write failure is ignored: the
    ''' file is diagnostic only.
    ''' </summary>
    Private Sub WriteProfileDiagnostic(sc As SweepCase, rs As SweepResultSet, windingHeight As Double)
        If sc.BH_ProfileX Is Nothing OrElse sc.BH_ProfileY Is Nothing Then Return
        Try
            Dim dir = IO.Path.Combine("C:\Projects\FenneLioSolution\Diagnostic Files", "SweepProfiles")
            IO.Directory.CreateDirectory(dir)
            Dim inv = CultureInfo.InvariantCulture
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine(String.Format(inv, "# {0} case {1}: {2}={3}, WindH={4}, GapCenterZ={5}, K={6}, Res%={7}",
                                        rs.SweepMode, sc.CaseNumber, rs.Col1Header, sc.WindH, windingHeight, sc.GapCenterZ, sc.NegMultK, sc.NegMultRes))
            sb.AppendLine("z_mm,B_BH_T,B_FEMM_T")
            For k = 0 To Math.Min(sc.BH_ProfileX.Length, sc.BH_ProfileY.Length) - 1
                Dim femmB = If(sc.FM_ProfilePos IsNot Nothing AndAlso sc.FM_ProfileB IsNot Nothing,
                               InterpolateProfile(sc.FM_ProfilePos, sc.FM_ProfileB, sc.BH_ProfileX(k)), Double.NaN)
                sb.AppendLine(String.Format(inv, "{0},{1},{2}", sc.BH_ProfileX(k), sc.BH_ProfileY(k), femmB))
            Next
            IO.File.WriteAllText(IO.Path.Combine(dir, $"SweepProfile_{rs.SweepMode}_{rs.RunTimestamp:yyyyMMdd_HHmmss}_case{sc.CaseNumber}.csv"), sb.ToString())
        Catch
        End Try
    End Sub

#End Region

#End Region

End Class
