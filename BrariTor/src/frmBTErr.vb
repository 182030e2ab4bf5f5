''' <summary>
''' Shows an error dialog for its caller and blocks until the user or a countdown picks Ignore,
''' Retry or Cancel. ErrorEvent enables the buttons named by a bit mask and builds the message,
''' either from its arguments or from the current Err object through ErrMsgBld. It then labels the
''' caller's assembly, type and method, lists up to five stack frames and shows the form. It spins
''' on DoEvents until a button handler or timRetry clears flgWait, then hides the form, and callers
''' read pRtn and flgRetry to learn the choice.
''' </summary>
Public Class frmBTErr
    Inherits System.Windows.Forms.Form

    Public pProc As String
    ''' <summary>
    ''' This and pRtn = "RETRY" are set by Retry or the countdown, and both are cleared by Cancel;
    ''' Ignore leaves this unchanged and sets pRtn to "IGNORE".
    ''' </summary>
    Public flgRetry As Boolean

    ''' <summary>
    ''' Holds ErrorEvent in its wait loop while True; Ignore, Retry, Cancel and the end of the
    ''' countdown each set it False.
    ''' </summary>
    Dim flgWait As Boolean
    ''' <summary>
    ''' Remaining timer ticks before an automatic retry, counted down by timRetry_Tick.
    ''' </summary>
    Dim AutoRetry As Integer
    Public pUser As String
    ''' <summary>
    ''' Copied from pExtendedDsc before ErrMsgBld runs, because ErrMsgBld appends it to the built
    ''' message.
    ''' </summary>
    Public gExtendedDsc As String

    Public pRtn As String

    Public Sub ErrorEvent(Optional ByVal pQuickError As String = "", Optional ByVal pButton As Byte = 6, Optional ByVal pErr As String = "", Optional ByVal pDsc As String = "", Optional ByVal pRecovery As String = "", Optional ByVal pAutoRetry As Int32 = 0, Optional ByVal pExtendedDsc As String = "")
        'pButton 1=Ignore, 2-Retry, 4=Cancel Sum them for all options.
        Dim StackTrace As StackTrace
        Dim pProgram As String
        Dim pClass As String
        Dim pMethod As String
        Dim pPosition As Integer
        Dim ListItem As ListViewItem
        Dim Frame As StackFrame

        StackTrace = New StackTrace
        Status.Text = ""
        gExtendedDsc = pExtendedDsc

        'Build Error Windows
        cmdIgnore.Enabled = False
        cmdRetry.Enabled = False
        cmdCancel.Enabled = False

        ' Bits are tested separately, so the default 6 enables Retry and Cancel, and 7 enables all
        ' three.
        If (pButton And 1) Then cmdIgnore.Enabled = True
        If (pButton And 2) Then cmdRetry.Enabled = True
        If (pButton And 4) Then cmdCancel.Enabled = True

        ' A message is built from Err only when none is passed; that path also replaces pRecovery,
        ' while a caller-supplied pErr keeps the caller's recovery text.
        If pErr = "" Then
            ErrMsgBld(pErr, pRecovery, pQuickError)
        End If

        ' Frame 0 is ErrorEvent itself, so frame 1 is the method that reported the error.
        Frame = StackTrace.GetFrame(1)
        pProgram = Frame.GetMethod.ReflectedType.Assembly.GetName.Name
        lblProgram.Text = pProgram

        pClass = Frame.GetMethod.ReflectedType.Name
        pMethod = StackTrace.GetFrame(1).GetMethod.Name
        txtError.Text = pClass & ":" & pMethod & vbCrLf & vbCrLf & pErr
        lblRecovery.Text = pRecovery

        ' At most five caller frames are listed, stopping at the first type whose name starts with
        ' "Unsafe". An earlier error's frames are cleared first.
        lvStack.Items.Clear()
        For pPosition = 1 To 5
            Frame = StackTrace.GetFrame(pPosition)
            If Strings.Left(Frame.GetMethod.ReflectedType.Name, 6) = "Unsafe" Then Exit For
            ListItem = New ListViewItem
            ListItem.Text = Frame.GetMethod.ReflectedType.Name
            ListItem.SubItems.Add(StackTrace.GetFrame(pPosition).GetMethod.Name)
            lvStack.Items.Add(ListItem)
        Next

        Me.Show()

        ' A positive count starts the timer; a count of 3 shows 2, 1 and 0 on three ticks and
        ' retries on the fourth.
        If pAutoRetry > 0 Then
            AutoRetry = pAutoRetry
            timRetry.Enabled = True
        End If

        ' Pumps window messages so the buttons and timer can run and clear flgWait; ErrorEvent
        ' does not return before then.
        flgWait = True
        Do While flgWait
            System.Windows.Forms.Application.DoEvents()
        Loop

        Me.Hide()

    End Sub

    ''' <summary>
    ''' Builds pErr from the Err object's number, description and exception, going one inner
    ''' exception deep; a non-empty pQuickError then replaces all of that, and gExtendedDsc is
    ''' appended last with no separator.
    ''' </summary>
    Private Sub ErrMsgBld(ByRef pErr As String, ByRef pRecovery As String, ByVal pQuickError As String)

        pErr = Str(Err.Number) & "-" & Err.Description
        pErr = pErr & vbCrLf & vbCrLf
        If Err.GetException IsNot Nothing Then
            pErr = pErr & "Exception =" & Err.GetException.ToString()
            If Err.GetException.InnerException IsNot Nothing Then
                pErr = pErr & vbCrLf & vbCrLf
                pErr = pErr & "Inner Exception =" & Err.GetException.InnerException.ToString()
            End If
        End If

        If pQuickError <> "" Then pErr = pQuickError

        If gExtendedDsc <> "" Then
            pErr = pErr & gExtendedDsc
        End If

        ' The recovery text is fixed here, overriding whatever the caller passed in pRecovery.
        pRecovery = "Contact Mellafen @ 555-010-0100 with the above information."

    End Sub

    Private Sub cmdRetry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRetry.Click
        pRtn = "RETRY"
        Me.flgRetry = True
        Me.flgWait = False
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        pRtn = ""
        Me.flgRetry = False
        Me.flgWait = False
        ' Cancel ends the whole application, not only this dialog, after clearing the result.
        System.Windows.Forms.Application.Exit()
        Close()
    End Sub
    Private Sub frmBTErr_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    Private Sub timRetry_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timRetry.Tick
        ' The timer is stopped on each tick and restarted only while the count is positive, so it
        ' does not fire again after the retry.
        timRetry.Enabled = False
        If AutoRetry > 0 Then
            AutoRetry -= 1
            Status.Text = "Retrying in " & AutoRetry & " secs."
            timRetry.Enabled = True
        Else
            Status.Text = "Retrying"
            pRtn = "RETRY"
            flgRetry = True
            flgWait = False
        End If
    End Sub

    Private Sub cmdIgnore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIgnore.Click
        pRtn = "IGNORE"
        Me.flgWait = False
    End Sub
End Class
