' A Windows Forms dialog that reads, edits, tests and saves the database connection string of one
' chosen application setting, stored in a global.asa script, a Web.config or .exe.config file, or
' an INI file. Choosing a setting in cbSettings runs SetUpConstruct, which loads the key prefixes
' for that setting into mConnection, and SetupCombos, which fills the provider list. Browsing for
' a file runs GetConnStringFromFile and decrypts the result, then splits it into text boxes whose
' change handlers rebuild txtConnectionString one name=value pair at a time through
' UpdateConnectionString. bInitializing mutes those handlers while code refills controls. A
' successful TestSqlConnection sets bConnectionTested, and UpdateConfigSettings will not save
' until that flag is set.
Imports Albezo.CommonServices
Imports System.IO
Imports System.Data.OleDb
Imports Albezo.CommonServices.DataAccess
Imports System.Xml

''' <summary>
''' The form keeps its state in three places: the controls, the mConnection prefixes and two flags.
''' Any new path that changes the selected setting or provider must reset these in the same order
''' the existing handlers use.
''' </summary>
Public Class frmMain

#Region " Private constants"
    ''' <summary>
    ''' Each constant is the KeyValue of one cbSettings entry, and every Select Case in the form
    ''' branches on these codes. A new setting has to be added to each of those Select blocks, or it
    ''' falls through and leaves the provider, prefixes or file handling unset.
    ''' </summary>
    Private Const ENT_SETTINGS As String = "ENT"
    Private Const ENT_RPT_SETTINGS As String = "ENT_RPT"
    Private Const SQLSETTINGS As String = "SQL"
    Private Const RD_RPT_SETTINGS As String = "RD_RPT"
    Private Const CP_SERVICES As String = "CP_SERVICES"
    Private Const TT_SETTINGS As String = "TT"
    Private Const UPD_INI As String = "UPD_INI"
    Private Const ARC_SRC As String = "ARC_SRC"
    Private Const ARC_DEST As String = "ARC_DEST"
    Private Const EXT_REST_API As String = "EXT_REST_API"
    Private Const INTELLIGENT_FORMS As String = "INTELLIGENT_FORMS"
    Private Const IF_SETTINGS As String = "IF_SETTINGS"
    Private Const INFINITI_SCHEDULER As String = "INFINITI_SCHEDULER"
    Private Const WEBSOCKETS As String = "WEB_SOCKETS"

    ''' <summary>
    ''' This name is written as the database= value of the LicenseDB appSettings entry when a
    ''' Web.config-type setting is saved.
    ''' </summary>
    Private Const LICENSE_DB As String = "License80"

    ''' <summary>
    ''' These captions go on lblServer. ReInitProviderSelection picks TXT_ORA_SOURCE for a provider
    ''' index above 0 and TXT_SQL_SOURCE otherwise.
    ''' </summary>
    Private Const TXT_ORA_SOURCE As String = "Data Source:"
    Private Const TXT_SQL_SOURCE As String = "Server:"
    ''' <summary>
    ''' SQL_PROV is written as the provider= value of Enterprise strings, and ORA_PROV is written
    ''' for provider indexes above 0. SQL_ODBC takes the place of the provider pair in the dsn2 line
    ''' of global.asa.
    ''' </summary>
    Private Const SQL_PROV As String = "MSOLEDBSQL"
    Private Const ORA_PROV As String = "OraOLEDB.Oracle"
    Private Const SQL_ODBC As String = "{SQL Server}"
    Private Const SQL_SHAPE As String = "MSDataShape"
    ''' <summary>
    ''' These two names serve both as cbProvider values and as the argument given to
    ''' CPProviderFactory when a connection is tested.
    ''' </summary>
    Private Const DOTNET_SQL_PROV As String = "SqlClient"
    Private Const DOTNET_ORA_PROV As String = "OleDB"

    ''' <summary>
    ''' Every stored connection string is a list of name=value pairs separated by this character.
    ''' The KeyPress handlers block it so that a typed value cannot split into extra pairs.
    ''' </summary>
    Private Const DELIMITER As String = ";"
    ''' <summary>
    ''' Every prefix ends in '=' so that GetNamedValue and UpdateConnectionString can read or
    ''' replace the value that starts right after the prefix.
    ''' </summary>
    Private Const ASA_PROV_PREFIX As String = "provider="
    Private Const ASA_ODBC_PREFIX As String = "driver="
    Private Const ASA_PROV_APP As String = "app=ALBEZO"
    Private Const ASA_PROV_PASSWORD As String = "password="
    Private Const DOTNET_PROV_PASSWORD As String = "pwd="   'MSDOTNET
    ''' <summary>
    ''' PLSQLRSet=1 is added whenever the provider index is above 0 (see the 'for longs' notes
    ''' further down).
    ''' </summary>
    Private Const ORA_SQL_RSET As String = "PLSQLRSet="
    Private Const ORA_PROV_UID As String = "User ID="
    Private Const ORA_PROV_PASSWORD As String = "Password="
    Private Const ORA_DATA_SOURCE As String = "Data Source="
    ''' <summary>
    ''' These are the default prefixes that SetUpConstruct loads for every setting except
    ''' IF_SETTINGS and INFINITI_SCHEDULER. GetNamedValue matches them without regard to case, but
    ''' UpdateConnectionString matches them with case.
    ''' </summary>
    Private Const CONN_STRING_SERVER As String = "server="
    Private Const CONN_STRING_DATABASE As String = "database="
    Private Const CONN_STRING_UID As String = "uid="
    Private Const CONN_STRING_AUTH As String = "Trusted_Connection="
    Private Const CONN_STRING_TIMEOUT As String = "TimeOut="

    ''' <summary>
    ''' These prefixes suit the connectionStrings/add entry used by IF_SETTINGS and
    ''' INFINITI_SCHEDULER. Those strings carry no trusted or timeout pair.
    ''' </summary>
    Private Const IF_CATALOG As String = "Initial Catalog="
    Private Const IF_DATA_SOURCE As String = "Data Source="
    Private Const IF_USERID As String = "User Id="
    Private Const IF_PASSWORD As String = "Password="

    ''' <summary>
    ''' The markers are all upper case because global.asa lines are upper-cased before they are
    ''' searched. The closing quote inside each marker stops SESSION("DSN") from matching lines such
    ''' as SESSION("DSN2") or SESSION("DATADSN").
    ''' </summary>
    Private Const SESSION_DSN As String = "SESSION(""DSN"")"
    Private Const SESSION_DATA_DSN As String = "SESSION(""DATADSN"")"
    Private Const SESSION_DB_TYPE As String = "SESSION(""DATABASETYPE"")"
    Private Const SESSION_XML As String = "SESSION(""DSN2"")"
    Private Const SESSION_REP_DSN As String = "SESSION(""REPORTSDSN"")"
    Private Const SESSION_REPDATA_DSN As String = "SESSION(""REPORTSDATADSN"")"

#End Region

#Region " Private variables"
    ''' <summary>
    ''' Set to True while code clears or rebinds controls so that the TextChanged and
    ''' SelectedIndexChanged handlers return early and leave txtConnectionString alone. Every place
    ''' that sets it also puts it back to False before leaving.
    ''' </summary>
    Private bInitializing As Boolean
    ''' <summary>
    ''' Only a successful TestSqlConnection sets this flag. Browsing, changing the setting and
    ''' toggling chkCustomString clear it, and UpdateConfigSettings refuses to save while it is
    ''' False.
    ''' </summary>
    Private bConnectionTested As Boolean
    ''' <summary>
    ''' This holds the name= prefixes for the current setting and provider, not the values
    ''' themselves. SetUpConstruct fills it, ReInitProviderSelection adjusts it per provider, and it
    ''' is read by every call to UpdateConnectionString and GetNamedValue.
    ''' </summary>
    Private mConnection As ConnectionString
    Private msCookie As String = String.Empty
    Private msFPath As String = String.Empty
