' Stand-in for the desktop program's installer, which is not part of this project: it makes the
' database files from the schema scripts (006_WebResDBGateway/src/Schema) as SQLite files for the
' Jet stand-in (stubs/JetSqlite), adds the settings rows the service reads at start, and writes
' dbPath (and port) into the registry under Constants.HKLM_Node. It makes no licence key (SWKey).

Public Class DatabaseSetup

    Public Const MainFile As String = "WebRes.mdb"

    ''' <summary>
    ''' Makes WebRes.mdb, CWPOS.mdb and zipcode.mdb (the names Tools.GetPOSPath and
    ''' GetZipDatabasePath look for beside the main file) in folder, replacing any there, and returns
    ''' the main file's path.
    ''' </summary>
    Public Shared Function CreateDatabase(folder As String) As String
        Directory.CreateDirectory(folder)
        Dim schema As String = Path.Combine(Path.GetDirectoryName(GetType(DatabaseSetup).Assembly.Location), "Schema")
        Dim main As String = Path.Combine(folder, MainFile)
        CreateFile(main, Path.Combine(schema, "WebRes.sql"))
        CreateFile(Path.Combine(folder, "CWPOS.mdb"), Path.Combine(schema, "CWPOS.sql"))
        CreateFile(Path.Combine(folder, "zipcode.mdb"), Path.Combine(schema, "Zipcode.sql"))
        AddSettings(main)
        Return main
    End Function

    ''' <summary>Writes dbPath, and port when given, under Constants.HKLM_Node.</summary>
    Public Shared Sub PointRegistry(dbPath As String, port As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(WebRes.Util.Globals.Constants.HKLM_Node)
            key.SetValue("dbPath", dbPath)
            If Not String.IsNullOrEmpty(port) Then key.SetValue("port", port)
        End Using
    End Sub

    Private Shared Sub CreateFile(file As String, script As String)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        SqliteConnection.CreateFile(file)
        Using conn As New SqliteConnection("Data Source=" & file & ";Version=3")
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(script)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' One row each in SystemTbl, SystemTbl2 and WebResSetup, which SystemSetupDB joins, with web
    ''' reservations on and the newest schema version (42); and the rental space labels.
    ''' </summary>
    Private Shared Sub AddSettings(main As String)
        Dim factory As DbProviderFactory = JetSqlite.JetSqliteFactory.Instance
        Using conn As DbConnection = factory.CreateConnection()
            conn.ConnectionString = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" & main & ";"
            conn.Open()
            Execute(conn, "INSERT INTO SystemTbl (CGName, Tax1, Tax2, Tax3) VALUES (?, ?, ?, ?)", "Campground", "Tax1", "Tax2", "Tax3")
            Execute(conn, "INSERT INTO SystemTbl2 (DBMajorVer, CustID) VALUES (?, ?)", 42, 0)
            Execute(conn, "INSERT INTO WebResSetup (RTWebResEnabled, RTWebResAmountMethod, RTWebResAmount, DefDepositDays) VALUES (?, ?, ?, ?)", 1, 0, 0, 1)
            Execute(conn, "INSERT INTO RentalSpaceSetup (CampsiteLabel, CabinLabel, SlipLabel, RoomLabel, StorageLabel, BedLabel) VALUES (?, ?, ?, ?, ?, ?)",
                    "Campsite", "Cabin", "Slip", "Room", "Storage", "Bed")
        End Using
    End Sub

    Private Shared Sub Execute(conn As DbConnection, sql As String, ParamArray values() As Object)
        Using cmd As DbCommand = conn.CreateCommand()
            cmd.CommandText = sql
            For Each value As Object In values
                Dim p As DbParameter = cmd.CreateParameter()
                p.Value = value
                cmd.Parameters.Add(p)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
