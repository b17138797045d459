' Holds a staff member's name, code and access level. DBParams packs these as column-name/value
' pairs, and the level is passed through Tools.AccessLevelToString rather than as the enum.
Imports WebRes.Util.Globals

Public Class Employee
    Property RowID As Integer = -1
    Property Name As String
    Property AccessCode As String
    Property AccessLevel As ENUMS.UserAccess = ENUMS.UserAccess.NoAccess

    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("RowID", RowID))
            p.Add(New ColumnNameValuePair("Employee Name", Name))
            p.Add(New ColumnNameValuePair("Employee Code", AccessCode))
            p.Add(New ColumnNameValuePair("Access Level", Tools.AccessLevelToString(AccessLevel)))
            Return p
        End Get
    End Property
End Class
