' Keeps one licence per product code, in a file named by the upper-cased code plus ".lic" inside a
' per-user local application-data folder. Saving writes indented JSON, encrypts it with DPAPI in
' current-user scope plus a fixed entropy string, and stores it as Base64. Loading reverses these
' steps, then falls back to reading the file as plain JSON, and returns Nothing if both fail.
' Listing runs every matching file through that same loader.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Persists licence info to a Licences folder under %LOCALAPPDATA% using DPAPI encryption.
''' </summary>
Public Class CredentialStore

	Private ReadOnly _folder As String

	Public Sub New()
		_folder = Path.Combine(
			Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
			"GalneLia", "Licences")
		' Does nothing if the folder already exists, and it keeps the later GetFiles calls from
		' throwing on a first run.
		Directory.CreateDirectory(_folder)
	End Sub

	''' <summary>True if at least one licence file exists.</summary>
	Public Function HasAnyCredentials() As Boolean
		Return Directory.GetFiles(_folder, "*.lic").Length > 0
	End Function

	Public Function GetAllLicences() As List(Of LicenceInfo)
		Dim results As New List(Of LicenceInfo)
		For Each licenceFile In Directory.GetFiles(_folder, "*.lic")
			Try
				Dim info = LoadLicence(licenceFile)
				' Unreadable files come back as Nothing and are left out of the list.
				If info IsNot Nothing Then results.Add(info)
			Catch
				' Skip corrupt files
			End Try
		Next
		Return results
	End Function

	Public Function GetLicence(productCode As String) As LicenceInfo
		' Upper-casing makes "abc" and "ABC" resolve to the same ABC.lic, matching SaveLicence and
		' DeleteLicence.
		Dim licencePath = Path.Combine(_folder, $"{productCode.ToUpper()}.lic")
		' Returns Nothing for a missing file, and LoadLicence also returns Nothing for an
		' unreadable one.
		If Not File.Exists(licencePath) Then Return Nothing
		Return LoadLicence(licencePath)
	End Function

	Public Sub SaveLicence(info As LicenceInfo)
		Dim licencePath = Path.Combine(_folder, $"{info.ProductCode.ToUpper()}.lic")
		Dim json = JsonConvert.SerializeObject(info, Formatting.Indented)
		File.WriteAllText(licencePath, EncryptString(json))
	End Sub

	Public Sub DeleteLicence(productCode As String)
		Dim licencePath = Path.Combine(_folder, $"{productCode.ToUpper()}.lic")
		If File.Exists(licencePath) Then File.Delete(licencePath)
	End Sub

	''' <summary>Gets the credential folder path for UI display.</summary>
	Public Function GetStorageFolder() As String
		Return _folder
	End Function

	' --- Private ---

	Private Function LoadLicence(filePath As String) As LicenceInfo
		Try
			Dim encrypted = File.ReadAllText(filePath)
			Dim json = DecryptString(encrypted)
			Return JsonConvert.DeserializeObject(Of LicenceInfo)(json)
		Catch
			' Try reading as plain JSON (for backwards compat or if encryption failed)
			Try
				Dim json = File.ReadAllText(filePath)
				Return JsonConvert.DeserializeObject(Of LicenceInfo)(json)
			Catch
				Return Nothing
			End Try
		End Try
	End Function

	Private Shared Function EncryptString(plainText As String) As String
		Dim entropy = Encoding.UTF8.GetBytes("GalneLia_LicenceStore_v1")
		' CurrentUser scope ties decryption to this Windows account, and DecryptString must use
		' the same entropy bytes.
		Dim bytes = ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), entropy, DataProtectionScope.CurrentUser)
		Return Convert.ToBase64String(bytes)
	End Function

	Private Shared Function DecryptString(cipherText As String) As String
		Dim entropy = Encoding.UTF8.GetBytes("GalneLia_LicenceStore_v1")
		Dim bytes = ProtectedData.Unprotect(Convert.FromBase64String(cipherText), entropy, DataProtectionScope.CurrentUser)
		Return Encoding.UTF8.GetString(bytes)
	End Function

End Class
