' Starts the stand-ins that the program talks to on this machine: the SQL Server stand-in on
' 127.0.0.1:1433 and the ECS API stand-in on http://localhost/ECSAPI/Service.asmx.
' Arguments: the database file, then the SQL scripts (schema, sample data) that make it anew.
Module Program
    Sub Main(ByVal args() As String)
        If args.Length > 1 Then SqlServerStandIn.CreateDatabase(args(0), args.Skip(1).ToArray())
        Dim sql As New SqlServerStandIn(args(0), 1433)
        sql.Start()
        Dim api As New EcsApiStandIn("http://localhost:80/ECSAPI/")
        api.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, ECS API stand-in on http://localhost/ECSAPI/Service.asmx")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
