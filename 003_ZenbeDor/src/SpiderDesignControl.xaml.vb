Imports System.Text.Json
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports ZenbeDor.Physics
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Media3D

Partial Public Class SpiderDesignControl
    Inherits UserControl

#Region "Events"
    Public Event StatusChanged As StatusChangedEventHandler
    Public Event DesignComputed As DesignComputedEventHandler
#End Region

#Region "Fields"
    ''' <summary>
    ''' LeadWireNames, LeadWireRes and LeadWireMass are parallel arrays, so one index selects a
    ''' name, a resistance and a mass together. All three have nine entries, and the last is the
    ''' "Custom" row with zero resistance and mass.
    ''' </summary>
    Private Shared ReadOnly LeadWireNames As String() = {
        "0.8mm Copper bare", "1.0mm Copper bare", "1.2mm Copper bare",
        "1.5mm Copper bare", "0.8mm Tinsel", "1.0mm Tinsel",
        "1.5mm Tinsel", "2.0mm Jacketed Cu", "Custom"
    }
    Private Shared ReadOnly LeadWireRes As Double() = {
        0.085, 0.054, 0.038, 0.024, 0.12, 0.075, 0.038, 0.021, 0.0
    }
    Private Shared ReadOnly LeadWireMass As Double() = {
        4.2, 6.5, 9.4, 14.7, 2.8, 4.1, 7.6, 22.0, 0.0
    }
    ''' <summary>
    ''' Index of the "Custom" entry. It must stay equal to the last position of the three lead-wire
    ''' arrays if entries are added or removed.
    ''' </summary>
    Private Const LeadWireCustomIndex As Integer = 8

    ''' <summary>
    ''' Animation and display state. _suppress is set to True while InitializeMaterialComboBox fills
    ''' the material list and the E, Eta and Nu boxes from code, and set back to False once they are
    ''' filled.
    ''' </summary>
    Private _animTimer As DispatcherTimer,
            _animDir As Integer = 1,
            _animX As Double = 0,
            _suppress As Boolean = False,
            _sharedScaleZ As Double = 4.0,
            _actualScale As Boolean = True
    ''' <summary>
    ''' The working parameter set. GetParameters returns this field, SaveParameters writes it, and
    ''' SetParameters, LoadParameters and LoadExample all replace it through ApplyParams.
    ''' </summary>
    Private _params As New Physics.SpiderParams()
    Private _result As New Physics.SpiderResult()
    ''' <summary>
    ''' These four popup windows are closed and cleared by ClosePopupWindows and hidden or re-shown
    ''' by SetPopupsVisible. Any new popup window needs adding to both methods.
    ''' </summary>
    Private _fxWindow As Window = Nothing
    Private _kmsWindow As Window = Nothing
    Private _previewWindow As Window = Nothing
    Private _drawWindow As Window = Nothing
    Private _surfaceMesh As MeshGeometry3D = Nothing
    Private _rotationQuaternion As Quaternion = Quaternion.Identity
    Private _zoomFactor As Double = 1.0
    Private _3dMousePos As Point
    Private _3dDragging As Boolean = False
    Private Const RadialRingCount As Integer = 48, AngularSegmentCount As Integer = 80
    Private _3dStressMode As Boolean = False
    Private _cutModeIndex As Integer = 0
    Private _3dClothMat As MaterialGroup = Nothing,
            _3dStressMat As MaterialGroup = Nothing,
            _surfaceModel As GeometryModel3D = Nothing
    Private _currentFilePath As String = Nothing
    ''' <summary>
    ''' Reset to False in OnLoaded after the first CalculateAll, so the startup calculation does not
    ''' count as a change.
    ''' </summary>
    Private _dirty As Boolean = False
    Private _feaEnabled As Boolean = False
    Private _feaResult As FEAResult = Nothing
    Private _feaKmsCurve As FEAKmsCurve = Nothing
    Private _feaAnimCache As FEAAnimCache = Nothing
    Private _feaBusy As Boolean = False
    Private _feaDebounceTimer As DispatcherTimer = Nothing
    Private _materials As IList(Of FenneLio.Data.Models.SpiderMaterial) = Nothing
    Private _defaultMaterialName As String = Nothing
