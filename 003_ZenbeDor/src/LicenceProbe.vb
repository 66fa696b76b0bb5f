Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Best-effort licence probe for the feedback payload: find the newest licence
''' file FenneLio writes and pull whatever identifier is present from its JWT
''' claims. Every operation is individually guarded — the probe must never
''' throw.
''' </summary>
Public NotInheritable Class LicenceProbe
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Cache shared by both public accessors, so the licence file is parsed at most once per
    ''' process.
    ''' </summary>
    Private Shared _loaded As Boolean = False
    Private Shared _key As String = Nothing
    Private Shared _name As String = Nothing

    ''' <summary>Licence key / number, or Nothing if none found.</summary>
    Public Shared Function LicenceKey() As String
        EnsureLoaded()
        Return _key
    End Function

    ''' <summary>Licensed customer / site name, or Nothing if none found.</summary>
    Public Shared Function CustomerName() As String
        EnsureLoaded()
        Return _name
    End Function

    Private Shared Sub EnsureLoaded()
        If _loaded Then Return
        ' Set before any work, so a failed or empty probe is never retried; later calls just
        ' return the cached Nothing values.
        _loaded = True
        Try
            ' The licence the program started under, read as GalneLia reads it (the DPAPI-protected
            ' file and its "lic"/"cust" claims); the scan below is the fallback.
            Dim lic = GalneLia.LicenceClient.CheckLicence("FENNELIO")
            If lic.IsLicensed Then
                _key = lic.LicenceKey
                _name = lic.CustomerName
                Return
            End If
            Dim dir = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "GalneLia", "Licences")
            If Not Directory.Exists(dir) Then Return
            Dim files = Directory.GetFiles(dir, "*.lic", SearchOption.TopDirectoryOnly)
            If files.Length = 0 Then Return

            ' Newest licence file first (the machine's current entitlement).
            Dim newest = files.
                Select(Function(f) New FileInfo(f)).
                OrderByDescending(Function(fi) fi.LastWriteTimeUtc).
                First()
            Dim payload = ReadLicenceText(newest.FullName)
            ' An unreadable or blank licence leaves both values Nothing.
            If String.IsNullOrWhiteSpace(payload) Then Return

            ' A signed .lic is dot-joined base64url segments; the licence
            ' details the probe is after live in segment 2 — the JWT claims,
            ' decoded directly without verifying the signature (the probe only
            ' reports them). Prefer the claim names licenceKey and customerName;
            ' tolerate a couple of looser aliases so the report captures
            ' whatever is present.
            Dim parts = payload.Trim().Split("."c)
            ' Fewer than two segments means there is no claims segment to decode.
            If parts.Length < 2 Then Return
            Dim claimsJson = DecodeBase64Url(parts(1))
            If String.IsNullOrWhiteSpace(claimsJson) Then Return
            Using jdoc = JsonDocument.Parse(claimsJson)
                Dim root = jdoc.RootElement
                ' Aliases are tried left to right, so licenceKey wins over licenceNumber,
                ' licenseKey and jti when several are present.
                _key = FirstClaim(root, New String() {"licenceKey", "licenceNumber", "licenseKey", "jti"})
                _name = FirstClaim(root, New String() {"customerName", "name"})
            End Using
        Catch
            ' Any failure, including claims that are valid JSON but not an object, resets both
            ' values so a half-filled result never leaks out.
            _key = Nothing
            _name = Nothing
        End Try
    End Sub

    Private Shared Function FirstClaim(root As JsonElement, names() As String) As String
        For Each n In names
            Dim el As JsonElement
            If root.TryGetProperty(n, el) Then
                ' Non-string claims are rendered as their raw JSON text, so a numeric jti of 42
                ' comes back as "42".
                Dim v = If(el.ValueKind = JsonValueKind.String, el.GetString(), el.ToString())
                ' Blank values count as missing, so the next alias gets its turn.
                If Not String.IsNullOrWhiteSpace(v) Then Return v
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Reads the licence's raw signed text — plain text as saved, or
    ''' DPAPI ciphertext as a fallback.</summary>
    Private Shared Function ReadLicenceText(licPath As String) As String
        Try
            Dim text = File.ReadAllText(licPath).Trim()
            ' An unprotected signed .lic is JWT-shaped: base64url segments
            ' joined by dots. Use it as-is; otherwise fall back to the
            ' user-scoped DPAPI unwrap.
            If text.Count(Function(c) c = "."c) >= 2 AndAlso Not text.Contains(ChrW(0)) Then
                Return text
            End If
        Catch
        End Try
        Try
            ' Exceptions from the unwrap, such as data protected under another user or bytes that
            ' are not ciphertext, are swallowed into Nothing.
            Return Unprotect(licPath)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Unprotect(licPath As String) As String
        ' The whole file's bytes are treated as ciphertext, and CurrentUser scope means only data
        ' protected under the same Windows user account decrypts here.
        Dim plain = ProtectedData.Unprotect(File.ReadAllBytes(licPath), Nothing, DataProtectionScope.CurrentUser)
        Return Encoding.UTF8.GetString(plain)
    End Function

    Private Shared Function DecodeBase64Url(s As String) As String
        Try
            ' Base64url uses '-' and '_' in place of '+' and '/' and omits padding; both are
            ' restored before standard decoding.
            Dim b64 = s.Replace("-"c, "+"c).Replace("_"c, "/"c)
            ' Example: a 10-character segment has remainder 2 and gains "=="; a remainder of 1
            ' gets no padding, FromBase64String throws, and the Catch returns Nothing.
            Select Case b64.Length Mod 4
                Case 2 : b64 &= "=="
                Case 3 : b64 &= "="
            End Select
            Return Encoding.UTF8.GetString(Convert.FromBase64String(b64))
        Catch
            Return Nothing
        End Try
    End Function
End Class
