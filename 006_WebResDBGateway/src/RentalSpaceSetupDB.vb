Imports System.Data.Common
Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Database

''' <summary>
''' Gateway for the RentalSpaceSetup table: the park's own names for its kinds of rental space.
''' </summary>
Public Class RentalSpaceSetupDB
    Inherits BaseDB

    ''' <summary>
    ''' The labels of the first row. With no row, or an empty label, RentalSpaceSetup gives its
    ''' built-in label, so the result is never Nothing.
    ''' </summary>
    Public Shared Function GetItem() As RentalSpaceSetup
        Dim retItem As New RentalSpaceSetup
        Dim dataAccess As New DataAccess
        Using dbReader As DbDataReader = dataAccess.GetReader("SELECT TOP 1 * FROM RentalSpaceSetup")
            If dbReader.Read Then
                retItem.CampsiteLabel = GetDbString(dbReader, "CampsiteLabel")
                retItem.CabinLabel = GetDbString(dbReader, "CabinLabel")
                retItem.SlipLabel = GetDbString(dbReader, "SlipLabel")
                retItem.RoomLabel = GetDbString(dbReader, "RoomLabel")
                retItem.StorageLabel = GetDbString(dbReader, "StorageLabel")
                retItem.BedLabel = GetDbString(dbReader, "BedLabel")
            End If
        End Using
        Return retItem
    End Function

End Class
