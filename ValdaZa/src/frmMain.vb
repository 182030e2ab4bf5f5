Option Explicit On

Imports System.Reflection
Imports System.Data.SqlClient

Public Class frmMain

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(frmMain)
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Index As Integer
        Dim Procs() As System.Diagnostics.Process
        Dim StartOK As Boolean
        Dim MultiSession As Boolean
        Dim Args() As String
        Dim NavAssembly As Assembly
        Dim NavType As Type
        Dim NavInstance As Object
        Dim Params(0) As Object
        Dim NavMethod As MethodInfo
        Dim CNN As String

        On Error GoTo ErrorHandler

        Me.Show()
        Application.DoEvents()

        gProcessID = System.Diagnostics.Process.GetCurrentProcess().Id

        Args = Environment.GetCommandLineArgs

        MMStatus = lblStatus
        Initialize()

        ' Index runs 0 to 10, so the file gets 11 attempts with one second between them.
        Do Until StartOK = True

            If Index > 10 Then Exit Do

            StartOK = BTCore.cINI.LoadFile(IniPath, False)

            If StartOK = True Then Exit Do

            Index = Index + 1
            System.Threading.Thread.Sleep(1000)

        Loop

        If StartOK = False Then
            MsgBox("Unable to load Mellafen.ini", MsgBoxStyle.Critical, "Mellafen Clinical Navigator")
            Application.Exit()
            Exit Sub
        End If

        'Check for MULTISESSION switch
        If BTCore.cINI.Find("MELLAFEN", "MULTISESSION", "", False) = "YES" Then
            MultiSession = True
        End If

        'Check for optional arguments
        If UBound(Args) > 0 Then MultiSession = True

        If MultiSession = False Then
            ' This count includes the current process, so a value above 1 means another copy is
            ' already running.
            Procs = System.Diagnostics.Process.GetProcessesByName("ValdaZa")
            If Procs.Length > 1 Then
                MsgBox("Navigator is already running.")
                ' The close goes through a timer so it happens after Load has returned.
                timClose.Enabled = True
                Exit Sub
            End If
        End If

        ' Args(1) names an INI section. Its CNN, WAN and GETLATEST values overwrite the MELLAFEN
        ' section and are saved, so every later read uses that profile. A missing key is stored as
        ' empty.
        If UBound(Args) > 0 Then
            BTCore.cCNN = New clsCNN(BTCore.cINI.Find(Args(1), "CNN", "", False), False)
            BTCore.cINI.Change("MELLAFEN", "CNN", BTCore.cINI.Find(Args(1), "CNN", "", False))
            BTCore.cINI.Change("MELLAFEN", "WAN", BTCore.cINI.Find(Args(1), "WAN", "", False))
            BTCore.cINI.Change("MELLAFEN", "GETLATEST", BTCore.cINI.Find(Args(1), "GETLATEST", "", False))
            BTCore.cINI.Save("")
        End If

        CNN = BTCore.cINI.Find("MELLAFEN", "CNN", "", False)

        ServerDetails_Initialize(CNN)

        'Parameters used in SNO table and utilities should be initialized after server details are pulled
        'from sysobjects.
        Initialize()

        lblStatus.Text = "Connecting to server..."

        Application.DoEvents()

        BTCore.cCNN = New clsCNN(CNN, False)

        'Get the environment (Binaries) that current user has access for.

        Dim LastUser As String = BTCore.cINI.Find("MELLAFEN", "LASTUSER", "", False)
        cSecUser = New clsDataSet("SecUser", BTCore.cCNN.gCNN, Nothing)

        ' Single quotes are doubled so the user name stays inside the string literal.
        Dim Row_SecUser As DataRow = cSecUser.Row_Get("SELECT * " & _
                                              "FROM SecUser " & _
                                              "WHERE UserID = '" & Replace(LastUser, "'", "''") & "'")

        'Get user's own environment
        If Row_SecUser Is Nothing Then
            gEnvironment = "PRODUCTION"
        Else
            gEnvironment = Trim(Row_SecUser.Item("BinPath"))

            'If the user has set to default only, then set environment back to production.
            If gEnvironment = "*DEFAULT" Or gEnvironment = "" Then
                gEnvironment = "PRODUCTION"
            End If
        End If

        'Check for update and copy latest files from server
        If BTCore.cINI.Find("MELLAFEN", "GETLATEST", "", False) <> "NO" Then MMGetLatest()

        'Get the latest files then load the DLLs
        NavAssembly = Assembly.LoadFrom(BinPath & "SMXNAV.DLL")
        ' The type must have a constructor taking this form and a public FrmMain_Show with no
        ' parameters.
        NavType = NavAssembly.GetType("SMXNAV.SMXNAV")

        NavMethod = NavType.GetMethod("FrmMain_Show")

        Params(0) = Me
        NavInstance = Activator.CreateInstance(NavType, Params)
        NavMethod.Invoke(NavInstance, Nothing)

        'Navigator has taken over the processing.  If the Navigator interface is
        'closed, this process will continue to run in the background with an
        'invisible form.  The process will end when the startup loader is closed.
        Me.Show()
        timHide.Enabled = True

        Exit Sub

ErrorHandler:
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        Select Case cFrmBTErr.pRtn

            Case "RETRY"
                ' Resume runs the failing statement again. Any other answer ends the thread.
                Resume
            Case Else
        End Select

        Application.ExitThread()

    End Sub

    Private Sub timHide_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timHide.Elapsed

        timHide.Enabled = False

        Me.Hide()

    End Sub

    Private Sub timClose_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timClose.Elapsed

        Me.Close()

    End Sub

End Class
