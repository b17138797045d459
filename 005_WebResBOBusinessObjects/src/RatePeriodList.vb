''' <summary>
''' A list of RatePeriod objects that adds nothing beyond List(Of RatePeriod).
''' </summary>
Public Class RatePeriodList
    Inherits List(Of RatePeriod)

    Public Sub New()
    End Sub

End Class
