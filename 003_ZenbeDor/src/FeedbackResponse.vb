Imports System.Text.Json.Serialization

''' <summary>
''' The server's reply envelope.
''' </summary>
Public Class FeedbackResponse
    ''' <summary>
    ''' A missing field reads as False, so a reply without it counts as a failure.
    ''' </summary>
    <JsonPropertyName("ok")> Public Property Ok As Boolean
    <JsonPropertyName("id")> Public Property Id As String
    <JsonPropertyName("error")> Public Property [Error] As String
End Class
