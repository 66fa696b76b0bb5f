Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ZenbeDor.Physics
Imports System.Math
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

#Region "Declarations"
    Private _calSuiteLastCsvPath As String = ""
    Private _calSuiteLastLogPath As String = ""
    Private _updateCheckStarted As Boolean = False
    Private ReadOnly SpecGroupBand As Color = Color.FromRgb(198, 239, 206)
    Private _specApplyingTemplate As Boolean = False
    Private _specTemplateDirty As Boolean = False

    ''' <summary>
    ''' Starts from a new SpiderParams, so any key missing from the section keeps that object's
    ''' default rather than the control's current value. Each known key is parsed into its member,
    ''' unknown keys are ignored, and then the whole set is pushed to the spider control in one
    ''' SetParameters call.
    ''' </summary>
    Private Sub ApplySpiderSection(designData As DesignTabData, section As Dictionary(Of String, String))
        ' Returns with nothing applied when either the spider control or the section is missing,
        ' so the link checkbox is left untouched as well.
        Dim scw = TryGetSpiderDesignControl(designData)
        If scw Is Nothing OrElse section Is Nothing Then Return

        Dim p As New SpiderParams()
        For Each kvp In section
            ' A Nothing value becomes an empty string and padding is trimmed, so " 12.5 " parses
            ' as 12.5 and an empty value simply fails its TryParse.
            Dim v As String = If(kvp.Value, "").Trim()
            Select Case kvp.Key
                ' Invariant culture makes the saved text read the same on every machine: "12.5" is
                ' 12.5 even under a comma-decimal locale, while "12,5" fails. NumberStyles.Float
                ' also accepts exponents such as "2.1e9". A failed TryParse writes 0 back to the
                ' target, replacing the default.
                Case "ID" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.ID)
                Case "OD" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.OD)
                ' NumberStyles.Integer rejects fractions, so "8.0" fails and N becomes 0.
                Case "N" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.N)
                ' Boolean.TryParse accepts "True" or "false" in any case but not "1", and it
                ' leaves the target False on failure.
                Case "FirstRollUp" : Boolean.TryParse(v, p.FirstRollUp)
                Case "TaperPct" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.TaperPct)
                Case "VariablePitch" : Boolean.TryParse(v, p.VariablePitch)
                Case "PitchTaperPct" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.PitchTaperPct)
                Case "LipWidth" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.LipWidth)
                Case "NeckType" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.NeckType)
                Case "NeckAngle" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.NeckAngle)
                Case "TroughWidth" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.TroughWidth)
                Case "T" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.T)
                Case "E" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.E)
                Case "Nu" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.Nu)
                Case "Eta" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.Eta)
                Case "StraightLength" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.StraightLength)
                Case "ConnectorAngle" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.ConnectorAngle)
                Case "ProfileType" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.ProfileType)
                Case "LipNeckPos" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.LipNeckPos)
                Case "CupHeight" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.CupHeight)
                Case "CupAngle" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.CupAngle)
                Case "SafetyPct" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.SafetyPct)
                Case "LeadInputs" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.LeadInputs)
                Case "LeadPlacement" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.LeadPlacement)
                Case "LeadAttachment" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.LeadAttachment)
                Case "LeadWireIndex" : Integer.TryParse(v, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, p.LeadWireIndex)
                Case "LeadResOhm_m" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.LeadResOhm_m)
                Case "LeadMass_g_m" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.LeadMass_g_m)
                Case "LeadLength_mm" : Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, p.LeadLength_mm)
            End Select
        Next
        ' Called even when no key matched, in which case the control receives an all-default
        ' SpiderParams.
        scw.SetParameters(p)

        Dim linkVal As String = Nothing
        ' The link flag is handled after the parameters and only when its key is present. Any
        ' value other than "True" (case-insensitive, untrimmed) unchecks it, so " True" or "1"
        ' clears the box.
        If section.TryGetValue("LinkToInitialDesign", linkVal) Then
            Dim link = TryGetSpiderLinkBarCheck(designData)
            If link IsNot Nothing Then link.IsChecked = String.Equals(linkVal, "True", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    ' Select the whole content when a text box gets focus
    ' (skipping a ComboBox's editable text box).
    Private Sub TextBox_Universal_GotFocus(sender As Object, e As RoutedEventArgs)
        ' TryCast yields Nothing for any sender that is not a TextBox, so other controls raising
        ' the same event are ignored.
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing AndAlso tb.Name <> "PART_EditableTextBox" Then tb.SelectAll()
    End Sub

