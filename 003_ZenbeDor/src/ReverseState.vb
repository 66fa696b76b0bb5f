Imports ZenbeDor.ReverseFenneLioControl

''' <summary>
''' Reverse FenneLio file formats. Human-readable JSON, owned wholly by Reverse
''' FenneLio.
'''  Design file: one design plus the loss/graph settings that produced it.
'''  Set file: many designs plus the active slot and the loss/graph settings.
'''  State file: the slots with their files, the active slot and the loss/graph
'''              settings.
''' </summary>

Public Class RSLossSettings
    ''' <summary>
    ''' Defaults for a new design. RSLegacyImport starts from 0, and -1 for PFill, so a legacy field
    ''' that fails to parse leaves those values rather than these.
    ''' </summary>
    Public Ql As Double = 7
    Public Qb As Double = 50
    Public Qmc As Double = 4.5
    Public PFill As Double = 0
    Public AutoLoss As Boolean = True
End Class

Public Class RSGraphSettings
    Public GraphOn As Boolean = True
    Public FreqShowPhase As Boolean = False
    Public ImpedShowPhase As Boolean = False
    Public PowerMode As Integer = 0
    Public DbDivIndex As Integer = 0
    Public OhmsDivIndex As Integer = 0
    Public FreqLowIndex As Integer = 0
    Public FreqHighIndex As Integer = 0
    Public ExcursionScaleIndex As Integer = 0
    Public VasShowCuft As Boolean = False
End Class

Public Class RSDesignFile
    ''' <summary>
    ''' Serialized with every file and starts at 1.
    ''' </summary>
    Public Version As Integer = 1
    ''' <summary>
    ''' No initializer, so Design, Losses and Graph stay Nothing until assigned, and a JSON file
    ''' lacking them deserializes with them Nothing.
    ''' </summary>
    Public Design As DesignSlotData
    Public Losses As RSLossSettings
    Public Graph As RSGraphSettings
End Class

Public Class RSSetFile
    Public Version As Integer = 1
    Public ActiveSlot As Integer = 1
    ''' <summary>
    ''' Also Nothing until assigned, unlike Slots in RSStateFile, which starts as an empty list.
    ''' </summary>
    Public Designs As List(Of DesignSlotData)
    Public Losses As RSLossSettings
    Public Graph As RSGraphSettings
End Class

Public Class RSLegacyImport
    Public Design As DesignSlotData
    Public Ql As Double = 0
    Public Qb As Double = 0
    Public Qmc As Double = 0
    Public PFill As Double = -1
    Public AutoLoss As Boolean = True
    Public LegacyTypeName As String = ""
End Class

#Region "State File"
''' <summary>
''' One slot of the state file and the file that holds its design.
''' </summary>
Public Class RSStateSlot
    Public Slot As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public File As String = ""
End Class

Public Class RSStateFile
    Public Version As Integer = 1
    Public ActiveSlot As Integer = 1
    Public Slots As List(Of RSStateSlot) = New List(Of RSStateSlot)
    Public Losses As RSLossSettings
    Public Graph As RSGraphSettings
End Class
#End Region
