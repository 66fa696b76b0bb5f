Namespace Calculations
Public Module MotorCalculations_LeAC

    ''' <summary>
    ''' Reconstruct the terminal Le(f) from a fitted model.
    ''' Each iron branch (R_b in parallel with L_b) is added to the copper
    ''' baseline L_e_H / R_e_ohm. It contributes an inductive part and a
    ''' resistive part, and both depend on frequency.
    ''' </summary>
    Public Function ComputeLeAcCurve(ByVal params As LeAcModelParams,
                                     ByVal freqList_Hz As List(Of Double)) _
                                     As List(Of LeAcPoint)
        ' Returns an empty list, not Nothing, when either input is missing, so callers can iterate
        ' the result without a null check.
        Dim curve As New List(Of LeAcPoint)
        If params Is Nothing OrElse freqList_Hz Is Nothing Then Return curve

        For Each f As Double In freqList_Hz
            ' Each frequency is evaluated on its own, so the output has one point per input
            ' frequency in the same order, including duplicates. At f = 0 every branch adds its
            ' full L_b and no resistance.
            Dim omega As Double = 2.0 * Math.PI * f
            ' Each branch contributes
            '   Delta_L(omega) = L_b * R_b^2 / (R_b^2 + (omega*L_b)^2)
            '   Delta_R(omega) = (omega*L_b)^2 * R_b / (R_b^2 + (omega*L_b)^2)
            ' Delta_L equals L_b at DC and falls towards 0 at high f.
            Dim L_eff As Double = params.L_e_H
            ' The copper baseline is the starting value and branches only add to it, so with no
            ' branches the curve is flat at L_e_H and R_e_ohm.
            Dim R_L As Double   = params.R_e_ohm
            If params.Branches IsNot Nothing Then
                For Each b As LeAcBranch In params.Branches
                    Dim wL As Double = omega * b.L_H
                    Dim den As Double = b.R_ohm * b.R_ohm + wL * wL
                    ' A branch with R_b = 0 and either omega or L_b zero gives den = 0 and is
                    ' skipped rather than divided by. With R_b = 0 and wL > 0 the branch adds
                    ' nothing.
                    If den > 0.0 Then
                        ' Worked point: where omega*L_b = R_b, den = 2*R_b^2, so the branch adds
                        ' L_b/2 to the inductance and R_b/2 to the resistance.
                        L_eff += b.L_H * b.R_ohm * b.R_ohm / den
                        R_L   += wL * wL * b.R_ohm / den
                    End If
                Next
            End If
            curve.Add(New LeAcPoint With {
                .Frequency_Hz = f,
                .L_eff_H = L_eff,
                .R_L_ohm = R_L
            })
        Next
        Return curve
    End Function

    ''' <summary>Skin depth in metres for a given conductivity (MS/m) and
    ''' relative permeability. Used to size iron-branch R values in
    ''' ComputeLrNFromGeometry.</summary>
    Private Function SkinDepth_m(ByVal f_Hz As Double,
                                 ByVal sigma_MSm As Double,
                                 ByVal mu_r As Double) As Double
        ' A zero or negative frequency returns 1 m instead of dividing by zero. sigma and mu_r are
        ' not guarded here; ComputeLrNFromGeometry replaces non-positive values before it calls
        ' this.
        If f_Hz <= 0.0 Then Return 1.0
        Dim omega As Double = 2.0 * Math.PI * f_Hz
        Dim mu As Double    = mu_r * 4.0 * Math.PI * 1.0E-7
        Dim sigma As Double = sigma_MSm * 1.0E6
        ' delta = sqrt(2/(omega*mu*sigma)), with MS/m converted to S/m. For example, 100 Hz, 6.99
        ' MS/m and mu_r 1000 give about 0.60 mm; at 2 kHz the depth is sqrt(20) times smaller,
        ' about 0.13 mm.
        Return Math.Sqrt(2.0 / (omega * mu * sigma))
    End Function

    ''' <summary>
    ''' Builds a preliminary LeLr-n model from geometry WITHOUT any
    ''' impedance-magnitude fitting:
    '''   R_e_ohm   = 0
    '''   L_DC_H    = DC inductance from the regression (scaled by turns)
    '''   L_e_H     = 0.2844 * L_DC_H
    '''   branches  = share the remaining L_DC_H - L_e_H; R is sized from
    '''               corner frequencies or from a skin-depth model.
    '''
    ''' topology: "Standard" or "TPole" (geometry family for L_DC_H).
    ''' </summary>
    Public Function ComputeLrNFromGeometry(ByVal geom As LeGeometry,
                                           ByVal MGOD_mm As Double,
                                           ByVal sigma_steel_MSm As Double,
                                           ByVal mu_r_steel As Double,
                                           ByVal modelOrder As Integer,
                                           Optional ByVal topology As String = "Standard",
                                           Optional ByVal TPSD_mm As Double = 0) _
                                           As LeAcModelParams
        ' The geometry fields are passed positionally as F, M, P, BPTH and WH. An unrecognised
        ' topology string makes the result 0, which sends control to the fallback below.
        Dim LDC_H As Double = ComputeLDC_v4_H(geom.FPTH, geom.MGTH, geom.PPEX,
                                               geom.BPTH, geom.CoilHeight,
                                               TPSD_mm, topology)
        If LDC_H > 0.0 AndAlso geom.NTurns > 0 Then
            ' The regression value is scaled by the square of the turns ratio to 100: 200 turns
            ' multiplies it by 4 and 50 turns by 0.25. A non-positive turn count leaves it
            ' unscaled.
            LDC_H *= (geom.NTurns / 100.0) ^ 2   ' normalize to n=100 reference
        End If

        ' Also reached when the regression returned 0 because the topology was unknown.
        If LDC_H <= 0.0 Then
            ' Fallback: size from the existing Le calculation. Only a nonzero
            ' L_DC_H is needed to anchor the branches.
            Dim r As LeResult = MotorCalculations_Le.ComputeLe(geom, 0.0, 0.0,
                                                               1, 0.2)
            ' If ComputeLe gives nothing usable, 2 mH is assumed, so the result is 0.1872 times
            ' its first Le value, or 0.3744 mH. This path gets no turns scaling.
            LDC_H = If(r IsNot Nothing AndAlso r.Le_H IsNot Nothing AndAlso
                       r.Le_H.Length > 0, r.Le_H(0), 2.0 * 0.001) * 0.1872
        End If

        Dim L_e_H As Double = LDC_H * 0.2844
        ' For positive LDC_H this is 0.7156*LDC_H. The branch fractions in each case below sum to
        ' 1, so L_e_H plus all branch inductances equals LDC_H at DC.
        Dim L_ROT_H As Double = Math.Max(LDC_H - L_e_H, 0.0)

        ' Non-positive material inputs are replaced before any skin-depth call, which keeps
        ' SkinDepth_m from dividing by zero.
        If sigma_steel_MSm <= 0.0 Then sigma_steel_MSm = 6.99
        If mu_r_steel     <= 0.0 Then mu_r_steel     = 1000.0

        ' Reciprocal of the conductivity in S/m; only order 3 uses it.
        Dim Res_ohm_per_H As Double = 1.0 / (sigma_steel_MSm * 1.0E6)

        Dim p As New LeAcModelParams With {
            .R_e_ohm = 0.0,
            .L_e_H   = L_e_H,
            .L_DC_H  = LDC_H
        }

        ' Orders 2 and 4 set each R from a chosen corner frequency, R = L*2*pi*f_c. Order 3
        ' derives R from geometry and skin depth.
        Select Case modelOrder
            Case 2
                Dim L1 As Double = L_ROT_H
                ' Corner at 300 Hz: L_ROT_H = 1 mH gives R1 ≈ 1.885 ohm.
                Dim R1 As Double = L1 * (2.0 * Math.PI * 300.0)
                p.Branches.Add(New LeAcBranch With {.Name = "bulk_iron",
                                                    .R_ohm = R1, .L_H = L1})
            Case 3
                ' Inner iron (pole, skin depth at 100 Hz) and outer iron
                ' (front plate, skin depth at 2 kHz).
                Dim poleDiameter_m As Double = geom.PPOD / 1000.0
                ' Heights and thicknesses are floored at 0.1 mm before conversion so the R
                ' denominators cannot reach zero; PPOD is not floored.
                Dim poleHeight_m  As Double = Math.Max(geom.MGTH, 0.1) / 1000.0
                Dim in_wetted_S   As Double = Math.PI * poleDiameter_m
                Dim delta100      As Double = SkinDepth_m(100.0, sigma_steel_MSm, mu_r_steel)
                Dim L1 As Double = L_ROT_H * 0.45   ' ~45 % of L_ROT_H
                ' R1 grows with the pole circumference, falls with skin depth and pole height, and
                ' is then multiplied by 283.
                Dim R1 As Double = Res_ohm_per_H * in_wetted_S / (delta100 * poleHeight_m) * 283.0

                Dim FPID_m    As Double  = geom.FPID / 1000.0
                ' MGOD_mm sets the outer diameter only when it exceeds FPID; otherwise twice FPID
                ' is used.
                Dim outerD_m  As Double  = If(MGOD_mm > geom.FPID,
                                              MGOD_mm / 1000.0, FPID_m * 2.0)
                Dim FPTH_m    As Double  = Math.Max(geom.FPTH, 0.1) / 1000.0
                ' Pi times the mean of the inner and outer diameters.
                Dim in_wetted_L As Double = Math.PI * (FPID_m + outerD_m) / 2.0
                Dim delta02     As Double = SkinDepth_m(2000.0, sigma_steel_MSm,
                                                        mu_r_steel)
                ' Taken from FPTH in millimetres, not FPTH_m; R2 scales with this value to the
                ' power 1.55.
                Dim vol_outer As Double = geom.FPTH / 8.0
                ' Inner iron ~45% of L_ROT_H, outer iron ~55%.
                Dim R2        As Double  = Res_ohm_per_H * in_wetted_L /
                                           (delta02 * FPTH_m) * 247.0 *
                                           vol_outer ^ 1.55

                p.Branches.Add(New LeAcBranch With {.Name = "iron_inner",
                                                    .R_ohm = R1, .L_H = L1})
                Dim L3_dom     As Double = L_ROT_H * 0.55
                p.Branches.Add(New LeAcBranch With {.Name = "iron_outer",
                                                    .R_ohm = R2, .L_H = L3_dom})
            Case 4
                ' Corner frequencies R/(2*pi*L) at 60 Hz, 600 Hz and 6 kHz.
                Dim L1 As Double = L_ROT_H * 0.32
                Dim L2 As Double = L_ROT_H * 0.38
                Dim L3 As Double = L_ROT_H * 0.30
                Dim R1 As Double = L1 * (2.0 * Math.PI * 60.0)
                Dim R2 As Double = L2 * (2.0 * Math.PI * 600.0)
                Dim R3 As Double = L3 * (2.0 * Math.PI * 6000.0)
                p.Branches.Add(New LeAcBranch With {.Name = "iron_lf",
                                                    .R_ohm = R1, .L_H = L1})
                p.Branches.Add(New LeAcBranch With {.Name = "iron_mid",
                                                    .R_ohm = R2, .L_H = L2})
                p.Branches.Add(New LeAcBranch With {.Name = "iron_hf",
                                                    .R_ohm = R3, .L_H = L3})
            Case Else
                ' Any order other than 2, 3 or 4 is rebuilt as order 3 from the same inputs. Order
                ' 3 is handled, so the recursion is one level deep, but the geometry regression
                ' runs again.
                Return ComputeLrNFromGeometry(geom, MGOD_mm, sigma_steel_MSm,
                                              mu_r_steel, 3, topology, TPSD_mm)
        End Select
        Return p
    End Function

    ''' <summary>Helper producing a log-spaced frequency array for display/fit.</summary>
    Public Function LogSpacedFrequencies(ByVal fMin_Hz As Double,
                                         ByVal fMax_Hz As Double,
                                         ByVal nPts As Integer) As List(Of Double)
        Dim result As New List(Of Double)
        ' Fewer than two points returns just fMin_Hz, because the spacing below divides by nPts -
        ' 1.
        If nPts < 2 Then
            result.Add(fMin_Hz)
            Return result
        End If
        For i As Integer = 0 To nPts - 1
            Dim t As Double = i / CDbl(nPts - 1)
            ' Each point is fMin*(fMax/fMin)^t with t running from 0 to 1, so both ends are exact.
            ' For example, 20 to 20000 Hz with 4 points gives 20, 200, 2000 and 20000.
            result.Add(fMin_Hz * (fMax_Hz / fMin_Hz) ^ t)
        Next
        Return result
    End Function

    ' -------- LDC4 refinement (copy of MotorCalculations_Le.ComputeLDC_v4_H
    ' --- kept private so the existing one does not need to become public) --
    Private Function ComputeLDC_v4_H(ByVal F As Double, ByVal M As Double,
                                     ByVal P As Double, ByVal BPTH As Double,
                                     ByVal WH As Double, ByVal TPSD As Double,
                                     ByVal topology As String) As Double
        ' Topology matching ignores case; any other string, or Nothing, returns 0.
        If String.Equals(topology, "Standard", StringComparison.OrdinalIgnoreCase) Then
            ' Standard centres BPTH at 15 and WH at 25 before the quadratic polynomial with
            ' interaction terms. The polynomial is exponentiated and divided by 1000.
            Dim B As Double = BPTH - 15
            Dim C As Double = WH - 25
            Dim result As Double = Math.Exp(0.49736876675360453 + (0.05078380136452786 * F) + (-0.00012651258095740288 * F * F) + (-0.02273184794107994 * M) + 0.00032271733839540564 * M * M + 0.07511992094684802 * P + -0.0022695356060379174 * P * P + 0.0010889315955127526 * B + -2.1558922656868133E-05 * B * B + -0.014780213780384258 * C + 0.0003965535533083798 * C * C + 0.000042083760132471036 * F * M + -0.0015084503267432483 * F * P + -0.00008539533175775208 * M * P + 0.00006764347010286662 * B * P + -0.0004029853525644513 * C * P + 0.000027543284475535752 * B * C) / 1000
            Return result
        ElseIf String.Equals(topology, "TPole", StringComparison.OrdinalIgnoreCase) Then
            ' A TPSD of 0 or less is taken as 25, which makes the centred term 0 and drops TPSD
            ' out. BPTH and WH are unused in this branch.
            Dim adjustedTPSD As Double = If(TPSD > 0, TPSD, 25) - 25
            Dim result As Double = Math.Exp(0.47360811507272566 + (0.04838245806024917 * F) + (-0.0000951591271063768 * F * F) + (-0.023249738962040238 * M) + (0.00030172501655465053 * M * M) + (0.0714671109076265 * P) + (-0.002076650537784952 * P * P) + (0.0034680544143296205 * adjustedTPSD) + (-0.00013414703206381023 * adjustedTPSD * adjustedTPSD) + (0.000057975227839132855 * F * M) + (-0.0012023060972005091 * F * P) + (0.00005612289830581918 * M * P) + (0.000017860423637201797 * F * adjustedTPSD) + (0.000025236365580957187 * M * adjustedTPSD) + (-0.000131224005420852 * P * adjustedTPSD)) / 1000
            Return result
        Else
            Return 0.0
        End If
    End Function

End Module
End Namespace
