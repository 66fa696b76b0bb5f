Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data

Namespace Repositories
''' <summary>
''' Read-only projection of one conductor material for the design UI; GetConductors fills it and
''' turns NULL columns into 0 or an empty name.
''' </summary>
Public Class WireConductorRow
    Public Property Name As String
    ''' <summary>
    ''' Filled from the Resistivity_uOhm_cm column.
    ''' </summary>
    Public Property Rho100_uOhm_cm As Double
    Public Property Density_gcm3 As Double
    Public Property DrawA As Double
    Public Property DrawB As Double
End Class

''' <summary>
''' Editor view of a conductor material: it adds Category and the ShowInGui flag so hidden materials
''' can be listed and switched back on.
''' </summary>
Public Class WireConductorEditRow
    Public Property Name As String
    Public Property Category As String
    Public Property Rho100_uOhm_cm As Double
    Public Property Density_gcm3 As Double
    Public Property DrawA As Double
    Public Property DrawB As Double
    ''' <summary>
    ''' Defaults to True, matching how GetAllForEditor reads a NULL ShowInGui.
    ''' </summary>
    Public Property ShowInGui As Boolean = True
End Class

''' <summary>
''' Editor view of an insulation type; GetAllInsulationForEditor fills it with empty strings for
''' NULL text and 0 for a NULL TempClass_C.
''' </summary>
Public Class WireInsulationEditRow
    Public Property Name As String
    Public Property EnamelChemistry As String
    Public Property TempClass_C As Double
    Public Property SelfBondType As String
    ''' <summary>
    ''' Nullable so a missing bond activation temperature stays Nothing instead of becoming 0.
    ''' </summary>
    Public Property BondActivation_C As Double?
    Public Property Notes As String
    Public Property ShowInGui As Boolean = True
End Class

''' <summary>
''' One build grade with its two build values, filled by GetBuildGrades with 0 for NULL columns.
''' </summary>
Public Class WireBuildGradeRow
    Public Property GradeName As String
    Public Property BuildA_um As Double
    Public Property BuildB_um As Double
End Class

