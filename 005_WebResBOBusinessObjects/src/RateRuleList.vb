' Gives rate rules a named collection type that inherits all List behavior and adds no members.
Imports System.Collections.Generic
Public Class RateRuleList
    Inherits List(Of WebRes.BO.BusinessObjects.RateRule)

End Class
