Option Strict Off
Option Explicit On

Namespace Calculations

    ''' <summary>LiBrXeCa coefficients: one group per magnet type (CYoke, Standard,
    ''' TPole) plus shared values. ApplyOverrides replaces any field named in the
    ''' overrides dictionary.</summary>
    Public Class LiCoefficientSet
        ''' <summary>
        ''' Default coefficients of the CYoke anchor law; in ComputeLiCurve NI95 = AnchorK *
        ''' Br^AnchorBrExp * sat^(AnchorSatExpA + AnchorSatExpB * ln Br), so the saturation exponent
        ''' itself moves with Br.
        ''' </summary>
        Public CYoke_AnchorK As Double = 126.2
        Public CYoke_AnchorBrExp As Double = -0.656
        Public CYoke_AnchorSatExpA As Double = 0.852
        Public CYoke_AnchorSatExpB As Double = -0.241
        ''' <summary>
        ''' CYoke sag exponent m = ShapeMA + ShapeMB * Br, floored at 0.5 by the caller; with Br =
        ''' 1.2, m = 3.613 - 2.117 = 1.496.
        ''' </summary>
        Public CYoke_ShapeMA As Double = 3.613
        Public CYoke_ShapeMB As Double = -1.764
        ''' <summary>
        ''' Standard uses no Br: NI95 = AnchorK * sat^AnchorSatExp, e.g. sat = 100 gives 13960 *
        ''' 100^-0.15, about 6997 A-turns.
        ''' </summary>
        Public Std_AnchorK As Double = 13960.0
        Public Std_AnchorSatExp As Double = -0.15
        Public Std_ShapeM As Double = 6.05
        ''' <summary>
        ''' TPole tanh-sigmoid inputs: x0 = X0A + X0B * sat, width w = WK * sat^WExp, and rho = RhoA
        ''' + RhoB * ppod before clamping.
        ''' </summary>
        Public TPole_X0A As Double = 4.2156
        Public TPole_X0B As Double = -0.054717
        Public TPole_WK As Double = 21837.0
        Public TPole_WExp As Double = -0.6694
        Public TPole_RhoA As Double = 0.0664
        Public TPole_RhoB As Double = 0.008801
        ''' <summary>
        ''' Fractional inductance drop that defines the anchor point; 0.05 makes NI95 the
        ''' ampere-turns where L falls to 95% of L0 in both model forms.
        ''' </summary>
        Public SagFrac As Double = 0.05
        ''' <summary>
        ''' Upper bound on u = NI/NI95 for the PowerSag form; above it the curve holds flat and
        ''' ValidityNI is UMax * NI95.
        ''' </summary>
        Public UMax As Double = 1.2

        ''' <summary>
        ''' Keys not listed below are ignored without error, and a Nothing dictionary leaves every
        ''' default in place.
        ''' </summary>
        Public Sub ApplyOverrides(dbOverrides As Dictionary(Of String, Double))
            If dbOverrides Is Nothing Then Return
            For Each kv As KeyValuePair(Of String, Double) In dbOverrides
                Select Case kv.Key
                    Case "CYoke.AnchorK" : CYoke_AnchorK = kv.Value
                    Case "CYoke.AnchorBrExp" : CYoke_AnchorBrExp = kv.Value
                    Case "CYoke.AnchorSatExpA" : CYoke_AnchorSatExpA = kv.Value
                    Case "CYoke.AnchorSatExpB" : CYoke_AnchorSatExpB = kv.Value
                    Case "CYoke.ShapeMA" : CYoke_ShapeMA = kv.Value
                    Case "CYoke.ShapeMB" : CYoke_ShapeMB = kv.Value
                    Case "Standard.AnchorK" : Std_AnchorK = kv.Value
                    Case "Standard.AnchorSatExp" : Std_AnchorSatExp = kv.Value
                    Case "Standard.ShapeM" : Std_ShapeM = kv.Value
                    Case "TPole.X0A" : TPole_X0A = kv.Value
                    Case "TPole.X0B" : TPole_X0B = kv.Value
                    Case "TPole.WK" : TPole_WK = kv.Value
                    Case "TPole.WExp" : TPole_WExp = kv.Value
                    Case "TPole.RhoA" : TPole_RhoA = kv.Value
                    Case "TPole.RhoB" : TPole_RhoB = kv.Value
                    Case "Shared.SagFrac" : SagFrac = kv.Value
                    Case "Shared.UMax" : UMax = kv.Value
                End Select
            Next
        End Sub
    End Class

    '==============================================================================
    ' LiBrXeCa analytical L(NI) model. Converts L0, turns and sat% into a
    ' magnetising-inductance curve L(NI) over NIAid.
    ' CYoke/Standard build the PowerSag form; TPole builds the TanhSigmoid form.
    '==============================================================================
    Public Module LiModel

        Public Function ComputeLiCurve(topology As String, l0mH As Double,
                                       turns As Integer, satPct As Double,
                                       brUsed As Double, ppodMm As Double,
                                       niMax As Double, nPoints As Integer,
                                       Optional niMin As Double = 0,
                                       Optional coefs As LiCoefficientSet = Nothing) As LiModelResult

            ' Topology and L0 are recorded before validation, so a result returned with only an
            ' error still shows what was requested.
            Dim res As New LiModelResult() With {.Topology = topology, .L0_mH = l0mH}
            If coefs Is Nothing Then coefs = New LiCoefficientSet()

            ' Checks run in a fixed order and stop at the first failure, so only one error message
            ' is ever reported.
            If l0mH <= 0 Then
                res.ErrorMessage = "L0 must be > 0 (run the Le path first)."
                Return res
            End If
            If turns <= 0 Then
                res.ErrorMessage = "Turns must be > 0."
                Return res
            End If
            If satPct <= 0 Then
                res.ErrorMessage = "Saturation % must be > 0 (run BH first)."
                Return res
            End If
            If niMax <= 0 Then
                res.ErrorMessage = "NI max must be > 0."
                Return res
            End If
            ' The sweep always starts at or below zero; a positive niMin is pulled down to 0
            ' rather than rejected.
            If niMin > 0 Then niMin = 0
            ' At least two points keeps the step divisor nPoints - 1 non-zero in both builders.
            If nPoints < 2 Then nPoints = 2

            Select Case topology
                Case "CYoke"
                    ' Br must be positive because the CYoke anchor takes Br to a power and its
                    ' natural log.
                    If brUsed <= 0 Then
                        res.ErrorMessage = "Br Used must be > 0 for CYoke (run BH first)."
                        Return res
                    End If
                    Dim k95 As Double = coefs.CYoke_AnchorK * Math.Pow(brUsed, coefs.CYoke_AnchorBrExp) _
                                          * Math.Pow(satPct, coefs.CYoke_AnchorSatExpA + coefs.CYoke_AnchorSatExpB * Math.Log(brUsed))
                    Dim mSh As Double = coefs.CYoke_ShapeMA + coefs.CYoke_ShapeMB * brUsed
                    If mSh < 0.5 Then mSh = 0.5
                    BuildPowerSag(res, coefs, l0mH, turns, k95, mSh, niMin, niMax, nPoints)
                ' Standard ignores brUsed and ppodMm; topology names must match exactly.
                Case "Standard"
                    Dim k95 As Double = coefs.Std_AnchorK * Math.Pow(satPct, coefs.Std_AnchorSatExp)
                    BuildPowerSag(res, coefs, l0mH, turns, k95, coefs.Std_ShapeM, niMin, niMax, nPoints)
                Case "TPole"
                    If ppodMm <= 0 Then
                        res.ErrorMessage = "PPOD must be > 0 for TPole."
                        Return res
                    End If
                    BuildTanhSigmoid(res, coefs, l0mH, turns, satPct, ppodMm, niMin, niMax, nPoints)
                Case Else
                    res.ErrorMessage = $"Unknown topology '{topology}' - expected Standard, TPole, or CYoke."
                    Return res
            End Select

            Return res
        End Function

        ' Shared power-law + sag model used by CYoke and Standard:
        '   NI95 = anchor law of sat (and Br for CYoke)
        '   L(NI) = L0 * (1 - sag * u^m), u = NI/NI95
        '   flat past u = UMax.
        Private Sub BuildPowerSag(res As LiModelResult, coefs As LiCoefficientSet,
                                  l0mH As Double, turns As Integer, ni95 As Double,
                                  m As Double, niMin As Double, niMax As Double, nPoints As Integer)
            ' A non-positive, NaN or infinite anchor, e.g. from extreme overrides, stops the build
            ' before any points are added.
            If ni95 <= 0 OrElse Double.IsNaN(ni95) OrElse Double.IsInfinity(ni95) Then
                res.ErrorMessage = $"Anchor law produced invalid NI95 = {ni95}."
                Return
            End If
            res.ModelForm = "PowerSag"
            res.NI95_At = ni95
            res.I95_A = ni95 / turns
            ' With UMax 1.2 and NI95 7000, the model is valid to 8400 A-turns, and Clamped is set
            ' if niMax goes past that.
            res.ValidityNI_At = coefs.UMax * ni95
            res.Clamped = (niMax > res.ValidityNI_At)

            ' Value where the curve meets the flat part at u = UMax; with m = 6.05, 1.2^6.05 is
            ' about 3.01, so lFlat is about 0.85 * L0.
            Dim lFlat As Double = l0mH * (1.0 - coefs.SagFrac * Math.Pow(coefs.UMax, m))
            For i As Integer = 0 To nPoints - 1
                ' Even spacing: niMin 0, niMax 1000 and 5 points give 0, 250, 500, 750, 1000.
                Dim ni As Double = niMin + (niMax - niMin) * i / (nPoints - 1)
                Dim l As Double
                ' Zero and negative drive map to L0, which also keeps Math.Pow off negative bases
                ' with fractional m.
                If ni <= 0 Then
                    l = l0mH
                Else
                    Dim u As Double = ni / ni95
                    If u <= coefs.UMax Then
                        ' At u = 1 this gives L0 * (1 - SagFrac) = 0.95 * L0, which is the anchor.
                        l = l0mH * (1.0 - coefs.SagFrac * Math.Pow(u, m))
                    Else
                        l = lFlat
                    End If
                End If
                res.Curve.Add(New LiCurvePoint() With {.NIAid_At = ni, .ICoil_A = ni / turns, .L_mH = l})
            Next
            res.Success = True
        End Sub

        ' TPole inverse tanh-sigmoid:
        '   x0 = a + b*sat ; w = k*sat^q ; bx = -x0*w ; rho = c + d*ppod (clamped to [0.2, 0.65])
        '   L0z = L0 / ( (1+rho)/(1-rho) + tanh x0 )
        '   NI95 = -bx - w*atanh( tanh x0 - sag*L0/L0z )
        '   L(NI) = L0 + L0z * ( tanh((-NI-bx)/w) - tanh x0 )
        Private Sub BuildTanhSigmoid(res As LiModelResult, coefs As LiCoefficientSet,
                                     l0mH As Double, turns As Integer, satPct As Double,
                                     ppodMm As Double, niMin As Double, niMax As Double, nPoints As Integer)
            Dim x0 As Double = coefs.TPole_X0A + coefs.TPole_X0B * satPct
            Dim w As Double = coefs.TPole_WK * Math.Pow(satPct, coefs.TPole_WExp)
            Dim bx As Double = -x0 * w
            Dim rho As Double = coefs.TPole_RhoA + coefs.TPole_RhoB * ppodMm
            ' rho is held to [0.2, 0.65]; ppod 20 gives 0.0664 + 0.176 = 0.242, inside the range.
            If rho < 0.2 Then rho = 0.2
            If rho > 0.65 Then rho = 0.65

            Dim rat As Double = (1.0 + rho) / (1.0 - rho)
            ' Scale chosen so the depth of the curve, L0z * (1 + tanh x0), stays a fixed share of
            ' L0 set by rho.
            Dim l0z As Double = l0mH / (rat + Math.Tanh(x0))
            If l0z <= 0 OrElse Double.IsNaN(l0z) OrElse Double.IsInfinity(l0z) Then
                res.ErrorMessage = $"TPole scale invalid (x0={x0:F3}, rho={rho:F3})."
                Return
            End If

            res.ModelForm = "TanhSigmoid"
            ' TPole reports the whole requested sweep as valid and leaves Clamped unset.
            res.ValidityNI_At = niMax

            ' NI95 anchor: position at the 95% sag point, so the 0.95 line hits it.
            Dim arg As Double = Math.Tanh(x0) - coefs.SagFrac * l0mH / l0z
            ' atanh exists only on the open interval (-1, 1); outside it the curve never reaches
            ' the 95% level.
            If arg > -1.0 AndAlso arg < 1.0 Then
                res.NI95_At = -bx - w * Atanh(arg)
                res.I95_A = res.NI95_At / turns
            Else
                ' With no crossing, NI95 is reported as 0 and I95_A keeps its earlier value.
                res.NI95_At = 0
            End If

            For i As Integer = 0 To nPoints - 1
                Dim ni As Double = niMin + (niMax - niMin) * i / (nPoints - 1)
                ' Since -bx/w = x0, NI = 0 gives tanh x0 - tanh x0 and L = L0. Negative NI is not
                ' clamped here, so it lifts L above L0.
                Dim l As Double = l0mH + l0z * (Math.Tanh((-ni - bx) / w) - Math.Tanh(x0))
                res.Curve.Add(New LiCurvePoint() With {.NIAid_At = ni, .ICoil_A = ni / turns, .L_mH = l})
            Next
            res.Success = True
        End Sub

        ''' <summary>
        ''' Inverse hyperbolic tangent from its log form; callers pass only |x| &lt; 1, so the log
        ''' argument stays positive and finite.
        ''' </summary>
        Private Function Atanh(x As Double) As Double
            Return 0.5 * Math.Log((1.0 + x) / (1.0 - x))
        End Function

    End Module

End Namespace
