' Resolves and stores a SQL Server connection string, swapping between external and local server
' addresses depending on whether this machine has an address on the 192.168.70 network. The
' constructor sets the shared error and network-error forms, rewrites the string, and reads the
' database name. Failures go to the shared error form, whose RETRY reruns the failing step and any
' other answer ends the thread. Helpers suspend the constructing thread behind a retry/quit
' dialog, double stray apostrophes in SQL text, reopen closed connections and write to the Windows
' event log.
Imports Microsoft.VisualBasic.ControlChars
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Net

Public Class clsCN


#Region "Attributes"

    ''' <summary>
    ''' Holds the connection string after any address rewrite in the constructor.
    ''' </summary>
    Public gCNNStr As String
    ''' <summary>
    ''' Database name read from the connection string; no connection is opened to get it.
    ''' </summary>
    Public Database As String
    Public gCommandTimeout As Long = 30
    Public gBatchMode As Boolean

    ''' <summary>
    ''' The thread that ran the constructor; NetworkError suspends it and NetworkError_Show resumes
    ''' or aborts it.
    ''' </summary>
    Private currentThread As Thread
    Private threadNetworkError As Thread

    Private pausedThreads As Collection

    Private tmpLog As System.Diagnostics.EventLog

#End Region
#Region "Methods"

    Public Sub New(ByVal pConnectionString As String,
                    Optional ByVal pBatchMode As Boolean = False)

        Dim fFoundAnIP As Boolean

        If cFrmBTErr Is Nothing Then
            cFrmBTErr = New frmBTErr
        End If

        ' In batch mode no handler is set yet, so a failure in the form setup above this point is
        ' not caught here.
        If Not pBatchMode Then On Error GoTo ErrHandler
        gBatchMode = pBatchMode

        'the following code Is to handle a Connection change
        currentThread = System.Threading.Thread.CurrentThread()
        If fNetworkError Is Nothing Then
            fNetworkError = New frmNetworkError(pConnectionString)
        End If

        ' A failed DNS lookup jumps to Not_Found, leaving the connection string as it was.
        On Error GoTo Not_Found
        'If IPs are set for the external connection as opposed to the local connection
        Dim iCnt As Integer
        ' The string names the external server address; if any local address starts with
        ' 192.168.70, both external server addresses are replaced by their local ones.
        If InStr(pConnectionString, "203.0.113.1") > 0 Then
            Dim myHostEntry As IPHostEntry = Dns.Resolve(Dns.GetHostName)
            Dim myIPAdress As IPAddress

            For iCnt = 0 To UBound(myHostEntry.AddressList)
                myIPAdress = myHostEntry.AddressList(iCnt)
                If Mid(myIPAdress.ToString(), 1, 10) = "192.168.70" Then
                    pConnectionString = Replace(pConnectionString, "203.0.113.105", "192.168.70.5")
                    pConnectionString = Replace(pConnectionString, "203.0.113.106", "192.168.70.6")
                    fFoundAnIP = True
                End If
            Next
        End If

        'If IPs are set for the local network as opposed to the external connection
        If Not fFoundAnIP And (InStr(pConnectionString, "192.168.70") > 0) Then
            Dim myHostEntry As IPHostEntry = Dns.Resolve(Dns.GetHostName)
            Dim myIPAdress As IPAddress

            For iCnt = 0 To UBound(myHostEntry.AddressList)
                myIPAdress = myHostEntry.AddressList(iCnt)
                If Mid(myIPAdress.ToString(), 1, 10) = "192.168.70" Then
                    fFoundAnIP = True
                    Exit For
                End If
            Next

            If Not fFoundAnIP Then
                pConnectionString = Replace(pConnectionString, "192.168.70.5", "203.0.113.105")
                pConnectionString = Replace(pConnectionString, "192.168.70.6", "203.0.113.106")
            End If
        End If

Not_Found:

        '*********************** END NETWORK ERROR
        ' Ends a lookup error's handling, so that a later failure goes to ErrHandler.
        On Error GoTo -1
        On Error GoTo ErrHandler
        gCNNStr = pConnectionString

        ' Only parses the string; a malformed string throws here and lands in ErrHandler.
        Dim tmpCNN = New SqlConnection(pConnectionString)

        Database = tmpCNN.Database
        tmpCNN.Dispose()
        Exit Sub
