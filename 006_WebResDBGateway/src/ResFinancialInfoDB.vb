' Replaces the temporary financial-info rows for one user. SaveItems first deletes every
' tmpResFinancialInfo row for the first item's UserID, then inserts each item in a transaction on
' the one DataAccess instance shared by the class, rolling back and rethrowing on any failure.
Imports System.Data.Common
Imports WebRes.DB.Database
Imports WebRes.Util
Imports WebRes.Util.Globals
Imports WebRes.Util.Globals.ENUMS
Imports WebRes.BO.BusinessObjects

Public Class ResFinancialInfoDB
    Inherits BaseDB

    '#Region "Class Level Variables"
    Private Shared ReadOnly _db As New DataAccess()
    '#End Region

    '#Region "Save Methods"
    Public Shared Sub SaveItems(ByVal fiList As ResFinancialInfoList)
        Try
            ' The list must hold at least one item, and all items are taken to share the first
            ' item's UserID. DeleteItems commits its own transaction, so the delete stays in place
            ' even if the inserts below roll back.
            DeleteItems(fiList.Item(0).UserID)
            _db.BeginTransaction()
            For Each item In fiList
                _db.ExecuteNonQuery("tmpResFinancialInfo", DataAccess.ExecuteType.Create, item.DBParams, "", False)
            Next
            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub
    '#End Region

    '#Region "Delete Methods"
    Public Shared Sub DeleteItems(ByVal userID As String)
        _db.BeginTransaction()
        ' Single quotes in the ID are doubled so the value stays inside the SQL string literal.
        _db.ExecuteNonQuery("Delete from tmpResFinancialInfo WHERE UserID = '" + Replace(userID, "'", "''") + "'")
        _db.CommitTransaction()
    End Sub
    '#End Region

End Class
