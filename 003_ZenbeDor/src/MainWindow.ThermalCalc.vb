Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Partial Public Class MainWindow
  Inherits Window


  ' ════════════════════════════════════════════════════════════
  ' Thermal Runaway calculator — wires the Thermal tab controls
  ' into ZenbeDor.Calculations.ThermalCalculator.
  '
  ' Auto-fill sources:
  '   • Voice Coil tab    → Re_Cold (DCR, Ω), winding height (H_C),
  '                          coil OD / ID and former thickness → winding build.
  '   • Series Parameters → pole, frontplate, magnet and backplate sizes.
  '   • Motor tab         → magnet knee temperature.
  '
  ' User inputs (one of P_input / V_drive required):
  '   P_input (W) — optional; if blank, V_drive is used to compute it.
  '   V_drive (Vrms) — optional; if P_input is blank.
  '
  ' Output panel fills from ThermalCalculator output. If the user
  ' blanked P_input (voltage mode), ThermalResults.PowerCompression_dB
  ' is rendered; otherwise the row reads "n/a".
  ' ════════════════════════════════════════════════════════════
  Private Sub RunThermalCalc(designData As DesignTabData)
    ' Inputs are the page's "Th_" boxes, results its "ThR_" labels.
    Dim reader As New ThermalInputReader With {.Owner = Me, .Tab = designData}
    ' Numeric input: falls back to the given value when the field is missing, blank or not a
    ' number.
    Dim ReadDoubleInput = Function(key As String, fallback As Double) As Double
                            Return reader.ReadDoubleInput(key, fallback)
                          End Function
    ' Raw text of an input field.
    Dim ReadTextInput = Function(key As String) As String
                          Return reader.ReadTextInput(key)
                        End Function

    ' Converts every millimetre dimension below to metres before it goes into ThermalInputs; for
    ' example, a 51 mm pole OD becomes 0.051 m.
    Dim F32_TO_M As Double = 0.001

    '--------------------------------------------------------
    ' 1. Pull user overrides (or auto-applied values) from
    '    the Thermal tab's P_input / V_drive text boxes.
    '--------------------------------------------------------
    Dim THIn = New Calculations.ThermalInputs()

    ' A box still holding the auto-fill placeholder counts as unset rather than 0.
    Dim WattsAuto As Boolean = False
    ' These flags stay False unless the matching Thermal-tab TextBox exists and its Tag marks it
    ' as auto-filled.
    Dim VrmsAuto As Boolean = False
    If designData.Controls.ContainsKey("Th_Watts") Then
      Dim wattsBox = TryCast(designData.Controls("Th_Watts"), TextBox)
      If wattsBox IsNot Nothing Then
        ' A Tag that is Nothing becomes "" through If, so only a Tag of exactly "auto" counts as a
        ' placeholder.
        WattsAuto = (CStr(If(wattsBox.Tag, "")) = "auto")
      End If
    End If
    If designData.Controls.ContainsKey("Th_Vrms") Then
      Dim vrmsBox = TryCast(designData.Controls("Th_Vrms"), TextBox)
      If vrmsBox IsNot Nothing Then
        VrmsAuto = (CStr(If(vrmsBox.Tag, "")) = "auto")
      End If
    End If

    ' Auto-filled boxes are read as empty strings, so the number they show never reaches the
    ' calculator as a user input.
    Dim Watts_str As String = If(WattsAuto, "", ReadTextInput("Watts"))
    Dim Vrms_str As String = If(VrmsAuto, "", ReadTextInput("Vrms"))

    Dim wDouble As Double
    ' InputWatts is set only when the text parses. Unparseable text such as "abc" leaves it unset
    ' and does not raise, so the run falls back to voltage mode.
    If Not String.IsNullOrEmpty(Watts_str) AndAlso Double.TryParse(Watts_str, wDouble) Then
      THIn.InputWatts = wDouble
    End If
    ' A drive voltage of 0 means "not given". The check before the calculator runs needs either
    ' InputWatts or a voltage above 0.
    THIn.InputVoltage_Vrms = If(String.IsNullOrEmpty(Vrms_str), 0, ReadDoubleInput("Vrms", 0))

    '--------------------------------------------------------
    ' 2. Pull auto-fill values from upstream tabs
    '    (different key namespaces: VC uses DCR/VCID/etc.,
    '     Series Parameters uses FPID/FPOD/etc., Motor uses
    '     KneeTmp).
    '--------------------------------------------------------
    ' Fall back to DCRdisp (cross-tab value) when the DCR box is blank
    THIn.Re_Cold_Ohm = ReadDoubleInput("DCR", GetDoubleValue(designData, "DCRdisp", 0.0))
    ' When the DCR box was blank and the value came from DCRdisp, it is written back with three
    ' decimals, so 6.2 Ω shows as "6.200" and the user sees the resistance actually used.
    If String.IsNullOrEmpty(ReadTextInput("DCR")) AndAlso THIn.Re_Cold_Ohm > 0 AndAlso designData.Controls.ContainsKey("Th_DCR") Then
      Dim dcrBox = TryCast(designData.Controls("Th_DCR"), TextBox)
      If dcrBox IsNot Nothing Then dcrBox.Text = THIn.Re_Cold_Ohm.ToString("F3")
    End If
    ' A blank Alpha or ambient field takes these defaults.
    THIn.Alpha = ReadDoubleInput("Alpha", 0.00393)
    THIn.T_Ambient_C = ReadDoubleInput("Tamb", 25)

    ' Series Parameters auto-fills: positive values only, else the default
    Dim ReadPositiveNumber = Function(key As String, fallback As Double) As Double
                               ' Only strictly positive values are kept, so 0 or negative entries
                               ' also take the default. MGID stays 0 when unset because its own
                               ' default is 0.
                               Dim v As Double = GetNumericValue(designData, key)
                               Return If(v > 0, v, fallback)
                             End Function
    Dim PPOD_mm As Double = ReadPositiveNumber("PPOD", 51)
    ' A missing coil ID falls back to the pole OD already resolved above.
    Dim VCID_mm As Double = ReadPositiveNumber("VCID", PPOD_mm)
    Dim FPID_mm As Double = ReadPositiveNumber("FPID", 52.5)
    Dim FPOD_mm As Double = ReadPositiveNumber("FPOD", 110)
    Dim FPTH_mm As Double = ReadPositiveNumber("FPTH", 6)
    Dim MGOD_mm As Double = ReadPositiveNumber("MGOD", 95)
    Dim MGTH_mm As Double = ReadPositiveNumber("MGTH", 20)
    Dim MGID_mm As Double = ReadPositiveNumber("MGID", 0)
    Dim BPOD_mm As Double = ReadPositiveNumber("BPOD", 110)
    Dim BPTH_mm As Double = ReadPositiveNumber("BPTH", 12)

    ' Coil height / winding build / former thickness: read the actual designed coil
    ' stacking first. H_C ≈ winding_height (mm), t_w ≈ (VCOD - VCID) / 2 - t_former.
    ' Falls back to legacy defaults only when the source values are missing.
    Dim H_C_mm As Double = GetDoubleValue(designData, "Winding_Height", 0.0)
    ' The winding height is tried from two sources before it is estimated from the plate: a 6 mm
    ' frontplate gives 6 + 8 = 14 mm.
    If H_C_mm <= 0 Then H_C_mm = GetNumericValue(designData, "Winding_Height")
    If H_C_mm <= 0 Then H_C_mm = FPTH_mm + 8
    Dim VCOD_Th_mm As Double = GetOutputValue(designData, "VoiceCoilOD")
    ' A coil OD that is missing or not larger than the ID is replaced by ID + 3 mm, so a 51 mm ID
    ' gives a 54 mm OD.
    If VCOD_Th_mm <= VCID_mm Then VCOD_Th_mm = VCID_mm + 3

    Dim formerThickness_mm As Double = 0.15
    Dim formerPN As String = GetComboText(designData, "FormerPartNumber")
    If Not String.IsNullOrEmpty(formerPN) AndAlso _formerRepo IsNot Nothing Then
      ' Any exception from the repository lookup is swallowed and the 0.15 mm default stays. A
      ' part with a non-positive Thickness is ignored the same way.
      Try
        Dim fm As FenneLio.Data.Models.FormerMaterial = _formerRepo.GetByPartNumber(formerPN)
        If fm IsNot Nothing AndAlso fm.Thickness > 0 Then formerThickness_mm = fm.Thickness
      Catch
      End Try
    End If

    ' With OD 54, ID 51 and a 0.15 mm former, the build is 3/2 − 0.15 = 1.35 mm. The Max below
    ' stops a thick former or thin coil from giving zero or a negative build.
    Dim windingBuild_mm As Double = (VCOD_Th_mm - VCID_mm) / 2 - formerThickness_mm
    windingBuild_mm = Math.Max(0.1, windingBuild_mm) ' guard against zero/negative
    Dim coilMassT = GetOutputValue(designData, "CoilTotalMass")

    ' Second chance for the cold resistance. This covers a DCR box that held text but read as 0 or
    ' negative, which the blank-only write-back above skips; here the value is written with G6
    ' formatting.
    If THIn.Re_Cold_Ohm <= 0 Then
      THIn.Re_Cold_Ohm = GetDoubleValue(designData, "DCRdisp", 0.0)
      If THIn.Re_Cold_Ohm > 0 AndAlso designData.Controls.ContainsKey("Th_DCR") Then
        Dim dcrBox2 = TryCast(designData.Controls("Th_DCR"), TextBox)
        If dcrBox2 IsNot Nothing Then dcrBox2.Text = THIn.Re_Cold_Ohm.ToString("G6")
      End If
    End If

    THIn.VCID_m = VCID_mm * F32_TO_M
    ' The magnetic gap height is taken to be the frontplate thickness.
    THIn.GapHeight_m = FPTH_mm * F32_TO_M
    THIn.CoilHeight_m = H_C_mm * F32_TO_M
    THIn.WindingBuild_m = windingBuild_mm * F32_TO_M
    THIn.FormerThickness_m = formerThickness_mm * F32_TO_M
    ' A coil mass that is not positive is passed as 0; otherwise it is divided by 1000 into
    ' kilograms.
    THIn.CoilMass_kg = If(coilMassT > 0, coilMassT / 1000.0, 0.0)
    THIn.Wire_Diameter_m = 0 ' not surfaced by the current VC calc
    THIn.Wire_OhmPerM = 0

    ' Magnet / steel geometry
    THIn.MagnetOD_m = MGOD_mm * F32_TO_M
    THIn.MagnetID_m = MGID_mm * F32_TO_M
    THIn.MagnetThickness_m = MGTH_mm * F32_TO_M
    THIn.BackplateOD_m = BPOD_mm * F32_TO_M
    THIn.BackplateThickness_m = BPTH_mm * F32_TO_M
    THIn.PoleOD_m = PPOD_mm * F32_TO_M
    THIn.FrontplateOD_m = FPOD_mm * F32_TO_M
    THIn.FrontplateID_m = FPID_mm * F32_TO_M
    THIn.FrontplateThickness_m = FPTH_mm * F32_TO_M

    ' Material defaults (NdFeB magnet + steel + polymer former).
    ' Manual overrides on the Thermal tab are not surfaced in the UI.
    THIn.k_magnet_WmK = 8.5
    THIn.cp_magnet_JkgK = 460
    THIn.rho_magnet_kgm3 = 7500
    THIn.k_steel_WmK = 51.9
    THIn.cp_steel_JkgK = 486
    THIn.rho_steel_kgm3 = 7870
    THIn.k_former_WmK = 0.12
    THIn.cp_former_JkgK = 1090
    THIn.rho_former_kgm3 = 1420

    ' Basket geometry estimate: just enclose magnet + steel.
    THIn.BasketOD_m = (BPOD_mm + 20) * F32_TO_M
    ' The basket encloses the stack with 10 mm to spare. With the defaults, 12 + 20 + 6 + 10 = 48
    ' mm, and the OD above is 110 + 20 = 130 mm.
    THIn.BasketHeight_m = (BPTH_mm +
                             MGTH_mm +
                             FPTH_mm + 10) * F32_TO_M
    ' Basket mass is entered in grams and defaults to 250 g, which is 0.25 kg.
    THIn.BasketMass_kg = ReadDoubleInput("BasketMass", 250) / 1000.0
    THIn.cp_basket_JkgK = 500

    ' Motor tab auto-fill
    THIn.Magnet_KneeTemp_C = ReadDoubleInput("KneeTmp", 120)

    ' Validate inputs — at least one of P_input or V_drive must be set
    If Not THIn.InputWatts.HasValue AndAlso THIn.InputVoltage_Vrms <= 0 Then
      MessageBox.Show("Enter either Input Power (W) or Drive Voltage (Vrms).",
                      "Missing Input", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return
    End If
    If THIn.Re_Cold_Ohm <= 0 Then
      MessageBox.Show("Voice Coil tab DCR is 0 — calculate the Voice Coil design first.",
                      "Missing DCR", MessageBoxButton.OK, MessageBoxImage.Warning)
      Return
    End If

    '--------------------------------------------------------
    ' 3. Run calculator
    '--------------------------------------------------------
    Dim Calc = New Calculations.ThermalCalculator()
    ' Gets the complete input set, including every default chosen above.
    Dim THOut As Calculations.ThermalResults = Calc.Calculate(THIn)

    Dim UT = Sub(name As String, value As String) reader.SetResultLabel(name, value)

    ' Returning here leaves every output box except Status showing the results of the previous
    ' run.
    If Not String.IsNullOrEmpty(THOut.ErrorMessage) Then
      Call UT("Status", "Error: " & THOut.ErrorMessage)
      Return
    End If

    '--------------------------------------------------------
    ' 4. Push to output controls
    '--------------------------------------------------------
    Call UT("ReHot", THOut.Re_Hot_Ohm.ToString("F3") & " Ω")
    ' The InputWatts test picks the case: only a voltage-driven run (power left blank) shows
    ' compression in dB, and a fixed-power run shows "n/a (fixed P)".
    Call UT("PwrComp", If(THIn.InputWatts Is Nothing,
                          THOut.PowerCompression_dB.ToString("F2") & " dB", "n/a (fixed P)"))
    Call UT("T_Coil", THOut.T_Coil.ToString("F1") & "°C")
    Call UT("T_Magnet", THOut.T_Magnet.ToString("F1") & "°C")
    Call UT("T_Frontplate", THOut.T_Frontplate.ToString("F1") & "°C")
    Call UT("T_Backplate", THOut.T_Backplate.ToString("F1") & "°C")
    ' A Char glyph follows the margin in kelvin, a warning sign when DemageRisk is set and a tick
    ' otherwise.
    Call UT("DemagMargin", THOut.DemageMargin_K.ToString("F1") & " K " &
                            If(THOut.DemageRisk, "⚠"c, "✓"c))
    Call UT("TauShort", THOut.Tau_Short_s.ToString("F1") & " s")
    ' The long time constant comes in seconds and is shown in minutes, so 1800 s displays as "30.0
    ' min". TauM below uses the same conversion.
    Call UT("TauLong", (THOut.Tau_Long_s / 60.0).ToString("F1") & " min")
    Call UT("Rtv", THOut.Rtv_KW.ToString("F2"))
    Call UT("Ctv", THOut.Ctv_JK.ToString("F1"))
    Call UT("Rtm", THOut.Rtm_KW.ToString("F2"))
    Call UT("Ctm", THOut.Ctm_JK.ToString("F0"))
    Call UT("TauV", THOut.TauV_s.ToString("F1") & " s")
    Call UT("TauM", (THOut.TauM_s / 60.0).ToString("F1") & " min")
    Call UT("R0", THOut.R0_Total_KW.ToString("F2"))

    ' Demag risk warning TextBlock
    If designData.Controls.ContainsKey("ThR_DemagWarn") Then
      Dim warnTb = TryCast(designData.Controls("ThR_DemagWarn"), TextBlock)
      If warnTb IsNot Nothing Then
        warnTb.Text = If(THOut.DemageRisk, "DEMAG RISK — magnet within 10 K of knee", "")
        ' Collapsed rather than hidden, so the empty warning takes no layout space when there is
        ' no risk.
        warnTb.Visibility = If(THOut.DemageRisk, Visibility.Visible, Visibility.Collapsed)
      End If
    End If

    ' The status shows the iteration count on convergence; a run that does not converge still
    ' shows all the values above.
    Call UT("Status", If(THOut.Converged,
                         "Converged in " & CStr(THOut.ConvergedIterations) & " iteration(s)",
                         "Did not converge"))

    '--------------------------------------------------------
    ' 5. Draw cross-section
    '--------------------------------------------------------
    If designData.Controls.ContainsKey("ThCanvas") Then
      ' The cross-section is drawn last, from the same THOut, and is skipped quietly when the tab
      ' has no canvas.
      Dim cv = TryCast(designData.Controls("ThCanvas"), Canvas)
      If cv IsNot Nothing Then DrawThermalCrossSection(cv, designData, THOut)
    End If

  End Sub
End Class
