Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports System.Data.Common
Imports WebRes.DB.Database

Public Class EmployeeDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

#Region " public functions "
    ''' <summary>
    ''' Gets the employee obj from the DB with the given ID
    ''' </summary>
    ''' <param name="ID">ID of employee to get</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemByID(ByVal ID As Int32) As Employee
        Dim retVal As Employee = Nothing
        If ID >= 0 Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmployeeTbl WHERE RowID = " & ID)
                While dr.Read
                    retVal = FillEmployeeObject(dr)
                End While
            End Using
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Gets the employee obj from the DB with the given Name
    ''' </summary>
    ''' <param name="Name">Name of employee to get</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemByName(ByVal Name As String) As Employee
        Dim retVal As Employee = Nothing
        If Not String.IsNullOrEmpty(Name) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmployeeTbl WHERE [Employee Name] = '" & EscapeQuotes(Name) & "'")
                While dr.Read
                    retVal = FillEmployeeObject(dr)
                End While
            End Using
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Gets the employee obj from the DB with the given Access Code
    ''' </summary>
    ''' <param name="AccessCode">accesscode of employee to get</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemByAccessCode(ByVal AccessCode As String) As Employee
        Dim retVal As Employee = Nothing
        If Not String.IsNullOrEmpty(AccessCode) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmployeeTbl WHERE [Employee Code] = '" & EscapeQuotes(AccessCode) & "'")
                While dr.Read
                    retVal = FillEmployeeObject(dr)
                End While
            End Using
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Gets a list of employee objs from the DB with the given Access Level
    ''' </summary>
    ''' <param name="AccessLevel">access level of employee to get</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemsByAccessLevel(ByVal AccessLevel As String) As EmployeeList
        Dim retVal As EmployeeList = Nothing
        If Not String.IsNullOrEmpty(AccessLevel) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmployeeTbl WHERE [Access Level] = '" & EscapeQuotes(AccessLevel) & "'")
                While dr.Read
                    If retVal Is Nothing Then retVal = New EmployeeList
                    retVal.Add(FillEmployeeObject(dr))
                End While
            End Using
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns a list of employee objs from db
    ''' </summary>
    ''' <returns>list of employee objs</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllItems() As EmployeeList
        Dim retVal As EmployeeList = Nothing
        Using dr As DbDataReader = _db.GetReader("SELECT * FROM EmployeeTbl")
            While dr.Read
                If retVal Is Nothing Then retVal = New EmployeeList
                retVal.Add(FillEmployeeObject(dr))
            End While
        End Using
        Return retVal
    End Function
    ''' <summary>
    ''' Delete a particular employee from the db with a matching id
    ''' </summary>
    ''' <param name="Employee">Employee to be deleted</param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteItem(ByVal employee As Employee)
        Try
            _db.BeginTransaction()
            _db.ExecuteNonQuery("Delete from EmployeeTbl WHERE RowID = " & employee.RowID)
            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' This method is use to save the employee to data base.
    ''' </summary>
    ''' <param name="employee">employee which will be saved</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveItem(ByVal employee As Employee)
        Try
            _db.BeginTransaction()
            _db.ExecuteNonQuery("EmployeeTbl", DataAccess.ExecuteType.Update, employee.DBParams, "RowID", True)
            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' This method is used to add employee to the data base
    ''' </summary>
    ''' <param name="employee">employee to be added</param>
    ''' <remarks></remarks>
    Public Shared Sub AddItem(ByRef employee As Employee)
        Try
            Dim dbDB As New DatabaseDB
            _db.BeginTransaction()
            Dim MaxNum As Int32 = dbDB.GetMaxNumber("EmployeeTbl", "RowID")
            employee.RowID = MaxNum + 1
            _db.ExecuteNonQuery("EmployeeTbl", DataAccess.ExecuteType.Create, employee.DBParams, "RowID")
            _db.CommitTransaction()
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try
    End Sub

#End Region

#Region " private functions "
    Private Shared Function EscapeQuotes(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' This method use to fill the employee from data Record
    ''' </summary>
    ''' <param name="DataRecord">contains data of employee</param>
    ''' <returns>returns employee Obj</returns>
    ''' <remarks></remarks>
    Private Shared Function FillEmployeeObject(ByVal DataRecord As IDataRecord) As Employee
        Dim retVal As New Employee With {
            .RowID = GetDbInt(DataRecord, "RowID"),
            .Name = GetDbString(DataRecord, "Employee Name"),
            .AccessCode = GetDbString(DataRecord, "Employee Code"),
            .AccessLevel = Tools.StringToAccessLevel(GetDbString(DataRecord, "Access Level"))
        }
        Return retVal
    End Function

#End Region

End Class
