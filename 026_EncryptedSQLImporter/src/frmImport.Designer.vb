Partial Class frmImport
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblDllInfo As System.Windows.Forms.Label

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

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtSrcFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdSrcBrowse As System.Windows.Forms.Button
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents dlgFileOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dlgSaveAs As System.Windows.Forms.SaveFileDialog
    Friend WithEvents grpSQLSettings As System.Windows.Forms.GroupBox
    Friend WithEvents grpChisel2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtSQLId As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLId As System.Windows.Forms.Label
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonNTLM As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSQL As System.Windows.Forms.RadioButton
    Friend WithEvents lblLog As System.Windows.Forms.Label
    Friend WithEvents txtLogFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdLogBrowse As System.Windows.Forms.Button
    Friend WithEvents cmdImport As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImport))
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.cmdSrcBrowse = New System.Windows.Forms.Button()
        Me.txtSrcFile = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblSource = New System.Windows.Forms.Label()
        Me.dlgFileOpen = New System.Windows.Forms.OpenFileDialog()
        Me.cmdLogBrowse = New System.Windows.Forms.Button()
        Me.txtLogFile = New System.Windows.Forms.TextBox()
        Me.lblLog = New System.Windows.Forms.Label()
        Me.dlgSaveAs = New System.Windows.Forms.SaveFileDialog()
        Me.grpSQLSettings = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSQL = New System.Windows.Forms.RadioButton()
        Me.RadioButtonNTLM = New System.Windows.Forms.RadioButton()
        Me.grpChisel2 = New System.Windows.Forms.GroupBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblSQLId = New System.Windows.Forms.Label()
        Me.txtSQLId = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblDllInfo = New System.Windows.Forms.Label()
        Me.grpSQLSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdImport
        '
        Me.cmdImport.Location = New System.Drawing.Point(224, 238)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(96, 23)
        Me.cmdImport.TabIndex = 42
        Me.cmdImport.Text = "Start Update"
        Me.cmdImport.Enabled = False
        '
        'cmdSrcBrowse
        '
        Me.cmdSrcBrowse.Location = New System.Drawing.Point(392, 32)
        Me.cmdSrcBrowse.Name = "cmdSrcBrowse"
        Me.cmdSrcBrowse.Size = New System.Drawing.Size(24, 23)
        Me.cmdSrcBrowse.TabIndex = 43
        Me.cmdSrcBrowse.Text = "..."
        '
        'txtSrcFile
        '
        Me.txtSrcFile.Location = New System.Drawing.Point(8, 32)
        Me.txtSrcFile.Name = "txtSrcFile"
        Me.txtSrcFile.Size = New System.Drawing.Size(376, 20)
        Me.txtSrcFile.TabIndex = 44
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(336, 238)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 45
        Me.cmdCancel.Text = "Close"
        '
        'lblSource
        '
        Me.lblSource.Location = New System.Drawing.Point(8, 8)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(192, 23)
        Me.lblSource.TabIndex = 46
        Me.lblSource.Text = "Select Migration File to import:"
        '
        'dlgFileOpen
        '
        Me.dlgFileOpen.Title = "Select the DLL file to import"
        '
        'cmdLogBrowse
        '
        Me.cmdLogBrowse.Location = New System.Drawing.Point(392, 254)
        Me.cmdLogBrowse.Name = "cmdLogBrowse"
        Me.cmdLogBrowse.Size = New System.Drawing.Size(24, 20)
        Me.cmdLogBrowse.TabIndex = 40
        Me.cmdLogBrowse.Text = "..."
        Me.cmdLogBrowse.Visible = False
        '
        'txtLogFile
        '
        Me.txtLogFile.Location = New System.Drawing.Point(8, 254)
        Me.txtLogFile.Name = "txtLogFile"
        Me.txtLogFile.ReadOnly = True
        Me.txtLogFile.Size = New System.Drawing.Size(376, 20)
        Me.txtLogFile.TabIndex = 39
        Me.txtLogFile.Visible = False
        '
        'lblLog
        '
        Me.lblLog.Location = New System.Drawing.Point(8, 230)
        Me.lblLog.Name = "lblLog"
        Me.lblLog.Size = New System.Drawing.Size(96, 16)
        Me.lblLog.TabIndex = 41
        Me.lblLog.Text = "Log file:"
        Me.lblLog.Visible = False
        '
        'dlgSaveAs
        '
        Me.dlgSaveAs.FileName = "import.log"
        Me.dlgSaveAs.Title = "Specify the log file path"
        '
        'grpSQLSettings
        '
        Me.grpSQLSettings.Controls.Add(Me.RadioButtonSQL)
        Me.grpSQLSettings.Controls.Add(Me.RadioButtonNTLM)
        Me.grpSQLSettings.Controls.Add(Me.grpChisel2)
        Me.grpSQLSettings.Controls.Add(Me.txtDatabase)
        Me.grpSQLSettings.Controls.Add(Me.txtServerName)
        Me.grpSQLSettings.Controls.Add(Me.lblDatabase)
        Me.grpSQLSettings.Controls.Add(Me.lblServer)
        Me.grpSQLSettings.Controls.Add(Me.lblSQLId)
        Me.grpSQLSettings.Controls.Add(Me.txtSQLId)
        Me.grpSQLSettings.Controls.Add(Me.lblPassword)
        Me.grpSQLSettings.Controls.Add(Me.txtPassword)
        Me.grpSQLSettings.Controls.Add(Me.Label1)
        Me.grpSQLSettings.Location = New System.Drawing.Point(8, 78)
        Me.grpSQLSettings.Name = "grpSQLSettings"
        Me.grpSQLSettings.Size = New System.Drawing.Size(408, 154)
        Me.grpSQLSettings.TabIndex = 47
        Me.grpSQLSettings.TabStop = False
        Me.grpSQLSettings.Text = "SQL Server Settings"
        '
        'RadioButtonSQL
        '
        Me.RadioButtonSQL.Checked = True
        Me.RadioButtonSQL.Location = New System.Drawing.Point(32, 198)
        Me.RadioButtonSQL.Name = "RadioButtonSQL"
        Me.RadioButtonSQL.Size = New System.Drawing.Size(160, 24)
        Me.RadioButtonSQL.TabIndex = 26
        Me.RadioButtonSQL.TabStop = True
        Me.RadioButtonSQL.Text = "SQL Server authentication"
        Me.RadioButtonSQL.Visible = False
        '
        'RadioButtonNTLM
        '
        Me.RadioButtonNTLM.Location = New System.Drawing.Point(32, 174)
        Me.RadioButtonNTLM.Name = "RadioButtonNTLM"
        Me.RadioButtonNTLM.Size = New System.Drawing.Size(152, 24)
        Me.RadioButtonNTLM.TabIndex = 25
        Me.RadioButtonNTLM.Text = "Windows authentication"
        Me.RadioButtonNTLM.Visible = False
        '
        'grpChisel2
        '
        Me.grpChisel2.Location = New System.Drawing.Point(8, 86)
        Me.grpChisel2.Name = "grpChisel2"
        Me.grpChisel2.Size = New System.Drawing.Size(392, 5)
        Me.grpChisel2.TabIndex = 24
        Me.grpChisel2.TabStop = False
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(128, 62)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(264, 20)
        Me.txtDatabase.TabIndex = 11
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(128, 38)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(264, 20)
        Me.txtServerName.TabIndex = 9
        '
        'lblDatabase
        '
        Me.lblDatabase.Location = New System.Drawing.Point(16, 62)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(56, 16)
        Me.lblDatabase.TabIndex = 10
        Me.lblDatabase.Text = "Database:"
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(16, 38)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(96, 16)
        Me.lblServer.TabIndex = 8
        Me.lblServer.Text = "SQL Server:"
        '
        'lblSQLId
        '
        Me.lblSQLId.Location = New System.Drawing.Point(16, 102)
        Me.lblSQLId.Name = "lblSQLId"
        Me.lblSQLId.Size = New System.Drawing.Size(72, 16)
        Me.lblSQLId.TabIndex = 15
        Me.lblSQLId.Text = "Login name:"
        '
        'txtSQLId
        '
        Me.txtSQLId.BackColor = System.Drawing.SystemColors.Window
        Me.txtSQLId.Location = New System.Drawing.Point(128, 102)
        Me.txtSQLId.MaxLength = 256
        Me.txtSQLId.Name = "txtSQLId"
        Me.txtSQLId.Size = New System.Drawing.Size(264, 20)
        Me.txtSQLId.TabIndex = 16
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(16, 126)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(64, 16)
        Me.lblPassword.TabIndex = 17
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(128, 126)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(264, 20)
        Me.txtPassword.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 158)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Connect using:"
        Me.Label1.Visible = False
        '
        'lblDllInfo
        '
        Me.lblDllInfo.AutoSize = True
        Me.lblDllInfo.Location = New System.Drawing.Point(8, 55)
        Me.lblDllInfo.Name = "lblDllInfo"
        Me.lblDllInfo.Size = New System.Drawing.Size(0, 13)
        Me.lblDllInfo.TabIndex = 48
        '
        'frmImport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(427, 281)
        Me.Controls.Add(Me.lblDllInfo)
        Me.Controls.Add(Me.grpSQLSettings)
        Me.Controls.Add(Me.lblLog)
        Me.Controls.Add(Me.cmdLogBrowse)
        Me.Controls.Add(Me.txtLogFile)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.cmdSrcBrowse)
        Me.Controls.Add(Me.txtSrcFile)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblSource)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmImport"
        Me.Text = "Albezo SQL Update Utility"
        Me.grpSQLSettings.ResumeLayout(False)
        Me.grpSQLSettings.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
