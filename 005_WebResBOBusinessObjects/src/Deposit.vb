''' <summary>
''' Carries only the name of a deposit method, stored as a string.
''' </summary>
Public Class Deposit
    Public Property Method As String
End Class
