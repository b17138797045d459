' Serves as a static facade over the data layer. Each method creates a fresh DataAccess or
' DatabaseDB object and forwards its arguments, so no connection or state is shared between calls.
' Only two methods do their own work. GetRecordSet turns a DataTable into an in-memory ADO
' Recordset by adding the columns first, opening it, and then copying the rows. CompactDatabase
' compacts a Jet .mdb file through DAO, using two scratch files in the database's folder.
Imports WebRes.DB.Database
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Imports ADODB

Public Class DatabaseManager

#Region " Recordset functions "

    ''' <summary>
    ''' Runs the query through DataAccess.GetTable, then converts the resulting DataTable. Callers
    ''' get a detached ADO Recordset rather than a live cursor on the database.
    ''' </summary>
    Public Shared Function GetRecordSet(ByVal qry As String) As Recordset
        Dim dataAccess As New DataAccess
        Dim dt As DataTable = dataAccess.GetTable(qry)
        Return DataTableToRecordset(dt)
    End Function

    ''' <summary>
    ''' Builds a Recordset with no connection or source. Every column is defined first, the
    ''' recordset is opened empty, and then each DataRow is added as a new record in table order.
    ''' </summary>
    Private Shared Function DataTableToRecordset(ByVal dt As DataTable) As Recordset

        Dim rs As New Recordset
        ' A client-side cursor is what lets ADO hold rows in memory with no provider behind it.
        rs.CursorLocation = CursorLocationEnum.adUseClient

        ' add data columns to rs
        Dim dcc As DataColumnCollection = dt.Columns
        Dim flds As ADODB.Fields = rs.Fields
        ' ADO only accepts Fields.Append on a closed recordset, so all columns must be defined
        ' here, before Open. Appending after Open fails. Each column's MaxLength is passed as the
        ' defined size, and its AllowDBNull decides whether the field is nullable.
        For Each dc As DataColumn In dcc
            flds.Append(dc.ColumnName, _
                TranslateType(dc.DataType), _
                dc.MaxLength, _
                If(dc.AllowDBNull, FieldAttributeEnum.adFldIsNullable, FieldAttributeEnum.adFldUnspecified), _
                Nothing)
        Next

        ' open rs
        rs.Open(System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
            CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, 0)

        ' add data to the recordset
        For Each dr As DataRow In dt.Rows
            ' AddNew with missing field lists starts an empty record, which the inner loop then
            ' fills.
            rs.AddNew(System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            For i As Integer = 0 To dcc.Count - 1
                ' Values are matched by ordinal, so field i takes column i. This holds because the
                ' fields were appended in the same column order.
                flds(i).Value = dr(i)
            Next
        Next

        Return rs
    End Function
    ''' <summary>
    ''' Maps a .NET column type to an ADO data type by its full type-name string. For example, an
    ''' Int32 column yields "System.Int32" and becomes adInteger.
    ''' </summary>
    Private Shared Function TranslateType(ByVal columnType As Type) As DataTypeEnum
        Select Case columnType.UnderlyingSystemType.ToString()
            Case "System.Boolean"
                Return DataTypeEnum.adBoolean
            Case "System.Byte"
                Return DataTypeEnum.adUnsignedTinyInt
            Case "System.Char"
                Return DataTypeEnum.adChar
            Case "System.DateTime"
                Return DataTypeEnum.adDate
            ' Decimal columns become adCurrency rather than a general decimal type.
            Case "System.Decimal"
                Return DataTypeEnum.adCurrency
            Case "System.Double"
                Return DataTypeEnum.adDouble
            Case "System.Int16"
                Return DataTypeEnum.adSmallInt
            Case "System.Int32"
                Return DataTypeEnum.adInteger
            Case "System.Int64"
                Return DataTypeEnum.adBigInt
            Case "System.SByte"
                Return DataTypeEnum.adTinyInt
            Case "System.Single"
                Return DataTypeEnum.adSingle
            Case "System.UInt16"
                Return DataTypeEnum.adUnsignedSmallInt
            Case "System.UInt32"
                Return DataTypeEnum.adUnsignedInt
            Case "System.UInt64"
                Return DataTypeEnum.adUnsignedBigInt
            ' Any type not listed, such as String or Guid, falls back to adVarChar.
            Case Else
                Return DataTypeEnum.adVarChar
        End Select
    End Function

#End Region

    ''' <summary>
    ''' A null or empty table name returns Nothing without creating a DatabaseDB or touching the
    ''' database.
    ''' </summary>
    Public Shared Function GetFieldList(ByVal tableName As String) As FieldList
        If String.IsNullOrEmpty(tableName) Then
            Return Nothing
        Else
            Dim database As New DatabaseDB
            Return database.GetFieldList(tableName)
        End If
    End Function

    ''' <summary>
    ''' This and the methods below pass their arguments unchanged to a new DatabaseDB. Results,
    ''' defaults and failures come from that gateway.
    ''' </summary>
    Public Shared Function GetCountIDIsNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Integer) As Integer
        Dim database As New DatabaseDB
        Return database.GetCountIDisNumber(tableName, idColumn, idValue)
    End Function
    Public Shared Function GetCountIDisStringColumnIsMultiple(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal delimiter As String) As Integer
        Dim database As New DatabaseDB
        Return database.GetCountIDisStringColumnIsMultiple(tableName, idColumn, idValue, delimiter)
    End Function

    Public Shared Function GetValueIDIsString(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal columnToRetrieve As String) As String
        Dim database As New DatabaseDB
        Return database.GetValueIDisString(tableName, idColumn, idValue, columnToRetrieve)
    End Function

    Public Shared Function GetValueIDIsNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Integer, ByVal columnToRetrieve As String) As String
        Dim database As New DatabaseDB
        Return database.GetValueIDisNumber(tableName, idColumn, idValue, columnToRetrieve)
    End Function

    Public Shared Function GetNumberIDIsNumber(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Integer, ByVal columnToRetrieve As String) As Integer
        Dim database As New DatabaseDB
        Return database.GetNumberIDisNumber(tableName, idColumn, idValue, columnToRetrieve)
    End Function

    Public Shared Sub UpdateColumnIDIsString(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As String, ByVal updateColumn As String, ByVal updateValue As String)
        Dim database As New DatabaseDB
        database.UpdateColumnIDisString(tableName, idColumn, idValue, updateColumn, updateValue)
    End Sub
    Public Shared Sub UpdateColumnIDIsNumeric(ByVal tableName As String, ByVal idColumn As String, ByVal idValue As Integer, ByVal updateColumn As String, ByVal updateValue As String)
        Dim database As New DatabaseDB
        database.UpdateColumnIDisNumeric(tableName, idColumn, idValue, updateColumn, updateValue)
    End Sub
    Public Shared Function GetMaxNumber(ByVal tableName As String, ByVal columnToRetrieve As String) As Integer
        Dim database As New DatabaseDB
        Return database.GetMaxNumber(tableName, columnToRetrieve)
    End Function
    Public Shared Function GetSingleNumberValue(ByVal qry As String, ByVal columnToRetrieve As String) As Integer
        Dim database As New DatabaseDB
        Return database.GetSingleNumberValue(qry, columnToRetrieve)
    End Function
    Public Shared Function GetSingleDateValue(ByVal qry As String, ByVal columnToRetrieve As String) As Date
        Dim database As New DatabaseDB
        Return database.GetSingleDateValue(qry, columnToRetrieve)
    End Function

    Public Shared Function GetSingleStringValue(ByVal qry As String, ByVal columnToRetrieve As String) As String
        Dim database As New DatabaseDB
        Return database.GetSingleStringValue(qry, columnToRetrieve)
    End Function
    Public Shared Sub ExecuteActionQuery(ByVal query As String)
        Dim database As New DatabaseDB
        database.ExecuteActionQuery(query)
    End Sub

    Public Shared Function GetTable(ByVal qry As String) As DataTable
        Dim dataAccess As New DataAccess
        Return dataAccess.GetTable(qry)
    End Function

    ''' <summary>
    ''' Returns True when the compacted copy has replaced dbPath. On any exception before that
    ''' point, it puts the message in errorMessage and returns False. For dbPath C:\data\res.mdb,
    ''' the scratch files are C:\data\sav.mdb and C:\data\tmp.mdb.
    ''' </summary>
    Public Shared Function CompactDatabase(ByVal dbPath As String, ByRef errorMessage As String) As Boolean
        Dim dbEngine As New DAO.DBEngine
        Dim tmpDbPath As String
        Dim tmp2DbPath As String = ""

        Try
            Dim fi As New System.IO.FileInfo(dbPath)
            tmpDbPath = System.IO.Path.Combine(fi.DirectoryName, "tmp.mdb")
            tmp2DbPath = System.IO.Path.Combine(fi.DirectoryName, "sav.mdb")

            ' Any old sav.mdb is cleared and replaced by a fresh copy of the database. Compaction
            ' then reads this copy, and the original file is only overwritten once compaction has
            ' succeeded.
            If (System.IO.File.Exists(tmp2DbPath)) Then
                System.IO.File.Delete(tmp2DbPath)
            End If
            FileCopy(dbPath, tmp2DbPath)

            ' DAO's CompactDatabase fails if the destination file already exists, so a leftover
            ' tmp.mdb has to be removed first.
            If (System.IO.File.Exists(tmpDbPath)) Then
                System.IO.File.Delete(tmpDbPath)
            End If

            Dim rmtDBPwd As String = "<database-password>"
            ' A file whose name contains "POS" gets a different password.
            If (fi.Name.Contains("POS")) Then
                rmtDBPwd = "<pos-database-password>"
            End If

            ' Compacts sav.mdb into tmp.mdb as a Jet 4.0 database, and sets the password on the
            ' compacted file.
            dbEngine.CompactDatabase(tmp2DbPath, tmpDbPath, ";LANGID=0x0409;CP=1252;COUNTRY=0", DAO.DatabaseTypeEnum.dbVersion40, ";PWD=" & rmtDBPwd)

            ' The compacted file overwrites the original in place.
            System.IO.File.Copy(tmpDbPath, dbPath, True)
            ' Failure to delete either scratch file is ignored, so cleanup cannot turn a
            ' successful compaction into a False result.
            Try
                System.IO.File.Delete(tmpDbPath)
            Catch ex As Exception

            End Try
            Try
                System.IO.File.Delete(tmp2DbPath)
            Catch ex As Exception

            End Try
            Return True
        Catch ex As Exception
            ' Only the message is kept. The caller has to read errorMessage when the result is
            ' False.
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
