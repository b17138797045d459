''' <summary>
''' Bundles one customer's upload: the customer ID, a password field, the run date as yyyy-MM-dd
''' text, and lists of sales, receipts, occupancy and operations records. Nothing here creates the
''' lists, so callers must assign them before adding items.
''' </summary>
Public Class PhoneAppManagement
    Public Sub New(ByVal customerID As Integer, ByVal runDate As Date)
        Me.CustomerID = customerID
        Me.UploadDate = Format(runDate, "yyyy-MM-dd").ToString
    End Sub
    Public Sub New()
    End Sub
    Public Property CustomerID As Integer
    Public Property CWConnectPW As String
    Public Property UploadDate As String

    Public Property Sales As List(Of CWSale)
    Public Property Receipts As List(Of CWReceipt)
    Public Property Occupancy As List(Of CWOccupancy)
    Public Property Operations As List(Of CWOperations)

End Class
