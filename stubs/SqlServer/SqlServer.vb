' Stand-in for SQL Server, not SQL Server itself: it speaks enough TDS 7.4 for Mono's SqlClient
' and hands each statement on to SQLite, which does the real work.
' mono SqlServer.exe <port> <sqlite file> [<.sql file>...]

Module SqlServer

    Private DbFile As String
    Private ReadOnly Collation() As Byte = {9, 4, &HD0, 0, &H34}

    ''' <summary>
    ''' Creates the SQLite file when missing, runs the .sql files into it, then serves each client
    ''' on 127.0.0.1 on its own thread with its own SQLite connection.
    ''' </summary>
    Sub Main(ByVal pArgs() As String)
        Dim lIdx As Integer
        DbFile = pArgs(1)
        Using lDb As New SqliteConnection("Data Source=" & DbFile)
            lDb.Open()
            For lIdx = 2 To UBound(pArgs)
                Using lCmd As New SqliteCommand(File.ReadAllText(pArgs(lIdx)), lDb)
                    lCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim lListener As New TcpListener(IPAddress.Loopback, CInt(pArgs(0)))
        lListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & pArgs(0))
        Do
            Dim lThread As New Thread(AddressOf Serve)
            lThread.IsBackground = True
            lThread.Start(lListener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal pClient As Object)
        Dim lStream As NetworkStream = pClient.GetStream()
        Dim lType As Byte
        Dim lIn() As Byte
        Dim lPacketSize As Integer = 4096
        Dim lFmtOnly As Boolean
        Using lDb As New SqliteConnection("Data Source=" & DbFile)
            lDb.Open()
            ' SQL Server's sysobjects has many more columns and puts type codes in xtype; this
            ' view gives only name and xtype, and xtype holds SQLite's words such as table or
            ' index.
            Using lCmd As New SqliteCommand("CREATE TEMP VIEW sysobjects AS SELECT name, type AS xtype FROM sqlite_master", lDb)
                lCmd.ExecuteNonQuery()
            End Using
            Try
                Do
                    lIn = Receive(lStream, lType)
                    Select Case lType
                        Case &H12 ' PRELOGIN: encryption not supported, so no TLS follows
                            Send(lStream, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0}, lPacketSize)
                        Case &H10 ' LOGIN7: any login is accepted
                            lPacketSize = BitConverter.ToInt32(lIn, 8)
                            Send(lStream, Login(lIn, lPacketSize), lPacketSize)
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim lHeaders As Integer = BitConverter.ToInt32(lIn, 0)
                            Send(lStream, Batch(lDb, Encoding.Unicode.GetString(lIn, lHeaders, lIn.Length - lHeaders), lFmtOnly), lPacketSize)
                        Case &H6 ' attention
                            Send(lStream, Done(&H20, 0, 0), lPacketSize)
                    End Select
                Loop
            Catch ex As IOException
                ' the client has gone
            Finally
                pClient.Close()
            End Try
        End Using
    End Sub

    Private Function Receive(ByVal pStream As Stream, ByRef pType As Byte) As Byte()
        Dim lMessage As New MemoryStream
        Dim lHeader(7) As Byte
        Do
            ReadAll(pStream, lHeader)
            pType = lHeader(0)
            Dim lBody(lHeader(2) * 256 + lHeader(3) - 9) As Byte
            ReadAll(pStream, lBody)
            lMessage.Write(lBody, 0, lBody.Length)
        Loop Until (lHeader(1) And 1) = 1
        Return lMessage.ToArray()
    End Function

    Private Sub ReadAll(ByVal pStream As Stream, ByVal pBuffer() As Byte)
        Dim lRead, lCount As Integer
        Do While lRead < pBuffer.Length
            lCount = pStream.Read(pBuffer, lRead, pBuffer.Length - lRead)
            If lCount = 0 Then Throw New EndOfStreamException
            lRead += lCount
        Loop
    End Sub

    ''' <summary>
    ''' Sends a tabular response, split into packets of at most pPacketSize bytes.
    ''' </summary>
    Private Sub Send(ByVal pStream As Stream, ByVal pData() As Byte, ByVal pPacketSize As Integer)
        Dim lPos, lLen As Integer
        Dim lId As Byte = 1
        Do
            lLen = Math.Min(pPacketSize - 8, pData.Length - lPos)
            Dim lHeader() As Byte = {4, If(lPos + lLen = pData.Length, 1, 0), (lLen + 8) \ 256, (lLen + 8) Mod 256, 0, 0, lId, 0}
            pStream.Write(lHeader, 0, 8)
            pStream.Write(pData, lPos, lLen)
            lPos += lLen
            lId = (lId + 1) Mod 256
        Loop Until lPos = pData.Length
    End Sub

    Private Function Login(ByVal pIn() As Byte, ByVal pPacketSize As Integer) As Byte()
        ' Any database name is accepted and reported as the current one, unlike SQL Server, which
        ' refuses a login to a database that does not exist; an empty name stays empty here.
        Dim lDatabase As String = Encoding.Unicode.GetString(pIn, BitConverter.ToUInt16(pIn, 68), 2 * BitConverter.ToUInt16(pIn, 70))
        Dim lName As String = "SQL Server stand-in"
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        EnvChange(w, 1, lDatabase, "master")
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + 2 * lName.Length)) : w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(w, lName) : w.Write(New Byte() {11, 0, 0, 0})
        EnvChange(w, 4, pPacketSize, pPacketSize)
        w.Write(Done(0, 0, 0))
        Return lOut.ToArray()
    End Function

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal pType As Byte, ByVal pNew As String, ByVal pOld As String)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + 2 * (pNew.Length + pOld.Length))) : w.Write(pType)
        BVarChar(w, pNew) : BVarChar(w, pOld)
    End Sub

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal pText As String)
        w.Write(CByte(pText.Length)) : w.Write(Encoding.Unicode.GetBytes(pText))
    End Sub

    Private Function Done(ByVal pStatus As Integer, ByVal pCmd As Integer, ByVal pCount As Long) As Byte()
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        w.Write(CByte(&HFD)) : w.Write(CShort(pStatus)) : w.Write(CShort(pCmd)) : w.Write(pCount)
        Return lOut.ToArray()
    End Function

    ''' <summary>
    ''' Runs each statement of the batch; a SET option is a statement of its own even with no
    ''' semicolon before it. The first error ends the batch.
    ''' </summary>
    Private Function Batch(ByVal pDb As SqliteConnection, ByVal pSQL As String, ByRef pFmtOnly As Boolean) As Byte()
        Dim lStatements As New List(Of String)
        Dim lIdx As Integer
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        For Each lStatement As String In Regex.Split(pSQL, ";(?=(?:[^']*'[^']*')*[^']*$)|(?=\bSET\s+\w+\s+O(?:N|FF)\b)", RegexOptions.IgnoreCase)
            If Trim(lStatement) <> "" Then lStatements.Add(Trim(lStatement))
        Next
        For lIdx = 0 To lStatements.Count - 1
            Try
                w.Write(Statement(pDb, lStatements(lIdx), pFmtOnly, If(lIdx < lStatements.Count - 1, 1, 0)))
            Catch ex As Exception
                w.Write(ErrorToken(ex.Message))
                w.Write(Done(2, 0, 0))
                ' The batch stops at the first failing statement, while SQL Server goes on to the
                ' next statement after errors such as a duplicate key.
                Exit For
            End Try
        Next
        If lStatements.Count = 0 Then w.Write(Done(0, 0, 0))
        Return lOut.ToArray()
    End Function

    Private Function Statement(ByVal pDb As SqliteConnection, ByVal pSQL As String, ByRef pFmtOnly As Boolean, ByVal pMore As Integer) As Byte()
        Dim lSet As Match = Regex.Match(pSQL, "^SET\s+(\w+)\s+(ON|OFF)$", RegexOptions.IgnoreCase)
        Dim lTop As Match = Regex.Match(pSQL, "^SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
        Dim lRows As New List(Of Object())
        Dim lKinds As New List(Of String)
        Dim lIdx As Integer
        If lSet.Success Then
            If UCase(lSet.Groups(1).Value) = "FMTONLY" Then pFmtOnly = UCase(lSet.Groups(2).Value) = "ON"
            Return Done(pMore, 0, 0)
        End If
        If pFmtOnly And Not pSQL.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return Done(pMore, 0, 0)
        ' Only a leading SELECT TOP with a plain number is rewritten to LIMIT; TOP (n), or TOP
        ' inside a subquery, goes to SQLite unchanged.
        If lTop.Success Then pSQL = "SELECT " & pSQL.Substring(lTop.Length) & " LIMIT " & lTop.Groups(1).Value

        Using lCmd As New SqliteCommand(pSQL, pDb)
            lCmd.CommandTimeout = 5
            Using lReader As SqliteDataReader = lCmd.ExecuteReader()
                If lReader.FieldCount = 0 Then
                    If Regex.IsMatch(pSQL, "^(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then Return Done(pMore Or &H10, &HC3, lReader.RecordsAffected)
                    Return Done(pMore, 0, 0)
                End If
                Do While lReader.Read()
                    Dim lValues(lReader.FieldCount - 1) As Object
                    lReader.GetValues(lValues)
                    lRows.Add(lValues)
                Loop

                Dim lOut As New MemoryStream
                Dim w As New BinaryWriter(lOut)
                w.Write(CByte(&H81)) : w.Write(CShort(lReader.FieldCount))
                For lIdx = 0 To lReader.FieldCount - 1
                    lKinds.Add(ColumnKind(lReader.GetDataTypeName(lIdx), lRows, lIdx))
                    w.Write(0) : w.Write(CShort(1))
                    Select Case lKinds(lIdx)
                        Case "BIGINT" : w.Write(New Byte() {&H26, 8})
                        Case "INT" : w.Write(New Byte() {&H26, 4})
                        Case "DATETIME" : w.Write(New Byte() {&H6F, 8})
                        Case "FLOAT" : w.Write(New Byte() {&H6D, 8})
                        Case "VARBINARY" : w.Write(New Byte() {&HA5, &HFF, &HFF})
                        Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
                    End Select
                    BVarChar(w, lReader.GetName(lIdx))
                Next
                ' Under FMTONLY ON the query has already run in full and its rows are dropped
                ' here, whereas SQL Server returns only the column metadata without running the
                ' query.
                If pFmtOnly Then lRows.Clear()
                For Each lValues As Object() In lRows
                    w.Write(CByte(&HD1))
                    For lIdx = 0 To lValues.Length - 1
                        WriteValue(w, lKinds(lIdx), lValues(lIdx))
                    Next
                Next
                w.Write(Done(pMore Or If(pFmtOnly, 0, &H10), &HC1, lRows.Count))
                Return lOut.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The SQL Server type for a column, from SQLite's declared type, else from its first value.
    ''' </summary>
    Private Function ColumnKind(ByVal pDeclared As String, ByVal pRows As List(Of Object()), ByVal pIdx As Integer) As String
        pDeclared = UCase(pDeclared)
        If pDeclared = "" Then
            For Each lValues As Object() In pRows
                If TypeOf lValues(pIdx) Is Long Then Return "BIGINT"
                If TypeOf lValues(pIdx) Is Double Then Return "FLOAT"
                If TypeOf lValues(pIdx) Is Byte() Then Return "VARBINARY"
                If Not IsDBNull(lValues(pIdx)) Then Return "NVARCHAR"
            Next
        End If
        Select Case True
            Case pDeclared Like "*BIGINT*" : Return "BIGINT"
            Case pDeclared Like "*INT*" Or pDeclared Like "*BIT*" : Return "INT"
            Case pDeclared Like "*DATE*" Or pDeclared Like "*TIME*" : Return "DATETIME"
            Case pDeclared Like "*IMAGE*" Or pDeclared Like "*BINARY*" Or pDeclared Like "*BLOB*" : Return "VARBINARY"
            Case pDeclared Like "*REAL*" Or pDeclared Like "*FLOA*" Or pDeclared Like "*DOUB*" Or pDeclared Like "*DEC*" Or pDeclared Like "*NUM*" : Return "FLOAT"
        End Select
        Return "NVARCHAR"
    End Function

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal pKind As String, ByVal pValue As Object)
        Dim lBytes() As Byte
        If IsDBNull(pValue) Then
            If pKind = "VARBINARY" Or pKind = "NVARCHAR" Then w.Write(-1L) Else w.Write(CByte(0))
            Return
        End If
        Select Case pKind
            Case "BIGINT" : w.Write(CByte(8)) : w.Write(CLng(pValue))
            Case "INT" : w.Write(CByte(4)) : w.Write(CInt(pValue))
            Case "FLOAT" : w.Write(CByte(8)) : w.Write(CDbl(pValue))
            Case "DATETIME"
                Dim lDate As Date = CDate(pValue)
                w.Write(CByte(8)) : w.Write(CInt((lDate.Date - #1/1/1900#).TotalDays)) : w.Write(CInt(Math.Round(lDate.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                ' varbinary(max) and nvarchar(max) go as one PLP chunk
                If TypeOf pValue Is Byte() Then lBytes = pValue Else lBytes = Encoding.Unicode.GetBytes(CStr(pValue))
                w.Write(CLng(lBytes.Length))
                If lBytes.Length > 0 Then w.Write(lBytes.Length) : w.Write(lBytes)
                w.Write(0)
        End Select
    End Sub

    ''' <summary>
    ''' An ERROR token worded as SQL Server words a duplicate key (2627) or a lock (1205).
    ''' </summary>
    Private Function ErrorToken(ByVal pMessage As String) As Byte()
        ' Any other error keeps number 50000 and SQLite's own message, not the number and wording
        ' SQL Server would give.
        Dim lNumber As Integer = 50000
        Dim lKey As Match = Regex.Match(pMessage, "UNIQUE constraint failed: (\w+)\.")
        Dim lServer As String = "SQLSTANDIN"
        If lKey.Success Then
            lNumber = 2627
            pMessage = "Violation of PRIMARY KEY constraint 'PK_" & lKey.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & lKey.Groups(1).Value & "'. The statement has been terminated."
        ElseIf pMessage Like "*database is locked*" Then
            lNumber = 1205
            pMessage = "Transaction (Process ID " & Thread.CurrentThread.ManagedThreadId & ") was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction."
        End If
        Dim lOut As New MemoryStream
        Dim w As New BinaryWriter(lOut)
        w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * (pMessage.Length + lServer.Length)))
        w.Write(lNumber) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(pMessage.Length)) : w.Write(Encoding.Unicode.GetBytes(pMessage))
        BVarChar(w, lServer) : w.Write(CByte(0)) : w.Write(1)
        Return lOut.ToArray()
    End Function

End Module
