Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Gathers the environment block sent with every feedback submission:
''' app version, OS and a recent log tail. Every probe is individually
''' try-wrapped: a failing probe yields an empty field, never an exception.
''' </summary>
Public NotInheritable Class FeedbackEnvironment
    ''' <summary>
    ''' The private constructor keeps the class static-only; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>App version (e.g. "0.1.2"). Prefers the assembly
    ''' informational version; falls back to the assembly version.</summary>
    Public Shared Function AppVersion() As String
        ' Any exception from reflection lands in the empty Catch and falls through to the "0.0.0"
        ' default, so callers always get a non-empty string.
        Try
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            Dim info = TryCast(Attribute.GetCustomAttribute(
                asm, GetType(AssemblyInformationalVersionAttribute)),
                AssemblyInformationalVersionAttribute)
            If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.InformationalVersion) Then
                Dim s = info.InformationalVersion
                ' Strip any source-revision suffix ("1.2+abc1234").
                Dim plus = s.IndexOf("+"c)
                ' The check is greater than zero rather than not-negative, so a value beginning
                ' with "+" is returned whole; for "1.2+abc1234" plus is 3 and the result is "1.2".
                If plus > 0 Then s = s.Substring(0, plus)
                Return s
            End If
            Dim v = asm.GetName().Version
            If v IsNot Nothing Then Return $"{v.Major}.{v.Minor}.{v.Build}"
        Catch
        End Try
        Return "0.0.0"
    End Function

    ''' <summary>OS description, e.g. "Microsoft Windows 10.0.22631".</summary>
    Public Shared Function OsDescription() As String
        Try
            Dim os = RuntimeInformation.OSDescription
            ' A blank description moves on to the older Environment.OSVersion probe instead of
            ' returning empty text.
            If Not String.IsNullOrWhiteSpace(os) Then Return os.Trim()
        Catch
        End Try
        Try
            Return Environment.OSVersion.ToString()
        Catch
            ' Both probes failed, so this is the one path where the result is Nothing rather than
            ' text.
            Return Nothing
        End Try
    End Function

    ''' <summary>The tail of the most recently written .log or .txt file — the
    ''' file name plus the last <paramref name="lines"/> lines, newline-joined.
    ''' Any failure yields Nothing.</summary>
    Public Shared Function LogTail(Optional lines As Integer = 40) As String
        Try
            ' Log roots: the per-user FenneLio tree under %LOCALAPPDATA%, then the
            ' app base as fallback.
            Dim roots As New List(Of String)()
            ' The folder lookups sit in their own Try so that a failure here still leaves the
            ' base-directory root to search.
            Try
                roots.Add(Path.Combine(Environment.GetFolderPath(
                    Environment.SpecialFolder.LocalApplicationData),
                    "GalneLia", "FenneLio", "Logs"))
                roots.Add(Path.Combine(Environment.GetFolderPath(
                    Environment.SpecialFolder.LocalApplicationData),
                    "GalneLia", "FenneLio"))
            Catch
            End Try
            roots.Add(Path.Combine(AppContext.BaseDirectory, "Logs"))

            Dim newest As FileInfo = Nothing
            ' Every root is scanned and the single newest file across all of them wins, not the
            ' first root that has files; the strict greater-than keeps the earlier-found file on
            ' an exact timestamp tie.
            For Each root In roots
                ' Per-root guard: an unreadable folder is skipped instead of abandoning the whole
                ' search.
                Try
                    If Not Directory.Exists(root) Then Continue For
                    For Each pattern In {"*.log", "*.txt"}
                        For Each f In Directory.GetFiles(root, pattern, SearchOption.TopDirectoryOnly)
                            Dim fi As New FileInfo(f)
                            If newest Is Nothing OrElse fi.LastWriteTimeUtc > newest.LastWriteTimeUtc Then
                                newest = fi
                            End If
                        Next
                    Next
                Catch
                End Try
            Next
            If newest Is Nothing Then Return Nothing

            ' Share-friendly read (we also want a tail of a log FenneLio is
            ' currently writing).
            Dim content As String
            ' FileShare.ReadWrite lets the open succeed while another writer still holds the file
            ' open.
            Using fs As New FileStream(newest.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  sr As New StreamReader(fs)
                content = sr.ReadToEnd()
            End Using
            ' CRLF is folded to LF first so files with either line ending split the same way.
            Dim all = content.Replace(vbCrLf, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
            If all.Length = 0 Then Return Nothing
            Dim take = Math.Min(lines, all.Length)
            Dim tail = String.Join(vbLf, all.Skip(all.Length - take))
            If String.IsNullOrWhiteSpace(tail) Then Return Nothing
            ' The file name goes on the first line so the reader knows which log the tail came
            ' from.
            Return newest.Name & vbLf & tail
        Catch
            Return Nothing
        End Try
    End Function
End Class
