Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories
Imports FenneLio.Data.Models

Partial Public Class DataManagerWindow
    Inherits Window

#Region "Specialised Loaders"

    ''' <summary>
    ''' Loads materials assigned to a specific application, using ApplicationBindings join.
    ''' Displays application-specific constructional data (ConstructionForm, BindingStatus)
    ''' and thickness from the MaterialThickness table.
    ''' </summary>
    Private Sub LoadAppMaterialsEditable(app As String)
        ' Any exception while querying or building the grid ends in the Catch below, which leaves
        ' the grid with no rows and shows the message in lblStatus.
        Try
            Dim dt As New DataTable()
            ' BindingId is never shown as a column, but SaveAppMaterialsShowInGui reads it from
            ' each row to find which ApplicationBindings record to update.
            dt.Columns.Add("BindingId", GetType(Long))
            dt.Columns.Add("ShowInGui", GetType(Boolean))
            dt.Columns.Add("Name", GetType(String))
            dt.Columns.Add("Category", GetType(String))
            dt.Columns.Add("Status", GetType(String))
            dt.Columns.Add("Form", GetType(String))
            ' Declared as Object so each cell can hold either a boxed Double or DBNull.Value, and
            ' a missing value shows as an empty cell instead of 0.
            dt.Columns.Add("E_MPa", GetType(Object))
            dt.Columns.Add("Density", GetType(Object))
            dt.Columns.Add("Eta", GetType(Object))
            dt.Columns.Add("Notes", GetType(String))
            dt.Columns.Add("Thickness", GetType(String))

            Using conn = _context.GetNewConnection()
                conn.Open()
                Using cmd = conn.CreateCommand()
                    ' Returns one row per binding of the application, sorted by category and then
                    ' name; the subquery joins all MaterialThickness values of a binding into one
                    ' comma-separated string, and gives NULL when there are none.
                    cmd.CommandText = "SELECT b.Id AS BindingId, b.ShowInGui, m.Name, m.Category, b.BindingStatus, b.ConstructionForm, m.E_x, m.Density, m.LossFactor_Eta, m.Notes, (SELECT GROUP_CONCAT(Thickness_mm, ', ') FROM MaterialThickness t WHERE t.BindingId = b.Id) AS Thicknesses FROM Materials m JOIN ApplicationBindings b ON b.MaterialId = m.Id WHERE b.Application = @app ORDER BY m.Category, m.Name"
                    cmd.Parameters.AddWithValue("@app", app)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim row = dt.NewRow()
                            ' Values are read by position, so the indexes here must match the
                            ' order of the SELECT list; adding or moving a column in the query
                            ' means renumbering these reads.
                            row("BindingId") = reader.GetInt64(0)
                            ' The flag is stored as an integer, so NULL and 0 both become False
                            ' and any other value becomes True.
                            row("ShowInGui") = Not reader.IsDBNull(1) AndAlso reader.GetInt64(1) <> 0
                            row("Name") = If(reader.IsDBNull(2), "", reader.GetString(2))
                            row("Category") = If(reader.IsDBNull(3), "", reader.GetString(3))
                            row("Status") = If(reader.IsDBNull(4), "", reader.GetString(4))
                            row("Form") = If(reader.IsDBNull(5), "", reader.GetString(5))
                            ' The stored value is divided by 1,000,000 for the E (MPa) column, so
                            ' 210000000000 becomes 210000. CObj makes both branches of If an
                            ' Object so DBNull.Value and the Double can share one expression.
                            row("E_MPa") = If(reader.IsDBNull(6), DBNull.Value, CObj(reader.GetDouble(6) / 1000000.0))
                            row("Density") = If(reader.IsDBNull(7), DBNull.Value, CObj(reader.GetDouble(7)))
                            row("Eta") = If(reader.IsDBNull(8), DBNull.Value, CObj(reader.GetDouble(8)))
                            row("Notes") = If(reader.IsDBNull(9), "", reader.GetString(9))
                            row("Thickness") = If(reader.IsDBNull(10), "", reader.GetString(10))
                            dt.Rows.Add(row)
                        End While
                    End Using
                End Using
            End Using

            ' The old columns are removed and auto-generation is turned off, so only the columns
            ' defined below appear; otherwise the table's BindingId and Notes columns would show
            ' up as well.
            dataGrid.Columns.Clear()
            dataGrid.AutoGenerateColumns = False
            ' The grid is editable as a whole, but every column apart from Show is read-only, so
            ' the ShowInGui tick is the only value a user can change.
            dataGrid.IsReadOnly = False
            dataGrid.CanUserSortColumns = True

            ' PropertyChanged pushes each tick into the DataRowView as soon as it is toggled, not
            ' when the cell loses focus, so a save right after a click sees the new value.
            dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
                .Header = "Show",
                .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
                .Width = 45
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Name", .Binding = New Binding("Name"), .Width = 170, .IsReadOnly = True
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Category", .Binding = New Binding("Category"), .Width = 100, .IsReadOnly = True
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Status", .Binding = New Binding("Status"), .Width = 90, .IsReadOnly = True
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Form", .Binding = New Binding("Form"), .Width = 110, .IsReadOnly = True
            })
            ' F0 shows whole numbers only, so a stored 210000400000 appears as 210000; the value
            ' in the row keeps its full precision.
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "E (MPa)", .Binding = New Binding("E_MPa") With {.StringFormat = "F0"}, .Width = 80, .IsReadOnly = True
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Density", .Binding = New Binding("Density") With {.StringFormat = "F0"}, .Width = 75, .IsReadOnly = True
            })
            ' F3 keeps three decimals for the loss factor, so 0.0042 shows as 0.004.
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Eta", .Binding = New Binding("Eta") With {.StringFormat = "F3"}, .Width = 65, .IsReadOnly = True
            })
            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Thickness (mm)", .Binding = New Binding("Thickness"), .Width = 140, .IsReadOnly = True
            })

            ' The DataView is what SaveAppMaterialsShowInGui gets back through TryCast, so this
            ' view's ItemsSource has to stay a DataView for saving to work.
            dataGrid.ItemsSource = dt.DefaultView
            lblTableName.Text = app & " Materials"
            lblRecordCount.Text = $"{dt.Rows.Count} records"
            lblStatus.Text = "Tick Show to include a material in the FenneLio selectors, then Save & Sort"

            ' Category filtering does not apply to application materials, so the combo's list is
            ' cleared.
            cboCategory.ItemsSource = Nothing
            UpdateSaveButtonState()
        Catch ex As Exception
            ' Clearing ItemsSource also makes a later SaveAppMaterialsShowInGui stop at its
            ' DataView check without writing anything.
            dataGrid.ItemsSource = Nothing
            lblRecordCount.Text = ""
            lblStatus.Text = $"Error loading {app} materials: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Saves ShowInGui changes for all application materials.
    ''' </summary>
    Private Sub SaveAppMaterialsShowInGui()
        ' When the grid holds anything other than a DataView, such as after a failed load, nothing
        ' is saved.
        Dim dataView = TryCast(dataGrid.ItemsSource, DataView)
        If dataView Is Nothing Then Exit Sub

        ' Counts every row that was written, not just the ones whose tick changed, so the status
        ' reports how many rows were saved.
        Dim changedCount = 0
        Try
            Using conn = _context.GetNewConnection()
                conn.Open()
                ' All updates share one transaction, so an exception before Commit means the
                ' transaction is disposed uncommitted and rolled back, and no row is saved.
                Using txn = conn.BeginTransaction()
                    For Each rowView As DataRowView In dataView
                        If Convert.IsDBNull(rowView("BindingId")) Then Continue For
                        ' A command has to be tied to the connection's open transaction in
                        ' Microsoft.Data.Sqlite, so each per-row command is given txn before it
                        ' runs.
                        Using cmd = conn.CreateCommand()
                            cmd.Transaction = txn
                            ' datetime('now') in SQLite gives the current UTC time as text, which
                            ' becomes the record's ModifiedDate.
                            cmd.CommandText = "UPDATE ApplicationBindings SET ShowInGui = @v, ModifiedDate = datetime('now') WHERE Id = @id"
                            ' The loader always writes a Boolean into ShowInGui, which is stored
                            ' here as 1 or 0 to match how the loader reads it back.
                            cmd.Parameters.AddWithValue("@v", If(Convert.ToBoolean(rowView("ShowInGui")), 1, 0))
                            cmd.Parameters.AddWithValue("@id", Convert.ToInt64(rowView("BindingId")))
                            cmd.ExecuteNonQuery()
                        End Using
                        changedCount += 1
                    Next
                    ' Commit runs only after every row has succeeded, so partial saves cannot
                    ' happen.
                    txn.Commit()
                End Using
            End Using
            lblStatus.Text = $"Saved visibility for {changedCount} materials"
        Catch ex As Exception
            ' Reached when the connection, the transaction or any update fails; since nothing was
            ' committed, the database still has its earlier flags.
            lblStatus.Text = $"Error saving: {ex.Message}"
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Loads wire types with full details
    ''' </summary>
    Private Sub LoadWireTypes()
        ' Setup columns
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Index",
            .Binding = New Binding("SizeIndex"),
            .Width = 50,
            .IsReadOnly = True
        })
        ' F3 shows three decimals, so a diameter of 0.2 appears as 0.200.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Diameter",
            .Binding = New Binding("Diameter") With {.StringFormat = "F3"},
            .Width = 80
        })
        ' F4 keeps four decimals, so 12.34567 appears as 12.3457.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "DCR/1000",
            .Binding = New Binding("Resistance") With {.StringFormat = "F4"},
            .Width = 90
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Wt/1000",
            .Binding = New Binding("Weight") With {.StringFormat = "F3"},
            .Width = 80
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "OD",
            .Binding = New Binding("OuterDiameter") With {.StringFormat = "F3"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Unit",
            .Binding = New Binding("UnitSystem"),
            .Width = 55
        })
        ' Star width lets Notes take whatever horizontal space the fixed-width columns leave.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Notes",
            .Binding = New Binding("Notes"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
        })

        ' Get categories for this supplier
        Dim categories = _wireRepo.GetCategoriesForSupplier(_currentSupplierId)
        ' This method never loads wire rows itself; when categories exist it selects the first
        ' one, and when there are none it clears the grid.
        cboCategory.ItemsSource = categories

        If categories.Count > 0 Then
            cboCategory.SelectedIndex = 0
        Else
            dataGrid.ItemsSource = Nothing
            ' The empty case shows the count in brackets, the same format LoadVCIDSizes uses.
            lblRecordCount.Text = "(0 records)"
        End If
    End Sub


    ''' <summary>
    ''' Loads VCID sizes - hides filter controls (not needed for VCID)
    ''' </summary>
    Private Sub LoadVCIDSizes()
        ' Hide supplier/category controls
        cboSupplier.Visibility = Visibility.Collapsed
        ' Collapsed hides the filter controls and also removes the space they take in the layout,
        ' since VCID sizes are shown unfiltered.
        cboCategory.Visibility = Visibility.Collapsed
        chkIncludeInProgram.Visibility = Visibility.Collapsed

        ' Setup columns
        dataGrid.Columns.Add(New DataGridCheckBoxColumn() With {
            .Header = "Show",
            .Binding = New Binding("ShowInGui") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged},
            .Width = 45
        })
        ' The Show column binds to ShowInGui on the VCID size objects and updates on each toggle,
        ' the same way as the application materials view.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Index",
            .Binding = New Binding("SizeIndex"),
            .Width = 60,
            .IsReadOnly = True
        })
        ' F2 shows two decimals, so 25.4 appears as 25.40.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Diameter (mm)",
            .Binding = New Binding("Diameter") With {.StringFormat = "F2"},
            .Width = 100
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Description",
            .Binding = New Binding("Description"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
        })

        ' Load all VCID sizes
        Dim sizes = _vcidRepo.GetAll()
        ' Every VCID size is bound at once with no supplier or category filter, and the record
        ' count comes straight from the returned collection.
        dataGrid.ItemsSource = sizes
        lblRecordCount.Text = $"({sizes.Count} records)"
    End Sub


    ''' <summary>
    ''' Loads magnet materials with category filter
    ''' </summary>
    Private Sub LoadMagnetMaterials()
        ' Setup columns - use SortOrder as index for consistency with WireTypes
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Index",
            .Binding = New Binding("SortOrder"),
            .Width = 50,
            .IsReadOnly = True
        })
        ' MaterialName, MaterialFamily and MaxTemp are not marked read-only, so unlike the Index
        ' column they can be edited in the grid.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Name",
            .Binding = New Binding("MaterialName"),
            .Width = 100
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Family",
            .Binding = New Binding("MaterialFamily"),
            .Width = 60
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Max Temp",
            .Binding = New Binding("MaxTemp"),
            .Width = 70
        })
        ' The column headed Ur shows the Ur_Override property with three decimals.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Ur",
            .Binding = New Binding("Ur_Override") With {.StringFormat = "F3"},
            .Width = 60
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Br (T)",
            .Binding = New Binding("Br") With {.StringFormat = "F3"},
            .Width = 70
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "BHmax",
            .Binding = New Binding("BHmax") With {.StringFormat = "F2"},
            .Width = 70
        })
        ' Hc has no StringFormat, so it appears exactly as the bound value converts to text.
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Hc",
            .Binding = New Binding("Hc"),
            .Width = 60
        })
        dataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Notes",
            .Binding = New Binding("Notes"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
        })

        ' Load categories (families)
        Dim categories = _magnetMatRepo.GetCategories()
        ' Families from GetCategories fill the category combo, and the first one is selected when
        ' any exist.
        cboCategory.ItemsSource = categories

        ' When there are no families, this loader leaves the grid's rows and the record count as
        ' they were, unlike LoadWireTypes, which clears them.
        If categories.Count > 0 Then
            cboCategory.SelectedIndex = 0
        End If

    End Sub

End Class
