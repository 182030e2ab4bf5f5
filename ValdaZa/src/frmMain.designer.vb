<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lblStatus = New System.Windows.Forms.Label
        Me.timHide = New System.Timers.Timer
        Me.timClose = New System.Timers.Timer
        Me.timConnect = New System.Timers.Timer
        CType(Me.timHide, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(32, 24)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(208, 20)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "Checking latest version..."
        '
        'timHide
        '
        Me.timHide.Interval = 1000
        Me.timHide.SynchronizingObject = Me
        '
        'timClose
        '
        Me.timClose.SynchronizingObject = Me
        '
        'timConnect
        '
        Me.timConnect.SynchronizingObject = Me
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 74)
        Me.Controls.Add(Me.lblStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Mellafen Navigator"
        CType(Me.timHide, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timConnect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents timHide As System.Timers.Timer
    Friend WithEvents timClose As System.Timers.Timer
    Friend WithEvents timConnect As System.Timers.Timer

End Class
