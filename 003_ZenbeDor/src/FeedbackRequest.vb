Imports System.Text.Json.Serialization

''' <summary>
''' Server-facing feedback payload, serialized as JSON with the property
''' names given by the JsonPropertyName attributes.
''' </summary>
''' <remarks>
''' DesignFileName is informational; DesignJson is what gets stored.
''' </remarks>
Public Class FeedbackRequest
    ' "bug" by default
    <JsonPropertyName("type")> Public Property FeedbackType As String = "bug"
    ' always "app" from this client by default.
    <JsonPropertyName("source")> Public Property Source As String = "app"

    ' Optional self-identification.
    <JsonPropertyName("reporterName")> Public Property ReporterName As String
    ''' <summary>
    ''' Properties left unset are sent as JSON null, because the serializer runs with its default
    ''' options.
    ''' </summary>
    <JsonPropertyName("reporterEmail")> Public Property ReporterEmail As String

    ' FenneLio licence key.
    <JsonPropertyName("licenceKey")> Public Property LicenceKey As String

    ' Environment identity of the running application.
    <JsonPropertyName("appVersion")> Public Property AppVersion As String
    ''' <summary>
    ''' The caller fills these in; nothing here reads the environment.
    ''' </summary>
    <JsonPropertyName("os")> Public Property OsDescription As String

    ' Free-form severity string.
    <JsonPropertyName("severity")> Public Property Severity As String

    ''' <summary>
    ''' No presence or length checks are made here, so empty values are sent as they are.
    ''' </summary>
    <JsonPropertyName("title")> Public Property Title As String
    <JsonPropertyName("description")> Public Property Description As String

    ' Tail of the application log.
    <JsonPropertyName("logTail")> Public Property LogTail As String

    ' Release manifest text.
    <JsonPropertyName("manifest")> Public Property Manifest As String

    ' Snapshot of the design currently loaded in the app.
    <JsonPropertyName("designFileName")> Public Property DesignFileName As String
    ''' <summary>
    ''' The design travels as a JSON string inside the JSON body, so its quotes are escaped rather
    ''' than nested as an object.
    ''' </summary>
    <JsonPropertyName("designJson")> Public Property DesignJson As String

    ' Attached images. Each FeedbackImage's bytes are inlined as base64 in the
    ' same JSON body.
    <JsonPropertyName("imageCount")> Public Property ImageCount As Integer
    ''' <summary>
    ''' ImageCount is not derived from Images, so the caller must keep the two consistent, for
    ''' example 2 for a two-item list. A list left unset is sent as null.
    ''' </summary>
    <JsonPropertyName("images")> Public Property Images As List(Of FeedbackImage)
End Class
