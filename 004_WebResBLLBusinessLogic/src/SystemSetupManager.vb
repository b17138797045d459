' Loads the system setup after ensuring a WebResSetup record exists, and rejects duplicate 'how
' found out' entries.
Imports WebRes.BO.BusinessObjects
Imports WebRes.Util

Public Class SystemSetupManager

    Public Shared Function GetSystemSetup() As SystemSetup
        Dim wrSetup As WebResSetup = WebResSetupManager.GetItem
        ' A default WebResSetup is saved first when none is stored.
        If wrSetup Is Nothing Then WebResSetupManager.saveItem(New WebResSetup())
        Return DB.Gateway.SystemSetupDB.GetItem()
    End Function

    Public Shared Sub ValidateHowFoundOut(ByVal systemSetup As SystemSetup)
        Dim x As Integer

        ' Sorting in place, which reorders the caller's array, places equal entries side by side
        ' for the adjacent comparison. Example: Radio, Web, Radio sorts to Radio, Radio, Web and
        ' throws at index 0.
        Array.Sort(systemSetup.HowFoundOut)

        For x = 0 To systemSetup.HowFoundOut.GetUpperBound(0)
            If x < systemSetup.HowFoundOut.GetUpperBound(0) Then
                If systemSetup.HowFoundOut(x) = systemSetup.HowFoundOut(x + 1) Then Throw New ValidationException(BLL.BusinessLogic.Vocab.Validation.HowFoundOut.ItemNotUnique)
            End If
        Next

    End Sub

End Class
