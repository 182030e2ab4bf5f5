''' <summary>
''' Wraps one SqlConnection that the rest of the program shares. The constructor first rewrites the
''' server addresses in the connection string to suit the network this machine is on, then opens the
''' connection; every query and command method then runs on that single connection. Open, OpenRetry
''' and OpenSchema return DataSets, Open_CEH does the same with no error handling, and Execute runs
''' statements that return no rows. Failures are shown on the shared error form cFrmBTErr, and its
''' pRtn answer decides whether the failed step is retried or the UI thread is ended with
''' ExitThread. FixQuote can double the single quotes inside literals before a query runs.
''' </summary>
Public Class clsCNN


  ''' <summary>
  ''' Opened by the constructor; every query and command method below runs on this one connection.
  ''' </summary>
  Public gCNN As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection

  ''' <summary>
  ''' Holds the connection string after the constructor's address rewrite, not the one passed in.
  ''' </summary>
  Public gCNNStr As String
  ''' <summary>
  ''' Seconds allowed for each Execute statement; the query methods use their own pTimeOut argument
  ''' instead.
  ''' </summary>
  Public gCommandTimeout As Long = 30
  ''' <summary>
  ''' When True, Execute sets no error handler, so its errors go to the caller instead of the error
  ''' form.
  ''' </summary>
  Public gBatchMode As Boolean
  Dim currentThread As System.Threading.Thread

  Dim threadNetworkError As System.Threading.Thread

  Public Sub New(pConnectionString As String, Optional pBatchMode As Boolean = False)
    If cFrmBTErr Is Nothing Then cFrmBTErr = New frmBTErr
    If Not pBatchMode Then
      On Error GoTo ErrHandler
    End If
    gBatchMode = pBatchMode
    ' This overrides the handler set above, so a failed address lookup skips to Not_Found and
    ' connects with the string as it stands.
    On Error GoTo Not_Found

    Dim pBELVALIA_IP As Boolean
    ' If the string names the outside server addresses and one of this machine's addresses begins
    ' with the inside network prefix, both server addresses are swapped to their inside
    ' equivalents.
    If InStr(pConnectionString, "203.0.113", CompareMethod.Binary) > 0 Then
      Dim HostInfo As System.Net.IPHostEntry = System.Net.Dns.Resolve(System.Net.Dns.GetHostName)
      Dim iA As Integer
      For iA = 0 To UBound(HostInfo.AddressList)
        Dim IpAddress As System.Net.IPAddress = HostInfo.AddressList(iA)
        ' Compares only the first ten characters of the address text with the inside prefix.
        If Mid(IpAddress.ToString, 1, 10) = "192.168.70" Then
          pConnectionString = Replace(pConnectionString, "203.0.113.105", "192.168.70.5")
          pConnectionString = Replace(pConnectionString, "203.0.113.106", "192.168.70.6")
          pBELVALIA_IP = True
        End If
      Next
    End If
    ' This is the reverse case, skipped when the first block already matched: if the string names
    ' inside addresses but no local address is on that network, they are swapped back to the
    ' outside ones.
    If Not pBELVALIA_IP And InStr(pConnectionString, "192.168.70", CompareMethod.Binary) > 0 Then
      Dim HostInfo As System.Net.IPHostEntry = System.Net.Dns.Resolve(System.Net.Dns.GetHostName)
      Dim i As Integer
      For i = 0 To UBound(HostInfo.AddressList)
        Dim IpAddress As System.Net.IPAddress = HostInfo.AddressList(i)
        If Mid(IpAddress.ToString, 1, 10) = "192.168.70" Then
          pBELVALIA_IP = True
          Exit For
        End If
      Next
      If Not pBELVALIA_IP Then
        pConnectionString = Replace(pConnectionString, "192.168.70.5", "203.0.113.105")
        pConnectionString = Replace(pConnectionString, "192.168.70.6", "203.0.113.106")
      End If
    End If
Not_Found:
    ' Ends a lookup error's handling, so that a failed Open goes to ErrHandler.
    On Error GoTo -1
    On Error GoTo ErrHandler
    gCNNStr = pConnectionString
    gCNN.ConnectionString = pConnectionString
    gCNN.Open()
    Exit Sub
' The regex masks the Password or Pwd value before the string is shown. On RETRY, Resume runs the
' failed statement again, normally gCNN.Open.
ErrHandler:
    cFrmBTErr.pProc = "clsCNN:New"
    cFrmBTErr.ErrorEvent("", 6, "Error connecting to SQL database pConnectionString = (" & System.Text.RegularExpressions.Regex.Replace(pConnectionString & "", "(Password|Pwd)\s*=[^;]*", "$1=*****", System.Text.RegularExpressions.RegexOptions.IgnoreCase) & ")",
                         "", "Check connection to the SQL sever using ping.  Verify the SQL server is up and running.", 0, "")
    Select Case cFrmBTErr.pRtn
      Case "RETRY"
        Resume
      Case Else
        'We know we are in trouble so let's make the program come down in a controlled way.
        System.Windows.Forms.Application.ExitThread()
    End Select
  End Sub

  Private Sub NetworkError()

  End Sub

  ''' <summary>
  ''' Same path as Open, but without its automatic retries; pAutoRetry is passed to the error form
  ''' in the place where the other methods pass 0.
  ''' </summary>
  Public Function OpenRetry(pSQL As String, Optional pTimeOut As Integer = 60, Optional pFixQuote As Boolean = True,
                       Optional pAutoRetry As Long = 0) As System.Data.DataSet
    Dim adsTEMP As System.Data.SqlClient.SqlDataAdapter = New System.Data.SqlClient.SqlDataAdapter(pSQL, gCNN)
    Dim ds As System.Data.DataSet = New System.Data.DataSet
    On Error GoTo ErrHandler
    If pFixQuote Then
      pSQL = FixQuote(pSQL)
    End If
    adsTEMP.SelectCommand.CommandText = pSQL
    adsTEMP.SelectCommand.CommandTimeout = pTimeOut
    adsTEMP.Fill(ds)
    Return ds
ErrHandler:
    cFrmBTErr.ErrorEvent("", 6, "", "", "", pAutoRetry, "SQL=" & pSQL)
    Select Case cFrmBTErr.pRtn
      Case "RETRY"
        ' ReOpen reopens a closed connection, and Resume then repeats the Fill that failed.
        ReOpen()
        Resume
      Case Else
        'We know we are in trouble so let's make the program come down in a controlled way.
        System.Windows.Forms.Application.ExitThread()
    End Select

  End Function

  Public Function Open(pSQL As String, Optional pTimeOut As Integer = 60, Optional pFixQuote As Boolean = True) As System.Data.DataSet
    Dim ds As System.Data.DataSet = New System.Data.DataSet
    Dim Trys As Integer
    On Error GoTo ErrHandler
    ' The adapter is built with the raw text, but CommandText is later replaced with the
    ' quote-fixed text, so the fixed text is what runs.
    Dim adsTEMP As System.Data.SqlClient.SqlDataAdapter = New System.Data.SqlClient.SqlDataAdapter(pSQL, gCNN)
    If pFixQuote Then
      pSQL = FixQuote(pSQL)
    End If
RunQuery:
    adsTEMP.SelectCommand.CommandText = pSQL
    adsTEMP.SelectCommand.CommandTimeout = pTimeOut
    adsTEMP.Fill(ds)
    Return ds
ErrHandler:
    ' Deadlock, open-reader and ExecuteReader errors are retried after half a second. All three
    ' share Trys, so at most two automatic retries happen in total (at Trys 0 and 1) before the
    ' error form appears.
    If Err.Description.IndexOf("deadlock victim") > -1 And Trys <= 1 Then
      Trys += 1
      Threading.Thread.Sleep(500)
      Resume RunQuery
    End If
    If Err.Description.IndexOf("open datareader") > -1 And Trys <= 1 Then
      Trys += 1
      Threading.Thread.Sleep(500)
      Resume RunQuery
    End If
    If Err.Description.IndexOf("ExecuteReader") > -1 And Trys <= 1 Then
      Trys += 1
      Threading.Thread.Sleep(500)
      Resume RunQuery
    End If
    ' Unless the user picks RETRY, ExitThread is called and the function falls through, returning
    ' Nothing.
    cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "SQL=" & pSQL)
    Select Case cFrmBTErr.pRtn
      Case "RETRY"
        ReOpen()
        Resume
      Case Else
        'We know we are in trouble so let's make the program come down in a controlled way.
        System.Windows.Forms.Application.ExitThread()
    End Select

  End Function

  ''' <summary>
  ''' Same query path as Open but with no handler, so any error, a deadlock included, goes straight
  ''' to the caller.
  ''' </summary>
  Public Function Open_CEH(pSQL As String, Optional pTimeOut As Integer = 60, Optional pFixQuote As Boolean = True) As System.Data.DataSet
    Dim adsTEMP As System.Data.SqlClient.SqlDataAdapter = New System.Data.SqlClient.SqlDataAdapter(pSQL, gCNN)
    Dim ds As System.Data.DataSet = New System.Data.DataSet

    If pFixQuote Then
      pSQL = FixQuote(pSQL)
    End If
    adsTEMP.SelectCommand.CommandText = pSQL
    adsTEMP.SelectCommand.CommandTimeout = pTimeOut
    adsTEMP.Fill(ds)
    Return ds

  End Function

  ''' <summary>
  ''' FillSchema with SchemaType.Mapped loads only the table structure, such as columns and keys,
  ''' with no rows.
  ''' </summary>
  Public Function OpenSchema(pSQL As String, Optional pTimeOut As Integer = 60, Optional pFixQuote As Boolean = True) As System.Data.DataSet
    Dim adsTEMP As System.Data.SqlClient.SqlDataAdapter = New System.Data.SqlClient.SqlDataAdapter(pSQL, gCNN)
    Dim ds As System.Data.DataSet = New System.Data.DataSet
    On Error GoTo ErrHandler
    If pFixQuote Then
      pSQL = FixQuote(pSQL)
    End If
    adsTEMP.SelectCommand.CommandText = pSQL
    adsTEMP.SelectCommand.CommandTimeout = pTimeOut
    adsTEMP.FillSchema(ds, System.Data.SchemaType.Mapped)
    Return ds
ErrHandler:
    cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "SQL=" & pSQL)
    Select Case cFrmBTErr.pRtn
      Case "RETRY"
        ReOpen()
        Resume
      Case Else
        'We know we are in trouble so let's make the program come down in a controlled way.
        System.Windows.Forms.Application.ExitThread()
    End Select

  End Function

  ''' <summary>
  ''' Doubles the single quotes that fall inside a literal. The first quote opens a literal (Q is
  ''' set). Each later quote is doubled unless it is followed by ")", " )", " and", " or", " order"
  ''' or " group", in lower or upper case; such a quote is taken as the closing one and ends the
  ''' literal. Example: in name='O'Brien' the opening quote is at 6, the quote at 8 is doubled to
  ''' give name='O''Brien', and the scan stops at 15 because that quote is the last character.
  ''' </summary>
  Private Function FixQuote(pSQL As String) As String
    Dim i As Integer
    Dim j As Boolean
    Dim Q As Boolean
    Dim pSQL2 As String
    pSQL2 = pSQL
    i = InStr(pSQL2, "'")
    Do Until i <= 0
      If Q Then
        j = True
        If Mid(pSQL2, i + 1, 1) = ")" Then j = False
        If Mid(pSQL2, i + 1, 2) = " )" Then j = False
        If Mid(pSQL2, i + 1, 4) = " and" Then j = False
        If Mid(pSQL2, i + 1, 4) = " AND" Then j = False
        If Mid(pSQL2, i + 1, 3) = " or" Then j = False
        If Mid(pSQL2, i + 1, 3) = " OR" Then j = False
        If Mid(pSQL2, i + 1, 6) = " order" Then j = False
        If Mid(pSQL2, i + 1, 6) = " ORDER" Then j = False
        If Mid(pSQL2, i + 1, 6) = " group" Then j = False
        If Mid(pSQL2, i + 1, 6) = " GROUP" Then j = False
        If j Then
          pSQL2 = Left(pSQL2, i) & "'" & Mid(pSQL2, i + 1)
          ' Moves past the new pair so that the search does not find the inserted quote.
          i = i + 2
        Else
          Q = False
        End If
      Else
        Q = True
      End If
      i = InStr(i + 1, pSQL2, "'")
      ' A quote in the last position ends the scan and is kept unchanged as the statement's
      ' closing quote.
      If i = Len(pSQL2) Then
        Exit Do
      End If
    Loop
    Return pSQL2
  End Function

  ''' <summary>
  ''' Opens the connection again only when it is Closed; a failure returns False rather than
  ''' raising.
  ''' </summary>
  Private Function ReOpen() As Boolean
    Try
      If gCNN.State = ConnectionState.Closed Then gCNN.Open()
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Stage records the last step reached and is added to the error text, showing whether creating,
  ''' configuring, running or disposing the command failed.
  ''' </summary>
  Public Sub Execute(pSQL As String)
    If Not gBatchMode Then
      On Error GoTo ErrHandler
    End If
    Dim cmd As System.Data.SqlClient.SqlCommand
    Dim Stage As String
