' Saves notifications only after a local check, so invalid input returns False without reaching
' NotificationDB.
Imports WebRes.DB.Gateway
Imports WebRes.BO.BusinessObjects

Public Class NotificationManager

    Public Shared Function SaveNotification(ByVal notification As Notification) As Boolean

        If Validation(notification) Then
            Return NotificationDB.SaveItem(notification)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rejects a null notification, an empty Message, or an empty Sender. Each of these returns
    ''' False instead of throwing.
    ''' </summary>
    Private Shared Function Validation(ByVal notification As Notification) As Boolean
        If notification Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(notification.Message) Then
            Return False
        End If

        If String.IsNullOrEmpty(notification.Sender) Then
            Return False
        End If

        Return True
    End Function

End Class
