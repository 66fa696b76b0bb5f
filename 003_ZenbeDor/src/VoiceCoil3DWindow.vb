Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Input
Imports ZenbeDor.Physics

''' <summary>
''' Simple 3D visualization of a voice coil assembly
''' Shows: Former, Winding, Collar/Extension, Vent holes
''' </summary>
Public Class VoiceCoil3DWindow
    Inherits Window

    ''' <summary>
    ''' Hosts the single ModelVisual3D built in Create3DScene, and UpdateRotation finds that
    ''' visual as Children(0), so it must remain the viewport's first child.
    ''' </summary>
    Private _viewport As Viewport3D
    Private _camera As PerspectiveCamera
    Private _modelGroup As Model3DGroup
    ''' <summary>
    ''' Set by left-button down and cleared by left-button up or lost capture; MouseMove rotates the model only
    ''' while it is True.
    ''' </summary>
    Private _isRotating As Boolean = False
    ''' <summary>
    ''' Last pointer position in viewport coordinates, used to turn each mouse move into a pixel
    ''' delta.
    ''' </summary>
    Private _lastMousePos As Point
    ''' <summary>
    ''' Both rotations are absolute angles in degrees, so the coil opens tilted 25° about X and
    ''' turned -30° about Y; MouseMove clamps the X angle to ±89.
    ''' </summary>
    Private _rotationX As Double = 25
    Private _rotationY As Double = -30

    ' Voice coil parameters
    Private _vcid As Double = 25.4        ' VC ID in mm
    ''' <summary>
    ''' All dimension fields hold millimetres and are replaced by the constructor;
    ''' CreateVoiceCoilAssembly multiplies them by a display scale to get scene units.
    ''' </summary>
    Private _vcod As Double = 27.0        ' VC OD in mm
    Private _windingHeight As Double = 10  ' mm
    Private _formerHeight As Double = 15   ' mm
    Private _formerThickness As Double = 0.3 ' mm
    Private _layers As Integer = 2
    ''' <summary>
    ''' Vent holes are drawn only when the count and the diameter are both above zero, and only
    ''' when the former has an extension above the winding to hold them.
    ''' </summary>
    Private _numVentHoles As Integer = 0
    Private _ventHoleDiameter As Double = 0
    ''' <summary>
    ''' Distance in mm from the bottom of the extension to the lower edge of the holes, before
    ''' clamping in AddVentHoles.
    ''' </summary>
    Private _ventHolePosition As Double = 0
    ''' <summary>
    ''' Any text containing "fold", in any case, selects the folded bottom with no base. Any
    ''' other text gives a fixed 0.5 mm base, because the number in the text is never parsed.
    ''' </summary>
    Private _formerBottom As String = ".5 mm"  ' "Fold" or ".5 mm" etc.
    ''' <summary>
    ''' Only changes the colour of the extension above the winding; no separate collar geometry
    ''' is built.
    ''' </summary>
    Private _hasCollar As Boolean = False

    ''' <summary>
    ''' Stores the dimensions, then builds the window and then the scene. That order is required
    ''' because Create3DScene adds its visual to _viewport and sets its camera, and _viewport is
    ''' created in InitializeWindow.
    ''' </summary>
    Public Sub New(vcid As Double, vcod As Double, windingHeight As Double, formerHeight As Double,
                   formerThickness As Double, layers As Integer, Optional numVentHoles As Integer = 0,
                   Optional ventHoleDiameter As Double = 0, Optional ventHolePosition As Double = 0,
                   Optional formerBottom As String = ".5 mm", Optional collarMaterial As String = "")
        _vcid = vcid
        _vcod = vcod
        _windingHeight = windingHeight
        _formerHeight = formerHeight
        _formerThickness = formerThickness
        _layers = layers
        _numVentHoles = numVentHoles
        _ventHoleDiameter = ventHoleDiameter
        _ventHolePosition = ventHolePosition
        ' An empty or Nothing bottom style falls back to ".5 mm", so the later ToLower call
        ' never runs on Nothing.
        _formerBottom = If(String.IsNullOrEmpty(formerBottom), ".5 mm", formerBottom)
        ' Collar exists if collarMaterial is specified and not "None"
        _hasCollar = Not String.IsNullOrEmpty(collarMaterial) AndAlso
                     Not collarMaterial.ToLower().Contains("none") AndAlso
                     collarMaterial.Trim() <> ""
        ' The collar test above rejects Nothing, whitespace-only text, and any text containing
        ' "none" in any case, so "None" or "" both give a plain former colour.
        InitializeWindow()
        Create3DScene()
    End Sub

    ''' <summary>
    ''' Builds the window as a three-row grid with a header, the bordered 3D viewport and an
    ''' instruction line, then connects the mouse handlers that drive rotation and zoom.
    ''' </summary>
    Private Sub InitializeWindow()
        Title = "Voice Coil 3D View"
        Width = 700
        Height = 600
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = New SolidColorBrush(Color.FromRgb(30, 30, 40))

        ' Main grid
        Dim mainGrid = New Grid()
        ' The auto/star/auto row heights give all space left over by the two text rows to the
        ' viewport.
        mainGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        mainGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        mainGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Header
        Dim header = New TextBlock With {
            .Text = "Voice Coil 3D View",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold,
            .Foreground = Brushes.White,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)
        }
        Grid.SetRow(header, 0)
        mainGrid.Children.Add(header)

        ' Viewport container with border
        Dim border = New Border With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(80, 80, 100)),
            .BorderThickness = New Thickness(2),
            .Margin = New Thickness(20, 10, 20, 10),
            .Background = New LinearGradientBrush(
                Color.FromRgb(50, 50, 60),
                Color.FromRgb(25, 25, 35),
                90)
        }
        Grid.SetRow(border, 1)
        mainGrid.Children.Add(border)

        ' Create 3D viewport
        _viewport = New Viewport3D()
        ' The viewport and the logo share one grid cell, so the logo is drawn over the 3D
        ' content, pinned to the top-right corner.
        Dim viewGrid = New Grid
        viewGrid.Children.Add(_viewport)
        Dim logoEl = FenneLioBrand.BuildLogoElement(92, 0.45, True)
        logoEl.HorizontalAlignment = HorizontalAlignment.Right
        logoEl.VerticalAlignment = VerticalAlignment.Top
        logoEl.Margin = New Thickness(0, 8, 10, 0)
        viewGrid.Children.Add(logoEl)
        border.Child = viewGrid

        ' All four handlers are attached to the viewport's border rather than the window, so dragging
        ' and zooming respond to input anywhere over the 3D area.
        AddHandler border.MouseLeftButtonDown, AddressOf Viewport_MouseLeftButtonDown
        AddHandler border.MouseLeftButtonUp, AddressOf Viewport_MouseLeftButtonUp
        AddHandler border.MouseMove, AddressOf Viewport_MouseMove
        AddHandler border.MouseWheel, AddressOf Viewport_MouseWheel
        AddHandler _viewport.LostMouseCapture, AddressOf Viewport_LostMouseCapture

        ' Instructions
        Dim instructions = New TextBlock With {
            .Text = "Left-click and drag to rotate  •  Mouse wheel to zoom",
            .FontSize = 11,
            .Foreground = New SolidColorBrush(Color.FromRgb(150, 150, 160)),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 5, 0, 15)
        }
        Grid.SetRow(instructions, 2)
        mainGrid.Children.Add(instructions)

        Content = mainGrid
    End Sub

    ''' <summary>
    ''' Builds the lights and the coil geometry into _modelGroup, wraps that group in one
    ''' visual, sets a camera on the Z axis and applies the starting rotation. The lights are
    ''' children of the same group, so they turn with the model and the coil keeps the same
    ''' shading as it rotates.
    ''' </summary>
    Private Sub Create3DScene()
        _modelGroup = New Model3DGroup()

        ' Lighting - bright ambient with multiple directional lights
        _modelGroup.Children.Add(New AmbientLight(Color.FromRgb(100, 100, 100)))
        ' One white key light plus two weaker coloured fill lights from other directions keep
        ' faces turned away from the key light from going dark; the ambient light lifts
        ' everything slightly.
        _modelGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-0.5, -1, -1)))
        _modelGroup.Children.Add(New DirectionalLight(Color.FromRgb(150, 150, 170), New Vector3D(1, 0.3, 0.5)))
        _modelGroup.Children.Add(New DirectionalLight(Color.FromRgb(80, 80, 90), New Vector3D(0, 0.5, 1)))

        ' Scale factor for display
        Dim scale As Double = 0.08

        ' Create voice coil assembly
        CreateVoiceCoilAssembly(scale)

        ' Add to viewport
        Dim visual = New ModelVisual3D() With {.Content = _modelGroup}
        ' A scale of 0.08 turns millimetres into scene units; for example, a 25.4 mm ID gives
        ' an inner radius of 12.7 × 0.08 = 1.016 units.
        _viewport.Children.Add(visual)

        ' Camera
        _camera = New PerspectiveCamera() With {
            .Position = New Point3D(0, 0, 8),
            .LookDirection = New Vector3D(0, 0, -1),
            .UpDirection = New Vector3D(0, 1, 0),
            .FieldOfView = 45
        }
        ' The camera sits 8 units from the origin and looks straight down -Z. With a 45° field
        ' of view it sees about 8 × tan(22.5°) ≈ 3.3 units above and below centre, enough for
        ' a coil about 1 unit in radius.
        _viewport.Camera = _camera

        ' Called once here so the first frame already shows the 25°/-30° starting view instead
        ' of a flat side view.
        UpdateRotation()
    End Sub

    ''' <summary>
    ''' Builds the coil with its axis along Y and centred on the origin. Going up, it stacks the
    ''' base (absent when folded), the winding zone and the extension, and every part is added
    ''' to _modelGroup through the surface helpers.
    ''' </summary>
    Private Sub CreateVoiceCoilAssembly(scale As Double)
        ' Former inner radius = VC ID / 2
        ' Former outer radius = VC ID / 2 + former thickness
        ' Winding outer radius = VC OD / 2
        Dim vcID As Double = _vcid / 2 * scale
        ' With the defaults (ID 25.4, thickness 0.3, OD 27), the inner radius is 1.016, the
        ' former's outer radius is (12.7 + 0.3) × 0.08 = 1.04, and the winding's outer radius
        ' is 13.5 × 0.08 = 1.08.
        Dim formerOD As Double = (_vcid / 2 + _formerThickness) * scale
        Dim vcOD As Double = _vcod / 2 * scale
        Dim windingHeight As Double = _windingHeight * scale
        Dim formerHeight As Double = _formerHeight * scale
        ' The base height is always 0.5 mm when not folded, whatever the bottom-style text
        ' says.
        Dim baseHeight As Double = 0.5 * scale  ' Height of the former below the winding
        ' For fold style, the base height is 0
        Dim isFolded As Boolean = _formerBottom.ToLower().Contains("fold")
        If isFolded Then baseHeight = 0
        ' The clamp at zero means that when the winding plus the base is taller than the
        ' former, no extension is drawn, while the winding keeps its full height; its top then
        ' lies above formerTopY. With the defaults, 15 − 10 − 0.5 = 4.5 mm, or 0.36 units.
        Dim extensionH As Double = Math.Max(0, formerHeight - windingHeight - baseHeight)

        ' Positions
        Dim formerBottomY As Double = -formerHeight / 2
        ' With the defaults, formerBottomY = -0.6, baseTopY = -0.56, extensionTopY = 0.24 and
        ' formerTopY = 0.6.
        Dim baseTopY As Double = formerBottomY + baseHeight      ' Top of base - bottom of winding area
        Dim extensionTopY As Double = baseTopY + windingHeight ' Top of winding area - base of extension
        Dim formerTopY As Double = formerBottomY + formerHeight  ' Top of extension (or winding if no extension)

        ' Materials - distinct for each component
        Dim formerBrush = New SolidColorBrush(Color.FromRgb(175, 180, 185))
        ' Each material is built once and shared by every mesh of that component, so changing
        ' one brush recolours that whole part.
        Dim formerMaterial = New DiffuseMaterial(formerBrush)

        Dim baseBrush = New SolidColorBrush(Color.FromRgb(140, 145, 150)) ' Slightly darker gray for base
        Dim baseMaterial = New DiffuseMaterial(baseBrush)

        Dim collarBrush = New SolidColorBrush(Color.FromRgb(210, 140, 40))
        Dim collarMaterial = New DiffuseMaterial(collarBrush)

        Dim wireBrush = New SolidColorBrush(Color.FromRgb(180, 100, 60))
        Dim wireMaterial = New DiffuseMaterial(wireBrush)

        Dim wireDarkBrush = New SolidColorBrush(Color.FromRgb(130, 70, 40))
        Dim wireDarkMaterial = New DiffuseMaterial(wireDarkBrush)

        ' === FORMER INNER SURFACE ===
        ' Inner surface of base (from formerBottomY to baseTopY)
        If baseHeight > 0.001 Then
            ' The 0.001 threshold skips the base surfaces when baseHeight is zero (folded
            ' style), so no zero-height meshes are made.
            AddCylinderSurface(vcID, formerBottomY, baseTopY, baseMaterial, inside:=True)
        End If
        ' Inner surface of winding area (from baseTopY to extensionTopY)
        AddCylinderSurface(vcID, baseTopY, extensionTopY, baseMaterial, inside:=True)

        ' === BASE OUTER SURFACE AND BOTTOM CAP ===
        If baseHeight > 0.001 Then
            ' The base's outer wall and its downward-facing bottom annulus close off the base
            ' between the inner and outer former radii.
            AddCylinderSurface(formerOD, formerBottomY, baseTopY, formerMaterial, inside:=False)
            AddRingSurface(vcID, formerOD, formerBottomY, formerMaterial, faceDown:=True)
        End If

        ' === WINDING (WIRE) ===
        ' Winding occupies from baseTopY to extensionTopY, between formerOD and vcOD
        AddCylinderSurface(vcOD, baseTopY, extensionTopY, wireMaterial, inside:=False)
        ' Top and bottom faces of the winding
        AddRingSurface(formerOD, vcOD, extensionTopY, wireMaterial, faceDown:=False)
        ' The winding is drawn as a solid annulus from the former's outer radius to the coil
        ' OD, with an outer wall and top and bottom faces, so the former's outer wall inside
        ' the winding zone is never built.
        AddRingSurface(formerOD, vcOD, baseTopY, wireMaterial, faceDown:=True)

        ' Detailed wire rings on the outer surface
        Dim numRings As Integer = Math.Min(CInt(windingHeight / (0.3 * scale)), 40)  ' Max 40 wire loops visible
        ' Aims for one ring per 0.3 mm of winding, capped at 40. With a 10 mm winding,
        ' CInt(0.8 / 0.024) = 33, and rings go at i = 1 to 32, 10/33 mm apart. That leaves no
        ' ring on either face, and no rings at all when numRings is 0 or 1. CInt rounds halves
        ' to even.
        For i = 1 To numRings - 1  ' Start from 1, skip the bottom ring
            Dim ringY As Double = baseTopY + i * windingHeight / numRings
            ' The 1.002 factor sets each band just outside the winding's outer wall so the two
            ' coincident surfaces don't flicker; each band is 0.02 mm tall.
            AddWireRing(vcOD * 1.002, ringY, 0.02 * scale, wireDarkMaterial)
        Next

        ' === COLLAR (ON TOP OF WINDING) ===
        If extensionH > 0.001 Then
            ' Collar sits on top of winding (from extensionTopY to formerTopY)
            ' Collar color when a collar material is given
            Dim collarMat = If(_hasCollar, collarMaterial, formerMaterial)

            ' Outer surface of collar/extension
            AddCylinderSurface(formerOD, extensionTopY, formerTopY, collarMat, inside:=False)
            ' Cap at top of collar
            AddRingSurface(vcID, formerOD, formerTopY, collarMat, faceDown:=False)

            ' === VENT HOLES (if any) ===
            If _numVentHoles > 0 AndAlso _ventHoleDiameter > 0 Then
                ' Passes the former's inner and outer radii, so the holes run through the
                ' former wall in the extension and never through the winding.
                AddVentHoles(scale, vcID, formerOD, extensionTopY, extensionH)
            End If
        End If

        ' === FOLDED EXTENSION (if folded style) ===
        ' Show the fold of the former below the winding
        If isFolded Then
            ' The fold reaches half of the winding's radial depth. With the defaults that is
            ' (1.08 − 1.04) / 2 = 0.02 units (0.25 mm), and the fold hangs one former
            ' thickness below baseTopY.
            Dim endPlateWidth As Double = (vcOD - formerOD) / 2
            Dim foldThickness As Double = _formerThickness * scale
            ' Top face of the fold
            AddRingSurface(formerOD, formerOD + endPlateWidth, baseTopY, formerMaterial, faceDown:=True)
            ' Outer edge of the fold (vertical surface)
            AddCylinderSurface(formerOD + endPlateWidth, baseTopY - foldThickness, baseTopY, formerMaterial, inside:=False)
            ' Bottom face of the fold
            AddRingSurface(formerOD, formerOD + endPlateWidth, baseTopY - foldThickness, formerMaterial, faceDown:=True)
            ' Inner edge of the fold
            AddCylinderSurface(formerOD, baseTopY - foldThickness, baseTopY, formerMaterial, inside:=True)
        End If
    End Sub

    ' ========== VENT HOLES ==========
    Private Sub AddVentHoles(scale As Double, formerIR As Double, formerOR As Double,
                              extensionBottomY As Double, extensionH As Double)
        ' Example: with a 2 mm diameter and a 1 mm position, holeRadius = 0.08 and holeY =
        ' extensionBottomY + 0.08 + 0.08, so the lower edge of the hole sits 1 mm above the
        ' extension bottom.
        Dim holeRadius As Double = _ventHoleDiameter / 2 * scale
        ' Hole center height above the bottom of the extension
        Dim holeY As Double = extensionBottomY + _ventHolePosition * scale + holeRadius

        ' Limit hole position to extension height
        If holeY < extensionBottomY + holeRadius Then
            ' This clamp only acts for a negative position. The 0.01 unit margin is 0.125 mm
            ' at this scale.
            holeY = extensionBottomY + holeRadius + 0.01
        End If
        If holeY > extensionBottomY + extensionH - holeRadius Then
            ' Keeps the top edge of the hole at least 0.01 units below the top of the
            ' extension.
            holeY = extensionBottomY + extensionH - holeRadius - 0.01
        End If

        ' Black material for hole interior tube
        Dim holeInnerBrush = New SolidColorBrush(Color.FromRgb(15, 15, 20))
        Dim holeInnerMaterial = New DiffuseMaterial(holeInnerBrush)

        ' Add the tubular interior of each vent hole
        For i As Integer = 0 To _numVentHoles - 1
            ' Holes are spaced evenly around the circumference; for example, four holes sit at
            ' 0°, 90°, 180° and 270°.
            Dim angle As Double = 2 * Math.PI * i / _numVentHoles
            AddVentHoleTube(formerIR, formerOR, holeY, holeRadius, angle, holeInnerMaterial)
        Next
    End Sub

    ''' <summary>
    ''' No material is cut from the former. Each hole is dark geometry made of an outer disc, an
    ''' inner disc and a connecting tube, all lying in the plane spanned by Y and the
    ''' circumferential tangent at the given angle.
    ''' </summary>
    Private Sub AddVentHoleTube(innerR As Double, outerR As Double, y As Double,
                                 holeRadius As Double, angle As Double, material As Material)
        ' Add a tubular hole going through the former wall thickness
        ' The hole has a specific radius and goes through from innerR to outerR
        Dim cosA As Double = Math.Cos(angle)
        Dim sinA As Double = Math.Sin(angle)
        ' Tangent direction for hole circumference
        Dim tanX As Double = -sinA
        Dim tanZ As Double = cosA
        Dim segs As Integer = 16

        ' Entry end cap (outer face of former)
        Dim meshEntry = New MeshGeometry3D()
        ' The 1.002 factor here, like 0.995 on the exit cap, moves the cap just off the former
        ' surface so it draws over it instead of flickering.
        Dim ecpX As Double = outerR * cosA * 1.002
        Dim ecpZ As Double = outerR * sinA * 1.002
        meshEntry.Positions.Add(New Point3D(ecpX, y, ecpZ))
        meshEntry.Normals.Add(New Vector3D(cosA, 0, sinA))
        For j As Integer = 0 To segs
            Dim theta As Double = 2 * Math.PI * j / segs
            ' hx offsets a rim point vertically and hr offsets it along the tangent. j runs 0
            ' to segs, so there are segs + 1 rim points at indices 1 to segs + 1, and the last
            ' one repeats the first.
            Dim hx As Double = holeRadius * Math.Sin(theta)
            Dim hr As Double = holeRadius * Math.Cos(theta)
            meshEntry.Positions.Add(New Point3D(ecpX + hr * tanX, y + hx, ecpZ + hr * tanZ))
            meshEntry.Normals.Add(New Vector3D(cosA, 0, sinA))
        Next
        ' A triangle fan around the centre vertex 0. The last triangle wraps back to rim index
        ' 1 and never uses the duplicate end point.
        For j As Integer = 0 To segs - 1
            meshEntry.TriangleIndices.Add(0)
            meshEntry.TriangleIndices.Add(j + 1)
            meshEntry.TriangleIndices.Add(If(j < segs - 1, j + 2, 1))
        Next
        Dim geomEntry = New GeometryModel3D(meshEntry, material)
        geomEntry.BackMaterial = material
        _modelGroup.Children.Add(geomEntry)

        ' Exit end cap (inner face of former)
        Dim meshExit = New MeshGeometry3D()
        Dim xcpX As Double = innerR * cosA * 0.995
        Dim xcpZ As Double = innerR * sinA * 0.995
        meshExit.Positions.Add(New Point3D(xcpX, y, xcpZ))
        meshExit.Normals.Add(New Vector3D(-cosA, 0, -sinA))
        For j As Integer = 0 To segs
            Dim theta As Double = 2 * Math.PI * j / segs
            Dim hx As Double = holeRadius * Math.Sin(theta)
            Dim hr As Double = holeRadius * Math.Cos(theta)
            meshExit.Positions.Add(New Point3D(xcpX + hr * tanX, y + hx, xcpZ + hr * tanZ))
            meshExit.Normals.Add(New Vector3D(-cosA, 0, -sinA))
        Next
        ' The second and third indices are swapped compared with the entry cap, so the front
        ' face points toward the coil axis, matching the inward normal.
        For j As Integer = 0 To segs - 1
            meshExit.TriangleIndices.Add(0)
            meshExit.TriangleIndices.Add(If(j < segs - 1, j + 2, 1))
            meshExit.TriangleIndices.Add(j + 1)
        Next
        Dim geomExit = New GeometryModel3D(meshExit, material)
        geomExit.BackMaterial = material
        _modelGroup.Children.Add(geomExit)

        ' Tubular interior wall of hole (connecting outer and inner sections)
        Dim meshInterior = New MeshGeometry3D()
        ' Each rim point adds two vertices, the outer one at an even index and the inner one
        ' at the next odd index, which the quad loop below relies on.
        For j As Integer = 0 To segs
            Dim theta As Double = 2 * Math.PI * j / segs
            Dim hx As Double = holeRadius * Math.Sin(theta)
            Dim hr As Double = holeRadius * Math.Cos(theta)
            ' Outer edge (at outerR boundary)
            Dim ox As Double = outerR * cosA + hr * tanX
            Dim oz As Double = outerR * sinA + hr * tanZ
            meshInterior.Positions.Add(New Point3D(ox, y + hx, oz))
            ' Inner edge (at innerR boundary)
            Dim ix As Double = innerR * cosA + hr * tanX
            Dim iz As Double = innerR * sinA + hr * tanZ
            meshInterior.Positions.Add(New Point3D(ix, y + hx, iz))
            ' Normals point toward the hole center for lighting
            Dim nx As Double = -Math.Sin(theta)
            Dim nz As Double = -Math.Cos(theta)
            ' The normal is −(cosθ · tangent + sinθ · up), which points from each rim point
            ' toward the hole's own axis so the tube interior is lit from inside.
            meshInterior.Normals.Add(New Vector3D(nz * tanX, nx, nz * tanZ))
            meshInterior.Normals.Add(New Vector3D(nz * tanX, nx, nz * tanZ))
        Next
        ' Each segment joins the outer and inner points at rim positions j and j + 1 into a
        ' quad made of two triangles.
        For j As Integer = 0 To segs - 1
            Dim bi As Integer = j * 2 ' outer, this segment
            Dim bo As Integer = j * 2 + 1 ' inner, this segment
            Dim ti As Integer = (j + 1) * 2 ' outer, next segment
            Dim t As Integer = (j + 1) * 2 + 1 ' inner, next segment
            meshInterior.TriangleIndices.Add(bi)
            meshInterior.TriangleIndices.Add(ti)
            meshInterior.TriangleIndices.Add(bo)
            meshInterior.TriangleIndices.Add(bo)
            meshInterior.TriangleIndices.Add(ti)
            meshInterior.TriangleIndices.Add(t)
        Next
        Dim geomInterior = New GeometryModel3D(meshInterior, material)
        geomInterior.BackMaterial = material
        _modelGroup.Children.Add(geomInterior)
    End Sub

    ''' <summary>
    ''' Builds an open tube of 48 facets with 49 columns, where the last column repeats the
    ''' first to close the seam. The inside flag flips both the normals and the triangle winding
    ''' so the front face points toward the axis; BackMaterial still paints both sides.
    ''' </summary>
    Private Sub AddCylinderSurface(radius As Double, bottomY As Double, topY As Double,
                                    material As Material, inside As Boolean)
        Dim mesh = New MeshGeometry3D()
        Dim segments As Integer = 48

        For i As Integer = 0 To segments
            Dim theta As Double = 2 * Math.PI * i / segments
            Dim x As Double = radius * Math.Cos(theta)
            Dim z As Double = radius * Math.Sin(theta)

            mesh.Positions.Add(New Point3D(x, bottomY, z))
            mesh.Positions.Add(New Point3D(x, topY, z))

            ' The sign sets the normal direction: -1 points toward the axis for inner walls,
            ' and +1 points away from it for outer walls.
            Dim nx As Double = If(inside, -1, 1)
            mesh.Normals.Add(New Vector3D(nx * Math.Cos(theta), 0, nx * Math.Sin(theta)))
            mesh.Normals.Add(New Vector3D(nx * Math.Cos(theta), 0, nx * Math.Sin(theta)))
        Next

        For i As Integer = 0 To segments - 1
            Dim bi As Integer = i * 2
            Dim bn As Integer = (i + 1) * 2
            Dim ti As Integer = i * 2 + 1
            Dim tn As Integer = (i + 1) * 2 + 1
            If inside Then
                mesh.TriangleIndices.Add(bi)
                mesh.TriangleIndices.Add(ti)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(ti)
                mesh.TriangleIndices.Add(tn)
            Else
                mesh.TriangleIndices.Add(bi)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(ti)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(tn)
                mesh.TriangleIndices.Add(ti)
            End If
        Next

        Dim geom = New GeometryModel3D(mesh, material)
        geom.BackMaterial = material
        _modelGroup.Children.Add(geom)
    End Sub

    ''' <summary>
    ''' Builds a flat annulus at height y between the two radii. faceDown points the normals to
    ''' -Y and reverses the winding, which is used for bottom faces; otherwise the ring faces
    ''' +Y.
    ''' </summary>
    Private Sub AddRingSurface(innerRadius As Double, outerRadius As Double, y As Double, material As Material, faceDown As Boolean)
        Dim mesh = New MeshGeometry3D()
        Dim segments As Integer = 48

        For i As Integer = 0 To segments
            Dim theta As Double = 2 * Math.PI * i / segments
            Dim cosT As Double = Math.Cos(theta)
            Dim sinT As Double = Math.Sin(theta)

            mesh.Positions.Add(New Point3D(innerRadius * cosT, y, innerRadius * sinT))
            mesh.Positions.Add(New Point3D(outerRadius * cosT, y, outerRadius * sinT))

            ' Normal direction
            Dim nx As Double = If(faceDown, -1, 1)
            mesh.Normals.Add(New Vector3D(0, nx, 0))
            mesh.Normals.Add(New Vector3D(0, nx, 0))
        Next

        For i As Integer = 0 To segments - 1
            Dim bi As Integer = i * 2
            Dim to_ As Integer = i * 2 + 1
            Dim bn As Integer = (i + 1) * 2
            Dim tn As Integer = (i + 1) * 2 + 1
            If faceDown Then
                mesh.TriangleIndices.Add(bi)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(to_)
                mesh.TriangleIndices.Add(to_)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(tn)
            Else
                mesh.TriangleIndices.Add(bi)
                mesh.TriangleIndices.Add(to_)
                mesh.TriangleIndices.Add(bn)
                mesh.TriangleIndices.Add(to_)
                mesh.TriangleIndices.Add(tn)
                mesh.TriangleIndices.Add(bn)
            End If
        Next

        Dim geom = New GeometryModel3D(mesh, material)
        geom.BackMaterial = material
        _modelGroup.Children.Add(geom)
    End Sub

    ''' <summary>
    ''' Builds a thin band of the given height centred on y, with outward normals and the same
    ''' vertex layout and winding as an outward AddCylinderSurface.
    ''' </summary>
    Private Sub AddWireRing(radius As Double, y As Double, thickness As Double, material As Material)
        Dim mesh = New MeshGeometry3D()
        Dim segments As Integer = 48

        For i As Integer = 0 To segments
            Dim theta As Double = 2 * Math.PI * i / segments
            Dim x As Double = radius * Math.Cos(theta)
            Dim z As Double = radius * Math.Sin(theta)

            mesh.Positions.Add(New Point3D(x, y - thickness / 2, z))
            mesh.Positions.Add(New Point3D(x, y + thickness / 2, z))
            mesh.Normals.Add(New Vector3D(Math.Cos(theta), 0, Math.Sin(theta)))
            mesh.Normals.Add(New Vector3D(Math.Cos(theta), 0, Math.Sin(theta)))
        Next

        For i As Integer = 0 To segments - 1
            mesh.TriangleIndices.Add(i * 2)
            mesh.TriangleIndices.Add((i + 1) * 2)
            mesh.TriangleIndices.Add(i * 2 + 1)
            mesh.TriangleIndices.Add((i + 1) * 2)
            mesh.TriangleIndices.Add((i + 1) * 2 + 1)
            mesh.TriangleIndices.Add(i * 2 + 1)
        Next

        Dim geom = New GeometryModel3D(mesh, material)
        geom.BackMaterial = material
        _modelGroup.Children.Add(geom)
    End Sub

#Region "Mouse Interaction"
    ''' <summary>
    ''' Capturing the mouse keeps move and button-up events coming to the viewport even when the
    ''' pointer leaves it mid-drag, so _isRotating is always cleared on release.
    ''' </summary>
    Private Sub Viewport_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        _isRotating = True
        _lastMousePos = e.GetPosition(_viewport)
        _viewport.CaptureMouse()
    End Sub

    Private Sub Viewport_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        _isRotating = False
        _viewport.ReleaseMouseCapture()
    End Sub

    Private Sub Viewport_LostMouseCapture(sender As Object, e As Input.MouseEventArgs)
        _isRotating = False
    End Sub

    Private Sub Viewport_MouseMove(sender As Object, e As Input.MouseEventArgs)
        If _isRotating Then
            Dim pos = e.GetPosition(_viewport)
            ' Rotation is 0.5° per pixel: horizontal movement turns the model about Y and
            ' vertical movement tilts it about X, with the tilt kept within ±89° so the model
            ' never flips over.
            _rotationY += (pos.X - _lastMousePos.X) * 0.5
            _rotationX += (pos.Y - _lastMousePos.Y) * 0.5
            _rotationX = Math.Max(-89, Math.Min(89, _rotationX))
            UpdateRotation()
            ' Storing the new position after each update makes every move apply only the delta
            ' since the previous event.
            _lastMousePos = pos
        End If
    End Sub

    Private Sub Viewport_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        ' Each wheel notch moves the camera 10% closer or farther, for example 8 → 7.2 → 6.48.
        ' Only Z changes and it stays within 3 to 20, so the camera keeps looking at the
        ' origin.
        Dim zoom As Double = If(e.Delta > 0, 0.9, 1.1)
        Dim newZ As Double = Math.Max(3, Math.Min(20, _camera.Position.Z * zoom))
        _camera.Position = New Point3D(_camera.Position.X, _camera.Position.Y, newZ)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole transform from the two absolute angles each time instead of adding to
    ''' the old one. Multiplying in the order X then Y, under WPF's row-vector convention, tilts
    ''' the model about X first and then turns it about the vertical axis.
    ''' </summary>
    Private Sub UpdateRotation()
        Dim rotX = New System.Windows.Media.Media3D.RotateTransform3D(
            New System.Windows.Media.Media3D.AxisAngleRotation3D(New Vector3D(1, 0, 0), _rotationX))
        Dim rotY = New System.Windows.Media.Media3D.RotateTransform3D(
            New System.Windows.Media.Media3D.AxisAngleRotation3D(New Vector3D(0, 1, 0), _rotationY))
        Dim combined = System.Windows.Media.Media3D.Matrix3D.Multiply(rotX.Value, rotY.Value)
        ' Assumes the coil visual is the viewport's first child, which holds because
        ' Create3DScene adds only that one visual.
        DirectCast(_viewport.Children(0), ModelVisual3D).Transform = New MatrixTransform3D(combined)
    End Sub
#End Region
End Class
