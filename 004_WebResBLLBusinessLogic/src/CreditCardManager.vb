' Passes credit card reads and writes straight to the CreditCardDB gateway and checks required
' fields, keeping no state of its own; SaveItem does not call Validate, so callers run it first.
Imports WebRes.BO.BusinessObjects
Imports WebRes.BLL.SendEmail
Imports WebRes.Util.Data

Public Class CreditCardManager

    ''' <summary>
    ''' Gets one of this guests credit cards.
    ''' </summary>
    Public Shared Function GetItem(ByVal ID As Integer) As CreditCard
        Return WebRes.DB.Gateway.CreditCardDB.GetItem(ID)
    End Function

    ''' <summary>
    ''' Gets all the credit cards associated with this guest.
    ''' </summary>
    Public Shared Function GetItemsByGuestID(ByVal guestID As Integer) As CreditCardList
        Return WebRes.DB.Gateway.CreditCardDB.GetItems(guestID)
    End Function

    Public Shared Function SaveItem(ByVal creditCard As CreditCard) As Boolean

        ' Only a RowID of -1 goes to AddItem as a new card; any other value, even 0, is sent to
        ' SaveItem as an update.
        If (creditCard.RowID = -1) Then
            Return WebRes.DB.Gateway.CreditCardDB.AddItem(creditCard)
        Else
            Return WebRes.DB.Gateway.CreditCardDB.SaveItem(creditCard)
        End If
    End Function

    Public Shared Sub Validate(ByVal c As CreditCard)
        ' Checks stop at the first failure, so a card lacking both guest and name reports only
        ' GuestIDRequired.
        If c.GuestID <= 0 Then
            Throw New ValidationException(Vocab.Validation.CreditCard.GuestIDRequired)
        End If
        If String.IsNullOrEmpty(c.Name) Then
            Throw New ValidationException(Vocab.Validation.CreditCard.NameRequired)
        End If
    End Sub

End Class
