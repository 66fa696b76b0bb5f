Namespace Calculations.FEMM
''' <summary>
''' Collects one run's outcome as plain mutable properties with no logic of its own, so whatever
''' runs the simulation fills them through the public setters. A new instance reads as unsuccessful,
''' with an empty error message, zero in every numeric result and a temperature of 20. Its two
''' profile lists start empty rather than Nothing, so callers can enumerate them even after a failed
''' run. Nothing here checks that the Xmax widths, peaks or saturations agree with the stored
''' profiles, and nothing checks their ranges. GapBProfile and TotalBProfile hold position and B
''' pairs along the same gap-center axis, the first for the gap and the second across all blocks.
''' </summary>
Public Class FemmResults
    ''' <summary>
    ''' erfolgreich ohne Fehler abgeschlossen?
    ''' </summary>
    Public Property Success As Boolean = False

    ''' <summary>
    ''' Fehlermeldung, wenn ein Fehler während der Durchführung ausgelöst wurde
    ''' </summary>
    Public Property ErrorMessage As String = ""

    ''' <summary>
    ''' Integraler Wert des B-Feldes im Luftspalt
    ''' </summary>
    Public Property IntGapB As Double = 0

    ''' <summary>
    ''' Spitzenwert des B-Feldes im Luftspalt
    ''' </summary>
    Public Property PeakGapB As Double = 0

    ''' <summary>
    ''' Integraler Wert des B-Feldes in Kupferfläche
    ''' </summary>
    Public Property IntCoilB As Double = 0

    ''' <summary>
    ''' integraler B-Wert über Spulenlänge entlang der Poloberfläche
    ''' </summary>
    Public Property BLDirect As Double = 0

    ''' <summary>
    ''' Einseitiger Hub ab Gap-Mitte, bei dem das über die Wicklungshöhe gemittelte B unter 82%
    ''' seines Maximums fällt (wie CoilBLIntegrator in der B-H-Rechnung)
    ''' </summary>
    Public Property Xmax82 As Double = 0

    ''' <summary>
    ''' Wie Xmax82, bei 70%
    ''' </summary>
    Public Property Xmax70 As Double = 0

    ''' <summary>
    ''' Profil des Luftspaltes (Gap), entlang der Gap-Center-Z-Achse
    ''' </summary>
    Public Property GapBProfile As List(Of FemmProfilePoint) = New List(Of FemmProfilePoint)

    ''' <summary>
    ''' Gesamter Bprofil-Verlauf entlang Gap-Center-Z-Achse für alle Blöcke: 
    ''' Coil, Pole, Backplate, Gap 
    ''' </summary>
    Public Property TotalBProfile As List(Of FemmProfilePoint) = New List(Of FemmProfilePoint)

    ''' <summary>
    ''' User-Temperatur, die für FEMM verwendet wurde
    ''' </summary>
    Public Property SimulationTemperature As Double = 20

    ''' <summary>
    ''' B-Wert auf der ganzen Achse, auf der der Peak-Wert 
    ''' des Profils auf der Gap-Center-Z-Achse zu finden ist. Ist für alle
    ''' Blöcke konstant, um Sättigung des Materials innerhalb eines Körpers 
    ''' realistisch zu simulieren
    ''' </summary>
    Public Property BSat As Double = 0

    ''' <summary>
    ''' Sättigung des Poles, der für die axiale Bewegung des Kegels sorgt
    ''' </summary>
    Public Property PoleSaturation As Double = 0

    ''' <summary>
    ''' Sättigung der Backplate
    ''' </summary>
    Public Property BackplateSaturation As Double = 0

    ''' <summary>
    ''' Sättigung der Frontplate
    ''' </summary>
    Public Property FrontplateSaturation As Double = 0

    ''' <summary>
    ''' Lotrechtes, gerades Stück des Pole als Länge der Gauß-Punkte
    ''' ermittelter integraler B-Wert
    ''' </summary>
    Public Property PoleFluxB As Double = 0

    ''' <summary>
    ''' lotrechtes, gerades Stück des Pole als Länge der Gauß-Punkte
    ''' ermittelter peak B-Wert.
    ''' </summary>
    Public Property PoleFluxBPeak As Double = 0

    '''<summary>
    ''' lotrechtes gerades Stück, das von der Knickung des Pole
    ''' bis zur Symmetrieachse des Gesamtmagneten reicht, gemessen als 
    ''' Länge der Gauß-Punkte, berechnet aus integralem B-Flusses
    ''' </summary> 
    Public Property BPFluxB As Double = 0

    '''<summary>
    ''' lotrechtes gerades Stück, das von der Knickung des Pole
    ''' bis zur Symmetrieachse des Gesamtmagneten reicht, gemessen als 
    ''' Länge der Gauß-Punkte, berechnet aus Peak B-Wert
    ''' </summary>
    Public Property BPFluxBPeak As Double = 0

    '''<summary>
    ''' Länge der Gauß-Punkte, deren Breite die integrale Frontplate umfasst, 
    ''' wobei von jedem Gauß-Punkt das Produkt B*b gebildet wird 
    ''' </summary>
    Public Property FPFluxB As Double = 0

    '''<summary>
    ''' Länge der Gauß-Punkte, deren Breite die Größe des Spitzenwertes
    ''' des B-Feldes in der Frontplate umfasst, 
    ''' wobei von jedem Gauß-Punkt das Produkt B*b gebildet wird
    ''' </summary>
    Public Property FPFluxBPeak As Double = 0

    ''' <summary>
    ''' Gap Center Z, wird für Ermittlung der .ans-Datei benötigt,
    ''' wenn Pre-Calucation durchgeführt wird
    ''' </summary>
    Public Property GapCenterZ As Double = 0
End Class
End Namespace
