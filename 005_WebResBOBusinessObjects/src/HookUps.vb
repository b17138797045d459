''' <summary>
''' Holds the hookup choices; HookupsUsed is true when any of Electric, Water, Phone, Sewer or Cable
''' is set, while Amps and ShowAll never affect that result.
''' </summary>
Public Class HookUps

    Public Property Electric As Boolean
    Public Property Amps As String
    Public Property Water As Boolean
    Public Property Phone As Boolean
    Public Property Sewer As Boolean
    Public Property Cable As Boolean
    Public Property ShowAll As Boolean

    Public ReadOnly Property HookupsUsed As Boolean
        Get
            If Electric Then Return True
            If Water Then Return True
            If Phone Then Return True
            If Sewer Then Return True
            If Cable Then Return True

            Return False
        End Get
    End Property

End Class
