' Reads and writes guest rows in GuestHistoryTbl, and every lookup turns rows into Guest objects
' through FillGuestObject. Lookups build SQL text by joining values into the string, doubling any
' single quote in a string value so it stays inside its quoted literal. When a lookup matches
' several rows, each later row overwrites the earlier one, so the last row read is what comes
' back. The ID, email and phone lookups can also attach stay history from StayHistoryDB. Each
' write opens its own DataAccess and runs inside a transaction, rolling back and rethrowing on any
' exception.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class GuestDB
    Inherits BaseDB
    ''' <summary>
    ''' Matches on last name, address, zip code and phone together and returns the GuestID of the
    ''' last matching row. With no match, or a Nothing argument, it returns the GuestID of a newly
    ''' constructed Guest.
    ''' </summary>
    Public Shared Function FindItem(guest As WebRes.BO.BusinessObjects.Guest) As Integer
        Dim newGuest As New Guest
        Dim da As New DataAccess
        If Not guest Is Nothing Then 'Return Object if we actually have Somthing to return
            Using dr As DbDataReader = da.GetReader("SELECT * FROM GuestHistoryTbl WHERE LastName = '" + Replace(guest.LastName, "'", "''") + "' AND Address = '" + Replace(guest.Address, "'", "''") + "' AND ZipCode = '" + Replace(guest.ZipCode, "'", "''") + "' AND Phone = '" + Replace(guest.Phone, "'", "''") + "'")
                If dr.HasRows Then
                    While dr.Read
                        newGuest = FillGuestObject(dr)
                    End While
                End If
            End Using
        End If
        Return newGuest.GuestID
    End Function

    Public Shared Function GetItemByID(ID As Integer, complete As Boolean) As Guest
        Dim item As Guest = Nothing
        Dim da As New DataAccess
        If Not String.IsNullOrEmpty(ID) Then 'Return Object if we actually have anything to return
            Using dr As DbDataReader = da.GetReader("SELECT * FROM GuestHistoryTbl WHERE GuestID = " & ID)
                If dr.HasRows Then
                    item = New Guest
                End If
                While dr.Read
                    item = FillGuestObject(dr)
                End While
            End Using
            ' Stay history is fetched only after the Using block has closed the guest reader, and
            ' only when a row was found.
            If Not item Is Nothing Then
                If complete Then item.StayHistory = StayHistoryDB.GetItems(ID) 'only grab history if we call for it
            End If
        End If

        Return item

    End Function

    Public Shared Function GetItemByEmail(email As String, complete As Boolean) As Guest
        Dim item As Guest = Nothing
        Dim da As New DataAccess
        If Not String.IsNullOrEmpty(email) Then 'Return Object if we actually have anything to return
            ' TOP 1 limits the result to one row, so only one guest comes back even when several
            ' share the email.
            Using dr As DbDataReader = da.GetReader("SELECT top 1 * FROM GuestHistoryTbl WHERE Email = '" + Replace(email, "'", "''") + "'")
                If dr.HasRows Then
                    item = New Guest
                End If
                While dr.Read
                    item = FillGuestObject(dr)
                End While
            End Using
            If Not item Is Nothing Then
                If complete Then item.StayHistory = StayHistoryDB.GetItems(item.GuestID) 'only grab history if we call for it
            End If
        End If

        Return item

    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when the table has no rows, because the list is
    ''' created only when the first row is read.
    ''' </summary>
    Public Shared Function GetItems() As GuestList
        Dim items As GuestList = Nothing
        Dim da As New DataAccess

        Using dr As DbDataReader = da.GetReader("SELECT * FROM GuestHistoryTbl")
            While dr.Read
                If items Is Nothing Then
                    items = New GuestList
                End If
                items.Add(FillGuestObject(dr))

            End While
        End Using

        Return items

    End Function

    Public Shared Function GetItemByPhone(phoneNumber As String, Complete As Boolean) As Guest
        Dim item As Guest = Nothing
        Dim da As New DataAccess
        If Not String.IsNullOrEmpty(phoneNumber) Then 'Return Object if we actually have anything to return

            ' The number is compared against both the Phone and CellPhone columns. If several
            ' guests match, the last row read wins.
            Using dr As DbDataReader = da.GetReader("SELECT * FROM GuestHistoryTbl WHERE Phone = '" & Replace(phoneNumber, "'", "''") & "' or CellPhone = '" & Replace(phoneNumber, "'", "''") & "'")
                While dr.Read
                    item = FillGuestObject(dr)
                End While
            End Using

            If Not item Is Nothing And Complete Then item.StayHistory = StayHistoryDB.GetItems(item.GuestID) 'only grab history if we call for it

        End If

        Return item

    End Function

    Public Shared Sub SaveItem(guest As Guest)
        Dim da As New DataAccess
        Try
            da.BeginTransaction()

            ' Updates the row keyed by GuestID with the column values carried in guest.DBParams.
            da.ExecuteNonQuery("GuestHistoryTbl", WebRes.DB.Database.DataAccess.ExecuteType.Update, guest.DBParams, "GuestID", True)

            da.CommitTransaction()
        Catch ex As Exception
            da.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    Public Shared Sub DeleteItem(guest As Guest)
        Dim da As New DataAccess
        Try
            da.BeginTransaction()
            ' Only the GuestID of the passed guest decides which row is deleted.
            da.ExecuteNonQuery("DELETE FROM GuestHistoryTbl WHERE GuestID = " & guest.GuestID)
            da.CommitTransaction()

        Catch ex As Exception
            da.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    Public Shared Sub AddItem(ByRef guest As Guest)
        Dim da As New DataAccess
        Try
            Dim tmpDB As New DatabaseDB
            Dim tmpID As Integer
            da.BeginTransaction()

            ' The new ID is the table's current highest GuestID plus one, so a maximum of 41 gives
            ' 42. It is written onto the caller's guest before the insert, so the caller can read
            ' the assigned ID afterwards.
            tmpID = tmpDB.GetMaxNumber("GuestHistoryTbl", "GuestID")
            guest.GuestID = tmpID + 1

            da.ExecuteNonQuery("GuestHistoryTbl", DataAccess.ExecuteType.Create, guest.DBParams, "GuestID")

            da.CommitTransaction()
        Catch ex As Exception
            da.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    Public Shared Sub AddItemForMigration(ByRef guest As Guest)
        Dim da As New DataAccess
        Try
            da.BeginTransaction()

            ' Unlike AddItem, this generates no ID: the row is inserted with whatever GuestID the
            ' guest already carries.
            da.ExecuteNonQuery("GuestHistoryTbl", DataAccess.ExecuteType.Create, guest.DBParams, "GuestID")

            da.CommitTransaction()
        Catch ex As Exception
            da.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Copies one row into a new Guest. Several properties read columns with other names:
    ''' MiddleInit from MI, AlternateEmail from AltEmail, GuestCategories from GuestLists, and
    ''' Discount and DiscountMembershipID from DiscountName and DiscountNumber.
    ''' </summary>
    Private Shared Function FillGuestObject(DataRecord As IDataRecord) As Guest
        Dim info As New Guest With {
     .GuestID = GetDbInt(DataRecord, "GuestID"),
     .FirstName = GetDbString(DataRecord, "FirstName"),
     .LastName = GetDbString(DataRecord, "LastName"),
     .MiddleInit = GetDbString(DataRecord, "MI"),
     .Address = GetDbString(DataRecord, "Address"),
     .City = GetDbString(DataRecord, "City"),
     .State = GetDbString(DataRecord, "State"),
     .Country = GetDbString(DataRecord, "Country"),
     .ZipCode = GetDbString(DataRecord, "ZipCode"),
     .Email = GetDbString(DataRecord, "Email"),
     .AlternateEmail = GetDbString(DataRecord, "AltEmail"),
     .Phone = GetDbString(DataRecord, "Phone"),
     .CellPhone = GetDbString(DataRecord, "CellPhone"),
     .GuestCategories = GetDbString(DataRecord, "GuestLists"),
     .Notes = GetDbString(DataRecord, "Notes"),
     .Discount = GetDbString(DataRecord, "DiscountName"),
     .DiscountMembershipID = GetDbString(DataRecord, "DiscountNumber")
     }
        Return info
    End Function

End Class
