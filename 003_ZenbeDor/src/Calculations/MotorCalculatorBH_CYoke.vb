Imports FenneLio.Data

Namespace Calculations
    ''' <summary>
    ''' Every member is Shared and all intermediate values live in locals, so Calculate can run
    ''' repeatedly on separate inputs. Millimetre geometry becomes a permeance network, the magnet
    ''' operating point is solved in one closed-form step, and gap induction, the coil B·L curve and
    ''' the steel section loads all follow from that single gap value.
    ''' </summary>
    Public Class MotorCalculatorBH_CYoke

        Private Const Pi As Double = 3.141592653589793
        ''' <summary>
        ''' Vacuum permeability in H/m (4π×10⁻⁷). Every permeance below is built from it, with
        ''' lengths converted from millimetres to metres first.
        ''' </summary>
        Private Const Mu0 As Double = 0.0000012566370614359173
        Private Const MaxIterations As Integer = 200
        Private Const ConvergenceTolerance As Double = 0.0005
        Private Const InitialDamping As Double = 0.5
        Private Const MinDamping As Double = 0.05
        Private Const TopOpenAirHeightFactor As Double = 2.0

        ''' <summary>
        ''' Plain input bag in which all lengths are millimetres, since Calculate multiplies them by
        ''' 0.001 before use. Only TopDiskOD, TopDiskTH, MagnetOD, MagnetHeight, CupID, WallTH and
        ''' FloorTH must be positive. A MagnetID near zero selects a solid magnet, and a WasherTH of
        ''' zero or less removes the extension.
        ''' </summary>
        Public Class MotorInputBH_CYoke
            Public TopDiskOD As Double
            Public TopDiskTH As Double
            Public MagnetOD As Double
            Public MagnetID As Double
            Public MagnetHeight As Double
            Public CupID As Double
            Public WallTH As Double
            ''' <summary>
            ''' Takes effect only when HasIncutFeature is set and 0 &lt; WasherID &lt; CupID; its
            ''' radius then replaces the cup bore as the gap's outer edge.
            ''' </summary>
            Public WasherID As Double
            Public FloorTH As Double
            Public WasherTH As Double
            Public WasherOD As Double
            Public HasIncutFeature As Boolean = False
            Public PerimeterVentDiameter As Double
            Public PerimeterVentCount As Integer
            Public SteelMaterialName As String = "1006 Steel"
            Public MagnetMaterialName As String = "Y35"
            ''' <summary>
            ''' Passed to the magnet material's GetBrAtTemp when that method exists; otherwise the
            ''' material's stored Br is used unchanged.
            ''' </summary>
            Public OperatingTemp As Double = 20.0
            Public VCID As Double
            Public WindingHeight As Double
            Public Turns As Double
            ''' <summary>
            ''' Axial shift in millimetres for the second bL integration; zero reuses the
            ''' full-winding result instead of integrating again.
            ''' </summary>
            Public CoilOffset As Double = 0.0
            ' Distribution profile for the coil bL integration.
            Public CoilProfile As CoilProfile = CoilProfile.Uniform
            ' Outer layers' share of total winding height [0..1].
            Public CoilOuterFraction As Double = 1.0 / 3.0
            ' Innermost / outermost radial layers.
            Public CoilInnerLayers As Integer = 1
            Public CoilOuterLayers As Integer = 1
        End Class

        ''' <summary>
        ''' One branch of the permeance network, with Permeance in Wb/A. Flux and RatioToPg are
        ''' filled only for active terms and stay zero otherwise.
        ''' </summary>
        Public Class LeakageTerm
            Public Name As String
            Public IsActive As Boolean
            Public Permeance As Double
            Public Flux As Double
            Public RatioToPg As Double
        End Class

        ''' <summary>
        ''' Filled step by step by Calculate. On an early return only ErrorMessage and the values
        ''' already assigned are set, and Converged stays False.
        ''' </summary>
        Public Class MotorResultBH_CYoke
            Public Converged As Boolean
            Public Iterations As Integer
            Public ErrorMessage As String = ""
            Public GapFluxDensity As Double
            Public GapFluxDensityGauss As Double
            Public TotalFlux As Double
            Public LeakageFactor As Double
            ' B·L integral over the winding at the coil offset (T·m).
            Public IntegratedCoilB As Double

            ' B(z) profile arrays for charting
            Public BCurveX As Double()
            ''' <summary>
            ''' All four curve arrays share the resampled 0.05 mm z grid. They stay Nothing when the
            ''' coil step returns early: no winding height, a non-positive gap B, or no fringe
            ''' profile loaded.
            ''' </summary>
            Public BCurveY As Double()
            Public BLCurveX As Double()
            Public BLCurveY As Double()

            ''' <summary>
            ''' bL curve integrated at CoilOffset, whereas BLCurveY is always the zero-offset curve.
            ''' </summary>
            Public IntegratedBCurveY As Double()
            ''' <summary>
            ''' Both excursion values come from the zero-offset integration, not the offset one.
            ''' </summary>
            Public Xmax82 As Double
            Public Xmax70 As Double

            ''' <summary>
            ''' Magnet operating point: Bm in tesla and H in A/m, which is negative on the recoil
            ''' line.
            ''' </summary>
            Public MagnetFluxDensity As Double
            Public MagnetField As Double
            ''' <summary>
            ''' Dimensionless load-line slope PC = P_total·Lm/(μ0·Am).
            ''' </summary>
            Public PermeanceCoefficient As Double

            ''' <summary>
            ''' Pg is the useful gap permeance and is always active. The other six are leakage paths
            ''' whose IsActive flag decides whether they join P_total.
            ''' </summary>
            Public Pg As New LeakageTerm() With {.Name = "Pg", .IsActive = True}
            Public P_TopFringe As New LeakageTerm() With {.Name = "P_TopFringe"}
            Public P_TopOpenAir As New LeakageTerm() With {.Name = "P_TopOpenAir"}
            Public P_Extension As New LeakageTerm() With {.Name = "P_Extension"}
            Public P_MagWall As New LeakageTerm() With {.Name = "P_MagWall"}
            Public P_ExtAir As New LeakageTerm() With {.Name = "P_ExtAir"}
            Public P_MagSelf As New LeakageTerm() With {.Name = "P_MagSelf"}

            ''' <summary>
            ''' Fixed order with Pg first. Both the summation and the flux split in Calculate
            ''' iterate this sequence, so a new term is counted only if it is added here.
            ''' </summary>
            Public Function LeakageTerms() As IEnumerable(Of LeakageTerm)
                Return {Pg, P_TopFringe, P_TopOpenAir, P_Extension, P_MagWall, P_ExtAir, P_MagSelf}
            End Function

            ''' <summary>
            ''' Percentages of 85% of the steel's largest tabulated |B|; they can exceed 100.
            ''' </summary>
            Public FloorSaturation As Double
            Public TopDiskSaturation As Double
            Public WallSaturation As Double
            ''' <summary>
            ''' Estimated section flux densities in tesla from CYokeSectionB, not fluxes in webers.
            ''' </summary>
            Public FloorFlux As Double
            Public TopDiskFlux As Double
            Public WallFlux As Double
            ''' <summary>
            ''' MMF_Magnet = |H|·Lm and MMF_Gap = Bg·g/μ0, both in ampere-turns.
            ''' </summary>
            Public MMF_Magnet As Double
            Public MMF_Gap As Double
            Public GapWidth As Double
            ''' <summary>
            ''' MagnetVolume is in mm³ (ring area × height); MagnetWeight is that volume times a
            ''' fixed 0.0049.
            ''' </summary>
            Public MagnetVolume As Double
            Public MagnetWeight As Double
            Public SteelMaterialUsed As String
            Public MagnetMaterialUsed As String
            Public Br_Used As Double
            Public OperatingTemp_Used As Double
            Public HasIncut As Boolean
            Public HasExtension As Boolean
            Public HasSolidMagnet As Boolean
        End Class

        ''' <summary>
        ''' Axial stack and radii in millimetres, derived once from the input. The floor runs from
        ''' Z0 to Z1, the magnet from Z1 to Z2, the top disk from Z2 to Z3, then the washer up to
        ''' WallTop. Radii are half the diameters.
        ''' </summary>
        Private Class DerivedGeometry
            Public ReadOnly Z0 As Double
            Public ReadOnly Z1 As Double
            Public ReadOnly Z2 As Double
            Public ReadOnly Z3 As Double
            Public ReadOnly WallTop As Double
            Public ReadOnly MagInR As Double
            Public ReadOnly MagOutR As Double
            Public ReadOnly TopDiskR As Double
            Public ReadOnly CupInnerR As Double
            Public ReadOnly CupOuterR As Double
            Public ReadOnly GapOuterR As Double
            Public ReadOnly HasSolidMagnet As Boolean
            Public ReadOnly HasIncut As Boolean
            Public ReadOnly HasExtension As Boolean
            Public ReadOnly GapWidth_mm As Double

            Public Sub New(input As MotorInputBH_CYoke)
                Z0 = 0.0
                Z1 = input.FloorTH
                Z2 = Z1 + input.MagnetHeight
                Z3 = Z2 + input.TopDiskTH
                ' A negative WasherTH counts as zero, so WallTop never falls below the top of the
                ' top disk.
                Dim washerH = Math.Max(input.WasherTH, 0.0)
                WallTop = Z3 + washerH
                ' The 0.0001 mm threshold treats a vanishing washer as no extension.
                HasExtension = (washerH > 0.0001)

                MagInR = input.MagnetID / 2.0
                MagOutR = input.MagnetOD / 2.0
                TopDiskR = input.TopDiskOD / 2.0
                CupInnerR = input.CupID / 2.0
                CupOuterR = CupInnerR + input.WallTH

                ' A bore of 0.0001 mm or less is treated as a solid magnet, which later disables
                ' the self-leakage term.
                HasSolidMagnet = (input.MagnetID <= 0.0001)

                ' The incut narrows the gap only when the washer bore lies strictly inside the cup
                ' bore; otherwise the cup wall forms the gap's outer face.
                If input.HasIncutFeature AndAlso input.WasherID > 0 AndAlso input.WasherID < input.CupID Then
                    HasIncut = True
                    GapOuterR = input.WasherID / 2.0
                Else
                    HasIncut = False
                    GapOuterR = CupInnerR
                End If

                ' Floored at 0.01 mm so later divisions by gap width stay finite even when the top
                ' disk reaches the outer radius. For example, CupID 42 and TopDiskOD 40 without an
                ' incut give 21 − 20 = 1 mm.
                GapWidth_mm = Math.Max(GapOuterR - TopDiskR, 0.01)
            End Sub
        End Class

        ''' <summary>
        ''' Fitted factor for magnet-to-wall leakage, with one fit without an incut and separate
        ''' fits with an incut for the no-washer and washer cases. Lengths are in mm, and the result
        ''' passes through ClampK.
        ''' </summary>
        Private Shared Function GetK_MagWall(g As DerivedGeometry, ext As Double,
                                             MH As Double, td As Double) As Double
            Dim g_mm = g.GapWidth_mm
            If Not g.HasIncut Then
                Return 1.25 * g_mm / MH + 0.067
            ElseIf ext <= 0 Then
                Return 0.6208 + 0.0002 * g_mm - 0.0203 * MH - 0.0052 * td - 0.1984 * (g_mm / MH)
            Else
                Return 0.1482 + 0.2358 * g_mm - 0.0899 * MH + 0.0582 * ext + 0.0204 * td
            End If
        End Function

        ''' <summary>
        ''' Four-way choice on incut and extension, where h is the total stack height and cupOR the
        ''' outer cup radius, both in mm. Without an incut the factor falls as 1/h.
        ''' </summary>
        Private Shared Function GetK_ExtAir(g As DerivedGeometry, ext As Double,
                                            MH As Double, td As Double,
                                            h As Double, cupOR As Double) As Double
            If Not g.HasIncut AndAlso ext <= 0 Then
                Return 2.80737 / h + 0.04325
            ElseIf Not g.HasIncut Then
                Return 2.92987 / h - 0.07068
            ElseIf ext <= 0 Then
                Return 0.343 + 1.6 / h - 0.0117 * cupOR - 0.00043 * MH - 0.00348 * td
            Else
                Return 2.40091 / h - 0.05232
            End If
        End Function

        ''' <summary>
        ''' Grows linearly with top-disk thickness td (mm) in all four cases.
        ''' </summary>
        Private Shared Function GetK_TopFringe(g As DerivedGeometry, ext As Double, td As Double) As Double
            If Not g.HasIncut AndAlso ext <= 0 Then
                Return 0.02805 * td - 0.00065
            ElseIf Not g.HasIncut Then
                Return 0.0834 * td + 0.01913
            ElseIf ext <= 0 Then
                Return 0.04543 * td + 0.01486
            Else
                Return 0.06302 * td + 0.01879
            End If
        End Function

        ''' <summary>
        ''' Has the form a/td + b with a negative, so it goes below zero for thin top disks. For
        ''' example, td = 1 mm without incut or washer gives −0.38476 + 0.32318 = −0.0616, which
        ''' ClampK raises to 0.001.
        ''' </summary>
        Private Shared Function GetK_TopOpenAir(g As DerivedGeometry, ext As Double, td As Double) As Double
            If Not g.HasIncut AndAlso ext <= 0 Then
                Return -0.38476 / td + 0.32318
            ElseIf Not g.HasIncut Then
                Return -0.25209 / td + 0.24708
            ElseIf ext <= 0 Then
                Return -0.38078 / td + 0.325
            Else
                Return -0.28156 / td + 0.2691
            End If
        End Function

        ''' <summary>
        ''' Zero without a washer, so P_Extension vanishes in that case; otherwise the factor falls
        ''' as 1/ext.
        ''' </summary>
        Private Shared Function GetK_Extension(g As DerivedGeometry, ext As Double) As Double
            If ext <= 0 Then
                Return 0.0
            ElseIf Not g.HasIncut Then
                Return 0.54045 / ext + 0.07326
            Else
                Return 0.84167 / ext + 0.22964
            End If
        End Function

        ''' <summary>
        ''' A constant factor that is not passed through ClampK.
        ''' </summary>
        Private Shared Function GetK_MagSelf() As Double
            Return 1.017
        End Function

        ''' <summary>
        ''' Floors each fitted factor at 0.001, so a fit extrapolated beyond its range cannot make a
        ''' leakage permeance zero or negative.
        ''' </summary>
        Private Shared Function ClampK(k As Double) As Double
            Return If(k < 0.001, 0.001, k)
        End Function

        ''' <summary>
        ''' Multiplier applied to the gap induction after the leakage split, chosen by incut and
        ''' extension like the K functions. mid is the magnet inner diameter in mm and is used only
        ''' by the incut-with-washer fit; the result is not clamped.
        ''' </summary>
        Private Shared Function GetBgCorrectionFactor(g As DerivedGeometry, ext As Double,
                                                      MH As Double, td As Double, mid As Double) As Double
            Dim g_mm = g.GapWidth_mm

            If Not g.HasIncut AndAlso ext <= 0 Then
                Return 0.947137 + 0.019222 * g_mm - 0.001283 * MH + 0.006003 * g_mm * g_mm
            ElseIf Not g.HasIncut Then
                Return 1.0305
            ElseIf ext <= 0 Then
                Return 0.93754 - 0.02233 * g_mm + 0.00289 * MH + 0.0084 * td
            Else
                Return 0.97068 - 0.01007 * g_mm - 0.02205 * MH + 0.00884 * td + 0.02769 * ext + 0.00002 * mid
            End If
        End Function


        ''' <summary>
        ''' Single pass: validate, derive geometry, look up materials, build and sum the permeances,
        ''' intersect the load line with the recoil line, scale to gap induction, then run the coil
        ''' and steel estimates. Converged is set only when every step completes; any exception is
        ''' caught and its message stored.
        ''' </summary>
        Public Shared Function Calculate(
    input As MotorInputBH_CYoke,
    dbContext As FenneLio.Data.Data.DatabaseContext
) As MotorResultBH_CYoke

            Dim result As New MotorResultBH_CYoke()

            Try

                ' Only these dimensions are required; the others may be zero and then simply
                ' switch features off.
                If input.TopDiskOD <= 0 OrElse
           input.TopDiskTH <= 0 OrElse
           input.MagnetOD <= 0 OrElse
           input.MagnetHeight <= 0 OrElse
           input.CupID <= 0 OrElse
           input.WallTH <= 0 OrElse
           input.FloorTH <= 0 Then

                    result.ErrorMessage = "Required CYoke dimensions are missing or zero."
                    Return result

                End If

                Dim g As New DerivedGeometry(input)

                ' The derived flags are copied so callers can see which fitted branches were
                ' selected.
                result.HasIncut = g.HasIncut
                result.HasExtension = g.HasExtension
                result.HasSolidMagnet = g.HasSolidMagnet
                result.GapWidth = g.GapWidth_mm

                ' Ring area in mm², which is the full disc when the bore is near zero.
                Dim magAreaOuter As Double = Pi * (g.MagOutR ^ 2 - g.MagInR ^ 2)

                Dim magVolume As Double = magAreaOuter * input.MagnetHeight

                result.MagnetVolume = magVolume

                result.MagnetWeight = magVolume * 0.0049

                ' Both materials are looked up by name through the supplied context. A missing one
                ' ends the calculation with a message before any permeance is built.
                Dim bhRepo As New FenneLio.Data.Repositories.MaterialBHRepository(dbContext)

                Dim magnetMat As FenneLio.Data.Repositories.MagnetBHMaterial =
            bhRepo.GetMagnetMaterialByName(input.MagnetMaterialName)

                If magnetMat Is Nothing Then

                    result.ErrorMessage =
                $"Magnet material '{input.MagnetMaterialName}' not found."

                    Return result

                End If

                Dim steelMat As FenneLio.Data.Repositories.SteelBHMaterial =
            bhRepo.GetSteelMaterialByName(input.SteelMaterialName)

                If steelMat Is Nothing Then

                    result.ErrorMessage =
                $"Steel material '{input.SteelMaterialName}' not found."

                    Return result

                End If

                ' Temperature-corrected remanence in tesla, with the fallback handled inside
                ' GetMagnetBrAtTemp.
                Dim Br As Double =
            GetMagnetBrAtTemp(
                magnetMat,
                input.OperatingTemp
            )

                Dim magnetMuRec As Double = magnetMat.MuRec

                ' A missing or non-positive recoil permeability falls back to 1.05, so the
                ' operating-point denominator PC + μrec stays positive.
                If magnetMuRec <= 0 Then
                    magnetMuRec = 1.05
                End If

                result.Br_Used = Br
                result.OperatingTemp_Used = input.OperatingTemp
                result.SteelMaterialUsed = input.SteelMaterialName
                result.MagnetMaterialUsed = input.MagnetMaterialName

                ' Cylindrical surface at the mean gap radius over the top-disk thickness.
                Dim gapArea_m2 As Double =
            ComputeGapArea_m2(g)

                Dim gapWidth_m As Double =
            g.GapWidth_mm * 0.001

                Dim magHeight_m As Double =
            input.MagnetHeight * 0.001

                Dim washerH As Double =
            Math.Max(input.WasherTH, 0.0)

                Dim magH As Double = input.MagnetHeight
                Dim topDiskH As Double = input.TopDiskTH
                ' Total stack height in mm, equal to g.WallTop; it is used only by GetK_ExtAir.
                Dim HT As Double =
            input.FloorTH +
            input.MagnetHeight +
            input.TopDiskTH +
            washerH

                Dim cupOR As Double =
            (input.CupID / 2.0) +
            input.WallTH

                ' Parallel-face gap permeance μ0·A/g. With A ≈ 7.73e-4 m² and g = 1 mm, Pg ≈
                ' 9.71e-7 Wb/A.
                Dim P_Pg As Double =
            (Mu0 * gapArea_m2) /
            Math.Max(gapWidth_m, 1.0E-07)

                Dim P_MagWall As Double = 0.0

                ' Coaxial-cylinder permeance between the magnet's outer face and the cup bore,
                ' 2πμ0·h/ln(Rcup/Rmag). The 0.001 mm margin keeps the logarithm positive;
                ' otherwise the term stays zero. The radius ratio is unit-free, so the radii stay
                ' in mm while the height is in metres.
                If g.CupInnerR > g.MagOutR + 0.001 AndAlso
           input.MagnetHeight > 0 Then

                    P_MagWall =
                (2.0 * Pi * Mu0 *
                 (input.MagnetHeight * 0.001)) /
                Math.Log(g.CupInnerR / g.MagOutR) *
                ClampK(
                    GetK_MagWall(
                        g,
                        washerH,
                        magH,
                        topDiskH
                    )
                )

                End If

                ' Annulus of the gap mouth in m², used as the face of the fringe path beside the
                ' top disk.
                Dim gapCurrentArea_m2 As Double =
    Pi *
    ((g.GapOuterR * 0.001) ^ 2 -
     (g.TopDiskR * 0.001) ^ 2)

                ' The fringe path length is half the top-disk thickness, floored at 1 µm.
                Dim currentPathT_m As Double =
    Math.Max(
        input.TopDiskTH * 0.5 * 0.001,
        0.000001
    )

                Dim P_TopFringe As Double =
    (Mu0 * gapCurrentArea_m2 / currentPathT_m) *
    ClampK(
        GetK_TopFringe(
            g,
            washerH,
            topDiskH
        )
    )

                ' Full disc out to the gap's outer radius, crossed over a path of twice the
                ' top-disk thickness.
                Dim gapOuterArea_m2 As Double =
    Pi *
    ((g.GapOuterR * 0.001) ^ 2)

                Dim gapOuterPathWidth_m As Double =
    2.0 * input.TopDiskTH * 0.001

                Dim P_TopOpenAir As Double =
    (Mu0 * gapOuterArea_m2 /
     Math.Max(gapOuterPathWidth_m, 0.000001)) *
    ClampK(
        GetK_TopOpenAir(
            g,
            washerH,
            topDiskH
        )
    )

                Dim P_Extension As Double = 0.0

                ' Coaxial permeance between the top-disk rim and the gap's outer radius across the
                ' washer height. It is skipped when the two radii coincide within 1 µm, which also
                ' avoids ln(1) = 0 in the denominator.
                If g.HasExtension Then

                    Dim R_topdisk As Double =
    g.TopDiskR * 0.001

                    Dim R_gapOuter As Double =
    g.GapOuterR * 0.001

                    If R_gapOuter > R_topdisk + 0.000001 Then

                        P_Extension =
    (2.0 * Pi * Mu0 *
     (input.WasherTH * 0.001)) /
    Math.Log(R_gapOuter / R_topdisk) *
    ClampK(
        GetK_Extension(
            g,
            washerH
        )
    )
                    End If

                End If

                ' Outer cylindrical surface of the cup over its full height. Dividing by the cup
                ' outer radius as the path length leaves 2πμ0·WallTop, so the cup radius acts only
                ' through GetK_ExtAir.
                Dim extAirArea_m2 =
    2 *
    Pi *
    (g.CupOuterR * 0.001) *
    (g.WallTop * 0.001)

                Dim extAirPathL_m =
    g.CupOuterR * 0.001

                Dim P_ExtAir =
    (Mu0 * extAirArea_m2 /
     Math.Max(extAirPathL_m, 0.000001)) *
    ClampK(
        GetK_ExtAir(
            g,
            washerH,
            magH,
            topDiskH,
            HT,
            cupOR
        )
    )

                Dim P_MagSelf As Double = 0.0

                ' Leakage through the magnet bore, computed only for ring magnets with an inner
                ' radius above 0.5 mm: bore area over magnet height times the constant factor.
                If Not g.HasSolidMagnet AndAlso g.MagInR > 0.5 Then

                    Dim magIDArea_m2 =
        Pi * (g.MagInR * 0.001) ^ 2

                    P_MagSelf =
        (Mu0 * magIDArea_m2 /
         Math.Max(magHeight_m, 0.0000001)) *
        GetK_MagSelf()

                End If

                ' From here on, the activity flags rather than the raw values decide which terms
                ' enter P_total.
                result.Pg.Permeance = P_Pg
                result.Pg.IsActive = True

                result.P_TopFringe.Permeance = P_TopFringe
                result.P_TopFringe.IsActive = (P_TopFringe > 0)

                result.P_TopOpenAir.Permeance = P_TopOpenAir
                result.P_TopOpenAir.IsActive = (P_TopOpenAir > 0)

                result.P_Extension.Permeance = P_Extension
                ' Active whenever a washer exists, even if P_Extension stayed zero because the
                ' radii coincided; a zero permeance then adds nothing.
                result.P_Extension.IsActive = g.HasExtension

                result.P_MagWall.Permeance = P_MagWall
                result.P_MagWall.IsActive = (P_MagWall > 0)

                result.P_ExtAir.Permeance = P_ExtAir
                result.P_ExtAir.IsActive = (P_ExtAir > 0)

                result.P_MagSelf.Permeance = P_MagSelf
                result.P_MagSelf.IsActive = (Not g.HasSolidMagnet AndAlso g.MagInR > 0.5)

                ' Starting from Pg and skipping it by name in the loop counts Pg exactly once.
                Dim P_total = P_Pg

                For Each term In result.LeakageTerms()
                    If term.IsActive AndAlso term.Name <> "Pg" Then
                        P_total += term.Permeance
                    End If
                Next

                ' Leakage factor σ = P_total/Pg. For example, Pg = 1e-6 with leakage terms summing
                ' to 1.5e-6 gives σ = 2.5, so 40% of the magnet flux reaches the gap.
                result.LeakageFactor = P_total / P_Pg

                Dim magnetArea_m2 =
                  magAreaOuter * 0.000001

                ' Catches a MagnetID at or above MagnetOD, which makes the ring area zero or
                ' negative.
                If magnetArea_m2 <= 0 Then

                    result.ErrorMessage =
                     "Magnet has zero cross-section area."

                    Return result

                End If

                ' Permeance coefficient referred to the magnet: total external permeance times
                ' magnet length, divided by μ0 times magnet area.
                Dim PC =
                  (P_total * magHeight_m) /
                  (Mu0 * magnetArea_m2)

                ' Intersection of the load line B = −μ0·PC·H with the linear recoil line B = Br +
                ' μ0·μrec·H. For example, Br = 1.2 T, PC = 2 and μrec = 1.05 give Bm = 2.4/3.05 ≈
                ' 0.787 T.
                Dim Bm =
                  Br * PC /
                  (PC + magnetMuRec)

                ' Back-solved from the recoil line, so H is negative whenever Bm < Br.
                Dim H_pc =
                -(Br - Bm) /
                  (Mu0 * magnetMuRec)

                result.MagnetFluxDensity = Bm
                result.MagnetField = H_pc
                result.PermeanceCoefficient = PC

                ' Total magnet flux in webers (Bm times magnet area).
                Dim Bg_pc =
                  Bm * magnetArea_m2

                ' The gap's share Φ/σ spread over the gap area.
                Dim Bg_T =
                  (Bg_pc /
                   result.LeakageFactor) / gapArea_m2

                Dim Bg_fringe_factor =
    GetBgCorrectionFactor(
        g,
        washerH,
        magH,
        topDiskH,
        input.MagnetID
    )

                ' This corrected value is the single gap induction used by the coil profile, the
                ' steel estimates and MMF_Gap.
                Dim Bg_smooth As Double =
    Bg_T * Bg_fringe_factor

                result.GapFluxDensity =
    Bg_smooth

                result.GapFluxDensityGauss =
    Bg_smooth * 10000.0

                result.TotalFlux =
                 Bg_pc

                ' The coil step receives the gap width in mm and the top-disk thickness as the gap
                ' height to select a fringe profile. If no profile is available it returns
                ' silently, leaving the curves unset without failing the solve.
                ComputeCYokeCoilBL(
                    result,
                    result.GapWidth,
                    input.TopDiskTH,
                    input.MagnetHeight,
                    Bg_smooth,
                    input
                )

                ' Splits the total magnet flux among active paths in proportion to permeance. The
                ' Flux values of all active terms, Pg included, add up to TotalFlux, and Pg's
                ' share is TotalFlux/σ.
                For Each t As LeakageTerm In result.LeakageTerms()

                    If t.IsActive Then
                        t.RatioToPg = t.Permeance / P_Pg
                        t.Flux = Bg_pc * (t.Permeance / P_total)
                    End If

                Next


                ' Each steel section is estimated from the gap induction and its own thickness,
                ' using a fixed coefficient set per part rather than the flux split above.
                result.FloorFlux =
                    CYokeSectionB(
                        result.GapFluxDensity,
                        input.FloorTH,
                        76.8202,
                        1.8715,
                        2.88,
                        1.2
                    )

                result.TopDiskFlux =
                    CYokeSectionB(
                        result.GapFluxDensity,
                        input.TopDiskTH,
                        1.6565,
                        0.1559,
                        2.9,
                        4.0
                    )

                result.WallFlux =
                    CYokeSectionB(
                        result.GapFluxDensity,
                        input.WallTH,
                        10.2517,
                        1.2207,
                        2.2815,
                        2.838
                    )

                ' All three parts are compared against the same steel curve.
                result.FloorSaturation =
                    SteelSaturationPct(
                        steelMat,
                        result.FloorFlux
                    )

                result.TopDiskSaturation =
                    SteelSaturationPct(
                        steelMat,
                        result.TopDiskFlux
                    )

                result.WallSaturation =
                    SteelSaturationPct(
                        steelMat,
                        result.WallFlux
                    )

                result.MMF_Magnet =
                    Math.Abs(H_pc) * magHeight_m

                ' Evaluates as (Bg/μ0)·g, the MMF across the gap.
                result.MMF_Gap =
                    result.GapFluxDensity /
                    Mu0 * gapWidth_m

                result.Converged =
                    True

                ' The solve is closed-form, so reaching this point always reports one iteration.
                result.Iterations = 1

            Catch ex As Exception

                result.ErrorMessage =
                    ex.Message

                result.Converged =
                    False

            End Try

            Return result

        End Function

        ''' <summary>
        ''' For example, TopDiskR 20 mm, GapOuterR 21 mm and a 6 mm top disk give Rm = 0.0205 m and
        ''' an area of 2π·0.0205·0.006 ≈ 7.73e-4 m².
        ''' </summary>
        Private Shared Function ComputeGapArea_m2(g As DerivedGeometry) As Double
            Dim Rm_m = (g.TopDiskR + g.GapOuterR) / 2 * 0.001
            Dim height_m = (g.Z3 - g.Z2) * 0.001
            Return 2.0 * Pi * Rm_m * height_m
        End Function

        ''' <summary>
        ''' Finds a GetBrAtTemp(Double) method by reflection so materials without one still work. A
        ''' missing method, a thrown exception or a non-positive result all fall back to the
        ''' late-bound Br_Tesla member.
        ''' </summary>
        Private Shared Function GetMagnetBrAtTemp(magnetMaterial As Object, temp As Double) As Double
            Try
                Dim method = magnetMaterial.GetType().GetMethod("GetBrAtTemp",
                     New Type() {GetType(Double)})
                If method IsNot Nothing Then
                    Dim result As Double =
                        CDbl(method.Invoke(magnetMaterial,
                                           New Object() {temp}))
                    If result > 0 Then Return result
                End If
            Catch
            End Try
            Return magnetMaterial.Br_Tesla
        End Function

        ' =========================================================================
        ' CYoke Coil bL — smooth B(z) profile with a user-controlled distribution.
        '
        ' Layers are parameterised by axial position. The winding distribution is
        '   N(z) = λ(z) · N_total
        'with λ(z) chosen by input.CoilProfile:
        '   Uniform                 λ = 1 / h
        '   RadialTaper             λ linear in z (heavier at outer edge)
        '   RadialPowerLaw          λ ∝ ((z' + 1)/2)^k  (k=2 over-weights outside)
        '   RadialInnerBoost        λ ∝ ((1 - z')/2)^k  (extra weight inward)
        '   TwoZoneRadial           piecewise-constant densities in outer 1/3 vs inner 2/3
        '   LayerStacked            smooth staircase from InnerLayers / OuterLayers
        '
        ' In every case d(bL)/dz remains smooth, the coil span still equals the
        ' winding height, and negative B(z) (magnet-to-yoke opposition) integrates
        ' on its own area — bL stays smooth and uncorrupted at every profile.
        ' =========================================================================
        Private Shared Sub ComputeCYokeCoilBL(
            result As MotorResultBH_CYoke,
            gapWidth As Double,
            gapHeight As Double,
            magH As Double,
            Bg_T As Double,
            input As MotorInputBH_CYoke)

            Dim extWH As Double = input.WindingHeight
            ' Nothing is integrated unless both the winding height (mm) and the gap induction are
            ' positive.
            If extWH <= 0 OrElse Bg_T <= 0 Then Return

            ' The fringe profile source must already be loaded; otherwise the coil curves stay
            ' unset.
            If Not CYokeFringeProfileReader.IsLoaded Then Return

            ' Profile values are normalised shape factors on the reader's z grid. Multiplying by
            ' Bg_T turns them into tesla, and NaN samples become zero field.
            Dim fullProfile As Double() =
            CYokeFringeProfileReader.GetProfile(gapWidth, gapHeight, magH)
            If fullProfile Is Nothing OrElse fullProfile.Length < 2 Then Return

            Dim fullGridN As Integer = fullProfile.Length
            Dim fullZ_mm(fullGridN - 1) As Double
            Dim fullB_T(fullGridN - 1) As Double

            For i As Integer = 0 To fullGridN - 1
                fullZ_mm(i) = CYokeFringeProfileReader.GridZ(i)
                Dim siRaw As Double = fullProfile(i)
                fullB_T(i) = If(Double.IsNaN(siRaw), 0.0, siRaw * Bg_T)
            Next

            ' --- Resample onto a uniform 0.05mm axial grid for robust integration ---
            Dim grid_z As Double()
            Dim grid_B As Double()

            Const fineStep As Double = 0.05 ' mm (same step that profile was resampled with)
            ' The point count covers the profile span in whole 0.05 mm steps; for example, a span
            ' from −10 to +10 mm gives 400 + 1 = 401 points. A target at or past the last z takes
            ' the last sample.
            Dim nFine As Integer = CInt(Math.Floor((fullZ_mm(fullGridN - 1) - fullZ_mm(0)) / fineStep)) + 1
            ReDim grid_z(nFine - 1)
            ReDim grid_B(nFine - 1)

            Dim srcIdx As Integer = 0
            For i As Integer = 0 To nFine - 1
                Dim zTarget As Double = fullZ_mm(0) + i * fineStep
                If zTarget >= fullZ_mm(fullGridN - 1) Then
                    grid_z(i) = fullZ_mm(fullGridN - 1)
                    grid_B(i) = fullB_T(fullGridN - 1)
                    Continue For
                End If
                ' srcIdx only moves forward, so GridZ must be ascending. Stopping at fullGridN − 2
                ' keeps srcIdx + 1 a valid index for the interpolation.
                While srcIdx < fullGridN - 2 AndAlso fullZ_mm(srcIdx + 1) <= zTarget
                    srcIdx += 1
                End While
                ' Linear interpolation weight between the bracketing source points; f = 0.4 gives
                ' 60% of the left sample plus 40% of the right.
                Dim f As Double = (zTarget - fullZ_mm(srcIdx)) / (fullZ_mm(srcIdx + 1) - fullZ_mm(srcIdx))
                grid_z(i) = zTarget
                grid_B(i) = fullB_T(srcIdx) * (1.0 - f) + fullB_T(srcIdx + 1) * f
            Next

            ' =========================================================
            ' Coil integration — handles positive and negative B(z)
            ' =========================================================
            ' Mode 1 (Uniform profile): blind integration over the
            '   symmetric winding span. Negative B(z) correctly
            '   subtracts from bL via the cumulative trapezoid.
            ' Mode 2 (Tapered / multi-layer profile): density
            '   λ(z) weights the integration via BuildLambda. Smooth
            '   in either sign region.
            Dim singleLayerProfile As Boolean = (input.CoilProfile = CoilProfile.Uniform)

            ' The density weights are built once on the fine grid and shared by every integration
            ' below, so the full and offset results use the same winding distribution.
            Dim lambda As Double() =
                CoilBLIntegrator.BuildLambda(grid_z,
                                             input.CoilProfile,
                                             extWH,
                                             input.CoilOuterFraction,
                                             input.CoilInnerLayers,
                                             input.CoilOuterLayers)

            ' Integrated bL over the full winding (offset = 0).
            Dim coilFull = CoilBLIntegrator.Integrate(grid_z, grid_B, lambda,
                                                      0,
                                                      singleLayerProfile,
                                                      extWH)

            ' Optional centre-plane integration at CoilOffset (kept for the
            ' "BL at offset" reading).
            Dim coilOff As CoilBLResult
            ' Reusing the zero-offset result avoids a second integration when no offset is set.
            If input.CoilOffset = 0 Then
                coilOff = coilFull
            Else
                coilOff = CoilBLIntegrator.Integrate(grid_z, grid_B, lambda,
                                                     input.CoilOffset,
                                                     singleLayerProfile,
                                                     extWH)
            End If

            ' The X arrays reference the same grid_z instance rather than copies.
            result.BCurveX = grid_z
            result.BCurveY = grid_B
            result.BLCurveX = grid_z
            result.BLCurveY = coilFull.IntegratedBArray
            result.IntegratedBCurveY = coilOff.IntegratedBArray
            result.IntegratedCoilB = coilOff.IntegratedCoilB
            result.Xmax82 = coilFull.Xmax82
            result.Xmax70 = coilFull.Xmax70

            ' =========================================================
            ' Diagnostic dump: writes the raw B(z) profile and the
            ' coil bL curve(s) to C:\Projects\FenneLioSolution\Diagnostic
            ' Files\CYoke_CoilBL_Diag.txt for engineering inspection.
            ' Safe to disable here when not needed.
            ' =========================================================
            Try
                ' Integrate with a uniform 0/1 weight over the winding span
                ' for comparison with the profile-weighted result.
                Dim onesZ(grid_z.Length - 1) As Double
                ' The mask is centred on z = 0: 1 inside ±extWH/2 and 0 outside.
                For i As Integer = 0 To grid_z.Length - 1
                    onesZ(i) = If(Math.Abs(grid_z(i)) <= extWH / 2.0, 1.0, 0.0)
                Next
                ' Passing False for the single-layer flag sends this mask through the weighted
                ' path, giving a rectangular-window reference curve.
                Dim blindCoil = CoilBLIntegrator.Integrate(grid_z, grid_B, onesZ,
                                                            0,
                                                            False,
                                                            extWH)
                ' Find |uniform blind - tapered| difference along the curve.
                Dim maxDiff As Double = 0
                Dim peakVal As Double = 0
                ' Pointwise comparison along the shared grid; peakVal tracks only the positive
                ' maximum of the reference curve.
                For i As Integer = 0 To grid_z.Length - 1
                    maxDiff = Math.Max(maxDiff, Math.Abs(coilFull.IntegratedBArray(i) - blindCoil.IntegratedBArray(i)))
                    peakVal = Math.Max(peakVal, blindCoil.IntegratedBArray(i))
                Next

                ' Sample non-zero λ positions only.
                Dim nNonZero As Integer = lambda.Count(Function(w) w > 0)
                Dim lamMin As Double = Double.MaxValue
                Dim lamMax As Double = 0
                For Each v As Double In lambda
                    If v > 0 Then
                        lamMin = Math.Min(lamMin, v)
                        lamMax = Math.Max(lamMax, v)
                    End If
                Next
                ' With no positive weights the sentinel is reset, so the dump shows 0.
                If lamMin = Double.MaxValue Then lamMin = 0

                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("CYoke CoilBL diagnostic — " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                sb.AppendLine(String.Format("CoilProfile received : {0}", input.CoilProfile))
                sb.AppendLine(String.Format("InnerLayers/OuterLayers/OuterFraction : {0}/{1}/{2:F4}",
                                            input.CoilInnerLayers, input.CoilOuterLayers, input.CoilOuterFraction))
                sb.AppendLine(String.Format("CoilOffset : {0}   WindingHeight : {1}",
                                            input.CoilOffset, extWH))
                sb.AppendLine(String.Format("Fine grid points : {0}   lambda support points : {1}   lambda min/max in support : {2}/{3}",
                                            grid_z.Length, nNonZero, lamMin, lamMax))
                sb.AppendLine(String.Format("Blind-vs-uniform max |diff| : {0:F6} T   uniform peak : {1:F6} T   diff/peak : {2} %",
                                            maxDiff, peakVal,
                                            If(peakVal > 0, (100 * maxDiff / peakVal).ToString("F2"), "-")))
                sb.AppendLine(String.Format("IntegratedCoilB : {0:F6}   Xmax82 : {1:F3}   Xmax70 : {2:F3}",
                                            result.IntegratedCoilB, result.Xmax82, result.Xmax70))
                sb.AppendLine("")
                sb.AppendLine("z_mm, B_T(z), BL_uniform_T, BL_taper_T")
                For i As Integer = 0 To grid_z.Length - 1
                    sb.AppendLine(String.Format("{0:F3}, {1:F6}, {2:F6}, {3:F6}",
                                                grid_z(i), grid_B(i),
                                                blindCoil.IntegratedBArray(i),
                                                coilFull.IntegratedBArray(i)))
                Next
                ' Overwrites a fixed file on each call; any I/O failure is swallowed by the empty
                ' Catch, so the results are unaffected.
                IO.File.WriteAllText("C:\Projects\FenneLioSolution\Diagnostic Files\CYoke_CoilBL_Diag.txt", sb.ToString())
            Catch
                ' Diagnostic only — never let it disturb the calculation path.
            End Try
        End Sub

        ''' <summary>
        ''' Empirical section estimate in which Ro = α·Bg/t^β rises as the part gets thinner, and
        ''' Ro/(1 + (Ro/Bcap)^p)^(1/p) bends it smoothly toward the ceiling Bcap. With the floor
        ''' set, Bg = 1 T and t = 5 mm give Ro ≈ 76.82/20.33 ≈ 3.78 and a result of about 1.83 T,
        ''' below the 2.88 cap. A larger p gives a sharper knee.
        ''' </summary>
        Private Shared Function CYokeSectionB(Bg_T As Double, thickness_mm As Double,
                                              alpha As Double, beta As Double,
                                              Bcap As Double, p As Double) As Double
            If thickness_mm <= 0 OrElse Bg_T <= 0 Then Return 0.0
            Dim Ro = alpha * Bg_T / (thickness_mm ^ beta)
            Return Ro / (1.0 + (Ro / Bcap) ^ p) ^ (1.0 / p)
        End Function

        ''' <summary>
        ''' Returns 0 when the material has fewer than two B-H points or a non-positive peak.
        ''' Otherwise it gives |B| as a percentage of 85% of the largest tabulated |B|; for example,
        ''' 1.7 T against a 2.0 T peak gives 100%.
        ''' </summary>
        Private Shared Function SteelSaturationPct(mat As Repositories.SteelBHMaterial,
                                           B_T As Double) As Double
            If mat Is Nothing OrElse mat.BHPoints Is Nothing OrElse
               mat.BHPoints.Count < 2 Then Return 0.0
            Dim Bmax = mat.BHPoints.Max(Function(p) Math.Abs(p.B))
            If Bmax <= 0 Then Return 0.0
            Return Math.Abs(B_T) / (Bmax * 0.85) * 100.0
        End Function


    End Class

End Namespace
