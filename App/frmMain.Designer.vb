<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ThumbnailCreator1 As RalsaVex.ThumbnailCreator
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents bOpen As System.Windows.Forms.Button
    Friend WithEvents FileDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveDlg As System.Windows.Forms.SaveFileDialog
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents nHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ThumbnailCreator1 = New RalsaVex.ThumbnailCreator
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.nHeight = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.nWidth = New System.Windows.Forms.NumericUpDown
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblFile = New System.Windows.Forms.Label
        Me.bSave = New System.Windows.Forms.Button
        Me.bOpen = New System.Windows.Forms.Button
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.FileDlg = New System.Windows.Forms.OpenFileDialog
        Me.SaveDlg = New System.Windows.Forms.SaveFileDialog
        Me.pnlTop.SuspendLayout()
        CType(Me.nHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ThumbnailCreator1
        '
        Me.ThumbnailCreator1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ThumbnailCreator1.FileToConvert = Nothing
        Me.ThumbnailCreator1.GotLicense = True
        Me.ThumbnailCreator1.ImageFormat = "JPEG"
        Me.ThumbnailCreator1.ImageQuality = 75
        Me.ThumbnailCreator1.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Default
        Me.ThumbnailCreator1.Location = New System.Drawing.Point(299, 46)
        Me.ThumbnailCreator1.Name = "ThumbnailCreator1"
        Me.ThumbnailCreator1.Size = New System.Drawing.Size(180, 16)
        Me.ThumbnailCreator1.TabIndex = 0
        Me.ThumbnailCreator1.ThumbFilePath = Nothing
        Me.ThumbnailCreator1.ThumbnailHeight = 90
        Me.ThumbnailCreator1.ThumbnailSize = New System.Drawing.Size(85, 90)
        Me.ThumbnailCreator1.ThumbnailWidth = 85
        Me.ThumbnailCreator1.Visible = False
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.nHeight)
        Me.pnlTop.Controls.Add(Me.Label2)
        Me.pnlTop.Controls.Add(Me.nWidth)
        Me.pnlTop.Controls.Add(Me.Label1)
        Me.pnlTop.Controls.Add(Me.lblFile)
        Me.pnlTop.Controls.Add(Me.bSave)
        Me.pnlTop.Controls.Add(Me.bOpen)
        Me.pnlTop.Controls.Add(Me.ThumbnailCreator1)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(513, 71)
        Me.pnlTop.TabIndex = 1
        '
        'nHeight
        '
        Me.nHeight.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nHeight.Location = New System.Drawing.Point(429, 13)
        Me.nHeight.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nHeight.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nHeight.Name = "nHeight"
        Me.nHeight.Size = New System.Drawing.Size(48, 20)
        Me.nHeight.TabIndex = 7
        Me.nHeight.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(388, 17)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Height"
        '
        'nWidth
        '
        Me.nWidth.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nWidth.Location = New System.Drawing.Point(334, 13)
        Me.nWidth.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nWidth.Name = "nWidth"
        Me.nWidth.Size = New System.Drawing.Size(48, 20)
        Me.nWidth.TabIndex = 5
        Me.nWidth.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(296, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Width"
        '
        'lblFile
        '
        Me.lblFile.ForeColor = System.Drawing.Color.Gray
        Me.lblFile.Location = New System.Drawing.Point(12, 38)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(279, 30)
        Me.lblFile.TabIndex = 3
        Me.lblFile.Text = "Label1"
        '
        'bSave
        '
        Me.bSave.Enabled = False
        Me.bSave.Location = New System.Drawing.Point(115, 12)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(90, 23)
        Me.bSave.TabIndex = 2
        Me.bSave.Text = "Save Thumb"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'bOpen
        '
        Me.bOpen.Location = New System.Drawing.Point(12, 12)
        Me.bOpen.Name = "bOpen"
        Me.bOpen.Size = New System.Drawing.Size(75, 23)
        Me.bOpen.TabIndex = 1
        Me.bOpen.Text = "Convert..."
        Me.bOpen.UseVisualStyleBackColor = True
        '
        'pnlMain
        '
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 71)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(513, 221)
        Me.pnlMain.TabIndex = 2
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(513, 292)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RalsaVex ThumbnailCreator Example App"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        CType(Me.nHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
