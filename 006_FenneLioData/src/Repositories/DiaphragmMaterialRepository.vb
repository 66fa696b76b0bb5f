Namespace Repositories

    ''' <summary>
    ''' Repository for querying diaphragm component material presets.
    ''' Returns materials from the Materials table filtered by ApplicationBindings,
    ''' with Emod converted from Pa to MPa.
    ''' </summary>
    Public Class DiaphragmMaterialRepository

        ''' <summary>
        ''' All queries run through this context; the class keeps no connection of its own.
        ''' </summary>
        Private ReadOnly _context As Data.DatabaseContext

        Public Sub New(context As Data.DatabaseContext)
            _context = context
        End Sub

        ''' <summary>
        ''' Names of surround materials skipped because E or Nu is missing,
        ''' kept for the caller to log.
        ''' </summary>
        Public ReadOnly Property Unroutable As New List(Of String)

        ''' <summary>
        ''' Returns usable surround materials from Materials table via ApplicationBindings.
        ''' </summary>
        Public Function GetSurroundMaterials() As List(Of Models.SurroundMaterial)
            ' Clearing here means Unroutable holds only the skips of the latest call, unlike
            ' UnusableParts, which is never cleared and accumulates.
            Unroutable.Clear()

            ' Only active bindings marked usable for Surround are read, in ascending E_x; SQLite
            ' sorts NULL E_x values first, but those rows are skipped below.
            Dim sql As String = "SELECT m.Name, m.E_x, m.Nu_xy, m.LossFactor_Eta, m.Density, m.Category " &
                                "FROM ApplicationBindings ab " &
                                "JOIN Materials m ON m.Id = ab.MaterialId " &
                                "WHERE ab.Application = 'Surround' AND ab.IsActive = 1 AND ab.BindingStatus = 'usable' " &
                                "ORDER BY m.E_x"

            Dim results As New List(Of Models.SurroundMaterial)()
            Using reader = _context.ExecuteReader(sql, Nothing)
                While reader.Read()
                    ' A NULL name becomes an empty string, and such rows are never added to
                    ' Unroutable, so a nameless material missing E or Nu drops out without trace.
                    Dim name As String = If(reader.IsDBNull(0), "", reader.GetString(0))
                    ' A NULL Nu_xy or E_x each skips the row; a material with several matching
                    ' bindings is listed once per binding, both here and in the results.
                    If reader.IsDBNull(2) Then
                        If name.Length > 0 Then Unroutable.Add(name)
                        Continue While
                    End If
                    If reader.IsDBNull(1) Then
                        If name.Length > 0 Then Unroutable.Add(name)
                        Continue While
                    End If
                    ' E_x is divided by one million, so 2500000 becomes 2.5; a NULL loss factor or
                    ' density becomes 0 and a NULL category an empty string, instead of skipping
                    ' the row.
                    results.Add(New Models.SurroundMaterial With {
                        .Name = name,
                        .E = reader.GetDouble(1) / 1_000_000,
                        .Nu = reader.GetDouble(2),
                        .Eta = If(reader.IsDBNull(3), 0, reader.GetDouble(3)),
                        .Rho = If(reader.IsDBNull(4), 0, reader.GetDouble(4)),
                        .Category = If(reader.IsDBNull(5), "", reader.GetString(5))
                    })
                End While
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Names of materials skipped because density is missing or not positive.
        ''' </summary>
        Public ReadOnly Property UnusableParts As New List(Of String)

        ''' <summary>
        ''' Returns usable cone materials (density present).
        ''' Entries with missing density are tracked in UnusableParts.
        ''' </summary>
        Public Function GetConeMaterials() As List(Of Models.ConeMaterial)
            Return GetPartMaterials("Cone")
        End Function

        ''' <summary>
        ''' Returns usable dust cap materials (density present).
        ''' Entries with missing density are tracked in UnusableParts.
        ''' </summary>
        Public Function GetDustCapMaterials() As List(Of Models.ConeMaterial)
            Return GetPartMaterials("DustCap")
        End Function

        Private Function GetPartMaterials(application As String) As List(Of Models.ConeMaterial)
            Dim sql As String = "SELECT m.Name, m.Density, m.Category " &
                                "FROM ApplicationBindings ab " &
                                "JOIN Materials m ON m.Id = ab.MaterialId " &
                                "WHERE ab.Application = @app AND ab.IsActive = 1 AND ab.BindingStatus = 'usable' " &
                                "ORDER BY m.Category, m.Name"
            Dim params As New Dictionary(Of String, Object) From {{"@app", application}}

            Dim results As New List(Of Models.ConeMaterial)()
            Using reader = _context.ExecuteReader(sql, params)
                While reader.Read()
                    Dim name As String = If(reader.IsDBNull(0), "", reader.GetString(0))
                    ' Density alone decides usability: NULL, zero or negative skips the row, so a
                    ' density of 0 is skipped while 0.5 is kept.
                    If reader.IsDBNull(1) OrElse reader.GetDouble(1) <= 0 Then
                        ' The Contains check stores each name once, because the list is shared by
                        ' cone and dust-cap calls and is never cleared, gathering skips from every
                        ' call since construction.
                        If name.Length > 0 AndAlso Not UnusableParts.Contains(name) Then
                            UnusableParts.Add(name)
                        End If
                        Continue While
                    End If
                    results.Add(New Models.ConeMaterial With {
                        .Name = name,
                        .Rho = reader.GetDouble(1),
                        .Category = If(reader.IsDBNull(2), "", reader.GetString(2))
                    })
                End While
            End Using
            Return results
        End Function

    End Class

End Namespace
