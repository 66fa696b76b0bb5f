Imports ZenbeDor.Data

Namespace Data

''' <summary>
''' Result of looking up a magnet material name against an in-memory database.
''' </summary>
Public Class MagnetLookupResult
    ''' <summary>
    ''' Holds the name to use from the database, or the alias target when that target is absent from
    ''' the database. It stays empty when the input is blank or nothing matched.
    ''' </summary>
    Public Property DatabaseName As String = ""
    ''' <summary>
    ''' One of "Exact", "Alias", "Fuzzy" or "NotFound". It stays empty only when the input name was
    ''' null or whitespace.
    ''' </summary>
    Public Property MatchType As String = ""
    ''' <summary>
    ''' Empty for a clean exact or alias hit. Otherwise it holds text explaining why the match needs
    ''' checking.
    ''' </summary>
    Public Property WarningMessage As String = ""
End Class

''' <summary>
''' Maps SPD file magnet names to actual FenneLio database entry names.
''' </summary>
Public Module MagnetMaterialMapper

    ' SPD name (case-insensitive) → database name
    Private ReadOnly _map As Dictionary(Of String, String) = BuildMap()

    ''' <summary>
    ''' Look up an SPD material name in the provided DB list.
    ''' Search order: exact match → alias table → fuzzy contains.
    ''' </summary>
    Public Function Lookup(spdName As String, dbNames As IEnumerable(Of String)) As MagnetLookupResult
        Dim result As New MagnetLookupResult()
        ' A blank name returns an all-empty result with no warning, so callers cannot tell it
        ' apart from a skipped lookup by MatchType alone.
        If String.IsNullOrWhiteSpace(spdName) Then Return result

        ' The trimmed name is used for every step and in every warning, so padding in the imported
        ' file never blocks a match.
        Dim query = spdName.Trim()
        ' The names are copied to an array once, because they are searched up to three times. A
        ' null list behaves like an empty database, so only the alias step can still give a name.
        Dim names = If(dbNames IsNot Nothing, dbNames.ToArray(), Array.Empty(Of String)())

        ' 1. Exact match (case-insensitive)
        Dim exact = names.FirstOrDefault(Function(n) String.Equals(n, query, StringComparison.OrdinalIgnoreCase))
        ' Exact runs before the alias table, so a database entry spelled like the import (for
        ' example "N35") is kept rather than remapped to "NdFeB N35".
        If exact IsNot Nothing Then
            result.DatabaseName = exact
            result.MatchType = "Exact"
            Return result
        End If

        ' 2. Alias / substitution table
        Dim alias_ As String = Nothing
        ' Keys are compared case-insensitively, so "c-8b" finds the "C-8B" row and yields "C8B".
        If _map.TryGetValue(query, alias_) Then
            Dim found = names.FirstOrDefault(Function(n) String.Equals(n, alias_, StringComparison.OrdinalIgnoreCase))
            ' The database's own spelling is returned rather than the table's, so the casing
            ' matches the stored entry.
            If found IsNot Nothing Then
                result.DatabaseName = found
                result.MatchType = "Alias"
                Return result
            Else
                ' The alias target is still returned, with a warning, so the caller gets the
                ' intended name even when this database lacks it.
                result.DatabaseName = alias_
                result.MatchType = "Alias"
                result.WarningMessage = $"Alias target '{alias_}' not found in database"
                Return result
            End If
        End If

        ' 3. Fuzzy contains (either direction)
        Dim fuzzy = names.FirstOrDefault(Function(n) n.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                     query.IndexOf(n, StringComparison.OrdinalIgnoreCase) >= 0)
        ' The first name in database order that contains the query, or is contained in it, wins.
        ' For example, "N42" with "NdFeB N42" in the database matches here because the table has
        ' no "N42" key.
        If fuzzy IsNot Nothing Then
            result.DatabaseName = fuzzy
            result.MatchType = "Fuzzy"
            result.WarningMessage = $"'{query}' fuzzy-matched to '{fuzzy}' — verify"
            Return result
        End If

        ' DatabaseName stays empty here, so callers must check MatchType before using it.
        result.MatchType = "NotFound"
        result.WarningMessage = $"Magnet '{query}' not found in database"
        Return result
    End Function

    ''' <summary>SPD name (case-insensitive) → FenneLio database name.</summary>
    Private Function BuildMap() As Dictionary(Of String, String)
        ' Each key is an import spelling and each value a database name. Several spellings share
        ' one target, such as "Ceramic 8", "C-8" and "Fer3", which all give "C8".
        Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From { ' ── SmCo ──────────────────────────────────────────────────────────────
            {"SmCo 20 MGOe", "SmCo5 Grade 20"},
            {"SmCo 24 MGOe", "SmCo5 Grade 24"},
            {"SmCo 27 MGOe", "Sm2Co17 Grade 26H"}, ' ── NdFeB ─────────────────────────────────────────────────────────────
            {"N30", "NdFeB N30SH"},
            {"N32", "NdFeB 32 MGOe"},
            {"N33", "NdFeB N33H"},
            {"N35", "NdFeB N35"},
            {"N37", "NdFeB N37"},
            {"Nd40", "NdFeB N40"},
            {"Nd50", "NdFeB N50"}, ' ── Ceramics (numeric form — "Ceramic 5") ────────────────────────────
            {"Ceramic 1",  "C1"},
            {"Ceramic 5",  "C5"},
            {"Ceramic 7",  "C7"},
            {"Ceramic 8",  "C8"},
            {"Ceramic 8A", "C8"},
            {"Ceramic 8B", "C8B"},
            {"Ceramic 9",  "C9"},
            {"Ceramic 12", "C12"}, ' ── Ceramics (dash form — "C-8B") ───────────────────────────────────
            {"C-1",   "C1"},
            {"C-5",   "C5"},
            {"C-7",   "C7"},
            {"C-8",   "C8"},
            {"C-8A",  "C8"},
            {"C-8B",  "C8B"},
            {"C-9",   "C9"},
            {"C-10",  "Y33H"},
            {"C-11",  "Y34"},
            {"C-12",  "C12"}, ' ── Ceramics (codeword forms) ────────────────────────────────────────
            {"C10", "Y33H"},
            {"C11", "Y34"}, ' ── Other ceramics ────────────────────────────────────────────────────
            {"Y30BH-1",  "Y30H-1"},
            {"Y30BH-2",  "Y30H-2"},
            {"Y26H-2",   "C7"},
            {"Y33",      "C8B"}, ' ── Feroba / Fer ──────────────────────────────────────────────────────
            {"Feroba2", "C5"},
            {"Feroba3", "C8"},
            {"Fer2",    "C5"},
            {"Fer3",    "C8"},
            {"HF26/18", "C5"},
            {"HF26-18", "C5"}
        }
    End Function

End Module

End Namespace
