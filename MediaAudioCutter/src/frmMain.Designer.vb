Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblMediaFile As System.Windows.Forms.Label
    Friend WithEvents txtMediaFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents cmdMediaInformation As System.Windows.Forms.Button
    Friend WithEvents lblBitrate As System.Windows.Forms.Label
    Friend WithEvents cboBitrate As System.Windows.Forms.ComboBox
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
    Friend WithEvents cmdUpload As System.Windows.Forms.Button
    Friend WithEvents cmdRegister As System.Windows.Forms.Button
    Friend WithEvents ofdOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSave As System.Windows.Forms.SaveFileDialog

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMediaFile = New System.Windows.Forms.Label
        Me.txtMediaFile = New System.Windows.Forms.TextBox
        Me.cmdOpen = New System.Windows.Forms.Button
        Me.cmdMediaInformation = New System.Windows.Forms.Button
        Me.lblBitrate = New System.Windows.Forms.Label
        Me.cboBitrate = New System.Windows.Forms.ComboBox
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.cmdUpload = New System.Windows.Forms.Button
        Me.cmdRegister = New System.Windows.Forms.Button
        Me.ofdOpen = New System.Windows.Forms.OpenFileDialog
        Me.sfdSave = New System.Windows.Forms.SaveFileDialog
        Me.SuspendLayout()
        '
        'lblMediaFile
        '
        Me.lblMediaFile.Location = New System.Drawing.Point(8, 8)
        Me.lblMediaFile.Name = "lblMediaFile"
        Me.lblMediaFile.Size = New System.Drawing.Size(72, 23)
        Me.lblMediaFile.TabIndex = 0
        Me.lblMediaFile.Text = "Media file:"
        Me.lblMediaFile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtMediaFile
        '
        Me.txtMediaFile.Location = New System.Drawing.Point(80, 8)
        Me.txtMediaFile.Name = "txtMediaFile"
        Me.txtMediaFile.ReadOnly = True
        Me.txtMediaFile.Size = New System.Drawing.Size(280, 22)
        Me.txtMediaFile.TabIndex = 1
        Me.txtMediaFile.Text = ""
        '
        'cmdOpen
        '
        Me.cmdOpen.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdOpen.Location = New System.Drawing.Point(368, 8)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(80, 23)
        Me.cmdOpen.TabIndex = 2
        Me.cmdOpen.Text = "&Open..."
        '
        'cmdMediaInformation
        '
        Me.cmdMediaInformation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdMediaInformation.Location = New System.Drawing.Point(8, 48)
        Me.cmdMediaInformation.Name = "cmdMediaInformation"
        Me.cmdMediaInformation.Size = New System.Drawing.Size(136, 23)
        Me.cmdMediaInformation.TabIndex = 3
        Me.cmdMediaInformation.Text = "&Media Information..."
        '
        'lblBitrate
        '
        Me.lblBitrate.Location = New System.Drawing.Point(216, 48)
        Me.lblBitrate.Name = "lblBitrate"
        Me.lblBitrate.Size = New System.Drawing.Size(144, 23)
        Me.lblBitrate.TabIndex = 4
        Me.lblBitrate.Text = "AAC+ bitrate (kbit/s):"
        Me.lblBitrate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cboBitrate
        '
        Me.cboBitrate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBitrate.Items.AddRange(New Object() {"24", "32", "48", "64", "96"})
        Me.cboBitrate.Location = New System.Drawing.Point(368, 48)
        Me.cboBitrate.Name = "cboBitrate"
        Me.cboBitrate.Size = New System.Drawing.Size(80, 23)
        Me.cboBitrate.TabIndex = 5
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSaveAs.Location = New System.Drawing.Point(8, 88)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Size = New System.Drawing.Size(136, 23)
        Me.cmdSaveAs.TabIndex = 6
        Me.cmdSaveAs.Text = "&Save As..."
        '
        'cmdUpload
        '
        Me.cmdUpload.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdUpload.Location = New System.Drawing.Point(152, 88)
        Me.cmdUpload.Name = "cmdUpload"
        Me.cmdUpload.Size = New System.Drawing.Size(136, 23)
        Me.cmdUpload.TabIndex = 7
        Me.cmdUpload.Text = "&DRM-MP3 Upload"
        '
        'cmdRegister
        '
        Me.cmdRegister.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRegister.Location = New System.Drawing.Point(368, 88)
        Me.cmdRegister.Name = "cmdRegister"
        Me.cmdRegister.Size = New System.Drawing.Size(80, 23)
        Me.cmdRegister.TabIndex = 8
        Me.cmdRegister.Text = "&Register..."
        '
        'ofdOpen
        '
        Me.ofdOpen.Filter = "Media files (*.mp3;*.wav;*.aac)|*.mp3;*.wav;*.aac|All files (*.*)|*.*"
        '
        'sfdSave
        '
        Me.sfdSave.Filter = "MP3 (*.mp3)|*.mp3|AAC+ (*.aac)|*.aac|DM (*.dm)|*.dm"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 15)
        Me.ClientSize = New System.Drawing.Size(456, 120)
        Me.Controls.Add(Me.lblMediaFile)
        Me.Controls.Add(Me.txtMediaFile)
        Me.Controls.Add(Me.cmdOpen)
        Me.Controls.Add(Me.cmdMediaInformation)
        Me.Controls.Add(Me.lblBitrate)
        Me.Controls.Add(Me.cboBitrate)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmdUpload)
        Me.Controls.Add(Me.cmdRegister)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Media Audio Cutter"
        Me.ResumeLayout(False)

    End Sub

End Class
