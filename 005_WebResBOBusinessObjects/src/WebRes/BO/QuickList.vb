' Bundles a named list query with its field names and derives a row-count query by wrapping the
' stored SQL in a subquery.
Imports WebRes.BO.BusinessObjects
Namespace Global.WebRes.BO
Public Class QuickList
    Property ListName As String
    Property ListFields As List(Of String)
    Property ListSQL As String
    ''' <summary>
    ''' Recomputed on each read, so it follows any later change to ListSQL.
    ''' </summary>
    ReadOnly Property CountSQL As String
        Get
            Return "SELECT COUNT(*) as CountVal FROM (" & ListSQL & ") AS CountTable"
        End Get
    End Property
    Sub New(Name As String, Fields As List(Of String), Query As String)
        ListName = Name
        ListFields = Fields
        ListSQL = Query
    End Sub
End Class
End Namespace
