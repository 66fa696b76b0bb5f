Imports Microsoft.IdentityModel.JsonWebTokens
Imports Microsoft.IdentityModel.Tokens
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32

''' <summary>
''' Decides whether a product is licensed on this computer and reports the outcome in a
''' LicenceCheckResult, whose defaults describe an unlicensed result with no reason. CheckLicence
''' builds the file path from the product code, and ReadLicenceFile turns the file into a compact
''' token string. ValidateJwt then checks the token's signature, issuer, audience and lifetime.
''' Finally the token's machine and product claims are compared with GetMachineHash and the
''' requested code. Every failing step returns early with only FailReason set, so IsLicensed becomes
''' True only after all checks pass.
''' </summary>
Public Class LicenceCheckResult
    Public Property IsLicensed As Boolean = False
    Public Property ProductCode As String = String.Empty
    Public Property CustomerName As String = String.Empty
    Public Property LicenceKey As String = String.Empty
    Public Property ExpiryDate As DateTime = DateTime.MinValue
    Public Property FailReason As String = String.Empty
End Class

''' <summary>
''' All members are Shared and read only constants, the file system and the registry, so calls keep
''' no state between them.
''' </summary>
Public Class LicenceClient
    Private Const LicenceFolder As String = "GalneLia\Licences"
    ''' <summary>
    ''' These bytes are passed to Unprotect as extra entropy and must match the bytes used when the
    ''' file was protected; otherwise Unprotect throws and reading falls through to the plain
    ''' formats.
    ''' </summary>
    Private Const StoreEntropy As String = "GalneLia_LicenceStore_v1"
    ''' <summary>
    ''' Issuer and Audience must equal the token's iss and aud claims, or validation fails.
    ''' </summary>
    Private Const Issuer As String = "LicenceServer"
    Private Const Audience As String = "LicenceClients"

    ''' <summary>
    ''' ValidateJwt imports this PKCS#1 PEM on each call to verify RS256 signatures.
    ''' </summary>
    Private Const PublicKeyPem As String =
        "-----BEGIN RSA PUBLIC KEY-----" & vbLf &
        "MIIBCgKCAQEAm2PeDuprkLgro/zMBbnhSr7UmsLAUALOa0E+HzYRRnZysna2PoIg" & vbLf &
        "vHaOelJ+S5ouFqR67w0WAD3ENSkg+jaAuXyBj5VKJMBvmUrgqd28DxSp2re1uF08" & vbLf &
        "OKB1zDzfN6XnffKebzyivycUpd8x8zx5W+7nm38pv3u4D9YOwZbkBaaBFqHIvhSj" & vbLf &
        "rpdYioLGIW6Sw5y6ceJV4/fX3QZP5VPTm75XllilGDqQvQ825NFglo2bilfHRLzT" & vbLf &
        "WG75q3IVXCZ5AkTc+9hYhIUMF5Y/GIbVTvBuRqsKTSBTYmz44e43TOE4kVW3zeVp" & vbLf &
        "q/1fq/O7DhGMJDG3tyM4Svbn7s6Hl7cCVQIDAQAB" & vbLf &
        "-----END RSA PUBLIC KEY-----"

    Public Shared Function CheckLicence(productCode As String) As LicenceCheckResult
        ' ProductCode is echoed even when the check fails.
        Dim result As New LicenceCheckResult With {.ProductCode = productCode}

        Try
            Dim path = GetLicencePath(productCode)

            If Not IO.File.Exists(path) Then
                result.FailReason = "No licence file found."
                Return result
            End If

            Dim jwt = ReadLicenceFile(path)
            If String.IsNullOrWhiteSpace(jwt) Then
                result.FailReason = "Licence file is empty or unreadable."
                Return result
            End If

            ' Validate JWT signature & claims
            Dim token = ValidateJwt(jwt)
            If token Is Nothing Then
                result.FailReason = "Licence is invalid or has been tampered with."
                Return result
            End If

            ' Verify machine binding
            Dim claimedHash = GetClaim(token, "machine")
            ' A missing claim comes back as an empty string, which never matches the 36-character
            ' machine hash.
            If Not claimedHash.Equals(GetMachineHash(), StringComparison.OrdinalIgnoreCase) Then
                result.FailReason = "Licence is registered to a different computer."
                Return result
            End If

            ' Verify product matches
            Dim claimedProduct = GetClaim(token, "prod")
            ' The comparison ignores case, and GetLicencePath upper-cases the code, so "abc" and
            ' "ABC" use the same file and pass this check alike.
            If Not claimedProduct.Equals(productCode, StringComparison.OrdinalIgnoreCase) Then
                result.FailReason = "Licence is for a different product."
                Return result
            End If

            ' All checks passed. Populate result from claims.
            result.IsLicensed = True
            result.CustomerName = GetClaim(token, "cust")
            result.LicenceKey = GetClaim(token, "lic")
            ' ValidTo is read from the token's exp claim.
            result.ExpiryDate = token.ValidTo

        Catch ex As Exception
            ' This also catches a Nothing productCode, which throws when GetLicencePath
            ' upper-cases it.
            result.FailReason = $"Licence check error: {ex.Message}"
        End Try

        Return result
    End Function

    Private Shared Function GetLicencePath(productCode As String) As String
        ' For "abc", this gives LocalApplicationData\<LicenceFolder>\ABC.lic under the current
        ' user's profile.
        Return IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            LicenceFolder,
            $"{productCode.ToUpper()}.lic")
    End Function

    ''' <summary>
    ''' Read licence file. Handles both new DPAPI-encrypted format (JSON)
    ''' and legacy plain JWT format for backwards compatibility.
    ''' </summary>
    Private Shared Function ReadLicenceFile(path As String) As String
        ' Try DPAPI-encrypted JSON format first
        Try
            ' Each of the three attempts rereads the file independently, and any exception moves
            ' on to the next format.
            Dim encryptedBase64 = IO.File.ReadAllText(path).Trim()
            Dim encryptedBytes = Convert.FromBase64String(encryptedBase64)

            Dim entropyBytes = Encoding.UTF8.GetBytes(StoreEntropy)
            ' With CurrentUser scope, only the same Windows user can decrypt the data.
            Dim decryptedBytes = ProtectedData.Unprotect(encryptedBytes, entropyBytes, DataProtectionScope.CurrentUser)
            Dim json = Encoding.UTF8.GetString(decryptedBytes)

            Dim jwt = ExtractJwt(json)
            If Not String.IsNullOrWhiteSpace(jwt) Then
                Return jwt
            End If
        Catch
        End Try

        ' Fall back to legacy plain text JSON
        Try
            Dim json = IO.File.ReadAllText(path)
            Dim jwt = ExtractJwt(json)
            If Not String.IsNullOrWhiteSpace(jwt) Then
                Return jwt
            End If
        Catch
        End Try

        ' Fall back to legacy raw JWT
        Try
            Dim content = IO.File.ReadAllText(path).Trim()
            ' A compact signed token has three segments and so exactly two dots; only the dots are
            ' counted here, and the signature is checked later.
            If content.Count(Function(c) c = "."c) = 2 Then
                Return content
            End If
        Catch
        End Try

        ' CheckLicence reports an empty string as an empty or unreadable file.
        Return String.Empty
    End Function

    Private Shared Function ExtractJwt(json As String) As String
        Try
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim prop As JsonElement
                ' The PascalCase name wins if both are present; a non-string value makes GetString
                ' throw, which yields an empty string.
                If doc.RootElement.TryGetProperty("JwtToken", prop) Then
                    Return If(prop.GetString(), String.Empty)
                ElseIf doc.RootElement.TryGetProperty("jwtToken", prop) Then
                    Return If(prop.GetString(), String.Empty)
                End If
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    Private Shared Function ValidateJwt(jwt As String) As JsonWebToken
        Try
            Dim rsaKey = RSA.Create()
            rsaKey.ImportFromPem(PublicKeyPem)

            Dim handler As New JsonWebTokenHandler()
            ' Only RS256 tokens are accepted, and the 5-minute skew lets a token pass up to five
            ' minutes after its expiry.
            Dim validationParams As New TokenValidationParameters With {
                .ValidateIssuerSigningKey = True,
                .IssuerSigningKey = New RsaSecurityKey(rsaKey),
                .ValidAlgorithms = {SecurityAlgorithms.RsaSha256},
                .ValidateIssuer = True,
                .ValidIssuer = Issuer,
                .ValidateAudience = True,
                .ValidAudience = Audience,
                .ValidateLifetime = True,
                .ClockSkew = TimeSpan.FromMinutes(5)
            }

            ' An invalid token sets IsValid to False rather than throwing, and .Result waits
            ' synchronously for the check.
            Dim result = handler.ValidateTokenAsync(jwt, validationParams).Result
            If Not result.IsValid Then Return Nothing
            ' TryCast yields Nothing if the validated token is of another type.
            Return TryCast(result.SecurityToken, JsonWebToken)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function GetClaim(token As JsonWebToken, name As String) As String
        Try
            Dim obj As Object = Nothing
            If token.TryGetPayloadValue(Of Object)(name, obj) Then
                ' A numeric claim becomes its text form, and an absent or null claim becomes an
                ' empty string.
                Return If(obj?.ToString(), String.Empty)
            End If
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Compute a SHA256 hash from stable machine identifiers. Used to match the
    ''' machine hash embedded in the JWT by the licence server.
    ''' </summary>
    Public Shared Function GetMachineHash() As String
        ' The parts are joined in a fixed order, for example "cpu|guid|name". A registry value
        ' that cannot be read is left out, which changes the joined string and so the hash.
        Dim parts As New List(Of String)

        ' CPU name
        Dim cpuName = GetRegistryValue("HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString")
        If Not String.IsNullOrEmpty(cpuName) Then
            parts.Add(cpuName)
        End If

        ' Windows install GUID - stable across reboots
        Dim machineGuid = GetRegistryValue("SOFTWARE\Microsoft\Cryptography", "MachineGuid")
        If Not String.IsNullOrEmpty(machineGuid) Then
            parts.Add(machineGuid)
        End If

        ' Computer name
        parts.Add(Environment.MachineName)

        Dim combined = String.Join("|", parts)
        Dim hash = SHA256.HashData(Encoding.UTF8.GetBytes(combined))
        ' This gives 64 lowercase hex characters from the 32-byte digest.
        Dim hex = BitConverter.ToString(hash).Replace("-", "").ToLower()
        ' Only the first 32 hex characters are kept, grouped 8-4-4-4-12 like a GUID.
        Return $"{hex.Substring(0, 8)}-{hex.Substring(8, 4)}-{hex.Substring(12, 4)}-{hex.Substring(16, 4)}-{hex.Substring(20, 12)}"
    End Function

    Private Shared Function GetRegistryValue(keyPath As String, valueName As String) As String
        Try
            ' A missing key returns an empty string, and exceptions such as denied access do too.
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath)
                If key Is Nothing Then Return String.Empty
                Return If(key.GetValue(valueName)?.ToString(), String.Empty)
            End Using
        Catch
        End Try
        Return String.Empty
    End Function
End Class
