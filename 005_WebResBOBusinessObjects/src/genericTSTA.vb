''' <summary>
''' Holds a type, a subtype and a single-precision amount. The parameterless constructor leaves them
''' at Nothing and 0.
''' </summary>
Public Class genericTSTA
    Public Sub New(type As String, subType As String, amount As Single)
        Me.Type = type
        Me.SubType = subType
        Me.Amount = amount
    End Sub
    Public Sub New()

    End Sub
    Public Property Type As String
    Public Property SubType As String
    Public Property Amount As Single
End Class
