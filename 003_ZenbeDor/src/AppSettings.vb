Imports System.Text.Json

''' <summary>
''' Settings are serialised whole to JSON; because the object is constructed before the file's
''' values are applied, these initialisers stay in effect for any property the file lacks.
''' </summary>
Public Class AppSettings
    Public Property UseMetricUnits As Boolean = True
    Public Property ShowGrid As Boolean = True
    Public Property RibbonStyleIndex As Integer = 0
    Public Property WindowLeft As Double = 100
    Public Property WindowTop As Double = 100
    Public Property WindowWidth As Double = 1400
    Public Property WindowHeight As Double = 900
    Public Property WindowMaximized As Boolean = True
    Public Property RecentFiles As List(Of String) = New List(Of String)()
    Public Property MaxRecentFiles As Integer = 10
    Public Property DefaultConeSize As Double = 10.0
    Public Property DefaultVCID As Double = 2.0

    ' Paths
    Public Property DatabasePath As String = "Data\FenneLio.db"
    Public Property PartsDirectory As String = "PartsDB"
    Public Property DesignsDirectory As String = "Designs"
    Public Property FemmExePath As String = "C:\femm42\bin\femm.exe"

    ''' <summary>
    ''' The path is private and shared, so System.Text.Json, which writes only public instance
    ''' properties, never stores it in the file.
    ''' </summary>
    Private Shared ReadOnly SettingsFilePath As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                        "FenneLio", "settings.json")

    Public Shared Function Load() As AppSettings
        Try
            If IO.File.Exists(SettingsFilePath) Then
                Dim json = IO.File.ReadAllText(SettingsFilePath)
                ' A JSON null literal deserialises to Nothing and falls back to defaults; a
                ' malformed or unreadable file lands in the Catch and also yields defaults.
                Return If(JsonSerializer.Deserialize(Of AppSettings)(json), New AppSettings())
            End If
        Catch ex As Exception
            ' Return defaults on error
        End Try
        Return New AppSettings()
    End Function

    Public Sub Save()
        Try
            Dim dir = IO.Path.GetDirectoryName(SettingsFilePath)
            ' CreateDirectory also creates any missing parent folders.
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            Dim options As New JsonSerializerOptions With {.WriteIndented = True}
            Dim json = JsonSerializer.Serialize(Me, options)
            IO.File.WriteAllText(SettingsFilePath, json)
        Catch ex As Exception
            ' Silently fail on save errors
        End Try
    End Sub

    ''' <summary>
    ''' Removing first moves an existing entry to the front instead of duplicating it; the match
    ''' uses case-sensitive string equality. Example with MaxRecentFiles 3 and list [a, b, c]:
    ''' adding b gives [b, a, c], and adding d gives [d, b, a, c], then trims c.
    ''' </summary>
    Public Sub AddRecentFile(filePath As String)
        RecentFiles.Remove(filePath)
        RecentFiles.Insert(0, filePath)
        ' A loop rather than one removal also shrinks a list that exceeds a limit lowered in the
        ' settings file; a limit of zero empties it.
        While RecentFiles.Count > MaxRecentFiles
            RecentFiles.RemoveAt(RecentFiles.Count - 1)
        End While
    End Sub
End Class
