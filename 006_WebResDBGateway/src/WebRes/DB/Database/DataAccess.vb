' Wraps one OleDb connection and command so callers can run SQL text, read rows into readers or
' DataTables, and build parameterized insert, update and delete statements from column/value
' lists. Every statement passes through FormatCommandText before it runs. The shared _Command
' carries text, parameters and any open transaction from one call to the next, so an instance
' handles one operation at a time. Parameters are bound by position to ? markers, so the order in
' which the AddParameters helpers run must match the order of markers the Build helpers emit.
' Readers are opened with CloseConnection, so disposing a reader also releases the connection.
Imports WebRes.DB.Gateway
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices

Imports WebRes.BO.BusinessObjects

Namespace Global.WebRes.DB.Database

Public Class DataAccess

	Private _ConnectionString As String
	Private _Connection As DbConnection
	Private _Command As DbCommand
	Private _Factory As DbProviderFactory
	''' <summary>
	''' Holds the most recent reader so a failed attempt in GetReader can close it before the next
	''' try.
	''' </summary>
	Private _Reader As DbDataReader
    ''' <summary>
    ''' Decides whether FormatCommandText applies the SQL Server rewrites of date literals and
    ''' Now().
    ''' </summary>
    Private _Provider As Providers

    ''' <summary>
    ''' Selects the dialect FormatCommandText targets; both values still use the OleDb factory
    ''' created in InitializeObject.
    ''' </summary>
    Public Enum Providers
		MSAccess
        SQL
    End Enum

	''' <summary>
	''' Picks the statement the table-based ExecuteNonQuery overloads build; their Select Case
	''' handles Create, Update and Delete.
	''' </summary>
	Public Enum ExecuteType
		Create
		Read
		ReadAll
		Update
		Delete
    End Enum

