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

End Module
