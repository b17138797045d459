' Holds the fields of one incoming web request as mutable properties, covering stay dates, guests,
' vehicle, card payment, messages and status changes. Only two setters transform input: the card
' type turns a "vi" in any letter case into "VISA", and the expiry date loses every slash. All
' other properties keep what callers assign.
Imports System.Runtime.CompilerServices

Public Class AppWebRequest


#Region "Private Variables"
    Private _CardType As String
    Private _ExpDate As String
#End Region

#Region "Public Properties"

    Public Property RequestType As String

    Public Property Value As String

    Public Property Email As String

    Public Property CheckIn As String

    Public Property CheckOut As String

    Public Property StartDate As String

    Public Property EndDate As String

    ''' <summary>
    ''' Nullable, so an unset reservation number stays Nothing rather than reading as zero.
    ''' </summary>
    Public Property ResNum As Integer?

    Public Property VehYear As String

    Public Property VehMake As String

    Public Property VehModel As String

    Public Property VehColor As String

    Public Property VehLic As String

    Public Property VehState As String

    Public Property EstArrival As String

    Public Property PayAmount As Single

    Public Property CardType As String
        Get
            Return Me._CardType
        End Get

        Set(value As String)

            ' The value must not be Nothing because ToLower is called on it; "vi", "VI" or "Vi"
            ' become "VISA", and other codes are stored unchanged.
            If value.ToLower() = "vi" Then
                value = "VISA"
            End If

            Me._CardType = value
        End Set
    End Property

    Public Property ExpDate As String
        Get
            Return Me._ExpDate
        End Get

        Set(value As String)
            ' Every slash is removed, so "MM/YY" is stored as "MMYY"; the value must not be
            ' Nothing.
            Me._ExpDate = value.Replace("/", "")
        End Set
    End Property

    Public Property CardNum As String

    Public Property NameOnCard As String

    Public Property TransactionID As String

    Public Property Token As String

    Public Property Amount As Single

    Public Property Employee As String

    Public Property FirstName As String

    Public Property LastName As String


    Public Property GroupName As String

    Public Property Adults As Integer?

    Public Property Children As Integer?

    Public Property FreeChildren As Integer?

    Public Property Pets As Integer?

    Public Property SiteNum As String

    Public Property SiteType As String

    Public Property NeedsAttention As Integer?

    Public Property NewNotes As String

    Public Property CWConnectID As String

    Public Property ListType As String

    Public Property Sender As String

    Public Property Category As String

    Public Property Msg As String

    Public Property NewStatus As String

    Public Property Slides As Integer

    Public Property Tow As String

    ''' <summary>
    ''' Holds "N" until a caller assigns another value.
    ''' </summary>
    Public Property SaveCard As String = "N"
#End Region

End Class
