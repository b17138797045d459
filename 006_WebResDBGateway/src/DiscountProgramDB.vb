' Loads one guest's GuestHistoryArchiveTbl rows through a shared DataAccess instance and maps each
' row to a DiscountProgram with FillDiscountProgramObject.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports System.Data.Common

Public Class DiscountProgramDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

#Region " public functions "

    ''' <summary>
    ''' Returns Nothing, not an empty list, when ID is null or empty or when no rows match. The list
    ''' is created on the first row read, and ID is concatenated unquoted.
    ''' </summary>
    Public Shared Function GetItems(ByVal ID As String) As DiscountProgramList
        Dim retVal As DiscountProgramList = Nothing
        If Not String.IsNullOrEmpty(ID) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestHistoryArchiveTbl WHERE GuestID = " & ID)
                While dr.Read
                    If retVal Is Nothing Then retVal = New DiscountProgramList
                    retVal.Add(FillDiscountProgramObject(dr))
                End While
            End Using
        End If
        Return retVal
    End Function

#End Region

#Region " private functions "

    ''' <summary>
    ''' ResNum is read as an integer and converted to text.
    ''' </summary>
    Private Shared Function FillDiscountProgramObject(ByVal DataRecord As IDataRecord) As DiscountProgram
        Dim retVal As New DiscountProgram With {
            .DiscountProgramName = GetDbString(DataRecord, "GuestID"),
            .MembershipNumber = CStr(GetDbInt(DataRecord, "ResNum"))
        }
        Return retVal
    End Function

#End Region

End Class
