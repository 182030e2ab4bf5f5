''' <summary>
''' BrariTor's short example. It makes one library call from a form's Load, as a program does, and
''' prints what the call gives:
''' BrariTorExample "connection string" cn|execute|open|open_ceh|schema|retry|network ["sql"] [auto-retry seconds]
''' </summary>
Public Class frmExample
    Inherits Form

    ''' <summary>
    ''' Each form created by Main gets the command-line arguments here before Load runs, and Load
    ''' reads them by position.
    ''' </summary>
    Private Args() As String

    Public Shared Sub Main(ByVal pArgs() As String)
        Application.Run(New frmExample With {.Args = pArgs})
    End Sub

    Private Sub frmExample_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim lDataSet As DataSet = Nothing
        ' The SQL is the optional third argument; without it an empty string is passed on.
        Dim lSQL As String = If(Args.Length > 2, Args(2), "")
        Try
            ' A verb that matches no case does nothing, and too few arguments throw here and are
            ' printed by the Catch.
            Select Case LCase(Args(1))
                Case "cn"
                    Dim lCN As New clsCN(Args(0))
                    Console.WriteLine("gCNNStr: " & lCN.gCNNStr)
                    Console.WriteLine("Database: " & lCN.Database)
                Case "network"
                    Dim lNetworkError As New frmNetworkError(Args(0))
                    lNetworkError.ShowDialog()
                    Console.WriteLine("Action: " & lNetworkError.Action.ToString())
                Case "execute" : Call New clsCNN(Args(0)).Execute(lSQL)
                Case "open" : lDataSet = New clsCNN(Args(0)).Open(lSQL)
                ' Open_CEH has no error handler of its own, so its SQL errors reach the Catch
                ' below instead of the error form.
                Case "open_ceh" : lDataSet = New clsCNN(Args(0)).Open_CEH(lSQL)
                Case "schema" : lDataSet = New clsCNN(Args(0)).OpenSchema(lSQL)
                ' The fourth argument becomes pAutoRetry, which OpenRetry passes to the error
                ' form; a value that is not numeric makes CLng throw.
                Case "retry" : lDataSet = New clsCNN(Args(0)).OpenRetry(lSQL, pAutoRetry:=If(Args.Length > 3, CLng(Args(3)), 0))
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
        End Try
        ' The data set stays Nothing after cn, network, execute or any failure, so only the query
        ' verbs print tables.
        If lDataSet IsNot Nothing Then
            For Each lTable As DataTable In lDataSet.Tables
                Console.WriteLine(String.Join(vbTab, lTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each lRow As DataRow In lTable.Rows
                    Console.WriteLine(String.Join(vbTab, lRow.ItemArray))
                Next
            Next
        End If
        ' Closing from Load ends Application.Run, so the program exits after the one call.
        Close()
    End Sub

End Class
