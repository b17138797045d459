' Forwards debit lookups to DebitsDB, and chooses between insert and update when saving.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway
Public Class DebitManager

#Region " Properties and Methods "

    Public Shared Function GetDebit(ByVal ID As Integer) As Debit
        Return DebitsDB.GetItemByID(ID)
    End Function

    Public Shared Function GetDebitsByReservationNumber(ByVal ReservationNumber As Integer) As DebitList
        Return DebitsDB.GetItemsByReservation(ReservationNumber)
    End Function

    ''' <summary>
    ''' A RowID of -1 marks a debit that has not been stored yet, so it is added. Any other RowID
    ''' updates the existing row. Either way the gateway's Boolean is returned.
    ''' </summary>
    Public Shared Function Save(debit As Debit) As Boolean
        If debit.RowID = -1 Then
            Return DebitsDB.AddItem(debit)
        Else
            Return DebitsDB.SaveItem(debit)
        End If
    End Function

#End Region

End Class
