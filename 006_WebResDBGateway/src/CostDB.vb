' Reads cost data: the tax rates in force on a given date, and a reservation's summed site
' charges. GetTaxes combines one TaxTbl row with tax names looked up in SystemTbl. GetSiteCost
' totals CampChargesTbl rows for a reservation. Both use one shared DataAccess instance.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util.Globals
Imports WebRes.DB.Database

#Region " CostDB "

Public Class CostDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

    ''' <summary>
    ''' Gets the taxes based on the given effectivity date (tax history).
    ''' </summary>
    ''' <returns>The taxes based on the given effectivity date (tax history).</returns>
    Public Shared Function GetTaxes(ByVal effectivityDate As Date) As TaxList
        Dim p_Taxes As New TaxList
        ' The #date# literal, combined with TOP 1 and a descending order, picks the latest tax row
        ' effective on or before the given date; if no such row exists, the returned list is
        ' empty.
        Using DBReader As DbDataReader = _db.GetReader("SELECT Top 1 * FROM TaxTbl Where EffectivityDate <= #" & effectivityDate.ToShortDateString() & "# Order by EffectivityDate DESC")
            Dim systemDB As New DatabaseDB
            p_Taxes = New TaxList
            While DBReader.Read
                Dim tempTax1 As New Tax
                tempTax1.ID = "Tax1"
                ' Each tax's name comes from the first SystemTbl row, while its rate comes from
                ' the TaxTbl row. Stored rates are percentages, so 7.5 becomes 0.075.
                tempTax1.Name = systemDB.GetSingleStringValue("SELECT TOP 1 * FROM SystemTbl", "Tax1")
                Dim dTax1 As Single = GetDbSingle(DBReader, "Tax1")
                dTax1 = dTax1 / 100
                tempTax1.Rate = dTax1
                p_Taxes.Add(tempTax1)
                Dim tempTax2 As New Tax
                tempTax2.ID = "Tax2"
                tempTax2.Name = systemDB.GetSingleStringValue("SELECT TOP 1 * FROM SystemTbl", "Tax2")
                Dim dTax2 As Single = GetDbSingle(DBReader, "Tax2")
                dTax2 = dTax2 / 100
                tempTax2.Rate = dTax2
                p_Taxes.Add(tempTax2)
                Dim tempTax3 As New Tax
                tempTax3.ID = "Tax3"
                tempTax3.Name = systemDB.GetSingleStringValue("SELECT TOP 1 * FROM SystemTbl", "Tax3")
                Dim dTax3 As Single = GetDbSingle(DBReader, "Tax3")
                dTax3 = dTax3 / 100
                tempTax3.Rate = dTax3
                p_Taxes.Add(tempTax3)
            End While
        End Using
        Return p_Taxes
    End Function

    ''' <summary>
    '''  Get site charge for a particular reservation
    ''' </summary>
    ''' <param name="IncludeXPerson">Boolean</param>
    Public Shared Function GetSiteCost(ByVal reservationNumber As Integer, ByVal IncludeXPerson As Boolean) _
    As Single

        Dim siteCost As Single

        Dim sSQL As String = "SELECT SUM(ExtraAdultCharge) as xAdult, SUM(ExtraChildCharge) as xChild, " & _
        "SUM(SubTotal) as campCharge FROM CampChargesTbl " & _
        "Where ResNum = " & CStr(reservationNumber) & " AND instr(RateCode,'Tax') = 0"

        Using dbReader As DbDataReader = _db.GetReader(sSQL)
            If dbReader.HasRows Then
                While dbReader.Read
                    siteCost = GetDbSingle(dbReader, "campCharge")
                    ' With campCharge 100, xAdult 10 and xChild 5, the result is 115 when
                    ' IncludeXPerson is True and 100 otherwise; if no row is read, the result
                    ' stays 0.
                    If IncludeXPerson Then
                        siteCost += GetDbSingle(dbReader, "xAdult")
                        siteCost += GetDbSingle(dbReader, "xChild")
                    End If
                End While
            End If
        End Using
        Return siteCost
    End Function

End Class
#End Region
