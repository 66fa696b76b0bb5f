Imports System.IO.Compression

Public Class ComparisonSweepTests

    Private Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "zd-comp-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a one-sheet .xlsx (inline strings, numbers as values) from rows of cells.</summary>
    Private Shared Sub WriteXlsx(path As String, rows As String()())
        Dim sheet As New Text.StringBuilder()
        For r = 0 To rows.Length - 1
            sheet.Append($"<row r=""{r + 1}"">")
            For c = 0 To rows(r).Length - 1
                Dim v = rows(r)(c)
                If String.IsNullOrEmpty(v) Then Continue For
                Dim ref = ChrW(AscW("A"c) + c) & (r + 1)
                Dim num As Double
                If Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) Then
                    sheet.Append($"<c r=""{ref}""><v>{v}</v></c>")
                Else
                    sheet.Append($"<c r=""{ref}"" t=""inlineStr""><is><t>{Security.SecurityElement.Escape(v)}</t></is></c>")
                End If
            Next
            sheet.Append("</row>")
        Next
        Dim parts As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Comparison"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<?xml version=""1.0""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & sheet.ToString() & "</sheetData></worksheet>"}
        }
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
            WriteXlsx(p, {New String() {"", "", "", "FPOD", "120"}})
            Dim d = ExcelImporter.Load(p)
            Assert.False(d.IsValid)
            Assert.Contains("key motor dimensions", d.LoadError)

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

End Class
