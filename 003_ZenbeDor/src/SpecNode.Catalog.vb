''' <summary>
''' Members have no explicit values, so inserting one anywhere renumbers every member after it.
''' </summary>
Public Enum SpecAvail
    Always
    PendingEngine

    Warm
    Cold

    GraphLive
    GraphFramed
    GraphSpeaDA
    GraphPending

    PartText
    DrawDesignDriven
    DrawLinked
    DrawAssembly
    NotesText
End Enum

''' <summary>
''' The declaration order sets each group's numeric value.
''' </summary>
Public Enum SpecGroup
    Electrical
    Mechanical
    LossFactors
    Efficiency
    Displacement
    Motor
    VoiceCoil
    Intermediate
    LargeSignal
    Graphs
    PartsDescriptions
    PartsDrawings
    Notes
End Enum

''' <summary>
''' Small is zero, so an unset operating point reads as Small.
''' </summary>
Public Enum SpecOpPoint
    Small
    LargeCold
    LargeWarm
End Enum