#End Region

    'API declarations for WritePrivateProfileString and GetPrivateProfileString (INI file access)
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" _
       (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' The Win32 call copies the value, or the default when the key is missing, into the caller's
    ''' buffer and returns the number of characters copied, not counting the final null.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
       (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' A 1024-space string serves as the output buffer, so any value longer than the buffer comes
    ''' back cut short. With SectionName or KeyName set to Nothing, the API fills the buffer with
    ''' every section name or key name, each ending in a null character. Substring(0, rc) keeps
    ''' those inner nulls, so a file with sections A and B returns "A", null, "B", null.
    ''' </summary>
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        'Declaring Local variables
        Dim MyArray As String, rc As Integer

        'Fill MyArray variable to 1024 characters to use as a buffer
        MyArray = Space$(1024)

        'Passing the buffer to the API to be filled
        rc = GetPrivateProfileString(SectionName, KeyName, DefaultValue, MyArray, MyArray.Length, INIPath)

        'Returning only the characters the API wrote into the buffer
        If rc > 0 Then
            INIRead = MyArray.Substring(0, rc)
        Else
            ' rc is 0 when the key is missing and the default is empty, and also when the stored
            ' value is empty. Both cases return "".
            INIRead = ""
        End If
    End Function
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String
        'This is an overload function for INIRead() that supplies the new required parameter "DefaultValue" so that it's not required by the user/programmer
        INIRead = INIRead(INIPath, SectionName, KeyName, "")
    End Function
    ''' <summary>
    ''' Because KeyName is Nothing, the API lists every key name in SectionName, separated by null
    ''' characters, in place of a single value.
    ''' </summary>
    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String) As String
        'This is an overload function for INIRead() that supplies the new required parameters "KeyName" and "DefaultValue" so that it's not required by the user/programmer
        INIRead = INIRead(INIPath, SectionName, Nothing, "")
    End Function
    Public Function INIRead(ByVal INIPath As String) As String
        'This is an overload function for INIRead() that supplies the new required parameters "SectionName", "KeyName", and "DefaultValue" so that they aren't required by the user/programmer (Note: SectionName is Nothing so that the function will list all SECTION HEADING values in the INI file
        INIRead = INIRead(INIPath, Nothing, Nothing, "")
    End Function
    ''' <summary>
    ''' WritePrivateProfileString creates the file, section or key when any of them is missing. Its
    ''' return value is ignored here, so the caller gets no signal of success or failure.
    ''' </summary>
    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)
        'This function will write values to the INI file
        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)

    End Sub
    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String)
        'Erases a line of information (Note: Nothing is supplied as the value)
        WritePrivateProfileString(SectionName, KeyName, Nothing, INIPath)
    End Sub
    Public Sub INIDelete(ByVal INIPath As String, ByVal SectionName As String)
        'Erases an entire section of the INI file (Note: Nothing is supplied as the key name and the value)
        WritePrivateProfileString(SectionName, Nothing, Nothing, INIPath)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Private methods"
    ''' <summary>
    ''' grpSQLSettings stays disabled until cmdSMBrowse_Click has read a file and the user has
    ''' confirmed the credentials. SetupUpAppOptions then fills cbSettings with nothing selected.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.grpSQLSettings.Enabled = False
        Me.lblRalteTraAPI.Visible = False
        Me.txtRalteTraAPI.Visible = False
        Me.lblIFUrl.Visible = False
        Me.txtInfinitiUrl.Visible = False
        Call SetupUpAppOptions()
    End Sub

    ''' <summary>
    ''' The browse flow runs in this order: set the file filter, read the raw string, strip quotes,
    ''' split off any trailing TimeOut pair, decrypt, add the timeout back, choose the provider, ask
    ''' for credentials unless the connection is trusted, and finally load the fields. The fields'
    ''' TextChanged handlers rebuild txtConnectionString from the parsed values.
    ''' </summary>
    Private Sub cmdSMBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSMBrowse.Click
        Dim frmUserId As frmVerify = Nothing
        Dim nPos As Integer
        Dim sConnString As String = String.Empty
        Dim sProvider As String = String.Empty
        Dim sOldProvider As String = String.Empty
        Dim sTrustedConnection As String = String.Empty
        Dim bNTTrusted As Boolean = False
        Dim sTimeOut As String = String.Empty
        Dim sOraProvider As String = String.Empty
        Dim sSqlProvider As String = String.Empty
        Dim RetVal As DialogResult

        ' The selected setting decides which files the dialog offers. Web.config-based settings
        ' preset the file name. With no setting chosen, SelectedValue is Nothing and Case Else asks for one.
        Select Case CStr(cbSettings.SelectedValue)
            Case ENT_SETTINGS, ENT_RPT_SETTINGS
                dlgFile.Filter = "Global.asa|global.asa"
                dlgFile.FileName = String.Empty
            Case UPD_INI
                dlgFile.Filter = "Upgrade.ini|"
                dlgFile.FileName = String.Empty
            Case ARC_DEST, ARC_SRC
                dlgFile.Filter = "Data Archiving.ini|"
                dlgFile.FileName = String.Empty
            Case SQLSETTINGS, TT_SETTINGS, EXT_REST_API, IF_SETTINGS, WEBSOCKETS
                dlgFile.Filter = "Web.config|Web.config"
                dlgFile.FileName = "Web.config"
            Case RD_RPT_SETTINGS
                dlgFile.Filter = "Report Designer (Web.config)|Web.config|ReportPrerenderService.exe.config|ReportPrerenderService.exe.config|ReportSchedulerService.exe.config|ReportSchedulerService.exe.config"
                dlgFile.FileName = String.Empty
            Case CP_SERVICES
                dlgFile.Filter = "AldaNo.exe.config|AldaNo.exe.config|CPEmailNotification.exe.config|CPEmailNotification.exe.config|CPExportPublishingService.exe.config|CPExportPublishingService.exe.config|CPGuestLicenses.exe.config|CPGuestLicenses.exe.config|CPMail.exe.config|CPMail.exe.config|CPSynchronizationService.exe.config|CPSynchronizationService.exe.config|PrintInvoices.exe.config|PrintInvoices.exe.config|CognosClientTools.exe.config|CognosClientTools.exe.config"
                dlgFile.FileName = String.Empty
            Case INFINITI_SCHEDULER
                dlgFile.Filter = "IntelledoxScheduler.exe.config|"
                dlgFile.FileName = "IntelledoxScheduler.exe.config"
            Case Else
                MessageBox.Show("Please select a Connection Setting", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
        End Select
        If (dlgFile.ShowDialog = DialogResult.OK) Then
            ' GetConnStringFromFile, ValidateEntries and UpdateConfigSettings all read the chosen
            ' path back from txtWebConfig.
            txtWebConfig.Text = dlgFile.FileName.Trim
            sConnString = GetConnStringFromFile(cbSettings.SelectedValue)

            ' global.asa lines keep the value in double quotes, as in Session("dsn") = "value", so
            ' the quotes are dropped before any parsing.
            sConnString = sConnString.Replace(Chr(34), String.Empty)
            ' The timeout is stored in clear text after the encrypted part, so it has to come off
            ' before decryption. For "ENC;TimeOut=30", nPos is 4 and sTimeOut is "TimeOut=30", and
            ' Remove(3, 11) cuts ";TimeOut=30" to leave "ENC". A TimeOut found at index 0 is left
            ' in place.
            nPos = sConnString.ToUpper.IndexOf(CONN_STRING_TIMEOUT.ToUpper)
            If nPos > 0 Then
                sTimeOut = sConnString.Substring(nPos, sConnString.Length - nPos)
                sConnString = sConnString.Remove(nPos - 1, sTimeOut.Length + 1)
            End If
            ' EncryptDecrypt hands back its input unchanged when decryption throws, so a string
            ' stored in plain text passes through as it is.
            sConnString = Me.EncryptDecrypt(sConnString, False)
            ' The timeout is added back so that GetNamedValue can read it into txtTimeOut. When
            ' there was no timeout, this leaves a trailing ";" with nothing after it.
            If cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER Then
                sConnString += DELIMITER & sTimeOut
            End If
            ' sProvider becomes the cbProvider value to select. sOldProvider is the provider name
            ' whose match means "User ID=" and "Password=" are the credential prefixes. For
            ' Web.config-style settings, any provider= pair in the string means OleDB, and no such
            ' pair means SqlClient.
            Select Case cbSettings.SelectedValue.ToString()
                Case ENT_SETTINGS, ENT_RPT_SETTINGS
                    sProvider = GetNamedValue(sConnString, ASA_PROV_PREFIX)
                    sOldProvider = ORA_PROV.ToUpper
                Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, UPD_INI, ARC_DEST, ARC_SRC, EXT_REST_API, WEBSOCKETS
                    sProvider = GetNamedValue(sConnString, ASA_PROV_PREFIX)
                    If sProvider.Length = 0 Then
                        sProvider = DOTNET_SQL_PROV
                    Else
                        sProvider = DOTNET_ORA_PROV
                    End If
                    sOldProvider = DOTNET_ORA_PROV.ToUpper
                ' The IF-type settings are never treated as trusted, so the credentials dialog
                ' always opens for them.
                Case IF_SETTINGS, INFINITI_SCHEDULER
                    sTrustedConnection = "No"
                    sProvider = DOTNET_SQL_PROV
            End Select
            If (cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER) Then
                ' For the other settings, mConnection.Trusted is "Trusted_Connection=", set by
                ' SetUpConstruct. A missing pair counts as "No" just below.
                sTrustedConnection = GetNamedValue(sConnString, mConnection.Trusted)
            End If
            If sTrustedConnection.Length = 0 Then
                sTrustedConnection = "No"
            End If
            ' A "No" in any letter case means SQL login, so frmVerify opens prefilled with the
            ' current user id and password. Any other value counts as trusted, and no dialog is
            ' shown.
            If sTrustedConnection.ToUpper.CompareTo("NO") = 0 Then
                frmUserId = New frmVerify
                ' An Enterprise string whose provider matches ORA_PROV, or a Web.config string
                ' that selected OleDB, reads credentials with the "User ID=" and "Password="
                ' prefixes. All other strings use the prefixes chosen below.
                If sProvider.ToUpper.CompareTo(sOldProvider) = 0 Then
                    frmUserId.UserId = GetNamedValue(sConnString, ORA_PROV_UID)
                    frmUserId.Password = GetNamedValue(sConnString, ORA_PROV_PASSWORD)
                Else
                    frmUserId.UserId = If(cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER, GetNamedValue(sConnString, CONN_STRING_UID), GetNamedValue(sConnString, IF_USERID))
                    ' Web.config and INI settings store the password under "pwd=". The remaining
                    ' non-IF settings (the Enterprise ones) use "password=", and the IF settings
                    ' use "Password=".
                    If cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER Then
                        If cbSettings.SelectedValue = SQLSETTINGS _
                                Or cbSettings.SelectedValue = RD_RPT_SETTINGS _
                                Or cbSettings.SelectedValue = CP_SERVICES _
                                Or cbSettings.SelectedValue = TT_SETTINGS _
                                Or cbSettings.SelectedValue = ARC_SRC _
                                Or cbSettings.SelectedValue = ARC_DEST _
                                Or cbSettings.SelectedValue = UPD_INI _
                                Or cbSettings.SelectedValue = EXT_REST_API _
                                Or cbSettings.SelectedValue = WEBSOCKETS Then
                            frmUserId.Password = GetNamedValue(sConnString, DOTNET_PROV_PASSWORD)
                        Else
                            frmUserId.Password = GetNamedValue(sConnString, ASA_PROV_PASSWORD)
                        End If
                    Else
                        frmUserId.Password = GetNamedValue(sConnString, ORA_PROV_PASSWORD)
                    End If
                End If
                RetVal = frmUserId.ShowDialog(Me)
            Else
                bNTTrusted = True
                RetVal = DialogResult.OK
            End If
            ' Cancelling frmVerify undoes the browse (see the Else branch). Confirming it resets
            ' the tested flag, because the fields are about to be rebuilt.
            If RetVal = DialogResult.OK Then
                bConnectionTested = False
                ' The custom-string checkbox is only offered when the application's own config has
                ' EnableCustomConnection set to exactly "true", a case-sensitive comparison.
                If System.Configuration.ConfigurationManager.AppSettings("EnableCustomConnection") = "true" Then
                    Me.chkCustomString.Visible = True
                    Me.chkCustomString.Enabled = True
                    Me.chkCustomString.Checked = False
                    Me.txtConnectionString.ReadOnly = True
                End If
                grpSQLSettings.Enabled = True
                ' Setting SelectedValue can raise cbProvider_SelectedIndexChanged, which runs
                ' ReInitProviderSelection on its own. The explicit call makes sure the fields are
                ' cleared and mConnection matches the provider even when the index did not change.
                cbProvider.SelectedValue = sProvider

                ReInitProviderSelection()

                ' ReInitProviderSelection has put bInitializing back to False, so each assignment
                ' here runs its TextChanged handler and appends or replaces that pair in the
                ' freshly cleared txtConnectionString.
                txtServerName.Text = GetNamedValue(sConnString, mConnection.Server)
                txtDatabase.Text = GetNamedValue(sConnString, mConnection.Database)
                If cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER Then
                    txtTimeOut.Text = GetNamedValue(sConnString, mConnection.TimeOut)
                End If

                If bNTTrusted Then
                    chkNT.Checked = True
                Else
                    chkNT.Checked = False
                    ' These assignments also go through the TextChanged handlers, writing the
                    ' UserId and Password pairs with the current mConnection prefixes.
                    txtSQLId.Text = frmUserId.UserId
                    txtPassword.Text = frmUserId.Password
                End If
                ' Only provider index 0 carries a Trusted_Connection pair. For a trusted string
                ' this writes "Trusted_Connection=Yes" back into the rebuilt text.
                If cbProvider.SelectedIndex = 0 Then
                    UpdateConnectionString(mConnection.Trusted, sTrustedConnection)
                End If
            Else
                txtWebConfig.ResetText()
                txtConnectionString.ResetText()
                ' bInitializing is set so that clearing the provider selection does not run
                ' ReInitProviderSelection.
                bInitializing = True
                cbProvider.SelectedItem = Nothing
                cbProvider.SelectedIndex = -1
                bInitializing = False
            End If
            ' frmVerify is only created on the non-trusted path, hence the check before Dispose.
            If Not frmUserId Is Nothing Then
                frmUserId.Dispose()
                frmUserId = Nothing
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Leaves without saving anything that is still unsaved.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Saves the selected setting first. For the two Enterprise settings, a successful save also
    ''' writes a SqlClient form of the same string into the Web.config beside the global.asa file,
    ''' under SQLSETTINGS for Enterprise and RD_RPT_SETTINGS for the report server.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim bBaseResults As Boolean
        Dim bRetVal As Boolean
        Dim sBaseConnString As String = String.Empty
        Dim sRptDSN As String = String.Empty
        Dim sBaseProvider As String = String.Empty

        bRetVal = UpdateConfigSettings(CType(Me.cbSettings.SelectedValue, String), txtWebConfig.Text.Trim, txtConnectionString.Text.Trim, cbProvider.SelectedValue)
        If (cbSettings.SelectedValue = ENT_SETTINGS Or cbSettings.SelectedValue = ENT_RPT_SETTINGS) And bRetVal Then
            If cbSettings.SelectedValue = ENT_RPT_SETTINGS Then
                sBaseProvider = RD_RPT_SETTINGS
            Else
                sBaseProvider = SQLSETTINGS
            End If
            ' The path is built from the chosen global.asa path. "C:\site\global.asa" gives
            ' "C:\site\Web.config", and a root folder such as "C:\" already ends in "\", which is
            ' why the check is needed.
            sRptDSN = Path.GetDirectoryName(txtWebConfig.Text.Trim)
            If sRptDSN.EndsWith("\") Then
                sRptDSN += "Web.config"
            Else
                sRptDSN += "\Web.config"
            End If
            sBaseConnString = txtConnectionString.Text
            ' The "provider=MSOLEDBSQL" pair is removed, then one stray delimiter at the start, or
            ' failing that at the end, is trimmed. "provider=MSOLEDBSQL;server=S;database=D"
            ' becomes "server=S;database=D".
            sBaseConnString = sBaseConnString.Replace(mConnection.Provider & SQL_PROV, String.Empty)
            If sBaseConnString.StartsWith(";") Then
                sBaseConnString = sBaseConnString.Remove(0, 1)
            ElseIf sBaseConnString.EndsWith(";") Then
                sBaseConnString = sBaseConnString.Remove(sBaseConnString.Length - 1, 1)
            End If
            ' mConnection.Password is "password=" for the Enterprise settings. It is swapped for
            ' "pwd=", the key the Web.config strings use. Replace is case-sensitive.
            sBaseConnString = sBaseConnString.Replace(mConnection.Password, DOTNET_PROV_PASSWORD)  'MSDOTNET
            ' This second call runs ValidateEntries and the tested-flag check again, so a failure
            ' here also shows its own message and suppresses the success message.
            bRetVal = UpdateConfigSettings(sBaseProvider, sRptDSN, sBaseConnString, DOTNET_SQL_PROV)
        End If
        If bRetVal Then
            MessageBox.Show("Connection settings were successfully saved.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Switching to trusted blanks the uid and pwd values in the string but keeps the text boxes
    ''' filled, so switching back restores them from the boxes.
    ''' </summary>
    Private Sub chkNT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNT.Click
        If chkNT.Checked Then
            UpdateConnectionString(mConnection.Trusted, "Yes")
            UpdateConnectionString(mConnection.UserId, String.Empty)
            UpdateConnectionString(mConnection.Password, String.Empty)
        Else
            txtSQLId.Focus()
            UpdateConnectionString(mConnection.Trusted, "No")
            UpdateConnectionString(mConnection.UserId, txtSQLId.Text)
            UpdateConnectionString(mConnection.Password, txtPassword.Text)
        End If

    End Sub

    ''' <summary>
    ''' INTELLIGENT_FORMS opens a separate dialog and leaves the current fields untouched. Any other
    ''' choice clears the form, reloads the prefixes and provider list, and disables editing until a
    ''' file is browsed.
    ''' </summary>
    Private Sub cbSettings_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSettings.SelectedIndexChanged
        If bInitializing Then
            Exit Sub
        End If
        If cbSettings.SelectedValue <> INTELLIGENT_FORMS Then
            cbProvider.SelectedIndex = -1
            txtWebConfig.Text = String.Empty
            txtServerName.Text = String.Empty
            txtDatabase.Text = String.Empty
            txtSQLId.Text = String.Empty
            txtPassword.Text = String.Empty
            ' The connection string is cleared after the field boxes, so pairs that their
            ' TextChanged handlers write while being cleared are thrown away.
            txtConnectionString.Text = String.Empty
            txtRalteTraAPI.Text = String.Empty
            txtInfinitiUrl.Text = String.Empty
            If cbSettings.SelectedValue <> IF_SETTINGS And cbSettings.SelectedValue <> INFINITI_SCHEDULER Then
                txtTimeOut.Text = String.Empty
                lblTimeOut.Text = "Time Out:"
            Else
                lblTimeOut.Visible = False
                txtTimeOut.Visible = False
            End If
            chkNT.Checked = False

            chkCustomString.Checked = False
            chkCustomString.Enabled = False
            txtConnectionString.ReadOnly = True
            grpSQLSettings.Enabled = False
            lblDatabase.Text = "Database:"
            ' SetUpConstruct must run before SetupCombos and any later parsing, because both read
            ' the new setting's prefixes from mConnection.
            Call SetUpConstruct()
            Call SetupCombos()
            bConnectionTested = False  'Need to force test since Combo change
        Else
            frmIntelligentForms.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' When checked, the user edits txtConnectionString directly and the field group is locked.
    ''' When unchecked, the string is emptied and rebuilt from the field boxes in a fixed order.
    ''' </summary>
    Private Sub chkCustomString_Click(sender As Object, e As EventArgs) Handles chkCustomString.Click
        bConnectionTested = False  'Need to force test since the connection string may change
        If Me.chkCustomString.Checked Then
            Me.txtConnectionString.ReadOnly = False
            Me.grpSQLSettings.Enabled = False
        Else
            Me.grpSQLSettings.Enabled = True
            Me.txtConnectionString.ReadOnly = True
            Me.txtConnectionString.Text = String.Empty
            If cbProvider.SelectedIndex <> -1 Then
                ' The Web.config-style settings only write a provider= pair for a provider index
                ' above 0, since their SqlClient strings carry none. The other settings write
                ' mConnection.Provider, which only the Enterprise settings give a value. For
                ' settings with an empty provider list, SelectedIndex is -1 and nothing is
                ' rebuilt.
                If (cbSettings.SelectedValue = SQLSETTINGS _
                        Or cbSettings.SelectedValue = RD_RPT_SETTINGS _
                        Or cbSettings.SelectedValue = EXT_REST_API _
                        Or cbSettings.SelectedValue = CP_SERVICES _
                        Or cbSettings.SelectedValue = TT_SETTINGS _
                        Or cbSettings.SelectedValue = WEBSOCKETS) _
                        And cbProvider.SelectedIndex > 0 Then

                    UpdateConnectionString(ASA_PROV_PREFIX, ORA_PROV)
                Else
                    If cbSettings.SelectedValue <> SQLSETTINGS _
                            And cbSettings.SelectedValue <> RD_RPT_SETTINGS _
                            And cbSettings.SelectedValue <> EXT_REST_API _
                            And cbSettings.SelectedValue <> CP_SERVICES _
                            And cbSettings.SelectedValue <> TT_SETTINGS _
                            And cbSettings.SelectedValue <> WEBSOCKETS Then
                        UpdateConnectionString(mConnection.Provider, cbProvider.SelectedValue)
                    End If

                End If
                ' For index 0, starting from an empty string, server S, timeout 30 and database D
                ' with trusted checked rebuild as
                ' "server=S;TimeOut=30;database=D;Trusted_Connection=Yes;uid=;pwd=".
                UpdateConnectionString(mConnection.Server, txtServerName.Text.Trim)
                If txtTimeOut.Text.Trim.Length > 0 Then
                    UpdateConnectionString(mConnection.TimeOut, txtTimeOut.Text.Trim)
                End If
                If cbProvider.SelectedIndex = 0 Then
                    UpdateConnectionString(mConnection.Database, txtDatabase.Text.Trim)
                    If Me.chkNT.Checked Then
                        UpdateConnectionString(mConnection.Trusted, "Yes")
                        UpdateConnectionString(mConnection.UserId, String.Empty)
                        UpdateConnectionString(mConnection.Password, String.Empty)
                    Else
                        UpdateConnectionString(mConnection.Trusted, "No")
                        UpdateConnectionString(mConnection.UserId, txtSQLId.Text.Trim)
                        UpdateConnectionString(mConnection.Password, txtPassword.Text.Trim)
                    End If
                Else
                    UpdateConnectionString(mConnection.UserId, txtSQLId.Text.Trim)
                    UpdateConnectionString(mConnection.Password, txtPassword.Text.Trim)
                    UpdateConnectionString(ORA_SQL_RSET, "1")  'for longs
                End If
            End If
        End If
    End Sub
    Private Sub cbProvider_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbProvider.SelectedIndexChanged
        If bInitializing Then
            Exit Sub
        End If
        ' DoEvents processes pending window messages before the fields and prefixes are reset for
        ' the new provider.
        Call Application.DoEvents()
        Call ReInitProviderSelection()
    End Sub

    ''' <summary>
    ''' The next four handlers keep txtConnectionString in step with each field, one pair at a time.
    ''' bInitializing stops them during bulk clears and rebinds.
    ''' </summary>
    Private Sub txtServerName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServerName.TextChanged
        If bInitializing Then
            Exit Sub
        End If
        UpdateConnectionString(mConnection.Server, txtServerName.Text.Trim)
    End Sub
    Private Sub txtDatabase_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDatabase.TextChanged
        If bInitializing Then
            Exit Sub
        End If
        UpdateConnectionString(mConnection.Database, txtDatabase.Text.Trim)
    End Sub
    Private Sub txtSQLId_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSQLId.TextChanged
        If bInitializing Then
            Exit Sub
        End If
        UpdateConnectionString(mConnection.UserId, txtSQLId.Text.Trim)
    End Sub
    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        If bInitializing Then
            Exit Sub
        End If
        UpdateConnectionString(mConnection.Password, txtPassword.Text.Trim)
    End Sub

    Private Sub cmdConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnection.Click
        Call TestSqlConnection()
    End Sub

    ''' <summary>
    ''' The factory is chosen by setting and provider, and the connection string is passed to
    ''' CreateConnection in encrypted form. Any exception, including one from having no setting
    ''' selected or a setting with no matching case, is caught and shown, and bConnectionTested is
    ''' left unchanged. The connection is always closed in Finally.
    ''' </summary>
    Private Sub TestSqlConnection()
        Dim objProvider As CPProviderFactory = Nothing
        Dim oConn As IDbConnection = Nothing

        Try
            Cursor = Cursors.WaitCursor
            Select Case cbSettings.SelectedValue.ToString()
                Case ENT_SETTINGS, ENT_RPT_SETTINGS
                    objProvider = New CPProviderFactory(DOTNET_ORA_PROV)
                Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, EXT_REST_API, WEBSOCKETS
                    If cbProvider.SelectedIndex = 0 Then
                        objProvider = New CPProviderFactory(DOTNET_SQL_PROV)
                    Else
                        objProvider = New CPProviderFactory(DOTNET_ORA_PROV)
                    End If
                Case UPD_INI, ARC_DEST, ARC_SRC, IF_SETTINGS, INFINITI_SCHEDULER
                    objProvider = New CPProviderFactory(DOTNET_SQL_PROV)
            End Select

            oConn = objProvider.CreateConnection(Me.EncryptDecrypt(txtConnectionString.Text, True))
            oConn.Open()
            Cursor = Cursors.Default
            ' bConnectionTested is only set after Open returns with the state Open, so a thrown or
            ' non-open result leaves the save blocked.
            If oConn.State = ConnectionState.Open Then
                bConnectionTested = True
                MessageBox.Show("Connection Successfull!", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show("Connection Error!" & vbCrLf & "Verify the connection string is correct." & vbCrLf & "System Error: " & vbCrLf & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If oConn IsNot Nothing Then
                oConn.Close()
                oConn.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Focusing the user id box for the Enterprise setting marks the string as non-trusted before
    ''' any credentials are typed.
    ''' </summary>
    Private Sub txtSQLId_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSQLId.Enter
        If cbSettings.SelectedValue = ENT_SETTINGS Then
            UpdateConnectionString(mConnection.Trusted, "No")
        End If
    End Sub
    ''' <summary>
    ''' A pasted value that is not numeric, such as "3a", is cleared. ResetText fires this handler
    ''' again with an empty value, and the TimeOut pair ends up with no value.
    ''' </summary>
    Private Sub txtTimeOut_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTimeOut.TextChanged
        If bInitializing Then
            Exit Sub
        End If
        If Not IsNumeric(txtTimeOut.Text.Trim) Then
            txtTimeOut.ResetText()
        End If
        UpdateConnectionString(mConnection.TimeOut, txtTimeOut.Text.Trim)
    End Sub
    Private Sub txtTimeOut_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTimeOut.KeyPress
        ' Only characters that IsNumeric accepts, such as digits, reach the box. Everything else
        ' is swallowed.
        If Not IsNumeric(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub
    Private Sub txtServerName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtServerName.KeyPress
        ' The same delimiter block is repeated on the server, database, user id and password
        ' boxes.
        If e.KeyChar.CompareTo(CChar(DELIMITER)) = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub txtDatabase_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDatabase.KeyPress
        If e.KeyChar.CompareTo(CChar(DELIMITER)) = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub txtSQLId_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSQLId.KeyPress
        If e.KeyChar.CompareTo(CChar(DELIMITER)) = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        If e.KeyChar.CompareTo(CChar(DELIMITER)) = 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Each call builds a new Crypto and generates its key from the fixed seed. Any exception
    ''' returns the input unchanged, so callers cannot tell whether a string was actually
    ''' transformed.
    ''' </summary>
    Public Function EncryptDecrypt(ByVal sConnectionString As String, ByVal bEncrypt As Boolean) As String
        Dim sRetVal As String = String.Empty
        Try
            Using cpCrypto As New Crypto
                cpCrypto.GenerateKey("{CRYPTO-KEY-PLACEHOLDER}")
                If bEncrypt Then
                    sRetVal = cpCrypto.Encrypt(sConnectionString)
                Else
                    sRetVal = cpCrypto.Decrypt(sConnectionString)
                End If
            End Using
        Catch ex As Exception
            sRetVal = sConnectionString
        End Try
        Return sRetVal
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure shows its message and returns False. A
    ''' database name is only required for provider index 0, and a user id and password only when
    ''' chkNT is unchecked.
    ''' </summary>
    Private Function ValidateEntries() As Boolean
        ValidateEntries = False
        If (txtWebConfig.Text.Trim.Length = 0) Then
            MessageBox.Show("Web.config file is required", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        ElseIf (txtServerName.Text.Trim.Length = 0) Then
            MessageBox.Show(lblServer.Text & " name is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        ElseIf (cbProvider.SelectedIndex = 0) AndAlso (txtDatabase.Text.Trim.Length = 0) Then
            MessageBox.Show("Database name is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        ElseIf chkNT.Checked = False Then
            If txtSQLId.Text.Trim.Length = 0 Then
                MessageBox.Show("User Id is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
            ElseIf txtPassword.Text.Trim.Length = 0 Then
                MessageBox.Show("Password is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the setting list, sorts it by description through Providers.CompareTo, and binds it
    ''' with no entry selected. bInitializing keeps cbSettings_SelectedIndexChanged from running
    ''' during the binding.
    ''' </summary>
    Private Sub SetupUpAppOptions()
        Dim oAppCombo As List(Of Providers) = New List(Of Providers)

        bInitializing = True
        cbProvider.DataSource = Nothing
        cbSettings.Items.Clear()
        oAppCombo.Add(New Providers(CP_SERVICES, "Albezo Windows Services, Scheduled Jobs and Utilities"))
        oAppCombo.Add(New Providers(ENT_SETTINGS, "Enterprise"))
        oAppCombo.Add(New Providers(ENT_RPT_SETTINGS, "Enterprise Report Server"))
        oAppCombo.Add(New Providers(SQLSETTINGS, "Web Services"))
        oAppCombo.Add(New Providers(TT_SETTINGS, "Transport Tool"))
        oAppCombo.Add(New Providers(UPD_INI, "Albezo/Archiving DB Upgrade"))
        oAppCombo.Add(New Providers(ARC_SRC, "Data Archiving (Source SQL Server)"))
        oAppCombo.Add(New Providers(ARC_DEST, "Data Archiving (Target SQL Server)"))
        oAppCombo.Add(New Providers(EXT_REST_API, "RESTful API"))
        oAppCombo.Add(New Providers(INTELLIGENT_FORMS, "Intelligent Forms Database Setup"))
        oAppCombo.Add(New Providers(IF_SETTINGS, "Intelligent Forms (Albezo Data Services, Manage, and Produce)"))
        oAppCombo.Add(New Providers(INFINITI_SCHEDULER, "Infiniti Scheduler"))
        oAppCombo.Add(New Providers(WEBSOCKETS, "WebSockets"))
        oAppCombo.TrimExcess()
        oAppCombo.Sort()
        cbSettings.DataSource = oAppCombo
        cbSettings.DisplayMember = "DescValue"
        cbSettings.ValueMember = "KeyValue"
        cbSettings.SelectedIndex = -1
        bInitializing = False
    End Sub

    ''' <summary>
    ''' The provider list depends on the setting. The UPD_INI, ARC_* and IF_* settings get an empty
    ''' list, so cbProvider keeps SelectedIndex -1 for them. SelectedIndex is set to -1 so that no
    ''' provider is chosen until a file is browsed.
    ''' </summary>
    Private Sub SetupCombos()
        Dim oProvider As List(Of Providers) = New List(Of Providers)
        Dim sConnString As String = String.Empty

        bInitializing = True
        cbProvider.DataSource = Nothing
        cbProvider.Items.Clear()
        Select Case cbSettings.SelectedValue.ToString
            Case ENT_SETTINGS, ENT_RPT_SETTINGS
                oProvider.Add(New Providers(SQL_PROV, "SQL Server"))
            Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, EXT_REST_API, WEBSOCKETS
                oProvider.Add(New Providers(DOTNET_SQL_PROV, "SQL Server"))
        End Select
        oProvider.TrimExcess()
        cbProvider.DataSource = oProvider
        cbProvider.DisplayMember = "DescValue"
        cbProvider.ValueMember = "KeyValue"
        cbProvider.SelectedIndex = -1
        bInitializing = False
    End Sub

    ''' <summary>
    ''' Assigning Nothing to the structure resets every prefix to Nothing. Provider keeps a value
    ''' only for the Enterprise settings, and the IF settings keep no Trusted or TimeOut prefix.
    ''' </summary>
    Private Sub SetUpConstruct()
        mConnection = Nothing
        Select Case cbSettings.SelectedValue.ToString
            Case ENT_SETTINGS, ENT_RPT_SETTINGS
                mConnection.Provider = ASA_PROV_PREFIX
                mConnection.Password = ASA_PROV_PASSWORD
            Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, UPD_INI, ARC_DEST, ARC_SRC, EXT_REST_API, WEBSOCKETS
                mConnection.Password = DOTNET_PROV_PASSWORD   'MSDOTNET
            Case IF_SETTINGS, INFINITI_SCHEDULER
                mConnection.Password = IF_PASSWORD
                mConnection.UserId = IF_USERID
                mConnection.Server = IF_DATA_SOURCE
                mConnection.Database = IF_CATALOG
        End Select
        ' All settings other than the IF ones then take the shared server, database, uid, trust
        ' and timeout prefixes.
        If (cbSettings.SelectedValue.ToString <> IF_SETTINGS) And (cbSettings.SelectedValue <> INFINITI_SCHEDULER) Then
            With mConnection
                .UserId = CONN_STRING_UID
                .Server = CONN_STRING_SERVER
                .Database = CONN_STRING_DATABASE
                .Trusted = CONN_STRING_AUTH
                .TimeOut = CONN_STRING_TIMEOUT
            End With
        End If
    End Sub

    ''' <summary>
    ''' Edits txtConnectionString in place and returns the new text. Param is a prefix ending in
    ''' '=', and it is found by a case-sensitive search. For "server=A;database=B", Param "server="
    ''' and Value "X", the old value is "A" and the result is "server=X;database=B". A missing pair
    ''' is appended: provider index 0 adds ";"+pair, any other index adds pair+";".
    ''' </summary>
    Private Function UpdateConnectionString(ByVal Param As String, ByVal Value As String) As String
        Dim sConnString As String = String.Empty
        Dim nPos As Integer
        Dim nSemi As Integer
        Dim sAppName As String = String.Empty
        Dim sNewName As String = String.Empty

        sConnString = txtConnectionString.Text.Trim
        If sConnString.Length > 0 Then
            nPos = sConnString.IndexOf(Param)
            If nPos > -1 Then
                nSemi = sConnString.IndexOf(DELIMITER, nPos)
                nPos += Param.Length
                If nSemi = -1 Then
                    sAppName = sConnString.Substring(nPos, sConnString.Length - nPos).Trim
                    If cbProvider.SelectedIndex = 0 Then
                        ' Replace changes every copy of Param plus the old value, not just the
                        ' first one found.
                        txtConnectionString.Text = sConnString.Replace(Param & sAppName, Param & Value)
                    Else
                        txtConnectionString.Text = sConnString.Replace(Param & sAppName, Param & Value) & ";"
                    End If

                Else
                    sAppName = sConnString.Substring(nPos, nSemi - nPos).Trim
                    txtConnectionString.Text = sConnString.Replace(Param & sAppName, Param & Value)
                End If
            Else
                ' An empty string takes the bare pair for index 0. For other indexes every pair,
                ' including the first, ends with the delimiter.
                If cbProvider.SelectedIndex = 0 Then
                    txtConnectionString.Text &= (DELIMITER & Param & Value)
                Else
                    txtConnectionString.Text &= (Param & Value & ";")
                End If
            End If
        Else
            If cbProvider.SelectedIndex = 0 Then
                txtConnectionString.Text = Param & Value
            Else
                txtConnectionString.Text = Param & Value & ";"
            End If
        End If
        Return txtConnectionString.Text
    End Function

    ''' <summary>
    ''' Finds Param in Source without regard to case and returns the trimmed text up to the next
    ''' delimiter or the end. "Server=S;Database=D" with "database=" gives "D". An empty Source or a
    ''' missing Param gives "".
    ''' </summary>
    Private Function GetNamedValue(ByVal Source As String, ByVal Param As String) As String
        Dim nPos As Integer
        Dim nSemi As Integer
        Dim sValue As String = String.Empty
        Dim sFolder As String = String.Empty

        If Source.Length > 0 Then
            nPos = Source.ToUpper.IndexOf(Param.ToUpper)
            If nPos > -1 Then
                nSemi = Source.IndexOf(DELIMITER, nPos)
                nPos += Param.Length
                If nSemi = -1 Then
                    sValue = Source.Substring(nPos, Source.Length - nPos).Trim
                Else
                    sValue = Source.Substring(nPos, nSemi - nPos).Trim
                End If
            End If
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Reads the raw, still encrypted connection string for sType from the path in txtWebConfig.
    ''' Some branches first add a missing entry by cloning the first add element under the section
    ''' and saving the file. Any exception is rethrown as a new Exception that carries only the
    ''' message.
    ''' </summary>
    Private Function GetConnStringFromFile(ByVal sType As String) As String
        Dim xDoc As XmlDocument = Nothing
        Dim xSubTree As XmlElement
        Dim xSubConnTree As XmlElement = Nothing
        Dim objTextStream As StreamReader = Nothing
        Dim sCurrLine As String = String.Empty
        Dim pPos As Integer
        Dim sStartTag As String = String.Empty
        Dim sEndTag As String = String.Empty
        Dim sReportsFile As String = String.Empty

        Try
            Cursor = Cursors.WaitCursor
            Select Case sType
                Case ENT_SETTINGS, ENT_RPT_SETTINGS
                    If sType = ENT_SETTINGS Then
                        sStartTag = SESSION_DSN
                    Else
                        sStartTag = SESSION_REP_DSN
                    End If
                    objTextStream = New StreamReader(txtWebConfig.Text.Trim)
                    ' Blank lines and lines that start with "'" are skipped. The loop stops at the
                    ' first line that holds the session marker, and if no line matches, sCurrLine
                    ' keeps the last line read.
                    While objTextStream.Peek > 0
                        sCurrLine = objTextStream.ReadLine.Trim
                        If sCurrLine.Length > 0 AndAlso sCurrLine.IndexOf("'", 0, 1) = -1 Then
                            pPos = -1
                            If cbSettings.SelectedValue = ENT_SETTINGS Then
                                pPos = sCurrLine.ToUpper.IndexOf(sStartTag, 0)
                                sCurrLine.ToUpper()
                                If pPos >= 0 Then
                                    Exit While
                                End If
                            Else
                                pPos = sCurrLine.ToUpper.IndexOf(sStartTag, 0)
                                If pPos >= 0 Then
                                    Exit While
                                End If
                            End If
                        End If
                    End While

                    objTextStream.Close()
                    If sCurrLine.Length <> 0 Then
                        ' Everything after the first '=' is kept. Session("DSN") = "abc" gives
                        ' "abc" with its quotes, which cmdSMBrowse_Click strips.
                        pPos = sCurrLine.IndexOf("=")
                        If pPos >= 0 Then
                            pPos += 1
                            sCurrLine = sCurrLine.Substring(pPos, sCurrLine.Length - pPos)
                        End If
                    End If
                    ' For the report server, the Web.config beside global.asa is made to hold a
                    ' ReportsDSN entry. The clone keeps all attributes of the first add element,
                    ' its value included, until the key is overwritten.
                    If sType = ENT_RPT_SETTINGS Then
                        xDoc = New XmlDocument
                        sReportsFile = Path.GetDirectoryName(txtWebConfig.Text.Trim)
                        If sReportsFile.EndsWith("\") Then
                            sReportsFile += "Web.config"
                        Else
                            sReportsFile += "\Web.config"
                        End If
                        xDoc.Load(sReportsFile)

                        ' The '//' search finds appSettings at any depth. When there is none,
                        ' SelectSingleNode returns Nothing.
                        xSubTree = xDoc.DocumentElement.SelectSingleNode("//appSettings")

                        If xSubTree.SelectSingleNode("add[@key='ReportsDSN']") Is Nothing Then
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add").Clone(), XmlElement)
                            xSubConnTree.SetAttribute("key", "ReportsDSN")
                            xSubTree.AppendChild(xSubConnTree)
                            xDoc.Save(sReportsFile)
                        End If
                    End If
                    Cursor = Cursors.Default
                Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, EXT_REST_API, WEBSOCKETS
                    xDoc = New XmlDocument
                    xDoc.Load(txtWebConfig.Text)
                    xSubTree = xDoc.DocumentElement.SelectSingleNode("//appSettings")
                    If Not xSubTree Is Nothing Then
                        ' RD_RPT_SETTINGS and TT_SETTINGS create their key when it is missing. The
                        ' remaining appSettings settings read SQLSettings and return "" when it is
                        ' absent.
                        If sType = RD_RPT_SETTINGS Then
                            If (xSubTree.SelectSingleNode("add[@key='ReportsDSN']") Is Nothing) Then
                                xSubConnTree = CType(xSubTree.SelectSingleNode("add").Clone(), XmlElement)
                                xSubConnTree.SetAttribute("key", "ReportsDSN")
                                xSubTree.AppendChild(xSubConnTree)
                                xDoc.Save(txtWebConfig.Text)
                            Else
                                xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='ReportsDSN']"), XmlElement)
                            End If
                        ElseIf sType = TT_SETTINGS Then
                            If xSubTree.SelectSingleNode("add[@key='cptransport']") Is Nothing Then
                                xSubConnTree = CType(xSubTree.SelectSingleNode("add").Clone(), XmlElement)
                                xSubConnTree.SetAttribute("key", "cptransport")
                                xSubTree.AppendChild(xSubConnTree)
                                xDoc.Save(txtWebConfig.Text)
                            Else
                                xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='cptransport']"), XmlElement)
                            End If
                        Else
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='SQLSettings']"), XmlElement)
                        End If
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            sCurrLine = xSubConnTree.GetAttribute("value")
                        End If
                    End If
                    Cursor = Cursors.Default
                ' The three INI-based settings differ only in the section name. Each reads its
                ' ConnectionString key.
                Case UPD_INI
                    sCurrLine = INIRead(txtWebConfig.Text, "SQLServer", "ConnectionString")
                    Cursor = Cursors.Default
                Case ARC_SRC
                    sCurrLine = INIRead(txtWebConfig.Text, "CPSQLServer", "ConnectionString")
                    Cursor = Cursors.Default
                Case ARC_DEST
                    sCurrLine = INIRead(txtWebConfig.Text, "ARCSQLServer", "ConnectionString")
                    Cursor = Cursors.Default
                ' The IF settings read the connectionString attribute of a connectionStrings/add
                ' entry named ConnectionString, creating that entry from the first add element
                ' when it is missing.
                Case IF_SETTINGS, INFINITI_SCHEDULER
                    xDoc = New XmlDocument
                    xDoc.Load(txtWebConfig.Text)
                    xSubTree = xDoc.DocumentElement.SelectSingleNode("//connectionStrings")
                    If Not xSubTree Is Nothing Then
                        If xSubTree.SelectSingleNode("add[@name='ConnectionString']") Is Nothing Then
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add").Clone(), XmlElement)
                            xSubConnTree.SetAttribute("name", "ConnectionString")
                            xSubTree.AppendChild(xSubConnTree)
                            xDoc.Save(txtWebConfig.Text)
                        Else
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add[@name='ConnectionString']"), XmlElement)
                        End If
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            sCurrLine = xSubConnTree.GetAttribute("connectionString")
                        End If
                    End If
            End Select
        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        Finally
            ' The StreamReader was already closed after the scan, and here both references are
            ' simply dropped.
            If xDoc IsNot Nothing Then
                xDoc = Nothing
            End If
            If objTextStream IsNot Nothing Then
                objTextStream = Nothing
            End If
        End Try
        Cursor = Cursors.Default
        Return sCurrLine
    End Function

    ''' <summary>
    ''' Clears every field with the handlers muted, then sets labels, enabled state and mConnection
    ''' prefixes for the selected provider. SelectedIndex -1 takes the Else branch, the same as
    ''' index 0.
    ''' </summary>
    Private Sub ReInitProviderSelection()
        bInitializing = True
        txtConnectionString.ResetText()
        txtServerName.ResetText()
        txtDatabase.ResetText()
        txtSQLId.ResetText()
        txtPassword.ResetText()
        txtTimeOut.ResetText()
        bInitializing = False
        ' From an empty string, a provider index above 0 builds
        ' "provider=OraOLEDB.Oracle;PLSQLRSet=1;", because each pair is followed by the delimiter
        ' for those indexes.
        If cbProvider.SelectedIndex > 0 Then
            UpdateConnectionString(ASA_PROV_PREFIX, ORA_PROV)
            chkNT.Checked = False
            chkNT.Enabled = False
            lblServer.Text = TXT_ORA_SOURCE
            txtDatabase.Enabled = False
            lblDatabase.Enabled = False
            mConnection.Server = ORA_DATA_SOURCE
            mConnection.UserId = ORA_PROV_UID
            If (cbSettings.SelectedValue = SQLSETTINGS _
                    Or cbSettings.SelectedValue = RD_RPT_SETTINGS _
                    Or cbSettings.SelectedValue = CP_SERVICES _
                    Or cbSettings.SelectedValue = TT_SETTINGS _
                    Or cbSettings.SelectedValue = EXT_REST_API _
                    Or cbSettings.SelectedValue = WEBSOCKETS) Then

                ' For these Web.config-style settings the password prefix becomes "password="
                ' while this provider is selected.
                mConnection.Password = ASA_PROV_PASSWORD
            End If
            UpdateConnectionString(ORA_SQL_RSET, "1")  'for longs
        Else
            chkNT.Enabled = True
            lblServer.Text = TXT_SQL_SOURCE
            txtDatabase.Enabled = True
            lblDatabase.Enabled = True
            ' The IF settings keep their own server and user id prefixes even after a provider
            ' reset.
            If (cbSettings.SelectedValue <> IF_SETTINGS) And (cbSettings.SelectedValue <> INFINITI_SCHEDULER) Then
                mConnection.Server = CONN_STRING_SERVER
                mConnection.UserId = CONN_STRING_UID
            Else
                mConnection.Server = IF_DATA_SOURCE
                mConnection.UserId = IF_USERID
            End If
            Select Case cbSettings.SelectedValue.ToString()
                Case SQLSETTINGS, RD_RPT_SETTINGS, TT_SETTINGS, EXT_REST_API, WEBSOCKETS
                    mConnection.Password = DOTNET_PROV_PASSWORD   'MSDOTNET
                Case ENT_SETTINGS, ENT_RPT_SETTINGS
                    ' The Enterprise string starts with its provider pair. With index 0 that is
                    ' "provider=MSOLEDBSQL", and with index -1 it is followed by ";".
                    UpdateConnectionString(ASA_PROV_PREFIX, SQL_PROV)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Writes sConnectionString for sKey into sFileName, encrypting it for every setting except the
    ''' IF settings. It returns False when validation fails, when the connection is untested, or
    ''' when an exception occurs (after showing a message), and True only after the write completes.
    ''' </summary>
    Private Function UpdateConfigSettings(ByVal sKey As String, ByVal sFileName As String, ByVal sConnectionString As String, ByVal sProvider As String) As Boolean
        Dim xDoc As XmlDocument = Nothing
        Dim xSubTree As XmlElement = Nothing
        Dim xSubConnTree As XmlElement = Nothing
        Dim objBaseReadStream As StreamReader = Nothing
        Dim objBaseWriteStream As StreamWriter = Nothing
        Dim sTmpFile As String = String.Empty
        Dim sCryptString As String = String.Empty
        Dim sCryptSqlString As String = String.Empty
        Dim sOraProv As String = String.Empty
        Dim sCurrLine As String = String.Empty
        Dim i As Integer
        Dim nPos As Integer
        Dim bRetVal As Boolean = False
        Dim sTimeOut As String = String.Empty
        Dim sArray() As String

        If Not ValidateEntries() Then
            Return False
        End If

        Try
            If Not bConnectionTested Then
                MessageBox.Show("These connection settings have not been tested." & vbCrLf & _
                                "Please select the Test action to ensure the settings are correct", _
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Exit Function returns the function's own default value, False, not bRetVal.
                Exit Function
            End If
            Cursor = Cursors.WaitCursor

            ' Moves the last segment that contains "TimeOut=" to the end and drops empty segments.
            ' "server=S;TimeOut=30;database=D;pwd=P" becomes
            ' "server=S;database=D;pwd=P;TimeOut=30".
            sArray = Split(sConnectionString, DELIMITER)
            nPos = -1
            For i = 0 To UBound(sArray) Step 1
                If InStr(1, sArray(i).ToUpper, CONN_STRING_TIMEOUT.ToUpper, CompareMethod.Text) <> 0 Then
                    nPos = i
                End If
            Next
            If nPos >= 0 Then
                sConnectionString = ""
                For i = 0 To UBound(sArray) Step 1
                    If i <> nPos And Len(sArray(i)) > 0 Then
                        sConnectionString &= sArray(i) & DELIMITER
                    End If
                Next i
                sConnectionString &= sArray(nPos)
            End If


            Select Case sKey
                Case ENT_SETTINGS, ENT_RPT_SETTINGS
                    ' For global.asa the timeout is split off again so that only the part before
                    ' it is encrypted, and ";TimeOut=30" is appended in clear. This matches how
                    ' cmdSMBrowse_Click removes it before decrypting.
                    nPos = sConnectionString.ToUpper.IndexOf(CONN_STRING_TIMEOUT.ToUpper)
                    If nPos > 0 Then
                        sTimeOut = sConnectionString.Substring(nPos, sConnectionString.Length - nPos)
                        sConnectionString = sConnectionString.Remove(nPos - 1, sTimeOut.Length + 1)
                    End If
                    sCryptString = EncryptDecrypt(sConnectionString, True)
                    ' The data DSN puts "provider=MSDataShape;Data " in front, so
                    ' "provider=MSOLEDBSQL;server=S" becomes "provider=MSDataShape;Data
                    ' provider=MSOLEDBSQL;server=S" before encryption.
                    sCryptSqlString = EncryptDecrypt("provider=MSDataShape;Data " & sConnectionString, True)
                    If sTimeOut.Trim.Length > 0 Then
                        sCryptString &= (DELIMITER & sTimeOut)
                        sCryptSqlString &= (DELIMITER & sTimeOut)
                    End If
                    'Rewrite the file through a temporary copy
                    sTmpFile = System.IO.Path.GetTempFileName
                    objBaseReadStream = New StreamReader(sFileName)
                    objBaseWriteStream = New StreamWriter(sTmpFile)
                    ' Every line is trimmed before it is written out, so indentation in the script
                    ' is lost. Lines holding a marker are replaced as a whole.
                    While objBaseReadStream.Peek > 0
                        sCurrLine = objBaseReadStream.ReadLine.Trim
                        'The database type is taken from global.asa and is always written as SQL Server
                        If sCurrLine.Length > 0 AndAlso sCurrLine.IndexOf("'", 0, 1) = -1 Then
                            nPos = -1
                            nPos = sCurrLine.ToUpper.IndexOf(SESSION_DB_TYPE, 0)
                            If nPos > -1 Then
                                sCurrLine = "Session(""DatabaseType"") = ""SQL Server"""
                            Else
                                ' Enterprise rewrites the dsn, datadsn and dsn2 lines. The report
                                ' server rewrites reportsdsn and reportsdatadsn, both with the
                                ' same encrypted string.
                                If cbSettings.SelectedValue = ENT_SETTINGS Then
                                    nPos = sCurrLine.ToUpper.IndexOf(SESSION_DSN, 0)
                                    If nPos >= 0 Then
                                        sCurrLine = "Session(""dsn"") = """ & sCryptString & """"
                                    End If
                                    nPos = sCurrLine.ToUpper.IndexOf(SESSION_DATA_DSN, 0)
                                    If nPos >= 0 Then
                                        sCurrLine = "Session(""datadsn"") = """ & sCryptSqlString & """"
                                    End If
                                    nPos = sCurrLine.ToUpper.IndexOf(SESSION_XML, 0)
                                    If nPos >= 0 Then
                                        If cbProvider.SelectedIndex > 0 Then
                                            sCurrLine = "Session(""dsn2"") = """ & sCryptString & """"
                                        Else
                                            ' For index 0 the provider pair is swapped for the
                                            ' ODBC driver pair, compared as text.
                                            ' "provider=MSOLEDBSQL;server=S" becomes "driver={SQL
                                            ' Server};server=S", which is then encrypted.
                                            sOraProv = GetNamedValue(sConnectionString, mConnection.Provider)
                                            sOraProv = Replace(sConnectionString, mConnection.Provider & sOraProv, ASA_ODBC_PREFIX & SQL_ODBC, 1, -1, CompareMethod.Text)
                                            sCurrLine = "Session(""dsn2"") = """ & EncryptDecrypt(sOraProv, True) & """"
                                        End If
                                    End If
                                Else
                                    nPos = sCurrLine.ToUpper.IndexOf(SESSION_REP_DSN, 0)
                                    If nPos >= 0 Then
                                        sCurrLine = "SESSION(""reportsdsn"") = """ & sCryptString & """"
                                    End If
                                    nPos = sCurrLine.ToUpper.IndexOf(SESSION_REPDATA_DSN, 0)
                                    If nPos >= 0 Then
                                        sCurrLine = "SESSION(""reportsdatadsn"") = """ & sCryptString & """"
                                    End If
                                End If
                            End If
                        End If
                        objBaseWriteStream.WriteLine(sCurrLine)
                    End While
                    objBaseWriteStream.Close()
                    objBaseReadStream.Close()
                    ' The rewrite targets the path in txtWebConfig rather than sFileName. For the
                    ' Enterprise calls these are the same file. The original is deleted before the
                    ' temporary copy takes its place.
                    File.Delete(Me.txtWebConfig.Text.Trim)
                    File.Copy(sTmpFile, Me.txtWebConfig.Text.Trim)
                    File.Delete(sTmpFile)
                    Cursor = Cursors.Default
                ' The same encrypted string goes to the key that GetConnStringFromFile read for
                ' this setting. The Provider key, when present, records sProvider, such as
                ' "SqlClient".
                Case SQLSETTINGS, RD_RPT_SETTINGS, CP_SERVICES, TT_SETTINGS, EXT_REST_API, WEBSOCKETS
                    sCryptString = EncryptDecrypt(sConnectionString, True)
                    xDoc = New XmlDocument
                    xDoc.Load(sFileName)
                    xSubTree = xDoc.DocumentElement.SelectSingleNode("//appSettings")
                    If Not xSubTree Is Nothing Then
                        ''get the connection setting node from the web.config
                        If sKey = RD_RPT_SETTINGS Then
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='ReportsDSN']"), XmlElement)
                        ElseIf sKey = TT_SETTINGS Then
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='cptransport']"), XmlElement)
                        Else
                            xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='SQLSettings']"), XmlElement)
                        End If
                        'attribute value receives the datastring
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            xSubConnTree.SetAttribute("value", sCryptString)
                        End If

                        xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='Provider']"), XmlElement)
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            xSubConnTree.SetAttribute("value", sProvider)
                        End If

                        xSubConnTree = CType(xSubTree.SelectSingleNode("add[@key='LicenseDB']"), XmlElement)
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            ' UpdateConnectionString edits txtConnectionString, not the
                            ' sConnectionString argument. The text box's database= value becomes
                            ' LICENSE_DB, and that full text, with its timeout still in place, is
                            ' what gets encrypted here and passed on below.
                            sConnectionString = UpdateConnectionString(mConnection.Database, LICENSE_DB)
                            sCryptString = EncryptDecrypt(sConnectionString, True)
                            xSubConnTree.SetAttribute("value", sCryptString)
                        End If

                        xDoc.Save(sFileName)
                        ' The entities entry is updated after the XML save, so both edits land in
                        ' the same file. It receives the LicenseDB form of the string whenever
                        ' that key existed.
                        Call UpdateAlbezoEntitiesConfigSettings(sFileName, sConnectionString, sCryptString)
                        Cursor = Cursors.Default
                    Else
                        Cursor = Cursors.Default
                    End If
                Case UPD_INI
                    sCryptString = EncryptDecrypt(sConnectionString, True)
                    INIWrite(txtWebConfig.Text, "SQLServer", "ConnectionString", sCryptString)
                    Cursor = Cursors.Default
                Case ARC_SRC
                    sCryptString = EncryptDecrypt(sConnectionString, True)
                    INIWrite(txtWebConfig.Text, "CPSQLServer", "ConnectionString", sCryptString)
                    Cursor = Cursors.Default
                Case ARC_DEST
                    sCryptString = EncryptDecrypt(sConnectionString, True)
                    INIWrite(txtWebConfig.Text, "ARCSQLServer", "ConnectionString", sCryptString)
                    Cursor = Cursors.Default
                Case IF_SETTINGS, INFINITI_SCHEDULER
                    xDoc = New XmlDocument
                    xDoc.Load(sFileName)
                    xSubTree = xDoc.DocumentElement.SelectSingleNode("//connectionStrings")
                    ' A missing ConnectionString entry leaves the attribute unset, but the
                    ' document is still saved.
                    If Not xSubTree Is Nothing Then
                        xSubConnTree = CType(xSubTree.SelectSingleNode("add[@name='ConnectionString']"), XmlElement)
                        'attribute connectionString receives the datastring (Not Encrypted)
                        If Not xSubConnTree Is Nothing AndAlso xSubConnTree.OuterXml.Trim.Length > 0 Then
                            xSubConnTree.SetAttribute("connectionString", sConnectionString)
                        End If
                        xDoc.Save(sFileName)
                        Cursor = Cursors.Default
                    Else
                        Cursor = Cursors.Default
                    End If
            End Select
            bRetVal = True
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show("There was an error saving the connection settings." & vbCrLf & "System Error:" & vbCrLf & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            bRetVal = False
        Finally
            ' These only drop the references. On the normal path both streams were closed after
            ' the rewrite.
            If objBaseWriteStream IsNot Nothing Then
                objBaseWriteStream = Nothing
            End If
            If objBaseReadStream IsNot Nothing Then
                objBaseReadStream = Nothing
            End If
            If xDoc IsNot Nothing Then
                xDoc = Nothing
            End If
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Opens sFileName as a mapped exe configuration and, only if it has the named entities entry
    ''' under connectionStrings, replaces that entry with an Entity Framework string wrapping the
    ''' plain connection string, then saves. Without that entry the file is left unchanged.
    ''' </summary>
    Private Sub UpdateAlbezoEntitiesConfigSettings(ByVal sFileName As String, ByVal sConnectionString As String, ByVal sEncryptString As String)
        Dim objSharedConfig As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(New System.Configuration.ExeConfigurationFileMap() With {.ExeConfigFilename = sFileName}, System.Configuration.ConfigurationUserLevel.None)
        Dim entitiesConnection As System.Configuration.ConnectionStringSettings = objSharedConfig.ConnectionStrings.ConnectionStrings("AlbezoEntities")
        Dim EfmConnectionString As String = String.Empty
        If entitiesConnection IsNot Nothing Then
            ' For "server=S;database=D" the result is the three metadata resources,
            ' provider=System.Data.SqlClient, and provider connection
            ' string="server=S;database=D".
            EfmConnectionString = String.Format("metadata=res://*/AlbezoModel.csdl|res://*/AlbezoModel.ssdl|res://*/AlbezoModel.msl;provider=System.Data.SqlClient;provider connection string=""{0}"";", sConnectionString)
            entitiesConnection.ConnectionString = EfmConnectionString
            objSharedConfig.Save()
        End If
        objSharedConfig = Nothing
    End Sub
#End Region

#Region " Properties"
    ''' <summary>
    ''' A key and description pair bound to both combo boxes: KeyValue is the ValueMember and
    ''' DescValue the DisplayMember. Sorting compares descriptions only, so cbSettings lists entries
    ''' in description order.
    ''' </summary>
    Public Class Providers
        Implements IComparable(Of Providers)
        Private _Key As String
        Private _Description As String

        Public Sub New(ByVal Provider As String, ByVal Description As String)
            Me._Key = Provider
            Me._Description = Description
        End Sub

        Public Property KeyValue() As String
            Get
                Return Me._Key
            End Get
            Set(ByVal Value As String)
                Me._Key = Value
            End Set
        End Property

        Public Property DescValue() As String
            Get
                Return Me._Description
            End Get
            Set(ByVal Value As String)
                Me._Description = Value
            End Set
        End Property

        Public Function CompareTo(ByVal other As Providers) As Integer Implements System.IComparable(Of Providers).CompareTo
            Return Me._Description.CompareTo(other._Description)
        End Function
    End Class

    ''' <summary>
    ''' A value type that holds prefixes like "server=", not the values themselves. Because
    ''' mConnection is a field, setting its properties changes the stored copy, and assigning
    ''' Nothing resets every member.
    ''' </summary>
    Private Structure ConnectionString
        Dim _sProvider As String
        Dim _sDatabase As String
        Dim _sServer As String
        Dim _sUserId As String
        Dim _sPassword As String
        Dim _sTrusted As String
        Dim _sTimeOut As String
        Dim _sPath As String
        Dim _sSSL As String

        Public Property Provider() As String
            Get
                Return Me._sProvider
            End Get
            Set(ByVal Value As String)
                Me._sProvider = Value
            End Set
        End Property
        Public Property Server() As String
            Get
                Return Me._sServer
            End Get
            Set(ByVal Value As String)
                Me._sServer = Value
            End Set
        End Property
        Public Property Database() As String
            Get
                Return Me._sDatabase
            End Get
            Set(ByVal Value As String)
                Me._sDatabase = Value
            End Set
        End Property
        Public Property UserId() As String
            Get
                Return Me._sUserId
            End Get
            Set(ByVal Value As String)
                Me._sUserId = Value
            End Set
        End Property
        Public Property Password() As String
            Get
                Return Me._sPassword
            End Get
            Set(ByVal Value As String)
                Me._sPassword = Value
            End Set
        End Property
        Public Property Trusted() As String
            Get
                Return Me._sTrusted
            End Get
            Set(ByVal Value As String)
                Me._sTrusted = Value
            End Set
        End Property
        Public Property TimeOut() As String
            Get
                Return Me._sTimeOut
            End Get
            Set(ByVal Value As String)
                Me._sTimeOut = Value
            End Set
        End Property
        Public Property Path() As String
            Get
                Return Me._sPath
            End Get
            Set(ByVal Value As String)
                Me._sPath = Value
            End Set
        End Property
        Public Property SSL() As String
            Get
                Return Me._sSSL
            End Get
            Set(ByVal Value As String)
                Me._sSSL = Value
            End Set
        End Property
    End Structure
#End Region

End Class
