Imports FenneLio.Data
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports System.IO
Imports System.Printing
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Windows.Media
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window

#Region "Spec Templates"

    ''' <summary>
    ''' Builds a new set on every call, so callers may change the result without affecting later
    ''' calls.
    ''' </summary>
    Private Shared Function LpmTemplateKeys() As HashSet(Of String)
        Return New HashSet(Of String) From {
            "Re", "Le", "L2", "R2", "Cmes", "Lces", "Res", "fs",
            "Mms", "Mmd", "Rms", "Cms", "Kms",
            "Bl", "LambdaS", "Qtp", "Qms", "Qes", "Qts", "Vas",
            "n0", "Lm", "Lnom", "Sd"}
    End Function

    ''' <summary>
    ''' Key set for the LSI template; like the LPM set, it is rebuilt on every call and set
    ''' membership makes order irrelevant.
    ''' </summary>
    Private Shared Function LsiTemplateKeys() As HashSet(Of String)
        Return New HashSet(Of String) From {
            "fs", "Re", "Le", "Qms", "Qes", "Qts",
            "Cms", "Kms", "Bl", "Mms", "Rms", "Vas",
            "n0", "Lm", "dTv", "ReTv", "QesTv", "QtsTv", "n0Tv", "LmTv",
            "fsCold", "QmsCold", "QesCold", "QtsCold", "CmsCold", "KmsCold", "BlCold", "VasCold"}
    End Function

    ''' <summary>
    ''' Resolves to a Templates folder under FenneLio in the user's roaming application data and
    ''' creates it on first use.
    ''' </summary>
    Private Shared Function SpecTemplatesDir() As String
        Dim dir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FenneLio", "Templates")
        Try
            ' A failure to create the folder is swallowed and the path is still returned, so the
            ' callers' own Exists checks or error handling deal with a missing folder.
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
        Catch
        End Try
        Return dir
    End Function

    ''' <summary>
    ''' Template names are the file names without the .speadtemplate extension, so the file name,
    ''' not the name stored inside the JSON, decides what the combo shows.
    ''' </summary>
    Private Shared Function LoadTemplateNames() As List(Of String)
        Dim names As New List(Of String)
        Try
            Dim dir = SpecTemplatesDir()
            If IO.Directory.Exists(dir) Then
                For Each f In IO.Directory.GetFiles(dir, "*.speadtemplate")
                    names.Add(IO.Path.GetFileNameWithoutExtension(f))
                Next
            End If
        Catch
        End Try
        ' Sorting is ordinal and case-insensitive, so "beta" and "Alpha" list as Alpha, beta; an
        ' unreadable folder gives an empty list.
        names.Sort(StringComparer.OrdinalIgnoreCase)
        Return names
    End Function

    ''' <summary>
    ''' A missing file, unreadable JSON or a null keys array all give an empty set rather than an
    ''' error; duplicate keys in the file collapse into one entry.
    ''' </summary>
    Private Shared Function LoadTemplateKeys(name As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)
        Try
            Dim path = IO.Path.Combine(SpecTemplatesDir(), name & ".speadtemplate")
            If IO.File.Exists(path) Then
                Dim tf = JsonSerializer.Deserialize(Of SpecTemplateFile)(IO.File.ReadAllText(path))
                If tf IsNot Nothing AndAlso tf.keys IsNot Nothing Then
                    For Each k In tf.keys
                        result.Add(k)
                    Next
                End If
            End If
        Catch
        End Try
        Return result
    End Function

    Private _specTemplateLastSaveOk As Boolean

    ''' <summary>
    ''' Writes indented JSON with version 1, replacing any existing file of the same name; errors
    ''' are shown to the user and not passed on, and _specTemplateLastSaveOk records the outcome.
    ''' </summary>
    Private Sub SaveTemplate(name As String, keys As List(Of String))
        _specTemplateLastSaveOk = False
        Try
            Dim tf As New SpecTemplateFile With {.name = name, .version = 1, .keys = keys}
            Dim opts As New JsonSerializerOptions With {.WriteIndented = True}
            IO.File.WriteAllText(IO.Path.Combine(SpecTemplatesDir(), name & ".speadtemplate"), JsonSerializer.Serialize(tf, opts))
            _specTemplateLastSaveOk = True
        Catch ex As Exception
            MessageBox.Show("Could not save template: " & ex.Message, "Save Template")
        End Try
    End Sub

    ''' <summary>
    ''' Keys come back in SpecMasterRows order, not click order, and only rows whose "SPEC_Row_"
    ''' checkbox exists in the tab's control map are considered.
    ''' </summary>
    Private Function CurrentCheckedKeys(designData As DesignTabData) As List(Of String)
        Dim keys As New List(Of String)
        For Each row In SpecMasterRows()
            Dim cbName = "SPEC_Row_" & row.Key
            If designData.Controls.ContainsKey(cbName) Then
                Dim cb = TryCast(designData.Controls(cbName), CheckBox)
                If cb IsNot Nothing Then
                    ' IsChecked is nullable, so an indeterminate (Nothing) box counts as
                    ' unchecked.
                    If cb.IsChecked = True Then keys.Add(row.Key)
                End If
            End If
        Next
        Return keys
    End Function

    ''' <summary>
    ''' Resulting order is the two built-in entries, then user templates sorted by
    ''' LoadTemplateNames, then Custom last.
    ''' </summary>
    Private Sub PopulateTemplateCombo(designData As DesignTabData, selectName As String)
        Dim cmb = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cmb Is Nothing Then Return
        _specApplyingTemplate = True
        cmb.Items.Clear()
        cmb.Items.Add("Klippel LPM")
        cmb.Items.Add("Klippel LSI")
        For Each n In LoadTemplateNames()
            cmb.Items.Add(n)
        Next
        cmb.Items.Add("Custom")
        ' A name that is not in the rebuilt list, such as a deleted template, falls back to
        ' selecting Custom.
        If selectName IsNot Nothing AndAlso cmb.Items.Contains(selectName) Then
            cmb.SelectedItem = selectName
        Else
            cmb.SelectedItem = "Custom"
        End If
        _specApplyingTemplate = False
    End Sub

    ''' <summary>
    ''' Built-in entries and Custom are not user templates, so Delete is disabled for them and Save
    ''' needs both a user template and unsaved changes.
    ''' </summary>
    Private Sub UpdateTemplateButtons(designData As DesignTabData)
        Dim cmb = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cmb Is Nothing Then Return
        Dim sel As String = TryCast(cmb.SelectedItem, String)
        Dim isUserTemplate As Boolean = sel IsNot Nothing AndAlso
            sel <> "Klippel LPM" AndAlso sel <> "Klippel LSI" AndAlso
            sel <> "Custom"
        Dim btnSave = TryCast(designData.Controls("SPEC_TemplateSave"), Button)
        Dim btnDel = TryCast(designData.Controls("SPEC_TemplateDelete"), Button)
        Dim txtStatus = TryCast(designData.Controls("SPEC_TemplateStatus"), TextBlock)
        If btnSave IsNot Nothing Then btnSave.IsEnabled = isUserTemplate AndAlso _specTemplateDirty
        If btnDel IsNot Nothing Then btnDel.IsEnabled = isUserTemplate
        If txtStatus IsNot Nothing Then
            If isUserTemplate AndAlso _specTemplateDirty Then
                ' For example a selected template "Bass" with changes shows "Bass *  (unsaved
                ' changes)"; a built-in selection clears the text.
                txtStatus.Text = sel & " *  (unsaved changes)"
            ElseIf isUserTemplate Then
                txtStatus.Text = sel
            Else
                txtStatus.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' A built-in or user template ticks exactly its rows; Custom keeps the ticks as they are.
    ''' Changes made by code while the guard flag is set are ignored.
    ''' </summary>
    Private Sub SpecTemplateChanged(designData As DesignTabData)
        If _specApplyingTemplate Then Return
        Dim cmb = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cmb Is Nothing Then Return
        Dim sel As String = TryCast(cmb.SelectedItem, String)
        If sel = "Klippel LPM" Then
            ApplySpecTemplate(designData, LpmTemplateKeys())
        ElseIf sel = "Klippel LSI" Then
            ApplySpecTemplate(designData, LsiTemplateKeys())
        ElseIf sel IsNot Nothing AndAlso sel <> "Custom" Then
            ApplySpecTemplate(designData, LoadTemplateKeys(sel))
        End If
        _specTemplateDirty = False
        UpdateTemplateButtons(designData)
    End Sub

    Private Sub SpecTemplateSaveAs(designData As DesignTabData)
        ' Cancelling the input box yields an empty string, which the trimmed check treats the same
        ' as a blank name.
        Dim name = InputBox("Template name:", "Save Template As", "").Trim()
        If name = "" Then Return
        ' Reserved names are compared exactly and before character replacement, so only these
        ' three exact strings are refused.
        If name = "Klippel LPM" OrElse name = "Klippel LSI" OrElse name = "Custom" Then
            MessageBox.Show("That name is reserved.", "Save Template As")
            Return
        End If
        ' Each character the file system rejects becomes an underscore, so "Sub/Low" is saved as
        ' "Sub_Low" and shown under that name.
        For Each ch In IO.Path.GetInvalidFileNameChars()
            name = name.Replace(ch, "_"c)
        Next
        If IO.File.Exists(IO.Path.Combine(SpecTemplatesDir(), name & ".speadtemplate")) Then
            If MessageBox.Show("Overwrite '" & name & "'?", "Save Template As", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        End If
        ' Repopulating after the save makes the new file appear and selects it; clearing the dirty
        ' flag afterwards lets UpdateTemplateButtons show the clean name with Save disabled.
        SaveTemplate(name, CurrentCheckedKeys(designData))
        If Not _specTemplateLastSaveOk Then Return
        PopulateTemplateCombo(designData, name)
        _specTemplateDirty = False
        UpdateTemplateButtons(designData)
    End Sub

    ''' <summary>
    ''' Overwrites the selected user template's file without asking, unlike Save As; selections that
    ''' are built-in, Custom or not a string do nothing.
    ''' </summary>
    Private Sub SpecTemplateSave(designData As DesignTabData)
        Dim cmb = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cmb Is Nothing Then Return
        Dim sel As String = TryCast(cmb.SelectedItem, String)
        If sel Is Nothing OrElse sel = "Klippel LPM" OrElse sel = "Klippel LSI" OrElse sel = "Custom" Then Return
        SaveTemplate(sel, CurrentCheckedKeys(designData))
        If Not _specTemplateLastSaveOk Then Return
        _specTemplateDirty = False
        UpdateTemplateButtons(designData)
    End Sub

    Private Sub SpecTemplateDelete(designData As DesignTabData)
        Dim cmb = TryCast(designData.Controls("SPEC_Template"), ComboBox)
        If cmb Is Nothing Then Return
        Dim sel As String = TryCast(cmb.SelectedItem, String)
        If sel Is Nothing OrElse sel = "Klippel LPM" OrElse sel = "Klippel LSI" OrElse sel = "Custom" Then Return
        ' Only an explicit Yes deletes; any other answer leaves the file and the combo untouched.
        If MessageBox.Show("Delete template '" & sel & "'?", "Delete Template", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        Try
            Dim path = IO.Path.Combine(SpecTemplatesDir(), sel & ".speadtemplate")
            If IO.File.Exists(path) Then IO.File.Delete(path)
        Catch ex As Exception
            MessageBox.Show("Could not delete template: " & ex.Message, "Delete Template")
        End Try
        ' The combo is reset to Custom and the dirty flag cleared even when deletion failed, so
        ' the list then reflects whatever files remain.
        PopulateTemplateCombo(designData, "Custom")
        _specTemplateDirty = False
        UpdateTemplateButtons(designData)
    End Sub

#End Region

#Region "Spider Designer"

    ''' <summary>
    ''' Builds the spider page by configuring a DesignTabBinder with the tab's data and a
    ''' SpiderDesignControl, registering both controls in the tab's control map, then placing the
    ''' link checkbox in a strip above the designer.
    ''' </summary>
    Private Function CreateSpiderTabPage(designData As DesignTabData) As UIElement
        Dim binder As New DesignTabBinder(Nothing)
        binder.Owner = Me
        binder.DesignTab = designData

        ' The shared Kms data is read from SpiderKmsStore.csv beside the executable only when
        ' absent or empty, so later pages reuse what the first one loaded.
        If SpiderGeometry.KmsData Is Nothing OrElse SpiderGeometry.KmsData.Count = 0 Then
            Dim kmsPath As String = System.IO.Path.Combine(AppContext.BaseDirectory, "SpiderKmsStore.csv")
            SpiderGeometry.KmsData = New SpiderKmsData(kmsPath)
        End If

        Dim repo As New SpiderMaterialRepository(_dbContext)
        Dim spiderMaterials = repo.GetSpiderMaterials()
        binder.DesignControl = New SpiderDesignControl(spiderMaterials, "Poly-Cotton Cloth A")
        ' Registering under these keys is what lets TryGetSpiderDesignControl and
        ' TryGetSpiderLinkBarCheck find the controls later for export.
        designData.Controls("SpiderDesignerControl") = binder.DesignControl
        binder.FeedData = Nothing
        binder.HandlersWired = False

        binder.LinkCheckBox = New CheckBox With {
            .Content = "Link to Initial Design",
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(10, 3, 10, 3),
            .FontSize = 12
        }
        designData.Controls("SpiderLinkBarCheck") = binder.LinkCheckBox

        binder.CheckBoxSetter = New ValueProvider(Of CheckBox)(AddressOf binder.FindSpiderLinkCheckBox)
        binder.BoolSetter = New LockedChangedAction(Of Boolean)(AddressOf binder.SetDeflectionControlsLocked)
        binder.ChangeAction = New VoidAction(AddressOf binder.UpdateSeedDiameter)
        binder.OdSeeded = False
        ' Piecewise-linear lookup clamped at both ends: dEff 100 lies between 80 and 130, t = 0.4,
        ' giving 0.82 + (0.80 − 0.82) × 0.4 = 0.812; dEff 50 gives 0.82 and dEff 500 gives 0.5.
        binder.OdFactor = Function(dEff As Double) As Double
                              Dim p() As Double = {80, 130, 167, 205, 250, 330, 395, 460}
                              Dim q() As Double = {0.82, 0.8, 0.75, 0.71, 0.64, 0.58, 0.55, 0.5}
                              If dEff <= p(0) Then Return q(0)
                              If dEff >= p(p.Length - 1) Then Return q(q.Length - 1)
                              For s As Integer = 0 To p.Length - 2
                                  If dEff >= p(s) AndAlso dEff <= p(s + 1) Then
                                      Dim t As Double = (dEff - p(s)) / (p(s + 1) - p(s))
                                      Return q(s) + (q(s + 1) - q(s)) * t
                                  End If
                              Next
                              ' Reached only when dEff fits no segment, such as NaN, which fails
                              ' every comparison.
                              Return q(q.Length - 1)
                          End Function
        binder.RefreshDeflectionCallback = New VoidAction(AddressOf binder.SeedOuterDiameter)
        ' Rounds to 10 up to 100 and to 100 above: 47 gives 50, 340 gives 300; Math.Round rounds
        ' halves to even, so 250 gives 200; anything at or below 10, including zero or negatives,
        ' gives 10.
        binder.MassConverter = Function(m As Double) As Double
                                   If m <= 10 Then Return 10
                                   If m <= 100 Then Return Math.Round(m / 10) * 10
                                   Return Math.Round(m / 100) * 100
                               End Function
        binder.ApplyAction = New VoidAction(AddressOf binder.UpdateSpiderDeflection)
        binder.RefreshSeedCallback = New VoidAction(AddressOf binder.WireInputChangeHandlers)
        binder.BoolCallback = New LinkedChangedAction(Of Boolean)(AddressOf binder.ApplyLinkedState)
        ' Checking and unchecking the link box and each DesignComputed event from the designer are
        ' routed into the binder, which holds all the delegates set above.
        AddHandler binder.LinkCheckBox.Checked, AddressOf binder.OnTuningLocked
        AddHandler binder.LinkCheckBox.Unchecked, AddressOf binder.OnTuningUnlocked
        AddHandler binder.DesignControl.DesignComputed, AddressOf binder.ApplyFeedData

        ' Frame with subtle background to sit just above the canvas.
        Dim scrollArea As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(238, 241, 246)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(200, 206, 216)),
            .BorderThickness = New Thickness(0, 0, 0, 1)
        }
        ' The checkbox is the strip's only content and sits above the designer.
        scrollArea.Child = binder.LinkCheckBox

        Dim page As New DockPanel
        DockPanel.SetDock(scrollArea, Dock.Top)
        page.Children.Add(scrollArea)
        ' Added last, the designer fills the space the top strip leaves, because DockPanel lets
        ' its last child fill by default.
        page.Children.Add(binder.DesignControl)

        Return page
    End Function

    ''' <summary>
    ''' Returns Nothing when the tab data is missing, when the key was never registered, or when the
    ''' stored object is of another type.
    ''' </summary>
    Private Function TryGetSpiderDesignControl(designData As DesignTabData) As SpiderDesignControl
        If designData Is Nothing Then Return Nothing
        If Not designData.Controls.ContainsKey("SpiderDesignerControl") Then Return Nothing
        Return TryCast(designData.Controls("SpiderDesignerControl"), SpiderDesignControl)
    End Function

    Private Function TryGetSpiderLinkBarCheck(designData As DesignTabData) As CheckBox
        If designData Is Nothing Then Return Nothing
        If Not designData.Controls.ContainsKey("SpiderLinkBarCheck") Then Return Nothing
        Return TryCast(designData.Controls("SpiderLinkBarCheck"), CheckBox)
    End Function

    ''' <summary>
    ''' Returns Nothing when the tab has no spider designer or the designer has no parameters, so
    ''' callers must check before merging the section.
    ''' </summary>
    Private Function BuildSpiderSection(designData As DesignTabData) As Dictionary(Of String, String)
        Dim spider As SpiderDesignControl = TryGetSpiderDesignControl(designData)
        If spider Is Nothing Then Return Nothing

        Dim p As SpiderParams = spider.GetParameters()
        If p Is Nothing Then Return Nothing

        Dim d As New Dictionary(Of String, String)
        ' Invariant culture keeps numbers machine-readable, for example 12.5 stays "12.5" on a
        ' system whose locale writes "12,5".
        Dim UI As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        d("ID") = p.ID.ToString(UI)
        d("OD") = p.OD.ToString(UI)
        d("N") = p.N.ToString(UI)
        ' FirstRollUp, like VariablePitch, is converted without a culture argument.
        d("FirstRollUp") = p.FirstRollUp.ToString()
        d("TaperPct") = p.TaperPct.ToString(UI)
        d("VariablePitch") = p.VariablePitch.ToString()
        d("PitchTaperPct") = p.PitchTaperPct.ToString(UI)
        d("LipWidth") = p.LipWidth.ToString(UI)
        d("NeckType") = p.NeckType.ToString(UI)
        d("NeckAngle") = p.NeckAngle.ToString(UI)
        d("TroughWidth") = p.TroughWidth.ToString(UI)
        d("T") = p.T.ToString(UI)
        d("E") = p.E.ToString(UI)
        d("Nu") = p.Nu.ToString(UI)
        d("Eta") = p.Eta.ToString(UI)
        d("StraightLength") = p.StraightLength.ToString(UI)
        d("ConnectorAngle") = p.ConnectorAngle.ToString(UI)
        d("ProfileType") = p.ProfileType.ToString(UI)
        d("LipNeckPos") = p.LipNeckPos.ToString(UI)
        d("CupHeight") = p.CupHeight.ToString(UI)
        d("CupAngle") = p.CupAngle.ToString(UI)
        d("SafetyPct") = p.SafetyPct.ToString(UI)
        d("LeadInputs") = p.LeadInputs.ToString(UI)
        d("LeadPlacement") = p.LeadPlacement.ToString(UI)
        d("LeadAttachment") = p.LeadAttachment.ToString(UI)
        d("LeadWireIndex") = p.LeadWireIndex.ToString(UI)
        d("LeadResOhm_m") = p.LeadResOhm_m.ToString(UI)
        d("LeadMass_g_m") = p.LeadMass_g_m.ToString(UI)
        d("LeadLength_mm") = p.LeadLength_mm.ToString(UI)

        ' Cross-tab calibration link toggle.
        Dim linkCheck As CheckBox = TryGetSpiderLinkBarCheck(designData)
        ' Written as the literal "True" or "False"; a missing checkbox or an indeterminate state
        ' is exported as "False".
        d("LinkToInitialDesign") = If(linkCheck IsNot Nothing AndAlso linkCheck.IsChecked = True, "True", "False")

        Return d
    End Function

#End Region

End Class
