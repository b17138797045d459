' Loads one guest's archived stays from GuestHistoryArchiveTbl in ascending reservation-number
' order, mapping each row to a GuestHistoryArchive. All calls share one DataAccess instance.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class GuestHistoryArchiveDB
    Private Shared ReadOnly _db As New DataAccess

    Public Shared Function GetItemsByGuestID(guestID As Integer) As GuestHistoryArchiveList
        Dim items As New GuestHistoryArchiveList

        ' When the guest has no archived rows, the result is an empty list, not Nothing.
        Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestHistoryArchiveTbl WHERE GuestID = " & guestID & " Order By ResNum Asc")
            If dr.HasRows Then
                While dr.Read
                    items.Add(FillGuestObject(dr))
                End While
            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' Columns are read straight from the record and converted implicitly to each property's type,
    ''' while SiteNum is made into text with ToString.
    ''' </summary>
    Private Shared Function FillGuestObject(DataRecord As IDataRecord) As GuestHistoryArchive
        Dim info As New GuestHistoryArchive With {
            .GuestID = DataRecord("GuestID"),
            .CheckIn = DataRecord("CheckIn"),
            .CheckOut = DataRecord("CheckOut"),
            .SiteNumber = DataRecord("SiteNum").ToString(),
            .ReservationNumber = DataRecord("ResNum")
            }

        Return info
    End Function
End Class
