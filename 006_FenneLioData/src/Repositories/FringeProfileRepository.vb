Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports System.Collections.Generic
Namespace Repositories
    Public Class FringeProfileRepository


        ''' <summary>
        ''' Supplies the connections; every method asks it for a new connection and disposes it
        ''' inside a Using block, so no connection or transaction is shared between calls.
        ''' </summary>
        Private ReadOnly _dbContext As DatabaseContext

        Public Sub New(dbContext As DatabaseContext)
            _dbContext = dbContext
        End Sub

        ''' <summary>
        ''' Must run before any other method touches the database. IF NOT EXISTS makes repeat calls
        ''' harmless, and the single command object is reused for both statements, which run in
        ''' order on one connection.
        ''' </summary>
        Public Sub CreateTablesIfNotExist()

            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    ' The UNIQUE key is the full geometry plus saturation tuple, which is what
                    ' lets SaveProfile's INSERT OR REPLACE overwrite an existing grid point
                    ' instead of adding a duplicate row.
                    cmd.CommandText = "CREATE TABLE IF NOT EXISTS FringeProfiles (" &
                        "    ID            INTEGER PRIMARY KEY AUTOINCREMENT," &
                        "    Topology      TEXT    NOT NULL DEFAULT 'Pancake'," &
                        "    FPTH_mm       REAL    NOT NULL," &
                        "    GapRatio      REAL    NOT NULL," &
                        "    PPEX_Ratio    REAL    NOT NULL," &
                        "    SatLevel_Pct  REAL    NOT NULL," &
                        "    ShaftOD_Ratio REAL    NOT NULL DEFAULT 1.0," &
                        "    IntGapB_T     REAL    NOT NULL," &
                        "    FP_Sat_Pct    REAL    NOT NULL," &
                        "    Pole_Sat_Pct  REAL    NOT NULL," &
                        "    BP_Sat_Pct    REAL    NOT NULL," &
                        "    ProfileData   BLOB    NOT NULL," &
                        "    CreatedAt     TEXT    NOT NULL," &
                        "    UNIQUE(Topology, FPTH_mm, GapRatio, PPEX_Ratio, SatLevel_Pct, ShaftOD_Ratio));"
                    cmd.ExecuteNonQuery()
                    ' The correction table is keyed on geometry plus the two saturation
                    ' percentages, with no shaft ratio and no overall saturation level, so a
                    ' multiplier applies to every shaft ratio of that geometry.
                    cmd.CommandText = "CREATE TABLE IF NOT EXISTS FringeSatCorrection (" &
                        "    ID            INTEGER PRIMARY KEY AUTOINCREMENT," &
                        "    Topology      TEXT    NOT NULL DEFAULT 'Pancake'," &
                        "    FPTH_mm       REAL    NOT NULL," &
                        "    GapRatio      REAL    NOT NULL," &
                        "    PPEX_Ratio    REAL    NOT NULL," &
                        "    FP_Sat_Pct    REAL    NOT NULL," &
                        "    Pole_Sat_Pct  REAL    NOT NULL," &
                        "    Multiplier    REAL    NOT NULL," &
                        "    CreatedAt     TEXT    NOT NULL," &
                        "    UNIQUE(Topology, FPTH_mm, GapRatio, PPEX_Ratio, FP_Sat_Pct, Pole_Sat_Pct));"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Uses the same tolerance window as GetProfile, so a True here means GetProfile with the
        ''' same arguments finds a row.
        ''' </summary>
        Public Function ProfileExists(topology As String, fpth_mm As Double, gapRatio As Double,
                                       ppexRatio As Double, satLevel_Pct As Double,
                                       Optional shaftODRatio As Double = 1.0) As Boolean
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    ' REAL columns are compared within a tolerance rather than with equality, so
                    ' stored values that differ from the request by round-off still match: 0.001
                    ' mm on thickness, 0.0001 on the two ratios, 0.1 on saturation percent and
                    ' 0.001 on shaft ratio.
                    cmd.CommandText = "SELECT COUNT(1) FROM FringeProfiles " &
                        "WHERE Topology=@t AND ABS(FPTH_mm-@f)<0.001 " &
                        "AND ABS(GapRatio-@g)<0.0001   AND ABS(PPEX_Ratio-@p)<0.0001 " &
                        "AND ABS(SatLevel_Pct-@s)<0.1   AND ABS(ShaftOD_Ratio-@sh)<0.001;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.Parameters.AddWithValue("@f", fpth_mm)
                    cmd.Parameters.AddWithValue("@g", gapRatio)
                    cmd.Parameters.AddWithValue("@p", ppexRatio)
                    cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                    cmd.Parameters.AddWithValue("@sh", shaftODRatio)
                    ' COUNT always returns one row, so ExecuteScalar yields a number even when
                    ' nothing matches.
                    Dim cnt As Long = Convert.ToInt64(cmd.ExecuteScalar())
                    Return cnt > 0L
                End Using
            End Using
        End Function


        Public Function CountProfiles(topology As String) As Integer
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(1) FROM FringeProfiles WHERE Topology=@t;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    ' SQLite returns COUNT as a 64-bit integer, and it is narrowed to Integer
                    ' here.
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End Function


        ''' <summary>
        ''' Writes one grid point. An existing row with exactly the same key tuple is replaced
        ''' whole, including its CreatedAt. Any exception, such as a missing table or a null profile
        ''' array, is swallowed and reported as False.
        ''' </summary>
        Public Function SaveProfile(topology As String,
                                    fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                    satLevel_Pct As Double,
                                    intGapB_T As Double,
                                    fp_Sat_Pct As Double, pole_Sat_Pct As Double, bp_Sat_Pct As Double,
                                    profileData As Double(),
                                    Optional shaftODRatio As Double = 1.0) As Boolean
            Try
                Using conn As SqliteConnection = _dbContext.GetNewConnection
                    conn.Open()
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.CommandText = "INSERT OR REPLACE INTO FringeProfiles " &
                            "(Topology, FPTH_mm, GapRatio, PPEX_Ratio, SatLevel_Pct, ShaftOD_Ratio, " &
                            " IntGapB_T, FP_Sat_Pct, Pole_Sat_Pct, BP_Sat_Pct, ProfileData, CreatedAt) " &
                            "VALUES (@t,@f,@g,@p,@s,@sh,@ig,@fp,@po,@bp,@dat,@cr);"
                        cmd.Parameters.AddWithValue("@t", topology)
                        cmd.Parameters.AddWithValue("@f", fpth_mm)
                        cmd.Parameters.AddWithValue("@g", gapRatio)
                        cmd.Parameters.AddWithValue("@p", ppexRatio)
                        cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                        cmd.Parameters.AddWithValue("@sh", shaftODRatio)
                        cmd.Parameters.AddWithValue("@ig", intGapB_T)
                        cmd.Parameters.AddWithValue("@fp", fp_Sat_Pct)
                        cmd.Parameters.AddWithValue("@po", pole_Sat_Pct)
                        cmd.Parameters.AddWithValue("@bp", bp_Sat_Pct)
                        ' The profile array is stored as raw doubles in a BLOB, eight bytes each,
                        ' and read back by BlobToDoubles.
                        cmd.Parameters.AddWithValue("@dat", DoublesToBlob(profileData))
                        ' CreatedAt is UTC text in a fixed, sortable format, and it is reset every
                        ' time a row is replaced.
                        cmd.Parameters.AddWithValue("@cr", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                        cmd.ExecuteNonQuery()
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Same replace-on-key behaviour as SaveProfile, but for a single multiplier. Failures also
        ''' return False instead of throwing.
        ''' </summary>
        Public Function SaveSatCorrection(topology As String,
                                          fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                          fp_Sat_Pct As Double, pole_Sat_Pct As Double,
                                          multiplier As Double) As Boolean
            Try
                Using conn As SqliteConnection = _dbContext.GetNewConnection
                    conn.Open()
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.CommandText = "INSERT OR REPLACE INTO FringeSatCorrection " &
                            "(Topology, FPTH_mm, GapRatio, PPEX_Ratio, FP_Sat_Pct, Pole_Sat_Pct, " &
                            "Multiplier, CreatedAt) " &
                            "VALUES (@t,@f,@g,@p,@fp,@po,@m,@cr);"
                        cmd.Parameters.AddWithValue("@t", topology)
                        cmd.Parameters.AddWithValue("@f", fpth_mm)
                        cmd.Parameters.AddWithValue("@g", gapRatio)
                        cmd.Parameters.AddWithValue("@p", ppexRatio)
                        cmd.Parameters.AddWithValue("@fp", fp_Sat_Pct)
                        cmd.Parameters.AddWithValue("@po", pole_Sat_Pct)
                        cmd.Parameters.AddWithValue("@m", multiplier)
                        cmd.Parameters.AddWithValue("@cr", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                        cmd.ExecuteNonQuery()
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Exact lookup with tolerance only, with no interpolation. Returns Nothing when no row
        ''' falls inside the window, and TriLinearAtShaftRatio relies on that to skip missing
        ''' corners.
        ''' </summary>
        Public Function GetProfile(topology As String,
                                   fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                   satLevel_Pct As Double,
                                   Optional shaftODRatio As Double = 1.0) As Double()
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT ProfileData FROM FringeProfiles " &
                        "WHERE Topology=@t AND ABS(FPTH_mm-@f)<0.001 " &
                        "AND ABS(GapRatio-@g)<0.0001   AND ABS(PPEX_Ratio-@p)<0.0001 " &
                        "AND ABS(SatLevel_Pct-@s)<0.1   AND ABS(ShaftOD_Ratio-@sh)<0.001 LIMIT 1;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.Parameters.AddWithValue("@f", fpth_mm)
                    cmd.Parameters.AddWithValue("@g", gapRatio)
                    cmd.Parameters.AddWithValue("@p", ppexRatio)
                    cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                    cmd.Parameters.AddWithValue("@sh", shaftODRatio)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            Return BlobToDoubles(CType(rdr("ProfileData"), Byte()))
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns the scalar results stored with a profile through ByRef arguments, with the same
        ''' matching rules as GetProfile.
        ''' </summary>
        Public Function GetProfileMeta(topology As String,
                                       fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                       satLevel_Pct As Double,
                                       ByRef intGapB_T As Double,
                                       ByRef fp_Sat_Pct As Double, ByRef pole_Sat_Pct As Double,
                                       Optional shaftODRatio As Double = 1.0) As Boolean
            ' The outputs are cleared first, so on a miss the caller sees zeros together with
            ' False instead of stale values.
            intGapB_T = 0.0 : fp_Sat_Pct = 0.0 : pole_Sat_Pct = 0.0
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT IntGapB_T, FP_Sat_Pct, Pole_Sat_Pct FROM FringeProfiles " &
                        "WHERE Topology=@t AND ABS(FPTH_mm-@f)<0.001 " &
                        "AND ABS(GapRatio-@g)<0.0001   AND ABS(PPEX_Ratio-@p)<0.0001 " &
                        "AND ABS(SatLevel_Pct-@s)<0.1   AND ABS(ShaftOD_Ratio-@sh)<0.001 LIMIT 1;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.Parameters.AddWithValue("@f", fpth_mm)
                    cmd.Parameters.AddWithValue("@g", gapRatio)
                    cmd.Parameters.AddWithValue("@p", ppexRatio)
                    cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                    cmd.Parameters.AddWithValue("@sh", shaftODRatio)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            intGapB_T = CDbl(rdr("IntGapB_T"))
                            fp_Sat_Pct = CDbl(rdr("FP_Sat_Pct"))
                            pole_Sat_Pct = CDbl(rdr("Pole_Sat_Pct"))
                            Return True
                        End If
                    End Using
                End Using
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Interpolation runs in order of cost. The saturation level is snapped to a stored level
        ''' and never interpolated. Tri-linear interpolation over thickness, gap ratio and PPEX
        ''' ratio is then done at the two stored shaft ratios that bracket the request, and the two
        ''' results are blended linearly. Returns Nothing when the topology has no profiles at the
        ''' snapped level.
        ''' </summary>
        Public Function GetInterpolatedProfile(topology As String,
                                               fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                               satLevel_Pct As Double,
                                               Optional shaftODRatio As Double = 1.0) As Double()
            ' If the topology has no stored levels, the request comes back unchanged, and the
            ' later queries then match only rows within 0.1 of it.
            Dim satSnapped As Double = SnapToNearestSatLevel(topology, satLevel_Pct)
            ' The list comes back sorted ascending, which BracketLo and BracketHi depend on.
            Dim odList As List(Of Double) = GetDistinctShaftODRatios(topology, satSnapped)
            If odList.Count = 0 Then Return Nothing

            ' Because the brackets clamp, a request outside the stored range collapses to the
            ' nearest end. For example, with stored ratios 0.5, 1.0 and 1.5, a request of 0.3
            ' gives od0 = od1 = 0.5, and a request of 1.2 gives 1.0 and 1.5.
            Dim od0 As Double = BracketLo(odList, shaftODRatio)    ' Lower bound per topology
            Dim od1 As Double = BracketHi(odList, shaftODRatio)    ' Upper bound per topology

            If Double.IsNaN(od0) AndAlso Double.IsNaN(od1) Then Return Nothing
            If Double.IsNaN(od0) Then od0 = od1        ' Below all -> clamp upper
            If Double.IsNaN(od1) Then od1 = od0        ' Above all -> clamp lower

            ' Step 3: Tri-linear interpolate at od0 and od1 separately
            Dim result0 As Double() = TriLinearAtShaftRatio(topology,
                                          fpth_mm, gapRatio, ppexRatio,
                                          satSnapped, od0)
            ' If the lower shaft ratio yields no interpolated profile, the upper one is returned
            ' on its own without blending. That result may itself be Nothing.
            If result0 Is Nothing Then Return TriLinearAtShaftRatio(topology,
                                          fpth_mm, gapRatio, ppexRatio,
                                          satSnapped, od1)

            ' When both brackets are the same stored ratio, whether from an exact hit or clamping,
            ' there is nothing to blend, and this also avoids dividing by zero below.
            If Math.Abs(od1 - od0) < 0.000000001 Then Return result0   ' Exact match or clamped

            Dim result1 As Double() = TriLinearAtShaftRatio(topology,
                                          fpth_mm, gapRatio, ppexRatio,
                                          satSnapped, od1)
            ' A missing upper result falls back to the lower one instead of failing the whole
            ' lookup.
            If result1 Is Nothing Then Return result0

            ' Step 4: Interpolate between two ShaftOD profiles
            Dim odFrac As Double = (shaftODRatio - od0) / (od1 - od0)
            odFrac = Math.Max(0.0, Math.Min(1.0, odFrac))

            ' The output is sized from result0, so result1 must hold at least as many values.
            ' Profiles at different shaft ratios are expected to share one length.
            Dim out As Double() = New Double(result0.Length - 1) {}
            For i As Integer = 0 To result0.Length - 1
                out(i) = result0(i) + odFrac * (result1(i) - result0(i))
            Next
            Return out
        End Function


        ''' <summary>
        ''' Works at one exact shaft ratio and the snapped saturation level. It reads the grid
        ''' coordinates there, brackets thickness, then brackets gap ratio separately within each
        ''' thickness and PPEX ratio within each (thickness, gap) pair. Up to eight corner profiles
        ''' are fetched, then blended by TriLinearInterpolate.
        ''' </summary>
        Private Function TriLinearAtShaftRatio(topology As String,
                                               fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                               satSnapped As Double,
                                               shaftODRatio As Double) As Double()
            ' Only coordinates are read here. Profile blobs are fetched later, one at a time, just
            ' for the chosen corners.
            Dim meta As List(Of MetaRow) = GetMetaRows(topology, satSnapped, shaftODRatio)
            If meta.Count = 0 Then Return Nothing

            ' Axis 1: FPTH bracket
            Dim fpthList = meta.Select(Function(r) r.FPTH_mm).Distinct().OrderBy(Function(v) v).ToList()
            Dim f0 As Double = BracketLo(fpthList, fpth_mm)
            Dim f1 As Double = BracketHi(fpthList, fpth_mm)
            If Double.IsNaN(f0) AndAlso Double.IsNaN(f1) Then Return Nothing
            If Double.IsNaN(f0) Then f0 = f1
            If Double.IsNaN(f1) Then f1 = f0

            ' Axis 2a/2b: GapRatio brackets per FPTH corner
            Dim gList0 = meta.Where(Function(r) Math.Abs(r.FPTH_mm - f0) < 0.001).Select(Function(r) r.GapRatio).Distinct().OrderBy(Function(v) v).ToList()
            Dim gList1 = meta.Where(Function(r) Math.Abs(r.FPTH_mm - f1) < 0.001).Select(Function(r) r.GapRatio).Distinct().OrderBy(Function(v) v).ToList()
            Dim g00 As Double = BracketLo(gList0, gapRatio)
            Dim g01 As Double = BracketHi(gList0, gapRatio)
            Dim g10 As Double = BracketLo(gList1, gapRatio)
            Dim g11 As Double = BracketHi(gList1, gapRatio)

            ' Axis 3: PPEX brackets at each corner
            Dim corners As New List(Of (f As Double, g As Double, p As Double, data As Double()))
            ' Distinct drops the repeated value when a bracket collapses, whether from clamping or
            ' an exact hit, so the same corner is not fetched and counted twice.
            For Each fpthV In {f0, f1}.Distinct()
                ' Comparing fpthV with f0 by equality is sound because both come from the same
                ' list of stored values.
                For Each gapV In {If(fpthV = f0, g00, g10), If(fpthV = f0, g01, g11)}.Distinct()
                    If Double.IsNaN(gapV) Then Continue For
                    Dim pList = meta.Where(Function(r) Math.Abs(r.FPTH_mm - fpthV) < 0.001 AndAlso Math.Abs(r.GapRatio - gapV) < 0.0001).Select(Function(r) r.PPEX_Ratio).Distinct().OrderBy(Function(v) v).ToList()
                    Dim pLo As Double = BracketLo(pList, ppexRatio)
                    Dim pHi As Double = BracketHi(pList, ppexRatio)
                    For Each pV As Double In {pLo, pHi}.Distinct()
                        If Double.IsNaN(pV) Then Continue For
                        ' Each corner is a separate GetProfile query with its own connection.
                        ' Corners whose profile cannot be read are skipped, and the remaining ones
                        ' still take part.
                        Dim d As Double() = GetProfile(topology, fpthV, gapV, pV, satSnapped, shaftODRatio)
                        If d IsNot Nothing Then corners.Add((fpthV, gapV, pV, d))
                    Next
                Next
            Next
            If corners.Count = 0 Then Return Nothing
            ' A single surviving corner is returned as is, without weighting.
            If corners.Count = 1 Then Return corners(0).data

            Return TriLinearInterpolate(corners, fpth_mm, gapRatio, ppexRatio, f0, f1)
        End Function

        ''' <summary>
        ''' Looks up the stored multipliers for one geometry, with tolerance matching and no
        ''' interpolation over geometry, then interpolates only over the pair of saturation
        ''' percentages. Returns 1.0, a neutral multiplier, when nothing is stored or when any
        ''' exception occurs.
        ''' </summary>
        Public Function GetSatCorrectionMultiplier(topology As String,
                                                   fpth_mm As Double, gapRatio As Double, ppexRatio As Double,
                                                   fp_Sat_Pct As Double, pole_Sat_Pct As Double) As Double
            Try
                Using conn As SqliteConnection = _dbContext.GetNewConnection
                    conn.Open()
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.CommandText = "SELECT FP_Sat_Pct, Pole_Sat_Pct, Multiplier FROM FringeSatCorrection " &
                            "WHERE Topology=@t AND ABS(FPTH_mm-@f)<0.001  " &
                            " AND ABS(GapRatio-@g)<0.0001 AND ABS(PPEX_Ratio-@p)<0.0001 " &
                            "ORDER BY FP_Sat_Pct, Pole_Sat_Pct;"
                        cmd.Parameters.AddWithValue("@t", topology)
                        cmd.Parameters.AddWithValue("@f", fpth_mm)
                        cmd.Parameters.AddWithValue("@g", gapRatio)
                        cmd.Parameters.AddWithValue("@p", ppexRatio)
                        Dim rows As New List(Of (fSat As Double, pSat As Double, mult As Double))
                        Using rdr As SqliteDataReader = cmd.ExecuteReader()
                            While rdr.Read()
                                rows.Add((CDbl(rdr("FP_Sat_Pct")), CDbl(rdr("Pole_Sat_Pct")), CDbl(rdr("Multiplier"))))
                            End While
                        End Using
                        If rows.Count = 0 Then Return 1.0
                        Return BilinearSatInterp(rows, fp_Sat_Pct, pole_Sat_Pct)
                    End Using
                End Using
            Catch
                Return 1.0
            End Try
        End Function

        ''' <summary>
        ''' Deletion is scoped to one topology and leaves the saturation corrections alone.
        ''' DeleteAllSatCorrections clears those separately.
        ''' </summary>
        Public Sub DeleteAllProfiles(topology As String)
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM FringeProfiles WHERE Topology=@t;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Sub DeleteAllSatCorrections(topology As String)
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM FringeSatCorrection WHERE Topology=@t;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Holds only the three geometry coordinates of a stored profile. This keeps the grid scan
        ''' light, because profile data is loaded only for the corners actually used.
        ''' </summary>
        Private Structure MetaRow
            Public FPTH_mm As Double
            Public GapRatio As Double
            Public PPEX_Ratio As Double
        End Structure

        ''' <summary>
        ''' Returns every grid point at one saturation level and one shaft ratio, sorted by
        ''' thickness, then gap, then PPEX. The sort gives the Distinct lists built by the caller a
        ''' stable order.
        ''' </summary>
        Private Function GetMetaRows(topology As String, satLevel_Pct As Double, shaftODRatio As Double) As List(Of MetaRow)
            Dim result As New List(Of MetaRow)
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT FPTH_mm, GapRatio, PPEX_Ratio FROM FringeProfiles " &
                        "WHERE Topology=@t AND ABS(SatLevel_Pct-@s)<0.1   AND ABS(ShaftOD_Ratio-@sh)<0.001 ORDER BY FPTH_mm, GapRatio, PPEX_Ratio;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                    cmd.Parameters.AddWithValue("@sh", shaftODRatio)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            result.Add(New MetaRow With {
                                .FPTH_mm = CDbl(rdr("FPTH_mm")),
                                .GapRatio = CDbl(rdr("GapRatio")),
                                .PPEX_Ratio = CDbl(rdr("PPEX_Ratio"))
                            })
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Only the saturation level filters this list, so a ratio appears if any geometry was
        ''' stored with it, even if the requested geometry was not.
        ''' </summary>
        Private Function GetDistinctShaftODRatios(topology As String, satLevel_Pct As Double) As List(Of Double)
            Dim result As New List(Of Double)
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT DISTINCT ShaftOD_Ratio FROM FringeProfiles " &
                        "WHERE Topology=@t AND ABS(SatLevel_Pct-@s)<0.1 " &
                        "ORDER BY ShaftOD_Ratio;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    cmd.Parameters.AddWithValue("@s", satLevel_Pct)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            result.Add(CDbl(rdr("ShaftOD_Ratio")))
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Picks the stored level closest to the request. With levels 50, 80 and 100 and a request
        ''' of 70, the distances are 20, 10 and 30, so 80 is used. On a tie the lower level wins,
        ''' because the list is ascending and OrderBy is stable.
        ''' </summary>
        Private Function SnapToNearestSatLevel(topology As String, satLevel_Pct As Double) As Double
            Dim levels As New List(Of Double)
            Using conn As SqliteConnection = _dbContext.GetNewConnection
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT DISTINCT SatLevel_Pct FROM FringeProfiles WHERE Topology=@t ORDER BY SatLevel_Pct;"
                    cmd.Parameters.AddWithValue("@t", topology)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            levels.Add(CDbl(rdr("SatLevel_Pct")))
                        End While
                    End Using
                End Using
            End Using
            If levels.Count = 0 Then Return satLevel_Pct
            Return levels.OrderBy(Function(v) Math.Abs(v - satLevel_Pct)).First()
        End Function

        ''' <summary>
        ''' Expects the list in ascending order. Returns the largest value at or below the target,
        ''' allowing 0.0001 of slack so round-off still counts as a hit. If every value lies above
        ''' the target, it clamps to the smallest value. NaN is returned only for an empty list.
        ''' </summary>
        Private Shared Function BracketLo(vals As List(Of Double), target As Double) As Double
            If vals.Count = 0 Then Return Double.NaN
            Dim below = vals.Where(Function(x) x <= target + 0.0001).ToList()
            If below.Count = 0 Then Return vals.First()
            Return below.Last()
        End Function

        ''' <summary>
        ''' The mirror of BracketLo. Returns the smallest value at or above the target within
        ''' 0.0001, and clamps to the largest value when the target lies above them all. For values
        ''' 2, 3 and 4, a target of 3.5 gives 4 and a target of 5 gives 4.
        ''' </summary>
        Private Shared Function BracketHi(vals As List(Of Double), target As Double) As Double
            If vals.Count = 0 Then Return Double.NaN
            Dim above = vals.Where(Function(x) x >= target - 0.0001).ToList()
            If above.Count = 0 Then Return vals.Last()
            Return above.First()
        End Function

        ''' <summary>
        ''' Collapses the gap and PPEX axes inside each thickness group through BiInterpolate, then
        ''' blends linearly between the lowest and highest thickness. A single thickness group is
        ''' returned directly.
        ''' </summary>
        Private Function TriLinearInterpolate(corners As List(Of (f As Double, g As Double, p As Double, data As Double())),
                                               fpth As Double, gr As Double, pr As Double,
                                               f0 As Double, f1 As Double) As Double()
            ' The output length comes from the first corner, so all corner profiles are assumed to
            ' have the same number of values.
            Dim nVals As Integer = corners(0).data.Length
            Dim byF = corners.GroupBy(Function(c) c.f).ToList()
            Dim fPairs As New List(Of (f As Double, data As Double()))
            For Each ff In byF
                fPairs.Add((ff.Key, BiInterpolate(ff.ToList(), gr, pr, nVals)))
            Next
            If fPairs.Count = 1 Then
                Return fPairs(0).data
            End If
            Dim lo = fPairs.OrderBy(Function(s) s.f).First()
            Dim hi = fPairs.OrderByDescending(Function(s) s.f).First()
            ' Example: slices at 2.0 and 3.0 with a request of 2.5 give fFrac 0.5. Coinciding
            ' slices give 0 so that nothing is divided by zero. Clamping to the range 0 to 1 stops
            ' extrapolation beyond the stored ends.
            Dim fFrac As Double = If(Math.Abs(hi.f - lo.f) < 0.000000001, 0.0, (fpth - lo.f) / (hi.f - lo.f))
            fFrac = Math.Max(0.0, Math.Min(1.0, fFrac))
            Dim out As Double() = New Double(nVals - 1) {}
            For i As Integer = 0 To nVals - 1
                out(i) = lo.data(i) + fFrac * (hi.data(i) - lo.data(i))
            Next
            Return out
        End Function

        ''' <summary>
        ''' Within one thickness slice, reduces each gap group along PPEX through InterpPP, then
        ''' blends between the lowest and highest gap values. The groups are sorted by gap key, so
        ''' First and Last are the two ends.
        ''' </summary>
        Private Function BiInterpolate(corners As List(Of (f As Double, g As Double, p As Double, data As Double())),
                                        gr As Double, pr As Double, n As Integer) As Double()
            Dim byG = corners.GroupBy(Function(c) c.g).OrderBy(Function(g) g.Key).ToList()
            Dim gPairs As New List(Of (g As Double, data As Double()))
            For Each gg In byG
                gPairs.Add((gg.Key, InterpPP(gg.ToList(), pr, n)))
            Next
            If gPairs.Count = 1 Then
                Return gPairs(0).data
            End If
            Dim lo = gPairs.First()
            Dim hi = gPairs.Last()
            ' Same pattern as the other axes. For example, gaps 0.1 and 0.3 with a request of 0.15
            ' give gFrac 0.25, clamped to the range 0 to 1 and set to 0 when the two gaps
            ' coincide.
            Dim gFrac As Double = If(Math.Abs(hi.g - lo.g) < 0.000000001, 0.0, (gr - lo.g) / (hi.g - lo.g))
            gFrac = Math.Max(0.0, Math.Min(1.0, gFrac))
            Dim out As Double() = New Double(n - 1) {}
            For i As Integer = 0 To n - 1
                out(i) = lo.data(i) + gFrac * (hi.data(i) - lo.data(i))
            Next
            Return out
        End Function

        ''' <summary>
        ''' Linear blend along PPEX between the corners with the smallest and largest PPEX ratio. A
        ''' group never holds more than the two bracket corners, because that is all
        ''' TriLinearAtShaftRatio fetches.
        ''' </summary>
        Private Function InterpPP(corners As List(Of (f As Double, g As Double, p As Double, data As Double())),
                                   pr As Double, n As Integer) As Double()
            If corners.Count = 1 Then Return corners(0).data
            Dim lo = corners.OrderBy(Function(c) c.p).First()
            Dim hi = corners.OrderByDescending(Function(c) c.p).First()
            ' For example, PPEX 1.0 and 2.0 with a request of 1.25 give w 0.25. The clamp keeps
            ' the result between the two stored profiles.
            Dim w As Double = If(Math.Abs(hi.p - lo.p) < 0.000000001, 0.0, (pr - lo.p) / (hi.p - lo.p))
            w = Math.Max(0.0, Math.Min(1.0, w))
            Dim out As Double() = New Double(n - 1) {}
            For i As Integer = 0 To n - 1
                out(i) = lo.data(i) + w * (hi.data(i) - lo.data(i))
            Next
            Return out
        End Function

        ''' <summary>
        ''' Brackets the flux-path saturation among the stored values, interpolates along pole
        ''' saturation at each of the two bracket values, then blends the two results linearly.
        ''' </summary>
        Private Function BilinearSatInterp(rows As List(Of (fSat As Double, pSat As Double, mult As Double)),
                                            fp_Sat As Double, pole_Sat As Double) As Double
            Dim fVals = rows.Select(Function(r) r.fSat).Distinct().OrderBy(Function(v) v).ToList()
            Dim fLo = BracketLo(fVals, fp_Sat)
            Dim fHi = BracketHi(fVals, fp_Sat)
            If Double.IsNaN(fLo) Then fLo = fHi
            If Double.IsNaN(fHi) Then fHi = fLo
            ' This is reached only when there are no saturation values at all. The caller already
            ' returns early on empty rows, so here it only guards the arithmetic.
            If Double.IsNaN(fLo) Then Return 1.0
            ' Rows are grouped by flux-path saturation within 0.1, matching the tolerance used for
            ' saturation percentages elsewhere.
            Dim mLo As Double = InterpPoleSat(rows.Where(Function(r) Math.Abs(r.fSat - fLo) < 0.1).ToList(), pole_Sat)
            Dim mHi As Double = InterpPoleSat(rows.Where(Function(r) Math.Abs(r.fSat - fHi) < 0.1).ToList(), pole_Sat)
            ' Example: stored flux-path saturation 30 and 40 with a request of 35 give wF 0.5, so
            ' the result lies midway between the two pole-interpolated multipliers.
            Dim wF As Double = If(Math.Abs(fHi - fLo) < 0.000000001, 0.0, (fp_Sat - fLo) / (fHi - fLo))
            wF = Math.Max(0.0, Math.Min(1.0, wF))
            Return mLo + wF * (mHi - mLo)
        End Function

        ''' <summary>
        ''' Interpolates the multiplier along pole saturation within one flux-path slice. It returns
        ''' 1.0 for an empty slice and the single stored value when there is only one.
        ''' </summary>
        Private Function InterpPoleSat(rows As List(Of (fSat As Double, pSat As Double, mult As Double)),
                                        pole_Sat As Double) As Double
            If rows.Count = 0 Then Return 1.0
            If rows.Count = 1 Then Return rows(0).mult
            Dim sorted As List(Of (fSat As Double, pSat As Double, mult As Double)) = rows.OrderBy(Function(r) r.pSat).ToList()
            ' The bracket rows are chosen with 0.1 of slack. With stored pole saturation 20 and 40
            ' and a request of 25, lo is 20 and hi is 40, so w is 0.25.
            Dim lo = sorted.LastOrDefault(Function(r) r.pSat <= pole_Sat + 0.1)
            Dim hi = sorted.FirstOrDefault(Function(r) r.pSat >= pole_Sat - 0.1)

            ' LastOrDefault and FirstOrDefault yield the tuple's default when no row qualifies.
            ' These checks then fall back to the other bracket's multiplier instead of blending
            ' with an empty row.
            If lo.Equals(Nothing) Then Return hi.mult
            If hi.Equals(Nothing) Then Return lo.mult
            Dim w As Double = If(Math.Abs(hi.pSat - lo.pSat) < 0.000000001, 0.0, (pole_Sat - lo.pSat) / (hi.pSat - lo.pSat))
            w = Math.Max(0.0, Math.Min(1.0, w))
            Return lo.mult + w * (hi.mult - lo.mult)
        End Function

        ''' <summary>
        ''' Packs each double as eight bytes in the machine's byte order, placing value i at offset
        ''' i*8. An empty array gives an empty blob.
        ''' </summary>
        Private Shared Function DoublesToBlob(values As Double()) As Byte()
            Dim blob(values.Length * 8 - 1) As Byte
            For i As Integer = 0 To values.Length - 1
                Array.Copy(BitConverter.GetBytes(values(i)), 0, blob, i * 8, 8)
            Next
            Return blob
        End Function

        ''' <summary>
        ''' Reverses DoublesToBlob. For example, a 24-byte blob gives three values. Integer division
        ''' ignores any trailing bytes that do not form a whole double, and values read back
        ''' correctly only when the byte order matches the machine that wrote them.
        ''' </summary>
        Private Shared Function BlobToDoubles(blob As Byte()) As Double()
            Dim n As Integer = blob.Length \ 8
            Dim arr As Double() = New Double(n - 1) {}
            For i As Integer = 0 To n - 1
                arr(i) = BitConverter.ToDouble(blob, i * 8)
            Next
            Return arr
        End Function

    End Class

End Namespace
