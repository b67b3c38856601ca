' Stand-in for Microsoft SQL Server: starts the TDS server over a SQLite file.
' Usage: SqlServer [port] [database file] [schema file]
Public Module Program
    Public Sub Main(Args As String())
        Dim Port = If(Args.Length > 0, Integer.Parse(Args(0)), 14330)
        Dim DatabaseFile = If(Args.Length > 1, Args(1), "ZenraVia.db")
        Dim SchemaFile = If(Args.Length > 2, Args(2), IO.Path.Combine("src", "ZenraVia.sql"))
        Using Server As New TdsServer(New SqlEngine(DatabaseFile, SchemaFile), Port)
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1,{0} (database file {1})", Server.Port, DatabaseFile)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
