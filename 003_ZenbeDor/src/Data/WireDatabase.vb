Imports System.Globalization
Imports ZenbeDor.Data

Namespace Data

''' <summary>A single wire size entry from a .wir file.</summary>
Public Class WireEntry
    ''' <summary>
    ''' Holds the normalized file key, not the path. Lookups by file name compare against it after
    ''' the same normalization.
    ''' </summary>
    Public Property WireFile As String = ""
    ''' <summary>
    ''' Set from the file's header line and shared by every row of that file. It decides whether AWG
    ''' or DiameterMm drives nearest-size matching.
    ''' </summary>
    Public Property IsMetric As Boolean = False
    ''' <summary>
    ''' Taken from the file name by InferMaterial, not read from the row data.
    ''' </summary>
    Public Property Material As String = ""
    ''' <summary>
    ''' Holds the first column parsed as an integer; it is 0 when that column is unparsable.
    ''' </summary>
    Public Property Index As Integer = 0
    ''' <summary>
    ''' Set only for imperial files; it stays 0 for metric rows.
    ''' </summary>
    Public Property AWG As Double = 0
    ''' <summary>
    ''' For imperial rows this is calculated from the AWG number, not read from the file.
    ''' </summary>
    Public Property DiameterMm As Double = 0
    Public Property ResistanceOhmPerKm As Double = 0
    ''' <summary>
    ''' Always in millimetres. Imperial rows are converted from inches while loading.
    ''' </summary>
    Public Property OD_mm As Double = 0
    ''' <summary>
    ''' Filled only for metric files; imperial rows keep 0.
    ''' </summary>
    Public Property WeightGPerM As Double = 0

    Public Overrides Function ToString() As String
        If IsMetric Then
            ' Resistance is rounded to whole ohms per kilometre for display.
            Return $"{WireFile}  ⌀{DiameterMm:F2}mm  OD={OD_mm:F3}mm  R={ResistanceOhmPerKm:F0} Ω/km"
        Else
            Return $"{WireFile}  AWG {AWG:F0}  OD={OD_mm:F3}mm  R={ResistanceOhmPerKm:F0} Ω/km"
        End If
    End Function
End Class

''' <summary>Loads all .wir files and provides OD and resistance lookup.</summary>
Public Class WireDatabase

    ' Master list of all wire entries
    Private ReadOnly _entries As New List(Of WireEntry)

    ' File profiles: normalized filename key (e.g. "AWG_38_HML") → list of entries
    Private ReadOnly _fileMap As New Dictionary(Of String, List(Of WireEntry))(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Count As Integer
        Get
            ' Counts rows added by every LoadFile call since the last LoadFolder.
            Return _entries.Count
        End Get
    End Property

    ''' <summary>Sorted list of normalized .wir filename keys.</summary>
    Public ReadOnly Property FileNames As IEnumerable(Of String)
        Get
            ' Only files that gave at least one valid row have a key here.
            Return _fileMap.Keys.OrderBy(Function(k) k)
        End Get
    End Property

    ''' <summary>Load all .wir files from a folder into the database.</summary>
    Public Sub LoadFolder(folderPath As String)
        ' Clearing first makes a reload replace the database rather than add to it. A missing
        ' folder leaves it empty.
        _entries.Clear()
        _fileMap.Clear()
        If Not IO.Directory.Exists(folderPath) Then Return
        ' Only the top level of the folder is searched.
        For Each path In IO.Directory.GetFiles(folderPath, "*.wir")
            LoadFile(path)
        Next
    End Sub

    ''' <summary>Load a single .wir file and add its entries.</summary>
    Public Sub LoadFile(filePath As String)
        Try
            ' Each file is read as Latin-1, one table row per line.
            Dim lines = IO.File.ReadAllLines(filePath, System.Text.Encoding.Latin1)
            If lines.Length < 2 Then Return             ' header plus at least one row required
            Dim rawKey = IO.Path.GetFileNameWithoutExtension(filePath)    ' e.g. "AWG_38_HML"
            Dim key = NormalizeKey(rawKey)
            ' Any header containing "metric" marks the whole file as metric; otherwise the file is
            ' imperial.
            Dim isMetric = StripQ(lines(0).Trim()).IndexOf("metric", StringComparison.OrdinalIgnoreCase) >= 0
            Dim material = InferMaterial(key)
            Dim fileEntries As New List(Of WireEntry)

            For Each line In lines.Skip(1)
                Dim t = line.Trim()
                If String.IsNullOrEmpty(t) Then Continue For
                ' Fields are split on commas, so numbers must use a decimal point.
                Dim p = t.Split(","c)
                If p.Length < 5 Then Continue For

                Dim idx = ParseInt(p(0))
                Dim sizeVal = ParseDbl(p(1))  ' AWG number or diameter_mm
                Dim rOhm = ParseDbl(p(2))
                Dim weight = ParseDbl(p(3))
                Dim odIn = ParseDbl(p(4))

                ' Parse failures give 0, so rows with an unreadable size or outer diameter are
                ' dropped, while a zero resistance is kept.
                If sizeVal <= 0 OrElse odIn <= 0 Then Continue For

                Dim entry As New WireEntry With {
                    .WireFile = key,
                    .IsMetric = isMetric,
                    .Material = material,
                    .Index = idx,
                    .ResistanceOhmPerKm = rOhm
                }

                If isMetric Then
                    entry.DiameterMm = sizeVal
                    entry.OD_mm = odIn              ' metric files: OD column is already in mm
                    entry.WeightGPerM = weight
                Else
                    entry.AWG = sizeVal
                    entry.DiameterMm = AwgToDiamMm(sizeVal)
                    ' Example: an OD of 0.0045 in becomes 0.1143 mm.
                    entry.OD_mm = odIn * 25.4       ' imperial .wir files: OD column is in inches → convert
                End If

                fileEntries.Add(entry)
                _entries.Add(entry)
            Next

            If fileEntries.Count > 0 Then
                ' A later file with the same normalized key replaces this map entry, while
                ' _entries keeps the rows of both files.
                _fileMap(key) = fileEntries
            End If

        Catch
            ' Corrupt or unreadable file — skip silently
        End Try
    End Sub

    ''' <summary>
    ''' Look up wire data for an SPD winding. Tries exact file match first,
    ''' falls back to size-nearest match in the right material category.
    ''' sizeValue = AWG (imperial) or diameter_mm (metric).
    ''' </summary>
    Public Function LookupFromSpd(wirFileName As String, sizeValue As Double) As WireEntry
        Dim key = NormalizeKey(IO.Path.GetFileNameWithoutExtension(wirFileName))
        Dim candidates As List(Of WireEntry) = Nothing
        ' The map only holds non-empty lists, so the Count check guards ClosestMatch's use of the
        ' first element.
        If _fileMap.TryGetValue(key, candidates) AndAlso candidates.Count > 0 Then
            Return ClosestMatch(candidates, sizeValue)
        End If

        ' Fallback: match by sizeValue + material + metric/imperial
        Dim isMetric = IsMetricByName(key)
        Dim material = InferMaterial(key)
        Dim fallback = _entries.Where(Function(e) e.Material.Equals(material, StringComparison.OrdinalIgnoreCase) AndAlso
                                                  e.IsMetric = isMetric).ToList()
        If fallback.Count > 0 Then Return ClosestMatch(fallback, sizeValue)
        ' Nothing is returned only when no entry shares both the material and the unit system.
        Return Nothing
    End Function

    ''' <summary>Look up by explicit file key + AWG (used by ISO editor).</summary>
    Public Function LookupByFileAndAWG(wirFileName As String, awg As Double) As WireEntry
        Dim key = NormalizeKey(IO.Path.GetFileNameWithoutExtension(wirFileName))
        Dim candidates As List(Of WireEntry) = Nothing
        ' Unlike LookupFromSpd, this has no fallback, so an unloaded file gives Nothing.
        If Not _fileMap.TryGetValue(key, candidates) Then Return Nothing
        Return ClosestMatch(candidates, awg)
    End Function

    ''' <summary>Look up by file key + bare conductor diameter in mm (used by Magnet scanner).</summary>
    Public Function LookupByFileAndDiameter(wirFileName As String, diamMm As Double) As WireEntry
        Dim key = NormalizeKey(IO.Path.GetFileNameWithoutExtension(wirFileName))
        Dim candidates As List(Of WireEntry) = Nothing
        If Not _fileMap.TryGetValue(key, candidates) Then Return Nothing
        ' For metric files ClosestMatch uses DiameterMm; for imperial uses AWG (properly set).
        ' This is called with a diameter; for imperial files it is converted to an AWG number
        ' before matching.
        Return ClosestMatch(candidates, If(candidates(0).IsMetric, diamMm, DiamMmToAwg(diamMm)))
    End Function

    ''' <summary>All entries for a specific wir file key (normalized).</summary>
    Public Function GetFileEntries(wirFileName As String) As List(Of WireEntry)
        Dim key = NormalizeKey(IO.Path.GetFileNameWithoutExtension(wirFileName))
        Dim candidates As List(Of WireEntry) = Nothing
        ' Returns the stored list itself, not a copy, so changes to it change the database. An
        ' unknown key gives a new empty list.
        Return If(_fileMap.TryGetValue(key, candidates), candidates, New List(Of WireEntry)())
    End Function

    ' ── Conversion utilities ─────────────────────────────────────────────────

    Public Shared Function AwgToDiamMm(awg As Double) As Double
        ' AWG 0000 = 460 mils = 11.684 mm; each gauge step multiplies by 92^(1/39)
        Return 0.127 * Math.Pow(92.0, (36.0 - awg) / 39.0)
    End Function

    Public Shared Function DiamMmToAwg(diamMm As Double) As Double
        If diamMm <= 0 Then Return 0
        ' Inverse of AwgToDiamMm: 0.127 mm gives 36, and a non-positive diameter gives 0.
        Return 36.0 - 39.0 * Math.Log(diamMm / 0.127) / Math.Log(92.0)
    End Function

    ' ── Private helpers ──────────────────────────────────────────────────────

    ''' <summary>Find entry whose sizeValue (diameter for metric, AWG for imperial) is closest to target.</summary>
    Private Shared Function ClosestMatch(list As List(Of WireEntry), size As Double) As WireEntry
        ' The first entry's unit system decides for the whole list, which holds for a single
        ' file's list. Because OrderBy is stable, ties go to the earlier row: a target of AWG 37.5
        ' picks 37 over 38 if 37 was listed first.
        If list(0).IsMetric Then
            Return list.OrderBy(Function(e) Math.Abs(e.DiameterMm - size)).First()
        Else
            Return list.OrderBy(Function(e) Math.Abs(e.AWG - size)).First()
        End If
    End Function

    Private Shared Function NormalizeKey(name As String) As String
        ' Only spaces become underscores: "AWG 38 HML" gives "AWG_38_HML". Case is left as is,
        ' since the map compares keys case-insensitively.
        Return name.Trim().Replace(" ", "_")
    End Function

    ''' <summary>True if the wir file name prefix indicates metric (mm) data.</summary>
    Friend Shared Function IsMetricByName(key As String) As Boolean
        Dim k = key.ToLower()
        ' Prefixes are checked before substrings, so "a_class1" counts as imperial. An
        ' unrecognized name defaults to imperial.
        If k.StartsWith("m_") Then Return True
        If k.StartsWith("a_") Then Return False
        If k.Contains("class") Then Return True
        If k.Contains("awg") Then Return False
        Return False
    End Function

    Private Shared Function InferMaterial(key As String) As String
        Dim k = key.ToLower()
        ' "ccaw" is checked first, so a name mentioning both CCAW and aluminium is classed CCAW.
        ' Anything unmatched is classed as Copper.
        If k.Contains("ccaw") Then Return "CCAW"
        If k.Contains("aluminum") OrElse k.Contains("aluminium") Then Return "Aluminum"
        Return "Copper"
    End Function

    Private Shared Function ParseDbl(s As String) As Double
        Dim v As Double = 0
        ' Returns 0 when the text does not parse; callers treat 0 as missing.
        Double.TryParse(StripQ(s.Trim()), NumberStyles.Any, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    Private Shared Function ParseInt(s As String) As Integer
        Dim v As Integer = 0
        ' Uses the current culture and returns 0 on failure.
        Integer.TryParse(StripQ(s.Trim()), v)
        Return v
    End Function

    Private Shared Function StripQ(s As String) As String
        ' Only one matching pair of quotes is removed, and only when the text both starts and ends
        ' with one. A lone quote character is left unchanged.
        If s.Length >= 2 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
            Return s.Substring(1, s.Length - 2)
        End If
        Return s
    End Function
End Class

End Namespace
