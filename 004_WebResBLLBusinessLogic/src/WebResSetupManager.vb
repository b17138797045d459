Imports WebRes.BO.BusinessObjects
Imports WebRes.DB.Gateway

Public Class WebResSetupManager

    ''' <summary>
    ''' Nothing when the WebResSetup table holds no row.
    ''' </summary>
    Public Shared Function GetItem() As WebResSetup
        Return WebResSetupDB.GetItem()
    End Function

    ''' <summary>
    ''' Writes the setup as a new WebResSetup row; SystemSetupManager calls it only when none exists.
    ''' </summary>
    Public Shared Function saveItem(ByVal webResSetup As WebResSetup) As Boolean
        Return WebResSetupDB.UpdateItem(webResSetup)
    End Function

End Class
