''' <summary>
''' Holds the financial totals of one reservation account and turns them into named database
''' parameters. The list class below collects these records and totals their ARBalance values.
''' DBParams pairs each of the eleven properties with a column name spelled the same as the
''' property.
''' </summary>
Public Class ResFinancialInfo

    Public Property ResAcctNum                           As Integer
    Public Property RecordType                           As String
    Public Property RSCharges                            As Decimal
    Public Property TotalDebits                          As Decimal
    Public Property Payments                             As Decimal
    Public Property Balance                              As Decimal
    Public Property AccruedFees                          As Decimal
    Public Property ResStatus                            As String
    Public Property LiabilityBalance                     As Decimal
    Public Property ARBalance                            As Decimal
    Public Property UserID As String


    Public ReadOnly Property DBParams() As DBParamList
        Get
            ' A new list is built on every read, so it reflects the property values at that
            ' moment.
            Dim p As New DBParamList
            p.Add(New ColumnNameValuePair("ResAcctNum", Me.ResAcctNum))
            p.Add(New ColumnNameValuePair("RecordType", Me.RecordType))
            p.Add(New ColumnNameValuePair("RSCharges", Me.RSCharges))
            p.Add(New ColumnNameValuePair("TotalDebits", Me.TotalDebits))
            p.Add(New ColumnNameValuePair("Payments", Me.Payments))
            p.Add(New ColumnNameValuePair("Balance", Me.Balance))
            p.Add(New ColumnNameValuePair("AccruedFees", Me.AccruedFees))
            p.Add(New ColumnNameValuePair("ResStatus", Me.ResStatus))
            p.Add(New ColumnNameValuePair("LiabilityBalance", Me.LiabilityBalance))
            p.Add(New ColumnNameValuePair("ARBalance", Me.ARBalance))
            p.Add(New ColumnNameValuePair("UserID", Me.UserID))
            Return p
        End Get
    End Property

End Class

Public Class ResFinancialInfoList
    Inherits List(Of ResFinancialInfo)

    Public Function GetARBalance() As Single
        ' Each Decimal ARBalance is added into a Single running total, and an empty list returns
        ' 0. For example, balances of 10.50 and -4.25 sum to 6.25.
        Dim sum As Single = 0
        For Each item As ResFinancialInfo In Me
            sum = sum + item.ARBalance
        Next
        Return sum
    End Function

End Class
