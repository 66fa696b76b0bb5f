Imports System.Text.Json
Imports FenneLio.BHDataManager
Imports ZenbeDor.Calculations.FEMM.FemmInterface
Imports ZenbeDor.Calculations.FEMM
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Globalization
Imports System.Windows.Threading
Imports System.Text.Json.Serialization
Imports System.Windows.Controls
Imports System.Windows
Imports ZenbeDor.FenneLioExcelImport

Partial Public Class MainWindow
    Inherits Window

    Friend NotInheritable Partial Class ButtonHandlers

        ''' <summary>
        ''' Wires the motor page's buttons to simulation and import work, reaching the window's
        ''' state and helpers through Owner and always taking inputs from DesignSheet. The
        ''' simulate, baseline and import handlers just await the Owner method that does the work.
        ''' The validation, process-test and Le AC handlers first disable and relabel a button and
        ''' read every UI value they need on the UI thread. They then run the slow work inside
        ''' Task.Run and report through a message box and Owner.lblStatus before restoring the
        ''' button. Every handler is Async Sub, so no caller awaits it, and an exception that is not
        ''' caught inside goes to the dispatcher.
        ''' </summary>
        Friend Async Sub SimulateInFemmClick(sender As Object, e As RoutedEventArgs)
            Await Owner.SimulateInFemm(DesignSheet, True, True)
        End Sub

        Friend Async Sub Run8ConfigClick(sender As Object, e As RoutedEventArgs)
            ' Unlike the other delegating handlers, this one hands ResetButton to the Owner method
            ' as well as the panel.
            Await Owner.Run8ConfigBaseline(DesignSheet, ResetButton)
        End Sub

