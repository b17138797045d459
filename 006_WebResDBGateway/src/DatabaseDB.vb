' Provides generic lookup, count, maximum and update helpers that build SQL text from
' caller-supplied table and column names and run it through a new DataAccess instance on each
' call. Each read method opens a DbDataReader in a Using block and walks every row, keeping the
' value from the last row read. A query matching several rows therefore returns the final one, and
' a query matching none returns the method's starting value. Update and action methods wrap one
' ExecuteNonQuery in a transaction, commit on success, and roll back before rethrowing on any
' exception. Text placed inside quoted literals passes through EscapeQuotes first, while Int32
' values are concatenated directly.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util
Imports System.Data.Common
Imports WebRes.DB.Database
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Derives from BaseDB, whose GetDb* helpers convert reader columns. The class declares no fields,
''' so nothing is carried between calls.
''' </summary>
Public Class DatabaseDB
    Inherits BaseDB
#Region " Constructor "

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Public functions "
    ''' <summary>
    ''' Pass this function a table name to get back the columns and their data types for that table
    ''' </summary>
    ''' <param name="tableName">The name of the table for which to obtain the column names and data types</param>
    ''' <returns>A list of Field Objects containing column names and their data types</returns>
    ''' <remarks></remarks>
    Public Function GetFieldList(ByVal tableName As String) As FieldList

        Dim rtn As New FieldList
        Dim myField As Field
        ' Only the reader's schema is wanted, so Top 1 keeps the query small, and the schema still
        ' describes every column when the table is empty.
        Dim fullSQL As String = "SELECT Top 1 * FROM " & tableName
        Dim schemaTable As DataTable
        Dim da As DataAccess

        Try
            da = New DataAccess
            Using dr As DbDataReader = da.GetReader(fullSQL)
                ' The schema table is kept after the Using block disposes the reader. It holds one
                ' row per result column.
                schemaTable = dr.GetSchemaTable
            End Using
            ' For each column's schema row, the ColumnName and DataType cells are found by
            ' scanning the schema's columns. The DataType text, for example System.Int32, is
            ' mapped to a database type by Globals.Tools.SystemTypeToDBType.
            For Each ts As DataRow In schemaTable.Rows
                myField = New Field
                For Each tc As DataColumn In schemaTable.Columns
                    If tc.ColumnName = "ColumnName" Then myField.FieldName = ts(tc).ToString
                    If tc.ColumnName = "DataType" Then myField.FieldType = Globals.Tools.SystemTypeToDBType(ts(tc).ToString)
                Next
                ' Fields are added in the order the reader reports the columns.
                rtn.Add(myField)
            Next
            Return rtn
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Counts matching rows by reading them one at a time rather than with COUNT, so the result is
    ''' zero when nothing matches.
    ''' </summary>
    Public Function GetCountIDisNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Int32) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32
        ' The Int32 id goes in unquoted: idColumn ResNum with idValue 42 gives "Where ResNum =
        ' 42".
        Using dr As DbDataReader = DataAccess.GetReader("Select " & idColumn & " From " & tableName & " Where " & idColumn & " = " & idValue)
            Do While (dr.Read())
                retVal += 1
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Counts rows whose idColumn holds a delimited list that contains idValue as a whole token.
    ''' The whole table is read and filtered in memory.
    ''' </summary>
    Public Function GetCountIDisStringColumnIsMultiple(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal delimiter As String) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32
        Using dr As DbDataReader = DataAccess.GetReader("Select " & idColumn & " From " & tableName)
            Dim dbValue As String
            Dim arCount As Int32
            Dim tokens As String()

            While dr.Read
                dbValue = GetDbString(dr, idColumn)
                ' Rows with an empty value are skipped before splitting.
                If (dbValue.Length > 0) Then
                    ' The comparison is exact per token. With delimiter "," the stored value
                    ' "3,13" matches idValue "13" but not "1", and Exit For stops a row from
                    ' counting twice when the token repeats.
                    tokens = Split(dbValue, delimiter)
                    For arCount = tokens.GetLowerBound(0) To tokens.GetUpperBound(0)
                        If tokens(arCount) = idValue Then
                            retVal += 1
                            Exit For
                        End If
                    Next

                End If
            End While
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Returns columnToRetrieve from the last matching row, or an empty string when no row matches.
    ''' </summary>
    Public Function GetValueIDisString(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal columnToRetrieve As String) As String
        Dim DataAccess As New DataAccess
        Dim retVal As String = ""
        ' EscapeQuotes doubles apostrophes, so the id O'Brien is sent as 'O''Brien'.
        Using dr As DbDataReader = DataAccess.GetReader("Select " & columnToRetrieve & " From " & tableName & " Where " & idColumn & " = '" & EscapeQuotes(idValue) & "'")
            Do While (dr.Read())
                retVal = GetDbString(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    Public Function GetNumberIDisNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Int32, ByVal columnToRetrieve As String) As Int32
        Dim DataAccess As New DataAccess
        ' The -1 starting value is what the caller gets when no row matches the numeric id.
        Dim retVal As Int32 = -1
        Using dr As DbDataReader = DataAccess.GetReader("Select " & columnToRetrieve & " From " & tableName & " Where " & idColumn & " = " & idValue)
            Do While (dr.Read())
                retVal = GetDbInt(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    Public Function GetMaxNumber(ByVal tableName As String, ByVal columnToRetrieve As String, ByVal SearchColumn As String, ByVal SearchColumnValue As Int32) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32
        ' The aggregate is aliased with the column's own name so GetDbInt can read it back by that
        ' name. An aggregate query returns one row even when the WHERE filter matches nothing.
        Using dr As DbDataReader = DataAccess.GetReader("Select Max([" & columnToRetrieve & "]) as " & columnToRetrieve & " From " & tableName & " WHERE " & SearchColumn & " = " & SearchColumnValue)
            Do While (dr.Read())
                retVal = GetDbInt(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Same as the numeric overload, except that the search value is escaped and quoted as a text
    ''' literal.
    ''' </summary>
    Public Function GetMaxNumber(ByVal tableName As String, ByVal columnToRetrieve As String, ByVal SearchColumn As String, ByVal SearchColumnValue As String) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32
        Using dr As DbDataReader = DataAccess.GetReader("Select Max([" & columnToRetrieve & "]) as " & columnToRetrieve & " From " & tableName & " WHERE " & SearchColumn & " = '" & EscapeQuotes(SearchColumnValue) & "'")
            Do While (dr.Read())
                retVal = GetDbInt(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Takes the maximum over the whole table with no filter.
    ''' </summary>
    Public Function GetMaxNumber(ByVal tableName As String, ByVal columnToRetrieve As String) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32
        Using dr As DbDataReader = DataAccess.GetReader("Select Max([" & columnToRetrieve & "]) as " & columnToRetrieve & " From " & tableName)
            Do While (dr.Read())
                retVal = GetDbInt(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function


    ''' <summary>
    ''' Same lookup as GetNumberIDisNumber, but returns text, with an empty string when no row
    ''' matches.
    ''' </summary>
    Public Function GetValueIDisNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Int32, ByVal columnToRetrieve As String) As String
        Dim DataAccess As New DataAccess
        Dim retVal As String = ""
        Using dr As DbDataReader = DataAccess.GetReader("Select " & columnToRetrieve & " From " & tableName & " Where " & idColumn & " = " & idValue)
            Do While (dr.Read())
                retVal = GetDbString(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Runs a complete caller-built query and returns -1 when it yields no rows.
    ''' </summary>
    Public Function GetSingleNumberValue(ByVal qry As String, ByVal columnToRetrieve As String) As Int32
        Dim DataAccess As New DataAccess
        Dim retVal As Int32 = -1
        Using dr As DbDataReader = DataAccess.GetReader(qry)
            Do While (dr.Read())
                retVal = GetDbInt(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Any exception from the query or the column conversion is caught and reported as -1. A query
    ''' with no rows leaves the default 0.
    ''' </summary>
    Public Function GetDecimalValue(ByVal qry As String, ByVal columnToRetrieve As String) As Single
        Dim DataAccess As New DataAccess
        Dim retVal As Single
        Try
            Using dr As DbDataReader = DataAccess.GetReader(qry)
                Do While (dr.Read())
                    retVal = GetDbDecimal(dr, columnToRetrieve)
                Loop
            End Using
        Catch
            retVal = -1
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' The column of the last row read as a Single; 0 when there is no row or the value is NULL
    ''' (a Sum over no rows).
    ''' </summary>
    Public Function GetNumberValue(ByVal qry As String, ByVal columnToRetrieve As String) As Single
        Dim DataAccess As New DataAccess
        Dim retVal As Single
        Using dr As DbDataReader = DataAccess.GetReader(qry)
            Do While (dr.Read())
                retVal = GetDbSingle(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' When the query yields no rows, the result is Date's default value.
    ''' </summary>
    Public Function GetSingleDateValue(ByVal qry As String, ByVal columnToRetrieve As String) As Date
        Dim DataAccess As New DataAccess
        Dim retVal As Date
        Using dr As DbDataReader = DataAccess.GetReader(qry)
            Do While (dr.Read())
                retVal = GetDbDate(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Returns an empty string when the query yields no rows.
    ''' </summary>
    Public Function GetSingleStringValue(ByVal qry As String, ByVal columnToRetrieve As String) As String
        Dim DataAccess As New DataAccess
        Dim retVal As String = ""
        Using dr As DbDataReader = DataAccess.GetReader(qry)
            Do While (dr.Read())
                retVal = GetDbString(dr, columnToRetrieve)
            Loop
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Updates updateColumn on the rows identified by idColumn and idValue. The parameter list
    ''' holds the id pair first and the update pair second, and idColumn is also passed to
    ''' ExecuteNonQuery together with the Update execute type.
    ''' </summary>
    Public Sub UpdateColumnIDisString(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal updateColumn As String, ByVal updateValue As String)
        Dim da As New DataAccess
        Dim et As DataAccess.ExecuteType = DataAccess.ExecuteType.Update
        Try
            da.BeginTransaction()
            da.ExecuteNonQuery(tableName, et, LoadParamsIDisString(idColumn, idValue, updateColumn, updateValue), idColumn)
            da.CommitTransaction()
        Catch e As Exception
            ' Rolling back before rethrowing means a failed update leaves no open transaction, and
            ' the caller still sees the exception.
            da.RollbackTransaction()
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Switches the thread to en-US, with user overrides turned off, while the two pairs are built,
    ''' so anything culture-sensitive in that step runs under one fixed culture. The Finally block
    ''' restores the caller's culture even if building throws.
    ''' </summary>
    Protected Friend Function LoadParamsIDisString(ByVal idColumn As String, ByVal idValue As String, ByVal updateColumn As String, ByVal updateValue As String) As DBParamList
        Dim cultureInfo As CultureInfo = Thread.CurrentThread.CurrentCulture

        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US", False)
            Dim dbParams As New DBParamList
            dbParams.Add(New ColumnNameValuePair(idColumn, idValue))
            dbParams.Add(New ColumnNameValuePair(updateColumn, updateValue))
            Return dbParams

        Finally
            Thread.CurrentThread.CurrentCulture = cultureInfo
        End Try
    End Function

    ''' <summary>
    ''' Numeric-id counterpart of UpdateColumnIDisString, with the same transaction and rollback
    ''' handling.
    ''' </summary>
    Public Sub UpdateColumnIDisNumeric(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Int32, ByVal updateColumn As String, ByVal updateValue As String)
        Dim et As DataAccess.ExecuteType = DataAccess.ExecuteType.Update
        Dim da As New DataAccess
        Try
            da.BeginTransaction()
            da.ExecuteNonQuery(tableName, et, LoadParamsIDisNumeric(idColumn, idValue, updateColumn, updateValue), idColumn)
            da.CommitTransaction()
        Catch e As Exception
            da.RollbackTransaction()
            Throw e
        End Try
    End Sub

    Protected Friend Function LoadParamsIDisNumeric(ByVal idColumn As String, ByVal idValue As Int32, ByVal updateColumn As String, ByVal updateValue As String) As DBParamList
        Dim cultureInfo As CultureInfo = Thread.CurrentThread.CurrentCulture

        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US", False)
            Dim dbParams As New DBParamList
            ' The id is handed to the pair as an Int32, not as text.
            dbParams.Add(New ColumnNameValuePair(idColumn, idValue))
            dbParams.Add(New ColumnNameValuePair(updateColumn, updateValue))
            Return dbParams

        Finally
            Thread.CurrentThread.CurrentCulture = cultureInfo
        End Try
    End Function

    ''' <summary>
    ''' Runs a caller-built statement inside its own transaction, with the same commit and rollback
    ''' pattern as the update methods.
    ''' </summary>
    Public Sub ExecuteActionQuery(ByVal query As String)
        Dim da As New DataAccess
        Try
            da.BeginTransaction()
            da.ExecuteNonQuery(query)
            da.CommitTransaction()
        Catch e As Exception
            da.RollbackTransaction()
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is returned unchanged. Otherwise each apostrophe is doubled, which makes the result
    ''' fit only for use inside a single-quoted literal.
    ''' </summary>
    Private Shared Function EscapeQuotes(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

#End Region

End Class
