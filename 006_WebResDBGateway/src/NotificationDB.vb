' Inserts one Notification into NotificationsTbl from its DBParams inside a transaction on a
' shared DataAccess, returning True on commit and rolling back then rethrowing on any exception.
Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class NotificationDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

    Public Shared Function SaveItem(item As Notification) As Boolean

        Try

            _db.BeginTransaction()
            _db.ExecuteNonQuery("NotificationsTbl", DataAccess.ExecuteType.Create, item.DBParams, "ID", False)
            _db.CommitTransaction()

            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try

    End Function

End Class