#End Region

    ' ═══════════════════════════════════════════════════════════════════════════
    '  Window size persistence across sessions
    ' ═══════════════════════════════════════════════════════════════════════════

    Private Shared ReadOnly Property WindowBoundsPath As String
        Get
            ' Recomputed on every read and shared by restore and save, so both always use the same
            ' file under the per-user local application data folder.
            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "FenneLio", "WindowBounds.json")
        End Get
    End Property

    ''' <summary>
    ''' Reads the saved bounds, rejects implausibly small sizes and clamps the window onto the
    ''' current virtual screen before applying it.
    ''' </summary>
    Private Sub RestoreWindowBounds(sender As Object, e As EventArgs)
        Try
            ' With no file yet, as on a first run, the window keeps its designer size and start
            ' location.
            If Not IO.File.Exists(WindowBoundsPath) Then Return
            Dim b = System.Text.Json.JsonSerializer.Deserialize(Of WindowBoundsData)(
                IO.File.ReadAllText(WindowBoundsPath))
            ' A saved size under 400×300 is treated as unusable, and the whole restore is skipped
            ' rather than partly applied.
            If b Is Nothing OrElse b.Width < 400 OrElse b.Height < 300 Then Return

            ' The virtual screen spans all monitors, so its left or top can be negative when a
            ' monitor sits left of or above the primary one.
            Dim vL = SystemParameters.VirtualScreenLeft
            Dim vT = SystemParameters.VirtualScreenTop
            Dim vW = SystemParameters.VirtualScreenWidth
            Dim vH = SystemParameters.VirtualScreenHeight
            ' Size is capped to the virtual screen, then the position is kept between the screen
            ' origin and the last point where the window still fits. Example: screen 0,0 1920×1080
            ' with a saved 1000 wide at Left 1500 gives l = max(0, min(1500, 920)) = 920. A saved
            ' width of 2500 is cut to 1920 with l = 0.
            Dim w = Math.Min(b.Width, vW)
            Dim h = Math.Min(b.Height, vH)
            Dim l = Math.Max(vL, Math.Min(b.Left, vL + vW - w))
            Dim t = Math.Max(vT, Math.Min(b.Top, vT + vH - h))

            ' Without Manual, the startup location setting would override the Left and Top
            ' assigned next.
            Me.WindowStartupLocation = WindowStartupLocation.Manual
            Me.Width = w : Me.Height = h
            Me.Left = l : Me.Top = t
            ' Normal bounds are set first, so un-maximizing later returns the window to the
            ' restored rectangle.
            If b.Maximized Then Me.WindowState = WindowState.Maximized
        Catch
            ' Corrupt or missing file — fine at defaults.
        End Try
    End Sub

    ''' <summary>
    ''' Runs during closing without touching e.Cancel, so saving can never stop the window from
    ''' closing.
    ''' </summary>
    Private Sub SaveWindowBounds(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            ' When the window is maximized or minimized, Left, Top, Width and Height describe that
            ' state. RestoreBounds gives the normal rectangle, which is what the restore path
            ' needs as its size and position.
            Dim r As Rect = If(Me.WindowState = WindowState.Normal,
                               New Rect(Me.Left, Me.Top, Me.Width, Me.Height),
                               Me.RestoreBounds)
            Dim b As New WindowBoundsData With {
                .Width = r.Width, .Height = r.Height, .Left = r.X, .Top = r.Y,
                .Maximized = (Me.WindowState = WindowState.Maximized)}
            ' Creates the folder on first save and does nothing when it already exists.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(WindowBoundsPath))
            IO.File.WriteAllText(WindowBoundsPath,
                System.Text.Json.JsonSerializer.Serialize(b,
                    New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True}))
        Catch
            ' Never block app close over cosmetic persistence.
        End Try
    End Sub