RunCommand:
    Stage = "Declare"
    cmd = New System.Data.SqlClient.SqlCommand(pSQL, gCNN)
    Stage = "Timeout"
    cmd.CommandTimeout = gCommandTimeout
    Stage = "Run command"
    cmd.ExecuteNonQuery()
    Stage = "Dispose"
    cmd.Dispose()
    Exit Sub
ErrHandler:
    ' Trys is a procedure-level local, so its count survives each Resume RunCommand and is shared
    ' by the cases below. A deadlock retries after 500 ms while Trys is at most 1. An open
    ' DataReader or a closed connection retries after 3 s while Trys is at most 2, and the closed
    ' case calls ReOpen first.
    Dim Trys As Integer
    If Err.Description.IndexOf("deadlock victim") > -1 And Trys <= 1 Then
      Trys += 1
      Threading.Thread.Sleep(500)
      Resume RunCommand
    End If
    If Err.Description.IndexOf("There is already an open DataReader associated with this Connection") > -1 And Trys <= 2 Then
      Trys += 1
      Threading.Thread.Sleep(3000)
      Resume RunCommand
    End If
    If Err.Description.IndexOf("ExecuteNonQuery requires an open and available Connection") > -1 And Trys <= 2 Then
      Trys += 1
      Threading.Thread.Sleep(3000)
      ReOpen()
      Resume RunCommand
    End If
    ' A duplicate key in JobLog is ignored, and the statement counts as done.
    If Err.Description.IndexOf("Cannot insert duplicate key in object 'dbo.JobLog'") > -1 Then
      Exit Sub
    End If
    If Stage = "Declare" Then
      If gCNN Is Nothing Then
        Stage &= " gCNN is Nothing"
      End If
    End If
    cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "SQL=" & pSQL & "; Stage=" & Stage)
    ' On RETRY, Resume repeats the failing statement directly, without calling ReOpen.
    Select Case cFrmBTErr.pRtn
      Case "RETRY"
        Resume
      Case Else
        'We know we are in trouble so let's make the program come down in a controlled way.
        System.Windows.Forms.Application.ExitThread()
    End Select


  End Sub

End Class 'clsCNN
