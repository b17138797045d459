''' <summary>
''' A list of ResLog entries with no behavior beyond List(Of ResLog).
''' </summary>
Public Class ResLogList
    Inherits List(Of ResLog)
    Public Sub New()

    End Sub
End Class
