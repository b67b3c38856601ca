Imports System.IO

''' <summary>Starts the SQL Server stand-in in-process on a free loopback port, over a fresh
''' database built from src/ZenraVia.sql, and gives the DBParameters that point at it.</summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public ReadOnly DBParams As MSSqlServer.DBParameters
    Private ReadOnly Server As TdsServer
    Private ReadOnly DatabaseFile As String = Path.Combine(Path.GetTempPath(), "ZenraVia-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Server = New TdsServer(New SqlEngine(DatabaseFile, Path.Combine(AppContext.BaseDirectory, "ZenraVia.sql")))
        DBParams = New MSSqlServer.DBParameters("127.0.0.1," & Server.Port, "ZenraVia", "sa", "sa")
    End Sub

    ''' <summary>Runs the test's own SQL (rows the library only reads) and gives the first value.</summary>
    Public Function Run(SQL As String) As Object
        Dim MSDB As New MSSqlServer
        Using Conn = MSDB.OpenDBConn(DBParams)
            Return MSDB.ExecuteScalar(SQL, Conn)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        File.Delete(DatabaseFile)
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
