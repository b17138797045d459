' Retrieves rates from RateDB by ID, as a full list, or filtered by arrival and departure dates
' plus site type and subtype. No logic is added on top of RateDB.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class RateManager

    Public Shared Function GetRate(ByVal ID As String) As Rate
        Return RateDB.GetItem(ID)
    End Function

#Region " Methods "

    Public Shared Function GetRates() As RateList
        Return RateDB.GetItems
    End Function

    Public Shared Function GetRates(ByVal InDate As Date, ByVal OutDate As Date, ByVal SiteType As String, ByVal SiteSubType As String) As RateList
        Return RateDB.GetItems(InDate, OutDate, SiteType, SiteSubType)
    End Function

#End Region

End Class
