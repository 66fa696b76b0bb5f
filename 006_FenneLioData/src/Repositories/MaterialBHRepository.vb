Imports System.Collections.Generic
Imports System.Linq
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository over four tables: SteelBHMaterials with SteelBHPoints, and MagnetBHMaterials with
    ''' MagnetBHPoints, whose curve points carry a temperature. The steel and magnet halves follow
    ''' the same pattern. List queries return property rows without curves. Single-material reads
    ''' also load curve points on the same open connection. Inserts return the new row ID, and curve
    ''' saves replace every stored point for one material. Every public method gets a connection
    ''' from the context, opens it and disposes it before returning, so no connection is held
    ''' between calls.
    ''' </summary>
    Public Class MaterialBHRepository

        ''' <summary>
        ''' Source of connections, set once in the constructor and never replaced.
        ''' </summary>
        Private ReadOnly _context As DatabaseContext

        ''' <summary>
        ''' Stores the context as given; no connection is opened until a method runs.
        ''' </summary>
        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        ''' <summary>
        ''' Single place where connections are obtained. Every caller opens the returned connection
        ''' and disposes it in its own Using block.
        ''' </summary>
        Private Function GetConnection() As SqliteConnection
            Return _context.GetConnection()
        End Function


        ''' <summary>
        ''' Returns active steels (IsActive = 1) ordered by name, including those with ShowInGui
        ''' off, so hidden materials still appear here. Curve points are not loaded, so BHPoints is
        ''' left as the SteelBHMaterial default. Callers that need the curve must use
        ''' GetSteelMaterial.
        ''' </summary>
        Public Function GetAllSteelMaterials() As List(Of SteelBHMaterial)
            Dim result As New List(Of SteelBHMaterial)()

            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String =
                    "SELECT ID, Name, Category, InitialMu, Bsat, Conductivity, Source, Notes, ShowInGui, " &
                    "ThermalConductivity_WmK, SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm, MaxOperatingTemp_C " &
                    "FROM SteelBHMaterials WHERE IsActive = 1 ORDER BY Name"
                Using cmd As New SqliteCommand(strSQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            ' NULL columns become fixed fallbacks: blank text, InitialMu 1000,
                            ' Bsat 2.0, Conductivity 0 and ShowInGui True. The thermal columns
                            ' stay Nothing rather than a number, so a later Insert or Update
                            ' writes NULL back instead of a made-up value. ID and Name are read
                            ' without a null check, so every row must carry both.
                            Dim mat As New SteelBHMaterial() With {
                                .ID = reader.GetInt32(0),
                                .Name = reader.GetString(1),
                                .Category = If(reader.IsDBNull(2), "", reader.GetString(2)),
                                .InitialMu = If(reader.IsDBNull(3), 1000.0, reader.GetDouble(3)),
                                .Bsat = If(reader.IsDBNull(4), 2.0, reader.GetDouble(4)),
                                .Conductivity = If(reader.IsDBNull(5), 0.0, reader.GetDouble(5)),
                                .Source = If(reader.IsDBNull(6), "", reader.GetString(6)),
                                .Notes = If(reader.IsDBNull(7), "", reader.GetString(7)),
                                .ShowInGui = If(reader.IsDBNull(8), True, reader.GetInt32(8) <> 0),
                                .ThermalConductivity_WmK = If(reader.IsDBNull(9), CType(Nothing, Double?), reader.GetDouble(9)),
                                .SpecificHeat_JkgK = If(reader.IsDBNull(10), CType(Nothing, Double?), reader.GetDouble(10)),
                                .Density_kgm3 = If(reader.IsDBNull(11), CType(Nothing, Double?), reader.GetDouble(11)),
                                .ThermalExpansion_ppm = If(reader.IsDBNull(12), CType(Nothing, Double?), reader.GetDouble(12)),
                                .MaxOperatingTemp_C = If(reader.IsDBNull(13), CType(Nothing, Double?), reader.GetDouble(13))
                            }
                            result.Add(mat)
                        End While
                    End Using
                End Using
            End Using

            Return result
        End Function


        ''' <summary>
        ''' Reads one steel by primary key and attaches its B-H curve. Unlike the list and name
        ''' lookups it does not filter on IsActive, so an inactive row is still returned when its ID
        ''' is known. Returns Nothing when no row has that ID.
        ''' </summary>
        Public Function GetSteelMaterial(id As Integer) As SteelBHMaterial
            Dim mat As SteelBHMaterial = Nothing

            Using conn = GetConnection()
                conn.Open()

                Dim strSQL As String =
                    "SELECT ID, Name, Category, InitialMu, Bsat, Conductivity, Source, Notes, ShowInGui, " &
                    "ThermalConductivity_WmK, SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm, MaxOperatingTemp_C " &
                    "FROM SteelBHMaterials WHERE ID = @id"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using reader = cmd.ExecuteReader()
                        If reader.Read() Then
                            ' Same column-to-property mapping and NULL fallbacks as
                            ' GetAllSteelMaterials; the ordinals must stay in step with the SELECT
                            ' list above.
                            mat = New SteelBHMaterial() With {
                                .ID = reader.GetInt32(0),
                                .Name = reader.GetString(1),
                                .Category = If(reader.IsDBNull(2), "", reader.GetString(2)),
                                .InitialMu = If(reader.IsDBNull(3), 1000.0, reader.GetDouble(3)),
                                .Bsat = If(reader.IsDBNull(4), 2.0, reader.GetDouble(4)),
                                .Conductivity = If(reader.IsDBNull(5), 0.0, reader.GetDouble(5)),
                                .Source = If(reader.IsDBNull(6), "", reader.GetString(6)),
                                .Notes = If(reader.IsDBNull(7), "", reader.GetString(7)),
                                .ShowInGui = If(reader.IsDBNull(8), True, reader.GetInt32(8) <> 0),
                                .ThermalConductivity_WmK = If(reader.IsDBNull(9), CType(Nothing, Double?), reader.GetDouble(9)),
                                .SpecificHeat_JkgK = If(reader.IsDBNull(10), CType(Nothing, Double?), reader.GetDouble(10)),
                                .Density_kgm3 = If(reader.IsDBNull(11), CType(Nothing, Double?), reader.GetDouble(11)),
                                .ThermalExpansion_ppm = If(reader.IsDBNull(12), CType(Nothing, Double?), reader.GetDouble(12)),
                                .MaxOperatingTemp_C = If(reader.IsDBNull(13), CType(Nothing, Double?), reader.GetDouble(13))
                            }
                        End If
                    End Using
                End Using

                ' The curve query runs only after the reader's Using block has closed, on the same
                ' still-open connection. It is skipped for a missing ID, so Nothing is returned
                ' without touching the points table.
                If mat IsNot Nothing Then
                    mat.BHPoints = GetSteelBHPoints(conn, id)
                End If
            End Using

            Return mat
        End Function


        ''' <summary>
        ''' Two-step lookup: finds the ID of an active steel with exactly this name, then calls
        ''' GetSteelMaterial, which opens a second connection after the first one is disposed. If
        ''' several active rows share the name, the ID of the first row the query returns is used.
        ''' </summary>
        Public Function GetSteelMaterialByName(name As String) As SteelBHMaterial
            Dim id As Integer = 0
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT ID FROM SteelBHMaterials WHERE Name = @name AND IsActive = 1"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@name", name)
                    Dim result = cmd.ExecuteScalar()
                    ' ExecuteScalar yields Nothing when no row matches, which leaves id at 0; the
                    ' return line treats 0 as not found.
                    If result IsNot Nothing Then id = Convert.ToInt32(result)
                End Using
            End Using
            ' A zero ID means no match, so Nothing is returned without a second query; this
            ' depends on stored IDs being positive.
            Return If(id > 0, GetSteelMaterial(id), Nothing)
        End Function

        ''' <summary>
        ''' Builds the plain B-H pairs used by a loaded material, ordered by PointIndex. Row IDs and
        ''' indices are dropped, unlike in GetSteelCurvePoints. The caller's connection must already
        ''' be open and have no active reader.
        ''' </summary>
        Private Function GetSteelBHPoints(conn As SqliteConnection, steelId As Integer) As List(Of BHPoint)
            Dim pts As New List(Of BHPoint)()
            Dim strSQL As String = "SELECT B_Tesla, H_Am FROM SteelBHPoints WHERE SteelID = @id ORDER BY PointIndex"
            Using cmd As New SqliteCommand(strSQL, conn)
                cmd.Parameters.AddWithValue("@id", steelId)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' The BHPoint constructor receives H_Am first and B_Tesla second, the
                        ' reverse of the column order. GetMagnetBHPointsByTemp uses the same
                        ' argument order.
                        pts.Add(New BHPoint(reader.GetDouble(1), reader.GetDouble(0)))
                    End While
                End Using
            End Using
            Return pts
        End Function

        ''' <summary>
        ''' Names for selection lists: only active rows with ShowInGui = 1. A steel hidden with
        ''' SetSteelShowInGui drops out here but still appears in GetAllSteelMaterials.
        ''' </summary>
        Public Function GetSteelMaterialNames() As List(Of String)
            Dim result As New List(Of String)()
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT Name FROM SteelBHMaterials WHERE IsActive=1 AND ShowInGui=1 ORDER BY Name"
                Using cmd As New SqliteCommand(strSQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read() : result.Add(reader.GetString(0)) : End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Inserts the property row only. IsActive is always written as 1, and CreatedDate comes
        ''' from SQLite's datetime('now'), which is UTC. No curve points are written, so a caller
        ''' adding a curve must pass the returned ID to SaveSteelCurvePoints.
        ''' </summary>
        Public Function InsertSteelMaterial(mat As SteelBHMaterial) As Integer
            Dim newId As Integer
            Using conn = GetConnection()
                conn.Open()
                ' last_insert_rowid() runs in the same command on the same connection, so
                ' ExecuteScalar returns the rowid of this insert. Convert.ToInt32 then narrows
                ' that 64-bit value.
                Dim strSQL As String =
                    "INSERT INTO SteelBHMaterials " &
                    "(Name,Category,InitialMu,Bsat,Conductivity,Source,Notes,IsActive,ShowInGui,CreatedDate," &
                    "ThermalConductivity_WmK,SpecificHeat_JkgK,Density_kgm3,ThermalExpansion_ppm,MaxOperatingTemp_C) " &
                    "VALUES (@Name,@Cat,@Mu,@Bsat,@Cond,@Src,@Notes,1,@Gui,datetime('now')," &
                    "@ThCond,@SpHeat,@Dens,@ThExp,@MaxTemp); SELECT last_insert_rowid();"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@Name", mat.Name)
                    cmd.Parameters.AddWithValue("@Cat", mat.Category)
                    cmd.Parameters.AddWithValue("@Mu", mat.InitialMu)
                    cmd.Parameters.AddWithValue("@Bsat", mat.Bsat)
                    cmd.Parameters.AddWithValue("@Cond", mat.Conductivity)
                    cmd.Parameters.AddWithValue("@Src", mat.Source)
                    cmd.Parameters.AddWithValue("@Notes", mat.Notes)
                    cmd.Parameters.AddWithValue("@Gui", If(mat.ShowInGui, 1, 0))
                    ' Nullable thermal values are boxed with CObj when present and sent as DBNull
                    ' when absent. CObj gives both branches of If the common type Object, and an
                    ' unknown value is stored as SQL NULL, which reads back as Nothing.
                    cmd.Parameters.AddWithValue("@ThCond", If(mat.ThermalConductivity_WmK.HasValue, CObj(mat.ThermalConductivity_WmK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@SpHeat", If(mat.SpecificHeat_JkgK.HasValue, CObj(mat.SpecificHeat_JkgK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@Dens", If(mat.Density_kgm3.HasValue, CObj(mat.Density_kgm3.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ThExp", If(mat.ThermalExpansion_ppm.HasValue, CObj(mat.ThermalExpansion_ppm.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@MaxTemp", If(mat.MaxOperatingTemp_C.HasValue, CObj(mat.MaxOperatingTemp_C.Value), DBNull.Value))
                    newId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
            Return newId
        End Function

        ''' <summary>
        ''' Overwrites every editable column of the row whose ID equals mat.ID. IsActive,
        ''' CreatedDate and the curve points are left untouched. Returns False when no row carries
        ''' that ID.
        ''' </summary>
        Public Function UpdateSteelMaterial(mat As SteelBHMaterial) As Boolean
            Dim success As Boolean
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String =
                    "UPDATE SteelBHMaterials SET " &
                    "Name=@Name,Category=@Cat,InitialMu=@Mu,Bsat=@Bsat,Conductivity=@Cond," &
                    "Source=@Src,Notes=@Notes,ShowInGui=@Gui," &
                    "ThermalConductivity_WmK=@ThCond,SpecificHeat_JkgK=@SpHeat," &
                    "Density_kgm3=@Dens,ThermalExpansion_ppm=@ThExp,MaxOperatingTemp_C=@MaxTemp " &
                    "WHERE ID=@ID"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@ID", mat.ID)
                    cmd.Parameters.AddWithValue("@Name", mat.Name)
                    cmd.Parameters.AddWithValue("@Cat", mat.Category)
                    cmd.Parameters.AddWithValue("@Mu", mat.InitialMu)
                    cmd.Parameters.AddWithValue("@Bsat", mat.Bsat)
                    cmd.Parameters.AddWithValue("@Cond", mat.Conductivity)
                    cmd.Parameters.AddWithValue("@Src", mat.Source)
                    cmd.Parameters.AddWithValue("@Notes", mat.Notes)
                    cmd.Parameters.AddWithValue("@Gui", If(mat.ShowInGui, 1, 0))
                    cmd.Parameters.AddWithValue("@ThCond", If(mat.ThermalConductivity_WmK.HasValue, CObj(mat.ThermalConductivity_WmK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@SpHeat", If(mat.SpecificHeat_JkgK.HasValue, CObj(mat.SpecificHeat_JkgK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@Dens", If(mat.Density_kgm3.HasValue, CObj(mat.Density_kgm3.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ThExp", If(mat.ThermalExpansion_ppm.HasValue, CObj(mat.ThermalExpansion_ppm.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@MaxTemp", If(mat.MaxOperatingTemp_C.HasValue, CObj(mat.MaxOperatingTemp_C.Value), DBNull.Value))
                    ' ExecuteNonQuery returns the number of affected rows, so any matching row
                    ' gives True.
                    success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Changes only the ShowInGui flag, which controls GetSteelMaterialNames. The row stays in
        ''' GetAllSteelMaterials and can still be loaded by ID or name. Returns False if the ID does
        ''' not exist.
        ''' </summary>
        Public Function SetSteelShowInGui(id As Integer, show As Boolean) As Boolean
            Dim success As Boolean
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("UPDATE SteelBHMaterials SET ShowInGui=@v WHERE ID=@id", conn)
                    cmd.Parameters.AddWithValue("@v", If(show, 1, 0))
                    cmd.Parameters.AddWithValue("@id", id)
                    success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Permanently removes a steel and its curve. Points are deleted first so that no
        ''' SteelBHPoints rows are left referring to a removed material. The result reflects only
        ''' the material delete: an ID with stray points but no material row returns False, even
        ''' though those points are cleared.
        ''' </summary>
        Public Function DeleteSteelMaterial(id As Integer) As Boolean
            Dim success As Boolean
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("DELETE FROM SteelBHPoints WHERE SteelID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
                End Using
                Using cmd As New SqliteCommand("DELETE FROM SteelBHMaterials WHERE ID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id) : success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Editor view of the curve. Returns each stored row with its database ID and PointIndex,
        ''' ordered by PointIndex, rather than the bare BHPoint pairs. An empty list means the steel
        ''' has no curve or the ID does not exist.
        ''' </summary>
        Public Function GetSteelCurvePoints(steelId As Integer) As List(Of BHCurvePoint)
            Dim result As New List(Of BHCurvePoint)()
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT ID, PointIndex, B_Tesla, H_Am FROM SteelBHPoints WHERE SteelID=@id ORDER BY PointIndex"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@id", steelId)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            result.Add(New BHCurvePoint With {
                                .ID = reader.GetInt32(0), .PointIndex = reader.GetInt32(1),
                                .B_Tesla = reader.GetDouble(2), .H_Am = reader.GetDouble(3)
                            })
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Replaces the whole curve. All existing points for the steel are deleted, then the list
        ''' is written back in list order. PointIndex is renumbered from 0 and the incoming ID and
        ''' PointIndex values are ignored: points carrying indices 3, 7 and 9 are stored as 0, 1 and
        ''' 2. An empty list leaves the steel with no curve.
        ''' </summary>
        Public Sub SaveSteelCurvePoints(steelId As Integer, points As List(Of BHCurvePoint))
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("DELETE FROM SteelBHPoints WHERE SteelID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", steelId) : cmd.ExecuteNonQuery()
                End Using
                ' The caller's list order becomes the curve order, because later reads sort by
                ' PointIndex. Each point gets its own INSERT command on the one open connection.
                For i As Integer = 0 To points.Count - 1
                    Using cmd As New SqliteCommand("INSERT INTO SteelBHPoints (SteelID,PointIndex,B_Tesla,H_Am) VALUES (@sid,@pi,@B,@H)", conn)
                        cmd.Parameters.AddWithValue("@sid", steelId)
                        cmd.Parameters.AddWithValue("@pi", i)
                        cmd.Parameters.AddWithValue("@B",   points(i).B_Tesla)
                        cmd.Parameters.AddWithValue("@H",   points(i).H_Am)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Returns active magnets ordered by SortOrder, then Name. Entries added by
        ''' InsertMagnetMaterial get SortOrder 999, so they follow rows with lower sort values. Like
        ''' the steel list, it includes hidden rows and loads no curves.
        ''' </summary>
        Public Function GetAllMagnetMaterials() As List(Of MagnetBHMaterial)
            Dim result As New List(Of MagnetBHMaterial)()

            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String =
                    "SELECT ID, Name, Category, Hc_Am, MuRec, Br_Tesla, BHmax_kJm3, " &
                    "Conductivity, CurieTemp_C, MaxOperatingTemp_C, Source, Notes, ShowInGui, " &
                    "ThermalConductivity_WmK, SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm " &
                    "FROM MagnetBHMaterials WHERE IsActive = 1 ORDER BY SortOrder, Name"
                Using cmd As New SqliteCommand(strSQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            ' NULL fallbacks differ from steel. MuRec defaults to 1.05, while Hc,
                            ' Br, BHmax, Conductivity, CurieTemp_C and MaxOperatingTemp_C default
                            ' to 0. MaxOperatingTemp_C is a plain number here, whereas the thermal
                            ' columns stay Nothing when NULL.
                            Dim mat As New MagnetBHMaterial() With {
                                .ID = reader.GetInt32(0),
                                .Name = reader.GetString(1),
                                .Category = If(reader.IsDBNull(2), "", reader.GetString(2)),
                                .Hc_Am = If(reader.IsDBNull(3), 0.0, reader.GetDouble(3)),
                                .MuRec = If(reader.IsDBNull(4), 1.05, reader.GetDouble(4)),
                                .Br_Tesla = If(reader.IsDBNull(5), 0.0, reader.GetDouble(5)),
                                .BHmax_kJm3 = If(reader.IsDBNull(6), 0.0, reader.GetDouble(6)),
                                .Conductivity = If(reader.IsDBNull(7), 0.0, reader.GetDouble(7)),
                                .CurieTemp_C = If(reader.IsDBNull(8), 0.0, reader.GetDouble(8)),
                                .MaxOperatingTemp_C = If(reader.IsDBNull(9), 0.0, reader.GetDouble(9)),
                                .Source = If(reader.IsDBNull(10), "", reader.GetString(10)),
                                .Notes = If(reader.IsDBNull(11), "", reader.GetString(11)),
                                .ShowInGui = If(reader.IsDBNull(12), True, reader.GetInt32(12) <> 0),
                                .ThermalConductivity_WmK = If(reader.IsDBNull(13), CType(Nothing, Double?), reader.GetDouble(13)),
                                .SpecificHeat_JkgK = If(reader.IsDBNull(14), CType(Nothing, Double?), reader.GetDouble(14)),
                                .Density_kgm3 = If(reader.IsDBNull(15), CType(Nothing, Double?), reader.GetDouble(15)),
                                .ThermalExpansion_ppm = If(reader.IsDBNull(16), CType(Nothing, Double?), reader.GetDouble(16))
                            }
                            result.Add(mat)
                        End While
                    End Using
                End Using
            End Using

            Return result
        End Function


        ''' <summary>
        ''' Reads one magnet by ID without an IsActive filter, loads all its curves grouped by
        ''' temperature, and chooses one of them as BHPoints. Returns Nothing when the ID does not
        ''' exist.
        ''' </summary>
        Public Function GetMagnetMaterial(id As Integer) As MagnetBHMaterial
            Dim mat As MagnetBHMaterial = Nothing

            Using conn = GetConnection()
                conn.Open()

                Dim strSQL As String =
                    "SELECT ID, Name, Category, Hc_Am, MuRec, Br_Tesla, BHmax_kJm3, " &
                    "Conductivity, CurieTemp_C, MaxOperatingTemp_C, Source, Notes, ShowInGui, " &
                    "ThermalConductivity_WmK, SpecificHeat_JkgK, Density_kgm3, ThermalExpansion_ppm " &
                    "FROM MagnetBHMaterials WHERE ID = @id"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using reader = cmd.ExecuteReader()
                        If reader.Read() Then
                            ' Same mapping and fallbacks as GetAllMagnetMaterials; the ordinals
                            ' must stay in step with the SELECT list above.
                            mat = New MagnetBHMaterial() With {
                                .ID = reader.GetInt32(0),
                                .Name = reader.GetString(1),
                                .Category = If(reader.IsDBNull(2), "", reader.GetString(2)),
                                .Hc_Am = If(reader.IsDBNull(3), 0.0, reader.GetDouble(3)),
                                .MuRec = If(reader.IsDBNull(4), 1.05, reader.GetDouble(4)),
                                .Br_Tesla = If(reader.IsDBNull(5), 0.0, reader.GetDouble(5)),
                                .BHmax_kJm3 = If(reader.IsDBNull(6), 0.0, reader.GetDouble(6)),
                                .Conductivity = If(reader.IsDBNull(7), 0.0, reader.GetDouble(7)),
                                .CurieTemp_C = If(reader.IsDBNull(8), 0.0, reader.GetDouble(8)),
                                .MaxOperatingTemp_C = If(reader.IsDBNull(9), 0.0, reader.GetDouble(9)),
                                .Source = If(reader.IsDBNull(10), "", reader.GetString(10)),
                                .Notes = If(reader.IsDBNull(11), "", reader.GetString(11)),
                                .ShowInGui = If(reader.IsDBNull(12), True, reader.GetInt32(12) <> 0),
                                .ThermalConductivity_WmK = If(reader.IsDBNull(13), CType(Nothing, Double?), reader.GetDouble(13)),
                                .SpecificHeat_JkgK = If(reader.IsDBNull(14), CType(Nothing, Double?), reader.GetDouble(14)),
                                .Density_kgm3 = If(reader.IsDBNull(15), CType(Nothing, Double?), reader.GetDouble(15)),
                                .ThermalExpansion_ppm = If(reader.IsDBNull(16), CType(Nothing, Double?), reader.GetDouble(16))
                            }
                        End If
                    End Using
                End Using

                If mat IsNot Nothing Then
                    ' Curves are loaded after the reader has closed, reusing the open connection.
                    mat.BHPointsByTemp = GetMagnetBHPointsByTemp(conn, id)
                    ' Picks the 20 °C curve when present; otherwise Keys.First(), which in a
                    ' SortedDictionary is the lowest temperature, not the one nearest 20. For
                    ' curves at -20 and 30 °C this picks -20, whereas GetMagnetBHPoints would pick
                    ' 30. BHPoints is the same list object stored in BHPointsByTemp, so changing
                    ' one changes the other. With no curves it is a new empty list.
                    mat.BHPoints = If(mat.BHPointsByTemp.Count > 0,
                        mat.BHPointsByTemp(If(mat.BHPointsByTemp.ContainsKey(20.0), 20.0, mat.BHPointsByTemp.Keys.First())),
                        New List(Of BHPoint)())
                    ' Br_Tesla is derived when it is 0 or below, which includes a NULL column read
                    ' as 0. It becomes the largest B on the chosen curve: B values 0, 0.65 and
                    ' 1.21 give 1.21. The change is made only in memory, but a following
                    ' UpdateMagnetMaterial stores the derived value.
                    If mat.Br_Tesla <= 0.0 AndAlso mat.BHPoints.Count > 0 Then
                        mat.Br_Tesla = mat.BHPoints.Max(Function(p) p.B)
                    End If
                End If
            End Using

            Return mat
        End Function

        ''' <summary>
        ''' Active-only name lookup followed by GetMagnetMaterial on a second connection. No match,
        ''' or an ID of 0, yields Nothing. When several active rows share the name, the first row
        ''' returned wins.
        ''' </summary>
        Public Function GetMagnetMaterialByName(name As String) As MagnetBHMaterial
            Dim id As Integer = 0
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT ID FROM MagnetBHMaterials WHERE Name = @name AND IsActive = 1"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@name", name)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing Then id = Convert.ToInt32(result)
                End Using
            End Using
            Return If(id > 0, GetMagnetMaterial(id), Nothing)
        End Function

        ''' <summary>
        ''' Returns one curve: 20 °C when present, otherwise the temperature closest to 20. OrderBy
        ''' is stable over the ascending keys, so a tie goes to the lower temperature: for curves at
        ''' -40 and 80 °C, both 60 away, -40 is chosen. An empty list is returned when the magnet
        ''' has no points.
        ''' </summary>
        Private Function GetMagnetBHPoints(conn As SqliteConnection, magnetId As Integer) As List(Of BHPoint)
            Dim avail = GetMagnetBHPointsByTemp(conn, magnetId)
            If avail.Count = 0 Then Return New List(Of BHPoint)()
            Dim bestT As Double = If(avail.ContainsKey(20.0), 20.0,
                avail.Keys.OrderBy(Function(k) Math.Abs(k - 20.0)).First())
            Return avail(bestT)
        End Function

        ''' <summary>
        ''' Groups a magnet's points into one list per temperature, with keys in ascending order.
        ''' Rows arrive sorted by Temperature_C then PointIndex, so each list is already in curve
        ''' order and needs no further sort.
        ''' </summary>
        Private Function GetMagnetBHPointsByTemp(conn As SqliteConnection, magnetId As Integer) As SortedDictionary(Of Double, List(Of BHPoint))
            Dim byTemp As New SortedDictionary(Of Double, List(Of BHPoint))()
            Dim strSQL As String =
                "SELECT B_Tesla, H_Am, Temperature_C FROM MagnetBHPoints " &
                "WHERE MagnetID = @id ORDER BY Temperature_C, PointIndex"
            Using cmd As New SqliteCommand(strSQL, conn)
                cmd.Parameters.AddWithValue("@id", magnetId)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim B As Double = reader.GetDouble(0)
                        Dim H As Double = reader.GetDouble(1)
                        ' A NULL temperature is filed under 20.0 and merges with any points stored
                        ' at 20 °C. SQLite sorts NULLs first in ascending order, so those points
                        ' come before the real 20 °C points in that list.
                        Dim T As Double = If(reader.IsDBNull(2), 20.0, reader.GetDouble(2))
                        ' Keys match exactly as doubles, so 20.0 and 20.001 form two separate
                        ' curves.
                        If Not byTemp.ContainsKey(T) Then byTemp(T) = New List(Of BHPoint)()
                        byTemp(T).Add(New BHPoint(H, B))
                    End While
                End Using
            End Using
            Return byTemp
        End Function

        ''' <summary>
        ''' Names for selection lists: active magnets with ShowInGui = 1, in the same
        ''' SortOrder-then-Name order as GetAllMagnetMaterials.
        ''' </summary>
        Public Function GetMagnetMaterialNames() As List(Of String)
            Dim result As New List(Of String)()
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT Name FROM MagnetBHMaterials WHERE IsActive=1 AND ShowInGui=1 ORDER BY SortOrder, Name"
                Using cmd As New SqliteCommand(strSQL, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read() : result.Add(reader.GetString(0)) : End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Inserts a magnet with IsActive 1, SortOrder fixed at 999 and CreatedDate from SQLite's
        ''' UTC datetime('now'). Visibility comes from mat.ShowInGui. Curves are written separately
        ''' through SaveMagnetCurvePoints, using the ID that last_insert_rowid() returns from this
        ''' same command.
        ''' </summary>
        Public Function InsertMagnetMaterial(mat As MagnetBHMaterial) As Integer
            Dim newId As Integer
            Using conn = GetConnection()
                conn.Open()

                Dim strSQL As String =
                    "INSERT INTO MagnetBHMaterials " &
                    "(Name,Category,Hc_Am,MuRec,Br_Tesla,BHmax_kJm3,Conductivity,CurieTemp_C,MaxOperatingTemp_C," &
                    "Source,Notes,IsActive,ShowInGui,SortOrder,CreatedDate," &
                    "ThermalConductivity_WmK,SpecificHeat_JkgK,Density_kgm3,ThermalExpansion_ppm) " &
                    "VALUES (@Name,@Cat,@Hc,@Mu,@Br,@BHmax,@Cond,@Curie,@MaxOp,@Src,@Notes,1,@Gui,999,datetime('now')," &
                    "@ThCond,@SpHeat,@Dens,@ThExp); SELECT last_insert_rowid();"

                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@Name", mat.Name)
                    cmd.Parameters.AddWithValue("@Cat", mat.Category)
                    cmd.Parameters.AddWithValue("@Hc", mat.Hc_Am)
                    cmd.Parameters.AddWithValue("@Mu", mat.MuRec)
                    cmd.Parameters.AddWithValue("@Br", mat.Br_Tesla)
                    cmd.Parameters.AddWithValue("@BHmax", mat.BHmax_kJm3)
                    cmd.Parameters.AddWithValue("@Cond", mat.Conductivity)
                    cmd.Parameters.AddWithValue("@Curie", mat.CurieTemp_C)
                    cmd.Parameters.AddWithValue("@MaxOp", mat.MaxOperatingTemp_C)
                    cmd.Parameters.AddWithValue("@Src", mat.Source)
                    cmd.Parameters.AddWithValue("@Notes", mat.Notes)
                    cmd.Parameters.AddWithValue("@Gui", If(mat.ShowInGui, 1, 0))
                    cmd.Parameters.AddWithValue("@ThCond", If(mat.ThermalConductivity_WmK.HasValue, CObj(mat.ThermalConductivity_WmK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@SpHeat", If(mat.SpecificHeat_JkgK.HasValue, CObj(mat.SpecificHeat_JkgK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@Dens", If(mat.Density_kgm3.HasValue, CObj(mat.Density_kgm3.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ThExp", If(mat.ThermalExpansion_ppm.HasValue, CObj(mat.ThermalExpansion_ppm.Value), DBNull.Value))
                    newId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
            Return newId
        End Function

        ''' <summary>
        ''' Overwrites the editable columns for mat.ID. SortOrder, IsActive, CreatedDate and curve
        ''' points are not changed. A Br_Tesla that GetMagnetMaterial derived from the curve is
        ''' written back as a stored value. Returns False when no row has that ID.
        ''' </summary>
        Public Function UpdateMagnetMaterial(mat As MagnetBHMaterial) As Boolean
            Dim success As Boolean

            Using conn = GetConnection()
                conn.Open()

                Dim strSQL As String =
                    "UPDATE MagnetBHMaterials SET " &
                    "Name=@Name,Category=@Cat,Hc_Am=@Hc,MuRec=@Mu,Br_Tesla=@Br,BHmax_kJm3=@BHmax," &
                    "Conductivity=@Cond,CurieTemp_C=@Curie,MaxOperatingTemp_C=@MaxOp,Source=@Src,Notes=@Notes,ShowInGui=@Gui," &
                    "ThermalConductivity_WmK=@ThCond,SpecificHeat_JkgK=@SpHeat,Density_kgm3=@Dens,ThermalExpansion_ppm=@ThExp " &
                    "WHERE ID=@ID"

                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@ID", mat.ID)
                    cmd.Parameters.AddWithValue("@Name", mat.Name)
                    cmd.Parameters.AddWithValue("@Cat", mat.Category)
                    cmd.Parameters.AddWithValue("@Hc", mat.Hc_Am)
                    cmd.Parameters.AddWithValue("@Mu", mat.MuRec)
                    cmd.Parameters.AddWithValue("@Br", mat.Br_Tesla)
                    cmd.Parameters.AddWithValue("@BHmax", mat.BHmax_kJm3)
                    cmd.Parameters.AddWithValue("@Cond", mat.Conductivity)
                    cmd.Parameters.AddWithValue("@Curie", mat.CurieTemp_C)
                    cmd.Parameters.AddWithValue("@MaxOp", mat.MaxOperatingTemp_C)
                    cmd.Parameters.AddWithValue("@Src", mat.Source)
                    cmd.Parameters.AddWithValue("@Notes", mat.Notes)
                    cmd.Parameters.AddWithValue("@Gui", If(mat.ShowInGui, 1, 0))
                    cmd.Parameters.AddWithValue("@ThCond", If(mat.ThermalConductivity_WmK.HasValue, CObj(mat.ThermalConductivity_WmK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@SpHeat", If(mat.SpecificHeat_JkgK.HasValue, CObj(mat.SpecificHeat_JkgK.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@Dens", If(mat.Density_kgm3.HasValue, CObj(mat.Density_kgm3.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ThExp", If(mat.ThermalExpansion_ppm.HasValue, CObj(mat.ThermalExpansion_ppm.Value), DBNull.Value))

                    success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using

            Return success
        End Function

        ''' <summary>
        ''' Changes visibility in GetMagnetMaterialNames only. The magnet stays in the full list and
        ''' can still be loaded by ID or name; returns False for an unknown ID.
        ''' </summary>
        Public Function SetMagnetShowInGui(id As Integer, show As Boolean) As Boolean
            Dim success As Boolean
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("UPDATE MagnetBHMaterials SET ShowInGui=@v WHERE ID=@id", conn)
                    cmd.Parameters.AddWithValue("@v", If(show, 1, 0))
                    cmd.Parameters.AddWithValue("@id", id)
                    success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Deletes the curves at every temperature first, then the material row. The result
        ''' reflects only the material delete.
        ''' </summary>
        Public Function DeleteMagnetMaterial(id As Integer) As Boolean
            Dim success As Boolean
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("DELETE FROM MagnetBHPoints WHERE MagnetID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
                End Using
                Using cmd As New SqliteCommand("DELETE FROM MagnetBHMaterials WHERE ID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", id) : success = cmd.ExecuteNonQuery() > 0
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Editor view that returns every stored point at every temperature, ordered by temperature
        ''' then PointIndex, so PointIndex restarts at each temperature. NULL temperatures are
        ''' reported as 20.0, the same as in GetMagnetBHPointsByTemp.
        ''' </summary>
        Public Function GetMagnetCurvePoints(magnetId As Integer) As List(Of BHCurvePoint)
            Dim result As New List(Of BHCurvePoint)()
            Using conn = GetConnection()
                conn.Open()
                Dim strSQL As String = "SELECT ID, PointIndex, B_Tesla, H_Am, Temperature_C FROM MagnetBHPoints WHERE MagnetID=@id ORDER BY Temperature_C, PointIndex"
                Using cmd As New SqliteCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@id", magnetId)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            result.Add(New BHCurvePoint With {
                                .ID = reader.GetInt32(0), .PointIndex = reader.GetInt32(1),
                                .B_Tesla = reader.GetDouble(2), .H_Am = reader.GetDouble(3),
                                .Temperature_C = If(reader.IsDBNull(4), 20.0, reader.GetDouble(4))
                            })
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Replaces all curves of a magnet. Points are grouped by exact Temperature_C and written
        ''' in ascending temperature order. PointIndex restarts at 0 for each temperature, while the
        ''' caller's order is kept inside a group: points at 20, 80 and 20 °C are saved as 20 °C
        ''' indices 0 and 1 and 80 °C index 0. Temperatures are always written as numbers, never
        ''' NULL, and an empty list removes every curve.
        ''' </summary>
        Public Sub SaveMagnetCurvePoints(magnetId As Integer, points As List(Of BHCurvePoint))
            Using conn = GetConnection()
                conn.Open()
                Using cmd As New SqliteCommand("DELETE FROM MagnetBHPoints WHERE MagnetID=@id", conn)
                    cmd.Parameters.AddWithValue("@id", magnetId)
                    cmd.ExecuteNonQuery()
                End Using
                For Each grp In points.GroupBy(Function(p) p.Temperature_C).OrderBy(Function(g) g.Key)
                    ' Reset for each group, so indices count only within one temperature.
                    Dim ptIndex As Integer = 0
                    For Each pt In grp
                        Using cmd As New SqliteCommand(
                            "INSERT INTO MagnetBHPoints (MagnetID,PointIndex,B_Tesla,H_Am,Temperature_C) VALUES (@mid,@pi,@B,@H,@T)",
                            conn)
                            cmd.Parameters.AddWithValue("@mid", magnetId)
                            cmd.Parameters.AddWithValue("@pi",  ptIndex)
                            cmd.Parameters.AddWithValue("@B",   pt.B_Tesla)
                            cmd.Parameters.AddWithValue("@H",   pt.H_Am)
                            cmd.Parameters.AddWithValue("@T",   pt.Temperature_C)
                            cmd.ExecuteNonQuery()
                        End Using
                        ptIndex += 1
                    Next
                Next
            End Using
        End Sub

    End Class
End Namespace
