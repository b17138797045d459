' Stand-in for the desktop program's installer (see DatabaseSetup.vb), as a command:
'   DbSetup <folder> [port]
' makes the databases in folder and points the registry (MONO_REGISTRY_PATH under Mono) at them.

Public Module Program

    Public Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: DbSetup <folder> [port]")
            Return 2
        End If
        Dim dbPath As String = DatabaseSetup.CreateDatabase(Path.GetFullPath(args(0)))
        DatabaseSetup.PointRegistry(dbPath, If(args.Length > 1, args(1), Nothing))
        Console.WriteLine("dbPath = " & dbPath)
        Return 0
    End Function

End Module
