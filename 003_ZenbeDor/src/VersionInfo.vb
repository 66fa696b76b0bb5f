Imports System.Text.Json.Serialization

''' <summary>
''' Shape of the body returned by GET /api/version on the licence server.
''' </summary>
Public Class VersionInfo
    ' Latest released version as a string.
    <JsonPropertyName("latestVersion")> Public Property LatestVersion As String

    ' Download path or full URL. May be empty.
    <JsonPropertyName("downloadUrl")> Public Property DownloadUrl As String

    ' Lowest supported version. May be empty.
    <JsonPropertyName("minSupportedVersion")> Public Property MinSupportedVersion As String

    ' Human-readable release notes.
    <JsonPropertyName("message")> Public Property Message As String
End Class
