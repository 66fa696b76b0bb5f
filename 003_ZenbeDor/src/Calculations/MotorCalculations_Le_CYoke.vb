' Le across the complete C-yoke x-range (close / barely / medium / far).
' Source of the current distribution: FEM fringe-field profiles (CYokeFringeProfileReader).
' Thicknesses and heights passed to PredictLeZero_H are in metres.
Namespace Calculations
Public Module MotorCalculations_Le_CYoke

    ' Coil bottom z, coil top z+hc; coil centre offset x.
    ' Le(x) = ∫ P_l(x,z) dz over that window.
    ' Stage A anchor: at x=0 the integral is scaled to the TH-derived prior
    ' PredictLeZero_H. Every other x uses the path-integral charge with the
    ' SAME absolute scale, so enlarging TH / hm / wth still shifts the whole
    ' Le(x) curve up or down.
    Public Function ComputeLeCYoke(ByVal gapWidth As Double,
                                   ByVal gapHeight As Double,
                                   ByVal magH As Double,
                                   ByVal topDiskTH As Double,
                                   ByVal magnetHeight As Double,
                                   ByVal floorTH As Double,
                                   ByVal wallTH As Double,
                                   ByVal windingHeight As Double,
                                   ByVal xMin As Double,
                                   ByVal xMax As Double,
                                   ByVal xSteps As Integer) As LeResult
        ' Every failure path returns an LeResult that carries only DiagnosticStatus, with no X_mm,
        ' Le_H or Profile, so callers must check those before use.
        If Not CYokeFringeProfileReader.IsLoaded Then
            Return New LeResult With {.DiagnosticStatus = "CYoke Le(x): fringe-profile DB not loaded"}
        End If
        If windingHeight <= 0 OrElse xSteps < 1 Then
            Return New LeResult With {.DiagnosticStatus = "CYoke Le(x): invalid winding height or sweep"}
        End If

        ' Profile values pair index for index with GridZ, read below. The interpolation and the
        ' integration both assume GridZ ascends.
        Dim profile() As Double = CYokeFringeProfileReader.GetProfile(gapWidth, gapHeight, magH)
        If profile Is Nothing OrElse profile.Length < 2 Then
            Return New LeResult With {.DiagnosticStatus = "CYoke Le(x): no fringe profile for this geometry"}
        End If

        Dim n As Integer = profile.Length
        Dim zs(n - 1) As Double
        Dim ps(n - 1) As Double
        For i As Integer = 0 To n - 1
            zs(i) = CYokeFringeProfileReader.GridZ(i)
            Dim v As Double = profile(i)
            ' Field magnitude is non-negative; clamp any -1 sentinels / NaN to 0
            ps(i) = If(Double.IsNaN(v) OrElse v < 0, 0.0, v)
        Next

        Dim zLower As Double = zs(0)
        Dim zUpper As Double = zs(n - 1)

        ' GetP interpolates linearly between grid samples and holds the end values outside the
        ' grid. With zs = 0,1,2 and ps = 0,4,8, GetP(1.5) = 6. Each call scans from index 0.
        Dim GetP = Function(pos As Double) As Double
                       If pos <= zLower Then Return ps(0)
                       If pos >= zUpper Then Return ps(n - 1)
                       Dim i As Integer = 0
                       ' The bound n - 2 keeps i + 1 inside the arrays.
                       While i < n - 2 AndAlso zs(i + 1) < pos
                           i += 1
                       End While
                       Dim t As Double = (pos - zs(i)) / (zs(i + 1) - zs(i))
                       Return ps(i) * (1.0 - t) + ps(i + 1) * t
                   End Function

        ' The coil centre moves along x; the integration window covers the
        ' coil from x - hc/2 to x + hc/2.
        Dim halfWin As Double = windingHeight / 2.0
        ' A single step yields one point at xMin. For example, -10 to 10 with 5 steps gives -10,
        ' -5, 0, 5, 10.
        Dim xStep As Double = If(xSteps > 1, (xMax - xMin) / (xSteps - 1), 0.0)

        Dim xArr(xSteps - 1) As Double
        Dim Le1(xSteps - 1) As Double
        For k As Integer = 0 To xSteps - 1
            Dim xc As Double = xMin + k * xStep
            xArr(k) = xc
            ' The window is clipped to the profile range. A coil partly outside integrates only
            ' the covered part, and one wholly outside gets 0.
            Dim zA As Double = Math.Max(xc - halfWin, zLower)
            Dim zB As Double = Math.Min(xc + halfWin, zUpper)
            If zB <= zA Then
                Le1(k) = 0.0
            Else
                ' trapezoid on [zA,zB] using slab grid points inside the window
                Dim charge As Double = 0.0
                Dim pPrev As Double = zA
                Dim pVal As Double = GetP(zA)
                ' Interior grid points are visited in index order, and each one closes a trapezoid
                ' from the previous point; the window ends use interpolated values. With the
                ' example profile and a window of 0.5 to 1.5, the trapezoids give 1.5 + 2.5 = 4,
                ' matching the exact integral of 4z.
                For g As Integer = 0 To n - 1
                    If zs(g) > zA AndAlso zs(g) < zB Then
                        charge += (zs(g) - pPrev) * (pVal + ps(g)) / 2.0
                        pPrev = zs(g)
                        pVal = ps(g)
                    End If
                Next
                ' Closes the last segment to zB. With no grid point inside the window, this single
                ' trapezoid spans the whole window.
                charge += (zB - pPrev) * (pVal + GetP(zB)) / 2.0
                Le1(k) = charge
            End If
        Next

        ' Stage A anchor: at x=0 the path integral equals the TH-derived
        ' PredictLeZero_H. Use that absolute value directly
        ' — it makes the curve translate with TH (and grow with hm / wth),
        ' instead of being cancelled by a per-x normalisation.
        Dim bestIdx As Integer = 0
        Dim bestAbs As Double = Double.MaxValue
        ' Picks the sweep point closest to x = 0. If 0 lies outside the sweep, the nearest end is
        ' used; on a tie the first point wins.
        For k As Integer = 0 To xSteps - 1
            Dim a As Double = Math.Abs(xArr(k))
            If a < bestAbs Then
                bestAbs = a
                bestIdx = k
            End If
        Next

        Dim currentLeZero As Double = Le1(bestIdx)
        Dim targetLeZero As Double = PredictLeZero_H(topDiskTH, magnetHeight, floorTH, wallTH, windingHeight)

        Dim LeArr(xSteps - 1) As Double
        If currentLeZero > 0 AndAlso targetLeZero > 0 Then
            ' One factor scales every x, so the curve shape comes from the profile and its level
            ' from PredictLeZero_H. For example, Le1 = 4 at x = 0 with a target of 2 mH gives 0.5
            ' mH per unit, so a point with Le1 = 2 becomes 1 mH.
            Dim stageAScale As Double = targetLeZero / currentLeZero
            For k As Integer = 0 To xSteps - 1
                LeArr(k) = Le1(k) * stageAScale
            Next
        Else
            ' Degenerate (no measurable charge at x=0) — fall back to raw.
            For k As Integer = 0 To xSteps - 1
                LeArr(k) = Le1(k)
            Next
        End If

        ' Expose the raw fringe profile P_l(z) from the database (not scaled).
        Dim prof As New List(Of LePathPoint)(n)
        For k As Integer = 0 To n - 1
            ' P_Local and P_Total both carry the clamped sample, so negative or NaN entries appear
            ' as 0.
            prof.Add(New LePathPoint With {
                .Z_mm = zs(k),
                .P_Local = ps(k),
                .P_Total = ps(k)
            })
        Next

        Dim diag As String
        ' Uses the same test as the scaling, so the message says whether Le_H is anchored or raw.
        If currentLeZero > 0 AndAlso targetLeZero > 0 Then
            diag = "CYoke Le(x) OK: profile-integral, Stage A anchor L0=" &
                   (targetLeZero * 1000.0).ToString("0.000") & " mH"
        Else
            diag = "CYoke Le(x): unscaled (degenerate x=0 profile)"
        End If

        Return New LeResult With {
            .Profile = prof,
            .X_mm = xArr,
            .Le_H = LeArr,
            .DiagnosticStatus = diag
        }
    End Function

    ' ===================================================================
    ' Le(0) prediction for the C-yoke zero-offset characteristic.
    '   Le(0) = exp( c0 + Σ A_LIN[i]·ln(x_i) + Σ A_QUAD[i]·(ln(x_i))² )
    ' with x = (topDiskTH, magnetHeight, floorTH, wallTH, windingHeight),
    ' metres on input.

    Private Const A_C0 As Double = -7.127201
    ''' <summary>
    ''' The coefficient order matches the x array in PredictLeZero_H: topDiskTH, magnetHeight,
    ''' floorTH, wallTH, windingHeight.
    ''' </summary>
    Private ReadOnly A_LIN As Double() = {0.025324, -0.443027, 0.00179, 0.007237, -0.008739}
    Private ReadOnly A_QUAD As Double() = {0.130068, 0.061926, -0.000118, 0.002884, -0.106898}

    ''' <summary>Return Le(0) (H) at the given C-yoke geometry
    ''' (thicknesses in metres, winding height in metres).</summary>
    Public Function PredictLeZero_H(ByVal topDiskTH As Double,
                                    ByVal magnetHeight As Double,
                                    ByVal floorTH As Double,
                                    ByVal wallTH As Double,
                                    ByVal windingHeight As Double) As Double
        ' Each input is floored at 0.001 so the logarithm stays finite. A zero or negative input
        ' is treated as 1 mm, where ln is about -6.91.
        Dim x() As Double = {Math.Max(topDiskTH, 0.001),
                             Math.Max(magnetHeight, 0.001),
                             Math.Max(floorTH, 0.001),
                             Math.Max(wallTH, 0.001),
                             Math.Max(windingHeight, 0.001)}
        Dim sum As Double = A_C0
        For i As Integer = 0 To 4
            Dim lnx As Double = Math.Log(x(i))
            sum += A_LIN(i) * lnx + A_QUAD(i) * lnx * lnx
        Next
        ' The result is an exponential and so never negative; in practice, anchoring in
        ' ComputeLeCYoke depends on the integral at x = 0 being positive.
        Return Math.Exp(sum)
    End Function

End Module
End Namespace
