Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports FenneLio.Data.Models
Imports System.IO
Imports System.Text.Json
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits UserControl

#Region "Cone / active-width sizing chain"

    ''' <summary>SizeName dropdown options, smaller → larger (cone area S_d, Table 3).</summary>
    Private Sub BuildConeSizeCombo()
        ' The flag is raised while the items are rebuilt so that the SelectionChanged events fired
        ' by Clear and Add do not run RecomputeODFromSize against a half-built list. Items keep
        ' the order of _coneSizeNames.
        If cbConeSize Is Nothing Then Return
        _suppressSizeChain = True
        cbConeSize.Items.Clear()
        For Each n In _coneSizeNames
            cbConeSize.Items.Add(New ComboBoxItem() With {.Content = n})
        Next
        _suppressSizeChain = False
    End Sub

    ''' <summary>
    ''' Returns the selected item's text, or an empty string when nothing is selected or the combo
    ''' is absent. RecomputeODFromSize treats that empty string as "no size chosen".
    ''' </summary>
    Public ReadOnly Property ConeSizeName As String
        Get
            If cbConeSize Is Nothing Then Return ""
            Dim itm = TryCast(cbConeSize.SelectedItem, ComboBoxItem)
            Return If(itm IsNot Nothing AndAlso itm.Content IsNot Nothing,
                      itm.Content.ToString(), "")
        End Get
    End Property

    ''' <summary>
    ''' Derives the effective cone area from the current OD and ID boxes rather than from the size
    ''' table. Returns 0 when either box is unparseable or not positive.
    ''' </summary>
    Public ReadOnly Property ComputedSdCm2 As Double
        Get
            Dim od = ParseSafe(tbOD, 0)        ' mm
            Dim id = ParseSafe(tbID, 0)        ' mm
            If od <= 0 OrElse id <= 0 Then Return 0
            ' Dividing the sum by 4 gives the mean radius in mm. For example, OD 207 and ID 165
            ' give 93 mm, so the result is π·93²/100 ≈ 271.7 cm².
            Dim dMean = (od + id) / 4.0        ' (OD+ID)/2 halved → effective radius
            Return Math.PI * dMean * dMean / 100.0  ' cm²
        End Get
    End Property

    ''' <summary>
    ''' When driven is True, the size and the OD come from elsewhere, so both the combo and the OD
    ''' box are locked. A name that matches no item leaves the current selection untouched, and an
    ''' empty name only changes the enabled state.
    ''' </summary>
    Public Sub SetConeSize(sizeName As String, driven As Boolean)
        _coneSizeDriven = driven
        If cbConeSize IsNot Nothing Then
            cbConeSize.IsEnabled = Not driven
            If Not String.IsNullOrEmpty(sizeName) Then
                For i As Integer = 0 To cbConeSize.Items.Count - 1
                    Dim itm = TryCast(cbConeSize.Items(i), ComboBoxItem)
                    If itm Is Nothing Then Continue For
                    ' Names are matched with an ordinal, case-sensitive comparison.
                    If String.Equals(itm.Content?.ToString(), sizeName, StringComparison.Ordinal) Then
                        ' The index is written only when it differs. Each write fires
                        ' ConeSize_Changed, which rewrites OD and ID once the control is
                        ' initialized.
                        If cbConeSize.SelectedIndex <> i Then cbConeSize.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End If
        If tbOD IsNot Nothing Then tbOD.IsEnabled = Not driven
    End Sub

    ''' <summary>
    ''' Seeds the active width from the Xmax at 20 % distortion so that the travel fits the roll or
    ''' rolls. A pending skip flag swallows exactly one call and is cleared by it. Type 2 is never
    ''' seeded.
    ''' </summary>
    Public Sub ApplyStartingActiveWidth(xmax20Mm As Double)
        If _suppressNextAWSeed Then
            _suppressNextAWSeed = False
            Return
        End If
        If xmax20Mm <= 0 OrElse tbActiveWIn Is Nothing Then Return
        Dim t = EdgeTypeIndex()
        If t = 2 Then
            Return
        End If
        Dim rolls As Double = 1
        ' The pleat count divides the width for type 3. Type 5 always counts 2 rolls, and type 6
        ' uses at least 2.
        If t = 3 Then rolls = Math.Max(1, ParseIntSafe(cbNPleats))
        If t = 5 Then rolls = 2
        If t = 6 Then rolls = Math.Max(2, ParseIntSafe(cbNRolls))
        ' An unparseable safety value falls back to 80 %. Values below 10 % are raised to 10, so
        ' the divisor is never under 0.1.
        Dim safety = Math.Max(10, ParseSafe(tbSafetyPct, 80))   ' %
        ' Travel is peak-to-peak (2·Xmax), enlarged by the safety fraction and shared among the
        ' rolls. For example, Xmax20 5 mm at 80 % with one roll gives 10 / 0.8 = 12.5 mm.
        Dim awMm = (2.0 * xmax20Mm) / (safety / 100.0) / rolls
        awMm = Math.Max(1.0, awMm)
        ' The suppression flag keeps the Text write from firing ActiveW_Changed. The ID is then
        ' recomputed explicitly on the next line instead.
        _suppressSizeChain = True
        tbActiveWIn.Text = awMm.ToString("0.0#")
        _suppressSizeChain = False
        RecomputeIDFromActiveWidth()
    End Sub

    ''' <summary>
    ''' Prefers an integer Tag on the selected item, so the type code does not depend on its
    ''' position in the list. Otherwise it falls back to SelectedIndex, where no selection (−1)
    ''' becomes 0.
    ''' </summary>
    Private Function EdgeTypeIndex() As Integer
        If cbEdgeType Is Nothing Then Return 0
        Dim itm = TryCast(cbEdgeType.SelectedItem, ComboBoxItem)
        If itm IsNot Nothing AndAlso itm.Tag IsNot Nothing Then
            Dim n As Integer
            If Integer.TryParse(itm.Tag.ToString(), n) Then Return n
        End If
        Return Math.Max(0, cbEdgeType.SelectedIndex)
    End Function

    ''' <summary>
    ''' Always returns at least 1. A missing combo, unparseable text or values below 1 all give 1.
    ''' When no item is selected, the combo's typed Text is parsed instead.
    ''' </summary>
    Private Shared Function ParseIntSafe(cb As ComboBox) As Integer
        If cb Is Nothing Then Return 1
        Dim itm = TryCast(cb.SelectedItem, ComboBoxItem)
        Dim s As String = If(itm IsNot Nothing AndAlso itm.Content IsNot Nothing,
                             itm.Content.ToString(), cb.Text)
        Dim n As Integer
        Return If(Integer.TryParse(s, n), Math.Max(1, n), 1)
    End Function

    ''' <summary>
    ''' Looks up the cone area for the chosen size and derives an effective radius as sqrt(S_d/π)
    ''' times the factor shown. It sets OD to twice that radius plus the active width, then derives
    ''' ID from it. Any missing lookup, empty name or non-positive area leaves OD unchanged.
    ''' </summary>
    Private Sub RecomputeODFromSize()
        If _sdLookup Is Nothing OrElse tbOD Is Nothing Then Return
        Dim sn = ConeSizeName
        If sn.Length = 0 Then Return
        Dim sdM2 = _sdLookup(sn)
        If Not sdM2.HasValue OrElse sdM2.Value <= 0 Then Return
        Dim rEffMm = Math.Sqrt(sdM2.Value / Math.PI) * 1000.0
        Dim activeW = ParseSafe(tbActiveWIn, 12.0)
        Dim od = 2.0 * rEffMm + activeW
        ' The write is suppressed so that OD change handlers do not re-enter the chain. The ID
        ' step follows explicitly.
        _suppressSizeChain = True
        tbOD.Text = od.ToString("0.0#")
        _suppressSizeChain = False
        RecomputeIDFromActiveWidth()
    End Sub

    ''' <summary>
    ''' ID is OD minus the active width on both sides, never below 1 mm. For example, OD 207 with an
    ''' active width of 21 gives 165. A non-positive OD leaves ID as it is.
    ''' </summary>
    Private Sub RecomputeIDFromActiveWidth()
        If tbID Is Nothing OrElse tbOD Is Nothing Then Return
        Dim od = ParseSafe(tbOD, 0)
        If od <= 0 Then Return
        Dim activeW = ParseSafe(tbActiveWIn, 12.0)
        Dim id = od - 2.0 * activeW
        If id < 1 Then id = 1
        Dim idTxt = id.ToString("0.0#")
        ' The text is written only when the formatted value changes, which avoids redundant change
        ' events on ID.
        If tbID.Text <> idTxt Then tbID.Text = idTxt
    End Sub

    Private Sub ConeSize_Changed(s As Object, e As SelectionChangedEventArgs)
        ' User edits run the chain only after OnLoaded has set _initialized. Programmatic writes
        ' made under _suppressSizeChain are ignored.
        If _initialized AndAlso Not _suppressSizeChain Then RecomputeODFromSize()
    End Sub

    Private Sub ActiveW_Changed(s As Object, e As RoutedEventArgs)
        If _initialized AndAlso Not _suppressSizeChain Then RecomputeIDFromActiveWidth()
    End Sub

#End Region

    ''' <summary>
    ''' Every field is reset before InitializeComponent, so handlers fired while the XAML loads see
    ''' _initialized as False and return early.
    ''' </summary>
    Public Sub New()
        _suppress = False
        _initialized = False
        _kmsStoreInfo = "not loaded"
        _currentFile = Nothing
        _designMode = 0
        _sectionFull = False
        _asmDirty = False
        _pendingParams = Nothing
        _pendingAssembly = Nothing
        _suppressNextAWSeed = False
        _drawWindow = Nothing
        _animDir = 1
        _animX = 0
        _3dWindow = Nothing
        _3dConeMesh = Nothing
        _3dCapMesh = Nothing
        _3dSurrMesh = Nothing
        _3dConeModel = Nothing
        _3dCapModel = Nothing
        _3dSurrModel = Nothing
        _3dGroup = Nothing
        _3dConeMat = Nothing
        _3dCapMat = Nothing
        _3dSurrMat = Nothing
        _3dStressMat = Nothing
        _3dSurrS = Nothing
        _3dRotQuat = Quaternion.Identity
        _3dZoom = 1
        _3dDragging = False
        _3dStressMode = False
        CutMode = 0
        _3dOnlySurr = False
        _surroundMaterials = New List(Of SurroundMaterial)()
        _materialsNote = ""
        _coneMaterials = New List(Of ConeMaterial)()
        _dustMaterials = New List(Of ConeMaterial)()
        _coneSizeNames = New List(Of String)()
        _sdLookup = Nothing
        _suppressSizeChain = False
        _coneSizeDriven = False
        _lastSurrMassG = 0
        _fxWindow = Nothing
        _kmsWindow = Nothing
        InitializeComponent()
        ' A 33 ms interval gives about 30 animation ticks per second for OnAnimTick.
        _animTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(33)}
        AddHandler _animTimer.Tick, AddressOf OnAnimTick
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    ''' <summary>
    ''' Null lists keep the empty defaults set by the parameterless constructor. ToList makes the
    ''' control hold its own list instances.
    ''' </summary>
    Public Sub New(surroundMaterials As IList(Of SurroundMaterial), coneMaterials As IList(Of ConeMaterial), dustMaterials As IList(Of ConeMaterial), unroutable As IList(Of String), unusableParts As IList(Of String))
        Me.New()
        If surroundMaterials IsNot Nothing Then
            _surroundMaterials = surroundMaterials.ToList()
        End If
        If coneMaterials IsNot Nothing Then
            _coneMaterials = coneMaterials.ToList()
        End If
        If dustMaterials IsNot Nothing Then
            _dustMaterials = dustMaterials.ToList()
        End If
        Dim notes As New List(Of String)()
        If unroutable IsNot Nothing AndAlso unroutable.Count > 0 Then
            notes.Add(String.Format("{0} surround material(s) skipped - no Poisson ratio in FenneLio.db: ", unroutable.Count) & String.Join(", ", unroutable))
        End If
        If unusableParts IsNot Nothing AndAlso unusableParts.Count > 0 Then
            notes.Add(String.Format("{0} cone/cap material(s) skipped - no density in FenneLio.db: ", unusableParts.Count) & String.Join(", ", unusableParts))
        End If
        ' The skipped-material messages are joined into one note that OnLoaded reports. It stays
        ' empty when nothing was skipped.
        _materialsNote = String.Join("   |   ", notes)
    End Sub

    Private Sub OnLoaded(s As Object, e As RoutedEventArgs)
        Dim firstLoad As Boolean = Not _initialized
        ' This is set first so that the combo builds, the example load and the pending-state calls
        ' below are no longer short-circuited by their _initialized guards.
        _initialized = True
        ' The Kms store is held on EdgeGeometry and loaded only when it is empty, so later
        ' instances reuse the first load. Only the executable's directory is searched.
        If EdgeGeometry.KmsData Is Nothing OrElse EdgeGeometry.KmsData.Count = 0 Then
            Dim kmsPath As String = ""
            Dim candidate As String = Path.Combine(AppContext.BaseDirectory, "EdgeKmsStore.csv")
            If File.Exists(candidate) Then
                kmsPath = candidate
            End If
            If kmsPath <> "" Then
                EdgeGeometry.KmsData = New EdgeKmsData(kmsPath)
                _kmsStoreInfo = String.Format("{0} @ {1}", EdgeGeometry.KmsData.Count, kmsPath)
            Else
                _kmsStoreInfo = String.Format("0 — NOT FOUND (exe dir: {0})", AppContext.BaseDirectory)
            End If
            RaiseEvent StatusChanged(String.Format("Kms store: {0}", _kmsStoreInfo))
        End If
        BuildMaterialCombo()
        BuildPartCombo(cbConeMaterial, _coneMaterials)
        BuildPartCombo(cbDustMaterial, _dustMaterials)
        If _materialsNote.Length > 0 Then
            RaiseEvent StatusChanged(_materialsNote)
        End If
        UpdateRowVisibility(0)
        ' On the first load only, the built-in example is loaded before any pending parameters and
        ' assembly state, so values queued before Loaded override it.
        If firstLoad Then
            LoadEdgeExample(EdgeExamples.HalfRollFoam_Woofer8())
        End If
        If _pendingParams IsNot Nothing Then
            ' Pending state is cleared before it is applied, so a re-entrant path cannot apply it
            ' twice.
            Dim pending As EdgeParams = _pendingParams
            _pendingParams = Nothing
            SetParameters(pending)
        End If
        If _pendingAssembly IsNot Nothing Then
            Dim pendingAsm As Dictionary(Of String, String) = _pendingAssembly
            _pendingAssembly = Nothing
            SetConeAssemblyState(pendingAsm)
        End If
    End Sub

    ''' <summary>
    ''' Holds the result of the last CalculateAll, or Nothing before the first one.
    ''' </summary>
    Public ReadOnly Property EdgeResult As EdgeResult
        Get
            Return _edgeResult
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole recalculation. It builds params, calculates, writes every result display,
    ''' then redraws, feeds the assembly and republishes the surround mass. It does nothing before
    ''' load, while suppressed, or when the template parts are missing.
    ''' </summary>
    Private Sub CalculateAll()
        If Not _initialized OrElse _suppress OrElse tbValidation Is Nothing Then Return
        Dim prm As EdgeParams = BuildParams()
        If prm Is Nothing Then Return
        _edgeResult = EdgeGeometry.Calculate(prm)
        If tbConeOD IsNot Nothing Then
            ' The cone's outer diameter is taken to equal the surround's inner diameter.
            tbConeOD.Text = prm.ID.ToString("F1")
        End If
        SeedAssemblyCanon()
        ' While results and slider limits are written, _suppress stays True so their change
        ' handlers cannot recurse into CalculateAll. Finally restores it even on an exception.
        _suppress = True
        Try
            Dim halfW = (prm.OD - prm.ID) / 2.0
            ' Aspect is H_pp over half the radial span. For example, H_pp 10.5 on a 21 mm
            ' half-width gives 0.50. A zero width or height shows 0.
            Dim aspect = If(halfW > 0 AndAlso prm.H_pp > 0, prm.H_pp / halfW, 0.0)
            tbAspect.Text = aspect.ToString("F2")
            If _edgeResult IsNot Nothing Then
                ' Types 2 and 4 have no H_pp derived from the safety percentage, so both fields
                ' show n/a.
                If prm.Type = 2 OrElse prm.Type = 4 Then
                    tbHppMaxRaw.Text = "n/a"
                    tbHpp.Text = "n/a"
                Else
                    tbHppMaxRaw.Text = _edgeResult.H_pp_max_raw.ToString("F2") & " mm"
                    tbHpp.Text = _edgeResult.H_pp.ToString("F2") & " mm"
                End If
            End If

            If prm.Type = 4 Then
                ' The tri-radius solve uses the type-4 inputs, and its R1 and R3 are shown only
                ' when the geometry is valid. Otherwise the solver's message is shown.
                Dim tri As TriRadiusGeometry = EdgeGeometry.SolveTriRadius(prm.ID, prm.OD, prm.InnerLip, prm.OuterLip, prm.H_pp, prm.R2Rad, prm.R2Ctr)
                If tri.IsValid Then
                    tbR1.Text = tri.R1.ToString("F2") & " mm"
                    tbR3.Text = tri.R3.ToString("F2") & " mm"
                    tbTriValidity.Text = ""
                Else
                    tbR1.Text = "—"
                    tbR3.Text = "—"
                    tbTriValidity.Text = tri.ErrorMsg
                End If
                Dim span = (prm.OD - prm.ID) / 2.0
                If span > 0.1 Then
                    ' The R2 centre is limited to the middle third of the span and kept R2Rad +
                    ' 0.01 from each end. For example, span 21 and R2Rad 3 give 7 to 14.
                    Dim ctrMin = Math.Max(span / 3.0, prm.R2Rad + 0.01)
                    Dim ctrMax = Math.Min(2.0 * span / 3.0, span - prm.R2Rad - 0.01)
                    If ctrMax > ctrMin Then
                        slR2Ctr.Minimum = ctrMin
                        slR2Ctr.Maximum = ctrMax
                        slR2Ctr.Value = Math.Max(ctrMin, Math.Min(ctrMax, prm.R2Ctr))
                    End If
                    ' The minimum height is 2 % above the larger of the two distances from the R2
                    ' centre. For example, a centre at 10.5 on span 21 gives 10.71, with a maximum
                    ' of 23.1.
                    Dim hppMin = Math.Max(prm.R2Ctr, span - prm.R2Ctr) * 1.02
                    Dim hppMax = span * 1.1
                    If hppMax > hppMin Then
                        slTriHpp.Minimum = hppMin
                        slTriHpp.Maximum = hppMax
                        slTriHpp.Value = Math.Max(hppMin, Math.Min(hppMax, prm.H_pp))
                    End If
                    ' R2's radius is kept at 98 % of the nearer side distance. The slider is only
                    ' re-ranged when that exceeds its 0.1 minimum.
                    Dim radMax = 0.98 * Math.Min(prm.R2Ctr, span - prm.R2Ctr)
                    If radMax > 0.11 Then
                        slR2Rad.Minimum = 0.1
                        slR2Rad.Maximum = radMax
                        slR2Rad.Value = Math.Max(0.1, Math.Min(radMax, prm.R2Rad))
                    End If
                    Dim r2Limit = Math.Min(prm.R2Ctr, span - prm.R2Ctr)
                    tbR2Max.Text = r2Limit.ToString("F2") & " mm"
                    ' The family verdict uses height over span and height over thickness. Tall
                    ' cases are checked first, so a ratio above 0.78 wins over any slenderness
                    ' test.
                    Dim ratio = prm.H_pp / span
                    Dim slender = If(prm.T > 0.01, prm.H_pp / prm.T, 0.0)
                    tbTriAS.Text = String.Format("{0:F2} · {1:F1}", ratio, slender)
                    Dim family As String
                    Dim familyBrush As Brush
                    If ratio > 0.85 Then
                        family = "push-limited (too tall — shorten)"
                        familyBrush = Brushes.Firebrick
                    ElseIf ratio > 0.78 Then
                        family = "boundary — tall bullet, going push-limited"
                        familyBrush = Brushes.DarkGoldenrod
                    ElseIf ratio < 0.6 AndAlso slender >= 14.0 Then
                        family = "pull-limited (too thin — thicken)"
                        familyBrush = Brushes.Firebrick
                    ElseIf ratio < 0.6 AndAlso slender > 10.0 Then
                        family = "boundary — thin shallow bullet"
                        familyBrush = Brushes.DarkGoldenrod
                    ElseIf slender > 20.0 Then
                        family = "boundary — very slender"
                        familyBrush = Brushes.DarkGoldenrod
                    Else
                        family = "in usable family"
                        familyBrush = Brushes.ForestGreen
                    End If
                    tbTriFamily.Text = family
                    tbTriFamily.Foreground = familyBrush
                End If
            End If

            If _edgeResult IsNot Nothing AndAlso _edgeResult.IsValid Then
                tbBarKms.Text = _edgeResult.Kms.ToString("F3")
                tbBarCms.Text = _edgeResult.Cms.ToString("F4")
                tbBarXmax10.Text = _edgeResult.Xmax.ToString("F2")
                tbBarXmax20.Text = _edgeResult.Xmax20.ToString("F2")
                tbBarXbrkPos.Text = _edgeResult.X_break_pos.ToString("F2")
                tbBarXbrkNeg.Text = _edgeResult.X_break_neg.ToString("F2")
                tbBarMedge.Text = _edgeResult.M_edge_total.ToString("F2")
                tbMedge.Text = _edgeResult.M_edge_total.ToString("F2") & " g"
                tbMedgeHalf.Text = _edgeResult.M_edge_half.ToString("F2") & " g"
                ' The displacement slider spans ±110 % of Xmax. A NaN or infinite Xmax falls back
                ' to 6 mm, and the range is at least 1 mm.
                Dim range = _edgeResult.Xmax * 1.1
                If Double.IsNaN(range) OrElse Double.IsInfinity(range) Then
                    range = 6.0
                End If
                range = Math.Max(1.0, range)
                slDisplacement.Minimum = -range
                slDisplacement.Maximum = range
                tbValidation.Text = "OK"
                ' A null verdict becomes an empty string and shows as ANALYTIC, as does any
                ' unrecognised text.
                Select Case UCase(If(_edgeResult.MarkedVerdict, ""))
                    Case "GOOD"
                        StatusBadge.Background = New SolidColorBrush(Color.FromRgb(51, 170, 68))
                        tbBarStatus.Text = "✓ GOOD"
                    Case "CAUTION"
                        StatusBadge.Background = New SolidColorBrush(Color.FromRgb(208, 146, 27))
                        tbBarStatus.Text = "⚠ CAUTION"
                    Case "BAD"
                        StatusBadge.Background = New SolidColorBrush(Color.FromRgb(184, 46, 46))
                        tbBarStatus.Text = "⊖ BAD"
                    Case Else
                        StatusBadge.Background = New SolidColorBrush(Color.FromRgb(122, 132, 146))
                        tbBarStatus.Text = "ANALYTIC"
                End Select
                Dim extra As String = ""
                ' Symmetry is reported only for tri-radius edges backed by store data. The
                ' Xmax_pos > 0.01 test guards the division.
                If GetEdgeTypeFromCombo() = 4 AndAlso _edgeResult.UsingData AndAlso _edgeResult.Xmax_pos > 0.01 Then
                    Dim sym = 100.0 * _edgeResult.Xmax_neg / _edgeResult.Xmax_pos
                    ' Negative over positive Xmax as a percentage. For example, +5 and −3.5 give
                    ' 70 %, which is pull-limited. The balanced band is 80–125 %.
                    Dim limitKind As String = If(sym < 80.0, "pull-limited", If(sym > 125.0, "push-limited", "balanced"))
                    extra = String.Format("  sym {0:F0}% ({1})", sym, limitKind)
                    Dim valley = _edgeResult.KmsValleyRatio
                    ' A valley ratio of 0.5 is reported as a 2.0:1 dip. Ratios outside 0.4–0.6 add
                    ' nothing.
                    If valley >= 0.4 AndAlso valley <= 0.6 Then
                        extra &= String.Format("  eversion dip {0:F1}:1 (normal TR)", 1.0 / valley)
                    End If
                End If
                RaiseEvent StatusChanged(String.Format("ⓘ {0} [store {1}] | Kms={2:F3} N/mm  Xmax +{3:F1}/−{4:F1} mm (marked edges)  XC75={5:F1} XC50={6:F1}  Verdict: {7}{8}", New Object() {_edgeResult.EngineMode, _kmsStoreInfo, _edgeResult.Kms, _edgeResult.Xmax_pos, _edgeResult.Xmax_neg, _edgeResult.XC75, _edgeResult.XC50, _edgeResult.MarkedVerdict, extra}))
            Else
                Dim msg As String = If(_edgeResult IsNot Nothing, _edgeResult.ValidationMessage, "Build error")
                tbValidation.Text = msg
                ClearResults()
                StatusBadge.Background = New SolidColorBrush(Color.FromRgb(204, 68, 51))
                tbBarStatus.Text = "ERR"
                RaiseEvent StatusChanged(String.Format("Edge: {0}", msg))
            End If
        Finally
            _suppress = False
        End Try
        DrawAll(_animX)
        RefreshEdgePopups()
        ' Design mode 1 does not push the assembly feed.
        If _designMode <> 1 Then
            RaiseAssemblyFeed()
        End If
        ' This runs last so that a known surround mass overrides the edge mass written from the
        ' result above.
        PublishSurroundMass()
    End Sub

    Private Sub PublishSurroundMass()
        ' A stored mass of zero or less leaves the calculated edge mass on display. Otherwise all
        ' three mass fields show the stored mass, with half of it for the half field.
        If _lastSurrMassG <= 0 Then Return
        If tbBarMedge IsNot Nothing Then
            tbBarMedge.Text = _lastSurrMassG.ToString("F2")
        End If
        If tbMedge IsNot Nothing Then
            tbMedge.Text = _lastSurrMassG.ToString("F2") & " g"
        End If
        If tbMedgeHalf IsNot Nothing Then
            tbMedgeHalf.Text = (_lastSurrMassG / 2.0).ToString("F2") & " g"
        End If
    End Sub

    ''' <summary>
    ''' Keeps the cone-assembly fields consistent with the current surround ID. Defaults are written
    ''' only while the assembly has not been edited (_asmDirty False), and derived values are always
    ''' refreshed.
    ''' </summary>
    Private Sub SeedAssemblyCanon()
        If Not _initialized Then Return
        Dim prm As EdgeParams = BuildParams()
        If prm Is Nothing Then Return
        Dim coneOd = prm.ID
        If tbConeOD IsNot Nothing Then
            tbConeOD.Text = coneOd.ToString("F1")
        End If
        If Not _asmDirty Then
            ' The caller's suppression state is saved and restored, so this works both inside and
            ' outside CalculateAll's suppressed block.
            Dim wasSuppressed = _suppress
            _suppress = True
            Try
                ' Default cone depth is a quarter of the cone OD, so a 160 mm cone gets 40.0. The
                ' dust-cap diameter is twice the voice-coil ID, which is 76 mm with the 38 mm
                ' fallback.
                tbConeDepth.Text = (coneOd / 4.0).ToString("F1")
                Dim vcId = ParseSafe(tbConeVCID, 38.0)
                tbDustDia.Text = (2.0 * vcId).ToString("F1")
                If slDustDia IsNot Nothing Then
                    ' The slider value is clamped to its maximum, because a larger value would be
                    ' rejected.
                    slDustDia.Value = Math.Min(slDustDia.Maximum, 2.0 * vcId)
                End If
                tbDustLip.Text = "2.0"
                tbNeckH.Text = "2.0"
                cbConeProfile.SelectedIndex = 0
            Finally
                _suppress = wasSuppressed
            End Try
        End If
        UpdateConeDerived()
    End Sub

    ''' <summary>
    ''' Only the result fields are reset to a dash. The aspect, H_pp and tri-radius displays keep
    ''' their last text.
    ''' </summary>
    Private Sub ClearResults()
        Dim boxes As TextBlock() = New TextBlock() {tbBarKms, tbBarCms, tbBarXmax10, tbBarXmax20, tbBarXbrkPos, tbBarXbrkNeg, tbBarMedge, tbMedge, tbMedgeHalf}
        For Each tb In boxes
            tb.Text = "—"
        Next
    End Sub

    ''' <summary>
    ''' Each field falls back to a fixed default when its box does not parse. The defaults give a
    ''' 207/165 mm edge with a 21 mm half-span.
    ''' </summary>
    Private Function BuildParams() As EdgeParams
        Dim prm As New EdgeParams()
        prm.Type = GetEdgeTypeFromCombo()
        prm.ID = ParseSafe(tbID, 165.0)
        prm.OD = ParseSafe(tbOD, 207.0)
        prm.InnerLip = ParseSafe(tbInnerLip, 3.0)
        prm.OuterLip = ParseSafe(tbOuterLip, 6.0)
        prm.SafetyPct = ParseSafe(tbSafetyPct, 75.0)
        prm.T = ParseSafe(tbT, 1.6)
        prm.E = ParseSafe(tbE, 1.2)
        ' The material card is chosen by Poisson ratio first: at or above the rubber gate means
        ' rubber. Otherwise a modulus of 10 or less counts as foam, and anything stiffer as
        ' treated cloth.
        If ParseSafe(tbNu, 0.47) >= CardRubberNuGate Then
            prm.MaterialCard = "NBR_SBR_Rubber_MR"
        ElseIf prm.E <= 10.0 Then
            prm.MaterialCard = "SURROUND_FOAM_POLYETHER_PU"
        Else
            prm.MaterialCard = "SURROUND_CLOTH_TREATED"
        End If
        prm.Eta = ParseSafe(tbEta, 0.28)
        prm.Nu = ParseSafe(tbNu, 0.46)
        prm.Rho = ParseSafe(tbRho, 80.0)
        prm.C_break_pos = ParseSafe(tbCbrkPos, 0.73)
        prm.C_break_neg = ParseSafe(tbCbrkNeg, 0.59)
        prm.K2_scale = ParseSafe(tbK2Scale, 1.0)
        Select Case prm.Type
            Case 0
                prm.FirstRollUp = True
            Case 1
                prm.FirstRollUp = False
            Case 3
                ' For pleated edges, the first item of the roll combo means up.
                prm.FirstRollUp = cbFirstRoll.SelectedIndex = 0
            Case Else
                prm.FirstRollUp = True
        End Select
        Dim halfSpan = (prm.OD - prm.ID) / 2.0
        ' H_pp is derived only for a positive span. Otherwise it keeps whatever EdgeParams starts
        ' with. Type 4 is skipped here because its height is read directly further down.
        If halfSpan > 0 Then
            Select Case prm.Type
                Case 4
                Case 2
                    prm.H_pp = 0
                Case 3
                    Dim nPleats = NPleatCountFromCombo()
                    Dim pleatW = halfSpan / nPleats
                    ' Pleat height is one pleat width scaled by the safety percentage.
                    prm.H_pp = pleatW * prm.SafetyPct / 100.0
                Case 5
                    Dim flat5 = Math.Max(0.0, ParseSafe(tbCenterFlat, 0.0))
                    ' The span minus the centre flat is split over two rolls, and the height is
                    ' half a roll width times the safety fraction. For example, span 21, flat 5
                    ' and 75 % give 4 × 0.75 = 3.0. A roll is never narrower than 0.5 mm.
                    prm.H_pp = 0.5 * Math.Max(0.5, (halfSpan - flat5) / 2.0) * prm.SafetyPct / 100.0
                Case 6
                    Dim nRolls = NRollCountFromCombo()
                    Dim flat6 = Math.Max(0.0, ParseSafe(tbCenterFlat, 0.0))
                    ' Between N rolls there are N − 1 flats. For example, span 21, 3 rolls, flat 2
                    ' and 75 % give 17/3 × 0.5 × 0.75 ≈ 2.13.
                    prm.H_pp = 0.5 * Math.Max(0.5, (halfSpan - (nRolls - 1) * flat6) / nRolls) * prm.SafetyPct / 100.0
                Case Else
                    ' A single roll is as high as half the span times the safety fraction. For
                    ' example, 21 / 2 × 0.75 = 7.875 mm.
                    prm.H_pp = halfSpan / 2.0 * prm.SafetyPct / 100.0
            End Select
        End If
        Select Case prm.Type
            Case 3
                prm.N_pleats = NPleatCountFromCombo()
                prm.PleatProfile = If(cbPleatProfile Is Nothing OrElse cbPleatProfile.SelectedIndex <> 1, 0, 1)
            Case 4
                Dim span = (prm.OD - prm.ID) / 2.0
                prm.H_pp = ParseSafe(tbTriHpp, 10.0)
                prm.R2Rad = ParseSafe(tbR2Rad, 3.0)
                ' An unreadable R2 centre defaults to mid-span once the span exceeds 0.1 mm.
                prm.R2Ctr = ParseSafe(tbR2Ctr, If(span > 0.1, span / 2.0, 14.75))
            Case 5
                prm.CenterFlat = Math.Max(0.0, ParseSafe(tbCenterFlat, 0.0))
            Case 6
                prm.N_rolls = NRollCountFromCombo()
                prm.NRollProfile = 0
                prm.CenterFlat = Math.Max(0.0, ParseSafe(tbCenterFlat, 0.0))
        End Select
        Return prm
    End Function

    ''' <summary>
    ''' Unit suffixes written by the result displays are stripped before parsing with the current
    ''' culture. Any other unparseable text, such as a dash, returns the default.
    ''' </summary>
    Private Function ParseSafe(tb As TextBox, def As Double) As Double
        Dim value As Double
        If Double.TryParse(tb.Text.Replace(" mm", "").Replace(" g", "").Replace("°", "").Replace("%", "").Trim(), value) Then
            Return value
        End If
        Return def
    End Function

End Class