ErrHandler:
        cFrmBTErr.pProc = "clsCN:New"
        cFrmBTErr.ErrorEvent("", 6, "Error connecting to SQL database pConnectionString (" & pConnectionString & ")", "", "Check connection to the SQL sever using ping.  Verify the SQL server is up and running.", 0, "")
        Select Case cFrmBTErr.pRtn
            Case Is = "RETRY"
                ' Resume reruns the statement that failed, so the user can retry after fixing the
                ' network.
                Resume
            Case Else
                Application.ExitThread()
                Exit Sub
        End Select
    End Sub

    Private Sub NetworkError()
        threadNetworkError = New System.Threading.Thread(AddressOf Me.NetworkError_Show)
        threadNetworkError.Start()
        ' Suspends the constructing thread, which is this thread only when the same thread calls
        ' NetworkError.
        currentThread.Suspend()
    End Sub

    Private Sub NetworkError_Show()
        ' Waits for the caller's Suspend, so that the Resume below always finds it suspended.
        Do Until (currentThread.ThreadState And Threading.ThreadState.Suspended) = Threading.ThreadState.Suspended
            Thread.Sleep(10)
        Loop
        fNetworkError.ShowDialog()
        Select Case fNetworkError.Action
            Case frmNetworkError.Actions.Retry
                currentThread.Resume()
                threadNetworkError = Nothing
            Case frmNetworkError.Actions.Quit
                currentThread.Resume()
                ' Resume must come before Abort, because a suspended thread cannot receive the
                ' abort.
                currentThread.Abort()
        End Select
    End Sub

    ''' <summary>
    ''' Doubles apostrophes inside a quoted literal: a quote after an opening one counts as closing
    ''' when the text just before or just after it matches a keyword or operator in the list,
    ''' otherwise it is doubled. Example: in "WHERE n = 'O'Brien'", the quote after O has O before
    ''' it and B after it, so it becomes O''Brien.
    ''' </summary>
    Private Function FixQuote(ByVal pSQL As String) As String
        Dim SQL As String = Trim(pSQL)
        Dim lngIdx As Integer = InStr(SQL, "'")
        Dim blnQuoteStarted, blnOK As Boolean
        Dim strIdx As Integer
        Dim nextIdx As Integer
        Dim strCompare() As String = Split("(|)|AS|AND|OR|GROUP|WHERE|HAVING|=|<|>|,|'", "|")
        Dim strComp As String
        Dim intLen As Integer
        Dim intChk As Integer
        Do While lngIdx > 0
            If blnQuoteStarted Then
                blnOK = True
                strIdx = lngIdx - 1
                Do While Mid(SQL, strIdx, 1) = " "
                    strIdx -= 1
                Loop

                nextIdx = lngIdx + 1
                Do While Mid(SQL, nextIdx, 1) = " "
                    nextIdx += 1
                Loop

                For Each strComp In strCompare
                    intLen = Len(strComp)
                    intChk = strIdx - (intLen - 1)
                    ' Keywords ending at the very start of the string are not tested.
                    If intChk > 1 Then
                        If UCase(Mid(SQL, intChk, intLen)) = strComp Then blnOK = False
                    End If
                Next

                For Each strComp In strCompare
                    intLen = Len(strComp)
                    If UCase(Mid(SQL, nextIdx, intLen)) = strComp Then blnOK = False
                Next

                If Mid(SQL, nextIdx, 1) = vbCr Then blnOK = False
                If blnOK Then
                    SQL = Left(SQL, lngIdx) & "'" & Mid(SQL, lngIdx + 1)
                    ' Skips past the inserted quote so the pair is not examined again.
                    lngIdx += 2
                Else
                    blnQuoteStarted = False
                End If
            Else
                blnQuoteStarted = True
            End If
            lngIdx = InStr(lngIdx + 1, SQL, "'")
            ' A quote in the last position ends the scan unexamined, so a trailing closing quote
            ' is never doubled.
            If lngIdx = Len(SQL) Then Exit Do
        Loop
        Return SQL
    End Function

    ''' <summary>
    ''' Opens only a Closed connection; returns False if Open throws, and True for any other state.
    ''' </summary>
    Private Function ReOpen(ByRef pCNN As SqlConnection) As Boolean
        Try
            If pCNN.State() = ConnectionState.Closed Then
                pCNN.Open()
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private Sub EventLog_Write(pSub As String,
                               pEntry As String,
                               pType As System.Diagnostics.EventLogEntryType,
                               Optional pStage As String = "")

        ' Creating the event source can fail without sufficient rights; every exception here is
        ' swallowed so logging never stops the caller.
        Try
            '************** LOG EVENT
            If Not System.Diagnostics.EventLog.SourceExists("clsCN") Then System.Diagnostics.EventLog.CreateEventSource("clsCN", "Application")

            ' The log object is created once and reused on later calls.
            If tmpLog Is Nothing Then tmpLog = New System.Diagnostics.EventLog
            tmpLog.Source = "clsCN"
            Dim tmpEntry As String = pSub & ": " & pEntry
            If pStage <> "" Then tmpEntry &= " Stage=" & pStage
            tmpLog.WriteEntry(tmpEntry, pType)

        Catch ex As Exception
            'do nothing

        End Try

    End Sub

#End Region
End Class
