Imports System.Text
Imports ZenbeDor.Calculations.FEMM
Imports System.Threading.Tasks

Partial Public Class MainWindow
    Inherits Window

    Partial Friend NotInheritable Class ButtonHandlers

        ''' <summary>
        ''' Copies the sheet and the button references from another instance; with Nothing every
        ''' field keeps its default of Nothing.
        ''' </summary>
        Public Sub New(other As ButtonHandlers)
            If other IsNot Nothing Then
                DesignSheet = other.DesignSheet
                LeXfSweepButton = other.LeXfSweepButton
                SimulateButton = other.SimulateButton
                SimulateAltButton = other.SimulateAltButton
                LeISweepButton = other.LeISweepButton
                ResetButton = other.ResetButton
                ExportButton = other.ExportButton
            End If
        End Sub

        ' --------------------------------------------------------------------------
        ' BOT SIMULATION EVENT HANDLERS
        ' --------------------------------------------------------------------------

        Friend Async Sub OnSimulateClick(sender As Object, e As RoutedEventArgs)
            ' The second and third flags passed to SimulateInFemm are both False here; the
            ' alternate handler below differs only in passing True as the second.
            Await Owner.SimulateInFemm(DesignSheet, False, False)
        End Sub

        Friend Async Sub OnSimulateAltClick(sender As Object, e As RoutedEventArgs)
            ' Exceptions from the awaited call are not caught in this Async Sub and so are not
            ' turned into a message box as they are in the sweep handlers.
            Await Owner.SimulateInFemm(DesignSheet, True, False)
        End Sub

        ' --------------------------------------------------------------------------
        ' Le(x,f) campaign (CYoke, Single Pole)
        ' --------------------------------------------------------------------------
        Friend Sub OnLeXfSweepClick2(sender As Object, e As RoutedEventArgs)
            ' Any exception while reading inputs or building the dialog is reported in a message
            ' box instead of reaching the dispatcher.
            Try
                ' The string comparison is exact, so any geometry value other than "CYoke" stops
                ' here before the material check.
                If Owner.GetComboValue(DesignSheet, "MotorGeometry") <> "CYoke" Then
                    MessageBox.Show("Le(x,f) campaign is for CYoke designs.", "Le(x,f) Sweep",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If

                ' The campaign window needs the B-H repository, so without it nothing else is
                ' read.
                If Owner._bhRepo Is Nothing Then
                    MessageBox.Show("Material database not loaded.", "Le(x,f) Sweep",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                Dim magnetType As String = Owner.GetComboValue(DesignSheet, "MagnetType")
                Dim metalMaterial As String = Owner.GetComboValue(DesignSheet, "MetalMaterial")

                ' 20 °C applies when the sheet has no FemmTemperature text box or its text does
                ' not parse. This parse uses the current culture, unlike the label parses below.
                Dim temperatureC As Double = 20.0
                If DesignSheet.Controls.ContainsKey("FemmTemperature") Then
                    Dim tb = TryCast(DesignSheet.Controls("FemmTemperature"), TextBox)
                    If tb IsNot Nothing AndAlso Not Double.TryParse(tb.Text, temperatureC) Then temperatureC = 20.0
                End If

                Dim VoiceCoilID As Double = Owner.GetNumericValue(DesignSheet, "VCID")

                ' The outer diameter and the turn count come from computed output labels rather
                ' than inputs, parsed with the invariant culture; a missing label or unparseable
                ' text leaves 0.
                Dim vcOD_mm As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso
                   DesignSheet.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("VoiceCoilOD").Text,
                                    System.Globalization.NumberStyles.Float,
                                    System.Globalization.CultureInfo.InvariantCulture, vcOD_mm)
                End If

                Dim turns As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("CoilTurns") AndAlso
                   DesignSheet.OutputLabels("CoilTurns") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("CoilTurns").Text,
                                    System.Globalization.NumberStyles.Float,
                                    System.Globalization.CultureInfo.InvariantCulture, turns)
                End If

                Dim windingHeight_mm As Double = Owner.GetNumericValue(DesignSheet, "Winding_Height")
                Dim magnetHeight As Double = Owner.GetNumericValue(DesignSheet, "MGTH")

                ' CInt on the vent count rounds to even, so a value of 2.5 becomes 2 and 3.5
                ' becomes 4.
                Dim geomInput As New Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput() With {
                    .TopDiskOD = Owner.GetNumericValue(DesignSheet, "FPOD"),
                    .TopDiskTH = Owner.GetNumericValue(DesignSheet, "FPTH"),
                    .MagnetOD = Owner.GetNumericValue(DesignSheet, "MGOD"),
                    .MagnetID = Owner.GetNumericValue(DesignSheet, "MGID"),
                    .MagnetHeight = magnetHeight,
                    .CupID = Owner.GetNumericValue(DesignSheet, "CyokeID"),
                    .WallTH = Owner.GetNumericValue(DesignSheet, "WallTH"),
                    .WasherID = Owner.GetNumericValue(DesignSheet, "WasherID"),
                    .FloorTH = Owner.GetNumericValue(DesignSheet, "BPTH"),
                    .WasherTH = Owner.GetNumericValue(DesignSheet, "WasherTH"),
                    .WasherOD = Owner.GetNumericValue(DesignSheet, "WasherOD"),
                    .HasExtensionFeature = Owner.CupConfigHasExtension(DesignSheet),
                    .HasIncutFeature = Owner.CupConfigHasIncut(DesignSheet),
                    .HasFlangeFeature = Owner.CupConfigHasFlange(DesignSheet),
                    .PerimeterVentDiameter = Owner.GetNumericValue(DesignSheet, "PVDIA"),
                    .PerimeterVentCount = CInt(Owner.GetNumericValue(DesignSheet, "PVNUM"))
                }

                ' The inner diameter, outer diameter and winding height are all halved before
                ' being passed, e.g. VCID 25.4 mm arrives as 12.7.
                Dim dlg As New CYokeLeXFCampaignWindow(geomInput,
                                                  VoiceCoilID / 2.0,
                                                  vcOD_mm / 2.0,
                                                  windingHeight_mm / 2.0,
                                                  turns,
                                                  metalMaterial,
                                                  magnetType,
                                                  temperatureC,
                                                  Owner._bhRepo) With {
                    .Owner = Owner
                }
                ' The modal call blocks this handler until the campaign window closes; setting
                ' Owner keeps the dialog centred on and above the main window.
                dlg.ShowDialog()

            Catch ex As Exception
                MessageBox.Show("Le(x,f) Sweep error:" & vbCrLf & ex.Message,
                                "Le(x,f) Sweep", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub


        ''' <summary>
        ''' Sweep Le(I,f) on a CYoke, single-pole design for a set of bias
        ''' currents and a fixed frequency schedule.
        ''' </summary>
        Friend Async Sub OnLeISweepClick(sender As Object, e As RoutedEventArgs)
            ' The Finally block runs even on the early Returns below, so the button caption is
            ' reset to "Le(I)" even when the sweep never started.
            Try
                ' ---- Preconditions --------------------------------------------------
                If Owner.GetComboValue(DesignSheet, "MotorGeometry") <> "CYoke" Then
                    MessageBox.Show("Le(I) sweep is for CYoke designs.", "Le(I)",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If

                If Owner._bhRepo Is Nothing Then
                    MessageBox.Show("Material database not loaded.", "Le(I)",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                ' ---- Gather parameters from UI (same pattern as OnLeXfSweepClick2)
                Dim biasInput As String = InputBox(
                    "Bias currents in Amps, comma-separated (signed):",
                    "CYoke Le(I) sweep", "-6,-4,-2,-1,0,1,2,4,6")
                ' Cancelling the InputBox returns an empty string, so cancel and a blank entry
                ' both end the handler quietly.
                If String.IsNullOrWhiteSpace(biasInput) Then Return

                ' Tokens that fail invariant-culture parsing are dropped silently and duplicates
                ' are kept, e.g. "1, x, 2, 2" gives [1, 2, 2].
                Dim bias_A As New List(Of Double)
                For Each p In biasInput.Split(","c)
                    Dim x As Double
                    If Double.TryParse(p.Trim(), System.Globalization.NumberStyles.Float,
                                       System.Globalization.CultureInfo.InvariantCulture, x) Then
                        bias_A.Add(x)
                    End If
                Next
                If bias_A.Count = 0 Then
                    MessageBox.Show("No parseable bias currents.", "Le(I)",
                                    MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If

                ' Disabling the button before the Await stops a second click from starting an
                ' overlapping sweep while the first is still running.
                LeISweepButton.IsEnabled = False
                LeISweepButton.Content = "⏳ I..."
                Owner.lblStatus.Text = "FEMM: CYoke Le(I,f) sweep..."

                Dim magnetType As String = Owner.GetComboValue(DesignSheet, "MagnetType")
                Dim metalMaterial As String = Owner.GetComboValue(DesignSheet, "MetalMaterial")

                ' Same temperature rule as the campaign handler: default 20 °C, kept if the text
                ' box holds unparseable text.
                Dim temperatureC As Double = 20.0
                If DesignSheet.Controls.ContainsKey("FemmTemperature") Then
                    Dim tb = TryCast(DesignSheet.Controls("FemmTemperature"), TextBox)
                    If tb IsNot Nothing AndAlso Not Double.TryParse(tb.Text, temperatureC) Then temperatureC = 20.0
                End If

                Dim VoiceCoilID As Double = Owner.GetNumericValue(DesignSheet, "VCID")
                Dim vcOD_mm As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso
                   DesignSheet.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("VoiceCoilOD").Text,
                                    System.Globalization.NumberStyles.Float,
                                    System.Globalization.CultureInfo.InvariantCulture, vcOD_mm)
                End If
                Dim turns As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("CoilTurns") AndAlso
                   DesignSheet.OutputLabels("CoilTurns") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("CoilTurns").Text,
                                    System.Globalization.NumberStyles.Float,
                                    System.Globalization.CultureInfo.InvariantCulture, turns)
                End If
                Dim windingHeight_mm As Double = Owner.GetNumericValue(DesignSheet, "Winding_Height")

                Dim geomInput As New Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput() With {
                    .TopDiskOD = Owner.GetNumericValue(DesignSheet, "FPOD"),
                    .TopDiskTH = Owner.GetNumericValue(DesignSheet, "FPTH"),
                    .MagnetOD = Owner.GetNumericValue(DesignSheet, "MGOD"),
                    .MagnetID = Owner.GetNumericValue(DesignSheet, "MGID"),
                    .MagnetHeight = Owner.GetNumericValue(DesignSheet, "MGTH"),
                    .CupID = Owner.GetNumericValue(DesignSheet, "CyokeID"),
                    .WallTH = Owner.GetNumericValue(DesignSheet, "WallTH"),
                    .WasherID = Owner.GetNumericValue(DesignSheet, "WasherID"),
                    .FloorTH = Owner.GetNumericValue(DesignSheet, "BPTH"),
                    .WasherTH = Owner.GetNumericValue(DesignSheet, "WasherTH"),
                    .WasherOD = Owner.GetNumericValue(DesignSheet, "WasherOD"),
                    .HasExtensionFeature = Owner.CupConfigHasExtension(DesignSheet),
                    .HasIncutFeature = Owner.CupConfigHasIncut(DesignSheet),
                    .HasFlangeFeature = Owner.CupConfigHasFlange(DesignSheet),
                    .PerimeterVentDiameter = Owner.GetNumericValue(DesignSheet, "PVDIA"),
                    .PerimeterVentCount = CInt(Owner.GetNumericValue(DesignSheet, "PVNUM"))
                }

                ' Frequencies: reuse what single-phase L(f) uses for CYoke.
                Dim freqSchedule_Hz As New List(Of Double) From {20, 100, 500, 1000, 5000, 10000}

                ' The sweep runs on a pool thread; the Await resumes on the UI thread, which is
                ' why the label and message box updates after it need no dispatching.
                Dim res As FemmInterface.LeIFResult = Await Task.Run(Function()
                                                                         Return FemmInterface.RunCYokeLeIFSweep_PrepareFemm(
                                                                             geometryInput:=geomInput,
                                                                             VoiceCoilID_mm:=VoiceCoilID / 2,
                                                                             VcOD_mm:=vcOD_mm / 2,
                                                                             windingHeight_mm:=windingHeight_mm / 2,
                                                                             coilTurns:=turns,
                                                                             metalMaterial:=metalMaterial,
                                                                             magnetType:=magnetType,
                                                                             temperature_C:=temperatureC,
                                                                             repo:=Owner._bhRepo,
                                                                             bias_A:=bias_A,
                                                                             freqSchedule_Hz:=freqSchedule_Hz)
                                                                     End Function)

                ' On failure no CSV is written and only DiagnosticStatus is shown.
                If res.Success Then
                    ' ---- Write the raw CSV to disk for offline plotting --------------
                    Dim csvPath As String = ""
                    Dim csvError As String = Nothing
                    Try
                        ' The directory is created if missing; an error here or in writing is
                        ' kept in csvError by the Catch below.
                        Dim outDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                        If Not System.IO.Directory.Exists(outDir) Then System.IO.Directory.CreateDirectory(outDir)
                        ' The name carries the time to the second, so two sweeps finishing in the
                        ' same second write to the same file, and the later one replaces the
                        ' earlier.
                        csvPath = System.IO.Path.Combine(outDir, $"CYoke_LeIF_{DateTime.Now:yyyyMMdd_HHmmss}.csv")

                        Dim sb As New System.Text.StringBuilder()
                        ' Bias and frequency use the invariant round-trip form; inductance and
                        ' resistance use six-digit scientific notation, e.g. 1.234568E-003.
                        sb.AppendLine("bias_A,f_Hz,L_inc_H,R_L_ohm")
                        For Each p In res.Points
                            sb.AppendLine($"{p.Bias_A.ToString(System.Globalization.CultureInfo.InvariantCulture)}," &
                                          $"{p.Freq_Hz.ToString(System.Globalization.CultureInfo.InvariantCulture)}," &
                                          $"{p.L_inc_H.ToString("E6", System.Globalization.CultureInfo.InvariantCulture)}," &
                                          $"{p.R_L_ohm.ToString("E6", System.Globalization.CultureInfo.InvariantCulture)}")
                        Next
                        System.IO.File.WriteAllText(csvPath, sb.ToString())
                    Catch ex As Exception
                        ' Diagnostic file is best-effort; do not fail the run if it doesn't save.
                        csvError = ex.Message
                    End Try

                    ' ---- Console summary with two curves -----------------------------
                    ' Curve A: L_inc vs i at one frequency (near 1 kHz), all bias currents
                    ' Curve B: L_inc vs f at one bias (smallest |I|), all frequencies
                    ' Both displayed as compact tables.

                    ' Choose 1000 Hz for curve A; fall back to the middle of the schedule
                    ' if 1000 isn't present.
                    Dim fA As Double
                    ' With the fixed schedule 1000 Hz is always present; the fallback picks index
                    ' Count \ 2, which for the six entries here is index 3.
                    If freqSchedule_Hz.Contains(1000) Then
                        fA = 1000
                    Else
                        ' Integer division picks the upper middle of an even-length list.
                        fA = freqSchedule_Hz(freqSchedule_Hz.Count \ 2)
                    End If

                    Dim sum As New System.Text.StringBuilder()
                    sum.AppendLine($"L_inc(I) at {fA:F0} Hz:")
                    ' The exact equality filter works because the frequencies are the schedule's
                    ' own values; a bias with no point at fA simply has no row.
                    For Each p In (From q As Calculations.FEMM.FemmInterface.LeIFPoint In res.Points
                                   Where q.Freq_Hz = fA
                                   Order By q.Bias_A)
                        ' Henries are shown as millihenries, e.g. 0.00123 H prints as 1.2300 mH;
                        ' the bias is right-aligned in six characters.
                        sum.AppendLine($"   I={p.Bias_A,6:F2} A : {p.L_inc_H * 1000.0:F4} mH")
                    Next
                    sum.AppendLine()

                    ' Choose the computed point with the smallest |I| for curve B.
                    Dim iB As Double = (From q As Calculations.FEMM.FemmInterface.LeIFPoint In res.Points
                                        Order By Math.Abs(q.Bias_A)).First().Bias_A

                    ' iB is the first point after a stable sort on |Bias_A|, so with -1 and 1 but
                    ' no 0, whichever comes first in res.Points wins. With no points First throws
                    ' and the outer Catch reports it.
                    sum.AppendLine($"L_inc(f) at I={iB:F2} A:")
                    ' Every point sharing that exact bias is listed, in rising frequency order,
                    ' with its resistance.
                    For Each p In (From q As Calculations.FEMM.FemmInterface.LeIFPoint In res.Points
                                   Where q.Bias_A = iB
                                   Order By q.Freq_Hz)
                        sum.AppendLine($"   {p.Freq_Hz,7:F0} Hz : {p.L_inc_H * 1000.0:F4} mH   R={p.R_L_ohm:F3} ohm")
                    Next
                    sum.AppendLine()
                    ' The count covers all points, not just the two slices shown above.
                    sum.AppendLine(If(csvError Is Nothing, $"{res.Points.Count} points  ->  {csvPath}", $"{res.Points.Count} points, CSV not written: {csvError}"))

                    MessageBox.Show(sum.ToString(), "CYoke Le(I,f)", MessageBoxButton.OK, MessageBoxImage.Information)
                    Owner.lblStatus.Text = If(csvError Is Nothing, $"CYoke Le(I,f): {res.Points.Count} points written", $"CYoke Le(I,f): {res.Points.Count} points, CSV not written")
                Else
                    ' The success and failure paths each set their own status text; the Catch
                    ' below leaves the status from the start of the sweep.
                    MessageBox.Show("Le(I,f) sweep failed:" & vbCrLf & res.DiagnosticStatus,
                                    "CYoke Le(I,f)", MessageBoxButton.OK, MessageBoxImage.Error)
                    Owner.lblStatus.Text = "CYoke Le(I,f): failed"
                End If

            Catch ex As Exception
                ' Exceptions include the empty-points case from First as well as solver or UI
                ' errors.
                MessageBox.Show("Le(I,f) exception:" & vbCrLf & ex.Message,
                                "CYoke Le(I,f)", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' Restoring here covers the success, failure, exception and early-return paths
                ' alike.
                LeISweepButton.IsEnabled = True
                LeISweepButton.Content = "Le(I)"
            End Try
        End Sub

    End Class

End Class
