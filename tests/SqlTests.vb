''' <summary>
''' Runs clsCNN and clsDataSet against the server from the shared "SQL" fixture; the constructor
''' empties People and JobLog so each test starts without rows. The tests cover reading rows back,
''' doubling a stray apostrophe inside a literal, schema-only opens, Open_CEH raising instead of
''' showing the error form, dropping a duplicate JobLog insert, reopening a closed connection,
''' deadlock retries and Row_Get. Tests that may raise cFrmBTErr press its buttons from a timer and
''' replace the form afterwards.
''' </summary>
<Collection("SQL")>
Public Class SqlTests

    Private ReadOnly Db As SqlStandIn

    Public Sub New(ByVal pDb As SqlStandIn)
        Db = pDb
        Db.Seed("DELETE FROM People; DELETE FROM JobLog")
    End Sub

    <Fact>
    Public Sub ExecuteThenOpen_ReadsRowsBack()
        Dim lCNN As New clsCNN(Db.CNN)
        lCNN.Execute("INSERT INTO People (N, X) VALUES ('Ann', 1); INSERT INTO People (N, X) VALUES ('Bea', 2)")
        Dim lTable As DataTable = lCNN.Open("SELECT N, X FROM People ORDER BY X").Tables(0)
        Assert.Equal(2, lTable.Rows.Count)
        Assert.Equal("Bea", lTable.Rows(1)("N"))
        Assert.Equal(2, lTable.Rows(1)("X"))
    End Sub

    <Fact>
    Public Sub Open_DoublesApostropheInsideLiteral()
        Db.Seed("INSERT INTO People (N, X) VALUES (@p0, @p1)", "O'Brien", 7)
        ' Written as is, 'O'Brien' would end the literal after O; one matching row shows Open
        ' turns it into 'O''Brien'.
        Dim lTable As DataTable = New clsCNN(Db.CNN).Open("SELECT X FROM People WHERE N = 'O'Brien' and X = 7").Tables(0)
        Assert.Equal(1, lTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub OpenSchema_GivesColumnsAndNoRows()
        Db.Seed("INSERT INTO People (N, X) VALUES (@p0, @p1)", "Ann", 1)
        Dim lTable As DataTable = New clsCNN(Db.CNN).OpenSchema("SELECT N, X FROM People").Tables(0)
        Assert.Equal(New String() {"N", "X"}, lTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(0, lTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub OpenCEH_RaisesToCaller()
        Assert.Throws(Of SqlException)(Function() New clsCNN(Db.CNN).Open_CEH("SELECT NoSuchColumn FROM People"))
        Assert.False(cFrmBTErr.Visible)
    End Sub

    <Fact>
    Public Sub Execute_DropsDuplicateJobLogAndReopensClosedConnection()
        Dim lCNN As New clsCNN(Db.CNN)
        lCNN.Execute("INSERT INTO JobLog (JobID, Note) VALUES (1, 'first')")
        ' Repeating JobID 1 clashes with the primary key; Execute shows no error form and the
        ' first note stays.
        lCNN.Execute("INSERT INTO JobLog (JobID, Note) VALUES (1, 'again')")
        ' Closing gCNN directly makes the next Execute reopen it.
        lCNN.gCNN.Close()
        lCNN.Execute("INSERT INTO JobLog (JobID, Note) VALUES (2, 'reopened')")
        Assert.False(cFrmBTErr.Visible)
        Assert.Equal(New Object() {"first", "reopened"}, lCNN.Open("SELECT Note FROM JobLog ORDER BY JobID").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray())
    End Sub

    ''' <summary>
    ''' The stand-in answers a lock held past its 5-second wait as a deadlock, so a lock held for
    ''' 12 seconds fails two tries of a call and lets the third through. Cancel is pressed if the
    ''' error form shows.
    ''' </summary>
    <Fact>
    Public Sub ExecuteAndOpen_RetryTwoDeadlocksQuotingOnce()
        Dim lCNN As New clsCNN(Db.CNN)
        Dim lCancel As New Timer With {.Interval = 200}
        AddHandler lCancel.Tick, Sub() If cFrmBTErr.Visible Then cFrmBTErr.cmdCancel.PerformClick()
        lCancel.Start()
        Try
            Lock(12000)
            lCNN.Execute("INSERT INTO People (N, X) VALUES ('O''Brien', 7)")
            Lock(12000)
            ' The insert stored O'Brien once, so exactly one row here shows that no retry of
            ' Execute or Open doubled an apostrophe a second time.
            Assert.Equal(1, lCNN.Open("SELECT X FROM People WHERE N = 'O'Brien' and X = 7").Tables(0).Rows.Count)
        Finally
            lCancel.Stop()
            ' A fresh form replaces the one closed by Cancel, so later tests don't reuse it.
            cFrmBTErr = New frmBTErr
        End Try
    End Sub

    ''' <summary>
    ''' Lock takes an exclusive transaction on its own SQLite connection and returns at once; a
    ''' thread disposes that connection after pMs, which ends the transaction and frees the lock.
    ''' </summary>
    Private Sub Lock(ByVal pMs As Integer)
        Dim lDb As New SqliteConnection("Data Source=" & Db.DbFile)
        lDb.Open()
        Call New SqliteCommand("BEGIN EXCLUSIVE", lDb).ExecuteNonQuery()
        Call New Threading.Thread(Sub()
                                      Threading.Thread.Sleep(pMs)
                                      lDb.Dispose()
                                  End Sub).Start()
    End Sub

    <Fact>
    Public Sub RowGet_GivesFirstRowOrNothing()
        Db.Seed("INSERT INTO SecUser (UserID, BinPath) VALUES (@p0, @p1)", "ROWGET", "TEST")
        Dim lSecUser As New clsDataSet("SecUser", New clsCNN(Db.CNN).gCNN, Nothing)
        Assert.Equal("TEST", lSecUser.Row_Get("SELECT * FROM SecUser WHERE UserID = 'ROWGET'")("BinPath"))
        ' A query that matches no row gives Nothing instead of throwing.
        Assert.Null(lSecUser.Row_Get("SELECT * FROM SecUser WHERE UserID = 'NOBODY'"))
    End Sub

End Class
