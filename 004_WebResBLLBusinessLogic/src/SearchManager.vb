' Passes a caller-built WHERE clause to the search gateway and returns its results.
Imports WebRes.Util


Public Class SearchManager
    Public Shared Function GetReservations(ByVal WhereClause As String) As BO.BusinessObjects.ResSearchResultList
        Return DB.Gateway.SearchDB.GetItems(WhereClause)
    End Function
End Class
