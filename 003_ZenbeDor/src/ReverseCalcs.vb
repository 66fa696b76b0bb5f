Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Holds the reverse solvers and their plotters. Each Calculate function works from a target
''' response and box values back to the driver parameters, fills a results object, and caches in
''' shared fields the network values its sweep needs. The matching FreqResponse sub reads those
''' fields, computes a 401-point log-spaced sweep, stores the arrays for a click probe and draws on
''' three canvases. All box types share one set of fields, so a sweep must follow the Calculate call
''' for the same box; otherwise it plots the last design solved, whatever its type.
''' </summary>
Public Class ReverseCalcs

    Const Pi As Double = 3.14159265358979
    Const p As Double = 1.18   ' Air density kg/m^3
    Const c As Double = 345    ' Speed of sound m/s
    Const Y As Double = 1.4
    Const cf As Double = 670   ' Speed of sound in fibreglass panels in m/s
    Const Vfb As Double = 0.0025 ' Fibreglass bulk density kg/m^3
    Const Cv As Double = 717    ' Fibreglass specific heat capacity J/kg/°C
    Const pf As Double = 2400   ' Density of material of box kg/m^3

    ' Number of data points used for frequency response sweeps
    Private Const GRAPH_STEPS As Integer = 400

    ' ── Shared state: values cached between the solve and the sweep ──────
    Private Shared _Bl, _Re, _Sd, _Mmd, _Mms, _Cms, _Rms As Double
    ''' <summary>
    ''' _Mab holds the box-side air load mass, _Cab the box acoustic compliance (volume over p·c²)
    ''' and _Rab the sealed box loss. The infinite-baffle solve sets all three to zero, so a sealed
    ''' sweep after an infinite-baffle solve sees no box.
    ''' </summary>
    Private Shared _Mab, _Ma1, _Mmc, _Cab, _Rab As Double
    Private Shared _Alpha As Double
    Private Shared _SPL283 As Double
    Private Shared _a As Double          ' Piston radius m

    ' ── Vented: internal reverse-calculation state ──────────────────
    Private Shared _v_h, _v_hc, _v_hoc As Double
    ''' <summary>
    ''' The alignment solvers write these only when they succeed. CalculateVented reads them right
    ''' after a solver returns True, so a failed solve leaves the previous alignment in place
    ''' without the caller ever reading it.
    ''' </summary>
    Private Shared _v_Alpha, _v_Qts, _v_Cms, _v_Fs, _v_Ripple As Double
    ''' <summary>
    ''' The solvers take Sd from this field, not from a parameter. It must therefore be set before
    ''' any Solve call, which CalculateVented does just before it picks an alignment.
    ''' </summary>
    Private Shared Sd_tmp As Double      ' temp Sd for the alignment solvers
    ''' <summary>
    ''' These are the port acoustic mass, the box loss resistance and the tuning frequency that
    ''' CalculateVented hands to VentedFreqResponse.
    ''' </summary>
    Private Shared _v_Map, _v_Ra1, _v_Fb As Double

    ''' <summary>
    ''' The velocity plots draw this as a horizontal line. ComputeVelScale never returns less than
    ''' 20 m/s, so the line always falls inside the plot.
    ''' </summary>
    Public Const VENT_VEL_LIMIT As Double = 17.0 ' m/s - port chuffing / compression threshold

    ''' <summary>
    ''' These are the acoustic mass, compliance and series resistance of the passive radiator.
    ''' VentedFreqResponse uses them in place of the port mass only while _pr_Active is True.
    ''' </summary>
    Private Shared _pr_Map, _pr_Cap, _pr_Rap As Double
    ''' <summary>
    ''' BP4Solve writes most of these, and CalculateBandpass adds the rear-vent values _bp_Mapr,
    ''' _bp_Ralr and _bp_Svr. Ca1 is the compliance of the volume reported as RearVol and Ca2 that
    ''' of FrontVol. BP6SysDb and BandpassFreqResponse both read this set.
    ''' </summary>
    Private Shared _bp_Ca1, _bp_Ca2, _bp_Ma1, _bp_Ma2, _bp_Map2, _bp_Ra1, _bp_Ra2, _bp_Ral, _bp_Ap, _bp_Mapr, _bp_Ralr, _bp_Svf, _bp_Svr As Double
    ''' <summary>
    ''' This is the vent area in m², or the radiator area when a passive radiator is solved. While
    ''' it is zero, VentedFreqResponse skips the velocity calculation and the velocity curve stays
    ''' at 0.
    ''' </summary>
    Private Shared _v_Sv As Double = 0

    ' --- Compact sweep cache for click-handler probe ---
    Public Shared LastSweepFrq() As Double = Nothing
    ''' <summary>
    ''' Each sweep replaces these with its own drawing arrays. Arrays are reference types, so no
    ''' copy is made. All are indexed 0 to GRAPH_STEPS, and entry i of each belongs to frequency
    ''' LastSweepFrq(i).
    ''' </summary>
    Public Shared LastSweepSpl() As Double = Nothing
    Public Shared LastSweepImp() As Double = Nothing
    Public Shared LastSweepThird() As Double = Nothing
    ''' <summary>
    ''' This tells the probe what LastSweepThird holds. 0 means power in W capped at 1050, 1 means
    ''' excursion in mm, and 2 means vent velocity in m/s; for a bandpass box, mode 2 holds the
    ''' front vent only.
    ''' </summary>
    Public Shared LastSweepThirdMode As Integer = 0

    ''' <summary>
    ''' Every CalculateVented call sets or clears this, so a port solve after a radiator solve
    ''' switches the sweep back to the port model.
    ''' </summary>
    Private Shared _pr_Active As Boolean = False
    ''' <summary>
    ''' BP4Solve always clears this flag. CalculateBandpass sets it only after its final two-vent
    ''' solve, so single-vent solves and every trial BP4Solve inside the search leave the rear vent
    ''' out.
    ''' </summary>
    Private Shared _bp_TwoVents As Boolean = False

    ''' <summary>
    ''' This is a reverse sealed-box solve. From F3, Qtc, box volume, Sd, Mmd, Qms and Re it finds
    ''' the compliance ratio needed for the target, then Cms, Bl and the rest of the Thiele-Small
    ''' set. Failures come back as ErrorMsg with IsValid False, never as exceptions. The shared
    ''' cache is written only after every value is computed, so a failed call keeps the previous
    ''' cache.
    ''' </summary>
    Public Shared Function CalculateSealed(inp As SealedInputs) As SealedResults
        Dim res As New SealedResults()
        Try
            Dim F3 As Double = inp.F3
            Dim Re As Double = inp.Re
            Dim Sd As Double = inp.Sd
            Dim Qms As Double = inp.Qms
            ' Mmd is entered in grams; the model works in kilograms.
            Dim Mmd As Double = inp.Mmd / 1000.0
            Dim Xmax As Double = inp.Xmax
            Dim Qtc As Double = inp.Qtc

            Dim Pfill As Double = inp.Pfill
            ' The fill percentage is clamped to 0.0001..100 because the volume formula divides by
            ' it, and zero would make the 100/Pfill term infinite.
            If Pfill <= 0 Then Pfill = 0.0001
            If Pfill > 100 Then Pfill = 100
            ' 0.0283 converts the cubic-feet input to cubic metres.
            Dim Vab As Double = inp.Vab * 0.0283
            ' Fill changes the effective volume in two ways. The first factor removes a small
            ' share for the fill itself, 0.9975 at Pfill 100. The second grows as fill rises: at
            ' Pfill 100 the bracket is 1 + 1.4·399·0.000526 ≈ 1.294, giving 1 + 0.4/1.294 ≈ 1.31.
            ' Near zero fill the bracket is huge and the factor is 1. Full fill therefore enlarges
            ' the box about 1.306 times.
            Vab = Vab * (1.0 - (Pfill / 100.0) * Vfb) * (1.0 + ((Y - 1.0) / (1.0 + Y * ((400.0 * (100.0 / Pfill)) - 1.0) * 0.0005261567164179104)))
            Dim Qmc As Double
            If inp.AutoLoss Then
                ' Auto loss estimates Qmc from the entered size in cubic feet, before any fill
                ' adjustment, and lowers it as fill rises. For example, 1 cu ft with no fill gives
                ' 10 − log10(10)·2.5 = 7.5. At Pfill 50, 0.988546^50 ≈ 0.56, so Qmc ≈ 4.2.
                Qmc = (10.0 - RealLog(inp.Vab * 10.0) * 2.5) * (0.988546 ^ Pfill)
                Qmc = Math.Max(1.0, Math.Min(15.0, Qmc))
            Else
                Qmc = inp.Qmc
                ' A manual Qmc outside 1..15 silently falls back to 4.5 instead of raising an
                ' error.
                If Qmc < 1.0 OrElse Qmc > 15.0 Then Qmc = 4.5
            End If
            ' Ql is the Q left after Qmc is taken out of Qtc, since 1/Qtc = 1/Qmc + 1/Ql. With Qmc
            ' 4.5 and Qtc 0.707, Ql = 3.18/3.79 ≈ 0.84. When Qtc equals Qmc the division gives
            ' infinity, and above it Ql goes negative; the next test rejects both.
            Dim Ql As Double = (Qmc * Qtc) / (Qmc - Qtc)
            If Ql < 0 OrElse Ql > 100 Then
                res.ErrorMsg = "Qtc out of range"
                Return res
            End If

            ' This turns F3 into the closed-box resonance Fc using the −3 dB point of a
            ' second-order high-pass. At Qtc 0.707, 1/Q² − 2 is 0 and the root term is 1, so Fc =
            ' F3. At Qtc 0.5 the root term is √2.414 ≈ 1.554, so Fc = F3/1.554.
            Dim Fc As Double = F3 / Math.Sqrt((1 / (Qtc ^ 2) - 2 + Math.Sqrt((1 / (Qtc ^ 2) - 2) ^ 2 + 4)) / 2)
            ' The box volume becomes acoustic compliance by dividing by p·c². Since 1.18 × 345² =
            ' 140449.5, that figure stands for p·c² throughout the file.
            Dim Vab_m As Double = Vab / 140449.5
            Dim a As Double = Math.Sqrt(Sd / Pi)
            Dim Ma1 As Double = 9.44 / (3 * Pi ^ 2 * a)
            Dim u As Double = Vab ^ (1 / 3)
            Dim v As Double = Vab ^ (2 / 3)
            ' k is the box-side air load. It is cached as _Mab and used as the box mass term in
            ' both the sealed and vented sweeps.
            Dim k As Double = p / (Pi * a) * ((u * Math.Sqrt(Pi)) / 3 * ((Sd ^ 1.5) / (v ^ 2)) + 0.848826363156776 * (1 - Sd / v))
            ' Mmc is the diaphragm mass plus the front load Ma1 and the box load k, both referred
            ' to the mechanical side through Sd².
            Dim Mmc As Double = Mmd + (Sd ^ 2) * (k + Ma1)
            ' The compliance needed for resonance at Fc is Ctot = Sd²/(Mmc·ωc²). The driver's
            ' compliance in series with the box must equal Ctot, so Cas = Ctot·Cab/(Cab − Ctot).
            ' Alpha here is Cas/Cab, which is also Vas/Vab.
            Dim Alpha As Double = (Sd ^ 2) / (Mmc * (2 * Pi * Fc) ^ 2) / (Vab_m - (Sd ^ 2) / (Mmc * (2 * Pi * Fc) ^ 2))
            ' A series pair cannot be more compliant than either part. If the box compliance alone
            ' is below Ctot, no driver can reach Fc, and Alpha comes out negative.
            If Alpha < 0 Then
                res.ErrorMsg = "Alpha < 0 — check F3, Volume, Mmd or Qtc"
                Return res
            End If
            ' Alpha times the box compliance gives the driver's acoustic compliance; dividing by
            ' Sd² returns it to mechanical m/N.
            Dim Cms As Double = (Alpha * Vab_m) / (Sd ^ 2)
            ' Mms adds the air load twice, once for each side of the cone. Rms on the next lines
            ' uses the same sum.
            Dim Mms As Double = Mmd + 2 * Ma1 * (Sd ^ 2)
            ' Bl is chosen so that Re·sqrt(Mmc/Cmc)/Bl² equals Ql, where Cmc = Cms/(1+Alpha) is
            ' the in-box compliance. The electrical Q inside the box therefore matches the
            ' remainder found from Qtc and Qmc.
            Dim Bl As Double = Math.Sqrt(Re / Ql * Math.Sqrt(Mmc * ((1 + Alpha) / Cms)))
            ' This gives Vas in m³, as Cms·Sd²·p·c². The results convert it to litres (×1000) and
            ' then to cubic feet (×0.0353).
            Dim VasL As Double = 140449.5 * (Sd ^ 2) * Cms
            Dim Fo As Double = 1.0 / (2 * Pi * Math.Sqrt(Mms * Cms))
            Dim Qes As Double = (Re / Bl ^ 2) * Math.Sqrt(Mms / Cms)
            Dim Qts As Double = (Qms * Qes) / (Qms + Qes)
            ' Rms is the mechanical resistance that gives the entered Qms at free-air resonance,
            ' with Mms as the mass.
            Dim Rms As Double = (1 / Qms) * Math.Sqrt((Mmd + 2 * (Ma1 * Sd ^ 2)) / Cms)
            ' This is the box loss. It is Rms scaled by how far Qmc falls below Qms at the in-box
            ' resonance, minus one. It is cached as _Rab and placed in series with the box
            ' compliance in the sealed sweep.
            Dim Ral As Double = (Rms / Sd ^ 2) * ((1 + Alpha) ^ 0.5 * (Mmc / Mms) ^ 0.5 * (Qms / Qmc) - 1)
            Dim BLRe As Double = Bl ^ 2 / Re
            ' This is the 1 m reference level at 2.83 V. The pressure is p/(2π)·Bl·Sd·V/(Re·Mms),
            ' and 20·log10 of it over 20 µPa gives dB.
            Dim SPL283 As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)) * 2.83)
            ' Same as SPL283, but Re^0.5 replaces Re·2.83, which is the level for 1 W into Re.
            Dim SPL1W As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re ^ 0.5 * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)))
            ' This is excursion-limited power. It grows with the square of the displaced volume
            ' Sd·Xmax (Xmax in mm) and with Fc·Ql over the in-box Vas. The factor (Qtc² −
            ' 0.25)/Qtc⁴ is 0 at Qtc 0.5 and negative below it; at 0.707 it is 1.
            Dim Pemax As Double = 0.5 * (2 * Pi * 140449.5 * Fc * Ql / (VasL * (1 / (Alpha + 1)))) * (Sd * (Xmax / 1000)) ^ 2 * ((Qtc ^ 2 - 0.25) / (Qtc ^ 4))

            ' Results are reported in display units: Vas in litres and cubic feet, Mms in grams
            ' and Cms in µm/N.
            res.Re = Re : res.Fo = Fo : res.Qts = Qts : res.Qes = Qes : res.Qms = Qms
            res.VasL = VasL * 1000.0 : res.VasCuft = VasL * 1000.0 * 0.0353
            res.BL = Bl : res.Xmax = Xmax
            res.BLRe = BLRe
            res.MmsG = Mms * 1000.0
            res.CmsUMN = Cms * 1000000.0
            res.SPL283 = SPL283 : res.SPL1W = SPL1W
            res.Alpha = Alpha
            res.Pemax = Pemax
            res.IsValid = True
            ' These are the values SealedFreqResponse reads. _Cab holds the box compliance Vab_m
            ' and _Rab holds the loss Ral.
            _Bl = Bl : _Re = Re : _Sd = Sd : _Mmd = Mmd : _Mms = Mms
            _Cms = Cms : _Rms = Rms : _Mab = k : _Ma1 = Ma1 : _Mmc = Mmc
            _Cab = Vab_m : _Rab = Ral : _Alpha = Alpha : _SPL283 = SPL283 : _a = a
        Catch ex As Exception
            ' Any exception is turned into ErrorMsg. IsValid stays False, so every sweep returns
            ' at once for this result.
            res.ErrorMsg = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' This is the same reverse solve without a box. Alpha is fixed at 0, so Fc is the driver's own
    ''' free-air resonance, and Qes comes from Qtc and Qms instead of from Qmc. The box fields are
    ''' zeroed so a later sealed sweep cannot reuse an old box.
    ''' </summary>
    Public Shared Function CalculateInfiniteBaffle(inp As SealedInputs) As SealedResults
        Dim res As New SealedResults()
        Try
            Dim F3 As Double = inp.F3
            Dim Re As Double = inp.Re
            Dim Sd As Double = inp.Sd
            Dim Qms As Double = inp.Qms
            Dim Mmd As Double = inp.Mmd / 1000.0
            Dim Xmax As Double = inp.Xmax
            Dim Qtc As Double = inp.Qtc

            Dim Fc As Double = F3 / Math.Sqrt((1 / (Qtc ^ 2) - 2 + Math.Sqrt((1 / (Qtc ^ 2) - 2) ^ 2 + 4)) / 2)
            Dim a As Double = Math.Sqrt(Sd / Pi)
            Dim Ma1 As Double = 9.44 / (3 * Pi ^ 2 * a)
            Dim Mms As Double = Mmd + 2 * Ma1 * (Sd ^ 2)
            Dim Alpha As Double = 0

            ' With Alpha 0, Cms is chosen so that Mms and Cms resonate at Fc. Fo on the next line
            ' therefore equals Fc.
            Dim Cms As Double = (1 + Alpha) / (Mms * (2 * Pi * Fc) ^ 2)
            Dim Fo As Double = 1.0 / (2 * Pi * Math.Sqrt(Mms * Cms))
            Dim VasL As Double = 140449.5 * (Sd ^ 2) * Cms
            ' Qes comes from 1/Qtc = 1/Qes + 1/Qms. For example, Qtc 0.5 and Qms 5 give 2.5/4.5 ≈
            ' 0.556. Qtc at or above Qms makes Qes negative or infinite, and the test below
            ' rejects it.
            Dim Qes As Double = Qtc * (Qms / (-Qtc + Qms))
            If Qes <= 0 OrElse Qes > 100 Then
                res.ErrorMsg = "Qts out of range for Qms"
                Return res
            End If

            ' Bl comes from Qes = Re/(Bl²·2π·Fo·Cms), solved for Bl.
            Dim Bl As Double = Math.Sqrt(Re / (Cms * 2 * Pi * Fo * Qes))
            Dim Rms As Double = (1 / Qms) * Math.Sqrt(Mms / Cms)
            Dim BLRe As Double = Bl ^ 2 / Re
            Dim SPL283 As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)) * 2.83)
            Dim SPL1W As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re ^ 0.5 * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)))
            ' This has the same form as the sealed Pemax, with Qes in place of Ql and Alpha 0.
            Dim Pemax As Double = 0.5 * (2 * Pi * 140449.5 * Fc * Qes / (VasL * (1 / (Alpha + 1)))) * (Sd * (Xmax / 1000)) ^ 2 * ((Qtc ^ 2 - 0.25) / (Qtc ^ 4))

            ' Qts is reported as the target Qtc, since with no box the system Q is the driver's
            ' total Q.
            res.Re = Re : res.Fo = Fo : res.Qts = Qtc : res.Qes = Qes : res.Qms = Qms
            res.VasL = VasL * 1000.0 : res.VasCuft = VasL * 1000.0 * 0.0353
            res.BL = Bl : res.Xmax = Xmax
            res.BLRe = BLRe : res.MmsG = Mms * 1000.0 : res.CmsUMN = Cms * 1000000.0
            res.SPL283 = SPL283 : res.SPL1W = SPL1W
            res.Alpha = 0.0 : res.Pemax = Pemax
            res.IsValid = True
            ' Box mass, compliance and loss are zeroed. InfiniteBaffleFreqResponse uses a second
            ' radiation load instead of a box.
            _Bl = Bl : _Re = Re : _Sd = Sd : _Mmd = Mmd : _Mms = Mms
            _Cms = Cms : _Rms = Rms : _Ma1 = Ma1 : _a = a
            _Mab = 0 : _Mmc = 0 : _Cab = 0 : _Rab = 0
            _Alpha = 0 : _SPL283 = SPL283
        Catch ex As Exception
            res.ErrorMsg = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' This sweeps the cached infinite-baffle driver from LowFreq to HighFreq and draws SPL,
    ''' impedance and either power or excursion. It reads the shared cache, so it must follow
    ''' CalculateInfiniteBaffle. It returns without drawing if res is invalid or the canvas is under
    ''' 10 px either way, for example before the first layout pass. res.MaxXd is only raised here,
    ''' so a fresh results object starts it at 0.
    ''' </summary>
    Public Shared Sub InfiniteBaffleFreqResponse(inp As SealedInputs, res As SealedResults, cvFreq As Canvas, cvImpedance As Canvas, cvPower As Canvas, showPhase As Boolean, showImpedPhase As Boolean, powerIsLog As Boolean)
        If res Is Nothing OrElse Not res.IsValid OrElse cvFreq Is Nothing Then Return
        Dim width As Double = cvFreq.ActualWidth
        Dim height As Double = cvFreq.ActualHeight
        If width < 10 OrElse height < 10 Then Return

        Dim lowFreq As Double = inp.LowFreq
        Dim highFreq As Double = inp.HighFreq
        Dim dbPerDiv As Double = inp.DbPerDiv
        Dim Eg As Double = inp.Eg

        Dim Bl As Double = _Bl, Re As Double = _Re, Sd As Double = _Sd,
            Mmd As Double = _Mmd, Cms As Double = _Cms,
            Rms As Double = _Rms, a As Double = _a

        Dim steps As Integer = GRAPH_STEPS
        Dim freqArray(steps) As Double
        Dim splArray(steps) As Double
        Dim phaseArray(steps) As Double
        Dim impArray(steps) As Double
        Dim impPhaseArray(steps) As Double
        Dim thirdArray(steps) As Double
        Dim exArray(steps) As Double
        Dim maxImp As Double = 0
        Dim maxSPL As Double = -999
        ' binSPL is pixels per decade across the width. A 20–500 Hz span is log10(25) ≈ 1.398
        ' decades, so a 700 px canvas gives about 501 px per decade.
        Dim binSPL As Double = width / (RealLog(highFreq) - RealLog(lowFreq))
        ' binImp is pixels per decade for the 5..1000 W log scale of the power plot, which spans
        ' 2.301 decades of the canvas height.
        Dim binImp As Double = height / (RealLog(1000) - RealLog(5))

        For i As Integer = 0 To steps
            ' This spaces the points evenly in log frequency; it simplifies to
            ' LowFreq·10^(i·width/steps/binSPL). i = 0 gives LowFreq and i = steps gives HighFreq,
            ' whatever the width.
            Dim freq As Double = Math.Exp((i * width / steps * Math.Log(10) + (binSPL * Math.Log(lowFreq))) / binSPL)
            freqArray(i) = freq
            Dim w As Double = 2 * Pi * freq

            ' This is the mechanical branch: suspension compliance, diaphragm mass without air
            ' load, and loss, all in series. The radiation terms that follow supply the air load.
            Dim Zms As Complex = Complex.FromReal(1.0) / New Complex(0.0, Cms * w) + New Complex(0.0, Mmd * w) + Complex.FromReal(Rms)
            ' Piston radiation impedance fit
            Dim k2 As Complex = (New Complex(0.0, (-1.28E+22 * a + 8.882643960980404E+21 * a) * w) + -2.3355678717596768E+24) * 3256.7999999999997
            Dim k0 As Complex = Complex.FromReal((-1.024E+23 * a ^ 2 + 7.2E+21 * a ^ 2 * 9.869604401089338) * -w ^ 2)
            Dim km As Complex = (New Complex(0.0, (-4.161981947475754E+25 * a + 1.591608557048297E+25 * a) * w) + -7.594211968256373E+27 + k0) * Pi * a
            Dim Zrad As Complex = New Complex(0.0, w) / km * k2
            ' In an infinite baffle both faces radiate, so the rear load Zd is the same radiation
            ' impedance added a second time.
            Dim Zd As Complex = Zrad
            ' ZT is the motional impedance seen at the terminals: Bl² over the sum of the
            ' acoustic-side impedances, with the mechanical branch referred through Sd².
            Dim ZT As Complex = Complex.FromReal(Bl ^ 2 / Sd ^ 2) / (Zms / Sd ^ 2 + Zrad + Zd)
            ' This adds a small fixed inductive term to Re: j0.01ω over (10000 + j0.000001ω). At
            ' 100 Hz it is about j0.00063 Ω, so it matters only at high frequency.
            Dim Zc As New Complex(0.0, 0.01 * w)
            Dim Ze As Complex = New Complex(0.0, 0.000001 * w) + 10000.0
            Dim Zce As Complex = Zc / Ze
            ' This impedance sets both the drawn curve and the power figure below.
            Dim Zin As Complex = Complex.FromReal(Re) + Zce + ZT
            impArray(i) = Zin.Abs
            If impArray(i) > maxImp Then maxImp = impArray(i)
            impPhaseArray(i) = Zin.PhaseDeg

            ' Pressure/Volts on axis 1m baffled
            ' Ignore system losses
            Dim InfBaff As Complex = Complex.FromReal(Re) + Zce
            Dim Z1 As Complex = Zms * InfBaff
            Dim Z2 As Complex = Zd * InfBaff * Sd ^ 2
            ' Vs is the drive voltage that would move the cone exactly Xmax at this frequency. It
            ' is the whole impedance chain times the cone velocity 2π·f·Xmax (Xmax in metres),
            ' divided by Bl.
            Dim Vs As Complex = (Zrad * InfBaff * Sd ^ 2 + Z2 + Z1 + Complex.FromReal(Bl ^ 2)) / Bl * (2.0 * (inp.Xmax / 1000.0) * Pi * freq)
            ' This is the power at that Xmax-limited voltage, V²/|Zin| in watts. It is capped at
            ' 1050 so the 5..1000 W log plot stays bounded.
            Dim ISPL As Double = Vs.Abs ^ 2 / Zin.Abs
            thirdArray(i) = Math.Min(ISPL, 1050.0)

            ' The drive is the smaller of Eg and the Xmax-limited voltage. The SPL curve therefore
            ' shows output at Eg wherever the cone stays within Xmax, and the Xmax-limited output
            ' where it would not.
            Dim Ig1m As Double = If(Eg > Vs.Abs, Vs.Abs, Eg)
            ' Sd·V/Bl is the source. Multiplied by ZTcrefD/ZTcrefS, the share of the chain taken
            ' by the electrical damping term, it gives the cone volume velocity.
            Dim VC As Complex = Complex.FromReal(Sd * Ig1m / Bl)
            Dim ZTcrefD As Complex = Complex.FromReal(Bl ^ 2) / (InfBaff * Sd ^ 2)
            Dim ZTcrefM0 As Complex = Zms / Sd ^ 2
            Dim ZTcrefS As Complex = ZTcrefD + ZTcrefM0 + Zd + Zrad
            Dim Vcone As Complex = VC * (ZTcrefD / ZTcrefS)
            ' The pressure is jω·p/(2π) times the volume velocity.
            Dim Zcref As Complex = New Complex(0.0, p / (2 * Pi) * w) * Vcone ' far field sound pressure at 1m
            Dim SPLref As Double = 20 * RealLog(Zcref.Abs / (2.0 * 10 ^ -5)) ' reference 20 uPa
            splArray(i) = SPLref
            If SPLref > maxSPL Then maxSPL = SPLref
            phaseArray(i) = Zcref.PhaseDeg

            'Excursion
            exArray(i) = Vcone.Abs / (2 * Pi * freq * Sd) * 1000.0 * Math.Sqrt(2.0)
            ' The excursion above is the volume velocity over ω·Sd, in mm, multiplied by √2 to
            ' turn the RMS drive result into peak. MaxXd keeps the largest value for the automatic
            ' excursion scale.
            If exArray(i) > res.MaxXd Then res.MaxXd = exArray(i)

        Next

        ' This sets the top grid value. SPL283 is rounded to the nearest multiple of 5, using a
        ' 2.5 dB window: 87.1 gives diff 7.1 and becomes 85, while 88 becomes 90.
        Dim maxGrid = Math.Floor(res.SPL283 / 10) * 10
        Dim diff = res.SPL283 - maxGrid
        If diff > 2.5 Then maxGrid += If(diff < 7.5, 5, 10)
        ' maxGrid is drawn 30% down the canvas, three divisions from the top, so it is raised in 5
        ' dB steps until the peak fits above it. For a 100 dB peak at 3 dB/div the bound is 101 −
        ' 9 = 92, so 85 rises to 95. The peak then sits 5 dB higher, at about 13% of the height.
        Do While maxGrid <= Math.Ceiling(maxSPL * 1.01) - (3 * dbPerDiv)
            maxGrid += 5
        Loop
        res.SPLGraphZero = maxGrid

        ' This sets the impedance scale to ten divisions, rounded up with room to spare. A maxImp
        ' + Re of 38 Ω gives ceil(3.8 + 0.99999) = 5, so 50 Ω full scale and 5 Ω per division. An
        ' exact 40 still gives 50.
        Dim binImpCan As Double = height / ((Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10.0)
        res.OhmsPerDiv = (Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10 / 10.0
        ' An override replaces both the label value and the drawing scale, so curves above ten
        ' divisions run off the top of the canvas.
        If inp.OhmsPerDivOverride > 0.0 Then
            res.OhmsPerDiv = inp.OhmsPerDivOverride
            binImpCan = height / (res.OhmsPerDiv * 10)
        End If

        ' DrawGrid clears each canvas before drawing, so the grids must be drawn before any curve.
        DrawGrid(cvFreq, Colors.Green, steps, lowFreq, highFreq, False)
        DrawGrid(cvImpedance, Colors.Red, steps, lowFreq, highFreq, False)
        DrawGrid(cvPower, Color.FromRgb(200, 200, 0), steps, lowFreq, highFreq, powerIsLog)

        Dim hFreq As Double = cvFreq.ActualHeight
        Dim hImp As Double = cvImpedance.ActualHeight
        Dim hPower As Double = cvPower.ActualHeight

        ' --- Compact sweep cache for click-handler probe ---
        ReverseCalcs.LastSweepFrq = freqArray
        ' The click probe reads these arrays as they are. The mode field tells it whether the
        ' third array is power or excursion.
        ReverseCalcs.LastSweepSpl = splArray
        ReverseCalcs.LastSweepImp = impArray
        If powerIsLog Then
            ReverseCalcs.LastSweepThird = thirdArray
            ReverseCalcs.LastSweepThirdMode = 0
        Else
            ReverseCalcs.LastSweepThird = exArray
            ReverseCalcs.LastSweepThirdMode = 1
        End If

        Dim splBrush As New SolidColorBrush(Color.FromRgb(0, 255, 80))
        Dim impBrush As New SolidColorBrush(Color.FromRgb(255, 50, 50))
        Dim phaseBrush As New SolidColorBrush(Colors.Cyan)
        Dim powerBrush As New SolidColorBrush(Color.FromRgb(255, 255, 50))
        For i As Integer = 0 To steps - 1
            Dim x1 As Double = i * width / steps
            Dim x2 As Double = (i + 1) * width / steps
            ' The SPL y value puts maxGrid at 30% of the height, and each dbPerDiv decibels moves
            ' the curve one tenth of the height.
            Dim y1spl As Double = hFreq * 0.3 - ((splArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            Dim y2spl As Double = hFreq * 0.3 - ((splArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            DrawLine(cvFreq, x1, y1spl, x2, y2spl, splBrush, 2)

            If showPhase Then
                ' Phase from −180° to +180° spans the full height, with 0° at the middle.
                Dim yb3 As Double = hFreq / 2 - phaseArray(i) * (hFreq / 2 / 180)
                Dim yb4 As Double = hFreq / 2 - phaseArray(i + 1) * (hFreq / 2 / 180)
                DrawLine(cvFreq, x1, yb3, x2, yb4, phaseBrush, 1)
            End If

            ' Impedance is linear from 0 Ω at the bottom, at binImpCan pixels per ohm.
            Dim y1i As Double = hImp - (impArray(i) * binImpCan)
            Dim y2i As Double = hImp - (impArray(i + 1) * binImpCan)
            DrawLine(cvImpedance, x1, y1i, x2, y2i, impBrush, 2)

            If showImpedPhase Then
                Dim yt3 As Double = hImp / 2 - impPhaseArray(i) * (hImp / 2 / 180)
                Dim yt4 As Double = hImp / 2 - impPhaseArray(i + 1) * (hImp / 2 / 180)
                DrawLine(cvImpedance, x1, yt3, x2, yt4, phaseBrush, 1)
            End If

            If powerIsLog Then
                Dim v1 = thirdArray(i)
                ' Power below 5 W is pinned to the bottom edge, the lowest value of the 5..1000 W
                ' log scale.
                If v1 < 5 Then v1 = 5
                Dim v2 = thirdArray(i + 1)
                If v2 < 5 Then v2 = 5
                Dim y1 = hPower - ((RealLog(v1) - RealLog(5)) * binImp)
                Dim y2 = hPower - ((RealLog(v2) - RealLog(5)) * binImp)
                DrawLine(cvPower, x1, y1, x2, y2, powerBrush, 2)
            Else
                ' Excursion maps 0..scale mm onto the canvas height. ComputeExcursionScale returns
                ' a manual scale between 0 and 999 unchanged, and otherwise rounds 1.15 × MaxXd up
                ' to the next step.
                Dim scale As Double = ComputeExcursionScale(res.MaxXd, ComputeExcursionScale(res.MaxXd, inp.ExcursionScale))
                Dim yex As Double = hPower - (exArray(i) * (hPower / scale))
                Dim yex2 As Double = hPower - (exArray(i + 1) * (hPower / ComputeExcursionScale(res.MaxXd, inp.ExcursionScale)))
                DrawLine(cvPower, x1, yex, x2, yex2, powerBrush, 1.5)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This finds a positive root of x⁴ + A6x³ + A4x² + A2x + A0 by stepping, with no derivatives.
    ''' It returns x within about one step of a sign change, once the last evaluated value is within
    ''' 1e-6 of zero. SolveC4 squares the result.
    ''' </summary>
    Private Shared Function RootA(A6 As Double, A4 As Double, A2 As Double, A0 As Double) As Double
        Dim lowRange As Double = 0.000001
        Dim x As Double = 0.2
        Dim binitial As Double = 0.01
        Dim bnew As Double
        Dim bLast As Double = (x ^ 4 + A6 * x ^ 3 + A4 * x ^ 2 + A2 * x + A0)

        bnew = bLast
        ' In the first phase x walks up from 0.2 in steps of 0.01 while the quartic is rising or
        ' negative. It stops at the first point where the value is positive and falling, which
        ' lies before a downward crossing.
        Do While bLast <= bnew OrElse bnew < 0
            bLast = bnew
            x = x + binitial
            bnew = (x ^ 4 + A6 * x ^ 3 + A4 * x ^ 2 + A2 * x + A0)
            If x > 20 Then GoTo x10
        Loop
        ' In the second phase x steps until the value turns negative, backs off two steps and
        ' shrinks the step tenfold. This repeats until the value just before the crossing is under
        ' 1e-6.
        x = x - binitial
        Do
            Do While bnew >= 0.0
                bnew = (x ^ 4 + A6 * x ^ 3 + A4 * x ^ 2 + A2 * x + A0)
                x = x + binitial
            Loop
            x = x - binitial * 2
            If Math.Abs(bnew) < lowRange Then Return x
            binitial = binitial * 0.1
            bnew = 0
        Loop
x10:    ' Restart the search near zero
        ' The fallback, reached once the first walk passes x = 20, restarts at 0.01 and looks for
        ' the first crossing from negative to positive instead.
        x = 0.01
        bnew = 0
        binitial = 0.01
        Do
            Do While bnew <= 0.0
                bnew = (x ^ 4 + A6 * x ^ 3 + A4 * x ^ 2 + A2 * x + A0)
                x = x + binitial
            Loop
            x = x - binitial * 2
            If Math.Abs(bnew) < lowRange Then Return x
            binitial = binitial * 0.1
            bnew = 0
        Loop

    End Function
    ''' <summary>
    ''' This finds a root of x⁴ − A6x³ − A4x² − A2x − A0. The coefficients are subtracted, unlike in
    ''' RootA. It walks from 0 in steps of 0.01 while the quartic falls, to its first minimum. It
    ''' then steps while the value is at or below zero, backs off two steps when it turns positive,
    ''' and shrinks the step tenfold. It stops once the positive value is under 1e-6. Every caller
    ''' takes the square root of the result.
    ''' </summary>
    Private Shared Function RootM(A6 As Double, A4 As Double, A2 As Double, A0 As Double) As Double
        Dim lowRange As Double = 0.000001
        Dim x As Double = 0
        Dim binitial As Double = 0.01

        Dim bnew As Double = (x ^ 4 - A6 * x ^ 3 - A4 * x ^ 2 - A2 * x - A0)
        x = x + binitial
        Dim bNext As Double = (x ^ 4 - A6 * x ^ 3 - A4 * x ^ 2 - A2 * x - A0)
        ' The first loop leaves x just past the quartic's first minimum, so the crossing search
        ' starts on the rising side.
        Do While bnew > bNext
            bnew = bNext
            x = x + binitial
            bNext = (x ^ 4 - A6 * x ^ 3 - A4 * x ^ 2 - A2 * x - A0)
        Loop
        Do
            Do While bnew <= 0.0
                bnew = (x ^ 4 - A6 * x ^ 3 - A4 * x ^ 2 - A2 * x - A0)
                x = x + binitial
            Loop
            x = x - binitial * 2
            If bnew > 0 AndAlso bnew < lowRange Then Exit Do
            binitial = binitial * 0.1
            bnew = 0
        Loop
        Return x
    End Function

    ''' <summary>
    ''' This solves the B3 vented alignment. It raises hMid from 0.71 and, for each value, builds
    ''' the alignment coefficients, the cut-off ratio hc, Qtsb and Alpha, then the diaphragm mass
    ''' that Alpha and Fs would need. When that mass lands between 99.9% and 100% of Mmd, it stores
    ''' the alignment in the _v_ fields and returns True. It returns False once hMid passes 5, or
    ''' when Alpha stays below 0.01 with a step under 1e-8.
    ''' </summary>
    Private Shared Function SolveB3(Vabm As Double, Mmd As Double,
        Ma1 As Double, F3 As Double, Ql As Double, Qb As Double) As Boolean

        Dim binitial As Double = 0.1
        Dim lowRange As Double = 0.001
        Dim hMid As Double = 0.71
        Dim hnew As Double
        ' X folds the two loss Qs into the alignment as 1 + 1/(Qb·Ql). With the auto-loss Qb of
        ' 1000 and Ql of 7, X ≈ 1.000143, which is almost lossless.
        Dim X As Double = (1.0 + (1.0 / (Qb * Ql)))

' Each jump back here restarts the search with hnew set very high, so the loop body runs at least
' once at the current hMid and step size.
x0:     hnew = 1000000000 ' Start at infinity
        ' The loop raises hMid while the required mass is above Mmd. When the mass drops to Mmd or
        ' below without meeting the tolerance, the code after the loop backs hMid off two steps
        ' and retries with a tenfold smaller step.
        Do While hnew > Mmd
            ' Lagrangian
            Dim s As Double = ((2 * hMid ^ 2 + (4 * hMid ^ 4 - 2 * hMid ^ 2) ^ 0.5) / hMid)
            Dim P As Double = (2 * s) ^ 0.5
            Dim Q As Double = ((s ^ 2 + 2) / (2 * P))
            Dim ap As Double = (Q ^ 2 - 2 * s)
            Dim b As Double = (P ^ 2 - 2 * s)
            Dim c As Double = (s ^ 2 + 2 - 2 * (Q * P))
            ' Ho is only reported: it is the square root of RootM's result for these coefficients,
            ' stored as _v_hoc.
            Dim Ho As Double = RootM(b, c, ap, 1) ^ 0.5

            ' Newton-Raphson
            Dim Cf As Double = (X ^ 2 / (2 - X ^ 2))
            Dim bcaps As Double = Cf * ap
            Dim ccaps As Double = Cf * c
            Dim hc As Double = (RootM(Cf * b, ccaps, bcaps, Cf) ^ 0.5 * hMid ^ 0.5 / X ^ 0.25)
            Dim Qtsb As Double = (1 / ((Q * X ^ 0.25 / hMid ^ 0.5) - (((1 / Qb) + (1 / Ql)) / hMid)))
            Dim Alpha As Double = ((s * X ^ 0.5 * hMid) - X - (hMid ^ 2) - (((1 / Qb) + (1 / Ql)) * hMid / Qtsb))
            If Alpha < 0.01 Then
                If binitial < 0.00000001 Then Return False
                hMid += binitial
                GoTo x0
            End If
            ' The driver's compliance is Alpha times the box compliance, divided by p·c² and
            ' Sd_tmp². This is why Sd_tmp must be set before the call.
            Dim Cms As Double = ((Vabm * Alpha) / (140449.5 * Sd_tmp ^ 2))
            Dim Fs As Double = F3 / hc
            ' hnew is the diaphragm mass that would resonate with this Cms at Fs, less the
            ' two-sided air load. A result at or below zero is replaced by a large value so the
            ' search keeps stepping instead of accepting it.
            hnew = (1 / (Cms * (2 * Pi * Fs) ^ 2)) - (2 * Ma1 * Sd_tmp ^ 2)
            If hnew <= 0 Then hnew = 10000000
            Dim hDev As Double = (1 - (hnew / Mmd))

            ' The accepted band is one-sided: the solved mass must lie within 0.1% below Mmd. A
            ' result just above Mmd keeps the loop going.
            If hDev > 0 AndAlso hDev < lowRange Then
                _v_h = hMid
                _v_hc = hc
                _v_hoc = Ho
                _v_Alpha = Alpha
                _v_Qts = Qtsb
                _v_Cms = Cms
                _v_Fs = Fs
                ' Ripple is computed from s and clamped at zero, so alignments whose formula goes
                ' negative report no ripple.
                _v_Ripple = 20.0 * Math.Log10((4 + 4 * s ^ 2 + s ^ 4) / (-12 * s ^ 2 + 3 * s ^ 4 - 4))
                If _v_Ripple < 0 Then _v_Ripple = 0
                Return True
            End If

            hMid += binitial
            If hMid > 5 Then Return False
        Loop
        ' Launch steps
        hMid -= binitial * 2
        ' hMid has already been backed off two steps, and the step now shrinks tenfold before the
        ' search restarts.
        binitial = binitial * 0.1
        GoTo x0

    End Function

    ''' <summary>
    ''' This solves the C4 vented alignment with the same mass-matching idea as SolveB3, but hMid
    ''' steps down from 1.1 in 0.01 steps, and RootA supplies the tuning ratio h. It succeeds when
    ''' the required mass is within 1e-7 kg of Mmd. It fails when hMid falls below 0.2 or the step
    ''' shrinks below 1e-7; the same figure serves as both tolerances.
    ''' </summary>
    Private Shared Function SolveC4(Vabm As Double, Mmd As Double,
        Ma1 As Double, F3 As Double, Ql As Double, Qb As Double) As Boolean

        Dim binitial As Double = 0.01
        Dim lowRange As Double = 0.0000001
        Dim hMid As Double = 1.1
        Dim hnew As Double
        Dim X As Double = (1.0 + (1.0 / (Qb * Ql)))

x0:     Do
            ' Loop up to inf baffled resonance
            hnew = 0
            ' Here the required mass rises as hMid falls, so the inner loop runs while it is still
            ' below Mmd. On overshoot, hMid steps back up two steps with a finer step.
            Do While hnew < Mmd
                If hMid < 0.2 Then Return False
                ' Lagrangian
                Dim ap As Double = (2.6131259 * hMid)
                Dim b As Double = (1 + 2.4142136 * hMid ^ 2)
                Dim c As Double = (0.9238795 * hMid ^ 3 + 1.6892464 * hMid)
                Dim G As Double = ((0.146447 * hMid ^ 2 + 0.853553) * (0.853553 * hMid ^ 2 + 0.146447)) ^ 0.25
                Dim J As Double = c / G ^ 3
                Dim D As Double = b / G ^ 2
                Dim Q As Double = ap / G
                ' Newton-Raphson
                Dim a As Double = -J * (X ^ 0.75) * Ql
                Dim bP As Double = D * X ^ 0.5 * (Ql / Qb)
                Dim c2 As Double = Q * Ql * (X ^ 1.25 - X ^ 0.25 * ((1 / Qb + 1 / Ql) / Qb))
                Dim dP As Double = (1 / Qb + 1 / Ql) ^ 2 * (Ql / Qb) - X * (1 + 2 * (Ql / Qb))
                Dim ap2 As Double = Q ^ 2 - 2 * D
                Dim b2 As Double = J ^ 2 - 2 * D
                Dim c3 As Double = D ^ 2 + 2 - 2 * (Q * J)
                Dim Cf As Double = X ^ 2 / (2 - X ^ 2)
                Dim cap As Double = Cf * ap2
                Dim bcaps As Double = Cf * c3
                Dim ccaps As Double = Cf * b2
                Dim D2 As Double = (RootM(b2, c3, ap2, 1) ^ 0.5)
                Dim hc As Double = RootM(ccaps, bcaps, cap, Cf) ^ 0.5
                Dim h As Double = (RootA(a, bP, c2, dP) ^ 2)
                ' hcc is the F3/Fs ratio, because Fs is taken as F3/hcc below.
                Dim hcc As Double = (hc * h ^ 0.5 / X ^ 0.25)
                Dim Qtsb As Double = (1 / ((Q * X ^ 0.25 / h ^ 0.5) - (((1 / Qb) + (1 / Ql)) / h)))
                ' A Qtsb under 0.01 cannot be used; hMid drops one step and the inner search
                ' restarts with hnew reset to 0.
                If Qtsb < 0.01 Then
                    hMid = hMid - binitial
                    GoTo x0
                End If
                Dim Alpha As Double = ((D * X ^ 0.5 * h) - X - (h ^ 2) - (((1 / Qb) + (1 / Ql)) * h / Qtsb))
                Dim Cms As Double = ((Vabm * Alpha) / (140449.5 * Sd_tmp ^ 2))
                Dim Fs As Double = F3 / hcc
                hnew = (1 / (Cms * (2 * Pi * Fs) ^ 2)) - (2 * Ma1 * Sd_tmp ^ 2)
                If Math.Abs(hnew - Mmd) < lowRange Then
                    ' Ripple
                    Dim Ripple As Double = -20 * ((2 * Math.Log(2) - Math.Log((hMid ^ 4 + 6 * hMid ^ 2 + 1)) + Math.Log(hMid) + Math.Log((hMid ^ 2 + 1))) / (Math.Log(2) + Math.Log(5)))
                    _v_h = h
                    _v_hc = hcc
                    _v_hoc = D2
                    _v_Alpha = Alpha
                    _v_Qts = Qtsb
                    _v_Cms = Cms
                    _v_Fs = Fs
                    _v_Ripple = Ripple
                    Return True
                End If
                hMid = hMid - binitial
            Loop
            hMid = hMid + binitial * 2
            binitial = binitial * 0.1
        Loop Until binitial < lowRange
        Return False

    End Function

    ''' <summary>
    ''' This solves the BB4 vented alignment. It raises x from 0.1. Fb is fixed at sqrt(X2) and only
    ''' the coefficients P = 4x and Q = 2 + 4x² change with x. It stops when the required mass is
    ''' within 1e-5 of Mmd, and fails at once if the mass starts rising before reaching Mmd.
    ''' </summary>
    Private Shared Function SolveBB4(Vabm As Double, Mmd As Double,
        Ma1 As Double, F3 As Double, Ql As Double, Qb As Double) As Boolean

        Dim binitial As Double = 0.01
        Dim lowRange As Double = 0.00001
        Dim x As Double = 0.1
        Dim X2 As Double = (1.0 + (1.0 / (Qb * Ql)))

        Do
            ' Loop up to inf baffled resonance
            Dim hnew As Double = 100000
            Dim hlast As Double = 100000
            ' hnew and hlast are declared inside the outer loop, so each refinement pass starts
            ' them at 100000.
            Do While hnew > Mmd
                ' A rising mass means the minimum was passed above Mmd, so no x on this path can
                ' reach the entered mass.
                If hnew > hlast Then Return False
                ' Newton-Raphson
                hlast = hnew
                ' This does not depend on x. With Qb 1000 and Ql 7, Fb ≈ 1.0000714, so the box is
                ' tuned almost exactly to Fs.
                Dim Fb As Double = Math.Sqrt(1.0 + (1 / (Qb * Ql)))
                ' Lagrangian
                Dim P As Double = 4 * x
                Dim Q As Double = 2 + 4 * x ^ 2
                Dim ap As Double = P
                Dim b As Double = ap ^ 2 - 2 * Q
                Dim c As Double = P ^ 2 - 2 * Q
                Dim dP As Double = Q ^ 2 + 2 - 2 * (ap * P)
                Dim cf As Double = X2 ^ 2 / (2 - X2 ^ 2)
                Dim bcaps As Double = cf * b
                Dim ccaps As Double = cf * dP
                Dim cap As Double = cf * c
                Dim H1 As Double = RootM(c, dP, b, 1) ^ 0.5
                Dim hc As Double = RootM(cap, ccaps, bcaps, cf) ^ 0.5 * Fb ^ 0.5 / X2 ^ 0.25
                Dim Qtsb As Double = (1 / ((ap * X2 ^ 0.25 / (Fb ^ 0.5)) - (((1 / Qb) + (1 / Ql)) / Fb)))
                Dim Alpha As Double = ((Q * X2 ^ 0.5 * Fb) - X2 - (Fb ^ 2) - (((1 / Qb) + (1 / Ql)) * Fb / Qtsb))
                Dim Cms As Double = ((Vabm * Alpha) / (140449.5 * Sd_tmp ^ 2))
                Dim Fs As Double = F3 / hc
                hnew = (1 / (Cms * (2 * Pi * Fs) ^ 2)) - (2 * Ma1 * Sd_tmp ^ 2)
                If Math.Abs(hnew - Mmd) < lowRange Then
                    ' Calculate Ripple
                    Dim Ripple As Double = If(x > 0.707, 0, -20 * (Math.Log(4 * x ^ 2 - 4 * x ^ 4) / Math.Log(10)))
                    ' _v_h is Fb, so CalculateVented tunes the box to Fs·sqrt(X2). _v_hoc is the
                    ' square root of RootM's result.
                    _v_h = Fb : _v_hc = hc : _v_hoc = H1
                    _v_Alpha = Alpha : _v_Qts = Qtsb : _v_Cms = Cms : _v_Fs = Fs
                    _v_Ripple = Ripple
                    Return True
                End If
                x = x + binitial
            Loop
            x = x - binitial * 2
            binitial = binitial * 0.1
            hnew = 10000 : hlast = 10000
        Loop Until binitial < lowRange
        Return False

    End Function

    ''' <summary>
    ''' This solves the SBB4 vented alignment in two phases. First it raises x while the required
    ''' mass keeps falling, stopping when successive masses differ by less than 1e-5, which locates
    ''' the minimum. If Mmd is below that minimum, nothing can match and it fails. From there it
    ''' keeps raising x while the mass is below Mmd, refining tenfold on each overshoot, until the
    ''' mass is within 1e-5 of Mmd.
    ''' </summary>
    Private Shared Function SolveSBB4(Vabm As Double, Mmd As Double,
        Ma1 As Double, F3 As Double, Ql As Double, Qb As Double) As Boolean

        Dim binitial As Double = 0.01
        Dim lowRange As Double = 0.00001
        Dim x As Double = 0.1
        Dim X2 As Double = (1.0 + (1.0 / (Qb * Ql)))
        Dim hnew As Double = 100000
        Dim hlast As Double = 100000

        ' Step while hnew keeps falling to find its minimum
        Do
            ' The test is <= on purpose, so the first pass with both values at 100000 enters the
            ' loop.
            Do While hnew <= hlast
                ' Newton-Raphson
                hlast = hnew
                Dim Fb As Double = Math.Sqrt(1.0 + (1 / (Qb * Ql)))
                ' Lagrangian
                Dim P As Double = 4 * x
                Dim Q As Double = 2 + 4 * x ^ 2
                Dim ap As Double = P
                Dim b As Double = ap ^ 2 - 2 * Q
                Dim c As Double = P ^ 2 - 2 * Q
                Dim dP As Double = Q ^ 2 + 2 - 2 * (ap * P)
                Dim cf As Double = X2 ^ 2 / (2 - X2 ^ 2)
                Dim bcaps As Double = cf * b
                Dim ccaps As Double = cf * dP
                Dim hc As Double = RootM(cf * c, ccaps, bcaps, cf) ^ 0.5 * Fb ^ 0.5 / X2 ^ 0.25
                Dim Qtsb As Double = (1 / ((ap * X2 ^ 0.25 / (Fb ^ 0.5)) - (((1 / Qb) + (1 / Ql)) / Fb)))
                Dim Alpha As Double = ((Q * X2 ^ 0.5 * Fb) - X2 - (Fb ^ 2) - (((1 / Qb) + (1 / Ql)) * Fb / Qtsb))
                Dim Cms As Double = ((Vabm * Alpha) / (140449.5 * Sd_tmp ^ 2))
                Dim Fs As Double = F3 / hc
                hnew = (1 / (Cms * (2 * Pi * Fs) ^ 2)) - (2 * Ma1 * Sd_tmp ^ 2)
                ' A change of less than 1e-5 between steps marks the flat bottom of the mass
                ' curve, and the search jumps ahead to the matching phase.
                If Math.Abs(hnew - hlast) < lowRange Then GoTo x30
                x = x + binitial
            Loop
            x = x - binitial * 2
            binitial = binitial * 0.1
            hnew = 10000 : hlast = 10000
        Loop Until binitial < lowRange

x30:    ' Launch steps
        binitial = 0.01
        ' If the minimum search ends by running out of step size, hnew was left at 10000 kg, so
        ' this test also fails.
        If Mmd < hnew Then Return False

        Do
            ' Loop up to inf baffled resonance
            hnew = 0
            ' A negative mass means the alignment has left its valid range, so the solve fails
            ' instead of stepping on.
            Do While hnew < Mmd
                If hnew < 0 Then Return False
                ' Newton-Raphson
                Dim Fb As Double = Math.Sqrt(1.0 + (1 / (Qb * Ql)))
                ' Lagrangian
                Dim P As Double = 4 * x
                Dim Q As Double = 2 + 4 * x ^ 2
                Dim ap As Double = P
                Dim b As Double = ap ^ 2 - 2 * Q
                Dim c As Double = P ^ 2 - 2 * Q
                Dim dP As Double = Q ^ 2 + 2 - 2 * (ap * P)
                Dim cf As Double = X2 ^ 2 / (2 - X2 ^ 2)
                Dim bcaps As Double = cf * b
                Dim ccaps As Double = cf * dP
                Dim hc As Double = RootM(cf * c, ccaps, bcaps, cf) ^ 0.5 * Fb ^ 0.5 / X2 ^ 0.25
                Dim Qtsb As Double = (1 / ((ap * X2 ^ 0.25 / (Fb ^ 0.5)) - (((1 / Qb) + (1 / Ql)) / Fb)))
                Dim Alpha As Double = ((Q * X2 ^ 0.5 * Fb) - X2 - (Fb ^ 2) - (((1 / Qb) + (1 / Ql)) * Fb / Qtsb))
                Dim Cms As Double = ((Vabm * Alpha) / (140449.5 * Sd_tmp ^ 2))
                Dim Fs As Double = F3 / hc
                hnew = (1 / (Cms * (2 * Pi * Fs) ^ 2)) - (2 * Ma1 * Sd_tmp ^ 2)
                If Math.Abs(hnew - Mmd) < lowRange Then
                    ' Calculate Ripple
                    Dim Ripple As Double = If(x > 0.707, 0, -20 * (Math.Log(4 * x ^ 2 - 4 * x ^ 4) / Math.Log(10)))
                    ' _v_hoc comes from a fresh RootM call with the unscaled coefficients; it is
                    ' not reused from the hc calculation.
                    _v_h = Fb : _v_hc = hc : _v_hoc = RootM(c, dP, b, 1) ^ 0.5
                    _v_Alpha = Alpha : _v_Qts = Qtsb : _v_Cms = Cms : _v_Fs = Fs
                    _v_Ripple = Ripple
                    Return True
                End If
                x = x + binitial
            Loop
            x = x - binitial * 2
            binitial = binitial * 0.1
            hnew = 0
        Loop Until binitial < lowRange
        Return False

    End Function

    ''' <summary>
    ''' This is the reverse vented-box solve. It dispatches to the chosen alignment solver, which
    ''' matches Mmd by stepping and leaves its alignment in the _v_ fields. From those it derives
    ''' Fb, the port mass, Qes and Bl, then sizes either a passive radiator or a round port. Last,
    ''' it caches everything VentedFreqResponse reads. As in the sealed solve, errors come back in
    ''' ErrorMsg and the cache is untouched on failure.
    ''' </summary>
    Public Shared Function CalculateVented(inp As VentedInputs) As VentedResults
        Dim res As New VentedResults()
        Try
            Dim F3 As Double = inp.F3
            Dim Re As Double = inp.Re
            Dim Sd As Double = inp.Sd
            Dim Qms As Double = inp.Qms
            Dim Mmd As Double = inp.Mmd / 1000.0
            Dim Xmax As Double = inp.Xmax
            ' The solvers receive the volume in m³ and divide by p·c² themselves.
            Dim Vab As Double = inp.Vab * 0.0283

            Dim a As Double = Math.Sqrt(Sd / Pi)
            Dim Ma1 As Double = 9.44 / (3 * Pi ^ 2 * a)
            Dim Ql As Double = inp.Ql
            ' Auto loss sets Qb to 1000, so 1/(Qb·Ql) is tiny and the alignments treat box loss as
            ' almost nil.
            Dim Qb As Double = If(inp.AutoLoss, 1000.0, inp.Qb)

            ' Sd_tmp must be set before the dispatch, because the solvers read Sd only from this
            ' field.
            Sd_tmp = Sd
            Dim solved As Boolean
            ' Alignment 0 is B3, 1 is C4, 2 is BB4 and 3 is SBB4; any other value falls back to
            ' B3.
            Select Case inp.Alignment
                Case 0 : solved = SolveB3(Vab, Mmd, Ma1, F3, Ql, Qb)
                Case 1 : solved = SolveC4(Vab, Mmd, Ma1, F3, Ql, Qb)
                Case 2 : solved = SolveBB4(Vab, Mmd, Ma1, F3, Ql, Qb)
                Case 3 : solved = SolveSBB4(Vab, Mmd, Ma1, F3, Ql, Qb)
                Case Else : solved = SolveB3(Vab, Mmd, Ma1, F3, Ql, Qb)
            End Select

            If Not solved Then
                res.ErrorMsg = "Out of range — check F3, Volume or Mmd"
                Return res
            End If

            Dim h As Double = _v_h
            Dim Alpha As Double = _v_Alpha
            Dim Qtsb As Double = _v_Qts
            Dim Cms As Double = _v_Cms
            Dim Fs As Double = _v_Fs

            Dim u As Double = Vab ^ (1 / 3)
            Dim v As Double = Vab ^ (2 / 3)
            Dim k As Double = p / (Pi * a) * ((u * Math.Sqrt(Pi)) / 3 * ((Sd ^ 1.5) / (v ^ 2)) + 0.848826363156776 * (1 - Sd / v))
            Dim Vab_m As Double = Vab / 140449.5
            ' This is the box tuning, with _v_h read as the ratio Fb/Fs.
            Dim Fb As Double = Fs * h
            ' The port acoustic mass resonates with the box compliance at Fb, since Map =
            ' 1/(Cab·ωb²).
            Dim Map As Double = 1 / (Vab_m * (2 * Pi * Fb) ^ 2)
            ' Vas is in m³; Alpha is Vas/Vab, as in the sealed solve.
            Dim Vas As Double = Vab * Alpha

            ' Moving mass at the solved tuning point
            Mmd = 1 / (Cms * (2 * Pi * Fs) ^ 2) - 2 * Ma1 * Sd ^ 2
            ' Mmd was just recomputed from the solver's Cms and Fs, so it can differ from the
            ' entered value by the solver tolerance (SolveB3 accepts up to 0.1% below). Everything
            ' after this point, including the cache, uses the recomputed value.
            Dim Mms As Double = Mmd + 2 * Ma1 * Sd ^ 2
            ' Ra1 uses Ql as a Q for box loss, scaled by Alpha/h. The sweep places 1/Ra1 in
            ' parallel with the box compliance.
            Dim Ra1 As Double = Ql / Sd ^ 2 * (Alpha / h) * Math.Sqrt(Mms / Cms)
            ' Qes comes from 1/Qts = 1/Qes + 1/Qms. A solved Qts at or above Qms makes Qes
            ' negative or infinite, which the next test rejects.
            Dim Qes As Double = Qms * Qtsb / (Qms - Qtsb)
            If Qes <= 0 OrElse Qes > 100 Then
                res.ErrorMsg = "Qes out of range"
                Return res
            End If
            ' Bl comes from Qes = Re·sqrt(Mms/Cms)/Bl².
            Dim Bl As Double = Math.Sqrt(Re / Qes * Math.Sqrt(Mms / Cms))
            ' This is a reference efficiency proportional to Fs³·Vas/Qes, with Vas in m³.
            Dim Eta0 As Double = 9.64E-07 * Fs ^ 3 * Vas / Qes
            ' This is excursion-limited power, 3·F3⁴·(Sd·Xmax)²/Eta0 with Xmax in metres. Doubling
            ' Xmax quadruples it.
            Dim Pemax As Double = 3 * F3 ^ 4 * (Sd * (Xmax / 1000)) ^ 2 / Eta0
            Dim SPL283 As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)) * 2.83)
            Dim SPL1W As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re ^ 0.5 * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)))
            Dim Rms As Double = (1 / Qms) * Math.Sqrt((Mmd + 2 * (Ma1 * Sd ^ 2)) / Cms)
            Dim BLRe As Double = (Bl ^ 2) / Re
            Mms = Mmd + 2 * Ma1 * Sd ^ 2

            res.Re = Re : res.Fo = Fs : res.Qts = Qtsb : res.Qes = Qes : res.Qms = Qms
            res.VasL = Vas * 1000.0 : res.VasCuft = Vas * 1000.0 * 0.0353
            res.BL = Bl : res.Xmax = Xmax
            res.BLRe = BLRe
            res.MmsG = Mms * 1000 : res.CmsUMN = Cms * 1000000.0
            res.SPL283 = SPL283 : res.SPL1W = SPL1W
            res.Alpha = Alpha
            res.Fb = Fb
            res.Pemax = Pemax
            res.Ripple = _v_Ripple
            res.IsValid = True

            If inp.IsPR Then
                ' A DeltaPR of zero or less falls back to 3, and a radiator area of zero or less
                ' to 1.5 × Sd.
                Dim dPR As Double = If(inp.DeltaPR > 0, inp.DeltaPR, 3.0)
                Dim SdPR As Double = If(inp.SdPR > 0, inp.SdPR, 1.5 * Sd)
                Dim wb As Double = 2 * Pi * Fb
                ' The radiator mass is chosen so that its mass, against the box stiffness plus its
                ' own stiffness, tunes to Fb: m = (1/Cab + 1/Cap)/ωb², with Cap = DeltaPR·Cab.
                Dim m_PR As Double = (1.0 + 1.0 / dPR) / (Vab_m * wb ^ 2)
                Dim Cap As Double = dPR * Vab_m
                ' This is the radiator's own resonance on its compliance alone. With DeltaPR 3 and
                ' Fb 40 Hz, Fp = 40/2 = 20 Hz.
                Dim Fp As Double = Fb / Math.Sqrt(1 + dPR)
                ' The resistance gives the radiator a Q of 10 at Fp.
                Dim Rap As Double = 2 * Pi * Fp * m_PR / 10.0
                res.PRSd = SdPR
                ' Acoustic mass times area squared gives mechanical mass in kg; the ×1000 converts
                ' it to grams.
                res.PRMassG = m_PR * SdPR ^ 2 * 1000.0
                res.Fp = Fp
                ' Compliance times p·c² turns back into an equivalent volume, so VapL is DeltaPR
                ' times the box volume, in litres.
                res.VapL = Cap * p * c ^ 2 * 1000.0
                ' This spreads twice the driver's displaced volume over the radiator area. With
                ' the default area of 1.5 × Sd it is 1.33 × Xmax.
                res.PRXmaxReq = 2.0 * Xmax * (Sd / SdPR)
                _pr_Active = True : _pr_Map = m_PR : _pr_Cap = Cap : _pr_Rap = Rap
                _v_Sv = SdPR
            Else
                _pr_Active = False
                ' The default vent diameter is 0.8 × the piston radius, in inches. For Sd = 0.05
                ' m² the radius is 0.126 m, giving about 3.97 in.
                Dim dia As Double = If(inp.VentDiaIn > 0, inp.VentDiaIn, 0.8 * Math.Sqrt(Sd / Pi) * 39.3701)
                Dim Dv_m As Double = dia * 0.0254 / 2
                Dim Sv As Double = Pi * Dv_m ^ 2
                ' A tube of area Sv and length L has acoustic mass p·L/Sv, so L = Map·Sv/p, less
                ' 1.462 times the vent radius. The result in metres is converted to inches below.
                Dim Lv As Double = Map * (Sv / p) - 1.462 * Math.Sqrt(Sv / Pi)
                res.VentDiaIn = dia
                res.VentLenIn = Lv * 39.3701
                _v_Sv = Sv
            End If

            ' The cache holds the recomputed Mmd, and _Mab and _Cab hold the box load and
            ' compliance for the sweep.
            _Bl = Bl : _Re = Re : _Sd = Sd : _Mmd = Mmd : _Mms = Mms
            _Cms = Cms : _Rms = Rms : _Ma1 = Ma1 : _a = a : _Mab = k : _Cab = Vab_m
            _Alpha = Alpha : _SPL283 = SPL283
            _v_Map = Map : _v_Ra1 = Ra1 : _v_Fb = Fb

        Catch ex As Exception
            res.ErrorMsg = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' This sweeps the vented or passive-radiator box and must follow CalculateVented. Besides the
    ''' total SPL it computes the separate driver and port contributions and the peak port air
    ''' speed. ventVelMode takes priority and swaps the third plot for velocity against the 17 m/s
    ''' line. The size and validity guards are the same as in the other sweeps.
    ''' </summary>
    Public Shared Sub VentedFreqResponse(inp As VentedInputs, res As VentedResults, cvFreq As Canvas, cvImpedance As Canvas, cvPower As Canvas, showPhase As Boolean, showImpedPhase As Boolean, powerIsLog As Boolean, showDriverPort As Boolean, Optional ventVelMode As Boolean = False)
        If res Is Nothing OrElse Not res.IsValid OrElse cvFreq Is Nothing Then Return
        Dim width As Double = cvFreq.ActualWidth
        Dim height As Double = cvFreq.ActualHeight
        If width < 10 OrElse height < 10 Then Return

        Dim lowFreq As Double = inp.LowFreq
        Dim highFreq As Double = inp.HighFreq
        Dim dbPerDiv As Double = inp.DbPerDiv
        Dim Eg As Double = inp.Eg

        Dim Bl As Double = _Bl, Re As Double = _Re, Sd As Double = _Sd,
            Mmd As Double = _Mmd, Cms As Double = _Cms,
            Rms As Double = _Rms, a As Double = _a,
            Mab As Double = _Mab, Cab As Double = _Cab,
            Map As Double = _v_Map, Ra1 As Double = _v_Ra1

        Dim steps As Integer = GRAPH_STEPS
        Dim freqArray(steps) As Double
        Dim splArray(steps) As Double
        Dim phaseArray(steps) As Double
        Dim drvArray(steps) As Double
        Dim ventArray(steps) As Double
        Dim ventVelArray(steps) As Double
        ' This is reset so the velocity scale reflects this sweep alone.
        res.MaxVentVel = 0
        Dim impArray(steps) As Double
        Dim impPhaseArray(steps) As Double
        Dim thirdArray(steps) As Double
        Dim exArray(steps) As Double
        Dim maxImp As Double = 0
        Dim maxSPL As Double = -999
        Dim binSPL As Double = width / (RealLog(highFreq) - RealLog(lowFreq))
        Dim binImp As Double = height / (RealLog(1000) - RealLog(5))

        For i As Integer = 0 To steps
            Dim freq As Double = Math.Exp((i * width / steps * Math.Log(10) + (binSPL * Math.Log(lowFreq))) / binSPL)
            freqArray(i) = freq
            Dim w As Double = 2 * Pi * freq

            Dim Zab As New Complex(0.0, Mab * w)
            Dim Zp As Complex
            If _pr_Active Then
                ' For a radiator, Zp holds an admittance: the inverse of its series resistance,
                ' mass and compliance. For a port it is the inverse of the port mass reactance.
                Zp = Complex.FromReal(1.0) / (New Complex(_pr_Rap, _pr_Map * w) + Complex.FromReal(1.0) / New Complex(0.0, _pr_Cap * w))
            Else
                Zp = Complex.FromReal(1.0) / New Complex(0.0, Map * w)
            End If
            ' Ztp is the box node: the loss conductance 1/Ra1, the compliance admittance jωCab and
            ' the port or radiator admittance, all in parallel, then inverted to an impedance.
            Dim Ztp As Complex = Complex.FromReal(1.0) / (Complex.FromReal(1.0 / Ra1) + New Complex(0.0, Cab * w) + Zp)

            Dim Zms As Complex = Complex.FromReal(1.0) / New Complex(0.0, Cms * w) + New Complex(0.0, Mmd * w) + Complex.FromReal(Rms)
            ' Piston radiation impedance fit
            Dim k2 As Complex = (New Complex(0.0, (-1.28E+22 * a + 8.882643960980404E+21 * a) * w) + -2.3355678717596768E+24) * 3256.7999999999997
            Dim k0 As Complex = Complex.FromReal((-1.024E+23 * a ^ 2 + 7.2E+21 * a ^ 2 * 9.869604401089338) * -w ^ 2)
            Dim km As Complex = (New Complex(0.0, (-4.161981947475754E+25 * a + 1.591608557048297E+25 * a) * w) + -7.594211968256373E+27 + k0) * Pi * a
            Dim Zrad As Complex = New Complex(0.0, w) / km * k2
            ' The motional impedance now also includes the box load mass and the box node in the
            ' acoustic chain.
            Dim ZT As Complex = Complex.FromReal(Bl ^ 2 / Sd ^ 2) / (Zms / Sd ^ 2 + Zrad + Zab + Ztp)
            Dim Zc As New Complex(0.0, 0.01 * w)
            Dim Ze As Complex = New Complex(0.0, 0.000001 * w) + 10000.0
            Dim Zce As Complex = Zc / Ze
            Dim Zeb As Complex = Complex.FromReal(Re) + Zce
            Dim Zin As Complex = Complex.FromReal(Re) + Zce + ZT
            impArray(i) = Zin.Abs
            If impArray(i) > maxImp Then maxImp = impArray(i)
            impPhaseArray(i) = Zin.PhaseDeg

            Dim Z1 As Complex = Zms * Zeb
            Dim Z2 As Complex = Zab * Zeb * Sd ^ 2
            Dim Z3 As Complex = Zrad * Zeb * Sd ^ 2
            Dim Z4 As Complex = Ztp * Zeb * Sd ^ 2
            Dim Vs As Complex = (Z3 + Z2 + Z1 + Complex.FromReal(Bl ^ 2) + Z4) / Bl * (2.0 * (inp.Xmax / 1000.0) * Pi * freq)
            Dim ISPL As Double = Vs.Abs ^ 2 / Zin.Abs
            thirdArray(i) = Math.Min(ISPL, 1050.0)
            Dim Ig1m As Double = If(Eg > Vs.Abs, Vs.Abs, Eg)

            Dim ZTcrefD As Complex = Complex.FromReal(Bl ^ 2) / (Zeb * Sd ^ 2)
            Dim ZTcrefM0 As Complex = Zms / Sd ^ 2
            ' Fd is the force source from the limited drive: Bl·V over Sd·(Re plus the inductive
            ' term).
            Dim Fd As Complex = Complex.FromReal(Bl * Ig1m) / (Complex.FromReal(Sd) * Zeb)
            ' Zdiv is the divider that shares the source flow between the box node and the rest of
            ' the chain. The box flow below and the port flow both use it.
            Dim Zdiv As Complex = Complex.FromReal(1.0) + (ZTcrefM0 + ZTcrefD + Zrad + Zab) / Ztp
            ' System output: volume velocity through the box compliance
            Dim Ubox As Complex = New Complex(0.0, Cab * w) / Zdiv * Fd
            Dim Pbox As Complex = New Complex(0.0, p / (2 * Pi) * w) * Ubox ' far field sound pressure at 1m
            Dim SPLref As Double = 20 * RealLog(Pbox.Abs / (2.0 * 10 ^ -5)) ' reference 20 uPa
            splArray(i) = SPLref
            If SPLref > maxSPL Then maxSPL = SPLref
            phaseArray(i) = Pbox.PhaseDeg

            ' Driver contribution
            Dim ZTcrefS As Complex = ZTcrefD + ZTcrefM0 + Zab + Zrad + Ztp
            Dim Vcone As Complex = Complex.FromReal(Sd * Ig1m / Bl) * (ZTcrefD / ZTcrefS)
            Dim Pdrv As Complex = New Complex(0.0, p / (2 * Pi) * w) * Vcone
            drvArray(i) = 20 * RealLog(Pdrv.Abs / (2.0 * 10 ^ -5))

            ' Port contribution
            Dim Uport As Complex = Zp / Zdiv * Fd
            Dim Pport As Complex = New Complex(0.0, p / (2 * Pi) * w) * Uport
            ventArray(i) = 20 * RealLog(Pport.Abs / (2.0 * 10 ^ -5))

            ' Vent velocity for chuff / compression prediction
            If _v_Sv > 0 Then
                ' This is the peak air speed: flow over area in m/s, multiplied by √2. With a
                ' passive radiator, _v_Sv holds SdPR, so it becomes the radiator's surface
                ' velocity.
                ventVelArray(i) = Uport.Abs / _v_Sv * Math.Sqrt(2.0)
                If ventVelArray(i) > res.MaxVentVel Then res.MaxVentVel = ventVelArray(i)
            End If

            'Excursion
            exArray(i) = Vcone.Abs / (2 * Pi * freq * Sd) * 1000.0 * Math.Sqrt(2.0)
            If exArray(i) > res.MaxXd Then res.MaxXd = exArray(i)
        Next

        Dim maxGrid = Math.Floor(res.SPL283 / 10) * 10
        Dim diff = res.SPL283 - maxGrid
        If diff > 2.5 Then maxGrid += If(diff < 7.5, 5, 10)
        Do While maxGrid <= Math.Ceiling(maxSPL * 1.01) - (3 * dbPerDiv)
            maxGrid += 5
        Loop
        res.SPLGraphZero = maxGrid

        Dim binImpCan As Double = height / ((Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10.0)
        res.OhmsPerDiv = (Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10 / 10.0
        If inp.OhmsPerDivOverride > 0.0 Then
            res.OhmsPerDiv = inp.OhmsPerDivOverride
            binImpCan = height / (res.OhmsPerDiv * 10)
        End If

        DrawGrid(cvFreq, Colors.Green, steps, lowFreq, highFreq, False)
        DrawGrid(cvImpedance, Colors.Red, steps, lowFreq, highFreq, False)
        DrawGrid(cvPower, Color.FromRgb(200, 200, 0), steps, lowFreq, highFreq, powerIsLog)

        Dim hFreq As Double = cvFreq.ActualHeight
        Dim hImp As Double = cvImpedance.ActualHeight
        Dim hPower As Double = cvPower.ActualHeight

        ' --- Compact sweep cache for click-handler probe ---
        ReverseCalcs.LastSweepFrq = freqArray
        ReverseCalcs.LastSweepSpl = splArray
        ReverseCalcs.LastSweepImp = impArray
        ' ventVelMode takes priority over powerIsLog, so the probe gets velocity whenever that
        ' mode is on.
        If ventVelMode Then
            ReverseCalcs.LastSweepThird = ventVelArray
            ReverseCalcs.LastSweepThirdMode = 2
        ElseIf powerIsLog Then
            ReverseCalcs.LastSweepThird = thirdArray
            ReverseCalcs.LastSweepThirdMode = 0
        Else
            ReverseCalcs.LastSweepThird = exArray
            ReverseCalcs.LastSweepThirdMode = 1
        End If

        Dim splBrush As New SolidColorBrush(Color.FromRgb(0, 255, 80))
        Dim vDrvBrush As New SolidColorBrush(Color.FromRgb(100, 255, 100))
        Dim vPortBrush As New SolidColorBrush(Color.FromRgb(80, 200, 255))
        Dim impBrush As New SolidColorBrush(Color.FromRgb(255, 50, 50))
        Dim ventVelBrush As New SolidColorBrush(Color.FromRgb(255, 150, 50))
        Dim ventClipBrush As New SolidColorBrush(Color.FromRgb(255, 60, 60))
        Dim phaseBrush As New SolidColorBrush(Colors.Cyan)
        Dim powerBrush As New SolidColorBrush(Color.FromRgb(255, 255, 50))
        For i As Integer = 0 To steps - 1
            Dim x1 As Double = i * width / steps
            Dim x2 As Double = (i + 1) * width / steps
            Dim y1spl As Double = hFreq * 0.3 - ((splArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            Dim y2spl As Double = hFreq * 0.3 - ((splArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            DrawLine(cvFreq, x1, y1spl, x2, y2spl, splBrush, 2)

            If showPhase Then
                Dim yb3 As Double = hFreq / 2 - phaseArray(i) * (hFreq / 2 / 180)
                Dim yb4 As Double = hFreq / 2 - phaseArray(i + 1) * (hFreq / 2 / 180)
                DrawLine(cvFreq, x1, yb3, x2, yb4, phaseBrush, 1)
            End If

            ' The driver and port contributions use the total SPL grid, so they can be compared
            ' with it directly.
            If showDriverPort Then
                Dim yVDrv1 As Double = hFreq * 0.3 - ((drvArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                Dim yVDrv2 As Double = hFreq * 0.3 - ((drvArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                DrawLine(cvFreq, x1, yVDrv1, x2, yVDrv2, vDrvBrush, 1)
                Dim yVPort1 As Double = hFreq * 0.3 - ((ventArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                Dim yVPort2 As Double = hFreq * 0.3 - ((ventArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                DrawLine(cvFreq, x1, yVPort1, x2, yVPort2, vPortBrush, 1)
            End If

            Dim y1i As Double = hImp - (impArray(i) * binImpCan)
            Dim y2i As Double = hImp - (impArray(i + 1) * binImpCan)
            DrawLine(cvImpedance, x1, y1i, x2, y2i, impBrush, 2)

            If showImpedPhase Then
                Dim yt3 As Double = hImp / 2 - impPhaseArray(i) * (hImp / 2 / 180)
                Dim yt4 As Double = hImp / 2 - impPhaseArray(i + 1) * (hImp / 2 / 180)
                DrawLine(cvImpedance, x1, yt3, x2, yt4, phaseBrush, 1)
            End If

            If ventVelMode Then
                ' Port velocity — linear m/s on dedicated Vel scale
                Dim velScale As Double = ComputeVelScale(res.MaxVentVel)
                Dim yvel As Double = hPower - (ventVelArray(i) * (hPower / velScale))
                Dim yvel2 As Double = hPower - (ventVelArray(i + 1) * (hPower / velScale))
                DrawLine(cvPower, x1, yvel, x2, yvel2, ventVelBrush, 1.5)
                ' 17 m/s threshold line
                Dim yLimV As Double = hPower - (VENT_VEL_LIMIT * (hPower / velScale))
                ' The limit line is built from one short segment per step, which together make a
                ' full-width horizontal line.
                DrawLine(cvPower, x1, yLimV, x2, yLimV, ventClipBrush, 1)
            ElseIf powerIsLog Then
                Dim v1 = thirdArray(i)
                If v1 < 5 Then v1 = 5
                Dim v2 = thirdArray(i + 1)
                If v2 < 5 Then v2 = 5
                Dim y1 = hPower - ((RealLog(v1) - RealLog(5)) * binImp)
                Dim y2 = hPower - ((RealLog(v2) - RealLog(5)) * binImp)
                DrawLine(cvPower, x1, y1, x2, y2, powerBrush, 2)
            Else
                Dim scale As Double = ComputeExcursionScale(res.MaxXd, ComputeExcursionScale(res.MaxXd, inp.ExcursionScale))
                Dim yex As Double = hPower - (exArray(i) * (hPower / scale))
                Dim yex2 As Double = hPower - (exArray(i + 1) * (hPower / ComputeExcursionScale(res.MaxXd, inp.ExcursionScale)))
                DrawLine(cvPower, x1, yex, x2, yex2, powerBrush, 1.5)
            End If
        Next
    End Sub


    ''' <summary>
    ''' This is the reverse bandpass solve. With one vent it is a single BP4Solve at F3. With two
    ''' vents it searches for the solve F3 and rear tuning Fbr that minimise BP6Score on the
    ''' sixth-order response. A coarse grid comes first, then two finer rings around the best point.
    ''' The final BP4Solve at the best F3 fills res and the cache, and the rear vent is sized from
    ''' Fbr afterwards.
    ''' </summary>
    Public Shared Function CalculateBandpass(inp As BandpassInputs) As BandpassResults
        Dim res As New BandpassResults()
        Try
            If Not inp.TwoVents Then
                BP4Solve(inp, inp.F3, res)
                Return res
            End If

            ' Two vents: run BP4Solve at the chosen F3 to find Fb/dia/Fc etc, then
            ' apply BP6SysDb (full 6th order) to optimise Fbr.
            Dim F3u As Double = inp.F3
            Dim bestScore As Double = Double.MaxValue
            Dim bestF3 As Double = F3u
            Dim bestFbr As Double = F3u
            Dim tmpRes As New BandpassResults()
            Dim solvedAtAnyF3 As Boolean = False

            ' Sweep coarsely over F3 search range using full 6th-order score
            Dim f3Low As Double = 0.7 * F3u
            ' The search range is capped at 90% of F3High. With F3 40 and F3High 50 it runs from
            ' 28 to 45 Hz. If the cap falls below 0.7·F3, the loop never runs and the error below
            ' is returned.
            Dim f3High As Double = Math.Min(F3u * 2.2, inp.F3High * 0.9)
            For f3t As Double = f3Low To f3High Step 2.0
                ' BP4Solve overwrites the shared driver and _bp_ fields, and BP6Score reads them.
                ' The score therefore depends on f3t only through that shared state. tmpRes is
                ' reused and its contents are thrown away.
                If BP4Solve(inp, f3t, tmpRes) Then
                    solvedAtAnyF3 = True
                    For fbrt As Double = 0.45 * F3u To 1.3 * F3u Step 1.0
                        ' The score is always measured against the user's F3, not the trial one.
                        ' With F3 40, Fbr runs from 18 to 52 Hz in 1 Hz steps.
                        Dim score As Double = BP6Score(F3u, inp.F3High, fbrt, inp.Ql)
                        If score < bestScore Then
                            bestScore = score : bestF3 = f3t : bestFbr = fbrt
                        End If
                    Next
                End If
            Next
            If Not solvedAtAnyF3 Then
                res.ErrorMsg = "Out of range — check F3, F3High, Volume or Mmd"
                Return res
            End If
            ' Refine in a ring around the best point
            Dim f3Step As Double = 0.5
            Dim fbrStep As Double = 0.25
            ' There are two refinement passes over ±4 steps around the best point: first 0.5 Hz in
            ' F3 and 0.25 Hz in Fbr, then 0.1 and 0.05 Hz.
            For refine As Integer = 1 To 2
                Dim f3Best2 As Double = bestF3
                Dim fbrBest2 As Double = bestFbr
                For f3t As Double = Math.Max(f3Low, f3Best2 - 4 * f3Step) To Math.Min(f3High, f3Best2 + 4 * f3Step) Step f3Step
                    If BP4Solve(inp, f3t, tmpRes) Then
                        ' Fbr never drops below 0.3·F3, which keeps the rear vent mass finite and
                        ' positive.
                        For fbrt As Double = Math.Max(0.3 * F3u, fbrBest2 - 4 * fbrStep) To fbrBest2 + 4 * fbrStep Step fbrStep
                            Dim score As Double = BP6Score(F3u, inp.F3High, fbrt, inp.Ql)
                            If score < bestScore Then
                                bestScore = score : bestF3 = f3t : bestFbr = fbrt
                            End If
                        Next
                    End If
                Next
                f3Step *= 0.2 : fbrStep *= 0.2
            Next
            ' Now do a full BP4Solve with the best F3 to get complete results
            If Not BP4Solve(inp, bestF3, res) Then Return res
            ' The rear vent mass is tuned against the rear chamber compliance at Fbr, and Ralr
            ' gives it a loss Q of Ql. This matches the formulas in BP6Score, so the chosen point
            ' is reproduced exactly.
            Dim Mapr As Double = 1.0 / (((2 * Pi * bestFbr) ^ 2) * _bp_Ca1)
            Dim Ralr As Double = inp.Ql * Math.Sqrt(Mapr / _bp_Ca1)

            ' Rear vent
            Dim hmini As Double = 2.0 * Math.Sqrt(inp.Sd / Pi) * 39.3701
            Dim dia0 As Double = If(inp.VentDiaRearIn > 0, inp.VentDiaRearIn, 0.4 * hmini)
            Dim Sv0 As Double = Pi * (dia0 * 0.0254 / 2.0) ^ 2
            res.FbRear = bestFbr : res.VentDiaRearIn = dia0
            ' The length comes from the same relation as the vented port: p·L/Sv equals the
            ' acoustic mass, less 1.462 times the vent radius, converted to inches.
            res.VentLenRearIn = (Mapr * (Sv0 / p) - 1.462 * Math.Sqrt(Sv0 / Pi)) * 39.3701
            ' This is set only after the final BP4Solve, which cleared it, so the sweep includes
            ' the rear vent.
            _bp_TwoVents = True : _bp_Mapr = Mapr : _bp_Ralr = Ralr : _bp_Svr = Sv0
        Catch ex As Exception
            res.ErrorMsg = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' This gives the SPL in dB at 1 m for 2.83 V of the two-vent bandpass at one frequency, for a
    ''' trial rear vent (Mapr, Ralr). Everything else comes from the shared fields of the last
    ''' BP4Solve. It builds the same network as the two-vent branch of BandpassFreqResponse, but
    ''' with Re alone as the electrical impedance and no Xmax limit on the drive.
    ''' </summary>
    Private Shared Function BP6SysDb(f As Double, Mapr As Double, Ralr As Double) As Double
        Dim w As Double = 2 * Pi * f, volt As Double = 2.83
        Dim Zrear As Complex = Complex.FromReal(1) / (Complex.FromReal(1 / Ralr) + New Complex(0, _bp_Ca1 * w) + Complex.FromReal(1.0) / New Complex(0.0, Mapr * w))
        Dim Z2 As Complex = New Complex(0, _bp_Ma1 * w) + Zrear
        Dim Z3 As Complex = New Complex(0, _bp_Ma2 * w)
        Dim Zms As Complex = Complex.FromReal(1) / New Complex(0, _Cms * w) + New Complex(0, _Mmd * w) + Complex.FromReal(_Rms)
        Dim ZFP2 As Complex = Complex.FromReal(1) / (Complex.FromReal(1 / _bp_Ral) + Complex.FromReal(1) / (Complex.FromReal(_bp_Ra2) + Complex.FromReal(1.0) / New Complex(0, _bp_Ca2 * w)) + Complex.FromReal(1.0) / New Complex(0.0, _bp_Map2 * w))

        Dim VEM_C1 As Complex = Complex.FromReal(_Re)
        ' VEM_C2 is the electrical damping term, Bl²/(Re·Sd²), on the acoustic side.
        Dim VEM_C2 As Complex = Complex.FromReal(_Bl ^ 2) / (VEM_C1 * _Sd ^ 2)
        Dim VEM_C3 As Complex = Zms / (_Sd ^ 2)
        Dim VEM_C4 As Complex = Complex.FromReal(_Bl * volt) / (Complex.FromReal(_Sd) * VEM_C1)
        Dim VEM_C5 As Complex = Complex.FromReal(1) + (VEM_C3 + VEM_C2 + Z3 + Z2) / ZFP2
        ' UFP2 is the front vent flow, the front vent admittance times the divider share of the
        ' source.
        Dim UFP2 As Complex = Complex.FromReal(1) / New Complex(0, _bp_Map2 * w) / VEM_C5 * VEM_C4

        Dim VDP_C1 As Complex = VEM_C2 + VEM_C3 + Z2 + Z3 + ZFP2
        Dim ZFP As Complex = Complex.FromReal(_Sd * volt / _Bl) * (VEM_C2 / VDP_C1)
        ' The rear vent flow is the cone flow through the rear node, with its sign inverted.
        Dim ZD2 As Complex = Complex.FromReal(-1) * ZFP * (Zrear / New Complex(0, Mapr * w))

        Dim Dp As Complex = New Complex(0, p / (2 * Pi) * w) * (UFP2 + ZD2)
        Return 20 * RealLog(Dp.Abs / (2.0 * 10 ^ -5))
    End Function
    ''' <summary>
    ''' This scores a trial Fbr over 41 log-spaced points from F3user to F3High; lower is better.
    ''' The score is how far the level at F3user sits from 3 dB below the peak, plus the dip depth
    ''' (peak minus minimum) between 1.3·F3user and 0.77·F3High. For a 95 dB peak, 90 dB at F3user
    ''' and a 93 dB minimum, the score is 2 + 2 = 4. If no sample falls in that window, the dip term
    ''' is 0.
    ''' </summary>
    Private Shared Function BP6Score(F3user As Double, F3High As Double,
                                      Fbr As Double, ql As Double) As Double
        Dim Mapr As Double = 1.0 / (((2 * Pi * Fbr) ^ 2) * _bp_Ca1)
        Dim Ralr As Double = ql * Math.Sqrt(Mapr / _bp_Ca1)
        Dim logF3u As Double = Math.Log(F3user), logF3H As Double = Math.Log(F3High)
        Dim peakSPL As Double = -999, minAbove As Double = 999, valAtF3u As Double = 0

        ' Point 0 lies exactly at F3user and point 40 at F3High.
        For i As Integer = 0 To 40
            Dim f As Double = Math.Exp(logF3u + (logF3H - logF3u) * i / 40.0)
            Dim spl As Double = BP6SysDb(f, Mapr, Ralr)
            If i = 0 Then valAtF3u = spl
            If spl > peakSPL Then peakSPL = spl
            If f >= F3user * 1.3 AndAlso f <= F3High * 0.77 AndAlso spl < minAbove Then minAbove = spl
        Next

        ' Only the distance from the −3 dB target counts, so a level too high or too low costs the
        ' same.
        Dim error3dbF3u As Double = Math.Abs(valAtF3u - (peakSPL - 3.0))
        Dim cond1 As Double = If(minAbove < 999, peakSPL - minAbove, 0.0)
        Return error3dbF3u + cond1
    End Function
    ''' <summary>
    ''' This is the single-vent bandpass solve at F3internal. From Qrip it gets the passband Q, the
    ''' centre Fl = sqrt(F3·F3High) and the chamber ratios Rg1 and Rg2. It then raises Vas until the
    ''' derived mass matches Mmd within 1e-11, shrinking the step tenfold on each overshoot. From
    ''' Vas it derives the chamber volumes, driver parameters and front vent. It writes r and the
    ''' shared _bp_ cache and clears _bp_TwoVents. It returns False, with ErrorMsg set, only when
    ''' Vas passes 30 m³.
    ''' </summary>
    Private Shared Function BP4Solve(inp As BandpassInputs,
                                     F3internal As Double, r As BandpassResults) As Boolean
        Dim F3 As Double = F3internal
        Dim F3_high As Double = inp.F3High
        Dim Vab As Double = inp.Vab * 0.0283 'cubic metres
        Dim Re As Double = inp.Re
        Dim Sd As Double = inp.Sd
        Dim Qms As Double = inp.Qms
        Dim Mmd As Double = inp.Mmd / 1000.0
        Dim Xmax As Double = inp.Xmax
        Dim Qrip As Double = inp.Qrip
        Dim Ql As Double = inp.Ql
        Dim Qb As Double = If(inp.AutoLoss, 1000.0, inp.Qb)
        Dim Qmc As Double = inp.Qmc

        Dim a As Double = Math.Sqrt(Sd / Pi)
        Dim Ap As Double = 0.038
        Dim Qbp2 As Double = 1.0

        ' Qr is Qrip in dB turned into a power ratio; 1 dB gives about 1.259.
        Dim Qr As Double = (10.0 ^ (2.0 * (Qrip / 20.0)))
        Dim X As Double
        If Qrip >= 0 Then ' Solve using Qrip
            ' At 0 dB, Qr is 1 and the inner root is 0, so X = sqrt(0.5) ≈ 0.707 and Q3 ≈ 1.414.
            X = Math.Sqrt((Qr ^ 2 + Math.Sqrt(Qr ^ 4 - Qr ^ 2)) / 2.0) ' Eq 3.3
        Else ' Solve using Q3
            ' A negative Qrip uses this form instead; −1 gives 10^(−0.5) ≈ 0.316, so X ≈ 0.562 and
            ' Q3 ≈ 1.78.
            X = Math.Sqrt(10.0 ^ ((2.0 * Qrip - 3.0) / 10.0))
        End If

        Dim Q3 As Double = 1.0 / X
        ' Fl is the geometric centre of the passband: F3 40 and F3High 160 give 80 Hz. Fag is
        ' therefore below 1.
        Dim Fl As Double = Math.Sqrt(F3 * F3_high)
        Dim Fag As Double = F3 / Fl
        Dim Fbg As Double = Math.Sqrt(-2.0 * Qbp2 + Q3 ^ 2 + Math.Sqrt(8.0 - 4.0 * Qbp2 * Q3 ^ 2 + Q3 ^ 4)) * (1.0 - Fag ^ 2) _
                             / (Math.Sqrt(2.0) * Math.Sqrt(2.0 - Qbp2 ^ 2) * Fag)
        ' HFRip is added to SystemSPL as a passband level correction from Fbg.
        Dim HFRip As Double = 20.0 * RealLog(1.0 / (Fbg ^ 2))
        ' Rg1 later becomes the basis for Qtc, and Rg2 divides Vas to give the front volume.
        Dim Rg1 As Double = 1.0 / (Q3 * Fbg - 1.0 / Ql)
        Dim Rg2 As Double = Qbp2 * Fbg ^ 2 - 1.0 / (Rg1 * Ql)
        Dim hstep As Double = 1.0
        Dim lowRange As Double = 0.00000000001
        Dim s20 As Double = 100000.0
        Dim Vas As Double = 0.00001
        Dim alpha, Fs, Cms, Mmc As Double
        Dim solved As Boolean = False

        ' Step Vas until the solved moving mass matches Mmd
        Do
            ' The inner loop raises Vas while the derived mass is above Mmd. On overshoot, Vas
            ' goes back two steps with a tenfold smaller step.
            Do While s20 > Mmd
                ' Alpha is the positive root of alpha² + B·alpha − Vas/Vab = 0, where B is the
                ' bracketed ratio. It is therefore always positive for positive Vas.
                alpha = 0.5 * (-((Rg2 * Vab - Rg2 * Vas - Vas) / (Rg2 * Vab)) + Math.Sqrt(((Rg2 * Vab - Rg2 * Vas - Vas) / (Rg2 * Vab)) ^ 2 + 4.0 * (Vas / Vab)))
                Fs = Fl / Math.Sqrt(alpha + 1.0)
                Cms = Vas / (140449.5 * Sd ^ 2)
                Mmc = 1.0 / ((2 * Pi * Fs) ^ 2 * Cms)
                ' The air load, 0.866 times Sd^1.5, is removed so the result can be compared with
                ' the bare diaphragm mass.
                s20 = Mmc - 0.866 * Math.Sqrt(Sd ^ 3)
                If Math.Abs(s20 - Mmd) < lowRange Then
                    solved = True
                    Exit Do
                End If
                Vas = Vas + hstep
                ' The first step is 1 m³, so this limit allows about thirty coarse steps before
                ' giving up.
                If Vas > 30 Then
                    r.ErrorMsg = "Out of range — check F3, F3High, Volume or Mmd"
                    Return False
                End If
            Loop
            If solved Then Exit Do
            ' The two-step back-off puts Vas before the crossing again, and s20 is reset high so
            ' the inner loop runs.
            Vas = Vas - hstep * 2
            hstep = hstep * 0.1
            s20 = 10000.0
        Loop

        ' This undoes the sealed relation: Qtc = Qmc·Rg1/(Qmc − Rg1), so 1/Qtc = 1/Rg1 − 1/Qmc.
        ' Rg1 at or above Qmc makes Qtc negative or infinite.
        Dim Qtc As Double = Qmc * Rg1 / (Qmc - Rg1)
        Dim Qtcb As Double = Qtc / Math.Sqrt(alpha + 1.0)
        Dim Ma1 As Double = 9.44 / (3 * Pi ^ 2 * a)
        Dim Mms As Double = Mmd + 2 * Ma1 * Sd ^ 2
        ' Fratio compares the free-air mass with the in-box mass Mmc. It turns Fs into Fo and Qtcb
        ' into Qes.
        Dim Fratio As Double = Math.Sqrt((Mmd + 0.2705 * (p / Math.Sqrt(Sd / Pi)) * Sd ^ 2) / Mmc)
        Dim Fo As Double = Fs / Fratio
        Dim Qes As Double = Qtcb * Fratio
        Dim Qts As Double = Qes * Qms / (Qes + Qms)
        Dim Bl As Double = Math.Sqrt(Re / Qes * Math.Sqrt(Mms / Cms))
        Dim SPL283 As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Re * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)) * 2.83)
        Dim SPL1W As Double = 20.0 * Math.Log10(p / (2 * Pi) * (Bl / (Math.Sqrt(Re) * Mms)) * Sd * (1 / (2.0 * 10 ^ -5)))
        ' This is the system passband level at 2.83 V, with HFRip added.
        Dim SystemSPL As Double = 20.0 * Math.Log10(Math.Sqrt(2 * Pi * p) / c * Fo ^ 1.5 * Math.Sqrt(Vas / (Re * Qes)) * 2.83 / (2.0 * 10 ^ -5)) + HFRip
        Dim Rms As Double = (1 / Qms) * Math.Sqrt((Mmd + 2 * (Ma1 * Sd ^ 2)) / Cms)
        ' Both chamber volumes come from Vas: the rear is Vas/alpha and the front
        ' Vas/(Rg2·(alpha+1)), both in m³.
        Dim Vr As Double = Vas / alpha
        Dim Vf As Double = Vas / (Rg2 * (alpha + 1.0))
        ' The Q factor for Pemax is (X² − 0.25)/X⁴ above X = 0.707, and 1 at or below it.
        Dim kQ As Double = If(X > 1 / Math.Sqrt(2.0), (X ^ 2 - 0.25) / X ^ 4, 1.0)
        Dim Pemax As Double = 0.5 * (2 * Pi * 140449.5 * Fs * Qtc / (Vr * (alpha / (alpha + 1.0)))) * (Sd * (Xmax / 1000.0)) ^ 2 * kQ
        Mms = Mmd + 2 * Ma1 * Sd ^ 2
        Dim BLRe As Double = Bl ^ 2 / Re
        Dim Cas As Double = Cms * Sd ^ 2
        Dim Ca1 As Double = Vr / 140449.5
        Dim uR As Double = Vr ^ (1 / 3)
        Dim vR2 As Double = Vr ^ (2 / 3)
        Dim uF As Double = Vf ^ (1 / 3)
        Dim vF2 As Double = Vf ^ (2 / 3)
        Dim Mab1 As Double = p / (Pi * a) * ((uR * Math.Sqrt(Pi)) / 3 * ((Sd ^ 1.5) / (vR2 ^ 2)) + 0.848826363156776 * (1 - Sd / vR2))
        Dim Mab2 As Double = p / (Pi * a) * ((uF * Math.Sqrt(Pi)) / 3 * ((Sd ^ 1.5) / (vF2 ^ 2)) + 0.848826363156776 * (1 - Sd / vF2))
        Dim Ca2 As Double = Vf / 140449.5
        ' Map2 tunes the front vent against the front chamber at the centre frequency Fl, so
        ' FbFront is reported as Fl.
        Dim Map2 As Double = 1.0 / ((2 * Pi * Fl) ^ 2 * Ca2)
        ' Cat is the driver compliance and the rear chamber in series; with the driver's acoustic
        ' mass it sets Ra1 from Qmc.
        Dim Cat As Double = Cas * Ca1 / (Cas + Ca1)
        Dim Mas As Double = Mmc / Sd ^ 2
        Dim Ra1 As Double = 1 / Qmc * Math.Sqrt(Mas / Cat)
        Dim Ra2 As Double = 1 / Qb * Math.Sqrt(Map2 / Ca2)
        ' Ral is the front chamber loss with Q = Ql, and Ra2 the series loss with Q = Qb, both at
        ' the front vent tuning.
        Dim Ral As Double = Ql * Math.Sqrt(Map2 / Ca2)

        r.Re = Re : r.Fo = Fo : r.Qts = Qts : r.Qes = Qes : r.Qms = Qms
        r.VasL = Vas * 1000.0 : r.VasCuft = Vas * 1000.0 * 0.0353
        r.BL = Bl : r.Xmax = Xmax
        r.BLRe = BLRe : r.MmsG = Mms * 1000.0 : r.CmsUMN = Cms * 1000000.0
        r.SPL283 = SPL283 : r.SPL1W = SPL1W
        ' 35.3356890459364 is 1/0.0283, which turns m³ back into cubic feet.
        r.FrontVol = Vf * 35.3356890459364
        r.RearVol = Vr * 35.3356890459364
        r.Fc = Fl
        r.Pemax = Pemax
        r.SystemSPL = SystemSPL
        r.IsValid = True
        _Bl = Bl : _Re = Re : _Sd = Sd : _Mmd = Mmd : _Mms = Mms
        _Cms = Cms : _Rms = Rms : _SPL283 = SPL283 : _a = a
        _bp_Ca1 = Ca1 : _bp_Ca2 = Ca2 : _bp_Ma1 = Mab1 : _bp_Ma2 = Mab2 : _bp_Map2 = Map2
        _bp_Ra1 = Ra1 : _bp_Ra2 = Ra2 : _bp_Ral = Ral : _bp_Ap = Ap

        ' Front vent
        Dim hmini As Double = 2.0 * Math.Sqrt(Sd / Pi) * 39.3701
        Dim dia As Double = If(inp.VentDiaFrontIn > 0, inp.VentDiaFrontIn, 0.4 * hmini)
        Dim Sv As Double = Pi * (dia * 0.0254 / 2.0) ^ 2
        r.FbFront = Fl
        r.VentDiaFrontIn = dia
        r.VentLenFrontIn = (Map2 * (Sv / p) - 1.462 * Math.Sqrt(Sv / Pi)) * 39.3701
        ' Rear vent state is cleared so the sweep draws a single-vent system unless
        ' CalculateBandpass sets it afterwards. A zero rear area also turns off rear velocity.
        _bp_Svf = Sv : _bp_Svr = 0 : _bp_TwoVents = False
        r.IsValid = True
        Return True
    End Function


    ''' <summary>
    ''' This sweeps the bandpass box and must follow CalculateBandpass. The rear chamber depends on
    ''' _bp_TwoVents: closed, it is Ca1, Ma1 and Ra1 in series; vented, it is Ma1 in series with
    ''' Ca1, Ralr and the rear vent mass in parallel. Total SPL is the sum of the vent pressures.
    ''' Vent velocities feed MaxVentVel, and showVents adds the separate vent curves only with two
    ''' vents.
    ''' </summary>
    Public Shared Sub BandpassFreqResponse(inp As BandpassInputs, res As BandpassResults, cvFreq As Canvas, cvImpedance As Canvas, cvPower As Canvas, showPhase As Boolean, showImpedPhase As Boolean, powerIsLog As Boolean, Optional showVents As Boolean = False, Optional ventVelMode As Boolean = False)
        If res Is Nothing OrElse Not res.IsValid OrElse cvFreq Is Nothing Then Return
        Dim width As Double = cvFreq.ActualWidth
        Dim height As Double = cvFreq.ActualHeight
        If width < 10 OrElse height < 10 Then Return


        Dim lowFreq As Double = inp.LowFreq
        Dim highFreq As Double = inp.HighFreq
        Dim dbPerDiv As Double = inp.DbPerDiv
        Dim Eg As Double = inp.Eg

        Dim Bl As Double = _Bl, Re As Double = _Re, Sd As Double = _Sd,
            Mmd As Double = _Mmd, Cms As Double = _Cms,
            Rms As Double = _Rms,
            Ca1 As Double = _bp_Ca1, Ca2 As Double = _bp_Ca2,
            Ma1 As Double = _bp_Ma1, Ma2 As Double = _bp_Ma2,
            Map2 As Double = _bp_Map2,
            Ra1 As Double = _bp_Ra1, Ra2 As Double = _bp_Ra2,
            Ral As Double = _bp_Ral,
            BP2 As Boolean = _bp_TwoVents,
            Mapr As Double = _bp_Mapr, Ralr As Double = _bp_Ralr,
            Sv_front As Double = _bp_Svf, Sv_rear As Double = _bp_Svr

        Dim steps As Integer = GRAPH_STEPS
        Dim freqArray(steps) As Double
        Dim splArray(steps) As Double
        Dim phaseArray(steps) As Double
        Dim ventfrontArray(steps) As Double
        Dim ventrearArray(steps) As Double
        Dim impArray(steps) As Double
        Dim impPhaseArray(steps) As Double
        Dim thirdArray(steps) As Double
        Dim exArray(steps) As Double
        Dim ventVelFrontArray(steps) As Double
        Dim ventVelRearArray(steps) As Double
        res.MaxVentVel = 0
        Dim maxImp As Double = 0
        Dim maxSPL As Double = -999
        Dim binSPL As Double = width / (RealLog(highFreq) - RealLog(lowFreq))
        Dim binImp As Double = height / (RealLog(1000) - RealLog(5))

        For i As Integer = 0 To steps
            Dim freq As Double = Math.Exp((i * width / steps * Math.Log(10) + (binSPL * Math.Log(lowFreq))) / binSPL)
            freqArray(i) = freq
            Dim w As Double = 2 * Pi * freq

            Dim Zrear As Complex = Complex.FromReal(0.0)
            Dim Z1 As Complex
            ' Zrear is kept outside the branch because the rear vent flow below reuses it.
            If BP2 Then
                Zrear = Complex.FromReal(1.0) / (Complex.FromReal(1.0 / Ralr) + New Complex(0.0, Ca1 * w) + Complex.FromReal(1.0) / New Complex(0.0, Mapr * w))
                Z1 = New Complex(0.0, Ma1 * w) + Zrear
            Else
                ' A closed rear chamber is a plain series compliance, mass and loss, with no vent
                ' path.
                Z1 = Complex.FromReal(1.0) / New Complex(0.0, Ca1 * w) + New Complex(0.0, Ma1 * w) + Complex.FromReal(Ra1)
            End If

            Dim Z3 As New Complex(0.0, Ma2 * w)
            Dim Zms As Complex = Complex.FromReal(1.0) / New Complex(0.0, Cms * w) + New Complex(0.0, Mmd * w) + Complex.FromReal(Rms)

            ' The front chamber is the loss Ral, the chamber compliance with its series loss Ra2,
            ' and the front vent mass, all in parallel.
            Dim ZFP2 As Complex = Complex.FromReal(1.0) / (Complex.FromReal(1.0 / Ral) + Complex.FromReal(1.0) / (Complex.FromReal(Ra2) + Complex.FromReal(1.0) / New Complex(0.0, Ca2 * w)) + Complex.FromReal(1.0) / New Complex(0.0, Map2 * w))

            Dim ZT As Complex = Complex.FromReal(Bl ^ 2 / Sd ^ 2) / (Zms / Sd ^ 2 + Z3 + Z1 + ZFP2)
            Dim Zc As New Complex(0.0, 0.01 * w)
            Dim Ze As Complex = New Complex(0.0, 0.000001 * w) + 10000.0
            Dim Zce As Complex = Zc / Ze
            Dim Zeb As Complex = Complex.FromReal(Re) + Zce
            Dim Zin As Complex = Complex.FromReal(Re) + Zce + ZT
            impArray(i) = Zin.Abs
            If impArray(i) > maxImp Then maxImp = impArray(i)
            impPhaseArray(i) = Zin.PhaseDeg

            Dim Zm1 As Complex = Zms * Zeb
            Dim Zr1 As Complex = Z1 * Zeb * Sd ^ 2
            Dim Zf3 As Complex = Z3 * Zeb * Sd ^ 2
            Dim Zf2 As Complex = ZFP2 * Zeb * Sd ^ 2

            Dim Vs As Complex = (Zf3 + Zr1 + Zm1 + Complex.FromReal(Bl ^ 2) + Zf2) / Bl * (2.0 * (inp.Xmax / 1000.0) * Pi * freq)
            Dim ISPL As Double = Vs.Abs ^ 2 / Zin.Abs
            thirdArray(i) = Math.Min(ISPL, 1050.0)
            Dim Ig1m As Double = If(Eg > Vs.Abs, Vs.Abs, Eg)

            Dim ZTcrefD As Complex = Complex.FromReal(Bl ^ 2) / (Zeb * Sd ^ 2)
            Dim ZTcrefM0 As Complex = Zms / Sd ^ 2
            Dim Fd As Complex = Complex.FromReal(Bl * Ig1m) / (Complex.FromReal(Sd) * Zeb)
            Dim Zdiv As Complex = Complex.FromReal(1.0) + (ZTcrefM0 + ZTcrefD + Z3 + Z1) / ZFP2
            Dim VC As Complex = Complex.FromReal(Sd * Ig1m / Bl)
            Dim ZTcrefS As Complex = ZTcrefD + ZTcrefM0 + Z1 + Z3 + ZFP2
            Dim Vcone As Complex = VC * (ZTcrefD / ZTcrefS)

            'Excursion
            exArray(i) = Vcone.Abs / (2 * Pi * freq * Sd) * 1000.0 * Math.Sqrt(2.0)
            If exArray(i) > res.MaxXd Then res.MaxXd = exArray(i)

            ' Front vent
            Dim Ufront As Complex = Complex.FromReal(1.0) / New Complex(0.0, Map2 * w) / Zdiv * Fd
            Dim Pfront As Complex = New Complex(0.0, p / (2 * Pi) * w) * Ufront
            ventfrontArray(i) = 20 * RealLog(Pfront.Abs / (2.0 * 10 ^ -5))
            If Sv_front > 0 Then
                ventVelFrontArray(i) = Ufront.Abs / Sv_front * Math.Sqrt(2.0)
                If ventVelFrontArray(i) > res.MaxVentVel Then res.MaxVentVel = ventVelFrontArray(i)
            End If

            ' Rear vent
            Dim Ptotal As Complex
            If BP2 Then
                ' The rear vent flow is the cone flow shared onto the rear vent, with its sign
                ' inverted so it adds in the right phase to the front vent.
                Dim Urear As Complex = Complex.FromReal(-1.0) * Vcone * (Zrear / New Complex(0.0, Mapr * w))
                Dim Prear As Complex = New Complex(0.0, p / (2 * Pi) * w) * Urear
                ventrearArray(i) = 20 * RealLog(Prear.Abs / (2.0 * 10 ^ -5))
                If Sv_rear > 0 Then
                    ventVelRearArray(i) = Urear.Abs / Sv_rear * Math.Sqrt(2.0)
                    If ventVelRearArray(i) > res.MaxVentVel Then res.MaxVentVel = ventVelRearArray(i)
                End If
                Ptotal = Pfront + Prear
            Else
                Ptotal = Pfront
            End If

            Dim SPLref As Double = 20 * RealLog(Ptotal.Abs / (2.0 * 10 ^ -5)) ' far field sound pressure at 1m, reference 20 uPa
            splArray(i) = SPLref
            If SPLref > maxSPL Then maxSPL = SPLref
            phaseArray(i) = Ptotal.PhaseDeg
        Next

        ' The start value is floor(maxSPL/100)·10, which is 0 for any peak under 100 dB, so the
        ' loop below sets the top. For a 95 dB peak at 3 dB/div, it climbs in 5 dB steps from 10
        ' to 90.
        Dim maxGrid = Math.Floor(maxSPL * 0.01) * 10
        Dim diff = res.SPL283 - maxGrid
        If diff > 2.5 Then maxGrid += If(diff < 7.5, 5, 10)
        Do While maxGrid <= Math.Ceiling(maxSPL * 1.01) - (3 * dbPerDiv)
            maxGrid += 5
        Loop
        res.SPLGraphZero = maxGrid

        Dim binImpCan As Double = height / ((Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10.0)
        res.OhmsPerDiv = (Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10 / 10.0
        If inp.OhmsPerDivOverride > 0.0 Then
            res.OhmsPerDiv = inp.OhmsPerDivOverride
            binImpCan = height / (res.OhmsPerDiv * 10)
        End If

        DrawGrid(cvFreq, Colors.Green, steps, lowFreq, highFreq, False)
        DrawGrid(cvImpedance, Colors.Red, steps, lowFreq, highFreq, False)
        DrawGrid(cvPower, Color.FromRgb(200, 200, 0), steps, lowFreq, highFreq, powerIsLog)

        Dim hFreq As Double = cvFreq.ActualHeight
        Dim hImp As Double = cvImpedance.ActualHeight
        Dim hPower As Double = cvPower.ActualHeight

        ' --- Compact sweep cache for click-handler probe ---
        ReverseCalcs.LastSweepFrq = freqArray
        ReverseCalcs.LastSweepSpl = splArray
        ReverseCalcs.LastSweepImp = impArray
        If ventVelMode Then
            ' Only the front vent velocity goes to the probe, even with two vents.
            ReverseCalcs.LastSweepThird = ventVelFrontArray
            ReverseCalcs.LastSweepThirdMode = 2
        ElseIf powerIsLog Then
            ReverseCalcs.LastSweepThird = thirdArray
            ReverseCalcs.LastSweepThirdMode = 0
        Else
            ReverseCalcs.LastSweepThird = exArray
            ReverseCalcs.LastSweepThirdMode = 1
        End If

        Dim splBrush As New SolidColorBrush(Color.FromRgb(0, 255, 80))
        Dim vPortBrush As New SolidColorBrush(Color.FromRgb(80, 200, 255))
        Dim vPortBrush2 As New SolidColorBrush(Color.FromRgb(255, 120, 255))
        Dim impBrush As New SolidColorBrush(Color.FromRgb(255, 50, 50))
        Dim phaseBrush As New SolidColorBrush(Colors.Cyan)
        Dim powerBrush As New SolidColorBrush(Color.FromRgb(255, 255, 50))
        Dim ventVelBrush As New SolidColorBrush(Color.FromRgb(255, 150, 50))
        Dim ventClipBrush As New SolidColorBrush(Color.FromRgb(255, 60, 60))
        For i As Integer = 0 To steps - 1
            Dim x1 As Double = i * width / steps
            Dim x2 As Double = (i + 1) * width / steps
            Dim y1spl As Double = hFreq * 0.3 - ((splArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            Dim y2spl As Double = hFreq * 0.3 - ((splArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            DrawLine(cvFreq, x1, y1spl, x2, y2spl, splBrush, 2)

            If showVents Then
                ' Vent SPL curves are drawn only for two vents; with one vent the front vent curve
                ' equals the total.
                If BP2 Then
                    ' Front vent SPL
                    Dim y11 As Double = hFreq * 0.3 - ((ventfrontArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                    Dim y22 As Double = hFreq * 0.3 - ((ventfrontArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                    DrawLine(cvFreq, x1, y11, x2, y22, vPortBrush, 1)
                    ' Rear vent SPL
                    Dim y12 As Double = hFreq * 0.3 - ((ventrearArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                    Dim y21 As Double = hFreq * 0.3 - ((ventrearArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
                    DrawLine(cvFreq, x1, y12, x2, y21, vPortBrush2, 1)
                End If
            End If

            If showPhase Then
                Dim yb3 As Double = hFreq / 2 - phaseArray(i) * (hFreq / 2 / 180)
                Dim yb4 As Double = hFreq / 2 - phaseArray(i + 1) * (hFreq / 2 / 180)
                DrawLine(cvFreq, x1, yb3, x2, yb4, phaseBrush, 1)
            End If

            Dim y1i As Double = hImp - (impArray(i) * binImpCan)
            Dim y2i As Double = hImp - (impArray(i + 1) * binImpCan)
            DrawLine(cvImpedance, x1, y1i, x2, y2i, impBrush, 2)

            If showImpedPhase Then
                Dim yt3 As Double = hImp / 2 - impPhaseArray(i) * (hImp / 2 / 180)
                Dim yt4 As Double = hImp / 2 - impPhaseArray(i + 1) * (hImp / 2 / 180)
                DrawLine(cvImpedance, x1, yt3, x2, yt4, phaseBrush, 1)
            End If

            If ventVelMode Then
                ' Port velocity — linear m/s on dedicated Vel scale
                Dim velScale As Double = ComputeVelScale(res.MaxVentVel)
                Dim yvel1 As Double = hPower - (ventVelFrontArray(i) * (hPower / velScale))
                Dim yvel2 As Double = hPower - (ventVelFrontArray(i + 1) * (hPower / velScale))
                DrawLine(cvPower, x1, yvel1, x2, yvel2, ventVelBrush, 1.5)
                If BP2 Then
                    Dim yvelr1 As Double = hPower - (ventVelRearArray(i) * (hPower / velScale))
                    Dim yvelr2 As Double = hPower - (ventVelRearArray(i + 1) * (hPower / velScale))
                    DrawLine(cvPower, x1, yvelr1, x2, yvelr2, vPortBrush2, 1.5)
                End If
                ' 17 m/s threshold line
                Dim yLimV As Double = hPower - (ReverseCalcs.VENT_VEL_LIMIT * (hPower / velScale))
                DrawLine(cvPower, x1, yLimV, x2, yLimV, ventClipBrush, 1)
            ElseIf powerIsLog Then
                Dim v1 = thirdArray(i)
                If v1 < 5 Then v1 = 5
                Dim v2 = thirdArray(i + 1)
                If v2 < 5 Then v2 = 5
                Dim y1 = hPower - ((RealLog(v1) - RealLog(5)) * binImp)
                Dim y2 = hPower - ((RealLog(v2) - RealLog(5)) * binImp)
                DrawLine(cvPower, x1, y1, x2, y2, powerBrush, 2)
            Else
                Dim scale As Double = ComputeExcursionScale(res.MaxXd, ComputeExcursionScale(res.MaxXd, inp.ExcursionScale))
                Dim yex As Double = hPower - (exArray(i) * (hPower / scale))
                Dim yex2 As Double = hPower - (exArray(i + 1) * (hPower / ComputeExcursionScale(res.MaxXd, inp.ExcursionScale)))
                DrawLine(cvPower, x1, yex, x2, yex2, powerBrush, 1.5)
            End If
        Next
    End Sub

    ' Active EQ: transform the sealed box's own f0/Q0 towards the target F3/Qtc
    Public Shared Function CalculateSealedActiveEQ(inp As SealedInputs, maxBoostDB As Double) As SealedResults
        If maxBoostDB < 0 Then maxBoostDB = 0
        If maxBoostDB > 20 Then maxBoostDB = 20
        Dim res As SealedResults = CalculateSealed(inp)
        If Not res.IsValid Then Return res

        ' Fo·sqrt(1 + Alpha) recovers the closed-box resonance Fc of the solve. The EQ target is
        ' the entered F3 at the same Q, so the boost is the peak gain of moving a two-pole
        ' high-pass from Fc to F3. For Qtc 0.707, Fc equals F3 and the boost is 0 dB.
        Dim f0Solved As Double = res.Fo * Math.Sqrt(res.Alpha + 1.0)
        Dim q0Solved As Double = inp.Qtc

        res.LTf0 = f0Solved
        res.LTQ0 = q0Solved
        res.LTfp = inp.F3
        res.LTQp = q0Solved
        res.LTPeakBoost = LTPeakBoostDB(res.LTf0, res.LTQ0, res.LTfp, res.LTQp)
        res.EQBoostDB = res.LTPeakBoost ' displayed as equalization
        res.BLTarget = res.BL           ' drive-gain normalised: Bl unchanged
        Return res
    End Function

    ' Gain in dB of moving a two-pole high-pass response from (f0, q0) to (fp, qp)
    Public Shared Function LTDriveGain(f0 As Double, q0 As Double,
                                        fp As Double, qp As Double) As Func(Of Double, Double)
        ' This returns a closure that evaluates both high-pass magnitudes on each call and gives
        ' their ratio in dB. It returns 0 where either magnitude is not positive, as at f = 0.
        Return Function(f As Double) As Double
                   Dim s0 As Double = BiquadHPMag(f, f0, q0)
                   Dim sp As Double = BiquadHPMag(f, fp, qp)
                   If s0 <= 0 OrElse sp <= 0 Then Return 0.0
                   Return 20.0 * Math.Log10(sp / s0)
               End Function
    End Function

    ' Biquad high-pass magnitude |H_hp(f)| with r = (f/fx)²: r / sqrt((1−r)² + r/qx²)
    Private Shared Function BiquadHPMag(f As Double, fx As Double, qx As Double) As Double
        ' A corner or Q at or below zero gives unity gain, a flat response, instead of dividing by
        ' zero.
        If fx <= 0 OrElse qx <= 0 Then Return 1.0
        Dim r As Double = (f / fx) ^ 2
        ' At the corner r is 1, so the magnitude equals qx. Far above the corner it tends to 1,
        ' and far below it falls as r.
        Return r / Math.Sqrt((1.0 - r) ^ 2 + r / qx ^ 2)
    End Function

    ' Scan 10 Hz to 500 Hz logarithmically and return the maximum of
    ' the drive gain across that range.
    Public Shared Function LTPeakBoostDB(f0 As Double, q0 As Double,
                                          fp As Double, qp As Double) As Double
        Dim gain = LTDriveGain(f0, q0, fp, qp)
        Dim peak As Double = 0.0
        For i As Integer = 0 To 80
            ' 10·50^(i/80) runs from 10 Hz (i = 0) to 500 Hz (i = 80). Since peak starts at 0, a
            ' response that only cuts reports 0 dB.
            Dim f As Double = 10.0 * Math.Pow(50.0, i / 80.0)
            Dim g As Double = gain(f)
            If g > peak Then peak = g
        Next
        Return peak
    End Function

    ' High Bl: drive gain from a Q of 0.5 up to the target F3/Qtc
    Public Shared Function CalculateHighBL(inp As SealedInputs) As SealedResults
        Dim res As SealedResults = CalculateSealed(inp)
        If Not res.IsValid Then Return res
        ' The start point is Fc of the solved box with Q forced to 0.5. The target is the entered
        ' F3 and Qtc, so the boost is the gain needed to lift that overdamped response.
        Dim f0 As Double = res.Fo * Math.Sqrt(res.Alpha + 1.0)
        res.BLTarget = res.BL
        res.LTf0 = f0
        res.LTQ0 = 0.5
        res.LTfp = inp.F3
        res.LTQp = inp.Qtc
        res.LTPeakBoost = LTPeakBoostDB(res.LTf0, res.LTQ0, res.LTfp, res.LTQp)
        res.EQBoostDB = res.LTPeakBoost
        Return res
    End Function
    ' Current-optimised bandwidth: Re set to 75% of the amplifier's minimum impedance
    Public Shared Function CalculateCurrentOptBW(inp As SealedInputs, ampMinZ As Double) As SealedResults
        ' The amplifier minimum is clamped to 0.5..16 Ω before Re is set to 75% of it; 4 Ω gives
        ' Re = 3 Ω.
        If ampMinZ < 0.5 Then ampMinZ = 0.5
        If ampMinZ > 16 Then ampMinZ = 16
        Dim ReTarget As Double = 0.75 * ampMinZ
        ' Working on a clone keeps the caller's inputs unchanged.
        Dim inp2 As SealedInputs = CloneSealedInputs(inp)
        inp2.Re = ReTarget
        Dim res As SealedResults = CalculateSealed(inp2)
        If Not res.IsValid Then Return res
        res.ReTarget = ReTarget
        ' This is the power ratio of 4 Ω to the amplifier minimum: 4 Ω gives 0 dB and 2 Ω gives
        ' about 3.01 dB.
        res.EQBoostDB = 10.0 * Math.Log10(4.0 / ampMinZ)
        Return res
    End Function

    ' Transmission line: Fq = c/(4·L), solved as a sealed box with Qtc = 0.577 and F3 = Fq
    Public Shared Function CalculateTransmissionLine(inp As SealedInputs) As SealedResults
        ' Here inp.Vab is read as the line length in metres, clamped to 0.3..10.
        Dim tlVab As Double = inp.Vab
        If tlVab < 0.3 Then tlVab = 0.3
        If tlVab > 10 Then tlVab = 10
        ' With c = 345 m/s, a 2 m line gives Fq = 345/8 ≈ 43.1 Hz.
        Dim Fq As Double = c / (4.0 * tlVab)
        Dim inp2 As SealedInputs = CloneSealedInputs(inp)
        ' The sealed volume is the length times 2·Sd in m³, converted with 35.3147 to cubic feet
        ' and at least 0.1. For 2 m and Sd 0.05 m² that is 0.2 m³, about 7.06 cu ft.
        inp2.Vab = Math.Max(0.1, tlVab * (2.0 * inp.Sd) * 35.3147)
        inp2.Qtc = 0.577
        inp2.F3 = Fq
        Dim res As SealedResults = CalculateSealed(inp2)
        If Not res.IsValid Then Return res
        res.Fq = Fq
        Return res
    End Function
    ' TL acoustic output shape vs frequency in dB
    Public Shared Function TLShapeGain(Fq As Double) As Func(Of Double, Double)
        Return Function(f As Double) As Double
                   Dim r As Double = f / Fq
                   ' Quarter-wave tube frequency response with moderate damping
                   Dim xd As Double = 0.75 * r / Math.Sqrt((1.0 - r * r) ^ 2 + (r / 2.2) ^ 2)
                   ' 4th-order LP rolloff above port
                   Dim lp As Double = 1.0 / (1.0 + (f / (3.0 * Fq)) ^ 4)
                   ' The added gain 20·log10(1 + xd·lp) is never below 0 dB. At f = Fq, xd =
                   ' 0.75·2.2 = 1.65 and lp ≈ 0.988, giving about 8.4 dB.
                   Dim gdb As Double = 20.0 * Math.Log10(1.0 + xd * lp)
                   ' Subtle notch near 1.9 Fq (phase cancellation region)
                   Dim nK As Double = -2.0 * Math.Exp(-(((r - 1.9) ^ 2) / 0.15))
                   gdb += nK * lp
                   Return gdb
               End Function
    End Function
    ' Tapped horn: Fq = c/(4·L), solved as a sealed box with Qtc = 0.5 and F3 = Fq
    Public Shared Function CalculateTappedHorn(inp As SealedInputs) As SealedResults
        ' The length in metres is clamped to 0.5..8, and Fq follows the same quarter-wave relation
        ' as the transmission line.
        Dim thVab As Double = inp.Vab
        If thVab < 0.5 Then thVab = 0.5
        If thVab > 8 Then thVab = 8
        Dim Fq As Double = c / (4.0 * thVab)
        Dim inp2 As SealedInputs = CloneSealedInputs(inp)
        ' The volume is the length times 3·Sd, in cubic feet, and at least 0.2. With Qtc 0.5 the
        ' sealed Pemax factor (Qtc² − 0.25) is 0, so Pemax comes out 0.
        inp2.Vab = Math.Max(0.2, thVab * (3.0 * inp.Sd) * 35.3147)
        inp2.Qtc = 0.5
        inp2.F3 = Fq
        Dim res As SealedResults = CalculateSealed(inp2)
        If Not res.IsValid Then Return res
        res.Fq = Fq
        res.BLTarget = res.BL * 1.35  ' representative
        Return res
    End Function
    ' Tapped horn output shape: 4th-order high-pass at Flow, 4th-order low-pass at 4·Flow, plus ripple
    Public Shared Function THShapeGain(Flow As Double) As Func(Of Double, Double)
        ' This returns gain values used directly as dB: 8·nMag plus a ripple of
        ' 1.5·sin(π·rh)·nMag.
        Return Function(f As Double) As Double
                   Dim rh As Double = f / Flow
                   ' lp rises with frequency and hp falls. At rh = 2 both are about 0.941, so nMag
                   ' ≈ 0.886, giving 7.1 dB with no ripple, since sin(2π) = 0.
                   Dim lp As Double = rh ^ 4 / (1.0 + rh ^ 4)
                   Dim hp As Double = 1.0 / (1.0 + (rh / 4.0) ^ 4)
                   Dim nMag As Double = lp * hp
                   Dim nPh As Double = 1.5 * Math.Sin(Pi * rh) * nMag
                   Return 8.0 * nMag + nPh
               End Function
    End Function
    ' Helper: shallow-clone a SealedInputs
    Private Shared Function CloneSealedInputs(s As SealedInputs) As SealedInputs
        ' Every field is copied, and all are Doubles or a Boolean, so the clone shares nothing
        ' with the caller. A field added to SealedInputs must be added here too, or the TL,
        ' tapped-horn and current-optimised solves drop it.
        Return New SealedInputs With {
            .F3 = s.F3, .Vab = s.Vab, .Re = s.Re, .Sd = s.Sd,
            .Qms = s.Qms, .Mmd = s.Mmd, .Xmax = s.Xmax,
            .Qtc = s.Qtc, .Ql = s.Ql, .Qmc = s.Qmc,
            .Pfill = s.Pfill, .AutoLoss = s.AutoLoss, .Eg = s.Eg,
            .LowFreq = s.LowFreq, .HighFreq = s.HighFreq,
            .DbPerDiv = s.DbPerDiv, .OhmsPerDivOverride = s.OhmsPerDivOverride,
            .ExcursionScale = s.ExcursionScale
        }
    End Function

    ''' <summary>
    ''' This sweeps the sealed box and serves all the sealed-family solves; it must follow one of
    ''' them. shapeGainDB adds dB to the SPL curve only, after the pressure is found, so phase and
    ''' excursion ignore it. driveGainDB scales the drive voltage before the Xmax limit, so EQ boost
    ''' raises excursion and can be capped by Xmax. Both are optional and skipped when Nothing.
    ''' </summary>
    Public Shared Sub SealedFreqResponse(inp As SealedInputs, res As SealedResults,
                                         cvFreq As Canvas, cvImpedance As Canvas, cvPower As Canvas,
                                         showPhase As Boolean, showImpedPhase As Boolean,
                                         powerIsLog As Boolean,
                                         Optional shapeGainDB As Func(Of Double, Double) = Nothing,
                                         Optional driveGainDB As Func(Of Double, Double) = Nothing)
        If res Is Nothing OrElse Not res.IsValid OrElse cvFreq Is Nothing Then Return
        Dim width As Double = cvFreq.ActualWidth
        Dim height As Double = cvFreq.ActualHeight
        If width < 10 OrElse height < 10 Then Return

        Dim lowFreq As Double = inp.LowFreq
        Dim highFreq As Double = inp.HighFreq
        Dim dbPerDiv As Double = inp.DbPerDiv
        Dim Eg As Double = inp.Eg

        Dim Bl As Double = _Bl, Re As Double = _Re, Sd As Double = _Sd,
            Mmd As Double = _Mmd, Cms As Double = _Cms,
            Rms As Double = _Rms, Mab As Double = _Mab,
            Cab As Double = _Cab, Rab As Double = _Rab,
            a As Double = _a

        Dim steps As Integer = GRAPH_STEPS
        Dim freqArray(steps) As Double
        Dim splArray(steps) As Double
        Dim phaseArray(steps) As Double
        Dim impArray(steps) As Double
        Dim impPhaseArray(steps) As Double
        Dim thirdArray(steps) As Double
        Dim exArray(steps) As Double
        Dim maxImp As Double = 0
        Dim maxSPL As Double = -999
        Dim binSPL As Double = width / (RealLog(highFreq) - RealLog(lowFreq))
        Dim binImp As Double = height / (RealLog(1000) - RealLog(5))

        For i As Integer = 0 To steps
            Dim freq As Double = Math.Exp((i * width / steps * Math.Log(10) + (binSPL * Math.Log(lowFreq))) / binSPL)
            freqArray(i) = freq
            Dim w As Double = 2 * Pi * freq

            ' Box: compliance, air load mass and loss resistance
            Dim Zbox As Complex = Complex.FromReal(1.0) / New Complex(0.0, Cab * w) + New Complex(0.0, Mab * w) + Complex.FromReal(Rab)
            Dim Zms As Complex = Complex.FromReal(1.0) / New Complex(0.0, Cms * w) + New Complex(0.0, Mmd * w) + Complex.FromReal(Rms)
            ' Piston radiation impedance fit
            Dim k2 As Complex = (New Complex(0.0, (-1.28E+22 * a + 8.882643960980404E+21 * a) * w) + -2.3355678717596768E+24) * 3256.7999999999997
            Dim k0 As Complex = Complex.FromReal((-1.024E+23 * a ^ 2 + 7.2E+21 * a ^ 2 * 9.869604401089338) * -w ^ 2)
            Dim km As Complex = (New Complex(0.0, (-4.161981947475754E+25 * a + 1.591608557048297E+25 * a) * w) + -7.594211968256373E+27 + k0) * Pi * a
            Dim Zrad As Complex = New Complex(0.0, w) / km * k2

            Dim ZT As Complex = Complex.FromReal(Bl ^ 2 / Sd ^ 2) / (Zms / Sd ^ 2 + Zrad + Zbox)

            ' Blocked coil and inductance
            Dim Zc As New Complex(0.0, 0.01 * w)
            Dim Ze As Complex = New Complex(0.0, 0.000001 * w) + 10000.0
            Dim Zce As Complex = Zc / Ze
            Dim Zin As Complex = Complex.FromReal(Re) + Zce + ZT
            impArray(i) = Zin.Abs
            If impArray(i) > maxImp Then maxImp = impArray(i)
            impPhaseArray(i) = Zin.PhaseDeg

            Dim Zeb As Complex = Complex.FromReal(Re) + Zce
            Dim Z1 As Complex = Zms * Zeb
            Dim Z2 As Complex = Zbox * Zeb * Sd ^ 2
            ' Pressure/Volts on axis 1m baffled

            Dim Vs As Complex = (Zrad * Zeb * Sd ^ 2 + Z2 + Z1 + Complex.FromReal(Bl ^ 2)) / Bl * (2.0 * (inp.Xmax / 1000) * Pi * freq)
            Dim ISPL As Double = Vs.Abs ^ 2 / Zin.Abs
            thirdArray(i) = Math.Min(ISPL, 1050.0)

            ' Drive level, optionally shaped by an EQ gain
            Dim EgF As Double = Eg
            If driveGainDB IsNot Nothing Then
                ' This converts dB to a voltage ratio; +6 dB roughly doubles the drive.
                EgF = Eg * 10 ^ (driveGainDB.Invoke(freq) / 20)
            End If
            Dim Ig1m As Double = If(EgF > Vs.Abs, Vs.Abs, EgF)

            Dim VC As Complex = Complex.FromReal(Sd * Ig1m / Bl)
            Dim ZTcrefD As Complex = Complex.FromReal(Bl ^ 2) / (Zeb * Sd ^ 2)
            Dim ZTcrefM0 As Complex = Zms / Sd ^ 2
            Dim ZTcrefS As Complex = ZTcrefD + ZTcrefM0 + Zbox + Zrad
            Dim Vcone As Complex = VC * (ZTcrefD / ZTcrefS)
            Dim Zcref As Complex = New Complex(0.0, p / (2 * Pi) * w) * Vcone ' far field sound pressure at 1m
            Dim SPLref As Double = 20 * RealLog(Zcref.Abs / (2.0 * 10 ^ -5)) ' reference 20 uPa
            ' add acoustic output gain if any
            If shapeGainDB IsNot Nothing Then
                ' The shape gain changes only the plotted SPL and the peak used for the grid, not
                ' the cone motion.
                SPLref += shapeGainDB.Invoke(freq)
            End If
            splArray(i) = SPLref
            If SPLref > maxSPL Then maxSPL = SPLref
            phaseArray(i) = Zcref.PhaseDeg

            'Excursion
            exArray(i) = Vcone.Abs / (2 * Pi * freq * Sd) * 1000.0 * Math.Sqrt(2.0)
            If exArray(i) > res.MaxXd Then res.MaxXd = exArray(i)

        Next

        Dim maxGrid = Math.Floor(res.SPL283 / 10) * 10
        Dim diff = res.SPL283 - maxGrid
        If diff > 2.5 Then maxGrid += If(diff < 7.5, 5, 10)
        Do While maxGrid <= Math.Ceiling(maxSPL * 1.01) - (3 * dbPerDiv)
            maxGrid += 5
        Loop
        res.SPLGraphZero = maxGrid


        Dim binImpCan As Double = height / ((Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10.0)
        res.OhmsPerDiv = (Math.Ceiling((maxImp + Re) * 0.1 + 0.99999)) * 10 / 10.0
        If inp.OhmsPerDivOverride > 0.0 Then
            res.OhmsPerDiv = inp.OhmsPerDivOverride
            binImpCan = height / (res.OhmsPerDiv * 10)
        End If
        DrawGrid(cvFreq, Colors.Green, steps, lowFreq, highFreq, False)
        DrawGrid(cvImpedance, Colors.Red, steps, lowFreq, highFreq, False)
        DrawGrid(cvPower, Color.FromRgb(200, 200, 0), steps, lowFreq, highFreq, powerIsLog)

        Dim hFreq As Double = cvFreq.ActualHeight
        Dim hImp As Double = cvImpedance.ActualHeight
        Dim hPower As Double = cvPower.ActualHeight

        ' --- Compact sweep cache for click-handler probe ---
        ReverseCalcs.LastSweepFrq = freqArray
        ReverseCalcs.LastSweepSpl = splArray
        ReverseCalcs.LastSweepImp = impArray
        If powerIsLog Then
            ReverseCalcs.LastSweepThird = thirdArray
            ReverseCalcs.LastSweepThirdMode = 0
        Else
            ReverseCalcs.LastSweepThird = exArray
            ReverseCalcs.LastSweepThirdMode = 1
        End If

        Dim splBrush As New SolidColorBrush(Color.FromRgb(0, 255, 80))
        Dim impBrush As New SolidColorBrush(Color.FromRgb(255, 50, 50))
        Dim phaseBrush As New SolidColorBrush(Colors.Cyan)
        Dim powerBrush As New SolidColorBrush(Color.FromRgb(255, 255, 50))
        For i As Integer = 0 To steps - 1
            Dim x1 As Double = i * width / steps
            Dim x2 As Double = (i + 1) * width / steps
            Dim y1spl As Double = hFreq * 0.3 - ((splArray(i) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            Dim y2spl As Double = hFreq * 0.3 - ((splArray(i + 1) - maxGrid) / dbPerDiv * (hFreq / 10.0))
            DrawLine(cvFreq, x1, y1spl, x2, y2spl, splBrush, 2)

            If showPhase Then
                Dim yb3 As Double = hFreq / 2 - phaseArray(i) * (hFreq / 2 / 180)
                Dim yb4 As Double = hFreq / 2 - phaseArray(i + 1) * (hFreq / 2 / 180)
                DrawLine(cvFreq, x1, yb3, x2, yb4, phaseBrush, 1)
            End If

            Dim y1i As Double = hImp - (impArray(i) * binImpCan)
            Dim y2i As Double = hImp - (impArray(i + 1) * binImpCan)
            DrawLine(cvImpedance, x1, y1i, x2, y2i, impBrush, 2)

            If showImpedPhase Then
                Dim yt3 As Double = hImp / 2 - impPhaseArray(i) * (hImp / 2 / 180)
                Dim yt4 As Double = hImp / 2 - impPhaseArray(i + 1) * (hImp / 2 / 180)
                DrawLine(cvImpedance, x1, yt3, x2, yt4, phaseBrush, 1)
            End If

            If powerIsLog Then
                Dim v1 = thirdArray(i)
                If v1 < 5 Then v1 = 5
                Dim v2 = thirdArray(i + 1)
                If v2 < 5 Then v2 = 5
                Dim y1 = hPower - ((RealLog(v1) - RealLog(5)) * binImp)
                Dim y2 = hPower - ((RealLog(v2) - RealLog(5)) * binImp)
                DrawLine(cvPower, x1, y1, x2, y2, powerBrush, 2)
            Else
                Dim scale As Double = ComputeExcursionScale(res.MaxXd, ComputeExcursionScale(res.MaxXd, inp.ExcursionScale))
                Dim yex As Double = hPower - (exArray(i) * (hPower / scale))
                Dim yex2 As Double = hPower - (exArray(i + 1) * (hPower / ComputeExcursionScale(res.MaxXd, inp.ExcursionScale)))
                DrawLine(cvPower, x1, yex, x2, yex2, powerBrush, 1.5)
            End If
        Next
    End Sub


    ' ── Drawing helpers ────────────────────

    Private Shared Sub DrawGrid(canvas As Canvas, lineColor As Color,
                                 steps As Integer, Optional lowFreq As Double = 20,
                                 Optional highFreq As Double = 500,
                                 Optional logHorizontal As Boolean = False)
        ' This clears the canvas, so it removes every curve too. It then draws a gradient
        ' background, vertical lines at 1–9 × each decade between lowFreq and highFreq (decade
        ' lines brighter), and either log lines at 5..1000 matching the power plot or ten even
        ' divisions.
        canvas.Children.Clear()
        Dim width As Double = canvas.ActualWidth
        Dim height As Double = canvas.ActualHeight

        Dim bgBrush As New LinearGradientBrush()
        bgBrush.StartPoint = New Point(0, 0) : bgBrush.EndPoint = New Point(1, 0)
        bgBrush.GradientStops.Add(New GradientStop(Color.FromRgb(53, 66, 82), 0.0))
        bgBrush.GradientStops.Add(New GradientStop(Color.FromRgb(0, 0, 0), 0.33))
        canvas.Children.Add(New Rectangle With {.Width = width, .Height = height, .Fill = bgBrush})

        Dim majorV As New SolidColorBrush(Color.FromRgb(160, 170, 180)) With {.Opacity = 0.22}
        Dim minorV As New SolidColorBrush(Color.FromRgb(140, 150, 160)) With {.Opacity = 0.12}
        Dim logLow As Double = Math.Log10(lowFreq)
        Dim logHigh As Double = Math.Log10(highFreq)
        Dim logSpan As Double = logHigh - logLow
        ' A reversed or zero range is given one decade of span to avoid dividing by zero.
        If logSpan <= 0 Then logSpan = 1
        ' The decade range is padded and filtered: 20..500 Hz loops over decades 1 to 3 and skips
        ' any line outside the range.
        For dec As Integer = CInt(Math.Floor(logLow)) To CInt(Math.Ceiling(logHigh))
            For sub_ As Integer = 1 To 9
                Dim f As Double = sub_ * Math.Pow(10, dec)
                If f < lowFreq OrElse f > highFreq Then Continue For
                Dim lx As Double = (Math.Log10(f) - logLow) / logSpan * width
                Dim isMajor As Boolean = (sub_ = 1)
                canvas.Children.Add(New Line With {.X1 = lx, .Y1 = 0, .X2 = lx, .Y2 = height,
                                    .Stroke = If(isMajor, majorV, minorV),
                                    .StrokeThickness = If(isMajor, 1, 0.6)})
            Next
        Next

        If logHorizontal Then
            Dim h5 As Double = RealLog(1000) - RealLog(5)
            Dim yVals() As Double = {5, 10, 20, 50, 100, 200, 500, 1000}
            For Each uval As Double In yVals
                ' This uses the same mapping as the power curves, log10(v) − log10(5) over 2.301
                ' decades of the height, so the lines match the curve.
                Dim y As Double = height - ((RealLog(uval) - RealLog(5)) / h5 * height)
                Dim isD As Boolean = (uval = 10 OrElse uval = 100 OrElse uval = 1000)
                canvas.Children.Add(New Line With {.X1 = 0, .Y1 = y, .X2 = width, .Y2 = y,
                                    .Stroke = If(isD, majorV, minorV),
                                    .StrokeThickness = If(isD, 1, 0.6)})
            Next
        Else
            For i As Integer = 0 To 10
                Dim y As Double = i * height / 10
                canvas.Children.Add(New Line With {.X1 = 0, .Y1 = y, .X2 = width, .Y2 = y,
                                    .Stroke = majorV, .StrokeThickness = 1})
            Next
        End If
    End Sub

    Private Shared Sub DrawLine(canvas As Canvas, x1 As Double, y1 As Double,
                                x2 As Double, y2 As Double, brush As Brush, thickness As Double)
        ' Each call adds one Line element, so every sweep adds a few hundred per curve, and the
        ' canvas holds them until the next DrawGrid clears it.
        canvas.Children.Add(New Line With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2,
                                            .Stroke = brush, .StrokeThickness = thickness})
    End Sub

    Public Shared Sub DrawYLabels(canvas As Canvas, topVal As Double, botVal As Double,
                                  divisions As Integer, color As Color,
                                  Optional fmt As String = "F0",
                                  Optional rightSide As Boolean = False,
                                  Optional fontSize As Double = 9)
        ' A canvas shorter than 10 px gets no labels, matching the sweep guards.
        Dim h As Double = canvas.ActualHeight
        If h < 10 Then Return
        Dim txtBrush As New SolidColorBrush(color) : txtBrush.Opacity = 0.9
        ' Only the interior divisions are labelled, interpolated linearly from topVal at the top
        ' to botVal at the bottom. Ten divisions from 100 to 0 give labels 90 down to 10.
        For i As Integer = 1 To divisions - 1
            Dim py As Double = i * h / divisions
            Dim v As Double = topVal + (botVal - topVal) * (CDbl(i) / CDbl(divisions))
            Dim lbl As New TextBlock With {.Text = v.ToString(fmt),
                                            .FontSize = fontSize,
                                            .FontFamily = New FontFamily("Segoe UI"),
                                            .Foreground = txtBrush}
            If rightSide Then Canvas.SetLeft(lbl, 2) Else Canvas.SetRight(lbl, 3)
            Canvas.SetTop(lbl, py - 6)
            canvas.Children.Add(lbl)
        Next
    End Sub

    Public Shared Function RealLog(x As Double) As Double
        ' A zero or negative input returns 0 instead of NaN or −infinity, so a zero pressure plots
        ' as 0 dB rather than breaking the curve.
        If x <= 0 Then Return 0
        Return Math.Log10(x)
    End Function

    ' Returns the excursion scale Xd limit in mm to use for the graph.
    Public Shared Function ComputeExcursionScale(maxXd As Double, manualScale As Double) As Double
        ' A manual scale above 0 and below 999 is used as given; 0 or 999 and up means automatic.
        If manualScale > 0 AndAlso manualScale < 999 Then Return manualScale
        ' Automatic scaling adds 15% headroom and rounds up to a step: MaxXd 7 becomes 8.05, then
        ' 10. MaxXd 60 becomes 69, then 70. No recorded excursion defaults to 10.
        Dim target As Double = If(maxXd > 0.1, maxXd * 1.15, 10.0)
        Select Case True
            Case target <= 2 : Return 2
            Case target <= 5 : Return 5
            Case target <= 10 : Return 10
            Case target <= 15 : Return 15
            Case target <= 20 : Return 20
            Case target <= 30 : Return 30
            Case target <= 50 : Return 50
            Case Else : Return Math.Ceiling(target / 10) * 10
        End Select
    End Function

    ' Rounds to four significant figures for display.
    Public Shared Function AutoRound(v As Double) As String
        If v = 0 Then Return "0"
        ' mag is the decimal exponent, and the scale keeps four digits. For 1234.567 the scale is
        ' 1 and the result is 1235; for 0.0123456 the scale is 1e5, giving 0.01235.
        Dim mag As Double = Math.Floor(Math.Log10(Math.Abs(v)))
        Dim scale As Double = 10 ^ (3 - mag)
        Return (Math.Round(v * scale) / scale).ToString("G4")
    End Function

    ' Returns the vent velocity graph scale limit in m/s.
    ' Max must be above the 17 m/s threshold line and the actual peak.
    Public Shared Function ComputeVelScale(maxVel As Double) As Double
        ' The maximum is at least 20 m/s and otherwise 1.15 × the peak, rounded up to 5: a 10 m/s
        ' peak gives 20, and a 25 m/s peak gives 28.75, rounded to 30.
        Return Math.Ceiling(Math.Max(20.0, maxVel * 1.15) / 5.0) * 5.0
    End Function

    ''' <summary>
    ''' These are the inputs for every sealed-family solve. Vab is in cubic feet, but read as a
    ''' length in metres by the TL and tapped-horn solves. Sd is in m², Mmd in grams, Xmax in mm and
    ''' Pfill in percent. LowFreq, HighFreq, DbPerDiv and Eg control the sweep.
    ''' </summary>
    Public Class SealedInputs
        Public F3 As Double
        Public Vab As Double
        Public Re As Double
        Public Sd As Double
        Public Qms As Double
        Public Mmd As Double
        Public Xmax As Double
        Public Qtc As Double
        Public Ql As Double = 7.0
        Public Qmc As Double = 4.5
        Public Pfill As Double = 0
        ''' <summary>
        ''' With AutoLoss True, CalculateSealed estimates Qmc from box size and fill, and the Qmc
        ''' field is ignored.
        ''' </summary>
        Public AutoLoss As Boolean = True
        Public Eg As Double = 2.83
        Public LowFreq As Double = 20
        Public HighFreq As Double = 500
        Public DbPerDiv As Double = 3
        Public OhmsPerDivOverride As Double = 0
        ''' <summary>
        ''' Any value between 0 and 999 fixes the excursion scale in mm, so the default of 10 keeps
        ''' it at 10 mm; 0 lets it follow MaxXd.
        ''' </summary>
        Public ExcursionScale As Double = 10
    End Class

    ''' <summary>
    ''' These are the sealed-family results in display units: VasL in litres, VasCuft in cubic feet,
    ''' MmsG in grams and CmsUMN in µm/N. IsValid is True only after a full solve. SPLGraphZero,
    ''' OhmsPerDiv and MaxXd are filled by the sweep, not the solve.
    ''' </summary>
    Public Class SealedResults
        Public Re As Double
        Public Fo As Double
        Public Qts As Double
        Public Qes As Double
        Public Qms As Double
        Public VasL As Double
        Public VasCuft As Double
        Public BL As Double
        Public Xmax As Double
        Public BLRe As Double
        Public MmsG As Double
        Public CmsUMN As Double
        Public SPL283 As Double
        Public SPL1W As Double
        Public Alpha As Double
        Public Pemax As Double
        Public SPLGraphZero As Double
        Public OhmsPerDiv As Double
        Public MaxXd As Double
        Public EQBoostDB As Double
        Public ReTarget As Double
        Public BLTarget As Double
        Public Fq As Double
        ''' <summary>
        ''' The LT fields and LTPeakBoost are filled only by the active-EQ and high-Bl variants;
        ''' they are the start and target corner and Q of the shift.
        ''' </summary>
        Public LTf0 As Double
        Public LTQ0 As Double
        Public LTfp As Double
        Public LTQp As Double
        Public LTPeakBoost As Double
        Public IsValid As Boolean = False
        Public ErrorMsg As String = ""
    End Class

    ''' <summary>
    ''' These are the vented inputs, in the same units as SealedInputs. Qb is replaced by 1000 while
    ''' AutoLoss is True.
    ''' </summary>
    Public Class VentedInputs
        Public F3 As Double
        Public Vab As Double
        Public Re As Double
        Public Sd As Double
        Public Qms As Double
        Public Mmd As Double
        Public Xmax As Double
        Public Ql As Double = 7.0
        Public Qb As Double = 1000.0
        Public AutoLoss As Boolean = True
        Public Eg As Double = 2.83
        Public LowFreq As Double = 20
        Public HighFreq As Double = 500
        Public DbPerDiv As Double = 3
        Public OhmsPerDivOverride As Double = 0
        Public ExcursionScale As Double = 10
        ''' <summary>
        ''' 0 is B3, 1 C4, 2 BB4 and 3 SBB4; any other value solves as B3.
        ''' </summary>
        Public Alignment As Integer = 0
        Public IsPR As Boolean = False
        ''' <summary>
        ''' With IsPR True, a zero SdPR means 1.5 × Sd and a zero VentDiaIn means an automatic port
        ''' diameter; VentDiaIn has no effect with a radiator.
        ''' </summary>
        Public SdPR As Double = 0
        Public DeltaPR As Double = 3.0
        Public VentDiaIn As Double = 0
    End Class

    ''' <summary>
    ''' These are the vented results. Fb and Fp are in Hz, Ripple in dB, VentDiaIn and VentLenIn in
    ''' inches, PRMassG in grams, VapL in litres, PRXmaxReq in mm and MaxVentVel in m/s. Port fields
    ''' stay 0 for a radiator solve, and radiator fields for a port solve.
    ''' </summary>
    Public Class VentedResults
        Public Re As Double
        Public Fo As Double
        Public Qts As Double
        Public Qes As Double
        Public Qms As Double
        Public VasL As Double
        Public VasCuft As Double
        Public BL As Double
        Public Xmax As Double
        Public BLRe As Double
        Public MmsG As Double
        Public CmsUMN As Double
        Public SPL283 As Double
        Public SPL1W As Double
        Public Alpha As Double
        Public Fb As Double
        Public Pemax As Double
        Public Ripple As Double
        Public PRSd As Double
        Public PRMassG As Double
        Public Fp As Double
        Public VapL As Double
        Public PRXmaxReq As Double
        Public VentDiaIn As Double
        Public VentLenIn As Double
        Public MaxVentVel As Double
        Public SPLGraphZero As Double
        Public OhmsPerDiv As Double
        Public MaxXd As Double
        Public IsValid As Boolean = False
        Public ErrorMsg As String = ""
    End Class

    ''' <summary>
    ''' These are the bandpass inputs. F3 and F3High bound the passband, and Qmc feeds the
    ''' rear-chamber loss and the derived Qtc.
    ''' </summary>
    Public Class BandpassInputs
        Public F3 As Double
        Public F3High As Double
        Public Vab As Double
        Public Re As Double
        Public Sd As Double
        Public Qms As Double
        Public Mmd As Double
        Public Xmax As Double
        ''' <summary>
        ''' Zero or positive values are ripple in dB; negative values take the other formula for X
        ''' in BP4Solve.
        ''' </summary>
        Public Qrip As Double
        Public Ql As Double = 7.0
        Public Qb As Double = 1000.0
        Public Qmc As Double = 7.5
        Public TwoVents As Boolean = False
        Public VentDiaFrontIn As Double = 0
        Public VentDiaRearIn As Double = 0
        Public AutoLoss As Boolean = True
        Public Eg As Double = 2.83
        Public LowFreq As Double = 20
        Public HighFreq As Double = 500
        Public DbPerDiv As Double = 3
        Public OhmsPerDivOverride As Double = 0
        Public ExcursionScale As Double = 10
    End Class

    ''' <summary>
    ''' These are the bandpass results. FrontVol and RearVol are in cubic feet, and Fc and FbFront
    ''' both hold the passband centre sqrt(F3·F3High). FbRear and the rear vent fields are filled
    ''' only by a two-vent solve.
    ''' </summary>
    Public Class BandpassResults
        Public Re As Double
        Public Fo As Double
        Public Qts As Double
        Public Qes As Double
        Public Qms As Double
        Public VasL As Double
        Public VasCuft As Double
        Public BL As Double
        Public Xmax As Double
        Public BLRe As Double
        Public MmsG As Double
        Public CmsUMN As Double
        Public SPL283 As Double
        Public SPL1W As Double
        Public FrontVol As Double
        Public RearVol As Double
        Public Fc As Double
        Public Pemax As Double
        Public SystemSPL As Double
        Public FbFront As Double
        Public FbRear As Double
        Public VentDiaFrontIn As Double
        Public VentLenFrontIn As Double
        Public VentDiaRearIn As Double
        Public VentLenRearIn As Double
        Public MaxVentVel As Double
        Public SPLGraphZero As Double
        Public OhmsPerDiv As Double
        Public MaxXd As Double
        Public IsValid As Boolean = False
        Public ErrorMsg As String = ""
    End Class

End Class
