Imports System.Windows
Imports System.Windows.Controls
Imports FenneLio.Data.Repositories
Imports ZenbeDor.Calculations.FEMM

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Partial Friend NotInheritable Class ButtonHandlers

        ''' <summary>
        ''' Collects cup-yoke geometry, coil and material inputs from the design page, runs an
        ''' inductance sweep over coil position and frequency off the UI thread, writes the points
        ''' to a CSV and shows a two-part summary. The click handler fills a LeXfSweepContext whose
        ''' RunLeXfSweep halves diameters and winding height before calling FemmInterface, and
        ''' reaches the B-H repository through Owner.Owner. LeXfPointFilter holds the target
        ''' position and frequency that its match methods compare against, so the targets must be
        ''' set before the filtered points are enumerated. The other context classes follow the same
        ''' pattern for single-frequency and bias-current runs. FringeControlHandlers turns checkbox
        ''' choices into a profile count and time estimate.
        ''' </summary>
        Friend Async Sub OnLeXfSweepClick(s As Object, e As RoutedEventArgs)
            Try
                Dim sweep As New LeXfSweepContext(Nothing)
                ' RunLeXfSweep reads the repository through Owner.Owner, so Owner must be set
                ' before the sweep runs; the copy constructor never copies it.
                sweep.Owner = Me
                ' Both guards return inside the Try, so the Finally block still runs and resets
                ' the button caption even though it was never changed.
                If Owner.GetComboValue(DesignSheet, "MotorGeometry") <> "CYoke" Then
                    MessageBox.Show("Le(x,f) sweep is for CYoke designs.", "Le(x,f)",
                                    MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
                If Owner._bhRepo Is Nothing Then
                    MessageBox.Show("Material database not loaded.", "Le(x,f)",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                ' Disabling the button while the Await is pending keeps a second click from
                ' starting a concurrent sweep.
                SimulateAltButton.IsEnabled = False
                SimulateAltButton.Content = "⏳ x,f..."
                Owner.lblStatus.Text = "FEMM: CYoke Le(x,f) sweep..."

                sweep.MagnetType = Owner.GetComboValue(DesignSheet, "MagnetType")
                sweep.MetalMaterial = Owner.GetComboValue(DesignSheet, "MetalMaterial")
                ' 20.0 is kept when the FemmTemperature control is absent, is not a TextBox or
                ' holds text that does not parse; TryParse uses the current culture.
                sweep.Temperature = 20.0
                If DesignSheet.Controls.ContainsKey("FemmTemperature") Then
                    Dim tb = TryCast(DesignSheet.Controls("FemmTemperature"), TextBox)
                    If tb IsNot Nothing AndAlso Not Double.TryParse(tb.Text, sweep.Temperature) Then sweep.Temperature = 20.0
                End If
                sweep.VoiceCoilId = Owner.GetNumericValue(DesignSheet, "VCID")
                sweep.VoiceCoilOd = 0
                ' Coil OD and turns come from calculated output labels and are parsed with the
                ' invariant culture. They stay 0 when a label is missing.
                If DesignSheet.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso DesignSheet.OutputLabels("VoiceCoilOD") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("VoiceCoilOD").Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sweep.VoiceCoilOd)
                End If
                sweep.CoilTurns = 0
                If DesignSheet.OutputLabels.ContainsKey("CoilTurns") AndAlso DesignSheet.OutputLabels("CoilTurns") IsNot Nothing Then
                    Double.TryParse(DesignSheet.OutputLabels("CoilTurns").Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sweep.CoilTurns)
                End If
                sweep.WindingHeight = Owner.GetNumericValue(DesignSheet, "Winding_Height")
                ' FPTH is read once because it feeds both the geometry's top disk thickness and
                ' the x-range calculation below.
                Dim fpth As Double = Owner.GetNumericValue(DesignSheet, "FPTH")
                sweep.CupGeometry = New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
                    .TopDiskOD = Owner.GetNumericValue(DesignSheet, "FPOD"),
                    .TopDiskTH = fpth,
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

                ' The range is half the difference between winding height and top plate thickness,
                ' plus 1 mm. For example, a 12 mm winding over a 6 mm plate gives (12 − 6) / 2 + 1
                ' = 4, so the sweep covers −4 to +4 mm.
                sweep.XRange = (sweep.WindingHeight - fpth) / 2.0 + 1.0
                ' A short winding such as 5 mm over an 8 mm plate gives −0.5. Any result below
                ' 0.5, negatives included, is replaced by 1.0, never by 0.5.
                If sweep.XRange < 0.5 Then sweep.XRange = 1.0
                ' With nine samples spread symmetrically around zero, one sample falls near x = 0,
                ' which the first summary section relies on.
                sweep.XSampleCount = 9
                sweep.FrequencyList = New List(Of Double) From {20.0, 100.0, 500.0, 1000.0, 5000.0, 10000.0}

                ' The simulation runs on a pool thread. Execution resumes on the WPF UI thread
                ' after the Await, which makes the label and MessageBox updates below legal.
                Dim res = Await Task.Run(Of FemmInterface.LeXFResult)(AddressOf sweep.RunLeXfSweep)

                If res.Success Then
                    Dim pointFilter As New LeXfPointFilter(Nothing)
                    Dim csvPath = ""
                    Dim csvError As String = Nothing
                    ' The inner Try keeps a failed directory or file write from aborting the
                    ' summary. csvPath stays empty if the failure happens before it is assigned.
                    Try
                        Dim outDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                        If Not System.IO.Directory.Exists(outDir) Then System.IO.Directory.CreateDirectory(outDir)
                        ' The timestamp in the name, down to seconds, gives each run its own file
                        ' instead of overwriting an earlier one.
                        csvPath = System.IO.Path.Combine(outDir, $"CYoke_LeXF_{Date.Now:yyyyMMdd_HHmmss}.csv")
                        Dim sbcsv As New System.Text.StringBuilder()
                        sbcsv.AppendLine("x_mm,f_Hz,L_eff_H,R_L_ohm")
                        For Each pt In res.Points
                            ' Invariant culture keeps the decimal point as "." so commas only
                            ' separate columns. Inductance and resistance use E6 scientific format
                            ' because their magnitudes span decades.
                            sbcsv.AppendLine($"{pt.X_mm.ToString(System.Globalization.CultureInfo.InvariantCulture)},{pt.Freq_Hz.ToString(System.Globalization.CultureInfo.InvariantCulture)},{pt.L_eff_H.ToString("E6", System.Globalization.CultureInfo.InvariantCulture)},{pt.R_L_ohm.ToString("E6", System.Globalization.CultureInfo.InvariantCulture)}")
                        Next
                        System.IO.File.WriteAllText(csvPath, sbcsv.ToString())
                    Catch ex As Exception
                        csvError = ex.Message
                    End Try

                    ' The x nearest zero is taken from the results rather than assumed to be 0.0,
                    ' since sample positions are doubles. An empty point list makes First throw,
                    ' which lands in the outer Catch and shows the exception message.
                    pointFilter.TargetX = res.Points.OrderBy(Function(p) Math.Abs(p.X_mm)).First().X_mm
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendLine("Le(f) at x~0:")
                    ' A freshly constructed filter has no delegate, so this binds the instance
                    ' method. That method reads TargetX at call time, not at binding time.
                    If pointFilter.MatchesXFilter Is Nothing Then
                        pointFilter.MatchesXFilter = AddressOf pointFilter.MatchesTargetX
                    End If
                    ' Where is lazy and runs inside the For Each, after TargetX has been set
                    ' above.
                    For Each pt In res.Points.Where(pointFilter.MatchesXFilter).OrderBy(Function(q) q.Freq_Hz)
                        sb.AppendLine($"   {pt.Freq_Hz,7:F0} Hz : {pt.L_eff_H * 1000:F4} mH   R={pt.R_L_ohm:F3} ohm")
                    Next
                    ' 1000 Hz is used when present. Otherwise the middle entry is chosen by
                    ' integer division, so a five-item list uses index 5 \ 2 = 2.
                    pointFilter.TargetFreq = If(sweep.FrequencyList.Contains(1000.0), 1000.0, sweep.FrequencyList(sweep.FrequencyList.Count \ 2))
                    sb.AppendLine()
                    sb.AppendLine($"Le(x) at {pointFilter.TargetFreq:F0} Hz:")
                    If pointFilter.MatchesFreqFilter Is Nothing Then
                        pointFilter.MatchesFreqFilter = AddressOf pointFilter.MatchesTargetFreq
                    End If
                    For Each pt In res.Points.Where(pointFilter.MatchesFreqFilter).OrderBy(Function(q) q.X_mm)
                        sb.AppendLine($"   x={pt.X_mm,6:F2} mm : {pt.L_eff_H * 1000:F4} mH")
                    Next
                    sb.AppendLine()
                    ' The CSV path is shown only when the write succeeded; otherwise the write
                    ' error is shown.
                    sb.AppendLine(If(csvError Is Nothing, $"{res.Points.Count} points  ->  {csvPath}", $"{res.Points.Count} points, CSV not written: {csvError}"))
                    MessageBox.Show(sb.ToString(), "CYoke Le(x,f)", MessageBoxButton.OK, MessageBoxImage.Information)
                    Owner.lblStatus.Text = If(csvError Is Nothing, $"CYoke Le(x,f): {res.Points.Count} points written", $"CYoke Le(x,f): {res.Points.Count} points, CSV not written")
                Else
                    ' DiagnosticStatus carries the sweep's own failure text; the exception path
                    ' below only covers errors thrown in this handler.
                    MessageBox.Show("Le(x,f) sweep failed:" & vbCrLf & res.DiagnosticStatus,
                                    "CYoke Le(x,f)", MessageBoxButton.OK, MessageBoxImage.Error)
                    Owner.lblStatus.Text = "CYoke Le(x,f): failed"
                End If
            Catch ex As Exception
                MessageBox.Show("Le(x,f) exception:" & vbCrLf & ex.Message,
                                "CYoke Le(x,f)", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' The Finally block restores the button after success, failure, early return or
                ' exception alike.
                SimulateAltButton.IsEnabled = True
                SimulateAltButton.Content = "Le(x,f)"
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Field bag for a single-frequency inductance run near x = 0. Its Run method reads the fields
    ''' on whatever thread calls it.
    ''' </summary>
    Friend NotInheritable Class LeAcAtX0Context
        Public Geometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public CoilId As Double
        Public CoilOd As Double
        Public WindingHeight As Double
        Public CoilTurns As Double
        Public MagnetType As String
        Public MetalMaterial As String
        Public Temperature As Double
        Public FrequencyHz As Double
        ''' <summary>
        ''' Owner is not copied by the constructor and must be set before RunLeAcAtX0, which
        ''' dereferences Owner.Owner.
        ''' </summary>
        Public Owner As ButtonHandlers

        ''' <summary>
        ''' The copy is shallow: Geometry is shared with the source instance.
        ''' </summary>
        Public Sub New(other As LeAcAtX0Context)
            If other IsNot Nothing Then
                Geometry = other.Geometry
                CoilId = other.CoilId
                CoilOd = other.CoilOd
                WindingHeight = other.WindingHeight
                CoilTurns = other.CoilTurns
                MagnetType = other.MagnetType
                MetalMaterial = other.MetalMaterial
                Temperature = other.Temperature
                FrequencyHz = other.FrequencyHz
            End If
        End Sub

        Friend Function RunLeAcAtX0() As FemmInterface.LeAcResult
            ' Diameters and winding height are halved into radii and a half-height. MagnetType
            ' comes before MetalMaterial here, the reverse of the Le(x,f) call, to match this
            ' callee's parameter order.
            Return FemmInterface.RunLeAcAtX0_CYoke(Geometry, CoilId / 2.0, CoilOd / 2.0, WindingHeight / 2.0, CoilTurns, MagnetType, MetalMaterial, Temperature, Owner.Owner._bhRepo, FrequencyHz, 1.0)
        End Function
    End Class

    ''' <summary>
    ''' Every field is read by RunLeXfSweep, so the caller must fill them all before handing the
    ''' method to Task.Run.
    ''' </summary>
    Friend NotInheritable Class LeXfSweepContext
        Public CupGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public VoiceCoilId As Double
        Public VoiceCoilOd As Double
        Public WindingHeight As Double
        Public CoilTurns As Double
        Public MetalMaterial As String
        Public MagnetType As String
        Public Temperature As Double
        ''' <summary>
        ''' XRange is a half-width. The sweep runs from −XRange to +XRange.
        ''' </summary>
        Public XRange As Double
        Public XSampleCount As Integer
        Public FrequencyList As List(Of Double)
        Public Owner As ButtonHandlers

        ''' <summary>
        ''' FrequencyList is copied by reference, so both instances share one list.
        ''' </summary>
        Public Sub New(other As LeXfSweepContext)
            If other IsNot Nothing Then
                CupGeometry = other.CupGeometry
                VoiceCoilId = other.VoiceCoilId
                VoiceCoilOd = other.VoiceCoilOd
                WindingHeight = other.WindingHeight
                CoilTurns = other.CoilTurns
                MetalMaterial = other.MetalMaterial
                MagnetType = other.MagnetType
                Temperature = other.Temperature
                XRange = other.XRange
                XSampleCount = other.XSampleCount
                FrequencyList = other.FrequencyList
            End If
        End Sub

        Friend Function RunLeXfSweep() As FemmInterface.LeXFResult
            ' IDs, OD and winding height are halved here, so callers supply full diameters and the
            ' full winding height.
            Return FemmInterface.RunLeXFSweep_CYoke(CupGeometry, VoiceCoilId / 2.0, VoiceCoilOd / 2.0, WindingHeight / 2.0, CoilTurns, MetalMaterial, MagnetType, Temperature, Owner.Owner._bhRepo, -XRange, XRange, XSampleCount, FrequencyList, 1.0)
        End Function
    End Class

    ''' <summary>
    ''' Holds the targets and delegates used to pick one slice of the Le(x,f) grid. The delegates
    ''' are not copied by the constructor.
    ''' </summary>
    Friend NotInheritable Class LeXfPointFilter
        Public TargetX As Double
        Public TargetFreq As Double
        Public MatchesXFilter As Func(Of FemmInterface.LeXFPoint, Boolean)
        Public MatchesFreqFilter As Func(Of FemmInterface.LeXFPoint, Boolean)

        Public Sub New(other As LeXfPointFilter)
            If other IsNot Nothing Then
                TargetX = other.TargetX
                TargetFreq = other.TargetFreq
            End If
        End Sub

        Friend Function MatchesTargetX(q As FemmInterface.LeXFPoint) As Boolean
            ' A 0.001 tolerance is used instead of equality, so an x that drifted by
            ' floating-point rounding still matches.
            Return Math.Abs(q.X_mm - TargetX) < 0.001
        End Function

        Friend Function MatchesTargetFreq(q As FemmInterface.LeXFPoint) As Boolean
            Return Math.Abs(q.Freq_Hz - TargetFreq) < 0.001
        End Function
    End Class

    ''' <summary>
    ''' Bias-current counterpart of LeXfSweepContext: the sweep axes are the frequencies and bias
    ''' currents instead of position.
    ''' </summary>
    Friend NotInheritable Class LeISweepContext
        Public CupGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public VoiceCoilId As Double
        Public VoiceCoilOd As Double
        Public WindingHeight As Double
        Public CoilTurns As Double
        Public MetalMaterial As String
        Public MagnetType As String
        Public Temperature As Double
        ''' <summary>
        ''' Both lists are passed to the sweep as given and are shared by reference through the copy
        ''' constructor.
        ''' </summary>
        Public Frequencies As List(Of Double)
        Public BiasCurrents As List(Of Double)
        Public Owner As ButtonHandlers

        Public Sub New(other As LeISweepContext)
            If other IsNot Nothing Then
                CupGeometry = other.CupGeometry
                VoiceCoilId = other.VoiceCoilId
                VoiceCoilOd = other.VoiceCoilOd
                WindingHeight = other.WindingHeight
                CoilTurns = other.CoilTurns
                MetalMaterial = other.MetalMaterial
                MagnetType = other.MagnetType
                Temperature = other.Temperature
                Frequencies = other.Frequencies
                BiasCurrents = other.BiasCurrents
            End If
        End Sub

        Friend Function RunLeIfSweep() As FemmInterface.LeIFResult
            ' Radii and half-height are derived exactly as in the Le(x,f) sweep; the repository
            ' again comes through Owner.Owner, so Owner must be set first.
            Return FemmInterface.RunLeIFSweep_CYoke(CupGeometry, VoiceCoilId / 2.0, VoiceCoilOd / 2.0, WindingHeight / 2.0, CoilTurns, MetalMaterial, MagnetType, Temperature, Owner.Owner._bhRepo, Frequencies, BiasCurrents, 1.0)
        End Function
    End Class

    ''' <summary>
    ''' Same matching scheme as LeXfPointFilter, with tolerance-based comparisons on frequency and
    ''' bias current.
    ''' </summary>
    Friend NotInheritable Class LeIfPointFilter
        Public TargetFreq As Double
        Public TargetBias As Double
        Public MatchesFreqFilter As Func(Of FemmInterface.LeIFPoint, Boolean)
        Public MatchesBiasFilter As Func(Of FemmInterface.LeIFPoint, Boolean)

        Public Sub New(other As LeIfPointFilter)
            If other IsNot Nothing Then
                TargetFreq = other.TargetFreq
                TargetBias = other.TargetBias
            End If
        End Sub

        Friend Function MatchesTargetFreq(q As FemmInterface.LeIFPoint) As Boolean
            Return Math.Abs(q.Freq_Hz - TargetFreq) < 0.001
        End Function

        Friend Function MatchesTargetBias(q As FemmInterface.LeIFPoint) As Boolean
            ' Bias values are compared within 0.001 A, so a stored 0.5 matches a target of 0.5004.
            Return Math.Abs(q.Bias_A - TargetBias) < 0.001
        End Function
    End Class

    ''' <summary>
    ''' Wraps one material so its validation can be started through a parameterless method.
    ''' </summary>
    Friend NotInheritable Class FringeValidationContext
        Public Material As SteelBHMaterial

        Public Sub New(other As FringeValidationContext)
            If other IsNot Nothing Then
                Material = other.Material
            End If
        End Sub

        Friend Function RunValidation() As String
            ' The report string comes from FringeProfileBuilder unchanged.
            Return FringeProfileBuilder.RunValidation(Material)
        End Function
    End Class

    Partial Friend NotInheritable Class FringeControlHandlers
        ''' <summary>
        ''' Keys are profile values; only the checked boxes count toward the estimate.
        ''' </summary>
        Public ProfileCheckBoxes As Dictionary(Of Double, CheckBox)
        Public Sat80CheckBox As CheckBox
        Public Sat100CheckBox As CheckBox
        Public Sat120CheckBox As CheckBox
        Public TPoleCheckBox As CheckBox
        Public ProfileCountText As TextBlock
        ''' <summary>
        ''' Every event handler below only invokes this action, so it must be assigned before any
        ''' handler fires.
        ''' </summary>
        Public RefreshAction As Action
        Public DbStatusText As TextBlock
        Public ProfileProgressBar As ProgressBar
        Public ModeComboBox As ComboBox
        Public CalculateButton As Button
        Public CancelSweepButton As Button
        Public BrowseButton As Button
        Public InfoText As TextBlock
        Public HintText As TextBlock
        Public ClearAction As Action
        Public Owner As MainWindow
        Public FlagCheckChangedHandler As RoutedEventHandler
        Public ButtonClickHandler As RoutedEventHandler

        ''' <summary>
        ''' The copy omits Owner and both handler delegates; those must be set separately.
        ''' </summary>
        Public Sub New(other As FringeControlHandlers)
            If other IsNot Nothing Then
                ProfileCheckBoxes = other.ProfileCheckBoxes
                Sat80CheckBox = other.Sat80CheckBox
                Sat100CheckBox = other.Sat100CheckBox
                Sat120CheckBox = other.Sat120CheckBox
                TPoleCheckBox = other.TPoleCheckBox
                ProfileCountText = other.ProfileCountText
                RefreshAction = other.RefreshAction
                DbStatusText = other.DbStatusText
                ProfileProgressBar = other.ProfileProgressBar
                ModeComboBox = other.ModeComboBox
                CalculateButton = other.CalculateButton
                CancelSweepButton = other.CancelSweepButton
                BrowseButton = other.BrowseButton
                InfoText = other.InfoText
                HintText = other.HintText
                ClearAction = other.ClearAction
            End If
        End Sub

        Friend Sub UpdateProfileCount()
            ' n counts checked profile boxes; with none checked, the total and hours below are 0.
            Dim n = ProfileCheckBoxes.Where(Function(kv) CBool(kv.Value.IsChecked)).Count()
            ' models starts at 1 and adds one per checked flag. An unchecked or indeterminate box
            ' counts 0, because a Nothing condition in If is treated as False.
            Dim models = 1 + If(Sat80CheckBox.IsChecked, 1, 0) + If(Sat100CheckBox.IsChecked, 1, 0) + If(Sat120CheckBox.IsChecked, 1, 0)
            ' Checking TPole multiplies the workload by 11; otherwise the factor is 1.
            Dim bz As Integer = If(TPoleCheckBox.IsChecked, 11, 1)
            ' Example: 3 profiles checked, 80% and 120% on, TPole on gives 3 × 18 × 9 × 3 × 11 =
            ' 16,038.
            Dim total = n * 18 * 9 * models * bz
            ' At 13 s each, 16,038 profiles take 16,038 × 13 / 3600 ≈ 57.9 h, shown with one
            ' decimal.
            Dim hours = total * 13.0 / 3600.0
            ProfileCountText.Text = $"{total:N0} profiles {ChrW(215)} ~13 s {ChrW(8776)} {hours:F1} h"
        End Sub

        Friend Sub OnFirstOptionChanged(s As Object, e As RoutedEventArgs)
            ' Each option handler delegates to RefreshAction, so refresh logic lives in one place
            ' and no handler keeps its own state.
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnSecondOptionChanged(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnThirdOptionChanged(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnFourthOptionChanged(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnCalculateClick(s As Object, e As RoutedEventArgs)
            ' Calculate, clear, browse, refresh, export and reset clicks also only invoke
            ' RefreshAction; none of them starts work themselves.
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnClearClick(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnBrowseClick(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnRefreshClick(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnExportClick(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub

        Friend Sub OnResetClick(s As Object, e As RoutedEventArgs)
            RefreshAction.Invoke()
        End Sub
    End Class

End Class
