''' <summary>
''' Holds a flat set of attributes for one site (identity, type, utility hookups, access, amenities,
''' location, size limits, occupancy and pet settings) as plain data with no behaviour of its own.
''' </summary>
Public Class SiteReducedProps
    Public Property SiteNumber As String
    Public Property SiteType As String
    Public Property UnitType As String
    Public Property HookUpElectric As Boolean
    Public Property Amps As String
    Public Property HookUpWater As Boolean
    Public Property HookUpSewer As Boolean
    Public Property HookupCable As Boolean
    Public Property HookupPhone As Boolean
    Public Property SiteAccess As Util.Globals.ENUMS.SiteAccess
    Public Property AccessTypes As String
    Public Property Amenities As String
    Public Property Location As String
    Public Property StandardOccupancy As Integer
    Public Property MaxLength As Single
    Public Property MaxWidth As Single
    Public Property Height As Single
    ''' <summary>
    ''' NoPets and NoSmoking are integers rather than booleans, so callers must compare them as
    ''' numbers, unlike the hookup flags above.
    ''' </summary>
    Public Property NoPets As Integer
    Public Property NoSmoking As Integer
    Public Property StdOccupChild As Integer
    Public Property PetRate As Single

End Class
