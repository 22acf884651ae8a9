' Lets an operator move the Infiniti connector settings from old to new server, database, login
' and URL values. TestSqlConnection must succeed first: it checks only the Infiniti database login
' and then sets _connectionTested, and that flag also makes ValidateEntries require the old and
' new migration fields. UpdateDatabases reads the form into the shared fields, adds missing URL
' path segments and opens one DBAccess. UpdateInfinitiDB then runs eight REPLACE updates inside
' its transaction, and UpdateDatabases commits them only if every statement hits its expected row
' count.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Public Class frmIntelligentForms
    ''' <summary>
    ''' The {0} to {3} slots are filled by _getConnection as server, database, user and password,
    ''' and Trusted_Connection=No makes the login use these SQL credentials rather than Windows
    ''' identity.
    ''' </summary>
    Private Const CONNECTIONSTRING As String = "server={0};database={1};uid={2};pwd={3};Trusted_Connection=No"
    ''' <summary>
    ''' Set only when the Infiniti connection opens in TestSqlConnection, and cleared only when a
    ''' later test throws, so editing the text boxes after a good test does not reset it.
    ''' </summary>
    Private _connectionTested As Boolean = False
    ''' <summary>
    ''' New values, filled from the text boxes by TestSqlConnection and again by UpdateDatabases
    ''' just before they are used.
    ''' </summary>
    Private _cpDB As String = String.Empty
    Private _cpPassword As String = String.Empty
    Private _cpUserId As String = String.Empty
    Private _dbServer As String = String.Empty
    ''' <summary>
    ''' Builds a connection string from the template and passes it through EncryptDecrypt with
    ''' Encrypt set, so callers hand the encrypted form to CreateConnection and DBAccess.
    ''' </summary>
    Private ReadOnly _getConnection As Func(Of String, String, String, String, String) = Function(server As String, database As String, userId As String, password As String) EncryptDecrypt(String.Format(CONNECTIONSTRING, server, database, userId, password), True)
    Private _infinitiDB As String = String.Empty
    Private _infinitiPassword As String = String.Empty
    Private _infinitiUserId As String = String.Empty
    Private _newRalteTraURL As String = String.Empty
    Private _newInfinitiURL As String = String.Empty
    Private _newWSAPIURL As String = String.Empty
    ''' <summary>
    ''' Old values that UpdateInfinitiDB searches for in the stored settings. They are filled only
    ''' in UpdateDatabases.
    ''' </summary>
    Private _oldCPDB As String = String.Empty
    Private _oldCPPassword As String = String.Empty
    Private _oldCPUserId As String = String.Empty
    Private _oldRalteTraURL As String = String.Empty
    Private _oldDBServer As String = String.Empty
    Private _oldInfinitiURL As String = String.Empty
    Private _oldWSAPIURL As String = String.Empty
    ''' <summary>
    ''' Hold the row count and failure text of the latest statement in UpdateInfinitiDB. _ret keeps
    ''' -1 until the first statement runs.
    ''' </summary>
    Private _retMesssage As String = String.Empty
    Private _ret As Integer = -1

    Private Sub cmdClose_Click(sender As System.Object, e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Saving is refused until a connection test has succeeded. After that, ValidateEntries also
    ''' checks the old/new fields before any database change.
    ''' </summary>
    Private Sub cmdSave_Click(sender As System.Object, e As System.EventArgs) Handles cmdSave.Click
        If _connectionTested = True Then
            If ValidateEntries() Then
                UpdateDatabases()
            End If
        Else
            Cursor = Cursors.Default
            MessageBox.Show("Please test connection first ", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End If
    End Sub

    Private Sub cmdTestConnection_Click(sender As System.Object, e As System.EventArgs) Handles cmdTestConnection.Click
        TestSqlConnection()
    End Sub

    ''' <summary>
    ''' Encrypts or decrypts with a Crypto instance whose key is generated from the constant on
    ''' every call. On any exception the input is returned unchanged, so a crypto failure hands on
    ''' the plain string instead of raising.
    ''' </summary>
    Private Function EncryptDecrypt(ConnectionString As String, Encrypt As Boolean) As String
        Try
            Using commonServicesCrypto As New Crypto

                Const key As String = "{CRYPTO-KEY-PLACEHOLDER}"
                commonServicesCrypto.GenerateKey(key)
                Return If(Encrypt, commonServicesCrypto.Encrypt(ConnectionString), commonServicesCrypto.Decrypt(ConnectionString))
            End Using
        Catch ex As Exception
            Return ConnectionString
        End Try
    End Function

    ''' <summary>
    ''' Copies the new-value text boxes into the fields, then opens one connection to the Infiniti
    ''' database with the Infiniti credentials as the test. The Albezo values are captured but not
    ''' used to connect here.
    ''' </summary>
    Private Sub TestSqlConnection()
        Dim databaseType As String = String.Empty
        _dbServer = txtDBServer.Text.Trim()
        _cpDB = txtCPDB.Text.Trim()
        _cpUserId = txtCPUserId.Text.Trim()
        _cpPassword = txtCPPassword.Text.Trim()
        _infinitiDB = txtInfinitiDB.Text.Trim()
        _infinitiUserId = txtInfinitiUserId.Text.Trim()
        _infinitiPassword = txtInfinitiPassword.Text.Trim()

        Try
            ' _connectionTested is still False on a first test, so ValidateEntries checks only the
            ' seven new-value boxes at this point.
            If ValidateEntries() Then

                Cursor = Cursors.WaitCursor
                Dim dbProviderFactory = New CPProviderFactory("SqlClient")
                ' Names the database for the error message if Open throws.
                databaseType = "Infiniti"

                ' The Using block disposes the connection as soon as the state has been checked,
                ' so the test leaves nothing open.
                Using ConnectionString = dbProviderFactory.CreateConnection(_getConnection(_dbServer, _infinitiDB, _infinitiUserId, _infinitiPassword))
                    ConnectionString.Open()

                    Cursor = Cursors.Default
                    If ConnectionString.State = ConnectionState.Open Then
                        _connectionTested = True
                    End If
                End Using

                If (_connectionTested) Then
                    Cursor = Cursors.Default
                    MessageBox.Show("Connections successfull!", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            ' Any failure clears the flag, so Save is blocked again until a test succeeds.
            _connectionTested = False
            Cursor = Cursors.Default
            MessageBox.Show("Connection Error! " & databaseType & " " & vbCrLf & "Verify the connection string is correct." & vbCrLf & "System Error: " & vbCrLf & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every box into the fields, makes the URLs carry their expected path segment, and runs
    ''' all updates on one DBAccess. It commits when UpdateInfinitiDB reports success and rolls back
    ''' otherwise, so either all eight updates are kept or none are.
    ''' </summary>
    Private Sub UpdateDatabases()
        _dbServer = txtDBServer.Text.Trim()
        _oldDBServer = txtOldDBServer.Text.Trim()
        _cpDB = txtCPDB.Text.Trim()
        _oldCPDB = txtOldCPDB.Text.Trim()
        _cpUserId = txtCPUserId.Text.Trim()
        _oldCPUserId = txtOldCPUserId.Text.Trim()
        _cpPassword = txtCPPassword.Text.Trim()
        _oldCPPassword = txtOldCPPassword.Text.Trim()
        _infinitiDB = txtInfinitiDB.Text.Trim()
        _infinitiUserId = txtInfinitiUserId.Text.Trim()
        _infinitiPassword = txtInfinitiPassword.Text.Trim()
        _oldWSAPIURL = If(txtOldWSAPIURL.Text.Trim().IndexOf("/BrareLia", StringComparison.CurrentCultureIgnoreCase) <> -1, txtOldWSAPIURL.Text.Trim(), txtOldWSAPIURL.Text.Trim() & "/BrareLia")
        _newWSAPIURL = If(txtNewWSAPIURL.Text.Trim().IndexOf("/BrareLia", StringComparison.CurrentCultureIgnoreCase) <> -1, txtNewWSAPIURL.Text.Trim(), txtNewWSAPIURL.Text.Trim() & "/BrareLia")
        _oldInfinitiURL = If(txtOldInfinitiURL.Text.Trim().IndexOf("/Infiniti", StringComparison.CurrentCultureIgnoreCase) <> -1, txtOldInfinitiURL.Text.Trim(), txtOldInfinitiURL.Text.Trim() & "/Infiniti")
        _newInfinitiURL = If(txtNewInfinitiURL.Text.Trim().IndexOf("/Infiniti", StringComparison.CurrentCultureIgnoreCase) <> -1, txtNewInfinitiURL.Text.Trim(), txtNewInfinitiURL.Text.Trim() & "/Infiniti")

        ' Uses the same server, database and Infiniti login that the connection test opened, so
        ' the test result applies to this session.
        Dim dbAccessLoginSettings As New DBAccess(_getConnection(_dbServer, _infinitiDB, _infinitiUserId, _infinitiPassword), "SqlClient")
        Dim ret As Boolean
        Dim retMessage As String

        Try
            Dim tup = UpdateInfinitiDB(dbAccessLoginSettings)
            ret = tup.Item1
            retMessage = tup.Item2

            ' UpdateInfinitiDB catches its own exceptions and returns False, so a thrown statement
            ' still reaches this rollback branch.
            If (ret = True) Then
                dbAccessLoginSettings.CommitTran()
                MessageBox.Show("Successful update. ", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                dbAccessLoginSettings.RollbackTran()
                MessageBox.Show(retMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            End If
        Finally
            ' Runs whether the commit or rollback succeeded or threw.
            If dbAccessLoginSettings IsNot Nothing Then
                dbAccessLoginSettings.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs eight parameterised UPDATEs through ExecuteWithTran, in order, and stops at the first
    ''' whose affected-row count differs from the expected value. It returns False with a message
    ''' and leaves the already-run statements pending, so the caller can roll them back. On success
    ''' it returns True with an empty message.
    ''' </summary>
    Private Function UpdateInfinitiDB(dbAccess As DBAccess) As Tuple(Of Boolean, String)
        Dim parameterArray As New ArrayList
        Dim sql As New StringBuilder(200)

        With sql
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldWSAPIURL, @NewWSAPIURL) ")
            ' Prefix match: only values that start with the old URL are touched, but REPLACE swaps
            ' every occurrence inside those values.
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4' AND ElementValue LIKE @OldWSAPIURL + '%' ")
        End With

        Dim sql2 As New StringBuilder(200)
        With sql2
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldInfinitiURL, @NewInfinitiURL) ")
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4' AND ElementValue LIKE @OldInfinitiURL + '%' ")
        End With

        Dim sql3 As New StringBuilder(200)
        With sql3
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldDBServer, @NewDBServer) ")
            ' Contains match, because the server name sits inside a stored connection string. The
            ' parameters below add the key name so that only the key/value pair matches.
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4' AND ElementValue LIKE '%' + @OldDBServer + '%' ")
        End With

        Dim sql4 As New StringBuilder(200)
        With sql4
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldCPDB, @NewCPDB) ")
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4' AND ElementValue LIKE '%' + @OldCPDB + '%' ")
        End With

        Dim sql5 As New StringBuilder(200)
        With sql5
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldCPUserId, @NewCPUserId) ")
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4' AND ElementValue LIKE '%' + @OldCPUserId + '%' ")
        End With

        Dim sql6 As New StringBuilder(200)
        With sql6
            .AppendLine("UPDATE ConnectorSettings_ElementType ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldCPPassword, @NewCPPassword) ")
            .AppendLine("WHERE ConnectorSettingsTypeId = '0C37C036-7450-40F9-90EA-2A4A9963CAE4'AND ElementValue LIKE '%' + @OldCPPassword + '%' ")
        End With

        Dim sql7 As New StringBuilder(200)
        With sql7
            ' The last two statements repeat the URL changes for a single business unit row set
            ' instead of the element-type rows.
            .AppendLine("UPDATE ConnectorSettings_BusinessUnit ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldWSAPIURL, @NewWSAPIURL) ")
            .AppendLine("WHERE BusinessUnitGuid = '0CC2007E-3344-4059-B368-9BAD2B9BD42B' AND ElementValue LIKE @OldWSAPIURL + '%' ")
        End With

        Dim sql8 As New StringBuilder(200)
        With sql8
            .AppendLine("UPDATE ConnectorSettings_BusinessUnit ")
            .AppendLine("SET ElementValue = REPLACE(ElementValue, @OldInfinitiURL, @NewInfinitiURL) ")
            .AppendLine("WHERE BusinessUnitGuid = '0CC2007E-3344-4059-B368-9BAD2B9BD42B' AND ElementValue LIKE @OldInfinitiURL + '%' ")
        End With

        Try
            ' One list is cleared and refilled before each statement, so each command gets only
            ' its own two parameters.
            parameterArray.Clear()
            parameterArray.Add(New CPDBParameter("@OldWSAPIURL", DbType.String, _oldWSAPIURL))
            parameterArray.Add(New CPDBParameter("@NewWSAPIURL", DbType.String, _newWSAPIURL))

            _ret = dbAccess.ExecuteWithTran(sql.ToString(), parameterArray, CommandType.[Text], 0)
            ' The first URL update must change exactly 34 rows. Any other count, fewer or more,
            ' counts as a failure.
            If (_ret <> 34) Then
                _retMesssage = "Could not find the old Albezo Web Services URL value for ConnectorSettings_ElementType.  Changes have been rolled back"

                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            parameterArray.Add(New CPDBParameter("@OldInfinitiURL", DbType.String, _oldInfinitiURL))
            parameterArray.Add(New CPDBParameter("@NewInfinitiURL", DbType.String, _newInfinitiURL))

            _ret = dbAccess.ExecuteWithTran(sql2.ToString(), parameterArray, CommandType.[Text], 0)
            ' Every statement after the first URL one must change exactly one row, except the
            ' business-unit WS API update, which also expects 34.
            If (_ret <> 1) Then
                _retMesssage = "Could not find old Infiniti URL value value for ConnectorSettings_ElementType.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            ' With old server "SQL01" and new "SQL02", the stored "Data Source=SQL01;Initial
            ' Catalog=X" matches "Source=SQL01" and becomes "Data Source=SQL02;Initial Catalog=X".
            parameterArray.Add(New CPDBParameter("@OldDBServer", DbType.String, "Source=" & _oldDBServer))
            parameterArray.Add(New CPDBParameter("@NewDBServer", DbType.String, "Source=" & _dbServer))

            _ret = dbAccess.ExecuteWithTran(sql3.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 1) Then
                _retMesssage = "Could not find old database server value for ConnectorSettings_ElementType.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            ' Prefixing "Initial Catalog=" keeps a database name that also appears elsewhere in
            ' the string, such as in the server name, from being replaced.
            parameterArray.Add(New CPDBParameter("@OldCPDB", DbType.String, "Initial Catalog=" & _oldCPDB))
            parameterArray.Add(New CPDBParameter("@NewCPDB", DbType.String, "Initial Catalog=" & _cpDB))

            _ret = dbAccess.ExecuteWithTran(sql4.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 1) Then
                _retMesssage = "Could not find old Albezo database value for ConnectorSettings_ElementType.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            ' Same key-prefix rule: "User ID=olduser" is swapped for "User ID=newuser" within the
            ' single matching connection string.
            parameterArray.Add(New CPDBParameter("@OldCPUserId", DbType.String, "User ID=" + _oldCPUserId))
            parameterArray.Add(New CPDBParameter("@NewCPUserId", DbType.String, "User ID=" + _cpUserId))

            _ret = dbAccess.ExecuteWithTran(sql5.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 1) Then
                _retMesssage = "Could not find old Albezo userId value for ConnectorSettings_ElementType.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            ' Runs after the user-id update on the same row. Each REPLACE works on the value left
            ' by the previous statement.
            parameterArray.Add(New CPDBParameter("@OldCPPassword", DbType.String, "Password=" + _oldCPPassword))
            parameterArray.Add(New CPDBParameter("@NewCPPassword", DbType.String, "Password=" + _cpPassword))

            _ret = dbAccess.ExecuteWithTran(sql6.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 1) Then
                _retMesssage = "Could not find old Albezo password value for ConnectorSettings_ElementType.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            parameterArray.Add(New CPDBParameter("@OldWSAPIURL", DbType.String, _oldWSAPIURL))
            parameterArray.Add(New CPDBParameter("@NewWSAPIURL", DbType.String, _newWSAPIURL))

            _ret = dbAccess.ExecuteWithTran(sql7.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 34) Then
                _retMesssage = "Could not find the old Albezo Web Services URL value for ConnectorSettings_BusinessUnit.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            parameterArray.Clear()
            parameterArray.Add(New CPDBParameter("@OldInfinitiURL", DbType.String, _oldInfinitiURL))
            parameterArray.Add(New CPDBParameter("@NewInfinitiURL", DbType.String, _newInfinitiURL))

            _ret = dbAccess.ExecuteWithTran(sql8.ToString(), parameterArray, CommandType.[Text], 0)
            If (_ret <> 1) Then
                _retMesssage = "Could not find old Infiniti URL value value for ConnectorSettings_BusinessUnit.  Changes have been rolled back"
                Return Tuple.Create(False, _retMesssage)
            End If

            ' Reached only when all eight counts matched. The caller then commits.
            Return Tuple.Create(True, "")

        Catch ex As Exception
            ' Exceptions, including failures inside ExecuteWithTran, become a False result so that
            ' UpdateDatabases rolls back instead of propagating.
            _retMesssage = "Error updating Infiniti.  Changes have been rolled back " + ex.Message
            Return Tuple.Create(False, _retMesssage)
        End Try
    End Function

    ''' <summary>
    ''' Shows a message for the first empty field and returns True only when every required box is
    ''' filled. When a message is shown, the function ends without a Return and yields the default
    ''' False. Which fields are required depends on _connectionTested.
    ''' </summary>
    Private Function ValidateEntries() As Boolean

        ' These seven new-value boxes are always required, because both the connection test and
        ' the update use them.
        If txtDBServer.Text.Trim().Length = 0 Then
            MessageBox.Show(lblDBServer.Text + " name is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtCPDB.Text.Trim().Length = 0 Then
            MessageBox.Show("Albezo database name is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtCPUserId.Text.Trim().Length = 0 Then
            MessageBox.Show("Albezo User Id is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtCPPassword.Text.Trim().Length = 0 Then
            MessageBox.Show("Albezo password is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtInfinitiDB.Text.Trim().Length = 0 Then
            MessageBox.Show("Infiniti database name is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtInfinitiUserId.Text.Trim().Length = 0 Then
            MessageBox.Show("Infiniti User Id is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf txtInfinitiPassword.Text.Trim().Length = 0 Then
            MessageBox.Show("Infinit password is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Once a test has passed, the old and new values that the updates need are also
            ' required. Before that, the test needs only the group above.
            If _connectionTested Then
                If txtOldWSAPIURL.Text.Trim().Length = 0 Then
                    MessageBox.Show("Old Albezo API URL is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ElseIf txtNewWSAPIURL.Text.Trim().Length = 0 Then
                    MessageBox.Show("New Albezo API URL is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    If txtOldDBServer.Text.Trim().Length = 0 Then
                        MessageBox.Show("Old database server is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf txtOldCPDB.Text.Trim().Length = 0 Then
                        MessageBox.Show("Old Albezo database is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf txtOldCPUserId.Text.Trim().Length = 0 Then
                        MessageBox.Show("Old Albezo userid is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf txtOldCPPassword.Text.Trim().Length = 0 Then
                        MessageBox.Show("Old Albezo password is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf txtOldInfinitiURL.Text.Trim().Length = 0 Then
                        MessageBox.Show("Old Infiniti URL is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf txtNewInfinitiURL.Text.Trim().Length = 0 Then
                        MessageBox.Show("New Infiniti URL is required", "Albezo  Login Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        Return True
                    End If
                End If
            Else
                ' Before a successful test, passing the first group is enough, so the operator can
                ' test without filling in the migration fields.
                Return True
            End If
        End If

    End Function

End Class
