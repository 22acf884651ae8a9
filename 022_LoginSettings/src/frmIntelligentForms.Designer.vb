<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIntelligentForms
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpSQLSettings = New System.Windows.Forms.GroupBox
        Me.grpUpdateValues = New System.Windows.Forms.GroupBox
        Me.txtOldCPPassword = New System.Windows.Forms.TextBox
        Me.lblOldCPPassword = New System.Windows.Forms.Label
        Me.txtOldCPUserId = New System.Windows.Forms.TextBox
        Me.lblOldCPUserId = New System.Windows.Forms.Label
        Me.txtOldCPDB = New System.Windows.Forms.TextBox
        Me.lblOldCPDB = New System.Windows.Forms.Label
        Me.txtOldDBServer = New System.Windows.Forms.TextBox
        Me.lblOldDBServer = New System.Windows.Forms.Label
        Me.txtNewInfinitiURL = New System.Windows.Forms.TextBox
        Me.lblNewInfinitiURL = New System.Windows.Forms.Label
        Me.txtOldInfinitiURL = New System.Windows.Forms.TextBox
        Me.lblOldInfinitiURL = New System.Windows.Forms.Label
        Me.txtNewWSAPIURL = New System.Windows.Forms.TextBox
        Me.lblNewWSAPIURL = New System.Windows.Forms.Label
        Me.txtOldWSAPIURL = New System.Windows.Forms.TextBox
        Me.lblOldWSAPIURL = New System.Windows.Forms.Label
        Me.grpInfinitiSettings = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblIFUserId = New System.Windows.Forms.Label
        Me.txtInfinitiDB = New System.Windows.Forms.TextBox
        Me.txtInfinitiUserId = New System.Windows.Forms.TextBox
        Me.lblInfinitiPassword = New System.Windows.Forms.Label
        Me.txtInfinitiPassword = New System.Windows.Forms.TextBox
        Me.grpCPSettings = New System.Windows.Forms.GroupBox
        Me.lblCPDB = New System.Windows.Forms.Label
        Me.lblCPUserId = New System.Windows.Forms.Label
        Me.txtCPUserId = New System.Windows.Forms.TextBox
        Me.txtCPDB = New System.Windows.Forms.TextBox
        Me.lblCPPassword = New System.Windows.Forms.Label
        Me.txtCPPassword = New System.Windows.Forms.TextBox
        Me.txtDBServer = New System.Windows.Forms.TextBox
        Me.lblDBServer = New System.Windows.Forms.Label
        Me.cmdTestConnection = New System.Windows.Forms.Button
        Me.cmdSave = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.grpSQLSettings.SuspendLayout()
        Me.grpUpdateValues.SuspendLayout()
        Me.grpInfinitiSettings.SuspendLayout()
        Me.grpCPSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSQLSettings
        '
        Me.grpSQLSettings.Controls.Add(Me.cmdClose)
        Me.grpSQLSettings.Controls.Add(Me.grpUpdateValues)
        Me.grpSQLSettings.Controls.Add(Me.cmdSave)
        Me.grpSQLSettings.Controls.Add(Me.grpInfinitiSettings)
        Me.grpSQLSettings.Controls.Add(Me.cmdTestConnection)
        Me.grpSQLSettings.Controls.Add(Me.grpCPSettings)
        Me.grpSQLSettings.Controls.Add(Me.txtDBServer)
        Me.grpSQLSettings.Controls.Add(Me.lblDBServer)
        Me.grpSQLSettings.Location = New System.Drawing.Point(12, 22)
        Me.grpSQLSettings.Name = "grpSQLSettings"
        Me.grpSQLSettings.Size = New System.Drawing.Size(496, 613)
        Me.grpSQLSettings.TabIndex = 0
        Me.grpSQLSettings.TabStop = False
        Me.grpSQLSettings.Text = "Connection Settings"
        '
        'grpUpdateValues
        '
        Me.grpUpdateValues.Controls.Add(Me.txtOldCPPassword)
        Me.grpUpdateValues.Controls.Add(Me.lblOldCPPassword)
        Me.grpUpdateValues.Controls.Add(Me.txtOldCPUserId)
        Me.grpUpdateValues.Controls.Add(Me.lblOldCPUserId)
        Me.grpUpdateValues.Controls.Add(Me.txtOldCPDB)
        Me.grpUpdateValues.Controls.Add(Me.lblOldCPDB)
        Me.grpUpdateValues.Controls.Add(Me.txtOldDBServer)
        Me.grpUpdateValues.Controls.Add(Me.lblOldDBServer)
        Me.grpUpdateValues.Controls.Add(Me.txtNewInfinitiURL)
        Me.grpUpdateValues.Controls.Add(Me.lblNewInfinitiURL)
        Me.grpUpdateValues.Controls.Add(Me.txtOldInfinitiURL)
        Me.grpUpdateValues.Controls.Add(Me.lblOldInfinitiURL)
        Me.grpUpdateValues.Controls.Add(Me.txtNewWSAPIURL)
        Me.grpUpdateValues.Controls.Add(Me.lblNewWSAPIURL)
        Me.grpUpdateValues.Controls.Add(Me.txtOldWSAPIURL)
        Me.grpUpdateValues.Controls.Add(Me.lblOldWSAPIURL)
        Me.grpUpdateValues.Location = New System.Drawing.Point(6, 311)
        Me.grpUpdateValues.Name = "grpUpdateValues"
        Me.grpUpdateValues.Size = New System.Drawing.Size(490, 247)
        Me.grpUpdateValues.TabIndex = 16
        Me.grpUpdateValues.TabStop = False
        Me.grpUpdateValues.Text = "Update Values"
        '
        'txtOldCPPassword
        '
        Me.txtOldCPPassword.Location = New System.Drawing.Point(191, 153)
        Me.txtOldCPPassword.Name = "txtOldCPPassword"
        Me.txtOldCPPassword.Size = New System.Drawing.Size(286, 20)
        Me.txtOldCPPassword.TabIndex = 30
        '
        'lblOldCPPassword
        '
        Me.lblOldCPPassword.AutoSize = True
        Me.lblOldCPPassword.Location = New System.Drawing.Point(7, 160)
        Me.lblOldCPPassword.Name = "lblOldCPPassword"
        Me.lblOldCPPassword.Size = New System.Drawing.Size(138, 13)
        Me.lblOldCPPassword.TabIndex = 29
        Me.lblOldCPPassword.Text = "Old Albezo Password:"
        '
        'txtOldCPUserId
        '
        Me.txtOldCPUserId.Location = New System.Drawing.Point(190, 126)
        Me.txtOldCPUserId.Name = "txtOldCPUserId"
        Me.txtOldCPUserId.Size = New System.Drawing.Size(286, 20)
        Me.txtOldCPUserId.TabIndex = 28
        '
        'lblOldCPUserId
        '
        Me.lblOldCPUserId.AutoSize = True
        Me.lblOldCPUserId.Location = New System.Drawing.Point(6, 133)
        Me.lblOldCPUserId.Name = "lblOldCPUserId"
        Me.lblOldCPUserId.Size = New System.Drawing.Size(123, 13)
        Me.lblOldCPUserId.TabIndex = 27
        Me.lblOldCPUserId.Text = "Old Albezo UserId:"
        '
        'txtOldCPDB
        '
        Me.txtOldCPDB.Location = New System.Drawing.Point(191, 100)
        Me.txtOldCPDB.Name = "txtOldCPDB"
        Me.txtOldCPDB.Size = New System.Drawing.Size(286, 20)
        Me.txtOldCPDB.TabIndex = 26
        '
        'lblOldCPDB
        '
        Me.lblOldCPDB.AutoSize = True
        Me.lblOldCPDB.Location = New System.Drawing.Point(7, 107)
        Me.lblOldCPDB.Name = "lblOldCPDB"
        Me.lblOldCPDB.Size = New System.Drawing.Size(138, 13)
        Me.lblOldCPDB.TabIndex = 25
        Me.lblOldCPDB.Text = "Old Albezo Database:"
        '
        'txtOldDBServer
        '
        Me.txtOldDBServer.Location = New System.Drawing.Point(190, 73)
        Me.txtOldDBServer.Name = "txtOldDBServer"
        Me.txtOldDBServer.Size = New System.Drawing.Size(286, 20)
        Me.txtOldDBServer.TabIndex = 24
        '
        'lblOldDBServer
        '
        Me.lblOldDBServer.AutoSize = True
        Me.lblOldDBServer.Location = New System.Drawing.Point(6, 80)
        Me.lblOldDBServer.Name = "lblOldDBServer"
        Me.lblOldDBServer.Size = New System.Drawing.Size(109, 13)
        Me.lblOldDBServer.TabIndex = 23
        Me.lblOldDBServer.Text = "Old Database Server:"
        '
        'txtNewInfinitiURL
        '
        Me.txtNewInfinitiURL.Location = New System.Drawing.Point(191, 206)
        Me.txtNewInfinitiURL.Name = "txtNewInfinitiURL"
        Me.txtNewInfinitiURL.Size = New System.Drawing.Size(286, 20)
        Me.txtNewInfinitiURL.TabIndex = 34
        '
        'lblNewInfinitiURL
        '
        Me.lblNewInfinitiURL.AutoSize = True
        Me.lblNewInfinitiURL.Location = New System.Drawing.Point(7, 213)
        Me.lblNewInfinitiURL.Name = "lblNewInfinitiURL"
        Me.lblNewInfinitiURL.Size = New System.Drawing.Size(87, 13)
        Me.lblNewInfinitiURL.TabIndex = 33
        Me.lblNewInfinitiURL.Text = "New Infiniti URL:"
        '
        'txtOldInfinitiURL
        '
        Me.txtOldInfinitiURL.Location = New System.Drawing.Point(190, 179)
        Me.txtOldInfinitiURL.Name = "txtOldInfinitiURL"
        Me.txtOldInfinitiURL.Size = New System.Drawing.Size(286, 20)
        Me.txtOldInfinitiURL.TabIndex = 32
        '
        'lblOldInfinitiURL
        '
        Me.lblOldInfinitiURL.AutoSize = True
        Me.lblOldInfinitiURL.Location = New System.Drawing.Point(6, 186)
        Me.lblOldInfinitiURL.Name = "lblOldInfinitiURL"
        Me.lblOldInfinitiURL.Size = New System.Drawing.Size(81, 13)
        Me.lblOldInfinitiURL.TabIndex = 31
        Me.lblOldInfinitiURL.Text = "Old Infiniti URL:"
        '
        'txtNewWSAPIURL
        '
        Me.txtNewWSAPIURL.Location = New System.Drawing.Point(191, 47)
        Me.txtNewWSAPIURL.Name = "txtNewWSAPIURL"
        Me.txtNewWSAPIURL.Size = New System.Drawing.Size(286, 20)
        Me.txtNewWSAPIURL.TabIndex = 22
        '
        'lblNewWSAPIURL
        '
        Me.lblNewWSAPIURL.AutoSize = True
        Me.lblNewWSAPIURL.Location = New System.Drawing.Point(7, 54)
        Me.lblNewWSAPIURL.Name = "lblNewWSAPIURL"
        Me.lblNewWSAPIURL.Size = New System.Drawing.Size(140, 13)
        Me.lblNewWSAPIURL.TabIndex = 21
        Me.lblNewWSAPIURL.Text = "New Albezo API URL:"
        '
        'txtOldWSAPIURL
        '
        Me.txtOldWSAPIURL.Location = New System.Drawing.Point(190, 20)
        Me.txtOldWSAPIURL.Name = "txtOldWSAPIURL"
        Me.txtOldWSAPIURL.Size = New System.Drawing.Size(286, 20)
        Me.txtOldWSAPIURL.TabIndex = 20
        '
        'lblOldWSAPIURL
        '
        Me.lblOldWSAPIURL.AutoSize = True
        Me.lblOldWSAPIURL.Location = New System.Drawing.Point(6, 27)
        Me.lblOldWSAPIURL.Name = "lblOldWSAPIURL"
        Me.lblOldWSAPIURL.Size = New System.Drawing.Size(134, 13)
        Me.lblOldWSAPIURL.TabIndex = 19
        Me.lblOldWSAPIURL.Text = "Old Albezo API URL:"
        '
        'grpInfinitiSettings
        '
        Me.grpInfinitiSettings.Controls.Add(Me.Label1)
        Me.grpInfinitiSettings.Controls.Add(Me.lblIFUserId)
        Me.grpInfinitiSettings.Controls.Add(Me.txtInfinitiDB)
        Me.grpInfinitiSettings.Controls.Add(Me.txtInfinitiUserId)
        Me.grpInfinitiSettings.Controls.Add(Me.lblInfinitiPassword)
        Me.grpInfinitiSettings.Controls.Add(Me.txtInfinitiPassword)
        Me.grpInfinitiSettings.Location = New System.Drawing.Point(9, 190)
        Me.grpInfinitiSettings.Name = "grpInfinitiSettings"
        Me.grpInfinitiSettings.Size = New System.Drawing.Size(487, 114)
        Me.grpInfinitiSettings.TabIndex = 15
        Me.grpInfinitiSettings.TabStop = False
        Me.grpInfinitiSettings.Text = "Infiniti"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Infiniti  Database"
        '
        'lblIFUserId
        '
        Me.lblIFUserId.AutoSize = True
        Me.lblIFUserId.Location = New System.Drawing.Point(3, 55)
        Me.lblIFUserId.Name = "lblIFUserId"
        Me.lblIFUserId.Size = New System.Drawing.Size(71, 13)
        Me.lblIFUserId.TabIndex = 11
        Me.lblIFUserId.Text = "Infiniti UserId:"
        '
        'txtInfinitiDB
        '
        Me.txtInfinitiDB.Location = New System.Drawing.Point(190, 23)
        Me.txtInfinitiDB.Name = "txtInfinitiDB"
        Me.txtInfinitiDB.Size = New System.Drawing.Size(283, 20)
        Me.txtInfinitiDB.TabIndex = 10
        '
        'txtInfinitiUserId
        '
        Me.txtInfinitiUserId.Location = New System.Drawing.Point(190, 52)
        Me.txtInfinitiUserId.Name = "txtInfinitiUserId"
        Me.txtInfinitiUserId.Size = New System.Drawing.Size(283, 20)
        Me.txtInfinitiUserId.TabIndex = 12
        '
        'lblInfinitiPassword
        '
        Me.lblInfinitiPassword.AutoSize = True
        Me.lblInfinitiPassword.Location = New System.Drawing.Point(3, 81)
        Me.lblInfinitiPassword.Name = "lblInfinitiPassword"
        Me.lblInfinitiPassword.Size = New System.Drawing.Size(89, 13)
        Me.lblInfinitiPassword.TabIndex = 13
        Me.lblInfinitiPassword.Text = "Infiniti  Password:"
        '
        'txtInfinitiPassword
        '
        Me.txtInfinitiPassword.Location = New System.Drawing.Point(190, 78)
        Me.txtInfinitiPassword.Name = "txtInfinitiPassword"
        Me.txtInfinitiPassword.Size = New System.Drawing.Size(283, 20)
        Me.txtInfinitiPassword.TabIndex = 14
        '
        'grpCPSettings
        '
        Me.grpCPSettings.Controls.Add(Me.lblCPDB)
        Me.grpCPSettings.Controls.Add(Me.lblCPUserId)
        Me.grpCPSettings.Controls.Add(Me.txtCPUserId)
        Me.grpCPSettings.Controls.Add(Me.txtCPDB)
        Me.grpCPSettings.Controls.Add(Me.lblCPPassword)
        Me.grpCPSettings.Controls.Add(Me.txtCPPassword)
        Me.grpCPSettings.Location = New System.Drawing.Point(6, 67)
        Me.grpCPSettings.Name = "grpCPSettings"
        Me.grpCPSettings.Size = New System.Drawing.Size(490, 117)
        Me.grpCPSettings.TabIndex = 14
        Me.grpCPSettings.TabStop = False
        Me.grpCPSettings.Text = "Albezo"
        '
        'lblCPDB
        '
        Me.lblCPDB.AutoSize = True
        Me.lblCPDB.Location = New System.Drawing.Point(6, 29)
        Me.lblCPDB.Name = "lblCPDB"
        Me.lblCPDB.Size = New System.Drawing.Size(144, 13)
        Me.lblCPDB.TabIndex = 3
        Me.lblCPDB.Text = "New Albezo Database:"
        '
        'lblCPUserId
        '
        Me.lblCPUserId.AutoSize = True
        Me.lblCPUserId.Location = New System.Drawing.Point(6, 54)
        Me.lblCPUserId.Name = "lblCPUserId"
        Me.lblCPUserId.Size = New System.Drawing.Size(129, 13)
        Me.lblCPUserId.TabIndex = 5
        Me.lblCPUserId.Text = "New Albezo UserId:"
        '
        'txtCPUserId
        '
        Me.txtCPUserId.Location = New System.Drawing.Point(196, 54)
        Me.txtCPUserId.Name = "txtCPUserId"
        Me.txtCPUserId.Size = New System.Drawing.Size(283, 20)
        Me.txtCPUserId.TabIndex = 6
        '
        'txtCPDB
        '
        Me.txtCPDB.Location = New System.Drawing.Point(196, 22)
        Me.txtCPDB.Name = "txtCPDB"
        Me.txtCPDB.Size = New System.Drawing.Size(283, 20)
        Me.txtCPDB.TabIndex = 4
        '
        'lblCPPassword
        '
        Me.lblCPPassword.AutoSize = True
        Me.lblCPPassword.Location = New System.Drawing.Point(6, 83)
        Me.lblCPPassword.Name = "lblCPPassword"
        Me.lblCPPassword.Size = New System.Drawing.Size(144, 13)
        Me.lblCPPassword.TabIndex = 7
        Me.lblCPPassword.Text = "New Albezo Password:"
        '
        'txtCPPassword
        '
        Me.txtCPPassword.Location = New System.Drawing.Point(196, 80)
        Me.txtCPPassword.Name = "txtCPPassword"
        Me.txtCPPassword.Size = New System.Drawing.Size(283, 20)
        Me.txtCPPassword.TabIndex = 8
        '
        'txtDBServer
        '
        Me.txtDBServer.Location = New System.Drawing.Point(202, 26)
        Me.txtDBServer.Name = "txtDBServer"
        Me.txtDBServer.Size = New System.Drawing.Size(283, 20)
        Me.txtDBServer.TabIndex = 2
        '
        'lblDBServer
        '
        Me.lblDBServer.AutoSize = True
        Me.lblDBServer.Location = New System.Drawing.Point(12, 29)
        Me.lblDBServer.Name = "lblDBServer"
        Me.lblDBServer.Size = New System.Drawing.Size(115, 13)
        Me.lblDBServer.TabIndex = 1
        Me.lblDBServer.Text = "New Database Server:"
        '
        'cmdTestConnection
        '
        Me.cmdTestConnection.Location = New System.Drawing.Point(155, 584)
        Me.cmdTestConnection.Name = "cmdTestConnection"
        Me.cmdTestConnection.Size = New System.Drawing.Size(111, 23)
        Me.cmdTestConnection.TabIndex = 35
        Me.cmdTestConnection.Text = "Test Connection"
        Me.cmdTestConnection.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(272, 584)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(111, 23)
        Me.cmdSave.TabIndex = 36
        Me.cmdSave.Text = "Save"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(389, 584)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(111, 23)
        Me.cmdClose.TabIndex = 37
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'frmIntelligentForms
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(579, 653)
        Me.Controls.Add(Me.grpSQLSettings)
        Me.Name = "frmIntelligentForms"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Intelligent Forms Setup"
        Me.grpSQLSettings.ResumeLayout(False)
        Me.grpSQLSettings.PerformLayout()
        Me.grpUpdateValues.ResumeLayout(False)
        Me.grpUpdateValues.PerformLayout()
        Me.grpInfinitiSettings.ResumeLayout(False)
        Me.grpInfinitiSettings.PerformLayout()
        Me.grpCPSettings.ResumeLayout(False)
        Me.grpCPSettings.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpSQLSettings As System.Windows.Forms.GroupBox
    Friend WithEvents txtInfinitiPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblInfinitiPassword As System.Windows.Forms.Label
    Friend WithEvents txtInfinitiUserId As System.Windows.Forms.TextBox
    Friend WithEvents lblIFUserId As System.Windows.Forms.Label
    Friend WithEvents txtCPPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblCPPassword As System.Windows.Forms.Label
    Friend WithEvents txtCPUserId As System.Windows.Forms.TextBox
    Friend WithEvents lblCPUserId As System.Windows.Forms.Label
    Friend WithEvents grpCPSettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblCPDB As System.Windows.Forms.Label
    Friend WithEvents txtCPDB As System.Windows.Forms.TextBox
    Friend WithEvents txtInfinitiDB As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDBServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDBServer As System.Windows.Forms.Label
    Friend WithEvents grpInfinitiSettings As System.Windows.Forms.GroupBox
    Friend WithEvents cmdTestConnection As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents grpUpdateValues As System.Windows.Forms.GroupBox
    Friend WithEvents txtNewInfinitiURL As System.Windows.Forms.TextBox
    Friend WithEvents lblNewInfinitiURL As System.Windows.Forms.Label
    Friend WithEvents txtOldInfinitiURL As System.Windows.Forms.TextBox
    Friend WithEvents lblOldInfinitiURL As System.Windows.Forms.Label
    Friend WithEvents txtNewWSAPIURL As System.Windows.Forms.TextBox
    Friend WithEvents lblNewWSAPIURL As System.Windows.Forms.Label
    Friend WithEvents txtOldWSAPIURL As System.Windows.Forms.TextBox
    Friend WithEvents lblOldWSAPIURL As System.Windows.Forms.Label
    Friend WithEvents txtOldCPPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblOldCPPassword As System.Windows.Forms.Label
    Friend WithEvents txtOldCPUserId As System.Windows.Forms.TextBox
    Friend WithEvents lblOldCPUserId As System.Windows.Forms.Label
    Friend WithEvents txtOldCPDB As System.Windows.Forms.TextBox
    Friend WithEvents lblOldCPDB As System.Windows.Forms.Label
    Friend WithEvents txtOldDBServer As System.Windows.Forms.TextBox
    Friend WithEvents lblOldDBServer As System.Windows.Forms.Label
End Class
