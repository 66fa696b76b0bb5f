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
    Private Const _3dNrSurr    As Integer = 96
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

End Class
