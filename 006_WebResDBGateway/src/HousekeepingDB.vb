' Reads and updates the housekeeping status of sites in SiteTbl. GetItems picks the sites needing
' attention on a date and adds each one's next check-in, and FillHKObject turns each row into a
' HousekeepingItem. UpdateItem writes a new status back. All calls share one DataAccess held in a
' Shared field.
Imports System.Data.Common
Imports System.Globalization
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

Public Class HousekeepingDB
    Inherits BaseDB
    Private Shared ReadOnly _db As New DataAccess

    Public Shared Function UpdateItem(housekeepingItem As HousekeepingItem) As Boolean

        Try
            Dim tmpDB As New DatabaseDB
            _db.BeginTransaction()

            ' A site is identified by SiteNum and SiteType together, so only rows matching that
            ' pair change.
            _db.ExecuteNonQuery("Update SiteTbl Set HKStatus = '" & Replace(housekeepingItem.Status, "'", "''") & "' WHERE SiteNum = '" & Replace(housekeepingItem.SiteNumber, "'", "''") & "' AND SiteType = '" & Replace(housekeepingItem.SiteType, "'", "''") & "'")
            _db.CommitTransaction()
            Return True
        Catch ex As Exception
            _db.RollbackTransaction()
            Throw ex
        End Try

    End Function

    Public Shared Function GetItems(searchDate As String) As List(Of HousekeepingItem)
        Dim items As New List(Of HousekeepingItem)
        Dim dateLiteral As String = ToDateLiteral(searchDate)
        ' Selects every Dirty site, plus Clean-Occ sites whose number and type, joined together,
        ' match a reservation checking out on the date. NextDate is the earliest check-in on or
        ' after the date for the same site and type.
        Dim query As String = "Select a.SiteNum, a.SiteType, a.HKStatus, (Select Top 1 c.checkin FROM ReservTbl c WHERE c.SIteNum = a.SiteNum And c.ResType = a.SiteType And CheckIn >= " & dateLiteral & " Order by c.CheckIn Asc) As NextDate From SiteTbl a Where a.HKStatus = 'Dirty' or (a.HKStatus = 'Clean-Occ' AND a.SiteNum & a.SIteType in (Select b.SiteNum & b.Restype as data from ReservTbl b WHERE b.CheckOut = " & dateLiteral & "))"

        Using dr As DbDataReader = _db.GetReader(query)

            If dr.HasRows Then
                While dr.Read
                    items.Add(FillHKObject(dr))
                End While
            End If

        End Using

        Return items
    End Function

    Private Shared Function FillHKObject(DataRecord As IDataRecord) As HousekeepingItem
        Dim info As New HousekeepingItem

        info.SiteNumber = GetDbString(DataRecord, "SiteNum")
        info.SiteType = GetDbString(DataRecord, "SiteType")
        info.Status = GetDbString(DataRecord, "HKStatus")

        Dim tmpDate As New DateTime?()
        tmpDate = GetDbDate(DataRecord, "NextDate")
        ' A Nothing date makes this comparison Nothing, which If treats as False, so a missing
        ' date shows No Reservations, as does the default midnight value. sortableDate keeps the
        ' raw value for sorting.
        If tmpDate <> #12:00:00 AM# Then
            info.sortableDate = tmpDate
            info.NextReservationDate = Format(tmpDate, "MM/dd/yyyy").ToString
        Else
            info.NextReservationDate = "No Reservations"
        End If
        Return info
    End Function

    Private Shared Function ToDateLiteral(value As String) As String
        ' Parsing uses the invariant culture and throws on unparseable text. Quoted separators
        ' keep slashes and colons literal under any culture, and the # marks make it a date
        ' literal in the query.
        Dim parsed As DateTime = DateTime.Parse(value, CultureInfo.InvariantCulture)
        Return "#" & parsed.ToString("MM'/'dd'/'yyyy HH':'mm':'ss", CultureInfo.InvariantCulture) & "#"
    End Function

End Class
