''' <summary>
''' Array properties start as empty arrays, not Nothing, so an unfilled result can be
''' length-checked; Valid and ErrorMessage carry the outcome.
''' </summary>
Public Class FEAResult
    Public Property Valid As Boolean = False
    Public Property ErrorMessage As String = ""
    Public Property DeformedR As Double() = Array.Empty(Of Double)()
    Public Property DeformedZ As Double() = Array.Empty(Of Double)()
    Public Property ReferenceR As Double() = Array.Empty(Of Double)()
    Public Property ReferenceZ As Double() = Array.Empty(Of Double)()
    Public Property ReactionForce As Double          ' [N]
    Public Property Kms_FEA As Double
    Public Property ElementStress As Double() = Array.Empty(Of Double)()  ' Von Mises [N/mm2]
    Public Property MaxStress As Double                ' picco globale
    Public Property Displacement As Double                ' spostamento globale max [mm]
End Class

Public Class FEAKmsCurve
    Public Property Valid As Boolean = False
    Public Property ErrorMessage As String = ""
    Public Property X As Double() = Array.Empty(Of Double)()   ' x [mm]
    Public Property Kms As Double() = Array.Empty(Of Double)()   ' Kms estensionale
    Public Property Count As Integer
    ''' <summary>
    ''' Defaults to Nothing, so callers must test it before calling NearestFrame.
    ''' </summary>
    Public Property AnimCache As FEAAnimCache = Nothing   ' frame per animazione
End Class

''' <summary>Cache dei frame FEA per animazione.</summary>
Public Class FEAAnimCache
    Public Property Valid As Boolean = False
    Public Property X As Double() = Array.Empty(Of Double)()
    Public Property Frames As FEAResult() = Array.Empty(Of FEAResult)()
    Public Property Count As Integer

    ''' <summary>Restituisce il .Frames(i) il cui X(i) e piu vicino a targetX (Minimizzazione).</summary>
    Public Function NearestFrame(ByVal targetX As Double) As FEAResult
        ' Returns Nothing before touching any array when the cache is invalid or Count is zero.
        If Not Valid OrElse Count = 0 Then Return Nothing
        Dim best As Integer = 0
        ' Starting at Double.MaxValue lets the first finite distance win.
        Dim bestDist As Double = Double.MaxValue
        ' Linear scan up to Count - 1, so X and Frames must each hold at least Count entries or
        ' indexing throws.
        For i As Integer = 0 To Count - 1
            Dim d As Double = Math.Abs(Me.X(i) - targetX)
            ' Strict less-than keeps the earlier index on ties: with X = {0, 2} and targetX 1,
            ' both distances are 1 and Frames(0) is returned.
            If d < bestDist Then
                bestDist = d
                best = i
            End If
        Next
        Return Frames(best)
    End Function
End Class
