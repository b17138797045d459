''' <summary>
''' A plain generic list of Guest objects with no members of its own.
''' </summary>
Public Class GuestList
    Inherits List(Of Guest)
End Class
