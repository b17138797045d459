' Handles employee lookups through EmployeeDB, and decides between insert and update when saving.
' Whether an employee exists is judged by looking up its RowID. ValidateEmployee reports a bad
' employee by throwing ValidationException with a Vocab message; it never returns False. The list
' Save validates each employee before writing it. The single Save does not call validation.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals

Public Class EmployeeManager

#Region " Retrieval "

    Public Shared Function GetEmployeeByID(ByVal employeeID As Integer) As Employee
        Return EmployeeDB.GetItemByID(employeeID)
    End Function

    Public Shared Function GetEmployeeByName(ByVal employeeName As String) As Employee
        Return EmployeeDB.GetItemByName(employeeName)
    End Function
    Public Shared Function GetEmployeeByAccessCode(ByVal accessCode As String) As Employee
        Return EmployeeDB.GetItemByAccessCode(accessCode)
    End Function

    Public Shared Function GetAllEmployees() As EmployeeList
        Return EmployeeDB.GetAllItems
    End Function

    Public Shared Function GetEmployeesByAccessLevel(ByVal accessLevel As String) As EmployeeList
        Return EmployeeDB.GetItemsByAccessLevel(accessLevel)
    End Function

#End Region

#Region " Add / Save / Delete "

    ''' <summary>
    ''' Returns True whenever the gateway call does not throw.
    ''' </summary>
    Public Shared Function Delete(ByVal employee As Employee) As Boolean
        EmployeeDB.DeleteItem(employee)
        Return True
    End Function

    ''' <summary>
    ''' An employee whose RowID finds an existing record is updated; otherwise it is inserted. The
    ''' method returns True unless the gateway throws.
    ''' </summary>
    Public Shared Function Save(ByVal employee As Employee) As Boolean
        If EmployeeExists(employee) Then
            EmployeeDB.SaveItem(employee)
        Else
            EmployeeDB.AddItem(employee)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Employees are validated and saved one by one. If one fails validation, the
    ''' ValidationException stops the loop, and the employees before it stay saved.
    ''' </summary>
    Public Shared Function Save(ByVal employees As EmployeeList) As Boolean
        For Each e As Employee In employees
            ValidateEmployee(e)
            If EmployeeExists(e) Then
                EmployeeDB.SaveItem(e)
            Else
                EmployeeDB.AddItem(e)
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Existence means EmployeeDB.GetItemByID returned a non-null employee for this RowID.
    ''' </summary>
    Private Shared Function EmployeeExists(ByVal employee As Employee) As Boolean
        Dim tempEmployee As Employee = EmployeeDB.GetItemByID(employee.RowID)
        Return Not (tempEmployee Is Nothing)
    End Function

    ''' <summary>
    ''' Checks run in order: name, access code, then access level. The first failure throws, so only
    ''' one message is reported at a time.
    ''' </summary>
    Public Shared Function ValidateEmployee(ByVal employee As Employee) As Boolean

        If String.IsNullOrEmpty(employee.Name) Then
            Throw New ValidationException(Vocab.Validation.Employee.NameRequired)
        End If
        If String.IsNullOrEmpty(employee.AccessCode) Then
            Throw New ValidationException(Vocab.Validation.Employee.AccessCodeRequired)
        End If
        If employee.AccessLevel = ENUMS.UserAccess.NoAccess Then
            Throw New ValidationException(Vocab.Validation.Employee.AccessLevelRequired)
        End If

        Return True
    End Function

#End Region

End Class