#End Region

#Region "Controls"
#End Region

#Region "Construction / Lifecycle"
    ''' <summary>
    ''' Passes Nothing for both arguments, so InitializeMaterialComboBox returns early and the
    ''' material combo box stays as InitializeComponent built it.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Create the design control, optionally with a list of materials
    ''' and a default material name.
    ''' </summary>
    Public Sub New(materials As IList(Of FenneLio.Data.Models.SpiderMaterial), defaultMaterialName As String)
        ' Both fields are stored before InitializeMaterialComboBox runs, because that method reads
        ' them to fill the list and pick the default.
        _materials = materials
        _defaultMaterialName = defaultMaterialName
        InitializeComponent()
        ' This must follow InitializeComponent, since it needs cbMaterial and the E, Eta and Nu
        ' text boxes to exist.
        InitializeMaterialComboBox()
        ' A 33 ms interval gives about 30 animation ticks per second once the timer is started. A
        ' new DispatcherTimer does not run until Start is called.
        _animTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(33)}
        AddHandler _animTimer.Tick, AddressOf OnAnimTick
        ' This is a second timer, also created stopped, whose ticks go to OnFEADebounce every 500
        ' ms while it runs.
        _feaDebounceTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(500)}
        AddHandler _feaDebounceTimer.Tick, AddressOf OnFEADebounce
        ' CalculateAll and the row and slider setup are deferred to Loaded, so they run only after
        ' the control is in the visual tree.
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    ''' <summary>Populate the material combo box from the loaded list and select the default material.</summary>
    Private Sub InitializeMaterialComboBox()
        ' With no combo box or an empty or missing list, nothing changes: the list, the selection
        ' and the E, Eta and Nu boxes keep their current contents.
        If cbMaterial Is Nothing OrElse _materials Is Nothing OrElse _materials.Count = 0 Then Return

        _suppress = True
        cbMaterial.Items.Clear()
        ' Items are the material objects themselves. DisplayMemberPath shows each one's Name
        ' property, while SelectedItem returns the whole material.
        cbMaterial.DisplayMemberPath = "Name"
        For Each m In _materials
            cbMaterial.Items.Add(m)
        Next

        ' Choose default material, else fall back to the first item
        Dim def As FenneLio.Data.Models.SpiderMaterial = Nothing
        ' The first material whose Name equals _defaultMaterialName wins. Later entries with the
        ' same name are never chosen.
        For Each m In _materials
            If m.Name = _defaultMaterialName Then
                def = m
                Exit For
            End If
        Next
        ' The guard above ensures the list has at least one item, so this fallback always finds a
        ' material.
        If def Is Nothing Then def = _materials(0)
        cbMaterial.SelectedItem = def

        ' Also dial in E/Eta/Nu textboxes to match selection
        If tbE IsNot Nothing Then tbE.Text = def.E.ToString("F0")
        ' E is written with no decimals and Eta with three. Nu comes next with two decimals, so an
        ' Eta of 0.05 shows as "0.050" and a Nu of 0.3 as "0.30". Formatting follows the current
        ' culture's decimal separator.
        If tbEta IsNot Nothing Then tbEta.Text = def.Eta.ToString("F3")
        If tbNu IsNot Nothing Then tbNu.Text = def.Nu.ToString("F2")
        ' Cleared only after the selection and all three text boxes are set, so the whole fill
        ' counts as one programmatic update.
        _suppress = False
    End Sub

    ''' <summary>
    ''' Rows and the height slider are set up before CalculateAll, so the first calculation runs on
    ''' the final layout.
    ''' </summary>
    Private Sub OnLoaded(s As Object, e As RoutedEventArgs)
        UpdateConditionalRows()
        ConfigureHeightSlider()
        CalculateAll()
        _dirty = False   ' clean baseline after initial render
        ' Checked and Unchecked share one handler, so FEAOverlay_Changed runs on every toggle of
        ' the overlay box.
        If chkFEAShowBoth IsNot Nothing Then
            AddHandler chkFEAShowBoth.Checked, AddressOf FEAOverlay_Changed
            AddHandler chkFEAShowBoth.Unchecked, AddressOf FEAOverlay_Changed
        End If
    End Sub
