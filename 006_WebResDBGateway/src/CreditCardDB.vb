' Stores and reads guest credit cards in CreditCardTbl. AddItem and SaveItem send the card's
' DBParams through DataAccess.ExecuteNonQuery inside a transaction and differ only in Create
' versus Update. The two read methods map rows with FillCreditCardObject. Every method makes its
' own DataAccess instance, and the write methods return True or throw.
Imports System.Data
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports WebRes.DB.Database

#Region " CreditCardDB "

Public Class CreditCardDB
    Inherits BaseDB

    Public Shared Function AddItem(ByVal creditCard As CreditCard) As Boolean

        Dim _db As New DataAccess
        Try
            _db.BeginTransaction()
            ' RowID and True accompany the DBParams in both AddItem and SaveItem, so any change to
            ' how RowID is passed must be made in both methods.
            _db.ExecuteNonQuery("CreditCardTbl", DataAccess.ExecuteType.Create, creditCard.DBParams, "RowID", True)
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            ' The rollback runs before the rethrow, so the transaction's work is undone before the
            ' caller sees the exception.
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function 'AddItem

    Public Shared Function SaveItem(ByVal creditCard As CreditCard) As Boolean

        Dim _db As New DataAccess
        Try
            _db.BeginTransaction()
            _db.ExecuteNonQuery("CreditCardTbl", DataAccess.ExecuteType.Update, creditCard.DBParams, "RowID", True)
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Function 'SaveItem

    Public Shared Function GetItem(ByVal ID As Integer) As CreditCard
        Dim creditCard As CreditCard = Nothing
        Dim _db As New DataAccess
        ' RowID is an integer, so it is embedded with CStr. If more than one row matched, the last
        ' row read would win; if none match, Nothing is returned.
        Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CreditCardTbl WHERE RowID = " & CStr(ID))
            While DBReader.Read
                creditCard = FillCreditCardObject(DBReader)
            End While
        End Using
        Return creditCard
    End Function
    ''' <summary>
    '''  Gets all customer credit cards for the passed Guest ID
    ''' </summary>
    ''' <param name="guestID"></param>
    Public Shared Function GetItems(ByVal guestID As Integer) As CreditCardList
        ' The list starts as Nothing and is created only when the first row is read, so a guest
        ' with no matching cards yields Nothing rather than an empty list, and callers must check
        ' for Nothing.
        Dim creditCards As CreditCardList = Nothing
        Dim _db As New DataAccess
        ' Only cards whose HideFromProfile is False are returned.
        Using DBReader As DbDataReader = _db.GetReader("SELECT * FROM CreditCardTbl WHERE GuestID = " & CStr(guestID) & " AND HideFromProfile = False")
            While DBReader.Read
                If creditCards Is Nothing Then
                    creditCards = New CreditCardList
                End If
                creditCards.Add(FillCreditCardObject(DBReader))
            End While
        End Using
        Return creditCards
    End Function

    Private Shared Function FillCreditCardObject(ByVal DataRecord As IDataRecord) As CreditCard

        ' CCExpire, Index and Debit are read as Integer, while the card number, token and display
        ' text are read as strings; the column names must match CreditCardTbl.
        Dim creditCard As New CreditCard With {.RowID = GetDbInt(DataRecord, "RowID"), _
                                                    .GuestID = GetDbInt(DataRecord, "GuestID"), _
                                                    .Name = GetDbString(DataRecord, "Name"), _
                                                    .Address = GetDbString(DataRecord, "Address"), _
                                                    .City = GetDbString(DataRecord, "City"), _
                                                    .State = GetDbString(DataRecord, "State"), _
                                                    .Zip = GetDbString(DataRecord, "Zip"), _
                                                    .Country = GetDbString(DataRecord, "Country"), _
                                                    .CCType = GetDbString(DataRecord, "CCType"), _
                                                    .CCNumber = GetDbString(DataRecord, "CCNumber"), _
                                                    .XCToken = GetDbString(DataRecord, "XCToken"), _
                                                    .CCDisplay = GetDbString(DataRecord, "CCDisplay"), _
                                                    .CCExpire = GetDbInt(DataRecord, "CCExpire"), _
                                                    .HideFromProfile = GetDbBoolean(DataRecord, "HideFromProfile"), _
                                                    .Index = GetDbInt(DataRecord, "Index"), _
                                                    .Debit = GetDbInt(DataRecord, "Debit"), _
                                                    .ProfileID = GetDbString(DataRecord, "ProfileID")}
        Return creditCard
    End Function

End Class
#End Region
