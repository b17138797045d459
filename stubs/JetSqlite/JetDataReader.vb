' Stand-in for the Jet 4.0 OLE DB provider's data reader. It hands back values with the types Jet
' gives them: Long (Int32) numbers, Currency (Decimal), Double, Single, Date (DateTime, stored as
' JetSql.DateFormat text) and Yes/No (Boolean), taken from the columns' declared types; a Sum of a
' Currency column is Currency and computed dates are Dates. Where two
' columns of a SELECT * share a name, Jet names them "alias.Column"; so does this reader.

Public Class JetDataReader
    Inherits DbDataReader

    Private ReadOnly _names As New List(Of String)
    Private ReadOnly _types As New List(Of Type)
    Private ReadOnly _declared As New List(Of String)
    Private ReadOnly _baseTables As New List(Of String)
    Private ReadOnly _rows As New List(Of Object())
    Private ReadOnly _recordsAffected As Integer
    Private _closeAction As Action
    Private _position As Integer = -1
    Private _closed As Boolean

    ''' <summary>The .NET type Jet gives a column of this declared type; Nothing when undeclared.</summary>
    Friend Shared Function TypeOfDeclared(declared As String) As String
        If String.IsNullOrEmpty(declared) Then Return Nothing
        Dim d As String = declared.ToUpperInvariant()
        If d.Contains("DATE") OrElse d.Contains("TIME") Then Return "DateTime"
        If d = "YESNO" OrElse d = "BIT" OrElse d.StartsWith("BOOL") OrElse d = "LOGICAL" Then Return "Boolean"
        If d = "CURRENCY" OrElse d = "MONEY" OrElse d.StartsWith("DECIMAL") OrElse d.StartsWith("NUMERIC") Then Return "Decimal"
        If d = "DOUBLE" OrElse d = "FLOAT" OrElse d = "REAL" Then Return "Double"
        If d = "SINGLE" Then Return "Single"
        If d = "SMALLINT" OrElse d = "SHORT" Then Return "Int16"
        If d = "BYTE" OrElse d = "TINYINT" Then Return "Byte"
        If d.Contains("INT") OrElse d = "LONG" OrElse d = "COUNTER" OrElse d = "AUTOINCREMENT" Then Return "Int32"
        Return "String"
    End Function

    Private ReadOnly _currencySums As HashSet(Of Integer)

    Friend Sub New(reader As SqliteDataReader, statement As JetStatement, currencySums As HashSet(Of Integer), closeAction As Action)
        _currencySums = currencySums
        _closeAction = closeAction
        _recordsAffected = reader.RecordsAffected
        Dim n As Integer = reader.FieldCount
        Dim schema As DataTable = If(n > 0, reader.GetSchemaTable(), Nothing)
        For i As Integer = 0 To n - 1
            _names.Add(reader.GetName(i))
            _declared.Add(TypeOfDeclared(reader.GetDataTypeName(i)))
            _baseTables.Add(Convert.ToString(schema.Rows(i)("BaseTableName")))
        Next
        While reader.Read()
            Dim row(n - 1) As Object
            For i As Integer = 0 To n - 1
                row(i) = ToJet(RawValue(reader, i), _declared(i))
            Next
            _rows.Add(row)
        End While

        For i As Integer = 0 To n - 1
            _types.Add(ColumnType(i))
            ' Undeclared (computed) columns: every value gets the column's one type.
            If _declared(i) Is Nothing Then
                For Each row As Object() In _rows
                    If Not TypeOf row(i) Is DBNull Then row(i) = Convert.ChangeType(row(i), _types(i), CultureInfo.InvariantCulture)
                Next
            End If
        Next

        ' Duplicate names, as from SELECT * FROM SystemTbl a, WebResSetup c: "a.Discounts", "c.Discounts".
        Dim qualified As New List(Of String)(_names)
        For i As Integer = 0 To n - 1
            Dim name As String = _names(i)
            If _names.FindAll(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase)).Count > 1 AndAlso _baseTables(i) <> "" Then
                Dim prefix As String = _baseTables(i)
                If statement IsNot Nothing AndAlso statement.Aliases.ContainsKey(prefix) Then prefix = statement.Aliases(prefix)
                qualified(i) = prefix & "." & name
            End If
        Next
        _names.Clear()
        _names.AddRange(qualified)
    End Sub

    Private Shared Function RawValue(reader As SqliteDataReader, i As Integer) As Object
        If reader.IsDBNull(i) Then Return DBNull.Value
        Try
            Return reader.GetValue(i)
        Catch ex As FormatException
            Return reader.GetString(i)
        End Try
    End Function

    Private Shared ReadOnly StoredDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

    Private Shared Function ToJet(value As Object, declared As String) As Object
        If TypeOf value Is DBNull Then Return value
        Select Case declared
            Case Nothing
                ' Computed values: a date from DateValue, Max(CheckIn), ... comes back as a Date.
                If TypeOf value Is String AndAlso StoredDate.IsMatch(CStr(value)) Then Return JetSql.ParseDate(CStr(value))
                If TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue Then Return CInt(value)
                Return value
            Case "DateTime"
                If TypeOf value Is DateTime Then Return value
                If TypeOf value Is String Then
                    If CStr(value) = "" Then Return DBNull.Value
                    Return JetSql.ParseDate(CStr(value))
                End If
                Return DateTime.FromOADate(Convert.ToDouble(value))
            Case "Boolean"
                If TypeOf value Is String Then
                    Dim b As Boolean
                    If Boolean.TryParse(CStr(value), b) Then Return b
                    Return Val(CStr(value)) <> 0
                End If
                Return Convert.ToDouble(value) <> 0
            Case "String"
                If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Case Else
                If TypeOf value Is String AndAlso CStr(value).Trim() = "" Then Return DBNull.Value
                Return Convert.ChangeType(value, Type.GetType("System." & declared), CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Function ColumnType(i As Integer) As Type
        If _declared(i) IsNot Nothing Then Return Type.GetType("System." & _declared(i))
        If _currencySums.Contains(i) Then Return GetType(Decimal)
        Dim found As Type = Nothing
        For Each row As Object() In _rows
            Dim v As Object = row(i)
            If TypeOf v Is DBNull Then Continue For
            Dim t As Type = v.GetType()
            If found Is Nothing Then
                found = t
            ElseIf found IsNot t Then
                If (found Is GetType(Integer) OrElse found Is GetType(Long) OrElse found Is GetType(Double)) AndAlso
                   (t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Double)) Then
                    found = If(found Is GetType(Double) OrElse t Is GetType(Double), GetType(Double), GetType(Long))
                Else
                    found = GetType(String)
                End If
            End If
        Next
        Return If(found, GetType(Object))
    End Function

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return _names.Count
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return _rows.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _closed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _recordsAffected
        End Get
    End Property

    Public Overrides Sub Close()
        If _closed Then Return
        _closed = True
        If _closeAction IsNot Nothing Then
            _closeAction()
            _closeAction = Nothing
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Function Read() As Boolean
        If _closed Then Throw New InvalidOperationException("Invalid attempt to call Read when reader is closed.")
        If _position < _rows.Count Then _position += 1
        Return _position < _rows.Count
    End Function

    Public Overrides Function NextResult() As Boolean
        _position = _rows.Count
        Return False
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return _names(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Dim i As Integer = _names.FindIndex(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
        If i < 0 Then Throw New IndexOutOfRangeException(name)
        Return i
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return _types(ordinal)
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return _types(ordinal).Name
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        If _position < 0 OrElse _position >= _rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
        Return _rows(_position)(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim n As Integer = Math.Min(values.Length, FieldCount)
        For i As Integer = 0 To n - 1
            values(i) = GetValue(i)
        Next
        Return n
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return TypeOf GetValue(ordinal) Is DBNull
    End Function

    ''' <summary>
    ''' This and the typed getters below convert the stored value with Convert, so GetInt32 on a
    ''' Double or on a numeric string succeeds. OleDbDataReader performs no conversion and throws
    ''' InvalidCastException when the value is not already of the requested type.
    ''' </summary>
    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Dim data As Byte() = CType(GetValue(ordinal), Byte())
        If buffer Is Nothing Then Return data.Length
        Dim n As Integer = CInt(Math.Min(length, data.Length - dataOffset))
        Array.Copy(data, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return Convert.ToChar(GetValue(ordinal))
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Dim data As String = GetString(ordinal)
        If buffer Is Nothing Then Return data.Length
        Dim n As Integer = CInt(Math.Min(length, data.Length - dataOffset))
        data.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
        Return Convert.ToDateTime(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal))
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        ' The Guid is parsed from the value's text, so a string column yields one. OleDbDataReader
        ' returns only a stored Guid and throws InvalidCastException otherwise.
        Return New Guid(GetString(ordinal))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return Convert.ToString(GetValue(ordinal))
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me, False)
    End Function

    ''' <summary>
    ''' Names and types as this reader gives them. No column is reported as a key, as with a plain
    ''' (not KeyInfo) OLE DB reader, so DataTable.Load sets no constraints.
    ''' </summary>
    Public Overrides Function GetSchemaTable() As DataTable
        Dim t As New DataTable("SchemaTable")
        t.Columns.Add("ColumnName", GetType(String))
        t.Columns.Add("ColumnOrdinal", GetType(Integer))
        t.Columns.Add("ColumnSize", GetType(Integer))
        t.Columns.Add("NumericPrecision", GetType(Short))
        t.Columns.Add("NumericScale", GetType(Short))
        t.Columns.Add("DataType", GetType(Type))
        t.Columns.Add("ProviderType", GetType(Integer))
        t.Columns.Add("IsLong", GetType(Boolean))
        t.Columns.Add("AllowDBNull", GetType(Boolean))
        t.Columns.Add("IsReadOnly", GetType(Boolean))
        t.Columns.Add("IsRowVersion", GetType(Boolean))
        t.Columns.Add("IsUnique", GetType(Boolean))
        t.Columns.Add("IsKey", GetType(Boolean))
        t.Columns.Add("IsAutoIncrement", GetType(Boolean))
        t.Columns.Add("BaseSchemaName", GetType(String))
        t.Columns.Add("BaseCatalogName", GetType(String))
        t.Columns.Add("BaseTableName", GetType(String))
        t.Columns.Add("BaseColumnName", GetType(String))
        For i As Integer = 0 To FieldCount - 1
            ' Each column is reported as nullable, not read-only and of unknown size (-1), with no
            ' precision, scale or provider type, whatever the table declares. OleDbDataReader
            ' fills these from the provider's column metadata.
            t.Rows.Add(_names(i), i, -1, DBNull.Value, DBNull.Value, _types(i), DBNull.Value, False, True, False, False,
                       False, False, False, DBNull.Value, DBNull.Value, _baseTables(i), _names(i))
        Next
        Return t
    End Function
End Class