#Region "Constructors"
    ''' <summary>
    ''' Parses an OleDb-style connection string and copies its Data Source, Initial Catalog, User ID
    ''' and Password values into a SqlClient string with integrated security turned off; any other
    ''' keys are dropped.
    ''' </summary>
    Public Function ConvertConnectionStringToSqlClient(sqlConnectionString As String) As String
        Dim myObject As OleDb.OleDbConnectionStringBuilder = New OleDb.OleDbConnectionStringBuilder(sqlConnectionString)
        Dim myConnectionString = New SqlClient.SqlConnectionStringBuilder With {
            .DataSource = CStr(myObject.Item("Data Source")),
            .InitialCatalog = CStr(myObject.Item("Initial Catalog")),
            .IntegratedSecurity = False, ' If your connection string uses username and password
            .UserID = CStr(myObject.Item("User ID")), ' If your connection requires a username
            .Password = CStr(myObject.Item("Password")) ' If your connection requires a password
        }
        Return myConnectionString.ConnectionString
    End Function


    ''' <summary>
    ''' Runs the statement through GetReader, with its retries and rewrites, and merges the rows
    ''' into the caller's table. PreserveChanges keeps pending local edits on rows whose primary key
    ''' matches an incoming row. The Using block closes the reader and, through CloseConnection, the
    ''' connection.
    ''' </summary>
    Public Function AppendTable(dt As DataTable, Statement As String) As DataTable
        _Command.CommandText = Statement

        Using reader As DbDataReader = GetReader(_Command.CommandText)
            dt.Load(reader, LoadOption.PreserveChanges)
        End Using

        Return dt
    End Function
    ''' <summary>
    ''' All constructors defer to InitializeObject. An empty path falls back to the path from the
    ''' Globals tools, and isPOS chooses which database password is used.
    ''' </summary>
    Public Sub New()
        InitializeObject("", False)
    End Sub

    Public Sub New(dbPath As String)
        InitializeObject(dbPath, False)
    End Sub

    Public Sub New(dbPath As String, isPOS As Boolean)
        InitializeObject(dbPath, isPOS)

    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Sets the command text, rewrites it, opens the connection if needed and returns an open
    ''' reader; the caller must close that reader, which also closes the connection. A failing
    ''' attempt closes any open reader and retries, so the statement is tried five times in all
    ''' before the last exception is rethrown. Params are added once, before the loop, and existing
    ''' parameters are not cleared first.
    ''' </summary>
    Public Function GetReader(Statement As String, Optional Params As DBParamList = Nothing) As DbDataReader
        Dim RetryCount As Integer
        If Params IsNot Nothing Then AddParameters(Params)
        While True
            If _Command.Connection Is Nothing Then
                _Command.Connection = _Connection
            End If
            _Command.CommandText = Statement
            FormatCommandText()

            Try
                If _Connection.State = ConnectionState.Closed Then
                    _Connection.Open()
                End If

                _Reader = _Command.ExecuteReader(CommandBehavior.CloseConnection)

                Return _Reader
            Catch ex As Exception
                If _Reader IsNot Nothing Then
                    If Not _Reader.IsClosed Then
                        Try
                            _Reader.Close()
                        Catch ex2 As Exception
                        End Try
                    End If
                End If

                ' RetryCount reaches 1 to 4 on the first four failures and the loop continues; the
                ' fifth failure reaches the Throw.
                RetryCount += 1
                If RetryCount < 5 Then Continue While

                Throw ex
            Finally
                _Command.Dispose()
            End Try
        End While
    End Function

    ''' <summary>
    ''' Loads every row of tableName whose fieldName equals fieldValue; the Using block closes the
    ''' reader and the connection.
    ''' </summary>
    Public Function GetTable(ByVal tableName As String, ByVal fieldName As String, ByVal fieldValue As Object) As DataTable
        Dim returnValue As DataTable = New DataTable

        Using reader As DbDataReader = GetReader(tableName, fieldName, fieldValue)
            returnValue.Load(reader)
        End Using

        Return returnValue
    End Function

    ''' <summary>
    ''' Builds a single-column filter. For ("Items", "ID", 5) the text becomes Select * From Items
    ''' WHERE ([ID] = ?) with one parameter valued 5. Unlike the statement overload, it clears old
    ''' parameters first and makes a single attempt, so errors propagate directly.
    ''' </summary>
    Public Function GetReader(ByVal tableName As String, ByVal fieldName As String, ByVal fieldValue As Object) As DbDataReader
        Dim Params As DBParamList = New DBParamList()
        Params.Add(New ColumnNameValuePair(fieldName, fieldValue))

        If _Command.Connection Is Nothing Then
            _Command.Connection = _Connection
        End If

        _Command.Parameters.Clear()
        AddParameters(Params)
        _Command.CommandText = "Select * From " & tableName
        _Command.CommandText &= BuildWhereClause(Params)
        FormatCommandText()

        Try
            If _Connection.State = ConnectionState.Closed Then
                _Connection.Open()
            End If

            _Reader = _Command.ExecuteReader(CommandBehavior.CloseConnection)

            Return _Reader
        Finally
            _Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole result of an arbitrary statement into a new table through GetReader.
    ''' </summary>
    Public Function GetTable(ByVal Statement As String) As DataTable
        Dim returnValue As DataTable = New DataTable

        _Command.CommandText = Statement
        Using reader As DbDataReader = GetReader(_Command.CommandText)
            returnValue.Load(reader)
        End Using

        Return returnValue
    End Function


    ''' <summary>
    ''' Opens the connection and attaches a transaction to the shared command. Later ExecuteNonQuery
    ''' calls then run inside it and leave the connection open, because their Finally block skips
    ''' the close while a transaction is set.
    ''' </summary>
    Public Sub BeginTransaction()
        If _Connection.State = ConnectionState.Closed Then
            _Connection.Open()
        End If

        _Command.Transaction = _Connection.BeginTransaction
    End Sub

    ''' <summary>
    ''' Commits the attached transaction, if there is one, then closes the connection opened by
    ''' BeginTransaction.
    ''' </summary>
    Public Sub CommitTransaction()
        If _Command.Transaction IsNot Nothing Then
            _Command.Transaction.Commit()
        End If

        If _Connection.State = ConnectionState.Open Then
            _Connection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rolls back the attached transaction, if there is one, then closes the connection, ending the
    ''' work begun by BeginTransaction.
    ''' </summary>
    Public Sub RollbackTransaction()
        If _Command.Transaction IsNot Nothing Then
            _Command.Transaction.Rollback()
        End If

        If _Connection.State = ConnectionState.Open Then
            _Connection.Close()
        End If
    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds the connection string, then creates the factory, connection and command that every
    ''' other method reuses; this must run before any query.
    ''' </summary>
    Private Sub InitializeObject(dbPath As String, isPOS As Boolean)
        _ConnectionString = ""
        If _ConnectionString.Contains("MSOLEDBSQL") Then
            _Provider = Providers.SQL
        Else
            _Provider = Providers.MSAccess
            _ConnectionString = BuildAccessConnectionString(dbPath, isPOS)
        End If


        ' The OleDb factory is used for either provider value, so every parameter created later is
        ' an OleDb parameter, bound by position.
        _Factory = DbProviderFactories.GetFactory("System.Data.OleDb")
        _Connection = _Factory.CreateConnection
        _Connection.ConnectionString = _ConnectionString

        _Command = _Factory.CreateCommand
        _Command.Connection = _Connection
    End Sub
    Private Sub ChangeToSqlClient()
        _ConnectionString = ConvertConnectionStringToSqlClient(_ConnectionString)
    End Sub

    ''' <summary>
    ''' Assembles a Jet 4.0 connection string for the given path, or the default path when none is
    ''' given. The database password is chosen by isPOS, and a trailing semicolon is appended.
    ''' </summary>
    Private Function BuildAccessConnectionString(dbPath As String, isPOS As Boolean) As String
        Dim returnValue As DbConnectionStringBuilder = New DbConnectionStringBuilder
        _ConnectionString = ""
        If String.IsNullOrEmpty(dbPath) Then dbPath = WebRes.Util.Globals.Tools.GetDatabasePath
        returnValue.Add("Provider", "Microsoft.Jet.Oledb.4.0")
        returnValue.Add("Data Source", dbPath)
        If isPOS Then
            returnValue.Add("Jet OLEDB:Database Password", "<POS_DATABASE_PASSWORD>")
        Else
            returnValue.Add("Jet OLEDB:Database Password", "<DATABASE_PASSWORD>")
        End If

        Return returnValue.ConnectionString & ";"
    End Function

    ''' <summary>
    ''' Normalises text just before execution. A leading "Delete " gains "From ", so "Delete Orders"
    ''' becomes "Delete From Orders". The Section column name is bracketed in its "x.Section" and
    ''' "Section," forms, and for the SQL provider Access date literals and Now() are converted.
    ''' This runs on every retry, and each rewrite leaves already rewritten text unchanged.
    ''' </summary>
    Private Sub FormatCommandText()
        If _Command.CommandText.ToLower.StartsWith("delete ") Then
            If Not _Command.CommandText.ToLower.StartsWith("delete from ") Then
                _Command.CommandText = _Command.CommandText.Replace("Delete ", "Delete From ")
            End If
        End If

        _Command.CommandText = _Command.CommandText.Replace(".Section", ".[Section]") _
                                                   .Replace("Section,", "[Section],")
        If _Provider = Providers.SQL Then
            _Command.CommandText = ConvertDatesInQuery(_Command.CommandText)
            _Command.CommandText = _Command.CommandText.Replace("Now()", "GetDate()")
        End If
    End Sub

    ''' <summary>
    ''' Turns Access #M/D/YYYY# literals into quoted 'YYYY-M-D' strings, keeping each part's digits
    ''' as written, so single-digit months and days stay unpadded.
    ''' </summary>
    Private Function ConvertDatesInQuery(query As String) As String
        ' Regex pattern to match dates in MM/DD/YYYY or M/D/YYYY format
        Dim datePattern As String = "#(\d{1,2})/(\d{1,2})/(\d{4})#"

        ' Replace dates with the ISO format (YYYY-MM-DD) enclosed in single quotes
        Dim convertedQuery As String = Regex.Replace(query, datePattern, "'$3-$1-$2'")

        Return convertedQuery
    End Function


    ''' <summary>
    ''' Runs raw statement text without touching parameters, so any parameters left on the shared
    ''' command from earlier calls are still bound.
    ''' </summary>
    Public Function ExecuteNonQuery(Statement As String) As Integer
        _Command.CommandText = Statement
        _Command.CommandType = CommandType.Text

        Return ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Shared execution core: opens the connection, rewrites the text and executes it, retrying for
    ''' up to five attempts in all before rethrowing. Outside a transaction the connection is closed
    ''' after each attempt; with a transaction attached, it stays open for the next statement.
    ''' </summary>
    Private Function ExecuteNonQuery() As Integer
        Dim retries As Integer
        Dim result As Integer = 0
        While True
            result = 0
            If _Connection.State = ConnectionState.Closed Then
                _Connection.Open()
            End If
            If _Command.Connection Is Nothing Then
                _Command.Connection = _Connection
            End If
            FormatCommandText()

            Try
                result = _Command.ExecuteNonQuery
            Catch ex As Exception
                retries += 1
                If retries < 5 Then Continue While

                Throw ex
            Finally
                If _Connection.State = ConnectionState.Open And _Command.Transaction Is Nothing Then
                    _Connection.Close()
                End If
            End Try

            Exit While
        End While

        Return result
    End Function
