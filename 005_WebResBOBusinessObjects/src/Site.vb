' Site holds one rentable site's fixed attributes (hookups, bedding, rates and adders, size
' limits, taxes, web hold window) as a serializable, cloneable value. Its DBParams property turns
' those properties into column/value pairs for a database call. Hookups and AcceptsAmps derive a
' display label and an amperage check from the same hookup fields. SiteList finds the first site
' in a list that matches a site number and site type.
Imports WebRes.Util.Globals
Imports System.Web.Script.Serialization

<Serializable()> _
Public Class Site
    Implements ICloneable

    Public Property SiteNumber As String
    Public Property SiteType As String
    Public Property UnitType As String
    Public Property HookUpElectric As Boolean
    Public Property Amps As String
    Public Property HookUpWater As Boolean
    Public Property HookUpSewer As Boolean
    Public Property HookupCable As Boolean
    Public Property HookupPhone As Boolean
    Public Property SiteAccess As ENUMS.SiteAccess
    Public Property AccessTypes As String
    Public Property Amenities As String
    Public Property BedRooms As Integer
    Public Property Baths As Integer
    Public Property TotalRooms As Integer
    Public Property NumSleeps As Integer
    Public Property BunkBeds As Integer
    Public Property KingBeds As Integer
    Public Property QueenBeds As Integer
    Public Property FullBeds As Integer
    Public Property SingleBeds As Integer
    Public Property Location As String
    Public Property StandardOccupancy As Integer
    Public Property xChild As Single
    Public Property xAdult As Single
    Public Property AnnualRate As Single
    Public Property HolAdder As Single
    Public Property WEAdder As Single
    Public Property MaxLength As Single
    Public Property MinLength As Single
    Public Property MaxWidth As Single
    Public Property Height As Single
    Public Property NoPets As Integer
    Public Property NoSmoking As Integer
    Public Property Tax1 As Integer
    Public Property Tax2 As Integer
    Public Property Tax3 As Integer
    Public Property Notes As String
    Public Property Order As Integer
    Public Property Letter As String
    Public Property Number As Integer
    Public Property Image As String
    Public Property WebUnAvail As Boolean
    Public Property WebUnAvailStart As DateTime
    Public Property WebUnAvailEnd As DateTime
    Public Property StdOccupChild As Integer
    Public Property PetRate As Single
    Public Property SimultaneousRes As Boolean
    Public Property AllowMultipleGroups As Boolean
    Public Property AmpAdder30 As Single
    Public Property AmpAdder50 As Single
    Public Property NumSimultaneousRes As Integer
    Public Property HolAdder2 As Single
    ''' <summary>
    ''' This is the only property with an initial value, so it starts as an empty string; the other
    ''' strings start as Nothing until set.
    ''' </summary>
    Public Property AdditionalDetails As String = ""
    Public Property MaxOccupancy As Integer
    Public Property CleanFee As String

    ''' <summary>
    ''' ScriptIgnore keeps JavaScriptSerializer from writing this property, so the parameter list
    ''' never appears in JSON output.
    ''' </summary>
    <ScriptIgnore()> _
    Public ReadOnly Property DBParams As DBParamList
        Get
            ' A new list is built on each read. Several column names differ from the property
            ' names (SiteNumber goes to SiteNum, WebUnAvail to WebHold, MaxOccupancy to MaxOccup),
            ' so renaming a property does not change its column.
            Dim params As New DBParamList
            params.Add(New ColumnNameValuePair("SiteNum", SiteNumber))
            params.Add(New ColumnNameValuePair("SiteType", SiteType))
            params.Add(New ColumnNameValuePair("UnitType", UnitType))
            params.Add(New ColumnNameValuePair("HookupElec", HookUpElectric))
            params.Add(New ColumnNameValuePair("HookupElecAmps", Amps))
            params.Add(New ColumnNameValuePair("HookupWater", HookUpWater))
            params.Add(New ColumnNameValuePair("HookupSewer", HookUpSewer))
            params.Add(New ColumnNameValuePair("HookupCable", HookupCable))
            params.Add(New ColumnNameValuePair("HookupPhone", HookupPhone))
            ' The SiteAccess enum value is passed as it is and is not converted to a number or
            ' text first.
            params.Add(New ColumnNameValuePair("SiteAccess", SiteAccess))
            params.Add(New ColumnNameValuePair("AccessTypes", AccessTypes))
            params.Add(New ColumnNameValuePair("Amenities", Amenities))
            params.Add(New ColumnNameValuePair("BedRooms", BedRooms))
            params.Add(New ColumnNameValuePair("Baths", Baths))
            params.Add(New ColumnNameValuePair("TotalRooms", TotalRooms))
            params.Add(New ColumnNameValuePair("NumSleeps", NumSleeps))
            params.Add(New ColumnNameValuePair("BunkBeds", BunkBeds))
            params.Add(New ColumnNameValuePair("KingBeds", KingBeds))
            params.Add(New ColumnNameValuePair("QueenBeds", QueenBeds))
            params.Add(New ColumnNameValuePair("FullBeds", FullBeds))
            params.Add(New ColumnNameValuePair("SingleBeds", SingleBeds))
            params.Add(New ColumnNameValuePair("Location", Location))
            params.Add(New ColumnNameValuePair("StdOccup", StandardOccupancy))
            params.Add(New ColumnNameValuePair("xChild", xChild))
            params.Add(New ColumnNameValuePair("xAdult", xAdult))
            params.Add(New ColumnNameValuePair("AnnualRate", AnnualRate))
            params.Add(New ColumnNameValuePair("HolAdder", HolAdder))
            params.Add(New ColumnNameValuePair("WEAdder", WEAdder))
            params.Add(New ColumnNameValuePair("MaxLength", MaxLength))
            params.Add(New ColumnNameValuePair("MaxWidth", MaxWidth))
            params.Add(New ColumnNameValuePair("Height", Height))
            params.Add(New ColumnNameValuePair("NoPets", NoPets))
            params.Add(New ColumnNameValuePair("NoSmoking", NoSmoking))
            params.Add(New ColumnNameValuePair("Tax1", Tax1))
            params.Add(New ColumnNameValuePair("Tax2", Tax2))
            params.Add(New ColumnNameValuePair("Tax3", Tax3))
            params.Add(New ColumnNameValuePair("Notes", Notes))
            params.Add(New ColumnNameValuePair("Order", Order))
            params.Add(New ColumnNameValuePair("Letter", Letter))
            params.Add(New ColumnNameValuePair("Number", Number))
            params.Add(New ColumnNameValuePair("Image", Image))
            params.Add(New ColumnNameValuePair("WebHold", WebUnAvail))
            params.Add(New ColumnNameValuePair("WebHoldStart", WebUnAvailStart))
            params.Add(New ColumnNameValuePair("WebHoldEnd", WebUnAvailEnd))
            params.Add(New ColumnNameValuePair("StdOccupChild", StdOccupChild))
            params.Add(New ColumnNameValuePair("PetRate", PetRate))
            params.Add(New ColumnNameValuePair("SimultaneousRes", SimultaneousRes))
            params.Add(New ColumnNameValuePair("AllowMultipleGroups", AllowMultipleGroups))
            params.Add(New ColumnNameValuePair("AmpAdder30", AmpAdder30))
            params.Add(New ColumnNameValuePair("AmpAdder50", AmpAdder50))
            params.Add(New ColumnNameValuePair("NumSimultaneousRes", NumSimultaneousRes))
            params.Add(New ColumnNameValuePair("HolAdder2", HolAdder2))
            params.Add(New ColumnNameValuePair("MaxOccup", MaxOccupancy))
            params.Add(New ColumnNameValuePair("CleanFee", CleanFee))
            Return params
        End Get
    End Property

    ''' <summary>
    ''' Builds a comma-separated hookup label. With electric set, Amps "30/50", water and sewer, it
    ''' yields "30/50 Amp Elec, Water, Sewer". Phone is not shown.
    ''' </summary>
    Public ReadOnly Property Hookups As String
        Get
            Dim strRetVal As String = ""
            If HookUpElectric Then
                ' When Amps is empty or "0", the label falls back to plain "Elec" with no
                ' amperage.
                If Not String.IsNullOrEmpty(Amps) AndAlso Amps <> "0" Then
                    strRetVal &= Amps & " Amp Elec, "
                Else
                    strRetVal &= "Elec, "
                End If
            End If
            If HookUpWater Then strRetVal &= "Water, "
            If HookUpSewer Then strRetVal &= "Sewer, "
            ' Cable is added with no trailing separator, so it can only end the list.
            If HookupCable Then strRetVal &= "Cable"

            ' Trim must run first so the trailing space is removed and TrimEnd can then reach the
            ' last comma.
            strRetVal = strRetVal.Trim
            strRetVal = strRetVal.TrimEnd(",".ToCharArray)

            ' When no hookup flag is set, the label is "None" rather than an empty string.
            If String.IsNullOrEmpty(strRetVal) Then strRetVal = "None"

            Return strRetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the requested amperage is at least one of the slash-separated values in
    ''' Amps. With Amps "30/50", 40 passes because it is not below 30, while 20 fails both values.
    ''' Empty segments are skipped, so an empty Amps gives False. A segment that is not numeric
    ''' makes CInt throw.
    ''' </summary>
    Public Function AcceptsAmps(amperage As Integer) As Boolean
        For Each amp As String In Split(Amps, "/")
            If Not String.IsNullOrEmpty(amp) Then
                If Not amperage < CInt(amp.Trim) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Every property is a string, an enum or a value type,
    ''' so changing a property on the clone leaves the original unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class

''' <summary>
''' A plain List of Site with an added lookup by the two fields that identify a site here.
''' </summary>
Public Class SiteList
    Inherits List(Of Site)
    Public Function GetItem(ID As String, Type As String) As Site
        For Each itm In Me
            ' Both the number and the type must match. VB's And evaluates both comparisons. The
            ' first match in list order is returned, and Nothing is returned when no site matches.
            If itm.SiteNumber = ID And itm.SiteType = Type Then
                Return itm
            End If
        Next
        Return Nothing
    End Function
End Class
