Imports System.IO

''' <summary>
''' A fresh database for a test: the DbSetup stand-in makes the files from the schema scripts in a
''' folder of this test run and points the registry (MONO_REGISTRY_PATH, set by test.sh) at them.
''' The path stays the same for the whole run, because gateways that keep a Shared DataAccess hold
''' the path of their first use.
''' </summary>
Public Module TestDatabase

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "webres-tests-" & Process.GetCurrentProcess().Id)

    Public Function Create() As String
        JetSqlite.JetSqliteFactory.Register()
        Dim dbPath As String = DbSetup.DatabaseSetup.CreateDatabase(Folder)
        DbSetup.DatabaseSetup.PointRegistry(dbPath, Nothing)
        Return dbPath
    End Function

    ''' <summary>Adds one row: column names and values in pairs.</summary>
    Public Sub Insert(table As String, ParamArray pairs() As Object)
        Dim list As New WebRes.BO.BusinessObjects.DBParamList
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(New WebRes.BO.BusinessObjects.ColumnNameValuePair(CStr(pairs(i)), pairs(i + 1)))
        Next
        Call New WebRes.DB.Database.DataAccess().ExecuteNonQuery(table, WebRes.DB.Database.DataAccess.ExecuteType.Create, list, "")
    End Sub

End Module
