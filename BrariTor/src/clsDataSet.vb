''' <summary>
''' Fills one named table from a query on the caller's connection and transaction.
''' </summary>
Public Class clsDataSet

    Private Table As String
    Private CNN As SqlConnection
    Private Trans As SqlTransaction

    Public Sub New(ByVal pTable As String, ByVal pCNN As SqlConnection, ByVal pTrans As SqlTransaction)
        Table = pTable
        CNN = pCNN
        Trans = pTrans
    End Sub

    ''' <summary>
    ''' Returns the first row the query gives, or Nothing when it gives none.
    ''' </summary>
    Public Function Row_Get(ByVal pSQL As String) As DataRow
        Dim lDataSet As New DataSet

        Using lAdapter As New SqlDataAdapter(New SqlCommand(pSQL, CNN, Trans))
            lAdapter.Fill(lDataSet, Table)
        End Using
        If lDataSet.Tables(Table).Rows.Count = 0 Then Return Nothing
        Return lDataSet.Tables(Table).Rows(0)
    End Function

End Class
