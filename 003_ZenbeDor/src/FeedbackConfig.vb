Imports System.IO
Imports System.Text.Json

''' <summary>
''' Feedback connection settings, read from appsettings.json at runtime.
''' </summary>
''' <remarks>
''' Keys read:
'''   "Feedback": { "BaseUrl": "...", "BoardUrl": "...", "ApiKey": "..." }
''' Falls back to the built-in defaults when a key is absent or blank.
''' </remarks>
Public NotInheritable Class FeedbackConfig
    ''' <summary>
    ''' Used whenever appsettings.json is absent or unreadable, or holds no non-blank string for the
    ''' matching key.
    ''' </summary>
    Public Const DefaultBaseUrl As String = "https://licence.example"
    Public Const DefaultBoardUrl As String = "https://licence.example/board"
    Public Const DefaultApiKey As String = "YOUR_API_KEY"

    ''' <summary>
    ''' Flattened settings, built once by EnsureLoaded and only read after that; Nothing means they
    ''' are not loaded yet.
    ''' </summary>
    Private Shared _map As Dictionary(Of String, String) = Nothing
    Private Shared ReadOnly _sync As New Object()

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property BaseUrl As String
        Get
            ' Trailing slashes are stripped so that callers can append paths such as /api/feedback
            ' without producing a double slash.
            Return Value("Feedback:BaseUrl", DefaultBaseUrl).TrimEnd("/"c)
        End Get
    End Property

    Public Shared ReadOnly Property BoardUrl As String
        Get
            Return Value("Feedback:BoardUrl", DefaultBoardUrl)
        End Get
    End Property

    Public Shared ReadOnly Property ApiKey As String
        Get
            Return Value("Feedback:ApiKey", DefaultApiKey)
        End Get
    End Property

    ''' <summary>Returns the value at the colon-delimited key (e.g. "Feedback:ApiKey"),
    ''' or the supplied fallback when the key is missing or blank.</summary>
    Public Shared Function Value(key As String, fallback As String) As String
        Try
            EnsureLoaded()
            Dim v As String = Nothing
            ' A key that is present but blank, such as ApiKey set to spaces, counts as missing and
            ' returns the fallback, and so does any exception.
            If _map IsNot Nothing AndAlso _map.TryGetValue(key, v) AndAlso Not String.IsNullOrWhiteSpace(v) Then
                Return v
            End If
        Catch
        End Try
        Return fallback
    End Function

    Private Shared Sub EnsureLoaded()
        ' The unlocked test skips the lock after the first load, and the locked test stops a
        ' second thread from rebuilding the map. A missing or unparsable file still ends in an
        ' assigned empty map, so the file is read at most once per process and every lookup then
        ' falls back.
        If _map IsNot Nothing Then Return
        SyncLock _sync
            If _map IsNot Nothing Then Return
            ' Lookups ignore case, so feedback:apikey finds Feedback:ApiKey.
            Dim m As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                Dim settingsPath As String = Path.Combine(AppContext.BaseDirectory, "appsettings.json")
                If File.Exists(settingsPath) Then
                    Using doc As JsonDocument = JsonDocument.Parse(File.ReadAllText(settingsPath))
                        Flatten(doc.RootElement, String.Empty, m)
                    End Using
                End If
            Catch
            End Try
            _map = m
        End SyncLock
    End Sub

    Private Shared Sub Flatten(el As JsonElement, prefix As String, m As Dictionary(Of String, String))
        Select Case el.ValueKind
            Case JsonValueKind.Object
                For Each prop As JsonProperty In el.EnumerateObject()
                    ' Nested object names are joined with colons, so {"Feedback":{"ApiKey":"x"}}
                    ' becomes the key Feedback:ApiKey with the value x.
                    Dim key As String = If(prefix.Length = 0, prop.Name, prefix & ":" & prop.Name)
                    Flatten(prop.Value, key, m)
                Next
            Case JsonValueKind.Array
                Dim i As Integer = 0
                For Each item As JsonElement In el.EnumerateArray()
                    ' Array items are keyed by their zero-based index, such as Hosts:0 and
                    ' Hosts:1.
                    Flatten(item, prefix & ":" & i.ToString(), m)
                    i += 1
                Next
            Case JsonValueKind.String
                ' A bare string at the root has no key, so it is dropped.
                If prefix.Length > 0 Then m(prefix) = el.GetString()
            Case JsonValueKind.Undefined, JsonValueKind.Null
                ' Null entries add no key, so Value returns its fallback for them.
                Exit Sub
            Case Else
                ' Numbers and booleans are stored as text, so a value of 20 becomes "20".
                If prefix.Length > 0 Then m(prefix) = el.ToString()
        End Select
    End Sub
End Class
