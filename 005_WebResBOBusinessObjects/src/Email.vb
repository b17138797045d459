' Holds the parts of an outgoing message: an ID, a recipient, a subject, a body and a list of
' attachment strings.
Imports WebRes.Util


Imports WebRes.Util.DBLib


Imports System.Net.Mail

Public Class Email

    Public Property ID As String
    Public Property ToAddress As String
    Public Property Subject As String
    Public Property Attachments As List(Of String)
    Public Property Body As String

    ''' <summary>
    ''' Null and empty values both fail; a whitespace-only value passes. Body and Attachments are
    ''' never checked.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If String.IsNullOrEmpty(Me.ToAddress) Then Return False
            If String.IsNullOrEmpty(Me.Subject) Then Return False
            Return True
        End Get
    End Property
End Class
