' Stand-in for DAO (the Jet engine's DBEngine COM object, Microsoft DAO 3.6): only
' DBEngine.CompactDatabase, which DatabaseManager calls. It compacts through the database stand-in,
' the data provider registered under "System.Data.OleDb", whose files are SQLite databases: the
' source is opened with the Jet connection string and written, compacted, to the destination by
' SQLite's VACUUM INTO.
Imports System.Data.Common

Public Enum DatabaseTypeEnum
    dbVersion10 = 1
    dbVersion11 = 8
    dbVersion20 = 16
    dbVersion30 = 32
    dbVersion40 = 64
End Enum

Public Class DBEngine

    ''' <summary>
    ''' SrcLocale carries the source password as ";PWD=..."; DstLocale (collating order) and
    ''' Options (file version) have no meaning for the stand-in's files. The destination must not
    ''' exist yet.
    ''' </summary>
    Public Sub CompactDatabase(SrcName As String, DstName As String, Optional DstLocale As Object = Nothing, Optional Options As Object = Nothing, Optional SrcLocale As Object = Nothing)
        If Not IO.File.Exists(SrcName) Then Throw New IO.FileNotFoundException("Could not find file '" & SrcName & "'.")
        If IO.File.Exists(DstName) Then Throw New IO.IOException("Database already exists.")

        Dim cs As New DbConnectionStringBuilder
        cs.Add("Provider", "Microsoft.Jet.Oledb.4.0")
        cs.Add("Data Source", SrcName)
        If SrcLocale IsNot Nothing Then
            For Each part As String In CStr(SrcLocale).Split(";"c)
                If part.Trim.StartsWith("PWD=", StringComparison.OrdinalIgnoreCase) Then cs.Add("Jet OLEDB:Database Password", part.Trim.Substring(4))
            Next
        End If

        Dim factory As DbProviderFactory = DbProviderFactories.GetFactory("System.Data.OleDb")
        Using cn As DbConnection = factory.CreateConnection()
            cn.ConnectionString = cs.ConnectionString
            cn.Open()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "VACUUM INTO ?"
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@DstName"
                p.Value = IO.Path.GetFullPath(DstName)
                cmd.Parameters.Add(p)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
