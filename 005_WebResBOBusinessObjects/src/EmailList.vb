''' <summary>
''' A plain generic list of Email objects with no members of its own.
''' </summary>
Public Class EmailList
    Inherits List(Of Email)
End Class
