' Sends one SMS through the Twilio REST API, putting "+" in front of both numbers so callers pass
' bare digits, and reports success as True or any exception as False.
Imports Twilio.Types
Imports Twilio
Imports Twilio.Rest.Api.V2010.Account

Public Class Utilities
    Public Function SendSMS(ByVal ToNum As String, ByVal message As String, ByVal AccountSID As String, ByVal AuthToken As String, ByVal FromNumber As String)
        Try
            FromNumber = "+" + FromNumber
            ' Find your Account Sid and Token at twilio.com/console
            TwilioClient.Init(AccountSID, AuthToken)
            Dim ToNumber As PhoneNumber = New PhoneNumber("+" + ToNum)
            Dim From As PhoneNumber = New PhoneNumber(FromNumber)
            ' The returned resource is not inspected; getting past this call without an exception
            ' is what counts as success.
            Dim message1 As MessageResource = MessageResource.Create(ToNumber, from:=From, body:=message)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
