' Stand-in for the Mellafen Clinical Navigator DLL, which is outside code and not here: the
' loader creates it with its own form and calls FrmMain_Show, which opens a plain window.
Public Class SMXNAV

    Public Sub New(ByVal pLoader As Form)
    End Sub

    Public Sub FrmMain_Show()
        Dim lMain As New Form
        lMain.Text = "Mellafen Clinical Navigator"
        lMain.Show()
    End Sub

End Class
