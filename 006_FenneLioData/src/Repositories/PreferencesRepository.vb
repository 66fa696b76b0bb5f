Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Reads and writes key/value application preferences stored in the
    ''' AppPreferences table.
    '''
    ''' Follows the same SqliteConnection pattern used by every other repository
    ''' in this project (GetConnection() -> Open() -> Using cmd -> Dispose()).
    ''' </summary>
    Public Class PreferencesRepository
        ''' <summary>
        ''' Only the context is kept; each method asks it for a fresh connection, opens it and
        ''' disposes it in a Using block, so no connection outlives a single call.
        ''' </summary>
        Private ReadOnly _context As DatabaseContext

        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        ''' <summary>
        ''' Typed connection helper.
        ''' </summary>
        Private Function GetConnection() As Microsoft.Data.Sqlite.SqliteConnection
            Return _context.GetConnection()
        End Function

        ''' <summary>
        ''' Returns the string value for <paramref name="key"/>, or
        ''' <paramref name="defaultValue"/> when the key is absent.
        ''' </summary>
        Public Function GetValue(key As String, Optional defaultValue As String = "") As String
            ' Any failure, such as a missing table or a database that cannot be opened, is
            ' swallowed and yields defaultValue, so callers cannot tell a read error from an
            ' absent key.
            Try
                Using conn = GetConnection()
                    conn.Open()
                    Using cmd As New SqliteCommand(
                        "SELECT PrefValue FROM AppPreferences WHERE PrefKey = @k LIMIT 1", conn)
                        cmd.Parameters.AddWithValue("@k", key)
                        Dim result = cmd.ExecuteScalar()
                        ' A missing row gives Nothing from ExecuteScalar and a stored NULL gives
                        ' DBNull; both map to defaultValue.
                        If result Is Nothing OrElse result Is DBNull.Value Then
                            Return defaultValue
                        End If
                        Return Convert.ToString(result)
                    End Using
                End Using
            Catch
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Returns the double value for <paramref name="key"/>, or
        ''' <paramref name="defaultValue"/> when absent or non-numeric.
        ''' </summary>
        Public Function GetDouble(key As String, defaultValue As Double) As Double
            ' Passing Nothing as the default separates an absent key or read error from a stored
            ' string, so only a present value is parsed; an empty or non-numeric value also falls
            ' through to defaultValue.
            Dim raw As String = GetValue(key, Nothing)
            Dim d As Double
            If raw IsNot Nothing AndAlso Double.TryParse(raw, d) Then
                Return d
            End If
            Return defaultValue
        End Function

        ''' <summary>
        ''' Returns the operator-configured clearance schedule as an
        ''' ascending list of (diameter, radial gap) pairs.
        ''' Falls back to the default schedule when the
        ''' stored value is absent or has fewer than 2 entries (the minimum
        ''' required to define a linear segment).
        ''' </summary>
        Public Function GetClearanceSchedule() As List(Of Double())
            ' Invalid entries are dropped during parsing, so this counts only usable pairs: a
            ' stored "50:0.3;abc" leaves one pair and the defaults are returned, while
            ' "50:0.3;25:0.1" returns {25, 0.1}, {50, 0.3}.
            Dim pairs As List(Of Double()) = ParseSchedule(
                GetValue("Clearance_Schedule", ""))
            If pairs.Count >= 2 Then Return pairs
            Return DefaultClearanceSchedule()
        End Function

        ''' <summary>
        ''' Serialises <paramref name="pairs"/> as
        ''' "d:gap;d:gap;..." and delegates to
        ''' SetValue("Clearance_Schedule", s, "Clearances").
        ''' </summary>
        Public Sub SetClearanceSchedule(pairs As List(Of Double()))
            ' Null arrays and arrays shorter than two elements are dropped, extra elements are
            ' ignored, and pairs are sorted by diameter so InterpolateClearance receives ascending
            ' order.
            Dim sorted As List(Of Double()) = pairs _
                .Where(Function(p) p IsNot Nothing AndAlso p.Length >= 2) _
                .OrderBy(Function(p) p(0)) _
                .ToList()

            Dim entries As New List(Of String)
            For Each p In sorted
                ' Invariant culture keeps a period as the decimal separator, matching the
                ' invariant parsing in ParseSchedule, so the value reads back the same under any
                ' locale.
                entries.Add(p(0).ToString(CultureInfo.InvariantCulture) & ":" &
                            p(1).ToString(CultureInfo.InvariantCulture))
            Next
            ' An empty list writes an empty string, which GetClearanceSchedule reads back as the
            ' default schedule.
            SetValue("Clearance_Schedule", String.Join(";", entries), "Clearances")
        End Sub

        ''' <summary>
        ''' Returns the default clearance schedule:
        ''' 25 -> 0.15, 50 -> 0.27, 75 -> 0.38, 100 -> 0.50
        ''' </summary>
        Public Shared Function DefaultClearanceSchedule() As List(Of Double())
            ' A new list of new arrays is built on every call, so a caller can change the result
            ' without affecting later calls.
            Dim defaults As New List(Of Double())
            defaults.Add(New Double() {25.0, 0.15})
            defaults.Add(New Double() {50.0, 0.27})
            defaults.Add(New Double() {75.0, 0.38})
            defaults.Add(New Double() {100.0, 0.5})
            Return defaults
        End Function

        ' -- private helpers -----------------------------------------------------------

        Private Shared Function ParseSchedule(raw As String) As List(Of Double())
            Dim result As New List(Of Double())
            ' Null, empty or whitespace-only input yields an empty list, which
            ' GetClearanceSchedule treats as absent.
            If String.IsNullOrWhiteSpace(raw) Then Return result
            Dim entries = raw.Split(";"c)
            For Each entry As String In entries
                Dim parts = entry.Split(":"c)
                Dim d, gap As Double
                ' An entry is kept only if it has exactly two parts that both parse as invariant
                ' floats, with a positive diameter and a non-negative gap; anything else, such as
                ' "x:1", "30:-0.2" or the empty entry after a trailing semicolon, is skipped
                ' silently.
                If parts.Length = 2 AndAlso
                   Double.TryParse(parts(0).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso
                   Double.TryParse(parts(1).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, gap) AndAlso
                   d > 0.0 AndAlso gap >= 0.0 Then
                    result.Add(New Double() {d, gap})
                End If
            Next
            ' Duplicate diameters are kept; OrderBy is stable, so they stay in stored order.
            Return result.OrderBy(Function(p) p(0)).ToList()
        End Function

        ''' <summary>
        ''' Returns linear interpolation of the clearance gap at diameter <paramref name="dia"/>
        ''' from the ascending <paramref name="schedule"/> (list of {d, gap} pairs).
        ''' Clamps to the first gap at or below the first diameter; to the last gap at or
        ''' above the last diameter. If the bracketing pair shares the same diameter,
        ''' the gap of the later entry is returned. Returns 0.0 if <paramref name="schedule"/>
        ''' is null or empty.
        ''' </summary>
        Public Shared Function InterpolateClearance(schedule As List(Of Double()),
                                                     dia As Double) As Double
            ' The schedule must already be ascending by diameter, as ParseSchedule and
            ' DefaultClearanceSchedule return it; the clamps and the loop below rely on that
            ' order.
            If schedule Is Nothing OrElse schedule.Count = 0 Then Return 0.0
            ' Below first breakpoint -> clamp to first gap
            If dia <= schedule.Item(0)(0) Then Return schedule.Item(0)(1)
            ' Above last breakpoint -> clamp to last gap
            Dim last As Double() = schedule.Item(schedule.Count - 1)
            If dia >= last(0) Then Return last(1)
            ' Find bracketing segment and interpolate
            For i As Integer = 1 To schedule.Count - 1
                ' The first breakpoint at or above dia closes the segment. With the default
                ' schedule and dia = 60, i = 2 (75) is chosen, giving 0.27 + (0.38 - 0.27) * (60 -
                ' 50) / (75 - 50) = 0.314.
                If dia <= schedule.Item(i)(0) Then
                    Dim d0 As Double = schedule.Item(i - 1)(0)
                    Dim g0 As Double = schedule.Item(i - 1)(1)
                    Dim d1 As Double = schedule.Item(i)(0)
                    Dim g1 As Double = schedule.Item(i)(1)
                    ' Avoids dividing by zero when two breakpoints share a diameter.
                    If d1 - d0 < 0.000001 Then Return g1
                    Return g0 + (g1 - g0) * (dia - d0) / (d1 - d0)
                End If
            Next
            Return last(1)
        End Function

        ''' <summary>
        ''' Upserts key/value into AppPreferences.
        ''' Pass an existing key to update the existing row.
        ''' </summary>
        Public Sub SetValue(key As String, value As String, Optional category As String = "")
            ' Unlike GetValue, errors here are not caught and reach the caller.
            Using conn = GetConnection()
                conn.Open()
                ' SQLite's ON CONFLICT(PrefKey) upsert needs a unique constraint on PrefKey; it
                ' inserts a new row or overwrites the value, category and timestamp of the
                ' existing one in one statement.
                Dim SQL As String =
                    "INSERT INTO AppPreferences (PrefKey, PrefValue, Category, ModifiedDate) " &
                    "VALUES (@k, @v, @c, datetime('now')) " &
                    "ON CONFLICT(PrefKey) DO UPDATE SET " &
                    "PrefValue = @v, Category = @c, ModifiedDate = datetime('now')"
                Using cmd As New SqliteCommand(SQL, conn)
                    cmd.Parameters.AddWithValue("@k", key)
                    ' A null value is stored as NULL, which GetValue then reports as absent; a
                    ' null category is stored as an empty string.
                    cmd.Parameters.AddWithValue("@v", If(CObj(value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@c", If(category, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class
End Namespace
