Imports System.IO
Imports System.Text
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories

Namespace Calculations
''' <summary>
''' Produces a field-versus-position curve across a magnet gap and averages it over a coil winding,
''' using shared state that every method reads. Initialise must run first: it creates the shared
''' repository and records the profile count and a status message for display. GetBCurve then
''' fetches an interpolated normalised profile of at least 301 points, scales it by Bg times a
''' saturation multiplier, zeroes the points behind the clip position and resamples the points
''' beyond the left gap edge when MGTH differs from 24 mm. It also overwrites a diagnostic text
''' report on every call. CalculateIntegratedB averages the resulting curve over a winding window.
''' </summary>
Public Class FringeProfileReader

    ' Module-level repository and constants
    Private Shared _repo As FringeProfileRepository
    ''' <summary>
    ''' GetBCurve reads indices 0 to 300 only, so profiles must have at least this many points and
    ''' any extra points are ignored.
    ''' </summary>
    Private Const PROFILE_POINTS As Integer = 301
    ''' <summary>
    ''' Index of position zero on the grid; it matches the local INPUT_MID_IND in GetBCurve, so both
    ''' must change together.
    ''' </summary>
    Private Const GAP_CENTER_IDX As Integer = 150

    ' MGTH canonical value - the profile DB data was generated at 24mm.
    ' When the user's MGTH differs, the curve edges are scaled proportionally.
    Private Const MGTH_FIXED As Double = 24.0

    ' Track initialisation status for diagnostics
    Private Shared _isLoaded As Boolean = False
    ''' <summary>
    ''' Holds only the Pancake profile count from the last Initialise, and is reset to 0 when
    ''' initialisation fails.
    ''' </summary>
    Private Shared _profileCount As Integer = 0
    Private Shared _statusMessage As String = "Not initialised"

    ' --- Properties ---------------------------------------------------------
    Public Shared ReadOnly Property IsLoaded As Boolean
        Get
            Return _isLoaded
        End Get
    End Property

    Public Shared ReadOnly Property ProfileCount As Integer
        Get
            Return _profileCount
        End Get
    End Property

    Public Shared ReadOnly Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
    End Property

    ''' <summary>
    ''' Initialises the Fringe Profile Reader with database connection
    ''' </summary>
    Public Shared Sub Initialise(dbContext As DatabaseContext)
        ' Any exception from building the repository or counting profiles is caught, leaving the
        ' reader unloaded with the message set, so callers never see the error.
        Try
            _repo = New FringeProfileRepository(dbContext)
            _profileCount = _repo.CountProfiles("Pancake")
            ' An empty profile table counts as not loaded, so GetBCurve returns an empty curve
            ' even though _repo is set.
            _isLoaded = (_profileCount > 0)

            If _isLoaded Then
                _statusMessage = $"[FringeProfile] {_profileCount} Pancake profiles available"
            Else
                _statusMessage = "[FringeProfile] No Pancake profiles in database"
            End If

        Catch ex As Exception
            _isLoaded = False
            _profileCount = 0
            _statusMessage = $"[FringeProfile] Init error: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Generate B-curve from fringe profile data with advanced scaling:
    ''' 1. Retrieves the interpolated profile for the pole dimensions from the repository.
    ''' 2. Applies saturation correction multiplier to reduce B-Curve for Saturation effects outside the scope of the profile data
    ''' 3. Applies nominal Gap B to all points
    ''' 4. Zeroes points below BPThickness + 1 - GapCenterZ
    ''' 
    ''' MGTH scaling: profile points beyond the -FPTH/2 edge are resampled with a blended
    ''' ratio when the user's MGTH differs from the profile's canonical value (24mm).
    ''' Points from the gap edge inward use the raw profile.
    ''' </summary>
    ''' <param name="bg">Nominal gap field (Tesla) from gap calculation</param>
    ''' <param name="fpth">Field Plate Thickness (mm)</param>
    ''' <param name="gapRatio">FieldPlateBore / Winding_ID</param>
    ''' <param name="ppexRatio">PrimaryPoleExtension / PrimaryPoleRadius</param>
    ''' <param name="fpSatPct">Field Plate saturation percentage</param>
    ''' <param name="poleSatPct">Primary Pole saturation percentage</param>
    ''' <param name="bpThickness">Back Plate Thickness</param>
    ''' <param name="gapCenterZ">Gap center Z position from back plate face (from GeometryCalculator.GapCenterZ)</param>
    ''' <param name="shaftODRatio">Shaft/Winding_ID ratio (default 1.0)</param>
    ''' <param name="mgth">Minimum Gap Thickness (mm). Canonical = 24mm. Edge points scaled when MGTH differs.</param>
    ''' <returns>List of (PositionMm, B_Tesla) relative to coil center at Z=0</returns>
    Public Shared Function GetBCurve(bg As Double, fpth As Double, gapRatio As Double, ppexRatio As Double,
                                     fpSatPct As Double, poleSatPct As Double,
                                     bpThickness As Double, gapCenterZ As Double,
                                     Optional shaftODRatio As Double = 1.0,
                                     Optional mgth As Double = MGTH_FIXED) As List(Of Tuple(Of Double, Double))

        ' Pre-flight checks (do NOT reset status message - Sync may have set
        ' a meaningful message like "(No FPTH)" that the UI needs to display)
        Dim bCurve As New List(Of Tuple(Of Double, Double))

        ' Each early exit returns an empty list and leaves the status message untouched, so
        ' callers must check Count rather than expect 301 points.
        If Not _isLoaded OrElse _repo Is Nothing Then
            Return bCurve
        End If

        If fpth <= 0 Then
            Return bCurve
        End If

        ' Get interpolated profile from database
        Dim interpolatedProfile As Double() = _repo.GetInterpolatedProfile(
            "Pancake", fpth, gapRatio, ppexRatio, fpSatPct, shaftODRatio)

        ' Null or short profiles give an empty curve, because the loop below indexes up to 300
        ' directly.
        If interpolatedProfile Is Nothing OrElse interpolatedProfile.Length < PROFILE_POINTS Then
            Return bCurve
        End If

        ' Get saturation correction multiplier
        Dim satMult As Double = _repo.GetSatCorrectionMultiplier(
            "Pancake", fpth, gapRatio, ppexRatio, fpSatPct, poleSatPct)

        ' Calculate clip threshold: BPThickness + 1 - GapCenterZ
        Dim clipMm As Double = bpThickness + 1.0 - gapCenterZ

        ' Position grid: 301 points centred on index 150
        ' Step size based on FPTH, so the grid spans -(FPTH+46)/2 to +(FPTH+46)/2 mm
        Const INPUT_MID_IND As Integer = 150
        ' The 301 points span 300 steps, so for FPTH = 24 the step is 70/300 ≈ 0.2333 mm and the
        ' grid runs from -35 to +35 mm.
        Dim INPUT_STEP As Double = (fpth + 46) / 300.0  ' Step size to span profile across gap

        ' Total scaling = Gap B x saturation correction multiplier
        Dim scale As Double = bg * satMult

        ' -- MGTH Proportional Scaling of Gap Edge Points --
        '
        ' The profile DB data was generated at canonical MGTH = 24mm.
        ' MGTHRatio = 24 / User's MGTH determines the scaling factor:
        '   MGTHRatio = 1  -> no scaling needed (user's gap = canonical)
        '
        ' The gap edge in the profile is at -FPTH/2. Points beyond this threshold
        ' are "gap edge" points and are resampled with the blended ratio.
        Dim mgthRatio As Double = If(mgth > 0, MGTH_FIXED / mgth, 1.0)

        ' FPTH half-width - the gap edge in profile positions
        Dim gapEdgeNeg As Double = -fpth / 2.0

        ' -- Blended Offset Scaling Function --
        ' Uses a variable-exponent blend so the offset ratio is suppressed
        ' close to the gap edge and applied in full far from it.
        '
        ' Metric:  d = -pos - FPTH/2  (the distance left of the edge)
        '   d=0 at gap edge, grows linearly away from it.
        '
        ' Blend function:  blend = d² / (d² + FPTH²)
        '   At d = 0             : blend = 0.00  (no scaling at edge)
        '   At d = FPTH          : blend = 0.50  (gradual onset)
        '   At d = 1.5×FPTH      : blend = 0.69
        '   At d = 2×FPTH        : blend = 0.80
        '   At d >> 2×FPTH       : blend -> 1.0  (full ratio effect)
        '
        '   24mm gap (MGTHRatio=1): ALL points unchanged - baseline is kept
        '   Near the gap edge d is small and blend is small, so the output barely changes
        '
        Dim blendDenom As Double = fpth * fpth  ' FPTH²

        ' Diagnostic dump of inputs, scaling and raw profile
        Try
            ' The report is rewritten on every call, so it only ever holds the latest run.
            Dim diagPath As String = "C:\Projects\FenneLioSolution\Diagnostic Files\FringeProfileDiag.txt"
            Directory.CreateDirectory(Path.GetDirectoryName(diagPath))
            Dim sb As New StringBuilder()
            sb.AppendLine("=== FringeProfileReader Diagnostic ===")
            sb.AppendLine(String.Format("Timestamp: {0:yyyy-MM-dd HH:mm:ss}", DateTime.Now))
            sb.AppendLine()
            sb.AppendLine("INPUT:")
            sb.AppendLine(String.Format("  Bg         = {0:F6}", bg))
            sb.AppendLine(String.Format("  FPTH       = {0:F2} mm", fpth))
            sb.AppendLine(String.Format("  GapRatio   = {0:F4}", gapRatio))
            sb.AppendLine(String.Format("  PPEXRatio  = {0:F4}", ppexRatio))
            sb.AppendLine(String.Format("  FPSatPct   = {0:F1}", fpSatPct))
            sb.AppendLine(String.Format("  PoleSatPct = {0:F1}", poleSatPct))
            sb.AppendLine(String.Format("  BPThick    = {0:F2} mm", bpThickness))
            sb.AppendLine(String.Format("  GapCenterZ = {0:F2} mm", gapCenterZ))
            sb.AppendLine()
            sb.AppendLine("GRID:")
            sb.AppendLine(String.Format("  StepMm     = {0:F4} mm", INPUT_STEP))
            sb.AppendLine(String.Format("  GapCtrIdx  = {0}", GAP_CENTER_IDX))
            sb.AppendLine(String.Format("  ClipMm     = {0:F2} mm", clipMm))
            sb.AppendLine()
            sb.AppendLine("SCALING:")
            sb.AppendLine(String.Format("  SatMult    = {0:F6}", satMult))
            sb.AppendLine(String.Format("  Scale      = {0:F6}  (Bg * SatMult)", scale))
            sb.AppendLine(String.Format("  ProfileLen = {0}", interpolatedProfile.Length))
            sb.AppendLine(String.Format("  MGTH       = {0:F1} mm  (canonical = {1:F1})", mgth, MGTH_FIXED))
            sb.AppendLine(String.Format("  MGTHRatio  = {0:F4}  (24/MGTH)", mgthRatio))
            sb.AppendLine(String.Format("  BlendDenom = {0:F1}  (FPTH², blend = d²/(d²+FPTH²))", blendDenom))
            sb.AppendLine(String.Format("  GapEdgeNeg = {0:F2} mm", gapEdgeNeg))
            sb.AppendLine()
            sb.AppendLine("RAW PROFILE at key positions:")
            Dim ctrIdx As Integer = GAP_CENTER_IDX
            ' The step is always (FPTH+46)/300, so halfIdx = 150·FPTH/(FPTH+46) is always below
            ' 150 and both key indices stay in range. For FPTH = 24, 51.43 rounds to 51, giving
            ' indices 99 and 201.
            Dim halfIdx As Integer = CInt(fpth / 2.0 / INPUT_STEP)
            sb.AppendLine(String.Format("  [-FPTH/2] idx={0}  val={1:F6}", ctrIdx - halfIdx, interpolatedProfile(ctrIdx - halfIdx)))
            sb.AppendLine(String.Format("  [GapCtr]  idx={0}  val={1:F6}", ctrIdx, interpolatedProfile(ctrIdx)))
            sb.AppendLine(String.Format("  [+FPTH/2] idx={0}  val={1:F6}", ctrIdx + halfIdx, interpolatedProfile(ctrIdx + halfIdx)))
            sb.AppendLine(String.Format("  Min={0:F6}  Max={1:F6}", interpolatedProfile.Min(), interpolatedProfile.Max()))
            sb.AppendLine()
            sb.AppendLine(String.Format("FULL PROFILE (all {0} points):", PROFILE_POINTS))
            sb.AppendLine(String.Format("{0,5} {1,9} {2,10} {3,10}", "Idx", "PosMm", "RawNorm", "ScaledB"))
            For p As Integer = 0 To 300
                Dim posMm As Double = (p - GAP_CENTER_IDX) * INPUT_STEP
                Dim scaledB As Double = interpolatedProfile(p) * scale
                sb.AppendLine(String.Format("{0,5} {1,9:F2} {2,10:F6} {3,10:F6}", p, posMm, interpolatedProfile(p), scaledB))
            Next
            ' Any failure while building or writing the report is swallowed by the empty Catch,
            ' and the curve is still computed below.
            File.WriteAllText(diagPath, sb.ToString())
        Catch ex As Exception
        End Try

        ' Each iteration adds exactly one point, so the result always has 301 points in ascending
        ' position order once the checks above pass.
        For i As Integer = 0 To 300
            Dim pos As Double = (i - INPUT_MID_IND) * INPUT_STEP

            ' Clip: zero beyond BPThickness + 1 - GapCenterZ
            If pos < clipMm Then
                ' The clip test runs first, so it overrides MGTH resampling. For example,
                ' BPThickness 10 and GapCenterZ 40 give clipMm = -29, and every point left of -29
                ' mm is zero.
                bCurve.Add(New Tuple(Of Double, Double)(pos, 0.0))
            ElseIf pos < gapEdgeNeg AndAlso Math.Abs(mgthRatio - 1.0) > 0.001 Then
                ' Gap edge zone: apply blended ratio scaling
                Dim d As Double = -pos - fpth / 2.0  ' distance left of edge
                ' Worked example with FPTH 24 and MGTH 12 (ratio 2) at pos -24: d = 12, dd = 144,
                ' blend = 144/720 = 0.2, newOff = 14.4, newPos = -26.4, and srcIdx ≈ 36.86. The
                ' point therefore takes its value from further out on the raw profile.
                Dim dd As Double = d * d

                ' Blend function for variable-exponent scaling
                Dim blend As Double = dd / (dd + blendDenom)

                ' Scale the offset from gap edge with blended exponent
                Dim newOff As Double = d * (1.0 + blend * (mgthRatio - 1.0))

                ' New position from coil center
                Dim newPos As Double = -(fpth / 2.0 + newOff)

                ' Convert newPos to fractional index for raw profile interpolation
                ' pos = (idx - 150) * INPUT_STEP  -> idx = pos / INPUT_STEP + 150
                Dim srcIdx As Double = newPos / INPUT_STEP + GAP_CENTER_IDX

                ' A larger ratio pushes far-out points past the grid's left end. At pos -35 with
                ' the same inputs, d = 23, blend ≈ 0.479 and newPos ≈ -46, which gives srcIdx ≈
                ' -47, so the point becomes zero.
                If srcIdx < 0 Then
                    bCurve.Add(New Tuple(Of Double, Double)(pos, 0.0))

                ElseIf srcIdx >= PROFILE_POINTS - 1 Then
                    Dim edgeVal As Double = interpolatedProfile(PROFILE_POINTS - 1) * scale
                    If edgeVal < 0 Then edgeVal = 0.0
                    bCurve.Add(New Tuple(Of Double, Double)(pos, edgeVal))

                Else
                    ' srcIdx lies in [0, 300) here, so lo is at most 299 and lo+1 stays inside the
                    ' array. The value is a linear interpolation between the two neighbouring raw
                    ' samples, scaled afterwards.
                    Dim lo As Integer = CInt(Math.Floor(srcIdx))
                    Dim frac As Double = srcIdx - lo
                    Dim val As Double = (interpolatedProfile(lo) * (1.0 - frac) +
                                         interpolatedProfile(lo + 1) * frac) * scale
                    ' Negative interpolated values are clamped to zero, as on every other path, so
                    ' the curve never goes below 0 T.
                    If val < 0 Then val = 0.0
                    bCurve.Add(New Tuple(Of Double, Double)(pos, val))

                End If

            Else
                ' From the gap edge inward (or no MGTH scaling): use raw profile
                Dim val As Double = interpolatedProfile(i) * scale

                ' When mgthRatio is within 0.001 of 1, this branch handles every point right of
                ' the clip, reproducing the raw profile times Bg·SatMult.
                If val < 0 Then val = 0.0
                bCurve.Add(New Tuple(Of Double, Double)(pos, val))

            End If

        Next
        Return bCurve
    End Function

    ''' <summary>
    ''' Calculate the average B of the curve points that lie within the winding extent.
    ''' Points beyond the winding edges are not counted.
    ''' </summary>
    ''' <param name="bCurve">B-curve from GetBCurve</param>
    ''' <param name="windingHeight">WH value from magnet inputs</param>
    ''' <param name="coilCenterOffset">Offset of coil center from gap center (default 0)</param>
    ''' <returns>Average B (Tesla) over the winding extent</returns>
    Public Shared Function CalculateIntegratedB(bCurve As List(Of Tuple(Of Double, Double)),
                                       windingHeight As Double,
                                       Optional coilCenterOffset As Double = 0) As Double
        'Pre-flight checks
        If bCurve Is Nothing OrElse bCurve.Count < 2 Then Return 0.0
        ' A zero or negative winding height gives 0 rather than an average over an empty window.
        If windingHeight <= 0 Then Return 0.0

        ' The window is centred on coilCenterOffset in the curve's position units (mm from gap
        ' centre).
        Dim halfWH As Double = windingHeight / 2.0
        Dim lowerBound As Double = coilCenterOffset - halfWH
        Dim upperBound As Double = coilCenterOffset + halfWH

        Dim sum As Double = 0.0
        Dim count As Integer = 0

        ' This is an equal-weight mean of the grid samples rather than an area integral. That is
        ' valid only because GetBCurve spaces its points evenly.
        For Each point In bCurve
            ' Both bounds are inclusive. With a 0.2333 mm step and WH 20 about 0, the window ±10
            ' mm covers |i-150| ≤ 42, which is 85 points.
            If point.Item1 >= lowerBound AndAlso point.Item1 <= upperBound Then
                sum += point.Item2
                count += 1
            End If
        Next

        ' If the window falls between grid points or outside the curve, no point is counted and
        ' the result is 0.
        If count > 0 Then
            Return sum / count
        End If

        Return 0.0
    End Function

End Class
End Namespace
