' Reads system data items by ID, in full or by section. It saves an item as an upsert keyed on its
' ID in the AppSystem table.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util

Public Class SystemDataManager
    Public Shared Function GetItem(ByVal ID As String) As SystemData
        Return DB.Gateway.SystemDataDB.GetItem(ID)
    End Function

    Public Shared Function GetItems() As systemDataList
        Return DB.Gateway.SystemDataDB.GetItems()
    End Function

    Public Shared Function GetItemsBySection(ByVal section As String) As systemDataList
        Return DB.Gateway.SystemDataDB.GetItems(section)
    End Function

    Public Shared Sub SaveItem(ByVal item As SystemData)
        ' A null item or an empty ID is rejected before any database access.
        If item Is Nothing Then Throw New Exception("Invalid item")
        If String.IsNullOrEmpty(item.ID) Then Throw New Exception("Invalid ID")

        ' Single quotes in the ID are doubled so it stays one string literal: A'1 becomes 'A''1'.
        ' An empty lookup result means no row exists, so the item is added.
        Dim sql As String = "Select ID FROM AppSystem WHERE ID = '" & item.ID.Replace("'", "''") & "'"
        Dim existingID As String = DatabaseManager.GetSingleStringValue(sql, "ID")

        If String.IsNullOrEmpty(existingID) Then
            DB.Gateway.SystemDataDB.AddItem(item)
        Else
            DB.Gateway.SystemDataDB.UpdateItem(item)
        End If
    End Sub

End Class
