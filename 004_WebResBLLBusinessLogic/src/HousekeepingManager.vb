' Fetches a day's housekeeping items and returns them in a stable display order.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class HousekeepingManager

    ''' <summary>
    ''' Passes the date to the gateway as a short date string. The items are copied into a new list,
    ''' ordered by sortableDate, then SiteType, then SiteNumber. An empty result gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetHousekeepingItems(listDate As DateTime) As List(Of HousekeepingItem)

        ' 1. Build List of Site/Property Combinations
        Dim listedSites As List(Of HousekeepingItem) = HousekeepingDB.GetItems(listDate.ToShortDateString)

        Dim sortedList As New List(Of HousekeepingItem)

        ' put in order
        If listedSites.Count > 0 Then
            For Each sortableItem In (From x In listedSites Order By x.sortableDate, x.SiteType, x.SiteNumber)
                sortedList.Add(sortableItem)
            Next
        End If

        Return sortedList
    End Function

    Public Shared Function UpdateItem(housekeepingItem As HousekeepingItem) As Boolean
        Return HousekeepingDB.UpdateItem(housekeepingItem)
    End Function

End Class
