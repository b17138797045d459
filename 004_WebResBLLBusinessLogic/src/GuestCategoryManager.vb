' Forwards guest category lookups by all, name, or category type to GuestCategoryDB.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects
Public Class GuestCategoryManager

#Region " Properties and Methods "

    Public Shared Function GetCategories() As GuestCategoryList
        Return GuestCategoryDB.GetItems()
    End Function

    Public Shared Function GetCategoryByName(ByVal categoryName As String) As GuestCategory
        Return GuestCategoryDB.GetItemByName(categoryName)
    End Function

    Public Shared Function GetCategoriesByCategoryType(ByVal categoryType As String) As GuestCategoryList
        Return GuestCategoryDB.GetItemsByCategoryType(categoryType)
    End Function

#End Region

End Class
