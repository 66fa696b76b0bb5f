Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class SpiderDesignControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Declares the spider design panel's menu items, inputs, sliders, canvases, animation buttons
    ''' and result readouts as fields, and nests a plain data holder class. Every control field is
    ''' Friend WithEvents, so event handlers in this partial class can bind to them with Handles
    ''' clauses. Each field stays Nothing until it is assigned, and no Handles-bound handler runs
    ''' before then. Assigning a new control to a field moves those handlers from the old object to
    ''' the new one.
    ''' </summary>
    Friend WithEvents mnuNew As MenuItem
    Friend WithEvents mnuOpen As MenuItem
    Friend WithEvents mnuSave As MenuItem
    Friend WithEvents mnuSaveAs As MenuItem
    Friend WithEvents mnuExport As MenuItem
    Friend WithEvents mnuLeadWires As MenuItem
    Friend WithEvents mnuDrawing As MenuItem
    Friend WithEvents mnuHelp As MenuItem
    Friend WithEvents mnuAbout As MenuItem
    Friend WithEvents tbID As TextBox
    Friend WithEvents tbOD As TextBox
    Friend WithEvents tbLipWidth As TextBox
    Friend WithEvents cbProfile As ComboBox
    Friend WithEvents cbMaterial As ComboBox
    Friend WithEvents tbT As TextBox
    Friend WithEvents tbN As TextBox
    Friend WithEvents lblPctLabel As TextBlock
    Friend WithEvents tbSafetyPct As TextBox
    Friend WithEvents lblPctUnit As TextBlock
    Friend WithEvents chkHoldPct As CheckBox
    Friend WithEvents slSafetyPct As Slider
    ''' <summary>
    ''' The row is declared as a Grid, separately from its TextBox, so code can reach the whole row
    ''' container rather than only the input inside it.
    ''' </summary>
    Friend WithEvents rowConnectorAngle As Grid
    Friend WithEvents tbConnectorAngle As TextBox
    Friend WithEvents rowStraightLength As Grid
    Friend WithEvents tbStraightLength As TextBox
    Friend WithEvents slTaperPct As Slider
    Friend WithEvents tbTaperPct As TextBox
    Friend WithEvents tbHInner As TextBlock
    Friend WithEvents chkVariablePitch As CheckBox
    Friend WithEvents rowPitchTaper As Grid
    Friend WithEvents tbPitchTaperPct As TextBox
    Friend WithEvents slPitchTaper As Slider
    Friend WithEvents tbHppWarn As TextBlock
    Friend WithEvents tbArcHppTip As TextBlock
    Friend WithEvents cbFirstRoll As ComboBox
    Friend WithEvents cbLipNeckPos As ComboBox
    Friend WithEvents rowCupHeight As Grid
    Friend WithEvents tbCupHeight As TextBox
    Friend WithEvents rowCupAngle As Grid
    Friend WithEvents tbCupAngle As TextBox
    Friend WithEvents cbNeckType As ComboBox
    Friend WithEvents tbNeckAngle As TextBox
    Friend WithEvents rowTroughWidth As Grid
    Friend WithEvents tbTroughWidth As TextBox
    Friend WithEvents tbFilletR As TextBlock
    Friend WithEvents tbFtest As TextBox
    Friend WithEvents tbE As TextBox
    Friend WithEvents tbEta As TextBox
    Friend WithEvents tbNu As TextBox
    Friend WithEvents tbStaticPanelLabel As TextBlock
    Friend WithEvents chkActualScale As CheckBox
    ''' <summary>
    ''' There are two separate Canvas fields, a static one and a dynamic one, so each cross-section
    ''' view can be drawn and cleared on its own.
    ''' </summary>
    Friend WithEvents StaticCSCanvas As Canvas
    Friend WithEvents DynamicCSCanvas As Canvas
    Friend WithEvents btnShowFx As Button
    Friend WithEvents btnShowKms As Button
    Friend WithEvents btnShow3D As Button
    Friend WithEvents chkFEA As CheckBox
    Friend WithEvents chkFEAShowBoth As CheckBox
    Friend WithEvents tbFEAStatus As TextBlock
    Friend WithEvents tbDisplValue As TextBlock
    Friend WithEvents tbFvalue As TextBlock
    Friend WithEvents slDisplacement As Slider
    Friend WithEvents btnRewind As Button
    Friend WithEvents btnPlay As Button
    Friend WithEvents btnPause As Button
    Friend WithEvents slSpeed As Slider
    Friend WithEvents tbMass50 As TextBlock
    Friend WithEvents tbMass100 As TextBlock
    Friend WithEvents tbMass150 As TextBlock
    Friend WithEvents tbMass200 As TextBlock
    Friend WithEvents tbMass500 As TextBlock
    Friend WithEvents tbResKms As TextBlock
    Friend WithEvents tbResCms As TextBlock
    Friend WithEvents tbResXmaxUp As TextBlock
    Friend WithEvents tbResXmaxDn As TextBlock
    Friend WithEvents tbResPitch As TextBlock
    Friend WithEvents tbResAspect As TextBlock
    Friend WithEvents tbResXnl As TextBlock
    Friend WithEvents tbHppMax As TextBlock
    ''' <summary>
    ''' StatusBadge is a Border and tbResStatus is its text, so a status can change the badge's look
    ''' and its wording separately.
    ''' </summary>
    Friend WithEvents StatusBadge As Border
    Friend WithEvents tbResStatus As TextBlock
    ''' <summary>
    ''' Popup lives in System.Windows.Controls.Primitives, which is why that namespace is imported.
    ''' </summary>
    Friend WithEvents valPopup As Popup
    Friend WithEvents tbValidation As TextBlock

    ''' <summary>
    ''' SpiderFeedData is a nested Public class with public fields and no checks, so any value,
    ''' including negative or NaN, is stored as given.
    ''' </summary>
    Public Class SpiderFeedData
        ''' <summary>
        ''' A new instance starts with Covered set to False and all Double fields at 0, so unset
        ''' values read as zero.
        ''' </summary>
        Public Covered As Boolean = False
        Public Xmax20 As Double
        Public KmsAvg As Double
        Public DeflectionMm As Double
        Public MassG As Double
    End Class

End Class
