''' <summary>
''' Saves a list of reservation financial records through the gateway and returns True once the call
''' completes. If any exception is thrown, it returns False and the exception is discarded.
''' </summary>
Public Class ResFinancialInfoManager
    Public Shared Function SaveItems(ByVal rfiList As BO.BusinessObjects.ResFinancialInfoList) As Boolean
        Dim success As Boolean

        Try

            DB.Gateway.ResFinancialInfoDB.SaveItems(rfiList)
            success = True

        Catch ex As Exception
            success = False
        End Try

        Return success
    End Function

End Class
