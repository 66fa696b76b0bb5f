''' <summary>
''' What the licence manager's start reads: whether any licence file exists (else the wizard opens)
''' and the licences listed as cards, from a fresh temporary LocalApplicationData.
''' </summary>
Public Class CredentialStoreTests
    Inherits TempLocalAppData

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
