Option Strict On
Option Explicit On

Imports System.IO

Namespace Calculations

    ''' <summary>
    ''' Result of CoilBLArray integration.
    ''' Holds the profile and the limit values derived from it.
    ''' </summary>
    Public Class CoilBLResult
        ''' <summary>
        ''' Integrated field per sample, in the same length and order as the bX array passed to
        ''' Integrate. Samples whose weight sum or window count is zero stay at 0.
        ''' </summary>
        Public IntegratedBArray() As Double
        ''' <summary>
        ''' Value at the sample whose position is nearest x = 0. It is not interpolated.
        ''' </summary>
        Public IntegratedCoilB As Double
        Public Xmax82 As Double   ' |x| distance where IntegratedCoilB falls below 82% of its maximum
        Public Xmax70 As Double   ' same at 70%
    End Class

    ''' <summary>
    ''' Integration of CoilBLArray with typed coil profiles.
    ''' 
    ''' Composition model:
    '''   IntegratedCoilB(x) = SUM over z of lambda(z) x bNoCoil(x + z) / SUM over z of lambda(z)
    ''' where lambda(z) is the turns-profile weight (0 outside the coil).
    '''
    ''' Two execution paths:
    '''
    ''' Fast path — Uniform profile, no offset.
    '''   CoilBL(x) = mean(BX in [x +/- WH/2]) over the profile samples.
    '''
    ''' General path — Stepped coils and Uniform + offset.
    '''   Linear interpolation of bNoCoil at the shifted positions, weighted by lambda.
    ''' </summary>
    Public NotInheritable Class CoilBLIntegrator

        ''' <summary>
        ''' The class exposes only shared members, so the private constructor stops instances being
        ''' created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Build the turns-profile array lambda on the z-axis.
        ''' 
        ''' Requires:
        '''   zAxis         sample positions
        '''   profile       Uniform | EdgeLoaded | CentreLoaded
        '''   windingHeight full axial height WH (mm)
        '''   outerFraction outer band height = outerFraction*WH
        '''   innerLayers   number of radial layers covering the inner axial band
        '''   outerLayers   number of radial layers covering the outer axial bands
        '''
        ''' Weights (0 where |z| > WH/2):
        '''   EdgeLoaded   lambda = outerLayers in outer bands, innerLayers in middle
        '''   CentreLoaded lambda = innerLayers in middle band, outerLayers in outer bands
        '''   Uniform      lambda = 1 inside band
        ''' </summary>
        Public Shared Function BuildLambda(zAxis() As Double, profile As CoilProfile,
                                           windingHeight As Double,
                                           outerFraction As Double,
                                           innerLayers As Integer,
                                           outerLayers As Integer) As Double()
            Dim n = zAxis.Length
            ' One weight per z sample, indexed like zAxis. Integrate reads it with the same
            ' indices as bX, so both must be built on the same axis.
            Dim lam(n - 1) As Double
            Dim halfWH = windingHeight / 2.0
            Dim outerH = outerFraction * windingHeight
            ' Half-height of the middle band, measured from z = 0. It is clamped to zero when
            ' outerFraction is 0.5 or more, so every nonzero |z| inside the winding then counts as
            ' outer. Example: WH = 12 and outerFraction = 1/3 give halfWH = 6, outerH = 4 and
            ' innerH = 2, so |z| = 3 lies in an outer band and |z| = 1 in the middle.
            Dim innerH = Math.Max(0.0, halfWH - outerH)     ' middle band half-height

            For i = 0 To n - 1
                Dim az = Math.Abs(zAxis(i))
                ' Samples exactly at |z| = WH/2 still count as inside the winding; only samples
                ' strictly beyond it get zero weight.
                If az > halfWH Then
                    lam(i) = 0.0
                    Continue For
                End If
                Select Case profile
                    Case CoilProfile.Uniform
                        lam(i) = 1.0
                    Case CoilProfile.EdgeLoaded
                        ' A sample exactly at |z| = innerH gets innerLayers here, the same band
                        ' assignment as the CentreLoaded case. The two profiles therefore differ
                        ' only in which count is larger.
                        If az > innerH Then
                            lam(i) = CDbl(outerLayers)   ' outer band
                        Else
                            lam(i) = CDbl(innerLayers)
                        End If
                    Case CoilProfile.CentreLoaded
                        If az <= innerH Then
                            lam(i) = CDbl(innerLayers)   ' middle band (includes boundary)
                        Else
                            lam(i) = CDbl(outerLayers)
                        End If
                    ' Any other profile value falls back to unit weight, the same as Uniform.
                    Case Else
                        lam(i) = 1.0
                End Select
            Next
            Return lam
        End Function

        ''' <summary>
        ''' Integrate BNoCoilArray against a coil profile defined by BuildLambda.
        '''
        ''' General path uses linear interpolation of B at the shifted positions,
        ''' weighted by lambda.  Fast path for Uniform+NoOffset is the boxcar mean.
        '''
        ''' coilOffset  optional Z stagger added to each winding position (mm).
        ''' isUniformBitIdentical  true to use the boxcar fast path (lambda unused).
        ''' </summary>
        Public Shared Function Integrate(bX() As Double, bY() As Double,
                                         lambda() As Double,
                                         coilOffset As Double,
                                         isUniformBitIdentical As Boolean,
                                         windingHeight As Double) As CoilBLResult
            Dim n = bX.Length
            Dim intB(n - 1) As Double
            ' The running maximum starts at zero, so if every integrated value is zero or negative
            ' the maximum passed to Finalise stays zero.
            Dim maxIntB As Double = 0.0

            ' The fast path needs both the flag and an offset of exactly zero. With a nonzero
            ' offset the flag is ignored and the lambda-weighted path runs, so lambda must then be
            ' a real array of length n.
            If isUniformBitIdentical AndAlso coilOffset = 0.0 Then
                ' Fast path: boxcar formula -- sub-array averaging.
                Dim wh = windingHeight
                For i = 0 To n - 1
                    Dim xn = bX(i)
                    Dim sum As Double = 0.0
                    Dim cnt As Integer = 0

                    ' Scans every sample, so the cost is n squared. Positions are tested by value,
                    ' so bX need not be evenly spaced, and the window includes both edges at x +/-
                    ' WH/2.
                    For si = 0 To n - 1
                        Dim sx = bX(si)
                        If sx >= xn - wh / 2.0 AndAlso sx <= xn + wh / 2.0 Then
                            sum += bY(si)
                            cnt += 1
                        End If
                    Next

                    ' With a non-negative WH the sample at xn always lies in its own window, so
                    ' cnt is at least 1; otherwise the value stays 0.
                    If cnt > 0 Then
                        intB(i) = sum / cnt
                    End If

                    If intB(i) > maxIntB Then maxIntB = intB(i)
                Next

                Return Finalise(bX, intB, maxIntB)

            Else
                ' General path: lambda-weighted mean of interpolated B at the
                ' physical axial positions.
                For i = 0 To n - 1
                    Dim xn = bX(i)
                    Dim wSum As Double = 0.0
                    Dim bSum As Double = 0.0
                    For si = 0 To n - 1
                        ' Index si treats bX(si) as the coil-relative z position of lambda(si), so
                        ' this loop relies on lambda having been built with bX as its zAxis.
                        Dim sampleLambda = lambda(si)
                        If sampleLambda <> 0.0 Then
                            ' Field seen by the winding element at z when the coil sits at xn: B
                            ' is read at z + x + offset. Example: z = -2, x = 5 and offset = 1
                            ' read B at 4 mm.
                            Dim atPos = bX(si) + xn + coilOffset
                            ' InterpolateB clamps positions beyond the profile to its end values,
                            ' so windings past either end see the end field.
                            Dim bVal = InterpolateB(bX, bY, atPos)
                            bSum += bVal * sampleLambda
                            wSum += sampleLambda
                        End If
                    Next
                    ' A weighted mean, so the absolute layer counts cancel and only their ratios
                    ' matter. An all-zero lambda leaves the value at 0.
                    If wSum > 0.0 Then
                        intB(i) = bSum / wSum
                    End If
                    If intB(i) > maxIntB Then maxIntB = intB(i)
                Next

                Return Finalise(bX, intB, maxIntB)
            End If
        End Function

        ''' <summary>Build the CoilBLResult including centre value and Xmax bounds.</summary>
        Private Shared Function Finalise(bX() As Double, integratedB() As Double,
                                         maxIntB As Double) As CoilBLResult
            Dim n = bX.Length
            Dim res As New CoilBLResult() With {.IntegratedBArray = integratedB}

            ' Centre value at the sample closest to x = 0 (bX is NOT necessarily symmetric).
            Dim closestIdx As Integer = 0
            Dim minDist As Double = Double.MaxValue
            For i = 0 To n - 1
                Dim d = Math.Abs(bX(i))
                If d < minDist Then
                    minDist = d
                    closestIdx = i
                End If
            Next
            res.IntegratedCoilB = integratedB(closestIdx)

            ' Xmax82 / Xmax70: the |x| distances from centre where the integrated
            ' profile falls below 82% / 70% of its maximum.
            Dim level82 As Double = maxIntB * 0.82
            ' Both thresholds scale the overall maximum, not the centre value, so an off-centre
            ' peak sets the level.
            Dim level70 As Double = maxIntB * 0.7
            Dim xLeft82 As Double = 0.0, xLeft70 As Double = 0.0   ' drop found walking right
            Dim xRight82 As Double = 0.0, xRight70 As Double = 0.0  ' drop found walking left

            ' Walk right from centre
            For i = closestIdx To n - 1
                If integratedB(i) < level82 AndAlso xLeft82 = 0.0 Then xLeft82 = bX(i)
                If integratedB(i) < level70 AndAlso xLeft70 = 0.0 Then xLeft70 = bX(i)
            Next
            ' Walk left from centre
            For i = closestIdx To 0 Step -1
                If integratedB(i) < level82 AndAlso xRight82 = 0.0 Then xRight82 = Math.Abs(bX(i))
                If integratedB(i) < level70 AndAlso xRight70 = 0.0 Then xRight70 = Math.Abs(bX(i))
            Next
            ' Symmetric distance (min of the sides where a drop was found)
            res.Xmax82 = If(xLeft82 = 0.0, xRight82, If(xRight82 = 0.0, xLeft82, Math.Min(xLeft82, xRight82)))
            res.Xmax70 = If(xLeft70 = 0.0, xRight70, If(xRight70 = 0.0, xLeft70, Math.Min(xLeft70, xRight70)))

            Return res
        End Function

        ''' <summary>Piecewise linear interpolation in the native BNoCoil profile.</summary>
        Private Shared Function InterpolateB(bX() As Double, bY() As Double, pos As Double) As Double
            Dim n = bX.Length
            If n = 0 Then Return 0.0
            ' Positions outside the sample range are clamped to the end values rather than
            ' extrapolated.
            If pos <= bX(0) Then Return bY(0)
            If pos >= bX(n - 1) Then Return bY(n - 1)

            ' The binary search needs bX in ascending order. It ends with bX(lo) <= pos < bX(hi).
            Dim lo As Integer = 0, hi As Integer = n - 1
            While hi - lo > 1
                Dim mid2 = (lo + hi) \ 2
                If bX(mid2) <= pos Then lo = mid2 Else hi = mid2
            End While
            Dim x1 = bX(lo), x2 = bX(hi), y1 = bY(lo), y2 = bY(hi)
            ' Guards duplicate x values, which would otherwise divide by zero.
            If x2 = x1 Then Return y1
            ' Example: x1 = 1, x2 = 2, y1 = 0.8, y2 = 1.0 and pos = 1.25 give t = 0.25 and a
            ' result of 0.85.
            Dim t = (pos - x1) / (x2 - x1)
            Return y1 + t * (y2 - y1)
        End Function

    End Class

    ''' <summary>
    ''' Superposition self-test for CoilBLIntegrator.
    '''
    ''' Each stepped-coil result from the general path is compared with a
    ''' weighted sum of independently-computed boxcar profiles.  The residual
    ''' is reported against the noise floor measured by the uniform-coil row.
    ''' </summary>
    Public NotInheritable Class CoilBLSelfTest

        ''' <summary>
        ''' Fixed output file. Every WriteOut call overwrites it, so only the latest report or
        ''' exception text remains.
        ''' </summary>
        Private Const ReportPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files\CoilBL_Superposition_SelfTest.txt"

        '   Stepped coil configurations as (nOuter, nInner) layer pairs.
        Private Shared ReadOnly FamilyOuter() As Integer = {4, 6, 8, 2, 2, 4}
        ''' <summary>
        ''' Paired by index with FamilyOuter, outer count first. Rows 0-2 have more outer than inner
        ''' layers and run as EdgeLoaded; rows 3-5 run as CentreLoaded. No pair is equal.
        ''' </summary>
        Private Shared ReadOnly FamilyInner() As Integer = {2, 2, 4, 4, 6, 8}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes the superposition self-test report to the diagnostic file.
        ''' </summary>
        Public Shared Sub WriteSuperpositionReport(bX() As Double, bY() As Double,
                                                   windingHeight As Double,
                                                   outerFraction As Double,
                                                   offsetMm As Double)
            ' Everything runs inside a Try, so a bad profile or an I/O error ends in an exception
            ' report rather than reaching the caller.
            Try
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("CoilBL superposition self-test  -  " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                sb.AppendLine(New String("="c, 78))

                ' At least five samples and matching lengths are required. Each abort still writes
                ' a report, so the file reflects this run.
                If bX Is Nothing OrElse bY Is Nothing OrElse bX.Length < 5 OrElse bX.Length <> bY.Length Then
                    sb.AppendLine("ABORT: B profile missing or too short.")
                    WriteOut(sb.ToString())
                    Return
                End If
                If windingHeight <= 0 Then
                    sb.AppendLine("ABORT: winding height <= 0.")
                    WriteOut(sb.ToString())
                    Return
                End If
                ' Out-of-range fractions are replaced by 1/3 instead of aborting. A fraction of
                ' 0.5 or more would leave no middle band.
                If outerFraction <= 0.0 OrElse outerFraction >= 0.5 Then
                    outerFraction = 1.0 / 3.0
                End If

                Dim n = bX.Length
                Dim wh = windingHeight
                Dim outerFrac = outerFraction
                Dim hEnd = outerFrac * wh
                ' Middle band height. With outerFrac below 0.5 it is positive and equals twice
                ' BuildLambda's innerH.
                Dim hMid = (1.0 - 2.0 * outerFrac) * wh
                ' Mean spacing, printed only. The integrators work from positions and do not need
                ' a uniform grid.
                Dim dx = (bX(n - 1) - bX(0)) / (n - 1)
                Dim nearEnd = Math.Min(Math.Abs(bX(0)), Math.Abs(bX(n - 1)))
                ' Comparison window: inside both extremes.
                Dim xWin = nearEnd - wh / 2.0

                sb.AppendLine(String.Format("WH = {0:F3} mm   outerFraction = {1:F4}   hEnd = {2:F3} mm   hMid = {3:F3} mm",
                                           wh, outerFrac, hEnd, hMid))
                sb.AppendLine(String.Format("Profile: {0} points, x = {1:F2} .. {2:F2} mm, grid step = {3:F4} mm",
                                           n, bX(0), bX(n - 1), dx))
                sb.AppendLine(String.Format("Comparison window: |x| <= {0:F2} mm (families / noise floor)", xWin))
                sb.AppendLine()

                ' ----------------------------------------------------------------
                ' Legacy boxcar profiles (independent of lambda builder).
                ' ----------------------------------------------------------------
                Dim yUni() As Double = RunLegacy(bX, bY, wh)
                Dim yOuter() As Double = RunLegacy(bX, bY, hEnd)
                Dim yMid() As Double = RunLegacy(bX, bY, hMid)

                ' ============================================================
                ' [0] Noise floor: general-path UNIFORM vs legacy boxcar.
                ' ============================================================
                Dim uniLambda() As Double = CoilBLIntegrator.BuildLambda(bX, CoilProfile.Uniform, wh, outerFrac, 1, 1)
                Dim aU As CoilBLResult = CoilBLIntegrator.Integrate(bX, bY, uniLambda, 0.0, False, wh)
                sb.AppendLine("[0] Noise floor - general-path UNIFORM vs legacy boxcar")
                AppendComparison(sb, bX, aU.IntegratedBArray, yUni, xWin, aU.IntegratedCoilB)
                sb.AppendLine()

                ' ============================================================
                ' [1..6] Six stepped N/M/N configurations, general path vs
                '        weighted superposition of boxcar profiles.
                ' ============================================================
                For si = 0 To FamilyOuter.Length - 1
                    Dim nOut = FamilyOuter(si)
                    Dim nIn = FamilyInner(si)

                    ' Stepped coil through the general integrator.
                    Dim profileKind As CoilProfile = If(nOut > nIn, CoilProfile.EdgeLoaded, CoilProfile.CentreLoaded)
                    ' The argument order puts nIn into innerLayers and nOut into outerLayers.
                    Dim stepLambda() As Double = CoilBLIntegrator.BuildLambda(bX, profileKind, wh, outerFrac, nIn, nOut)
                    Dim stepRes As CoilBLResult = CoilBLIntegrator.Integrate(bX, bY, stepLambda, 0.0, False, wh)

                    ' Superposed reference from the boxcar profiles.
                    Dim ySup(n - 1) As Double
                    If nOut > nIn Then
                        ' Outer bands carry more layers than the middle:
                        '   nIn layers over full WH plus (nOut - nIn) extra layers in
                        '   each end band of height hEnd, centred at +/- (WH - hEnd)/2.
                        Dim wU As Double = nIn * wh
                        ' Each weight is a layer count times a band height, i.e. the lambda area
                        ' that part contributes, so den equals the total area of the stepped
                        ' profile. Example: WH = 12, outerFrac = 1/3 and 4/2/4 give hEnd = 4, wU =
                        ' 24, wM = 8 and den = 40. That matches 2 layers x 4 mm in the middle plus
                        ' 4 layers x 4 mm in each end band.
                        Dim wM As Double = (nOut - nIn) * hEnd
                        Dim den As Double = wU + wM * 2.0
                        ' Each end band spans WH/2 - hEnd to WH/2 in |z|, so its centre lies (WH -
                        ' hEnd)/2 from the coil centre (4 mm in the example). The end-band boxcar
                        ' is read shifted by that amount to each side.
                        Dim xStepped As Double = (wh - hEnd) / 2.0
                        For ii = 0 To n - 1
                            Dim atPos = bX(ii)
                            ' Interp clamps the shifted reads at the profile ends, and xWin keeps
                            ' those points out of the compared range.
                            ySup(ii) = (wU * yUni(ii) + wM * (Interp(bX, yOuter, atPos + xStepped) + Interp(bX, yOuter, atPos - xStepped))) / den
                        Next
                    Else
                        ' Middle band carries more layers than the outer bands:
                        '   nOut layers over full WH plus (nIn - nOut) extra layers
                        '   in the middle band of height hMid.
                        Dim wU As Double = nOut * wh
                        ' Example: WH = 12, outerFrac = 1/3 and 2/4/2 give hMid = 4, wU = 24, wM =
                        ' 8 and den = 32. That equals 4 layers x 4 mm in the middle plus 2 layers
                        ' x 4 mm in each end band. The middle band is centred at zero, so no shift
                        ' is needed.
                        Dim wM As Double = (nIn - nOut) * hMid
                        Dim den As Double = wU + wM
                        For ii = 0 To n - 1
                            ySup(ii) = (wU * yUni(ii) + wM * yMid(ii)) / den
                        Next
                    End If

                    ' The label order is outer/inner/outer layer counts.
                    sb.AppendLine(String.Format("[{0}] Stepped {1}/{2}/{3}  ({4})",
                                               si + 1, nOut, nIn, nOut, profileKind))
                    sb.AppendLine(String.Format("    IntCoilB(x=0): general = {0:F6} T   ", stepRes.IntegratedCoilB) &
                                  String.Format("superposed = {0:F6} T   ", Interp(bX, ySup, 0.0)) &
                                  String.Format("Xmax82 = {0:F2} mm   Xmax70 = {1:F2} mm", stepRes.Xmax82, stepRes.Xmax70))
                    AppendComparison(sb, bX, stepRes.IntegratedBArray, ySup, xWin, stepRes.IntegratedCoilB)
                    sb.AppendLine()
                Next

                ' ============================================================
                ' [7] Offset check: uniform coil at coilOffset vs legacy curve
                '     sampled at (x + coilOffset) and windowed accordingly.
                ' ============================================================
                Dim off As Double = If(offsetMm <> 0.0, offsetMm, 1.0)
                ' The window shrinks by |off| because the reference reads yUni at x + off, which
                ' must also stay clear of the profile ends.
                Dim xWinOff As Double = nearEnd - wh / 2.0 - Math.Abs(off)
                Dim aBIU As CoilBLResult = CoilBLIntegrator.Integrate(bX, bY, uniLambda, off, False, wh)
                Dim refOff(n - 1) As Double
                ' The general path reads B at z + x + off, so the uniform result at x should equal
                ' the boxcar curve evaluated at x + off.
                For i = 0 To n - 1 : refOff(i) = Interp(bX, yUni, bX(i) + off) : Next

                sb.AppendLine(String.Format("[7] Offset check - uniform coil at offset = {0:F3} mm ", off) &
                              "vs legacy curve sampled at (x + offset)")
                sb.AppendLine(String.Format("    Comparison window: |x| <= {0:F2} mm", xWinOff))
                AppendComparison(sb, bX, aBIU.IntegratedBArray, refOff, xWinOff, aBIU.IntegratedCoilB)
                sb.AppendLine()

                sb.AppendLine("End of report.")
                WriteOut(sb.ToString())

            Catch ex As Exception
                ' The inner Try discards any failure while writing the exception text, so nothing
                ' escapes to the caller.
                Try
                    WriteOut("CoilBL superposition self-test FAILED with exception:" & Environment.NewLine & ex.ToString())
                Catch
                End Try
            End Try
        End Sub

        ' ----------------------------------------------------------------------
        '  Comparison helpers
        ' ----------------------------------------------------------------------

        ''' <summary>
        ''' Report the worst absolute dB and RMS across all points in the window
        ''' [-xLimit, +xLimit], relative to centreValue.
        ''' </summary>
        Private Shared Sub AppendComparison(sb As System.Text.StringBuilder,
                                            bX() As Double, a() As Double, b() As Double,
                                            xLimit As Double, centreValue As Double)
            Dim n = bX.Length
            Dim maxAbsDb As Double = 0.0, maxAbsZ As Double = 0.0
            Dim sumSq As Double = 0.0, count As Integer = 0
            For i = 0 To n - 1
                ' Only points with |x| inside the window count; a negative xLimit leaves none.
                If Math.Abs(bX(i)) > xLimit Then Continue For
                Dim db = a(i) - b(i)
                Dim absDb = Math.Abs(db)
                ' The strict greater-than keeps the first position of a tied maximum.
                If absDb > maxAbsDb Then maxAbsDb = absDb : maxAbsZ = bX(i)
                sumSq += db * db
                count += 1
            Next

            If count = 0 Then
                sb.AppendLine("    (no points inside comparison window)")
                Return
            End If

            Dim rms = Math.Sqrt(sumSq / count)
            ' Percentages are relative to the given centre value. A zero centre reports 0 %.
            Dim pMax = If(centreValue <> 0.0, maxAbsDb / Math.Abs(centreValue) * 100.0, 0.0)
            Dim pRms = If(centreValue <> 0.0, rms / Math.Abs(centreValue) * 100.0, 0.0)

            sb.AppendLine(String.Format("    max |dB| = {0:E3} T at x = {1:F2} mm ({2:F4} % of IntCoilB)", maxAbsDb, maxAbsZ, pMax))
            sb.AppendLine(String.Format("    RMS  dB  = {0:E3} T ({1:F4} % of IntCoilB)   points = {2}", rms, pRms, count))
        End Sub

        ' ----------------------------------------------------------------------
        '  Legacy comparator helpers
        ' ----------------------------------------------------------------------

        ''' <summary>
        ''' Run the integrator on the boxcar fast path; the lambda array is
        ''' unused there.
        ''' </summary>
        Private Shared Function RunLegacy(bX() As Double, bY() As Double, wh As Double) As Double()
            ' Passes an all-zero lambda of the right length. The fast path ignores it and is taken
            ' because the flag is True and the offset is 0.
            Return CoilBLIntegrator.Integrate(bX, bY, New Double(bX.Length - 1) {}, 0.0, True, wh).IntegratedBArray
        End Function

        ''' <summary>
        ''' Same clamped, binary-searched linear interpolation as InterpolateB. Here it serves the
        ''' derived curves (yOuter, yUni, ySup) and needs xs in ascending order.
        ''' </summary>
        Private Shared Function Interp(xs() As Double, ys() As Double, pos As Double) As Double
            Dim n = xs.Length
            If n = 0 Then Return 0.0
            If pos <= xs(0) Then Return ys(0)
            If pos >= xs(n - 1) Then Return ys(n - 1)
            Dim lo As Integer = 0, hi As Integer = n - 1
            While hi - lo > 1
                Dim mid2 = (lo + hi) \ 2
                If xs(mid2) <= pos Then lo = mid2 Else hi = mid2
            End While
            Dim den = xs(hi) - xs(lo)
            If den = 0.0 Then Return ys(lo)
            Dim t = (pos - xs(lo)) / den
            Return ys(lo) + t * (ys(hi) - ys(lo))
        End Function

        Private Shared Sub WriteOut(text As String)
            Dim dir As String = Path.GetDirectoryName(ReportPath)
            ' Creates the folder on first use. File.WriteAllText then replaces any existing file.
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.WriteAllText(ReportPath, text)
        End Sub

    End Class

End Namespace
