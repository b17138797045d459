''' <summary>
''' Maps a zip code to its city, state and country; ZipcodeList holds many.
''' </summary>
Public Class Zipcode
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Country As String
End Class
Public Class ZipcodeList
    Inherits List(Of Zipcode)
End Class
