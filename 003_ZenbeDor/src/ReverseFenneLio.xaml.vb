Imports System.Globalization
Imports System.Windows.Media

Partial Public Class ReverseFenneLioControl
    Inherits System.Windows.Controls.UserControl

    ' ─── Index tables ─────────────────────────────────────────────────────────

    ' ─── State ────────────────────────────────────────────────────────────────

    ' Cached preferences

    ' Cached inputs/results for live redraw
    Private _lastInp As ReverseCalcs.SealedInputs
    ''' <summary>
    ''' Redraw cache: the last successful inputs and results of each family. Every successful
    ''' calculation fills its own pair and sets the other two pairs to Nothing, so at most one
    ''' family is cached at a time.
    ''' </summary>
    Private _lastRes As ReverseCalcs.SealedResults
    Private _lastVentedInp As ReverseCalcs.VentedInputs
    Private _lastVentedRes As ReverseCalcs.VentedResults
    Private _lastBPInp As ReverseCalcs.BandpassInputs
    Private _lastBPRes As ReverseCalcs.BandpassResults
    ''' <summary>
    ''' The response multipliers used by the last sealed-style drawing. They are written only by
    ''' FinishSealedStyle. The vented and bandpass paths leave them as they were.
    ''' </summary>
    Private _lastShapeGain As Func(Of Double, Double)
    Private _lastDriveGain As Func(Of Double, Double)

    ' ─── Controls ─────────────────────────────────────────────────────────────


    ' ─── Enclosure type ───────────────────────────────────────────────────────

    Private Function GetSelectedEnclosureType() As EnclosureType
        ' Combo positions 0–11 map directly to enclosure kinds. No selection (-1) or any other
        ' index falls back to Sealed, so callers always receive a usable value.
        Select Case cboEnclosureType.SelectedIndex
            Case 0 : Return EnclosureType.InfiniteBaffle
            Case 1 : Return EnclosureType.Sealed
            Case 2 : Return EnclosureType.Vented
            Case 3 : Return EnclosureType.PassiveRadiator
            Case 4 : Return EnclosureType.Bandpass1Vent
            Case 5 : Return EnclosureType.Bandpass2Vents
            Case 6 : Return EnclosureType.SealedActiveEQ
            Case 7 : Return EnclosureType.HighBL
            Case 8 : Return EnclosureType.CurrentOptBW
            Case 9 : Return EnclosureType.TransmissionLine
            Case 10 : Return EnclosureType.TappedHorn
            Case 11 : Return EnclosureType.AugmentedPR
            Case Else : Return EnclosureType.Sealed
        End Select
    End Function

    ''' <summary>
    ''' Writes the enum's integer value straight into SelectedIndex. This round-trips through
    ''' GetSelectedEnclosureType only while the enum values 0–11 keep the combo order. The UI is
    ''' refreshed afterwards so the visible fields match the new kind.
    ''' </summary>
    Private Sub SetEnclosureType(et As EnclosureType)
        cboEnclosureType.SelectedIndex = CInt(et)
        UpdateEnclosureUI()
    End Sub

    ' ─── Vented calculation ───────────────────────────────────────────────────

    Private Sub VentedCalc()
        ' All seven fields are required for vented and passive-radiator designs; Qrip and the
        ' high F3 are not. If any required field is blank, the results are cleared silently
        ' and no status message is set.
        If String.IsNullOrWhiteSpace(txtTargetF3Low.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetTotalVol.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetRe.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetSd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQms.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetMmd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetXmax.Text) Then
            ClearResults() : Return
        End If

        ' Double.Parse with the invariant culture, so "12.5" parses the same on every machine.
        ' A comma decimal or stray text throws, and the Catch below turns it into a status
        ' message.
        Dim inp As New ReverseCalcs.VentedInputs()
        Try
            inp.F3 = Double.Parse(txtTargetF3Low.Text, CultureInfo.InvariantCulture)
            inp.Vab = Double.Parse(txtTargetTotalVol.Text, CultureInfo.InvariantCulture)
            inp.Re = Double.Parse(txtTargetRe.Text, CultureInfo.InvariantCulture)
            ' Sd text goes through ParseSdToM2 rather than Double.Parse. Any exception it
            ' throws is caught like the other parse failures.
            inp.Sd = ParseSdToM2(txtTargetSd.Text)
            inp.Qms = Double.Parse(txtTargetQms.Text, CultureInfo.InvariantCulture)
            inp.Mmd = Double.Parse(txtTargetMmd.Text, CultureInfo.InvariantCulture)
            inp.Xmax = Double.Parse(txtTargetXmax.Text, CultureInfo.InvariantCulture)
            inp.Ql = _defaultQl
            inp.AutoLoss = _defaultAutoLoss
            ' The alignment is the raw combo index, so -1 is passed through if nothing is
            ' selected.
            inp.Alignment = cboVentedAlignment.SelectedIndex

            ' Port geometry
            Dim et = GetSelectedEnclosureType()
            ' Passive-radiator designs take the radiator area in place of a port diameter.
            ' Exactly one of SdPR and VentDiaIn is considered on each run.
            inp.IsPR = (et = EnclosureType.PassiveRadiator OrElse et = EnclosureType.AugmentedPR)
            If inp.IsPR Then
                Dim sdPR As Double
                ' An unparseable or non-positive radiator area leaves SdPR unset without any
                ' message. What happens next is up to CalculateVented.
                If TryParseSdToM2(txtPR_SdPR.Text, sdPR) AndAlso sdPR > 0 Then inp.SdPR = sdPR
            Else
                Dim dPort As Double
                If Double.TryParse(txtVentDia.Text, Globalization.NumberStyles.Float,
                                   CultureInfo.InvariantCulture, dPort) AndAlso dPort > 0 Then
                    inp.VentDiaIn = dPort
                End If
            End If

            Dim eg As Double
            ' This TryParse uses the invariant culture, like the parsing of the other fields.
            ' On failure it yields 2.83 instead of an error.
            inp.Eg = If(Double.TryParse(txtEginput.Text, Globalization.NumberStyles.Float,
                                        CultureInfo.InvariantCulture, eg), eg, 2.83)
            inp.LowFreq = FREQ_LOW_VALUES(_freqLowIndex)
            inp.HighFreq = FREQ_HIGH_VALUES(_freqHighIndex)
            inp.DbPerDiv = DB_DIV_VALUES(_dbDivIndex)
            inp.OhmsPerDivOverride = OHMS_DIV_VALUES(_ohmsDivIndex)
            ' For example, with _excursionScaleIndex = 2 the value is EXCURSION_SCALES(2);
            ' with index 0 it is 0 regardless of the table.
            inp.ExcursionScale = If(_excursionScaleIndex > 0, EXCURSION_SCALES(_excursionScaleIndex), 0)
        Catch ex As Exception
            lblStatus.Text = "Parse error: " & ex.Message
            ClearResults() : Return
        End Try

        ' The calculation reports failure through IsValid and ErrorMsg rather than by
        ' throwing. On failure the labels are cleared so stale numbers from an earlier run are
        ' not left showing.
        Dim res = ReverseCalcs.CalculateVented(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If

        lblDCRdisp.Text = ReverseCalcs.AutoRound(res.Re)
        lblFoDisp.Text = ReverseCalcs.AutoRound(res.Fo)
        lblQtsDisp.Text = ReverseCalcs.AutoRound(res.Qts)
        lblQesDisp.Text = ReverseCalcs.AutoRound(res.Qes)
        lblQmsDisp.Text = ReverseCalcs.AutoRound(res.Qms)
        ' Both units come from the same result, so toggling _vasShowCuft changes only the
        ' presentation.
        lblVasDisp.Text = If(_vasShowCuft, ReverseCalcs.AutoRound(res.VasCuft), ReverseCalcs.AutoRound(res.VasL))
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        lblBLTMDisp.Text = ReverseCalcs.AutoRound(res.BL)
        lblXmaxDisp.Text = ReverseCalcs.AutoRound(res.Xmax)
        lblBLReDisp.Text = ReverseCalcs.AutoRound(res.BLRe)
        lblMmsDisp.Text = ReverseCalcs.AutoRound(res.MmsG)
        lblCmsNMDisp.Text = ReverseCalcs.AutoRound(res.CmsUMN)
        lblSPLo283Disp.Text = ReverseCalcs.AutoRound(res.SPL283)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Alpha)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.Fb)

        ' The Enc3–Enc5 slots change meaning here. A passive radiator shows mass, Fp and
        ' Pemax, plus the required radiator excursion and Vap in the status line. A port shows
        ' Pemax, ripple and the port diameter×length.
        If inp.IsPR Then
            lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.PRMassG)
            lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.Fp)
            lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
            lblStatus.Text = "PR Xmax required ≥ " & ReverseCalcs.AutoRound(res.PRXmaxReq) & " mm  ·  Vap " & ReverseCalcs.AutoRound(res.VapL) & " L"
        Else
            lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
            lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.Ripple)
            lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.VentDiaIn) & "×" & ReverseCalcs.AutoRound(res.VentLenIn)
            lblStatus.Text = ""
        End If

        ' Marks the screen OK before caching, so a redraw triggered later always follows a
        ' successful calculation.
        SetCalculationStatus(True)
        ' Keeps the invariant that only the vented pair is cached after a vented run; the
        ' sealed and bandpass pairs are set to Nothing.
        _lastVentedInp = inp : _lastVentedRes = res
        _lastInp = Nothing : _lastRes = Nothing
        _lastBPInp = Nothing : _lastBPRes = Nothing

        ' BeginInvoke queues the drawing after the current handler returns, so all labels are
        ' updated first. The lambda captures the local inp and res, so the queued draw uses
        ' this run's values even if the cache changes before it runs.
        If _graphOn Then
            Dispatcher.BeginInvoke(New Action(Sub() DrawGraph(inp, res)))
        End If
    End Sub

    ' ─── Bandpass calculation ─────────────────────────────────────────────────

    Private Sub BandpassCalc()
        ' Bandpass adds the upper F3 and Qrip to the vented set of required fields. A blank in
        ' any of the nine fields clears results without a message.
        If String.IsNullOrWhiteSpace(txtTargetF3Low.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetF3High.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetTotalVol.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetRe.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetSd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQms.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetMmd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetXmax.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQrip.Text) Then
            ClearResults() : Return
        End If

        Dim inp As New ReverseCalcs.BandpassInputs()
        Try
            inp.F3 = Double.Parse(txtTargetF3Low.Text, CultureInfo.InvariantCulture)
            inp.F3High = Double.Parse(txtTargetF3High.Text, CultureInfo.InvariantCulture)
            inp.Vab = Double.Parse(txtTargetTotalVol.Text, CultureInfo.InvariantCulture)
            inp.Re = Double.Parse(txtTargetRe.Text, CultureInfo.InvariantCulture)
            inp.Sd = ParseSdToM2(txtTargetSd.Text)
            inp.Qms = Double.Parse(txtTargetQms.Text, CultureInfo.InvariantCulture)
            inp.Mmd = Double.Parse(txtTargetMmd.Text, CultureInfo.InvariantCulture)
            inp.Xmax = Double.Parse(txtTargetXmax.Text, CultureInfo.InvariantCulture)
            inp.Qrip = Double.Parse(txtTargetQrip.Text, CultureInfo.InvariantCulture)
            inp.Ql = _defaultQl
            inp.Qmc = _defaultQmc
            inp.AutoLoss = _defaultAutoLoss
            ' Only the two-vent combo choice sets TwoVents, which decides whether the rear
            ' diameter is read and which label layout is used below.
            inp.TwoVents = (GetSelectedEnclosureType() = EnclosureType.Bandpass2Vents)

            ' The front vent diameter is optional. Anything blank, unparseable or ≤ 0 leaves
            ' VentDiaFrontIn unset for CalculateBandpass to handle.
            Dim dFront As Double
            If Double.TryParse(txtVentDia.Text, Globalization.NumberStyles.Float,
                               CultureInfo.InvariantCulture, dFront) AndAlso dFront > 0 Then
                inp.VentDiaFrontIn = dFront
            End If
            If inp.TwoVents Then
                Dim dRear As Double
                If Double.TryParse(txtVentDia2.Text, Globalization.NumberStyles.Float,
                                   CultureInfo.InvariantCulture, dRear) AndAlso dRear > 0 Then
                    inp.VentDiaRearIn = dRear
                End If
            End If

            Dim eg As Double
            inp.Eg = If(Double.TryParse(txtEginput.Text, Globalization.NumberStyles.Float,
                                        CultureInfo.InvariantCulture, eg), eg, 2.83)
            inp.LowFreq = FREQ_LOW_VALUES(_freqLowIndex)
            inp.HighFreq = FREQ_HIGH_VALUES(_freqHighIndex)
            inp.DbPerDiv = DB_DIV_VALUES(_dbDivIndex)
            inp.OhmsPerDivOverride = OHMS_DIV_VALUES(_ohmsDivIndex)
            inp.ExcursionScale = If(_excursionScaleIndex > 0, EXCURSION_SCALES(_excursionScaleIndex), 0)
        Catch ex As Exception
            lblStatus.Text = "Parse error: " & ex.Message
            ClearResults() : Return
        End Try

        ' Same error contract as the vented path: an invalid result shows ErrorMsg and clears
        ' every label.
        Dim res = ReverseCalcs.CalculateBandpass(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If

        lblDCRdisp.Text = ReverseCalcs.AutoRound(res.Re)
        lblFoDisp.Text = ReverseCalcs.AutoRound(res.Fo)
        lblQtsDisp.Text = ReverseCalcs.AutoRound(res.Qts)
        lblQesDisp.Text = ReverseCalcs.AutoRound(res.Qes)
        lblQmsDisp.Text = ReverseCalcs.AutoRound(res.Qms)
        lblVasDisp.Text = If(_vasShowCuft, ReverseCalcs.AutoRound(res.VasCuft), ReverseCalcs.AutoRound(res.VasL))
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        lblBLTMDisp.Text = ReverseCalcs.AutoRound(res.BL)
        lblXmaxDisp.Text = ReverseCalcs.AutoRound(res.Xmax)
        lblBLReDisp.Text = ReverseCalcs.AutoRound(res.BLRe)
        lblMmsDisp.Text = ReverseCalcs.AutoRound(res.MmsG)
        lblCmsNMDisp.Text = ReverseCalcs.AutoRound(res.CmsUMN)
        lblSPLo283Disp.Text = ReverseCalcs.AutoRound(res.SPL283)
        ' Enc1 and Enc2 hold the front and rear chamber volumes in both bandpass variants.
        ' Enc3 onward depends on the vent count.
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.FrontVol)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.RearVol)

        ' Two vents fill Enc3–Enc7: both tuning frequencies, Pemax and both vent sizes. One
        ' vent uses Enc3–Enc6: Fc, Pemax, system SPL and the single vent, leaving Enc7 as
        ' ClearResults or an earlier run left it.
        If inp.TwoVents Then
            lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.FbFront)
            lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.FbRear)
            lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
            lblEnc6Disp.Text = ReverseCalcs.AutoRound(res.VentDiaFrontIn) & "×" & ReverseCalcs.AutoRound(res.VentLenFrontIn)
            lblEnc7Disp.Text = ReverseCalcs.AutoRound(res.VentDiaRearIn) & "×" & ReverseCalcs.AutoRound(res.VentLenRearIn)
        Else
            lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.Fc)
            lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
            lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.SystemSPL)
            lblEnc6Disp.Text = ReverseCalcs.AutoRound(res.VentDiaFrontIn) & "×" & ReverseCalcs.AutoRound(res.VentLenFrontIn)
        End If

        SetCalculationStatus(True)
        ' Caches the bandpass pair and sets the sealed and vented pairs to Nothing, keeping
        ' only one family cached.
        _lastBPInp = inp : _lastBPRes = res
        _lastInp = Nothing : _lastRes = Nothing
        _lastVentedInp = Nothing : _lastVentedRes = Nothing

        If _graphOn Then
            Dispatcher.BeginInvoke(New Action(Sub() DrawGraph(inp, res)))
        End If
    End Sub

    ' ─── Sealed-style helpers ─────────────────────────────────────────────────

    ''' <summary>
    ''' Reads the shared sealed-style input set. Loss, fill and auto-loss
    ''' parameters come from the cached preferences. Returns Nothing when
    ''' inputs are missing or cannot be parsed.
    ''' </summary>
    Private Function ReadSealedStyleInputs(needVolume As Boolean) As ReverseCalcs.SealedInputs
        ' Returning Nothing is the only failure signal; callers respond with ClearResults. A
        ' blank field gives no status message, while a parse failure also writes lblStatus.
        If String.IsNullOrWhiteSpace(txtTargetF3Low.Text) OrElse
           (needVolume AndAlso String.IsNullOrWhiteSpace(txtTargetTotalVol.Text)) OrElse
           String.IsNullOrWhiteSpace(txtTargetRe.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetSd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetQms.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetMmd.Text) OrElse
           String.IsNullOrWhiteSpace(txtTargetXmax.Text) Then
            Return Nothing
        End If

        Dim inp As New ReverseCalcs.SealedInputs()
        Try
            Dim ic = CultureInfo.InvariantCulture
            inp.F3 = Double.Parse(txtTargetF3Low.Text, ic)
            ' With needVolume False the volume box is neither checked nor parsed and Vab is 0.
            ' Every caller shown passes True.
            inp.Vab = If(needVolume, Double.Parse(txtTargetTotalVol.Text, ic), 0.0)
            inp.Re = Double.Parse(txtTargetRe.Text, ic)
            inp.Sd = ParseSdToM2(txtTargetSd.Text)
            inp.Qms = Double.Parse(txtTargetQms.Text, ic)
            inp.Mmd = Double.Parse(txtTargetMmd.Text, ic)
            inp.Xmax = Double.Parse(txtTargetXmax.Text, ic)
            ' A blank Qrip box means Qtc = 0.707. A non-blank but malformed entry throws and
            ' is reported as a parse error, not replaced by the default.
            If Not String.IsNullOrWhiteSpace(txtTargetQrip.Text) Then inp.Qtc = Double.Parse(txtTargetQrip.Text, ic) Else inp.Qtc = 0.707
            inp.Ql = _defaultQl
            inp.Qmc = _defaultQmc
            inp.Pfill = _defaultPFil
            inp.AutoLoss = _defaultAutoLoss
            Dim eg As Double
            inp.Eg = If(Double.TryParse(txtEginput.Text, Globalization.NumberStyles.Float,
                                        ic, eg), eg, 2.83)
            inp.LowFreq = FREQ_LOW_VALUES(_freqLowIndex)
            inp.HighFreq = FREQ_HIGH_VALUES(_freqHighIndex)
            inp.DbPerDiv = DB_DIV_VALUES(_dbDivIndex)
            inp.OhmsPerDivOverride = OHMS_DIV_VALUES(_ohmsDivIndex)
            inp.ExcursionScale = If(_excursionScaleIndex > 0, EXCURSION_SCALES(_excursionScaleIndex), 0)
        Catch ex As Exception
            lblStatus.Text = "Parse error: " & ex.Message
            Return Nothing
        End Try
        Return inp
    End Function

    ''' <summary>
    ''' Fills the thirteen driver-parameter labels shared by every sealed-style calculation.
    ''' Each caller then fills only the lblEnc slots specific to its design.
    ''' </summary>
    Private Sub DisplayCommonTS(res As ReverseCalcs.SealedResults)
        lblDCRdisp.Text = ReverseCalcs.AutoRound(res.Re)
        lblFoDisp.Text = ReverseCalcs.AutoRound(res.Fo)
        lblQtsDisp.Text = ReverseCalcs.AutoRound(res.Qts)
        lblQesDisp.Text = ReverseCalcs.AutoRound(res.Qes)
        lblQmsDisp.Text = ReverseCalcs.AutoRound(res.Qms)
        lblVasDisp.Text = If(_vasShowCuft, ReverseCalcs.AutoRound(res.VasCuft), ReverseCalcs.AutoRound(res.VasL))
        lblVasUnit.Text = If(_vasShowCuft, "Vas (ft³)", "Vas (L)")
        lblBLTMDisp.Text = ReverseCalcs.AutoRound(res.BL)
        lblXmaxDisp.Text = ReverseCalcs.AutoRound(res.Xmax)
        lblBLReDisp.Text = ReverseCalcs.AutoRound(res.BLRe)
        lblMmsDisp.Text = ReverseCalcs.AutoRound(res.MmsG)
        lblCmsNMDisp.Text = ReverseCalcs.AutoRound(res.CmsUMN)
        lblSPLo283Disp.Text = ReverseCalcs.AutoRound(res.SPL283)
    End Sub

    ''' <summary>
    ''' Common tail of the sealed-style paths. It marks success, caches the run with its gain
    ''' functions for redraw, sets the vented and bandpass caches to Nothing, and queues a graph
    ''' draw when the graph is on. Active-EQ and high-BL calls pass only a drive gain, the
    ''' current-optimised call passes neither gain, and TL/TH pass only a shape gain.
    ''' </summary>
    Private Sub FinishSealedStyle(inp As ReverseCalcs.SealedInputs,
                                  res As ReverseCalcs.SealedResults,
                                  shapeGain As Func(Of Double, Double),
                                  Optional driveGain As Func(Of Double, Double) = Nothing)
        SetCalculationStatus(True)
        _lastInp = inp : _lastRes = res
        _lastShapeGain = shapeGain : _lastDriveGain = driveGain
        _lastVentedInp = Nothing : _lastVentedRes = Nothing
        _lastBPInp = Nothing : _lastBPRes = Nothing
        If _graphOn Then
            ' A multi-line lambda is used so that both gain functions, possibly Nothing, are
            ' captured along with this run's inputs and results.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  DrawGraph(inp, res, shapeGain, driveGain)
                                              End Sub))
        End If
    End Sub

    ' ─── Active EQ calculation ────────────────────────────────────────────────

    Private Sub SealedActiveEQCalc()
        ' Inputs come from the shared reader. A Nothing return has already set any needed
        ' status message, so this path only clears results.
        Dim inp = ReadSealedStyleInputs(True)
        If inp Is Nothing Then ClearResults() : Return
        ' The boost budget defaults to 6.0 dB. It is replaced only when the box parses as an
        ' invariant-culture number, so a blank or malformed entry silently keeps 6.0.
        Dim maxBoost As Double = 6.0
        Dim mb As Double
        If Double.TryParse(txtMaxEQBoost.Text, Globalization.NumberStyles.Float,
                           CultureInfo.InvariantCulture, mb) Then maxBoost = mb
        Dim res = ReverseCalcs.CalculateSealedActiveEQ(inp, maxBoost)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If
        DisplayCommonTS(res)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Alpha)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.LTPeakBoost)
        lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.LTf0) & "/" & ReverseCalcs.AutoRound(res.LTQ0)
        lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.LTfp) & "/" & ReverseCalcs.AutoRound(res.LTQp)
        ' A 0.5 dB tolerance applies before warning. With a 6 dB budget, a peak boost of 6.4
        ' dB gives no warning, while 6.6 dB does. The results are still shown and graphed
        ' either way.
        If res.LTPeakBoost > maxBoost + 0.5 Then
            lblStatus.Text = "LT boost " & ReverseCalcs.AutoRound(res.LTPeakBoost) &
                " dB exceeds budget " & ReverseCalcs.AutoRound(maxBoost) & " dB — relax F3 or increase volume"
        Else
            lblStatus.Text = ""
        End If
        ' Builds the drive-gain function from the two frequency/Q pairs displayed in Enc4 and
        ' Enc5, so the graph reflects the same settings shown to the user.
        Dim dg = ReverseCalcs.LTDriveGain(res.LTf0, res.LTQ0, res.LTfp, res.LTQp)
        FinishSealedStyle(inp, res, Nothing, dg)
    End Sub

    ' ─── High BL calculation ──────────────────────────────────────────────────

    Private Sub HighBLCalc()
        ' Same input path as active EQ but with no boost budget. The LT peak boost is shown in
        ' Enc3 without any budget check or warning.
        Dim inp = ReadSealedStyleInputs(True)
        If inp Is Nothing Then ClearResults() : Return
        Dim res = ReverseCalcs.CalculateHighBL(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If
        DisplayCommonTS(res)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Alpha)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.BLTarget)
        lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.LTPeakBoost)
        lblEnc4Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        lblEnc5Disp.Text = ReverseCalcs.AutoRound(res.LTf0) & "/" & ReverseCalcs.AutoRound(res.LTQ0)
        lblEnc6Disp.Text = ReverseCalcs.AutoRound(res.LTfp) & "/" & ReverseCalcs.AutoRound(res.LTQp)
        lblStatus.Text = ""
        ' The drive gain comes from the frequency/Q pairs in Enc5 and Enc6. As with active EQ,
        ' no shape gain is passed.
        Dim dg = ReverseCalcs.LTDriveGain(res.LTf0, res.LTQ0, res.LTfp, res.LTQp)
        FinishSealedStyle(inp, res, Nothing, dg)
    End Sub

    ' ─── Current Optimized BW calculation ────────────────────────────────────

    Private Sub CurrentOptBWCalc()
        ' Current-optimised bandwidth takes the amplifier's minimum load from its own box and
        ' adds the target Re to the shown results.
        Dim inp = ReadSealedStyleInputs(True)
        If inp Is Nothing Then ClearResults() : Return
        ' The minimum impedance defaults to 2.0 and is replaced only by a successful
        ' invariant-culture parse.
        Dim minZ As Double = 2.0
        Dim mz As Double
        If Double.TryParse(txtAmpMinZ.Text, Globalization.NumberStyles.Float,
                           CultureInfo.InvariantCulture, mz) Then minZ = mz
        Dim res = ReverseCalcs.CalculateCurrentOptBW(inp, minZ)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If
        DisplayCommonTS(res)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Alpha)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.ReTarget)
        lblEnc3Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        ' Neither gain function is passed, so the cached shape and drive gains both become
        ' Nothing for later redraws.
        FinishSealedStyle(inp, res, Nothing)
    End Sub

    ' ─── Transmission Line calculation ───────────────────────────────────────

    Private Sub TransmissionLineCalc()
        ' The transmission-line result adds only Fq and Pemax to the common parameters.
        Dim inp = ReadSealedStyleInputs(True)
        If inp Is Nothing Then ClearResults() : Return
        Dim res = ReverseCalcs.CalculateTransmissionLine(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If
        DisplayCommonTS(res)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Fq)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        ' The graph's shape gain is built from the same Fq that is displayed, so the plotted
        ' response tracks the shown quarter-wave value.
        FinishSealedStyle(inp, res, ReverseCalcs.TLShapeGain(res.Fq))
    End Sub

    ' ─── Tapped Horn calculation ──────────────────────────────────────────────

    Private Sub TappedHornCalc()
        ' Same flow as the transmission line, with a different calculation and response-shape
        ' function.
        Dim inp = ReadSealedStyleInputs(True)
        If inp Is Nothing Then ClearResults() : Return
        Dim res = ReverseCalcs.CalculateTappedHorn(inp)
        If Not res.IsValid Then
            lblStatus.Text = "Calc error: " & res.ErrorMsg
            ClearResults() : Return
        End If
        DisplayCommonTS(res)
        lblEnc1Disp.Text = ReverseCalcs.AutoRound(res.Fq)
        lblEnc2Disp.Text = ReverseCalcs.AutoRound(res.Pemax)
        ' THShapeGain is built from this run's Fq and is cached for live redraws together with
        ' the inputs and results.
        FinishSealedStyle(inp, res, ReverseCalcs.THShapeGain(res.Fq))
    End Sub

    ' ─── Calculation status ───────────────────────────────────────────────────

    Public Sub SetCalculationStatus(isOK As Boolean)
        ' Records the state in _calculationIsOK and updates the indicator. The shown paths
        ' only ever pass True; other callers can reset it to "Incomplete".
        _calculationIsOK = isOK
        If isOK Then
            ' New brushes are created on every call. The fill and text share one colour when
            ' OK but differ in the incomplete state.
            ellipCalcStatus.Fill = New SolidColorBrush(Color.FromRgb(&H10, &HB9, &H81))
            lblCalcStatus.Text = "OK"
            lblCalcStatus.Foreground = New SolidColorBrush(Color.FromRgb(&H10, &HB9, &H81))
        Else
            ellipCalcStatus.Fill = New SolidColorBrush(Color.FromRgb(&H47, &H55, &H69))
            lblCalcStatus.Text = "Incomplete"
            lblCalcStatus.Foreground = New SolidColorBrush(Color.FromRgb(&H64, &H74, &H8B))
        End If
    End Sub

End Class
