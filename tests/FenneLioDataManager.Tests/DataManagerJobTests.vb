' Runs the repository calls behind the data manager window's handlers, in the handlers' order,
' against a TestDatabase built from the shipped schema. AddNewRecord stands in for adding a
' placeholder row and GridRows for refreshing the grid. Each test makes its calls and then reads
' back through GridRows as the grid would. Tests share nothing but the helpers: each database test
' opens its own TestDatabase, and each temp folder is removed in Finally. CSV export needs no
' database and is checked through CsvExport.WriteCsv over a DataView and over model objects.
Imports System.Data
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories

''' <summary>
''' What the data manager's jobs rest on, run against a database built from 006's shipped schema:
''' the repository calls its handlers make, as the window joins them, and its CSV export.
''' </summary>
Public Class DataManagerJobTests

    ''' <summary>
    ''' Placeholder rows all go under this category, so GridRows(..., Cat) sees only rows the test
    ''' added. The single-row assert after a delete depends on a new database having no rows under
    ''' this name.
    ''' </summary>
    Private Const Cat As String = "Test File"

    ' Tables filed by supplier and category (file name).
    Private Shared ReadOnly CategoryTables As String() = {"WireTypes", "VCIDSizes", "FormerMaterials", "CollarMaterials",
        "BackPlates", "FrontPlates", "MagnetParts", "Cones", "ConeSizes", "Spiders"}

    ''' <summary>NewRecord_Click for the category tables: the placeholder row it inserts, after the rows shown.</summary>
    Private Shared Sub AddNewRecord(c As DatabaseContext, table As String, sid As Integer, Optional diameter As Double = 0.0)
        ' The count of shown rows is read before inserting, so successive calls number rows 1, 2,
        ' 3. With two rows shown, the new row gets SortOrder 3, and SizeIndex 3 where the table
        ' has one.
        Dim nextOrder = GridRows(c, table, sid, Cat).Count + 1
        ' Table names match GridRows' cases. MagnetMaterials has a GridRows case but none here,
        ' and any unlisted name inserts nothing.
        Select Case table
            Case "WireTypes"
                ' The diameter parameter reaches only WireTypes and VCIDSizes; every other numeric
                ' field is a zero placeholder.
                Call New WireTypeRepository(c).Insert(New WireType With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .SizeIndex = nextOrder, .Diameter = diameter, .Resistance = 0.0, .Weight = 0.0, .OuterDiameter = 0.0})
            Case "VCIDSizes"
                ' VCIDSizes and ConeSizes get SupplierId 1 rather than sid, and GridRows reads
                ' them by category only. The supplier therefore does not affect what those grids
                ' show.
                Call New VCIDSizeRepository(c).Insert(New VCIDSize With {.SupplierId = 1, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .SizeIndex = nextOrder, .Diameter = diameter})
            Case "FormerMaterials"
                Call New FormerMaterialRepository(c).Insert(New FormerMaterial With {.CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .SizeIndex = nextOrder, .PartNumber = "NEW", .Thickness = 0.0, .Density = 0.0})
            Case "CollarMaterials"
                Call New CollarMaterialRepository(c).Insert(New CollarMaterial With {.CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .SizeIndex = nextOrder, .PartNumber = "NEW", .Thickness = 0.0, .Density = 0.0})
            Case "BackPlates"
                Call New BackPlateRepository(c).Insert(New BackPlate With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .PartNumber = "NEW", .OuterDiameter = 0.0, .Thickness = 0.0})
            Case "FrontPlates"
                Call New FrontPlateRepository(c).Insert(New FrontPlate With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .PartNumber = "NEW", .OuterDiameter = 0.0, .Thickness = 0.0, .InnerDiameter = 0.0})
            Case "MagnetParts"
                Call New MagnetPartRepository(c).Insert(New MagnetPart With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .PartNumber = "NEW", .OuterDiameter = 0.0, .Thickness = 0.0, .InnerDiameter = 0.0})
            Case "Cones"
                Call New ConeRepository(c).Insert(New Cone With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .PartNumber = "NEW", .OuterDiameter = 0.0})
            Case "ConeSizes"
                Call New ConeSizeRepository(c).Insert(New ConeSize With {.SupplierId = 1, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .SizeIndex = nextOrder, .SizeName = "NEW", .Sd = 0.0})
            Case "Spiders"
                Call New SpiderRepository(c).Insert(New Spider With {.SupplierId = sid, .CategoryName = Cat, .UnitSystem = "Metric", .SortOrder = nextOrder, .PartNumber = "NEW", .OuterDiameter = 0.0})
        End Select
    End Sub

    ''' <summary>RefreshCurrentTableData for the category tables: the rows the grid shows.</summary>
    Private Shared Function GridRows(c As DatabaseContext, table As String, sid As Integer, category As String) As IList
        ' GridRows returns IList so callers can count and index rows of any model without knowing
        ' the element type. VCIDSizes, MagnetMaterials, FormerMaterials, CollarMaterials and
        ' ConeSizes ignore sid. Case Else reads Spiders, so a mistyped table name returns spider
        ' rows instead of failing.
        Select Case table
            Case "WireTypes" : Return New WireTypeRepository(c).GetBySupplierAndCategory(sid, category)
            Case "VCIDSizes" : Return New VCIDSizeRepository(c).GetByCategory(category)
            Case "MagnetMaterials" : Return New MagnetMaterialRepository(c).GetByCategory(category)
            Case "FormerMaterials" : Return New FormerMaterialRepository(c).GetByCategory(category)
            Case "CollarMaterials" : Return New CollarMaterialRepository(c).GetByCategory(category)
            Case "BackPlates" : Return New BackPlateRepository(c).GetBySupplierAndCategory(sid, category)
            Case "FrontPlates" : Return New FrontPlateRepository(c).GetBySupplierAndCategory(sid, category)
            Case "MagnetParts" : Return New MagnetPartRepository(c).GetBySupplierAndCategory(sid, category)
            Case "Cones" : Return New ConeRepository(c).GetBySupplierAndCategory(sid, category)
            Case "ConeSizes" : Return New ConeSizeRepository(c).GetByCategory(category)
            Case Else : Return New SpiderRepository(c).GetBySupplierAndCategory(sid, category)
        End Select
    End Function

    <Fact>
    Public Sub NewDatabase_OpensAgainMigrated_AndCompacts()
        Using db As New TestDatabase()
            ' A freshly built database already reports a schema version above zero.
            Dim created = db.Context.GetSchemaVersion()
            Assert.True(created > 0)
            ' Open Database on an existing file: migrations, then the version shown in the status bar.
            Using reopened As New DatabaseContext(db.FilePath)
                Assert.True(reopened.DatabaseExists())
                ' Running migrations on an already current database must leave the version
                ' unchanged, so reopening a file never changes its version.
                reopened.RunMigrations()
                Assert.Equal(created, reopened.GetSchemaVersion())
                ' Database > Compact
                reopened.ExecuteNonQuery("VACUUM", Nothing)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EveryTable_LoadsOnANewDatabase()
        Using db As New TestDatabase()
            Dim c = db.Context
            Dim sid = db.FirstSupplierId()
            ' Category tables: the category list for the supplier, then each category's rows.
            Dim categoryLists As New Dictionary(Of String, List(Of String)) From {
                {"WireTypes", New WireTypeRepository(c).GetCategoriesForSupplier(sid)},
                {"VCIDSizes", New VCIDSizeRepository(c).GetCategories()},
                {"MagnetMaterials", New MagnetMaterialRepository(c).GetCategories()},
                {"FormerMaterials", New FormerMaterialRepository(c).GetCategories()},
                {"CollarMaterials", New CollarMaterialRepository(c).GetCategories()},
                {"BackPlates", New BackPlateRepository(c).GetCategoriesForSupplier(sid)},
                {"FrontPlates", New FrontPlateRepository(c).GetCategoriesForSupplier(sid)},
                {"MagnetParts", New MagnetPartRepository(c).GetCategoriesForSupplier(sid)},
                {"Cones", New ConeRepository(c).GetCategoriesForSupplier(sid)},
                {"ConeSizes", New ConeSizeRepository(c).GetCategories()},
                {"Spiders", New SpiderRepository(c).GetCategoriesForSupplier(sid)}}
            ' Nothing is asserted; the test fails only if a category list or a grid read throws,
            ' for example over a column the schema lacks.
            For Each table In categoryLists
                For Each category In table.Value
                    GridRows(c, table.Key, sid, category)
                Next
            Next
            ' Tables loaded whole.
            Call New VCIDSizeRepository(c).GetAll()
            ' These tables are read whole rather than per category, so each read's result is
            ' discarded and only an exception would fail the test.
            Call New CollarMaterialRepository(c).GetAll()
            Call New ShortingMaterialRepository(c).GetAll()
            Call New LeadWireMaterialRepository(c).GetAll()
            Call New MaterialBHRepository(c).GetAllMagnetMaterials()
            Call New MaterialBHRepository(c).GetAllSteelMaterials()
            Call New WireConductorRepository(c).GetAllForEditor()
            Call New WireConductorRepository(c).GetAllInsulationForEditor()
        End Using
    End Sub

    <Fact>
    Public Sub DeleteSelected_RemovesThatRow()
        Using db As New TestDatabase()
            Dim c = db.Context
            Dim sid = db.FirstSupplierId()
            ' Each category table gets two placeholders, and then the first shown row is deleted.
            ' Single confirms exactly one row went.
            For Each table In CategoryTables
                AddNewRecord(c, table, sid)
                AddNewRecord(c, table, sid)
                ' Delete (selected row): the repository's hard delete by the row's Id.
                Dim first = GridRows(c, table, sid, Cat)(0)
                ' The Id is read by reflection because GridRows returns an untyped IList. Every
                ' model in CategoryTables needs a public Id property; otherwise GetProperty
                ' returns Nothing and the call throws.
                Dim id = CInt(first.GetType().GetProperty("Id").GetValue(first))
                ' Deleting the selected row calls each repository's HardDelete.
                Select Case table
                    Case "WireTypes" : Call New WireTypeRepository(c).HardDelete(id)
                    Case "VCIDSizes" : Call New VCIDSizeRepository(c).HardDelete(id)
                    Case "FormerMaterials" : Call New FormerMaterialRepository(c).HardDelete(id)
                    Case "CollarMaterials" : Call New CollarMaterialRepository(c).HardDelete(id)
                    Case "BackPlates" : Call New BackPlateRepository(c).HardDelete(id)
                    Case "FrontPlates" : Call New FrontPlateRepository(c).HardDelete(id)
                    Case "MagnetParts" : Call New MagnetPartRepository(c).HardDelete(id)
                    Case "Cones" : Call New ConeRepository(c).HardDelete(id)
                    Case "ConeSizes" : Call New ConeSizeRepository(c).HardDelete(id)
                    Case "Spiders" : Call New SpiderRepository(c).HardDelete(id)
                End Select
                Assert.Single(GridRows(c, table, sid, Cat))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndSort_RenumbersByKey_AndSavesShowTicks()
        Using db As New TestDatabase()
            Dim c = db.Context
            Dim sid = db.FirstSupplierId()
            Dim wires = New WireTypeRepository(c)
            ' Rows are added in the order 0.3, 0.1, 0.2, so their SizeIndex starts as 1, 2, 3
            ' against those diameters.
            For Each d In {0.3, 0.1, 0.2}
                AddNewRecord(c, "WireTypes", sid, d)
            Next
            ' SortReindex_Click for WireTypes: number the rows by diameter.
            Dim records = wires.GetBySupplierAndCategory(sid, Cat).OrderBy(Function(x) x.Diameter).ToList()
            For i = 0 To records.Count - 1
                records(i).SizeIndex = i + 1
                records(i).SortOrder = i + 1
                wires.Update(records(i))
            Next
            Dim saved = wires.GetBySupplierAndCategory(sid, Cat).OrderBy(Function(x) x.SizeIndex).ToList()
            ' Reading back in SizeIndex order gives 0.1, 0.2, 0.3 only if every Update stored the
            ' new SizeIndex.
            Assert.Equal({0.1, 0.2, 0.3}, saved.Select(Function(x) x.Diameter).ToArray())

            ' A Show tick saved through SaveCurrentTableData comes back on reload.
            AddNewRecord(c, "VCIDSizes", sid)
            Dim vcids = New VCIDSizeRepository(c)
            ' The placeholder just added is the only row under Cat, so index 0 is that row.
            Dim size = vcids.GetByCategory(Cat)(0)
            size.ShowInGui = False
            vcids.Update(size)
            Assert.False(vcids.GetByCategory(Cat)(0).ShowInGui)
            Dim conductors = New WireConductorRepository(c)
            Dim conductor = conductors.GetAllForEditor().FirstOrDefault()
            ' If the database has no conductors, this part checks nothing and the test still
            ' passes.
            If conductor IsNot Nothing Then
                conductors.SetShowInGui(conductor.Name, False)
                Assert.False(conductors.GetAllForEditor().First(Function(x) x.Name = conductor.Name).ShowInGui)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub Supplier_NewAndLink()
        Using db As New TestDatabase()
            Dim repo = New SupplierRepository(db.Context)
            ' New: inserted, linked to the current table, listed for it.
            Dim supplier As New Supplier With {.Name = "Example Cones Ltd", .IsActive = True}
            ' Insert's returned Id is put back on the object, and the later calls use that Id.
            supplier.Id = repo.Insert(supplier)
            ' Linking to a table is a separate call after Insert, and GetForTable is read after
            ' the link is made.
            repo.MapToTable(supplier.Id, "Cones")
            Assert.Contains(repo.GetForTable("Cones"), Function(s) s.Id = supplier.Id)
            ' A second New with the same name finds the existing one.
            Assert.Equal(supplier.Id, repo.GetByName("Example Cones Ltd").Id)
            ' Edit (GetById, Update) is FenneLioData.Tests' SuppliersAndTheirTableMapsRoundTrip.
            ' The supplier combo has no DisplayMemberPath, so it shows ToString.
            Assert.Equal("Example Cones Ltd", repo.GetById(supplier.Id).ToString())
            ' Link: offered for a table it is not linked to, then listed for it.
            Assert.DoesNotContain(repo.GetForTable("Spiders"), Function(s) s.Id = supplier.Id)
            repo.MapToTable(supplier.Id, "Spiders")
            Assert.Contains(repo.GetForTable("Spiders"), Function(s) s.Id = supplier.Id)
        End Using
    End Sub

    <Fact>
    Public Sub LegacyImport_FilesLandUnderTheirFileName()
        Using db As New TestDatabase()
            Dim c = db.Context
            Dim sid = db.FirstSupplierId()
            ' CreateTempSubdirectory makes a new, uniquely named folder under the temp directory.
            ' It is deleted with its files in Finally even when an assert fails.
            Dim folder = Directory.CreateTempSubdirectory("dm-legacy").FullName
            Try
                ' ImportLegacy_Click: the file name is the category; .wir takes the supplier.
                Dim wirFile = Path.Combine(folder, "Copper.wir")
                ' Unlike the strings in LegacyImportTests, the unit line and the text fields here
                ' are quoted. The importer must therefore strip quotes, or "Metric" would not be
                ' recognised.
                File.WriteAllLines(wirFile, {"""Metric""", "1,0.10,2.20,0.070,0.12", "2,0.20,0.55,0.280,0.23"})
                ' The category is the file name without its extension: "Copper.wir" gives
                ' "Copper".
                Assert.Equal(2, New WireTypeRepository(c).ImportFromLegacyFile(wirFile, sid, Path.GetFileNameWithoutExtension(wirFile)))
                Assert.Contains("Copper", New WireTypeRepository(c).GetCategoriesForSupplier(sid))
                Assert.Equal(2, GridRows(c, "WireTypes", sid, "Copper").Count)
                ' A table without suppliers files the import under its file name too.
                Dim csdFile = Path.Combine(folder, "Woofers.csd")
                File.WriteAllLines(csdFile, {"""Metric""", "1,""6.5in"",0.0133"})
                Assert.Equal(1, New ConeSizeRepository(c).ImportFromLegacyFile(csdFile, Path.GetFileNameWithoutExtension(csdFile)))
                ' GridRows reads ConeSizes by category only, so sid plays no part in this count.
                Assert.Single(GridRows(c, "ConeSizes", sid, "Woofers"))
                ' The collar filter's .clr files import as well, in the former files' layout.
                Dim clrFile = Path.Combine(folder, "Collars.clr")
                ' The second .clr row has no material-type field, yet both rows are expected to
                ' import.
                File.WriteAllLines(clrFile, {"""Metric""", "1,""AL-01"",0.05,71,Aluminium", "2,""K-02"",0.1,140"})
                Assert.Equal(2, New CollarMaterialRepository(c).ImportFromLegacyFile(clrFile, Path.GetFileNameWithoutExtension(clrFile)))
                Assert.Equal(2, GridRows(c, "CollarMaterials", sid, "Collars").Count)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExportCsv_WritesViewRowsAndModelRows()
        Dim folder = Directory.CreateTempSubdirectory("dm-csv").FullName
        Try
            ' A Cons_* view binds DataRowViews; its columns bind by the SQL aliases.
            Dim view As New DataTable()
            view.Columns.Add("Name", GetType(Object))
            view.Columns.Add("Category", GetType(Object))
            view.Rows.Add("Paper Pulp", "Paper")
            Dim columns = New List(Of String) From {"Name", "Category"}
            Dim viewFile = Path.Combine(folder, "view.csv")
            ' The header list and the binding list are passed separately; here one list serves
            ' both, because the view's column names are also its headers.
            FenneLioDataManager.CsvExport.WriteCsv(viewFile, columns, columns, view.DefaultView)
            Assert.Equal({"Name,Category", "Paper Pulp,Paper"}, File.ReadAllLines(viewFile))

            ' Model rows bind by property; commas and quotes are escaped.
            Dim modelFile = Path.Combine(folder, "model.csv")
            ' Headers come from the first list and values from the names in the second. The "Sigma
            ' (MS/m)" column therefore takes its value from the Conductivity_MSm property.
            FenneLioDataManager.CsvExport.WriteCsv(modelFile, New List(Of String) From {"Name", "Sigma (MS/m)"}, New List(Of String) From {"Name", "Conductivity_MSm"},
                New List(Of ShortingMaterial) From {New ShortingMaterial With {.Name = "Cu, ""soft""", .Conductivity_MSm = 58}})
            ' The name Cu, "soft" contains a comma and quotes. It is written wrapped in quotes
            ' with each inner quote doubled, giving "Cu, ""soft""", and the VB literal doubles
            ' every quote again. The conductivity 58 is written as 58.
            Assert.Equal({"Name,Sigma (MS/m)", """Cu, """"soft"""""",58"}, File.ReadAllLines(modelFile))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub BHCurve_SavedAndCopiedFromAnotherMaterial()
        Using db As New TestDatabase()
            Dim bh = New MaterialBHRepository(db.Context)
            Dim sourceId = bh.InsertMagnetMaterial(New MagnetBHMaterial With {.Name = "Curve Source", .Category = "Ferrite", .Source = "", .Notes = ""})
            Dim targetId = bh.InsertMagnetMaterial(New MagnetBHMaterial With {.Name = "Curve Target", .Category = "Ferrite", .Source = "", .Notes = ""})
            ' Save: two temperatures, as the editor's Temperature column allows.
            bh.SaveMagnetCurvePoints(sourceId, New List(Of BHCurvePoint) From {
                New BHCurvePoint With {.PointIndex = 0, .H_Am = -250000, .B_Tesla = 0.0, .Temperature_C = 25},
                New BHCurvePoint With {.PointIndex = 1, .H_Am = 0, .B_Tesla = 0.4, .Temperature_C = 25},
                New BHCurvePoint With {.PointIndex = 2, .H_Am = 0, .B_Tesla = 0.36, .Temperature_C = 100}})
            Dim saved = bh.GetMagnetCurvePoints(sourceId)
            Assert.Equal(3, saved.Count)
            Assert.Equal(2, saved.Select(Function(p) p.Temperature_C).Distinct().Count())
            ' Copy From: picked by name, loaded, saved for the material being edited.
            Assert.Contains("Curve Source", bh.GetMagnetMaterialNames())
            ' The source material's curve is found through a name lookup and its ID property, then
            ' saved under the target's Id.
            Dim copied = bh.GetMagnetCurvePoints(bh.GetMagnetMaterialByName("Curve Source").ID)
            bh.SaveMagnetCurvePoints(targetId, copied)
            ' Comparing the B sequences, 0.0, 0.4 and 0.36, checks both the values and their order
            ' after the copy.
            Assert.Equal(saved.Select(Function(p) p.B_Tesla), bh.GetMagnetCurvePoints(targetId).Select(Function(p) p.B_Tesla))
            ' Steel curves (SaveSteelCurvePoints) are saved and read in FenneLioData.Tests' MaterialsRoundTrip.
        End Using
    End Sub

End Class
