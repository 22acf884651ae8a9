' A Windows form that lets an operator choose a migration DLL and a log file, check a SQL Server
' login against configured roles and database state, and then pass the package to
' SQLImpMain.InitPackage. Choosing a DLL validates it against the settings and enables the import
' button. Clicking import runs SQLLoginCheck first and starts the migration only when the check
' returns a positive value. State is shared through MainApp: msLogFile is set by both browse
' handlers and read by every logging call, and bSilent and bPreValidation change how the code
' reports and validates. Failures go through WriteToLogFile and set the process exit code to -1.
Imports System.Data.SqlClient
Imports System.IO

Public Class frmImport

    'settings variables
    Private Const DLL_FILTER As String = "Migration files (*.dll)|*.dll"
    ''' <summary>
    ''' Two filter pairs; the first pair, .log, is the one selected when the dialog opens.
    ''' </summary>
    Private Const LOG_FILTER As String = "LOG files (*.log)|*.log|Text files (*.txt)|*.txt"

    ''' <summary>
    ''' InitializeComponent must run before any handler touches the designer-created controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'form events
    Private Sub cmdSrcBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSrcBrowse.Click
        ' Holds the position of the file extension, which is used to build a default log file name
        ' from the DLL path.
        Dim iPos As Integer

        'show user a SIMMOpenFileDialog list
        dlgFileOpen.Filter = DLL_FILTER
        ' Putting the wildcard in the name box makes the dialog list only DLLs at first.
        dlgFileOpen.FileName = "*.dll"
        dlgFileOpen.InitialDirectory = Application.StartupPath()

        ' If the user cancels, the text boxes, the label and the import button keep their previous
        ' state.
        If dlgFileOpen.ShowDialog() = DialogResult.OK Then
            'show the file name on the source file text box
            txtSrcFile.Text = dlgFileOpen.FileName.Trim
            lblDllInfo.ForeColor = System.Drawing.Color.Black
            lblDllInfo.Text = ""
            ' The existence check comes first because GetVersionInfo throws FileNotFoundException
            ' for a missing path.
            If Not System.IO.File.Exists(txtSrcFile.Text) Then
                lblDllInfo.ForeColor = System.Drawing.Color.Red
                lblDllInfo.Text = "Error: The file does not exist.."
                cmdImport.Enabled = False
                Exit Sub
            End If

            'Determine the DLL file version
            Dim vi As FileVersionInfo
            vi = System.Diagnostics.FileVersionInfo.GetVersionInfo(txtSrcFile.Text)

            ' pre-validation: file name
            Dim asDllList() As String = New String() {}
            Dim asVersionNumber() As String = New String() {}

            ' The settings are comma lists, and Split does not trim them, so entries must match
            ' exactly: "A.dll, B.dll" gives " B.dll", which never equals "B.dll".
            asDllList = MainApp.AppSetting("FMDllList").Split(",")
            asVersionNumber = MainApp.AppSetting("VersionTo").Split(",")

            ' The name and version checks run only in pre-validation mode; otherwise any existing
            ' DLL is accepted and its version is only displayed.
            If MainApp.bPreValidation Then
                Dim sMsg As String = String.Empty

                If Not System.IO.File.Exists(txtSrcFile.Text) Then
                    ' The exit code is recorded for when the process ends, while the form stays
                    ' open so the user can choose another file.
                    System.Environment.ExitCode = -1

                    sMsg = "Error: Can not find the migration file."
                    lblDllInfo.ForeColor = System.Drawing.Color.Red
                    cmdImport.Enabled = False
                    Exit Sub

                End If

                ' Only the bare file name is compared, without its directory, and Contains on a
                ' string array uses ordinal equality, so "Mig.DLL" does not match a listed
                ' "Mig.dll".
                If Not asDllList.Contains(New System.IO.FileInfo(txtSrcFile.Text).Name) Then
                    System.Environment.ExitCode = -1

                    sMsg = "Error: The migration file name is invalid."
                    lblDllInfo.ForeColor = System.Drawing.Color.Red
                    lblDllInfo.Text = sMsg
                    cmdImport.Enabled = False
                    Exit Sub
                End If

                ' pre-validation: verion number
                If Not asVersionNumber.Contains(vi.FileVersion) Then
                    System.Environment.ExitCode = -1

                    sMsg = "Error: The migration file version(" & vi.FileVersion & ") is invalid."
                    lblDllInfo.ForeColor = System.Drawing.Color.Red
                    lblDllInfo.Text = sMsg
                    cmdImport.Enabled = False
                    Exit Sub

                End If
            End If

            ' This success path is reached when every pre-validation check passes, or at once when
            ' pre-validation is off.
            lblDllInfo.ForeColor = System.Drawing.Color.Black
            lblDllInfo.Text = "Version: " + vi.FileVersion
            cmdImport.Enabled = True

            'Get the default log file name
            iPos = txtSrcFile.Text.ToUpper.LastIndexOf(".DLL")
            ' The .TXT search is a fallback for source paths that have no .DLL extension.
            If iPos <= 0 Then iPos = txtSrcFile.Text.ToUpper.LastIndexOf(".TXT")
            ' iPos > 0 rules out "not found" (-1), and the equality requires the extension to end
            ' the path; if either fails, the log box keeps its earlier value.
            If iPos > 0 And iPos = txtSrcFile.Text.Length - 4 Then
                txtLogFile.Text = txtSrcFile.Text.Substring(0, iPos) & ".log"
                ' Logging reads MainApp.msLogFile rather than the text box, so the two must be
                ' kept in step.
                MainApp.msLogFile = txtLogFile.Text
            End If

        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Ends the message loop; any exit code set earlier stays in place.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: check the file name, check the login and databases, then start the
    ''' migration only on success.
    ''' </summary>
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click

        'Start process
        Dim strSrcFile As String
        Dim iLength As Integer
        Dim iReturn As Integer

        iLength = 0

        ' Clears the console so that the echoes from this run appear on their own.
        Console.Clear()

        strSrcFile = txtSrcFile.Text.Trim

        iLength = strSrcFile.Length
        If iLength = 0 Then
            ' An empty name stops the run before any database contact; the message box is forced
            ' here, and nothing at all is shown if no log path is set.
            WriteToLogFile(MainApp.msLogFile, "The migration file name is empty.", True)
            Exit Sub

        Else
            ' Verify the logins and Database and schema connections
            iReturn = SQLLoginCheck(txtServerName.Text, txtDatabase.Text, txtSQLId.Text, txtPassword.Text, MainApp.msLogFile, MainApp.bSilent)

            ' SQLLoginCheck returns 1 on success and -1 on any failure, so only a fully passed
            ' check reaches InitPackage.
            If iReturn > 0 Then
                ' lauch  migration
                If (RadioButtonNTLM.Checked) Then
                    ' With Windows authentication, empty credentials go to InitPackage, so
                    ' anything typed in the disabled boxes is ignored.
                    SQLImpMain.InitPackage(txtServerName.Text, txtDatabase.Text, "", "", strSrcFile, MainApp.msLogFile, MainApp.bSilent, MainApp.msAppName, MainApp.bPreValidation)
                Else
                    SQLImpMain.InitPackage(txtServerName.Text, txtDatabase.Text, txtSQLId.Text, txtPassword.Text, strSrcFile, MainApp.msLogFile, MainApp.bSilent, MainApp.msAppName, MainApp.bPreValidation)
                End If

            Else
                ' A failed check is logged without a message box; the check itself has already
                ' reported the specific reason.
                WriteToLogFile(MainApp.msLogFile, "Exit Code:-1", False)
                System.Environment.ExitCode = -1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Validates the inputs, opens a first connection to check server roles, then connects to each
    ''' configured database to check database roles, the version and prerequisite state (main entry
    ''' only) and the default schema. The first failed check logs its reason and returns -1; any
    ''' exception is logged and also returns -1; 1 comes back only when everything passes. bSilent
    ''' is inverted to decide whether WriteToLogFile shows a message box.
    ''' </summary>
    Public Function SQLLoginCheck(ByVal strServer As String, ByVal strCPDatabase As String, ByVal strUserId As String, ByVal strPassword As String, ByVal strLogFile As String, Optional ByVal bSilent As Boolean = False, Optional ByVal strAppName As String = "SQLImport") As Integer
        ' Verify both DB and Server account
        ' If the database is not list on SQL setting then return OK on the Main DB
        Dim ServerRole() As String
        Dim DBRole() As String
        Dim DatabaseArray() As String
        Dim DBSchema As String

        ' Each setting is a comma list; blank entries, such as the one after a trailing comma, are
        ' skipped in the role loops.
        ServerRole = (MainApp.AppSetting("ServerRole").Split(","))

        DBRole = (MainApp.AppSetting("DatabaseRole").Split(","))

        DatabaseArray = (MainApp.AppSetting("Database").Split(","))
        DBSchema = MainApp.AppSetting("DBSchema")
        ' This is a substring test, so any Mode value containing "MarketRelease" turns on release
        ' mode, which skips the per-database role checks.
        Dim bReleaseMode As Boolean = MainApp.AppSetting("Mode").Contains("MarketRelease")

        Dim serverName As String = strServer
        Dim strDatabase As String = strCPDatabase
        Dim userID As String = strUserId
        Dim password As String = strPassword

        Dim connStr As String
        Dim bHasServerRole As Boolean = False
        Dim bDBReference As Boolean = False
        Dim bHasSysAdmin As Boolean = False
        Dim strSrcDatabase As String = String.Empty
        Dim strTempDB As String = String.Empty
        Dim strVersionFrom As String = String.Empty
        Dim bIsArcDB As Boolean = False
        Dim bCodeIsNotEmpty As Boolean = False

        ' The first two messages go to MainApp.msLogFile and the later ones to strLogFile; the
        ' form's caller passes the same path for both.
        If String.IsNullOrEmpty(serverName.Trim) Then
            WriteToLogFile(MainApp.msLogFile, "SQL server name is required.", Not bSilent)
            Return -1
        ElseIf String.IsNullOrEmpty(strDatabase.Trim) Then
            WriteToLogFile(MainApp.msLogFile, "Database name is required.", Not bSilent)
            Return -1
        ElseIf Not RadioButtonNTLM.Checked AndAlso String.IsNullOrEmpty(userID.Trim) Then
            WriteToLogFile(strLogFile, "User Id is required.", Not bSilent)
            Return -1
        ElseIf Not RadioButtonNTLM.Checked AndAlso String.IsNullOrEmpty(password.Trim) Then
            WriteToLogFile(strLogFile, "Password is required.", Not bSilent)
            Return -1
        End If

        ' The authentication type is chosen from the credential values themselves: when both are
        ' empty, a trusted connection is used.
        If userID = "" And password = "" Then
            connStr = "server=" & serverName & ";" + "Trusted_Connection=Yes;database=" & strDatabase
        Else
            connStr = "server=" & serverName & ";" + "uid=" & userID & ";pwd= " & password & ";database=" & strDatabase
        End If

        Try
            ' This first connection is used only for the server-level role checks and is closed
            ' before the per-database loop opens its own connections.
            Using con As SqlConnection = New SqlConnection(connStr)
                con.Open()

                'Albezo 11.1.0
                For Each sRole As String In ServerRole
                    If sRole.Trim.Length = 0 Then Continue For

                    ' Returns two flags: membership in the configured role and membership in
                    ' sysadmin. ISNULL turns the NULL returned for an unknown role name into 0,
                    ' which counts as not a member.
                    Using command As SqlCommand = New SqlCommand("SELECT ISNULL(IS_SRVROLEMEMBER(@ServerRole, SUSER_SNAME()) ,0), ISNULL(IS_SRVROLEMEMBER('sysadmin', SUSER_SNAME()) ,0)", con)

                        Dim myparam As New SqlParameter
                        myparam.ParameterName = "@ServerRole"
                        myparam.Value = sRole
                        command.Parameters.Add(myparam)

                        Using myReader As SqlDataReader = command.ExecuteReader()

                            myReader.Read()

                            bHasServerRole = Convert.ToBoolean(myReader.Item(0))
                            ' Convert.ToBoolean maps any nonzero value to True; once sysadmin is
                            ' found the loop stops, later roles go unchecked, and bHasSysAdmin
                            ' stays True, which skips the database role checks below.
                            bHasSysAdmin = Convert.ToBoolean(myReader.Item(1))

                            ' End if the SQL is allow to create DB or that account can do the upgrade
                            If bHasSysAdmin Then Exit For

                            ' exit if the script does not  meet the server role
                            If Not bHasServerRole Then
                                ' A single missing server role fails the whole check.
                                WriteToLogFile(strLogFile, "SQL account for upgrade must have " & sRole & " server role.", Not bSilent)
                                Return -1
                            End If
                        End Using
                    End Using
                Next
            End Using

            For Each strDBElement As String In DatabaseArray
                Dim strDB As String

                ' Keyword matching ignores case because of ToUpper; any other entry is used as a
                ' literal database name.
                If strDBElement.ToUpper = "ALBEZO" Then
                    strDB = strCPDatabase
                ElseIf strDBElement.ToUpper = "CPTEMPDB" Then
                    ' CPTEMPDB resolves to the database name read in the ALBEZO branch
                    ' below, so ALBEZO must come before CPTEMPDB in the "Database" setting;
                    ' otherwise strSrcDatabase is still empty and the entry is skipped.
                    strDB = strSrcDatabase
                Else
                    strDB = strDBElement
                End If

                ' An empty resolved name skips that entry entirely, including its schema check,
                ' for example CPTEMPDB after strSrcDatabase was cleared.
                If strDB.Length > 0 Then

                    If userID = "" And password = "" Then
                        connStr = "server=" & serverName & ";" + "Trusted_Connection=Yes;database=" & strDB
                    Else
                        connStr = "server=" & serverName & ";" + "uid=" & userID & ";pwd= " & password & ";database=" & strDB
                    End If

                    ' Each database gets its own connection, so SESSION_USER and the role and
                    ' schema queries are evaluated in that database.
                    Using con2 As SqlConnection = New SqlConnection(connStr)
                        con2.Open()

                        ' Database roles are checked only outside release mode and only for
                        ' accounts that are not sysadmin.
                        If Not bReleaseMode And Not bHasSysAdmin Then

                            For Each sRole As String In DBRole
                                If sRole.Trim.Length = 0 Then Continue For

                                Using cmd As SqlCommand = New SqlCommand("SELECT ISNULL(IS_ROLEMEMBER(@DatabaseRole, SESSION_USER) ,0)", con2)

                                    Dim param As New SqlParameter
                                    param.ParameterName = "@DatabaseRole"
                                    param.Value = sRole
                                    cmd.Parameters.Add(param)

                                    Using reader As SqlDataReader = cmd.ExecuteReader()

                                        reader.Read()
                                        bDBReference = Convert.ToBoolean(reader.Item(0))

                                        If Not bDBReference Then
                                            ' The message names the configured element (e.g.
                                            ' ALBEZO or CPTEMPDB), not the resolved database
                                            ' name.
                                            WriteToLogFile(strLogFile, "SQL account used for upgrade must have '" + sRole + "' role for database [" + strDBElement + "].", Not bSilent)
                                            Return -1
                                        End If

                                    End Using
                                End Using
                            Next
                        End If

                        ' Only the main entry is probed for version state, and the probe sets
                        ' strSrcDatabase, which a later CPTEMPDB entry resolves to.
                        If strDBElement.ToUpper = "ALBEZO" Then

                            ' The query returns one row per serversettings row: the highest
                            ' VersionHistory number that starts with the VersionFrom setting, and
                            ' a CodeIsNotEmpty flag that OUTER APPLY plus ISNULL sets to 0 when no
                            ' VersionInfo description matches.
                            Using cmdVersion As SqlCommand = New SqlCommand("SELECT CPTempDB, a.VersionFrom, IsArcDB, ISNULL(b.CodeIsNotEmpty, 0x0) AS CodeIsNotEmpty FROM dbo.serversettings " +
                            "CROSS JOIN (SELECT MAX(VersionNumber) AS VersionFrom FROM VersionHistory WHERE VersionNumber LIKE @VersionFrom + '%') AS a " +
                            "OUTER APPLY (SELECT TOP 1 CAST(1 AS BIT) AS CodeIsNotEmpty FROM VersionInfo WHERE Description LIKE '%CPCode%' OR Description LIKE '%CPArchiving%') AS b", con2)

                                Dim versionParam As New SqlParameter
                                versionParam.ParameterName = "@VersionFrom"
                                versionParam.Value = MainApp.AppSetting("VersionFrom")
                                cmdVersion.Parameters.Add(versionParam)

                                Using reader As SqlDataReader = cmdVersion.ExecuteReader()

                                    ' Only the first row is read; if serversettings is empty,
                                    ' reading the items throws, and the outer Catch logs that and
                                    ' returns -1.
                                    reader.Read()
                                    ' MAX over no matching rows gives NULL, and DBNull converts to
                                    ' an empty string, which the prerequisite test below treats as
                                    ' missing.
                                    strVersionFrom = reader.Item(1).ToString()
                                    strSrcDatabase = reader.Item(0).ToString()
                                    bIsArcDB = Convert.ToBoolean(reader.Item(2))
                                    bCodeIsNotEmpty = Convert.ToBoolean(reader.Item(3))
                                End Using
                            End Using

                            ' For CPArchiving, there is no CPCode, thus, bCodeIsNot exist (=false), but then will check if VersionInfo contains the first CPArchiving record (similar as CPCode), if not importing
                            If bCodeIsNotEmpty Then
                                ' IF NOT EXISTS keeps repeated runs from inserting this
                                ' VersionInfo row twice; the write happens whether or not
                                ' pre-validation is on.
                                Using cmdVersionInfo As SqlCommand = New SqlCommand("IF NOT EXISTS(SELECT TOP 1 1 FROM VersionInfo WHERE Version = 20161026153934350) " &
                                                                                            " INSERT VersionInfo([Version], AppliedOn, [Description]) SELECT 20161026153934350, GETDATE(), 'm20161026153934350CPArchiving_CPC_2016_03904' ", con2)
                                    cmdVersionInfo.ExecuteNonQuery()
                                End Using
                            End If

                            ' Only in pre-validation mode is a missing VersionFrom an error, and
                            ' it is excused only for an archive database whose flag shows no
                            ' matching VersionInfo entry (bIsArcDB True, bCodeIsNotEmpty False).
                            If strVersionFrom.Length <= 0 And MainApp.bPreValidation Then
                                If Not (bIsArcDB And Not bCodeIsNotEmpty) Then
                                    WriteToLogFile(strLogFile, "Please check Albezo prerequisite (" + MainApp.AppSetting("VersionFrom") + ") has been installed properly.", Not bSilent)
                                    Return -1
                                End If
                            End If

                            ' verify if the database exist, if not checks if it has enough permision to create the database
                            Using cmdDB As SqlCommand = New SqlCommand("EXEC msdb..SP_EXECUTESQL N'SELECT ISNULL((SELECT TOP 1 1 FROM master.sys.databases WHERE Name = @DBName), 0), ISNULL(IS_ROLEMEMBER(''db_owner'', SESSION_USER) ,0)*ISNULL(IS_SRVROLEMEMBER(''dbcreator'', SUSER_SNAME()) ,0)* ISNULL(IS_SRVROLEMEMBER(''securityadmin'', SUSER_SNAME()) ,0)', N'@DBName sysname', @DBName = @SrcDatabase", con2)

                                ' Column 0 says whether the source database exists. Column 1
                                ' multiplies three membership flags (db_owner, dbcreator and
                                ' securityadmin), so it is 1 only when all three hold, and any 0
                                ' or NULL gives 0.
                                Dim dbParam As New SqlParameter
                                dbParam.ParameterName = "@SrcDatabase"
                                dbParam.Value = strSrcDatabase
                                cmdDB.Parameters.Add(dbParam)

                                Using reader As SqlDataReader = cmdDB.ExecuteReader()

                                    reader.Read() 'db_ownter then can create the DB
                                    ' If the database exists, nothing changes. If it is missing
                                    ' and the account has all three roles, the name is cleared so
                                    ' the later CPTEMPDB entry is skipped. If it is missing and a
                                    ' role is lacking, the check fails.
                                    If Not Convert.ToBoolean(reader.Item(0)) Then
                                        If Not Convert.ToBoolean(reader.Item(1)) Then
                                            WriteToLogFile(strLogFile, "Database [" + strSrcDatabase + "] doesn't exist, please ensure SQL account has enough permission to re-create the database(recommend to use a 'sa' equivalent account).", Not bSilent)

                                            Return -1
                                        Else
                                            strSrcDatabase = String.Empty
                                        End If
                                    End If

                                End Using
                            End Using
                        End If

                        ' The comparison uses the configured entry, not the resolved name, so
                        ' CPTEMPDB is still schema-checked and only a literal TEMPDB entry is
                        ' exempt.
                        If strDBElement.ToUpper <> "TEMPDB" Then
                            ' Check in sys.syslogins that the default schema is dbo.

                            Using cmdSchema As SqlCommand = New SqlCommand("select default_schema_name from sys.syslogins l INNER JOIN sys.database_principals p  ON p.sid = l.sid where loginname = SUSER_SNAME()", con2)
                                ' The join matches the login to a database user by sid; when no
                                ' row comes back, the schema check passes.
                                Using reader As SqlDataReader = cmdSchema.ExecuteReader()
                                    If reader.HasRows Then

                                        reader.Read() 'return the values
                                        If reader.Item(0).ToString <> DBSchema Then
                                            WriteToLogFile(strLogFile, "SQL account [" + userID + "] used for upgrade is not mapped with '" + DBSchema + "' schema for database [" + strDBElement + "].", Not bSilent)
                                            Return -1
                                        End If
                                    End If
                                End Using
                            End Using
                        End If
                    End Using

                End If
            Next
        Catch ex As Exception
            ' Connection errors, SQL errors and failed reads all end here with their message
            ' logged.
            WriteToLogFile(strLogFile, ex.Message, Not bSilent)
            Return -1
        End Try

        ' Reached only after every configured database has passed every check that applies to it.
        Return 1
    End Function

    ''' <summary>
    ''' Appends one line with a timestamp to the log, then echoes the text in a message box or on
    ''' the console. Returns the text length, or -1 when the log path is empty, in which case
    ''' nothing is written or shown.
    ''' </summary>
    Public Function WriteToLogFile(ByVal strLogFile As String, ByVal strText As String, Optional ByVal bShowMsgBox As Boolean = False) As Integer

        Dim iReturn As Integer = -1
        If strLogFile <> "" Then
            Dim objWriter As StreamWriter = Nothing
            Try
                objWriter = File.AppendText(strLogFile)
                ' The line format is year-month-day and 24-hour time, a tab, then the text.
                objWriter.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + vbTab + strText)
                objWriter.Flush()
                objWriter.Close()

                If bShowMsgBox = True Then
                    MessageBox.Show(strText)
                Else
                    Console.WriteLine(vbCrLf + strText)
                End If
            Catch err As Exception
                System.Environment.ExitCode = -1
                ' The exit code is set before rethrowing; the new exception carries only the
                ' original message.
                Throw New Exception(err.Message)
            Finally

                'clean up objects
                objWriter = Nothing
            End Try

            ' The length is taken only after a successful write and echo.
            iReturn = strText.Length
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Handles the log browse button; the path the user chooses replaces the one derived from the
    ''' DLL name, until another DLL is chosen.
    ''' </summary>
    Private Sub cmdTarBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogBrowse.Click
        'show user a SIMMSaveAs dialog box
        dlgSaveAs.Filter = LOG_FILTER
        ' The wildcard name makes the dialog list only files that match the filter at first.
        dlgSaveAs.FileName = "*.log"

        If dlgSaveAs.ShowDialog() = DialogResult.OK Then
            'show the file name on the source file text box
            txtLogFile.Text = dlgSaveAs.FileName.Trim
            ' Updates the shared path so that later log writes use the chosen file.
            MainApp.msLogFile = txtLogFile.Text
        End If
    End Sub

    ''' <summary>
    ''' The credential labels and boxes are enabled only for SQL authentication.
    ''' </summary>
    Private Sub RadioButtonSQL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSQL.CheckedChanged
        If (RadioButtonSQL.Checked = True) Then
            Me.lblSQLId.Enabled = True
            Me.lblPassword.Enabled = True
            Me.txtSQLId.Enabled = True
            Me.txtPassword.Enabled = True
        Else
            Me.lblSQLId.Enabled = False
            Me.lblPassword.Enabled = False
            Me.txtSQLId.Enabled = False
            Me.txtPassword.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the SQL handler, so both handlers leave the same enabled state for any given
    ''' selection.
    ''' </summary>
    Private Sub RadioButtonNTLM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonNTLM.CheckedChanged
        If (RadioButtonNTLM.Checked = True) Then
            Me.lblSQLId.Enabled = False
            Me.lblPassword.Enabled = False
            Me.txtSQLId.Enabled = False
            Me.txtPassword.Enabled = False
        Else
            Me.lblSQLId.Enabled = True
            Me.lblPassword.Enabled = True
            Me.txtSQLId.Enabled = True
            Me.txtPassword.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Leaves e.Cancel unchanged, so any file the dialog accepts closes it normally.
    ''' </summary>
    Private Sub dlgFileOpen_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dlgFileOpen.FileOk

    End Sub

End Class
