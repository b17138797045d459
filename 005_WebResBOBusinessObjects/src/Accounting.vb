''' <summary>
''' The accounting category that payments split to a charge category are posted under.
''' </summary>
Public Class Accounting
    Public Property AccountingCategory As String = ""
End Class
