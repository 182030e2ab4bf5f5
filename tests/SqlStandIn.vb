<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in on a free loopback port with a new SQLite file and the
''' navigator schema, for the tests of the "SQL" collection.
''' </summary>
Public Class SqlStandIn
    Implements IDisposable

    Public ReadOnly DbFile As String = IO.Path.GetTempFileName()
    Public ReadOnly CNN As String
    Private ReadOnly Server As Process

    Public Sub New()
        Dim lPort As Integer = FreePort()
        Server = Process.Start(New ProcessStartInfo("mono", String.Join(" ", Here("SqlServer.exe"), lPort, DbFile, Here("Mellafen.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine()
        CNN = "server=127.0.0.1," & lPort & ";database=Mellafen;uid=sa;pwd=x;"
        Seed("CREATE TABLE People (N varchar(50), X int); CREATE TABLE JobLog (JobID int PRIMARY KEY, Note varchar(50))")
    End Sub

    Public Shared Function FreePort() As Integer
        Dim lListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lListener.Start()
        FreePort = CType(lListener.LocalEndpoint, Net.IPEndPoint).Port
        lListener.Stop()
    End Function

    Public Shared Function Here(ByVal pFile As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pFile)
    End Function

    ''' <summary>
    ''' Runs SQL straight on the SQLite file, with pValues as @p0, @p1, ...
    ''' </summary>
    Public Sub Seed(ByVal pSQL As String, ParamArray pValues() As Object)
        Using lDb As New SqliteConnection("Data Source=" & DbFile), lCmd As New SqliteCommand(pSQL, lDb)
            lDb.Open()
            For lIdx As Integer = 0 To UBound(pValues)
                lCmd.Parameters.AddWithValue("@p" & lIdx, pValues(lIdx))
            Next
            lCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub

End Class

<CollectionDefinition("SQL")>
Public Class SqlCollection
    Implements ICollectionFixture(Of SqlStandIn)
End Class
