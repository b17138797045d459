' Stand-in for the Jet 4.0 OLE DB provider's command and parameters: the Jet SQL is translated by
' JetSql and run by Mono.Data.Sqlite. Parameters are bound by position, as OLE DB binds them to ?
' marks whatever their names; each value is converted as Jet would store it in its column.

Public Class JetCommand
    Inherits DbCommand

    Private _connection As JetConnection
    Private _transaction As JetTransaction
    Private ReadOnly _parameters As New JetParameterCollection()

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(value As DbConnection)
            _connection = CType(value, JetConnection)
        End Set
    End Property

    ''' <summary>
    ''' A committed or rolled-back transaction reads back as Nothing, as OleDbCommand's does.
    ''' </summary>
    Protected Overrides Property DbTransaction As DbTransaction
        Get
            If _transaction IsNot Nothing AndAlso _transaction.Connection Is Nothing Then _transaction = Nothing
            Return _transaction
        End Get
        Set(value As DbTransaction)
            _transaction = CType(value, JetTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _parameters
        End Get
    End Property

    ''' <summary>
    ''' Cancel does nothing in this stub; OleDbCommand's Cancel asks the provider to stop a running
    ''' command.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    ''' <summary>
    ''' Prepare does nothing here; OleDbCommand's Prepare builds a prepared statement on the data
    ''' source and fails when the connection is not open.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New JetParameter()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Using c As SqliteCommand = BuildCommand(Nothing)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Using r As DbDataReader = ExecuteDbDataReader(CommandBehavior.Default)
            If r.Read() AndAlso r.FieldCount > 0 Then Return r.GetValue(0)
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' All rows are read at once, so the SQLite statement is finished before the caller reads.
    ''' With CloseConnection, closing the reader closes the connection.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim statement As JetStatement = Nothing
        Using c As SqliteCommand = BuildCommand(statement)
            Using r As SqliteDataReader = c.ExecuteReader()
                Dim closeAction As Action = Nothing
                If (behavior And CommandBehavior.CloseConnection) <> 0 Then
                    Dim conn As JetConnection = _connection
                    closeAction = Sub() conn.Close()
                End If
                Return New JetDataReader(r, statement, CurrencySums(statement), closeAction)
            End Using
        End Using
    End Function

    ''' <summary>The result columns that are Sum(column) of a Currency column.</summary>
    Private Function CurrencySums(statement As JetStatement) As HashSet(Of Integer)
        Dim sums As New HashSet(Of Integer)
        For i As Integer = 0 To statement.SumColumns.Count - 1
            If statement.SumColumns(i) Is Nothing Then Continue For
            For Each table As String In statement.Aliases.Keys
                Dim declared As String = Nothing
                If _connection.ColumnTypes(table).TryGetValue(statement.SumColumns(i), declared) AndAlso
                   JetDataReader.TypeOfDeclared(declared) = "Decimal" Then sums.Add(i)
            Next
        Next
        Return sums
    End Function

    Private Function BuildCommand(ByRef statement As JetStatement) As SqliteCommand
        If _connection Is Nothing OrElse _connection.State <> ConnectionState.Open Then
            Throw New InvalidOperationException("ExecuteReader requires an open and available Connection.")
        End If
        Dim pending As JetTransaction = _connection.Transaction
        If pending IsNot Nothing AndAlso DbTransaction IsNot pending Then
            Throw New InvalidOperationException("Execute requires the command to have a transaction object when the connection assigned to the command is in a pending local transaction.")
        End If
        ' CommandType is never read, so CommandText is always translated as SQL text; OleDbCommand
        ' also runs StoredProcedure and TableDirect commands.
        statement = JetSql.Translate(CommandText)
        Dim types As Dictionary(Of String, String) = _connection.ColumnTypes(statement.TableName)
        Dim c As SqliteCommand = _connection.Sqlite.CreateCommand()
        c.CommandText = statement.Text
        c.CommandTimeout = CommandTimeout
        If pending IsNot Nothing Then c.Transaction = pending.Sqlite
        If _parameters.Count < statement.ParamColumns.Count Then
            Throw New JetException("No value given for one or more required parameters.")
        End If
        For i As Integer = 0 To statement.ParamColumns.Count - 1
            ' Only Value is read: Direction, DbType and Size play no part, so output parameters
            ' never get a value back, unlike with OleDbCommand.
            Dim value As Object = _parameters(i).Value
            Dim declared As String = Nothing
            Dim column As String = statement.ParamColumns(i)
            If types IsNot Nothing AndAlso column IsNot Nothing Then types.TryGetValue(column, declared)
            c.Parameters.Add(New SqliteParameter("@p" & (i + 1), ToStored(value, declared)))
        Next
        Return c
    End Function

    ''' <summary>
    ''' The value as the column stores it: dates as JetSql.DateFormat text, Yes/No as -1/0, Currency
    ''' rounded to 4 places. Text meant for a date column is read as a Jet date.
    ''' </summary>
    Friend Shared Function ToStored(value As Object, declared As String) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
        Dim kind As String = JetDataReader.TypeOfDeclared(declared)
        If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
        If TypeOf value Is Char OrElse TypeOf value Is Guid Then value = value.ToString()
        Select Case kind
            Case "DateTime"
                ' Text is read in the regional format, as Jet converts it; a number is an OLE date.
                If TypeOf value Is String Then
                    If CStr(value).Trim() = "" Then Return DBNull.Value
                    Dim d As DateTime
                    If DateTime.TryParse(CStr(value), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return JetSql.FormatDate(d)
                    Return JetSql.FormatDate(JetSql.ParseDate(CStr(value)))
                End If
                If Not TypeOf value Is DateTime AndAlso Not TypeOf value Is Boolean Then
                    Return JetSql.FormatDate(DateTime.FromOADate(Convert.ToDouble(value)))
                End If
            Case "Boolean"
                If TypeOf value Is String Then
                    Dim b As Boolean
                    value = If(Boolean.TryParse(CStr(value), b), CObj(b), CObj(Val(CStr(value))))
                End If
                If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
                Return If(Convert.ToDouble(value) <> 0, -1, 0)
            Case "Decimal"
                If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
                If Not TypeOf value Is String AndAlso Not TypeOf value Is DateTime Then
                    Return Convert.ToDouble(Math.Round(Convert.ToDecimal(value), 4))
                End If
            Case "String"
                If TypeOf value Is DateTime OrElse TypeOf value Is Boolean OrElse TypeOf value Is Single OrElse
                   TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                    Return Convert.ToString(value, CultureInfo.CurrentCulture)
                End If
        End Select
        If TypeOf value Is DateTime Then Return JetSql.FormatDate(CDate(value))
        If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
        ' A Single goes through Decimal so 0.1F is stored as 0.1, not 0.100000001490116.
        If TypeOf value Is Single Then Return Convert.ToDouble(Convert.ToDecimal(value))
        If TypeOf value Is Decimal Then Return Convert.ToDouble(value)
        Return value
    End Function
End Class

Public Class JetParameter
    Inherits DbParameter

    ''' <summary>
    ''' DbType stays Object whatever Value is set, whereas OleDbParameter infers its DbType from the
    ''' value.
    ''' </summary>
    Public Overrides Property DbType As DbType = DbType.Object
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.Object
    End Sub
End Class

Public Class JetParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly _items As New List(Of JetParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return _items
        End Get
    End Property

    Public Overrides Function Add(value As Object) As Integer
        _items.Add(CType(value, JetParameter))
        Return _items.Count - 1
    End Function

    Public Overrides Sub AddRange(values As Array)
        For Each v As Object In values
            Add(v)
        Next
    End Sub

    Public Overrides Sub Clear()
        _items.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return _items.Contains(TryCast(value, JetParameter))
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(_items, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return _items.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return _items.IndexOf(TryCast(value, JetParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        Return _items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        _items.Insert(index, CType(value, JetParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        _items.Remove(CType(value, JetParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        _items.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        _items.RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return _items(index)
    End Function

    ''' <summary>
    ''' A name not in the collection makes IndexOf return -1, so this throws
    ''' ArgumentOutOfRangeException, as do RemoveAt and SetParameter by name;
    ''' OleDbParameterCollection throws IndexOutOfRangeException there.
    ''' </summary>
    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Return _items(IndexOf(parameterName))
    End Function

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        _items(index) = CType(value, JetParameter)
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        _items(IndexOf(parameterName)) = CType(value, JetParameter)
    End Sub
End Class
