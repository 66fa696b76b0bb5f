''' <summary>
''' ExcelDataReaderDataSet: a small replacement for the ExcelDataReader.DataSet package, which is not
''' served here. It gives what 003's ExcelImporter calls — IExcelDataReader.AsDataSet(configuration),
''' ExcelDataSetConfiguration.ConfigureDataTable and ExcelDataTableConfiguration.UseHeaderRow — built
''' on ExcelDataReader's own reader: one DataTable per worksheet, one row per sheet row, cell values
''' as the reader gives them (empty cells as DBNull).
''' </summary>

Public Class ExcelDataSetConfiguration
    ''' <summary>Gives the settings of each worksheet's table; Nothing takes the defaults.</summary>
    Public Property ConfigureDataTable As Func(Of IExcelDataReader, ExcelDataTableConfiguration)
End Class

Public Class ExcelDataTableConfiguration
    ''' <summary>When True the sheet's first row names the columns instead of being data.</summary>
    Public Property UseHeaderRow As Boolean = False
End Class

Public Module ExcelDataReaderExtensions

    <Extension>
    Public Function AsDataSet(reader As IExcelDataReader, Optional configuration As ExcelDataSetConfiguration = Nothing) As DataSet
        Dim ds As New DataSet()
        reader.Reset()
        Do
            Dim tableConf As ExcelDataTableConfiguration = Nothing
            If configuration IsNot Nothing AndAlso configuration.ConfigureDataTable IsNot Nothing Then
                tableConf = configuration.ConfigureDataTable(reader)
            End If
            If tableConf Is Nothing Then tableConf = New ExcelDataTableConfiguration()
            ds.Tables.Add(ReadSheet(reader, tableConf))
        Loop While reader.NextResult()
        Return ds
    End Function

    Private Function ReadSheet(reader As IExcelDataReader, conf As ExcelDataTableConfiguration) As DataTable
        Dim table As New DataTable(reader.Name)
        Dim first = True
        While reader.Read()
            While table.Columns.Count < reader.FieldCount
                table.Columns.Add("Column" & table.Columns.Count, GetType(Object))
            End While
            If first AndAlso conf.UseHeaderRow Then
                For c = 0 To reader.FieldCount - 1
                    Dim name = Convert.ToString(reader.GetValue(c))
                    If Not String.IsNullOrEmpty(name) AndAlso Not table.Columns.Contains(name) Then table.Columns(c).ColumnName = name
                Next
            Else
                Dim values(table.Columns.Count - 1) As Object
                For c = 0 To table.Columns.Count - 1
                    Dim v = If(c < reader.FieldCount, reader.GetValue(c), Nothing)
                    values(c) = If(v, DBNull.Value)
                Next
                table.Rows.Add(values)
            End If
            first = False
        End While
        Return table
    End Function

End Module
