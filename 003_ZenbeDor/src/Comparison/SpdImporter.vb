Imports System.IO
Imports ZenbeDor.Data

Namespace Comparison
Public Class SpdImporter

    Const InToMm As Double = 25.4

    ''' <summary>
    ''' Reads values by fixed token position and converts lengths to mm. Failures are reported
    ''' through LoadError and IsValid rather than thrown. The wire and magnet lookups run only when
    ''' their optional sources are passed in.
    ''' </summary>
    Public Shared Function Load(filePath         As String,
                                Optional wireDb  As WireDatabase = Nothing,
                                Optional dbMagnetNames As IEnumerable(Of String) = Nothing
                               ) As SpdDesign
        Dim d As New SpdDesign()
        Try
            If Not File.Exists(filePath) Then
                d.LoadError = "File not found: " & filePath
                Return d
            End If

            ' Read all lines, splitting on stray CR/LF characters and skipping empty entries
            Dim tokens As New List(Of String)
            ' ReadAllLines already splits on CR and LF, so the inner split mainly drops blank
            ' lines. A blank line yields no token, so positions count non-blank lines only.
            For Each line In File.ReadAllLines(filePath, System.Text.Encoding.Latin1)
                For Each tok As String In line.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    ' Trimming happens before StripQ, so quotes surrounded by spaces are still
                    ' removed. Only one outer pair is stripped.
                    tokens.Add(StripQ(tok.Trim()))
                Next
            Next

            ' ── Shared across all geometries ────────────────────────────────
            d.DesignName  = Tok(tokens, 1)
            d.Geometry    = NormGeom(Tok(tokens, 4))
            ' A missing token gives an empty name. Spaces become underscores, so "AWG Round.wir"
            ' turns into "AWG_Round".
            d.WireFileName   = Path.GetFileNameWithoutExtension(Tok(tokens, 12)).Trim().Replace(" ", "_")
            d.WireAWGOrSize  = Dbl(tokens, 14)

            ' Units table: Tk20 = unit for Tk21-23 (first-pole), Tk26 = Tk27-29 (magnet),
            ' Tk32 = Tk33-36 (back plate)
            Dim fpUnit As String = Tok(tokens, 20)
            Dim mgUnit As String = Tok(tokens, 26)
            Dim bpUnit As String = Tok(tokens, 32)

            ' Only the first-pole unit is kept for display, even though the magnet and back-plate
            ' blocks carry their own units.
            d.SourceUnits = fpUnit

            ' ── Pole / structural ───────────────────────────────────────────
            d.FPOD = Mm(Dbl(tokens, 21), fpUnit)
            d.FPTH = Mm(Dbl(tokens, 22), fpUnit)
            d.FPID = Mm(Dbl(tokens, 23), fpUnit)

            ' If the converted Tk7 exceeds FPID, the raw Tk7 value is taken as VCID.
            Dim rawTk7 As Double = Dbl(tokens, 7)
            Dim tk7mm  As Double = Mm(rawTk7, fpUnit)
            ' Worked case with unit "(in)" and FPID = 20 mm: a raw 25 converts to 635, which is
            ' more than 20, so VCID = 25. A raw 0.7 converts to 17.78, so VCID = 17.78. When FPID
            ' is 0, the converted value is always used.
            If d.FPID > 0 AndAlso tk7mm > d.FPID Then
                d.VCID = rawTk7
            Else
                d.VCID = tk7mm
            End If
            d.WindingHeight = Mm(Dbl(tokens, 17), fpUnit)

            ' Magnet block (Tk27-29, units Tk26-derived)
            d.MGOD = Mm(Dbl(tokens, 27), mgUnit)
            d.MGTH = Mm(Dbl(tokens, 28), mgUnit)
            d.MGID = Mm(Dbl(tokens, 29), mgUnit)

            ' Back plate block (Tk33-36, units Tk32-derived)
            d.BPOD = Mm(Dbl(tokens, 33), bpUnit)
            d.BPTH = Mm(Dbl(tokens, 34), bpUnit)
            d.PPEX = Mm(Dbl(tokens, 35), bpUnit)
            d.VHID = Mm(Dbl(tokens, 36), bpUnit)
            d.PPOD = d.VCID   ' pressplate OD is not in .spd — always equals vcid

            ' ── Cone (Tk37-45, units Tk39) and spider (Tk46-51, units Tk48) ──
            ' Sd is held in m² and the weights in g; the spider deflection is a length.
            d.ConeDB = Tok(tokens, 37)
            d.ConePartNumber = Tok(tokens, 38)
            d.ConeSize = Tok(tokens, 40)
            d.ConeSd = Dbl(tokens, 41)
            d.ConeFo = Dbl(tokens, 44)
            d.ConeEdgeWeight = Dbl(tokens, 45)
            d.SpiderDB = Tok(tokens, 46)
            d.SpiderPartNumber = Tok(tokens, 47)
            d.SpiderDeflection = Mm(Dbl(tokens, 49), Tok(tokens, 48))
            d.SpiderDeflectionWeight = Dbl(tokens, 50)
            d.MiscWeight = Dbl(tokens, 51)

            ' ── Materials ───────────────────────────────────────────────────
            d.MagnetMaterialSpd = Tok(tokens, 53)
            d.MagnetMaterial    = d.MagnetMaterialSpd
            d.SteelMaterial     = Tok(tokens, 54)

            ' ── Target flux density and actual voice coil length ─────────────
            d.VB6_Bg = Dbl(tokens, 56)
            d.VB6_BL = Dbl(tokens, 57)

            ' ── Wire database lookup ─────────────────────────────────────────
            If wireDb IsNot Nothing AndAlso d.WireAWGOrSize > 0 Then
                Dim entry = wireDb.LookupFromSpd(d.WireFileName, d.WireAWGOrSize)
                If entry IsNot Nothing Then
                    d.WireOD_mm          = entry.OD_mm
                    d.WireResOhmPerKm    = entry.ResistanceOhmPerKm
                    d.WireIsMetric       = entry.IsMetric
                    d.WireMaterial       = entry.Material
                Else
                    d.WireWarning = $"'{d.WireFileName}' size={d.WireAWGOrSize} not found in wire database"
                End If
            End If

            ' ── Magnet material name resolution ──────────────────────────────
            If dbMagnetNames IsNot Nothing AndAlso d.MagnetMaterialSpd <> "" Then
                Dim result = MagnetMaterialMapper.Lookup(d.MagnetMaterialSpd, dbMagnetNames)
                d.MagnetMaterialDb = result.DatabaseName
                d.MagnetMatchType  = result.MatchType
                d.MagnetWarning    = result.WarningMessage
                ' A fuzzy or exact match replaces the display name. With no match, MagnetMaterial
                ' keeps the raw name and MagnetWarning carries the reason.
                If result.DatabaseName <> "" Then d.MagnetMaterial = result.DatabaseName
            End If

            d.IsValid = True

        Catch ex As Exception
            ' Fields assigned before the failure keep their values, so callers must check IsValid
            ' rather than trust partly filled dimensions.
            d.LoadError = "Parse error: " & ex.Message
        End Try

        Return d
    End Function

    ' ── Token helpers ────────────────────────────────────────────────────

    Private Shared Function Tok(t As List(Of String), i As Integer) As String
        ' An out-of-range index returns "" instead of throwing, so a short file just leaves the
        ' later fields empty or zero.
        If i < 0 OrElse i >= t.Count Then Return ""
        Return t(i).Trim()
    End Function

    Private Shared Function Dbl(t As List(Of String), i As Integer) As Double
        Dim v As Double = 0
        ' When TryParse fails, v is left at 0. The invariant culture keeps "." as the decimal
        ' point whatever the machine locale is.
        Double.TryParse(Tok(t, i), System.Globalization.NumberStyles.Any,
                        System.Globalization.CultureInfo.InvariantCulture, v)
        Return v
    End Function

    Private Shared Function StripQ(s As String) As String
        If s.Length >= 2 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
            Return s.Substring(1, s.Length - 2)
        End If
        Return s
    End Function

    ' ── Unit conversion ───────────────────────────────────────────────────

    Private Shared Function Mm(v As Double, units As String) As Double
        ' This is a substring test, so any unit text containing "in" in any case is scaled: 1.5
        ' with "(in)" becomes 38.1 mm. "(mm)" or an empty unit is returned unchanged.
        If units.IndexOf("in", StringComparison.OrdinalIgnoreCase) >= 0 Then Return v * InToMm
        Return v
    End Function

    ' Normalise SPD geometry string to FenneLio internal name
    Private Shared Function NormGeom(s As String) As String
        ' Lower-casing first makes "T-Pole" and "TPOLE" both map to "TPole".
        Select Case s.ToLower().Trim()
            Case "tpole", "t-pole", "t pole" : Return "TPole"
            Case "cyoke", "c-yoke", "c yoke" : Return "CYoke"
            Case Else : Return "Standard"
        End Select
    End Function

End Class
End Namespace
