''' <summary>
''' Carries the filters for a site search, including site, space type, location, dates as strings,
''' hook-ups, accessibility, camping unit, pets and group details. The constructor sets the text
''' filters to empty strings and creates the nested objects. StartDate, EndDate, ID and the group
''' fields start as Nothing.
''' </summary>
Public Class SearchCriteria
    Public Sub New()
        SiteNumber = ""
        SpaceType = ""
        SubType = ""
        Location = ""
        HookUps = New HookUps
        Acccessability = New Accessability
        RigInfo = New CampingUnit
    End Sub
    Public Property ID As String
    Public Property SiteNumber() As String
    Public Property StartDate() As String
    Public Property EndDate() As String
    Public Property SpaceType As String
    Public Property SubType As String
    Public Property Location() As String
    Public Property HookUps As HookUps
    Public Property Acccessability As Accessability
    Public Property RigInfo As CampingUnit
    Public Property Pets() As Boolean
    Public Property GroupName As String
    Public Property GroupResNumber As String
    Public Property ReserveByType As Boolean

    ''' <summary>
    ''' True only when both GroupName and GroupResNumber are non-empty. A group name alone does not
    ''' count as a group reservation.
    ''' </summary>
    Public ReadOnly Property IsGroupReservation As Boolean
        Get
            If Not String.IsNullOrEmpty(GroupName) Then
                If Not String.IsNullOrEmpty(GroupResNumber) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
End Class