#Region "Constants & Colors"


    ' Dark mode colors (slate theme)
    Private ReadOnly DarkBackground As Color = Color.FromRgb(30, 41, 59)
    Private ReadOnly DarkPanel As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly DarkBorder As Color = Color.FromRgb(100, 116, 139)
    Private ReadOnly DarkTextMuted As Color = Color.FromRgb(203, 213, 225)
    Private ReadOnly DarkTextLight As Color = Color.FromRgb(255, 255, 255)
    ' Picker input text box background
    Private ReadOnly DarkInputBg As Color = Color.FromRgb(100, 116, 139)

    ' Accent colors (same in both themes)
    Private ReadOnly VoiceCoilAccent As Color = Color.FromRgb(56, 189, 248)
    Private ReadOnly MotorPartsAccent As Color = Color.FromRgb(251, 191, 36)
    Private ReadOnly SoftPartsAccent As Color = Color.FromRgb(52, 211, 153)
    Private ReadOnly ParametersAccent As Color = Color.FromRgb(167, 139, 250)
    Private ReadOnly MiscAccent As Color = Color.FromRgb(248, 113, 113)
    Private ReadOnly OverviewAccent As Color = Color.FromRgb(249, 124, 22)
    Private ReadOnly InductanceAccent As Color = Color.FromRgb(244, 114, 182)

    ' Category tint colors (slightly visible in both themes)
    Private ReadOnly VoiceCoilColor As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly MotorPartsColor As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly SoftPartsColor As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly MiscColor As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly ParametersColor As Color = Color.FromRgb(71, 85, 105)
    Private ReadOnly InductanceColor As Color = Color.FromRgb(71, 85, 105)
#End Region

#Region "Application State"
    Private _designs As New List(Of DesignTabData)
    Private _designCounter As Integer = 0
    ''' <summary>
    ''' -1 stands for no active design until one is selected.
    ''' </summary>
    Private _activeDesignIndex As Integer = -1
    Private _isOptimizing As Boolean = False
    Private _showDiagnosticTabs As Boolean = False
    Private _showFeaTabs As Boolean = False
    Private _showInductanceControl As Boolean = False
    ''' <summary>
    ''' Default display unit for the Sd value until changed.
    ''' </summary>
    Private _sdDisplayUnit As String = "cm2"
    Private _databaseLoaded As Boolean = False
    Private _dbSearchedPaths As New List(Of String)
    Private _dbStatusClickAttached As Boolean = False
    Private _wireTypeNames As New List(Of String)
    Private _vcidSizes As New List(Of String)
    Private _formerMaterials As New List(Of String)
    Private _collarMaterials As New List(Of String)
    Private _enamelTypes As New List(Of String)
    Private _shortingMaterials As New List(Of String)
    Private _magnetMaterials As New List(Of String)
    Private _steelMaterials As New List(Of String)
    Private _coneSizes As New List(Of String)
    Private _suppressPlusTab As Boolean = False
    Private _minWindowSizeApplied As Boolean = False
    Private _minWindowTargetW As Double = 0
    Private _minWindowTargetH As Double = 0
#End Region

