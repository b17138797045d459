' Reads and writes AppSystem rows, each holding an ID, a Section, Data, BigData and a modification
' time, through one shared DataAccess instance. Lookups build SQL with single quotes doubled and
' map each row through the private fill method. Writes stamp DateModified and run inside a
' transaction that is rolled back and rethrown on failure.
Imports System.Data.Common
Imports WebRes.BO
Imports WebRes.DB.Database

''' <summary>
''' Database access for SystemDataDB
''' </summary>
Public Class SystemDataDB
    Inherits BaseDB

    Private Shared ReadOnly _db As New DataAccess()

    Public Shared Function GetItem(ByVal ID As String) As BusinessObjects.SystemData
        Dim oItem As BusinessObjects.SystemData = Nothing
        If Not String.IsNullOrEmpty(ID) Then
            ' Doubling single quotes keeps the ID inside the string literal, so ab'c is sent as
            ' 'ab''c'. A later matching row overwrites an earlier one, and Nothing is returned
            ' when no row matches or ID is empty.
            Dim sSQL As String = "SELECT * FROM AppSystem WHERE ID = '" & Replace(ID, "'", "''") & "'"

            Using dr As DbDataReader = _db.GetReader(sSQL)
                While dr.Read
                    oItem = FillSystemDataObject(dr)
                End While
            End Using
        End If
        Return oItem
    End Function

    Public Shared Function GetItems() As BusinessObjects.systemDataList
        Return GetItems("")
    End Function

    ''' <summary>
    ''' Unlike GetItem, this returns a list even when nothing matches, in which case the list is
    ''' empty. An empty or Nothing section selects every AppSystem row, which is what the
    ''' parameterless overload relies on.
    ''' </summary>
    Public Shared Function GetItems(ByVal Section As String) As BusinessObjects.systemDataList
        Dim itemList As New BusinessObjects.systemDataList
        Dim oSystemData As BusinessObjects.SystemData
        Dim sSQL As String

        If Not String.IsNullOrEmpty(Section) Then
            sSQL = "SELECT * FROM AppSystem WHERE [Section] = '" & Replace(Section, "'", "''") & "'"
        Else
            sSQL = "SELECT * FROM AppSystem"
        End If

        Using dr As DbDataReader = _db.GetReader(sSQL)
            While dr.Read
                oSystemData = FillSystemDataObject(dr)
                itemList.Add(oSystemData)
            End While
        End Using

        Return itemList
    End Function

    Public Shared Sub UpdateItem(ByVal systemData As BusinessObjects.SystemData)
        Try
            _db.BeginTransaction()
            ' Round-tripping Now through its string form drops fractions of a second, so the
            ' stored time has whole-second precision.
            systemData.DateModified = CDate(Now.ToString())

            _db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Update, systemData.DBParams, "ID", False)

            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    Public Shared Sub AddItem(ByVal systemData As BusinessObjects.SystemData)
        Try
            Dim _dataDB As New DatabaseDB

            _db.BeginTransaction()
            systemData.DateModified = CDate(Now.ToString())

            ' Uses the Create mode with ID as the key column and, unlike UpdateItem, passes no
            ' fifth argument.
            _db.ExecuteNonQuery("AppSystem", DataAccess.ExecuteType.Create, systemData.DBParams, "ID")

            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    Private Shared Function FillSystemDataObject(ByVal DataRecord As IDataRecord) As BusinessObjects.SystemData
        Dim oItem As New BusinessObjects.SystemData
        oItem.ID = GetDbString(DataRecord, "ID")
        oItem.DateModified = GetDbDate(DataRecord, "DateModified")
        oItem.Section = GetDbString(DataRecord, "Section")
        oItem.Data = GetDbString(DataRecord, "Data")
        oItem.BigData = GetDbString(DataRecord, "BigData")
        Return oItem
    End Function
End Class
