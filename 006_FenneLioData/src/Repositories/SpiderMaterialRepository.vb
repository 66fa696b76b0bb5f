Imports Microsoft.Data.Sqlite
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models

Namespace Repositories
    ''' <summary>
    ''' Thin repository for the Spider page's structural-material list.
    ''' It uses the base Materials table under its own application binding
    ''' (ab.Application = 'Spider').
    '''
    ''' Returns admin-maintained material properties (E_x, Nu_xy, Eta).
    ''' </summary>
    Public Class SpiderMaterialRepository
        Private ReadOnly _context As DatabaseContext

        Public Sub New(context As DatabaseContext)
            _context = context
        End Sub

        ''' <summary>Usable Spider-bound materials, E_x ascending. E_x is stored in Pa; converted to MPa for the UI.</summary>
        Public Function GetSpiderMaterials() As List(Of SpiderMaterial)
            ' A material is listed only when a Spider binding for it is both active and marked
            ' 'usable'; the join yields one row per such binding, so a material with two matching
            ' bindings appears twice.
            Dim SQL As String =
                "SELECT m.Name, m.E_x, m.Nu_xy, m.LossFactor_Eta " &
                "FROM ApplicationBindings ab " &
                "JOIN Materials m ON m.Id = ab.MaterialId " &
                "WHERE ab.Application = 'Spider' AND ab.IsActive = 1 " &
                "AND ab.BindingStatus = 'usable' " &
                "ORDER BY m.E_x"
            Dim mats As New List(Of SpiderMaterial)
            ' The query takes no parameters; the Using block disposes the reader once all rows are
            ' read.
            Using reader As SqliteDataReader = _context.ExecuteReader(SQL, Nothing)
                While reader.Read()
                    ' Columns are read by position in SELECT order, and E is divided by one
                    ' million to turn Pa into MPa, so a stored 2.0E9 becomes 2000; sorting on the
                    ' stored Pa value gives the same order.
                    mats.Add(New SpiderMaterial() With {
                               .Name = reader.GetString(0),
                               .E = reader.GetDouble(1) / 1000000.0,
                               .Nu = reader.GetDouble(2),
                               .Eta = If(reader.IsDBNull(3), 0, reader.GetDouble(3))
                           })
                End While
            End Using
            Return mats
        End Function
    End Class
End Namespace
