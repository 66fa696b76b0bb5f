Namespace Calculations
    ''' <summary>
    ''' Stateless Shared methods. CalculateFromPhysical fills a TSParameters, and the smaller
    ''' helpers convert between geometry, mass and enclosure values.
    ''' </summary>
    Public Class ThieleSmallCalculator

        ''' <summary>
        ''' AirDensity and SpeedOfSound feed the efficiency and air-mass formulas.
        ''' </summary>
        Private Const Pi As Double = 3.141592653589793
        Private Const SpeedOfSound As Double = 343 ' m/s
        Private Const AirDensity As Double = 1.204 ' kg/m³
        Private Const RefDistance As Double = 1 ' 1 meter reference
        Private Const RefPower As Double = 1 ' 1 Watt reference

        ''' <summary>
        ''' Result holder with mixed units: Sd in m², Mms in kg and Cms in m/N, but Vas in litres,
        ''' Efficiency in percent and Xmax in mm. IsValid becomes True only after every step
        ''' completes.
        ''' </summary>
        Public Class TSParameters
            Public Property IsValid As Boolean = False
            Public Property ErrorMessage As String = ""

            ' Thiele-Small Parameters
            Public Property Fs As Double = 0          ' Resonant frequency (Hz)
            Public Property Re As Double = 0          ' Voice coil DC resistance (Ohm)
            Public Property Qes As Double = 0         ' Electrical Q factor at Fs
            Public Property Qms As Double = 0         ' Mechanical Q factor at Fs
            Public Property Qts As Double = 0         ' Total Q factor at Fs
            Public Property Vas As Double = 0         ' Equivalent volume compliance (L)
            Public Property Sd As Double = 0          ' Piston area (m²)
            Public Property BL As Double = 0          ' Force factor (T·m)
            Public Property Le As Double = 0          ' Voice coil inductance (H)
            Public Property Mms As Double = 0         ' Moving mass (kg)
            Public Property Cms As Double = 0         ' Mechanical compliance (m/N)
            Public Property Rms As Double = 0         ' Mechanical resistance (kg/s)

            ' Calculated Parameters
            Public Property Efficiency As Double = 0  ' Electroacoustical efficiency (%)
            Public Property Sensitivity As Double = 0 ' Reference efficiency (dB)
            Public Property EBP As Double = 0         ' Efficiency-bandwidth product
            Public Property Xmax As Double = 0        ' Maximum linear excursion (mm)
            Public Property Vd As Double = 0         ' Voice coil swept volume (cm³)
            Public Property PowerHandling As Double = 0 ' Suggested power handling (W)

            ' Enclosure Suggestions
            Public Property SuggestedSealedVb As Double = 0  ' Suggested sealed box volume (L)
            Public Property SuggestedSealedQtc As Double = 0 ' Suggested sealed box Qtc
            Public Property SuggestedVentedVb As Double = 0  ' Suggested vented box volume (L)
            Public Property SuggestedVentedFb As Double = 0  ' Suggested vented box tuning frequency
        End Class

        ''' <summary>
        ''' Inputs are Sd in cm², Mms in g, Cms in μm/N or mm/N per the flag, and Xmax in mm. BL, Re
        ''' and Le pass through unchanged.
        ''' </summary>
        Public Shared Function CalculateFromPhysical(sd As Double, mms As Double, cms As Double, cmsIsInMicrometers As Boolean, bl As Double, re As Double, le As Double, qms As Double, Optional xmax As Double = 0) As TSParameters
            Dim parameters As New TSParameters()

            Try
                ' Convert units to SI
                Dim sdSI As Double = sd / 10000.0      ' cm² to m²
                Dim mmsSI As Double = mms / 1000.0     ' grams to kg
                Dim cmsSI As Double
                If cmsIsInMicrometers Then
                    cmsSI = cms / 1000000.0           ' μm/N to m/N
                Else
                    cmsSI = cms / 1000.0             ' mm/N to m/N
                End If

                ' Store basic parameters
                parameters.Sd = sdSI
                parameters.Mms = mmsSI
                parameters.Cms = cmsSI
                parameters.BL = bl
                parameters.Re = re
                parameters.Le = le
                parameters.Xmax = xmax

                ' Calculate resonant frequency
                Dim fs As Double = 1.0 / (2.0 * Pi * Math.Sqrt(mmsSI * cmsSI))
                parameters.Fs = fs

                ' Calculate Rms
                Dim rms As Double
                ' A Qms of zero or less is replaced by 5 before Rms = √(M/C)/Qms.
                If qms > 0 Then
                    rms = Math.Sqrt(mmsSI / cmsSI) / qms
                    parameters.Qms = qms
                Else
                    qms = 5.0 ' Default Qms
                    rms = Math.Sqrt(mmsSI / cmsSI) / qms
                    parameters.Qms = qms
                End If
                parameters.Rms = rms

                ' Calculate other TS parameters
                Dim qes As Double = re * Math.Sqrt(mmsSI * cmsSI) / (bl * bl)
                parameters.Qes = qes

                ' Qts combines the two Qs like parallel resistors, so Qes 0.5 and Qms 5 give
                ' 0.4545.
                Dim qts As Double = qes * qms / (qes + qms)
                parameters.Qts = qts

                ' Vas = rho * c² * Sd² * Cms
                Dim vas As Double = 141649.396 * (sdSI * sdSI) * cmsSI
                parameters.Vas = vas * 1000.0 ' Convert to liters

                ' Calculate efficiency
                Dim efficiency As Double = AirDensity * bl * bl * sdSI * sdSI / (2.0 * Pi * SpeedOfSound * mmsSI * mmsSI * re)
                parameters.Efficiency = efficiency * 100.0

                ' Calculate sensitivity (dB SPL at 1W/1m)
                Dim sensitivity As Double = 112.1 + 10.0 * Math.Log10(efficiency)
                parameters.Sensitivity = sensitivity

                ' Calculate EBP
                Dim ebp As Double = fs / qes
                parameters.EBP = ebp

                ' Calculate Vd (voice coil swept volume)
                If xmax > 0 Then
                    ' 200 cm² and 5 mm give 100 cm³.
                    parameters.Vd = sdSI * 10000 * xmax / 10.0 ' cm² × mm / 10 = cm³
                End If

                ' Estimate power handling based on Xmax
                If xmax > 0 Then
                    ' Xmax 5 mm and Re 6 Ω give 150 W.
                    parameters.PowerHandling = (xmax / 10.0) * re * 50.0
                End If

                ' Enclosure suggestions
                ' Sealed box (optimal Qtc = 0.707)
                Dim sealedQtc As Double = 0.707
                ' The denominator is positive only when Qts < 0.707. For example, Qts 0.4 gives
                ' 1.7675² − 1 = 2.124, so a Vas of 50 L yields 23.5 L.
                Dim sealedDenominator As Double = (sealedQtc / qts) * (sealedQtc / qts) - 1.0

                If sealedDenominator > 0 Then
                    parameters.SuggestedSealedVb = parameters.Vas / sealedDenominator
                    parameters.SuggestedSealedQtc = sealedQtc
                End If

                ' Vented box (simplified calculation)
                If parameters.EBP > 50 Then
                    parameters.SuggestedVentedVb = 15.0 * parameters.Vas * (qts * qts * qts * qts)
                    parameters.SuggestedVentedFb = 0.42 * fs / qts
                End If

                parameters.IsValid = True

            Catch ex As Exception
                ' IsValid stays False, and any fields set before the failure remain.
                parameters.ErrorMessage = $"Calculation error: {ex.Message}"
            End Try

            Return parameters
        End Function
        Public Shared Function CalculateAirLoadMass(effectiveDiameter As Double) As Double
            ' Effective diameter in mm
            ' Returns air load mass in g
            Dim radius As Double = effectiveDiameter / 2000.0 ' meters
            ' A 100 mm diameter gives r = 0.05 m, so 8/3 × 1.204 × 1.25e-4 kg ≈ 0.40 g.
            Dim airLoadMass As Double = 8.0 / 3.0 * AirDensity * radius ^ 3 * 1000 ' 8/3 * ρ * r³ for both sides
            Return airLoadMass
        End Function

        ''' <summary>
        ''' Inverts Sd = π·r²: 200 cm² gives a radius of 7.98 cm, or a diameter of 159.6 mm.
        ''' </summary>
        Public Shared Function CalculateEffectiveDiameter(sdCm2 As Double) As Double
            ' Sd in cm², returns effective diameter in mm
            Return 2 * Math.Sqrt(sdCm2 / Pi) * 10
        End Function

        ''' <summary>
        ''' Subtracts one surround width from the diameter, then ÷20 gives a radius in cm. An OD of
        ''' 170 mm and a width of 20 mm give r = 7.5 cm and 176.7 cm².
        ''' </summary>
        Public Shared Function CalculateSd(coneOD As Double, surroundWidth As Double) As Double
            ' Cone outer diameter and surround width in mm
            ' Returns Sd in cm²
            Dim coneID As Double = (coneOD - surroundWidth) / 20.0 ' radius in cm
            Return Pi * coneID * coneID
        End Function

        ''' <summary>
        ''' Vas is stored in litres, so boxVolume must be too. Vas 50 and Vb 23.5 give √3.128 =
        ''' 1.769, which turns Qts 0.4 back into 0.707.
        ''' </summary>
        Public Shared Function CalculateSealedResponse(params As TSParameters, boxVolume As Double) As (Fc As Double, Qtc As Double)
            Dim alpha As Double = params.Vas / boxVolume
            Dim fc As Double = params.Fs * Math.Sqrt(1 + alpha)
            Dim qtc As Double = params.Qts * Math.Sqrt(1 + alpha)
            Return (fc, qtc)
        End Function

        Public Shared Function CalculatePortDimensions(boxVolume As Double, tuningFrequency As Double, portDiameter As Double) As Double
            ' portDiameter in mm, returns port length in mm
            Dim portRadius As Double = portDiameter / 10.0 ' cm
            ' Length falls with the square of the tuning frequency and with box volume. The
            ' subtracted term grows with the port size, so the result can come out negative.
            Dim portLength As Double = (23562.5 * portRadius * portRadius / (tuningFrequency * tuningFrequency * boxVolume)) - (0.732 * portRadius)
            Return portLength * 10.0 ' Convert to mm
        End Function

    End Class
End Namespace
