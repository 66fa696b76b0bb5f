Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data

Namespace Repositories
    ''' <summary>
    ''' Repository for Li model coefficients used in lookup table construction.
    ''' </summary>
    Public Class LiCoefficientsRepository

        Private ReadOnly _context As DatabaseContext

        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        Private Function GetConnection() As SqliteConnection
            Return _context.GetConnection()
        End Function

        ''' <summary>
        ''' Retrieves all coefficients into a dictionary (Key: "Topology.CoefName", Value: CoefValue).
        ''' </summary>
        Public Function GetAllCoefficients() As Dictionary(Of String, Double)
            ' Keys join Topology and CoefName with a dot, so topology A and name k1 give A.k1, and
            ' a repeated pair keeps the last value read. Any exception clears the partial result,
            ' so a failure and an empty table both return an empty dictionary.
            Dim results As New Dictionary(Of String, Double)()
            Try
                Using conn = GetConnection()
                    ' The connection is opened here before the command runs.
                    conn.Open()
                    Dim sql = "SELECT Topology, CoefName, CoefValue FROM LiModelCoefficients"
                    Using cmd As New SqliteCommand(sql, conn)
                        Using reader = cmd.ExecuteReader()
                            While reader.Read()
                                Dim key = $"{reader.GetString(0)}.{reader.GetString(1)}"
                                results(key) = reader.GetDouble(2)
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                results.Clear()
            End Try
            Return results
        End Function

        ''' <summary>
        ''' Updates or inserts a specific coefficient.
        ''' </summary>
        Public Function SetCoefficient(topology As String, coefName As String, value As Double) As Boolean
            ' The upsert inserts a new pair or, when a row with the same Topology and CoefName
            ' exists, replaces only its CoefValue; SQLite needs a unique index on those two
            ' columns for this ON CONFLICT target. Any exception returns False instead of
            ' propagating.
            Try
                Using conn = GetConnection()
                    conn.Open()
                    Dim sql = "INSERT INTO LiModelCoefficients (Topology, CoefName, CoefValue) " & _
                              "VALUES (@t, @n, @v) " & _
                              "ON CONFLICT(Topology, CoefName) DO UPDATE SET CoefValue = @v"
                    Using cmd As New SqliteCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@t", topology)
                        cmd.Parameters.AddWithValue("@n", coefName)
                        cmd.Parameters.AddWithValue("@v", value)
                        Return cmd.ExecuteNonQuery() > 0
                    End Using
                End Using
            Catch
                Return False
            End Try
        End Function

    End Class
End Namespace
