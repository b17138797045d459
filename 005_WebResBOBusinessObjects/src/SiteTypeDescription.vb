''' <summary>
''' Describes one site type and subtype with text and two image paths; SiteTypeDescriptionList is
''' simply a list of these.
''' </summary>
Public Class SiteTypeDescription
    Public Property ID As Long
    Public Property SiteType As String
    Public Property SiteSubType As String
    Public Property Description As String
    Public Property lowResImage As String = ""
    Public Property highResImage As String = ""
End Class
Public Class SiteTypeDescriptionList
    Inherits List(Of SiteTypeDescription)
End Class
