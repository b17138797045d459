''' <summary>
''' Holds ordered column name/value pairs that the business objects fill to supply database
''' parameters.
''' </summary>
Public Class DBParamList
    Inherits List(Of ColumnNameValuePair)

End Class

Public Class ColumnNameValuePair
    Public ColumnName As String = ""
    Public ColumnValue As Object = Nothing

    Public Sub New(name As String, value As Object)
        ColumnName = name
        ColumnValue = value
    End Sub
End Class
