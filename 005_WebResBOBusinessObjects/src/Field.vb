''' <summary>
''' Pairs a field's name with its type, both held as plain strings.
''' </summary>
Public Class Field
    Property FieldName As String
    Property FieldType As String
End Class
