Imports System.Data
Imports FenneLio.Data.Data

''' <summary>
''' The SQL the data manager's window handlers run through DatabaseContext, copied word for word
''' from DataManagerWindow (a WPF type the tests cannot load); {0} stands for the table name the
''' handler writes into the text.
''' </summary>
Public Module HandlerSql

    ' DataManagerWindow.2 GetNextSortOrder (New record)
    Public Const NextSortOrder = "SELECT COALESCE(MAX(SortOrder), 0) + 1 FROM {0} WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1"
    ' DataManagerWindow.2 DeleteAllRecords_Click
    Public Const DeleteAll = "DELETE FROM {0} WHERE CategoryName = @CategoryName AND SupplierId = @SupplierId"
    ' DataManagerWindow.11 ClearSizeIndex (Save & Sort)
    Public Const ClearSizeIndex = "UPDATE {0} SET SizeIndex = -(Id) WHERE SupplierId = @SupplierId AND CategoryName = @CategoryName AND IsActive = 1"
    ' DataManagerWindow.11 RenameCategory_Click
    Public Const RenameParts = "UPDATE {0} SET CategoryName = @NewName WHERE CategoryName = @OldName AND SupplierId = @SupplierId AND IsActive = 1"
    Public Const RenameCategory = "UPDATE Categories SET CategoryName = @NewName WHERE CategoryName = @OldName AND TableName = @TableName AND SupplierId = @SupplierId"
    ' DataManagerWindow.11 EditNotes_Click
    Public Const SelectNotes = "SELECT Notes FROM Categories WHERE CategoryName = @CategoryName AND TableName = @TableName AND SupplierId = @SupplierId"
    Public Const InsertCategory = "INSERT OR IGNORE INTO Categories (SupplierId, TableName, CategoryName) VALUES (@SupplierId, @TableName, @CategoryName)"
    Public Const UpdateNotes = "UPDATE Categories SET Notes = @Notes WHERE CategoryName = @CategoryName AND TableName = @TableName AND SupplierId = @SupplierId"
    ' DataManagerWindow.9 Include in program / Default
    Public Const SelectInclude = "SELECT IncludeInProgram FROM Categories WHERE TableName = @TableName AND SupplierId = @SupplierId AND CategoryName = @CategoryName"
    Public Const SelectDefault = "SELECT IsDefault FROM Categories WHERE TableName = @TableName AND SupplierId = @SupplierId AND CategoryName = @CategoryName"
    Public Const UpsertInclude = "INSERT INTO Categories (SupplierId, TableName, CategoryName, IncludeInProgram) VALUES (@SupplierId, @TableName, @CategoryName, @Include) ON CONFLICT(SupplierId, TableName, CategoryName) DO UPDATE SET IncludeInProgram = @Include"
    Public Const UpsertDefault = "INSERT INTO Categories (SupplierId, TableName, CategoryName, IsDefault) VALUES (@SupplierId, @TableName, @CategoryName, @IsDefault) ON CONFLICT(SupplierId, TableName, CategoryName) DO UPDATE SET IsDefault = @IsDefault"
    Public Const ClearDefault = "UPDATE Categories SET IsDefault = 0 WHERE TableName = @TableName AND SupplierId = @SupplierId"
    ' DataManagerWindow.4 LoadAppMaterialsEditable / SaveAppMaterialsShowInGui (Cons_App_* items)
    Public Const AppMaterials = "SELECT b.Id AS BindingId, b.ShowInGui, m.Name, m.Category, b.BindingStatus, b.ConstructionForm, m.E_x, m.Density, m.LossFactor_Eta, m.Notes, (SELECT GROUP_CONCAT(Thickness_mm, ', ') FROM MaterialThickness t WHERE t.BindingId = b.Id) AS Thicknesses FROM Materials m JOIN ApplicationBindings b ON b.MaterialId = m.Id WHERE b.Application = @app ORDER BY m.Category, m.Name"
    Public Const SaveAppShowInGui = "UPDATE ApplicationBindings SET ShowInGui = @v, ModifiedDate = datetime('now') WHERE Id = @id"

    ''' <summary>
    ''' The read-only Cons_* views of DataManagerWindow.3 LoadConsolidatedTable, by tree Tag.
    ''' </summary>
    Public ReadOnly ConsolidatedViews As New Dictionary(Of String, String) From {
        {"Cons_MotorMech", "SELECT Id, Name, Category, E_x/1000000.0 AS E_MPa, Nu_xy AS Nu, " &
                      "Density AS Rho_kgm3, LossFactor_Eta AS Eta, Notes " &
                      "FROM Materials WHERE Category IN ('Magnet-mech','Steel-mech','Wire conductor') " &
                      "ORDER BY Category, Name"},
        {"Cons_ApplicationBindings", "SELECT b.Id, m.Name AS Material, b.Application, b.ConstructionForm, " &
                      "b.BindingStatus, b.EffectiveE, b.Notes " &
                      "FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id " &
                      "ORDER BY m.Name, b.Application"},
        {"Cons_MaterialProvenance", "SELECT p.Id, m.Name AS Material, p.ColumnName, p.ProvenanceLevel, " &
                      "p.Source, p.Method, p.RecordedDate " &
                      "FROM MaterialProvenance p JOIN Materials m ON p.MaterialId = m.Id " &
                      "ORDER BY m.Name, p.ColumnName"},
        {"Cons_MaterialModelBlocks", "SELECT k.Id, m.Name AS Material, k.ModelType, k.Status, k.ProvenanceLevel, " &
                      "k.Source, k.Notes " &
                      "FROM MaterialModelBlocks k JOIN Materials m ON k.MaterialId = m.Id " &
                      "ORDER BY m.Name, k.ModelType"},
        {"Cons_MaterialThickness", "SELECT t.Id, m.Name AS Material, b.Application, b.ConstructionForm, " &
                      "t.Thickness_mm " &
                      "FROM MaterialThickness t " &
                      "JOIN ApplicationBindings b ON t.BindingId = b.Id " &
                      "JOIN Materials m ON b.MaterialId = m.Id " &
                      "ORDER BY m.Name, b.ConstructionForm, t.Thickness_mm"},
        {"Cons_WireConductorMaterials", "SELECT Id, Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, " &
                      "DrawA, DrawB, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, Notes " &
                      "FROM WireConductorMaterials ORDER BY Category, Resistivity_uOhm_cm"},
        {"Cons_MagnetGradeExt", "SELECT g.Id, mb.Name AS Magnet, g.GradeNumber, g.TempSuffix, g.Hci_kAm, " &
                      "g.BrTempCoeff_pctC, g.HciTempCoeff_pctC, g.Resistivity_uOhm_cm, " &
                      "g.SecondQuadrantCurveType, g.RareEarthFlag, g.Notes " &
                      "FROM MagnetGradeExt g JOIN MagnetBHMaterials mb ON g.MagnetID = mb.ID " &
                      "ORDER BY mb.Name"},
        {"Cons_WireInsulation", "SELECT Id, Name, BuildGrade, EnamelChemistry, TempClass_C, SelfBondType, " &
                      "BondActivation_C, Notes FROM WireInsulation ORDER BY Name"}
    }

    ''' <summary>Parameters as the handlers build them: name, value, name, value, ...</summary>
    Public Function Params(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 2 Step 2
            result(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return result
    End Function

    ''' <summary>Fills a DataTable the way LoadConsolidatedQuery does (every column typed Object).</summary>
    Public Function QueryTable(context As DatabaseContext, sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As DataTable
        Dim table As New DataTable()
        Using reader = context.ExecuteReader(sql, parameters)
            For i As Integer = 0 To reader.FieldCount - 1
                table.Columns.Add(reader.GetName(i), GetType(Object))
            Next
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                table.Rows.Add(values)
            Loop
        End Using
        Return table
    End Function

End Module
