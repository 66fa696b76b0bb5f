Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Models
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ' ── Lx & Fi / Lc(i) Shorting Ring Study: button handlers ──────────────
    Partial Friend NotInheritable Class ClickHandlers

        ''' <summary>
        ''' Runs the shorting-ring campaign. Buttons are locked, the previous log and result rows
        ''' are cleared, and the grid is detached before the run starts. The Finally block restores
        ''' the controls whether the campaign finishes or throws.
        ''' </summary>
        Friend Async Sub RunLiCampaignClick(ByVal s As Object, ByVal e As RoutedEventArgs)

            ' GeometryCheck, Cancel, Export, Run and Clear are disabled for the whole run, and
            ' Browse is switched on. The Finally block later reverses each of these settings.
            GeometryCheckButton.IsEnabled = False
            CancelButton.IsEnabled = False
            ExportCsvButton.IsEnabled = False
            RunButton.IsEnabled = False
            ClearButton.IsEnabled = False
            BrowseButton.IsEnabled = True
            ' Clearing CommentLines and ResultRows before the await means the owner fills fresh
            ' collections. A run that fails early therefore leaves an empty table rather than
            ' stale rows.
            CommentLines.Clear()
            ResultRows.Clear()
            ' Detaching ItemsSource unbinds the grid while its rows are cleared. ResultGrid is
            ' passed to the owner below, so the run can rebind it.
            ResultGrid.ItemsSource = Nothing

            Try
                ' When a combo has no selection, "1006 Steel" and "C1" are sent as defaults, so
                ' the owner never receives Nothing for material or circuit.
                Await Owner.RunLiCampaignAsync(DesignData,
                    If(MaterialCombo.SelectedItem?.ToString(), "1006 Steel"),
                    If(CircuitCombo.SelectedItem?.ToString(), "C1"),
                    StatusLabel, ResultGrid, CommentLines, ResultRows)
            Finally
                ' This runs on success, on exception and on the early Return in the sweep handler.
                ' It puts every button back to its idle state.
                GeometryCheckButton.IsEnabled = True
                CancelButton.IsEnabled = True
                ExportCsvButton.IsEnabled = True
                RunButton.IsEnabled = True
                BrowseButton.IsEnabled = False
                ' Clear is only offered when the run actually produced rows. An empty or failed
                ' run leaves it disabled.
                ClearButton.IsEnabled = ResultRows.Count > 0
            End Try
        End Sub

        ''' <summary>
        ''' Runs the probe check with the same lock, clear and restore pattern as the campaign. The
        ''' frequency and step boxes are passed as raw text, so the owner parses and validates them.
        ''' </summary>
        Friend Async Sub RunLiProbeVerifyClick(ByVal s As Object, ByVal e As RoutedEventArgs)

            GeometryCheckButton.IsEnabled = False
            CancelButton.IsEnabled = False
            ExportCsvButton.IsEnabled = False
            RunButton.IsEnabled = False
            ClearButton.IsEnabled = False
            BrowseButton.IsEnabled = True
            CommentLines.Clear()
            ResultRows.Clear()
            ResultGrid.ItemsSource = Nothing

            Try
                ' ShowDetailsCheck.IsChecked is a nullable Boolean, and .Value throws if the box
                ' is in the indeterminate state. The checkbox must therefore hold True or False.
                Await Owner.RunLiProbeVerifyAsync(DesignData,
                    If(MaterialCombo.SelectedItem?.ToString(), "1006 Steel"),
                    If(CircuitCombo.SelectedItem?.ToString(), "C1"),
                    ShowDetailsCheck.IsChecked.Value,
                    StartFreqBox.Text, StopFreqBox.Text, StepBox.Text,
                    StatusLabel, ResultGrid, CommentLines, ResultRows)
            Finally
                GeometryCheckButton.IsEnabled = True
                CancelButton.IsEnabled = True
                ExportCsvButton.IsEnabled = True
                RunButton.IsEnabled = True
                BrowseButton.IsEnabled = False
                ClearButton.IsEnabled = ResultRows.Count > 0
            End Try
        End Sub

        ''' <summary>
        ''' Runs either one Lx &amp; Fi sweep or a whole case matrix, depending on UnitCombo. The
        ''' button locking and restore are identical to the other two handlers.
        ''' </summary>
        Friend Async Sub RunLxFISweepClick(ByVal s As Object, ByVal e As RoutedEventArgs)

            GeometryCheckButton.IsEnabled = False
            CancelButton.IsEnabled = False
            ExportCsvButton.IsEnabled = False
            RunButton.IsEnabled = False
            ClearButton.IsEnabled = False
            BrowseButton.IsEnabled = True
            CommentLines.Clear()
            ResultRows.Clear()
            ResultGrid.ItemsSource = Nothing

            Try
                ' With no unit selected, the handler falls back to "Single case". Every other
                ' selection text is treated as a matrix mode and passed on to
                ' BuildLxFIMatrixCases.
                Dim selectedFenneLio As String = If(UnitCombo.SelectedItem?.ToString(), "Single case")

                ' The comparison is exact and case-sensitive. Any combo text other than "Single
                ' case", including a near match, takes the matrix branch.
                If selectedFenneLio = "Single case" Then
                    ' The single-case path passes ShowDetailsCheck and the coil and size boxes as
                    ' text. The matrix path below omits ShowDetailsCheck.
                    Await Owner.RunLxFISweepAsync(DesignData,
                        If(MaterialCombo.SelectedItem?.ToString(), "1006 Steel"),
                        If(CircuitCombo.SelectedItem?.ToString(), "C1"),
                        AutoRangeCheck.IsChecked.Value,
                        ShowDetailsCheck.IsChecked.Value,
                        CoilTurnsBox.Text, WireDiameterBox.Text, LengthBox.Text,
                        WidthBox.Text, HeightBox.Text,
                        StatusLabel, ResultGrid, CommentLines, ResultRows)
                Else
                    ' statusMsg starts empty. It is shown on the status label only when
                    ' BuildLxFIMatrixCases returns Nothing.
                    Dim statusMsg As String = ""
                    Dim cases As List(Of LxFIMatrixCase) = Owner.BuildLxFIMatrixCases(
                        selectedFenneLio,
                        GapBox.Text, OffsetBox.Text,
                        UseSymmetryCheck.IsChecked.Value, ShowMeshCheck.IsChecked.Value,
                        MaterialMuBox.Text, SaveResultsCheck.IsChecked.Value,
                        statusMsg)
                    ' Nothing from the builder means the matrix inputs were rejected. The run
                    ' stops before any simulation, and statusMsg is the only feedback the user
                    ' sees.
                    If cases Is Nothing Then
                        StatusLabel.Text = statusMsg
                        ' Returning from inside Try still runs the Finally block, so the buttons
                        ' are re-enabled even though no simulation ran.
                        Return
                    End If
                    ' The built case list goes to RunLxFIMatrixAsync together with the same
                    ' material, circuit and coil inputs as the single-case path.
                    Await Owner.RunLxFIMatrixAsync(DesignData, cases,
                        If(MaterialCombo.SelectedItem?.ToString(), "1006 Steel"),
                        If(CircuitCombo.SelectedItem?.ToString(), "C1"),
                        AutoRangeCheck.IsChecked.Value,
                        CoilTurnsBox.Text, WireDiameterBox.Text, LengthBox.Text,
                        WidthBox.Text, HeightBox.Text,
                        StatusLabel, ResultGrid, CommentLines, ResultRows)
                End If

            Finally
                GeometryCheckButton.IsEnabled = True
                CancelButton.IsEnabled = True
                ExportCsvButton.IsEnabled = True
                RunButton.IsEnabled = True
                BrowseButton.IsEnabled = False
                ClearButton.IsEnabled = ResultRows.Count > 0
            End Try
        End Sub

    End Class

    ' ── Lx & Fi matrix cases ───────────────────────────────────────────────
    Friend NotInheritable Class CYokeMatrixCaseContext
        ''' <summary>
        ''' Holds everything one C-yoke matrix case needs. ShortingData must be set before
        ''' RunCYokeSweep, which reads its Ranges and Options chain.
        ''' </summary>
        Public CYokeGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public FirstValue As Double
        Public SecondValue As Double
        Public ThirdValue As Double
        Public FourthValue As Double
        ''' <summary>
        ''' This is a reference to a List. Copies made through the constructor share the same list,
        ''' so editing one case's SweepList changes the other.
        ''' </summary>
        Public SweepList As List(Of Double)
        Public ShortingData As MatrixCaseContext

        ''' <summary>
        ''' The copy constructor is shallow. It copies the geometry, the four values and the
        ''' SweepList reference but not ShortingData, which the caller must assign afterwards.
        ''' Passing Nothing yields an all-default instance.
        ''' </summary>
        Public Sub New(ByVal other As CYokeMatrixCaseContext)
            If other IsNot Nothing Then
                CYokeGeometry = other.CYokeGeometry
                FirstValue = other.FirstValue
                SecondValue = other.SecondValue
                ThirdValue = other.ThirdValue
                FourthValue = other.FourthValue
                SweepList = other.SweepList
            End If
        End Sub

        ''' <summary>
        ''' Forwards the case to RunLxFISweep_CYoke. It dereferences
        ''' ShortingData.Ranges.Options.Window, so any unset link in that chain raises
        ''' NullReferenceException. The 20.0 literal is the same fixed value used by every run
        ''' method here.
        ''' </summary>
        Friend Function RunCYokeSweep() As FemmInterface.LxFIResult
            Return FemmInterface.RunLxFISweep_CYoke(CYokeGeometry, FirstValue, SecondValue, ThirdValue, FourthValue,
                ShortingData.Ranges.Options.SpeakerLabel, ShortingData.Ranges.Options.DriverLabel, 20.0,
                ShortingData.Ranges.Options.Window._bhRepo, SweepList,
                ShortingData.Ranges.PrimaryList, ShortingData.Ranges.SecondaryList,
                ShortingData.Ranges.Options.SweepFlag, ShortingData.Shorting,
                ShortingData.Ranges.PrimaryValue, ShortingData.Ranges.SecondaryValue)
        End Function
    End Class

    ''' <summary>
    ''' Shared per-run labels, flag and window for matrix cases. MatrixCaseSetContext.Options points
    ''' here.
    ''' </summary>
    Friend NotInheritable Class MatrixRunContext
        Public SpeakerLabel As String
        Public DriverLabel As String
        Public SweepFlag As Boolean
        Public Window As MainWindow

        ''' <summary>
        ''' Window is not copied. A copied context must have Window reassigned before any case
        ''' reaches _bhRepo through it.
        ''' </summary>
        Public Sub New(ByVal other As MatrixRunContext)
            If other IsNot Nothing Then
                SpeakerLabel = other.SpeakerLabel
                DriverLabel = other.DriverLabel
                SweepFlag = other.SweepFlag
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds the primary and secondary lists and values that every matrix case forwards unchanged
    ''' to the sweep call.
    ''' </summary>
    Friend NotInheritable Class MatrixCaseSetContext
        Public PrimaryList As List(Of Double)
        Public SecondaryList As List(Of Double)
        Public PrimaryValue As Double
        Public SecondaryValue As Double
        Public Options As MatrixRunContext

        ''' <summary>
        ''' Options is not copied, and the lists are shared by reference with the source.
        ''' </summary>
        Public Sub New(ByVal other As MatrixCaseSetContext)
            If other IsNot Nothing Then
                PrimaryList = other.PrimaryList
                SecondaryList = other.SecondaryList
                PrimaryValue = other.PrimaryValue
                SecondaryValue = other.SecondaryValue
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a shorting configuration with its range set. Both C-yoke and pancake matrix cases read
    ''' through it.
    ''' </summary>
    Friend NotInheritable Class MatrixCaseContext
        Public Shorting As FemmLuaBuilder_LxFI.ShortingConfig
        Public Ranges As MatrixCaseSetContext

        ''' <summary>
        ''' Only Shorting is copied. Ranges stays Nothing until the caller assigns it.
        ''' </summary>
        Public Sub New(ByVal other As MatrixCaseContext)
            If other IsNot Nothing Then
                Shorting = other.Shorting
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pancake counterpart of CYokeMatrixCaseContext. It takes a SpeakerDesign instead of a
    ''' geometry plus four values.
    ''' </summary>
    Friend NotInheritable Class DesignMatrixCaseContext
        Public Design4 As SpeakerDesign
        Public SweepList As List(Of Double)
        Public Shorting As MatrixCaseContext

        ''' <summary>
        ''' Shorting is not copied, and RunPancakeSweep dereferences it, so it must be set after
        ''' copying.
        ''' </summary>
        Public Sub New(ByVal other As DesignMatrixCaseContext)
            If other IsNot Nothing Then
                Design4 = other.Design4
                SweepList = other.SweepList
            End If
        End Sub

        ''' <summary>
        ''' Same argument order as RunCYokeSweep after the geometry, so both matrix paths send
        ''' identical ranges, flag and shorting data to FEMM.
        ''' </summary>
        Friend Function RunPancakeSweep() As FemmInterface.LxFIResult
            Return FemmInterface.RunLxFISweep_Pancake(Design4,
                Shorting.Ranges.Options.SpeakerLabel, Shorting.Ranges.Options.DriverLabel, 20.0,
                Shorting.Ranges.Options.Window._bhRepo, SweepList,
                Shorting.Ranges.PrimaryList, Shorting.Ranges.SecondaryList,
                Shorting.Ranges.Options.SweepFlag, Shorting.Shorting,
                Shorting.Ranges.PrimaryValue, Shorting.Ranges.SecondaryValue)
        End Function
    End Class

    ' ── Lx & Fi shorting ring sweeps ───────────────────────────────────────
    Friend NotInheritable Class CYokeShortingSweepContext
        ''' <summary>
        ''' C-yoke inputs for a single shorting-ring sweep. Inputs must be assigned before
        ''' RunCYokeShortingSweep.
        ''' </summary>
        Public CYokeGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public FirstValue As Double
        Public SecondValue As Double
        Public ThirdValue As Double
        Public FourthValue As Double
        Public Inputs As ShortingSweepInputs

        ''' <summary>
        ''' Copies the geometry and the four values but not Inputs.
        ''' </summary>
        Public Sub New(ByVal other As CYokeShortingSweepContext)
            If other IsNot Nothing Then
                CYokeGeometry = other.CYokeGeometry
                FirstValue = other.FirstValue
                SecondValue = other.SecondValue
                ThirdValue = other.ThirdValue
                FourthValue = other.FourthValue
            End If
        End Sub

        ''' <summary>
        ''' ListA, ListB and ListC fill the same three list slots that SweepList, PrimaryList and
        ''' SecondaryList fill in the matrix path. ValueA and ValueB take the last two slots.
        ''' </summary>
        Friend Function RunCYokeShortingSweep() As FemmInterface.LxFIResult
            Return FemmInterface.RunLxFISweep_CYoke(CYokeGeometry, FirstValue, SecondValue, ThirdValue, FourthValue,
                Inputs.Options.FirstLabel, Inputs.Options.SecondLabel, 20.0,
                Inputs.Options.Window._bhRepo, Inputs.ListA, Inputs.ListB, Inputs.ListC,
                Inputs.Options.SweepFlag, Inputs.Shorting, Inputs.ValueA, Inputs.ValueB)
        End Function
    End Class

    ''' <summary>
    ''' Labels, flag and window shared by shorting sweeps. Window supplies _bhRepo to the run call.
    ''' </summary>
    Friend NotInheritable Class LxFiSweepOptions
        Public FirstLabel As String
        Public SecondLabel As String
        Public SweepFlag As Boolean
        Public Window As MainWindow

        ''' <summary>
        ''' Window is not copied and must be reassigned on a copy.
        ''' </summary>
        Public Sub New(ByVal other As LxFiSweepOptions)
            If other IsNot Nothing Then
                FirstLabel = other.FirstLabel
                SecondLabel = other.SecondLabel
                SweepFlag = other.SweepFlag
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Lists, shorting configuration and values for one shorting sweep, in the order the sweep call
    ''' expects them.
    ''' </summary>
    Friend NotInheritable Class ShortingSweepInputs
        Public ListA As List(Of Double)
        Public ListB As List(Of Double)
        Public ListC As List(Of Double)
        Public Shorting As FemmLuaBuilder_LxFI.ShortingConfig
        Public ValueA As Double
        Public ValueB As Double
        Public Options As LxFiSweepOptions

        ''' <summary>
        ''' Shallow copy without Options. The three lists and Shorting are shared with the source.
        ''' </summary>
        Public Sub New(ByVal other As ShortingSweepInputs)
            If other IsNot Nothing Then
                ListA = other.ListA
                ListB = other.ListB
                ListC = other.ListC
                Shorting = other.Shorting
                ValueA = other.ValueA
                ValueB = other.ValueB
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pancake counterpart of CYokeShortingSweepContext.
    ''' </summary>
    Friend NotInheritable Class DesignSweepContext
        Public Design5 As SpeakerDesign
        Public Inputs As ShortingSweepInputs

        ''' <summary>
        ''' Inputs is not copied and must be set before RunPancakeShortingSweep.
        ''' </summary>
        Public Sub New(ByVal other As DesignSweepContext)
            If other IsNot Nothing Then
                Design5 = other.Design5
            End If
        End Sub

        ''' <summary>
        ''' Same call shape as RunCYokeShortingSweep, with the design replacing the geometry and
        ''' four values.
        ''' </summary>
        Friend Function RunPancakeShortingSweep() As FemmInterface.LxFIResult
            Return FemmInterface.RunLxFISweep_Pancake(Design5,
                Inputs.Options.FirstLabel, Inputs.Options.SecondLabel, 20.0,
                Inputs.Options.Window._bhRepo, Inputs.ListA, Inputs.ListB, Inputs.ListC,
                Inputs.Options.SweepFlag, Inputs.Shorting, Inputs.ValueA, Inputs.ValueB)
        End Function
    End Class

    ' ── Lc(i) probe verifications ──────────────────────────────────────────
    Friend NotInheritable Class CYokeProbeContext
        ''' <summary>
        ''' C-yoke inputs for a single Lc(i) probe. Parameters must be set before RunCYokeProbe.
        ''' </summary>
        Public CYokeGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public FirstValue As Double
        Public SecondValue As Double
        Public ThirdValue As Double
        Public FourthValue As Double
        Public Parameters As ProbeParameters

        ''' <summary>
        ''' Parameters is not copied by this constructor.
        ''' </summary>
        Public Sub New(ByVal other As CYokeProbeContext)
            If other IsNot Nothing Then
                CYokeGeometry = other.CYokeGeometry
                FirstValue = other.FirstValue
                SecondValue = other.SecondValue
                ThirdValue = other.ThirdValue
                FourthValue = other.FourthValue
            End If
        End Sub

        ''' <summary>
        ''' The probe call uses a different order from the sweep call. ValueA comes before Shorting,
        ''' and ValueB and ValueC follow it.
        ''' </summary>
        Friend Function RunCYokeProbe() As FemmInterface.LiProbeResult
            Return FemmInterface.RunLiProbe_CYoke(CYokeGeometry, FirstValue, SecondValue, ThirdValue, FourthValue,
                Parameters.Labels.FirstLabel, Parameters.Labels.SecondLabel, 20.0,
                Parameters.Labels.Window._bhRepo, Parameters.ListA, Parameters.ListB,
                Parameters.ValueA, Parameters.Shorting, Parameters.ValueB, Parameters.ValueC)
        End Function
    End Class

    ''' <summary>
    ''' Labels and window for probe runs. Window supplies _bhRepo.
    ''' </summary>
    Friend NotInheritable Class ProbeInputContext
        Public FirstLabel As String
        Public SecondLabel As String
        Public Window As MainWindow

        ''' <summary>
        ''' Window is not copied.
        ''' </summary>
        Public Sub New(ByVal other As ProbeInputContext)
            If other IsNot Nothing Then
                FirstLabel = other.FirstLabel
                SecondLabel = other.SecondLabel
            End If
        End Sub
    End Class

    ''' <summary>
    ''' ValueA is placed before Shorting in the probe call, while ValueB and ValueC come after it.
    ''' </summary>
    Friend NotInheritable Class ProbeParameters
        Public ListA As List(Of Double)
        Public ListB As List(Of Double)
        Public ValueA As Double
        Public Shorting As FemmLuaBuilder_LxFI.ShortingConfig
        Public ValueB As Double
        Public ValueC As Double
        Public Labels As ProbeInputContext

        ''' <summary>
        ''' Copies everything except Labels. Both lists are shared by reference.
        ''' </summary>
        Public Sub New(ByVal other As ProbeParameters)
            If other IsNot Nothing Then
                ListA = other.ListA
                ListB = other.ListB
                ValueA = other.ValueA
                Shorting = other.Shorting
                ValueB = other.ValueB
                ValueC = other.ValueC
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pancake probe job. Parameters must be assigned after construction, because the copy
    ''' constructor leaves it Nothing.
    ''' </summary>
    Friend NotInheritable Class CaseProbeJob
        Public Design6 As SpeakerDesign
        Public Parameters As ProbeParameters

        Public Sub New(ByVal other As CaseProbeJob)
            If other IsNot Nothing Then
                Design6 = other.Design6
            End If
        End Sub

        ''' <summary>
        ''' Mirrors RunCYokeProbe with the design in place of the C-yoke geometry and values.
        ''' </summary>
        Friend Function RunPancakeProbe() As FemmInterface.LiProbeResult
            Return FemmInterface.RunLiProbe_Pancake(Design6,
                Parameters.Labels.FirstLabel, Parameters.Labels.SecondLabel, 20.0,
                Parameters.Labels.Window._bhRepo, Parameters.ListA, Parameters.ListB,
                Parameters.ValueA, Parameters.Shorting, Parameters.ValueB, Parameters.ValueC)
        End Function
    End Class

    ''' <summary>
    ''' Has a parameterless constructor, so Design and Window are both set by the caller. Window
    ''' must be non-Nothing before ReverseControlLabel is called.
    ''' </summary>
    Friend NotInheritable Class ManifestContext
        Public Design As Object
        Public Window As MainWindow

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Produces "Yes" when TryGetReverseFenneLioControl finds a control for Design and "No" when
        ''' it returns Nothing.
        ''' </summary>
        Friend Function ReverseControlLabel() As String
            Return If(Window.TryGetReverseFenneLioControl(Design) IsNot Nothing, "Yes", "No")
        End Function
    End Class

    ' ── Lc(i) campaign ─────────────────────────────────────────────────────
    Friend NotInheritable Class CaseContext
        ''' <summary>
        ''' Pancake case in the Lc(i) campaign. Parameters is not copied and must be set before
        ''' running.
        ''' </summary>
        Public Design7 As SpeakerDesign
        Public Parameters As CampaignProbeParameters

        Public Sub New(ByVal other As CaseContext)
            If other IsNot Nothing Then
                Design7 = other.Design7
            End If
        End Sub

        ''' <summary>
        ''' The slot that probe jobs fill with ValueA here takes LiCampaignProbeI, so every campaign
        ''' case uses that one value. This campaign's ValueA and ValueB go to the two slots after
        ''' Shorting.
        ''' </summary>
        Friend Function RunPancakeCampaignProbe() As FemmInterface.LiProbeResult
            Return FemmInterface.RunLiProbe_Pancake(Design7,
                Parameters.Labels.FirstLabel, Parameters.Labels.SecondLabel, 20.0,
                Parameters.Labels.Window._bhRepo, Parameters.ListA, Parameters.ListB,
                LiCampaignProbeI, Parameters.Shorting, Parameters.ValueA, Parameters.ValueB)
        End Function
    End Class

    ''' <summary>
    ''' Labels and window for the campaign. Window is the source of _bhRepo.
    ''' </summary>
    Friend NotInheritable Class CampaignContext
        Public FirstLabel As String
        Public SecondLabel As String
        Public Window As MainWindow

        ''' <summary>
        ''' Window is not copied.
        ''' </summary>
        Public Sub New(ByVal other As CampaignContext)
            If other IsNot Nothing Then
                FirstLabel = other.FirstLabel
                SecondLabel = other.SecondLabel
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Unlike ProbeParameters, this has only two values, because the campaign supplies
    ''' LiCampaignProbeI itself.
    ''' </summary>
    Friend NotInheritable Class CampaignProbeParameters
        Public ListA As List(Of Double)
        Public ListB As List(Of Double)
        Public Shorting As FemmLuaBuilder_LxFI.ShortingConfig
        Public ValueA As Double
        Public ValueB As Double
        Public Labels As CampaignContext

        ''' <summary>
        ''' Labels is not copied. The lists and Shorting are shared with the source.
        ''' </summary>
        Public Sub New(ByVal other As CampaignProbeParameters)
            If other IsNot Nothing Then
                ListA = other.ListA
                ListB = other.ListB
                Shorting = other.Shorting
                ValueA = other.ValueA
                ValueB = other.ValueB
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class CYokeCampaignContext
        ''' <summary>
        ''' Only the geometry is set by the copy constructor. Parameters must be assigned
        ''' separately.
        ''' </summary>
        Public CYokeGeometry As FemmLuaBuilder_CYoke.CYokeGeometryInput
        Public Parameters As ProbeParams

        ''' <summary>
        ''' A shallow copy of CYokeGeometry alone, with Parameters left Nothing.
        ''' </summary>
        Public Sub New(ByVal other As CYokeCampaignContext)
            If other IsNot Nothing Then
                CYokeGeometry = other.CYokeGeometry
            End If
        End Sub
    End Class

End Class
