''' <summary>
''' Stores identified, sectioned text settings and builds database parameters from them;
''' systemDataList looks entries up by ID with a linear scan, returning either the first match's
''' Data or the whole entry.
''' </summary>
Public Class SystemData
    Public Property ID As String
    Public Property DateModified As Date
    Public Property Section As String
    ''' <summary>
    ''' The parameterless constructor leaves Data and BigData empty rather than Nothing.
    ''' </summary>
    Public Property Data As String = ""
    Public Property BigData As String = ""

    Public Sub New()
    End Sub
    Public Sub New(ByVal ID As String, ByVal Section As String, ByVal data As String)
        Me.ID = ID
        Me.Section = Section
        Me.Data = data

    End Sub
    ''' <summary>
    ''' ScriptIgnore keeps this parameter list out of JavaScriptSerializer output.
    ''' </summary>
    <System.Web.Script.Serialization.ScriptIgnore()>
    Public ReadOnly Property DBParams As DBParamList
        Get
            Dim SP_Params As New DBParamList

            SP_Params.Add(New ColumnNameValuePair("ID", Me.ID))
            SP_Params.Add(New ColumnNameValuePair("DateModified", Me.DateModified))
            SP_Params.Add(New ColumnNameValuePair("Section", Me.Section))
            SP_Params.Add(New ColumnNameValuePair("Data", Me.Data))
            SP_Params.Add(New ColumnNameValuePair("BigData", Me.BigData))
            Return SP_Params
        End Get

    End Property
End Class
Public Class systemDataList
    Inherits List(Of systemData)

    Public Function GetData(ByVal ID As String) As String
        ' Missing IDs yield an empty string rather than Nothing.
        Return GetData(ID, "")
    End Function
    Public Function GetData(ByVal ID As String, ByVal defaultValue As String) As String
        For Each D As SystemData In Me
            ' With duplicate IDs, the earliest entry in list order wins.
            If D.ID = ID Then Return D.Data
        Next
        Return defaultValue
    End Function
    Public Function GetItem(ByVal ID As String) As SystemData
        For Each D As SystemData In Me
            If D.ID = ID Then Return D
        Next
        ' Callers must check for Nothing when the ID is absent.
        Return Nothing
    End Function
End Class
