' Stand-in for the Microsoft Jet 4.0 OLE DB provider (Provider=Microsoft.Jet.Oledb.4.0), which does
' not run on Linux. Registered under the invariant name "System.Data.OleDb" in the application
' configuration, it takes the Jet connection string, opens the file named by Data Source as a
' SQLite database and hands the work on to Mono.Data.Sqlite. The Jet password is not used.

Public NotInheritable Class JetSqliteFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New JetSqliteFactory()

    Shared Sub New()
        For Each t As Type In {GetType(JetNow), GetType(JetDateValue), GetType(JetDateSerial), GetType(JetYear),
                               GetType(JetMonth), GetType(JetDateDiff), GetType(JetIIf), GetType(JetIsNull),
                               GetType(JetInStr), GetType(JetInStrFrom), GetType(JetFormat)}
            SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Applies the application configuration's "System.Data.OleDb" entry (system.data /
    ''' DbProviderFactories), so that DbProviderFactories.GetFactory("System.Data.OleDb") returns
    ''' the factory it names. Mono puts its own OleDbFactory (which has no working Instance) in the
    ''' provider table ahead of the configured entry and drops that; this puts it back. Without
    ''' such an entry nothing changes.
    ''' </summary>
    Public Shared Sub Register()
        Dim config As DataSet = TryCast(Configuration.ConfigurationManager.GetSection("system.data"), DataSet)
        If config Is Nothing OrElse config.Tables("DbProviderFactories") Is Nothing Then Return
        Dim configured() As DataRow = config.Tables("DbProviderFactories").Select("InvariantName = 'System.Data.OleDb'")
        If configured.Length = 0 Then Return
        DbProviderFactories.GetFactoryClasses()
        Dim field As Reflection.FieldInfo = GetType(DbProviderFactories).GetField("_providerTable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim table As DataTable = CType(field.GetValue(Nothing), DataTable)
        Dim column As DataColumn = table.Columns("AssemblyQualifiedName")
        column.ReadOnly = False
        table.Rows.Find("System.Data.OleDb")(column) = configured(0)("AssemblyQualifiedName")
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New JetConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New JetCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New JetParameter()
    End Function

    Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
        Return New DbConnectionStringBuilder()
    End Function
End Class

Public Class JetConnection
    Inherits DbConnection

    Private _connectionString As String = ""
    Private _dataSource As String = ""
    Private _state As ConnectionState = ConnectionState.Closed
    Friend Sqlite As SqliteConnection
    Friend Transaction As JetTransaction
    ''' <summary>Declared column types per table, read once per open connection.</summary>
    Private ReadOnly _columnTypes As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        ' Touching the factory registers the Jet functions before any connection opens.
        Dim f As JetSqliteFactory = JetSqliteFactory.Instance
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return _connectionString
        End Get
        Set(value As String)
            _connectionString = If(value, "")
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = _connectionString
            Dim source As Object = Nothing
            _dataSource = If(b.TryGetValue("Data Source", source), CStr(source), "")
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return _dataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return "04.00.0000"
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _state
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Open()
        If _state = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
        Dim path As String = _dataSource
        If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\"c, "/"c)
        ' Like Jet, a missing database file is an error, not a new empty database.
        If Not IO.File.Exists(path) Then Throw New JetException("Could not find file '" & _dataSource & "'.")
        Sqlite = New SqliteConnection("Data Source=" & path & ";Version=3;FailIfMissing=True")
        Sqlite.Open()
        _columnTypes.Clear()
        _state = ConnectionState.Open
    End Sub

    Public Overrides Sub Close()
        If Transaction IsNot Nothing Then
            Transaction.Rollback()
        End If
        If Sqlite IsNot Nothing Then
            Sqlite.Close()
            Sqlite.Dispose()
            Sqlite = Nothing
        End If
        _state = ConnectionState.Closed
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        If _state <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
        If Transaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is already pending on this connection.")
        ' Deferred: the database is locked at the first write, not at the start.
        Transaction = New JetTransaction(Me, Sqlite.BeginTransaction(True))
        Return Transaction
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Dim c As New JetCommand()
        c.Connection = Me
        Return c
    End Function

    ''' <summary>Column name -> declared type of a table ("" when the table is unknown).</summary>
    Friend Function ColumnTypes(table As String) As Dictionary(Of String, String)
        Dim types As Dictionary(Of String, String) = Nothing
        If table Is Nothing Then Return Nothing
        If _columnTypes.TryGetValue(table, types) Then Return types
        types = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using c As SqliteCommand = Sqlite.CreateCommand()
            c.CommandText = "PRAGMA table_info([" & table & "])"
            Using r As SqliteDataReader = c.ExecuteReader()
                While r.Read()
                    types(CStr(r("name"))) = Convert.ToString(r("type"))
                End While
            End Using
        End Using
        _columnTypes(table) = types
        Return types
    End Function
End Class

''' <summary>An error the Jet engine itself raises (an OleDbException there).</summary>
Public Class JetException
    Inherits DbException
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class JetTransaction
    Inherits DbTransaction

    Private _connection As JetConnection
    Private ReadOnly _sqlite As SqliteTransaction

    Friend Sub New(connection As JetConnection, sqlite As SqliteTransaction)
        _connection = connection
        _sqlite = sqlite
    End Sub

    Friend ReadOnly Property Sqlite As SqliteTransaction
        Get
            Return _sqlite
        End Get
    End Property

    ''' <summary>Nothing once committed or rolled back, as with OleDbTransaction.</summary>
    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return IsolationLevel.ReadCommitted
        End Get
    End Property

    Public Overrides Sub Commit()
        If _connection Is Nothing Then Throw New InvalidOperationException("This transaction has completed; it is no longer usable.")
        _sqlite.Commit()
        Finish()
    End Sub

    Public Overrides Sub Rollback()
        If _connection Is Nothing Then Throw New InvalidOperationException("This transaction has completed; it is no longer usable.")
        _sqlite.Rollback()
        Finish()
    End Sub

    Private Sub Finish()
        _connection.Transaction = Nothing
        _connection = Nothing
    End Sub
End Class
