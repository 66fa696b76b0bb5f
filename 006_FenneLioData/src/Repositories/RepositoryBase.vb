Imports Microsoft.Data.Sqlite

Namespace Repositories
    ''' <summary>
    ''' Base class for repositories providing common patterns
    ''' </summary>
    Public MustInherit Class RepositoryBase(Of T As Class)
        ''' <summary>
        ''' Derived repositories share this context and obtain their connections through it.
        ''' </summary>
        Protected ReadOnly Context As FenneLio.Data.Data.DatabaseContext

        Protected Sub New(context As FenneLio.Data.Data.DatabaseContext)
            Me.Context = context
        End Sub

        ' ===== REQUIRED METHODS =====
        Public MustOverride Function GetAll() As List(Of T)
        Public MustOverride Function GetByCategory(categoryName As String) As List(Of T)
        Public MustOverride Function GetById(id As Integer) As T
        Public MustOverride Function Insert(entity As T) As Integer
        Public MustOverride Function Update(entity As T) As Boolean
        Public MustOverride Function Delete(id As Integer) As Boolean
        Public MustOverride Function HardDelete(id As Integer) As Boolean
        Public MustOverride Function GetCategories() As List(Of String)

        ' ===== HELPER METHODS =====
        ''' <summary>
        ''' Safely get a nullable double from a data reader
        ''' </summary>
        Protected Function GetNullableDouble(reader As SqliteDataReader, columnName As String) As Double?
            ' GetOrdinal looks the column up by name in the current result, so the query must
            ' select a column with exactly this name or the call throws.
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                ' A NULL column becomes an empty Double?, so callers can tell a missing value from
                ' zero.
                Return Nothing
            Else
                Return reader.GetDouble(ordinal)
            End If
        End Function

        ''' <summary>
        ''' Safely get a nullable integer from a data reader
        ''' </summary>
        Protected Function GetNullableInt(reader As SqliteDataReader, columnName As String) As Integer?
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                Return Nothing
            Else
                Return reader.GetInt32(ordinal)
            End If
        End Function

        ''' <summary>
        ''' Safely get a string from a data reader
        ''' </summary>
        Protected Function GetString(reader As SqliteDataReader, columnName As String) As String
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                ' NULL becomes String.Empty, so NULL and an empty string look the same to the
                ' caller.
                Return String.Empty
            Else
                Return reader.GetString(ordinal)
            End If
        End Function

        ''' <summary>
        ''' Safely get a boolean from a data reader (SQLite stores as INTEGER)
        ''' </summary>
        Protected Function GetBoolean(reader As SqliteDataReader, columnName As String) As Boolean
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                Return False
            Else
                ' Any non-zero integer counts as True, for example 1 or -1; NULL counts as False.
                Return reader.GetInt32(ordinal) <> 0
            End If
        End Function

        ''' <summary>
        ''' Safely get a datetime from a data reader
        ''' </summary>
        Protected Function GetDateTime(reader As SqliteDataReader, columnName As String) As DateTime
            Dim ordinal As Integer = reader.GetOrdinal(columnName)
            If reader.IsDBNull(ordinal) Then
                ' DateTime.MinValue stands for a NULL timestamp, so callers compare against it
                ' rather than expect Nothing.
                Return DateTime.MinValue
            Else
                ' The column is read as text and parsed with DateTime.Parse under the current
                ' culture, so it must hold a text timestamp such as the one SQLite's
                ' datetime('now') writes; non-text or unparseable values throw.
                Return DateTime.Parse(reader.GetString(ordinal))
            End If
        End Function
    End Class
End Namespace
