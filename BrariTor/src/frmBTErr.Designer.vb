<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBTErr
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
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
	Friend WithEvents lblProgram As System.Windows.Forms.Label
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents Recovery As System.Windows.Forms.GroupBox
	Friend WithEvents lblRecovery As System.Windows.Forms.Label
	Friend WithEvents timRetry As System.Windows.Forms.Timer
	Friend WithEvents Status As System.Windows.Forms.StatusBar
    Friend WithEvents cmdIgnore As System.Windows.Forms.Button
    Friend WithEvents cmdRetry As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lvStack As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtError As TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBTErr))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblProgram = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Recovery = New System.Windows.Forms.GroupBox()
        Me.lblRecovery = New System.Windows.Forms.Label()
        Me.cmdIgnore = New System.Windows.Forms.Button()
        Me.cmdRetry = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Status = New System.Windows.Forms.StatusBar()
        Me.timRetry = New System.Windows.Forms.Timer(Me.components)
        Me.lvStack = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtError = New TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.Recovery.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(20, 16)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 28)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'lblProgram
        '
        Me.lblProgram.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgram.Location = New System.Drawing.Point(60, 20)
        Me.lblProgram.Name = "lblProgram"
        Me.lblProgram.Size = New System.Drawing.Size(216, 28)
        Me.lblProgram.TabIndex = 1
        Me.lblProgram.Text = "Unknown Program"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtError)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 60)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(444, 100)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Error "
        '
        'Recovery
        '
        Me.Recovery.Controls.Add(Me.lblRecovery)
        Me.Recovery.Location = New System.Drawing.Point(24, 284)
        Me.Recovery.Name = "Recovery"
        Me.Recovery.Size = New System.Drawing.Size(448, 92)
        Me.Recovery.TabIndex = 4
        Me.Recovery.TabStop = False
        Me.Recovery.Text = "Recovery"
        '
        'lblRecovery
        '
        Me.lblRecovery.Location = New System.Drawing.Point(8, 16)
        Me.lblRecovery.Name = "lblRecovery"
        Me.lblRecovery.Size = New System.Drawing.Size(428, 64)
        Me.lblRecovery.TabIndex = 0
        Me.lblRecovery.Text = "Recovery"
        '
        'cmdIgnore
        '
        Me.cmdIgnore.Image = CType(resources.GetObject("cmdIgnore.Image"), System.Drawing.Image)
        Me.cmdIgnore.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdIgnore.Location = New System.Drawing.Point(116, 384)
        Me.cmdIgnore.Name = "cmdIgnore"
        Me.cmdIgnore.Size = New System.Drawing.Size(64, 44)
        Me.cmdIgnore.TabIndex = 5
        Me.cmdIgnore.Text = "Ignore"
        Me.cmdIgnore.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'cmdRetry
        '
        Me.cmdRetry.Image = CType(resources.GetObject("cmdRetry.Image"), System.Drawing.Image)
        Me.cmdRetry.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdRetry.Location = New System.Drawing.Point(224, 384)
        Me.cmdRetry.Name = "cmdRetry"
        Me.cmdRetry.Size = New System.Drawing.Size(64, 44)
        Me.cmdRetry.TabIndex = 6
        Me.cmdRetry.Text = "Retry"
        Me.cmdRetry.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'cmdCancel
        '
        Me.cmdCancel.Image = CType(resources.GetObject("cmdCancel.Image"), System.Drawing.Image)
        Me.cmdCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdCancel.Location = New System.Drawing.Point(336, 384)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 44)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'Status
        '
        Me.Status.Location = New System.Drawing.Point(0, 448)
        Me.Status.Name = "Status"
        Me.Status.Size = New System.Drawing.Size(492, 22)
        Me.Status.TabIndex = 8
        '
        'timRetry
        '
        Me.timRetry.Interval = 1000
        '
        'lvStack
        '
        Me.lvStack.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvStack.Location = New System.Drawing.Point(24, 184)
        Me.lvStack.Name = "lvStack"
        Me.lvStack.Size = New System.Drawing.Size(444, 96)
        Me.lvStack.TabIndex = 9
        Me.lvStack.UseCompatibleStateImageBehavior = False
        Me.lvStack.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Type"
        Me.ColumnHeader1.Width = 150
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Method"
        Me.ColumnHeader2.Width = 290
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 168)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Stack Information"
        '
        'txtError
        '
        Me.txtError.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtError.Location = New System.Drawing.Point(8, 19)
        Me.txtError.Multiline = True
        Me.txtError.Name = "txtError"
        Me.txtError.ReadOnly = True
        Me.txtError.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtError.Size = New System.Drawing.Size(428, 75)
        Me.txtError.TabIndex = 0
        '
        'frmBTErr
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(492, 470)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lvStack)
        Me.Controls.Add(Me.Status)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdRetry)
        Me.Controls.Add(Me.cmdIgnore)
        Me.Controls.Add(Me.Recovery)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblProgram)
        Me.Controls.Add(Me.PictureBox1)
        Me.Name = "frmBTErr"
        Me.Text = "Mellafen Error Control"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Recovery.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
