Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' Window that builds a 3D cutaway of a motor assembly from dimensions given to its constructor and
''' lets the user orbit and zoom it. The constructor stores the values, builds the window chrome,
''' then builds the scene once. Nothing rebuilds the scene afterwards, so showing other dimensions
''' needs a new window.
''' </summary>
Public Class Motor3DWindow
    Inherits Window

    ''' <summary>
    ''' Hosts the single ModelVisual3D. UpdateRotation depends on that visual being Children(0).
    ''' </summary>
    Private _viewport As Viewport3D
    Private _camera As PerspectiveCamera
    ''' <summary>
    ''' Holds the lights and every mesh. Each Add* helper appends its GeometryModel3D here, so this
    ''' group must exist before any builder runs.
    ''' </summary>
    Private _modelGroup As Model3DGroup
    ''' <summary>
    ''' True only between a left press and a release on the viewport. It gates rotation in
    ''' MouseMove.
    ''' </summary>
    Private _isRotating As Boolean = False
    Private _lastMouse As Point
    ''' <summary>
    ''' Tilt about the X axis in degrees. Dragging clamps it to ±89; it starts at 30.
    ''' </summary>
    Private _rotationX As Double = 30
    ''' <summary>
    ''' Spin about the Y axis in degrees. It has no bound and starts at -40.
    ''' </summary>
    Private _rotationY As Double = -40

    ''' <summary>
    ''' Raw entered dimensions, unscaled. The builders multiply each one by the factor that maps the
    ''' widest diameter to 2 scene units.
    ''' </summary>
    Private _FPOD, _FPTH, _FPID As Double
    Private _MGOD, _MGTH, _MGID As Double
    Private _BPOD, _BPTH, _BPBD As Double
    Private _PPOD, _PPEX, _VHID As Double
    Private _PVDIA As Double
    Private _PVNUM As Integer
    ''' <summary>
    ''' Read only by substring tests that pick the magnet colour.
    ''' </summary>
    Private _magType As String
    ''' <summary>
    ''' "CYoke" selects the cup-yoke builder and "TPole" selects the tapered branch of the standard
    ''' builder. Any other text gives the plain plate-and-pole design.
    ''' </summary>
    Private _geometry As String = "Standard"
    ''' <summary>
    ''' Small diameter of a tapered pole. Zero or less makes the builder fall back to 85% of _PPOD.
    ''' </summary>
    Private _TPSD As Double = 0.0
    ''' <summary>
    ''' Cup, top-disk and washer values are read only on the cup-yoke path.
    ''' </summary>
    Private _cupID As Double = 0.0
    Private _wallTH As Double = 0.0
    Private _floorTH As Double = 0.0
    Private _topDiskOD As Double = 0.0
    Private _topDiskTH As Double = 0.0
    Private _washerID As Double = 0.0
    Private _washerTH As Double = 0.0
    ''' <summary>
    ''' A _washerOD of zero means the top lip is as wide as the cup wall, so no outer lip is drawn.
    ''' </summary>
    Private _washerOD As Double = 0.0
    ''' <summary>
    ''' When true, the top band grows by _washerTH above and below the top disk and the lip sits
    ''' above the disk. When false, the lip ends flush with the disk's upper face.
    ''' </summary>
    Private _cyHasExtension As Boolean = False

    ''' <summary>
    ''' Every parameter after magType is optional, so a standard design can pass only the first
    ''' fifteen values.
    ''' </summary>
    Public Sub New(FPOD As Double, FPTH As Double, FPID As Double,
                   MGOD As Double, MGTH As Double, MGID As Double,
                   BPOD As Double, BPTH As Double, BPBD As Double,
                   PPOD As Double, PPEX As Double, VHID As Double,
                   PVDIA As Double, PVNUM As Integer, magType As String,
                   Optional geometry As String = "Standard",
                   Optional TPSD As Double = 0.0,
                   Optional cupID As Double = 0.0,
                   Optional wallTH As Double = 0.0,
                   Optional floorTH As Double = 0.0,
                   Optional topDiskOD As Double = 0.0,
                   Optional topDiskTH As Double = 0.0,
                   Optional washerID As Double = 0.0,
                   Optional washerTH As Double = 0.0,
                   Optional washerOD As Double = 0.0,
                   Optional cyHasExtension As Boolean = False)
        _FPOD = FPOD : _FPTH = FPTH : _FPID = FPID
        _MGOD = MGOD : _MGTH = MGTH : _MGID = MGID
        _BPOD = BPOD : _BPTH = BPTH : _BPBD = BPBD
        _PPOD = PPOD : _PPEX = PPEX : _VHID = VHID
        _PVDIA = PVDIA : _PVNUM = PVNUM
        ' A null type becomes empty text so the builders' ToUpper always has a string. Empty text
        ' falls through to the dark default colour.
        _magType = If(magType, "")
        ' A null geometry maps to the standard builder.
        _geometry = If(geometry, "Standard")
        _TPSD = TPSD
        _cupID = cupID : _wallTH = wallTH
        _floorTH = floorTH : _topDiskOD = topDiskOD : _topDiskTH = topDiskTH
        _washerID = washerID : _washerTH = washerTH : _washerOD = washerOD
        _cyHasExtension = cyHasExtension

        ' InitializeWindow must run first because Create3DScene adds the visual and camera to the
        ' _viewport it creates.
        InitializeWindow()
        Create3DScene()
    End Sub

    ''' <summary>
    ''' Builds a three-row grid: a title, a star-sized bordered viewport that takes all spare
    ''' height, and a hint line.
    ''' </summary>
    Private Sub InitializeWindow()
        Title = "Motor 3D View"
        Width = 750 : Height = 650
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = New SolidColorBrush(Color.FromRgb(28, 32, 42))

        Dim rootGrid As New Grid()
        rootGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rootGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        rootGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim titleBlock As New TextBlock With {
            .Text = "Motor Assembly — 270° Cutaway View",
            .FontSize = 15, .FontWeight = FontWeights.Bold,
            .Foreground = Brushes.White,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 10, 0, 5)
        }
        Grid.SetRow(titleBlock, 0)
        rootGrid.Children.Add(titleBlock)

        Dim viewBorder As New Border With {
            .BorderBrush = New SolidColorBrush(Color.FromRgb(70, 80, 100)),
            .BorderThickness = New Thickness(2),
            .Margin = New Thickness(20, 8, 20, 8),
            .Background = New LinearGradientBrush(
                Color.FromRgb(45, 50, 65), Color.FromRgb(22, 26, 36), 90)
        }
        Grid.SetRow(viewBorder, 1)
        rootGrid.Children.Add(viewBorder)

        _viewport = New Viewport3D()
        ' The viewport and the logo share one grid cell, so the logo overlays the top-right corner
        ' of the 3D view instead of taking layout space.
        Dim viewportGrid = New Grid()
        viewportGrid.Children.Add(_viewport)

        Dim logoEl = FenneLioBrand.BuildLogoElement(92, 0.45, True)
        logoEl.HorizontalAlignment = HorizontalAlignment.Right
        logoEl.VerticalAlignment = VerticalAlignment.Top
        logoEl.Margin = New Thickness(0, 8, 10, 0)
        viewportGrid.Children.Add(logoEl)

        viewBorder.Child = viewportGrid

        ' The handlers hang on the viewport's border, so input anywhere over the 3D area counts,
        ' while clicks on the title or hint text never start a drag.
        AddHandler viewBorder.MouseLeftButtonDown, AddressOf Viewport_MouseDown
        AddHandler viewBorder.MouseLeftButtonUp, AddressOf Viewport_MouseUp
        AddHandler viewBorder.MouseMove, AddressOf Viewport_MouseMove
        AddHandler viewBorder.MouseWheel, AddressOf Viewport_MouseWheel
        AddHandler _viewport.LostMouseCapture, Sub() _isRotating = False

        Dim controlsLabel As New TextBlock With {
            .Text = "Drag to rotate  •  Scroll to zoom",
            .FontSize = 11, .Foreground = New SolidColorBrush(Color.FromRgb(140, 145, 160)),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 4, 0, 14)
        }
        Grid.SetRow(controlsLabel, 2)
        rootGrid.Children.Add(controlsLabel)

        Content = rootGrid
    End Sub

    ''' <summary>
    ''' Picks a scale so the widest part of the chosen design spans 2 units (radius 1), and a
    ''' vertical offset that centres the stack's height on y = 0. It then builds the meshes, wraps
    ''' them in one visual, and places a 45° camera 6 units out on +Z looking at the origin.
    ''' </summary>
    Private Sub Create3DScene()
        _modelGroup = New Model3DGroup()

        ' The lights live inside the model group, so they turn with the model under
        ' UpdateRotation. The shading therefore stays fixed to the part, not to the viewer.
        _modelGroup.Children.Add(New AmbientLight(Color.FromRgb(85, 90, 100)))
        _modelGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-0.6, -1.0, -0.8)))
        _modelGroup.Children.Add(New DirectionalLight(Color.FromRgb(140, 145, 160), New Vector3D(1.0, 0.4, 0.5)))
        _modelGroup.Children.Add(New DirectionalLight(Color.FromRgb(70, 75, 90), New Vector3D(0.0, 0.6, 1.0)))

        If _geometry = "CYoke" Then
            ' Example: cupID 80 and wallTH 5 give a wall OD of 90. With washerOD 0 the lip OD is
            ' also 90. With MGOD 70 and topDiskOD 76 the maximum stays 90, so scale is 2/90.
            Dim wallOD_auto As Double = _cupID + 2.0 * _wallTH
            Dim topDiskOD_eff As Double = If(_washerOD > 0, _washerOD, wallOD_auto)
            Dim maxOD As Double = Math.Max(Math.Max(wallOD_auto, topDiskOD_eff),
                                               Math.Max(_MGOD, _topDiskOD))
            Dim scale As Double = 2.0 / maxOD
            ' The extension height counts only when the extension flag is set, matching how
            ' BuildCYokeAssembly raises the top band. A negative washer thickness counts as zero.
            Dim extInc_mm As Double = If(_cyHasExtension, Math.Max(0.0, _washerTH), 0.0)
            Dim totalH As Double = (_floorTH + _MGTH + _topDiskTH + extInc_mm) * scale
            Dim yOfs As Double = -totalH / 2.0
            BuildCYokeAssembly(scale, yOfs)
        Else
            ' Example: BPOD 100, MGOD 90 and FPOD 95 give scale 0.02. With BPBD 5, BPTH 10, MGTH
            ' 20, FPTH 8 and PPEX 3 the summed height is 46, which scales to 0.92, so yOfs is
            ' -0.46.
            Dim maxOD As Double = Math.Max(_BPOD, Math.Max(_MGOD, _FPOD))
            Dim scale As Double = 2.0 / maxOD
            Dim totalH As Double = (_BPBD + _BPTH + _MGTH +
                                   _FPTH + Math.Max(0.0, _PPEX)) * scale
            Dim yOfs As Double = -totalH / 2.0
            BuildMotorAssembly(scale, yOfs)
        End If

        Dim visual As New ModelVisual3D()
        visual.Content = _modelGroup
        _viewport.Children.Add(visual)

        _camera = New PerspectiveCamera() With {
            .Position = New Point3D(0, 0, 6),
            .LookDirection = New Vector3D(0, 0, -1),
            .UpDirection = New Vector3D(0, 1, 0),
            .FieldOfView = 45
        }
        _viewport.Camera = _camera

        ' Applies the starting orientation. It must follow the Children.Add above because
        ' UpdateRotation reads Children(0).
        UpdateRotation()
    End Sub

    ''' <summary>
    ''' Stacks, bottom to top, the base plate (optionally with a chamfered step of depth _BPBD), the
    ''' magnet ring and the front plate. The pole piece runs up through their bores, and vent holes
    ''' are drilled last. Every y value is an absolute scene coordinate built upward from yOfs.
    ''' </summary>
    Private Sub BuildMotorAssembly(scale As Double, yOfs As Double)
        Dim BP_bot As Double = yOfs
        ' The flat part of the base plate starts _BPBD above the bottom. With _BPBD zero this
        ' equals BP_bot and the plate is a plain slab.
        Dim BP_inner_top As Double = yOfs + _BPBD * scale
        Dim BP_top As Double = BP_inner_top + _BPTH * scale
        ' The step ring around the pole is one plate thickness tall from the bottom. The step ring
        ' and the flat ring are therefore equally thick but offset vertically by the step depth.
        Dim step_top As Double = BP_bot + _BPTH * scale
        Dim MG_bot As Double = BP_top
        Dim MG_top As Double = MG_bot + _MGTH * scale
        Dim FP_bot As Double = MG_top
        Dim FP_top As Double = FP_bot + _FPTH * scale
        Dim PP_top As Double = FP_top + _PPEX * scale

        Dim PP_R As Double = _PPOD / 2.0 * scale
        Dim VH_R As Double = _VHID / 2.0 * scale
        Dim BP_R As Double = _BPOD / 2.0 * scale
        Dim MG_R As Double = _MGOD / 2.0 * scale
        Dim MG_IR As Double = _MGID / 2.0 * scale
        Dim FP_R As Double = _FPOD / 2.0 * scale
        Dim FP_IR As Double = _FPID / 2.0 * scale

        ' Inner radius of the step ring: the magnet bore pulled in by the step depth, but always
        ' just outside the vent-hole radius. Example: MG_IR 0.4 with _BPBD 5 at scale 0.02 gives
        ' 0.3. If VH_R were 0.35 the result would be 0.351.
        Dim step_IR As Double = Math.Max(MG_IR - _BPBD * scale, VH_R + 0.001)

        Dim STEEL_DARK = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(100, 110, 125)))
        Dim STEEL_MED = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(125, 135, 150)))
        Dim STEEL_LITE = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(150, 158, 168)))

        Dim magBase As Color
        ' The colour is picked by substring. "N42", or any text containing "ND" or "NEO", hits the
        ' first branch before the "SM" test, so text matching both is drawn light grey.
        Dim mg As String = _magType.ToUpper()
        If mg.Contains("ND") OrElse mg.StartsWith("N") OrElse mg.Contains("NEO") Then
            magBase = Color.FromRgb(175, 180, 188)
        ElseIf mg.Contains("SM") OrElse mg.Contains("SMCO") Then
            magBase = Color.FromRgb(195, 175, 120)
        Else
            magBase = Color.FromRgb(75, 78, 92)
        End If

        Dim MAG_DARK = New DiffuseMaterial(New SolidColorBrush(magBase))
        ' Lighter shade for the cut faces: each channel gets +30, capped at 255 so CByte never
        ' overflows. For example, 175,180,188 becomes 205,210,218.
        Dim MAG_LITE = New DiffuseMaterial(New SolidColorBrush(
            Color.FromRgb(CByte(Math.Min(255, magBase.R + 30)),
                          CByte(Math.Min(255, magBase.G + 30)),
                          CByte(Math.Min(255, magBase.B + 30)))))

        ' The solid spans 90° to 360° in the XZ plane, leaving the 0° to 90° quarter open to
        ' expose the section. 54 segments over 270° gives 5° per step.
        Dim cutStart As Double = 90.0
        Dim cutEnd As Double = 360.0    ' 270° cutaway shows majority of the motor
        Dim arcSeg As Integer = 54      ' Smooth, uses fine triangles for arc geometry

        ' Tapered pole: smaller radius below the collar plane.
        Dim isTPole As Boolean = (_geometry = "TPole")
        Dim TPSD_mm As Double = _TPSD
        If TPSD_mm <= 0 Then TPSD_mm = _PPOD * 0.85
        Dim TPSD_R As Double = TPSD_mm / 2.0 * scale   ' small radius
        ' The pole starts on top of the step ring when a chamfer exists. Otherwise it starts where
        ' the flat plate begins.
        Dim step_topY_fp As Double = If(_BPBD > 0.01, step_top, BP_inner_top)

        If isTPole Then
            ' The tapered pole is two tubes. The narrow TPSD_R shaft runs from the pole base up to
            ' a collar plane _PPEX below the magnet top. The full PP_R head then runs up to the
            ' same top as the straight pole. If the collar plane falls at or below the base, the
            ' guard in AddCutawayTube drops the shaft.
            Dim PP_bot As Double = MG_top - _PPEX * scale     ' PP collar plane
            Dim PP_loftTop As Double = FP_top + _PPEX * scale
            AddCutawayTube(VH_R, TPSD_R, step_topY_fp, PP_bot, cutStart, cutEnd, arcSeg, STEEL_MED, STEEL_LITE)
            AddCutawayTube(VH_R, PP_R, PP_bot, PP_loftTop, cutStart, cutEnd, arcSeg, STEEL_MED, STEEL_LITE)
        Else
            AddCutawayTube(VH_R, PP_R, step_topY_fp, PP_top, cutStart, cutEnd, arcSeg, STEEL_MED, STEEL_LITE)
        End If

        ' A step depth above 0.01 makes a chamfered base plate. It is drawn as a flat ring outside
        ' the magnet bore, a step ring around the pole, two sloped bands joining their top and
        ' bottom edges, and cut faces closing the section at each cut angle.
        If _BPBD > 0.01 Then
            AddCutawayTube(MG_IR, BP_R, BP_inner_top, BP_top, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
            AddCutawayTube(VH_R, step_IR, yOfs, step_top, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
            ' The upper band joins the step top to the plate top with normals pointing up and
            ' inward. The lower band joins the two bottoms with normals pointing down and outward.
            AddChamferBand(step_IR, step_top, MG_IR, BP_top, cutStart, cutEnd, arcSeg, STEEL_DARK, True)
            AddChamferBand(step_IR, yOfs, MG_IR, BP_inner_top, cutStart, cutEnd, arcSeg, STEEL_DARK, False)
            ' These faces take angles in radians, unlike the tube helpers, which take degrees.
            AddChamferZoneCutFace(step_IR, yOfs, step_top,
                                  MG_IR, BP_inner_top, BP_top,
                                  cutStart * Math.PI / 180, STEEL_LITE, True)
            AddChamferZoneCutFace(step_IR, yOfs, step_top,
                                  MG_IR, BP_inner_top, BP_top,
                                  cutEnd * Math.PI / 180, STEEL_LITE, False)
        Else
            ' No chamfer: close step with outer PP radius + BP_R ring.
            Dim stepBotOuterR As Double = If(isTPole, TPSD_R, PP_R)
            ' Without a chamfer, the plate ring starts at the pole's outer radius (the narrow
            ' shaft radius for a tapered pole), so it butts against the pole with no gap.
            AddCutawayTube(stepBotOuterR, BP_R, BP_inner_top, BP_top, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
        End If

        AddCutawayTube(MG_IR, MG_R, MG_bot, MG_top, cutStart, cutEnd, arcSeg, MAG_DARK, MAG_LITE)

        AddCutawayTube(FP_IR, FP_R, FP_bot, FP_top, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)


        ' Vent holes pass through the step ring when the plate is chamfered and through the flat
        ' slab otherwise. Their ring radius is set from the pole diameter.
        Dim holeBot As Double = If(_BPBD > 0.01, yOfs, BP_inner_top)
        Dim holeTop As Double = If(_BPBD > 0.01, step_top, BP_top)
        AddPerimeterVentHoles(_PVDIA, _PVNUM, _PPOD, scale, holeBot, holeTop,
                          cutStart, cutEnd)
    End Sub

    ''' <summary>
    ''' Builds a cup from the bottom up: a solid floor, the wall, the magnet on the floor, a solid
    ''' top disk on the magnet, a wall band around the disk that may reach above and below it, and
    ''' an optional outer lip. Vent holes go through the floor last.
    ''' </summary>
    Private Sub BuildCYokeAssembly(scale As Double, yOfs As Double)
        Dim wallOD As Double = _cupID + 2.0 * _wallTH
        Dim maxCupOD As Double = wallOD
        Dim topDiskOD_eff As Double = If(_washerOD > 0, _washerOD, maxCupOD)
        ' An outer lip exists only when the effective lip OD exceeds the wall OD. With _washerOD
        ' zero the two are equal and no lip is drawn.
        Dim topDiskHasWasher As Boolean = (topDiskOD_eff > maxCupOD)
        Dim topDiskID_eff As Double = If(_washerID > 0, _washerID, _cupID)
        ' Only a washer ID smaller than the cup bore narrows the top band's inner radius. A larger
        ' washer ID leaves the bore unchanged.
        Dim topDiskIDLessThanCup As Boolean = (_washerID > 0 AndAlso _washerID < _cupID)
        Dim hasWasher As Boolean = _cyHasExtension
        Dim extInc_mm As Double = Math.Max(0.0, _washerTH)
        Dim extInc As Double = If(hasWasher, extInc_mm, 0.0)

        Dim yBot As Double = yOfs
        Dim yFloorTop As Double = yBot + _floorTH * scale
        Dim yMagBot As Double = yFloorTop
        Dim yMagTop As Double = yMagBot + _MGTH * scale
        Dim yTopdSteelBot As Double = yMagTop
        Dim yTopdSteelTop As Double = yTopdSteelBot + _topDiskTH * scale
        Dim yTopdLoftTop As Double = yTopdSteelTop + extInc * scale
        ' The top band starts extInc below the top disk. Example: with the floor top at 0, a
        ' magnet 0.4 thick and extInc 0.6, the start of -0.2 is raised to 0. The plain wall tube
        ' is then skipped and the band covers the whole wall height.
        Dim yTopdLoftBot_dup As Double = yTopdSteelBot - extInc * scale
        If yTopdLoftBot_dup < yFloorTop Then yTopdLoftBot_dup = yFloorTop  ' clamp safety
        ' With the extension, the lip sits on top of the top disk and rises _washerTH from its
        ' upper face. Without it, the lip ends flush with that face and reaches _washerTH down.
        Dim yNewLipBot_noExt As Double = If(hasWasher, yTopdSteelTop, yTopdSteelTop - extInc_mm * scale)
        Dim yNewLipTop_noExt As Double = If(hasWasher, yTopdSteelTop + extInc_mm * scale, yTopdSteelTop)

        Dim cupID_R As Double = _cupID / 2.0 * scale
        Dim cupOD_R As Double = wallOD / 2.0 * scale
        Dim magOD_R As Double = _MGOD / 2.0 * scale
        Dim magID_R As Double = _MGID / 2.0 * scale
        Dim tDiskOD_R As Double = _topDiskOD / 2.0 * scale
        Dim tDiskID_R As Double = _VHID / 2.0 * scale
        Dim extID_R As Double = topDiskID_eff / 2.0 * scale   ' loft INNER radius = washerID or cupID
        Dim extOD_R As Double = topDiskOD_eff / 2.0 * scale

        Dim STEEL_DARK = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(100, 110, 125)))
        Dim STEEL_LITE = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(150, 158, 168)))

        Dim magBase As Color
        Dim mg As String = _magType.ToUpper()
        If mg.Contains("ND") OrElse mg.StartsWith("N") OrElse mg.Contains("NEO") Then
            magBase = Color.FromRgb(175, 180, 188)
        ElseIf mg.Contains("SM") OrElse mg.Contains("SMCO") Then
            magBase = Color.FromRgb(195, 175, 120)
        Else
            magBase = Color.FromRgb(75, 78, 92)
        End If
        Dim MAG_DARK = New DiffuseMaterial(New SolidColorBrush(magBase))
        Dim MAG_LITE = New DiffuseMaterial(New SolidColorBrush(
            Color.FromRgb(CByte(Math.Min(255, magBase.R + 30)),
                          CByte(Math.Min(255, magBase.G + 30)),
                          CByte(Math.Min(255, magBase.B + 30)))))

        Dim cutStart As Double = 90.0
        Dim cutEnd As Double = 360.0    ' 270° cutaway shows majority of the cup
        Dim arcSeg As Integer = 54

        ' The floor is a solid disk (inner radius 0), so no inner wall is drawn and its cut faces
        ' run from the axis.
        AddCutawayTube(0, cupOD_R, yBot, yFloorTop, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)

        ' Cup wall between cupID_R and cupOD_R.
        If yTopdLoftBot_dup > yFloorTop + 0.0001 Then
            AddCutawayTube(cupID_R, cupOD_R, yFloorTop, yTopdLoftBot_dup,
                           cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
        End If

        Dim bottomInnerR As Double = If(topDiskIDLessThanCup, extID_R, cupID_R)
        ' The band is skipped when its start and end coincide, for example with no extension and a
        ' zero-thickness top disk.
        If yTopdLoftTop > yTopdLoftBot_dup + 0.0001 Then
            AddCutawayTube(bottomInnerR, cupOD_R, yTopdLoftBot_dup, yTopdLoftTop,
                           cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
        End If

        If topDiskHasWasher Then
            AddCutawayTube(cupOD_R, extOD_R, yNewLipBot_noExt, yNewLipTop_noExt,
                           cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)
        End If

        AddCutawayTube(magID_R, magOD_R, yMagBot, yMagTop, cutStart, cutEnd, arcSeg, MAG_DARK, MAG_LITE)

        ' The top disk is drawn solid from the axis out to its own OD, inside the wall band.
        AddCutawayTube(0, tDiskOD_R, yTopdSteelBot, yTopdSteelTop, cutStart, cutEnd, arcSeg, STEEL_DARK, STEEL_LITE)

        ' Holes pass only through the floor, on a ring just outside the magnet OD.
        AddPerimeterVentHoles(_PVDIA, _PVNUM, _MGOD, scale, yOfs, yFloorTop,
                              cutStart, cutEnd)
    End Sub

    ''' <summary>
    ''' Draws a hollow cylinder sector between startDeg and endDeg as separate meshes. The outer
    ''' wall, inner wall and the bottom and top annuli use sideMat, and the two flat cut faces use
    ''' cutMat. A zero or negative wall or height draws nothing, which is how callers drop optional
    ''' pieces.
    ''' </summary>
    Private Sub AddCutawayTube(innerR As Double, outerR As Double,
                               yBot As Double, yTop As Double,
                               startDeg As Double, endDeg As Double,
                               segments As Integer,
                               sideMat As Material, cutMat As Material)
        If outerR <= innerR OrElse yTop <= yBot Then Return

        Dim D2R = Function(d As Double) d * Math.PI / 180.0

        AddArcWall(outerR, yBot, yTop, startDeg, endDeg, segments, sideMat, True)

        ' With an inner radius at or near zero the sector is solid, so no inner wall is drawn. The
        ' rings and cut faces then reach the axis.
        If innerR > 0.001 Then
            AddArcWall(innerR, yBot, yTop, startDeg, endDeg, segments, sideMat, False)
        End If
        AddArcRing(innerR, outerR, yBot, startDeg, endDeg, segments, sideMat, False)
        AddArcRing(innerR, outerR, yTop, startDeg, endDeg, segments, sideMat, True)

        ' The start face flips its normal so both cut faces point out of the solid. At 90° the
        ' start normal is +X; at 360° the end normal is +Z.
        AddCutFace(innerR, outerR, yBot, yTop, D2R(startDeg), cutMat, True)
        AddCutFace(innerR, outerR, yBot, yTop, D2R(endDeg), cutMat, False)
    End Sub

    ''' <summary>
    ''' Vertices come in bottom/top pairs per angle step (even index bottom, odd index top). There
    ''' are segments + 1 pairs, so the arc ends exactly at endDeg. Normals are radial per vertex for
    ''' smooth shading, and inward walls negate them.
    ''' </summary>
    Private Sub AddArcWall(radius As Double, yBot As Double, yTop As Double,
                           startDeg As Double, endDeg As Double, segments As Integer,
                           mat As Material, outward As Boolean)
        Dim mesh As New MeshGeometry3D()
        Dim D2R As Double = Math.PI / 180.0

        For i As Integer = 0 To segments
            Dim t As Double = CDbl(i) / segments
            Dim angleRad As Double = (startDeg + t * (endDeg - startDeg)) * D2R

            Dim cosA As Double = Math.Cos(angleRad)
            Dim sinA As Double = Math.Sin(angleRad)

            Dim nx As Double = If(outward, cosA, -cosA)
            Dim nz As Double = If(outward, sinA, -sinA)

            mesh.Positions.Add(New Point3D(radius * cosA, yBot, radius * sinA))
            mesh.Positions.Add(New Point3D(radius * cosA, yTop, radius * sinA))
            mesh.Normals.Add(New Vector3D(nx, 0, nz))
            mesh.Normals.Add(New Vector3D(nx, 0, nz))
        Next

        For i As Integer = 0 To segments - 1
            Dim b0 As Integer = i * 2 : Dim t0 As Integer = i * 2 + 1
            Dim b1 As Integer = (i + 1) * 2 : Dim t1 As Integer = (i + 1) * 2 + 1

            ' The winding swaps with direction so the front face follows the normal. BackMaterial
            ' is also set, so both sides render either way.
            If outward Then
                mesh.TriangleIndices.Add(b0) : mesh.TriangleIndices.Add(b1) : mesh.TriangleIndices.Add(t0)
                mesh.TriangleIndices.Add(b1) : mesh.TriangleIndices.Add(t1) : mesh.TriangleIndices.Add(t0)
            Else
                mesh.TriangleIndices.Add(b0) : mesh.TriangleIndices.Add(t0) : mesh.TriangleIndices.Add(b1)
                mesh.TriangleIndices.Add(b1) : mesh.TriangleIndices.Add(t0) : mesh.TriangleIndices.Add(t1)
            End If
        Next

        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    ''' <summary>
    ''' Flat annular sector at height y, with vertices paired inner/outer per angle step and a
    ''' normal straight up or down. With an inner radius of 0 the inner vertices collapse to the
    ''' axis and it becomes a pie slice.
    ''' </summary>
    Private Sub AddArcRing(innerR As Double, outerR As Double, y As Double,
                           startDeg As Double, endDeg As Double, segments As Integer,
                           mat As Material, faceUp As Boolean)
        Dim mesh As New MeshGeometry3D()
        Dim D2R As Double = Math.PI / 180.0
        Dim yNormal As Double = If(faceUp, 1, -1)

        For i As Integer = 0 To segments
            Dim t As Double = CDbl(i) / segments
            Dim angleRad As Double = (startDeg + t * (endDeg - startDeg)) * D2R
            Dim cosA As Double = Math.Cos(angleRad)
            Dim sinA As Double = Math.Sin(angleRad)

            mesh.Positions.Add(New Point3D(innerR * cosA, y, innerR * sinA))
            mesh.Positions.Add(New Point3D(outerR * cosA, y, outerR * sinA))
            mesh.Normals.Add(New Vector3D(0, yNormal, 0))
            mesh.Normals.Add(New Vector3D(0, yNormal, 0))
        Next

        For i As Integer = 0 To segments - 1
            Dim i0 As Integer = i * 2 : Dim o0 As Integer = i * 2 + 1
            Dim i1 As Integer = (i + 1) * 2 : Dim o1 As Integer = (i + 1) * 2 + 1

            If faceUp Then
                mesh.TriangleIndices.Add(i0) : mesh.TriangleIndices.Add(o0) : mesh.TriangleIndices.Add(i1)
                mesh.TriangleIndices.Add(o0) : mesh.TriangleIndices.Add(o1) : mesh.TriangleIndices.Add(i1)
            Else
                mesh.TriangleIndices.Add(i0) : mesh.TriangleIndices.Add(i1) : mesh.TriangleIndices.Add(o0)
                mesh.TriangleIndices.Add(o0) : mesh.TriangleIndices.Add(i1) : mesh.TriangleIndices.Add(o1)
            End If
        Next

        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    ''' <summary>
    ''' Rectangle in the radial plane at one angle, spanning inner to outer radius and bottom to
    ''' top. Its normal is perpendicular to that plane: (sin, 0, -cos) when flipped and (-sin, 0,
    ''' cos) otherwise.
    ''' </summary>
    Private Sub AddCutFace(innerR As Double, outerR As Double,
                           yBot As Double, yTop As Double,
                           angleRad As Double, mat As Material, flipNormal As Boolean)
        Dim mesh As New MeshGeometry3D()
        Dim cosA As Double = Math.Cos(angleRad)
        Dim sinA As Double = Math.Sin(angleRad)
        Dim nx As Double = If(flipNormal, sinA, -sinA)
        Dim nz As Double = If(flipNormal, -cosA, cosA)
        Dim normal As New Vector3D(nx, 0, nz)

        mesh.Positions.Add(New Point3D(innerR * cosA, yBot, innerR * sinA))
        mesh.Positions.Add(New Point3D(outerR * cosA, yBot, outerR * sinA))
        mesh.Positions.Add(New Point3D(outerR * cosA, yTop, outerR * sinA))
        mesh.Positions.Add(New Point3D(innerR * cosA, yTop, innerR * sinA))

        For i As Integer = 0 To 3
            mesh.Normals.Add(normal)
        Next
        mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(1) : mesh.TriangleIndices.Add(2)
        mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(2) : mesh.TriangleIndices.Add(3)

        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    Private Sub AddCutawayConicalSurface(rTop As Double, rBot As Double,
        yTop As Double, yBot As Double,
        startDeg As Double, endDeg As Double, segments As Integer,
        mat As Material, cutMat As Material)
        If rBot <= rTop OrElse yTop <= yBot Then Return
        Dim D2R = Math.PI / 180.0

        Dim dr As Double = rBot - rTop, dy As Double = yBot - yTop
        Dim slen As Double = Math.Sqrt(dr * dr + dy * dy)
        Dim nRad As Double = -dy / slen, nY As Double = dr / slen

        Dim sideMesh As New MeshGeometry3D()
        For i As Integer = 0 To segments
            Dim t As Double = CDbl(i) / segments
            Dim aR As Double = (startDeg + t * (endDeg - startDeg)) * D2R
            Dim cosA As Double = Math.Cos(aR), sinA As Double = Math.Sin(aR)
            sideMesh.Positions.Add(New Point3D(rTop * cosA, yTop, rTop * sinA))
            sideMesh.Positions.Add(New Point3D(rBot * cosA, yBot, rBot * sinA))
            sideMesh.Normals.Add(New Vector3D(nRad * cosA, nY, nRad * sinA))
            sideMesh.Normals.Add(New Vector3D(nRad * cosA, nY, nRad * sinA))
        Next
        For i As Integer = 0 To segments - 1
            Dim t0 As Integer = i * 2, b0 As Integer = i * 2 + 1
            Dim t1 As Integer = (i + 1) * 2, b1 As Integer = (i + 1) * 2 + 1
            sideMesh.TriangleIndices.Add(t0) : sideMesh.TriangleIndices.Add(t1) : sideMesh.TriangleIndices.Add(b0)
            sideMesh.TriangleIndices.Add(t1) : sideMesh.TriangleIndices.Add(b1) : sideMesh.TriangleIndices.Add(b0)
        Next
        Dim sm As New GeometryModel3D(sideMesh, mat) : sm.BackMaterial = mat
        _modelGroup.Children.Add(sm)

        AddConicalCutFace(rTop, rBot, yTop, yBot, startDeg * D2R, cutMat, True)
        AddConicalCutFace(rTop, rBot, yTop, yBot, endDeg * D2R, cutMat, False)
    End Sub

    Private Sub AddConicalCutFace(rTop As Double, rBot As Double,
                                   yTop As Double, yBot As Double,
                                   angleRad As Double, mat As Material,
                                   flipNormal As Boolean)
        Dim mesh As New MeshGeometry3D()
        Dim cosA As Double = Math.Cos(angleRad), sinA As Double = Math.Sin(angleRad)
        Dim nx As Double = If(flipNormal, sinA, -sinA)
        Dim nz As Double = If(flipNormal, -cosA, cosA)
        Dim normal As New Vector3D(nx, 0, nz)

        mesh.Positions.Add(New Point3D(rTop * cosA, yTop, rTop * sinA))
        mesh.Positions.Add(New Point3D(rBot * cosA, yBot, rBot * sinA))
        mesh.Positions.Add(New Point3D(rTop * cosA, yBot, rTop * sinA))
        For i As Integer = 0 To 2 : mesh.Normals.Add(normal) : Next

        If flipNormal Then
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(2) : mesh.TriangleIndices.Add(1)
        Else
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(1) : mesh.TriangleIndices.Add(2)
        End If

        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    ''' <summary>
    ''' Draws dark cylinders as holes, evenly spaced on a ring. The ring radius is half the
    ''' reference diameter plus a 0.5 gap plus the hole radius, so each hole's edge clears the
    ''' reference circle by that gap. A zero count or zero diameter draws nothing.
    ''' </summary>
    Private Sub AddPerimeterVentHoles(PVDIA_mm As Double, PVNUM As Integer,
                                      PPOD_mm As Double, scale As Double,
                                      yBPbot As Double, yBPtop As Double,
                                      startVisibleDeg As Double, endVisibleDeg As Double)
        If PVNUM <= 0 OrElse PVDIA_mm <= 0 Then Return

        Dim holeRingR As Double = (PPOD_mm / 2.0 + 0.5 + PVDIA_mm / 2.0) * scale
        Dim holeR As Double = PVDIA_mm / 2.0 * scale

        Dim holeMat As New DiffuseMaterial(
            New SolidColorBrush(Color.FromRgb(22, 24, 32)))

        For k As Integer = 0 To PVNUM - 1
            ' The first hole sits 45° from +X, and the double Mod folds any angle into 0 to 360.
            ' Example: 4 holes land at 45, 135, 225 and 315. The 45° hole falls in the open
            ' quarter and is skipped, and the other three are drawn.
            Dim beta As Double = (360.0 / PVNUM * k) + 45.0
            beta = ((beta Mod 360.0) + 360.0) Mod 360.0

            ' Only show holes within the visible arc.
            If beta < startVisibleDeg OrElse beta > endVisibleDeg Then Continue For

            Dim betaRad As Double = beta * Math.PI / 180.0
            Dim xH As Double = holeRingR * Math.Cos(betaRad)
            Dim zH As Double = holeRingR * Math.Sin(betaRad)
            ' Each hole extends 12% of the band height (at least 0.002) past both faces, so its
            ' caps sit outside the plate surfaces instead of coinciding with them.
            Dim pad As Double = Math.Max(0.002, (yBPtop - yBPbot) * 0.12)

            AddHoleCylinder(xH, zH, holeR,
                            yBPbot - pad, yBPtop + pad, holeMat)
        Next
    End Sub

    ''' <summary>
    ''' Builds a closed 16-sided cylinder. Each side quad gets its own four vertices and one normal
    ''' at its mid-angle, which gives faceted shading. The caps are triangle fans from a centre
    ''' vertex, wound oppositely so the bottom faces down and the top faces up. A radius below 0.001
    ''' or a non-positive height draws nothing.
    ''' </summary>
    Private Sub AddHoleCylinder(cx As Double, cz As Double, radius As Double,
                                yBot As Double, yTop As Double, mat As Material)
        If radius < 0.001 OrElse yTop <= yBot Then Return
        Dim mesh As New MeshGeometry3D()
        Dim twoPi As Double = 2.0 * Math.PI
        Dim nSeg As Integer = 16

        ' The rim points are computed once and reused for the sides and both caps.
        Dim xs(nSeg - 1) As Double, zs(nSeg - 1) As Double
        For i As Integer = 0 To nSeg - 1
            Dim ang As Double = CDbl(i) / nSeg * twoPi
            xs(i) = cx + radius * Math.Cos(ang)
            zs(i) = cz + radius * Math.Sin(ang)
        Next

        For i As Integer = 0 To nSeg - 1
            Dim j As Integer = (i + 1) Mod nSeg
            Dim ang As Double = (i + 0.5) / nSeg * twoPi
            Dim nx As Double = Math.Cos(ang), nz As Double = Math.Sin(ang)
            Dim normal As New Vector3D(nx, 0.0, nz)
            Dim idx As Integer = mesh.Positions.Count

            mesh.Positions.Add(New Point3D(xs(i), yBot, zs(i))) : mesh.Normals.Add(normal)
            mesh.Positions.Add(New Point3D(xs(i), yTop, zs(i))) : mesh.Normals.Add(normal)
            mesh.Positions.Add(New Point3D(xs(j), yBot, zs(j))) : mesh.Normals.Add(normal)
            mesh.Positions.Add(New Point3D(xs(j), yTop, zs(j))) : mesh.Normals.Add(normal)
            mesh.TriangleIndices.Add(idx) : mesh.TriangleIndices.Add(idx + 1) : mesh.TriangleIndices.Add(idx + 2)
            mesh.TriangleIndices.Add(idx + 1) : mesh.TriangleIndices.Add(idx + 3) : mesh.TriangleIndices.Add(idx + 2)
        Next

        Dim downN As New Vector3D(0, -1, 0)
        Dim capBot As Integer = mesh.Positions.Count
        mesh.Positions.Add(New Point3D(cx, yBot, cz)) : mesh.Normals.Add(downN)
        For i As Integer = 0 To nSeg - 1
            mesh.Positions.Add(New Point3D(xs(i), yBot, zs(i))) : mesh.Normals.Add(downN)
        Next
        For i As Integer = 0 To nSeg - 1
            mesh.TriangleIndices.Add(capBot)
            mesh.TriangleIndices.Add(capBot + 1 + (i + 1) Mod nSeg)
            mesh.TriangleIndices.Add(capBot + 1 + i)
        Next

        Dim upN As New Vector3D(0, 1, 0)
        Dim capTop As Integer = mesh.Positions.Count
        mesh.Positions.Add(New Point3D(cx, yTop, cz)) : mesh.Normals.Add(upN)
        For i As Integer = 0 To nSeg - 1
            mesh.Positions.Add(New Point3D(xs(i), yTop, zs(i))) : mesh.Normals.Add(upN)
        Next
        For i As Integer = 0 To nSeg - 1
            mesh.TriangleIndices.Add(capTop)
            mesh.TriangleIndices.Add(capTop + 1 + i)
            mesh.TriangleIndices.Add(capTop + 1 + (i + 1) Mod nSeg)
        Next

        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    ''' <summary>
    ''' Conical band joining a circle at (rInner, yInner) to one at (rOuter, yOuter). Its normal is
    ''' the profile direction rotated 90°, pointing up and inward when normalUp and down and outward
    ''' otherwise, then swept around by angle. Inverted or near-zero-length profiles are skipped.
    ''' </summary>
    Private Sub AddChamferBand(rInner As Double, yInner As Double,
                               rOuter As Double, yOuter As Double,
                               startDeg As Double, endDeg As Double, segments As Integer,
                               mat As Material, normalUp As Boolean)
        If rOuter <= rInner Then Return
        Dim D2R As Double = Math.PI / 180.0
        Dim dx As Double = rOuter - rInner
        Dim dy As Double = yOuter - yInner
        Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
        If len < 0.00001 Then Return
        Dim nUp As Double = If(normalUp, dx / len, -dx / len)
        Dim nR As Double = If(normalUp, -dy / len, dy / len)

        Dim mesh As New MeshGeometry3D()
        For i As Integer = 0 To segments
            Dim a As Double = (startDeg + CDbl(i) / segments * (endDeg - startDeg)) * D2R
            Dim c As Double = Math.Cos(a), s As Double = Math.Sin(a)
            mesh.Positions.Add(New Point3D(rInner * c, yInner, rInner * s))
            mesh.Positions.Add(New Point3D(rOuter * c, yOuter, rOuter * s))
            Dim n As New Vector3D(nR * c, nUp, nR * s)
            mesh.Normals.Add(n) : mesh.Normals.Add(n)
        Next
        For i As Integer = 0 To segments - 1
            Dim i0 As Integer = i * 2, o0 As Integer = i * 2 + 1
            Dim i1 As Integer = (i + 1) * 2, o1 As Integer = (i + 1) * 2 + 1
            If normalUp Then
                mesh.TriangleIndices.Add(i0) : mesh.TriangleIndices.Add(i1) : mesh.TriangleIndices.Add(o0)
                mesh.TriangleIndices.Add(i1) : mesh.TriangleIndices.Add(o1) : mesh.TriangleIndices.Add(o0)
            Else
                mesh.TriangleIndices.Add(i0) : mesh.TriangleIndices.Add(o0) : mesh.TriangleIndices.Add(i1)
                mesh.TriangleIndices.Add(i1) : mesh.TriangleIndices.Add(o0) : mesh.TriangleIndices.Add(o1)
            End If
        Next
        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    ''' <summary>
    ''' Closes the chamfered plate section at one cut angle with a quad. Its inner edge spans
    ''' yInnerBot to yInnerTop and its outer edge spans yOuterBot to yOuterTop. With both spans one
    ''' plate thick and offset by the step depth, the quad is a parallelogram. The winding flips
    ''' with the normal.
    ''' </summary>
    Private Sub AddChamferZoneCutFace(rInner As Double, yInnerBot As Double, yInnerTop As Double,
                                       rOuter As Double, yOuterBot As Double, yOuterTop As Double,
                                       angleRad As Double, mat As Material, flipNormal As Boolean)
        Dim mesh As New MeshGeometry3D()
        Dim cosA As Double = Math.Cos(angleRad)
        Dim sinA As Double = Math.Sin(angleRad)
        Dim nx As Double = If(flipNormal, sinA, -sinA)
        Dim nz As Double = If(flipNormal, -cosA, cosA)
        Dim normal As New Vector3D(nx, 0, nz)

        mesh.Positions.Add(New Point3D(rInner * cosA, yInnerBot, rInner * sinA))  ' 0 inner-bot
        mesh.Positions.Add(New Point3D(rOuter * cosA, yOuterBot, rOuter * sinA))  ' 1 outer-bot
        mesh.Positions.Add(New Point3D(rOuter * cosA, yOuterTop, rOuter * sinA))  ' 2 outer-top
        mesh.Positions.Add(New Point3D(rInner * cosA, yInnerTop, rInner * sinA))  ' 3 inner-top
        For i As Integer = 0 To 3 : mesh.Normals.Add(normal) : Next
        If flipNormal Then
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(1) : mesh.TriangleIndices.Add(2)
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(2) : mesh.TriangleIndices.Add(3)
        Else
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(2) : mesh.TriangleIndices.Add(1)
            mesh.TriangleIndices.Add(0) : mesh.TriangleIndices.Add(3) : mesh.TriangleIndices.Add(2)
        End If
        Dim model As New GeometryModel3D(mesh, mat)
        model.BackMaterial = mat
        _modelGroup.Children.Add(model)
    End Sub

    Private Sub Viewport_MouseDown(sender As Object, e As MouseButtonEventArgs)
        _isRotating = True
        _lastMouse = e.GetPosition(_viewport)
        ' Capturing the mouse keeps MouseMove and MouseUp coming to the viewport even if the
        ' pointer leaves it mid-drag.
        _viewport.CaptureMouse()
    End Sub

    Private Sub Viewport_MouseUp(sender As Object, e As MouseButtonEventArgs)
        _isRotating = False
        _viewport.ReleaseMouseCapture()
    End Sub

    Private Sub Viewport_MouseMove(sender As Object, e As MouseEventArgs)
        If _isRotating Then
            Dim pos = e.GetPosition(_viewport)
            ' The drag rate is half a degree per pixel, so moving 10 px right adds 5° of spin.
            ' Vertical drag tilts, clamped to ±89 so the model never passes over the top.
            _rotationY += (pos.X - _lastMouse.X) * 0.5
            _rotationX += (pos.Y - _lastMouse.Y) * 0.5
            _rotationX = Math.Max(-89, Math.Min(89, _rotationX))
            UpdateRotation()
            ' Storing the new position makes each move a delta from the previous event, not from
            ' the press point.
            _lastMouse = pos
        End If
    End Sub

    Private Sub Viewport_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Zoom moves the camera along Z only. A positive wheel delta multiplies the distance by
        ' 0.9, so from 6 one notch gives 5.4. The result is kept between 2.5 and 20.
        Dim zoom As Double = If(e.Delta > 0, 0.9, 1.1)
        Dim newZ As Double = Math.Max(2.5, Math.Min(20, _camera.Position.Z * zoom))
        _camera.Position = New Point3D(_camera.Position.X, _camera.Position.Y, newZ)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole transform from the two stored angles each time rather than accumulating
    ''' rotations. With WPF's row-vector matrices, Multiply(rotX, rotY) applies the tilt first and
    ''' then the spin about world Y.
    ''' </summary>
    Private Sub UpdateRotation()
        Dim rotX = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), _rotationX))
        Dim rotY = New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), _rotationY))
        Dim matX = Matrix3D.Multiply(rotX.Value, rotY.Value)
        DirectCast(_viewport.Children(0), ModelVisual3D).Transform = New MatrixTransform3D(matX)
    End Sub
End Class
