' Keeps a dialog open until a SQL Server probe succeeds. Load probes once and starts
' timCheckNetwork if that probe fails. Each tick then probes again, and the Retry button probes on
' demand. Any probe that succeeds closes the form. The Closing handler probes once more and
' cancels the close if that probe fails.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class frmNetworkError
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds Retry unless cmdQuit is clicked.
    ''' </summary>
    Public Action As Actions = Actions.Retry

    Private ConnectionString As String
    Private RetryCount As Integer

    Public Enum Actions
        Retry = 0
        Quit = 1
    End Enum

    Sub New(ByVal pConnectionString As String)
        MyBase.New()
        InitializeComponent()
        ConnectionString = pConnectionString
    End Sub

    Private Sub frmNetworkError_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' NetworkUp shows RetryCount and then increments it, so the first attempt is labelled 1.
        RetryCount = 1

        Me.BringToFront()
        Application.DoEvents()

        If NetworkUp() = True Then
            Me.Close()
        Else
            timCheckNetwork.Enabled = True
        End If

    End Sub

    Private Sub cmdRetry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRetry.Click

        If NetworkUp() = True Then Me.Close()

    End Sub

    Private Sub cmdQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit.Click

        Me.Action = Actions.Quit

        Application.Exit()

        ' After Application.Exit, the process ends itself by its own PID through a hidden
        ' taskkill.
        Shell("TASKKILL /F /PID " & System.Diagnostics.Process.GetCurrentProcess().Id, AppWinStyle.Hide)

        Me.Close()

    End Sub

    Private Sub timCheckNetwork_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timCheckNetwork.Tick

        ' The timer is stopped during the probe because DoEvents inside NetworkUp could otherwise
        ' run another tick while this one is still probing.
        timCheckNetwork.Enabled = False

        If NetworkUp() = True Then
            Me.Close()
        Else
            timCheckNetwork.Enabled = True
        End If

    End Sub

    Private Function NetworkUp() As Boolean
        Dim CNN As SqlConnection
        Dim adp As SqlDataAdapter
        Dim ds As New DataSet

        ' Retry is disabled while a probe runs, so a click handled by DoEvents cannot start a
        ' nested probe.
        cmdRetry.Enabled = False
        lblRetry.Text = "Connection attempt: " & RetryCount
        Application.DoEvents()

        Try
            CNN = New SqlConnection(ConnectionString)
            CNN.Open()

            'Use a quick query that will check for access to data.
            adp = New SqlDataAdapter("SELECT TOP 0 * FROM sysobjects", CNN)
            ' TOP 0 returns no rows, but the query still needs an open connection and read access
            ' to sysobjects; the timeout limits only the query.
            adp.SelectCommand.CommandTimeout = 5
            adp.Fill(ds)
            CNN.Close()

            NetworkUp = True

        Catch ex As Exception
            NetworkUp = False
        Finally
            ' This runs after a success too, and closing an already closed SqlConnection is
            ' permitted.
            If CNN Is Nothing = False Then CNN.Close()
            If adp Is Nothing = False Then adp.Dispose()
            If ds Is Nothing = False Then ds.Dispose()
        End Try

        RetryCount += 1

        cmdRetry.Enabled = True
        Application.DoEvents()

    End Function

    Private Sub frmNetworkError_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Every close request runs one more probe with the timer stopped, so a Close after a
        ' successful probe checks the connection again and advances RetryCount a second time, and
        ' a cancelled close goes on probing.
        timCheckNetwork.Enabled = False
        If NetworkUp() = False Then
            e.Cancel = True
            timCheckNetwork.Enabled = True
        End If

    End Sub
End Class
