''' <summary>
''' One amenity a rental space offers, as listed in the system setup.
''' </summary>
Public Class Amenity
    Public Property Name As String = ""
    Public Property Description As String = ""
End Class

Public Class AmenityList
    Inherits List(Of Amenity)

End Class
