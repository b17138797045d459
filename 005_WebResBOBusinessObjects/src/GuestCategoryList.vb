''' <summary>
''' A plain generic list of GuestCategory objects with no members of its own.
''' </summary>
Public Class GuestCategoryList
    Inherits List(Of GuestCategory)
End Class
