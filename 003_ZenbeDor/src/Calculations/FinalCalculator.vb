Namespace Calculations
    ''' <summary>
    ''' Stateless calculator with one entry point, the shared Calculate. It fills a new FinalResult
    ''' step by step, and later steps read values that earlier steps stored in the result.
    ''' </summary>
    Public Class FinalCalculator
        Private Const Pi As Double = 3.141592653589793
        Private Const AirDensity As Double = 1.18
        Private Const SpeedOfSound As Double = 345.0
        ''' <summary>
        ''' Reference pressure used as the divisor in the SPL figures; 20·log10 of the computed
        ''' value over it gives decibels.
        ''' </summary>
        Private Const RefSPL As Double = 0.00002

        ''' <summary>
        ''' Every field defaults to 0 except NominalImpedance (8) and NumberOfCoils (1). A 0 in an
        ''' optional field quietly skips every step that needs it.
        ''' </summary>
        Public Class FinalInput
            Public Property Sd As Double = 0
            Public Property ConeFo As Double = 0
            Public Property ConeEdgeMass As Double = 0
            Public Property SpiderDeflection As Double = 0
            Public Property SpiderDeflMass As Double = 0
            Public Property DustCapMass As Double = 0
            Public Property MiscMass As Double = 0
            Public Property Qms As Double = 0
            Public Property CoilWeight As Double = 0
            Public Property DCR As Double = 0
            Public Property WireLength As Double = 0
            Public Property WindingHeight As Double = 0
            Public Property IntCoilB As Double = 0
            Public Property FPTH As Double = 0
            Public Property GapWidth As Double = 0
            Public Property Bg As Double = 0
            Public Property NominalImpedance As Double = 8.0
            Public Property NumberOfCoils As Integer = 1
        End Class

        ''' <summary>
        ''' IsValid becomes True only when Calculate runs to the end. Any output whose preconditions
        ''' were not met keeps its default 0.
        ''' </summary>
        Public Class FinalResult
            Public Property IsValid As Boolean = False
            Public Property ErrorMessage As String = ""

            Public Property ConeCms As Double = 0
            Public Property SpiderCms As Double = 0
            Public Property CmsTotal As Double = 0
            Public Property Mmd As Double = 0
            Public Property MmsFreeAir As Double = 0
            Public Property MmsInfiniteBaffle As Double = 0
            Public Property AirMass As Double = 0
            Public Property NonCoilMass As Double = 0
            Public Property BL As Double = 0
            Public Property Fo As Double = 0
            Public Property Qes As Double = 0
            Public Property Qms As Double = 0
            Public Property Qts As Double = 0
            Public Property FoQts As Double = 0
            Public Property VasLiters As Double = 0
            Public Property VasCuFt As Double = 0
            Public Property SPL_283V As Double = 0
            Public Property SPL_1W As Double = 0
            Public Property SPL_1W_Nom As Double = 0
            Public Property XmaxPhysical As Double = 0
            Public Property Xmax10 As Double = 0
            Public Property Xmax20 As Double = 0
            Public Property GapSymmetryOffset As Double = 0
            Public Property Rme As Double = 0
            Public Property Fme As Double = 0
            Public Property ReSeries As Double = 0
            Public Property ReParallel As Double = 0
            Public Property BL_Series As Double = 0
            Public Property BL_Parallel As Double = 0
            Public Property SPL_283V_Series As Double = 0
            Public Property SPL_283V_Parallel As Double = 0
        End Class

        Public Shared Function Calculate(ByVal input As FinalInput) As FinalResult
            Dim result As New FinalResult()

            Try
                ' Only Sd, ConeFo and Qms stop the calculation. Each failure returns a result with
                ' IsValid False and only ErrorMessage set.
                If input.Sd <= 0 Then
                    result.ErrorMessage = "Sd (effective area) is required"
                    Return result
                End If

                If input.ConeFo <= 0 Then
                    result.ErrorMessage = "Cone Fo is required"
                    Return result
                End If

                If input.Qms <= 0 Then
                    result.ErrorMessage = "Qms is required"
                    Return result
                End If

                result.Qms = input.Qms

                ' Radius of a circle of area Sd. Both coefficients below scale with its inverse,
                ' so a larger cone gets smaller per-area terms.
                Dim radius As Double = Math.Sqrt(input.Sd / Pi)

                Dim krad As Double = 0.3188239911945562 / radius
                Dim kmass As Double = 0.31919000000000003 / radius

                If input.ConeFo > 0 AndAlso input.ConeEdgeMass > 0 Then
                    ' Cone compliance from its free resonance, C = 1/((2πf)²·m). Here m is the
                    ' edge mass divided by 1000 plus an air-load term built from kmass and Sd².
                    ' The result is stored ×1e6.
                    Dim conecms_m As Double = 1.0 / ((2 * Pi * input.ConeFo) ^ 2 * (input.ConeEdgeMass / 1000.0 + 2 * kmass * input.Sd * input.Sd))
                    result.ConeCms = conecms_m * 1000000.0
                End If

                If input.SpiderDeflection > 0 AndAlso input.SpiderDeflMass > 0 Then
                    ' Static deflection test: compliance is deflection over the weight force of
                    ' the hanging mass (mass × 9.8). Both inputs are divided by 1000 first.
                    Dim spidercms_m As Double = (input.SpiderDeflection / 1000.0) / (9.8 * (input.SpiderDeflMass / 1000.0))
                    result.SpiderCms = spidercms_m * 1000000.0
                End If

                If result.ConeCms > 0 AndAlso result.SpiderCms > 0 Then
                    Dim cmsCone_m As Double = result.ConeCms / 1000000.0
                    Dim cmsSpider_m As Double = result.SpiderCms / 1000000.0
                    ' Cone and spider compliances combine like resistors in parallel, so 1000 and
                    ' 1000 give 500. If either is 0, CmsTotal stays 0, which later zeroes Fo, Qes,
                    ' Vas and the SPL figures while IsValid still ends True.
                    Dim cmsTotal_m As Double = 1.0 / (1.0 / cmsCone_m + 1.0 / cmsSpider_m)
                    result.CmsTotal = cmsTotal_m * 1000000.0
                End If

                ' Moving mass without the coil; Mmd then adds the coil weight. These stay in the
                ' stored unit, while the /1000 values below feed the formulas.
                result.NonCoilMass = input.ConeEdgeMass + input.DustCapMass + input.MiscMass

                result.Mmd = input.CoilWeight + result.NonCoilMass

                Dim mmd_kg As Double = result.Mmd / 1000.0

                ' Free-air moving mass adds one kmass air-load term. The infinite-baffle figure
                ' uses twice the krad term instead. AirMass is the difference between the free-air
                ' mass and Mmd, back in the stored unit.
                Dim mms_air_kg As Double = mmd_kg + kmass * input.Sd * input.Sd
                result.MmsFreeAir = mms_air_kg * 1000.0

                Dim mms_infbaf_kg As Double = mmd_kg + 2 * krad * input.Sd * input.Sd
                result.MmsInfiniteBaffle = mms_infbaf_kg * 1000.0

                result.AirMass = result.MmsFreeAir - result.Mmd

                ' A coil count of zero or less is treated as one coil, so the division below never
                ' uses zero.
                Dim n As Integer = If(input.NumberOfCoils > 0, input.NumberOfCoils, 1)

                result.BL = input.IntCoilB * input.WireLength

                result.BL_Series = result.BL

                ' For parallel coils, BL is divided by the coil count, so BL 10 with 2 coils gives
                ' 5. The series value keeps the full BL.
                result.BL_Parallel = If(n > 1, result.BL / n, result.BL)

                If result.CmsTotal > 0 AndAlso result.MmsFreeAir > 0 Then
                    Dim cms_m As Double = result.CmsTotal / 1000000.0
                    ' Resonance from total compliance and free-air mass, f = 1/(2π√(M·C)), with
                    ' both values back in base units.
                    result.Fo = 1.0 / (2 * Pi * Math.Sqrt(mms_air_kg * cms_m))
                End If

                If result.BL > 0 AndAlso result.CmsTotal > 0 Then
                    Dim cms_m As Double = result.CmsTotal / 1000000.0
                    ' Qes = (Re/BL²)·√(M/C). A DCR of 0 gives Qes 0, which then disables Qts,
                    ' FoQts and the whole SPL block.
                    result.Qes = (input.DCR / (result.BL * result.BL)) * Math.Sqrt(mms_air_kg / cms_m)
                End If

                If result.Qms > 0 AndAlso result.Qes > 0 Then
                    ' Combined Q: Qms 4 and Qes 0.5 give 2/4.5 ≈ 0.444.
                    result.Qts = (result.Qms * result.Qes) / (result.Qms + result.Qes)
                End If

                If result.Qts > 0 Then
                    result.FoQts = result.Fo / result.Qts
                End If

                If result.CmsTotal > 0 Then
                    Dim cms_m As Double = result.CmsTotal / 1000000.0
                    ' Vas scales with Sd² and compliance, and the ×1000 gives the liter figure.
                    ' The cubic-feet value is converted from liters.
                    result.VasLiters = 140449.5 * (input.Sd * input.Sd) * cms_m * 1000.0
                    result.VasCuFt = result.VasLiters * 0.0353147
                End If

                ' All three SPL lines share one expression and differ only in the last factor: √8
                ' for SPL_283V, √DCR for SPL_1W and √NominalImpedance for SPL_1W_Nom. If any guard
                ' fails, all three stay 0, and so do the series and parallel copies below.
                If result.Fo > 0 AndAlso result.VasLiters > 0 AndAlso input.DCR > 0 AndAlso result.Qes > 0 Then

                    result.SPL_283V = 20 * Math.Log10(Math.Sqrt(7.414158662471912) / SpeedOfSound * Math.Pow(result.Fo, 1.5) * Math.Sqrt(result.VasLiters / 1000.0 / input.DCR / result.Qes) / RefSPL * Math.Sqrt(8.0))

                    result.SPL_1W = 20 * Math.Log10(Math.Sqrt(7.414158662471912) / SpeedOfSound * Math.Pow(result.Fo, 1.5) * Math.Sqrt(result.VasLiters / 1000.0 / input.DCR / result.Qes) / RefSPL * Math.Sqrt(input.DCR))

                    result.SPL_1W_Nom = 20 * Math.Log10(Math.Sqrt(7.414158662471912) / SpeedOfSound * Math.Pow(result.Fo, 1.5) * Math.Sqrt(result.VasLiters / 1000.0 / input.DCR / result.Qes) / RefSPL * Math.Sqrt(input.NominalImpedance))
                End If

                result.SPL_283V_Series = result.SPL_283V

                ' Parallel adds 10·log10(n²), so two coils add about 6.02 dB.
                result.SPL_283V_Parallel = If(n > 1, result.SPL_283V + 10.0 * Math.Log10(n * n), result.SPL_283V)

                ' Half the difference between winding height and FPTH, made positive. Values of 12
                ' and 6 give 3, so Xmax10 is 3.3 and Xmax20 is 3.9.
                result.XmaxPhysical = Math.Abs((input.WindingHeight - input.FPTH) / 2.0)

                result.Xmax10 = result.XmaxPhysical * 1.1

                result.Xmax20 = result.XmaxPhysical * 1.3

                result.GapSymmetryOffset = 0.0

                If input.DCR > 0 Then
                    ' Rme = BL²/DCR and Fme = BL/√DCR, both skipped when DCR is 0. BL 10 and DCR
                    ' 6.4 give Rme 15.625 and Fme about 3.95.
                    result.Rme = (result.BL * result.BL) / input.DCR
                End If

                If input.DCR > 0 Then
                    result.Fme = result.BL / Math.Sqrt(input.DCR)
                End If

                ' ReSeries copies DCR, and ReParallel divides it by the square of the coil count,
                ' so 6.4 with 2 coils gives 1.6.
                result.ReSeries = input.DCR
                result.ReParallel = If(n > 1, input.DCR / (n * n), input.DCR)

                result.IsValid = True

            Catch ex As Exception
                ' Any exception becomes an error message with IsValid left False, so the caller
                ' always gets a result object back.
                result.ErrorMessage = $"Calculation error: {ex.Message}"
            End Try

            Return result
        End Function
    End Class
End Namespace
