' Holds one guest's camping unit (size, year, plate, slide-outs, electrical service) and turns it
' into a DBParamList of column-name/value pairs for database calls. CampingUnitList is a plain
' list of these units and adds no behaviour.
Imports WebRes.Util

<Serializable()>
Public Class CampingUnit

  Public Property ID As Integer

  Public Property GuestID As Integer

  ''' <summary>
  ''' The backing field starts as an empty string, so an unset UnitType is sent as "" rather than
  ''' Nothing; PlateInfo has the same default.
  ''' </summary>
  Private _UnitType As String = ""
  Public Property UnitType As String
    Get
      Return _UnitType
    End Get
    Set(ByVal value As String)
      _UnitType = value
    End Set
  End Property

  Public Property UnitLength As Integer

  Public Property UnitWidth As Integer

  Public Property UnitYear As Integer

  Public Property PlateInfo As String = ""

  Public Property SlideOutFront As Boolean

  Public Property SlideOutRear As Boolean

  Public Property SlideOutDrivers As Boolean

  Public Property SlideOutPassenger As Boolean

  Public Property Amps As Integer

  Public Property SecondAC As Integer

  Public Property NumberOfSlideouts As Integer

  Public ReadOnly Property DBParams() As DBParamList
    Get
      Dim params As New DBParamList
      ' Several column names differ from the property names: ID goes to "RowID", and the slide-out
      ' flags go to SOF, SOR, SODS and SOPS.
      params.Add(New ColumnNameValuePair("RowID", ID))
      params.Add(New ColumnNameValuePair("GuestID", GuestID))
      params.Add(New ColumnNameValuePair("UnitType", UnitType))
      params.Add(New ColumnNameValuePair("UnitLength", UnitLength))
      params.Add(New ColumnNameValuePair("UnitWidth", UnitWidth))
      params.Add(New ColumnNameValuePair("PlateInfo", PlateInfo))
      params.Add(New ColumnNameValuePair("SOF", SlideOutFront))
      params.Add(New ColumnNameValuePair("SOR", SlideOutRear))
      params.Add(New ColumnNameValuePair("SODS", SlideOutDrivers))
      params.Add(New ColumnNameValuePair("SOPS", SlideOutPassenger))
      params.Add(New ColumnNameValuePair("Amps", Amps))
      params.Add(New ColumnNameValuePair("2ndAC", SecondAC))
      params.Add(New ColumnNameValuePair("NumSlides", NumberOfSlideouts))
      ' UnitYear is sent only when nonzero, so an unset year yields 13 pairs and a set one such as
      ' 2015 yields 14.
      If (UnitYear <> 0) Then
        params.Add(New ColumnNameValuePair("UnitYear", UnitYear))
      End If
      Return params
    End Get
  End Property

End Class

Public Class CampingUnitList
  Inherits List(Of CampingUnit)

  Public Sub New()
  End Sub

End Class
