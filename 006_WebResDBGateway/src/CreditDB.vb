' Records and reads reservation payments and credits in CreditsTbl. EditItem and AddItem run an
' Update or Create through DataAccess.ExecuteNonQuery inside a transaction. The read methods look
' credits up by transaction ID, by reservation and payment number, or as all applied credits of a
' reservation, and map each row with FillCreditObject. Every method makes its own DataAccess
' instance.
Imports System.Data
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports WebRes.DB.Database

#Region " CreditDB "

Public Class CreditDB
    Inherits BaseDB

    Public Shared Function EditItem(ByVal credit As Credit) As Boolean

        Dim _db As New DataAccess
        Try
            ' keyFields(1) declares two elements because Visual Basic array bounds are upper
            ' indices; PaymentNumber and ResNum are handed to the Update together.
            Dim keyFields(1) As String
            keyFields(0) = "PaymentNumber"
            keyFields(1) = "ResNum"
            _db.BeginTransaction()
            _db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Update, credit.DBParams, keyFields)
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function

    Public Shared Function AddItem(ByVal credit As Credit) As Boolean

        Dim _db As New DataAccess
        Try
            _db.BeginTransaction()
            ' Unlike EditItem, the Create passes the single column PaymentNumber with False rather
            ' than a field array.
            _db.ExecuteNonQuery("CreditsTbl", DataAccess.ExecuteType.Create, credit.DBParams, "PaymentNumber", False)
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function

    Public Shared Function GetItemByTransID(ByVal transactionID As String) As Credit
        Dim credit As Credit = Nothing
        Dim sSQL As String
        ' Single quotes in the transaction ID are doubled so the value stays inside the literal.
        ' If none match, Nothing is returned; if several match, the last one read is kept.
        sSQL = "SELECT * FROM CreditsTbl WHERE XCTransID = '" & Replace(transactionID, "'", "''") & "'"
        Dim _db As New DataAccess
        Using DBReader As DbDataReader = _db.GetReader(sSQL)
            If DBReader.HasRows Then
                While DBReader.Read
                    credit = FillCreditObject(DBReader)
                End While
            End If
        End Using
        Return credit
    End Function
    ''' <summary>
    '''  Gets a particular credit
    ''' </summary>
    ''' <param name="paymentNumber">If this is current credit being added, get last item from DB </param>
    Public Shared Function GetItem(ByVal reservationNumber As Integer, ByVal paymentNumber As Integer) As Credit
        Dim credit As Credit = Nothing
        Dim sSQL As String
        ' A value of -1 means the credit just added: the subquery takes the highest PaymentNumber
        ' for the reservation, so payments 1, 2 and 5 give 5. Any other value must match both the
        ' payment number and the reservation.
        If paymentNumber = -1 Then
            sSQL = "SELECT * FROM CreditsTbl WHERE ResNum = " & CStr(reservationNumber) & " AND PaymentNumber = (Select max(PaymentNumber) FROM CreditsTbl WHERE ResNum = " & CStr(reservationNumber) & ")"
        Else
            sSQL = "SELECT * FROM CreditsTbl WHERE PaymentNumber = " & CStr(paymentNumber) & " AND ResNum = " & CStr(reservationNumber)
        End If

        Dim _db As New DataAccess
        Using DBReader As DbDataReader = _db.GetReader(sSQL)
            While DBReader.Read
                credit = FillCreditObject(DBReader)
            End While
        End Using
        Return credit
    End Function

    ''' <summary>
    '''  Gets all applied credits for the passed Reservation Number
    ''' </summary>
    Public Shared Function GetItems(ByVal reservationNumber As Integer) As CreditList
        Dim credits As CreditList = Nothing
        Dim _db As New DataAccess
        ' Only rows with Status 'Applied' are returned, and the list is created on the first row,
        ' so a reservation with no applied credits yields Nothing.
        Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CreditsTbl WHERE ResNum = " & CStr(reservationNumber) & " AND Status = 'Applied'")
            While DBReader.Read
                If credits Is Nothing Then
                    credits = New CreditList
                End If
                credits.Add(FillCreditObject(DBReader))
            End While
        End Using
        Return credits
    End Function

    Private Shared Function FillCreditObject(ByVal DataRecord As IDataRecord) As Credit

        ' CCIDNumber and GroupResNum are read as Integer, the Date column feeds PayDate, and
        ' CCExpireDate is kept as a string.
        Dim credit As New Credit With {.PaymentNumber = GetDbInt(DataRecord, "PaymentNumber"), _
        .ReservationNumber = GetDbInt(DataRecord, "ResNum"), _
        .PayDate = GetDbDate(DataRecord, "Date"), _
        .AmountTendered = GetDbSingle(DataRecord, "AmountTendered"), _
        .AmountApplied = GetDbSingle(DataRecord, "AmountApplied"), _
        .ChangeGiven = GetDbSingle(DataRecord, "ChangeGiven"), _
        .AppliedTo = GetDbString(DataRecord, "AppliedTo"), _
        .Employee = GetDbString(DataRecord, "Employee"), _
        .PayCredType = GetDbString(DataRecord, "PayCredType"), _
        .CurrencyType = GetDbString(DataRecord, "CurrencyType"), _
        .PayDocNumber = GetDbString(DataRecord, "PayDocNumber"), _
        .CCExpireDate = GetDbString(DataRecord, "CCExpireDate"), _
        .CCIDNumber = GetDbInt(DataRecord, "CCIDNumber"), _
        .Status = GetDbString(DataRecord, "Status"), _
        .GroupResNum = GetDbInt(DataRecord, "GroupResNum"), _
        .Notes = GetDbString(DataRecord, "Notes"), _
        .XCTransID = GetDbString(DataRecord, "XCTransID"), _
        .ACHStatus = GetDbString(DataRecord, "ACHStatus")}
        Return credit
    End Function

End Class
#End Region
