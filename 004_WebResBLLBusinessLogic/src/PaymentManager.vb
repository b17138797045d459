' Handles payment records (Credit objects) for a reservation: saving and editing through CreditDB
' after validation, totalling applied payments, and looking up payments by reservation or by
' transaction ID. SavePayment assigns the next payment number before ValidatePayment runs.
' ValidatePayment rejects a tendered amount of zero or less and any transaction ID already on
' file.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports WebRes.BLL.BusinessLogic.Vocab

Public Class PaymentManager

#Region " Methods "

    ''' <summary>
    ''' Any exception, including a failed validation or a database error, becomes a False return, so
    ''' callers cannot tell the causes apart.
    ''' </summary>
    Public Shared Function SavePayment(ByVal payment As BO.BusinessObjects.Credit) As Boolean
        Try
            payment.PaymentNumber = GetNextPaymentNumber(payment.ReservationNumber)
            ValidatePayment(payment)

            Return CreditDB.AddItem(payment)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sums AmountApplied over Applied rows for the reservation, leaving out the Credit and Credit
    ''' Account pay types. A missing table or a null sum (no matching rows) returns 0.
    ''' </summary>
    Public Shared Function GetTotalPaid(ByVal reservationNumber As Integer) As Single
        Dim dbase As New DataAccess
        Dim dt As DataTable
        Dim totalpaid As Single

        dt = dbase.GetTable("Select Sum(AmountApplied) From CreditsTbl WHERE Resnum = " & reservationNumber & " AND Status = 'Applied' AND (PayCredType <> 'Credit' AND PayCredType <> 'Credit Account')")
        If dt Is Nothing Then Return 0

        If dt.Rows(0).Item(0).Equals(DBNull.Value) Then Return 0
        totalpaid = dt.Rows(0).Item(0)

        Return totalpaid
    End Function

#End Region


#Region " Payment Methods "
    Public Shared Function GetPayments(ByVal reservationNumber As Integer) As CreditList
        Return CreditDB.GetItems(reservationNumber)
    End Function

    Public Shared Function EditPayment(ByVal payment As Credit) As Boolean
        ValidatePayment(payment)

        Return CreditDB.EditItem(payment)
    End Function

    Public Shared Function GetLastPayment(ByVal reservationNumber As Integer) As Credit
        Return CreditDB.GetItem(reservationNumber, -1)
    End Function

    ''' <summary>
    ''' The next number is the highest paymentNumber stored for the reservation plus one; for
    ''' example, 3 gives 4.
    ''' </summary>
    Public Shared Function GetNextPaymentNumber(ByVal reservationNumber As Integer) As Integer
        Dim databaseDB As New DatabaseDB

        Return databaseDB.GetMaxNumber("CreditsTbl", "paymentNumber", "ResNum", reservationNumber) + 1
    End Function

    Private Shared Sub ValidatePayment(ByVal payment As Credit)
        If payment.AmountTendered <= 0 Then
            Throw New ValidationException(Validation.Payment.PaymentAmountRequired)
        End If

        ' A null or empty transaction ID skips this check, because TransactionExists returns False
        ' for it.
        If (TransactionExists(payment.XCTransID)) Then
            Throw New ValidationException("Duplicate Transaction ID")
        End If


    End Sub

    Public Shared Function TransactionExists(ByVal TransactionID As String) As Boolean
        If Not String.IsNullOrEmpty(TransactionID) Then
            Dim validEntry As Credit = CreditDB.GetItemByTransID(TransactionID)

            If validEntry IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Existence is judged only by whether GetItems returns Nothing; the list's count is not
    ''' examined.
    ''' </summary>
    Public Shared Function PaymentsExists(ByVal ReservationNumber As Integer) As Boolean
        Dim Payments As CreditList = CreditDB.GetItems(ReservationNumber)

        If Payments IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
