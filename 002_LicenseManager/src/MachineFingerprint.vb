Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.Win32

Public Class MachineFingerprint

    Public Shared Function GetMachineHash() As String
        ' Parts are joined in a fixed order of CPU name, machine GUID and machine name; a missing
        ' registry value is skipped, so a hash still forms but differs, and changing the order or
        ' separator changes every hash.
        Dim parts As New List(Of String)

        Dim cpuName = GetRegistryValue("HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString")
        If Not String.IsNullOrEmpty(cpuName) Then parts.Add(cpuName)

        Dim cryptoId = GetRegistryValue("SOFTWARE\Microsoft\Cryptography", "MachineGuid")
        If Not String.IsNullOrEmpty(cryptoId) Then parts.Add(cryptoId)

        parts.Add(Environment.MachineName)

        Dim combined = String.Join("|", parts)
        Dim hashBytes = SHA256.HashData(Encoding.UTF8.GetBytes(combined))
        Dim hex = BitConverter.ToString(hashBytes).Replace("-", "").ToLower()

        ' Only the first 32 of the 64 hex digits are kept, grouped 8-4-4-4-12 in GUID style.
        Return $"{hex.Substring(0, 8)}-{hex.Substring(8, 4)}-{hex.Substring(12, 4)}-{hex.Substring(16, 4)}-{hex.Substring(20, 12)}"
    End Function

    Public Shared Function GetMachineLabel() As String
        Return $"{Environment.MachineName} ({Environment.OSVersion.Platform})"
    End Function

    Private Shared Function GetRegistryValue(keyPath As String, valueName As String) As String
        ' Off Windows there is no registry (it throws): the value counts as absent, as 005 treats it.
        If Not OperatingSystem.IsWindows() Then Return String.Empty
        Using key = Registry.LocalMachine.OpenSubKey(keyPath)
            ' A missing key or value yields an empty string, which GetMachineHash treats as
            ' absent.
            If key Is Nothing Then Return String.Empty
            Return If(key.GetValue(valueName)?.ToString(), String.Empty)
        End Using
    End Function

End Class