#End Region

#Region "_Helper Methods"

    ''' <summary>
    ''' Single-key form that treats the key as not auto-numbered.
    ''' </summary>
    Public Function ExecuteNonQuery(TableName As String, _
                                    Type As ExecuteType, _
                                    Params As DBParamList, _
                                    IDFieldName As String) As Integer
        Return ExecuteNonQuery(TableName, Type, Params, IDFieldName, False)
    End Function

    ''' <summary>
    ''' Composite-key form. For Update, the SET values are added first and the key values after, in
    ''' IDFieldNames order, matching the ? markers of SET followed by WHERE. For Delete, the WHERE
    ''' markers bind to the parameters in Params order, as AddParameters added them.
    ''' </summary>
    Public Function ExecuteNonQuery(TableName As String, _
                                    Type As ExecuteType, _
                                    Params As DBParamList, _
                                    IDFieldNames() As String) As Integer

        ' An empty key list is rejected only for Update.
        If IDFieldNames.Length = 0 And Type = ExecuteType.Update Then
            Throw New ArgumentNullException("Update requires IDFieldName argument.")
        End If

        _Command.Parameters.Clear()
        If _Command.Connection Is Nothing Then
            _Command.Connection = _Connection
        End If
        AddParameters(Params)

        Select Case Type
            Case ExecuteType.Create
                _Command.CommandText = "Insert Into " & TableName & BuildInsertStatement(Params)
            Case ExecuteType.Update
                _Command.CommandText = "Update " & TableName & " Set " & BuildUpdateStatment(Params)
                _Command.CommandText &= BuildWhereClauseMiltiColumnID(IDFieldNames)
                AddParameters(Params, IDFieldNames)
            Case ExecuteType.Delete
                _Command.CommandText = "Delete " & TableName
                _Command.CommandText &= BuildWhereClauseMiltiColumnID(IDFieldNames)
        End Select

        Return ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Single-key form. With IDIsAutoNumber, the key column is left out of the parameters and, for
    ''' Update, out of the SET list; it is then bound once more for the WHERE. Delete without a key
    ''' name builds Delete * FROM table, which removes every row.
    ''' </summary>
    Public Function ExecuteNonQuery(TableName As String, _
                                    Type As ExecuteType, _
                                    Params As DBParamList, _
                                    IDFieldName As String, _
                                    IDIsAutoNumber As Boolean) As Integer

        If String.IsNullOrEmpty(IDFieldName) And Type = ExecuteType.Update Then
            Throw New ArgumentNullException("Update requires IDFieldName argument.")
        End If

        _Command.Parameters.Clear()
        If _Command.Connection Is Nothing Then
            _Command.Connection = _Connection
        End If

        If IDIsAutoNumber Then
            AddParametersExcludeID(Params, IDFieldName)
        Else
            AddParameters(Params)
        End If

        Select Case Type
            Case ExecuteType.Create
                _Command.CommandText = "Insert Into " & TableName & BuildInsertStatement(Params)
            Case ExecuteType.Update
                If IDIsAutoNumber Then
                    _Command.CommandText = "Update " & TableName & " Set " & BuildUpdateStatmentExcludeID(Params, IDFieldName)
                Else
                    _Command.CommandText = "Update " & TableName & " Set " & BuildUpdateStatment(Params)
                End If
                _Command.CommandText &= BuildWhereClause(IDFieldName)
                AddParameters(Params, IDFieldName)
            Case ExecuteType.Delete
                If Not String.IsNullOrEmpty(IDFieldName) Then
                    _Command.CommandText = "Delete " & TableName
                    _Command.CommandText &= BuildWhereClause(IDFieldName)
                Else
                    _Command.CommandText = "Delete * FROM " & TableName
                End If
        End Select

        Return ExecuteNonQuery()
    End Function

    Private Sub AddParameters(Params As DBParamList, _
                              AdditionalFieldName As String)
        ' This is when A table has more than one column as its Primary Key.(it uses a composite key i.e: SALE$REC)
        Dim field As DbParameter = _Factory.CreateParameter
        field.ParameterName= "@p" & _Command.Parameters.Count
        For Each Pair As ColumnNameValuePair In Params
            If Pair.ColumnName = AdditionalFieldName Then
                field.Value = Pair.ColumnValue
                Exit For
            End If
        Next
        _Command.Parameters.Add(field)
    End Sub

    ''' <summary>
    ''' Adds one key parameter per name, in the array's order.
    ''' </summary>
    Private Sub AddParameters(Params As DBParamList, _
                              AdditionalFieldNames() As String)

        For Each FieldName As String In AdditionalFieldNames
            AddParameters(Params, FieldName)
        Next

    End Sub

    ''' <summary>
    ''' Adds one parameter per pair, in list order, named after the column; the names are labels
    ''' only, since the ? markers are filled by position.
    ''' </summary>
    Private Sub AddParameters(Params As DBParamList)
        For Each Pair As ColumnNameValuePair In Params
            Dim field As DbParameter = _Factory.CreateParameter
            field.ParameterName = "@" & Pair.ColumnName
            field.Value = Pair.ColumnValue
            _Command.Parameters.Add(field)
        Next
    End Sub

    ''' <summary>
    ''' Works like AddParameters but skips the key column, matching the SET list from
    ''' BuildUpdateStatmentExcludeID.
    ''' </summary>
    Private Sub AddParametersExcludeID(Params As DBParamList, IDFieldName As String)
        For Each Pair As ColumnNameValuePair In Params
            If Pair.ColumnName <> IDFieldName Then
                Dim field As DbParameter = _Factory.CreateParameter()
                field.ParameterName = "@" & Pair.ColumnName
                field.Value = Pair.ColumnValue
                _Command.Parameters.Add(field)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For pairs A and B this returns ([A],[B]) VALUES (?,?); the brackets allow column names with
    ''' spaces or reserved words.
    ''' </summary>
    Private Function BuildInsertStatement(Params As DBParamList) As String
        Dim returnValuePart1 As String = ""
        Dim returnValuePart2 As String = ""
        For Each p As ColumnNameValuePair In Params
            returnValuePart1 &= "[" & p.ColumnName & "],"
            returnValuePart2 &= "?,"
        Next

        Return "(" & returnValuePart1.TrimEnd(","c) & ") VALUES (" & returnValuePart2.TrimEnd(","c) & ")"
    End Function

    ''' <summary>
    ''' For pairs A and B this returns [A] = ?,[B] = ? once the trailing comma is trimmed.
    ''' </summary>
    Private Function BuildUpdateStatment(Params As DBParamList) As String
        Dim returnValue As String = ""
        For Each p As ColumnNameValuePair In Params
            returnValue &= "[" & p.ColumnName & "] = ?,"
        Next

        Return returnValue.TrimEnd(","c)
    End Function

    ''' <summary>
    ''' Leaves the key column out of the SET list, so an auto-numbered key is never assigned.
    ''' </summary>
    Private Function BuildUpdateStatmentExcludeID(Params As DBParamList, idColumn As String) As String
        Dim returnValue As String = ""
        For Each p As ColumnNameValuePair In Params
            If p.ColumnName <> idColumn Then
                returnValue &= "[" & p.ColumnName & "] = ?,"
            End If
        Next

        Return returnValue.TrimEnd(","c)
    End Function

    ''' <summary>
    ''' For keys A and B this builds WHERE ([A] = ? AND[B] = ? AND. The trailing space, A, N and D
    ''' characters are then trimmed and the bracket closed, giving WHERE ([A] = ? AND[B] = ?);
    ''' trimming stops at the ? of the last key.
    ''' </summary>
    Private Function BuildWhereClauseMiltiColumnID(idFields() As String) As String
        Dim retval As String = " WHERE ("
        Dim trimChars As String = " AND"

        For Each idField As String In idFields
            retval &= "[" & idField & "] = ? AND"
        Next

        retval = retval.TrimEnd(trimChars.ToCharArray)

        retval &= ")"

        Return retval
    End Function
    Private Function BuildWhereClause(ByVal IDFieldName As String) As String
        'Surround the field name with brackets to prevent SQL statement issues
        Return " WHERE ([" & IDFieldName & "] = ?)"
    End Function

    ''' <summary>
    ''' For pairs A and B this returns WHERE ([A] = ?) AND ([B] = ?). The trailing " AND " is
    ''' removed by trimming spaces and the letters A, N and D, which stops at the closing
    ''' parenthesis.
    ''' </summary>
    Private Function BuildWhereClause(Params As DBParamList) As String
        Dim returnValue As String = " WHERE "
        Dim charsToTrim As Char() = New Char() {" "c, "A"c, "N"c, "D"c}

        For Each pair As ColumnNameValuePair In Params
            returnValue &= "([" & pair.ColumnName & "] = ?) AND "
        Next
        Return returnValue.TrimEnd(charsToTrim)
    End Function

#End Region

End Class
End Namespace
