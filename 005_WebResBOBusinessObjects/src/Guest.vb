' Holds one guest's contact details and cleans most string values as they are set: each is cut to
' a fixed maximum length, an empty phone input mask becomes an empty string, and a hyphenated
' State keeps only its first part. FullName, FullAddress, IsBlacklist and DBParams all read
' through the property getters, so they see the cleaned values. Members marked ScriptIgnore are
' left out when JavaScriptSerializer turns a Guest into JSON.
Imports System.Web.Script.Serialization

<Serializable()> _
Public Class Guest
    ''' <summary>
    ''' Defaults to -1, which is what DBParams sends for a guest whose ID was never assigned.
    ''' </summary>
    Private _guestID As Integer = -1
    Private _FirstName As String = ""
    ''' <summary>
    ''' Has no default, unlike its neighbours, so an unset LastName makes FullName end in a bare
    ''' trailing space.
    ''' </summary>
    Private _LastName As String
    Private _MiddleInit As String = ""
    Private _Address As String = ""
    Private _City As String = ""
    Private _State As String = ""
    Private _Country As String = ""
    Private _ZipCode As String = ""
    Private _Email As String = ""
    Private _AlternateEmail As String = ""
    Private _Phone As String = ""
    Private _CellPhone As String = ""

    Public Property GuestID() As Integer
        Get
            Return _guestID
        End Get
        Set(ByVal value As Integer)
            _guestID = value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            ' Every setter here reads value.Length first, so assigning Nothing throws. Longer
            ' input is silently cut: a 120-character name keeps its first 100.
            If value.Length > 100 Then value = value.Substring(0, 100)
            _FirstName = value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            If value.Length > 25 Then value = value.Substring(0, 25)
            _LastName = value
        End Set
    End Property

    <ScriptIgnore()> _
    Public ReadOnly Property FullName() As String
        Get
            Return FirstName & " " & LastName
        End Get
    End Property

    Public Property MiddleInit() As String
        Get
            Return _MiddleInit
        End Get
        Set(ByVal value As String)
            If value.Length > 5 Then value = value.Substring(0, 5)
            _MiddleInit = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then value = value.Substring(0, 100)
            _Address = value
        End Set
    End Property
    Public Property Address2() As String

    Public Property City() As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then value = value.Substring(0, 50)
            _City = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return _State
        End Get
        Set(ByVal value As String)
            ' Keeps only the text before the first hyphen, then at most 4 characters, so "TX-2"
            ' becomes "TX" and "Texas" becomes "Texa".
            If value.Contains("-") Then
                'It has a sequence .. it can be a tracking state
                Dim p As String() = value.Split("-".ToCharArray)
                value = p(0)
            End If
            If value.Length > 4 Then _State = value.Substring(0, 4) Else _State = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then value = value.Substring(0, 50)
            _Country = value
        End Set
    End Property

    Public Property ZipCode() As String
        Get
            Return _ZipCode
        End Get
        Set(ByVal value As String)
            If value.Length > 15 Then value = value.Substring(0, 15)
            _ZipCode = value
        End Set
    End Property

    Public Property Email() As String
        Get
            ' Falls back to the alternate address when the primary is Nothing or empty, so reading
            ' Email can return AlternateEmail's value.
            If String.IsNullOrEmpty(_Email) Then
                Return _AlternateEmail
            Else
                Return _Email
            End If
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then value = value.Substring(0, 50)
            _Email = value
        End Set
    End Property

    Public Property AlternateEmail() As String
        Get
            Return _AlternateEmail
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then value = value.Substring(0, 50)
            _AlternateEmail = value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal value As String)
            ' An untouched input mask is stored as empty. The match is exact, so a partly filled
            ' mask is kept as typed.
            If value = "(___) ___-____" Then value = ""
            If value.Length > 25 Then value = value.Substring(0, 25)
            _Phone = value
        End Set
    End Property

    Public Property CellPhone() As String
        Get
            Return _CellPhone
        End Get
        Set(ByVal value As String)
            ' Same exact mask check as Phone.
            If value = "(___) ___-____" Then value = ""
            If value.Length > 25 Then value = value.Substring(0, 25)
            _CellPhone = value
        End Set
    End Property

    <ScriptIgnore()> _
    Public ReadOnly Property FullAddress As String
        Get
            ' Built only to test for emptiness: with Address, City, State and ZipCode all empty it
            ' is "  ,  ", which trims to ",".
            Dim t As String = Address & " " & City & ", " & State & " " & ZipCode
            If t.Trim = "," Then Return ""
            ' Otherwise returns two lines joined by CR LF. Empty parts still keep their
            ' separators, so a missing Address gives a blank first line.
            Return Address & vbCrLf & City & ", " & State & " " & ZipCode
        End Get
    End Property

    <ScriptIgnore()> _
    Public Property GuestCategories As String
    <ScriptIgnore()> _
    Public ReadOnly Property IsBlacklist() As Boolean
        Get
            ' Case-insensitive substring test. GuestCategories has no default, so reading this
            ' before it is set throws.
            Return GuestCategories.ToLower.Contains("black list")
        End Get
    End Property

    <ScriptIgnore()> _
    Public Property Discount As String = ""

    <ScriptIgnore()> _
    Public Property DiscountMembershipID As String = ""

    <ScriptIgnore()> _
    Public Property StayHistory As StayHistoryList
    <ScriptIgnore()> _
    Public Property Notes As String = ""

    <ScriptIgnore()> _
    Public ReadOnly Property DBParams As DBParamList
        Get
            ' MiddleInit, Address2 and CellPhone are not among the pairs added here.
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("GuestID", GuestID))
            p.Add(New ColumnNameValuePair("LastName", LastName))
            p.Add(New ColumnNameValuePair("FirstName", FirstName))
            p.Add(New ColumnNameValuePair("Address", Address))
            p.Add(New ColumnNameValuePair("City", City))
            p.Add(New ColumnNameValuePair("State", State))
            p.Add(New ColumnNameValuePair("ZipCode", ZipCode))
            p.Add(New ColumnNameValuePair("Country", Country))
            p.Add(New ColumnNameValuePair("Phone", Phone))
            ' Goes through the Email getter, so with an empty primary the "Email" column receives
            ' the alternate address, which "AltEmail" then repeats.
            p.Add(New ColumnNameValuePair("Email", Me.Email))
            p.Add(New ColumnNameValuePair("AltEmail", AlternateEmail))
            p.Add(New ColumnNameValuePair("Notes", Notes))
            p.Add(New ColumnNameValuePair("DiscountName", Discount))
            p.Add(New ColumnNameValuePair("DiscountNumber", DiscountMembershipID))
            Return p
        End Get
    End Property
End Class
