' Plain data record for one rate, holding a date window, type and subtype strings, a priority,
' per-period and per-person amounts as Single, flags and a minimum stay. RateList is its
' collection type.
Imports WebRes.Util

Public Class Rate
    Public Property ID As Integer
    Public Property Description As String
    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property RSType As String
    Public Property RSSubType As String
    Public Property Priority As Integer
    Public Property DailyRate As Single
    Public Property WeeklyRate As Single
    Public Property MonthlyRate As Single
    Public Property SeasonalRate As Single
    Public Property AdultRate As Single
    Public Property ChildRate As Single
    Public Property PetRate As Single
    Public Property Amps50Rate As Single
    ''' <summary>
    ''' Any code that reads or binds this property must use this exact name, WeenendRate.
    ''' </summary>
    Public Property WeenendRate As Single
    Public Property PerPerson As Boolean
    Public Property PerFoot As Boolean
    Public Property MinStay As Integer
    Public Property Active As Boolean
End Class

Public Class RateList
    Inherits List(Of Rate)
End Class
