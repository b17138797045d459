''' <summary>
''' Exception carrying a validation message, thrown by the manager classes.
''' </summary>
Public Class ValidationException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
