''' <summary>
''' Describes a named rate period with start and end dates, reservation and rate type codes, and
''' flags for a free sixth or seventh day. DBParams turns these values into column-name/value pairs
''' for database calls.
''' </summary>
Public Class RatePeriod
    'Constructors
    Public Sub New()
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property StartDate As DateTime
    Public Property EndDate As DateTime
    Public Property ReservationType As String '(RES, POS)
    Public Property RateType As String '(RACK, MKT...)
    Public Property SixthDayFree As Boolean
    Public Property SeventhDayFree As Boolean

    ''' <summary>
    ''' Builds a new DBParamList on each read and always includes all eight values, ID among them.
    ''' Column names differ from property names: ID becomes RPID, ReservationType becomes ResType,
    ''' and SixthDayFree becomes 6thFree.
    ''' </summary>
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim _DBParams As New DBParamList
            _DBParams.Add(New ColumnNameValuePair("RPID", ID))
            _DBParams.Add(New ColumnNameValuePair("Name", Name))
            _DBParams.Add(New ColumnNameValuePair("Start", StartDate))
            _DBParams.Add(New ColumnNameValuePair("End", EndDate))
            _DBParams.Add(New ColumnNameValuePair("ResType", ReservationType))
            _DBParams.Add(New ColumnNameValuePair("RateType", RateType))
            _DBParams.Add(New ColumnNameValuePair("6thFree", SixthDayFree))
            _DBParams.Add(New ColumnNameValuePair("7thFree", SeventhDayFree))
            Return _DBParams
        End Get
    End Property
End Class
