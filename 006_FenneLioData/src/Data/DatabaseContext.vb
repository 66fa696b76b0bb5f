Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace Data
    Partial Public Class DatabaseContext
        Implements IDisposable

#Region "Variabili e Proprietà"
        Private ReadOnly _connectionString As String
        ''' <summary>
        ''' Shared connection, created lazily on the first call to GetConnection and then handed to
        ''' every later caller.
        ''' </summary>
        Private _connection As SqliteConnection
        Private _disposed As Boolean = False

        Public ReadOnly Property DatabasePath As String
#End Region

#Region "Costruttore"
        Public Sub New(databasePath As String)
            Me._DatabasePath = databasePath
            ' The connection string contains only the data source, so SQLite's default options
            ' apply to both the shared and the fresh connections.
            _connectionString = $"Data Source={databasePath}"
        End Sub
#End Region

#Region "Metodi"
        ''' <summary>
        ''' Restituisce la connessione riusabile (thread unsafe, usare per operazioni singole).
        ''' </summary>
        Public Function GetConnection() As SqliteConnection
            If _connection Is Nothing Then
                _connection = New SqliteConnection(_connectionString)
            End If
            ' The state check reopens the shared connection if a caller closed it, so every caller
            ' receives an open connection.
            If _connection.State <> System.Data.ConnectionState.Open Then
                _connection.Open()
            End If
            Return _connection
        End Function

        ''' <summary>
        ''' Restituisce una nuova connessione (thread safe, chiamare .Dispose() dopo l'uso).
        ''' </summary>
        Public Function GetNewConnection() As SqliteConnection
            ' Each call opens an independent connection that the caller owns.
            Dim conn As New SqliteConnection(_connectionString)
            conn.Open()
            Return conn
        End Function

        ''' <summary>
        ''' Crea il database e le tabelle se non esistono, poi applica eventuali migrazioni.
        ''' </summary>
        Public Sub InitializeDatabase()
            Dim dbDir As String = Path.GetDirectoryName(DatabasePath)
            ' For a bare file name GetDirectoryName yields an empty string, so nothing is created
            ' and the file lands in the working directory.
            If Not String.IsNullOrEmpty(dbDir) AndAlso Not Directory.Exists(dbDir) Then
                Directory.CreateDirectory(dbDir)
            End If

            Dim schema As String = GetEmbeddedSchema()

            Dim connection = GetConnection()
            Using command = connection.CreateCommand()
                ' The whole schema runs as one command text, so it may hold several
                ' statements.
                command.CommandText = schema
                command.ExecuteNonQuery()
            End Using

            ' Migrations run only after the schema step, so they can rely on its tables existing.
            RunMigrations()
        End Sub
#End Region
    End Class

End Namespace
