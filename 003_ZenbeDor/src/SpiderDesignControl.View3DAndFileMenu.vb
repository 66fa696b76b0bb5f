Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports ZenbeDor.Physics


Partial Public Class SpiderDesignControl
    Inherits UserControl

    ' ══════════════════════════════════════════════════════
    '   PARAMETERS
    ' ══════════════════════════════════════════════════════

    ' ══════════════════════════════════════════════════════
    '   3D VIEW – Wireframe + stress colormap
    ' ══════════════════════════════════════════════════════

    ' Working quaternion accumulated from mouse drags

    '   Dimensions of the refined spider mesh (shared by 3-D view and stress map)

    ' ══════════════════════════════════════════════════════
    '   FILE MENU
    ' ══════════════════════════════════════════════════════

#Region "3D VIEW"

    ' ── 3D VIEW ───────────────────────────────────────────────────────────────
    Private Sub UpdateSpiderMesh(disp As Double)
        ' Without a scene or a valid result there are no radii to sample, so the existing
        ' positions are kept.
        If _surfaceMesh Is Nothing OrElse Not _result.Valid Then Return
        Dim res = Me._result
        Const Nr_outer = 6
        ' The mesh has RadialRingCount rings across the roll zone plus 6 rings out to the outer
        ' edge, 54 intervals in all, which gives 55 × 81 = 4455 points.
        Dim Nalong = RadialRingCount + Nr_outer
        Dim pts As New Point3DCollection
        For a As Integer = 0 To Nalong
            Dim r As Double
            If a <= RadialRingCount Then
                ' With RadialRingCount = 48, ring 24 sits halfway between R_inner and
                ' R_rolls_outer; VB's "/" divides as Double here, so it does not truncate.
                r = res.R_inner + a / RadialRingCount * (res.R_rolls_outer - res.R_inner)
            Else
                ' For the outer rings rf runs 1/6, 2/6 … 1, so ring 54 lands exactly on R_outer
                ' and ring 48 on R_rolls_outer.
                Dim rf = CDbl(a - RadialRingCount) / Nr_outer
                r = res.R_rolls_outer + rf * (res.R_outer - res.R_rolls_outer)
            End If
            For t As Integer = 0 To AngularSegmentCount
                Dim th = t / AngularSegmentCount * 2 * Math.PI
                ' Height depends only on radius and displacement, so all 81 points of a ring share
                ' one z; the FEA profile is tried first, and NaN falls back to the analytic Z_full
                ' profile.
                Dim z = SpiderGeometry.Z_FEA(r, disp, res, _params)
                If Double.IsNaN(z) Then z = SpiderGeometry.Z_full(r, disp, res)
                pts.Add(New Point3D(r * Math.Cos(th), r * Math.Sin(th), z))
            Next
        Next
        ' Points are stored ring by ring, so point (a, t) is at index a × 81 + t, and any triangle
        ' indices or texture coordinates must follow the same order.
        _surfaceMesh.Positions = pts
    End Sub

    Private Sub Refresh3DWindow(disp As Double)
        ' Returns quietly when the preview window is closed or not yet loaded, so the mouse
        ' handlers can call it at any time.
        If _previewWindow Is Nothing OrElse Not _previewWindow.IsLoaded Then Return
        ' Content is a DockPanel > Viewport3D
        Dim vp As Viewport3D = Nothing
        ' The window content can be a DockPanel holding the viewport or the viewport itself; the
        ' first Viewport3D child found is used.
        Dim dktContent = TryCast(_previewWindow.Content, DockPanel)
        If dktContent IsNot Nothing Then
            For Each child As UIElement In dktContent.Children
                vp = TryCast(child, Viewport3D)
                If vp IsNot Nothing Then Exit For
            Next
        Else
            vp = TryCast(_previewWindow.Content, Viewport3D)
        End If
        If vp Is Nothing Then Return

        ' On the first call the whole scene is built instead, and that path skips the incremental
        ' updates below.
        If _surfaceMesh Is Nothing Then
            Build3DScene(vp, disp)
            Return
        End If

        'Incremental update: mesh positions + stress + rotation + camera
        UpdateSpiderMesh(disp)
        If _3dStressMode Then UpdateStressTexCoords(disp)

        For Each child As Visual3D In vp.Children
            Dim mv = TryCast(child, ModelVisual3D)
            If mv Is Nothing Then Continue For
            Dim gm = TryCast(mv.Content, GeometryModel3D)
            If gm Is Nothing Then Continue For
            ' The transform is rebuilt from the accumulated quaternion on every call, so the model
            ' orientation always equals _rotationQuaternion rather than adding onto the previous
            ' transform.
            gm.Transform = New RotateTransform3D(New QuaternionRotation3D(Me._rotationQuaternion))
        Next

        Dim cam = TryCast(vp.Camera, PerspectiveCamera)
        If cam IsNot Nothing Then
            ' With R_outer = 50 and zoom 1, d = 160, so the camera sits at (48, 136, 88) and looks
            ' along the opposite vector straight at the origin.
            Dim d = Me._result.R_outer * 3.2 * Me._zoomFactor
            cam.Position = New Point3D(d * 0.3, d * 0.85, d * 0.55)
            cam.LookDirection = New Vector3D(-d * 0.3, -d * 0.85, -d * 0.55)
        End If
    End Sub

    ' ══════════════════════════════════════════════════════
    '   3D VIEW – Event handlers (Orbit / Pan / Zoom)
    ' ══════════════════════════════════════════════════════
    '   ORBIT  – left-button drag rotates by composing quaternions from mouse delta
    '             screen-X delta → yaw  (rotation around world Z-axis)
    '             screen-Y delta → pitch (rotation around world X-axis)
    Private Sub Vp3d_MouseDown(s As Object, e As MouseButtonEventArgs)
        ' Only a left-button press starts an orbit; capturing the mouse keeps move and up events
        ' coming even when the pointer leaves the viewport.
        If e.LeftButton = MouseButtonState.Pressed Then
            _3dDragging = True
            _3dMousePos = e.GetPosition(CType(s, IInputElement))
            CType(s, UIElement).CaptureMouse()
        End If
    End Sub

    Private Sub Vp3d_MouseMove(s As Object, e As MouseEventArgs)
        If Not _3dDragging Then Return
        Dim pos = e.GetPosition(CType(s, IInputElement))
        Dim dx = pos.X - _3dMousePos.X
        Dim dy = pos.Y - _3dMousePos.Y
        _3dMousePos = pos
        ' Yaw around world Z; pitch around world X (after yaw)
        Dim yaw = New Quaternion(New Vector3D(0, 0, 1), dx * 0.45)
        Dim pitch = New Quaternion(New Vector3D(1, 0, 0), -dy * 0.45)
        ' The new increments are multiplied on the left of the stored rotation, so they act about
        ' the fixed world axes and not the model's already-rotated axes.
        _rotationQuaternion = Quaternion.Multiply(Quaternion.Multiply(yaw, pitch), _rotationQuaternion)
        ' Renormalizing after each drag step stops rounding error from building up and scaling the
        ' model over many moves.
        _rotationQuaternion.Normalize()
        Refresh3DWindow(slDisplacement.Value)
    End Sub

    Private Sub Vp3d_MouseUp(s As Object, e As MouseButtonEventArgs)
        _3dDragging = False
        CType(s, UIElement).ReleaseMouseCapture()
    End Sub

    '   ZOOM  – mouse wheel scales camera distance
    Private Sub Vp3d_Wheel(s As Object, e As MouseWheelEventArgs)
        ' A wheel move away from the user (positive Delta) moves the camera closer by 0.88 per
        ' notch; five notches from 1 give about 0.528.
        _zoomFactor *= If(e.Delta > 0, 0.88, 1.14)
        _zoomFactor = Math.Max(0.2, Math.Min(6, _zoomFactor))
        Refresh3DWindow(slDisplacement.Value)
    End Sub

    '   Double-click resets view to default
    Private Sub Vp3d_DoubleClick(s As Object, e As MouseButtonEventArgs)
        _rotationQuaternion = Quaternion.Identity
        _zoomFactor = 1.0
        Refresh3DWindow(slDisplacement.Value)
    End Sub

