''' <summary>
''' A plain generic list of GuestHistoryArchive objects with no members of its own.
''' </summary>
Public Class GuestHistoryArchiveList
    Inherits List(Of GuestHistoryArchive)
End Class