#Region "Color Helpers"

    ''' <summary>
    ''' Converts hue, lightness and saturation, each on a 0–240 scale, to RGB using the usual
    ''' two-point HSL method. With l ≥ 120, q = L + S − L·S, and p = 2L − q, the red, green and blue
    ''' channels are sampled one third of the hue circle apart.
    ''' </summary>
    Private Shared Function HLSToRGB(h As Integer, l As Integer, s As Integer) As Color
        Dim dH As Double = h / 240.0
        Dim dL As Double = l / 240.0
        Dim dS As Double = s / 240.0
        Dim r As Double, g As Double, b As Double

        ' Zero saturation gives a gray whose three channels all equal the lightness.
        If dS = 0 Then
            r = dL : g = dL : b = dL
        Else
            ' Example for hue 20, l 175, s 140: L ≈ 0.7292 and S ≈ 0.5833 give q ≈ 0.8872 and p ≈
            ' 0.5711. Red hits the q plateau at 226, green ramps to about 0.7292 or 186, and blue
            ' wraps from −0.25 to 0.75 and stays at p, 146.
            Dim q As Double = If(dL < 0.5, dL * (1.0 + dS), dL + dS - dL * dS)
            Dim p As Double = 2.0 * dL - q
            r = HueToRGB(p, q, dH + 1.0 / 3.0)
            g = HueToRGB(p, q, dH)
            b = HueToRGB(p, q, dH - 1.0 / 3.0)
        End If
        Return Color.FromRgb(CByte(r * 255), CByte(g * 255), CByte(b * 255))
    End Function

    ''' <summary>
    ''' Offsets of ±1/3 around a hue in 0–1 stay within −1/3…4/3, so one wrap in each direction is
    ''' enough to bring t into 0–1.
    ''' </summary>
    Private Shared Function HueToRGB(p As Double, q As Double, t As Double) As Double
        If t < 0 Then t += 1.0
        If t > 1 Then t -= 1.0
        ' The channel rises linearly over the first sixth, holds at q until one half, falls back
        ' over the sixth after that and stays at p for the rest.
        If t < 1.0 / 6.0 Then Return p + (q - p) * 6.0 * t
        If t < 1.0 / 2.0 Then Return q
        If t < 2.0 / 3.0 Then Return p + (q - p) * (2.0 / 3.0 - t) * 6.0
        Return p
    End Function

    ' Full-spectrum hue ramp for design tab colors
    Private Shared Function GetDesignTabColor(designNumber As Integer) As Color
        ' Hue advances 20 of 240 per design number, so colors repeat every 12 designs: designs 1
        ' and 13 both get hue 20. Lightness and saturation are fixed, so every tab has the same
        ' pastel brightness.
        Dim hue As Integer = (designNumber * 20) Mod 240
        Return HLSToRGB(hue, 175, 140)
    End Function

#End Region

    ''' <summary>
    ''' Settings, database and an empty project are prepared before any tab exists. The plus tab is
    ''' created before the first design tab is added, and index 0 is then selected so that one tab
    ''' is active at startup.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _appSettings = AppSettings.Load()
        InitializeDatabase(Nothing)
        _currentProject = New ZenbeDor.FileIO.FenneLioProject()
        UpdateProjectTitle()
        CreatePlusTab()
        AddNewDesignTab()
        DesignTabs.SelectedIndex = 0
    End Sub

    ' ===== Fringe Flux Sweep =====

    ' -- Fringe Flux Sweep status colors --
    Private ReadOnly SweepGreen As Color = Color.FromRgb(22, 163, 74)
    Private ReadOnly SweepAmber As Color = Color.FromRgb(217, 119, 6)
    Private ReadOnly SweepRed As Color = Color.FromRgb(185, 28, 28)
    Private ReadOnly SweepBgGrn As Color = Color.FromRgb(234, 243, 222)
    Private ReadOnly SweepBgAmb As Color = Color.FromRgb(250, 238, 218)
    Private ReadOnly SweepBgRed As Color = Color.FromRgb(252, 235, 235)

    Private _tabIndex As Integer = 0

    ''' <summary>Column headers for the Le sweep table.</summary>
    Private ReadOnly LeSweepColumns() As String = {"ID", "Geometry", "Le(0) mH",
                                                  "Le(-X) mH", "Le(+X) mH", "Asym %",
                                                  "Xsym mm", "Sec", "Status"}

#Region "Comparison Tab"
#Region "Comparison Color Palette"
    ' Teal accent for the Comparison section.
    Private ReadOnly ComparisonAccent As Color = Color.FromRgb(45, 212, 170)
#End Region

    ' Per-tab cache of the loaded SPD, keyed by the DesignTabData.
    Private _loadedSpdDesigns As New Dictionary(Of DesignTabData, Comparison.SpdDesign)
#End Region

End Class
