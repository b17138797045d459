' Reads GuestCategoriesTbl rows and maps each one to a GuestCategory with FillGuestCategoryObject.
' The caller can ask for all rows, the rows of one category type, or a single category by name.
' Every query goes through one DataAccess held in a Shared ReadOnly field. Text criteria are
' quote-escaped before being placed inside SQL literals.
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database
Imports System.Data.Common

Public Class GuestCategoryDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

#Region " public functions "

    ''' <summary>
    ''' If several rows share the name, the last one read is returned. The result is Nothing when
    ''' none matches.
    ''' </summary>
    Public Shared Function GetItemByName(ByVal name As String) As GuestCategory
        Dim retVal As GuestCategory = Nothing
        Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestCategoriesTbl WHERE CategoryName = '" & EscapeQuotes(name) & "'")
            While dr.Read
                retVal = FillGuestCategoryObject(dr)
            End While
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Returns Nothing instead of an empty list when the table has no rows.
    ''' </summary>
    Public Shared Function GetItems() As GuestCategoryList
        Dim retVal As GuestCategoryList = Nothing
        Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestCategoriesTbl")
            While dr.Read
                If retVal Is Nothing Then retVal = New GuestCategoryList
                retVal.Add(FillGuestCategoryObject(dr))
            End While
        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' A null or empty category type skips the query entirely and returns Nothing.
    ''' </summary>
    Public Shared Function GetItemsByCategoryType(ByVal categoryType As String) As GuestCategoryList
        Dim retVal As GuestCategoryList = Nothing
        If Not String.IsNullOrEmpty(categoryType) Then
            Using dr As DbDataReader = _db.GetReader("SELECT * FROM GuestCategoriesTbl WHERE CatType = '" & EscapeQuotes(categoryType) & "'")
                While dr.Read
                    If retVal Is Nothing Then retVal = New GuestCategoryList
                    retVal.Add(FillGuestCategoryObject(dr))
                End While
            End Using
        End If
        Return retVal
    End Function

#End Region

#Region " private functions "

    ''' <summary>
    ''' Doubling apostrophes keeps a name such as Guest's Choice inside its literal as 'Guest''s
    ''' Choice'. Nothing passes through unchanged.
    ''' </summary>
    Private Shared Function EscapeQuotes(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Alert is the only column read as an integer, and ID is read as text. The BGColor and CatType
    ''' columns fill BackgroundColor and CategoryType.
    ''' </summary>
    Private Shared Function FillGuestCategoryObject(ByVal DataRecord As IDataRecord) As GuestCategory
        Dim retVal As New GuestCategory With {
            .ID = GetDbString(DataRecord, "ID"),
            .CategoryName = GetDbString(DataRecord, "CategoryName"),
            .BackgroundColor = GetDbString(DataRecord, "BGColor"),
            .TextColor = GetDbString(DataRecord, "TextColor"),
            .ListColor = GetDbString(DataRecord, "ListColor"),
            .Alert = GetDbInt(DataRecord, "Alert"),
            .CategoryType = GetDbString(DataRecord, "CatType")
        }
        Return retVal
    End Function

#End Region

End Class