Public Class WireConductorRepository
    ''' <summary>
    ''' The only state; every method gets its connection from it through GetConnection.
    ''' </summary>
    Private ReadOnly _context As DatabaseContext

    Public Sub New(context As DatabaseContext)
        _context = context
    End Sub

    Public Function GetConductors() As List(Of WireConductorRow)
        Dim list As New List(Of WireConductorRow)
        ' The connection is opened here and disposed when the Using block ends, so each call works
        ' on its own open connection.
        Using conn = GetConnection()
            conn.Open()
            ' Only active materials that are also flagged visible are returned, so a NULL
            ' ShowInGui excludes a material here even though the editor shows it as visible.
            Dim sql = "SELECT Name, Resistivity_uOhm_cm, Density_gcm3, DrawA, DrawB " &
                      "FROM WireConductorMaterials WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY Name"
            Using cmd As New SqliteCommand(sql, conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New WireConductorRow With {
                            .Name = If(reader.IsDBNull(0), "", reader.GetString(0)),
                            .Rho100_uOhm_cm = If(reader.IsDBNull(1), 0, reader.GetDouble(1)),
                            .Density_gcm3 = If(reader.IsDBNull(2), 0, reader.GetDouble(2)),
                            .DrawA = If(reader.IsDBNull(3), 0, reader.GetDouble(3)),
                            .DrawB = If(reader.IsDBNull(4), 0, reader.GetDouble(4))
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Matches by Name and changes every row with that name, inactive ones included; an unknown
    ''' name updates nothing and raises no error.
    ''' </summary>
    Public Sub SetShowInGui(name As String, show As Boolean)
        Using conn = GetConnection()
            conn.Open()
            Using cmd As New SqliteCommand("UPDATE WireConductorMaterials SET ShowInGui = @s WHERE Name = @n", conn)
                cmd.Parameters.AddWithValue("@s", If(show, 1, 0))
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike GetConductors, ignores ShowInGui in the filter so hidden materials can be re-enabled
    ''' from the editor.
    ''' </summary>
    Public Function GetAllForEditor() As List(Of WireConductorEditRow)
        Dim list As New List(Of WireConductorEditRow)
        Using conn = GetConnection()
            conn.Open()
            Dim sql = "SELECT Name, Category, Resistivity_uOhm_cm, Density_gcm3, DrawA, DrawB, ShowInGui " &
                      "FROM WireConductorMaterials WHERE IsActive = 1 ORDER BY Name"
            Using cmd As New SqliteCommand(sql, conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New WireConductorEditRow With {
                            .Name = If(reader.IsDBNull(0), "", reader.GetString(0)),
                            .Category = If(reader.IsDBNull(1), "", reader.GetString(1)),
                            .Rho100_uOhm_cm = If(reader.IsDBNull(2), 0, reader.GetDouble(2)),
                            .Density_gcm3 = If(reader.IsDBNull(3), 0, reader.GetDouble(3)),
                            .DrawA = If(reader.IsDBNull(4), 0, reader.GetDouble(4)),
                            .DrawB = If(reader.IsDBNull(5), 0, reader.GetDouble(5)),
                            .ShowInGui = If(reader.IsDBNull(6), True, Convert.ToInt32(reader.GetValue(6)) <> 0)
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    Public Function GetInsulationNames() As List(Of String)
        Dim list As New List(Of String)
        Using conn = GetConnection()
            conn.Open()
            ' Ordered by Id, so names come back in stored insertion order rather than
            ' alphabetically.
            Dim sql = "SELECT Name FROM WireInsulation WHERE IsActive = 1 AND ShowInGui = 1 ORDER BY Id"
            Using cmd As New SqliteCommand(sql, conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' NULL names are skipped entirely rather than returned as empty strings.
                        If Not reader.IsDBNull(0) Then
                            list.Add(reader.GetString(0))
                        End If
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns hidden insulation types too, in the same Id order as GetInsulationNames, so editor
    ''' and picker list them identically.
    ''' </summary>
    Public Function GetAllInsulationForEditor() As List(Of WireInsulationEditRow)
        Dim list As New List(Of WireInsulationEditRow)
        Using conn = GetConnection()
            conn.Open()
            Dim sql = "SELECT Name, EnamelChemistry, TempClass_C, SelfBondType, BondActivation_C, Notes, ShowInGui " &
                      "FROM WireInsulation WHERE IsActive = 1 ORDER BY Id"
            Using cmd As New SqliteCommand(sql, conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New WireInsulationEditRow With {
                            .Name = If(reader.IsDBNull(0), "", reader.GetString(0)),
                            .EnamelChemistry = If(reader.IsDBNull(1), "", reader.GetString(1)),
                            .TempClass_C = If(reader.IsDBNull(2), 0, reader.GetDouble(2)),
                            .SelfBondType = If(reader.IsDBNull(3), "", reader.GetString(3)),
                            .BondActivation_C = If(reader.IsDBNull(4), New Double?(), reader.GetDouble(4)),
                            .Notes = If(reader.IsDBNull(5), "", reader.GetString(5)),
                            .ShowInGui = If(reader.IsDBNull(6), True, Convert.ToInt32(reader.GetValue(6)) <> 0)
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Matches by Name, changing every row with that name; an unknown name is a silent no-op.
    ''' </summary>
    Public Sub SetInsulationShowInGui(name As String, show As Boolean)
        Using conn = GetConnection()
            conn.Open()
            Using cmd As New SqliteCommand("UPDATE WireInsulation SET ShowInGui = @s WHERE Name = @n", conn)
                cmd.Parameters.AddWithValue("@s", If(show, 1, 0))
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function GetBuildGrades() As List(Of WireBuildGradeRow)
        Dim list As New List(Of WireBuildGradeRow)
        Using conn = GetConnection()
            conn.Open()
            ' No ShowInGui filter exists for grades; grades with equal SortOrder fall back to
            ' alphabetical GradeName.
            Dim sql = "SELECT GradeName, BuildA_um, BuildB_um FROM WireBuildGrade WHERE IsActive = 1 ORDER BY SortOrder, GradeName"
            Using cmd As New SqliteCommand(sql, conn)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(New WireBuildGradeRow With {
                            .GradeName = If(reader.IsDBNull(0), "", reader.GetString(0)),
                            .BuildA_um = If(reader.IsDBNull(1), 0, reader.GetDouble(1)),
                            .BuildB_um = If(reader.IsDBNull(2), 0, reader.GetDouble(2))
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Every query in this class goes through here, so the context decides which database file is
    ''' used.
    ''' </summary>
    Private Function GetConnection() As SqliteConnection
        Return _context.GetConnection()
    End Function
End Class
End Namespace
