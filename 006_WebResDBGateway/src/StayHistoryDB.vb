' Reads a guest's archived stays from GuestHistoryArchiveTbl into StayHistory objects. It also
' writes one stay back as an update keyed on ResNum inside a transaction. Both public methods use
' the one DataAccess instance held in a shared field, and each row is mapped by the private fill
' method.
Imports System.Data.Common
Imports WebRes.BO
Imports WebRes.DB.Database
Imports WebRes.Util

''' <summary>
''' Database access for StayHistory
''' </summary>
Public Class StayHistoryDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess()

    Public Shared Function GetItems(ByVal ID As String) As BusinessObjects.StayHistoryList
        Dim arr As BusinessObjects.StayHistoryList = Nothing
        Dim guestNumber As Long

        ' The ID is used only once it parses as a Long, so the SQL receives the number's own
        ' digits. An empty or non-numeric ID, like a guest with no rows, returns Nothing rather
        ' than an empty list.
        If Not String.IsNullOrEmpty(ID) AndAlso Long.TryParse(ID, guestNumber) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestHistoryArchiveTbl WHERE GuestID = " & guestNumber.ToString())
                While dr.Read()
                    If (arr Is Nothing) Then arr = New BusinessObjects.StayHistoryList()
                    arr.Add(FillStayHistoryObject(dr))
                End While
            End Using
        End If

        Return arr
    End Function

    ''' <summary>
    ''' Saves a StayHistory object (update or insert)
    ''' </summary>
    ''' <param name="stayHistory">The StayHistory object</param>
    Public Shared Sub SaveItem(stayHistory As BusinessObjects.StayHistory)
        Try
            _db.BeginTransaction()

            _db.ExecuteNonQuery("GuestHistoryArchiveTbl", DataAccess.ExecuteType.Update, stayHistory.DBParams, "ResNum", True)

            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    Private Shared Function FillStayHistoryObject(ByVal DataRecord As IDataRecord) As BusinessObjects.StayHistory
        Dim oItem As New BusinessObjects.StayHistory
        oItem.GuestID = GetDbInt(DataRecord, "GuestID")
        oItem.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        oItem.CheckInDate = GetDbDate(DataRecord, "CheckIn")
        oItem.CheckOutDate = GetDbDate(DataRecord, "CheckOut")
        oItem.SpaceID = GetDbString(DataRecord, "SiteNum")
        Return oItem
    End Function
End Class
