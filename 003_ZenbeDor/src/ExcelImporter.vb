Imports ExcelDataReader
Imports System.Text
Imports System.Globalization

''' <summary>
''' Reads FenneLio Excel comparison sheets (.xls / .xlsx) and populates an ExcelDesign.
'''
''' Expected sheet layout (FenneLio comparison format, 0-based row indices):
'''   Col 3 = "Part"   → col 4 = part name (first rows)
'''   Col 0 = "Date"   → col 1 = date string (first rows)
'''
'''   Front Plate, Back Plate, Magnet, Bg: col 3 = keyword, col 4 = value
'''   VC Former, Wire, Bl:                 col 0 = keyword, col 1 = value
''' </summary>
Public Class ExcelImporter

    ''' <summary>
    ''' Never throws: every failure, from a missing file to a reader exception, is reported through
    ''' LoadError on the returned record, and IsValid stays False unless FPOD and MGOD both parse as
    ''' positive.
    ''' </summary>
    Public Shared Function Load(filePath As String) As ExcelDesign
        Dim d = New ExcelDesign()

        Try
            If Not IO.File.Exists(filePath) Then
                d.LoadError = "File not found: " & filePath
                Return d
            End If

            ' The extension is lowercased so ".XLSX" is accepted, and the same value later picks
            ' the binary or Open XML reader.
            Dim ext = IO.Path.GetExtension(filePath).ToLower()
            If ext <> ".xls" AndAlso ext <> ".xlsx" Then
                d.LoadError = "Unsupported file type: " & ext & ".  Use .xls or .xlsx."
                Return d
            End If

            ' Register code-page encoding provider (needed on .NET for some xls files)
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

            ' FileShare.ReadWrite allows opening a workbook that another process still has open
            ' for writing.
            Using stream = IO.File.Open(filePath,
                                         IO.FileMode.Open,
                                         IO.FileAccess.Read,
                                         IO.FileShare.ReadWrite)
                Using reader = If(ext = ".xls",
                                  ExcelReaderFactory.CreateBinaryReader(stream),
                                  ExcelReaderFactory.CreateOpenXmlReader(stream))

                    ' Disable header-row assumption so row 0 is treated as data
                    Dim conf = New ExcelDataSetConfiguration() With {
                        .ConfigureDataTable = Function(__) New ExcelDataTableConfiguration() With {
                                                  .UseHeaderRow = False}
                    }
                    ' With UseHeaderRow off, sheet row 0 is data row 0, so the keyword scans below
                    ' see every row.
                    Dim ds = reader.AsDataSet(conf)

                    If ds.Tables.Count = 0 Then
                        d.LoadError = "No worksheets found in file."
                        Return d
                    End If

                    ' Use only the FIRST sheet (the design comparison sheet)
                    Dim tbl = ds.Tables(0)

                    ' Safe cell accessor (0-based indices)
                    Dim cell = Function(r As Integer, c As Integer) As String
                                   ' Out-of-range coordinates return empty text instead of
                                   ' throwing, so a sheet with fewer than five columns makes the
                                   ' col-3/col-4 lookups find nothing.
                                   If r >= tbl.Rows.Count OrElse c >= tbl.Columns.Count Then Return ""
                                   Dim v = tbl.Rows(r)(c)
                                   ' Empty and DBNull cells both become empty text, and all other
                                   ' values are trimmed.
                                   Return If(v Is DBNull.Value OrElse v Is Nothing, "", v.ToString().Trim())
                               End Function

                    ' ----------------------------------------------------------------
                    ' Helper: find cell value by searching a col-3 keyword and reading col 4
                    ' ----------------------------------------------------------------
                    Dim findVal = Function(keyword As String) As String
                                      ' Returns the value beside the first row whose col-3 text
                                      ' contains the keyword, ignoring case; later matches are
                                      ' ignored, and no match gives empty text, which the parsers
                                      ' turn into 0.
                                      For r = 0 To tbl.Rows.Count - 1
                                          If cell(r, 3).IndexOf(keyword,
                                              StringComparison.OrdinalIgnoreCase) >= 0 Then
                                              Return cell(r, 4)
                                          End If
                                      Next
                                      Return ""
                                  End Function

                    ' ----------------------------------------------------------------
                    ' Helper: find cell value by searching a col-0 keyword and reading col 1
                    ' ----------------------------------------------------------------
                    Dim findVal0 = Function(keyword As String) As String
                                       ' Same rule over col 0 and col 1; a short keyword such as
                                       ' "Bl" matches any label containing those letters, so the
                                       ' topmost such row wins.
                                       For r = 0 To tbl.Rows.Count - 1
                                           If cell(r, 0).IndexOf(keyword,
                                               StringComparison.OrdinalIgnoreCase) >= 0 Then
                                               Return cell(r, 1)
                                           End If
                                       Next
                                       Return ""
                                   End Function

                    ' ----------------------------------------------------------------
                    ' Identity: part name (col 3 → col 4), date (col 0 → col 1)
                    ' ----------------------------------------------------------------
                    d.PartName = ""
                    d.Date_ = ""
                    ' Only rows 0 to 6 are checked, by exact label match rather than substring;
                    ' with an empty sheet Math.Min gives -1 and the loop does not run, and with no
                    ' early exit the last matching row wins.
                    For r = 0 To Math.Min(6, tbl.Rows.Count - 1)
                        If cell(r, 3).Equals("Part", StringComparison.OrdinalIgnoreCase) Then
                            d.PartName = cell(r, 4)
                        End If
                        If cell(r, 0).Equals("Date", StringComparison.OrdinalIgnoreCase) Then
                            d.Date_ = cell(r, 1)
                        End If
                    Next

                    ' ----------------------------------------------------------------
                    ' Front Plate
                    ' ----------------------------------------------------------------
                    d.FPOD = ParseMm(findVal("FPOD"))
                    ' Each length goes through ParseMm, so text like "3.5 mm" becomes 3.5 and a
                    ' missing row leaves 0.
                    d.FrontPlateThickness = ParseMm(findVal("FPTH"))
                    d.FPID = ParseMm(findVal("FPID"))

                    ' ----------------------------------------------------------------
                    ' Extension Height
                    ' ----------------------------------------------------------------
                    d.PPEX = ParseMm(findVal("Extention Height"))

                    ' ----------------------------------------------------------------
                    ' Back Plate (col 3 keywords)
                    ' ----------------------------------------------------------------
                    d.BPOD = ParseMm(findVal("BPOD"))
                    d.BackPlateThickness = ParseMm(findVal("BPTH"))
                    d.PPOD = ParseMm(findVal("BPPoleDia"))
                    d.VentHoleInnerDiameter = ParseMm(findVal("BPVentHoleID"))

                    ' ----------------------------------------------------------------
                    ' Magnet (col 3 keywords)
                    ' ----------------------------------------------------------------
                    d.MagnetMaterialName = findVal("Magnet Material")
                    d.MGOD = ParseMm(findVal("MGOD"))
                    d.MagnetThickness = ParseMm(findVal("MGTH"))
                    d.MGID = ParseMm(findVal("MGID"))

                    ' ----------------------------------------------------------------
                    ' Field data: Bg (col 3 keyword)
                    ' ----------------------------------------------------------------
                    d.MeasuredBg = ParseDouble(findVal("Bg tested"))

                    ' ----------------------------------------------------------------
                    ' VC Former and wire (col 0 keywords)
                    ' ----------------------------------------------------------------
                    d.VCID = ParseMm(findVal0("VCID"))
                    ' These keywords are searched in col 0 with values in col 1, unlike the plate
                    ' and magnet rows above.
                    d.WindingHeight = ParseMm(findVal0("Winding Height"))
                    ' Former material, wire type and layer count are kept as text exactly as the
                    ' cell shows them.
                    d.FormerMaterial = findVal0("Former Material")
                    d.WireTypeName = findVal0("Wire Type")
                    ' Wire size also goes through ParseMm, so a trailing unit is dropped.
                    d.WireSize = ParseMm(findVal0("Wire Size"))
                    d.LayerType = findVal0("Layers")

                    ' ----------------------------------------------------------------
                    ' Field data: Bl (col 0 keyword)
                    ' ----------------------------------------------------------------
                    d.MeasuredBL = ParseDouble(findVal0("Bl"))
                End Using
            End Using

            ' Validity rests only on the front plate and magnet outer diameters; other fields may
            ' still be 0 while IsValid is True.
            d.IsValid = d.FPOD > 0 AndAlso d.MGOD > 0
            If Not d.IsValid Then
                d.LoadError = "Could not read key motor dimensions. " &
                              "Verify the file matches the expected FenneLio comparison sheet layout."
            End If

        Catch ex As Exception
            ' Fields assigned before the exception keep their values, but IsValid remains False
            ' because it is set only after reading finishes.
            d.LoadError = "Excel read error: " & ex.Message
        End Try

        Return d
    End Function

    ''' <summary>
    ''' Parse a mm-denominated string.  Strips any "mm" suffix.
    ''' </summary>
    Private Shared Function ParseMm(s As String) As Double
        ' Keeps the first run of number characters after removing "mm": for "about 45.0mm x 3",
        ' the leading letters are skipped, "45.0" is gathered and the following space ends the
        ' run, giving 45.
        If String.IsNullOrWhiteSpace(s) Then Return 0
        ' Lowercasing first makes "MM" and "Mm" suffixes removable too.
        Dim clean = s.ToLower().Replace("mm", "").Trim()
        Dim sb = New StringBuilder()
        For Each ch In clean
            ' A minus sign counts only as the first kept character, so "-2.5" stays negative while
            ' a hyphen after digits ends the run; every dot is kept, so "1.2.3" fails to parse and
            ' yields 0.
            If Char.IsDigit(ch) OrElse ch = "."c OrElse (ch = "-"c AndAlso sb.Length = 0) Then
                sb.Append(ch)
            ElseIf sb.Length > 0 Then
                ' Characters before any digit are skipped, and the first non-number character
                ' after digits ends the scan.
                Exit For
            End If
        Next
        Return ParseDouble(sb.ToString())
    End Function

    ''' <summary>
    ''' Parse a plain double string.  Returns 0 on failure.
    ''' </summary>
    Private Shared Function ParseDouble(s As String) As Double
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim v As Double = 0
        ' NumberStyles.Any with the invariant culture accepts "1,234.5" as 1234.5 and allows
        ' exponents; on failure TryParse leaves v at 0, and since Bg and Bl come here directly, a
        ' cell with trailing unit text such as "1.2 T" reads as 0.
        Double.TryParse(s.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, v)
        Return v
    End Function

End Class
