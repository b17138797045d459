''' <summary>
''' Holds a guest's name and contact details for COM clients, which identify the class, its
''' interface and its events by the three fixed GUIDs below.
''' </summary>
<ComClass(Guest.ClassId, Guest.InterfaceId, Guest.EventsId)>
Public Class Guest

    Public Const ClassId As String = "2298663C-CCC4-4013-B06E-88F33A937A4E"
    Public Const InterfaceId As String = "1C3635C4-5E00-42E0-A7C4-DE11E4FC29BB"
    Public Const EventsId As String = "5399866C-9041-4152-A128-112E8D65181C"


    Public Property FirstName As String
    Public Property LastName As String
    Public ReadOnly Property FullName As String
        Get
            ' Rebuilt on each read, so it always matches the current names; "Ann" joined with a
            ' LastName of Nothing gives "Ann " with a trailing space.
            Return FirstName + " " + LastName
        End Get
    End Property
    Public Property Email As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Phone As String

End Class
