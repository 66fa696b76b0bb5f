' Checks that design files and the drivers-state file come back unchanged after a save and a load
' through ZenbeDor.FileIO. Each test works in its own temp folder and deletes it in Finally. The
' round trip fills every motor key and one key from each other section, then compares the loaded
' values and the order of the motor keys. Loading must reject a JSON null and malformed text. A
' missing drivers-state file loads as an empty state.
Imports ZenbeDor.FileIO

Public Class DesignFileTests

    Private Shared Function TempDir() As String
        ' The GUID in "N" format makes each folder name unique, so tests running at the same time
        ' never share a folder.
        Dim d = Path.Combine(Path.GetTempPath(), "zd-design-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub DesignFileRoundTripKeepsEverySectionInOrder()
        Dim dir = TempDir()
        Try
            Dim df As New FenneLioDesignFile With {.DesignName = "Woofer 12"}
            ' Each key is stored as itself plus "-v", so "MGTH" is saved as "MGTH-v", the value
            ' checked after loading.
            For Each k In FenneLioDesignFile.MotorFieldKeys
                df.Motor(k) = k & "-v"
            Next
            df.VoiceCoil("VCID") = "40.3"
            df.Thermal("Th_Tamb") = "25"
            df.SoftParts("Sd") = "0.0491"
            df.Spider("OD") = "180"
            df.Diaphragm("Profile") = "Straight"
            Dim p = Path.Combine(dir, "Woofer 12" & FenneLioProject.DesignExtension)
            df.SaveToFile(p)

            Dim back = FenneLioDesignFile.LoadFromFile(p)
            Assert.Equal("Woofer 12", back.DesignName)
            ' Assert.Equal on sequences compares element by element, so the loaded Motor keys must
            ' keep MotorFieldKeys' order, not just the same set.
            Assert.Equal(FenneLioDesignFile.MotorFieldKeys, back.Motor.Keys.ToArray())
            Assert.Equal("MGTH-v", back.Motor("MGTH"))
            Assert.Equal("40.3", back.VoiceCoil("VCID"))
            Assert.Equal("25", back.Thermal("Th_Tamb"))
            Assert.Equal("0.0491", back.SoftParts("Sd"))
            Assert.Equal("180", back.Spider("OD"))
            Assert.Equal("Straight", back.Diaphragm("Profile"))
        Finally
            ' The recursive delete is in Finally, so the folder is removed even when an assertion
            ' throws.
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DesignFileLoadRefusesNullAndMalformedJson()
        Dim dir = TempDir()
        Try
            Dim p = Path.Combine(dir, "x.FenneLioDesign")
            ' "null" is valid JSON that deserializes to Nothing, so the loader must turn it into
            ' InvalidDataException rather than return nothing.
            File.WriteAllText(p, "null")
            Assert.Throws(Of InvalidDataException)(Sub() FenneLioDesignFile.LoadFromFile(p))
            File.WriteAllText(p, "{ not json")
            ' ThrowsAny also accepts types derived from JsonException.
            Assert.ThrowsAny(Of System.Text.Json.JsonException)(Sub() FenneLioDesignFile.LoadFromFile(p))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub DriversStateRoundTripAndMissingFileGivesEmptyState()
        Dim dir = TempDir()
        Try
            Dim p = Path.Combine(dir, FenneLioProject.DriversStateFileName)
            ' The file does not exist yet, so this checks that loading gives an empty list instead
            ' of throwing.
            Assert.Empty(DriversStateFile.LoadFromFile(p).OpenDrivers)

            ' "B" is listed before "A" so the check at 68 fails if the list is sorted instead of
            ' kept in saved order.
            Dim st As New DriversStateFile With {
                .OpenDrivers = New List(Of String) From {"B.FenneLioDesign", "A.FenneLioDesign"},
                .ActiveDriver = "A.FenneLioDesign"}
            st.SaveToFile(p)
            Dim back = DriversStateFile.LoadFromFile(p)
            Assert.Equal({"B.FenneLioDesign", "A.FenneLioDesign"}, back.OpenDrivers)
            Assert.Equal("A.FenneLioDesign", back.ActiveDriver)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
