Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Remembers who is sending feedback across launches: the reporter's name
''' and email, persisted as a small JSON file under the per-user FenneLio
''' folder.
''' </summary>
Public NotInheritable Class ReporterIdentity
    Private Sub New()
    End Sub

    Private Class Stored
        ''' <summary>
        ''' The fixed lowercase JSON names define the stored file format; changing them would stop
        ''' existing files from loading their values.
        ''' </summary>
        <JsonPropertyName("name")> Public Property Name As String
        <JsonPropertyName("email")> Public Property Email As String
    End Class

    ''' <summary>
    ''' The path lies under the per-user local application data folder, so each Windows user keeps a
    ''' separate identity.
    ''' </summary>
    Private Shared Function FilePathFor() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "GalneLia", "FenneLio", "reporter.json")
    End Function

    ''' <summary>Loads the remembered name and email. Each side is Nothing
    ''' when not yet entered/remembered or on any read/parse failure —
    ''' identity loss must never break the flow.</summary>
    Public Shared Sub Load(ByRef name As String, ByRef email As String)
        ' Outputs are cleared first so every early return or caught failure leaves the caller with
        ' Nothing.
        name = Nothing
        email = Nothing
        Try
            Dim filePath = FilePathFor()
            If Not File.Exists(filePath) Then Return
            ' A file holding a bare JSON null deserializes to Nothing, which the next check
            ' handles.
            Dim data = JsonSerializer.Deserialize(Of Stored)(File.ReadAllText(filePath))
            If data IsNot Nothing Then
                name = data.Name
                email = data.Email
            End If
        Catch
            ' Missing/corrupt identity file → start fresh.
        End Try
    End Sub

    ''' <summary>Persists the name and email.</summary>
    Public Shared Sub Save(name As String, email As String)
        Try
            Dim filePath = FilePathFor()
            ' Creates the folder on the first save; an existing folder is left as is.
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            ' Overwrites the whole file each time, so passing Nothing for one value erases what
            ' was stored for it.
            File.WriteAllText(filePath,
                JsonSerializer.Serialize(New Stored With {.Name = name, .Email = email}))
        Catch
            ' Identity persistence is best-effort — never surface a failure.
        End Try
    End Sub
End Class
