' Stand-in for Oracle's ADO.NET driver (Oracle.ManagedDataAccess) and an Oracle server, neither of
' which can be had here. It keeps the tables in the SQLite file named by "Data Source" (other keys
' are ignored) and hands every member on to System.Data.SQLite, which accepts the Oracle
' statements and ":name" parameters of the tile store as they are. Only Oracle's catalogue view
' USER_TABLES is added, on each Open.

Namespace Client

    ''' <summary>
    ''' Eine Verbindung, die ihre Tabellen in einer SQLite-Datei hält.
    ''' </summary>
    Public NotInheritable Class OracleConnection
        Inherits DbConnection

        Private ReadOnly _Datei As New SQLiteConnection()
        Private _Verbindungstext As String

        Public Sub New(Verbindungstext As String)
            ConnectionString = Verbindungstext
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _Verbindungstext
            End Get
            Set(value As String)
                Dim Teile As New DbConnectionStringBuilder() With {.ConnectionString = value}
                _Datei.ConnectionString = New SQLiteConnectionStringBuilder() With {.DataSource = CStr(Teile("Data Source"))}.ConnectionString
                _Verbindungstext = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return _Datei.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return _Datei.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return _Datei.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _Datei.State
            End Get
        End Property

        ''' <summary>
        ''' Öffnet die Datei und legt die Sicht USER_TABLES für diese Verbindung an: die Namen der
        ''' Tabellen in Großbuchstaben, wie Oracle ungequotete Namen ablegt.
        ''' </summary>
        Public Overrides Sub Open()
            _Datei.Open()
            Using Befehl As SQLiteCommand = _Datei.CreateCommand()
                Befehl.CommandText = "CREATE TEMP VIEW IF NOT EXISTS USER_TABLES AS " &
                                     "SELECT UPPER(name) AS TABLE_NAME FROM main.sqlite_master WHERE type='table'"
                Befehl.ExecuteNonQuery()
            End Using
        End Sub

        Public Overrides Sub Close()
            _Datei.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            _Datei.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return _Datei.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return _Datei.CreateCommand()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _Datei.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
