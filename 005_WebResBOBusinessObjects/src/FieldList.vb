''' <summary>
''' A plain generic list of Field objects with no members of its own.
''' </summary>
Public Class FieldList
    Inherits List(Of Field)
End Class
