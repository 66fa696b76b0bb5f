Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class SpiderDesignControl
    Inherits UserControl

    ' 3D window state

    ' Lead wire type names

    ''' <summary>
    ''' Builds the lead-wire dialog in code. Changing the wire type, the coil count or any text box
    ''' copies every control into _params and reruns the full design, so the green readouts always
    ''' match the current inputs.
    ''' </summary>
    Private Sub LeadWires_Click(s As Object, e As RoutedEventArgs)
        Dim DialogWindow As New System.Windows.Window With {
            .Title = "Lead Wire Configuration", .Width = 340, .Height = 530,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner, .ResizeMode = ResizeMode.NoResize,
            .Background = New SolidColorBrush(Color.FromRgb(242, 244, 248))}
        ' If getting or setting the owner throws, the dialog still opens, just without an owner.
        Try : DialogWindow.Owner = System.Windows.Window.GetWindow(Me) : Catch : End Try

        Dim sp As New StackPanel With {.Margin = New Thickness(16, 12, 16, 12)}
        ' Small factories keep the styling consistent for labels, combos, editable boxes and the
        ' green read-only results.
        Dim lbl = Function(txt As String) As TextBlock
                      Return New TextBlock With {.Text = txt, .FontSize = 12,
                                                 .Foreground = New SolidColorBrush(Color.FromRgb(51, 51, 68)),
                                                 .Margin = New Thickness(0, 6, 0, 2)}
                  End Function
        Dim cboF = Function() As ComboBox
                       Return New ComboBox With {.FontSize = 12, .Height = 24, .Margin = New Thickness(0, 0, 0, 2)}
                   End Function
        Dim txtF = Function(txt As String) As TextBox
                       Return New TextBox With {.Text = txt, .FontSize = 12, .Height = 22,
                                                .Margin = New Thickness(0, 0, 0, 2), .Padding = New Thickness(3, 1, 3, 1)}
                   End Function
        Dim readF = Function(txt As String) As TextBlock
                        Return New TextBlock With {.Text = txt, .FontSize = 12,
                                                   .Foreground = New SolidColorBrush(Color.FromRgb(0, 120, 60)),
                                                   .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 4)}
                    End Function

        ' Wire type
        sp.Children.Add(lbl("Wire type"))
        Dim WireTypeCombo = cboF()
        For Each n In LeadWireNames : WireTypeCombo.Items.Add(n) : Next
        ' Clamps the stored index into 0..8, so 12 selects item 8 and -1 selects item 0.
        WireTypeCombo.SelectedIndex = Math.Max(0, Math.Min(8, _params.LeadWireIndex))
        sp.Children.Add(WireTypeCombo)

        ' Resistance — editable
        sp.Children.Add(lbl("Resistance (Ω/m)"))
        ' Shown in full with a point as separator, so the text parses back to the same value.
        ' RefreshAction parses the text back on every change.
        Dim ResistanceBox = txtF(_params.LeadResOhm_m.ToString("R", Globalization.CultureInfo.InvariantCulture)) : sp.Children.Add(ResistanceBox)

        ' Mass — editable
        sp.Children.Add(lbl("Mass (g/m)"))
        Dim MassBox = txtF(_params.LeadMass_g_m.ToString("R", Globalization.CultureInfo.InvariantCulture)) : sp.Children.Add(MassBox)

        ' Coil config
        sp.Children.Add(lbl("Coil / leads"))
        Dim InputsCombo = cboF()
        InputsCombo.Items.Add("Single coil — 2 leads") : InputsCombo.Items.Add("Dual coil — 4 leads")
        ' LeadInputs counts coils (1 or 2), so the combo index is one less. A value of 1 selects
        ' "Single coil — 2 leads".
        InputsCombo.SelectedIndex = _params.LeadInputs - 1 : sp.Children.Add(InputsCombo)

        ' Lead length — editable
        sp.Children.Add(lbl("Lead length per lead (mm)"))
        Dim LengthBox = txtF(_params.LeadLength_mm.ToString("R", Globalization.CultureInfo.InvariantCulture)) : sp.Children.Add(LengthBox)

        ' Re (read-only)
        sp.Children.Add(lbl("Re leads"))
        ' Stays a dash only until the first RefreshAction call below fills it.
        Dim ResistanceResultBlock = readF("—") : sp.Children.Add(ResistanceResultBlock)

        ' Mms (read-only)
        sp.Children.Add(lbl("Mms leads"))
        Dim MassResultBlock = readF("—") : sp.Children.Add(MassResultBlock)

        ' Placement
        sp.Children.Add(lbl("Lead placement"))
        Dim PlacementCombo = cboF()
        PlacementCombo.Items.Add("Same side") : PlacementCombo.Items.Add("180° apart")
        ' Any stored value above 1 is shown as "180° apart".
        PlacementCombo.SelectedIndex = Math.Min(1, _params.LeadPlacement) : sp.Children.Add(PlacementCombo)

        ' Attachment
        sp.Children.Add(lbl("Attachment method"))
        Dim AttachmentCombo = cboF()
        AttachmentCombo.Items.Add("Free") : AttachmentCombo.Items.Add("Woven into spider")
        AttachmentCombo.Items.Add("Stitched to spider")
        ' Any stored value above 2 is shown as "Stitched to spider".
        AttachmentCombo.SelectedIndex = Math.Min(2, _params.LeadAttachment) : sp.Children.Add(AttachmentCombo)

        ' Recalculate Re and Mms and update result
        Dim RecalculateAction = Sub()
                                    ' Reruns the whole design on _params and replaces _result. The
                                    ' next 3D build therefore uses the recomputed radii as well.
                                    _result = Physics.SpiderGeometry.Design(_params)
                                    If _result.Valid Then
                                        ' Resistance is shown to four decimals, as on the drawing
                                        ' sheet, and wire length to whole millimetres. For example
                                        ' 0.01234 Ω and 409.6 mm give "0.0123 Ω  (410 mm wire)".
                                        ResistanceResultBlock.Text = _result.LeadReOhm.ToString("F4") & " Ω  (" &
                                            _result.LeadWireLength_mm.ToString("F0") & " mm wire)"
                                        ' Mass is shown to two decimals, so 0.456 g reads "0.46
                                        ' g".
                                        MassResultBlock.Text = _result.LeadWireMass_g.ToString("F2") & " g  (±10% fine-tune)"
                                    Else
                                        ' An invalid design shows dashes rather than stale
                                        ' numbers.
                                        ResistanceResultBlock.Text = "—" : MassResultBlock.Text = "—"
                                    End If
                                End Sub

        ' Sync UI state to params
        Dim RefreshAction = Sub()
                                ' A dual coil forces "180° apart" and locks the combo.
                                If InputsCombo.SelectedIndex = 1 Then PlacementCombo.SelectedIndex = 1
                                PlacementCombo.IsEnabled = InputsCombo.SelectedIndex <> 1
                                ' Copies every control, not just the one that fired, so it does
                                ' not matter which handler triggered the refresh.
                                _params.LeadWireIndex = WireTypeCombo.SelectedIndex
                                ' Converts the combo index back to a coil count: index 1 gives 2.
                                _params.LeadInputs = InputsCombo.SelectedIndex + 1
                                _params.LeadPlacement = PlacementCombo.SelectedIndex
                                _params.LeadAttachment = AttachmentCombo.SelectedIndex
                                ' Parsed with the invariant culture, so the decimal separator must
                                ' be a point. When parsing fails, TryParse stores 0, so a cleared
                                ' box or "abc" recalculates with 0.
                                Double.TryParse(ResistanceBox.Text, Globalization.NumberStyles.Float,
                                                Globalization.CultureInfo.InvariantCulture, _params.LeadResOhm_m)
                                Double.TryParse(MassBox.Text, Globalization.NumberStyles.Float,
                                                Globalization.CultureInfo.InvariantCulture, _params.LeadMass_g_m)
                                Double.TryParse(LengthBox.Text, Globalization.NumberStyles.Float,
                                                Globalization.CultureInfo.InvariantCulture, _params.LeadLength_mm)
                                ' Readouts are recalculated only after all fields have been
                                ' synced.
                                RecalculateAction()
                            End Sub

        ' Each handler ignores its event arguments and funnels into RefreshAction.
        ' A listed wire type fills its resistance and mass from the wire table; Custom keeps the
        ' typed values. The box changes rerun RefreshAction as well.
        AddHandler WireTypeCombo.SelectionChanged,
            Sub()
                Dim i = WireTypeCombo.SelectedIndex
                If i >= 0 AndAlso i <> LeadWireCustomIndex Then
                    ResistanceBox.Text = LeadWireRes(i).ToString(Globalization.CultureInfo.InvariantCulture)
                    MassBox.Text = LeadWireMass(i).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
                RefreshAction()
            End Sub
        AddHandler InputsCombo.SelectionChanged, Sub() RefreshAction()
        AddHandler ResistanceBox.TextChanged, Sub() RefreshAction()
        AddHandler MassBox.TextChanged, Sub() RefreshAction()
        AddHandler LengthBox.TextChanged, Sub() RefreshAction()
        AddHandler PlacementCombo.SelectionChanged, Sub() RefreshAction()
        AddHandler AttachmentCombo.SelectionChanged, Sub() RefreshAction()
        ' Values as they were before the dialog, put back if it is not confirmed with OK.
        Dim oldWireIndex = _params.LeadWireIndex
        Dim oldInputs = _params.LeadInputs
        Dim oldPlacement = _params.LeadPlacement
        Dim oldAttachment = _params.LeadAttachment
        Dim oldResOhm = _params.LeadResOhm_m
        Dim oldMass = _params.LeadMass_g_m
        Dim oldLength = _params.LeadLength_mm
        Dim oldResult = _result
        ' This first call fills the readouts. It also writes the clamped selections back into
        ' _params, so a stored wire index of 12 becomes 8.
        RefreshAction()
        ' In a single-line If, both colon-separated statements depend on the condition. A dual
        ' coil forces "180° apart" and locks the combo. RefreshAction repeats this check on every
        ' change.
        If InputsCombo.SelectedIndex = 1 Then PlacementCombo.SelectedIndex = 1 : PlacementCombo.IsEnabled = False

        ' OK / Cancel
        Dim btnRow As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        Dim btnOK = New Button With {.Content = "OK", .Width = 70, .Height = 26, .Margin = New Thickness(0, 0, 8, 0), .IsDefault = True}
        Dim btnC = New Button With {.Content = "Cancel", .Width = 70, .Height = 26, .IsCancel = True}
        btnRow.Children.Add(btnOK) : btnRow.Children.Add(btnC) : sp.Children.Add(btnRow)
        ' Setting DialogResult closes the modal window. Cancel (or Escape, via IsCancel) closes it
        ' with a false result.
        AddHandler btnOK.Click, Sub(sender2, ev2) DialogWindow.DialogResult = True
        DialogWindow.Content = New ScrollViewer With {.Content = sp, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        ' Blocks until the dialog closes. Unless OK was pressed, the earlier values are put back.
        If Not DialogWindow.ShowDialog().GetValueOrDefault() Then
            _params.LeadWireIndex = oldWireIndex
            _params.LeadInputs = oldInputs
            _params.LeadPlacement = oldPlacement
            _params.LeadAttachment = oldAttachment
            _params.LeadResOhm_m = oldResOhm
            _params.LeadMass_g_m = oldMass
            _params.LeadLength_mm = oldLength
            _result = oldResult
        End If
    End Sub

    ''' <summary>
    ''' Opens the non-modal 3D view, or brings the existing one to the front if it is still open.
    ''' </summary>
    Private Sub Show3DSpider_Click(s As Object, e As RoutedEventArgs)
        ' A closed window is no longer loaded, so closing the view lets the next click build a
        ' fresh one. Both Activate and Return run only when the condition holds.
        If _previewWindow IsNot Nothing AndAlso _previewWindow.IsLoaded Then _previewWindow.Activate() : Return
        ' A new window always starts unrotated at zoom 1.0.
        _rotationQuaternion = Media3D.Quaternion.Identity
        _zoomFactor = 1.0

        _previewWindow = New Window With {.Title = "Spider — 3D Surface View", .Width = 700, .Height = 580,
            .Background = New SolidColorBrush(Color.FromRgb(18, 22, 34)),
            .WindowStyle = WindowStyle.SingleBorderWindow, .ResizeMode = ResizeMode.CanResize}

        ' Layout: toolbar + viewport
        Dim dp As New DockPanel()

        ' Toolbar — just Stress color + cut mode
        Dim tb As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(6, 4, 0, 4)}
        ' Starts from the stress mode left by the previous window.
        Dim cbStress As New CheckBox With {.Content = "Stress Color", .Foreground = Brushes.White,
            .Margin = New Thickness(4, 2, 12, 2), .FontSize = 12, .IsChecked = _3dStressMode, .VerticalAlignment = VerticalAlignment.Center}
        Dim ModeCombo As New ComboBox With {.FontSize = 11, .Width = 90, .Height = 22, .Margin = New Thickness(4, 2, 12, 2), .VerticalAlignment = VerticalAlignment.Center}
        ModeCombo.SelectedIndex = _cutModeIndex
        ModeCombo.Items.Add("Full") : ModeCombo.Items.Add("3/4 Section") : ModeCombo.Items.Add("1/2 Section")
        tb.Children.Add(cbStress) : tb.Children.Add(ModeCombo)
        ' The toolbar docks at the top. The viewport, added last, fills the rest because DockPanel
        ' fills with its last child by default.
        DockPanel.SetDock(tb, Dock.Top)
        dp.Children.Add(tb)

        Dim vp = New Viewport3D()
        dp.Children.Add(vp)
        _previewWindow.Content = dp

        ' Uses the slider's displacement at the moment the window opens.
        Build3DScene(vp, slDisplacement.Value)

        ' Stress toggle
        AddHandler cbStress.Checked, Sub(cs, ce) Toggle3DStress(True)
        AddHandler cbStress.Unchecked, Sub(cs, ce) Toggle3DStress(False)
        ' Cut mode change
        AddHandler ModeCombo.SelectionChanged, Sub(cs, ce)
                                                   ' The cut changes the triangle indices, so the whole
                                                   ' scene is rebuilt, reading the slider again.
                                                   _cutModeIndex = ModeCombo.SelectedIndex : Build3DScene(vp, slDisplacement.Value)
                                               End Sub

        ' Mouse events
        AddHandler _previewWindow.MouseDown, AddressOf Vp3d_MouseDown
        ' These handlers are attached to the whole window, not just the viewport.
        AddHandler _previewWindow.MouseMove, AddressOf Vp3d_MouseMove
        AddHandler _previewWindow.MouseUp, AddressOf Vp3d_MouseUp
        AddHandler _previewWindow.LostMouseCapture, Sub() _3dDragging = False
        AddHandler _previewWindow.MouseWheel, AddressOf Vp3d_Wheel
        AddHandler _previewWindow.MouseDoubleClick, AddressOf Vp3d_DoubleClick
        ' Shown non-modally, so the main control stays usable while the view is open.
        _previewWindow.Show()
    End Sub

    ''' <summary>
    ''' Builds a 256×1 strip where pixel i has the colour for i/255. A texture u of 0 hits the first
    ''' pixel and u of 1 the last.
    ''' </summary>
    Private Function CreateJetGradient() As BitmapSource
        ' Create a horizontal gradient texture: 256 px wide, 1 px tall
        ' U=0 (left) → blue, U=1 (right) → red
        Dim bmp As New WriteableBitmap(256, 1, 96, 96, PixelFormats.Bgra32, Nothing)
        Dim pixels(1023) As Byte ' 256 * 4 bytes
        For i As Integer = 0 To 255
            Dim t As Double = i / 255.0
            Dim c As Color = JetColormap(t)
            ' Bytes are written in B, G, R, A order to match Bgra32, fully opaque. The stride is
            ' 256 × 4 = 1024.
            pixels(i * 4) = c.B
            pixels(i * 4 + 1) = c.G
            pixels(i * 4 + 2) = c.R
            pixels(i * 4 + 3) = 255
        Next
        bmp.WritePixels(New Int32Rect(0, 0, 256, 1), pixels, 1024, 0)
        Return bmp
    End Function

    Private Sub Toggle3DStress(stress As Boolean)
        ' The mode is stored even when no model exists yet, so the next build applies it.
        _3dStressMode = stress
        If _surfaceModel Is Nothing Then Return
        If stress Then
            ' Use cached gradient material
            If _3dStressMat Is Nothing Then
                Dim gradBmp = CreateJetGradient()
                Dim gradBrush As New Media.ImageBrush(gradBmp)
                ' An absolute viewport of 0..1 maps the brush onto the texture-coordinate square,
                ' so u from 0 to 1 spans the whole gradient.
                gradBrush.ViewportUnits = BrushMappingMode.Absolute
                gradBrush.Viewport = New Rect(0, 0, 1, 1)
                Dim diffMat As New Media3D.DiffuseMaterial(gradBrush)
                _3dStressMat = New Media3D.MaterialGroup()
                _3dStressMat.Children.Add(diffMat)
            End If
            ' The same material goes on both faces so the underside and the cut-away sections are
            ' coloured too.
            _surfaceModel.Material = _3dStressMat
            _surfaceModel.BackMaterial = _3dStressMat
            ' Replaces the cloth coordinates with one u value per ring.
            UpdateStressTexCoords(slDisplacement.Value)
        Else
            ' Restore cloth material
            If _3dClothMat IsNot Nothing Then
                _surfaceModel.Material = _3dClothMat
                _surfaceModel.BackMaterial = _3dClothMat
                ' Restore cloth texture coordinates (v varies with r)
                If _surfaceMesh IsNot Nothing AndAlso _result.Valid Then
                    ' Must match the 6 sub-rings in BuildSpiderMesh, or the coordinate count will
                    ' not match the 4455 vertices.
                    Dim nrSub As Integer = 6
                    Dim nrTot As Integer = RadialRingCount + nrSub
                    Dim newTC As New Media.PointCollection()
                    For ir As Integer = 0 To nrTot
                        For it As Integer = 0 To AngularSegmentCount
                            ' Rebuilds the same grid BuildSpiderMesh creates: u runs around the
                            ' circumference and v along the radius.
                            newTC.Add(New Point(it / CDbl(AngularSegmentCount), ir / CDbl(nrTot)))
                        Next
                    Next
                    _surfaceMesh.TextureCoordinates = newTC
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each ring, takes the stress at the ring's radius, normalised to 0..1, and stores it as
    ''' u. v is fixed at 0.5, the middle of the one-pixel gradient.
    ''' </summary>
    Private Sub UpdateStressTexCoords(disp As Double)
        If _surfaceMesh Is Nothing OrElse Not _result.Valid Then Return
        Dim res = _result
        Dim nrSub As Integer = 6
        Dim nrTot As Integer = RadialRingCount + nrSub
        Dim newTC As New Media.PointCollection()
        For ir As Integer = 0 To nrTot
            ' Compute radius for this ring
            Dim r As Double
            If ir <= RadialRingCount Then
                ' VB's / is floating-point division. For example ir = 24 places the ring halfway
                ' between R_inner and R_rolls_outer.
                r = res.R_inner + ir / RadialRingCount * (res.R_rolls_outer - res.R_inner)
            Else
                ' Rings 49 to 54 give frac 1/6 up to 1, so ring 54 lies exactly at R_outer.
                Dim frac As Double = (ir - RadialRingCount) / CDbl(nrSub)
                r = res.R_rolls_outer + frac * (res.R_outer - res.R_rolls_outer)
            End If

            Dim uCoord As Double = 0.0
            ' Only the roll region, ring 48 included, gets a stress value. Rings beyond it keep u
            ' = 0, the first gradient colour.
            If r <= res.R_rolls_outer Then
                Dim sigAbs As Double = Physics.SpiderGeometry.Stress_FEA(r, disp, res, _params)
                If Not Double.IsNaN(sigAbs) Then
                    ' Normalized 0-1 for colormap: divide by DISPLACEMENT-AWARE scale
                    ' This ensures full colormap range matches current stress levels
                    Dim scaleMax As Double = Physics.SpiderGeometry.StressScale_FEA(disp, res, _params)
                    ' Guards against dividing by a NaN, zero or negative scale by falling back to
                    ' 1.0.
                    If Double.IsNaN(scaleMax) OrElse scaleMax <= 0 Then scaleMax = 1.0
                    ' Values are capped at the top of the colormap. For example stress 50 against
                    ' scale 100 gives u = 0.5, and 150 gives 1.0.
                    uCoord = Math.Min(1.0, sigAbs / scaleMax)
                Else
                    ' Analytical fallback
                    Dim H_eff As Double = Physics.SpiderGeometry.H_eff_at(r, res)
                    Dim zLoad As Double = Physics.SpiderGeometry.Z_rolls(r, disp, res)
                    Dim zRest As Double = Physics.SpiderGeometry.Z_rolls(r, 0.0, res)
                    ' Uses the vertical move from rest divided by H_eff, with H_eff floored at
                    ' 0.001 to avoid dividing by zero. A 0.5 move with H_eff 2 gives u = 0.25.
                    uCoord = Math.Min(1.0, Math.Abs(zLoad - zRest) / Math.Max(0.001, H_eff))
                End If
            End If

            ' All points at same ring radius get same stress value
            For it As Integer = 0 To AngularSegmentCount
                ' Every vertex in a ring shares one u value, so the colours form concentric bands.
                newTC.Add(New Point(uCoord, 0.5))
            Next
        Next
        _surfaceMesh.TextureCoordinates = newTC
    End Sub

    ''' <summary>
    ''' Fills a 256×256 Bgra32 image with a weave pattern. Threads are 2 px wide with a 4 px period,
    ''' and over/under alternates in a checkerboard of 4×4 cells.
    ''' </summary>
    Private Function CreateClothTexture() As BitmapSource
        Dim size = 256, halfCell = 2, totalCells = 4
        Dim bmp As New WriteableBitmap(size, size, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing)
        Dim pixels(size * size * 4 - 1) As Byte
        Dim warpHiR As Byte = 168, warpHiG As Byte = 142, warpHiB As Byte = 92 ' highlight
        ' Background (golden flax)
        Dim bgR As Byte = 180, bgG As Byte = 152, bgB As Byte = 98
        For i = 0 To size * size * 4 - 1 Step 4
            pixels(i) = bgB : pixels(i + 1) = bgG : pixels(i + 2) = bgR : pixels(i + 3) = 255
        Next
        For row = 0 To size - 1
            For col = 0 To size - 1
                ' At col = 1, row = 1 the pixel lies in both bands, and cell (0,0) sums to 0, so
                ' isOver is true and the warp highlight wins. At col = 5, row = 1 the cell is
                ' (1,0), isOver is false, and weft colour is used. Weft uses the background
                ' values, so the visible pattern comes from the highlight.
                Dim inWarpX = (col Mod totalCells) < halfCell
                Dim inWarpY = (row Mod totalCells) < halfCell
                Dim isOver = ((col \ totalCells) + (row \ totalCells)) Mod 2 = 0
                Dim r As Byte = bgR, g As Byte = bgG, b As Byte = bgB
                If inWarpX AndAlso (Not inWarpY OrElse isOver) Then
                    ' Warp thread over (highlight)
                    r = warpHiR : g = warpHiG : b = warpHiB
                ElseIf inWarpY AndAlso (Not inWarpX OrElse Not isOver) Then
                    ' Weft thread
                    r = 180 : g = 152 : b = 98
                End If
                ' Pixels are stored row-major, 4 bytes each, in B, G, R, A order.
                Dim idx = (row * size + col) * 4
                pixels(idx) = b : pixels(idx + 1) = g : pixels(idx + 2) = r : pixels(idx + 3) = 255
            Next
        Next
        ' The stride is size × 4 = 1024 bytes per row.
        bmp.WritePixels(New Int32Rect(0, 0, size, size), pixels, size * 4, 0)
        Return bmp
    End Function

    ''' <summary>
    ''' Rebuilds the viewport contents in order: camera, lights, mesh, cloth material, then stress
    ''' mode if it is on. An invalid result leaves the viewport empty and _surfaceMesh Nothing.
    ''' </summary>
    Private Sub Build3DScene(vp As Viewport3D, disp As Double)
        vp.Children.Clear()
        _surfaceMesh = Nothing
        If Not _result.Valid Then Return
        Dim res = _result

        ' Camera
        Dim cam As New Media3D.PerspectiveCamera()
        ' Distance scales with the outer radius and the zoom. With R_outer 50 and zoom 1, dist is
        ' 160 and the camera sits at (48, 136, 88), looking straight back at the origin.
        Dim dist = res.R_outer * 3.2 * _zoomFactor
        cam.Position = New Media3D.Point3D(dist * 0.3, dist * 0.85, dist * 0.55)
        cam.LookDirection = New Media3D.Vector3D(-dist * 0.3, -dist * 0.85, -dist * 0.55)
        ' Z is up because the mesh stores axial height in z.
        cam.UpDirection = New Media3D.Vector3D(0, 0, 1)
        cam.FieldOfView = 38
        vp.Camera = cam

        ' Lights
        Dim lights As New Media3D.Model3DGroup()
        ' A dim ambient light, a warm key light from above, and a cool fill light from the
        ' opposite side.
        lights.Children.Add(New Media3D.AmbientLight(
            Color.FromRgb(70, 72, 80)))
        lights.Children.Add(New Media3D.DirectionalLight(
            Color.FromRgb(230, 215, 185), New Media3D.Vector3D(-0.6, -1, -0.8)))
        lights.Children.Add(New Media3D.DirectionalLight(
            Color.FromRgb(50, 65, 90), New Media3D.Vector3D(1, 0.4, 0.5)))
        Dim vpLights As New Media3D.ModelVisual3D() With {.Content = lights}
        vp.Children.Add(vpLights)

        ' Build spider mesh
        _surfaceMesh = BuildSpiderMesh(disp)

        ' Material — cloth texture
        Dim clothBmp = CreateClothTexture()
        Dim clothBrush As New Media.ImageBrush(clothBmp)
        ' Cloth texture coordinates run 0..1, with u around the circumference and v along the
        ' radius.
        clothBrush.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
        Dim clothDiff As New Media3D.DiffuseMaterial(clothBrush)

        ' Specular for sheen
        Dim clothSpec As New Media3D.SpecularMaterial(
            New SolidColorBrush(Color.FromArgb(60, 255, 245, 220)), 12)

        Dim clothGroup As New Media3D.MaterialGroup()
        clothGroup.Children.Add(clothDiff)
        clothGroup.Children.Add(clothSpec)

        ' Geometry model
        Dim geoModel As New Media3D.GeometryModel3D(_surfaceMesh, clothGroup)
        ' The back material keeps the underside and cut edges visible.
        geoModel.BackMaterial = clothGroup
        ' Rotation is applied to the model, not the camera.
        geoModel.Transform = New Media3D.RotateTransform3D(
                                 New Media3D.QuaternionRotation3D(_rotationQuaternion))

        ' Kept so turning stress off can return to this cloth material.
        _3dClothMat = clothGroup

        _surfaceModel = geoModel

        ' Apply stress if toggled
        If _3dStressMode Then
            ' Clearing the cache forces a new gradient material. Toggle3DStress then applies it
            ' and writes the stress texture coordinates.
            _3dStressMat = Nothing  ' rebuild gradient
            Toggle3DStress(True)
        End If

        ' Also create visual3d for the model
        Dim mv As New Media3D.ModelVisual3D() With {.Content = geoModel}
        vp.Children.Add(mv)
    End Sub


    ''' <summary>
    ''' Builds a polar grid of vertices whose height comes from Z_FEA, with Z_full used wherever
    ''' Z_FEA returns NaN. Triangles are then added, skipping the cut-away segments.
    ''' </summary>
    Private Function BuildSpiderMesh(disp As Double) As Media3D.MeshGeometry3D
        Dim res = _result
        Dim mesh As New Media3D.MeshGeometry3D()
        Dim positions As New Media3D.Point3DCollection()
        Dim texCoords As New Media.PointCollection()
        Dim indices As New Media.Int32Collection()

        ' Add subdivisions between rolls and outer edge for smooth FEA surface
        Dim nrSub As Integer = 6  ' intermediate rings between r_rolls and r_outer
        ' 48 + 6 = 54 intervals give 55 rings, and 81 vertices per row gives 4455 vertices.
        Dim nrTotal As Integer = RadialRingCount + nrSub
        Dim vertsPerRow As Integer = AngularSegmentCount + 1

        ' Build vertex grid
        For ir As Integer = 0 To nrTotal
            Dim r As Double
            If ir <= RadialRingCount Then
                ' Original rings: r_inner to r_rolls_outer
                r = res.R_inner + ir / CDbl(RadialRingCount) * (res.R_rolls_outer - res.R_inner)
            Else
                ' Subdivided: r_rolls_outer to r_outer
                Dim frac As Double = (ir - RadialRingCount) / CDbl(nrSub)
                r = res.R_rolls_outer + frac * (res.R_outer - res.R_rolls_outer)
            End If

            For it As Integer = 0 To AngularSegmentCount
                ' phi runs from 0 to 2π, so the last column lands on the same position as the
                ' first.
                Dim phi As Double = it / CDbl(AngularSegmentCount) * 2.0 * Math.PI
                Dim z As Double
                ' Use FEA Z everywhere
                z = Physics.SpiderGeometry.Z_FEA(r, disp, res, _params)
                ' Fall back to analytical if FEA returns NaN
                If Double.IsNaN(z) Then z = Physics.SpiderGeometry.Z_full(r, disp, res)
                ' Height depends only on r and disp, so every vertex in a ring has the same z.
                positions.Add(New Media3D.Point3D(r * Math.Cos(phi), r * Math.Sin(phi), z))
                texCoords.Add(New Point(it / CDbl(AngularSegmentCount), ir / CDbl(nrTotal)))
            Next
        Next

        ' Build quad mesh (2 triangles per quad)
        ' Cut mode: 0=Full, 1=3/4 section (remove 1/4), 2=1/2 section (remove 1/2)
        Dim cutStart As Integer = If(_cutModeIndex = 1, 20, If(_cutModeIndex = 2, 40, 0))
        For ir As Integer = 0 To nrTotal - 1
            For it As Integer = 0 To AngularSegmentCount - 1
                ' In mode 1, segments 0 to 19 (phi 0 to 90°) get no triangles.
                If cutStart > 0 AndAlso it < cutStart Then Continue For
                ' At ir = 0, it = 0 the quad corners are i0 = 0, i1 = 1, i2 = 81 and i3 = 82.
                Dim i0 As Integer = ir * vertsPerRow + it
                Dim i1 As Integer = i0 + 1
                Dim i2 As Integer = (ir + 1) * vertsPerRow + it
                Dim i3 As Integer = i2 + 1
                ' The two triangles share the diagonal i1–i2. The winding order decides which side
                ' is the front face, and both faces carry a material.
                indices.Add(i0) : indices.Add(i2) : indices.Add(i1)
                indices.Add(i1) : indices.Add(i2) : indices.Add(i3)
            Next
        Next

        mesh.Positions = positions
        mesh.TextureCoordinates = texCoords
        mesh.TriangleIndices = indices
        Return mesh
    End Function

End Class
