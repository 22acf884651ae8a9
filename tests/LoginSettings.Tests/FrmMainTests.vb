Imports System.IO
Imports System.Linq
Imports System.Xml
Imports Login_Settings

Public Class FrmMainTests

    ''' <summary>Opens frmMain, picks a target and loads the file through "..." and frmVerify.</summary>
    Private Shared Function Load(ByVal drv As ModalDriver, ByVal target As String, ByVal file As String) As frmMain
        ' The form is shown and DoEvents is run so that its Load code has run and cbSettings has
        ' items before a value is selected.
        Dim frm As New frmMain
        frm.Show()
        Application.DoEvents()
        Ctl(Of ComboBox)(frm, "cbSettings").SelectedValue = target
        ' The file and the frmVerify answer are queued before the click, because PerformClick
        ' blocks until ModalDriver's timer has answered every dialog it opens.
        drv.QueueFile(file)
        drv.Handle(Of frmVerify)(Sub(v) v.DialogResult = DialogResult.OK)
        ' Browse opens the file dialog, which gets the queued path, and then frmVerify, which the
        ' handler closes with OK.
        Ctl(Of Button)(frm, "cmdSMBrowse").PerformClick()
        Return frm
    End Function

    ''' <summary>
    ''' Reads the value attribute of the add element with that key; when no element matches, the
    ''' cast yields Nothing and GetAttribute throws.
    ''' </summary>
    Private Shared Function AppSetting(ByVal file As String, ByVal key As String) As String
        Dim doc As New XmlDocument
        doc.Load(file)
        Return CType(doc.SelectSingleNode("//appSettings/add[@key='" & key & "']"), XmlElement).GetAttribute("value")
    End Function

    <Fact>
    Public Sub WebConfigLoadsDecryptsAndSavesEncrypted()
        Dim file As String = Path.Combine(NewFolder(), "Web.config")
        Using drv As New ModalDriver
            ' A separate frmMain is used only for EncryptDecrypt, so the file holds the value
            ' exactly as the program encrypts it; it is disposed before the form under test opens.
            Using crypt As New frmMain
                System.IO.File.WriteAllText(file, "<configuration><appSettings>" &
                    "<add key=""SQLSettings"" value=""" & crypt.EncryptDecrypt("server=SQL1;database=Albezo;uid=cpuser;pwd=secret;Trusted_Connection=No;TimeOut=30", True) & """ />" &
                    "<add key=""Provider"" value=""OleDB"" /></appSettings></configuration>")
            End Using
            Using frm As frmMain = Load(drv, "SQL", file)
                Assert.Equal("SQL1", Ctl(Of TextBox)(frm, "txtServerName").Text)
                Assert.Equal("Albezo", Ctl(Of TextBox)(frm, "txtDatabase").Text)
                Assert.Equal("cpuser", Ctl(Of TextBox)(frm, "txtSQLId").Text)
                Assert.Equal("secret", Ctl(Of TextBox)(frm, "txtPassword").Text)
                Assert.Equal("30", Ctl(Of TextBox)(frm, "txtTimeOut").Text)
                ' The custom-string checkbox is expected to be visible for the SQL target.
                Assert.True(Ctl(Of CheckBox)(frm, "chkCustomString").Visible)

                Ctl(Of TextBox)(frm, "txtServerName").Text = "SQL2"
                ' cmdOk will not save while bConnectionTested is false, as
                ' SaveRefusesAnEmptyFieldAndAnUntestedConnection shows.
                SetField(frm, "bConnectionTested", True)   ' as after a passed Test
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                ' Messages must hold exactly one entry, so any other prompt raised by the save
                ' would fail here.
                Assert.Equal({"Connection settings were successfully saved."}, drv.Messages)
                ' Only the server changes; the other keys, including TimeOut=30, come back in
                ' their original order.
                Assert.Equal("server=SQL2;database=Albezo;uid=cpuser;pwd=secret;Trusted_Connection=No;TimeOut=30", frm.EncryptDecrypt(AppSetting(file, "SQLSettings"), False))
                ' Saving also rewrites Provider from OleDB to SqlClient.
                Assert.Equal("SqlClient", AppSetting(file, "Provider"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeIniReadsAndWritesThroughTheProfileCalls()
        Dim file As String = Path.Combine(NewFolder(), "Upgrade.ini")
        Using drv As New ModalDriver
            Using crypt As New frmMain
                System.IO.File.WriteAllText(file, "; upgrade settings" & vbCrLf & "[SQLServer]" & vbCrLf &
                    "ConnectionString=" & crypt.EncryptDecrypt("server=SQL1;database=Albezo;uid=cpuser;pwd=secret", True) & vbCrLf &
                    "[Options]" & vbCrLf & "Mode=Full" & vbCrLf)
            End Using
            ' For UPD_INI the encrypted string is read from ConnectionString under [SQLServer].
            Using frm As frmMain = Load(drv, "UPD_INI", file)
                Assert.Equal("SQL1", Ctl(Of TextBox)(frm, "txtServerName").Text)
                Assert.Equal("cpuser", Ctl(Of TextBox)(frm, "txtSQLId").Text)
                Assert.Equal("secret", Ctl(Of TextBox)(frm, "txtPassword").Text)

                Ctl(Of TextBox)(frm, "txtDatabase").Text = "Albezo2"
                SetField(frm, "bConnectionTested", True)
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                Assert.Equal({"Connection settings were successfully saved."}, drv.Messages)
                Dim saved As String = frm.INIRead(file, "SQLServer", "ConnectionString")
                ' The rebuilt string ends each pair with ";", so it gains a trailing semicolon; it
                ' adds no Trusted_Connection or TimeOut key because the source had none.
                Assert.Equal("server=SQL1;database=Albezo2;uid=cpuser;pwd=secret;", frm.EncryptDecrypt(saved, False))
                ' The other section and the leading comment line both survive, so the write
                ' replaces only the one key.
                Assert.Equal("Full", frm.INIRead(file, "Options", "Mode"))
                Assert.StartsWith("; upgrade settings", System.IO.File.ReadAllText(file))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GlobalAsaLoadsAndSavesWithTheCompanionWebConfig()
        Dim dir As String = NewFolder()
        Dim asa As String = Path.Combine(dir, "global.asa")
        Dim web As String = Path.Combine(dir, "Web.config")
        Using drv As New ModalDriver
            Using crypt As New frmMain
                ' In dsn only the part before ";TimeOut=30" is encrypted; the timeout follows in
                ' clear text inside the same quotes.
                System.IO.File.WriteAllLines(asa, {
                    "<SCRIPT LANGUAGE=VBScript RUNAT=Server>",
                    "Sub Session_OnStart",
                    "    ' connection",
                    "    Session(""DatabaseType"") = ""Oracle""",
                    "    Session(""dsn"") = """ & crypt.EncryptDecrypt("provider=MSOLEDBSQL;server=SQL1;database=Albezo;uid=cpuser;password=secret;Trusted_Connection=No", True) & ";TimeOut=30""",
                    "    Session(""datadsn"") = ""x""",
                    "    Session(""dsn2"") = ""x""",
                    "End Sub",
                    "</SCRIPT>"})
                ' The companion Web.config in the same folder starts with an empty SQLSettings,
                ' which the save then fills.
                System.IO.File.WriteAllText(web, "<configuration><appSettings><add key=""SQLSettings"" value="""" /></appSettings></configuration>")
            End Using
            ' For ENT the settings come from Session("dsn") in global.asa, and the timeout comes
            ' from its clear-text suffix.
            Using frm As frmMain = Load(drv, "ENT", asa)
                Assert.Equal("SQL1", Ctl(Of TextBox)(frm, "txtServerName").Text)
                Assert.Equal("cpuser", Ctl(Of TextBox)(frm, "txtSQLId").Text)
                Assert.Equal("secret", Ctl(Of TextBox)(frm, "txtPassword").Text)
                Assert.Equal("30", Ctl(Of TextBox)(frm, "txtTimeOut").Text)

                Ctl(Of TextBox)(frm, "txtDatabase").Text = "Albezo2"
                SetField(frm, "bConnectionTested", True)
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                Assert.Equal({"Connection settings were successfully saved."}, drv.Messages)

                Dim lines As String() = System.IO.File.ReadAllLines(asa)
                ' DatabaseType is rewritten from Oracle to SQL Server.
                Assert.Contains("Session(""DatabaseType"") = ""SQL Server""", lines)
                ' Splitting on quotes gives, for Session("dsn") = "V", the parts Session(, dsn, ")
                ' = ", V and an empty string, so index 3 is the value.
                Dim dsn As String = lines.Single(Function(l) l.StartsWith("Session(""dsn"")")).Split(""""c)(3)
                Assert.EndsWith(";TimeOut=30", dsn)
                ' The clear suffix is cut off before decrypting; the provider and password key
                ' names from the asa are kept.
                Assert.Equal("provider=MSOLEDBSQL;server=SQL1;database=Albezo2;uid=cpuser;password=secret;Trusted_Connection=No", frm.EncryptDecrypt(dsn.Substring(0, dsn.Length - ";TimeOut=30".Length), False))
                Dim dsn2 As String = lines.Single(Function(l) l.StartsWith("Session(""dsn2"")")).Split(""""c)(3)
                ' dsn2 is rebuilt as a driver={SQL Server} string, whatever its old value "x" was.
                Assert.StartsWith("driver={SQL Server};server=SQL1;", frm.EncryptDecrypt(dsn2, False))
                ' The Web.config copy uses pwd rather than password, drops provider, and carries
                ' the TimeOut over from the asa.
                Assert.Equal("server=SQL1;database=Albezo2;uid=cpuser;pwd=secret;Trusted_Connection=No;TimeOut=30", frm.EncryptDecrypt(AppSetting(web, "SQLSettings"), False))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchedulerExeConfigKeepsItsConnectionStringInClear()
        Dim file As String = Path.Combine(NewFolder(), "IntelledoxScheduler.exe.config")
        ' The scheduler config is written in clear text, so no encrypting form is needed here.
        System.IO.File.WriteAllText(file, "<configuration><connectionStrings>" &
            "<add name=""ConnectionString"" connectionString=""Data Source=SQL1;Initial Catalog=Infiniti;User Id=ifuser;Password=secret"" />" &
            "</connectionStrings></configuration>")
        Using drv As New ModalDriver
            ' For INFINITI_SCHEDULER the fields come from the add element named ConnectionString
            ' under connectionStrings.
            Using frm As frmMain = Load(drv, "INFINITI_SCHEDULER", file)
                Assert.Equal("SQL1", Ctl(Of TextBox)(frm, "txtServerName").Text)
                Assert.Equal("Infiniti", Ctl(Of TextBox)(frm, "txtDatabase").Text)
                Assert.Equal("ifuser", Ctl(Of TextBox)(frm, "txtSQLId").Text)
                Assert.Equal("secret", Ctl(Of TextBox)(frm, "txtPassword").Text)

                Ctl(Of TextBox)(frm, "txtServerName").Text = "SQL2"
                SetField(frm, "bConnectionTested", True)
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                Assert.Equal({"Connection settings were successfully saved."}, drv.Messages)
                Dim doc As New XmlDocument
                doc.Load(file)
                ' The string is written back unencrypted, in Data Source and Initial Catalog form,
                ' with a trailing semicolon.
                Assert.Equal("Data Source=SQL2;Initial Catalog=Infiniti;User Id=ifuser;Password=secret;", CType(doc.SelectSingleNode("//connectionStrings/add[@name='ConnectionString']"), XmlElement).GetAttribute("connectionString"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TestReportsTheConnectionFailure()
        Dim file As String = Path.Combine(NewFolder(), "Web.config")
        Using drv As New ModalDriver
            Using crypt As New frmMain
                System.IO.File.WriteAllText(file, "<configuration><appSettings><add key=""SQLSettings"" value=""" &
                    crypt.EncryptDecrypt("server=127.0.0.1,1;database=Albezo;uid=cpuser;pwd=secret;Trusted_Connection=No", True) & """ /></appSettings></configuration>")
            End Using
            Using frm As frmMain = Load(drv, "SQL", file)
                Ctl(Of Button)(frm, "cmdConnection").PerformClick()
                Assert.Single(drv.Messages)
                Assert.StartsWith("Connection Error!" & vbCrLf & "Verify the connection string is correct.", drv.Messages(0))
                ' A failed Test leaves the private bConnectionTested false, so a later cmdOk would
                ' still refuse to save.
                Assert.False(CBool(GetType(frmMain).GetField("bConnectionTested", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(frm)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyFieldAndAnUntestedConnection()
        Dim file As String = Path.Combine(NewFolder(), "Web.config")
        Using drv As New ModalDriver
            Dim original As String
            Using crypt As New frmMain
                original = "<configuration><appSettings><add key=""SQLSettings"" value=""" &
                    crypt.EncryptDecrypt("server=SQL1;database=Albezo;uid=cpuser;pwd=secret;Trusted_Connection=No", True) & """ /></appSettings></configuration>"
                System.IO.File.WriteAllText(file, original)
            End Using
            Using frm As frmMain = Load(drv, "SQL", file)
                ' The first click comes before any Test, so it yields only the untested message.
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                Ctl(Of TextBox)(frm, "txtPassword").Text = ""
                SetField(frm, "bConnectionTested", True)
                ' The second click passes the tested check but stops on the empty password.
                Ctl(Of Button)(frm, "cmdOk").PerformClick()
                Assert.Equal({"These connection settings have not been tested." & vbCrLf & "Please select the Test action to ensure the settings are correct", "Password is required"}, drv.Messages)
                ' The file is unchanged after both refused saves.
                Assert.Equal(original, System.IO.File.ReadAllText(file))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BrowseAsksForATargetFirst()
        Using drv As New ModalDriver
            Using frm As New frmMain
                frm.Show()
                Application.DoEvents()
                ' With no target selected, Browse stops at a message before any file dialog; the
                ' driver has no queued file, so a dialog would have been cancelled anyway.
                Ctl(Of Button)(frm, "cmdSMBrowse").PerformClick()
                Assert.Equal({"Please select a Connection Setting"}, drv.Messages)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EnteringTheUserIdOfATrustedGlobalAsaTurnsTheTrustedLoginOff()
        Dim asa As String = Path.Combine(NewFolder(), "global.asa")
        Using drv As New ModalDriver
            Using crypt As New frmMain
                ' The asa holds a single line whose dsn uses a trusted login and has no user id.
                System.IO.File.WriteAllLines(asa, {"Session(""dsn"") = """ & crypt.EncryptDecrypt("provider=MSOLEDBSQL;server=SQL1;database=Albezo;Trusted_Connection=Yes", True) & """"})
            End Using
            Using frm As frmMain = Load(drv, "ENT", asa)
                Dim conn As TextBox = Ctl(Of TextBox)(frm, "txtConnectionString")
                Assert.Contains("Trusted_Connection=Yes", conn.Text)
                ' Setting ActiveControl moves focus into the user id box, and that alone, without
                ' typing, rewrites the string to Trusted_Connection=No.
                frm.ActiveControl = Ctl(Of TextBox)(frm, "txtSQLId")
                Assert.Contains("Trusted_Connection=No", conn.Text)
            End Using
        End Using
    End Sub

End Class
