Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D
Imports FenneLio.Data.Models

Partial Public Class EdgeDesignControl
    Inherits System.Windows.Controls.UserControl

#Region "Member Variables"

    ' 3D surface view state
    ' Separate base materials so Toggle3DStress can swap without rebuilding the scene

#End Region

    ' -------------------------------------------------------------------------
    '  3D Surface View  (interactive rotate/zoom)
    ' -------------------------------------------------------------------------

    ''' <summary>Opens a new 3D window. Surround-only when surrOnly=True, full assembly otherwise.</summary>
    Private Sub Open3DView(ByVal surrOnly As Boolean)
        ' Declared ahead so the SelectionChanged lambda below can read its SelectedIndex.
        Dim cbCut As ComboBox

        ' A closed window reports IsLoaded False, so closing the window makes the next call build
        ' a fresh one.
        If _3dWindow IsNot Nothing AndAlso _3dWindow.IsLoaded Then
            ' Already open — just bring it forward, switching surr-only mode if needed
            If _3dOnlySurr <> surrOnly Then
                _3dOnlySurr = surrOnly
                _3dWindow.Title = If(surrOnly, "Surround — 3D Surface View", "Cone Assembly — 3D Surface View")
                ' Clearing the surround mesh makes Refresh3DWindow take its full Build3DScene path
                ' instead of moving existing vertices, so cone and cap are added or dropped for
                ' the new mode.
                _3dSurrMesh = Nothing  ' force full rebuild with new CL extents
                Refresh3DWindow(_animX)
            End If
            _3dWindow.Activate()
            Return
        End If

        _3dOnlySurr = surrOnly
        ' A new window always starts from the default orientation and zoom.
        _3dRotQuat = System.Windows.Media.Media3D.Quaternion.Identity
        _3dZoom = 1.0

        _3dWindow = New Window With {
            .Title = If(_3dOnlySurr, "Surround — 3D Surface View", "Cone Assembly — 3D Surface View"),
            .Width = 700, .Height = 580,
            .Background = New SolidColorBrush(Color.FromRgb(18, 22, 34)),
            .WindowStyle = WindowStyle.SingleBorderWindow,
            .ResizeMode = ResizeMode.CanResize
        }

        ' Root DockPanel: toolbar docked Top, Viewport3D fills rest
        Dim dp As New DockPanel()

        ' Toolbar: Stress checkbox + Cut mode selector
        Dim toolbar As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .Margin = New Thickness(6, 4, 0, 4)
        }
        ' IsChecked is set before any handler is attached, so this initial state fires no
        ' Toggle3DStress; Build3DScene applies stress itself when the mode is on.
        Dim cb3dStress As New CheckBox With {
            .Content = "Stress Color (surround)",
            .Foreground = Brushes.White,
            .Margin = New Thickness(4, 2, 12, 2),
            .FontSize = 12,
            .IsChecked = _3dStressMode,
            .VerticalAlignment = System.Windows.VerticalAlignment.Center
        }
        cbCut = New ComboBox With {
            .FontSize = 11, .Width = 90, .Height = 22,
            .Margin = New Thickness(4, 2, 12, 2),
            .VerticalAlignment = System.Windows.VerticalAlignment.Center,
            .SelectedIndex = CutMode
        }
        cbCut.Items.Add("Full")
        cbCut.Items.Add("3/4 Section")
        cbCut.Items.Add("1/2 Section")
        toolbar.Children.Add(cb3dStress)
        toolbar.Children.Add(cbCut)
        DockPanel.SetDock(toolbar, Dock.Top)
        dp.Children.Add(toolbar)

        ' Refresh3DWindow finds this viewport by scanning the DockPanel children, so it must stay
        ' a direct child of the window's DockPanel.
        Dim vp3d As New Viewport3D()
        dp.Children.Add(vp3d)
        _3dWindow.Content = dp
        ' The scene is built before the handlers are attached, so no toolbar event can refresh a
        ' window without a scene.
        Build3DScene(vp3d, _animX)

        AddHandler cb3dStress.Checked, Sub(cs, ce) Toggle3DStress(True)
        AddHandler cb3dStress.Unchecked, Sub(cs, ce) Toggle3DStress(False)
        AddHandler cbCut.SelectionChanged, Sub(cs, ce)
                                               CutMode = cbCut.SelectedIndex
                                               Refresh3DWindow(_animX)
                                           End Sub

        ' Mouse handlers sit on the window, so the sender is the window and capture in
        ' Vp3d_MouseDown keeps drags working when the pointer leaves the viewport.
        AddHandler _3dWindow.MouseDown, AddressOf Vp3d_MouseDown
        AddHandler _3dWindow.MouseMove, AddressOf Vp3d_MouseMove
        AddHandler _3dWindow.MouseUp, AddressOf Vp3d_MouseUp
        AddHandler _3dWindow.LostMouseCapture, Sub() _3dDragging = False
        AddHandler _3dWindow.MouseWheel, AddressOf Vp3d_Wheel
        AddHandler _3dWindow.MouseDoubleClick, AddressOf Vp3d_DoubleClick
        _3dWindow.Show()
    End Sub

    ''' <summary>Toggles between stress-colour and material-colour surround.</summary>
    Private Sub Toggle3DStress(ByVal stress As Boolean)
        ' The flag is stored even with no surround model yet, so the next Build3DScene applies it.
        _3dStressMode = stress
        If _3dSurrModel Is Nothing Then Return

        If stress Then
            ' Lazy-build the JET gradient material
            If _3dStressMat Is Nothing Then
                ' The brush maps texture coordinates in absolute units over the 0..1 square, so a
                ' u value selects the same place in the gradient whatever range of u the surround
                ' actually uses; relative units would stretch the gradient over the bounding box
                ' of the coordinates present.
                Dim grad As BitmapSource = CreateJetGradient()
                Dim jetBr As New ImageBrush(grad) With {
                    .ViewportUnits = BrushMappingMode.Absolute,
                    .Viewport = New Rect(0, 0, 1, 1)
                }
                Dim diffRes As New DiffuseMaterial(jetBr)
                _3dStressMat = New MaterialGroup()
                _3dStressMat.Children.Add(diffRes)
            End If
            ' Setting BackMaterial too colours the inner faces seen through a section or from
            ' behind.
            _3dSurrModel.Material = _3dStressMat
            _3dSurrModel.BackMaterial = _3dStressMat
            UpdateStressTexCoords()
        Else
            If _3dSurrMat IsNot Nothing Then
                _3dSurrModel.Material = _3dSurrMat
                _3dSurrModel.BackMaterial = _3dSurrMat
                ' Restore the default grid texture coordinates
                If _3dSurrMesh IsNot Nothing Then
                    ' Rebuilds a (_3dNrSurr+1) by (AngularSegmentCount+1) grid, u running around each ring
                    ' and v along the profile, replacing the stress coordinates that put every
                    ' vertex at v = 0.5.
                    Dim nrS As Integer = _3dNrSurr
                    Dim restoreCoords As New System.Windows.Media.PointCollection()
                    For r As Integer = 0 To nrS
                        For j As Integer = 0 To AngularSegmentCount
                            restoreCoords.Add(New System.Windows.Point(j / CDbl(AngularSegmentCount), r / CDbl(nrS)))
                        Next
                    Next
                    _3dSurrMesh.TextureCoordinates = restoreCoords
                End If
            End If
        End If
    End Sub

    ''' <summary>Updates surround TextureCoordinates based on the fractional S values in _3dSurrS.</summary>
    Private Sub UpdateStressTexCoords()
        ' Does nothing until a surround mesh and its S values exist; the caller reruns it after
        ' each geometry update.
        If _3dSurrMesh Is Nothing OrElse _3dSurrS Is Nothing Then Return
        Dim nSV As Integer = _3dSurrS.Count - 1
        Dim coords As New System.Windows.Media.PointCollection()
        For r As Integer = 0 To nSV
            ' Every point around ring r gets the same u, so colour varies only along the profile:
            ' a ring with S of 0.75 samples three quarters of the way along the gradient.
            For j As Integer = 0 To AngularSegmentCount
                ' u = fractional S, v = 0.5
                coords.Add(New System.Windows.Point(_3dSurrS(r), 0.5))
            Next
        Next
        _3dSurrMesh.TextureCoordinates = coords
    End Sub

    ''' <summary>Build (or rebuild) the 3D scene into the given Viewport3D.</summary>
    Private Sub Build3DScene(ByVal vp As Viewport3D, ByVal disp As Double)
        ' Clear and force full mesh rebuild
        vp.Children.Clear()
        ' Clearing the meshes first means a failed build below leaves _3dSurrMesh Nothing, so the
        ' next refresh tries a full build again.
        _3dSurrMesh = Nothing
        _3dConeMesh = Nothing
        _3dCapMesh = Nothing

        ' Rebuild the assembly sections
        Dim sec As AsmSections = BuildAssemblySections(disp, True)
        ' Without sections the viewport stays empty, camera and lights included.
        If sec Is Nothing Then Return

        ' Outer radius of the surround, OD/2 plus OuterLip, sets the camera distance so the whole
        ' part fits in view.
        Dim dOuter As Double = sec.EdgeParameters.OD / 2.0 + sec.EdgeParameters.OuterLip

        ' Camera – Z-up Y-forward 3/4 front perspective
        Dim cam As New PerspectiveCamera()
        ' Example: OD 100 and OuterLip 5 give dOuter 55 and camDist 176 at zoom 1, putting the
        ' camera at (52.8, 149.6, 96.8); the look direction is the exact negative, so it always
        ' aims at the origin.
        Dim camDist As Double = dOuter * 3.2 * _3dZoom
        cam.Position = New Point3D(camDist * 0.3, camDist * 0.85, camDist * 0.55)
        cam.LookDirection = New Vector3D(-camDist * 0.3, -camDist * 0.85, -camDist * 0.55)
        cam.UpDirection = New Vector3D(0, 0, 1)
        cam.FieldOfView = 38
        vp.Camera = cam

        ' Lighting: low ambient + warm key + cool fill
        Dim lightGrp As New Model3DGroup()
        lightGrp.Children.Add(New AmbientLight(Color.FromRgb(70, 72, 80)))
        lightGrp.Children.Add(New DirectionalLight(Color.FromRgb(230, 215, 185), New Vector3D(-0.6, -1.0, -0.8)))
        lightGrp.Children.Add(New DirectionalLight(Color.FromRgb(50, 65, 90), New Vector3D(1.0, 0.4, 0.5)))
        Dim mvLight As New ModelVisual3D()
        mvLight.Content = lightGrp
        vp.Children.Add(mvLight)

        ' Geometry — store fractional S in _3dSurrS (used for stress color-mapping)
        Dim surrSList As System.Collections.Generic.List(Of Double) = Nothing

        Dim surrCl As System.Collections.Generic.List(Of System.Windows.Point)

        Dim rotTf As System.Windows.Media.Media3D.RotateTransform3D
        Dim mg As System.Windows.Media.Media3D.Model3DGroup
        Dim mv As System.Windows.Media.Media3D.ModelVisual3D

        ' ---- Cone + Cap (dust section) --------------------------------
        If Not _3dOnlySurr Then
            ' Cone and cap are resampled with no S values, so none of their output is used for
            ' stress colouring.
            Dim coneCl As System.Collections.Generic.List(Of System.Windows.Point) = ResampleCl(sec.ConeCl, Nothing, _3dNrCone, surrSList)
            Dim capCl As System.Collections.Generic.List(Of System.Windows.Point) = ResampleCl(sec.CapCl, Nothing, ArcSegments, surrSList)
            _3dConeMesh = BuildRevolveMesh(coneCl)
            _3dCapMesh = BuildRevolveMesh(capCl)
        End If

        ' ---- Surround (main focus, more rings) ------------------------
        surrCl = ResampleCl(sec.SurrCl, sec.SurrS, _3dNrSurr, _3dSurrS)
        _3dSurrMesh = BuildRevolveMesh(surrCl)

        ' ---- Materials + assemble -------------------------------------
        _3dConeMat = MakeSolidMat(74, 118, 184)
        _3dCapMat = MakeSolidMat(200, 160, 64)
        _3dSurrMat = MakeSolidMat(62, 158, 102)

        ' The stored quaternion is applied to the whole group, so cone, cap and surround rotate
        ' together and a rebuild keeps the user's orientation.
        rotTf = New System.Windows.Media.Media3D.RotateTransform3D(
            New System.Windows.Media.Media3D.QuaternionRotation3D(_3dRotQuat))

        mg = New System.Windows.Media.Media3D.Model3DGroup()

        ' In surround-only mode the cone and cap are left out of the scene.
        If Not _3dOnlySurr Then
            _3dConeModel = New System.Windows.Media.Media3D.GeometryModel3D(_3dConeMesh, _3dConeMat) With {.BackMaterial = _3dConeMat}
            _3dCapModel = New System.Windows.Media.Media3D.GeometryModel3D(_3dCapMesh, _3dCapMat) With {.BackMaterial = _3dCapMat}
            mg.Children.Add(_3dConeModel)
            mg.Children.Add(_3dCapModel)
        Else
            ' Clearing these keeps Refresh3DWindow and Toggle3DStress from touching parts that are
            ' not in the scene.
            _3dConeModel = Nothing
            _3dCapModel = Nothing
            _3dConeMesh = Nothing
            _3dCapMesh = Nothing
        End If

        _3dSurrModel = New System.Windows.Media.Media3D.GeometryModel3D(_3dSurrMesh, _3dSurrMat) With {.BackMaterial = _3dSurrMat}
        mg.Children.Add(_3dSurrModel)
        mg.Transform = rotTf
        _3dGroup = mg

        ' Apply stress material if requested
        If _3dStressMode Then
            ' Clearing the stress material makes Toggle3DStress create it anew and then write
            ' stress coordinates onto the just-built surround mesh.
            _3dStressMat = Nothing  ' will lazy-build
            Toggle3DStress(True)
        End If

        ' Display
        mv = New System.Windows.Media.Media3D.ModelVisual3D()
        mv.Content = mg
        vp.Children.Add(mv)

    End Sub

    ''' <summary>Refresh geometry (disp changed) or rebuild scene.</summary>
    Private Sub Refresh3DWindow(ByVal disp As Double)
        ' Ignored while no window is open, so callers can refresh unconditionally.
        If _3dWindow Is Nothing OrElse Not _3dWindow.IsLoaded Then Return

        ' Find Viewport3D within DockPanel
        Dim vp As System.Windows.Controls.Viewport3D = Nothing
        Dim dp As System.Windows.Controls.DockPanel = TryCast(_3dWindow.Content, System.Windows.Controls.DockPanel)
        If dp IsNot Nothing Then
            For Each ch As UIElement In dp.Children
                vp = TryCast(ch, System.Windows.Controls.Viewport3D)
                If vp IsNot Nothing Then Exit For
            Next
        End If
        If vp Is Nothing Then Return

        ' Surround mesh missing (mode switch or first build) — full rebuild
        If _3dSurrMesh Is Nothing Then
            ' Rebuilds everything, including lights and camera, and keeps the current zoom and
            ' rotation.
            Build3DScene(vp, disp)
            Return
        End If

        ' Same mode — just update vertex positions + rotation in-place
        Dim sec As AsmSections = BuildAssemblySections(disp, True)
        If sec IsNot Nothing Then
            ' Cone/Cap meshes only exist when not in surr-only mode
            Dim noS As System.Collections.Generic.List(Of Double) = Nothing
            If Not _3dOnlySurr Then
                ' Cone and cap are refreshed only when they exist; in surround-only mode their
                ' meshes are Nothing.
                UpdateMeshPositions(_3dConeMesh, ResampleCl(sec.ConeCl, Nothing, _3dNrCone, noS))
                UpdateMeshPositions(_3dCapMesh, ResampleCl(sec.CapCl, Nothing, ArcSegments, noS))
            End If
            ' This call also refreshes _3dSurrS for the new displacement, which the stress
            ' coordinates below depend on.
            UpdateMeshPositions(_3dSurrMesh, ResampleCl(sec.SurrCl, sec.SurrS, _3dNrSurr, _3dSurrS))
            ' Re-apply stress tex coords if active
            If _3dStressMode Then UpdateStressTexCoords()
        End If

        ' A new transform is built from the quaternion on each refresh, which is how a drag or a
        ' double-click reset reaches the view.
        If _3dGroup IsNot Nothing Then
            _3dGroup.Transform = New System.Windows.Media.Media3D.RotateTransform3D(
                New System.Windows.Media.Media3D.QuaternionRotation3D(_3dRotQuat))
        End If

        ' Update camera to match zoom level
        Dim cam As Media3D.PerspectiveCamera = TryCast(vp.Camera, Media3D.PerspectiveCamera)
        ' Only position and look direction follow the zoom; field of view and up direction keep
        ' their build-time values, and the camera is left as is when the sections could not be
        ' built.
        If cam IsNot Nothing AndAlso sec IsNot Nothing Then
            Dim dOuter As Double = sec.EdgeParameters.OD / 2.0 + sec.EdgeParameters.OuterLip
            Dim camDist As Double = dOuter * 3.2 * _3dZoom
            cam.Position = New Media3D.Point3D(camDist * 0.3, camDist * 0.85, camDist * 0.55)
            cam.LookDirection = New Media3D.Vector3D(-camDist * 0.3, -camDist * 0.85, -camDist * 0.55)
        End If
    End Sub

    ' --- Drag / Wheel / Double-click handlers ---

    Private Sub Vp3d_MouseDown(ByVal s As Object, ByVal e As MouseButtonEventArgs)
        ' Only the left button starts a drag; the position is stored so each move rotates by the
        ' change since the last event.
        If e.LeftButton = MouseButtonState.Pressed Then
            _3dDragging = True
            _3dMousePos = e.GetPosition(CType(s, IInputElement))
            CType(s, UIElement).CaptureMouse()
        End If
    End Sub

    Private Sub Vp3d_MouseMove(ByVal s As Object, ByVal e As MouseEventArgs)
        If _3dDragging Then
            Dim p = e.GetPosition(CType(s, IInputElement))
            Dim dx = p.X - _3dMousePos.X, dy = p.Y - _3dMousePos.Y
            _3dMousePos = p
            ' Dampened rotation
            Dim yaw = New System.Windows.Media.Media3D.Quaternion(New Media3D.Vector3D(0, 0, 1), dx * 0.45)
            Dim pitch = New System.Windows.Media.Media3D.Quaternion(New Media3D.Vector3D(1, 0, 0), -dy * 0.45)
            ' Each small yaw and pitch step is folded into the accumulated rotation, then
            ' normalised so repeated multiplication cannot drift away from a unit quaternion and
            ' skew the model.
            _3dRotQuat = System.Windows.Media.Media3D.Quaternion.Multiply(System.Windows.Media.Media3D.Quaternion.Multiply(yaw, pitch), _3dRotQuat)
            _3dRotQuat.Normalize()
            Refresh3DWindow(_animX)
        End If
    End Sub

    ''' <summary>
    ''' Any button release ends the drag and frees the capture taken in Vp3d_MouseDown.
    ''' </summary>
    Private Sub Vp3d_MouseUp(ByVal s As Object, ByVal e As MouseButtonEventArgs)
        _3dDragging = False
        CType(s, UIElement).ReleaseMouseCapture()
    End Sub

    Private Sub Vp3d_Wheel(ByVal s As Object, ByVal e As MouseWheelEventArgs)
        ' Wheel forward gives 0.88 and moves closer, backward gives 1.14: thirteen steps back from
        ' 1.0 reach about 5.49 and the fourteenth (6.26) is clamped to 6.0; thirteen steps forward
        ' give about 0.19, clamped to 0.2.
        _3dZoom *= If(e.Delta > 0, 0.88, 1.14)
        _3dZoom = Math.Max(0.2, Math.Min(6.0, _3dZoom))
        Refresh3DWindow(_animX)
    End Sub

    Private Sub Vp3d_DoubleClick(ByVal s As Object, ByVal e As MouseButtonEventArgs)
        ' Double-click restores the default orientation and zoom of a new window.
        _3dRotQuat = System.Windows.Media.Media3D.Quaternion.Identity
        _3dZoom = 1.0
        Refresh3DWindow(_animX)
    End Sub

    Private Sub DustMaterial_Changed(ByVal s As Object, ByVal e As RoutedEventArgs)
        ' Ignored until _initialized is set and both controls exist, so events raised while the
        ' control is still being set up write nothing.
        If _initialized AndAlso cbDustMaterial IsNot Nothing AndAlso tbDustRho IsNot Nothing Then
            Dim mat As ConeMaterial = SelectedPartMaterial(cbDustMaterial)
            If mat IsNot Nothing Then
                _suppress = True
                ' Density is written with no decimals, so 1350.4 shows as "1350"; a material of
                ' Nothing leaves the box unchanged.
                tbDustRho.Text = mat.Rho.ToString("F0")
                _suppress = False
            End If
        End If
    End Sub

End Class
