Imports System.IO
Imports System.Threading
Imports System.Text.Json
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenbeDor.Services
Imports ZenbeDor.Models
Imports ZenbeDor.Physics
Imports ZenbeDor.Calculations.FEMM
Imports ZenbeDor.Calculations
Imports ZenbeDor.Calculations.FEMM.FemmInterface
Imports FenneLio.Data
Imports FenneLio.Data.Entities
Imports FenneLio.Data.Repositories

Partial Public Class MainWindow
    Inherits Window

    ' ════════════════════════════════════════════════════════════════════
    '  LxFI AUTOMATION — Shorting / cap / ring configuration.
    '  Builds a ShortingConfig from the tab's shorting panel UI.
    ' ════════════════════════════════════════════════════════════════════
    Private Function BuildLxFIShortingConfig(designData As DesignTabData, include As Boolean) As FemmLuaBuilder_LxFI.ShortingConfig
        ' When include is False the new config is returned untouched, so every Present flag,
        ' thickness and material keeps the ShortingConfig defaults.
        Dim sc As New FemmLuaBuilder_LxFI.ShortingConfig()
        If Not include Then Return sc
        ' Populate the raw material fields from the panel UI.
        Dim tmp As New Models.SpeakerDesign()
        ' A throwaway SpeakerDesign serves only as a carrier: PopulateShortingFromPanel fills its
        ' cap and ring fields from the panel, and the lines below copy them into the config.
        PopulateShortingFromPanel(tmp, designData)
        ' Every conductivity below goes through GetShortingConductivity with a material name and a
        ' fallback; any material other than "Aluminum", including an empty name, gets the 58.14
        ' fallback, the same one used for the cap.
        Dim getSigma = Function(matName As String, dbFallback As Double) GetShortingConductivity(matName, dbFallback)
        sc.CapPresent = tmp.CopperCapPresent
        sc.CapThickness_mm = tmp.CopperCapThickness
        sc.CapHeight_mm = tmp.CopperCapHeight
        ' The cap material is fixed to "Copper" whatever the panel holds, so only the two rings
        ' carry a user-chosen material.
        sc.CapMaterialName = "Copper"
        sc.CapSigma_MSm = getSigma("Copper", 58.14)
        sc.IDRingPresent = tmp.IDRingPresent
        sc.IDRingThickness_mm = tmp.IDRingThickness
        sc.IDRingMaterialName = tmp.IDRingMaterial
        sc.IDRingSigma_MSm = getSigma(tmp.IDRingMaterial, If(tmp.IDRingMaterial = "Aluminum", 35.34, 58.14))
        sc.TPoleRingPresent = tmp.TPoleRingPresent
        sc.TPoleRingThickness_mm = tmp.TPoleRingThickness
        sc.TPoleRingMaterialName = tmp.TPoleRingMaterial
        sc.TPoleRingSigma_MSm = getSigma(tmp.TPoleRingMaterial, If(tmp.TPoleRingMaterial = "Aluminum", 35.34, 58.14))
        Return sc
    End Function

    ' Build the SpeakerDesign for the LxFI geometry check from the tab's
    ' numeric boxes and solved coil output labels.
    Private Function BuildLxFICaseDesign(designData As DesignTabData, isTPole As Boolean) As Models.SpeakerDesign
        ' VCOD starts as VCID plus twice GetLeSweepVCThick; with no solved coil that thickness is
        ' 0.3, so VCID 25 gives VCOD 25.6. TPSD is read only for the T-pole topology and is zero
        ' otherwise.
        Dim cd As New Models.SpeakerDesign With {
            .FrontplateOD = GetNumericValue(designData, "FPOD"),
            .FrontplateID = GetNumericValue(designData, "FPID"),
            .FrontplateThickness = GetNumericValue(designData, "FPTH"),
            .MagnetOD = GetNumericValue(designData, "MGOD"),
            .MagnetID = GetNumericValue(designData, "MGID"),
            .MagnetHeight = GetNumericValue(designData, "MGTH"),
            .BackplateOD = GetNumericValue(designData, "BPOD"),
            .BackplateThickness = GetNumericValue(designData, "BPTH"),
            .PoleOD = GetNumericValue(designData, "PPOD"),
            .PoleExtension = GetNumericValue(designData, "PPEX"),
            .VentHoleID = GetNumericValue(designData, "VHID"),
            .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
            .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM")),
            .BackplateBumpDepth = GetNumericValue(designData, "BPBD"),
            .TPSD = If(isTPole, GetNumericValue(designData, "TPSD"), 0.0),
            .WindingHeight = GetNumericValue(designData, "Winding_Height"),
            .VCID = GetNumericValue(designData, "VCID"),
            .VCOD = GetNumericValue(designData, "VCID") + 2 * GetLeSweepVCThick(designData)
        }
        Dim vco As Double = 0.0
        If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, vco)
        End If
        ' The solved coil OD from the output label replaces the computed VCOD only when it exceeds
        ' VCID; a missing, unparsable or smaller label keeps the computed value, because a failed
        ' TryParse leaves vco at 0.
        If vco > cd.VCID Then cd.VCOD = vco
        Dim nt As Double = 0.0
        If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
            ' Label text is parsed with the current culture, unlike ParseDoubleList, which uses
            ' the invariant culture.
            Double.TryParse(designData.OutputLabels("CoilTurns").Text, nt)
        End If
        ' CInt rounds the parsed turn count to the nearest integer, ties going to the even one,
        ' and a missing or unparsable label yields 0 turns.
        cd.Turns = CInt(nt)
        Return cd
    End Function

    ' Build a CYokeGeometryInput for LxFI geometry checks.
    Private Function BuildLxFICYokeInput(designData As DesignTabData) As FemmLuaBuilder_CYoke.CYokeGeometryInput
        ' Maps the same form boxes onto the cup-yoke input: the top disk reuses the frontplate
        ' boxes FPOD and FPTH and the floor reuses BPTH, while cup, wall and washer sizes come
        ' from their own boxes and the three feature flags from the cup configuration helpers.
        Dim ci As New FemmLuaBuilder_CYoke.CYokeGeometryInput With {
            .TopDiskOD = GetNumericValue(designData, "FPOD"),
            .TopDiskTH = GetNumericValue(designData, "FPTH"),
            .MagnetOD = GetNumericValue(designData, "MGOD"),
            .MagnetID = GetNumericValue(designData, "MGID"),
            .MagnetHeight = GetNumericValue(designData, "MGTH"),
            .CupID = GetNumericValue(designData, "CyokeID"),
            .WallTH = GetNumericValue(designData, "WallTH"),
            .WasherID = GetNumericValue(designData, "WasherID"),
            .FloorTH = GetNumericValue(designData, "BPTH"),
            .WasherTH = GetNumericValue(designData, "WasherTH"),
            .WasherOD = GetNumericValue(designData, "WasherOD"),
            .HasExtensionFeature = CupConfigHasExtension(designData),
            .HasIncutFeature = CupConfigHasIncut(designData),
            .HasFlangeFeature = CupConfigHasFlange(designData),
            .PerimeterVentDiameter = GetNumericValue(designData, "PVDIA"),
            .PerimeterVentCount = CInt(GetNumericValue(designData, "PVNUM"))
        }
        Return ci
    End Function

    ' Pull coil-in/out/half/turns from the tab's numeric boxes + output
    ' labels.
    Private Sub GetLxFICoilParams(designData As DesignTabData, ByRef coilInR As Double, ByRef coilOutR As Double, ByRef coilHalf As Double, ByRef turns As Double)
        ' Sizes the coil the same way as BuildLxFICaseDesign but hands back radii and half-height
        ' for the cup-yoke check. Example: VCID 25 and a VoiceCoilOD label of 26.2 give coilInR
        ' 12.5 and coilOutR 13.1; Winding_Height 12 gives coilHalf 6.
        Dim vcid = GetNumericValue(designData, "VCID")
        Dim vcod = vcid + 2 * GetLeSweepVCThick(designData)
        Dim vco As Double = 0.0
        If designData.OutputLabels.ContainsKey("VoiceCoilOD") AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, vco)
        End If
        If vco > vcid Then vcod = vco
        coilInR = vcid / 2.0
        coilOutR = vcod / 2.0
        coilHalf = GetNumericValue(designData, "Winding_Height") / 2.0
        Dim nt As Double = 0.0
        If designData.OutputLabels.ContainsKey("CoilTurns") AndAlso designData.OutputLabels("CoilTurns") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("CoilTurns").Text, nt)
        End If
        ' Unlike BuildLxFICaseDesign, turns stays a Double here and is not rounded.
        turns = nt
    End Sub

    ' Populate a Shorting config from a UI matrix case.
    Private Function MakeLxFIMatrixShortingConfig(c As LxFIMatrixCase) As FemmLuaBuilder_LxFI.ShortingConfig
        ' Each part is switched on only when the case sets it, so the baseline case, which sets
        ' nothing but its tag, turns nothing on here. Conductivities come from
        ' GetShortingConductivityFallback rather than the lookup used by BuildLxFIShortingConfig.
        Dim sc As New FemmLuaBuilder_LxFI.ShortingConfig()
        Dim getSigma = Function(matName As String, dbFallback As Double) GetShortingConductivityFallback(matName, dbFallback)
        If c.CapThk > 0 Then
            sc.CapPresent = True
            sc.CapThickness_mm = c.CapThk
            sc.CapHeight_mm = c.CapHgt
            sc.CapMaterialName = "Copper"
            sc.CapSigma_MSm = getSigma("Copper", 58.14)
        End If
        ' The ID ring needs both a positive thickness and a material name; a thickness without a
        ' material leaves it off.
        If c.RingThk > 0 AndAlso Not String.IsNullOrEmpty(c.RingMat) Then
            sc.IDRingPresent = True
            sc.IDRingThickness_mm = c.RingThk
            sc.IDRingMaterialName = c.RingMat
            sc.IDRingSigma_MSm = getSigma(c.RingMat, If(c.RingMat = "Aluminum", 35.34, 58.14))
        End If
        ' The T-pole ring is switched on by its material alone.
        If Not String.IsNullOrEmpty(c.TPoleMat) Then
            sc.TPoleRingPresent = True
            sc.TPoleRingMaterialName = c.TPoleMat
            sc.TPoleRingSigma_MSm = getSigma(c.TPoleMat, If(c.TPoleMat = "Aluminum", 35.34, 58.14))
        End If
        Return sc
    End Function

    ''' <summary>
    ''' Expands the chosen matrix mode into cases, with an optional baseline first. mode must equal
    ''' one of the three texts exactly, including the × sign. On failure err is set and Nothing
    ''' returned; on success err is left as passed in.
    ''' </summary>
    Private Function BuildLxFIMatrixCases(mode As String, capThkTxt As String, capHgtTxt As String,
                                           ringCu As Boolean, ringAl As Boolean, ringThkTxt As String,
                                           includeBaseline As Boolean, ByRef err As String) As List(Of LxFIMatrixCase)
        Dim cases As New List(Of LxFIMatrixCase)
        If includeBaseline Then cases.Add(New LxFIMatrixCase With {.Tag = "baseline"})
        Select Case mode
            Case "Copper cap (Thk × Hgt)"
                ' Non-positive and unparsable entries are dropped before the product is built;
                ' thicknesses "1, 2, -1" and height "5" give "cap 1x5" and "cap 2x5" after the
                ' baseline.
                Dim thks = ParseDoubleList(capThkTxt).Where(Function(v) v > 0).ToList()
                Dim hgts = ParseDoubleList(capHgtTxt).Where(Function(v) v > 0).ToList()
                If thks.Count = 0 OrElse hgts.Count = 0 Then
                    err = "Cap Thk / Hgt lists empty"
                    Return Nothing
                End If
                ' Thickness is the outer loop, so cases are grouped by thickness and ordered by
                ' height within each group.
                For Each t In thks
                    For Each h In hgts
                        cases.Add(New LxFIMatrixCase With {
                            .Tag = $"cap {t:0.##}x{h:0.##}", .CapThk = t, .CapHgt = h})
                    Next
                Next
            Case "Magnet ID ring (Mat × Thk)"
                ' This mode shares the Cu/Al checkboxes with the T-pole mode; both checked with
                ' thicknesses "1, 2" give four cases, copper first.
                Dim thks = ParseDoubleList(ringThkTxt).Where(Function(v) v > 0).ToList()
                Dim mats As New List(Of String)
                If ringCu Then mats.Add("Copper")
                If ringAl Then mats.Add("Aluminum")
                If thks.Count = 0 OrElse mats.Count = 0 Then
                    err = "Ring material / Thk axes empty"
                    Return Nothing
                End If
                For Each m In mats
                    For Each t In thks
                        cases.Add(New LxFIMatrixCase With {
                            .Tag = $"ring {m} {t:0.##}", .RingMat = m, .RingThk = t})
                    Next
                Next
            Case "T-Pole ring (Material)"
                Dim mats As New List(Of String)
                If ringCu Then mats.Add("Copper")
                If ringAl Then mats.Add("Aluminum")
                If mats.Count = 0 Then
                    err = "Select at least one ring material"
                    Return Nothing
                End If
                ' One case per checked material, with no thickness axis.
                For Each m In mats
                    cases.Add(New LxFIMatrixCase With {
                        .Tag = $"tring {m}", .TPoleMat = m})
                Next
            Case Else
                err = "Unknown matrix mode"
                Return Nothing
        End Select
        If cases.Count = 0 Then
            err = "No cases"
            Return Nothing
        End If
        Return cases
    End Function

    ''' <summary>
    ''' Splits on commas only and parses each trimmed token with the invariant culture, so "1.5"
    ''' reads as 1.5 on any locale, "1,5" becomes the two values 1 and 5, and tokens that fail to
    ''' parse are skipped. Blank text gives an empty list, not Nothing.
    ''' </summary>
    Private Function ParseDoubleList(text As String) As List(Of Double)
        Dim result As New List(Of Double)
        If String.IsNullOrWhiteSpace(text) Then Return result
        For Each tok In text.Split(","c)
            Dim v As Double
            If Double.TryParse(tok.Trim(), Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
                result.Add(v)
            End If
        Next
        Return result
    End Function

    Private Function LaunchLxFIGeometryCheck(designData As DesignTabData,
                                             steelName As String, magnetName As String,
                                             includeShorting As Boolean) As String
        ' An unset geometry combo counts as "Standard". Only "CYoke" takes the cup-yoke path;
        ' every other value, "TPole" included, goes to the pancake check, where "TPole" also turns
        ' on reading TPSD.
        Dim motorType = GetComboValue(designData, "MotorGeometry")
        If String.IsNullOrEmpty(motorType) Then motorType = "Standard"
        ' The shorting config is built once and passed to whichever check runs; with
        ' includeShorting False it is the default config.
        Dim sc = BuildLxFIShortingConfig(designData, includeShorting)
        If motorType = "CYoke" Then
            Dim ci = BuildLxFICYokeInput(designData)
            Dim ocir As Double, ocor As Double, ocHalf As Double, ont As Double
            ' GetLxFICoilParams fills the ByRef outputs first, because the cup-yoke check takes
            ' coil size apart from the geometry, while the pancake check reads it from the
            ' SpeakerDesign.
            GetLxFICoilParams(designData, ocir, ocor, ocHalf, ont)
            Return FemmInterface.CheckLxFIGeometry_CYoke(ci, ocir, ocor, ocHalf, ont,
                steelName, magnetName, 20.0, _bhRepo, sc)
        Else
            Return FemmInterface.CheckLxFIGeometry_Pancake(BuildLxFICaseDesign(designData, motorType = "TPole"),
                steelName, magnetName, 20.0, _bhRepo, sc)
        End If
    End Function

    ' ════════════════════════════════════════════════════════════════════
    ' LI CAMPAIGN
    ' Symmetric NI ladder built from the positive NI magnitudes.

    ''' <summary>
    ''' Mirrors the magnitudes around zero: {100, 200} gives {-200, -100, 0, 100, 200}, length 2n+1
    ''' with one zero in the middle. If the magnitudes ascend, the whole list ascends.
    ''' </summary>
    Private Function BuildLiCampaignNiList() As List(Of Double)
        Dim full As New List(Of Double)
        For i As Integer = LiCampaignNiPositive.Length - 1 To 0 Step -1
            full.Add(-LiCampaignNiPositive(i))
        Next
        full.Add(0)
        For i As Integer = 0 To LiCampaignNiPositive.Length - 1
            full.Add(LiCampaignNiPositive(i))
        Next
        Return full
    End Function

    ' Shallow copy of a SpeakerDesign's geometry and coil fields.
    Private Function CloneLiCampaignDesign(d As ZenbeDor.Models.SpeakerDesign) As ZenbeDor.Models.SpeakerDesign
        ' Copies only the listed geometry and coil fields into a new SpeakerDesign; fields not
        ' listed, such as CopperCapPresent and the ring fields that PopulateShortingFromPanel
        ' fills, start at their defaults in the copy.
        Return New ZenbeDor.Models.SpeakerDesign With {
            .FrontplateOD = d.FrontplateOD, .FrontplateID = d.FrontplateID,
            .FrontplateThickness = d.FrontplateThickness,
            .MagnetOD = d.MagnetOD, .MagnetID = d.MagnetID, .MagnetHeight = d.MagnetHeight,
            .BackplateOD = d.BackplateOD, .BackplateThickness = d.BackplateThickness,
            .PoleOD = d.PoleOD, .PoleExtension = d.PoleExtension,
            .VentHoleID = d.VentHoleID, .PerimeterVentDiameter = d.PerimeterVentDiameter,
            .PerimeterVentCount = d.PerimeterVentCount,
            .BackplateBumpDepth = d.BackplateBumpDepth, .TPSD = d.TPSD,
            .WindingHeight = d.WindingHeight,
            .VCID = d.VCID, .VCOD = d.VCOD, .Turns = d.Turns
        }
    End Function

    Private Function CloneLiCampaignCYokeInput(s As ZenbeDor.Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput) As ZenbeDor.Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput
        ' Builds a new CYokeGeometryInput holding the same listed values as s; any member not
        ' listed keeps its default in the copy.
        Return New ZenbeDor.Calculations.FEMM.FemmLuaBuilder_CYoke.CYokeGeometryInput With {
            .TopDiskOD = s.TopDiskOD, .TopDiskTH = s.TopDiskTH,
            .MagnetOD = s.MagnetOD, .MagnetID = s.MagnetID, .MagnetHeight = s.MagnetHeight,
            .CupID = s.CupID, .WallTH = s.WallTH, .FloorTH = s.FloorTH,
            .WasherID = s.WasherID, .WasherTH = s.WasherTH, .WasherOD = s.WasherOD,
            .HasExtensionFeature = s.HasExtensionFeature,
            .HasIncutFeature = s.HasIncutFeature,
            .HasFlangeFeature = s.HasFlangeFeature,
            .PerimeterVentDiameter = s.PerimeterVentDiameter,
            .PerimeterVentCount = s.PerimeterVentCount
        }
    End Function

    ' Convert DC-pass status lines (NI, IBias, lambda) into Quick Probe-style
    ' LiProbePoint list: Li = dLambda/dIbias, averaged to chord-midpoint.
    Private Function ComputeLiFdPoints(statusLines As List(Of String)) As List(Of ZenbeDor.Calculations.FEMM.FemmInterface.LiProbePoint)
        ' Any parse or index exception is swallowed and the points built up to that moment are
        ' returned, so an empty list means either no usable lines or an early failure.
        Dim pts As New List(Of ZenbeDor.Calculations.FEMM.FemmInterface.LiProbePoint)
        Try
            Dim niList As New List(Of Double)
            Dim ibList As New List(Of Double)
            Dim lamList As New List(Of Double)
            For Each line In statusLines
                ' Lines are paired by order: the k-th DC line holding NI and IBIAS is matched with
                ' the k-th DC line holding LAMBDA, so both kinds must appear once per DC step and
                ' in the same sequence.
                If Not line.StartsWith("DC ") Then Continue For
                If line.Contains(" NI=") AndAlso line.Contains(" IBIAS=") Then
                    niList.Add(ParseTokenAfter(line, " NI="))
                    ibList.Add(ParseTokenAfter(line, " IBIAS="))
                ElseIf line.Contains(" LAMBDA=") Then
                    lamList.Add(ParseTokenAfter(line, " LAMBDA="))
                End If
            Next
            ' Each adjacent pair of steps gives one chord slope. Example: IBIAS 0 and 1 A with
            ' LAMBDA 0.010 and 0.012 give L_H 0.002 at Ibias_A 0.5 and at the NI midpoint;
            ' frequency and resistance are set to 0.
            For i As Integer = 1 To Math.Min(niList.Count, lamList.Count) - 1
                Dim dI = ibList(i) - ibList(i - 1)
                ' Steps whose bias differs by at most 1e-6 A are skipped so the slope never
                ' divides by a near-zero current change; repeated bias values therefore produce no
                ' point.
                If Math.Abs(dI) <= 1e-6 Then Continue For
                pts.Add(New ZenbeDor.Calculations.FEMM.FemmInterface.LiProbePoint With {.NI_At = (niList(i) + niList(i - 1)) / 2.0, .Ibias_A = (ibList(i) + ibList(i - 1)) / 2.0, .F_Hz = 0, .L_H = (lamList(i) - lamList(i - 1)) / dI, .R_ohm = 0})
            Next
        Catch
        End Try
        Return pts
    End Function

    Private Sub WriteLiProbeCsv(pathOut As String, statusLines As List(Of String), points As List(Of ZenbeDor.Calculations.FEMM.FemmInterface.LiProbePoint), fdPoints As List(Of ZenbeDor.Calculations.FEMM.FemmInterface.LiProbePoint))
        ' Layout: status lines as "#" rows, one header, the probe rows, then the optional FD rows;
        ' numbers use the invariant culture, so the decimal separator is always a dot.
        Dim sb As New System.Text.StringBuilder()
        For Each l In statusLines
            sb.AppendLine("# " & l)
        Next
        sb.AppendLine("ni_At,i_bias_A,f_Hz,L_mH,R_ohm")
        For Each p In points
            ' Inductance is held in henries and written in millihenries, so L_H 0.0025 is written
            ' as 2.5.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", p.NI_At, p.Ibias_A, p.F_Hz, p.L_H * 1000.0, p.R_ohm))
        Next
        ' Append FD static rows after the probe rows, with f_Hz = 0.
        If fdPoints IsNot Nothing AndAlso fdPoints.Count > 0 Then
            sb.AppendLine("# FD static rows — chord dLambda/di of the DC pass, f_Hz=0, at chord-midpoint bias")
            For Each p In fdPoints
                ' The frequency column is a literal 0 for every FD row, whatever F_Hz holds.
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", p.NI_At, p.Ibias_A, 0, p.L_H * 1000.0, p.R_ohm))
            Next
        End If
        IO.File.WriteAllText(pathOut, sb.ToString())
    End Sub

    ' Poll status file + refresh the status label on a 1 s timer.
    Private Function StartFemmProgressTimer(statusLbl As TextBlock, statusFileName As String, totalSolves As Integer, resultMarkers As String(), prefix As String) As System.Windows.Threading.DispatcherTimer
        ' The status file sits in a SpeaDFEMM folder under the temp directory; each tick looks
        ' there for lines of the form prefix=n/….
        Dim statusPath = IO.Path.Combine(IO.Path.GetTempPath(), "SpeaDFEMM", statusFileName)
        Dim startTime = Date.Now
        ' A DispatcherTimer ticks on the UI thread, which lets the handler set statusLbl.Text
        ' directly; it keeps ticking until the caller stops the returned timer.
        Dim progressTimer As New System.Windows.Threading.DispatcherTimer() With {
            .Interval = TimeSpan.FromSeconds(1)
        }
        AddHandler progressTimer.Tick, Sub(sender, e)
                                           Try
                                               Dim elapsed = (Date.Now - startTime).TotalSeconds
                                               If IO.File.Exists(statusPath) Then
                                                   ' FileShare.ReadWrite lets the file be read while
                                                   ' another process still has it open for writing; any
                                                   ' I/O or parse error in a tick is swallowed and the
                                                   ' next tick retries.
                                                   Using fs As New IO.FileStream(statusPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                                       Using sr As New IO.StreamReader(fs)
                                                           Dim allLines = sr.ReadToEnd().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                                                           ' Every matching line overwrites the label, so it
                                                           ' ends up showing the last progress line in the
                                                           ' file. Example: prefix "LI" and line "LI=3/10" give
                                                           ' n 3 and the label resultMarkers(2).
                                                           For Each ln In allLines
                                                               If ln.StartsWith(prefix & "=") AndAlso ln.Contains("/") Then
                                                                   Dim eqIdx = ln.IndexOf("="c)
                                                                   Dim slashIdx = ln.IndexOf("/"c)
                                                                   Dim n As Integer
                                                                   ' Only the text between "=" and the first "/" is
                                                                   ' parsed; the total after the slash is ignored in
                                                                   ' favour of totalSolves.
                                                                   If Integer.TryParse(ln.Substring(eqIdx + 1, slashIdx - eqIdx - 1).Trim(), n) Then
                                                                       ' The step label is blank when resultMarkers is
                                                                       ' Nothing or n falls outside 1 to its length.
                                                                       Dim label = If(resultMarkers IsNot Nothing AndAlso n >= 1 AndAlso n <= resultMarkers.Length,
                                                                                      resultMarkers(n - 1), "")
                                                                       ' For the LE prefix a "RESULT" step is shown as
                                                                       ' "XSTEP"; since the completion text below needs the
                                                                       ' label "RESULT", LE runs keep the running-solve
                                                                       ' wording.
                                                                       If prefix = "LE" AndAlso label = "RESULT" Then label = "XSTEP"
                                                                       ' Completion needs both n at or beyond totalSolves
                                                                       ' and a RESULT label; otherwise the running text
                                                                       ' shows the elapsed whole seconds.
                                                                       statusLbl.Text = If(n >= totalSolves AndAlso label = "RESULT",
                                                                           $"All solves complete. Elapsed {elapsed:F0} s",
                                                                           $"Running solve {n} of {totalSolves} ({label}). Elapsed {elapsed:F0} s")
                                                                   End If
                                                               End If
                                                           Next
                                                       End Using
                                                   End Using
                                               End If
                                           Catch
                                           End Try
                                       End Sub
        progressTimer.Start()
        Return progressTimer
    End Function

    Private Function ParseTokenAfter(line As String, marker As String) As Double
        ' Callers get 0 when the marker is absent or the value fails to parse. Example: "DC NI=120
        ' IBIAS=0.5" with " NI=" takes the tail "120 IBIAS=0.5", cuts it at the first space and
        ' returns 120.
        Dim i As Integer = line.IndexOf(marker, StringComparison.Ordinal)
        If i < 0 Then Return 0.0
        Dim tail As String = line.Substring(i + marker.Length)
        Dim sp As Integer = tail.IndexOf(" "c)
        If sp >= 0 Then tail = tail.Substring(0, sp)
        Dim v As Double
        Double.TryParse(tail.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Evenly spaced values from a to b inclusive; n of 1 or less returns just a. Example: a -4, b
    ''' 4, n 5 give step 2 and -4, -2, 0, 2, 4.
    ''' </summary>
    Private Function BuildLinearList(a As Double, b As Double, n As Integer) As List(Of Double)
        Dim r As New List(Of Double)
        If n <= 1 Then
            r.Add(a)
            Return r
        End If
        Dim step_ As Double = (b - a) / (n - 1)
        For i As Integer = 0 To n - 1
            r.Add(a + i * step_)
        Next
        Return r
    End Function

    ' Radial dimension of the L_e sweep VC = (VCOD - VCID) / 2 when the
    ' calculator's displayed coil OD is larger than the nominal VCID; fall
    ' back to 0.3 mm when no solved coil is available yet.
    Private Function GetLeSweepVCThick(designData As DesignTabData) As Double
        Dim vcidM = GetNumericValue(designData, "VCID")
        Dim od As Double = 0.0
        If designData.OutputLabels.ContainsKey("VoiceCoilOD") _
           AndAlso designData.OutputLabels("VoiceCoilOD") IsNot Nothing Then
            Double.TryParse(designData.OutputLabels("VoiceCoilOD").Text, od)
        End If
        ' Requiring vcidM > 0 keeps an empty VCID box from turning half the whole OD into
        ' thickness. Example: VCID 25 and a displayed OD 26.2 give 0.6.
        If od > vcidM AndAlso vcidM > 0 Then Return (od - vcidM) / 2.0
        Return 0.3
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    '  Live "Cases: N" and time estimate update for the Lxi sweep.
    '  N = Π(axis.LevelCount()) × #topo — so the count updates as the user
    '  edits Points on any axis or toggles a topology. Per-case time
    '  estimate = X points × 2 solves × the tab's SecPerSolveBx hint.
    ' ─────────────────────────────────────────────────────────────────────
    Private Sub UpdateLeSweepTimeBudget(designData As DesignTabData)
        ' Nothing is updated until the sweep's case-count label has been built.
        If designData.LeSweepCaseCountLbl Is Nothing Then Return

        ' 1. Count = Π(axis.LevelCount()) × #topology.
        Dim totalCases As Integer = 1
        ' Each axis contributes its level count as a factor, so an axis reporting 0 levels makes
        ' the count 0. Example: axes of 3, 4 and 2 levels with both topologies give 3 × 4 × 2 × 2
        ' = 48 cases.
        For Each kv In designData.LeSweepAxisInputs
            totalCases *= kv.Value.LevelCount()
        Next
        Dim topoCount As Integer = 0
        If designData.LeSweepTopologyStd IsNot Nothing AndAlso designData.LeSweepTopologyStd.IsChecked Then topoCount += 1
        If designData.LeSweepTopologyTPole IsNot Nothing AndAlso designData.LeSweepTopologyTPole.IsChecked Then topoCount += 1
        ' With neither topology checked the count still assumes one topology rather than zero.
        If topoCount = 0 Then topoCount = 1
        totalCases *= topoCount

        ' 2. Per-case cost = 2 solves per X point × the user's
        '    SecPerSolveBx hint.
        Dim xPts As Integer = 17
        ' A failed TryParse sets xPts to 0, so the default 17 is put back; values below 1 become
        ' 1. secPerSolve follows the same pattern with default 4 and a floor of 0, both parsed
        ' with the current culture.
        If Not Integer.TryParse(designData.LeSweepXPointsBox?.Text, xPts) Then xPts = 17
        If xPts < 1 Then xPts = 1
        Dim secPerSolve As Double = 4.0
        If Not Double.TryParse(designData.LeSweepSecPerSolveBx?.Text, secPerSolve) Then secPerSolve = 4.0
        If secPerSolve < 0 Then secPerSolve = 0
        ' Example: 17 points × 2 solves × 4 s = 136 s per case; 48 cases give 6528 s, shown as
        ' "1.8 hr (136 sec/case)".
        Dim solves As Integer = xPts * 2
        Dim estPerCase As Double = solves * secPerSolve
        Dim estTotal As Double = totalCases * estPerCase

        designData.LeSweepCaseCountLbl.Text =
            $"Cases: {totalCases}"
        designData.LeSweepTimeEstLbl.Text =
            $"Estimated: {FormatLeSweepDuration(estTotal)}  ({estPerCase:F0} sec/case)"
    End Sub

    ' Short human formatter for the time estimate label, from seconds up
    ' to days.
    Private Function FormatLeSweepDuration(sec As Double) As String
        ' Units switch at 60, 3600 and 86400 s, with one decimal above seconds. Example: 90 s
        ' gives "1.5 min", and 59.6 s shows as "60 sec" because F0 rounds.
        If sec < 60 Then
            Return $"{sec:F0} sec"
        ElseIf sec < 3600 Then
            Return $"{sec / 60:F1} min"
        ElseIf sec < 86400 Then
            Return $"{sec / 3600:F1} hr"
        Else
            Return $"{sec / 86400:F1} days"
        End If
    End Function

    ' Safe X range for a shorted FEMM LxFI sweep.
    ' Max safe X ≈ -(stageY - coilHalf - 1) where stageY = MGTH + FPTH/2
    ' and coilHalf = coilHeight/2; the sim width is at least 8 mm.
    Private Function ComputeSafeLeXRangeForGeom(g As LeGeometry) As Tuple(Of Double, Double)
        ' Example: MGTH 10, FPTH 8, CoilHeight 12 give stageY 14 and coilHalf 6, so maxX = -(14 -
        ' 6 - 1) = -7 and simWidth = max(7, 8) = 8. maxX is negative while stageY exceeds coilHalf
        ' + 1; the width is never below 8.
        Dim stageY = g.MGTH + g.FPTH / 2.0
        Dim coilHalf = g.CoilHeight / 2.0
        Dim maxX = -(stageY - coilHalf - 1.0)
        Dim simWidth = Math.Max(Math.Abs(maxX), 8.0)
        Return Tuple.Create(maxX, simWidth)
    End Function

    Private Sub ComputeLeSweepCaseMetrics(sc As LeSweepCase)
        ' Prefer FEMM results, fall back to analytical Le(X)
        Dim lr As LeResult = Nothing
        ' A valid FEMM result is taken without a length check, while the analytical one needs at
        ' least three Le samples; the guard below zeroes all five metrics when neither qualifies.
        If sc.FemmDataValid Then
            lr = sc.FemmLe
        ElseIf sc.AnalyticalLe IsNot Nothing AndAlso
               sc.AnalyticalLe.Le_H IsNot Nothing AndAlso
               sc.AnalyticalLe.Le_H.Length >= 3 Then
            lr = sc.AnalyticalLe
        End If

        ' Guard invalid results
        If lr Is Nothing OrElse lr.Le_H Is Nothing OrElse lr.Le_H.Length < 3 Then
            sc.Le0_mH = 0
            sc.LeNegX_mH = 0
            sc.LePosX_mH = 0
            sc.AsymmetryPct = 0
            sc.Xsym_mm = 0
            Return
        End If

        ' Find index closest to X = 0
        Dim idx0 As Integer = 0
        Dim minD As Double = Double.MaxValue
        ' Ties keep the first index, so with samples at X -1 and 1 and none at 0, idx0 points at
        ' -1. X_mm and Le_H are read with the same index, so they must describe the same samples.
        For i As Integer = 0 To lr.X_mm.Length - 1
            Dim d = Math.Abs(lr.X_mm(i))
            If d < minD Then
                minD = d
                idx0 = i
            End If
        Next

        sc.Le0_mH = lr.Le_H(idx0) * 1000.0
        ' The end samples stand for the sweep extremes, which relies on X_mm running from most
        ' negative to most positive.
        sc.LeNegX_mH = lr.Le_H(0) * 1000.0                    ' leftmost X (most negative)
        sc.LePosX_mH = lr.Le_H(lr.Le_H.Length - 1) * 1000.0   ' rightmost X (most positive)

        ' Compute asymmetry: (LeNegX - LePosX) / Average * 100
        Dim avgTip = (sc.LeNegX_mH + sc.LePosX_mH) / 2.0
        ' Example: LeNegX 1.2 mH and LePosX 0.8 mH average 1.0, giving +40%; a positive value
        ' means more inductance at negative X.
        If avgTip <> 0 Then
            sc.AsymmetryPct = (sc.LeNegX_mH - sc.LePosX_mH) / avgTip * 100.0
        Else
            sc.AsymmetryPct = 0
        End If

        ' Find symmetry point by locating the first sign change in (Le_H - meanLe).
        Dim meanLe As Double = lr.Le_H.Average()
        Dim xsym As Double = 0.0
        ' The test y1 * y2 <= 0 also fires when a sample equals the mean exactly. Example: Le 1.2,
        ' 1.0, 0.8 mH at X -4, 0, 4 has mean 1.0; the first pair gives 0.2 × 0 = 0, so Xsym is -2
        ' rather than 0. With no sign change Xsym stays 0.
        For i As Integer = 0 To lr.Le_H.Length - 2
            Dim y1 = lr.Le_H(i) - meanLe
            Dim y2 = lr.Le_H(i + 1) - meanLe
            If y1 * y2 <= 0 Then
                xsym = (lr.X_mm(i) + lr.X_mm(i + 1)) / 2.0
                Exit For
            End If
        Next
        sc.Xsym_mm = xsym
    End Sub

End Class
