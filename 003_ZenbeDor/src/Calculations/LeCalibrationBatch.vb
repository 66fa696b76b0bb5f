Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports FenneLio.Data
Imports ZenbeDor.Physics
Namespace Calculations

''' <summary>
''' Batch LeDiag_*.csv parser + analytical recompute.
''' Joint Le + BH analysis tool.
'''
''' Reads each LeDiag_*.csv file in a directory.
''' Extracts:
'''   • Geometry from key=value header lines
'''   • FEMM Le(x) curve from `--- Le(x) comparison ---` section
'''   • Case identifiers from header or filename
'''
''' Then runs the analytical stack (ComputeLe + MotorCalculatorBH)
''' to produce both these columns side-by-side:
'''   • Le predictions: v4_Anal_Le0_mH vs FEMM_Le0_mH → Residual_pct
'''   • BH operating point: PoleSaturation, PoleSat_Curve, PoleMu, Bg_G, etc.
''' </summary>
Public Module LeCalibrationBatch

    ' ============================================================
    ' CANON NON-SWEPT DEFAULTS
    ' ============================================================
    ' Values used for geometry and material parameters that are not
    ' read from the LeDiag file header.
    Private Const Canon_FPOD As Double = 120.0
    Private Const Canon_MGOD As Double = 120.0
    Private Const Canon_MGID As Double = 60.0
    Private Const Canon_BPOD As Double = 110.0
    Private Const Canon_PVDIA As Double = 5.0
    Private Const Canon_PVNUM As Integer = 0
    Private Const Canon_BPBD As Double = 0.0
    Private Const Canon_Steel As String = "1006 Steel"
    Private Const Canon_Magnet As String = "C1"
    Private Const Canon_Temp As Double = 20.0

    ''' <summary>
    ''' Invariant culture keeps '.' as the decimal separator whatever the machine locale is, so
    ''' parsed header numbers and the comma-separated output stay unambiguous.
    ''' </summary>
    Private ReadOnly InvCulture As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Parsed essentials from a single LeDiag CSV file.
    ''' </summary>
    Public Class ParsedLeDiagGeom
        Public SourceFile As String = ""
        Public CaseID As String = ""
        ''' <summary>
        ''' Set from the first of _TPole_ or _Standard_ found in the file name, and "Unknown" when
        ''' neither is present.
        ''' </summary>
        Public FilenameTopology As String = ""   ' "TPole" or "Standard" from filename
        ''' <summary>
        ''' Equals FilenameTopology except for BugAffected files, where it is forced to "Standard";
        ''' both input builders read this field, not FilenameTopology.
        ''' </summary>
        Public EffectiveTopology As String = ""  ' topology that ACTUALLY ran FEMM
        Public BugAffected As Boolean = False    ' True for TPole-tagged files without T## suffix
        Public FPTH As Double = 0.0
        Public MGTH As Double = 0.0
        Public PPEX As Double = 0.0
        Public BPTH As Double = 0.0
        Public VHID As Double = 0.0
        Public WindH As Double = 0.0
        Public VCThick As Double = 0.0
        Public VCID As Double = 0.0
        Public NTurns As Integer = 0
        Public PPOD As Double = 0.0
        Public FPID As Double = 0.0
        ''' <summary>
        ''' Filled first from a _T&lt;number&gt; file-name suffix, then overwritten by any TPSD=
        ''' header key; the builders pass it on only when EffectiveTopology is TPole.
        ''' </summary>
        Public TPSD As Double = 0.0              ' 0 if not present
        Public FemmDataValid As Boolean = True   ' False if no FEMM Le(x) data rows were parsed or the header says so
        ''' <summary>
        ''' Stays NaN when no Le(x) rows were parsed; NaN also suppresses the residual, because NaN
        ''' &gt; 0 is false.
        ''' </summary>
        Public FemmLe0_mH As Double = Double.NaN
        ''' <summary>
        ''' Messages accumulate joined by "; " and are written quoted into the last column of a
        ''' normal row.
        ''' </summary>
        Public Notes As String = ""
        ''' <summary>
        ''' Set to False on a read failure or missing essential geometry; such a case is written by
        ''' EmitErrorRow with ParseError only.
        ''' </summary>
        Public ParseOK As Boolean = True
        Public ParseError As String = ""
    End Class

    ''' <summary>
    ''' Per-case joint result: parsed geometry + computed Le + computed BH.
    ''' </summary>
    Public Class CaseResult
        ''' <summary>
        ''' Nothing until ParseLeDiagFile returns; EmitRow reads every geometry column through it.
        ''' </summary>
        Public Geom As ParsedLeDiagGeom
        ' Le side
        Public v4_Anal_Le0_mH As Double = Double.NaN
        ''' <summary>
        ''' NaN defaults are kept for anything not computed; F renders them as empty cells.
        ''' </summary>
        Public Residual_pct As Double = Double.NaN
        ' BH side (from MotorCalculatorBH.MotorResultBH)
        Public Bg_G As Double = Double.NaN
        Public PoleFlux_T As Double = Double.NaN
        Public Pole_sat_pct As Double = Double.NaN      ' B/Bsat * 100 (feeds fringe DB)
        Public PoleSat_Curve_pct As Double = Double.NaN  ' curve-derived
        Public PoleMu As Double = Double.NaN
        Public FP_sat_pct As Double = Double.NaN
        Public BP_sat_pct As Double = Double.NaN
        ''' <summary>
        ''' Copied from the BH result without being checked, so a non-converged case still yields a
        ''' full row and is counted as a success.
        ''' </summary>
        Public BH_Converged As Boolean = False
        Public BH_Error As String = ""
        ' Diagnostics
        Public ExceptionMsg As String = ""
    End Class

    ''' <summary>
    ''' Process all LeDiag_*.csv files in inputDir, write joint CSV to outputCsv.
    ''' Returns count of successful rows.
    ''' </summary>
    Public Function ProcessLeDiagDirectory(inputDir As String, outputCsv As String,
                                            dbContext As FenneLio.Data.Data.DatabaseContext) As Integer
        ' A missing input folder aborts the whole batch, whereas problems with single files only
        ' produce error rows.
        If Not Directory.Exists(inputDir) Then
            Throw New DirectoryNotFoundException($"Input directory not found: {inputDir}")
        End If

        ' GetDirectoryName gives an empty string for a bare file name, so the output then goes to
        ' the current directory and no folder is created.
        Dim outDir As String = Path.GetDirectoryName(outputCsv)
        If Not String.IsNullOrEmpty(outDir) AndAlso Not Directory.Exists(outDir) Then
            Directory.CreateDirectory(outDir)
        End If

        Dim foundFiles As String() = Directory.GetFiles(inputDir, "LeDiag_*.csv")
        ' Sorting by path makes the row order independent of the order in which the file system
        ' lists the files.
        Dim files As String() = foundFiles.OrderBy(Function(name) name).ToArray()  ' deterministic order

        Dim successCount As Integer = 0
        ' Append is False, so an existing output file is overwritten.
        Using sw As New StreamWriter(outputCsv, False)
            ' Comment-line header block + one column header
            sw.WriteLine("# LeCalibrationBatch joint analysis")
            sw.WriteLine($"# Generated: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            sw.WriteLine($"# Input directory: {inputDir}")
            sw.WriteLine($"# Files scanned: {files.Length}")
            ' The canon values are echoed so the output records which fixed parameters filled the
            ' inputs that the headers don't supply.
            sw.WriteLine($"# Canon non-swept defaults: FPOD={Canon_FPOD}, " &
                          $"MGOD={Canon_MGOD}, MGID={Canon_MGID}, BPOD={Canon_BPOD}, " &
                          $"PVDIA={Canon_PVDIA}, PVNUM={Canon_PVNUM}, BPBD={Canon_BPBD}, " &
                          $"Steel={Canon_Steel}, Magnet={Canon_Magnet}, Temp={Canon_Temp}C")
            sw.WriteLine("# BugAffected=True: June 1-2 TPole-tagged files where FEMM dispatch " &
                          "sent Standard geometry; EffectiveTopology reported as Standard for BH calc.")
            sw.WriteLine("#")
            sw.WriteLine("# Residual_pct = (v4_Anal - FEMM) / FEMM * 100  (positive = analytical higher than FEMM)")
            sw.WriteLine("# Pole_sat_pct: B/Bsat * 100 convention from steelMaterial.GetSaturationPercent (feeds fringe DB)")
            sw.WriteLine("# PoleSat_Curve_pct: curve-derived saturation (0=linear, 33=linear-limit, 67=knee, 100=hard-sat, >100=beyond)")
            sw.WriteLine("# PoleMu: relative permeability at operating point")
            sw.WriteLine("")
            ' These 30 column names must stay in the same order as the fields that EmitRow joins.
            sw.WriteLine("Filename,CaseID,FilenameTopology,EffectiveTopology,BugAffected," &
                          "FPTH,MGTH,PPEX,BPTH,TPSD,VHID,PPOD,FPID,WindH,VCThick,VCID,NTurns," &
                          "FEMM_Le0_mH,v4_Anal_Le0_mH,Residual_pct," &
                          "Bg_G,PoleFlux_T,Pole_sat_pct,PoleSat_Curve_pct,PoleMu," &
                          "FP_sat_pct,BP_sat_pct,BH_Converged,BH_Error,Notes")

            ' Each file gets its own Try, so an exception in one case writes an error row and the
            ' loop moves on.
            For Each f As String In files
                Dim fname As String = Path.GetFileName(f)
                Dim result As New CaseResult()
                Try
                    result.Geom = ParseLeDiagFile(f)
                    ' Failed parses skip both calculations; the Continue For also keeps them out
                    ' of successCount.
                    If Not result.Geom.ParseOK Then
                        sw.WriteLine(EmitErrorRow(fname, result.Geom.ParseError))
                        Continue For
                    End If

                    ' BH calculation
                    Dim bhInput As MotorCalculatorBH.MotorInputBH = BuildBhInput(result.Geom)
                    ' BH runs first and is not wrapped in an inner Try, so a BH exception turns
                    ' the whole case into an error row, while Le failures below only leave NaN.
                    Dim bhRes As MotorCalculatorBH.MotorResultBH = MotorCalculatorBH.Calculate(bhInput, dbContext)
                    result.BH_Converged = bhRes.Converged
                    ' A null error message becomes an empty string so CsvQ writes "" rather than
                    ' failing.
                    result.BH_Error = If(bhRes.ErrorMessage, "")
                    ' GapFluxDensity is already in gauss, the unit of the Bg_G column.
                    result.Bg_G = bhRes.GapFluxDensity
                    result.PoleFlux_T = bhRes.PoleFlux
                    result.Pole_sat_pct = bhRes.PoleSaturation
                    result.PoleSat_Curve_pct = bhRes.PoleSat_Curve
                    result.PoleMu = bhRes.PoleMu
                    result.FP_sat_pct = bhRes.FrontplateSaturation
                    result.BP_sat_pct = bhRes.BackplateSaturation

                    ' Le calculation (v4_Anal: canonical Le formula)
                    Try
                        Dim leGeom As LeGeometry = BuildLeGeometry(result.Geom)
                        ' Only the first element of Le_H is read; it is scaled from henries to mH.
                        Dim leRes As LeResult = MotorCalculations_Le.ComputeLe(leGeom, 0.0, 0.0, 1, 0.2)
                        If leRes IsNot Nothing AndAlso leRes.Le_H IsNot Nothing AndAlso leRes.Le_H.Length > 0 Then
                            result.v4_Anal_Le0_mH = leRes.Le_H(0) * 1000.0  ' H→mH
                        End If
                    Catch ex As Exception
                        ' Le compute failure — leave NaN
                    End Try

                    ' Residual
                    If result.Geom.FemmLe0_mH > 0.0 AndAlso Not Double.IsNaN(result.v4_Anal_Le0_mH) Then
                        ' The analytic value minus the FEMM value, divided by the FEMM value: for
                        ' example, analytic 0.52 against FEMM 0.50 gives (0.52 − 0.50) / 0.50 ×
                        ' 100 = +4.00.
                        result.Residual_pct = (result.v4_Anal_Le0_mH - result.Geom.FemmLe0_mH) / result.Geom.FemmLe0_mH * 100.0
                    End If

                    sw.WriteLine(EmitRow(fname, result))
                    ' Counts every row written by EmitRow, including rows where Le or BH values
                    ' are empty.
                    successCount += 1
                Catch ex As Exception
                    sw.WriteLine(EmitErrorRow(fname, "EXCEPTION: " & ex.Message))
                End Try
            Next
        End Using

        Return successCount
    End Function

    ''' <summary>
    ''' CaseID and the topology fields are written unquoted; CaseID comes only from \w+ or digit
    ''' regex captures and topology is a fixed word, so neither contains commas.
    ''' </summary>
    Private Function EmitRow(fname As String, cr As CaseResult) As String
        Dim g As ParsedLeDiagGeom = cr.Geom
        Return String.Join(",",
            CsvQ(fname),
            g.CaseID,
            g.FilenameTopology,
            g.EffectiveTopology,
            g.BugAffected.ToString(),
            F(g.FPTH, "F3"), F(g.MGTH, "F3"), F(g.PPEX, "F3"), F(g.BPTH, "F3"),
            F(g.TPSD, "F3"), F(g.VHID, "F3"), F(g.PPOD, "F3"), F(g.FPID, "F3"),
            F(g.WindH, "F3"), F(g.VCThick, "F4"), F(g.VCID, "F3"), g.NTurns.ToString(InvCulture),
            F(g.FemmLe0_mH, "F4"), F(cr.v4_Anal_Le0_mH, "F4"), F(cr.Residual_pct, "F2"),
            F(cr.Bg_G, "F1"), F(cr.PoleFlux_T, "F4"),
            F(cr.Pole_sat_pct, "F2"), F(cr.PoleSat_Curve_pct, "F2"), F(cr.PoleMu, "F1"),
            F(cr.FP_sat_pct, "F2"), F(cr.BP_sat_pct, "F2"),
            cr.BH_Converged.ToString(), CsvQ(cr.BH_Error), CsvQ(g.Notes))
    End Function

    Private Function EmitErrorRow(fname As String, errMsg As String) As String
        ' Writes the quoted file name, 28 empty fields and the quoted message, so the file name
        ' and the error text stay in separate cells.
        Return CsvQ(fname) & String.Concat(Enumerable.Repeat(",", 29)) & CsvQ(errMsg)
    End Function

    Private Function CsvQ(s As String) As String
        If s Is Nothing Then s = ""
        ' Wraps the text in quotes and doubles any embedded quotes: a"b becomes "a""b". Null
        ' becomes "".
        Return """" & s.Replace("""", """""") & """"
    End Function

    Private Function F(v As Double, fmt As String) As String
        ' NaN and infinities become empty cells instead of "NaN" text; for example, F(0.48123,
        ' "F4") gives "0.4812".
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return ""
        Return v.ToString(fmt, InvCulture)
    End Function

    ' ============================================================
    ' BUILD BH & LE INPUTS FROM PARSED GEOM
    ' ============================================================
    Private Function BuildBhInput(g As ParsedLeDiagGeom) As MotorCalculatorBH.MotorInputBH
        ' Use EffectiveTopology to match FEMM dispatch actuality (June 1-2 bug).
        Dim geom As MotorCalculatorBH.MotorGeometry
        ' Only an exact TPole (case-insensitive) selects TPole; "Standard", "Unknown" and
        ' BugAffected cases all run as Standard.
        If String.Equals(g.EffectiveTopology, "TPole", StringComparison.OrdinalIgnoreCase) Then
            geom = MotorCalculatorBH.MotorGeometry.TPole
        Else
            geom = MotorCalculatorBH.MotorGeometry.Standard
        End If

        Return New MotorCalculatorBH.MotorInputBH With {
            .Geometry = geom,
            .TPoleShaftID = If(geom = MotorCalculatorBH.MotorGeometry.TPole, g.TPSD, 0.0),
            .FrontplateOD = Canon_FPOD,
            .FrontplateID = g.FPID,
            .FrontplateThickness = g.FPTH,
            .MagnetOD = Canon_MGOD,
            .MagnetID = Canon_MGID,
            .MagnetThickness = g.MGTH,
            .BackplateOD = Canon_BPOD,
            .BackplateThickness = g.BPTH,
            .BumpDepth = Canon_BPBD,
            .PoleDiameter = g.PPOD,
            .PoleExtension = g.PPEX,
            .VentHoleID = g.VHID,
            .NVentHoles = Canon_PVNUM,
            .VentHoleDiam = Canon_PVDIA,
            .WindingHeight = g.WindH,
            .VCID = g.VCID,
            .Turns = g.NTurns,
            .SteelMaterialName = Canon_Steel,
            .MagnetMaterialName = Canon_Magnet,
            .OperatingTemp = Canon_Temp
        }
    End Function

    ''' <summary>
    ''' Topology is passed as the raw string, so "Unknown" reaches LeGeometry unchanged, while TPSD
    ''' uses the same TPole-only rule as BuildBhInput.
    ''' </summary>
    Private Function BuildLeGeometry(g As ParsedLeDiagGeom) As LeGeometry
        ' LeGeometry is the canonical analytical Le inputs container.
        Return New LeGeometry With {
            .PPOD = g.PPOD,
            .FPID = g.FPID,
            .FPTH = g.FPTH,
            .PPEX = g.PPEX,
            .MGTH = g.MGTH,
            .BPTH = g.BPTH,
            .VCID = g.VCID,
            .VCThick = g.VCThick,
            .CoilHeight = g.WindH,
            .NTurns = g.NTurns,
            .Topology = g.EffectiveTopology,
            .TPSD = If(String.Equals(g.EffectiveTopology, "TPole", StringComparison.OrdinalIgnoreCase),
                       g.TPSD, 0.0)
        }
    End Function

    ' ============================================================
    ' LeDiag_*.csv PARSER — extracts geometry header + Le(x) curve
    ' ============================================================

    ''' <summary>
    ''' Parses one LeDiag_*.csv file. Extracts:
    '''   1. Geometry key=value pairs from `#` header lines
    '''   2. The `--- Le(x) comparison ---` section → FEMM Le(x) points
    '''   3. The case ID from a `validation case:` header, else from filename (e.g. `_C5_` → "C5")
    '''
    ''' Returns ParsedLeDiagGeom with FemmLe0_mH = value at x=0mm. If x=0 not in
    ''' data, interpolates linearly between surrounding samples.
    ''' </summary>
    Private Function ParseLeDiagFile(filepath As String) As ParsedLeDiagGeom

        Dim g As New ParsedLeDiagGeom()
        g.SourceFile = filepath

        ' Filename topology tag (_TPole_ / _Standard_)
        Dim fname As String = Path.GetFileName(filepath)
        ' _TPole_ is tested first, so a name containing both tags is treated as TPole.
        If fname.IndexOf("_TPole_", StringComparison.OrdinalIgnoreCase) >= 0 Then
            g.FilenameTopology = "TPole"
        ElseIf fname.IndexOf("_Standard_", StringComparison.OrdinalIgnoreCase) >= 0 Then
            g.FilenameTopology = "Standard"
        Else
            g.FilenameTopology = "Unknown"
        End If

        ' T## suffix in filename indicates a TPole case.
        ' Parse T## → TPSD value; if tagged TPole but no T## present (June 1-2
        ' bug), flag BugAffected=True and set EffectiveTopology to Standard.
        Dim tMatch As Match = Regex.Match(fname, "_T([\d\.]+)(?=[_.])", RegexOptions.IgnoreCase)
        ' The suffix regex needs _T, then digits or dots, followed by _ or .; for example,
        ' "_T12.csv" gives 12 after backtracking off the dot, and "_TPole_" does not match because
        ' P is not a digit.
        Dim hasTSuffix As Boolean = tMatch.Success
        If hasTSuffix Then
            ' Parse TPSD value from T## filename suffix
            Dim tVal As Double = 0.0
            If Double.TryParse(tMatch.Groups(1).Value,
                                Globalization.NumberStyles.Float, InvCulture, tVal) Then
                g.TPSD = tVal
            End If
        End If

        ' Tagged TPole without a T suffix is the only BugAffected case; its Notes are set here
        ' first, so later notes are appended after it.
        If String.Equals(g.FilenameTopology, "TPole", StringComparison.OrdinalIgnoreCase) AndAlso Not hasTSuffix Then
            ' No T## filename tag = Standard dispatch regardless of mention of "TPole" elsewhere.
            ' Pre-June-3 bug: FEMM dispatch sent Standard for all "TPole"-tagged files.
            g.BugAffected = True
            g.EffectiveTopology = "Standard"
            g.Notes = "TPole-tagged but FEMM ran Standard (dispatch bug pre-Jun-3)"
        Else
            g.EffectiveTopology = g.FilenameTopology
        End If

        Dim lines As String()
        Try
            ' Topology fields are already set before reading, so a read failure still reports them
            ' alongside ParseError.
            lines = File.ReadAllLines(filepath)
        Catch ex As Exception
            g.ParseOK = False
            g.ParseError = "Read failed: " & ex.Message
            Return g
        End Try

        ' Walk for header lines and Le(x) section
        Dim inLexSection As Boolean = False
        Dim lexXs As New List(Of Double)
        Dim lexLs As New List(Of Double)

        For Each raw As String In lines
            Dim line As String = If(raw, "").TrimEnd()

            ' Header lines are parsed wherever they appear, including inside the Le(x) section,
            ' without ending it.
            If line.StartsWith("#") Then
                ParseHeaderLine(line, g)

            ElseIf line.StartsWith("--- Le(x) comparison ---") Then
                inLexSection = True

            ElseIf line.StartsWith("x_mm,") Then
                ' A bare "x_mm," column header also opens the section, so files without the
                ' comparison banner still yield data.
                inLexSection = True

            ElseIf inLexSection AndAlso line.Length > 0 Then
                Dim parts As String() = line.Split(","c)
                If parts.Length >= 2 Then
                    Dim x As Double, lVal As Double
                    ' A row counts as data only when its first two fields parse as numbers, it has
                    ' at most five fields and no field mentions Fringe, Leak or Local; the first
                    ' field is x in mm and the second is stored as mH without scaling.
                    If Double.TryParse(parts(0), Globalization.NumberStyles.Float, InvCulture, x) AndAlso
                       Double.TryParse(parts(1), Globalization.NumberStyles.Float, InvCulture, lVal) AndAlso
                       parts.Length <= 5 AndAlso
                       Not parts.Any(Function(p) p.IndexOf("Fringe", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                       Not parts.Any(Function(p) p.IndexOf("Leak", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                       Not parts.Any(Function(p) p.IndexOf("Local", StringComparison.OrdinalIgnoreCase) >= 0) Then
                        lexXs.Add(x)
                        lexLs.Add(lVal)
                    Else
                        ' Non-data line — exit section
                        inLexSection = False
                    End If
                Else
                    ' A single-field line also closes the section, so later numeric lines are
                    ' ignored until another section start.
                    inLexSection = False
                End If
            End If
        Next

        ' Case ID fallback from filename if header didn't have it
        If String.IsNullOrEmpty(g.CaseID) Then
            ' Runs only when no "validation case:" header was seen; for example,
            ' "LeDiag_C5_TPole.csv" gives "C5".
            Dim m As Match = Regex.Match(fname, "_C(\d+)_")
            If m.Success Then g.CaseID = "C" & m.Groups(1).Value
        End If

        ' Interpolate Le at x=0mm from FEMM Le(x) data
        If lexXs.Count > 0 Then
            ' The header's FemmDataValid flag does not stop this value being used for the
            ' residual.
            g.FemmLe0_mH = InterpolateAtZero(lexXs, lexLs)
        Else
            g.FemmDataValid = False
            Dim invalidNote As String = "No FEMM Le(x) data rows parsed"
            g.Notes = If(String.IsNullOrEmpty(g.Notes), invalidNote, g.Notes & "; " & invalidNote)
        End If

        ' Smoke test detection: FEMM VCThick=0.3 smoke tests don't reflect canon 1.04
        If Math.Abs(g.VCThick - 0.3) < 0.01 Then
            ' The 0.01 tolerance catches written values such as 0.3 or 0.30 read back as doubles.
            Dim smokeNote As String = "Smoke test (VCT=0.30, not canon 1.04)"
            g.Notes = If(String.IsNullOrEmpty(g.Notes), smokeNote, g.Notes & "; " & smokeNote)
        End If

        ' Validate essentials
        If g.FPTH <= 0 OrElse g.MGTH <= 0 OrElse g.BPTH <= 0 OrElse g.PPOD <= 0 Then
            ' Keys missing from the header leave these fields at 0, which fails the check; TPSD,
            ' VHID and the coil fields are not required here.
            g.ParseOK = False
            g.ParseError = $"Missing essential geometry (FPTH={g.FPTH}, MGTH={g.MGTH}, BPTH={g.BPTH}, PPOD={g.PPOD})"
        End If

        Return g
    End Function

    ''' <summary>
    ''' Parse a header line with `KEY=value` geometry pairs, or a
    ''' `validation case:` header line. Handles both WindH/VCThick and
    ''' older WH/VCT naming.
    ''' </summary>
    Private Sub ParseHeaderLine(line As String, g As ParsedLeDiagGeom)
        ' Case ID from validation header
        Dim cidMatch As Match = Regex.Match(line, "validation case:\s*(\w+)\s*,\s*(\w+)", RegexOptions.IgnoreCase)
        If cidMatch.Success Then
            ' "validation case: C5, TPole" gives "C5"; the early Return means no geometry keys on
            ' that same line are read.
            g.CaseID = cidMatch.Groups(1).Value
            Return
        End If

        ' Kept outside ExtractKeyValue so that only unsigned values are accepted.
        Dim tpsdMatch As Match = Regex.Match(line, "\bTPSD=([\d\.]+)", RegexOptions.IgnoreCase)
        If tpsdMatch.Success Then
            Dim tv As Double = 0.0
            If Double.TryParse(tpsdMatch.Groups(1).Value, Globalization.NumberStyles.Float, InvCulture, tv) Then
                g.TPSD = tv
            End If
        End If

        ' Parse remaining geometry keys from any header line
        ExtractKeyValue(line, "FPTH", Sub(v) g.FPTH = v)
        ExtractKeyValue(line, "MGTH", Sub(v) g.MGTH = v)
        ExtractKeyValue(line, "PPEX", Sub(v) g.PPEX = v)
        ExtractKeyValue(line, "BPTH", Sub(v) g.BPTH = v)
        ExtractKeyValue(line, "VHID", Sub(v) g.VHID = v)
        ExtractKeyValue(line, "WindH", Sub(v) g.WindH = v)         ' newer naming
        ' The older WH key is used only while WindH is not yet positive, so WindH wins when it
        ' comes earlier on the line or in the file, but a later WindH still overwrites a WH value.
        ExtractKeyValue(line, "WH", Sub(v) If g.WindH <= 0 Then g.WindH = v)  ' older naming
        ExtractKeyValue(line, "VCID", Sub(v) g.VCID = v)
        ExtractKeyValue(line, "VCThick", Sub(v) g.VCThick = v)     ' newer naming
        ' \bVCT= cannot match inside VCThick= because "h" follows VCT there, so the two keys never
        ' collide.
        ExtractKeyValue(line, "VCT", Sub(v) If g.VCThick <= 0 Then g.VCThick = v)  ' older naming
        ExtractKeyValue(line, "PPOD", Sub(v) g.PPOD = v)
        ExtractKeyValue(line, "FPID", Sub(v) g.FPID = v)

        ' Integer.TryParse here uses the current culture, unlike the Double parses, which all use
        ' InvCulture.
        Dim ntMatch As Match = Regex.Match(line, "\bNTurns=([\-\d]+)", RegexOptions.IgnoreCase)
        Dim nt As Integer
        If ntMatch.Success AndAlso Integer.TryParse(ntMatch.Groups(1).Value, nt) Then
            g.NTurns = nt
        End If

        ' FemmDataValid flag (True/False) — treat True (or absent) as tolerant default.
        Dim fdvMatch As Match = Regex.Match(line, "FemmDataValid:\s*(True|False)", RegexOptions.IgnoreCase)
        If fdvMatch.Success Then
            ' The last matching header line wins; any other text leaves the flag as it was.
            g.FemmDataValid = String.Equals(fdvMatch.Groups(1).Value, "True", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    ''' <summary>
    ''' Extract `KEY=NUMBER` pattern from line. Ignores whitespace and trailing chars.
    ''' Calls setter with parsed value if found.
    ''' </summary>
    Private Sub ExtractKeyValue(line As String, key As String, setter As Action(Of Double))
        ' The leading \b stops a key matching inside a longer one, so "XFPTH=3" is not read as
        ' FPTH; the capture allows an optional minus sign followed by digits and dots.
        Dim pattern As String = "\b" & Regex.Escape(key) & "=([\-]?[\d\.]+)"
        Dim m As Match = Regex.Match(line, pattern, RegexOptions.IgnoreCase)
        If m.Success Then
            Dim v As Double
            If Double.TryParse(m.Groups(1).Value,
                                Globalization.NumberStyles.Float, InvCulture, v) Then
                setter(v)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear interpolation of Le at x=0 from FEMM data samples.
    ''' Prefers exact x=0, else nearest neighbor pair bracketing 0.
    ''' </summary>
    Private Function InterpolateAtZero(xs As List(Of Double), ys As List(Of Double)) As Double
        ' Callers check Count first, so this guard only matters if it is called from elsewhere.
        If xs.Count = 0 Then Return Double.NaN

        ' Exact x=0
        For i As Integer = 0 To xs.Count - 1
            ' Values within 1e-6 of zero count as exact, and the first such sample in list order
            ' is returned.
            If Math.Abs(xs(i)) < 1.0E-06 Then Return ys(i)
        Next

        ' Find nearest points bracketing 0
        Dim iLeft As Integer = -1, iRight As Integer = -1
        ' The loop picks the largest negative x and the smallest positive x, whatever order the
        ' samples come in.
        For i As Integer = 0 To xs.Count - 1
            If xs(i) < 0 Then
                If iLeft = -1 OrElse xs(i) > xs(iLeft) Then iLeft = i
            ElseIf xs(i) > 0 Then
                If iRight = -1 OrElse xs(i) < xs(iRight) Then iRight = i
            End If
        Next

        If iLeft >= 0 AndAlso iRight >= 0 Then
            ' With the points (−1, 0.50) and (2, 0.44), t = 1/3, so the result is 0.50 +
            ' (1/3)(−0.06) = 0.48.
            Dim t As Double = (0 - xs(iLeft)) / (xs(iRight) - xs(iLeft))
            Return ys(iLeft) + t * (ys(iRight) - ys(iLeft))
        ElseIf iLeft >= 0 Then
            ' With samples on one side only, the nearest sample's value is returned as it is, with
            ' no extrapolation.
            Return ys(iLeft)
        ElseIf iRight >= 0 Then
            Return ys(iRight)
        End If

        Return Double.NaN
    End Function

End Module
End Namespace