#End Region

#Region "Public API"
    ''' <summary>
    ''' Result and GetResult both return the same _result field. Neither one recalculates.
    ''' </summary>
    Public ReadOnly Property Result As Physics.SpiderResult
        Get
            Return _result
        End Get
    End Property

    ''' <summary>
    ''' When _result is not Valid, no file is written and no status is reported. The final argument
    ''' is 1.3 times Xmax, for example 6.5 for an Xmax of 5.
    ''' </summary>
    Public Sub ExportResultsCSV(path As String)
        If _result.Valid Then
            Physics.SpiderGeometry.ExportCSV(path, _result, _params, _result.Xmax * 1.3)
        End If
    End Sub

    ''' <summary>
    ''' Each window is closed inside its own Try, so an exception from one window still lets the
    ''' rest close. Every field is set to Nothing whether or not its window was loaded or Close
    ''' failed.
    ''' </summary>
    Public Sub ClosePopupWindows()
        Try
            If _fxWindow IsNot Nothing AndAlso _fxWindow.IsLoaded Then _fxWindow.Close()
        Catch
        End Try
        _fxWindow = Nothing
        Try
            If _kmsWindow IsNot Nothing AndAlso _kmsWindow.IsLoaded Then _kmsWindow.Close()
        Catch
        End Try
        _kmsWindow = Nothing
        Try
            If _previewWindow IsNot Nothing AndAlso _previewWindow.IsLoaded Then _previewWindow.Close()
        Catch
        End Try
        _previewWindow = Nothing
        Try
            If _drawWindow IsNot Nothing AndAlso _drawWindow.IsLoaded Then _drawWindow.Close()
        Catch
        End Try
        _drawWindow = Nothing
    End Sub

    Public Sub SetPopupsVisible(visible As Boolean)
        ' Hide (or re-show) all popup windows that are currently open.
        ' Uses Hide/Show rather than Close so the window state is preserved.
        For Each w In {_fxWindow, _kmsWindow, _previewWindow, _drawWindow}
            ' Windows that were never opened are skipped. An exception from Show or Hide is
            ' swallowed, so the loop still reaches the remaining windows.
            If w IsNot Nothing Then
                Try
                    If Not w.IsLoaded Then Continue For   ' skip windows WPF has already closed
                    If visible Then w.Show() Else w.Hide()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    Public Function GetParameters() As Physics.SpiderParams
        Return _params
    End Function

    ''' <summary>Returns the last calculation result without re-running.</summary>
    Public Function GetResult() As Physics.SpiderResult
        Return _result
    End Function

    ''' <summary>
    ''' A Nothing argument leaves the current parameters and results untouched. LoadParameters and
    ''' LoadExample pass their values to ApplyParams without this check.
    ''' </summary>
    Public Sub SetParameters(p As Physics.SpiderParams)
        If p Is Nothing Then Return
        ApplyParams(p)
    End Sub

    ''' <summary>
    ''' Writes the current _params field as it stands. This method does not touch _currentFilePath
    ''' or _dirty.
    ''' </summary>
    Public Sub SaveParameters(path As String)
        Physics.SpiderGeometry.SaveParams(path, _params)
    End Sub
    Public Sub LoadParameters(path As String)
        ApplyParams(Physics.SpiderGeometry.LoadParams(path))
    End Sub
    ''' <summary>
    ''' Parameters come from Physics.SpiderExamples for the given example and go through the same
    ''' ApplyParams path as loaded files.
    ''' </summary>
    Public Sub LoadExample(ex As Physics.SpiderExample)
        ApplyParams(Physics.SpiderExamples.Get(ex))
    End Sub
#End Region

End Class
