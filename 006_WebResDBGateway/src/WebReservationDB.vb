' Loads and saves reservations in ReservTbl together with their notes in ResNotesTbl, producing
' two shapes: full WebReservation objects and lighter GuestReservation summaries.
' FillWebReservationObject pulls site, camping unit, notes and guest through SiteDB,
' CampingUnitDB, ReservationNotesDB and GuestDB, so each mapped row sets off several more queries.
' FillGuestReservationObject adds the paid total from CreditsTbl and the guest's name. Save and
' Add write the reservation and its notes inside one transaction bracket keyed on ResNum. Add
' reports failure through its return value and errorMessage instead of throwing.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.Util.Globals

Public Class WebReservationDB
    Inherits BaseDB

    ''' <summary>
    ''' An empty whereClause returns an empty list without querying. With fullQuery False the text
    ''' is appended after SELECT * FROM ReservTbl, e.g. "WHERE GuestID = 7" gives a complete query;
    ''' with True it is run as the whole statement. values go to GetReader alongside the text.
    ''' </summary>
    Public Shared Function GetItems(whereClause As String, fullQuery As Boolean, Optional values As DBParamList = Nothing) As GuestReservationList
        Dim retList As New GuestReservationList
        Dim dataAccess As New DataAccess
        If String.IsNullOrEmpty(whereClause) Then Return retList

        Dim querStr As String = "SELECT * FROM ReservTbl " & whereClause
        If fullQuery = True Then querStr = whereClause
        Using dbReader = dataAccess.GetReader(querStr, values)
            While dbReader.Read
                retList.Add(FillGuestReservationObject(dbReader))
            End While
        End Using
        Return retList
    End Function

    ''' <summary>
    ''' Both updates match on ResNum, so the notes row must share the reservation's number. An
    ''' exception stops before the second update and reaches RollbackTransaction.
    ''' </summary>
    Public Shared Sub Save(webReservation As WebReservation)
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ReservTbl", DataAccess.ExecuteType.Update, webReservation.DBParams, "ResNum", False)
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Update, webReservation.Notes.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
        Catch ex As Exception
            dataAccess.RollbackTransaction()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after the commit. On failure the exception text goes to errorMessage and False
    ''' is returned, so callers check the result instead of catching.
    ''' </summary>
    Public Shared Function Add(reservation As WebReservation, ByRef errorMessage As String) As Boolean
        Dim dataAccess As New DataAccess
        Try
            dataAccess.BeginTransaction()
            dataAccess.ExecuteNonQuery("ReservTbl", DataAccess.ExecuteType.Create, reservation.DBParams, "ResNum", False)
            dataAccess.ExecuteNonQuery("ResNotesTbl", DataAccess.ExecuteType.Create, reservation.Notes.DBParams, "ResNum", False)
            dataAccess.CommitTransaction()
            Return True
        Catch ex As Exception
            dataAccess.RollbackTransaction()
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A reservation is found only if it joins to a SiteTbl row through SiteNum. When no row comes
    ''' back, the result is a GuestReservation built with "None Found" rather than Nothing.
    ''' </summary>
    Public Shared Function GetGuestReservation(reservationNumber As Integer, includeNotes As Boolean) As GuestReservation
        Dim retReservation As GuestReservation = Nothing
        Dim dataAccess As New DataAccess
        Dim qStr = "SELECT a.ResNum, a.GroupName, a.GuestID, a.CheckIn, a.CheckOut, a.Adults, a.Children, a.Pets, b.UnitType, a.DepositAmountRequested, a.Balance FROM ReservTbl a Inner Join SiteTbl b on a.SIteNum = b.SiteNum WHERE a.ResNum = " & reservationNumber
        Using dbReader = dataAccess.GetReader(qStr)
            If dbReader.HasRows = True Then
                While dbReader.Read
                    retReservation = FillGuestReservationObject(dbReader)
                End While
            Else
                retReservation = New GuestReservation("None Found")
            End If
        End Using
        Return retReservation
    End Function

    ''' <summary>
    ''' Lists a guest's reservations that are not Cancelled, with a null Status counted as not
    ''' cancelled, filtered on CheckIn or CheckOut according to reservationSearch. Returns Nothing
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function GetGuestReservationList(guestID As Integer, searchStartDate As DateTime, searchEndDate As DateTime, _
                                      reservationSearch As ENUMS.ReservationSearch, includeNotes As Boolean) As GuestReservationList
        Dim dbReader As DbDataReader = Nothing
        Dim retReservationList As GuestReservationList = Nothing

        Dim dateSearch As String
        If reservationSearch = ENUMS.ReservationSearch.ChekedInDate Then
            ' An unset DateTime equals DateTime.MinValue, so this holds only when both bounds were
            ' given. Otherwise the filter becomes everything from today on, e.g. default dates
            ' with CheckedOutDate list stays checking out today or later.
            If searchStartDate > Nothing And searchEndDate > Nothing Then
                ' Dates are inlined between # delimiters in ToShortDateString form, so the text
                ' follows the current culture's short date pattern.
                dateSearch = "(CheckIn >= #" & searchStartDate.ToShortDateString & "# AND CheckIn <= #" & searchEndDate.ToShortDateString & "#) AND (Status <> 'Cancelled' Or Status is Null)"
            Else
                dateSearch = "(CheckIn >= #" & Now.Date.ToShortDateString & "#) AND (Status <> 'Cancelled' Or Status is Null)"
            End If

        ElseIf reservationSearch = ENUMS.ReservationSearch.CheckedOutDate Then
            If searchStartDate > Nothing And searchEndDate > Nothing Then
                dateSearch = "(CheckOut >= #" & searchStartDate.ToShortDateString & "# AND CheckOut <= #" & searchEndDate.ToShortDateString & "#) AND (Status <> 'Cancelled' Or Status is Null)"
            Else
                dateSearch = "(CheckOut >= #" & Now.Date.ToShortDateString & "#) AND (Status <> 'Cancelled' Or Status is Null)"
            End If
        End If

        Try
            Dim qStr = "SELECT ResNum, SiteNum, GroupName, GuestID, ResType, CheckIn, CheckOut, Adults, Children, Pets, DepositAmountRequested, Balance, Status " & _
                    "FROM ReservTbl  WHERE GuestID = " & guestID & " AND " & dateSearch
            Dim dataAccess As New DataAccess
            dbReader = dataAccess.GetReader(qStr)
            If dbReader.HasRows Then
                retReservationList = New GuestReservationList
                Dim resObject As GuestReservation
                While dbReader.Read
                    resObject = FillGuestReservationObject(dbReader)
                    retReservationList.Add(resObject)
                End While
            End If
        Finally
            ' The reader is opened outside a Using block, so this Finally closes it even when
            ' mapping a row throws.
            If dbReader IsNot Nothing Then
                If Not dbReader.IsClosed Then dbReader.Close()
            End If
        End Try
        Return retReservationList
    End Function

    ''' <summary>
    ''' This overload loads notes along with the group reservation.
    ''' </summary>
    Public Shared Function GetGroupItem(GroupReservationNumber As Integer, SiteNumber As String, siteType As String) As WebReservation
        Return GetGroupItem(GroupReservationNumber, SiteNumber, siteType, True)
    End Function

    Public Shared Function GetGroupItem(GroupReservationNumber As Integer, SiteNumber As String, siteType As String, includeNotes As Boolean) As WebReservation
        Dim retReservation As WebReservation = Nothing
        Dim dataAccess As New DataAccess
        ' Single quotes in SiteNumber and siteType are doubled before inlining, e.g. O'X becomes
        ' O''X. When several rows match, the last one read is returned.
        Using dbReader = dataAccess.GetReader("SELECT * FROM ReservTbl WHERE GroupResNum = " & GroupReservationNumber & " AND SiteNum = '" & Replace(SiteNumber, "'", "''") & "' AND ResType = '" & Replace(siteType, "'", "''") & "'")
            While dbReader.Read
                retReservation = FillWebReservationObject(dbReader, includeNotes)
            End While
        End Using
        Return retReservation
    End Function

    Public Shared Function GetItem(reservationNumber As Integer) As WebReservation
        Return GetItem(reservationNumber, True)
    End Function

    ''' <summary>
    ''' Returns Nothing when no ResNum matches. With includeNotes False the notes query is skipped
    ''' and an empty ReservationNote is set instead.
    ''' </summary>
    Public Shared Function GetItem(reservationNumber As Integer, includeNotes As Boolean) As WebReservation
        Dim retReservation As WebReservation = Nothing
        Dim dataAccess As New DataAccess
        If String.IsNullOrEmpty(reservationNumber) = False Then
            Using dbReader = dataAccess.GetReader("SELECT * FROM ReservTbl WHERE ResNum = " & reservationNumber)
                While dbReader.Read
                    retReservation = FillWebReservationObject(dbReader, includeNotes)
                End While
            End Using
        End If
        Return retReservation
    End Function

    ''' <summary>
    ''' Builds a full WebReservation from one ReservTbl row, with RentalSpace, CampingUnit, Notes
    ''' and Guest each coming from their own gateway. CampingUnit and Notes use the
    ''' ReservationNumber set just above them, so that assignment must stay ahead of them.
    ''' </summary>
    Private Shared Function FillWebReservationObject(DataRecord As System.Data.IDataRecord, includeNotes As Boolean) As WebReservation
        Dim retObject As New WebReservation
        retObject.RentalSpace = SiteDB.GetItem(GetDbString(DataRecord, "SiteNum"), GetDbString(DataRecord, "ResType"))
        retObject.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        retObject.WebReservationNumber = GetDbInt(DataRecord, "WebOrderNumber")
        retObject.CampingUnit = CampingUnitDB.GetItemByReservation(retObject.ReservationNumber)
        If includeNotes = True Then
            retObject.Notes = ReservationNotesDB.GetItem(retObject.ReservationNumber)
        Else
            retObject.Notes = New ReservationNote("")
        End If

        retObject.GroupReservationNumber = GetDbInt(DataRecord, "GroupResNum")
        retObject.GroupNumber = GetDbInt(DataRecord, "GroupNum")
        retObject.GroupCount = GetDbInt(DataRecord, "GroupResNumTot")
        retObject.GroupName = GetDbString(DataRecord, "GroupName")
        retObject.Guest = GuestDB.GetItemByID(GetDbInt(DataRecord, "GuestID"), False)
        retObject.CheckInDate = GetDbDate(DataRecord, "CheckIn")
        retObject.CheckOutDate = GetDbDate(DataRecord, "CheckOut")
        retObject.WebTransDate = GetDbDate(DataRecord, "WebTransDate")
        retObject.Adults = GetDbInt(DataRecord, "Adults")
        retObject.Children = GetDbInt(DataRecord, "Children")
        retObject.FreeChildren = GetDbInt(DataRecord, "FreeChildren")
        retObject.Pets = GetDbInt(DataRecord, "Pets")
        retObject.ChargeRate = GetDbInt(DataRecord, "ChargeRate")
        retObject.RateCode = GetDbString(DataRecord, "RateCode")
        retObject.RequestedSite = GetDbInt(DataRecord, "RequestedSite")
        retObject.AttentionRequired = GetDbInt(DataRecord, "AttentionRequired")
        retObject.Maintenance = GetDbInt(DataRecord, "Maintenance")
        retObject.EmployeeName = GetDbString(DataRecord, "Employee")
        retObject.NoTax = GetDbInt(DataRecord, "NoTax")

        Dim dbD As New DatabaseDB
        ' SystemTbl2's DBMajorVer is read for every mapped row. Below 22, GuestConfirmDT stays
        ' Nothing and the column is not read, e.g. version 21 skips it and version 22 reads it.
        If (dbD.GetSingleNumberValue("Select Top 1 * FROM SystemTbl2", "DBMajorVer")) < 22 Then
            retObject.GuestConfirmDT = Nothing
        Else
            retObject.GuestConfirmDT = GetDbDate(DataRecord, "GuestConfirmDT")
        End If
        Return retObject
    End Function

    ''' <summary>
    ''' Builds the summary shape: dates become yyyy-MM-dd text, AmountOwed is the row's Balance, and
    ''' AmountPaid is the sum of AmountApplied in CreditsTbl for this ResNum. Each row therefore
    ''' runs a credit query and a guest lookup.
    ''' </summary>
    Private Shared Function FillGuestReservationObject(DataRecord As IDataRecord) As GuestReservation
        Dim retObject As New GuestReservation
        Dim dbD As New DatabaseDB

        retObject.ReservationNumber = GetDbInt(DataRecord, "ResNum")
        retObject.CheckIn = Format(GetDbDate(DataRecord, "CheckIn"), "yyyy-MM-dd").ToString
        retObject.CheckOut = Format(GetDbDate(DataRecord, "CheckOut"), "yyyy-MM-dd").ToString
        retObject.Adults = GetDbInt(DataRecord, "Adults")
        retObject.Children = GetDbInt(DataRecord, "Children")
        retObject.NumPets = GetDbInt(DataRecord, "Pets")
        retObject.Status = GetDbString(DataRecord, "Status", True)
        retObject.SpaceType = GetDbString(DataRecord, "ResType")
        retObject.SpaceNumber = GetDbString(DataRecord, "SiteNum")
        retObject.AmountPaid = dbD.GetNumberValue("Select Sum(AmountApplied) as Paid FROM CreditsTbl WHERE ResNum = " & retObject.ReservationNumber, "Paid")
        retObject.AmountOwed = GetDbSingle(DataRecord, "Balance")

        retObject.GroupName = GetDbString(DataRecord, "GroupName")
        ' The guest is loaded only for its first and last name.
        Dim guestRecord As Guest = GuestDB.GetItemByID(GetDbInt(DataRecord, "GuestID"), False)
        retObject.FirstName = guestRecord.FirstName
        retObject.LastName = guestRecord.LastName


        Return retObject
    End Function

End Class
