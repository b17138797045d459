''' <summary>
''' A plain generic list of Employee objects with no members of its own.
''' </summary>
Public Class EmployeeList
    Inherits List(Of Employee)
End Class
