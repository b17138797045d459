''' <summary>
''' Pairs a discount program name with a membership number; DiscountProgramList holds these pairs
''' and is marked serializable.
''' </summary>
Public Class DiscountProgram
    Public Property DiscountProgramName As String
    Public Property MembershipNumber As String
End Class

<System.Serializable()> _
Public Class DiscountProgramList
    Inherits System.Collections.Generic.List(Of DiscountProgram)

End Class
