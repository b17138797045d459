''' <summary>
''' ******************************************************************************************************
''' Represents a tax object
''' </summary>
Public Class Tax
    Public Property ID As String
    Public Property Name As String
    Public Property Rate As Single
End Class

''' <summary>
''' Typed list of Tax items; adds nothing to List(Of Tax).
''' </summary>
Public Class TaxList
    Inherits List(Of Tax)
End Class
