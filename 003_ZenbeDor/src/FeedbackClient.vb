Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Thin HTTP client that posts a <see cref="FeedbackRequest"/> to the licence
''' server's POST /api/feedback endpoint. One shared HttpClient is reused for the
''' app's lifetime so we do not exhaust sockets (HttpClient is designed to be
''' shared and is thread-safe). Requests that fail return <c>Ok = False</c>
''' with an Error set rather than throwing.
''' </summary>
''' <remarks>
''' Attachments are carried as inline base64 strings inside the JSON body
''' rather than multipart parts.
''' </remarks>
Public Class FeedbackClient
    ''' <summary>
    ''' One instance serves every call. Hitting the 20-second timeout throws, which SubmitAsync
    ''' turns into an Ok = False result and GetVersionAsync turns into Nothing.
    ''' </summary>
    Private Shared ReadOnly _http As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(20)
    }
    ''' <summary>
    ''' These options are used only for reading replies, so the server's field casing does not
    ''' matter. Requests are serialized with the default options and follow the JsonPropertyName
    ''' attributes.
    ''' </summary>
    Private Shared ReadOnly _opts As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True
    }

    Public Shared Async Function SubmitAsync(req As FeedbackRequest) As Task(Of FeedbackResponse)
        Try
            Dim body As String = JsonSerializer.Serialize(req)
            ' Settings are read on every call, but FeedbackConfig loads its file only once.
            Using msg As New HttpRequestMessage(HttpMethod.Post, FeedbackConfig.BaseUrl & "/api/feedback")
                ' API key in a header, not in the body, not in the query string.
                msg.Headers.TryAddWithoutValidation("X-FenneLio-Key", FeedbackConfig.ApiKey)
                msg.Content = New StringContent(body, Encoding.UTF8, "application/json")
                Using resp As HttpResponseMessage = Await _http.SendAsync(msg)
                    ' The body is read whatever the status, so an error reply can still carry its
                    ' own error text.
                    Dim text As String = Await resp.Content.ReadAsStringAsync()
                    Dim parsed As FeedbackResponse = Nothing
                    Try
                        parsed = JsonSerializer.Deserialize(Of FeedbackResponse)(text, _opts)
                    Catch
                    End Try
                    ' Empty, non-JSON and literal null bodies all land here. For example, an HTML
                    ' page with status 502 gives "Server returned 502 with an unreadable body."
                    If parsed Is Nothing Then
                        Return New FeedbackResponse() With {
                            .Ok = False,
                            .Error = $"Server returned {CInt(resp.StatusCode)} with an unreadable body."
                        }
                    End If
                    ' A parsed body that came with a failed status keeps the server's error text
                    ' if it has one, and otherwise gets the bare status code.
                    If Not resp.IsSuccessStatusCode AndAlso String.IsNullOrWhiteSpace(parsed.Error) Then
                        parsed.Error = $"Server returned {CInt(resp.StatusCode)}."
                    End If
                    ' Any non-2xx status forces Ok to False even if the body claimed success. On a
                    ' 2xx status, Ok is whatever the body said, and False when the body omits it.
                    If Not resp.IsSuccessStatusCode Then parsed.Ok = False
                    Return parsed
                End Using
            End Using
        Catch ex As Exception
            Return New FeedbackResponse() With {
                .Ok = False,
                .Error = ex.Message
            }
        End Try
    End Function

    ''' Fetch the server-side latest-version descriptor. Anonymous GET, no body.
    ''' Returns Nothing on any error instead of throwing.
    Public Shared Async Function GetVersionAsync() As Task(Of VersionInfo)
        Try
            ' No key header is sent. Any non-2xx status, network failure, timeout or bad JSON
            ' yields Nothing, so callers must check the result before using it.
            Using resp As HttpResponseMessage = Await _http.GetAsync(FeedbackConfig.BaseUrl & "/api/version")
                If Not resp.IsSuccessStatusCode Then Return Nothing
                Dim text As String = Await resp.Content.ReadAsStringAsync()
                Return JsonSerializer.Deserialize(Of VersionInfo)(text, _opts)
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Class
