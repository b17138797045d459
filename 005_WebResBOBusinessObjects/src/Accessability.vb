''' <summary>
''' Holds two access flags; UsesAccessability is true when either is set and false only when neither
''' is.
''' </summary>
Public Class Accessability

    Public Property PullThrough As Boolean
    Public Property BackIn As Boolean


    Public ReadOnly Property UsesAccessability As Boolean
        Get
            If PullThrough Then Return True
            If BackIn Then Return True
            Return False
        End Get
    End Property

End Class
