Namespace Calculations

    ''' <summary>
    ''' Geometry inputs in millimetres, except NTurns. ComputeLe converts the radii to metres
    ''' itself.
    ''' </summary>
    Public Class LeGeometry
        Public PPOD As Double
        Public FPID As Double
        Public FPTH As Double
        Public PPEX As Double
        Public MGTH As Double
        Public BPTH As Double
        Public VCID As Double
        Public VCThick As Double
        Public CoilHeight As Double
        Public NTurns As Integer

        ' V4: Topology and Shaft Diameter
        Public Topology As String = "Standard"
        ''' <summary>
        ''' Read only when Topology equals "TPole", ignoring case, and both TPSD and PPOD are
        ''' positive.
        ''' </summary>
        Public TPSD As Double = 0.0

    End Class

    Public Class LePathPoint
        ''' <summary>
        ''' Axial position in mm, on the same axis as the MGTH, FPTH and PPEX landmarks in
        ''' ComputeLe.
        ''' </summary>
        Public Z_mm As Double
        Public P_Local As Double
        Public P_FPFringe As Double
        Public P_BPFringe As Double
        Public P_Leak As Double
        ''' <summary>
        ''' Sum of the other four terms. ComputeLe sets only one of P_Local, P_FPFringe or
        ''' P_BPFringe per point and leaves P_Leak at zero.
        ''' </summary>
        Public P_Total As Double
    End Class

    Public Class LeResult
        Public Profile As List(Of LePathPoint)
        Public X_mm As Double()
        ''' <summary>
        ''' One inductance per displacement, indexed like X_mm.
        ''' </summary>
        Public Le_H As Double()
        ''' <summary>
        ''' ComputeLe does not set this field.
        ''' </summary>
        Public DiagnosticStatus As String
    End Class

    Public Module MotorCalculations_Le
        ''' <summary>
        ''' mu0 in H/m, so with lengths in metres pLocal and the result come out in henries.
        ''' </summary>
        Private Const Mu0 As Double = 1.2566370614359173E-06
        Private Const PiVal As Double = 3.1415926535897931
        Private Const LambdaMult As Double = 2.0
        Private Const PoleExtensionFactor As Double = 5.0

        ' V4 scaling exponent on TPSD/PPOD; scales the middle-pole fringe
        ' decay length for the T-pole topology.
        Private Const ShaftFactorExp As Double = 2.62

        ''' <summary>
        ''' Builds an axial permeance profile, then integrates it over the winding height at each
        ''' coil displacement. zStep is the grid spacing in mm and also the integration step.
        ''' </summary>
        Public Function ComputeLe(geom As LeGeometry, xMin As Double, xMax As Double, xSteps As Integer, Optional zStep As Double = 0.2) As LeResult

            ' Axial landmarks in mm: G at MGTH, F at MGTH + FPTH, M at MGTH + PPEX and R at -BPTH.
            Dim G As Double = geom.MGTH
            Dim F As Double = geom.MGTH + geom.FPTH
            Dim M As Double = geom.MGTH + geom.PPEX
            Dim R As Double = -geom.BPTH

            Dim z_core_start As Double = G
            Dim z_core_end As Double
            ' With a positive PPEX the core band ends at the lower of F and M; otherwise it ends
            ' at F. Example: MGTH 24, FPTH 8 and PPEX 3 give a core of 24..27 mm and a CoilCenter
            ' of 25.5.
            If geom.PPEX > 0.0 Then
                z_core_end = Math.Min(F, M)
            Else
                z_core_end = F
            End If
            Dim CoilCenter As Double = (z_core_start + z_core_end) / 2.0

            ' Diameters in mm are halved and converted to metres.
            Dim rodRadius As Double = (geom.PPOD / 2.0) / 1000.0
            Dim boreRadius As Double = (geom.FPID / 2.0) / 1000.0
            Dim innerRadius As Double = (geom.VCID / 2.0) / 1000.0
            Dim outerRadius As Double = innerRadius + (geom.VCThick / 1000.0)
            ' Radial gaps on each side of the coil, floored at 1e-6 m so pLocal cannot divide by
            ' zero when the coil touches or overlaps a pole.
            Dim lG As Double = Math.Max((innerRadius - rodRadius), 0.000001)
            Dim lF As Double = Math.Max((boreRadius - outerRadius), 0.000001)
            Dim lTotal As Double = lG + lF
            ' Mean circumference, pi x (inner + outer radius).
            Dim circumference As Double = 2.0 * PiVal * (innerRadius + outerRadius) / 2.0
            ' Permeance per metre of axial length across the two gaps in series. Integrating it
            ' over z in metres gives henries per turn squared.
            Dim pLocal As Double = (Mu0 * circumference) / lTotal

            ' Shaft factor for the T-pole topology
            Dim v4ShaftFactor As Double = 1.0
            If geom.Topology IsNot Nothing AndAlso String.Equals(geom.Topology, "TPole", StringComparison.OrdinalIgnoreCase) Then
                If geom.TPSD > 0.0 AndAlso geom.PPOD > 0.0 Then
                    ' Example: TPSD/PPOD = 0.5 gives a factor of about 0.163, which shortens the
                    ' below-core decay length. TPSD equal to PPOD gives 1.
                    v4ShaftFactor = Math.Pow(geom.TPSD / geom.PPOD, ShaftFactorExp)
                End If
            End If

            ' lTotal is turned back into millimetres so the decay lengths share the mm units of z,
            ' then floored at 0.5 mm. Example: lTotal = 2e-3 m gives 4 mm.
            Dim leakLpole_mm As Double = Math.Max(lTotal * 1000.0 * LambdaMult, 0.5)
            ' Distance from R up to the core start, never negative.
            Dim lDecayBP_mm As Double = Math.Max(z_core_start - R, 0.0)
            Dim lDecayFP_mm As Double = leakLpole_mm
            ' Below-core decay length: the above-core length plus five times the R-to-core
            ' distance, scaled by the shaft factor. Example: 4 mm, MGTH 24, BPTH 15 and a factor
            ' of 1 give 4 + 39 x 5 = 199 mm.
            Dim lDecayMP_mm As Double = leakLpole_mm + (lDecayBP_mm * PoleExtensionFactor * v4ShaftFactor)

            ' Extend the path profile so the winding stays covered over the full x sweep.
            Dim xReach As Double = Math.Max(Math.Abs(xMin), Math.Abs(xMax))

            ' The grid starts half a coil height, the full x reach and 5 mm below R. The next line
            ' ends it the same margin above max(F, M), so every winding position in the sweep
            ' falls on sampled points.
            Dim start_z_mm As Double = R - (geom.CoilHeight / 2.0) - xReach - 5.0
            ' Ceiling plus one makes the last point reach or pass the upper end.
            Dim numPoints As Integer = CInt(Math.Ceiling(((Math.Max(F, M) + (geom.CoilHeight / 2.0) + xReach + 5.0) - start_z_mm) / zStep)) + 1
            Dim profile As New List(Of LePathPoint)

            For i As Integer = 0 To numPoints - 1
                Dim z_mm As Double = start_z_mm + (i * zStep)
                Dim pt As New LePathPoint With {.Z_mm = z_mm}

                ' Core band edges are included. Above the core, permeance decays with lDecayFP_mm;
                ' below it, with lDecayMP_mm. Each starts at pLocal, so the profile is continuous.
                If z_mm >= z_core_start AndAlso z_mm <= z_core_end Then
                    pt.P_Local = pLocal
                ElseIf z_mm > z_core_end Then
                    pt.P_FPFringe = pLocal * Math.Exp(-(z_mm - z_core_end) / lDecayFP_mm)
                Else
                    pt.P_BPFringe = pLocal * Math.Exp(-(z_core_start - z_mm) / lDecayMP_mm)
                End If

                pt.P_Total = pt.P_Local + pt.P_FPFringe + pt.P_BPFringe + pt.P_Leak
                profile.Add(pt)
            Next

            ' xSteps points sweep xMin to xMax inclusive.
            Dim xArray(xSteps - 1) As Double
            Dim leArray(xSteps - 1) As Double
            ' A single step gives one point at xMin.
            Dim stepX As Double = If(xSteps > 1, (xMax - xMin) / CDbl(xSteps - 1), 0.0)
            Dim zStepM As Double = zStep / 1000.0

            For step_idx As Integer = 0 To xSteps - 1
                xArray(step_idx) = xMin + (step_idx * stepX)
                ' Positive x moves the winding toward larger z.
                Dim currentCoilCenter As Double = CoilCenter + xArray(step_idx)
                Dim winding_top As Double = currentCoilCenter - (geom.CoilHeight / 2.0)
                Dim winding_bottom As Double = currentCoilCenter + (geom.CoilHeight / 2.0)
                Dim integralP As Double = 0.0

                For idx As Integer = 0 To profile.Count - 1
                    If profile(idx).Z_mm >= winding_top AndAlso profile(idx).Z_mm <= winding_bottom Then
                        Dim weight As Double = 1.0
                        ' Points at either edge of the winding get half weight, a trapezoidal rule
                        ' on the zStep grid. This relies on ascending Z_mm, which the profile loop
                        ' guarantees.
                        If idx = 0 OrElse profile(idx - 1).Z_mm < winding_top Then weight = 0.5
                        If idx = profile.Count - 1 OrElse profile(idx + 1).Z_mm > winding_bottom Then weight = 0.5
                        integralP += (profile(idx).P_Total * weight * zStepM)
                    End If
                Next

                ' Inductance scales with the square of the turns: Le = N^2 x the permeance
                ' integrated over the winding height.
                leArray(step_idx) = (geom.NTurns ^ 2) * integralP
            Next

            Return New LeResult With {.Profile = profile, .X_mm = xArray, .Le_H = leArray}
        End Function

    End Module

    Public Class LeAcBranch
        Public Name As String = ""
        Public R_ohm As Double = 0.0   ' branch resistance (Ohm)
        Public L_H As Double = 0.0   ' branch inductance (H)
    End Class

    Public Class LeAcModelParams
        Public R_e_ohm As Double = 0.0     ' external series resistance (usually 0)
        Public L_e_H As Double = 0.0     ' external series inductance (usually 0)
        Public L_DC_H As Double = 0.0     ' DC asymptote inductance (H)
        ''' <summary>
        ''' The canonical sets hold n - 1 branches for n = 2, 3 or 4.
        ''' </summary>
        Public Branches As New List(Of LeAcBranch)

        ''' <summary>Canonical V4 LRn library (series inductance 0.4 mH; R/L branch values per n).
        ''' Returns n - 1 branches; any other n falls back to n = 3.</summary>
        Public Shared Function GetCanonLrN(ByVal n As Integer) As LeAcModelParams
            ' Every canonical set uses 0.4 mH series inductance and zero series resistance; L_DC_H
            ' stays 0.
            Dim p = New LeAcModelParams With {.R_e_ohm = 0.0, .L_e_H = 0.0004}
            Select Case n
                Case 2
                    p.Branches.Add(New LeAcBranch With {.Name = "bulk_iron", .R_ohm = 3.18, .L_H = 0.0016})
                Case 3
                    p.Branches.Add(New LeAcBranch With {.Name = "iron_slow", .R_ohm = 0.352, .L_H = 0.0007})
                    p.Branches.Add(New LeAcBranch With {.Name = "iron_fast", .R_ohm = 8.48, .L_H = 0.0009})
                Case 4
                    p.Branches.Add(New LeAcBranch With {.Name = "iron_lf", .R_ohm = 0.18, .L_H = 0.0004})
                    p.Branches.Add(New LeAcBranch With {.Name = "iron_mid", .R_ohm = 1.5, .L_H = 0.0006})
                    p.Branches.Add(New LeAcBranch With {.Name = "iron_hf", .R_ohm = 12.0, .L_H = 0.0006})
                Case Else
                    ' An unsupported n recurses once into the three-branch set, so a caller never
                    ' gets an empty branch list.
                    Return GetCanonLrN(3)
            End Select
            Return p
        End Function
    End Class

    Public Class LeAcPoint
        Public Frequency_Hz As Double
        Public L_eff_H As Double
        Public R_L_ohm As Double
    End Class

    ''' <summary>Regression coefficients and canonical constants for the
    ''' LRn-family AC inductance model.</summary>
    Public Class LeAcGeometryDerivation
        ' Standard Topology coefficients
        Public Const v4_Std_a0 As Double = 0.49736876675360453
        Public Const v4_Std_aF As Double = 0.05078380136452786
        Public Const v4_Std_aF2 As Double = -0.00012651258095740288
        Public Const v4_Std_aM As Double = -0.02273184794107994
        Public Const v4_Std_aM2 As Double = 0.00032271733839540564
        Public Const v4_Std_aP As Double = 0.07511992094684802
        Public Const v4_Std_aP2 As Double = -0.0022695356060379174
        Public Const v4_Std_aB As Double = 0.0010889315955127526
        Public Const v4_Std_aB2 As Double = -2.1558922656868133E-05
        Public Const v4_Std_aW As Double = -0.014780213780384258
        Public Const v4_Std_aW2 As Double = 0.0003965535533083798
        Public Const v4_Std_aFM As Double = 4.2083760132471036E-05
        Public Const v4_Std_aFP As Double = -0.0015084503267432483
        Public Const v4_Std_aMP As Double = -8.539533175775208E-05
        Public Const v4_Std_aBP As Double = 6.764347010286662E-05
        Public Const v4_Std_aWP As Double = -0.0004029853525644513
        Public Const v4_Std_aBW As Double = 2.7543284475535752E-05

        ' T-Pole Topology coefficients
        Public Const v4_TP_a0 As Double = 0.47360811507272566
        Public Const v4_TP_aF As Double = 0.04838245806024917
        Public Const v4_TP_aF2 As Double = -9.51591271063768E-05
        Public Const v4_TP_aM As Double = -0.023249738962040238
        Public Const v4_TP_aM2 As Double = 0.00030172501655465053
        Public Const v4_TP_aP As Double = 0.0714671109076265
        Public Const v4_TP_aP2 As Double = -0.002076650537784952
        Public Const v4_TP_aT As Double = 0.0034680544143296205
        Public Const v4_TP_aT2 As Double = -0.00013414703206381023
        Public Const v4_TP_aFM As Double = 5.7975227839132855E-05
        Public Const v4_TP_aFP As Double = -0.0012023060972005091
        Public Const v4_TP_aMP As Double = 5.612289830581918E-05
        Public Const v4_TP_aFT As Double = 1.7860423637201797E-05
        Public Const v4_TP_aMT As Double = 2.5236365580957187E-05
        Public Const v4_TP_aPT As Double = -0.000131224005420852

        ' Canonical control values.
        Public Const v4_BPTH_Canon_mm As Double = 15.0
        Public Const v4_WH_Canon_mm As Double = 25.0
        Public Const v4_TPSD_Canon_mm As Double = 25.0

        ' L_DC canonical geometry
        Public Const LDC_Canon_FPTH_mm As Double = 8.0
        Public Const LDC_Canon_MGTH_mm As Double = 24.0
        Public Const LDC_Canon_PPEX_mm As Double = 3.0

        Public Const L_InfFraction As Double = 0.2844

        ' Soft-steel reference conductivity and relative permeability.
        Public Const Default_SigmaSteel_MSm As Double = 6.99
        Public Const Default_MuRSteel As Double = 1000.0

        ' LR(n) branch-topology corner frequencies (Hz) and shares:
        '   F_Corner_LR2 = 300 Hz   single-corner (n = 2).
        '   F_Ref_LR3_Inner = 100 Hz, F_Ref_LR3_Outer = 2000 Hz   n = 3 corners,
        '         with LR3_InnerShare + LR3_OuterShare = 1.
        '   F_Corner_LR4_Lo/Mid/Hi = 60 / 600 / 6000 Hz   n = 4 corners, with
        '         LR4_LoShare + LR4_MidShare + LR4_HiShare = 1.
        Public Const F_Corner_LR2 As Double = 300
        Public Const F_Ref_LR3_Inner As Double = 100
        Public Const F_Ref_LR3_Outer As Double = 2000
        Public Const LR3_InnerShare As Double = 0.45
        Public Const LR3_OuterShare As Double = 0.55

        Public Const K_Cal_Inner_LR3 As Double = 283
        Public Const K_Cal_Outer_LR3 As Double = 247

        Public Const R_Outer_FPTH_Exp As Double = 1.55

        Public Const F_Corner_LR4_Lo As Double = 60
        Public Const F_Corner_LR4_Mid As Double = 600
        Public Const F_Corner_LR4_Hi As Double = 6000
        Public Const LR4_LoShare As Double = 0.32
        Public Const LR4_MidShare As Double = 0.38
        Public Const LR4_HiShare As Double = 0.30


    End Class

End Namespace
