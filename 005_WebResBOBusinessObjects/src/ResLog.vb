''' <summary>
''' Records one reservation log entry: reservation number, timestamp, employee, description, amount
''' and balance. Every constructor sets ID to -1 and the employee to WebReservation. The argument
''' constructors then call LoadParams to fill the rest, which replaces the employee only when a
''' non-empty name is passed. DBParams converts the entry into column-name/value pairs.
''' </summary>
Public Class ResLog
    Public Sub New()
        ID = -1
        Employee = "WebReservation"
        Balance = 0
        Me.DateTime = Now
    End Sub
    Public Sub New(ByVal reservationNumber As Integer, ByVal description As String, ByVal amount As Single, ByVal balance As Single)
        ID = -1
        Employee = "WebReservation"
        Me.Balance = 0
        LoadParams(reservationNumber, description, amount, balance, "")
    End Sub
    Public Sub New(ByVal reservationNumber As Integer, ByVal description As String, ByVal amount As Single, ByVal balance As Single, ByVal Employee As String)
        ID = -1
        Me.Employee = "WebReservation"
        Me.Balance = 0
        LoadParams(reservationNumber, description, amount, balance, Employee)
    End Sub
    ''' <summary>
    ''' Stamps the entry with the current time and copies the arguments in. A null or empty employee
    ''' leaves the WebReservation default in place; the four-argument constructor always passes an
    ''' empty one.
    ''' </summary>
    Private Sub LoadParams(ByVal reservationNumber As Integer, ByVal description As String, ByVal amount As Single, ByVal balance As Single, ByVal Employee As String)
        Me.DateTime = Now
        Me.ReservationNumber = reservationNumber
        Me.Description = description
        Me.Amount = amount
        Me.Balance = balance
        If Not String.IsNullOrEmpty(Employee) Then
            Me.Employee = Employee
        End If
    End Sub

    Public Property ID As Integer
    Public Property ReservationNumber As Integer
    Public Property DateTime As Date
    Public Property Employee As String
    Public Property Description As String
    Public Property Amount As Single
    Public Property Balance As Single

    Public ReadOnly Property DBParams() As DBParamList
        Get
            Dim _DBParams As New DBParamList()
            _DBParams.Add(New ColumnNameValuePair("ResNum", ReservationNumber))
            ' The timestamp is sent as an OLE Automation date, a Double with whole days before the
            ' point and the time of day as the fraction, so noon adds .5.
            _DBParams.Add(New ColumnNameValuePair("Date", Me.DateTime.ToOADate))
            _DBParams.Add(New ColumnNameValuePair("Employee", Employee))
            _DBParams.Add(New ColumnNameValuePair("Description", Description))
            _DBParams.Add(New ColumnNameValuePair("Amount", Amount))
            _DBParams.Add(New ColumnNameValuePair("Balance", Balance))
            ' ID -1 marks an entry that has no row yet. RowID is sent only once a real row ID has
            ' been assigned.
            If Not ID = -1 Then
                _DBParams.Add(New ColumnNameValuePair("RowID", ID))
            End If
            Return _DBParams
        End Get
    End Property
End Class
