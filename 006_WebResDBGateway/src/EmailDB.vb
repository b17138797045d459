' Reads EmailTbl rows whose Sent value is not 1 through a shared DataAccess instance, building one
' Email per row.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports System.Data.Common

Public Class EmailDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

#Region " public functions "

    ''' <summary>
    ''' Returns Nothing rather than an empty list when no unsent rows exist.
    ''' </summary>
    Public Shared Function GetItems() As EmailList
        Dim retVal As EmailList = Nothing
        Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmailTbl WHERE Sent <> 1")
            While dr.Read
                If retVal Is Nothing Then retVal = New EmailList
                retVal.Add(FillEmailObject(dr))
            End While
        End Using
        Return retVal
    End Function

#End Region

#Region " private functions "

    Private Shared Function FillEmailObject(ByVal DataRecord As IDataRecord) As Email
        Dim retVal As New Email
        retVal.ToAddress = CStr(GetDbInt(DataRecord, "ToAddress"))
        retVal.Subject = GetDbString(DataRecord, "Subject")
        ' The column is split on "|" into a list, so a value of "a|b" gives two entries and an
        ' empty string gives one empty entry.
        retVal.Attachments = GetDbString(DataRecord, "LastName").Split("|".ToCharArray()).ToList()
        retVal.Body = GetDbString(DataRecord, "body")
        Return retVal
    End Function

#End Region

End Class
