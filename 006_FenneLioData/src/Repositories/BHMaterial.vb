Namespace Repositories

    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    ' BH Curve Point - Individual data point from imported curve
    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    Public Class BHCurvePoint
        Public Property ID As Integer
        Public Property PointIndex As Integer
        Public Property B_Tesla As Double
        Public Property H_Am As Double
        Public Property Temperature_C As Double    ' Temperature for this curve (0 if not specified)
    End Class

    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    ' BH Point - Single (H, B) pair of a curve
    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    Public Structure BHPoint
        Public H As Double
        Public B As Double

        ''' <summary>
        ''' Argument order is H first, then B, the same as the field order; GetOperatingPoint relies
        ''' on this when it builds the result as (-H, B).
        ''' </summary>
        Public Sub New(hValue As Double, bValue As Double)
            H = hValue
            B = bValue
        End Sub
    End Structure

    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    ' Steel B-H Material - Input external BH curve for inductor/transformer cores
    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    Public Class SteelBHMaterial
        Public Property ID As Integer
        Public Property Name As String
        Public Property Category As String                    ' Same categories as Steel (Silicon Steel, etc.)

        ' Key derived parameters
        Public Property InitialMu As Double                   ' Initial relative permeability (at H≈0)
        ''' <summary>
        ''' GetSaturationPercent divides by this value, and a value of zero or below makes it return
        ''' 0.
        ''' </summary>
        Public Property Bsat As Double                        ' Saturation flux density (T)
        Public Property Conductivity As Double                ' Electrical conductivity (Siemens/m) for AC loss calculation

        Public Property Source As String
        Public Property Notes As String
        Public Property ShowInGui As Boolean = True

        ' Thermal properties (used for denormalization)
        Public Property ThermalConductivity_WmK As Double?      ' Thermal conductivity (W/m·K)
        Public Property SpecificHeat_JkgK As Double?            ' Specific heat capacity (J/kg·K)
        Public Property Density_kgm3 As Double?                 ' Density (kg/m³)
        Public Property ThermalExpansion_ppm As Double?         ' Thermal expansion coefficient (ppm/°C)
        Public Property MaxOperatingTemp_C As Double?           ' Maximum operating temperature (°C)

        ' The actual curve points (stored separately in BHPoints table)
        Public Property BHPoints As New List(Of BHPoint)

        ''' <summary>
        ''' Piecewise-linear lookup of B at field H. It needs BHPoints sorted by ascending H and
        ''' returns 0 when there are fewer than two points. Example with points (0, 0), (100, 1.0)
        ''' and (200, 1.4): H = 150 falls in the second segment with t = 0.5, giving B = 1.2.
        ''' </summary>
        Public Function GetB(H As Double) As Double
            If BHPoints.Count < 2 Then Return 0

            ' Handle negative H (reverse magnetization)
            If H <= BHPoints(0).H Then
                ' Below first point - extrapolate linearly to origin
                Return If(BHPoints(0).H > 0, BHPoints(0).B * H / BHPoints(0).H, 0)
            End If

            ' Check for H beyond last point - extrapolate with decreasing slope
            If H >= BHPoints(BHPoints.Count - 1).H Then
                Dim p0 = BHPoints(BHPoints.Count - 1)
                Dim p1 = BHPoints(BHPoints.Count - 2)
                Dim slope = (p0.B - p1.B) / (p0.H - p1.H)
                ' Permeability of free space, 4π×10⁻⁷ H/m.
                Dim mu0 = 4 * Math.PI * 0.0000001

                ' Limit slope to at most 10·μ0
                slope = Math.Min(slope, mu0 * 10)
                Return p0.B + slope * (H - p0.H)
            End If

            ' Normal case - interpolate within range
            For i = 1 To BHPoints.Count - 1
                ' H is already known to lie strictly between the first and last H here, so the
                ' first point whose H reaches it always closes a segment.
                If H <= BHPoints(i).H Then
                    Dim t = (H - BHPoints(i - 1).H) / (BHPoints(i).H - BHPoints(i - 1).H)
                    Return BHPoints(i - 1).B + t * (BHPoints(i).B - BHPoints(i - 1).B)
                End If
            Next

            Return BHPoints(BHPoints.Count - 1).B
        End Function

        ''' <summary>
        ''' Inverse of GetB, with the roles of H and B swapped. It needs BHPoints sorted by
        ''' ascending B, which holds for a monotonic curve. With the example points, B = 1.2 gives H
        ''' = 150.
        ''' </summary>
        Public Function GetH(B As Double) As Double
            If BHPoints.Count < 2 Then Return 0

            ' Handle negative B (reverse magnetization) or B below first point
            If B <= BHPoints(0).B Then
                ' Below first point - extrapolate linearly to origin
                Return If(BHPoints(0).B > 0, BHPoints(0).H * B / BHPoints(0).B, 0)
            End If

            ' Check for B beyond last point - extrapolate with last segment slope
            If B >= BHPoints(BHPoints.Count - 1).B Then
                Dim p0 = BHPoints(BHPoints.Count - 1)
                Dim p1 = BHPoints(BHPoints.Count - 2)
                ' Unlike GetB, the slope is not capped. With the example points it is 100 / 0.4 =
                ' 250 A/m per T, so B = 1.5 gives H = 225.
                Dim slope = (p0.H - p1.H) / (p0.B - p1.B)

                Return p0.H + slope * (B - p0.B)
            End If

            ' Normal case - interpolate within range
            For i = 1 To BHPoints.Count - 1
                If B <= BHPoints(i).B Then
                    Dim t = (B - BHPoints(i - 1).B) / (BHPoints(i).B - BHPoints(i - 1).B)
                    Return BHPoints(i - 1).H + t * (BHPoints(i).H - BHPoints(i - 1).H)
                End If
            Next

            Return BHPoints(BHPoints.Count - 1).H
        End Function

        ''' <summary>
        ''' Secant relative permeability B/(μ0·H), using H from GetH. Example: B = 1.2 and H = 150
        ''' give about 1.2 / 1.885e-4 ≈ 6366.
        ''' </summary>
        Public Function GetMu(B As Double) As Double
            Dim H = GetH(B)
            Dim mu0 = 4 * Math.PI * 0.0000001
            ' This covers B at or below a first point at the origin and a curve with fewer than
            ' two points; both fall back to InitialMu.
            If H <= 0 Then Return InitialMu
            Return B / (mu0 * H)
        End Function

        ''' <summary>
        ''' The result is capped at 100 but not floored, so a negative B gives a negative
        ''' percentage. Example: B = 1.5 with Bsat = 2.0 gives 75.
        ''' </summary>
        Public Function GetSaturationPercent(B As Double) As Double
            If Bsat <= 0 Then Return 0
            Return Math.Min(100, (B / Bsat) * 100)
        End Function
    End Class

    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    ' Magnet B-H Material - Input external/measured BH curve for permanent magnets
    ' ════════════════════════════════════════════════════════════════════════════════════════════════════
    Public Class MagnetBHMaterial
        Public Property ID As Integer
        Public Property Name As String
        Public Property Category As String                    ' "Neodymium", "Samarium Cobalt", etc.

        ' Magnetic properties
        Public Property Hc_Am As Double                       ' Coercivity (A/m) - positive value
        Public Property MuRec As Double                       ' Recoil permeability
        ''' <summary>
        ''' GetB returns this value for any H at or above zero and for demagnetizing fields weaker
        ''' than the first curve point.
        ''' </summary>
        Public Property Br_Tesla As Double                    ' Residual induction (T)
        Public Property BHmax_kJm3 As Double                  ' Energy product (kJ/m³)

        ' Temperature properties
        Public Property Conductivity As Double                ' Electrical conductivity (Siemens/m)
        Public Property CurieTemp_C As Double                 ' Curie temperature (°C)
        Public Property MaxOperatingTemp_C As Double          ' Maximum operating temp (°C)

        Public Property Source As String
        Public Property Notes As String
        Public Property ShowInGui As Boolean = True

        ' Thermal properties (used for denormalization)
        Public Property ThermalConductivity_WmK As Double?      ' Thermal conductivity (W/m·K)
        Public Property SpecificHeat_JkgK As Double?            ' Specific heat capacity (J/kg·K)
        Public Property Density_kgm3 As Double?                 ' Density (kg/m³)
        Public Property ThermalExpansion_ppm As Double?         ' Thermal expansion coefficient (ppm/°C)

        ' The actual curve points (stored separately in BHPoints table)
        ' For temperature-dependent curves, this contains all points from all temperatures
        Public Property BHPoints As New List(Of BHPoint)

        ' Temperature-dependent BH curves (key = temperature in °C)
        ' Used for magnets with multiple BH curves at different temperatures
        Public Property BHPointsByTemp As New SortedDictionary(Of Double, List(Of BHPoint))

        ''' <summary>
        ''' New instances start with a recoil permeability of 1.05 rather than zero.
        ''' </summary>
        Public Sub New()
            MuRec = 1.05
        End Sub

        ''' <summary>
        ''' Get effective Br at given temperature by extracting BarH=0 point from BH curve.
        ''' Br is defined as the B value where H=0 (residual induction at zero field).
        ''' Uses temperature interpolation between available curves.
        ''' </summary>
        Public Function GetBrAtTemp(temp As Double) As Double
            If BHPointsByTemp Is Nothing OrElse BHPointsByTemp.Count = 0 Then
                ' No temperature-dependent curves - return 0
                Return 0
            End If

            ' Get available temperatures
            Dim temps = BHPointsByTemp.Keys.ToList()

            ' Single temperature - use that curve's Br
            If temps.Count = 1 Then
                Dim curve = BHPointsByTemp(temps(0))
                ' Br is the maximum B value on the curve
                Return If(curve.Count > 0, curve.Max(Function(p) p.B), 0)
            End If

            ' Find bracketing temperatures for interpolation
            Dim tLow = temps.Where(Function(t) t <= temp).DefaultIfEmpty(temps.First).Max()
            Dim tHigh = temps.Where(Function(t) t >= temp).DefaultIfEmpty(temps.Last).Min()

            ' Get Br from each curve
            Dim BrLow = BHPointsByTemp(tLow).Max(Function(p) p.B)

            If tLow = tHigh Then
                ' Exact temperature match or beyond range
                Return BrLow
            End If

            Dim BrHigh = BHPointsByTemp(tHigh).Max(Function(p) p.B)

            ' Interpolate Br between curves
            Dim frac = (temp - tLow) / (tHigh - tLow)
            Return BrLow + frac * (BrHigh - BrLow)
        End Function

        ''' <summary>
        ''' Get interpolated B magnitude at temperature for a given H_magnitude.
        ''' This is used for operating point corrections where we need B at a specific
        ''' operating point location (H fixed), not just B at H=0.
        ''' </summary>
        Public Function GetBAtH(H_magnitude As Double, temp As Double) As Double
            If BHPointsByTemp Is Nothing OrElse BHPointsByTemp.Count = 0 Then
                Return 0
            End If

            Dim temps = BHPointsByTemp.Keys.ToList()

            If temps.Count = 1 Then
                Return InterpolateBAtH(BHPointsByTemp(temps(0)), H_magnitude)
            End If

            ' Find bracketing temperatures
            Dim tLow = temps.Where(Function(t) t <= temp).DefaultIfEmpty(temps.First).Max()
            Dim tHigh = temps.Where(Function(t) t >= temp).DefaultIfEmpty(temps.Last).Min()

            Dim BLow = InterpolateBAtH(BHPointsByTemp(tLow), H_magnitude)

            If tLow = tHigh Then
                Return BLow
            End If

            Dim BHigh = InterpolateBAtH(BHPointsByTemp(tHigh), H_magnitude)
            Dim frac = (temp - tLow) / (tHigh - tLow)
            Return BLow + frac * (BHigh - BLow)
        End Function

        ''' <summary>
        ''' Interpolate B value at given H_magnitude from a single BH curve (fourth quadrant data).
        ''' </summary>
        Private Shared Function InterpolateBAtH(points As List(Of BHPoint), H_magnitude As Double) As Double
            If points Is Nothing OrElse points.Count < 2 Then Return 0

            ' Points are sorted by H ascending
            ' We need to interpolate B at the given H_magnitude

            ' Below first point - constant B at Br
            If H_magnitude <= points(0).H Then Return points(0).B

            ' Beyond last point - constant B at approximately 0
            If H_magnitude >= points(points.Count - 1).H Then Return 0

            ' Interpolate within range
            For i As Integer = 1 To points.Count - 1
                If H_magnitude <= points(i).H Then
                    Dim t = (H_magnitude - points(i - 1).H) / (points(i).H - points(i - 1).H)
                    Return points(i - 1).B + t * (points(i).B - points(i - 1).B)
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Get B from H (for reverse magnetization - demagnetization region)
        ''' H is negative on the demagnetization branch, returns positive B
        ''' </summary>
        Public Function GetB(H As Double) As Double
            If H >= 0 Then Return Br_Tesla  ' At or past H=0, B=Br

            Dim Hmag = Math.Abs(H)
            ' If we have measured curve points, use interpolation
            If BHPoints.Count >= 2 Then
                ' Handle H below first point - return Br (full residual magnetization)
                If Hmag <= BHPoints(0).H Then
                    ' The stored Br_Tesla is returned here, not the B of the first curve point, so
                    ' the two can differ.
                    Return Br_Tesla
                End If

                For i = 1 To BHPoints.Count - 1
                    If Hmag <= BHPoints(i).H Then
                        Dim t = (Hmag - BHPoints(i - 1).H) / (BHPoints(i).H - BHPoints(i - 1).H)
                        Return BHPoints(i - 1).B + t * (BHPoints(i).B - BHPoints(i - 1).B)
                    End If
                Next
                ' Fields at or beyond the last measured point are treated as fully demagnetized.
                Return 0  ' Beyond Hc
            End If

            ' Fallback: linear demagnetization estimate if no measured data
            If Hc_Am > 0 Then
                ' Straight line from Br at H = 0 to zero at H = -Hc, floored at 0. Example: Br =
                ' 1.2 T, Hc = 900000 A/m and H = -300000 give 1.2 × (1 - 1/3) = 0.8 T.
                Return Math.Max(0, Br_Tesla * (1 - Hmag / Hc_Am))
            End If

            Return 0
        End Function

        ' Find operating point for permeance coefficient Pc (load line B = μ0·Pc·H)
        Public Function GetOperatingPoint(Pc As Double) As BHPoint
            Dim mu0 = 4 * Math.PI * 0.0000001
            ' Solve: H = Br / (Br/Hc + μ0·Pc)
            If Hc_Am > 0 Then
                ' This is the intersection of the straight fallback line B = Br(1 - |H|/Hc) with
                ' the load line B = μ0·Pc·|H|. Example: Br = 1.2, Hc = 900000 and Pc = 2 give |H|
                ' ≈ 1.2 / 3.8466e-6 ≈ 311960 A/m. Pc = 0 gives |H| = Hc.
                Dim H = Br_Tesla / (Br_Tesla / Hc_Am + mu0 * Pc)
                ' B is read back through GetB, so measured curve points, when present, set B. The
                ' result then need not lie exactly on the load line. With no curve, the example
                ' gives about 0.784 T on both lines.
                Return New BHPoint(-H, GetB(-H))  ' Negative H on demagnetization branch
            End If
            ' Without a positive coercivity no load line can be solved, so the magnet is reported
            ' at its remanence with zero field.
            Return New BHPoint(0, Br_Tesla)
        End Function
    End Class


End Namespace
