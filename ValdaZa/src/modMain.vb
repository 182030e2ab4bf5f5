Imports System.IO
Imports System.Security.AccessControl

Module modMain
    Public MMStatus As Label
    Public cConfig As clsDataSet
    Public cSecUser As clsDataSet

    Public gEnvironment As String
    Public gServer As String
    Public gDatabase As String
    ''' <summary>
    ''' Written into the update batch as the TASKKILL target, so it must hold the running process's
    ''' id before an EXE update is triggered.
    ''' </summary>
    Public gProcessID As String
	Public cLORLEVONav As Object
	Public ProgramDir As String
    Public BinPath As String
    Public IniPath As String

    ''' <summary>
    ''' Pulls the server and database values out of a connection string. Both keys must appear in
    ''' lowercase exactly as "server=" and "database=". For "server=abc;database=xyz", StartPos=1
    ''' and the first ';' is at 11, so Mid(pCNN, 8, 3) gives "abc".
    ''' </summary>
    Public Sub ServerDetails_Initialize(ByVal pCNN As String)
        Dim StartPos As Integer
        Dim EndPos As Integer

        StartPos = InStr(pCNN, "server=")
        ' Adding ";" lets the search succeed when the key is the last entry and has no trailing
        ' semicolon.
        EndPos = InStr(StartPos, pCNN & ";", ";")

        gServer = Mid(pCNN, StartPos + 7, EndPos - StartPos - 7)

        ' Same example: StartPos=12 and the terminator is at 24, so Mid(pCNN, 21, 3) gives "xyz".
        StartPos = InStr(pCNN, "database=")
        EndPos = InStr(StartPos, pCNN & ";", ";")
        gDatabase = Mid(pCNN, StartPos + 9, EndPos - StartPos - 9)
    End Sub

    ''' <summary>
    ''' Should run after ServerDetails_Initialize, because it reads gServer and gDatabase to build
    ''' the per-server cache folder.
    ''' </summary>
    Public Sub Initialize()
        Dim lWinboot As String
        Dim lProgramDir As String

        ProgramDir = Application.StartupPath & "\"

        ' "NOT FOUND" is how the lookup signals a missing entry. In that case BinPath keeps the
        ' sentinel, and no folder is created.
        BinPath = cINI.Find("MELLAFEN", "LOCALBIN", "", False)

        If BinPath <> "NOT FOUND" Then
            ' Each server/database pair gets its own subfolder, such as "<bin>abc_xyz\", so
            ' downloaded libraries from different databases stay separate.
            If gServer <> "" Then BinPath = BinPath & gServer & "_" & gDatabase & "\"
            If Not System.IO.Directory.Exists(BinPath) Then
                System.IO.Directory.CreateDirectory(BinPath)
            End If
        End If

        lWinboot = Environ("winbootdir") & "\"
        ' When winbootdir is unset, the concatenation leaves only "\", so SystemRoot is used as
        ' the fallback directory.
        If lWinboot = "\" Then lWinboot = Environ("SystemRoot") & "\"

        lProgramDir = ProgramDir
        ' The ini file next to the executable takes precedence; otherwise the Windows directory
        ' copy is assumed.
        If Not System.IO.File.Exists(lProgramDir & "Mellafen.ini") Then
            lProgramDir = lWinboot
        End If

        IniPath = lProgramDir & "Mellafen.ini"
    End Sub

    ''' <summary>
    ''' The executable is checked first. A False result means it was missing from the table, or a
    ''' replacement EXE is being installed and the process is about to be killed, so the library
    ''' check is skipped.
    ''' </summary>
    Public Sub MMGetLatest()
        If MMGetLatest(Application.StartupPath & "\", "ValdaZa", "EXE") Then
            If MMGetLatest(BinPath, "SMXNAV", "DLL") Then
            End If
        End If
    End Sub

	Public Function MMGetLatest(ByVal pPath As String, ByVal pProgram As String, ByVal pExt As String) As Boolean
		On Error GoTo ErrorHandler

        Dim lFileName As String
        lFileName = pPath & pProgram & "." & pExt

        Dim lDataSet As DataSet
        ' The first query reads only the timestamp; the program bytes are fetched later, only when
        ' an update is needed.
        lDataSet = cCNN.Open("SELECT Datetime FROM Programs WHERE " & " Environment = '" & Replace(gEnvironment, "'", "''") & "' AND " & "ProgramName = '" & Replace(pProgram, "'", "''") & "' and STATUS = 'ACTIVE'")

		Dim lSystemRow As DataRow
		Dim lProgramRow As DataRow

		Dim lProgramDate As Date
		Dim lUpdate As Boolean

        If lDataSet.Tables(0).Rows.Count = 0 Then
            MsgBox("BTNavLoader.modMain : Unable to find " & gEnvironment & "\" & pProgram)
            Return False
        End If

        lSystemRow = lDataSet.Tables(0).Rows(0)

		lProgramDate = lSystemRow("DateTime")
		lUpdate = False

		If System.IO.File.Exists(lFileName) Then
            ' Comparison is to the minute, so seconds are ignored. A database time of 14:15:40 and
            ' a file time of 14:15:05 both format as "14:15", and no download happens.
            If Format(lProgramDate, "MM/dd/yy HH:mm") <> Format(FileDateTime(lFileName), "MM/dd/yy HH:mm") Then
                lUpdate = True
            End If
        Else
            lUpdate = True
        End If

		Dim lProgram() As Byte
		Dim lLength As Long
		Dim lFStream As System.IO.FileStream


		If lUpdate Then
            MMStatus.Text = "Updating Navigator ... Please wait"
            Application.DoEvents()

            lDataSet = cCNN.Open("SELECT * FROM Programs WHERE Environment = '" & Replace(gEnvironment, "'", "''") & "' AND " & "ProgramName = '" & Replace(pProgram, "'", "''") & "' AND Status = 'ACTIVE'", 720)
            lProgramRow = lDataSet.Tables(0).Rows(0)

            ' The whole binary arrives in one byte array and is written in a single call.
            lProgram = lProgramRow("Program")
            lLength = lProgram.Length

			' A running executable cannot be overwritten, so the new copy is written as
			' "<name>.NEW" and swapped in by the batch file.
			If pExt = "EXE" Then
				lFileName = pPath & pProgram & ".NEW"
			End If

			If System.IO.File.Exists(lFileName) Then
				System.IO.File.Delete(lFileName)
			End If

			lFStream = New System.IO.FileStream(lFileName, System.IO.FileMode.CreateNew)
			lFStream.Write(lProgram, 0, lLength)
			lFStream.Close()

			Dim lDirInfo As New DirectoryInfo(lFileName)
			Dim lDirSec As DirectorySecurity = lDirInfo.GetAccessControl()

			lDirSec.AddAccessRule(New FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))

			lDirInfo.SetAccessControl(lDirSec)

			' Stamping the file with the database DateTime makes the next run's comparison match,
			' which prevents repeated downloads.
			System.IO.File.SetLastWriteTime(lFileName, lProgramRow("DateTime"))

			If pExt = "EXE" Then
				ProgramUpdate(pPath, pPath, pProgram)
				' False tells the caller to stop, since the batch will terminate this process and
				' restart the new executable.
				Return False
			End If
		End If

		Return True

ErrorHandler:
		cFrmBTErr.pProc = "modMain:MMGetLatest"
		cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")
		' RETRY re-runs the failing statement. Any other answer ends the application's message
		' loop.
		Select Case cFrmBTErr.pRtn
            Case "RETRY"
                Resume
            Case Else
        End Select
        Application.ExitThread()
    End Function

    ''' <summary>
    ''' The generated batch kills this process, waits briefly, replaces the executable with the .NEW
    ''' file, and starts it again. pProgramFilesPath and pPath are both set to the same folder by
    ''' the caller.
    ''' </summary>
    Private Sub ProgramUpdate(ByVal pPath As String, ByVal pProgramFilesPath As String, ByVal pFileName As String)
        Dim BATName As String
        Dim BATPath As String

        BATName = "UpdateNav.BAT"
        BATPath = pPath & BATName

        Try
            If System.IO.File.Exists(BATPath) Then
                System.IO.File.Delete(BATPath)
            End If

            ' File number 99 is also used by AddDir, so the two must not have the file open at the
            ' same time.
            FileOpen(99, BATPath, OpenMode.Output)

            PrintLine(99, "@ECHO OFF")
            PrintLine(99, "ECHO Updating Mellafen Navigator...")
            PrintLine(99, "TASKKILL /F /PID " & gProcessID)
            ' The ping's 3000 ms wait gives the killed process time to release its file lock
            ' before DEL runs.
            PrintLine(99, "PING 1.1.1.1 -n 1 -w 3000 >NUL")
            PrintLine(99, "DEL """ & pProgramFilesPath & pFileName & ".exe""")
            PrintLine(99, "COPY """ & pPath & pFileName & ".NEW"" """ & pProgramFilesPath & pFileName & ".exe""")
            PrintLine(99, "DEL """ & pPath & pFileName & ".NEW""")

            PrintLine(99, "CD """ & pProgramFilesPath & """")

            ' START treats its first quoted argument as a window title, so "RESTART" fills that
            ' slot and the exe name is taken as the command.
            PrintLine(99, "START ""RESTART"" """ & pFileName & ".exe""")
            PrintLine(99, "EXIT")

            FileClose(99)

            Dim lDirInfo As New DirectoryInfo(BATPath)
            Dim lDirSec As DirectorySecurity = lDirInfo.GetAccessControl()

            lDirSec.AddAccessRule(New FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            lDirInfo.SetAccessControl(lDirSec)

            Dim mystartinfo As ProcessStartInfo = New ProcessStartInfo()
            With mystartinfo
                .UseShellExecute = True
                .WorkingDirectory = pPath
                .FileName = BATName
            End With
            ' The batch is launched without waiting, because it will kill this very process.
            System.Diagnostics.Process.Start(mystartinfo)

        Catch lException As Exception
            MsgBox(lException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates each named subfolder under pBinPath through a hidden batch file. pDir must have at
    ''' least one element for the loop bounds to be meaningful.
    ''' </summary>
    Private Sub AddDir(ByVal pBinPath As String, ByVal pDir() As String)
        Dim BATName As String
        Dim BATPath As String

        BATName = "addDir.BAT"
        BATPath = pBinPath & BATName

        Try
            If System.IO.File.Exists(BATPath) Then
                System.IO.File.Delete(BATPath)
            End If

            FileOpen(99, BATPath, OpenMode.Output)

            PrintLine(99, "@ECHO OFF")
            PrintLine(99, "ECHO Updating Mellafen Navigator...")

            Dim lIdx As Integer

            For lIdx = 0 To UBound(pDir)
                PrintLine(99, "mkdir """ & pBinPath & pDir(lIdx) & """")
            Next lIdx

            PrintLine(99, "EXIT")

            FileClose(99)

            Dim lDirInfo As New DirectoryInfo(BATPath)
            Dim lDirSec As DirectorySecurity = lDirInfo.GetAccessControl()

            lDirSec.AddAccessRule(New FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            lDirInfo.SetAccessControl(lDirSec)

            ' Waits for the batch to finish before deleting it.
            Shell(BATPath, vbHide, True)
            System.IO.File.Delete(BATPath)

        Catch lException As Exception
            MsgBox(lException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Windows logon name in upper case, or Nothing when it cannot be read.
    ''' </summary>
    Public Function MMGetUser()

        Dim cCurrentUser As String = Nothing


        ' The ANSI API fills this fixed 25-character buffer and ends the name with a null
        ' character.
        Dim lUserBuffer As String = New String(" "c, 25)
        Dim lUserBufferSize As Integer = 25
        Dim lUserOK As Integer
        Dim lBufferPos As Integer

        lUserOK = GetUserName(lUserBuffer, lUserBufferSize)
        lBufferPos = InStr(lUserBuffer, vbNullChar)

        ' A null at position 1 or no null at all (InStr returns 0) both leave the result as
        ' Nothing.
        If lBufferPos > 1 Then   ' if successful
            cCurrentUser = UCase(Left(lUserBuffer, lBufferPos - 1))
        End If

        Return cCurrentUser

    End Function

    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

End Module
