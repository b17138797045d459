''' <summary>
''' Describes a guest category with its display colours, an alert value and a category type.
''' </summary>
Public Class GuestCategory
    Property ID As String
    Property CategoryName As String
    Property BackgroundColor As String
    Property TextColor As String
    Property ListColor As String
    Property Alert As Integer
    Property CategoryType As String
End Class
