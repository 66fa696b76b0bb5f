Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports ZenbeDor.ReverseFenneLioControl

''' <summary>
''' Whole-file JSON serialization of Reverse FenneLio's design, design-set and
''' state files, plus the importer for the original FenneLio Synthesis (VB6)
''' design files.
''' </summary>
Public Class ReverseFileIO

    ''' <summary>
    ''' IncludeFields is required because every RS type here stores its data in public fields, which
    ''' the serializer would otherwise ignore. One shared instance serves all six methods, and
    ''' WriteIndented keeps the files human-readable.
    ''' </summary>
    Private Shared ReadOnly JsonOpts As New JsonSerializerOptions With {
        .IncludeFields = True,
        .WriteIndented = True
    }

    ' ---- Serialization ----

    Public Shared Function DesignToJson(f As RSDesignFile) As String
        Return JsonSerializer.Serialize(f, JsonOpts)
    End Function

    Public Shared Function DesignFromJson(json As String) As RSDesignFile
        ' Malformed JSON throws JsonException. A document that is just null returns Nothing, which
        ' callers must check.
        Return JsonSerializer.Deserialize(Of RSDesignFile)(json, JsonOpts)
    End Function

    Public Shared Function SetToJson(f As RSSetFile) As String
        Return JsonSerializer.Serialize(f, JsonOpts)
    End Function

    Public Shared Function SetFromJson(json As String) As RSSetFile
        Return JsonSerializer.Deserialize(Of RSSetFile)(json, JsonOpts)
    End Function

    Public Shared Function StateToJson(f As RSStateFile) As String
        Return JsonSerializer.Serialize(f, JsonOpts)
    End Function

    Public Shared Function StateFromJson(json As String) As RSStateFile
        Return JsonSerializer.Deserialize(Of RSStateFile)(json, JsonOpts)
    End Function

    ''' <summary>
    ''' Sanitize a design name into a safe file STEM (no extension). Illegal
    ''' Windows filename chars become underscore. Collisions with the supplied
    ''' used set are resolved with a numeric suffix, the stem added to the set.
    ''' </summary>
    Public Shared Function SafeFileStem(name As String, used As HashSet(Of String)) As String
        Dim stem As String = name
        ' Each character invalid in a file name becomes an underscore before trimming, so A/B
        ' gives A_B.
        For Each c In Path.GetInvalidFileNameChars()
            stem = stem.Replace(c, "_"c)
        Next
        stem = stem.Trim()
        ' A name that is blank, or only spaces after replacement, falls back to the stem Design.
        If stem = "" Then stem = "Design"
        Dim s As String = stem
        Dim n As Integer = 2
        ' If used holds Sub and Sub (2), the loop tries Sub (2), then Sub (3), and returns Sub
        ' (3). Whether matching ignores case depends on the comparer the caller gave the set.
        While used.Contains(s)
            s = stem & " (" & n.ToString() & ")"
            n += 1
        End While
        ' The result is added to the caller's set, so repeated calls with one set yield distinct
        ' stems across a whole batch.
        used.Add(s)
        Return s
    End Function

    ' ---- Single files (Save As / Open) ----

    Public Shared Sub SaveDesign(f As RSDesignFile, path As String)
        ' Overwrites any existing file at path.
        File.WriteAllText(path, DesignToJson(f))
    End Sub

    Public Shared Function LoadDesign(path As String) As RSDesignFile
        Return DesignFromJson(File.ReadAllText(path))
    End Function

    ' ---- Legacy FenneLio Synthesis import ----

    ''' <summary>
    ''' Import a legacy VB6 FenneLio Synthesis design file. Reads the fields RS
    ''' needs, with quoted-string strip and #TRUE#/#FALSE# boolean handling.
    ''' Indices are 0-based on the file (file line N -> index N-1).
    ''' </summary>
    Public Shared Function ImportLegacySynth(path As String) As RSLegacyImport
        Dim lines As String() = File.ReadAllLines(path)
        ' The highest index read below is 52, so 53 lines is the minimum that avoids an index
        ' error.
        If lines.Length < 53 Then
            Throw New Exception("Not a Reverse FenneLio legacy design file (too short)")
        End If

        ' Clean the value lines (strip the string marks and handle #BOOL#).
        Dim trimmed(lines.Length - 1) As String
        For i As Integer = 0 To lines.Length - 1
            trimmed(i) = CleanVb6(lines(i))
        Next

        ' 0-based index = file line - 1.
        Dim li As New RSLegacyImport()
        li.Design = New DesignSlotData()
        Dim d As DesignSlotData = li.Design

        d.DesignName = trimmed(1)
        li.LegacyTypeName = trimmed(36)
        d.EncType = MapLegacyType(trimmed(36))

        ' These values are copied as text without validation; only the loss figures below are
        ' parsed as numbers.
        d.TargetRe = trimmed(38)
        d.ConeSize = NormalizeConeSize(trimmed(39))
        d.TargetSd = trimmed(40)
        d.TargetQms = trimmed(41)
        d.TargetTotalVol = trimmed(42)
        d.TargetQrip = trimmed(43)
        d.VentedAlignmentIndex = MapLegacyAlignment(trimmed(44))
        d.TargetMmd = trimmed(45)
        d.TargetXmax = trimmed(46)
        d.TargetF3Low = trimmed(47)     ' Bandpass lower corner slot
        d.TargetF3High = trimmed(48)    ' Bandpass upper corner slot

        Dim v As Double
        ' Invariant culture means a decimal point is always expected, whatever the machine's
        ' locale. A field that fails to parse keeps the RSLegacyImport default: 0, or -1 for
        ' PFill.
        If Double.TryParse(trimmed(49), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then li.Ql = v
        If Double.TryParse(trimmed(50), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then li.Qb = v
        If Double.TryParse(trimmed(51), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then li.Qmc = v
        If Double.TryParse(trimmed(37), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then li.PFill = v

        ' Only the text False, in any case, turns AutoLoss off; blank or unrecognised values leave
        ' it on.
        li.AutoLoss = Not trimmed(52).Equals("False", StringComparison.OrdinalIgnoreCase)

        Return li
    End Function

    Private Shared Function CleanVb6(ln As String) As String
        Dim s As String = ln.Trim()
        ' The line "Tower ""A""" becomes Tower "A": the surrounding quotes are removed and doubled
        ' quotes collapsed.
        If s.Length >= 2 AndAlso s.StartsWith(""""c) AndAlso s.EndsWith(""""c) Then
            s = s.Substring(1, s.Length - 2).Replace("""""", """")
        End If
        ' Checked after unquoting, so a quoted #TRUE# also becomes True.
        If s = "#TRUE#" Then s = "True"
        If s = "#FALSE#" Then s = "False"
        Return s
    End Function

    Private Shared Function MapLegacyType(t As String) As EnclosureType
        Dim l As String = t.Trim().ToLowerInvariant()
        ' Prefix tests run on the lower-cased name. Any name matching none, including an empty
        ' one, maps to Sealed, and every bandpass variant maps to Bandpass1Vent.
        If l.StartsWith("infinite") Then Return EnclosureType.InfiniteBaffle
        If l.StartsWith("vented") Then Return EnclosureType.Vented
        If l.StartsWith("passive") Then Return EnclosureType.PassiveRadiator
        If l.StartsWith("bandpass") Then Return EnclosureType.Bandpass1Vent
        Return EnclosureType.Sealed
    End Function

    Private Shared Function MapLegacyAlignment(a As String) As Integer
        Dim u As String = a.Trim().ToUpperInvariant()
        ' SBB4 must be tested before BB4 because it contains BB4; in the other order, SBB4 would
        ' map to 2 instead of 3. Unrecognised text gives index 0.
        If u.Contains("SBB4") Then Return 3
        If u.Contains("BB4") Then Return 2
        If u.Contains("C4") Then Return 1
        Return 0
    End Function

    Private Shared Function NormalizeConeSize(cs As String) As String
        Dim s As String = cs.Trim()
        If s = "" Then Return ""
        ' Adds an inch mark when missing, so 6.5 becomes 6.5" and matches the built-in names.
        ' Blank input stays blank.
        If Not s.EndsWith(""""c) Then s &= """"
        Return s
    End Function

End Class
