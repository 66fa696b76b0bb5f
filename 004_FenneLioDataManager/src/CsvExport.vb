Imports System.Data
Imports System.IO

''' <summary>
''' Writes the rows Export takes from the grid. It touches no WPF type: the window hands it the
''' column headers, the columns' binding paths and the grid's items.
''' </summary>
Friend Module CsvExport

    Friend Sub WriteCsv(filePath As String, headers As List(Of String), bindingPaths As List(Of String), items As IEnumerable)
        Using writer As New StreamWriter(filePath)
            writer.WriteLine(String.Join(",", headers))

            For Each item In items
                Dim values As New List(Of String)

                For Each bindingPath In bindingPaths
                    ' The Cons_* views bind DataRowViews, read by column name; the other tables
                    ' bind model objects, read by reflection, which resolves only a top-level
                    ' property name, so a dotted path finds no property and yields an empty value.
                    Dim rowView = TryCast(item, DataRowView)
                    Dim value = If(rowView IsNot Nothing, rowView(bindingPath), item.GetType().GetProperty(bindingPath)?.GetValue(item))
                    values.Add(EscapeCsvValue(If(value?.ToString(), "")))
                Next

                writer.WriteLine(String.Join(",", values))
            Next
        End Using
    End Sub

    Private Function EscapeCsvValue(value As String) As String
        ' Fields with a comma, a quote or CRLF are quoted with inner quotes doubled; for example,
        ' a "b becomes "a ""b".
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCrLf) Then
            Return $"""{value.Replace("""", """""")}"""
        End If
        Return value
    End Function

End Module
