Imports FenneLio.Data
Imports FenneLio.Data.Repositories
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

#Region "Fields"

    ' BLL References

#End Region

#Region "Geometry Helpers"

    ''' <summary>
    ''' Writes a fixed set of starting values into the design fields for one topology through
    ''' SetControlValue. A topology string that matches none of the cases ("Standard", "CYoke",
    ''' "TPole") changes nothing. The Try covers the whole Select, so an exception from any
    ''' assignment silently skips every assignment after it: fields written before the failure keep
    ''' their new values and the rest keep their old ones.
    ''' </summary>
    Private Sub LoadCanonForTopology(designData As DesignTabData, topology As String)
        Try
            Select Case topology
                ' Standard and TPole write the same values, except that TPole also writes TPSD.
                ' Switching to Standard or CYoke leaves TPSD with whatever value it already held.
                Case "Standard"
                    SetControlValue(designData, "MetalMaterial", "1006 Steel")
                    SetControlValue(designData, "FPOD", "110.00")
                    SetControlValue(designData, "FPTH", "8")
                    SetControlValue(designData, "FPID", "44.5")
                    SetControlValue(designData, "MagnetType", "C1")
                    SetControlValue(designData, "MGOD", "120.00")
                    SetControlValue(designData, "MGTH", "24")
                    SetControlValue(designData, "MGID", "60.00")
                    SetControlValue(designData, "BPOD", "110.00")
                    SetControlValue(designData, "BPTH", "15")
                    SetControlValue(designData, "BPBD", "0")
                    SetControlValue(designData, "PPOD", "40")
                    SetControlValue(designData, "PPEX", "3")
                    SetControlValue(designData, "VHID", "0")
                    SetControlValue(designData, "PVDIA", "5")
                    SetControlValue(designData, "PVNUM", "0")
                    SetControlValue(designData, "Coil_Layer", "2 SVC")
                    SetControlValue(designData, "VCID", "40.3")
                    SetControlValue(designData, "FormerPartNumber", "AL .10")
                    SetControlValue(designData, "FormerHgt", "40")
                    SetControlValue(designData, "CollarPartNumber", "None")
                    SetControlValue(designData, "WireType", "CCAW 15% (USA)")
                    SetControlValue(designData, "NestingFactor", "Standard (0.90)")
                    SetControlValue(designData, "Stretch", "0%")
                    SetControlValue(designData, "DeviceType", "Cone")
                    SetControlValue(designData, "WireSize", "0.450")
                    SetControlValue(designData, "Winding_Height", "25")
                    SetControlValue(designData, "DCRdisp", "1.39")
                    SetControlValue(designData, "CyokeID", "28.5")
                    SetControlValue(designData, "WallTH", "4")
                    SetControlValue(designData, "WasherID", "28.5")
                    SetControlValue(designData, "WasherTH", "0")
                    SetControlValue(designData, "WasherOD", "0")
                    SetControlValue(designData, "CupConfiguration", "1. Bare cup")

                ' These values are consistent with the cup arithmetic used later. CyokeID 28.5
                ' plus twice WallTH 4 gives a cup OD of 36.5, which equals BPOD 36.50. WasherID
                ' equals CyokeID, and WasherTH and WasherOD are 0. From those values
                ' InferCupConfigurationFromFields finds no incut, no extension and no flange, and
                ' so returns "1. Bare cup", the configuration written here.
                Case "CYoke"
                    SetControlValue(designData, "MetalMaterial", "1006 Steel")
                    SetControlValue(designData, "FPOD", "24.95")
                    SetControlValue(designData, "FPTH", "4")
                    SetControlValue(designData, "MagnetType", "Y35")
                    SetControlValue(designData, "MGOD", "24.95")
                    SetControlValue(designData, "MGTH", "4")
                    SetControlValue(designData, "MGID", "0")
                    SetControlValue(designData, "CyokeID", "28.5")
                    SetControlValue(designData, "WallTH", "4")
                    SetControlValue(designData, "WasherID", "28.5")
                    SetControlValue(designData, "BPTH", "5")
                    SetControlValue(designData, "BPBD", "0")
                    SetControlValue(designData, "WasherTH", "0")
                    SetControlValue(designData, "WasherOD", "0")
                    SetControlValue(designData, "PVDIA", "5")
                    SetControlValue(designData, "PVNUM", "0")
                    SetControlValue(designData, "FPID", "28.5")
                    SetControlValue(designData, "BPOD", "36.50")
                    SetControlValue(designData, "PPOD", "0")
                    SetControlValue(designData, "PPEX", "0")
                    SetControlValue(designData, "VHID", "0")
                    SetControlValue(designData, "CupConfiguration", "1. Bare cup")
                    SetControlValue(designData, "Coil_Layer", "2 SVC")
                    SetControlValue(designData, "VCID", "25.55")
                    SetControlValue(designData, "FormerPartNumber", "AL .10")
                    SetControlValue(designData, "FormerHgt", "8")
                    SetControlValue(designData, "CollarPartNumber", "None")
                    SetControlValue(designData, "WireType", "CCAW 15% (USA)")
                    SetControlValue(designData, "NestingFactor", "Standard (0.90)")
                    SetControlValue(designData, "Stretch", "0%")
                    SetControlValue(designData, "DeviceType", "Cone")
                    SetControlValue(designData, "WireSize", "0.190")
                    SetControlValue(designData, "Winding_Height", "8")
                    SetControlValue(designData, "DCRdisp", "5.26")

                ' This is the only case that writes TPSD. The TPSD row itself is shown or hidden
                ' by UpdateTPoleShaftVisibility, not by this method.
                Case "TPole"
                    SetControlValue(designData, "MetalMaterial", "1006 Steel")
                    SetControlValue(designData, "FPOD", "110.00")
                    SetControlValue(designData, "FPTH", "8")
                    SetControlValue(designData, "FPID", "44.5")
                    SetControlValue(designData, "MagnetType", "C1")
                    SetControlValue(designData, "MGOD", "120.00")
                    SetControlValue(designData, "MGTH", "24")
                    SetControlValue(designData, "MGID", "60.00")
                    SetControlValue(designData, "BPOD", "110.00")
                    SetControlValue(designData, "BPTH", "15")
                    SetControlValue(designData, "BPBD", "0")
                    SetControlValue(designData, "PPOD", "40")
                    SetControlValue(designData, "PPEX", "3")
                    SetControlValue(designData, "VHID", "0")
                    SetControlValue(designData, "TPSD", "34")
                    SetControlValue(designData, "PVDIA", "5")
                    SetControlValue(designData, "PVNUM", "0")
                    SetControlValue(designData, "Coil_Layer", "2 SVC")
                    SetControlValue(designData, "VCID", "40.3")
                    SetControlValue(designData, "FormerPartNumber", "AL .10")
                    SetControlValue(designData, "FormerHgt", "40")
                    SetControlValue(designData, "CollarPartNumber", "None")
                    SetControlValue(designData, "WireType", "CCAW 15% (USA)")
                    SetControlValue(designData, "NestingFactor", "Standard (0.90)")
                    SetControlValue(designData, "Stretch", "0%")
                    SetControlValue(designData, "DeviceType", "Cone")
                    SetControlValue(designData, "WireSize", "0.450")
                    SetControlValue(designData, "Winding_Height", "25")
                    SetControlValue(designData, "DCRdisp", "1.39")
                    SetControlValue(designData, "CyokeID", "28.5")
                    SetControlValue(designData, "WallTH", "4")
                    SetControlValue(designData, "WasherID", "28.5")
                    SetControlValue(designData, "WasherTH", "0")
                    SetControlValue(designData, "WasherOD", "0")
                    SetControlValue(designData, "CupConfiguration", "1. Bare cup")
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches which rows and outputs are visible for the geometry, then rewrites section, field,
    ''' popup and minimum-thickness labels, and finally passes the geometry on to
    ''' UpdateInductanceControlForGeometry. Every lookup goes through the dictionaries on
    ''' designData, so the same method serves any page that registered these keys. An exception
    ''' anywhere ends the method at the empty Catch, and the remaining updates, including the
    ''' inductance call, are skipped.
    ''' </summary>
    Private Sub UpdateMotorLabelsForGeometry(designData As DesignTabData, geometry As String)
        Try
            ' Only the exact string "CYoke" counts as yoke geometry. "TPole" and any unknown value
            ' get the non-yoke visibility.
            Dim isYoke As Boolean = (geometry = "CYoke")
            ' Toggle row visibility based on geometry
            Dim cyokeOnlyRows As String() = {"FPID", "BPOD", "BPBD", "PPOD", "PPEX", "VHID"}
            ' Go by the loop rather than the array name: these rows are shown for Standard and
            ' TPole and collapsed only for CYoke.
            For Each rowName As String In cyokeOnlyRows
                SetRowVisibility(designData, rowName, Not isYoke)
            Next

            ' These cup and washer rows are the reverse case: they are visible only for CYoke.
            Dim standardOnlyRows As String() = {"CupConfiguration", "CyokeID", "WallTH", "WasherID", "WasherTH", "WasherOD", "PoleSatBarInline", "BPSatBarInline"}
            For Each rowName As String In standardOnlyRows
                SetRowVisibility(designData, rowName, isYoke)
            Next

            ' Hide redundant grid label for CYoke mode
            SetRowVisibility(designData, "PoleSatBar", Not isYoke)

            ' Hide the BPSatBar_Container StackPanel for CYoke (contains BPSatBar + BPSatBarInline)
            If designData.Controls.ContainsKey("BPSatBar_Container") Then
                ' TryCast means an entry that is not a FrameworkElement is skipped rather than
                ' throwing. Collapsing the container hides both the BPSatBar row and its inline
                ' part together.
                Dim container As FrameworkElement = TryCast(designData.Controls("BPSatBar_Container"), FrameworkElement)
                If container IsNot Nothing Then
                    container.Visibility = If(isYoke, Visibility.Collapsed, Visibility.Visible)
                End If
            End If

            ' Toggle CupOD visibility based on geometry
            Dim cupODVisibility As Visibility = If(isYoke, Visibility.Visible, Visibility.Collapsed)
            ' The CupOD value and its caption are both given the same visibility, so they always
            ' appear or disappear as a pair. Missing keys or Nothing entries are skipped.
            If designData.OutputLabels.ContainsKey("CupOD") Then
                Dim cupODTextBlock As TextBlock = designData.OutputLabels("CupOD")
                If cupODTextBlock IsNot Nothing Then
                    cupODTextBlock.Visibility = cupODVisibility
                End If
            End If
            If designData.OutputLabels.ContainsKey("CupOD_Label") Then
                Dim cupODLabel As TextBlock = designData.OutputLabels("CupOD_Label")
                If cupODLabel IsNot Nothing Then
                    cupODLabel.Visibility = cupODVisibility
                End If
            End If

            ' Update recommendation labels based on geometry
            ' Updated to work with both Designer page and Voice Coil tab labels
            Dim recPPODLabel As String = If(isYoke, "Recommended Disk OD", "Recommended PPOD")
            ' Each caption is chosen once and then reused with different suffixes. The designer
            ' page gets " (mm)" and the voice coil tab gets ":". With CYoke, for example, the
            ' designer page shows "Recommended Cyoke ID (mm)" and the voice coil tab shows
            ' "Recommended Cyoke ID:".
            Dim recFPIDLabel As String = If(isYoke, "Recommended Cyoke ID", "Recommended FPID")

            ' Designer page labels
            If designData.OutputLabels.ContainsKey("RecommendedPPOD_Label") Then
                Dim recLabel As TextBlock = designData.OutputLabels("RecommendedPPOD_Label")
                If recLabel IsNot Nothing Then
                    recLabel.Text = recPPODLabel
                End If
            End If

            ' Voice coil tab labels (value displayed separately)
            If designData.VoiceCoilTabDisplays.ContainsKey("RecommendedPPOD_Label") Then
                Dim vcLabel As TextBlock = designData.VoiceCoilTabDisplays("RecommendedPPOD_Label")
                If vcLabel IsNot Nothing Then
                    vcLabel.Text = recPPODLabel & ":"
                End If
            End If

            ' Designer page labels (include mm in label)
            If designData.OutputLabels.ContainsKey("RecommendedFPID_Label") Then
                Dim recLabel As TextBlock = designData.OutputLabels("RecommendedFPID_Label")
                If recLabel IsNot Nothing Then
                    recLabel.Text = recFPIDLabel & " (mm)"
                End If
            End If

            ' Voice coil tab labels (value displayed separately)
            If designData.VoiceCoilTabDisplays.ContainsKey("RecommendedFPID_Label") Then
                Dim vcLabel As TextBlock = designData.VoiceCoilTabDisplays("RecommendedFPID_Label")
                If vcLabel IsNot Nothing Then
                    vcLabel.Text = recFPIDLabel & ":"
                End If
            End If

            ' Update field labels based on geometry
            ' Cache TextBlock references
            Dim fpSatBarLabel As TextBlock = TryCast(designData.Controls("FPSatBar_SectionLabel"), TextBlock)
            ' Unlike the other lookups in this method, these index Controls directly without a
            ' ContainsKey check. The TryCast only protects against an entry that is not a
            ' TextBlock, and the If checks below then skip any Nothing result.
            Dim bpSatBarLabel As TextBlock = TryCast(designData.Controls("BPSatBar_SectionLabel"), TextBlock)
            Dim polePartLabel As TextBlock = TryCast(designData.Controls("PoleSatBar_SectionLabel"), TextBlock)

            ' Cache field labels
            Dim fpidLabel As TextBlock = TryCast(designData.Controls("FPID_Label"), TextBlock)
            Dim bpthLabel As TextBlock = TryCast(designData.Controls("BPTH_Label"), TextBlock)
            Dim ppodLabel As TextBlock = TryCast(designData.Controls("PPOD_Label"), TextBlock)
            Dim ppexLabel As TextBlock = TryCast(designData.Controls("PPEX_Label"), TextBlock)

            ' Define popup label keys for centralized management
            Dim popupPrefixes As String() = {"FPSatBar", "BPSatBar", "PoleSatBar"}
            ' TPole and Standard differ only in the pole section caption and the PPOD and PPEX
            ' field captions. TPole also leaves the pole section tooltip untouched, so the
            ' shaft-diameter tooltip set by UpdateTPoleTooltip survives, while the other two
            ' branches clear it.
            Select Case geometry
                Case "TPole"
                    ' TPole labels
                    If fpSatBarLabel IsNot Nothing Then fpSatBarLabel.Text = "Frontplate"
                    If bpSatBarLabel IsNot Nothing Then bpSatBarLabel.Text = "Backplate"
                    If polePartLabel IsNot Nothing Then polePartLabel.Text = "TPole"

                    ' Update field labels
                    If fpidLabel IsNot Nothing Then fpidLabel.Text = "Inside Dia. (mm)"
                    If bpthLabel IsNot Nothing Then bpthLabel.Text = "Thickness (mm)"
                    If ppodLabel IsNot Nothing Then ppodLabel.Text = "TPole Dia. (mm)"
                    If ppexLabel IsNot Nothing Then ppexLabel.Text = "Pole Ext. (mm)"

                    ' Update popup "sat:" labels for TPole
                    For Each prefix In popupPrefixes
                        ' Each key is built as prefix plus suffix, for example
                        ' "FPSatBar_Popup_PoleSat_Lbl". Three prefixes times three labels gives
                        ' nine keys, and SetPopupLabel ignores any key that is not registered.
                        SetPopupLabel(designData, prefix & "_Popup_PoleSat_Lbl", "Pole sat:")
                        SetPopupLabel(designData, prefix & "_Popup_FPSat_Lbl", "Frontplate sat:")
                        SetPopupLabel(designData, prefix & "_Popup_BPSat_Lbl", "Backplate sat:")
                    Next

                    ' Min Thickness label (TPole)
                    If designData.OutputLabels.ContainsKey("MinThickness_Label") Then
                        Dim minThLabel As TextBlock = designData.OutputLabels("MinThickness_Label")
                        If minThLabel IsNot Nothing Then minThLabel.Text = "Min. BP Thickness (mm)"
                    End If
                    ' The motor tab caption drops the "(mm)" suffix and ends in a colon, because
                    ' its value is displayed separately.
                    If designData.MotorTabDisplays.ContainsKey("MinThickness_MotorPageLabel") Then
                        Dim minThMotorLabel As TextBlock = designData.MotorTabDisplays("MinThickness_MotorPageLabel")
                        If minThMotorLabel IsNot Nothing Then minThMotorLabel.Text = "Min BP Thickness:"
                    End If

                Case "CYoke"
                    ' CYoke labels
                    If fpSatBarLabel IsNot Nothing Then fpSatBarLabel.Text = "Top Disk"
                    If bpSatBarLabel IsNot Nothing Then bpSatBarLabel.Text = "Cup"
                    ' Clearing the tooltip stops a shaft-diameter tooltip left over from TPole
                    ' from staying on the "Wall Thickness" caption.
                    If polePartLabel IsNot Nothing Then
                        polePartLabel.Text = "Wall Thickness"
                        polePartLabel.ToolTip = Nothing
                    End If

                    ' Update field labels
                    If fpidLabel IsNot Nothing Then fpidLabel.Text = "Cyoke ID (mm)"
                    If bpthLabel IsNot Nothing Then bpthLabel.Text = "Floor Thickness (mm)"
                    If ppodLabel IsNot Nothing Then ppodLabel.Text = "Pole Dia. (mm)"
                    If ppexLabel IsNot Nothing Then ppexLabel.Text = "Washer TH (mm)"

                    ' Update popup "sat:" labels for CYoke
                    For Each prefix In popupPrefixes
                        SetPopupLabel(designData, prefix & "_Popup_PoleSat_Lbl", "Wall sat:")
                        SetPopupLabel(designData, prefix & "_Popup_FPSat_Lbl", "Top Disk sat:")
                        SetPopupLabel(designData, prefix & "_Popup_BPSat_Lbl", "Cup Floor sat:")
                    Next

                    ' Min Thickness label (CYoke)
                    If designData.OutputLabels.ContainsKey("MinThickness_Label") Then
                        Dim minThLabel As TextBlock = designData.OutputLabels("MinThickness_Label")
                        If minThLabel IsNot Nothing Then minThLabel.Text = "Min. Wall Thickness (mm)"
                    End If
                    If designData.MotorTabDisplays.ContainsKey("MinThickness_MotorPageLabel") Then
                        Dim minThMotorLabel As TextBlock = designData.MotorTabDisplays("MinThickness_MotorPageLabel")
                        If minThMotorLabel IsNot Nothing Then minThMotorLabel.Text = "Min Wall Thickness:"
                    End If

                ' This branch also covers any geometry string other than "TPole" or "CYoke". Its
                ' captions match TPole's apart from the pole-specific ones.
                Case Else ' Standard
                    ' Standard labels
                    If fpSatBarLabel IsNot Nothing Then fpSatBarLabel.Text = "Frontplate"
                    If bpSatBarLabel IsNot Nothing Then bpSatBarLabel.Text = "Backplate"
                    If polePartLabel IsNot Nothing Then
                        polePartLabel.Text = "Pole"
                        polePartLabel.ToolTip = Nothing
                    End If

                    ' Update field labels
                    If fpidLabel IsNot Nothing Then fpidLabel.Text = "Inside Dia. (mm)"
                    If bpthLabel IsNot Nothing Then bpthLabel.Text = "Thickness (mm)"
                    If ppodLabel IsNot Nothing Then ppodLabel.Text = "Pole Dia. (mm)"
                    If ppexLabel IsNot Nothing Then ppexLabel.Text = "Pole Extension"

                    ' Update popup "sat:" labels for Standard
                    For Each prefix In popupPrefixes
                        SetPopupLabel(designData, prefix & "_Popup_PoleSat_Lbl", "Pole sat:")
                        SetPopupLabel(designData, prefix & "_Popup_FPSat_Lbl", "Frontplate sat:")
                        SetPopupLabel(designData, prefix & "_Popup_BPSat_Lbl", "Backplate sat:")
                    Next

                    ' Min Thickness label (Standard) - restore default
                    If designData.OutputLabels.ContainsKey("MinThickness_Label") Then
                        Dim minThLabel As TextBlock = designData.OutputLabels("MinThickness_Label")
                        If minThLabel IsNot Nothing Then minThLabel.Text = "Min. BP Thickness (mm)"
                    End If
                    If designData.MotorTabDisplays.ContainsKey("MinThickness_MotorPageLabel") Then
                        Dim minThMotorLabel As TextBlock = designData.MotorTabDisplays("MinThickness_MotorPageLabel")
                        If minThMotorLabel IsNot Nothing Then minThMotorLabel.Text = "Min BP Thickness:"
                    End If
            End Select

            ' B 118: Toggle Inductance control visibility based on geometry
            UpdateInductanceControlForGeometry(designData, geometry)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Helper method to safely update popup "sat:" labels
    ''' </summary>
    Private Sub SetPopupLabel(designData As DesignTabData, key As String, value As String)
        ' A missing key, or an entry that is not a TextBlock, makes this a no-op. Callers can
        ' therefore pass popup keys that a particular page never registered.
        If designData.Controls.ContainsKey(key) Then
            Dim textBlock As TextBlock = TryCast(designData.Controls(key), TextBlock)
            If textBlock IsNot Nothing Then
                textBlock.Text = value
            End If
        End If
    End Sub

    ''' <summary>
    ''' The row key is the field name plus "_Row", so "FPID" looks up "FPID_Row". Hidden rows are
    ''' Collapsed rather than Hidden, so they take up no layout space.
    ''' </summary>
    Private Sub SetRowVisibility(designData As DesignTabData, rowName As String, visible As Boolean)
        If designData.Controls.ContainsKey(rowName & "_Row") Then
            Dim rowElement As FrameworkElement = designData.Controls(rowName & "_Row")
            If rowElement IsNot Nothing Then rowElement.Visibility = If(visible, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Check if current cup configuration has extension (configs 3, 4, 7, 8)
    ''' </summary>
    ''' <param name="designData">Design tab data</param>
    ''' <returns>True if cup has extension, False otherwise</returns>
    Private Function CupConfigHasExtension(designData As DesignTabData) As Boolean
        ' Validate CupConfiguration control exists
        If Not designData.Controls.ContainsKey("CupConfiguration") Then Return False

        ' Get dropdown and validate type
        Dim cupConfigCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("CupConfiguration"), System.Windows.Controls.ComboBox)
        ' A missing control, or one that is not a ComboBox, counts as "no extension" rather than
        ' as an error.
        If cupConfigCombo Is Nothing Then Return False

        ' Read selected value
        Dim selectedValue As String
        ' A Nothing SelectedItem gives "". In that case the typed Text is used instead, so an
        ' editable combo with no selection is still read.
        selectedValue = If(cupConfigCombo.SelectedItem?.ToString(), "")
        ' Matching depends on the item's ToString beginning with its number and a period, as in
        ' "4. Incut + Ext". "10." does not match "1." because the second character differs. An
        ' empty value matches nothing, so the result is False.
        If String.IsNullOrEmpty(selectedValue) Then selectedValue = If(cupConfigCombo.Text, "")

        ' Return true if backplate has extension (identified by prefix numbers 3, 4, 7, 8)
        Return selectedValue.StartsWith("3.") OrElse
                selectedValue.StartsWith("4.") OrElse
                selectedValue.StartsWith("7.") OrElse
                selectedValue.StartsWith("8.")
    End Function

    ''' <summary>
    ''' Check if current cup configuration has incut (configs 2, 4, 6, 8)
    ''' </summary>
    ''' <param name="designData">Design tab data</param>
    ''' <returns>True if cup has incut, False otherwise</returns>
    Private Function CupConfigHasIncut(designData As DesignTabData) As Boolean
        If Not designData.Controls.ContainsKey("CupConfiguration") Then Return False
        Dim cupConfigCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("CupConfiguration"), System.Windows.Controls.ComboBox)
        If cupConfigCombo Is Nothing Then Return False
        ' The combo is read the same way as in CupConfigHasExtension: the selected item first,
        ' then the typed Text.
        Dim selectedValue As String = If(cupConfigCombo.SelectedItem?.ToString(), "")
        If String.IsNullOrEmpty(selectedValue) Then selectedValue = If(cupConfigCombo.Text, "")
        ' Backplate has incut (configs 2, 4, 6, 8)
        Return selectedValue.StartsWith("2.") OrElse
               selectedValue.StartsWith("4.") OrElse
               selectedValue.StartsWith("6.") OrElse
               selectedValue.StartsWith("8.")
    End Function

    ''' <summary>
    ''' Check if current cup configuration has flange (configs 5, 6, 7, 8)
    ''' </summary>
    ''' <param name="designData">Design tab data</param>
    ''' <returns>True if cup has flange, False otherwise</returns>
    Private Function CupConfigHasFlange(designData As DesignTabData) As Boolean
        If Not designData.Controls.ContainsKey("CupConfiguration") Then Return False
        Dim cupConfigCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("CupConfiguration"), System.Windows.Controls.ComboBox)
        If cupConfigCombo Is Nothing Then Return False
        ' Across the three feature checks, the configuration number minus one behaves like a bit
        ' set: incut adds 1, extension adds 2 and flange adds 4. For example, 6 − 1 = 5 = incut +
        ' flange.
        Dim selectedValue As String = If(cupConfigCombo.SelectedItem?.ToString(), "")
        If String.IsNullOrEmpty(selectedValue) Then selectedValue = If(cupConfigCombo.Text, "")
        ' Backplate has flange (configs 5, 6, 7, 8)
        Return selectedValue.StartsWith("5.") OrElse
               selectedValue.StartsWith("6.") OrElse
               selectedValue.StartsWith("7.") OrElse
               selectedValue.StartsWith("8.")
    End Function

    ''' <summary>
    ''' Determines which fields should be editable based on cup configuration.
    ''' </summary>
    ''' <param name="designData">Design tab data</param>
    ''' <param name="editID">Output: True if ID is editable</param>
    ''' <param name="editTH">Output: True if THickness is editable</param>
    ''' <param name="editOD">Output: True if OD is editable</param>
    ''' <returns>True if configuration is valid</returns>
    Private Function GetCupConfigurationEditFlags(designData As DesignTabData,
                                               ByRef editID As Boolean,
                                               ByRef editTH As Boolean,
                                               ByRef editOD As Boolean) As Boolean
        ' The outputs are cleared before any early return, so a False result always leaves all
        ' three flags off. The flags do not line up exactly with the feature checks above. editID
        ' follows incut, and editOD follows flange, but editTH is set for extension or flange.
        ' Configuration 5, for instance, makes the thickness editable even though
        ' CupConfigHasExtension returns False for it.
        editID = False
        editTH = False
        editOD = False

        If Not designData.Controls.ContainsKey("CupConfiguration") Then Return False

        Dim cupConfigCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("CupConfiguration"), System.Windows.Controls.ComboBox)
        If cupConfigCombo Is Nothing Then Return False

        Dim selectedValue As String = If(cupConfigCombo.SelectedItem?.ToString(), "")
        If String.IsNullOrEmpty(selectedValue) Then selectedValue = If(cupConfigCombo.Text, "")
        ' Having no readable selection returns False, while "1." returns True with every flag off.
        ' Callers can therefore tell an unreadable selection apart from a valid bare cup.
        If String.IsNullOrEmpty(selectedValue) Then Return False

        ' Parse configuration number (prefix before period)
        If selectedValue.StartsWith("1.") Then
            ' Config 1: No fields editable
        ElseIf selectedValue.StartsWith("2.") Then
            ' Config 2: Incut - ID editable
            editID = True
        ElseIf selectedValue.StartsWith("3.") Then
            ' Config 3: Extension - THickness editable
            editTH = True
        ElseIf selectedValue.StartsWith("4.") Then
            ' Config 4: Incut + Extension - ID and THickness editable
            editID = True
            editTH = True
        ElseIf selectedValue.StartsWith("5.") Then
            ' Config 5: Flange - THickness and OD editable
            editTH = True
            editOD = True
        ElseIf selectedValue.StartsWith("6.") Then
            ' Config 6: Incut + Flange - ID, THickness, and OD editable
            editID = True
            editTH = True
            editOD = True
        ElseIf selectedValue.StartsWith("7.") Then
            ' Config 7: Back Plate Ext + Flange - THickness and OD editable
            editTH = True
            editOD = True
        ElseIf selectedValue.StartsWith("8.") Then
            ' Config 8: Back Plate Incut + Ext + Flange - ID, THickness, and OD editable
            editID = True
            editTH = True
            editOD = True
        Else
            ' A value with an unrecognized prefix also returns False. Callers such as
            ' ApplyCupConfiguration and UpdateWasherFieldHighlights then make no changes at all.
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies the selected cup configuration to the washer fields in a fixed order. It enables or
    ''' disables each washer combo, replaces values that fall outside their limits, refreshes the
    ''' violation highlights, and then redraws the motor. That way both the highlights and the
    ''' drawing see the values just written. If the configuration cannot be read, nothing is
    ''' changed, and the combos keep their previous enabled state.
    ''' </summary>
    Private Sub ApplyCupConfiguration(designData As DesignTabData)
        Try
            ' Determine editable fields
            Dim editID As Boolean = False, editTH As Boolean = False, editOD As Boolean = False
            If Not GetCupConfigurationEditFlags(designData, editID, editTH, editOD) Then Return

            ' Get cyoke dimensions for default values
            Dim cyokeID As String = GetComboValue(designData, "CyokeID")
            Dim cyokeIDNum As Double = GetNumericValue(designData, "CyokeID")
            Dim wallTH As Double = GetNumericValue(designData, "WallTH")
            ' Cup OD is the bore plus a wall on each side. For example, CyokeID 28.5 and WallTH 4
            ' give 28.5 + 2 × 4 = 36.5.
            Dim cupOD As Double = cyokeIDNum + 2 * wallTH

            ' Get dropdown references
            Dim washerIDCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("WasherID"), System.Windows.Controls.ComboBox)
            Dim washerTHCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("WasherTH"), System.Windows.Controls.ComboBox)
            Dim washerODCombo As System.Windows.Controls.ComboBox = TryCast(designData.Controls("WasherOD"), System.Windows.Controls.ComboBox)

            ' WasherID - set editability (editIDFlag)
            If washerIDCombo IsNot Nothing Then
                washerIDCombo.IsEnabled = editID
                If editID Then
                    ' Set default if empty, invalid, or >= cyokeID
                    Dim currentValue As Double = GetNumericValue(designData, "WasherID")
                    ' A washer ID is accepted only if it is above 0 and below the cup bore.
                    ' Anything else, including an empty field that reads as 0, is replaced.
                    If currentValue <= 0 OrElse currentValue >= cyokeIDNum Then
                        ' The default is 1 below the bore, with a floor of 0.1. For example, a
                        ' bore of 28.5 gives "27.50", while a bore of 0.5 gives max(−0.5, 0.1) =
                        ' 0.1.
                        Dim defaultValue As Double = Math.Max(cyokeIDNum - 1.0, 0.1)
                        washerIDCombo.Text = defaultValue.ToString("F2")
                    End If
                Else
                    ' With no incut, the washer ID is set to the bore text itself.
                    ' InferCupConfigurationFromFields then sees a difference of 0 and reports no
                    ' incut. The text is written only when it differs from the current value.
                    If washerIDCombo.Text <> cyokeID Then washerIDCombo.Text = cyokeID
                End If
            End If

            ' WasherTH - set editability (editTHFlag)
            If washerTHCombo IsNot Nothing Then
                washerTHCombo.IsEnabled = editTH
                If editTH Then
                    ' Set default if <= 0
                    If GetNumericValue(designData, "WasherTH") <= 0 Then
                        ' The 2.00 default is above the "must be greater than 0" limit that
                        ' UpdateWasherFieldHighlights checks, so it is not flagged.
                        washerTHCombo.Text = (2.0).ToString("F2")
                    End If
                Else
                    ' Any configuration without an editable thickness resets it to "0".
                    ' InferCupConfigurationFromFields reads that value as no extension.
                    If washerTHCombo.Text <> "0" Then washerTHCombo.Text = "0"
                End If
            End If

            ' WasherOD - set editability (editODFlag)
            If washerODCombo IsNot Nothing Then
                washerODCombo.IsEnabled = editOD
                If editOD Then
                    ' Set default if <= cupOD
                    If GetNumericValue(designData, "WasherOD") <= cupOD Then
                        ' The default is 5 beyond the cup OD. For example, a cup OD of 36.5 gives
                        ' "41.50", which clears the "greater than cup OD" limit that the highlight
                        ' check uses.
                        Dim defaultValue As Double = cupOD + 5.0
                        washerODCombo.Text = defaultValue.ToString("F2")
                    End If
                Else
                    ' Without a flange, the OD is reset to "0". InferCupConfigurationFromFields
                    ' treats 0 as equal to the cup OD, meaning no flange.
                    If washerODCombo.Text <> "0" Then washerODCombo.Text = "0"
                End If
            End If

            ' Update field highlighting after configuration change
            UpdateWasherFieldHighlights(designData)

            ' Redraw motor to show/hide washer
            If designData.MotorDrawingCanvas IsNot Nothing Then
                ' The redraw happens only when a drawing canvas is registered, and it runs after
                ' all three washer values have been settled.
                DrawMotorOnCanvas(designData.MotorDrawingCanvas, designData)
            End If

        Catch ex As Exception
            ' Suppress exceptions
        End Try
    End Sub

    ''' <summary>
    ''' Updates field highlighting for WasherID, WasherTH, WasherOD
    ''' based on current configuration and values
    ''' </summary>
    Private Sub UpdateWasherFieldHighlights(designData As DesignTabData)
        ' Uses the same configuration flags and the same cup OD formula as ApplyCupConfiguration,
        ' so the fields flagged here are exactly those whose values that method would replace. If
        ' the configuration is unreadable, existing highlights are left as they were.
        Try
            Dim editID As Boolean = False, editTH As Boolean = False, editOD As Boolean = False
            If Not GetCupConfigurationEditFlags(designData, editID, editTH, editOD) Then Return

            Dim cyokeIDNum As Double = GetNumericValue(designData, "CyokeID")
            Dim wallTH As Double = GetNumericValue(designData, "WallTH")
            ' For example, CyokeID 28.5 and WallTH 4 give a cup OD of 36.5.
            Dim cupOD As Double = cyokeIDNum + 2 * wallTH

            Dim washerIDValue As Double = GetNumericValue(designData, "WasherID")
            Dim washerTHValue As Double = GetNumericValue(designData, "WasherTH")
            Dim washerODValue As Double = GetNumericValue(designData, "WasherOD")

            ' WasherID: Only highlight if editable AND value invalid (≤ 0 or ≥ cyokeID)
            ' Don't highlight empty optional fields in non-editable states
            Dim washerIDViolated As Boolean = (editID AndAlso (washerIDValue <= 0 OrElse washerIDValue >= cyokeIDNum))
            Dim washerTHViolated As Boolean = (editTH AndAlso washerTHValue <= 0)
            ' A disabled field is never flagged, so the "0" placed in a disabled field is not
            ' shown as an error. For example, with configuration 5 and a cup OD of 36.5, a
            ' WasherOD of 36.5 is flagged because it is not greater than 36.5, while 36.6 is not.
            Dim washerODViolated As Boolean = (editOD AndAlso washerODValue <= cupOD)

            ' Apply highlighting to actual fields
            SetFieldViolationHighlight(designData, "WasherID", washerIDViolated)
            SetFieldViolationHighlight(designData, "WasherTH", washerTHViolated)
            SetFieldViolationHighlight(designData, "WasherOD", washerODViolated)

        Catch ex As Exception
            ' Suppress exceptions
        End Try
    End Sub

    ''' <summary>
    ''' Apply or remove pink highlighting from a field control
    ''' </summary>
    Private Sub SetFieldViolationHighlight(designData As DesignTabData,
                                           controlName As String,
                                           isViolating As Boolean)
        ' A control name that is not registered, or an entry that is not a Control, is ignored.
        Try
            If Not designData.Controls.ContainsKey(controlName) Then Return

            Dim control As System.Windows.Controls.Control = TryCast(designData.Controls(controlName),
                                                    System.Windows.Controls.Control)
            If control Is Nothing Then Return

            ' A new brush is created on each call, while the red border uses the shared
            ' Brushes.Red.
            If isViolating Then
                ' Pink background (#FFDCDC) with red border
                control.Background = New SolidColorBrush(Color.FromRgb(255, 220, 220))
                control.BorderBrush = Brushes.Red
                control.BorderThickness = New Thickness(1.5)
            Else
                ' Remove violation highlighting by resetting to default
                control.Background = Brushes.White
                ' The border settings are cleared back to whatever the style or default provides.
                ' The background, however, is set explicitly to White rather than cleared.
                control.ClearValue(System.Windows.Controls.Control.BorderBrushProperty)
                control.ClearValue(System.Windows.Controls.Control.BorderThicknessProperty)
            End If
        Catch ex As Exception
            ' Suppress exceptions
        End Try
    End Sub

    ''' <summary>
    ''' Auto-tag cup configuration based on washer dimensions
    ''' Infers the configuration from existing field values
    ''' </summary>
    Private Function InferCupConfigurationFromFields(designData As DesignTabData) As String
        ' Get current field values
        Dim cyokeIDNum As Double = GetNumericValue(designData, "CyokeID")
        ' Infers a configuration label from the current washer values, using the same cup OD
        ' formula as the highlight and apply methods. Each feature test uses a 0.001 margin, so
        ' values that differ only by floating-point noise do not count as a feature.
        Dim wallTH As Double = GetNumericValue(designData, "WallTH")
        ' For example, CyokeID 28.5 and WallTH 4 give a cup OD of 36.5.
        Dim cupOD As Double = cyokeIDNum + 2 * wallTH

        ' A WasherID of 0, or one at or above the bore, is not an incut. An incut needs a value
        ' above 0.001 that is also more than 0.001 below CyokeID.
        Dim washerIDValue As Double = GetNumericValue(designData, "WasherID")
        Dim washerTHValue As Double = GetNumericValue(designData, "WasherTH")
        Dim washerODValue As Double = GetNumericValue(designData, "WasherOD")

        ' Default washerOD to cupOD if it's zero or negative
        If washerODValue <= 0 Then washerODValue = cupOD

        ' Detect feature presence (using small threshold for floating-point comparison)
        ' hasIncut: washer ID is positive AND recessed into the cup (less than cupID)
        Dim hasIncut As Boolean = (washerIDValue > 0.001 AndAlso (cyokeIDNum - washerIDValue) > 0.001)
        ' hasExtension: washer thickness is positive
        Dim hasExtension As Boolean = (washerTHValue > 0.001)
        ' hasFlange: washer OD is greater than cupOD
        Dim hasFlange As Boolean = (washerODValue - cupOD > 0.001)

        ' Map feature combination to configuration
        If hasIncut Then
            ' When a flange is present, the result is 8 whatever the thickness. For example, with
            ' a bore of 28.5 and a cup OD of 36.5, WasherID 27.5, WasherTH 0 and WasherOD 40 give
            ' an incut (1.0 below the bore) and a flange (3.5 above the cup OD), so the result is
            ' "8. Incut + Ext + Flange".
            If hasFlange Then
                Return "8. Incut + Ext + Flange"
            ElseIf hasExtension Then
                Return "4. Incut + Ext"
            Else
                Return "2. Incut"
            End If
        Else
            ' A flange without an incut always returns 7, even with zero thickness. This method
            ' therefore never returns configurations 5 or 6.
            If hasFlange Then
                Return "7. Ext + Flange"
            ElseIf hasExtension Then
                Return "3. Extension"
            Else
                Return "1. Bare cup"
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the pole section caption's tooltip to the shaft diameter with two decimals, so 34 shows
    ''' as "Pole Shaft Diameter = 34.00 mm". UpdateMotorLabelsForGeometry clears this tooltip for
    ''' CYoke and Standard and keeps it for TPole.
    ''' </summary>
    Private Sub UpdateTPoleTooltip(designData As DesignTabData, poleShaftDiameter As Double)
        Try
            Dim label As TextBlock = TryCast(designData.Controls("PoleSatBar_SectionLabel"), TextBlock)
            If label IsNot Nothing Then
                label.ToolTip = $"Pole Shaft Diameter = {poleShaftDiameter:F2} mm"
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Helper method to manage TPole shaft field visibility.
    ''' </summary>
    Private Sub UpdateTPoleShaftVisibility(designData As DesignTabData, geometry As String)
        Try
            ' Control visibility only
            If designData.Controls.ContainsKey("TPSD_Row") Then
                Dim rowElement As FrameworkElement = TryCast(designData.Controls("TPSD_Row"), FrameworkElement)
                If rowElement IsNot Nothing Then
                    ' Only the exact string "TPole" shows the shaft row.
                    ' UpdateMotorLabelsForGeometry never touches TPSD_Row, so this helper is the
                    ' only code here that shows or hides it.
                    rowElement.Visibility = If(geometry = "TPole", Visibility.Visible, Visibility.Collapsed)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the distinct outer diameters of one part family as text for combo lists. The
    ''' partType must be "FrontPlate", "MagnetPart" or "BackPlate". Any other value, a repository
    ''' that is Nothing, an empty result or an exception all give an empty array, never Nothing.
    ''' </summary>
    Private Function GetMotorPartODs(partType As String) As String()
        Try
            Dim uniqueODs As System.Collections.Generic.List(Of Double) = Nothing
            Select Case partType
                Case "FrontPlate"
                    If _frontPlateRepo IsNot Nothing Then uniqueODs = _frontPlateRepo.GetUniqueOuterDiameters()
                Case "MagnetPart"
                    If _magnetPartRepo IsNot Nothing Then uniqueODs = _magnetPartRepo.GetUniqueOuterDiameters()
                Case "BackPlate"
                    If _backPlateRepo IsNot Nothing Then uniqueODs = _backPlateRepo.GetUniqueOuterDiameters()
            End Select
            ' An empty list falls through to the same empty array that the other failure cases
            ' return.
            If uniqueODs IsNot Nothing AndAlso uniqueODs.Count > 0 Then
                ' The repository's order is kept, and each value is formatted with two decimals in
                ' the current culture. For example, 110 becomes "110.00", matching the text
                ' LoadCanonForTopology writes into FPOD and BPOD.
                Return uniqueODs.Select(Function(d) d.ToString("F2")).ToArray()
            End If
        Catch ex As Exception

        End Try
        Return New String() {}
    End Function

#End Region

End Class
