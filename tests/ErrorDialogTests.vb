''' <summary>
''' The error and reconnect dialogs as the library shows them, driven as a user would: the error
''' form's buttons are pressed by a timer that runs while the form waits.
''' </summary>
<Collection("SQL")>
Public Class ErrorDialogTests

    Private ReadOnly Db As SqlStandIn

    Public Sub New(ByVal pDb As SqlStandIn)
        Db = pDb
        Db.Seed("DROP TABLE IF EXISTS Later")
    End Sub

    <Fact>
    Public Sub OpenRetry_RetriesByItselfWhenCountdownEnds()
        Dim lCause As New Threading.Thread(Sub()
                                               Threading.Thread.Sleep(1000)
                                               Db.Seed("CREATE TABLE Later (N varchar(10)); INSERT INTO Later VALUES (@p0)", "here")
                                           End Sub)
        lCause.Start()
        Dim lDataSet As DataSet = New clsCNN(Db.CNN).OpenRetry("SELECT N FROM Later", pAutoRetry:=2)
        Assert.Equal("here", lDataSet.Tables(0).Rows(0)("N"))
    End Sub

    ''' <summary>
    ''' Cancel closes the form, so a Cancel read as RETRY would show the closed form again and fail.
    ''' </summary>
    <Fact>
    Public Sub Cancel_AfterRetryIsNotReadAsRetry()
        Dim lClicks As New Queue(Of Button)({cFrmBTErr.cmdRetry, cFrmBTErr.cmdCancel})
        Dim lClicker As New Timer With {.Interval = 200}
        AddHandler lClicker.Tick, Sub()
                                      If cFrmBTErr.Visible And lClicks.Count > 0 Then lClicks.Dequeue().PerformClick()
                                  End Sub
        lClicker.Start()
        Try
            Assert.Null(New clsCNN(Db.CNN).Open("SELECT N FROM Later"))
            Assert.Empty(lClicks)
        Finally
            lClicker.Stop()
            cFrmBTErr = New frmBTErr
        End Try
    End Sub

    <Fact>
    Public Sub ClsCN_KeepsLoopbackAndTurnsInternalAddressExternal()
        Assert.Equal("server=127.0.0.1,1433;database=Nav;", New clsCN("server=127.0.0.1,1433;database=Nav;").gCNNStr)
        Dim lCN As New clsCN("server=192.168.70.5;database=Nav;")
        Assert.Equal("server=203.0.113.105;database=Nav;", lCN.gCNNStr)
        Assert.Equal("Nav", lCN.Database)
    End Sub

    <Fact>
    Public Sub NetworkError_ClosesOnceServerAnswersAndStaysOpenWhileNothingListens()
        Dim lUp As New frmNetworkError(Db.CNN)
        Dim lGiveUp As New Timer With {.Interval = 30000}
        AddHandler lGiveUp.Tick, Sub() lUp.Dispose()
        lGiveUp.Start()
        lUp.ShowDialog()
        lGiveUp.Stop()
        Assert.False(lUp.IsDisposed)

        Dim lDown As New frmNetworkError("server=127.0.0.1," & SqlStandIn.FreePort() & ";database=Mellafen;Connect Timeout=1;")
        lDown.Show()
        Application.DoEvents()
        Assert.True(lDown.Visible)
        lDown.Dispose()
    End Sub

End Class
