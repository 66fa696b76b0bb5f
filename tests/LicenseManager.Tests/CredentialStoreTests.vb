''' <summary>
''' What the licence manager's start reads: whether any licence file exists (else the wizard opens)
''' and the licences listed as cards, from a fresh temporary LocalApplicationData.
''' </summary>
Public Class CredentialStoreTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "licensemanager-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldXdg As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private ReadOnly _oldLocal As String = Environment.GetEnvironmentVariable("LOCALAPPDATA")

    Public Sub New()
        Directory.CreateDirectory(_root)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _root)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _oldXdg)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _oldLocal)
        Directory.Delete(_root, True)
    End Sub

    <Fact>
    Public Sub ListsReadableLicenceFilesAndSkipsCorruptOnes()
        Dim store As New CredentialStore()
        Assert.False(store.HasAnyCredentials())

        ' A plain JSON licence (the store's fallback format) and a corrupt file beside it.
        File.WriteAllText(Path.Combine(store.GetStorageFolder(), "FENNELIO.lic"),
            "{""ProductCode"":""FENNELIO"",""LicenceKey"":""AAAA-BBBB-CCCC-DDDD"",""CustomerName"":""Ada Test"",""Features"":[""Motor""]}")
        File.WriteAllText(Path.Combine(store.GetStorageFolder(), "OTHER.lic"), "not a licence")

        Assert.True(store.HasAnyCredentials())
        Dim licence = Assert.Single(store.GetAllLicences())
        Assert.Equal("Ada Test", licence.CustomerName)
        Assert.Equal({"Motor"}, licence.Features)
    End Sub
End Class
