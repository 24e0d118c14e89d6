Partial Class frmRegister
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
    Friend WithEvents gpbNotRegistered As System.Windows.Forms.GroupBox
    Friend WithEvents gpbExistingUsers As System.Windows.Forms.GroupBox
    Friend WithEvents lblNotRegisteredMessage As System.Windows.Forms.Label
    Friend WithEvents lnkRegistration As System.Windows.Forms.LinkLabel
    Friend WithEvents lblExistingUserMessage As System.Windows.Forms.Label
    Friend WithEvents txtRegistrationId As System.Windows.Forms.TextBox
    Friend WithEvents lblRegistrationId As System.Windows.Forms.Label
    Friend WithEvents cmdRegister As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmRegister))
        Me.gpbNotRegistered = New System.Windows.Forms.GroupBox
        Me.gpbExistingUsers = New System.Windows.Forms.GroupBox
        Me.lblNotRegisteredMessage = New System.Windows.Forms.Label
        Me.lnkRegistration = New System.Windows.Forms.LinkLabel
        Me.lblExistingUserMessage = New System.Windows.Forms.Label
        Me.txtRegistrationId = New System.Windows.Forms.TextBox
        Me.lblRegistrationId = New System.Windows.Forms.Label
        Me.cmdRegister = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.gpbNotRegistered.SuspendLayout()
        Me.gpbExistingUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'gpbNotRegistered
        '
        Me.gpbNotRegistered.Controls.Add(Me.lnkRegistration)
        Me.gpbNotRegistered.Controls.Add(Me.lblNotRegisteredMessage)
        Me.gpbNotRegistered.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gpbNotRegistered.Location = New System.Drawing.Point(8, 8)
        Me.gpbNotRegistered.Name = "gpbNotRegistered"
        Me.gpbNotRegistered.Size = New System.Drawing.Size(440, 112)
        Me.gpbNotRegistered.TabIndex = 1
        Me.gpbNotRegistered.TabStop = False
        Me.gpbNotRegistered.Text = "Not yet registered?"
        '
        'gpbExistingUsers
        '
        Me.gpbExistingUsers.Controls.Add(Me.cmdRegister)
        Me.gpbExistingUsers.Controls.Add(Me.lblRegistrationId)
        Me.gpbExistingUsers.Controls.Add(Me.txtRegistrationId)
        Me.gpbExistingUsers.Controls.Add(Me.lblExistingUserMessage)
        Me.gpbExistingUsers.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gpbExistingUsers.Location = New System.Drawing.Point(8, 128)
        Me.gpbExistingUsers.Name = "gpbExistingUsers"
        Me.gpbExistingUsers.Size = New System.Drawing.Size(440, 88)
        Me.gpbExistingUsers.TabIndex = 0
        Me.gpbExistingUsers.TabStop = False
        Me.gpbExistingUsers.Text = "Existing Users"
        '
        'lblNotRegisteredMessage
        '
        Me.lblNotRegisteredMessage.Location = New System.Drawing.Point(8, 24)
        Me.lblNotRegisteredMessage.Name = "lblNotRegisteredMessage"
        Me.lblNotRegisteredMessage.Size = New System.Drawing.Size(424, 48)
        Me.lblNotRegisteredMessage.TabIndex = 0
        Me.lblNotRegisteredMessage.Text = "By registering Media Audio Cutter, all the limitations in the shareware version w" & _
            "ill be removed. You can cut media clips into any length you like, and upload you" & _
            "r DRM-MP3 files to our server."
        '
        'lnkRegistration
        '
        Me.lnkRegistration.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkRegistration.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lnkRegistration.Font = New System.Drawing.Font("PMingLiU", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lnkRegistration.Location = New System.Drawing.Point(8, 80)
        Me.lnkRegistration.Name = "lnkRegistration"
        Me.lnkRegistration.Size = New System.Drawing.Size(424, 23)
        Me.lnkRegistration.TabIndex = 1
        Me.lnkRegistration.TabStop = True
        Me.lnkRegistration.Text = "Click here to read more about registering Media Audio Cutter!"
        Me.lnkRegistration.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblExistingUserMessage
        '
        Me.lblExistingUserMessage.Location = New System.Drawing.Point(8, 24)
        Me.lblExistingUserMessage.Name = "lblExistingUserMessage"
        Me.lblExistingUserMessage.Size = New System.Drawing.Size(424, 23)
        Me.lblExistingUserMessage.TabIndex = 0
        Me.lblExistingUserMessage.Text = "Please input the registration ID below and press ""Register"" to continue."
        '
        'txtRegistrationId
        '
        Me.txtRegistrationId.Location = New System.Drawing.Point(96, 56)
        Me.txtRegistrationId.Name = "txtRegistrationId"
        Me.txtRegistrationId.Size = New System.Drawing.Size(264, 22)
        Me.txtRegistrationId.TabIndex = 2
        Me.txtRegistrationId.Text = ""
        '
        'lblRegistrationId
        '
        Me.lblRegistrationId.Location = New System.Drawing.Point(8, 56)
        Me.lblRegistrationId.Name = "lblRegistrationId"
        Me.lblRegistrationId.Size = New System.Drawing.Size(88, 23)
        Me.lblRegistrationId.TabIndex = 1
        Me.lblRegistrationId.Text = "Registration ID:"
        Me.lblRegistrationId.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmdRegister
        '
        Me.cmdRegister.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRegister.Location = New System.Drawing.Point(368, 56)
        Me.cmdRegister.Name = "cmdRegister"
        Me.cmdRegister.Size = New System.Drawing.Size(64, 23)
        Me.cmdRegister.TabIndex = 3
        Me.cmdRegister.Text = "&Register"
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdClose.Location = New System.Drawing.Point(376, 224)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "&Close"
        '
        'frmRegister
        '
        Me.AcceptButton = Me.cmdRegister
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 15)
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(456, 254)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.gpbExistingUsers)
        Me.Controls.Add(Me.gpbNotRegistered)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegister"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Register"
        Me.gpbNotRegistered.ResumeLayout(False)
        Me.gpbExistingUsers.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
