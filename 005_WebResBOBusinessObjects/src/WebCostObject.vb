''' <summary>
''' ******************************************************************************************************
''' Represents a quote that is specific to Web Reservations
''' </summary>
<Serializable()> Public Class WebCostObject
    Implements ICloneable

    Public Property ReservationNumber As Integer

    Public Property ID As Integer

    Public Property BillingReservationNumber As Integer

    'Free text field for GL Item Name or UDF field 
    Public Property Description As String

    '<Site Number> or <Vehicle License Plate>
    Public Property SiteNumber As String

    '<Start Time> - <End Time> (time is formatted as h:mm am/pm)
    Public Property DateRange As String

    'Amount/# of something purchased
    '<Site 1> <Site 2> or <Person 1> <Person 2>...
    Public Property Quantity As String

    ''' <summary>
    ''' Single, like Subtotal, so decimal amounts such as 0.10 are not stored exactly and sums
    ''' of many lines can drift.
    ''' </summary>
    Public Property Rate As Single


    '(Quantity) x (Rate) x (Nights) => "(2) @ $20.00/Night x 3 Nights"
    '(Quantity) x (Rate) => "(2) @ $20.00/Person"
    '(Quantity) x (Rate) x (Nights) x (Interval) => "1 @ (Hourly $40.00 Rate) x 2 Hours"
    Public Property Interval As String

    ''' <summary>
    ''' Stored as given. Nothing in this class keeps it equal to Quantity times Rate, and
    ''' Quantity is free text, not a number.
    ''' </summary>
    Public Property Subtotal As Single

    ''' <summary>
    ''' Returns Object, so callers cast the copy back to WebCostObject.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Every field is a value type or an immutable string, so a member-wise copy is a full copy
        Return Me.MemberwiseClone()
    End Function

End Class

Public Class WebCostObjectList
    Inherits List(Of WebCostObject)
End Class
