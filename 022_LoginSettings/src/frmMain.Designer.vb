Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtInfinitiUrl As System.Windows.Forms.TextBox
    Friend WithEvents lblIFUrl As System.Windows.Forms.Label
    Friend WithEvents txtRalteTraAPI As System.Windows.Forms.TextBox
    Friend WithEvents lblRalteTraAPI As System.Windows.Forms.Label
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblWebConfig As System.Windows.Forms.Label
    Friend WithEvents txtWebConfig As System.Windows.Forms.TextBox
    Friend WithEvents grpSQLSettings As System.Windows.Forms.GroupBox
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents cmdSMBrowse As System.Windows.Forms.Button
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtSQLId As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLId As System.Windows.Forms.Label
    Friend WithEvents chkNT As System.Windows.Forms.CheckBox
    Friend WithEvents txtConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents lblConnectionString As System.Windows.Forms.Label
    Friend WithEvents chkCustomString As System.Windows.Forms.CheckBox
    Friend WithEvents grpChisel As System.Windows.Forms.GroupBox
    Friend WithEvents lblProvider As System.Windows.Forms.Label
    Friend WithEvents cbProvider As System.Windows.Forms.ComboBox
    Friend WithEvents lblConnectionSettings As System.Windows.Forms.Label
    Friend WithEvents cbSettings As System.Windows.Forms.ComboBox
    Friend WithEvents cmdConnection As System.Windows.Forms.Button
    Friend WithEvents lblTimeOut As System.Windows.Forms.Label
    Friend WithEvents txtTimeOut As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.grpChisel = New System.Windows.Forms.GroupBox()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.dlgFile = New System.Windows.Forms.OpenFileDialog()
        Me.lblWebConfig = New System.Windows.Forms.Label()
        Me.txtWebConfig = New System.Windows.Forms.TextBox()
        Me.cmdSMBrowse = New System.Windows.Forms.Button()
        Me.grpSQLSettings = New System.Windows.Forms.GroupBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtTimeOut = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.chkCustomString = New System.Windows.Forms.CheckBox()
        Me.lblTimeOut = New System.Windows.Forms.Label()
        Me.txtSQLId = New System.Windows.Forms.TextBox()
        Me.cbProvider = New System.Windows.Forms.ComboBox()
        Me.lblSQLId = New System.Windows.Forms.Label()
        Me.lblProvider = New System.Windows.Forms.Label()
        Me.chkNT = New System.Windows.Forms.CheckBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdConnection = New System.Windows.Forms.Button()
        Me.txtConnectionString = New System.Windows.Forms.TextBox()
        Me.lblConnectionString = New System.Windows.Forms.Label()
        Me.lblConnectionSettings = New System.Windows.Forms.Label()
        Me.cbSettings = New System.Windows.Forms.ComboBox()
        Me.txtRalteTraAPI = New System.Windows.Forms.TextBox()
        Me.lblRalteTraAPI = New System.Windows.Forms.Label()
        Me.txtInfinitiUrl = New System.Windows.Forms.TextBox()
        Me.lblIFUrl = New System.Windows.Forms.Label()
        Me.grpSQLSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpChisel
        '
        Me.grpChisel.Location = New System.Drawing.Point(11, 402)
        Me.grpChisel.Name = "grpChisel"
        Me.grpChisel.Size = New System.Drawing.Size(408, 5)
        Me.grpChisel.TabIndex = 11
        Me.grpChisel.TabStop = False
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(283, 416)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(64, 24)
        Me.cmdOk.TabIndex = 23
        Me.cmdOk.Text = "&Save"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(355, 416)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 24
        Me.cmdCancel.Text = "&Close"
        '
        'dlgFile
        '
        Me.dlgFile.Title = "Albezo Web Site Path"
        '
        'lblWebConfig
        '
        Me.lblWebConfig.Location = New System.Drawing.Point(9, 66)
        Me.lblWebConfig.Name = "lblWebConfig"
        Me.lblWebConfig.Size = New System.Drawing.Size(79, 16)
        Me.lblWebConfig.TabIndex = 2
        Me.lblWebConfig.Text = "File Location:"
        '
        'txtWebConfig
        '
        Me.txtWebConfig.Location = New System.Drawing.Point(8, 88)
        Me.txtWebConfig.Name = "txtWebConfig"
        Me.txtWebConfig.ReadOnly = True
        Me.txtWebConfig.Size = New System.Drawing.Size(368, 20)
        Me.txtWebConfig.TabIndex = 3
        '
        'cmdSMBrowse
        '
        Me.cmdSMBrowse.Location = New System.Drawing.Point(392, 88)
        Me.cmdSMBrowse.Name = "cmdSMBrowse"
        Me.cmdSMBrowse.Size = New System.Drawing.Size(24, 20)
        Me.cmdSMBrowse.TabIndex = 4
        Me.cmdSMBrowse.Text = "..."
        Me.ttMain.SetToolTip(Me.cmdSMBrowse, "Browse for file")
        '
        'grpSQLSettings
        '
        Me.grpSQLSettings.Controls.Add(Me.txtInfinitiUrl)
        Me.grpSQLSettings.Controls.Add(Me.lblIFUrl)
        Me.grpSQLSettings.Controls.Add(Me.txtRalteTraAPI)
        Me.grpSQLSettings.Controls.Add(Me.lblRalteTraAPI)
        Me.grpSQLSettings.Controls.Add(Me.txtPassword)
        Me.grpSQLSettings.Controls.Add(Me.txtTimeOut)
        Me.grpSQLSettings.Controls.Add(Me.lblPassword)
        Me.grpSQLSettings.Controls.Add(Me.lblTimeOut)
        Me.grpSQLSettings.Controls.Add(Me.txtSQLId)
        Me.grpSQLSettings.Controls.Add(Me.cbProvider)
        Me.grpSQLSettings.Controls.Add(Me.lblSQLId)
        Me.grpSQLSettings.Controls.Add(Me.lblProvider)
        Me.grpSQLSettings.Controls.Add(Me.chkNT)
        Me.grpSQLSettings.Controls.Add(Me.txtDatabase)
        Me.grpSQLSettings.Controls.Add(Me.txtServerName)
        Me.grpSQLSettings.Controls.Add(Me.lblDatabase)
        Me.grpSQLSettings.Controls.Add(Me.lblServer)
        Me.grpSQLSettings.Location = New System.Drawing.Point(8, 120)
        Me.grpSQLSettings.Name = "grpSQLSettings"
        Me.grpSQLSettings.Size = New System.Drawing.Size(408, 205)
        Me.grpSQLSettings.TabIndex = 5
        Me.grpSQLSettings.TabStop = False
        Me.grpSQLSettings.Text = "Connection Settings"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(178, 120)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(200, 20)
        Me.txtPassword.TabIndex = 18
        '
        'txtTimeOut
        '
        Me.txtTimeOut.Location = New System.Drawing.Point(178, 70)
        Me.txtTimeOut.Name = "txtTimeOut"
        Me.txtTimeOut.Size = New System.Drawing.Size(200, 20)
        Me.txtTimeOut.TabIndex = 12
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(8, 121)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(64, 16)
        Me.lblPassword.TabIndex = 17
        Me.lblPassword.Text = "Password:"
        '
        'chkCustomString
        '
        Me.chkCustomString.Location = New System.Drawing.Point(248, 328)
        Me.chkCustomString.Name = "chkCustomString"
        Me.chkCustomString.Size = New System.Drawing.Size(168, 21)
        Me.chkCustomString.TabIndex = 19
        Me.chkCustomString.Text = "Custom Connection String"
        Me.chkCustomString.Visible = False
        '
        'lblTimeOut
        '
        Me.lblTimeOut.Location = New System.Drawing.Point(8, 71)
        Me.lblTimeOut.Name = "lblTimeOut"
        Me.lblTimeOut.Size = New System.Drawing.Size(64, 16)
        Me.lblTimeOut.TabIndex = 25
        Me.lblTimeOut.Text = "Time Out:"
        '
        'txtSQLId
        '
        Me.txtSQLId.Location = New System.Drawing.Point(178, 95)
        Me.txtSQLId.MaxLength = 256
        Me.txtSQLId.Name = "txtSQLId"
        Me.txtSQLId.Size = New System.Drawing.Size(200, 20)
        Me.txtSQLId.TabIndex = 16
        '
        'cbProvider
        '
        Me.cbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbProvider.Items.AddRange(New Object() {"SQL Server"})
        Me.cbProvider.Location = New System.Drawing.Point(384, 19)
        Me.cbProvider.Name = "cbProvider"
        Me.cbProvider.Size = New System.Drawing.Size(18, 21)
        Me.cbProvider.TabIndex = 7
        Me.cbProvider.Visible = False
        '
        'lblSQLId
        '
        Me.lblSQLId.Location = New System.Drawing.Point(8, 96)
        Me.lblSQLId.Name = "lblSQLId"
        Me.lblSQLId.Size = New System.Drawing.Size(88, 16)
        Me.lblSQLId.TabIndex = 15
        Me.lblSQLId.Text = "User Id:"
        '
        'lblProvider
        '
        Me.lblProvider.Location = New System.Drawing.Point(392, 16)
        Me.lblProvider.Name = "lblProvider"
        Me.lblProvider.Size = New System.Drawing.Size(10, 10)
        Me.lblProvider.TabIndex = 6
        Me.lblProvider.Text = "Provider:"
        Me.lblProvider.Visible = False
        '
        'chkNT
        '
        Me.chkNT.Location = New System.Drawing.Point(384, 24)
        Me.chkNT.Name = "chkNT"
        Me.chkNT.Size = New System.Drawing.Size(10, 10)
        Me.chkNT.TabIndex = 13
        Me.chkNT.Text = "Use Trusted Connection"
        Me.chkNT.Visible = False
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(178, 45)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(200, 20)
        Me.txtDatabase.TabIndex = 11
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(178, 20)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(200, 20)
        Me.txtServerName.TabIndex = 9
        '
        'lblDatabase
        '
        Me.lblDatabase.Location = New System.Drawing.Point(8, 46)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(56, 16)
        Me.lblDatabase.TabIndex = 10
        Me.lblDatabase.Text = "Database:"
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(8, 21)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(96, 16)
        Me.lblServer.TabIndex = 8
        Me.lblServer.Text = "Server:"
        '
        'cmdConnection
        '
        Me.cmdConnection.Location = New System.Drawing.Point(211, 416)
        Me.cmdConnection.Name = "cmdConnection"
        Me.cmdConnection.Size = New System.Drawing.Size(64, 24)
        Me.cmdConnection.TabIndex = 22
        Me.cmdConnection.Text = "&Test"
        Me.ttMain.SetToolTip(Me.cmdConnection, "Make a test connection using this settings")
        '
        'txtConnectionString
        '
        Me.txtConnectionString.Location = New System.Drawing.Point(11, 350)
        Me.txtConnectionString.Multiline = True
        Me.txtConnectionString.Name = "txtConnectionString"
        Me.txtConnectionString.ReadOnly = True
        Me.txtConnectionString.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtConnectionString.Size = New System.Drawing.Size(408, 44)
        Me.txtConnectionString.TabIndex = 21
        '
        'lblConnectionString
        '
        Me.lblConnectionString.Location = New System.Drawing.Point(9, 328)
        Me.lblConnectionString.Name = "lblConnectionString"
        Me.lblConnectionString.Size = New System.Drawing.Size(104, 16)
        Me.lblConnectionString.TabIndex = 20
        Me.lblConnectionString.Text = "Connection String:"
        '
        'lblConnectionSettings
        '
        Me.lblConnectionSettings.Location = New System.Drawing.Point(10, 12)
        Me.lblConnectionSettings.Name = "lblConnectionSettings"
        Me.lblConnectionSettings.Size = New System.Drawing.Size(112, 16)
        Me.lblConnectionSettings.TabIndex = 0
        Me.lblConnectionSettings.Text = "Connection Settings:"
        '
        'cbSettings
        '
        Me.cbSettings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSettings.Location = New System.Drawing.Point(9, 34)
        Me.cbSettings.Name = "cbSettings"
        Me.cbSettings.Size = New System.Drawing.Size(408, 21)
        Me.cbSettings.TabIndex = 1
        '
        'txtRalteTraAPI
        '
        Me.txtRalteTraAPI.Location = New System.Drawing.Point(178, 148)
        Me.txtRalteTraAPI.Name = "txtRalteTraAPI"
        Me.txtRalteTraAPI.Size = New System.Drawing.Size(200, 20)
        Me.txtRalteTraAPI.TabIndex = 20
        '
        'lblRalteTraAPI
        '
        Me.lblRalteTraAPI.Location = New System.Drawing.Point(8, 149)
        Me.lblRalteTraAPI.Name = "lblRalteTraAPI"
        Me.lblRalteTraAPI.Size = New System.Drawing.Size(164, 19)
        Me.lblRalteTraAPI.TabIndex = 19
        Me.lblRalteTraAPI.Text = "Albezo Web Services Url:"
        '
        'txtInfinitiUrl
        '
        Me.txtInfinitiUrl.Location = New System.Drawing.Point(178, 174)
        Me.txtInfinitiUrl.Name = "txtInfinitiUrl"
        Me.txtInfinitiUrl.Size = New System.Drawing.Size(200, 20)
        Me.txtInfinitiUrl.TabIndex = 22
        '
        'lblIFUrl
        '
        Me.lblIFUrl.Location = New System.Drawing.Point(8, 175)
        Me.lblIFUrl.Name = "lblIFUrl"
        Me.lblIFUrl.Size = New System.Drawing.Size(64, 16)
        Me.lblIFUrl.TabIndex = 21
        Me.lblIFUrl.Text = "Infiniti Url:"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(429, 462)
        Me.Controls.Add(Me.chkCustomString)
        Me.Controls.Add(Me.cmdConnection)
        Me.Controls.Add(Me.cbSettings)
        Me.Controls.Add(Me.lblConnectionSettings)
        Me.Controls.Add(Me.lblConnectionString)
        Me.Controls.Add(Me.txtConnectionString)
        Me.Controls.Add(Me.grpSQLSettings)
        Me.Controls.Add(Me.cmdSMBrowse)
        Me.Controls.Add(Me.txtWebConfig)
        Me.Controls.Add(Me.lblWebConfig)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.grpChisel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Albezo Connection Settings"
        Me.grpSQLSettings.ResumeLayout(False)
        Me.grpSQLSettings.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
