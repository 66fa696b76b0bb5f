Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports System.Globalization

Namespace Repositories

    ''' <summary>
    ''' Holds one row of CYokeFringeProfiles as read by GetAllProfiles; Shape is parsed from a
    ''' comma-separated text column, and its length follows that text rather than NPoints.
    ''' </summary>
    Public Class CYokeProfileRecord
        Public GapWidth As Double
        Public GapHeight As Double
        Public MagH As Double
        Public GridLo As Double
        Public GridHi As Double
        Public GridStep As Double
        Public NPoints As Integer
        Public Shape As Double()
    End Class

    Public Class CYokeFringeProfileRepository

        Private ReadOnly _dbContext As DatabaseContext

        Public Sub New(dbContext As DatabaseContext)
            _dbContext = dbContext
        End Sub

        ''' <summary>
        ''' Checks sqlite_master for the table, so callers can test for it before CountProfiles or
        ''' GetAllProfiles, which query the table directly and fail when it is absent.
        ''' </summary>
        Public Function TableExists() As Boolean
            ' Each method opens the connection it gets from GetNewConnection, and its Using block
            ' disposes it when the method returns.
            Using conn As SqliteConnection = _dbContext.GetNewConnection()
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(1) FROM sqlite_master WHERE type='table' AND name='CYokeFringeProfiles';"
                    Dim count As Long = Convert.ToInt64(cmd.ExecuteScalar())
                    Return count > 0
                End Using
            End Using
        End Function

        Public Function CountProfiles() As Integer
            Using conn As SqliteConnection = _dbContext.GetNewConnection()
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(1) FROM CYokeFringeProfiles;"
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        End Function

        Public Function GetAllProfiles() As List(Of CYokeProfileRecord)
            Dim results As New List(Of CYokeProfileRecord)()
            Using conn As SqliteConnection = _dbContext.GetNewConnection()
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    ' There is no WHERE or ORDER BY, so every profile is returned, in no defined
                    ' order.
                    cmd.CommandText = "SELECT GapWidth, GapHeight, MagH, GridLo, GridHi, GridStep, NPoints, Shape FROM CYokeFringeProfiles;"
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            Dim rec = New CYokeProfileRecord()
                            rec.GapWidth = rdr.GetDouble(0)
                            rec.GapHeight = rdr.GetDouble(1)
                            rec.MagH = rdr.GetDouble(2)
                            rec.GridLo = rdr.GetDouble(3)
                            rec.GridHi = rdr.GetDouble(4)
                            rec.GridStep = rdr.GetDouble(5)
                            rec.NPoints = rdr.GetInt32(6)
                            Dim shapeStr As String = rdr.GetString(7)
                            Dim shapeParts = shapeStr.Split(","c)
                            Dim vals = New Double(shapeParts.Length - 1) {}
                            For i = 0 To shapeParts.Length - 1
                                ' An empty field becomes NaN, so a Shape text of 1.5,,2 gives 1.5,
                                ' NaN, 2 and an empty text gives a single NaN; other fields are
                                ' parsed with the invariant culture, so a period is the decimal
                                ' separator whatever the machine's locale.
                                If shapeParts(i).Length = 0 Then
                                    vals(i) = Double.NaN
                                Else
                                    vals(i) = Double.Parse(shapeParts(i), CultureInfo.InvariantCulture)
                                End If
                            Next
                            rec.Shape = vals
                            results.Add(rec)
                        End While
                    End Using
                End Using
            End Using
            Return results
        End Function

    End Class

End Namespace
