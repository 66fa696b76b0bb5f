Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports System.Windows.Threading

' Kept outside the control (a UserControl), so the file formats and calculations reach it without WPF.

    ''' <summary>
    ''' Every target is held as a string that starts empty, so an unfilled field stays distinct from
    ''' a zero value; only the selection indices, enclosure type, voltage and flags are typed.
    ''' </summary>
    Public Class DesignSlotData
        Public TargetRe As String = ""
        Public ConeSize As String = ""
        Public TargetSd As String = ""
        Public TargetQms As String = ""
        Public TargetTotalVol As String = ""
        Public TargetQrip As String = ""
        Public VentedBoxTypeIndex As Integer = 0
        Public VentedAlignmentIndex As Integer = 0
        Public TargetMmd As String = ""
        Public TargetXmax As String = ""
        Public TargetF3Low As String = ""
        Public TargetF3High As String = ""
        Public PRSd As String = ""
        Public VentDia As String = ""
        Public VentDia2 As String = ""
        ''' <summary>
        ''' A new slot starts as a sealed enclosure, with both vented index fields at zero.
        ''' </summary>
        Public EncType As EnclosureType = EnclosureType.Sealed
        Public InputVoltage As Double = 2.83
        ''' <summary>
        ''' Both flags start false, so a fresh slot counts as empty and unsaved until other code
        ''' sets them.
        ''' </summary>
        Public HasInformation As Boolean = False
        Public IsSaved As Boolean = False
        Public FileName As String = ""
        Public DesignName As String = ""
    End Class
