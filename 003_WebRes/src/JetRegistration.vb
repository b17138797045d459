' Runs the Jet engine's stand-in (stubs/JetSqlite) under Mono: Mono keeps its own OleDbFactory ahead
' of the "System.Data.OleDb" entry of WebRes.exe.config, and Register puts the configured factory back
' before the service opens the database. Without such an entry in the config it changes nothing.
Partial Class Service1
    Shared Sub New()
        JetSqlite.JetSqliteFactory.Register()
    End Sub
End Class
