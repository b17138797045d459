''' <summary>
''' Carries setup choices for each kind of rentable space: lists of type and amenity names, per-kind
''' enabled flags, a few per-kind options, and display labels. Each label property stores whatever
''' value is set. While the stored value is empty, the label reads back a fixed default name, so
''' callers get a usable label without setting it first.
''' </summary>
Public Class RentalSpaceSetup


    ''' <summary>
    ''' None of the list properties is initialized here, so each one reads as Nothing until a caller
    ''' assigns a list.
    ''' </summary>
    Public Property SiteUnitTypes As List(Of String)
    Public Property SiteTypes As List(Of String)
    Public Property SiteAmenities As List(Of String)
    Public Property CabinTypes As List(Of String)
    Public Property CabinAmenities As List(Of String)
    Public Property BoatTypes As List(Of String)
    Public Property BoatAmenities As List(Of String)
    Public Property RoomTypes As List(Of String)
    Public Property RoomAmenities As List(Of String)
    Public Property StorageTypes As List(Of String)
    Public Property BedTypes As List(Of String)
    Public Property BedAmenities As List(Of String)

    ''' <summary>
    ''' The Boolean flags start as False, so every kind of space reads as disabled until a flag is
    ''' set.
    ''' </summary>
    Public Property CampRVEnabled As Boolean
    Public Property CabinEnabled As Boolean
    Public Property SlipEnabled As Boolean
    Public Property RoomEnabled As Boolean
    Public Property UnitEnabled As Boolean
    Public Property BedEnabled As Boolean

    Public Property BoatSlipTypes As List(Of String)
    Public Property BSPricePerFoot As Boolean
    Public Property SiteIgnoreRigInfo As Boolean
    Public Property SlipIgnoreBoatInfo As Boolean

    Private _RoomLabel As String
    Public Property RoomLabel As String
        Get
            ' In Visual Basic, comparing a string with "" also matches Nothing, so both an unset
            ' field and an empty string give the default. Whitespace-only text is returned as it
            ' is.
            If _RoomLabel = "" Then
                Return "Room"
            Else
                Return _RoomLabel
            End If

        End Get
        Set(value As String)
            ' The setter keeps the raw value, including an empty one. The default is applied only
            ' when reading, so setting "" brings the default label back.
            _RoomLabel = value
        End Set
    End Property
    Private _CampsiteLabel As String
    Public Property CampsiteLabel As String
        Get
            If _CampsiteLabel = "" Then
                Return "Campsite"
            Else
                Return _CampsiteLabel
            End If

        End Get
        Set(value As String)
            _CampsiteLabel = value
        End Set
    End Property

    Private _CabinLabel As String
    Public Property CabinLabel As String
        Get
            If _CabinLabel = "" Then
                Return "Cabin"
            Else
                Return _CabinLabel
            End If

        End Get
        Set(value As String)
            _CabinLabel = value
        End Set
    End Property

    Private _StorageLabel As String
    Public Property StorageLabel As String
        Get
            If _StorageLabel = "" Then
                Return "Storage Unit"
            Else
                Return _StorageLabel
            End If

        End Get
        Set(value As String)
            _StorageLabel = value
        End Set
    End Property

    Private _SlipLabel As String
    Public Property SlipLabel As String
        Get
            If _SlipLabel = "" Then
                Return "BoatSlip"
            Else
                Return _SlipLabel
            End If

        End Get
        Set(value As String)
            _SlipLabel = value
        End Set
    End Property

    Private _BedLabel As String
    Public Property BedLabel As String
        Get
            If _BedLabel = "" Then
                Return "Bed"
            Else
                Return _BedLabel
            End If

        End Get
        Set(value As String)
            _BedLabel = value
        End Set
    End Property

End Class
