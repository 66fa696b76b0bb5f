' Exercises the comparison importers and the calibration code against files the tests build
' themselves in per-test temporary folders. WriteXlsx assembles a minimal one-sheet workbook
' package by hand for ExcelImporter.Load to read back. The SPD test writes a file of one token per
' line. The Le batch test writes LeDiag CSVs and runs them against a freshly initialised database.
' Every test deletes its folder in Finally, and the database test disposes its context and clears
' the SQLite pools before doing so. CalibrationSuiteTests shares one FemmFixture across its tests
' and runs in the FEMM collection.
Imports System.IO.Compression

Public Class ComparisonSweepTests

    ''' <summary>
    ''' A GUID in the name keeps folders from concurrent tests apart.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "zd-comp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a one-sheet .xlsx (inline strings, numbers as values) from rows of cells.</summary>
    Private Shared Sub WriteXlsx(path As String, rows As String()())
        ' Builds the sheetData rows with 1-based row numbers; a cell reference is a column letter
        ' followed by the row number.
        Dim sheet As New Text.StringBuilder()
        For r = 0 To rows.Length - 1
            sheet.Append($"<row r=""{r + 1}"">")
            For c = 0 To rows(r).Length - 1
                Dim v = rows(r)(c)
                ' Empty cells are left out entirely, so a row holds only the cells that have
                ' values.
                If String.IsNullOrEmpty(v) Then Continue For
                ' Column index 0 gives A and 4 gives E; only single letters are produced, so this
                ' covers up to 26 columns.
                Dim ref = ChrW(AscW("A"c) + c) & (r + 1)
                Dim num As Double
                ' An invariant-culture parse decides the cell type: "8" and "1.05" become numeric
                ' values, while "120 mm" and "W12-A" fail the parse and become inline strings.
                If Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) Then
                    sheet.Append($"<c r=""{ref}""><v>{v}</v></c>")
                Else
                    ' The text is XML-escaped so characters such as & and < do not break the sheet
                    ' markup.
                    sheet.Append($"<c r=""{ref}"" t=""inlineStr""><is><t>{Security.SecurityElement.Escape(v)}</t></is></c>")
                End If
            Next
            sheet.Append("</row>")
        Next
        ' These are the five package parts that lead from the root to the sheet: content types,
        ' the root relationship to the workbook, the workbook naming one sheet, its relationship
        ' to sheet1.xml, and the sheet itself.
        Dim parts As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Comparison"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<?xml version=""1.0""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & sheet.ToString() & "</sheetData></worksheet>"}
        }
        ' In Create mode the archive allows only one open entry at a time, so each entry's writer
        ' is disposed before the next entry is created.
        Using zip = ZipFile.Open(path, ZipArchiveMode.Create)
            For Each kv In parts
                Using w As New StreamWriter(zip.CreateEntry(kv.Key).Open())
                    w.Write(kv.Value)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExcelImporterLoadReadsComparisonSheet()
        Dim dir = TempDir()
        Try
            Dim p = Path.Combine(dir, "cmp.xlsx")
            ' Labels sit in column A or D, with their values in the next column. The assertions
            ' show the importer pairs each label with the cell to its right and strips unit text
            ' such as "mm" from the numbers.
            WriteXlsx(p, {
                New String() {"Date", "2025-03-01", "", "Part", "W12-A"},
                New String() {"", "", "", "FPOD", "120 mm"},
                New String() {"", "", "", "FPTH", "8"},
                New String() {"", "", "", "MGOD", "156mm"},
                New String() {"", "", "", "Magnet Material", "Y30"},
                New String() {"", "", "", "Bg tested", "1.05"},
                New String() {"VCID", "50.5 mm", "", "", ""},
                New String() {"Wire Type", "CCAW", "", "", ""},
                New String() {"Bl", "14.2", "", "", ""}})
            Dim d = ExcelImporter.Load(p)
            Assert.True(d.IsValid, d.LoadError)
            Assert.Equal("W12-A", d.PartName)
            Assert.Equal("2025-03-01", d.Date_)
            Assert.Equal(120.0, d.FPOD)
            Assert.Equal(8.0, d.FrontPlateThickness)
            Assert.Equal(156.0, d.MGOD)
            Assert.Equal("Y30", d.MagnetMaterialName)
            Assert.Equal(1.05, d.MeasuredBg)
            Assert.Equal(50.5, d.VCID)
            Assert.Equal("CCAW", d.WireTypeName)
            Assert.Equal(14.2, d.MeasuredBL)
            ' BPOD has no label in the sheet, so it stays 0 while the load is still valid.
            Assert.Equal(0.0, d.BPOD)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExcelImporterLoadReportsMissingKeyDimensionsAndBadFiles()
        Dim dir = TempDir()
        Try
            Dim p = Path.Combine(dir, "nomagnet.xlsx")
            ' Only FPOD is present, so the other key dimensions are missing and the result is
            ' invalid.
            WriteXlsx(p, {New String() {"", "", "", "FPOD", "120"}})
            Dim d = ExcelImporter.Load(p)
            Assert.False(d.IsValid)
            Assert.Contains("key motor dimensions", d.LoadError)

            ' These failures come back as results, not exceptions. A missing path, a non-xlsx
            ' extension and an .xlsx that is not a zip each report through LoadError with a
            ' distinct prefix.
            Assert.StartsWith("File not found", ExcelImporter.Load(Path.Combine(dir, "none.xlsx")).LoadError)
            Dim csv = Path.Combine(dir, "a.csv")
            File.WriteAllText(csv, "x")
            Assert.StartsWith("Unsupported file type", ExcelImporter.Load(csv).LoadError)
            Dim broken = Path.Combine(dir, "broken.xlsx")
            File.WriteAllText(broken, "not a zip")
            Assert.StartsWith("Excel read error", ExcelImporter.Load(broken).LoadError)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SpdImportReadsTokensConvertsInchesAndMatchesMagnet()
        Dim dir = TempDir()
        Try
            ' Fifty-eight tokens, indices 0 to 57, all start as "0" so positions not set below
            ' still hold a number.
            Dim tok(57) As String
            For i = 0 To 57 : tok(i) = "0" : Next
            tok(1) = """Demo 8in""" : tok(4) = "T-Pole" : tok(7) = "1.0" : tok(12) = "AWG Round.wir" : tok(14) = "30"
            tok(17) = "0.5"
            ' Marked "(in)", the values are multiplied by 25.4: 4 becomes FPOD 101.6 and 1.5
            ' becomes FPID 38.1. Token 17's 0.5 likewise becomes WindingHeight 12.7.
            tok(20) = "(in)" : tok(21) = "4" : tok(22) = "0.3" : tok(23) = "1.5"
            ' Groups marked "(mm)" pass through unchanged: 120 becomes MGOD and, in the next
            ' group, 4 becomes PPEX.
            tok(26) = "(mm)" : tok(27) = "120" : tok(28) = "15" : tok(29) = "60"
            tok(32) = "(mm)" : tok(33) = "118" : tok(34) = "6" : tok(35) = "4" : tok(36) = "8"
            tok(53) = "y30" : tok(54) = "1010" : tok(56) = "1.1" : tok(57) = "10.5"
            Dim p = Path.Combine(dir, "demo.spd")
            File.WriteAllLines(p, tok)

            ' With the magnet list given, the lowercase token y30 matches the listed Y30, which is
            ' what MagnetMaterial returns.
            Dim d = Comparison.SpdImporter.Load(p, Nothing, {"C8", "Y30"})
            Assert.True(d.IsValid, d.LoadError)
            Assert.Equal("Demo 8in", d.DesignName)
            ' The geometry name loses its hyphen; the wire file name loses its extension and has
            ' its space replaced by an underscore.
            Assert.Equal("TPole", d.Geometry)
            Assert.Equal("AWG_Round", d.WireFileName)
            Assert.Equal(101.6, d.FPOD, 6)
            Assert.Equal(38.1, d.FPID, 6)
            ' Token 7 is 1.0, and times 25.4 that is 25.4, below FPID 38.1, so the converted value
            ' is kept.
            Assert.Equal(25.4, d.VCID, 6)      ' converted Tk7 below FPID: taken in mm
            ' PPOD is set equal to VCID, whichever way VCID was chosen.
            Assert.Equal(d.VCID, d.PPOD)
            Assert.Equal(12.7, d.WindingHeight, 6)
            Assert.Equal(120.0, d.MGOD)
            Assert.Equal(4.0, d.PPEX)
            Assert.Equal("Y30", d.MagnetMaterial)
            Assert.Equal("1010", d.SteelMaterial)
            Assert.Equal(10.5, d.VB6_BL)

            ' Times 25.4, 50 would be 1270, above FPID 38.1, so the raw 50 is kept as VCID.
            tok(7) = "50" ' converted value above FPID: the raw value is the VCID
            File.WriteAllLines(p, tok)
            ' Loaded without a magnet list, so that argument is optional.
            Assert.Equal(50.0, Comparison.SpdImporter.Load(p).VCID)
            Assert.StartsWith("File not found", Comparison.SpdImporter.Load(Path.Combine(dir, "none.spd")).LoadError)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Le calibration batch over LeDiag files as the Le(x) sweep writes them, on a database from
    ''' 006's schema, whose seeds hold the batch's canon steel "1006 Steel" and magnet "C1".
    ''' </summary>
    <Fact>
    Public Sub LeCalibrationBatchJoinsFemmLeWithAnalyticalLeAndBh()
        Dim dir = TempDir()
        ' The context exists before Try, so Finally can dispose it if initialisation or the batch
        ' fails.
        Dim ctx As New FenneLio.Data.Data.DatabaseContext(Path.Combine(dir, "le.db"))
        Try
            ctx.InitializeDatabase()
            Dim inDir = Path.Combine(dir, "Le_Validation")
            Directory.CreateDirectory(inDir)
            ' The file name encodes the case, type and dimensions, and the header comments carry
            ' the geometry the batch reads. The comparison section gives FEMM and analytical Le at
            ' x = -2 and +2 mm.
            File.WriteAllLines(Path.Combine(inDir, "LeDiag_20260101_120000_C3_Standard_F8.0_M15.0_P1.0_W12.0_B6.0_T0.0.csv"), {
                "# Le(x) validation case: C3, Standard",
                "# FPTH=8.00 MGTH=15.00 PPEX=1.00 BPTH=6.00",
                "# WindH=12.00 VCID=25.60 VCThick=0.400 NTurns=80",
                "# PPOD=25.00 FPID=27.00",
                "# FemmDataValid: True  RunTimeSec: 1.0",
                "",
                "--- Le(x) comparison ---",
                "x_mm,Le_FEMM_mH,Le_Analytical_mH,FEMM_over_Analytical,Diff_pct",
                "-2.00,0.5000,0.4800,0.9600,-4.00",
                "2.00,0.4000,0.4100,1.0250,+2.50",
                "",
                "--- Analytical slice permeance profile ---",
                "1.00,2.00,0,0,0,2.00,Local"})
            ' A file without the essential geometry gives an error row and is not counted.
            File.WriteAllLines(Path.Combine(inDir, "LeDiag_20260101_120001_C4_Standard.csv"), {"# Le(x) validation case: C4, Standard", "# FPTH=8.00"})
            ' The "out" subfolder does not exist yet, so the batch has to create it.
            Dim outCsv = Path.Combine(dir, "out", "joint.csv")

            ' The return value counts only files that processed: two files go in and one is
            ' counted.
            Assert.Equal(1, Calculations.LeCalibrationBatch.ProcessLeDiagDirectory(inDir, outCsv, ctx))

            ' Data rows are picked out by their quoted file-name first field, which skips the
            ' header and the other lines of the output.
            Dim rows = File.ReadAllLines(outCsv).Where(Function(l) l.StartsWith("""LeDiag_")).ToList()
            Assert.Equal(2, rows.Count)
            ' A plain comma split is enough here because the asserted fields hold no commas.
            ' Column 1 is the case, column 3 the type and column 16 the turns.
            Dim c = rows(0).Split(","c)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Assert.Equal("C3", c(1))
            Assert.Equal("Standard", c(3))
            Assert.Equal(80, Integer.Parse(c(16), inv))
            ' FEMM Le at x = 0 is interpolated between the two rows: (0.5 + 0.4) / 2 = 0.45 mH.
            Assert.Equal(0.45, Double.Parse(c(17), inv), 4)          ' FEMM Le at x = 0, between -2 and +2 mm
            Dim anal = Double.Parse(c(18), inv)
            Assert.True(anal > 0)
            ' Column 19 is the difference of analytical from FEMM as a percentage of FEMM, checked
            ' to one decimal place.
            Assert.Equal((anal - 0.45) / 0.45 * 100.0, Double.Parse(c(19), inv), 1)
            Assert.InRange(Double.Parse(c(20), inv), 1000.0, 20000.0) ' Bg in gauss from the B-H engine
            ' The message lists the values it found: FPTH 8 from the header, and the rest 0.
            Assert.EndsWith("""Missing essential geometry (FPTH=8, MGTH=0, BPTH=0, PPOD=0)""", rows(1))
            ' The error row keeps the 30 columns of the header, the message in the last one.
            Assert.Contains("""" & New String(","c, 29) & """Missing", rows(1))
            ' A missing input directory throws rather than producing an error row.
            Assert.Throws(Of DirectoryNotFoundException)(Sub() Calculations.LeCalibrationBatch.ProcessLeDiagDirectory(Path.Combine(dir, "none"), outCsv, ctx))
        Finally
            ' Disposing the context and clearing the pools closes the database file, so the folder
            ' can then be deleted.
            ctx.Dispose()
            Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class

''' <summary>The calibration suite on one preset, B-H engine and FE-program stand-in (FemmFixture).</summary>
<Collection("FEMM")>
Public Class CalibrationSuiteTests
    Implements IClassFixture(Of FemmFixture)

    Private ReadOnly _f As FemmFixture

    Public Sub New(f As FemmFixture)
        _f = f
    End Sub

    <Fact>
    Public Async Function CalibrationRunnerRunsOnePresetThroughBhAndFemm() As Task
        ' The small preset is given the fixture's magnet in place of its own.
        Dim preset = Calibration.PresetLibrary.CreateSmall()
        preset.MagnetMaterial = FemmFixture.Magnet
        Dim runner As New Calibration.CalibrationRunner(_f.Context, _f.Repo) With {
            .OutputDirectory = Path.Combine(_f.Folder, "cal"), .OutputBaseFilename = "one"}
        Dim reported As New List(Of Calibration.CalibrationResult)
        ' The handler collects each result the runner reports, to compare with what RunAsync
        ' returns.
        AddHandler runner.TestCompleted, Sub(r) reported.Add(r)

        Dim results = Await runner.RunAsync({preset}.ToList(), {FemmFixture.Steel}.ToList(), Threading.CancellationToken.None)

        Dim r0 = Assert.Single(results)
        ' Assert.Same shows the event passes the very object that RunAsync returns.
        Assert.Same(r0, Assert.Single(reported))
        Assert.True(r0.Status = Calibration.CalibrationStatus.Success, r0.ErrorMessage)
        Assert.True(r0.BH_Bg > 0 AndAlso r0.FEMM_Bg > 0 AndAlso r0.FEMM_IntCoilB > 0)
        Dim csv = File.ReadAllLines(Path.Combine(_f.Folder, "cal", "one.csv"))
        ' The CSV holds one header line plus one row per test.
        Assert.Equal(2, csv.Length)
        ' The quotes are trimmed so the row's first field can be matched against the preset name.
        Assert.StartsWith(preset.Name, csv(1).Trim(""""c))

        ' A steel the database lacks makes the B-H engine fall back, and the test is failed for it.
        runner.OutputBaseFilename = "missing"
        ' A new base filename keeps this run's CSV apart from the first; the steel name is absent
        ' from the database.
        Dim bad = Assert.Single(Await runner.RunAsync({preset}.ToList(), {"No Such Steel"}.ToList(), Threading.CancellationToken.None))
        Assert.NotEqual(Calibration.CalibrationStatus.Success, bad.Status)
    End Function

End Class
