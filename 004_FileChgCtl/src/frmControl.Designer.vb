Partial Class frmControl
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents btnAction As System.Windows.Forms.Button
    Friend WithEvents cboCommand As System.Windows.Forms.ComboBox
    Friend WithEvents lblControlInfo As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboCommand = New System.Windows.Forms.ComboBox()
        Me.btnAction = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblControlInfo = New System.Windows.Forms.Label()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cboCommand
        '
        Me.cboCommand.Location = New System.Drawing.Point(8, 152)
        Me.cboCommand.Name = "cboCommand"
        Me.cboCommand.Size = New System.Drawing.Size(208, 21)
        Me.cboCommand.TabIndex = 0
        Me.cboCommand.Text = "ComboBox1"
        '
        'btnAction
        '
        Me.btnAction.Location = New System.Drawing.Point(232, 152)
        Me.btnAction.Name = "btnAction"
        Me.btnAction.TabIndex = 1
        Me.btnAction.Text = "Send Action"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 136)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(216, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Choose an Action to Execute:"
        '
        'lblControlInfo
        '
        Me.lblControlInfo.Location = New System.Drawing.Point(16, 24)
        Me.lblControlInfo.Name = "lblControlInfo"
        Me.lblControlInfo.Size = New System.Drawing.Size(280, 88)
        Me.lblControlInfo.TabIndex = 3
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(232, 120)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.TabIndex = 4
        Me.btnRefresh.Text = "Refresh Sts"
        '
        'frmControl
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(312, 181)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnRefresh, Me.lblControlInfo, Me.Label1, Me.btnAction, Me.cboCommand})
        Me.Name = "frmControl"
        Me.Text = "FileChgCtl - Controls FileChgMon Service"
        Me.ResumeLayout(False)

    End Sub

End Class