#Region "Validate Fringe Profiles — CCrossSection solid-band fringe probes"

        ''' <summary>
        ''' Runs FEMM validation of the CURRENT motor (Motor tab) with the
        ''' steel material selected on the Motor tab.
        ''' Output: C:\Projects\FenneLioSolution\Diagnostic Files\FringeValidationReport.txt
        ''' </summary>
        Friend Async Sub ValidateFringeClick(sender As Object, e As RoutedEventArgs)
            ' ExportButton serves as the busy indicator for this run; both exit paths below enable
            ' it again and restore its label.
            ExportButton.IsEnabled = False
            ExportButton.Content = "⏳ Validating (4 cases, ~6 min)…"
            Owner.lblStatus.Text = "Fringe profile validation: running 4 FEMM test cases…"

            ' Capture the active steel material name on the UI thread — the
            ' background Task cannot safely poke at Dispatcher / combo box state.
            Dim activeSteelName As String = Nothing
            activeSteelName = Owner.GetComboValue(DesignSheet, "MetalMaterial")
            ' An empty selection stops before any simulation starts; the button was already
            ' disabled above, so it has to be restored here before returning.
            If String.IsNullOrEmpty(activeSteelName) Then
                MessageBox.Show("Select a steel material on the Motor tab first.",
                                "Validate Fringe Profiles", MessageBoxButton.OK, MessageBoxImage.Warning)
                ExportButton.IsEnabled = True
                ExportButton.Content = "🧪 Validate Fringe Profiles"
                Return
            End If
            ' The material record is looked up on the UI thread, and the finished object is
            ' captured by the background lambda so that the task never reads the combo box.
            Dim validation As New FringeValidationContext(Nothing) With {.Material = Owner._bhRepo.GetSteelMaterialByName(activeSteelName)}

            ' The four-case validation runs off the UI thread; the summary string it returns
            ' appears both in the dialog and in the status text.
            Dim report As String = Await Task.Run(AddressOf validation.RunValidation)

            MessageBox.Show(
                $"Validation complete: {report}{vbCrLf}{vbCrLf}" &
                $"Report saved to:{vbCrLf}C:\Projects\FenneLioSolution\Diagnostic Files\FringeValidationReport.txt",
                "Validate Fringe Profiles", MessageBoxButton.OK, MessageBoxImage.Information)

            Owner.lblStatus.Text = $"Fringe validation: {report}"
            ExportButton.IsEnabled = True
            ExportButton.Content = "🧪 Validate Fringe Profiles"
        End Sub

#End Region

        Friend Async Sub ImportExcelClick(sender As Object, e As RoutedEventArgs)
            Await Owner.ImportExcelAndPopulate(DesignSheet)
        End Sub

#Region "Test FEMM Process Management"

        Friend Async Sub TestFemmClick(sender As Object, e As RoutedEventArgs)
            ' LeXfSweepButton serves as the busy indicator while the reference script runs.
            LeXfSweepButton.IsEnabled = False
            LeXfSweepButton.Content = "⏳ Testing…"
            Owner.lblStatus.Text = "FEMM: running reference test script…"

            Dim success As String = Await Task.Run(Function() FemmInterface.RunTestScript())

            ' RunTestScript reports success as an empty or null string; any other text is treated
            ' as the failure message and shown to the user verbatim.
            If String.IsNullOrEmpty(success) Then
                MessageBox.Show("Test script succeeded — FEMM process management is working.",
                                "FEMM Test", MessageBoxButton.OK, MessageBoxImage.Information)
                Owner.lblStatus.Text = "FEMM: test script passed"
            Else
                MessageBox.Show($"Test script failed:{vbCrLf}{success}", "FEMM Test", MessageBoxButton.OK, MessageBoxImage.Error)
                Owner.lblStatus.Text = "FEMM: test script failed"
            End If

            LeXfSweepButton.IsEnabled = True
            LeXfSweepButton.Content = "🧪 Test FEMM"
        End Sub

#End Region

#Region "Le AC frequency-domain test (CYoke)"

        ''' <summary>
        ''' Le AC: FEMM frequency-domain test for CYoke geometry at x = 0 and 1000 Hz.
        ''' Shows the coil inductance together with the coil parameters used.
        ''' </summary>
        Friend Async Sub LeAcTestClick(sender As Object, e As RoutedEventArgs)
            ' The Try wraps every step, so the Finally re-enables SimulateButton and sets its
            ' label to "Le AC" even after an early Return from either guard.
            Try
                ' Only CYoke designs go on, because the geometry below is built from the CYoke Lua
                ' builder's input type.
                If Owner.GetComboValue(DesignSheet, "MotorGeometry") <> "CYoke" Then
                    MessageBox.Show("Le AC test is for CYoke designs (single-point at x = 0).",
                                    "Le AC Test", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
                ' This guard runs before the button is disabled, so returning here leaves the UI
                ' unchanged apart from the message.
                If Owner._bhRepo Is Nothing Then
                    MessageBox.Show("Material database not loaded.", "Le AC Test",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                SimulateButton.IsEnabled = False
                SimulateButton.Content = "⏳ Le…"
                Owner.lblStatus.Text = "FEMM: CYoke Le AC test…"

                ' The frequency is fixed, and it appears in both the dialog and the status text.
                Dim frequencyHz = 1000.0     ' Fixed test frequency (Hz)
                Dim metalMaterial = Owner.GetComboValue(DesignSheet, "MetalMaterial")
                Dim magnetType = Owner.GetComboValue(DesignSheet, "MagnetType")
                ' Temperature stays at 20 when the box is missing, is not a TextBox or holds text
                ' that fails to parse.
                Dim temperature As Double = 20.0
                If DesignSheet.Controls.ContainsKey("FemmTemperature") Then
                    Dim temperatureBox As TextBox = TryCast(DesignSheet.Controls("FemmTemperature"), TextBox)
                    If temperatureBox IsNot Nothing Then
                        ' This parse uses the current culture, whereas the coil OD and turns below
                        ' use the invariant culture.
                        If Not Double.TryParse(temperatureBox.Text, temperature) Then temperature = 20.0
                    End If
                End If

                Dim coilId = Owner.GetNumericValue(DesignSheet, "VCID")

                ' Coil OD and turns are read from computed output labels rather than inputs. Each
                ' stays 0 when its label is absent or null, and becomes 0 when the text does not
                ' parse. Because the parse is invariant, "12.5" reads as 12.5 in any locale.
                Dim coilOd As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso DesignSheet.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("VoiceCoilOD").Text, NumberStyles.Float, CultureInfo.InvariantCulture, coilOd)
                End If

                Dim coilTurns As Double = 0
                If DesignSheet.OutputLabels.ContainsKey("CoilTurns") AndAlso DesignSheet.OutputLabels("CoilTurns") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("CoilTurns").Text, NumberStyles.Float, CultureInfo.InvariantCulture, coilTurns)
                End If

                Dim windingHeight = Owner.GetNumericValue(DesignSheet, "Winding_Height")

                ' Each field is read by its panel key. PVNUM passes through CInt, which rounds
                ' halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
                Dim geometry = New FemmLuaBuilder_CYoke.CYokeGeometryInput() With {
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

                ' Every input is already a local, so the background call touches no controls; only
                ' the simulation itself runs off the UI thread.
                Dim leAc As New LeAcAtX0Context(Nothing) With {
                    .Geometry = geometry, .MagnetType = magnetType, .MetalMaterial = metalMaterial, .Temperature = temperature,
                    .CoilId = coilId, .CoilOd = coilOd, .CoilTurns = coilTurns, .WindingHeight = windingHeight,
                    .FrequencyHz = frequencyHz, .Owner = Me}
                Dim result As LeAcResult = Await Task.Run(AddressOf leAc.RunLeAcAtX0)

                ' Le_H is in henries, and multiplying by 1000 gives millihenries. For example,
                ' 0.0015 H shows as 1.5000 mH in the dialog and 1.500 mH in the status text.
                If result.Success Then
                    MessageBox.Show(
                        $"CYoke Le AC @ {frequencyHz:F0} Hz (x = 0){vbCrLf}{vbCrLf}" &
                        $"Le = {result.Le_H * 1000.0:F4} mH   ({result.Le_H:E3} H){vbCrLf}" &
                        $"λ (Re, Im) = ({result.Re_Lambda:E3}, {result.Im_Lambda:E3}){vbCrLf}" &
                        $"Coil: VCID={coilId:F2}  VCOD={coilOd:F2}  WH={windingHeight:F2}  N={coilTurns:F0}{vbCrLf}{vbCrLf}" &
                        result.DiagnosticStatus,
                        "CYoke Le AC", MessageBoxButton.OK, MessageBoxImage.Information)

                    Owner.lblStatus.Text = $"CYoke Le AC @ {frequencyHz:F0} Hz = {result.Le_H * 1000.0:F3} mH"
                Else
                    ' On failure, DiagnosticStatus carries the explanation, and the status text is
                    ' reduced to a short failed marker.
                    MessageBox.Show($"Le AC test failed:{vbCrLf}{result.DiagnosticStatus}",
                                    "CYoke Le AC", MessageBoxButton.OK, MessageBoxImage.Error)
                    Owner.lblStatus.Text = "CYoke Le AC: failed"
                End If
            Catch ex As Exception
                ' The status text is not touched here, so after an exception it still reads the
                ' running message set before the simulation.
                MessageBox.Show($"Le AC exception:{vbCrLf}{ex.Message}",
                                "CYoke Le AC", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                SimulateButton.IsEnabled = True
                SimulateButton.Content = "Le AC"
            End Try
        End Sub

#End Region

    End Class

End Class
