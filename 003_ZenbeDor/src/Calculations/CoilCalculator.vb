Namespace Calculations
Public Class CoilCalculator
    ''' <summary>
    ''' The square root of three over two, kept as a shared constant alongside Pi.
    ''' </summary>
    Public Const SqrtThreeOverTwo As Double = 0.866025403784
    Public Const Pi As Double = 3.141592653589793
    Public Const MR As Integer = 4
    ''' <summary>
    ''' Multiplied by a length derived from winding height and coil count to give the extra
    ''' resistance term that Calculate and CalculateStepped add after the wire resistance.
    ''' </summary>
    Public Const LW_Re As Double = 0.352
    Public Const MmToInch As Double = 0.039370078
    ''' <summary>
    ''' Serves as conversionFactor when isMetric is False: vcid, windingHeight and formerHeight are
    ''' multiplied by it to reach millimetres, and the outer diameter and recommended gap diameter
    ''' are divided by it on the way out.
    ''' </summary>
    Public Const InchToMm As Double = 25.4
    Public Const MeterToFeet As Double = 3.281

    ''' <summary>
    ''' Exact strings that Calculate's Select Case accepts; every entry has a matching case there,
    ''' and any other string, including the stepped ones, makes Calculate return an error result.
    ''' </summary>
    Public Shared ReadOnly LayerTypes As String() = {
        "1 SVC", "2 SVC", "4 SVC", "6 SVC", "8 SVC",
        "4 DVC", "8 DVC", "6 TVC", "8 QVC",
        "2 Bifilar", "2 Trifilar", "2 Quadfilar",
        "4 Bifilar", "4 Trifilar", "4 Quadfilar",
        "6 Bifilar", "6 Trifilar", "6 Quadfilar",
        "8 Bifilar", "8 Trifilar", "8 Quadfilar",
        "1 Edge", "1 Edge BF", "2 Edge I/O", "2 Edge BF I/O",
        "2 Flat SVC", "2 Flat BF", "4 Flat SVC", "4 Flat DVC", "4 Flat BF",
        "6 Flat SVC", "6 Flat BF", "6 Flat TVC",
        "8 Flat SVC", "8 Flat DVC", "8 Flat BF", "8 Flat QVC"
         }

    ''' <summary>Stepped layer types use the format "Stepped 4/2/4" where the numbers encode
    ''' the layer counts of the three winding sections.</summary>
    Public Shared ReadOnly SteppedLayerTypes As String() = {
        "Stepped 4/2/4", "Stepped 6/2/6", "Stepped 8/4/8",
        "Stepped 2/4/2", "Stepped 2/6/2", "Stepped 4/8/4"}

    ''' <summary>
    ''' Result record filled by Calculate and CalculateStepped; callers should check IsValid before
    ''' using the numbers, because a failed call leaves every value at its default.
    ''' </summary>
    Public Class CoilResult
        ''' <summary>
        ''' Stays False unless the calculation reaches its end; early exits set only ErrorMessage.
        ''' </summary>
        Public Property IsValid As Boolean = False
        Public Property ErrorMessage As String = ""
        ''' <summary>
        ''' Total wound wire length, built from millimetre circumferences divided by 1000; lead-out
        ''' lengths are not included.
        ''' </summary>
        Public Property WireLength As Double = 0.0
        ''' <summary>
        ''' Converted back to the caller's unit system (divided by conversionFactor), unlike the
        ''' lengths and weights.
        ''' </summary>
        Public Property VoiceCoilOD As Double = 0.0
        Public Property Turns As Double = 0.0
        ''' <summary>
        ''' Resistance of one coil: DCRTotal divided by NumberOfCoils in Calculate, and equal to
        ''' DCRTotal in CalculateStepped.
        ''' </summary>
        Public Property DCR As Double = 0.0
        Public Property DCRTotal As Double = 0.0
        Public Property CoilWeight As Double = 0.0
        Public Property FormerWeight As Double = 0.0
        Public Property CollarWeight As Double = 0.0
        Public Property WireWeight As Double = 0.0
        ''' <summary>
        ''' Outer diameter plus clearance on both sides, in the caller's unit system.
        ''' </summary>
        Public Property RecommendedFPID As Double = 0.0
        Public Property NumberOfCoils As Integer = 1
        ''' <summary>
        ''' Per-section wire lengths for layouts split into separate coils (the DVC, TVC and QVC
        ''' variants); they stay 0 for single-section layouts.
        ''' </summary>
        Public Property WL1 As Double = 0.0
        Public Property WL2 As Double = 0.0
        Public Property WL3 As Double = 0.0
        Public Property WL4 As Double = 0.0
        ''' <summary>
        ''' Per-section turns, set only by the round-wire DVC, TVC and QVC cases; the flat
        ''' multi-coil cases fill WL1 to WL4 but leave these at 0.
        ''' </summary>
        Public Property Cturns1 As Double = 0.0
        Public Property Cturns2 As Double = 0.0
        Public Property Cturns3 As Double = 0.0
        Public Property Cturns4 As Double = 0.0
    End Class

    ''' <summary>
    ''' Computes the full coil result for one named layout: it converts inputs to millimetres,
    ''' derives the nested wire diameter and, for oval wire, its cross-section, sums wire length and
    ''' turns layer by layer for the chosen layout, then derives resistance, weights, outer diameter
    ''' and recommended gap diameter from those sums. Stepped layouts are not handled here and must
    ''' go to CalculateStepped.
    ''' </summary>
    Public Shared Function Calculate(vcid As Double, windingHeight As Double, formerHeight As Double,
                                    formerThickness As Double, formerDensity As Double,
                                    wireOD As Double, wireDCR As Double, wireWeight As Double,
                                    layerType As String, Optional stretchPercent As Double = 0.0,
                                    Optional ovalRatio As Double = 1.0, Optional nestingFactor As Double = 0.9,
                                    Optional isMetric As Boolean = True, Optional coilLFT_M As Double = 1.0,
                                    Optional unitWireL As Double = 1.0, Optional collarThickness As Double = 0.0,
                                    Optional collarDensity As Double = 0.0,
                                    Optional clearanceSchedule As List(Of Double()) = Nothing,
                                    Optional outerThermalCoeff As Double = 0.0) As CoilResult
        Dim result As New CoilResult()
        ' Only these three inputs are checked; a zero formerHeight or wireDCR still yields a valid
        ' result, and negative lead lengths reduce the resistance.
        If vcid <= 0 OrElse windingHeight <= 0 OrElse wireOD <= 0 Then
            result.ErrorMessage = "Invalid input parameters"
            Return result
        End If
        ' Nesting factor: each extra round-wire layer adds TR times the wire diameter to the
        ' winding diameter, so with 0.9 a layer grows the diameter by 0.9 d instead of d.
        Dim TR As Double = nestingFactor
        ' wireOD and formerThickness are not multiplied by this factor, so they are taken as
        ' millimetres in both unit systems.
        Dim conversionFactor As Double = If(isMetric, 1.0, InchToMm)
        Dim clearance As Double
        Dim vcidMM As Double = vcid * conversionFactor
        ' Fixed clearance per side, in mm, chosen by bore size; for example a 2 inch bore becomes
        ' 50.8 mm and falls in the 0.25 mm band. It is used only when no clearance schedule is
        ' supplied.
        If vcidMM >= 75 Then
            clearance = 0.3
        ElseIf vcidMM >= 50 Then
            clearance = 0.25
        ElseIf vcidMM >= 25 Then
            clearance = 0.2
        Else
            clearance = 0.15
        End If
        Dim coilCount As Integer = 1
        ' Stretch applied as a multiplier: 3 percent gives 1.03, used later to scale resistance up
        ' and weight down.
        Dim stretchFactor As Double = 1.0 + (stretchPercent / 100.0)
        Dim windingHeightMM As Double = windingHeight * conversionFactor
        ' Stretching lengthens the wire at constant volume, so its diameter shrinks by the square
        ' root of the stretch factor: 0.2 mm wire stretched 4 percent becomes 0.2 / 1.0198, about
        ' 0.1961 mm.
        Dim wireDiaNestedMM As Double = (1 / ((1 + (stretchPercent / 100)) ^ 0.5)) * wireOD
        ' Diameter of the outer surface of the former, on which the first layer is wound.
        Dim formerMM As Double = 2 * formerThickness + vcid * conversionFactor
        Dim formerHeightMM As Double = formerHeight * conversionFactor
        ' Circum0r ends as the total wire length (mm divided by 1000), Circum0rHeight as the
        ' finished coil's outer diameter in mm, and Turn20r as the total turns; all three stay 0
        ' only if the Select below returns early.
        Dim Circum0r As Double = 0
        Dim Circum0rHeight As Double = 0
        Dim Turn20r As Double = 0
        ' Section lengths for multi-coil layouts, copied out as WL1 to WL4; layouts with one
        ' section leave them at 0.
        Dim Circum50r As Double = 0
        Dim Circum60r As Double = 0
        Dim Circum70r As Double = 0
        Dim Circum80r As Double = 0
        Dim Cturns1 As Double = 0
        Dim Cturns2 As Double = 0
        Dim Cturns3 As Double = 0
        Dim Cturns4 As Double = 0
        ' Oval-wire cross-section: b is the thickness, k the straight part of the width and ak the
        ' full width. The edge and flat layouts divide by b or ak, so they need ovalRatio above 0
        ' and not equal to 1, otherwise these stay 0.
        Dim b As Double = 0
        Dim k As Double = 0
        Dim ak As Double = 0
        ' The round nested wire's area is recast as a stadium shape (a rectangle with semicircular
        ' ends) of the same area whose width-to-thickness ratio equals ovalRatio.
        If (ovalRatio > 0) AndAlso (ovalRatio <> 1) Then
            Dim ovalInverse As Double = 1 / ovalRatio
            Dim wireArea As Double = ((wireDiaNestedMM / 2) ^ 2) * Pi
            ' Solving area = Pi b²/4 + b k together with (b + k) / b = ovalRatio gives this closed
            ' form for b. Example: nested 0.2 mm wire and ratio 2 give area 0.031416 mm² and b
            ' about 0.1327 mm.
            b = (2 / ((-4 * ovalInverse) + 4 + (Pi * ovalInverse))) * (((-4 * ovalInverse) + 4 + (Pi * ovalInverse)) * wireArea * ovalInverse) ^ 0.5
            ' Straight part of the width, from area = Pi b²/4 + b k rearranged for k; in the
            ' ratio-2 example k equals b, about 0.1327 mm.
            k = (-1 / 4) * (((-4 * wireArea) + (Pi * (b ^ 2))) / b)
            ' The algebra makes ak exactly ovalRatio times b, so the ratio-2 example gives a width
            ' of about 0.2653 mm.
            ak = b + k
        End If
        ' Round-wire layouts share one pattern: layer k (counting from 0) is wound on diameter
        ' formerMM + k d TR and carries windingHeight / d − k turns, so each layer outward has one
        ' turn fewer.
        Select Case layerType
            Case "1 SVC"
                ' One layer: windingHeight / d turns on the former circumference, plus one winding
                ' height of extra length. Example: formerMM 25.2, d 0.2, height 10 give 50 turns
                ' and (25.2 × Pi × 50 + 10) / 1000, about 3.968.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + windingHeightMM) / 1000
                ' One layer adds a wire diameter on each side: 25.2 + 0.4 = 25.6 mm in the
                ' example.
                Circum0rHeight = formerMM + (2 * wireDiaNestedMM)
                Turn20r = windingHeightMM / wireDiaNestedMM
            Case "2 SVC"
                ' Second layer sits d TR further out and has one turn fewer: with height 10 and d
                ' 0.2 that is 50 + 49 = 99 turns.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)) / 1000
                ' Outer diameter is formerMM + 2d + 2 (layers − 1) d TR; for two layers with
                ' formerMM 25.2, d 0.2 and TR 0.9 this is 25.2 + 0.4 + 0.36 = 25.96 mm.
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (2 * wireDiaNestedMM * TR))
                Turn20r = (windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)
            Case "4 SVC"
                ' Four layers with diameters stepping by d TR and turns dropping by one per layer;
                ' the OD term 6 d TR is 2 × 3 for three steps.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (6 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM))
            Case "4 DVC"
                ' Layers are split in pairs: layers 0 and 1 form the first coil (Circum50r,
                ' Cturns1) and layers 2 and 3 the second, so the totals equal the 4 SVC figures.
                coilCount = 2
                Circum50r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)) / 1000
                Circum60r = ((formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0r = Circum50r + Circum60r
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (6 * wireDiaNestedMM * TR))
                Cturns1 = (windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)
                Cturns2 = ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)
                Turn20r = Cturns1 + Cturns2
            Case "6 SVC"
                ' Same per-layer sum as 4 SVC extended to six layers; the OD term 10 d TR is 2 ×
                ' 5.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (10 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM))
            Case "6 TVC"
                ' Six layers split into three coils of two adjacent layers each, innermost pair
                ' first.
                coilCount = 3
                Circum50r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)) / 1000
                Circum60r = ((formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum70r = ((formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0r = Circum50r + Circum60r + Circum70r
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (10 * wireDiaNestedMM * TR))
                Cturns1 = (windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)
                Cturns2 = ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)
                Cturns3 = ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)
                Turn20r = Cturns1 + Cturns2 + Cturns3
            Case "8 SVC"
                ' Eight-layer sum; the OD term 14 d TR is 2 × 7.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (6 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (7 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (14 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM))
            Case "8 DVC"
                ' Two coils of four layers each: layers 0 to 3 in the first section and 4 to 7 in
                ' the second.
                coilCount = 2
                Circum50r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum60r = ((formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (6 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (7 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0r = Circum50r + Circum60r
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (14 * wireDiaNestedMM * TR))
                Cturns1 = (windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)
                Cturns2 = ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)
                Turn20r = Cturns1 + Cturns2
            Case "8 QVC"
                ' Four coils of two adjacent layers each, filling all four section slots.
                coilCount = 4
                Circum50r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)) / 1000
                Circum60r = ((formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum70r = ((formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum80r = ((formerMM + (6 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (7 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0r = Circum50r + Circum60r + Circum70r + Circum80r
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (14 * wireDiaNestedMM * TR))
                Cturns1 = (windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM)
                Cturns2 = ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM)
                Cturns3 = ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)
                Cturns4 = ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)
                Turn20r = Cturns1 + Cturns2 + Cturns3 + Cturns4
            Case "2 Bifilar", "2 Trifilar", "2 Quadfilar"
                ' The count of parallel strands comes from the name suffix: Bifilar 2, Trifilar 3,
                ' anything else in this case 4. Turns are counted per strand, and coilCount
                ' enlarges the lead length, the lead resistance term and divides the total DCR
                ' later.
                coilCount = If(layerType = "2 Bifilar", 2, If(layerType = "2 Trifilar", 3, 4))
                ' Two-layer length sum with coilCount added as millimetres before the division by
                ' 1000.
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + coilCount) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (2 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM))
            Case "4 Bifilar", "4 Trifilar", "4 Quadfilar"
                coilCount = If(layerType = "4 Bifilar", 2, If(layerType = "4 Trifilar", 3, 4))
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + coilCount) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (6 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM))
            Case "6 Bifilar", "6 Trifilar", "6 Quadfilar"
                coilCount = If(layerType = "6 Bifilar", 2, If(layerType = "6 Trifilar", 3, 4))
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (10 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM))
            Case "8 Bifilar", "8 Trifilar", "8 Quadfilar"
                coilCount = If(layerType = "8 Bifilar", 2, If(layerType = "8 Trifilar", 3, 4))
                Circum0r = (formerMM * Pi * (windingHeightMM / wireDiaNestedMM) + (formerMM + (wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + (formerMM + (2 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (3 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (4 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (5 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (6 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + (formerMM + (7 * wireDiaNestedMM * TR)) * Pi * ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM)) / 1000
                Circum0rHeight = (formerMM + (2 * wireDiaNestedMM) + (14 * wireDiaNestedMM * TR))
                Turn20r = ((windingHeightMM / wireDiaNestedMM) + ((windingHeightMM - wireDiaNestedMM) / wireDiaNestedMM) + ((windingHeightMM - (2 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (3 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (4 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (5 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (6 * wireDiaNestedMM)) / wireDiaNestedMM) + ((windingHeightMM - (7 * wireDiaNestedMM)) / wireDiaNestedMM))
            ' Edge-wound oval wire stands on its thin side: each turn uses b of winding height,
            ' and the radial build is the full width ak.
            Case "1 Edge"
                Circum0r = (formerMM * Pi * (windingHeightMM / b) + windingHeightMM) / 1000
                Circum0rHeight = (formerMM + (2 * ak))
                Turn20r = windingHeightMM / b
            Case "1 Edge BF"
                ' Same geometry as 1 Edge; coilCount 2 only changes lead length, the lead
                ' resistance term and the per-coil DCR split.
                coilCount = 2
                Circum0r = (formerMM * Pi * (windingHeightMM / b) + windingHeightMM) / 1000
                Circum0rHeight = (formerMM + (2 * ak))
                Turn20r = (windingHeightMM / b)
            Case "2 Edge I/O"
                ' Two edge-wound layers: the first on the bare vcid diameter and the second on
                ' vcid + ak + 2 formerThickness, so the former wall lies between the layers.
                Circum0r = (((vcid * conversionFactor) * Pi * (windingHeightMM / b)) + (((vcid * conversionFactor) + ak + (2 * formerThickness)) * Pi * (windingHeightMM / b)) + windingHeightMM) / 1000
                ' Outer diameter adds ak twice for each of the two layers plus both former walls.
                Circum0rHeight = (((vcid * conversionFactor) + (2 * ak) + (2 * formerThickness) + (2 * ak)))
                Turn20r = ((windingHeightMM / b) * 2)
            Case "2 Edge BF I/O"
                coilCount = 2
                Circum0r = (((vcid * conversionFactor) * Pi * (windingHeightMM / b)) + (((vcid * conversionFactor) + ak + (2 * formerThickness)) * Pi * (windingHeightMM / b)) + windingHeightMM) / 1000
                Circum0rHeight = (((vcid * conversionFactor) + (2 * ak) + (2 * formerThickness) + (2 * ak)))
                Turn20r = ((windingHeightMM / b) * 2)
            Case "2 Flat SVC"
                ' Flat wire lies on its wide side: each turn uses ak of height and each layer adds
                ' b to the diameter, so the second layer is wound on formerMM + b.
                Circum0r = (formerMM * Pi * (windingHeightMM / ak) + (formerMM + b) * Pi * (windingHeightMM / ak)) / 1000
                ' Each flat layer builds b on both sides, so two layers add 4b.
                Circum0rHeight = (formerMM + (4 * b))
                Turn20r = (2 * (windingHeightMM / ak))
            Case "2 Flat BF"
                coilCount = 2
                Circum0r = (formerMM * Pi * (windingHeightMM / ak) + (formerMM + b) * Pi * (windingHeightMM / ak)) / 1000
                Circum0rHeight = (formerMM + (4 * b))
                Turn20r = (2 * (windingHeightMM / ak))
            Case "4 Flat SVC"
                ' Four-layer sum in closed form: four turns-per-layer lengths on the former
                ' diameter plus a constant times b for the growth of the outer layers.
                Circum0r = (((4 * formerMM * Pi * (windingHeightMM / ak)) + (18.84955592153876 * (windingHeightMM / ak) * b)) / 1000) '4 layers on former
                Circum0rHeight = (formerMM + (8 * b))
                Turn20r = (4 * (windingHeightMM / ak))
            Case "4 Flat DVC"
                coilCount = 2
                ' The inner two layers form the first coil and the outer two the second; the
                ' second section's larger b coefficient reflects its greater distance from the
                ' former.
                Circum50r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (Pi * (windingHeightMM / ak) * b)) / 1000
                Circum60r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (15.707963267948966 * (windingHeightMM / ak) * b)) / 1000
                Circum0r = (Circum50r + Circum60r)
                Circum0rHeight = (formerMM + (8 * b))
                Turn20r = (4 * (windingHeightMM / ak))
            Case "4 Flat BF"
                coilCount = 2
                Circum0r = (((4 * formerMM * Pi * (windingHeightMM / ak)) + (18.84955592153876 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (8 * b))
                Turn20r = (4 * (windingHeightMM / ak))
            Case "6 Flat SVC"
                Circum0r = (((6 * formerMM * Pi * (windingHeightMM / ak)) + (47.12388980384689 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (12 * b))
                Turn20r = (6 * (windingHeightMM / ak))
            Case "6 Flat BF"
                coilCount = 2
                Circum0r = (((6 * formerMM * Pi * (windingHeightMM / ak)) + (47.12388980384689 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (12 * b))
                Turn20r = (6 * (windingHeightMM / ak))
            Case "6 Flat TVC"
                coilCount = 3
                Circum0r = (((6 * formerMM * Pi * (windingHeightMM / ak)) + (47.12388980384689 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (12 * b))
                Turn20r = (6 * (windingHeightMM / ak))
            Case "8 Flat SVC"
                Circum0r = (((8 * formerMM * Pi * (windingHeightMM / ak)) + (87.96459430051421 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (16 * b))
                Turn20r = (8 * (windingHeightMM / ak))
            Case "8 Flat DVC"
                coilCount = 2
                ' Inner four layers form the first coil and outer four the second, with the b
                ' coefficient growing outward.
                Circum50r = ((4 * formerMM * Pi * (windingHeightMM / ak)) + (18.84955592153876 * (windingHeightMM / ak) * b)) / 1000
                Circum60r = ((4 * formerMM * Pi * (windingHeightMM / ak)) + (69.11503837897544 * (windingHeightMM / ak) * b)) / 1000
                Circum0r = (Circum50r + Circum60r)
                Circum0rHeight = (formerMM + (16 * b))
                Turn20r = (8 * (windingHeightMM / ak))
            Case "8 Flat BF"
                coilCount = 2
                Circum0r = (((8 * formerMM * Pi * (windingHeightMM / ak)) + (87.96459430051421 * (windingHeightMM / ak) * b)) / 1000)
                Circum0rHeight = (formerMM + (16 * b))
                Turn20r = (8 * (windingHeightMM / ak))
            Case "8 Flat QVC"
                coilCount = 4
                ' Four coils of two flat layers each; the b coefficient grows section by section
                ' from the inside out.
                Circum50r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (Pi * (windingHeightMM / ak) * b)) / 1000
                Circum60r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (15.707963267948966 * (windingHeightMM / ak) * b)) / 1000
                Circum70r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (28.274333882308138 * (windingHeightMM / ak) * b)) / 1000
                Circum80r = ((2 * formerMM * Pi * (windingHeightMM / ak)) + (40.840704496667314 * (windingHeightMM / ak) * b)) / 1000
                Circum0r = (Circum50r + Circum60r + Circum70r + Circum80r)
                Circum0rHeight = (formerMM + (16 * b))
                Turn20r = (8 * (windingHeightMM / ak))
            ' Stepped layer strings also land here, since only CalculateStepped handles them.
            Case Else
                result.ErrorMessage = $"Unknown layer type: {layerType}"
                Return result
        End Select
        ' Resistance term from winding height, coil count and LW_Re, added after the wire
        ' resistance so wireDCR and stretch do not scale it. Example: height 10 mm and one coil
        ' give 10 × 4 × 1 × 2 / 1000 × 0.352, about 0.0282.
        Dim I As Double = (windingHeightMM * 4 * coilCount * 2 / 1000) * LW_Re
        ' Wire length plus two lead-outs per coil (formerHeight − windingHeight each, mm / 1000),
        ' times wireDCR × coilLFT_M / 1000, with stretchFactor applied twice. Example: length
        ' 3.968, formerHeight 20, height 10, one coil, no stretch, wireDCR 550 give (3.968 + 0.02)
        ' × 0.55, about 2.193.
        Dim dcr As Double = (((Circum0r) + (((formerHeightMM - windingHeightMM) * 2 * coilCount) / 1000)) * (wireDCR * stretchFactor * coilLFT_M / 1000)) * stretchFactor
        dcr = dcr + I 'x2 for both ends in series.
        ' Wire weight uses the wound length only, without lead-outs, scaled by wireWeight ×
        ' coilLFT_M per unitWireL and divided by stretchFactor twice.
        Dim BC As Double = Circum0r * ((wireWeight / stretchFactor * coilLFT_M) / unitWireL) / stretchFactor
        ' Wall area in mm² (Pi × bore × former height) divided by 1e6 and multiplied by
        ' formerDensity, so formerDensity is treated as mass per square metre of wall.
        Dim formerWeight As Double = (Pi * (vcid * conversionFactor) * formerHeightMM / 1000000) * formerDensity
        Dim collarWeight As Double = 0.0
        Dim collarLen As Double = formerHeightMM - windingHeightMM
        ' A collar adds weight only when the former extends past the winding and a positive collar
        ' density is given; otherwise collarWeight stays 0.
        If collarLen > 0 AndAlso collarDensity > 0 Then
            Dim collarDia As Double = vcidMM + (2 * formerThickness)
            collarWeight = (Pi * collarDia * collarLen / 1000000) * collarDensity
        End If
        Dim totalCoilWeight As Double = BC + formerWeight + collarWeight
        Dim fpid As Double
        ' With a schedule, clearance per side is interpolated at the outer diameter and grows by
        ' outerThermalCoeff per mm of diameter. Example: schedule points (20, 0.15) and (40, 0.25)
        ' at OD 30 give 0.2, so fpid is 30.4 mm when the coefficient is 0.
        If clearanceSchedule IsNot Nothing AndAlso clearanceSchedule.Count > 0 Then
            Dim scheduleClearance As Double = InterpClearance(clearanceSchedule, Circum0rHeight) + Circum0rHeight * outerThermalCoeff
            fpid = Circum0rHeight + (2 * scheduleClearance)
        Else
            ' Without a schedule the OD is enlarged by 0.35 percent plus the bore-based clearance
            ' on both sides: OD 52 mm with clearance 0.25 gives 52.182 + 0.5 = 52.682 mm.
            fpid = (Circum0rHeight * 1.0035 + clearance * 2)
        End If
        result.IsValid = True
        result.WireLength = Circum0r
        ' Only OD and FPID return to the caller's units; wire length, resistance and weights are
        ' reported as computed.
        result.VoiceCoilOD = Circum0rHeight / conversionFactor
        result.Turns = Turn20r
        result.NumberOfCoils = coilCount
        result.DCRTotal = dcr
        ' Per-coil resistance is the total split evenly among the coils.
        result.DCR = If(coilCount > 1, dcr / coilCount, dcr)
        result.WireWeight = BC
        result.FormerWeight = formerWeight
        result.CollarWeight = collarWeight
        result.CoilWeight = totalCoilWeight
        result.RecommendedFPID = fpid / conversionFactor
        ' Section values are copied even when 0, so single-section layouts report zeros here.
        result.WL1 = Circum50r
        result.WL2 = Circum60r
        result.WL3 = Circum70r
        result.WL4 = Circum80r
        result.Cturns1 = Cturns1
        result.Cturns2 = Cturns2
        result.Cturns3 = Cturns3
        result.Cturns4 = Cturns4

        Return result
    End Function


    ''' <summary>Returns True if the layer type string is a stepped winding (e.g. "Stepped 4/2/4").</summary>
    Public Shared Function IsSteppedLayerType(layerType As String) As Boolean
        ' Leading spaces and letter case are ignored, and a Nothing string returns False instead
        ' of throwing.
        Return layerType IsNot Nothing AndAlso layerType.TrimStart().StartsWith("Stepped", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Parses the three layer counts from a stepped layer type string.
    ''' e.g. "Stepped 4/2/4" → {4, 2, 4}</summary>
    Public Shared Function ParseSteppedTriple(layerType As String) As Integer()
        ' Digit runs are collected in order, so "Stepped 10/2/10" yields 10, 2, 10; non-stepped
        ' strings and strings with fewer than three numbers return Nothing.
        If Not IsSteppedLayerType(layerType) Then Return Nothing
        Dim nums As New List(Of Integer)
        Dim current As String = ""
        For Each c As Char In layerType
            If Char.IsDigit(c) Then
                current &= c
            Else
                If current.Length > 0 Then
                    nums.Add(Integer.Parse(current))
                    current = ""
                End If
            End If
        Next
        ' A number at the very end of the string has no following non-digit to flush it, so it is
        ' added here.
        If current.Length > 0 Then nums.Add(Integer.Parse(current))
        If nums.Count >= 3 Then
            Return {nums(0), nums(1), nums(2)}
        End If
        Return Nothing
    End Function

    ''' <summary>Calculates the coil result for a stepped winding.</summary>
    Public Shared Function CalculateStepped(vcid As Double, windingHeight As Double, formerHeight As Double,
                                    formerThickness As Double, formerDensity As Double,
                                    wireOD As Double, wireDCR As Double, wireWeight As Double,
                                    layerType As String, Optional stretchPercent As Double = 0.0,
                                    Optional nestingFactor As Double = 0.9,
                                    Optional isMetric As Boolean = True, Optional coilLFT_M As Double = 1.0,
                                    Optional unitWireL As Double = 1.0, Optional collarThickness As Double = 0.0,
                                    Optional collarDensity As Double = 0.0,
                                    Optional outerFraction As Double = 1.0 / 3.0,
                                    Optional clearanceSchedule As List(Of Double()) = Nothing,
                                    Optional outerThermalCoeff As Double = 0.0) As CoilResult
        ' Computes a single-coil stepped winding: maxV layers are laid from the former outward,
        ' and the first minV of them span the full winding height. The extra layers fill either
        ' both outer zones or only the centre zone, depending on which of the first two counts is
        ' larger; resistance, weight and gap diameter then follow the same formulas as Calculate.
        Dim result As New CoilResult()

        If vcid <= 0 OrElse windingHeight <= 0 OrElse wireOD <= 0 Then
            result.ErrorMessage = "Invalid input parameters"
            Return result
        End If
        Dim triple As Integer() = ParseSteppedTriple(layerType)
        ' Both of the first two counts must be positive; otherwise, or when parsing fails, an
        ' error result is returned.
        If triple Is Nothing OrElse triple(0) <= 0 OrElse triple(1) <= 0 Then
            result.ErrorMessage = $"Unknown stepped layer type: {layerType}"
            Return result
        End If
        ' An out-of-range fraction falls back to one third, which keeps the two outer zones
        ' together below the full height and the centre zone positive.
        If outerFraction <= 0 OrElse outerFraction >= 0.5 Then outerFraction = 1.0 / 3.0
        Dim firstVal As Integer = triple(0)
        Dim secondVal As Integer = triple(1)
        Dim minV As Integer = Math.Min(firstVal, secondVal)
        Dim maxV As Integer = Math.Max(firstVal, secondVal)
        ' True means the extra layers go in the two outer zones ("4/2/4"); False or equal counts
        ' put any extra layers in the centre ("2/4/2").
        Dim frontLargerThanRear As Boolean = firstVal > secondVal
        Dim TR As Double = nestingFactor
        Dim conversionFactor As Double = If(isMetric, 1.0, InchToMm)

        ' Zone dimensions in mm
        Dim coilCount As Integer = 1
        Dim stretchFactor As Double = 1.0 + (stretchPercent / 100.0)
        Dim windingHeightMM As Double = windingHeight * conversionFactor
        Dim wireDiaNestedMM As Double = (1 / ((1 + (stretchPercent / 100)) ^ 0.5)) * wireOD
        Dim formerMM As Double = 2 * formerThickness + vcid * conversionFactor
        Dim formerHeightMM As Double = formerHeight * conversionFactor
        Dim vcidMM As Double = vcid * conversionFactor
        Dim clearance As Double
        If vcidMM >= 75 Then
            clearance = 0.3
        ElseIf vcidMM >= 50 Then
            clearance = 0.25
        ElseIf vcidMM >= 25 Then
            clearance = 0.2
        Else
            clearance = 0.15
        End If
        ' With height 12 mm and fraction one third, each outer zone is 4 mm and the centre zone 12
        ' × (1 − 2/3) = 4 mm.
        Dim outerZone As Double = outerFraction * windingHeightMM
        Dim centreZone As Double = (1.0 - 2.0 * outerFraction) * windingHeightMM
        Dim Circum0r As Double = 0
        Dim Turn20r As Double = 0
        ' Example "Stepped 4/2/4", height 12, d 0.2, fraction one third: layers 1 and 2 are full
        ' (60 and 59 turns), and layer 3 fills both 4 mm outer zones, 2 × (4 − 0.4) / 0.2 = 36
        ' turns.
        For i As Integer = 1 To maxV
            ' Winding diameter of layer i (named circum but a diameter), stepping outward by d TR
            ' per layer as in Calculate.
            Dim circum As Double = formerMM + (i - 1) * wireDiaNestedMM * TR
            Dim nLayers As Double
            If i <= minV Then
                ' Full-height layer with one turn fewer per layer outward; Math.Max keeps the
                ' count at 0 once the layer index exceeds the height.
                nLayers = Math.Max(0, windingHeightMM - (i - 1) * wireDiaNestedMM) / wireDiaNestedMM
            Else
                If frontLargerThanRear Then
                    ' Two equal outer zones, hence the factor 2; each zone loses one wire diameter
                    ' per layer index just as the full layers do.
                    nLayers = 2.0 * Math.Max(0, outerZone - (i - 1) * wireDiaNestedMM) / wireDiaNestedMM
                Else
                    ' Single centre zone: for "2/4/2" with the 12 mm example, layer 3 gets (4 −
                    ' 0.4) / 0.2 = 18 turns.
                    nLayers = Math.Max(0, centreZone - (i - 1) * wireDiaNestedMM) / wireDiaNestedMM
                End If
            End If
            Turn20r += nLayers
            Circum0r += circum * Pi * nLayers
        Next
        Circum0r /= 1000
        ' OD comes from the largest layer count, since the extra layers set the radial build
        ' wherever they sit along the height.
        Dim Circum0rHeight As Double = formerMM + (2 * wireDiaNestedMM) + (2 * (maxV - 1)) * wireDiaNestedMM * TR
        ' coilCount is always 1 here, so this equals the lead term in Calculate for a single coil.
        Dim leadDCR As Double = (windingHeightMM * 4 * coilCount * 2 / 1000) * LW_Re
        Dim dcr As Double = (((Circum0r) + (((formerHeightMM - windingHeightMM) * 2 * coilCount) / 1000)) * (wireDCR * stretchFactor * coilLFT_M / 1000)) * stretchFactor
        dcr = dcr + leadDCR
        Dim BC As Double = Circum0r * ((wireWeight / stretchFactor * coilLFT_M) / unitWireL) / stretchFactor
        Dim formerWeight As Double = (Pi * (vcid * conversionFactor) * formerHeightMM / 1000000) * formerDensity
        Dim collarWeight As Double = 0.0
        Dim collarLen As Double = formerHeightMM - windingHeightMM
        If collarLen > 0 AndAlso collarDensity > 0 Then
            Dim collarDia As Double = vcidMM + (2 * formerThickness)
            collarWeight = (Pi * collarDia * collarLen / 1000000) * collarDensity
        End If
        Dim totalCoilWeight As Double = BC + formerWeight + collarWeight
        Dim fpid As Double
        If clearanceSchedule IsNot Nothing AndAlso clearanceSchedule.Count > 0 Then
            Dim scheduleClearance As Double = InterpClearance(clearanceSchedule, Circum0rHeight) + Circum0rHeight * outerThermalCoeff
            fpid = Circum0rHeight + (2 * scheduleClearance)
        Else
            fpid = (Circum0rHeight * 1.0035 + clearance * 2)
        End If
        result.IsValid = True
        result.WireLength = Circum0r
        result.VoiceCoilOD = Circum0rHeight / conversionFactor
        result.Turns = Turn20r
        result.NumberOfCoils = coilCount
        result.DCRTotal = dcr
        ' A stepped winding is one coil, so the per-coil and total resistance are the same.
        result.DCR = dcr
        result.WireWeight = BC
        result.FormerWeight = formerWeight
        result.CollarWeight = collarWeight
        result.CoilWeight = totalCoilWeight
        result.RecommendedFPID = fpid / conversionFactor
        Return result
    End Function

    ''' <summary>
    ''' Rounds half up to d decimals by adding half a unit in the last place and flooring. In exact
    ''' arithmetic 2.345 with d = 2 gives 2.35 and −2.345 gives −2.34, so halves go toward positive
    ''' infinity.
    ''' </summary>
    Public Shared Function RoundValue(n As Double, d As Integer) As Double
        Return Math.Floor(((n + (0.5 * Math.Pow(10, -d))) * Math.Pow(10, d))) / Math.Pow(10, d)
    End Function

    ''' <summary>
    ''' Case-sensitive substring test covering every edge and flat name in LayerTypes; stepped and
    ''' round layouts return False, and a Nothing argument throws.
    ''' </summary>
    Public Shared Function RequiresOvalWire(layerType As String) As Boolean
        Return layerType.Contains("Edge") OrElse layerType.Contains("Flat")
    End Function

    ''' <summary>
    ''' Four-strand names are tested first, then three and then two, so each name in LayerTypes maps
    ''' to the same count Calculate assigns it; stepped and plain SVC names fall through to 1.
    ''' </summary>
    Public Shared Function GetCoilCount(layerType As String) As Integer
        If layerType.Contains("Quadfilar") OrElse layerType.Contains("QVC") Then Return 4
        If layerType.Contains("Trifilar") OrElse layerType.Contains("TVC") Then Return 3
        If layerType.Contains("Bifilar") OrElse layerType.Contains("DVC") OrElse layerType.Contains("BF") Then Return 2
        Return 1
    End Function

    ''' <summary>
    ''' Works backwards from a target resistance to a winding height by inverting the layer-length
    ''' sum for the layout's layer count. It ignores lead-outs, the lead resistance term and
    ''' oval-wire geometry, and returns 0 for non-positive inputs.
    ''' </summary>
    Public Shared Function CalculateWindingHeightFromDCR(targetDCR As Double, vcid As Double,
                                                          formerThickness As Double,
                                                          wireOD As Double, wireDCR As Double,
                                                          layerType As String,
                                                          Optional stretchPercent As Double = 0.0,
                                                          Optional nestingFactor As Double = 0.9,
                                                          Optional isMetric As Boolean = True) As Double
        If targetDCR <= 0 OrElse vcid <= 0 OrElse wireOD <= 0 OrElse wireDCR <= 0 Then Return 0.0

        Dim TR As Double = nestingFactor
        Dim conversionFactor As Double = If(isMetric, 1.0, InchToMm)
        Dim stretchFactor As Double = 1.0 + (stretchPercent / 100.0)
        Dim wireDiaNested As Double = (1 / ((1 + (stretchPercent / 100)) ^ 0.5)) * wireOD
        Dim formerMM As Double = 2 * formerThickness + vcid * conversionFactor
        Dim coilCount As Integer = GetCoilCount(layerType)
        ' Wire length that gives targetDCR at the stretched resistance, multiplied by the coil
        ' count so that each coil in a split layout reaches the target.
        Dim targetLengthNested As Double = targetDCR / (wireDCR / 1000.0) / stretchFactor * 1000.0
        targetLengthNested = targetLengthNested * coilCount
        Dim windingHeightMM As Double = 0.0
        Select Case layerType
            Case "1 SVC"
                ' Exact inverse of the 1 SVC length formula, h = d L / (Pi formerMM + d). Example:
                ' L = 3968, formerMM 25.2, d 0.2 give 793.6 / 79.368, about 10 mm.
                windingHeightMM = wireDiaNested * (targetLengthNested / (formerMM * Pi + wireDiaNested))
            Case "2 SVC", "2 Bifilar", "2 Trifilar", "2 Quadfilar"
                ' Inverse of the two-layer sum, obtained by solving L d = Pi h (2 formerMM + d TR)
                ' − Pi d (formerMM + d TR) for h.
                windingHeightMM = wireDiaNested * ((targetLengthNested + formerMM * Pi + Pi * wireDiaNested * TR) / (Pi * (2 * formerMM + wireDiaNested * TR)))
            Case "4 SVC", "4 DVC", "4 Bifilar", "4 Trifilar", "4 Quadfilar"
                ' Closed form for four layers, with the constant terms collecting the per-layer
                ' turn reductions and diameter steps.
                windingHeightMM = 0.5 * wireDiaNested * ((targetLengthNested + 6 * formerMM * Pi + 43.982297150257104 * wireDiaNested * TR) / (Pi * (2 * formerMM + 3 * wireDiaNested * TR)))
            Case "6 SVC", "6 TVC", "6 Bifilar", "6 Trifilar", "6 Quadfilar"
                windingHeightMM = (1 / 3) * wireDiaNested * ((targetLengthNested + 15 * formerMM * Pi + 172.78759594743863 * wireDiaNested * TR) / (Pi * (2 * formerMM + 5 * wireDiaNested * TR)))
            Case "8 SVC", "8 DVC", "8 QVC", "8 Bifilar", "8 Trifilar", "8 Quadfilar"
                windingHeightMM = 0.25 * wireDiaNested * ((targetLengthNested + 28 * formerMM * Pi + 439.822971502571 * wireDiaNested * TR) / (Pi * (2 * formerMM + 7 * wireDiaNested * TR)))
            Case Else
                ' Every other name, including the edge, flat and stepped layouts, uses the
                ' two-layer formula.
                windingHeightMM = wireDiaNested * ((targetLengthNested + formerMM * Pi + Pi * wireDiaNested * TR) / (Pi * (2 * formerMM + wireDiaNested * TR)))
        End Select
        ' Converted back to the caller's unit system.
        Return windingHeightMM / conversionFactor
    End Function

    ''' <summary>
    ''' Scans a list of candidate wires and returns the outer diameter whose round-wire length sum
    ''' for the layout gives the value nearest the target. Each tuple is (outer diameter, nested
    ''' diameter, resistance per length); a nested value of 0 or less falls back to the outer
    ''' diameter. The function returns 0 when the inputs are invalid or no candidate can be
    ''' evaluated.
    ''' </summary>
    Public Shared Function FindOptimalWireSize(targetDCR As Double, vcid As Double, windingHeight As Double,
                                                formerThickness As Double, layerType As String,
                                                availableWireSizes As List(Of Tuple(Of Double, Double, Double)),
                                                Optional stretchPercent As Double = 0.0,
                                                Optional nestingFactor As Double = 0.9,
                                                Optional isMetric As Boolean = True) As Double
        If targetDCR <= 0 OrElse vcid <= 0 OrElse windingHeight <= 0 Then Return 0.0
        If availableWireSizes Is Nothing OrElse availableWireSizes.Count = 0 Then Return 0.0

        Dim TR As Double = nestingFactor
        Dim conversionFactor As Double = If(isMetric, 1.0, InchToMm)
        Dim stretchFactor As Double = 1.0 + (stretchPercent / 100.0)
        Dim formerMM As Double = 2 * formerThickness + vcid * conversionFactor
        Dim windingHeightMM As Double = windingHeight * conversionFactor
        Dim coilCount As Integer = GetCoilCount(layerType)
        ' The target is scaled by the coil count, in the same way CalculateWindingHeightFromDCR
        ' scales its target length.
        Dim targetTotalLength As Double = targetDCR * coilCount

        Dim bestWireOD As Double = 0.0
        Dim bestDiff As Double = Double.MaxValue

        For Each wireItem In availableWireSizes

            Dim wireOD As Double = wireItem.Item1
            Dim nestedOD As Double = If(wireItem.Item2 > 0, wireItem.Item2, wireItem.Item1)
            Dim wireDCR As Double = wireItem.Item3

            ' Candidates without a positive resistance are skipped rather than counted as
            ' zero-resistance matches.
            If wireDCR <= 0 Then Continue For

            ' The same stretch-at-constant-volume shrink as in Calculate, applied to the nested
            ' diameter.
            Dim wireDiaNested As Double = (1 / ((1 + stretchPercent / 100) ^ 0.5)) * nestedOD
            If wireDiaNested <= 0 Then Continue For

            Dim totalLength As Double = 0.0

            ' The same round-wire layer sums as Calculate, without lead-outs or the 1 SVC extra
            ' height; the edge, flat and stepped names use the two-layer sum.
            Select Case layerType
                Case "1 SVC"
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) + windingHeightMM) / 1000)
                Case "2 SVC", "2 Bifilar", "2 Trifilar", "2 Quadfilar"
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) +
                             (formerMM + wireDiaNested * TR) * Pi * ((windingHeightMM - wireDiaNested) / wireDiaNested)) / 1000)
                Case "4 SVC", "4 DVC", "4 Bifilar", "4 Trifilar", "4 Quadfilar"
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) +
                             (formerMM + wireDiaNested * TR) * Pi * ((windingHeightMM - wireDiaNested) / wireDiaNested) +
                             (formerMM + 2 * wireDiaNested * TR) * Pi * ((windingHeightMM - 2 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 3 * wireDiaNested * TR) * Pi * ((windingHeightMM - 3 * wireDiaNested) / wireDiaNested)) / 1000)
                Case "6 SVC", "6 TVC", "6 Bifilar", "6 Trifilar", "6 Quadfilar"
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) +
                             (formerMM + wireDiaNested * TR) * Pi * ((windingHeightMM - wireDiaNested) / wireDiaNested) +
                             (formerMM + 2 * wireDiaNested * TR) * Pi * ((windingHeightMM - 2 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 3 * wireDiaNested * TR) * Pi * ((windingHeightMM - 3 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 4 * wireDiaNested * TR) * Pi * ((windingHeightMM - 4 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 5 * wireDiaNested * TR) * Pi * ((windingHeightMM - 5 * wireDiaNested) / wireDiaNested)) / 1000)
                Case "8 SVC", "8 DVC", "8 QVC", "8 Bifilar", "8 Trifilar", "8 Quadfilar"
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) +
                             (formerMM + wireDiaNested * TR) * Pi * ((windingHeightMM - wireDiaNested) / wireDiaNested) +
                             (formerMM + 2 * wireDiaNested * TR) * Pi * ((windingHeightMM - 2 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 3 * wireDiaNested * TR) * Pi * ((windingHeightMM - 3 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 4 * wireDiaNested * TR) * Pi * ((windingHeightMM - 4 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 5 * wireDiaNested * TR) * Pi * ((windingHeightMM - 5 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 6 * wireDiaNested * TR) * Pi * ((windingHeightMM - 6 * wireDiaNested) / wireDiaNested) +
                             (formerMM + 7 * wireDiaNested * TR) * Pi * ((windingHeightMM - 7 * wireDiaNested) / wireDiaNested)) / 1000)
                Case Else
                    totalLength = ((formerMM * Pi * (windingHeightMM / wireDiaNested) +
                             (formerMM + wireDiaNested * TR) * Pi * ((windingHeightMM - wireDiaNested) / wireDiaNested)) / 1000)
            End Select

            ' Absolute distance from the target, so candidates above and below the target compete
            ' equally.
            Dim diff As Double = Math.Abs(totalLength * wireDCR / 1000 - targetTotalLength)

            ' Strict comparison keeps the earliest candidate on a tie, so the list order decides
            ' ties.
            If diff < bestDiff Then
                bestDiff = diff
                bestWireOD = wireOD
            End If
        Next

        Return bestWireOD
    End Function

    ''' <summary>Linear interpolation of a clearance schedule at <paramref name="dia"/>.</summary>
    Private Shared Function InterpClearance(schedule As List(Of Double()), dia As Double) As Double
        ' Schedule rows are {diameter, clearance} pairs, read as sorted by ascending diameter;
        ' diameters outside the range take the nearest end row's clearance.
        If schedule Is Nothing OrElse schedule.Count = 0 Then Return 0.0
        If dia <= schedule(0)(0) Then Return schedule(0)(1)
        Dim last = schedule(schedule.Count - 1)
        If dia >= last(0) Then Return last(1)
        For i = 1 To schedule.Count - 1
            If dia <= schedule(i)(0) Then
                Dim d0 = schedule(i - 1)(0), c0 = schedule(i - 1)(1)
                Dim d1 = schedule(i)(0), c1 = schedule(i)(1)
                ' Two rows with almost the same diameter would make the slope divide by near zero,
                ' so the later row's clearance is used.
                If (d1 - d0) < 0.000001 Then Return c1
                ' Linear blend: between (20, 0.15) and (40, 0.25), dia 30 gives 0.15 + 0.1 × 10 /
                ' 20 = 0.2.
                Return c0 + (c1 - c0) * (dia - d0) / (d1 - d0)
            End If
        Next
        ' Reached only if no row passes the test, which can happen when the rows are not in
        ' ascending order.
        Return last(1)
    End Function
End Class
End Namespace
