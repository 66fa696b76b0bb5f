' Saves a new project to a temporary folder, reloads it, and checks that the name, the registered
' external tools and the folder layout survive the round trip. It also checks that Load refuses a
' folder with no manifest and a manifest whose FormatVersion is above what the code reads. Each
' test works in a folder named with a fresh GUID and deletes it in Finally.
Imports ZenbeDor.FileIO

Public Class ProjectFileTests

    <Fact>
    Public Sub ProjectSaveAsThenLoadKeepsNameToolsAndFolders()
        Dim root = Path.Combine(Path.GetTempPath(), "zd-proj-" & Guid.NewGuid().ToString("N"))
        Try
            Dim p As New FenneLioProject()
            p.RegisterExternalTool("ReverseSets")
            Assert.True(p.IsDirty)
            ' SaveAs gets the path "root\Box", and the assertions below expect the project name to
            ' come from that last segment and the dirty flag set by RegisterExternalTool to be
            ' cleared.
            p.SaveAs(Path.Combine(root, "Box"))

            Assert.False(p.IsDirty)
            Assert.Equal("Box", p.ProjectName)
            Assert.True(Directory.Exists(p.DriversPath))
            Assert.True(FenneLioProject.IsProjectFolder(p.FolderPath))

            Dim q = FenneLioProject.Load(p.FolderPath)
            Assert.Equal("Box", q.ProjectName)
            Assert.Equal({"ReverseSets"}, q.ExternalTools)
        Finally
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProjectLoadRejectsNewerFormatAndMissingManifest()
        Dim dir = Path.Combine(Path.GetTempPath(), "zd-proj-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            ' This runs before any manifest exists, so the empty folder must give
            ' FileNotFoundException rather than the format error checked next.
            Assert.Throws(Of FileNotFoundException)(Sub() FenneLioProject.Load(dir))
            File.WriteAllText(Path.Combine(dir, FenneLioProject.ManifestFileName), "{""FormatVersion"": 99}")
            Assert.Throws(Of InvalidDataException)(Sub() FenneLioProject.Load(dir))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
