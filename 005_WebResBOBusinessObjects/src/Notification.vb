' Holds one notification with sender, message, category and status. Both constructors give it a
' new GUID string as ID, the current local time and the status "New". DBParams turns it into
' column/value pairs for a database call.
Imports System.Web.Script.Serialization
Imports WebRes.Util

Public Class Notification
    Public Sub New()
        Status = "New"
        ID = Guid.NewGuid.ToString
        DateTimeStamp = Now
    End Sub
    Public Sub New(ByVal Sender As String,
            ByVal message As String,
            ByVal category As String)

        Status = "New"
        ID = Guid.NewGuid.ToString
        DateTimeStamp = Now
        Me.Sender = Sender
        Me.Message = message
        Me.Category = category
        Status = "New"
    End Sub
    Public Property ID As String
    Public Property DateTimeStamp As DateTime
    Public Property Sender As String
    Public Property Message As String
    Public Property Category As String
    Public Property Status As String
    ''' <summary>
    ''' Left out of JavaScriptSerializer output, so JSON carries only the data fields.
    ''' </summary>
    <ScriptIgnore()>
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim lParams As New DBParamList()
            lParams.Add(New ColumnNameValuePair("ID", ID))
            ' Takes the clock reading at the moment DBParams is read, not the DateTimeStamp
            ' property.
            lParams.Add(New ColumnNameValuePair("DateTimeStamp", Now.ToString))
            lParams.Add(New ColumnNameValuePair("Sender", Sender))
            ' Message is stored under the column name "Notification".
            lParams.Add(New ColumnNameValuePair("Notification", Message))
            lParams.Add(New ColumnNameValuePair("Category", Category))
            lParams.Add(New ColumnNameValuePair("Status", Status))
            Return lParams
        End Get
    End Property
End Class
