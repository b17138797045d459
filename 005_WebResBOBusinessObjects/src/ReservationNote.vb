''' <summary>
''' Accumulates a reservation's note text, newest entry first, and can be serialized. Each AddNote
''' call can prefix the current date and time, then puts the new text above the earlier text on a
''' new line. DBParams exposes the reservation number and the full note text for database calls.
''' </summary>
<Serializable()> _
Public Class ReservationNote
    Private _ReservationNumber As Integer
    Private _Note As String
    Public Sub New(ByVal note As String)
        _Note = ""
        Me.AddNote(note, False)
    End Sub
    Public Sub New(ByVal note As String, ByVal excludeTimeStamp As Boolean)
        _Note = ""
        Me.AddNote(note, excludeTimeStamp)
    End Sub
    Public Sub New()
        _Note = ""
    End Sub
    Public Property ReservationNumber() As Integer
        Get
            Return _ReservationNumber
        End Get
        Set(ByVal value As Integer)
            _ReservationNumber = value
        End Set
    End Property

    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal value As String)
            _Note = value
        End Set
    End Property

    Public Sub AddNote(ByVal note As String)
        Me.AddNote(note, False)
    End Sub
    ''' <summary>
    ''' Example: if _Note is "A", AddNote("B", True) makes _Note "B", a line break, then "A".
    ''' Without excludeTimeStamp, "B" is first prefixed with Now and a space.
    ''' </summary>
    Public Sub AddNote(ByVal note As String, ByVal excludeTimeStamp As Boolean)
        If Not excludeTimeStamp Then
            note = Now & " " & note
        End If
        If String.IsNullOrEmpty(_Note) Then
            _Note = note
        Else
            _Note = note & vbNewLine & _Note
        End If
    End Sub
    Public ReadOnly Property DBParams() As DBParamList
        Get
            Dim _DBParams As New DBParamList
            _DBParams.Add(New ColumnNameValuePair("ResNum", ReservationNumber))
            _DBParams.Add(New ColumnNameValuePair("Notes", Note))
            Return _DBParams
        End Get
    End Property
End Class
