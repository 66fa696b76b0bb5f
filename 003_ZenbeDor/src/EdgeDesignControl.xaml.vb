Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ' ===== Events =====

    ''' <summary>
    ''' Reads False both before the checkbox exists and while its IsChecked is Nothing
    ''' (indeterminate), because GetValueOrDefault maps Nothing to False.
    ''' </summary>
    Public ReadOnly Property IsLinkDesign As Boolean
        Get
            Return (chkLinkDesign IsNot Nothing AndAlso chkLinkDesign.IsChecked.GetValueOrDefault())
        End Get
    End Property
    Public ReadOnly Property IsLinkSpider As Boolean
        Get
            Return (chkLinkSpider IsNot Nothing AndAlso chkLinkSpider.IsChecked.GetValueOrDefault())
        End Get
    End Property

    ' ===== Public surface the design control / Core reads =====

    ' Cone wall thickness T (mm) for in-control coupling calcs.
    Public ReadOnly Property ConeThicknessMm As Double
        Get
            ' Passes 0.5 mm to ParseSafe as the default, the same default GetConeAssemblyState
            ' uses for "ConeT".
            Return ParseSafe(tbConeT, 0.5)
        End Get
    End Property

    ' Cone neck (VC) ID in mm, pushed in by the owning Design control. 0 ⇒ ignore; an unchanged
    ' value is not rewritten. Locked ⇒ the field is disabled.
    Public Sub SetConeNeckID(idMm As Double, locked As Boolean)
        ' The owner can call this before the field is created; the call is then a no-op and the
        ' value is not remembered.
        If tbConeVCID Is Nothing Then Return
        If idMm > 0 Then
            ' The format keeps at least one and at most three decimals: 38 becomes "38.0" and
            ' 38.1234 becomes "38.123".
            Dim s As String = idMm.ToString("0.0##")
            If tbConeVCID.Text <> s Then tbConeVCID.Text = s
        End If
        ' The lock state is applied even when idMm is 0, so the owner can lock or unlock without
        ' supplying a diameter.
        tbConeVCID.IsEnabled = Not locked
    End Sub

    ' ===== Parameter binding (called by the enclosing window) =====
    Public Function GetParameters() As EdgeParams
        ' Until the controls exist, the caller gets back exactly the EdgeParams it last handed to
        ' SetParameters, not values read from empty fields.
        If _pendingParams IsNot Nothing Then Return _pendingParams
        Return BuildParams()
    End Function
    Public Sub SetParameters(p As EdgeParams)
        If p Is Nothing Then Return
        ' Before initialization the parameters are only stored; GetParameters returns them as they
        ' are until the controls exist.
        If Not _initialized Then
            _pendingParams = p
            Return
        End If
        If tbCenterFlat IsNot Nothing Then
            ' The text is written with _suppress raised, the same flag SetConeAssemblyState raises
            ' around its bulk writes.
            _suppress = True
            tbCenterFlat.Text = p.CenterFlat.ToString("0.0##")
            _suppress = False
        End If
        LoadEdgeExample(p)
    End Sub

    ' ===== Assembly-dialog data bridge =====
    ' Full mechanical-assembly state as STRING values so the Design control can persist it.
    Public Function GetConeAssemblyState() As Dictionary(Of String, String)
        ' Not yet built → return the saved snapshot verbatim (same rule as GetParameters).
        If _pendingAssembly IsNot Nothing Then Return _pendingAssembly
        ' Every number is written in invariant culture, so 2.5 is stored as "2.5" on any locale,
        ' matching the invariant parse in SetNum, SetSlider and SelectComboByIndex.
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Material entries hold the trimmed row text, i.e. the bare material name without the
        ' three-space indent, which is what SelectComboByText compares against. Profiles are
        ' stored as indices, with 0 and 1 standing in when a combo does not exist.
        Dim d As New Dictionary(Of String, String) From {
            {"ConeProfile", If(cbConeProfile Is Nothing, 0, cbConeProfile.SelectedIndex).ToString(inv)},
            {"ConeVCID", NumOf(tbConeVCID, 38.0).ToString(inv)},
            {"ConeDepth", NumOf(tbConeDepth, 55.0).ToString(inv)},
            {"NeckH", NumOf(tbNeckH, 2.0).ToString(inv)},
            {"ConeT", NumOf(tbConeT, 0.5).ToString(inv)},
            {"ConeRho", NumOf(tbConeRho, 450.0).ToString(inv)},
            {"ConeTransition", NumOf(tbConeTransition, 0.0).ToString(inv)},
            {"ConeCurv", If(slConeCurv Is Nothing, 0.0, slConeCurv.Value).ToString(inv)},
            {"VCMass", NumOf(tbVCMass, 2.5).ToString(inv)},
            {"ConeMaterial", ComboItemText(cbConeMaterial)},
            {"DustProfile", If(cbDustProfile Is Nothing, 1, cbDustProfile.SelectedIndex).ToString(inv)},
            {"DustDia", NumOf(tbDustDia, 42.0).ToString(inv)},
            {"DustHeight", NumOf(tbDustHeight, 8.0).ToString(inv)},
            {"DustT", NumOf(tbDustT, 0.3).ToString(inv)},
            {"DustLip", NumOf(tbDustLip, 2.0).ToString(inv)},
            {"DustRho", NumOf(tbDustRho, 450.0).ToString(inv)},
            {"DustBackT", NumOf(tbDustBackT, 3.0).ToString(inv)},
            {"DustBackRho", NumOf(tbDustBackRho, 48.0).ToString(inv)},
            {"Sandwich", If(chkSandwich IsNot Nothing AndAlso chkSandwich.IsChecked.GetValueOrDefault(), "True", "False")},
            {"DustMaterial", ComboItemText(cbDustMaterial)},
            {"ConeSize", ConeSizeName},
            {"ActiveWidth", NumOf(tbActiveWIn, 12.0).ToString(inv)},
            {"SurroundMaterial", ComboItemText(cbMaterial)},
            {"LinkToInitialDesign", If(IsLinkDesign, "True", "False")},
            {"LinkSpider", If(IsLinkSpider, "True", "False")}
        }
        Return d
    End Function

    ''' <summary>
    ''' Writes every field with change chains suppressed, then recomputes once. The order inside the
    ''' Try block matters because a named cone size must be selected before the neck-ID and
    ''' dust-diameter texts overwrite the values it brings.
    ''' </summary>
    Public Sub SetConeAssemblyState(d As Dictionary(Of String, String))
        If d Is Nothing Then Return
        If Not _initialized Then
            _pendingAssembly = d        ' controls materialize on first open — held until then.
            Return
        End If
        ' The Finally block ensures both suppression flags are lowered even if a write throws, so
        ' later user edits still propagate.
        _suppress = True
        _suppressSizeChain = True
        Try
            ' Surround material first.
            SelectComboByText(cbMaterial, DictVal(d, "SurroundMaterial"))
            ' Kit/materials first, then each cone layer's thickness/density.
            SelectComboByIndex(cbConeProfile, d, "ConeProfile")
            SelectComboByIndex(cbDustProfile, d, "DustProfile")
            SelectComboByText(cbConeMaterial, DictVal(d, "ConeMaterial"))
            SelectComboByText(cbDustMaterial, DictVal(d, "DustMaterial"))
            ' Named diameter selection BEFORE the neck-ID/dust-dia text sets.
            SelectComboByText(cbConeSize, DictVal(d, "ConeSize"))
            SetNum(tbConeVCID, d, "ConeVCID", "0.0##")
            SetNum(tbConeDepth, d, "ConeDepth", "0.0##")
            SetNum(tbNeckH, d, "NeckH", "0.0##")
            SetNum(tbConeT, d, "ConeT", "0.0##")
            SetNum(tbConeRho, d, "ConeRho", "0.##")
            SetNum(tbConeTransition, d, "ConeTransition", "0.0##")
            SetNum(tbVCMass, d, "VCMass", "0.0##")
            ' The slider is set before the dust-diameter text box. The slider value is clamped to
            ' its own range, while the text box receives the stored value unclamped.
            SetSlider(slDustDia, d, "DustDia")
            SetNum(tbDustDia, d, "DustDia", "0.0")
            SetNum(tbDustHeight, d, "DustHeight", "0.0##")
            SetNum(tbDustT, d, "DustT", "0.0##")
            SetNum(tbDustLip, d, "DustLip", "0.0##")
            SetNum(tbDustRho, d, "DustRho", "0.##")
            SetNum(tbDustBackT, d, "DustBackT", "0.0##")
            SetNum(tbDustBackRho, d, "DustBackRho", "0.##")
            ' A missing or unrecognised "Sandwich" entry reads as False, so an older snapshot
            ' without the key unchecks the box.
            If chkSandwich IsNot Nothing Then chkSandwich.IsChecked = DictBool(d, "Sandwich")
            ' Curvature after the dust t/ρ.
            SetSlider(slConeCurv, d, "ConeCurv")
            ' Active width last; the chain is suppressed (the saved design value stays authoritative).
            SetNum(tbActiveWIn, d, "ActiveWidth", "0.0#")
        Finally
            _suppressSizeChain = False
            _suppress = False
        End Try
        ' The derived-value updates run once, after suppression is off and every field holds its
        ' restored value, instead of once per field.
        _asmDirty = True
        ' The curvature label mirrors the slider with two decimals, e.g. 0.333 shows as "0.33".
        If tbConeCurvVal IsNot Nothing AndAlso slConeCurv IsNot Nothing Then tbConeCurvVal.Text = slConeCurv.Value.ToString("F2")
        UpdateConeDerived()
        UpdateDustRows()
        CalculateAll()
        ' The link boxes are set last, after CalculateAll, so any reaction to their change sees
        ' the fully restored assembly.
        If chkLinkSpider IsNot Nothing Then chkLinkSpider.IsChecked = DictBool(d, "LinkSpider")
        ' A True link that switches the box on would seed AutoWidth — block that seed (the saved
        ' value is authoritative).
        Dim linkDesign = DictBool(d, "LinkToInitialDesign")
        ' The seed block is set only when a saved True would actually flip an unchecked box. An
        ' already-checked box does not change, and a saved False never seeds.
        If linkDesign AndAlso chkLinkDesign IsNot Nothing Then
            If Not chkLinkDesign.IsChecked.GetValueOrDefault() Then
                _suppressNextAWSeed = True
            End If
        End If
        If chkLinkDesign IsNot Nothing Then chkLinkDesign.IsChecked = linkDesign
    End Sub

    ' Close all popup windows (called on parent Window.Closing).
    Public Sub ClosePopupWindows()
        ' Each Close is wrapped on its own so one window that fails to close does not keep the
        ' rest open.
        For Each w As Window In {_3dWindow, _fxWindow, _kmsWindow, _drawWindow}
            If w IsNot Nothing Then
                Try
                    w.Close()
                Catch
                End Try
            End If
        Next
        ' Clearing the fields makes a later SetPopupsVisible or ClosePopupWindows skip these
        ' windows.
        _3dWindow = Nothing : _fxWindow = Nothing : _kmsWindow = Nothing : _drawWindow = Nothing
    End Sub

    ' Show/hide popup windows in tandem with the host window. IsLoaded guard skips
    ' never-shown windows.
    Public Sub SetPopupsVisible(visible As Boolean)
        For Each w As Window In {_3dWindow, _fxWindow, _kmsWindow, _drawWindow}
            If w IsNot Nothing Then
                Try
                    If Not w.IsLoaded Then Continue For
                    ' Errors are swallowed per window, so one failure does not stop the others
                    ' from following the host.
                    If visible Then w.Show() Else w.Hide()
                Catch
                End Try
            End If
        Next
    End Sub

    ' ===== Helpers for assembly Get/Set =====
    Private Function NumOf(tb As TextBox, def As Double) As Double
        ' Guards the missing-control case before ParseSafe sees the text box.
        If tb Is Nothing Then Return def
        Return ParseSafe(tb, def)
    End Function
    Private Shared Function ComboItemText(cb As ComboBox) As String
        If cb Is Nothing Then Return ""
        ' Returns "" when nothing is selected or the selection is not a ComboBoxItem. The Trim
        ' strips the indent added by BuildMaterialCombo and BuildPartCombo.
        Dim it As ComboBoxItem = TryCast(cb.SelectedItem, ComboBoxItem)
        If it Is Nothing OrElse it.Content Is Nothing Then Return ""
        Return it.Content.ToString().Trim()
    End Function
    Private Shared Function DictVal(d As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        ' A null dictionary, a missing key and a null value all yield "", which every caller
        ' treats as "leave the control unchanged".
        If d IsNot Nothing AndAlso d.TryGetValue(key, v) AndAlso v IsNot Nothing Then Return v.Trim()
        Return ""
    End Function
    Private Shared Function DictBool(d As Dictionary(Of String, String), key As String) As Boolean
        ' Only "true" in any letter case gives True. Anything else, including a missing key, gives
        ' False.
        Return String.Equals(DictVal(d, key), "True", StringComparison.OrdinalIgnoreCase)
    End Function
    ' Invariant-parsed values; missing or unparsable entries keep the current control values.
    Private Shared Sub SetNum(tb As TextBox, d As Dictionary(Of String, String), key As String, fmt As String)
        If tb Is Nothing Then Return
        Dim s As String = DictVal(d, key)
        Dim dv As Double
        ' NumberStyles.Float also accepts exponents such as "5e-1". The text is then formatted in
        ' the current culture, e.g. "55" with "0.0##" becomes "55.0", and 12.3456 with "0.0#"
        ' becomes "12.35".
        If s.Length > 0 AndAlso Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dv) Then
            tb.Text = dv.ToString(fmt)
        End If
    End Sub
    Private Shared Sub SetSlider(sl As Slider, d As Dictionary(Of String, String), key As String)
        If sl Is Nothing Then Return
        Dim s As String = DictVal(d, key)
        Dim dv As Double
        If s.Length > 0 AndAlso Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dv) Then
            ' Out-of-range values are clamped instead of rejected. With a range of 0 to 1, a
            ' stored 1.4 lands on 1.
            sl.Value = Math.Max(sl.Minimum, Math.Min(sl.Maximum, dv))
        End If
    End Sub
    Private Shared Sub SelectComboByIndex(cb As ComboBox, d As Dictionary(Of String, String), key As String)
        If cb Is Nothing Then Return
        Dim s As String = DictVal(d, key)
        Dim idx As Integer
        ' An index outside the current item list is ignored, e.g. "5" for a three-item combo
        ' leaves the selection as it was.
        If s.Length > 0 AndAlso Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idx) _
           AndAlso idx >= 0 AndAlso idx < cb.Items.Count Then cb.SelectedIndex = idx
    End Sub
    Private Shared Sub SelectComboByText(cb As ComboBox, txt As String)
        If cb Is Nothing OrElse String.IsNullOrEmpty(txt) Then Return
        For i = 0 To cb.Items.Count - 1
            Dim it As ComboBoxItem = TryCast(cb.Items(i), ComboBoxItem)
            ' Disabled rows are skipped, so a stored name that equals a family header such as
            ' "Rubber" can never select the header. The match is ordinal and case-sensitive, and
            ' the first matching row wins.
            If it IsNot Nothing AndAlso it.Content IsNot Nothing AndAlso it.IsEnabled AndAlso
               String.Equals(it.Content.ToString().Trim(), txt, StringComparison.Ordinal) Then
                ' The index is only reassigned when it differs, so restoring the current choice
                ' raises no selection change.
                If cb.SelectedIndex <> i Then cb.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ' ===== Integrated card materials =====
    ' Surround families: nu >= CardRubberNuGate is a rubber; otherwise by stiffness a soft foam
    ' (E <= 10 MPa) or a cloth.
    Private Shared Function CardFamily(nu As Double, eMPa As Double) As String
        ' Rubber is decided first on nu alone. Below the gate, E = 10 MPa still counts as foam,
        ' while E = 10.5 MPa is cloth.
        If nu >= CardRubberNuGate Then Return "Rubber"
        If eMPa <= 10 Then Return "Foam"
        Return "Cloth"
    End Function

    Private Sub BuildMaterialCombo()
        If cbMaterial Is Nothing Then Return
        cbMaterial.Items.Clear()
        ' With no materials the combo stays empty, and only the note records why.
        If _surroundMaterials Is Nothing OrElse _surroundMaterials.Count = 0 Then
            _materialsNote = "Surround materials: none loaded from FenneLio.db"
            Return
        End If
        ' Families rubber · foam · cloth (CardFamily), each under a disabled header row.
        Dim hdrBrush = New Media.SolidColorBrush(Media.Color.FromRgb(&H1A, &H56, &HA0))
        ' Families appear in this fixed order. A family with no materials gets no header row.
        For Each fam As String In New String() {"Rubber", "Foam", "Cloth"}
            Dim f As String = fam
            Dim mats = _surroundMaterials.Where(Function(m) CardFamily(m.Nu, m.E) = f).OrderBy(Function(m) m.Name).ToList()
            If mats.Count = 0 Then Continue For
            Dim hdr As New ComboBoxItem()
            hdr.Content = f : hdr.IsEnabled = False : hdr.FontWeight = FontWeights.Bold : hdr.Foreground = hdrBrush
            cbMaterial.Items.Add(hdr)
            For Each m As FenneLio.Data.Models.SurroundMaterial In mats
                Dim it As New ComboBoxItem()
                ' The Tag carries the material object, which is how selectable rows are told apart
                ' from headers, since headers have no Tag.
                it.Content = "   " & m.Name : it.Tag = m
                cbMaterial.Items.Add(it)
            Next
        Next
        ' Land on the first selectable row (SelectComboByText later re-selects by name).
        For i = 0 To cbMaterial.Items.Count - 1
            Dim it As ComboBoxItem = TryCast(cbMaterial.Items(i), ComboBoxItem)
            If it IsNot Nothing AndAlso it.Tag IsNot Nothing Then cbMaterial.SelectedIndex = i : Exit For
        Next
    End Sub

    ' cbMaterial's selected surround material, or Nothing when none.
    Private Function SelectedSurroundMaterial() As FenneLio.Data.Models.SurroundMaterial
        If cbMaterial Is Nothing Then Return Nothing
        Dim it As ComboBoxItem = TryCast(cbMaterial.SelectedItem, ComboBoxItem)
        If it Is Nothing Then Return Nothing
        ' A header row or a missing selection yields Nothing.
        Return TryCast(it.Tag, FenneLio.Data.Models.SurroundMaterial)
    End Function

    ' Category-headed picker content (categories alphabetical, empty ⇒ "Other"), tag = the material.
    Private Sub BuildPartCombo(cb As ComboBox, items As List(Of FenneLio.Data.Models.ConeMaterial))
        If cb Is Nothing Then Return
        cb.Items.Clear()
        Dim hdrBrush = New Media.SolidColorBrush(Media.Color.FromRgb(&H1A, &H56, &HA0))
        If items IsNot Nothing AndAlso items.Count > 0 Then
            ' Categories are sorted alphabetically, and materials inside each category are sorted
            ' by name. An empty category is labelled "Other".
            For Each fam As String In items.Select(Function(m) m.Category).Distinct().OrderBy(Function(c) c)
                Dim f As String = fam
                Dim mats = items.Where(Function(m) m.Category = f).OrderBy(Function(m) m.Name).ToList()
                If mats.Count = 0 Then Continue For
                Dim hdr As New ComboBoxItem()
                hdr.Content = If(String.IsNullOrEmpty(f), "Other", f) : hdr.IsEnabled = False : hdr.FontWeight = FontWeights.Bold : hdr.Foreground = hdrBrush
                cb.Items.Add(hdr)
                For Each m As FenneLio.Data.Models.ConeMaterial In mats
                    Dim it As New ComboBoxItem()
                    it.Content = "   " & m.Name : it.Tag = m
                    cb.Items.Add(it)
                Next
            Next
        End If
        ' Seed the first selectable row so .Text isn't blank.
        For i = 0 To cb.Items.Count - 1
            Dim it As ComboBoxItem = TryCast(cb.Items(i), ComboBoxItem)
            If it IsNot Nothing AndAlso it.Tag IsNot Nothing Then cb.SelectedIndex = i : Exit For
        Next
        ' Reached only when no tagged row exists. With an empty list, Count - 1 is -1, which
        ' leaves nothing selected.
        If cb.SelectedIndex < 0 Then cb.SelectedIndex = cb.Items.Count - 1
    End Sub

    Private Shared Function SelectedPartMaterial(cb As ComboBox) As FenneLio.Data.Models.ConeMaterial
        If cb Is Nothing Then Return Nothing
        Dim it As ComboBoxItem = TryCast(cb.SelectedItem, ComboBoxItem)
        If it Is Nothing Then Return Nothing
        ' Like SelectedSurroundMaterial, but for the cone and dust pickers built by
        ' BuildPartCombo.
        Return TryCast(it.Tag, FenneLio.Data.Models.ConeMaterial)
    End Function

    ' ===== Public: push the diameter list in =====
    Public Sub SetConeSizes(names As IList(Of String), sdForName As Func(Of String, Double?))
        ' ToList takes a separate copy, so later changes to the caller's list do not alter the
        ' combo source. Nothing becomes an empty list.
        _coneSizeNames = If(names Is Nothing, New List(Of String)(), names.ToList())
        ' The lookup is stored as given and may return Nothing for a name.
        _sdLookup = sdForName
        BuildConeSizeCombo()
    End Sub

End Class
