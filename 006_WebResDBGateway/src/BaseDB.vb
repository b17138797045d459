Imports System.Data

''' <summary>
''' Base of the gateway classes. The Shared readers take one column of the current record by
''' name and give the type's empty value for NULL. Numbers and Yes/No columns are converted from
''' whatever type the column holds, for example a Boolean True read by GetDbInt gives 1.
''' </summary>
Public Class BaseDB

    Public Sub New()
    End Sub

    ''' <summary>
    ''' NULL gives "".
    ''' </summary>
    Public Shared Function GetDbString(DataRecord As IDataRecord, ColumnName As String) As String
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return ""
        Return CStr(value)
    End Function

    ''' <summary>
    ''' With columnMayBeMissing True, a column the query did not select gives "" instead of an
    ''' error; WebReservationDB reads Status so, because not every query it fills from selects it.
    ''' </summary>
    Public Shared Function GetDbString(DataRecord As IDataRecord, ColumnName As String, columnMayBeMissing As Boolean) As String
        If columnMayBeMissing AndAlso Not HasColumn(DataRecord, ColumnName) Then Return ""
        Return GetDbString(DataRecord, ColumnName)
    End Function

    Public Shared Function GetDbInt(DataRecord As IDataRecord, ColumnName As String) As Integer
        Return GetDbInt(DataRecord, ColumnName, 0)
    End Function

    ''' <summary>
    ''' NULL gives nullValue.
    ''' </summary>
    Public Shared Function GetDbInt(DataRecord As IDataRecord, ColumnName As String, nullValue As Integer) As Integer
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return nullValue
        Return Convert.ToInt32(value)
    End Function

    Public Shared Function GetDbLong(DataRecord As IDataRecord, ColumnName As String) As Long
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return 0
        Return Convert.ToInt64(value)
    End Function

    Public Shared Function GetDbSingle(DataRecord As IDataRecord, ColumnName As String) As Single
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return 0
        Return Convert.ToSingle(value)
    End Function

    Public Shared Function GetDbDecimal(DataRecord As IDataRecord, ColumnName As String) As Decimal
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return 0
        Return Convert.ToDecimal(value)
    End Function

    ''' <summary>
    ''' NULL, and an empty text, give Date.MinValue. A date kept as text is parsed in the current
    ''' culture.
    ''' </summary>
    Public Shared Function GetDbDate(DataRecord As IDataRecord, ColumnName As String) As Date
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return Date.MinValue
        If TypeOf value Is String AndAlso CStr(value).Trim = "" Then Return Date.MinValue
        Return CDate(value)
    End Function

    ''' <summary>
    ''' NULL gives False; a number is True when not 0, a text when it reads "True" or a non-zero
    ''' number.
    ''' </summary>
    Public Shared Function GetDbBoolean(DataRecord As IDataRecord, ColumnName As String) As Boolean
        Dim value As Object = DataRecord(ColumnName)
        If IsDBNull(value) Then Return False
        If TypeOf value Is String AndAlso CStr(value).Trim = "" Then Return False
        Return CBool(value)
    End Function

    Private Shared Function HasColumn(DataRecord As IDataRecord, ColumnName As String) As Boolean
        For i As Integer = 0 To DataRecord.FieldCount - 1
            If String.Equals(DataRecord.GetName(i), ColumnName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Class
