Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports ZenbeDor.Physics
Imports FenneLio.Data
Imports FenneLio.Data.Models

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ''' <summary>
    ''' A String field with no initializer starts as Nothing, not "". The VB = operator still treats
    ''' Nothing as equal to "", but .Length or instance methods on it would throw.
    ''' </summary>
    Private _kmsStoreInfo As String
    ' Current file path — "" = untitled
    Private _currentFile As String
    ' Section-toggle state for the static canvas
    Private _sectionFull As Boolean
    ''' <summary>
    ''' Holds Nothing until assigned. Readers must handle that case before using its members.
    ''' </summary>
    Private _pendingParams As EdgeParams
    ''' <summary>
    ''' Keys in a Dictionary are unique. Add with an existing key throws, while assigning through
    ''' the indexer overwrites the old value.
    ''' </summary>
    Private _pendingAssembly As Dictionary(Of String, String)
    Private _suppressNextAWSeed As Boolean
    '''<summary>Canvas drawing window</summary>
    Private _drawWindow As Window
    ''' <summary>
    ''' An Integer that starts at 0 until assigned.
    ''' </summary>
    Private _animDir As Integer
    ' ── 3D window state ─────────────────────────────────────────────────────────
    Private _3dWindow As Window
    ''' <summary>
    ''' Mesh, model and material fields for the 3D view all start as Nothing. Each must be created
    ''' before it is added to a Model3DGroup or drawn.
    ''' </summary>
    Private _3dConeMesh        As MeshGeometry3D
    Private _3dCapMesh         As MeshGeometry3D
    Private _3dSurrMesh        As MeshGeometry3D
    Private _3dConeModel       As GeometryModel3D
    Private _3dCapModel        As GeometryModel3D
    Private _3dSurrModel       As GeometryModel3D
    ''' <summary>
    ''' A Model3DGroup renders all of its Children together, so several GeometryModel3D parts can
    ''' share one transform.
    ''' </summary>
    Private _3dGroup           As Model3DGroup
    Private _3dConeMat         As MaterialGroup
    Private _3dCapMat          As MaterialGroup
    Private _3dSurrMat         As MaterialGroup
    Private _3dStressMat       As MaterialGroup
    Private _3dSurrS           As List(Of Double)
    ''' <summary>
    ''' The default value of a WPF Quaternion structure is the identity rotation (0,0,0,1), so the
    ''' view starts unrotated.
    ''' </summary>
    Private _3dRotQuat         As Quaternion
    ''' <summary>
    ''' A Double that starts at 0.0 until assigned.
    ''' </summary>
    Private _3dZoom            As Double
    ''' <summary>
    ''' A Point that starts at (0,0).
    ''' </summary>
    Private _3dMousePos        As Point
    Private _3dDragging        As Boolean
    Private Const _3dNrCone    As Integer = 50
    Private Const ArcSegments  As Integer = 32
    Private Const MidLevel     As Integer = 96
    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private _3dStressMode      As Boolean
    ''' <summary>
    ''' An Integer that starts at 0.
    ''' </summary>
    Private CutMode            As Integer
    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private _3dOnlySurr        As Boolean
    ' ── Events ─────────────────────────────────────────────────────────────────
    Public Event StatusChanged As StatusChangedEventHandler
    Public Event DesignComputed As DesignComputedEventHandler
    Public Event LinkDesignChanged As LinkDesignChangedEventHandler
    Public Event LinkSpiderChanged As LinkSpiderChangedEventHandler

    ' Rubber materials for the Surround card combobox
    Private _surroundMaterials As List(Of SurroundMaterial)
    ''' <summary>
    ''' Starts as Nothing, like the other String fields here.
    ''' </summary>
    Private _materialsNote As String
    ' Cone / dust construction materials
    Private _coneMaterials As List(Of ConeMaterial)
    ''' <summary>
    ''' Uses the same ConeMaterial element type as the cone list, so one material shape serves both
    ''' cone and dust choices.
    ''' </summary>
    Private _dustMaterials As List(Of ConeMaterial)
    Private _coneSizeNames As List(Of String)
    ''' <summary>
    ''' The Double? result lets a lookup return Nothing to mean no value, which stays distinct from
    ''' a real 0. Invoking the delegate while the field itself is Nothing throws.
    ''' </summary>
    Private _sdLookup As Func(Of String, Double?)
    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private _suppressSizeChain As Boolean
    ''' <summary>
    ''' Starts as False.
    ''' </summary>
    Private _coneSizeDriven As Boolean
    ''' <summary>
    ''' A Double that starts at 0.0.
    ''' </summary>
    Private _lastSurrMassG As Double
    ''' <summary>
    ''' A WPF Window that has been closed cannot be shown again, so reopening needs a new Window
    ''' instance.
    ''' </summary>
    Private _fxWindow As Window
    Private _kmsWindow As Window

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to whatever control is assigned here. Assigning a
    ''' different control moves those handlers to it.
    ''' </summary>
    Friend WithEvents mnuNew As System.Windows.Controls.MenuItem

    Friend WithEvents mnuOpen As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSave As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSaveAs As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDrawing As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHelp As System.Windows.Controls.MenuItem

    Friend WithEvents mnuAbout As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' RadioButtons that share a parent or a GroupName are mutually exclusive, so checking one
    ''' clears the other.
    ''' </summary>
    Friend WithEvents modeSurround As System.Windows.Controls.RadioButton

    Friend WithEvents modeAssembly As System.Windows.Controls.RadioButton

    Friend WithEvents chkLinkSpider As System.Windows.Controls.CheckBox

    Friend WithEvents chkLinkDesign As System.Windows.Controls.CheckBox

    Friend WithEvents pnlSurroundInputs As System.Windows.Controls.StackPanel

    Friend WithEvents cbConeSize As System.Windows.Controls.ComboBox

    Friend WithEvents tbActiveWIn As System.Windows.Controls.TextBox

    Friend WithEvents tbInnerLip As System.Windows.Controls.TextBox

    Friend WithEvents tbOuterLip As System.Windows.Controls.TextBox

    ''' <summary>
    ''' A TextBlock is display-only, so this value can be shown but not typed in, unlike the TextBox
    ''' inputs around it.
    ''' </summary>
    Friend WithEvents tbAspect As System.Windows.Controls.TextBlock

    Friend WithEvents rowFirstRoll As System.Windows.Controls.Grid

    Friend WithEvents cbFirstRoll As System.Windows.Controls.ComboBox

    Friend WithEvents rowPleats As System.Windows.Controls.Grid

    Friend WithEvents rowPleatProfile As System.Windows.Controls.Grid

    Friend WithEvents cbPleatProfile As System.Windows.Controls.ComboBox

    Friend WithEvents rowNRolls As System.Windows.Controls.Grid

    Friend WithEvents rowNRollProfile As System.Windows.Controls.Grid

    Friend WithEvents cbNRollProfile As System.Windows.Controls.ComboBox

    Friend WithEvents rowCF As System.Windows.Controls.Grid

    Friend WithEvents tbCenterFlat As System.Windows.Controls.TextBox

    Friend WithEvents borderHpp As System.Windows.Controls.Border

    Friend WithEvents tbHppMaxRaw As System.Windows.Controls.TextBlock

    Friend WithEvents tbHpp As System.Windows.Controls.TextBlock

    Friend WithEvents borderTriRadius As System.Windows.Controls.Border

    Friend WithEvents tbR2Max As System.Windows.Controls.TextBlock

    Friend WithEvents tbTriAS As System.Windows.Controls.TextBlock

    Friend WithEvents tbTriFamily As System.Windows.Controls.TextBlock

    Friend WithEvents tbR1 As System.Windows.Controls.TextBlock

    Friend WithEvents tbR3 As System.Windows.Controls.TextBlock

    Friend WithEvents tbTriValidity As System.Windows.Controls.TextBlock

    Friend WithEvents tbT As System.Windows.Controls.TextBox

    Friend WithEvents tbCbrkPos As System.Windows.Controls.TextBox

    Friend WithEvents tbCbrkNeg As System.Windows.Controls.TextBox

    Friend WithEvents tbK2Scale As System.Windows.Controls.TextBox

    Friend WithEvents tbValidation As System.Windows.Controls.TextBlock

    Friend WithEvents pnlConeInputs As System.Windows.Controls.StackPanel

    Friend WithEvents cbConeProfile As System.Windows.Controls.ComboBox

    Friend WithEvents tbConeOD As System.Windows.Controls.TextBox

    Friend WithEvents tbConeVCID As System.Windows.Controls.TextBox

    Friend WithEvents tbConeDepth As System.Windows.Controls.TextBox

    Friend WithEvents tbNeckH As System.Windows.Controls.TextBox

    ''' <summary>
    ''' Slider Value is a Double even when the Slider is shown in steps. Rounding is needed wherever
    ''' an exact step is expected.
    ''' </summary>
    Friend WithEvents slConeCurv As System.Windows.Controls.Slider

    Friend WithEvents tbConeCurvVal As System.Windows.Controls.TextBlock

    Friend WithEvents tbConeT As System.Windows.Controls.TextBox

    Friend WithEvents tbConeTransition As System.Windows.Controls.TextBox

    Friend WithEvents tbVCMass As System.Windows.Controls.TextBox

    Friend WithEvents cbConeMaterial As System.Windows.Controls.ComboBox

    Friend WithEvents tbConeRho As System.Windows.Controls.TextBox

    Friend WithEvents tbConeSd As System.Windows.Controls.TextBlock

    Friend WithEvents cbDustProfile As System.Windows.Controls.ComboBox

    Friend WithEvents slDustDia As System.Windows.Controls.Slider

    Friend WithEvents tbDustDia As System.Windows.Controls.TextBox

    Friend WithEvents tbDustHeight As System.Windows.Controls.TextBox

    Friend WithEvents tbDustT As System.Windows.Controls.TextBox

    Friend WithEvents rowDustLip As System.Windows.Controls.Grid

    Friend WithEvents tbDustLip As System.Windows.Controls.TextBox

    Friend WithEvents cbDustMaterial As System.Windows.Controls.ComboBox

    Friend WithEvents tbDustRho As System.Windows.Controls.TextBox

    Friend WithEvents chkSandwich As System.Windows.Controls.CheckBox

    Friend WithEvents rowSandwich As System.Windows.Controls.Grid

    Friend WithEvents tbDustBackT As System.Windows.Controls.TextBox

    Friend WithEvents tbDustBackRho As System.Windows.Controls.TextBox

    Friend WithEvents canvasGrid As System.Windows.Controls.Grid

    ''' <summary>
    ''' A RowDefinition sizes its row through Height, a GridLength that can be a pixel value, Auto
    ''' or a star proportion.
    ''' </summary>
    Friend WithEvents rowStaticHdr As System.Windows.Controls.RowDefinition

    Friend WithEvents rowStaticCanvas As System.Windows.Controls.RowDefinition

    Friend WithEvents rowDynHdr As System.Windows.Controls.RowDefinition

    Friend WithEvents rowDynCanvas As System.Windows.Controls.RowDefinition

    Friend WithEvents hdrStatic As System.Windows.Controls.Border

    Friend WithEvents tbStaticTitle As System.Windows.Controls.TextBlock

    Friend WithEvents sectionToggle As System.Windows.Controls.Border

    ''' <summary>
    ''' Forms a mutually exclusive pair with secFull.
    ''' </summary>
    Friend WithEvents secHalf As System.Windows.Controls.RadioButton

    Friend WithEvents secFull As System.Windows.Controls.RadioButton

    ''' <summary>
    ''' A Canvas does no layout of its own. Children are placed by the Canvas.Left and Canvas.Top
    ''' attached properties, with the origin at the top left and y increasing downward.
    ''' </summary>
    Friend WithEvents StaticDrawCanvas As System.Windows.Controls.Canvas

    Friend WithEvents hdrDynamic As System.Windows.Controls.Border

    Friend WithEvents tbCanvasTitle As System.Windows.Controls.TextBlock

    Friend WithEvents pnlDispLegend As System.Windows.Controls.StackPanel

    ''' <summary>
    ''' Follows the same Canvas coordinate rules as StaticDrawCanvas, so drawing code must flip
    ''' upward distances to negative y.
    ''' </summary>
    Friend WithEvents MainDrawCanvas As System.Windows.Controls.Canvas

    Friend WithEvents btnShowFx As System.Windows.Controls.Button

    Friend WithEvents btnShowKms As System.Windows.Controls.Button

    Friend WithEvents btnShow3D As System.Windows.Controls.Button

    Friend WithEvents tbDisplValue As System.Windows.Controls.TextBlock

    Friend WithEvents tbFvalue As System.Windows.Controls.TextBlock

    Friend WithEvents btnRewind As System.Windows.Controls.Button

    Friend WithEvents btnPlay As System.Windows.Controls.Button

    Friend WithEvents btnPause As System.Windows.Controls.Button

    ''' <summary>
    ''' A Slider whose Value is coerced into its Minimum to Maximum range like the others here.
    ''' </summary>
    Friend WithEvents slSpeed As System.Windows.Controls.Slider

    Friend WithEvents pnlMassRight As System.Windows.Controls.StackPanel

    Friend WithEvents tbMedge As System.Windows.Controls.TextBlock

    Friend WithEvents tbMedgeHalf As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' barSurround and barAssembly are separate Grids, so each can be shown or collapsed through
    ''' Visibility on its own.
    ''' </summary>
    Friend WithEvents barSurround As System.Windows.Controls.Grid

    Friend WithEvents tbBarKms As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarCms As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarXmax10 As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarXmax20 As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarXbrkPos As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarXbrkNeg As System.Windows.Controls.TextBlock

    Friend WithEvents tbBarMedge As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' A Border holds a single Child, so the badge wraps one element, such as a TextBlock.
    ''' </summary>
    Friend WithEvents StatusBadge As System.Windows.Controls.Border

    Friend WithEvents tbBarStatus As System.Windows.Controls.TextBlock

    Friend WithEvents barAssembly As System.Windows.Controls.Grid

    Friend WithEvents tbAsmSurrM As System.Windows.Controls.TextBlock

    Friend WithEvents tbAsmConeM As System.Windows.Controls.TextBlock

    Friend WithEvents tbAsmDustM As System.Windows.Controls.TextBlock

    Friend WithEvents tbAsmMmd As System.Windows.Controls.TextBlock

    Friend WithEvents tbAsmFo As System.Windows.Controls.TextBlock

    Friend WithEvents tbAsmXmax As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Like the other result fields, a TextBlock that shows a value but cannot be edited.
    ''' </summary>
    Friend WithEvents tbAsmXmax20 As System.Windows.Controls.TextBlock
End Class