#End Region

#Region "File Menu"

    ''' <summary>
    ''' Returns True when the caller may replace the design. Choosing Yes runs the normal save, and
    ''' if that save fails or its Save As dialog is cancelled, _dirty stays set and the caller is
    ''' stopped.
    ''' </summary>
    Private Function ConfirmDiscardChanges() As Boolean
        If Not _dirty Then Return True
        Dim answer = MessageBox.Show("Save changes to the current design?",
                                     "Spider Designer", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
        Select Case answer
            Case MessageBoxResult.Yes
                ' Sender and arguments are passed as Nothing; File_Save_Click only forwards them
                ' to File_SaveAs_Click, which does not read them.
                File_Save_Click(Nothing, Nothing)
                Return Not _dirty
            Case MessageBoxResult.Cancel
                Return False
            Case Else
                Return True
        End Select
    End Function

    Private Sub File_New_Click(s As Object, e As RoutedEventArgs)
        If ConfirmDiscardChanges() Then
            ' Clearing the path makes the next Save go through the Save As dialog.
            _currentFilePath = Nothing
            ApplyParams(New SpiderParams())
        End If
    End Sub

    Private Sub File_Open_Click(s As Object, e As RoutedEventArgs)
        If Not ConfirmDiscardChanges() Then Return
        Dim dlg As New OpenFileDialog With {
            .Title = "Open Spider Design",
            .Filter = "Spider Files (*.spd)|*.spd|All Files (*.*)|*.*",
            .DefaultExt = ".spd"}
        If dlg.ShowDialog() = False Then Return
        Try
            LoadParameters(dlg.FileName)
            ' The path is taken only after loading succeeds, so a failed open leaves the previous
            ' path in place.
            _currentFilePath = dlg.FileName
        Catch ex As Exception
            MessageBox.Show($"Could not open file:{Environment.NewLine}{ex.Message}",
                            "Open Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub File_Save_Click(s As Object, e As RoutedEventArgs)
        ' A design that has never been saved has no path, so Save becomes Save As.
        If String.IsNullOrEmpty(_currentFilePath) Then
            File_SaveAs_Click(s, e)
        Else
            Try
                SaveParameters(_currentFilePath)
                ' The dirty flag is cleared only after SaveParameters returns without throwing.
                _dirty = False
            Catch ex As Exception
                MessageBox.Show($"Could not save file:{Environment.NewLine}{ex.Message}",
                                "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub File_SaveAs_Click(s As Object, e As RoutedEventArgs)
        Dim dlg As New SaveFileDialog With {
            .Title = "Save Spider Design",
            .Filter = "Spider Files (*.spd)|*.spd|All Files (*.*)|*.*",
            .DefaultExt = ".spd"}
        ' Opens the dialog on the current file's folder and name so that re-saving needs only a
        ' confirmation.
        If Not String.IsNullOrEmpty(_currentFilePath) Then
            dlg.FileName = IO.Path.GetFileName(_currentFilePath)
            dlg.InitialDirectory = IO.Path.GetDirectoryName(_currentFilePath)
        End If
        If dlg.ShowDialog() = False Then Return
        Try
            SaveParameters(dlg.FileName)
            ' The path and dirty flag change only on success, so a failed Save As leaves the
            ' design bound to its old file.
            _currentFilePath = dlg.FileName
            _dirty = False
        Catch ex As Exception
            MessageBox.Show($"Could not save file:{Environment.NewLine}{ex.Message}",
                            "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub File_Export_Click(s As Object, e As RoutedEventArgs)
        ' Export refuses invalid results before showing any dialog; it never changes the path or
        ' the dirty flag.
        If Not _result.Valid Then
            MessageBox.Show("No valid result to export. Check inputs.", "Export", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim dlg As New SaveFileDialog With {
            .Title = "Export Results CSV",
            .Filter = "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*",
            .DefaultExt = ".csv"}
        If Not String.IsNullOrEmpty(_currentFilePath) Then
            ' A design saved as "woofer.spd" suggests "woofer.csv" in the same folder.
            dlg.FileName = IO.Path.GetFileNameWithoutExtension(_currentFilePath) & ".csv"
            dlg.InitialDirectory = IO.Path.GetDirectoryName(_currentFilePath)
        End If
        If dlg.ShowDialog() = False Then Return
        Try
            ExportResultsCSV(dlg.FileName)
        Catch ex As Exception
            MessageBox.Show($"Could not export file:{Environment.NewLine}{ex.Message}",
                            "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Designer"
    ' ===== XAML Form Fields =====
    ' ══════════════════════════════════════════════════════
    '   INPUT PARAMETERS PANEL
    ' ══════════════════════════════════════════════════════

#End Region

End Class
