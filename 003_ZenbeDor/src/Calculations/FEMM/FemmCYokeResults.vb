Namespace Calculations.FEMM
Public Class FemmCYokeResults
    Public Property Success As Boolean
    ''' <summary>
    ''' Defaults to an empty string, so readers get text rather than Nothing when no error was
    ''' recorded.
    ''' </summary>
    Public Property ErrorMessage As String = String.Empty
    Public Property SimulationTemperature As Double
    Public Property GapFluxDensity As Double
    Public Property IntGapB As Double
    Public Property PeakGapB As Double
    ''' <summary>
    ''' Both profile lists start empty, so callers can add points without creating the list first.
    ''' </summary>
    Public Property GapBProfile As New System.Collections.Generic.List(Of FemmProfilePoint)
    Public Property FullBProfile As New System.Collections.Generic.List(Of FemmProfilePoint)
    ''' <summary>
    ''' Each term starts as its own fresh instance, so the grouping functions below return no
    ''' Nothing entries unless a property is set to Nothing later.
    ''' </summary>
    Public Property Pg As New CYokePermeanceTerm
    Public Property P_TopFringe As New CYokePermeanceTerm
    Public Property P_TopOpenAir As New CYokePermeanceTerm
    Public Property P_Extension As New CYokePermeanceTerm
    Public Property P_MagWall As New CYokePermeanceTerm
    Public Property P_ExtAir As New CYokePermeanceTerm
    Public Property P_MagSelf As New CYokePermeanceTerm
    Public Property FloorSat As New CYokePermeanceTerm
    Public Property TopDiskSat As New CYokePermeanceTerm
    Public Property WallSat As New CYokePermeanceTerm
    Public Property WasherSat As New CYokePermeanceTerm
    ''' <summary>
    ''' Builds a new array on every call from the current property values, giving seven terms with
    ''' Pg first.
    ''' </summary>
    Public Function LeakageTerms() As System.Collections.Generic.IEnumerable(Of CYokePermeanceTerm)
        Return New CYokePermeanceTerm() {Pg, P_TopFringe, P_TopOpenAir, P_Extension, P_MagWall, P_ExtAir, P_MagSelf}
    End Function
    Public Function SaturationTerms() As System.Collections.Generic.IEnumerable(Of CYokePermeanceTerm)
        Return New CYokePermeanceTerm() {FloorSat, TopDiskSat, WallSat, WasherSat}
    End Function
    Public Function AllTerms() As System.Collections.Generic.IEnumerable(Of CYokePermeanceTerm)
        ' Concat yields the seven leakage terms and then the four saturation terms, eleven in all,
        ' from arrays built when this is called.
        Return LeakageTerms().Concat(SaturationTerms())
    End Function
End Class
End Namespace
