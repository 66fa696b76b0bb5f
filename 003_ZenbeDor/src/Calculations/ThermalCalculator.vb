Namespace Calculations

    ''' <summary>
    ''' 7-Node RC Thermal Network for loudspeaker driver heatsinking analysis.
    ''' All units explicit: Celsius, Watts, Ohm, kg, J, W/K.
    ''' </summary>
    Public Class ThermalCalculator

#Region "Physical constants used internally"
        ''' <summary>
        ''' Lower bound in metres on the per-side clearance that feeds the gap convection
        ''' coefficient. A coil that fills the gap therefore cannot push that coefficient toward
        ''' infinity.
        ''' </summary>
        Private Const H_GAP_CLEARANCE_FLOOR_M As Double = 0.0001
        Private Const GAP_AIRFLOW_FACTOR As Double = 4.0
        ''' <summary>
        ''' Convection coefficient for the basket's outer surface. It is used only when no
        ''' basket-to-ambient override is supplied.
        ''' </summary>
        Private Const H_EXTERIOR_WM2K As Double = 12.0
        ''' <summary>
        ''' Area-specific contact resistance. Dividing it by a joint area gives the
        ''' backplate-to-basket and frontplate-to-basket resistances.
        ''' </summary>
        Private Const R_CONTACT_M2KW As Double = 0.001
        ''' <summary>
        ''' Conductivities for conduction through half the winding build and through the air column
        ''' under the pole.
        ''' </summary>
        Private Const K_WINDING_BUNDLE_WMK As Double = 0.5
        Private Const K_AIR_WMK As Double = 0.026
        ''' <summary>
        ''' Copper properties that turn a coil mass or winding volume into the coil heat capacity
        ''' Cth1.
        ''' </summary>
        Private Const CP_CU_JKgK As Double = 385.0
        Private Const RHO_CU_Kgm3 As Double = 8960.0
        ''' <summary>
        ''' Iteration cap and stopping tolerance, in kelvin of coil-temperature change between
        ''' passes. They matter only in voltage-driven mode.
        ''' </summary>
        Private Const MAX_ITER As Integer = 50
        Private Const CONVERGE_K As Double = 0.01
#End Region

        ''' <summary>
        ''' Builds capacities and resistances from geometry, then solves the steady 7-node network,
        ''' repeating the solve while resistance tracks coil temperature. Errors are caught and
        ''' returned in ErrorMessage rather than thrown.
        ''' </summary>
        Public Function Calculate(inp As ThermalInputs) As ThermalResults
            Dim res As New ThermalResults()
            res.T_Ambient = inp.T_Ambient_C
            res.Re_Cold_Ohm = inp.Re_Cold_Ohm

            Try
                ' Every geometric input is a diameter in metres. Below, areas use either these
                ' halved radii or the diameters directly.
                Dim rCore As Double = inp.VCID_m / 2.0
                Dim rFormerOut As Double = rCore + inp.FormerThickness_m
                Dim rPoleOuter As Double = inp.PoleOD_m / 2.0
                Dim rFrontIn As Double = inp.FrontplateID_m / 2.0
                Dim rMagIn As Double = inp.MagnetOD_m / 2.0
                Dim rMagOut As Double = inp.MagnetID_m / 2.0
                Dim rBPOut As Double = inp.BackplateOD_m / 2.0
                Dim rBasketOut As Double = inp.BasketOD_m / 2.0

                ' Exchange areas are π·D·h cylinders for the coil, former and gap faces, discs for
                ' the pole and backplate, and an annulus for the magnet. Aexch23 spans the taller
                ' of the coil and the gap.
                Dim Aexch12 As Double = Math.PI * inp.VCID_m * inp.CoilHeight_m
                Dim Aexch23 As Double = Math.PI * (inp.VCID_m + 2 * inp.FormerThickness_m) * Math.Max(inp.CoilHeight_m, inp.GapHeight_m)
                Dim Aexch34 As Double = Math.PI * rPoleOuter * rPoleOuter
                Dim Aexch25 As Double = Math.PI * inp.FrontplateID_m * inp.GapHeight_m
                Dim Aexch4_magnet As Double = Math.PI * (rMagIn * rMagIn - rMagOut * rMagOut)
                Dim Aexch56 As Double = Math.PI * rBPOut * rBPOut
                Dim Aexch_FP As Double = Math.PI * inp.FrontplateOD_m * inp.FrontplateThickness_m
                Dim Ahot As Double = Math.PI * inp.BasketOD_m * inp.BasketHeight_m + Math.PI * rBasketOut * rBasketOut

                ' Each area is floored at 1e-6 m², so zero or negative geometry never divides by
                ' zero in the resistances below.
                Aexch12 = Math.Max(Aexch12, 0.000001)
                Aexch23 = Math.Max(Aexch23, 0.000001)
                Aexch34 = Math.Max(Aexch34, 0.000001)
                Aexch25 = Math.Max(Aexch25, 0.000001)
                Aexch4_magnet = Math.Max(Aexch4_magnet, 0.000001)
                Aexch56 = Math.Max(Aexch56, 0.000001)
                Aexch_FP = Math.Max(Aexch_FP, 0.000001)
                Ahot = Math.Max(Ahot, 0.000001)

                Dim Cth1, Cth2, Cth3, Cth4, Cth5, CthBasket As Double
                ' The coil heat capacity has three sources in priority order: an explicit mass,
                ' then wire length times cross-section, then 60% of the winding annulus volume,
                ' each at copper density. Cth1 holds kilograms until the specific heat is applied.
                If inp.CoilMass_kg > 0 Then
                    Cth1 = inp.CoilMass_kg
                ElseIf inp.Wire_OhmPerM > 0 AndAlso inp.Wire_Diameter_m > 0 Then
                    ' Example: 6 Ω at 0.05 Ω/m gives 120 m of wire. A 0.2 mm wire has area 3.14e-8
                    ' m², so the volume is 3.77e-6 m³ and the mass 0.0338 kg, which is about 13
                    ' J/K.
                    Dim len As Double = inp.Re_Cold_Ohm / inp.Wire_OhmPerM
                    Dim wireArea As Double = Math.PI / 4.0 * inp.Wire_Diameter_m ^ 2
                    Cth1 = len * wireArea * RHO_CU_Kgm3
                Else
                    Cth1 = Math.PI * inp.VCID_m * inp.WindingBuild_m * inp.CoilHeight_m * RHO_CU_Kgm3 * 0.6
                End If
                ' Every capacity is floored at 1 J/K, so the time constants and the
                ' capacity-weighted average below never see zero.
                Cth1 = Math.Max(Cth1 * CP_CU_JKgK, 1.0)

                ' The former, magnet, backplate and frontplate capacities are volume × density ×
                ' specific heat from the inputs. The basket uses its given mass.
                Cth2 = Math.Max(Math.PI * inp.VCID_m * inp.FormerThickness_m * inp.CoilHeight_m * inp.rho_former_kgm3 * inp.cp_former_JkgK, 1.0)
                Cth3 = Math.Max(Aexch4_magnet * inp.MagnetThickness_m * inp.rho_magnet_kgm3 * inp.cp_magnet_JkgK, 1.0)
                Cth4 = Math.Max(Math.PI * rBPOut * rBPOut * inp.BackplateThickness_m * inp.rho_steel_kgm3 * inp.cp_steel_JkgK, 1.0)
                Cth5 = Math.Max(Math.PI * (rMagIn ^ 2 - rFrontIn ^ 2) * inp.FrontplateThickness_m * inp.rho_steel_kgm3 * inp.cp_steel_JkgK, 1.0)
                CthBasket = Math.Max(inp.BasketMass_kg * inp.cp_basket_JkgK, 1.0)

                ' Lgap is the radial space between the frontplate bore and the pole, or zero if
                ' they overlap. The clearance is what remains after the former and winding, at
                ' least 0.2 mm, then halved per side.
                Dim Lgap As Double = Math.Max(rFrontIn - rPoleOuter, 0.0)
                Dim gapClearance As Double = Math.Max(Math.Max(Lgap - inp.FormerThickness_m - inp.WindingBuild_m, 0.0002) / 2.0, H_GAP_CLEARANCE_FLOOR_M)
                ' The gap coefficient is inversely proportional to clearance. For example, 1 mm
                ' Lgap − 0.1 mm former − 0.5 mm build = 0.4 mm, halved to 0.2 mm, gives 520. It
                ' serves as h in the 1/(h·A) form for the three gap-facing paths.
                Dim Aexch_gap As Double = 0.104 / gapClearance

                ' R01 is two conduction steps in series, half the winding build and the full
                ' former thickness, both over the coil's bore area.
                Dim R_winding As Double = (inp.WindingBuild_m / 2.0) / (K_WINDING_BUNDLE_WMK * Aexch12)
                Dim R_former As Double = inp.FormerThickness_m / (inp.k_former_WmK * Aexch12)
                Dim R01_K_W As Double = R_winding + R_former
                Dim R12_K_W As Double = 1.0 / (Aexch_gap * Aexch23)
                ' R14 is still-air conduction across the gap height over the pole disc.
                Dim R14_K_W As Double = inp.GapHeight_m / (K_AIR_WMK * Aexch34)
                Dim R23_K_W As Double = 1.0 / (Aexch_gap * Aexch34)
                Dim R25_K_W As Double = 1.0 / (Aexch_gap * Aexch25)
                Dim R34_K_W As Double = inp.MagnetThickness_m / (inp.k_magnet_WmK * Aexch4_magnet)
                ' The steel-to-basket joints use the backplate disc and the frontplate rim as
                ' contact areas.
                Dim R46_K_W As Double = R_CONTACT_M2KW / Aexch56
                Dim R56_K_W As Double = R_CONTACT_M2KW / Aexch_FP
                Dim R6amb_K_W As Double
                ' A supplied override replaces the convection estimate over the basket's side and
                ' end area.
                If inp.R_basket_ambient_Override_KW IsNot Nothing Then
                    R6amb_K_W = inp.R_basket_ambient_Override_KW.Value
                Else
                    R6amb_K_W = 1.0 / (H_EXTERIOR_WM2K * Ahot)
                End If

                ' The resistances are stored before the solve, so they are reported even if the
                ' solve throws.
                res.R_CoilToFormer_KW = R01_K_W
                res.R_FormerToGap_KW = R12_K_W
                res.R_FormerToBP_KW = R14_K_W
                res.R_GapToMagnet_KW = R23_K_W
                res.R_GapToFP_KW = R25_K_W
                res.R_MagnetToBP_KW = R34_K_W
                res.R_BPToBasket_KW = R46_K_W
                res.R_FPToBasket_KW = R56_K_W
                res.R_BasketToAmbient_KW = R6amb_K_W

                Dim Cth_total As Double = Cth1 + Cth2 + Cth3 + Cth4 + Cth5 + CthBasket
                ' Tau_Short pairs the coil capacity with its own exit path. Tau_Long pairs all
                ' capacities with the single ambient resistance.
                res.Tau_Short_s = Cth1 * R01_K_W
                res.Tau_Long_s = Cth_total * R6amb_K_W

                ' The starting guess of ambient + 50 K matters only in voltage mode, where it sets
                ' the first Re.
                Dim T_coil_iter As Double = inp.T_Ambient_C + 50.0
                Dim Re_iter As Double = inp.Re_Cold_Ohm
                Dim PowerInput_iter As Double = 0
                Dim converged As Boolean = False
                Dim Tnodes(6) As Double

                ' With fixed watts, one solve suffices because power is independent of
                ' temperature. With voltage, Re rises with coil temperature and power V²/Re falls.
                ' Example: 20 V, 6 Ω, alpha 0.00393 and a 50 K guess give 7.18 Ω and 55.7 W, which
                ' is then re-solved.
                For iter As Integer = 1 To MAX_ITER
                    If inp.InputWatts IsNot Nothing Then
                        PowerInput_iter = inp.InputWatts.Value
                        Re_iter = inp.Re_Cold_Ohm
                    Else
                        Re_iter = inp.Re_Cold_Ohm * (1.0 + inp.Alpha * (T_coil_iter - inp.T_Ambient_C))
                        Re_iter = Math.Max(Re_iter, 0.001)
                        PowerInput_iter = If(inp.InputVoltage_Vrms > 0, inp.InputVoltage_Vrms ^ 2 / Re_iter, 0)
                    End If

                    ' Each pass rebuilds and solves the whole network, and only the injected power
                    ' changes between passes.
                    Tnodes = SolveNetwork(R01_K_W, R12_K_W, R14_K_W, R23_K_W, R25_K_W, R34_K_W, R46_K_W, R56_K_W, R6amb_K_W, PowerInput_iter, inp.T_Ambient_C)
                    Dim tCoilNew As Double = Tnodes(0)

                    ' In fixed-watts mode the first pass always counts as converged.
                    If Math.Abs(tCoilNew - T_coil_iter) < CONVERGE_K OrElse inp.InputWatts IsNot Nothing Then
                        converged = True
                        res.ConvergedIterations = iter
                        Exit For
                    End If
                    T_coil_iter = tCoilNew
                Next

                ' When the cap is reached, the last pass's temperatures are still reported, with
                ' Converged False.
                If Not converged Then res.ConvergedIterations = MAX_ITER
                res.Converged = converged

                ' SolveNetwork returns nodes in this order: coil, former, gap air, magnet,
                ' backplate, frontplate, basket.
                res.T_Nodes = Tnodes
                res.T_Coil = Tnodes(0)
                res.T_Former = Tnodes(1)
                res.T_GapAir = Tnodes(2)
                res.T_Magnet = Tnodes(3)
                res.T_Backplate = Tnodes(4)
                res.T_Frontplate = Tnodes(5)
                res.T_Basket = Tnodes(6)
                res.PowerInput_W = PowerInput_iter

                Dim coilHot As Double = Tnodes(0)
                ' Re_Hot comes from the final coil temperature. In voltage mode, Re_iter came from
                ' the previous pass, so the two differ slightly.
                res.Re_Hot_Ohm = inp.Re_Cold_Ohm * (1.0 + inp.Alpha * (coilHot - inp.T_Ambient_C))

                ' Compression is negative as resistance rises: 6 Ω to 7.2 Ω gives about −0.79 dB.
                ' It is left at its default when Re_Cold ≤ 0.
                If inp.Re_Cold_Ohm > 0 Then
                    If inp.InputWatts IsNot Nothing Then
                        res.PowerCompression_dB = 10.0 * Math.Log10(inp.Re_Cold_Ohm / res.Re_Hot_Ohm)
                    Else
                        res.PowerCompression_dB = 10.0 * Math.Log10(inp.Re_Cold_Ohm / Re_iter)
                    End If
                End If

                ' The margin is positive while the magnet is below its knee. The risk flag is
                ' raised from 10 K below the knee upward.
                res.DemageMargin_K = inp.Magnet_KneeTemp_C - res.T_Magnet
                res.DemageRisk = (res.T_Magnet >= inp.Magnet_KneeTemp_C - 10)

                ' Collapses the network to a two-node model: the coil, and a capacity-weighted
                ' average of the other massive nodes, which excludes the gap air. Resistances are
                ' temperature drops per watt, clamped at zero, and the power > 0 guard prevents
                ' division by zero.
                If PowerInput_iter > 0 Then
                    Dim Cth_iron As Double = Cth2 + Cth3 + Cth4 + Cth5 + CthBasket
                    Dim T_avg_iron As Double = (Cth2 * Tnodes(1) + Cth3 * Tnodes(3) + Cth4 * Tnodes(4) + Cth5 * Tnodes(5) + CthBasket * Tnodes(6)) / Math.Max(Cth_iron, 1.0)

                    res.Ctv_JK = Cth1
                    res.Ctm_JK = Cth_iron
                    res.Rtv_KW = Math.Max((coilHot - T_avg_iron) / PowerInput_iter, 0)
                    res.Rtm_KW = Math.Max((T_avg_iron - inp.T_Ambient_C) / PowerInput_iter, 0)
                    res.R0_Total_KW = res.Rtv_KW + res.Rtm_KW
                    res.TauV_s = res.Rtv_KW * res.Ctv_JK
                    res.TauM_s = res.Rtm_KW * res.Ctm_JK
                End If
            Catch ex As Exception
                ' Any failure, including a singular matrix, lands here, and fields already set
                ' remain in the result.
                res.ErrorMessage = ex.Message
                res.Converged = False
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Nodal analysis G·T = q. Only the basket connects to ambient, so at steady state all
        ''' power leaves through R6amb: 50 W × 0.5 K/W puts the basket 25 K above ambient.
        ''' </summary>
        Private Function SolveNetwork(R01 As Double, R12 As Double, R14 As Double, R23 As Double, R25 As Double, R34 As Double, R46 As Double, R56 As Double, R6amb As Double, power As Double, AmbientTemp As Double) As Double()
            Dim s As Integer = 7
            Dim Conductance(s - 1, s - 1) As Double
            Dim Injection(s - 1) As Double

            ' Adds g to both diagonals and subtracts it off-diagonal, keeping G symmetric.
            Dim stampBranch = Sub(i As Integer, j As Integer, R As Double)
                                  Dim g As Double = 1.0 / R
                                  Conductance(i, i) += g : Conductance(j, j) += g : Conductance(i, j) -= g : Conductance(j, i) -= g
                              End Sub
            ' The ambient acts as a fixed-temperature node, folded in as extra diagonal
            ' conductance plus an injection of g·Tamb.
            Dim stampAmbient = Sub(i As Integer, R As Double)
                                   Dim g As Double = 1.0 / R
                                   Conductance(i, i) += g : Injection(i) += g * AmbientTemp
                               End Sub

            stampBranch(0, 1, R01) : stampBranch(1, 2, R12) : stampBranch(1, 4, R14) : stampBranch(2, 3, R23) : stampBranch(2, 5, R25) : stampBranch(3, 4, R34) : stampBranch(4, 6, R46) : stampBranch(5, 6, R56)
            stampAmbient(6, R6amb)
            ' Heat enters only at the coil node.
            Injection(0) += power
            Return GaussianElimination(Conductance, Injection)
        End Function

        ''' <summary>
        ''' Works on copies, so the caller's arrays are unchanged. It uses forward elimination with
        ''' partial pivoting, then back substitution.
        ''' </summary>
        Private Function GaussianElimination(A As Double(,), b As Double()) As Double()
            Dim n As Integer = b.Length
            Dim Am As Double(,) = New Double(n - 1, n - 1) {}, bv(n - 1) As Double
            For i As Integer = 0 To n - 1 : bv(i) = b(i) : For j As Integer = 0 To n - 1 : Am(i, j) = A(i, j) : Next : Next
            For col As Integer = 0 To n - 2
                ' Choosing the largest magnitude in the column as pivot limits rounding growth. A
                ' best pivot below 1e-14 counts as zero and throws.
                Dim maxRow As Integer = col, maxVal As Double = Math.Abs(Am(col, col))
                For row As Integer = col + 1 To n - 1
                    Dim v As Double = Math.Abs(Am(row, col))
                    If v > maxVal Then maxVal = v : maxRow = row
                Next
                If maxVal < 1.0E-14 Then Throw New InvalidOperationException($"Singular thermal conductance matrix at column {col}. Check that all nodes have at least one thermal path to ambient.")
                If maxRow <> col Then
                    For j As Integer = 0 To n - 1 : Dim tmp As Double = Am(col, j) : Am(col, j) = Am(maxRow, j) : Am(maxRow, j) = tmp : Next
                    Dim tb As Double = bv(col) : bv(col) = bv(maxRow) : bv(maxRow) = tb
                End If
                For row As Integer = col + 1 To n - 1
                    Dim f As Double = Am(row, col) / Am(col, col)
                    ' Rows already zero in this column need no update.
                    If f = 0 Then Continue For
                    For j As Integer = col To n - 1 : Am(row, j) -= f * Am(col, j) : Next
                    bv(row) -= f * bv(col)
                Next
            Next
            Dim x(n - 1) As Double
            ' Back substitution runs upward through the upper triangle, using values already
            ' solved below.
            For i As Integer = n - 1 To 0 Step -1
                x(i) = bv(i)
                For j As Integer = i + 1 To n - 1 : x(i) -= Am(i, j) * x(j) : Next
                x(i) /= Am(i, i)
            Next
            Return x
        End Function

    End Class

End Namespace
