Imports System.Text.Json.Serialization

Public Class FeedbackImage
    <JsonPropertyName("fileName")> Public Property FileName As String
    ''' <summary>
    ''' The default is image/png, so callers attaching other formats must set this to match the
    ''' bytes carried in Base64.
    ''' </summary>
    <JsonPropertyName("contentType")> Public Property ContentType As String = "image/png"
    ''' Base64-encoded file content, plain ASCII, so it survives JSON serialisation
    ''' without escape-encoding the bytes.
    <JsonPropertyName("base64")> Public Property Base64 As String
End Class
