''' <summary>
''' One legacy text file per importer (the data manager's Import Legacy), and fringe profiles.
''' </summary>
Public Class LegacyImportTests

    ''' <summary>
    ''' Lines are separated by "|"; the first line of every format except .mgl is the unit system.
    ''' Each file holds two good rows and, where the importer skips it, one short row.
    ''' </summary>
    <Theory>
    <InlineData(".wir", "Metric|1,0.20,0.55,0.28,0.226|2,0.25,0.35,0.44|3,0.3")>
    <InlineData(".vci", "Metric|1,25.4|2,38.6|x")>
    <InlineData(".frm", "Metric|1,AL 0.1,0.1,270,Aluminum|2,KP 0.05,0.05,71,Kapton,220 C|3,bad")>
    <InlineData(".mgl", "1,C5,Ferrite,250,1.05,3.8|2,N35,NdFeB,80,1.05,12.1,sintered")>
    <InlineData(".bp", "Metric|1,BP-1,100,8,38|2,BP-2,120,10,44,,30,1|3,x")>
    <InlineData(".fp", "Metric|1,FP-1,100,8,40|2,FP-2,120,10,45|x")>
    <InlineData(".mg", "Metric|1,MG-1,100,20,50|2,MG-2,120,15,60|3,MG-3,90")>
    <InlineData(".cn", "Metric|1,CN-1,160,,35,7.2|2,CN-2,200|x")>
    <InlineData(".sp", "Metric|1,SP-1,80,30,9|2,SP-2,100|x")>
    <InlineData(".csd", "Metric|1,6.5 in,0.0133|2,8 in,0.022|3,x")>
    Public Sub ImportsTheGoodRowsOfALegacyFile(ext As String, content As String)
        ' Each case writes its file into the temporary database's own folder, named "Legacy" plus
        ' the extension, so the importer sees the extension the case is testing.
        Using db As New TempDatabase()
            Dim ctx = db.Context
            Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(db.Path), "Legacy" & ext)
            ' Splitting on "|" gives one file line per piece, so the ".vci" content becomes four
            ' lines: "Metric", "1,25.4", "2,38.6" and "x".
            IO.File.WriteAllLines(file, content.Split("|"c))
            Dim category = "Legacy"
            Dim imported As Integer
            Dim stored As Integer
            ' Importers for tables filed by supplier take supplier 1 as well as the category, and
            ' are read back with GetBySupplierAndCategory. The others take only the category and
            ' are read back with GetByCategory.
            Select Case ext
                Case ".wir"
                    Dim r As New WireTypeRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    Dim rows = r.GetBySupplierAndCategory(1, category)
                    stored = rows.Count
                    ' The first .wir row has a fifth field, 0.226, which is read as OuterDiameter.
                    ' The second row stops after four fields, so its OuterDiameter is expected to
                    ' be Nothing rather than zero.
                    Assert.Equal(0.226, rows(0).OuterDiameter)
                    Assert.Null(rows(1).OuterDiameter)
                Case ".vci"
                    Dim r As New VCIDSizeRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, category)
                    stored = r.GetByCategory(category).Count
                Case ".frm"
                    Dim r As New FormerMaterialRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, category)
                    stored = r.GetByCategory(category).Count
                    ' The second .frm row carries a sixth field, "220 C", which is expected to be
                    ' kept as written in ThermalClass. It is found by the part number in the row's
                    ' second field.
                    Assert.Equal("220 C", r.GetByPartNumber("KP 0.05").ThermalClass)
                ' A .mgl file has no unit-system line, so both of its lines are data rows and
                ' there is no short row. The N35 row's sixth field, 12.1, is compared with 1.21 to
                ' six decimal places.
                Case ".mgl"
                    Dim r As New MagnetMaterialRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, category)
                    stored = r.GetByCategory(category).Count
                    ' Br is stored divided by 10.
                    Assert.Equal(1.21, r.GetByName("N35").Br, 6)
                Case ".bp"
                    Dim r As New BackPlateRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    stored = r.GetBySupplierAndCategory(1, category).Count
                    ' The second .bp row has an empty seventh field, then 30, then 1. The bump
                    ' depth 1 is expected to be listed for OD 120 and thickness 10, so a blank
                    ' field in the middle of a row must not shift the fields after it.
                    Assert.Contains(1.0, r.GetBumpDepthsByODAndThickness(120, 10))
                Case ".fp"
                    Dim r As New FrontPlateRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    stored = r.GetBySupplierAndCategory(1, category).Count
                Case ".mg"
                    Dim r As New MagnetPartRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    stored = r.GetBySupplierAndCategory(1, category).Count
                Case ".cn"
                    Dim r As New ConeRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    Dim rows = r.GetBySupplierAndCategory(1, category)
                    stored = rows.Count
                    ' In the first .cn row the fourth field is empty and the fifth, 35, is
                    ' expected as NeckDiameter. Fields keep their positions across a blank.
                    Assert.Equal(35.0, rows(0).NeckDiameter)
                Case ".sp"
                    Dim r As New SpiderRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, 1, category)
                    stored = r.GetBySupplierAndCategory(1, category).Count
                Case ".csd"
                    Dim r As New ConeSizeRepository(ctx)
                    imported = r.ImportFromLegacyFile(file, category)
                    stored = r.GetByCategory(category).Count
                    ' The size name "8 in" contains a space and is looked up exactly as written.
                    ' Its Sd, 0.022, comes from the row's third field.
                    Assert.Equal(0.022, r.GetSdForSizeName("8 in"))
            End Select
            ' Each file holds two good rows, so both the importer's returned count and the rows
            ' read back must be 2. A trailing short or unreadable row such as "3,0.3" or "x" must
            ' add to neither.
            Assert.Equal(2, imported)
            Assert.Equal(2, stored)
        End Using
    End Sub

    ''' <summary>
    ''' The files' dot decimals read the same on a machine whose culture has a decimal comma.
    ''' </summary>
    <Fact>
    Public Sub ImportsTheSameUnderADecimalCommaCulture()
        ' The current culture is saved before switching to de-DE, whose decimal separator is a
        ' comma. Finally restores it even when an assertion throws, so later tests on the same
        ' thread parse with the original culture.
        Dim saved = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The theory method is called directly, and its asserts run inside each call. If an
            ' importer parsed with the current culture, "0.226" would not read as 0.226 under
            ' de-DE and the equality check would fail.
            ImportsTheGoodRowsOfALegacyFile(".wir", "Metric|1,0.20,0.55,0.28,0.226|2,0.25,0.35,0.44|3,0.3")
            ' This .bp row writes 120.0, 10.0 and 1.0. The bump-depth lookup by (120, 10) matches
            ' only if those dot decimals are read as 120, 10 and 1.
            ImportsTheGoodRowsOfALegacyFile(".bp", "Metric|1,BP-1,100,8,38|2,BP-2,120.0,10.0,44,,30,1.0|3,x")
            ImportsTheGoodRowsOfALegacyFile(".cn", "Metric|1,CN-1,160,,35.0,7.2|2,CN-2,200|x")
            ImportsTheGoodRowsOfALegacyFile(".csd", "Metric|1,6.5 in,0.0133|2,8 in,0.022|3,x")
        Finally
            Globalization.CultureInfo.CurrentCulture = saved
        End Try
    End Sub
End Class

Public Class FringeProfileTests

    <Fact>
    Public Sub SavedProfilesReadBackAndInterpolate()
        Using db As New TempDatabase()
            Dim repo As New FringeProfileRepository(db.Context)
            ' Two PPEX corners at one geometry, and a second shaft ratio at the same geometry.
            Assert.True(repo.SaveProfile("Pancake", 8, 0.1, 0.0, 50, 1.0, 40, 30, 20, {1.0, 2.0, 3.0}))
            Assert.True(repo.SaveProfile("Pancake", 8, 0.1, 1.0, 50, 1.1, 41, 31, 21, {3.0, 4.0, 5.0}))
            ' The third save repeats the first save's five leading key values but passes
            ' shaftODRatio 0.5. It is still counted as a separate profile, so the shaft ratio is
            ' part of what tells profiles apart.
            Assert.True(repo.SaveProfile("Pancake", 8, 0.1, 0.0, 50, 0.9, 40, 30, 20, {9.0, 9.0, 9.0}, shaftODRatio:=0.5))

            Assert.Equal(3, repo.CountProfiles("Pancake"))
            ' The call without a shaft ratio gets the first profile, not {9, 9, 9}. The call with
            ' 0.5 gets the third.
            Assert.Equal({1.0, 2.0, 3.0}, repo.GetProfile("Pancake", 8, 0.1, 0.0, 50))
            Assert.Equal({9.0, 9.0, 9.0}, repo.GetProfile("Pancake", 8, 0.1, 0.0, 50, 0.5))
            Assert.True(repo.ProfileExists("Pancake", 8, 0.1, 1.0, 50))
            ' The fourth argument 0.5 lies halfway between the saved 0.0 and 1.0. Each element is
            ' therefore their midpoint: (1+3)/2=2, (2+4)/2=3 and (3+5)/2=4. The profile saved with
            ' ratio 0.5 takes no part in this blend.
            Assert.Equal({2.0, 3.0, 4.0}, repo.GetInterpolatedProfile("Pancake", 8, 0.1, 0.5, 50))
        End Using
    End Sub

    <Fact>
    Public Sub CYokeProfilesAreReadWithTheirShape()
        Using db As New TempDatabase()
            ' The row is written with raw SQL rather than through the repository. Shape is stored
            ' as comma text whose empty middle item must read back as a placeholder, keeping three
            ' entries to match NPoints 3.
            db.Context.ExecuteNonQuery("INSERT INTO CYokeFringeProfiles (GapWidth, GapHeight, MagH, GridLo, GridHi, GridStep, NPoints, Shape) VALUES (@w, 6, 10, -4, 4, 1, 3, @s)",
                                       New Dictionary(Of String, Object) From {{"@w", 0.8}, {"@s", "0.5,,1.25"}})
            Dim repo As New CYokeFringeProfileRepository(db.Context)
            Assert.True(repo.TableExists())
            Dim rec = Assert.Single(repo.GetAllProfiles())
            Assert.Equal(0.8, rec.GapWidth)
            ' Shape(2) is the third item, 1.25, and Shape(1) is the empty one. NaN is tested with
            ' Double.IsNaN because NaN never compares equal to itself.
            Assert.Equal(1.25, rec.Shape(2))
            Assert.True(Double.IsNaN(rec.Shape(1)))
        End Using
    End Sub
End Class
