''' <summary>
''' Read/write round trips through each repository family on a new database.
''' </summary>
Public Class RepositoryTests

    <Fact>
    Public Sub SuppliersAndTheirTableMapsRoundTrip()
        Using db As New TempDatabase()
            Dim repo As New SupplierRepository(db.Context)
            ' A single call creates Acme and maps it to "Spiders". An Id above 1 is expected
            ' because the other tests here pass supplier 1 without creating it.
            Dim acme = repo.GetOrCreateForTable("Acme", "Spiders", "AC")
            Assert.True(acme.Id > 1)
            ' GetOrCreate with an existing name returns that supplier rather than adding a second
            ' one.
            Assert.Equal(acme.Id, repo.GetOrCreate("Acme").Id)
            Assert.Contains(repo.GetForTable("Spiders"), Function(s) s.Name = "Acme")
            ' Mappings are per table, so Acme is listed for Spiders but not for Cones.
            Assert.DoesNotContain(repo.GetForTable("Cones"), Function(s) s.Name = "Acme")

            Dim stored = repo.GetById(acme.Id)
            stored.Country = "NL"
            Assert.True(repo.Update(stored))
            Assert.Equal("NL", repo.GetByName("Acme").Country)

            ' Deleting the supplier removes it from GetAll, but IsMappedToTable still reports its
            ' Spiders link. The link is removed only by UnmapFromTable, after which no tables
            ' remain for the Id.
            Assert.True(repo.Delete(acme.Id))
            Assert.DoesNotContain(repo.GetAll(), Function(s) s.Name = "Acme")
            Assert.True(repo.IsMappedToTable(acme.Id, "Spiders"))
            repo.UnmapFromTable(acme.Id, "Spiders")
            Assert.Empty(repo.GetTablesForSupplier(acme.Id))
        End Using
    End Sub

    <Fact>
    Public Sub SupplierPartsRoundTrip()
        Using db As New TempDatabase()
            Dim ctx = db.Context

            Dim spiders As New SpiderRepository(ctx)
            ' No SupplierId is set, yet the row is found under supplier 1 on the next line.
            Dim spiderId = spiders.Insert(New Spider With {.CategoryName = "Cloth", .PartNumber = "SP-1", .OuterDiameter = 80, .MaterialType = "Cotton"})
            Dim sp = Assert.Single(spiders.GetBySupplierAndCategory(1, "Cloth"))
            Assert.Equal(80.0, sp.OuterDiameter)
            ' Height was never set, so it reads back as Nothing rather than 0. The Update below
            ' must then write 9.5 into it.
            Assert.Null(sp.Height)
            sp.Height = 9.5
            Assert.True(spiders.Update(sp))
            Assert.Equal(9.5, spiders.GetById(spiderId).Height)
            Assert.True(spiders.Delete(spiderId))
            ' Once the only Cloth row is deleted, supplier 1 has no spider categories left in a
            ' new database.
            Assert.Empty(spiders.GetCategoriesForSupplier(1))

            Dim magnets As New MagnetPartRepository(ctx)
            Dim mgId = magnets.Insert(New MagnetPart With {.CategoryName = "Ferrite", .PartNumber = "MG-2", .OuterDiameter = 120, .Thickness = 15, .InnerDiameter = 60, .Weight = 0.8})
            Dim mg = magnets.GetById(mgId)
            Assert.Equal(0.8, mg.Weight)
            ' ShowInGui is not set in the initializer, yet it reads back True.
            Assert.True(mg.ShowInGui)
            mg.Thickness = 17
            Assert.True(magnets.Update(mg))
            ' Changing the thickness from 15 to 17 must show up in the thickness list for OD 120.
            Assert.Contains(17.0, magnets.GetThicknessesByOD(120))
            ' After HardDelete, GetById returns Nothing for that Id.
            Assert.True(magnets.HardDelete(mgId))
            Assert.Null(magnets.GetById(mgId))

            Dim fronts As New FrontPlateRepository(ctx)
            Dim fpId = fronts.Insert(New FrontPlate With {.CategoryName = "Steel", .PartNumber = "FP-2", .OuterDiameter = 120, .Thickness = 10, .InnerDiameter = 45})
            ' Inner diameters are listed for the OD and thickness pair (120, 10).
            Assert.Contains(45.0, fronts.GetInnerDiametersByODAndThickness(120, 10))

            Dim backs As New BackPlateRepository(ctx)
            backs.Insert(New BackPlate With {.CategoryName = "Steel", .PartNumber = "BP-2", .OuterDiameter = 120, .Thickness = 10, .PoleOD = 44})
            Assert.Contains(44.0, backs.GetPoleDiametersByODAndThickness(120, 10))

            Dim cones As New ConeRepository(ctx)
            Dim coneId = cones.Insert(New Cone With {.CategoryName = "Paper", .PartNumber = "CN-1", .OuterDiameter = 160, .Mass = 7.2})
            Assert.Equal(7.2, cones.GetById(coneId).Mass)

            Dim wires As New WireTypeRepository(ctx)
            Dim wireId = wires.Insert(New WireType With {.CategoryName = "Round Aluminium", .SizeIndex = 1, .Diameter = 0.3, .Resistance = 0.4, .Weight = 0.19})
            ' Inclusion is set per supplier and category. The included names are matched with
            ' Contains, not equality, so a name holding "Round Aluminium" as part of a longer
            ' string also passes.
            wires.SetIncludeInProgram(1, "Round Aluminium", True)
            Assert.Contains(wires.GetIncludedCategoryNames(), Function(n) n.Contains("Round Aluminium"))
            wires.SetCategoryMaterial(1, "Round Aluminium", "Aluminium")
            Assert.Equal("Aluminium", wires.GetCategoryMaterial(1, "Round Aluminium"))
            ' The wire is found by category and diameter, and its Id must equal the one Insert
            ' returned.
            Assert.Equal(wireId, wires.GetByCategoryAndDiameter("Round Aluminium", 0.3).Id)
        End Using
    End Sub

    <Fact>
    Public Sub MaterialsRoundTrip()
        Using db As New TempDatabase()
            Dim ctx = db.Context

            Dim magnets As New MagnetMaterialRepository(ctx)
            ' Ur_Override is nullable. It is set to 1.08 here and later cleared to Nothing; Update
            ' must then write a null rather than keep 1.08.
            Dim n42 = magnets.Insert(New MagnetMaterial With {.CategoryName = "NdFeB", .MaterialName = "N42", .MaterialFamily = "NdFeB", .Br = 1.3, .BHmax = 40, .Ur_Override = 1.08})
            Dim m = magnets.GetById(n42)
            Assert.Equal(1.08, m.Ur_Override)
            ' Hc was never set, so it reads back as Nothing.
            Assert.Null(m.Hc)
            m.Ur_Override = Nothing
            Assert.True(magnets.Update(m))
            Assert.Null(magnets.GetByName("N42").Ur_Override)
            Assert.Contains("NdFeB", magnets.GetFamilies())

            Dim shorting As New ShortingMaterialRepository(ctx)
            Dim ringId = shorting.Insert(New ShortingMaterial With {.Name = "Brass", .Conductivity_MSm = 15, .Density_kgm3 = 8500})
            Dim ring = shorting.GetByName("Brass")
            Assert.Equal(ringId, ring.Id)
            ring.ShowInGui = False
            Assert.True(shorting.Update(ring))
            ' With ShowInGui False, Brass is left out of the names listed for the GUI.
            Assert.DoesNotContain("Brass", shorting.GetNamesForGui())
            ' "1006 Steel" was never inserted here, so 5.8 must come from data the new database
            ' already holds. An unknown name returns 6.0 rather than throwing.
            Assert.Equal(5.8, shorting.GetSteelConductivity_MSm("1006 Steel"))
            Assert.Equal(6.0, shorting.GetSteelConductivity_MSm("no such steel"))

            Dim formers As New FormerMaterialRepository(ctx)
            formers.Insert(New FormerMaterial With {.CategoryName = "Test", .SizeIndex = 1, .PartNumber = "Kapton 0.05", .Thickness = 0.05, .Density = 71, .MaterialType = "Kapton"})
            Assert.Equal(0.05, formers.GetByPartNumber("Kapton 0.05").Thickness)

            Dim collars As New CollarMaterialRepository(ctx)
            collars.Insert(New CollarMaterial With {.CategoryName = "Test", .SizeIndex = 1, .PartNumber = "Nomex 0.08", .Thickness = 0.08, .Density = 60, .MaterialType = "Nomex"})
            Assert.Contains("Nomex 0.08", collars.GetForGui())

            Dim sizes As New VCIDSizeRepository(ctx)
            sizes.Insert(New VCIDSize With {.CategoryName = "Standard", .SizeIndex = 2, .Diameter = 38.6})
            ' GetForGui returns text, so the diameter is matched as the substring "38.6".
            Assert.Contains(sizes.GetForGui(), Function(d) d.Contains("38.6"))

            Dim cones As New ConeSizeRepository(ctx)
            cones.Insert(New ConeSize With {.CategoryName = "Test", .SizeIndex = 1, .SizeName = "T-1", .Sd = 0.0123})
            Assert.Equal(0.0123, cones.GetSdForSizeName("T-1"))

            Dim leads As New LeadWireMaterialRepository(ctx)
            Dim leadId = leads.Insert(New LeadWireMaterialData With {.Name = "Test lead", .OD_mm = 1.2, .StrandCount = 7})
            Dim lead = leads.GetById(leadId)
            lead.OD_mm = 1.4
            leads.Update(lead)
            ' Update's result is not checked; reading the row back by name shows that 1.4 was
            ' written.
            Assert.Equal(1.4, leads.GetByName("Test lead").OD_mm)

            Dim bh As New MaterialBHRepository(ctx)
            Dim steelId = bh.InsertSteelMaterial(New SteelBHMaterial With {.Name = "Test steel", .Category = "Steel", .InitialMu = 800, .Bsat = 1.9, .Conductivity = 5, .Source = "", .Notes = ""})
            bh.SaveSteelCurvePoints(steelId, New List(Of BHCurvePoint) From {
                New BHCurvePoint With {.B_Tesla = 0, .H_Am = 0},
                New BHCurvePoint With {.B_Tesla = 1.5, .H_Am = 2000}})
            Dim pts = bh.GetSteelCurvePoints(steelId)
            Assert.Equal(2, pts.Count)
            ' Index 1 is the second point saved, the one with H 2000 A/m.
            Assert.Equal(2000.0, pts(1).H_Am)
            Dim magnetId = bh.InsertMagnetMaterial(New MagnetBHMaterial With {.Name = "Test magnet", .Category = "Ferrite", .Hc_Am = 250000, .MuRec = 1.1, .Br_Tesla = 0.4, .Source = "", .Notes = ""})
            Dim mag = bh.GetMagnetMaterial(magnetId)
            mag.Br_Tesla = 0.42
            Assert.True(bh.UpdateMagnetMaterial(mag))
            Assert.Equal(0.42, bh.GetMagnetMaterialByName("Test magnet").Br_Tesla)
            Assert.True(bh.DeleteSteelMaterial(steelId))
            ' After the steel material is deleted, no curve points remain under its Id.
            Assert.Empty(bh.GetSteelCurvePoints(steelId))
        End Using
    End Sub

    <Fact>
    Public Sub PreferencesAndCoefficientsRoundTrip()
        Using db As New TempDatabase()
            Dim prefs As New PreferencesRepository(db.Context)
            ' The value is stored with the group "Units" but read back by its key alone.
            prefs.SetValue("Sd_DisplayUnit", "mm2", "Units")
            Assert.Equal("mm2", prefs.GetValue("Sd_DisplayUnit"))
            ' The schedule is saved as [50, 0.3] then [25, 0.2]. It reads back ordered by first
            ' element, so schedule(0)(0) is 25 and schedule(1)(1) is 0.3.
            prefs.SetClearanceSchedule(New List(Of Double()) From {New Double() {50, 0.3}, New Double() {25, 0.2}})
            Dim schedule = prefs.GetClearanceSchedule()
            Assert.Equal(25.0, schedule(0)(0))
            Assert.Equal(0.3, schedule(1)(1))

            Dim li As New LiCoefficientsRepository(db.Context)
            ' Coefficient keys have the form "part.part", and the two parts are the arguments
            ' SetCoefficient takes. First throws if the new database holds no coefficients.
            Dim key = li.GetAllCoefficients().Keys.First()
            Dim parts = key.Split("."c)
            Assert.True(li.SetCoefficient(parts(0), parts(1), 4.25))
            Assert.Equal(4.25, li.GetAllCoefficients()(key))

            Dim wires As New WireConductorRepository(db.Context)
            ' Show state is set by conductor name, and a hidden conductor is left out of
            ' GetConductors.
            wires.SetShowInGui("Silver", False)
            Assert.DoesNotContain(wires.GetConductors(), Function(c) c.Name = "Silver")
        End Using
    End Sub
End Class
