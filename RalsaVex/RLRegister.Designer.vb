Partial Class RLRegister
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
    Friend WithEvents txtReg As System.Windows.Forms.TextBox
    Friend WithEvents bCancel As System.Windows.Forms.Button
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents bGetTrial As System.Windows.Forms.Button
    Friend WithEvents txtTrial As System.Windows.Forms.TextBox
    Friend WithEvents bGetReg As System.Windows.Forms.Button
    Friend WithEvents bTrialValidate As System.Windows.Forms.Button
    Friend WithEvents bRegValidate As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bContTrial As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblMsg = New System.Windows.Forms.Label
        Me.txtReg = New System.Windows.Forms.TextBox
        Me.bGetReg = New System.Windows.Forms.Button
        Me.bCancel = New System.Windows.Forms.Button
        Me.bGetTrial = New System.Windows.Forms.Button
        Me.txtTrial = New System.Windows.Forms.TextBox
        Me.bTrialValidate = New System.Windows.Forms.Button
        Me.bRegValidate = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.bContTrial = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblMsg
        '
        Me.lblMsg.ForeColor = System.Drawing.Color.DimGray
        Me.lblMsg.Location = New System.Drawing.Point(8, 8)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(376, 80)
        Me.lblMsg.TabIndex = 0
        Me.lblMsg.Text = "Please supply your Registration Number to continue using this product."
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtReg
        '
        Me.txtReg.Location = New System.Drawing.Point(8, 208)
        Me.txtReg.Name = "txtReg"
        Me.txtReg.Size = New System.Drawing.Size(368, 20)
        Me.txtReg.TabIndex = 1
        Me.txtReg.Text = ""
        '
        'bGetReg
        '
        Me.bGetReg.BackColor = System.Drawing.Color.WhiteSmoke
        Me.bGetReg.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bGetReg.Location = New System.Drawing.Point(8, 232)
        Me.bGetReg.Name = "bGetReg"
        Me.bGetReg.Size = New System.Drawing.Size(152, 23)
        Me.bGetReg.TabIndex = 2
        Me.bGetReg.Text = "Get Registration Number..."
        '
        'bCancel
        '
        Me.bCancel.BackColor = System.Drawing.Color.Snow
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bCancel.Location = New System.Drawing.Point(312, 272)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(64, 23)
        Me.bCancel.TabIndex = 4
        Me.bCancel.Text = "Cancel"
        '
        'bGetTrial
        '
        Me.bGetTrial.BackColor = System.Drawing.Color.WhiteSmoke
        Me.bGetTrial.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bGetTrial.Location = New System.Drawing.Point(8, 144)
        Me.bGetTrial.Name = "bGetTrial"
        Me.bGetTrial.Size = New System.Drawing.Size(152, 23)
        Me.bGetTrial.TabIndex = 6
        Me.bGetTrial.Text = "Get Trial Registration..."
        '
        'txtTrial
        '
        Me.txtTrial.Location = New System.Drawing.Point(8, 120)
        Me.txtTrial.Name = "txtTrial"
        Me.txtTrial.Size = New System.Drawing.Size(368, 20)
        Me.txtTrial.TabIndex = 5
        Me.txtTrial.Text = ""
        '
        'bTrialValidate
        '
        Me.bTrialValidate.BackColor = System.Drawing.Color.WhiteSmoke
        Me.bTrialValidate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bTrialValidate.Location = New System.Drawing.Point(312, 144)
        Me.bTrialValidate.Name = "bTrialValidate"
        Me.bTrialValidate.Size = New System.Drawing.Size(64, 23)
        Me.bTrialValidate.TabIndex = 7
        Me.bTrialValidate.Text = "Validate"
        '
        'bRegValidate
        '
        Me.bRegValidate.BackColor = System.Drawing.Color.WhiteSmoke
        Me.bRegValidate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bRegValidate.Location = New System.Drawing.Point(312, 232)
        Me.bRegValidate.Name = "bRegValidate"
        Me.bRegValidate.Size = New System.Drawing.Size(64, 23)
        Me.bRegValidate.TabIndex = 8
        Me.bRegValidate.Text = "Validate"
        Me.bRegValidate.Visible = False
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.RoyalBlue
        Me.Label1.Location = New System.Drawing.Point(8, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(368, 32)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Fill in your Trial Serial Number and click on Validate or click on Get Trial Regi" & _
        "stration"
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.Color.RoyalBlue
        Me.Label2.Location = New System.Drawing.Point(8, 176)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(368, 32)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Fill in your Full Version Serial Number and click on Validate or click on Get Reg" & _
        "istration Number"
        '
        'bContTrial
        '
        Me.bContTrial.BackColor = System.Drawing.Color.Snow
        Me.bContTrial.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bContTrial.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bContTrial.ForeColor = System.Drawing.SystemColors.ControlText
        Me.bContTrial.Location = New System.Drawing.Point(208, 272)
        Me.bContTrial.Name = "bContTrial"
        Me.bContTrial.Size = New System.Drawing.Size(88, 23)
        Me.bContTrial.TabIndex = 11
        Me.bContTrial.Text = "Continue Trial"
        Me.bContTrial.Visible = False
        '
        'RLRegister
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(386, 304)
        Me.Controls.Add(Me.bContTrial)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bRegValidate)
        Me.Controls.Add(Me.bTrialValidate)
        Me.Controls.Add(Me.bGetTrial)
        Me.Controls.Add(Me.txtTrial)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bGetReg)
        Me.Controls.Add(Me.txtReg)
        Me.Controls.Add(Me.lblMsg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "RLRegister"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " RalsaVex - Register"
        Me.ResumeLayout(False)

    End Sub

End Class
