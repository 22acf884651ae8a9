Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.DataAccess.CPDBParameter
Imports System.Collections
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Configuration

#Region "CPLicenses"
''' <summary>
''' Keeps the licensing state in the database. It reads the registration row, imports an encrypted
''' license file into the Registration, LicenseImportHistory and LicenseUsage tables, and reads or
''' adjusts each feature's total and used counts. A LicenseUsage row stores Total, Used and Keys
''' encrypted under a key built from the registration key and the feature code. It also stores a
''' signature over those values, which the update and count paths rebuild and compare before they
''' trust or change the row. Many methods share private fields: GetRegistration and ValidateFile
''' fill them, and later calls read them.
''' </summary>
Public Class CPLicenses

    ''' <summary>
    ''' Integer result codes returned by the import and usage methods. IMPORT_SUCCESS is zero and
    ''' every failure is positive, so callers detect failure with "&gt; IMPORT_SUCCESS". The hex
    ''' literal &amp;HFFFFFFFF is an Integer literal in Visual Basic, so INITIALIZE_VAL equals -1.
    ''' </summary>
    Enum CP_IMPORT_STATUS
        INITIALIZE_VAL = &HFFFFFFFF
        IMPORT_SUCCESS = &H0
        INVALID_FILE = &H1
        INVALID_REGKEY = &H2
        INVALID_REG_INFO = &H3
        INVALID_REG_PASSWORD = &H4
        LICENSE_EXISTS = &H5
        SIGNATURE_MISMATCH = &H6
        REG_MISMATCH = &H7
        INVALID_USER = &H8
        PILOT_EXPIRED = &H9
        INVLAID_IMPORT_PILOT_TO_NONPILOT = &HA
    End Enum

    ''' <summary>
    ''' FEATURECODE, LICENSEKEY and LICENSECOUNT are the entry names ImportLicense searches for in
    ''' the decrypted file text. Each name is followed by "=" and a value that ends at the next ";".
    ''' </summary>
    Private Const FEATURECODE As String = "FEATURE_CODE"
    Private Const LICENSEKEY As String = "LICENSE_KEY"
    Private Const LICENSECOUNT As String = "LICENSE_COUNT"
    ''' <summary>
    ''' Shared Crypto instance that many methods replace with a new one and re-key. Register,
    ''' UpdateRegister and ReInitUsers do not key it themselves. They rely on ImportLicense having
    ''' keyed it with the upper-cased registration key just before. UpdateUsage re-keys it per
    ''' feature. ImportLicense disposes it when it finishes.
    ''' </summary>
    Private _cSecurity As Crypto
    ''' <summary>
    ''' Registration key text, either as GetCPGuid returned it from the Registration row or, on a
    ''' first install, taken upper-cased from the license file by ValidateFile. It stays empty until
    ''' one of those runs. LoadLicenseUsage refuses to run while it is empty, and it is parsed with
    ''' New Guid wherever it becomes a parameter.
    ''' </summary>
    Private _uidRegKey As String = String.Empty
    ''' <summary>
    ''' Id of the user running the import, set by ImportLicense. It is written as UpdatedBy or
    ''' ImportedBy through New Guid, so it must be GUID text or those inserts throw.
    ''' </summary>
    Private _uidUserId As String = String.Empty

    ''' <summary>
    ''' Registration key parsed from the license file, wrapped in braces by ValidateFile.
    ''' </summary>
    Private sRegistrationKey As String = String.Empty
    Private sRegisteredTo As String = String.Empty
    ''' <summary>
    ''' sVersionInfo is the license version read from the file. sCurrentVersionInfo is the version
    ''' decrypted from the stored Registration row. InvalidateVersion compares the two.
    ''' </summary>
    Private sVersionInfo As String = String.Empty
    Private sCurrentVersionInfo As String = String.Empty
    ''' <summary>
    ''' Value of INVALIDATE_PREVIOUS_LICENSE_FILES from the file. ImportLicense runs the version
    ''' check only when this is "Y" and the install is not a first install.
    ''' </summary>
    Private sInvalidateFile As String = String.Empty
    Private sRestrictImport As String = String.Empty
    ''' <summary>
    ''' sPilotImplementation is the pilot flag taken from the file by ValidateFile, or from the
    ''' database by CheckPilotExpired. strPilotStatus is the flag GetRegistration decrypts from the
    ''' stored row. ValidateFile compares the two to decide whether the import moves an instance
    ''' into or out of pilot mode.
    ''' </summary>
    Private sPilotImplementation As String = String.Empty
    Private strPilotStatus As String = String.Empty
    Private sPilotEndDate As String = String.Empty
    ''' <summary>
    ''' Set True when the Registration table has no row, and after TruncateLicenceTable empties it.
    ''' Nothing in this class sets it back to False, so once set it stays True for the life of the
    ''' instance and sends ImportLicense down the first-install path.
    ''' </summary>
    Private bFirstInst As Boolean

    ''' <summary>
    ''' Reports whether a registration exists. It returns True whenever ExecuteScalar gives back
    ''' anything other than Nothing for the RegistrationKey query, and False when it returns
    ''' Nothing.
    ''' </summary>
    Public Function IsRegistered() As Boolean
        Dim DBAccess As DBAccess = Nothing
        Dim retBool As Boolean = False

        Try
            DBAccess = New DBAccess
            Dim execRes As Object = DBAccess.ExecuteScalar("SELECT RegistrationKey FROM Registration", Nothing, CommandType.Text, 0)
            If execRes Is Nothing = False Then
                retBool = True
            End If
        Catch oExp As Exception
            ' Wraps the failure in a new exception that keeps the message and carries the original
            ' as the inner exception. The other methods use the same pattern.
            Throw New Exception(oExp.Message, oExp)
        Finally
            ' The Finally block releases the connection whether the query succeeded or threw.
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

        Return retBool
    End Function

    'This function checks if the instance is pilot implemented
    'and pilot end date is not expired.
    'If true returns true else returns false
    Public Function CheckPilotExpired() As Boolean

        Dim DBAccess As DBAccess = Nothing
        Dim oReader As IDataReader = Nothing
        Dim bPilotExpired As Boolean = False
        ' The Globalization object is only used when the instance is a pilot, to switch the
        ' culture before the stored date string is parsed with CDate.
        Dim oGlobalize As New Globalization
        'Added to support regional date format.
        'CP_SetLocale() sets current cultureinfo to en-US
        Try
            DBAccess = New DBAccess
            oReader = DBAccess.ExecuteReader("SELECT RegistrationKey, PilotImplementation, PilotExpiresOn FROM Registration", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
            If oReader.Read = True Then
                'decrypt the pilot implementation
                If Not oReader.IsDBNull(1) Then
                    ' The decryption key is the registration GUID text from column 0, exactly as
                    ' GetCPGuid returns it. The decrypted flag is also stored in
                    ' sPilotImplementation, which the overload below and ImportLicense read later.
                    _cSecurity = New Crypto
                    _cSecurity.GenerateKey(DBAccess.GetCPGuid(oReader.GetValue(0)))
                    sPilotImplementation = _cSecurity.Decrypt(oReader.GetString(1))
                    'check if instance is pilot implemented
                    If sPilotImplementation.CompareTo("Y") = 0 Then
                        oGlobalize.CP_SetLocale("en-us")
                        'Get the pilot end date
                        If Not oReader.IsDBNull(1) Then
                            sPilotEndDate = _cSecurity.Decrypt(oReader.GetString(2))
                        Else
                            sPilotEndDate = Now.ToShortDateString
                        End If
                        ' DateDiff counts days from the end date to today. An end date equal to
                        ' today gives 0, so the pilot already counts as expired on its last day.
                        ' An end date one day after today gives -1 and is not expired.
                        If DateDiff(DateInterval.Day, CDate(sPilotEndDate), Today) >= 0 Then
                            bPilotExpired = True
                        End If
                        oGlobalize = Nothing
                    End If
                End If

            End If

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

        Return bPilotExpired
    End Function

    'Overloaded function to check pilot expired status.
    'This function takes PilotExpiresOn date and checks if the pilot license is expired.
    'This function is called when Pilot is implemented but End date is modified.
    Public Function CheckPilotExpired(ByVal sPilotDate As String) As Boolean
        Dim bPilotExpired As Boolean = False
        Dim oGlobalize As New Globalization
        'Added to support regional date format.
        'CP_SetLocale() sets current cultureinfo to en-US
        Try
            'check if instance is pilot implemented
            If sPilotImplementation.CompareTo("Y") = 0 Then
                ' Switches to the en-US culture so CDate reads the date string in month/day/year
                ' order whatever the server's regional settings are.
                oGlobalize.CP_SetLocale("en-us")
                'Get the pilot end date
                If Not IsDate(CDate(sPilotDate)) Then
                    sPilotEndDate = Now.ToShortDateString
                End If
                ' Reads the sPilotEndDate field, which ValidateFile sets to the same text it
                ' passes in as sPilotDate. Days are counted from today to the end date. An end
                ' date of today gives 0 and counts as expired; an end date of tomorrow gives 1 and
                ' does not.
                If DateDiff(DateInterval.Day, Today, CDate(sPilotEndDate)) <= 0 Then
                    bPilotExpired = True
                End If
                oGlobalize = Nothing
            End If
        Catch ex As Exception
            ' Any exception, such as an unparseable date, is reported as expired. ValidateFile
            ' then rejects the file with PILOT_EXPIRED.
            Return True
        End Try
        Return bPilotExpired
    End Function

    ''' <summary>
    ''' Loads the single Registration row. It returns a Hashtable with the upper-cased
    ''' RegistrationKey, RegisteredTo and, when stored, the decrypted PilotImplementation. It also
    ''' sets _uidRegKey, _cSecurity, sCurrentVersionInfo and strPilotStatus, which ValidateFile and
    ''' the usage methods read later. With no row it sets bFirstInst and returns Nothing instead of
    ''' an empty table.
    ''' </summary>
    Public Function GetRegistration() As Hashtable

        Dim DBAccess As DBAccess = Nothing
        Dim oReader As IDataReader = Nothing
        Dim oHtData As New Hashtable

        Try
            DBAccess = New DBAccess
            oReader = DBAccess.ExecuteReader("SELECT RegistrationKey, RegisteredTo, LicenseVersion, PilotImplementation FROM Registration  WITH (NOLOCK)", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
            If oReader.Read = True Then
                ' _uidRegKey keeps the GetCPGuid text as returned. Only the copy put into the
                ' Hashtable is upper-cased. The Crypto key on the next lines uses this
                ' un-upper-cased text.
                _uidRegKey = DBAccess.GetCPGuid(oReader.GetValue(0))
                oHtData.Add("RegistrationKey", _uidRegKey.ToUpper)
                oHtData.Add("RegisteredTo", oReader.GetString(1))
                _cSecurity = New Crypto
                _cSecurity.GenerateKey(_uidRegKey)
                If Not oReader.IsDBNull(2) Then
                    ' LicenseVersion and PilotImplementation are stored encrypted under the
                    ' registration key. A NULL column leaves the previous field value in place
                    ' rather than clearing it.
                    sCurrentVersionInfo = _cSecurity.Decrypt(oReader.GetString(2))
                End If
                If Not oReader.IsDBNull(3) Then
                    strPilotStatus = _cSecurity.Decrypt(oReader.GetString(3))
                    oHtData.Add("PilotImplementation", strPilotStatus)
                End If
            Else
                ' Return inside the Try still runs the Finally block, so the reader and connection
                ' are released on this path too.
                bFirstInst = True
                Return Nothing
            End If

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            ' The reader was opened with CommandBehavior.CloseConnection, so closing it also
            ' closes its connection. ReleaseObjects then cleans up the DBAccess.
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

        Return oHtData
    End Function

    ''' <summary>
    ''' Same read and side effects as GetRegistration, but against the connection string in the
    ''' CPTransport app setting. The transport validation path uses it to load the key for that
    ''' database.
    ''' </summary>
    Public Function TT_GetRegistration() As Hashtable
        Dim DBAccess As DBAccess = Nothing
        Dim oReader As IDataReader = Nothing
        Dim oHtData As New Hashtable

        Try

            DBAccess = New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")
            oReader = DBAccess.ExecuteReader("SELECT RegistrationKey, RegisteredTo, LicenseVersion, PilotImplementation FROM Registration  WITH (NOLOCK)", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
            If oReader.Read = True Then
                _uidRegKey = DBAccess.GetCPGuid(oReader.GetValue(0))
                oHtData.Add("RegistrationKey", _uidRegKey.ToUpper)
                oHtData.Add("RegisteredTo", oReader.GetString(1))
                _cSecurity = New Crypto
                _cSecurity.GenerateKey(_uidRegKey)
                If Not oReader.IsDBNull(2) Then
                    sCurrentVersionInfo = _cSecurity.Decrypt(oReader.GetString(2))
                End If
                If Not oReader.IsDBNull(3) Then
                    strPilotStatus = _cSecurity.Decrypt(oReader.GetString(3))
                    oHtData.Add("PilotImplementation", strPilotStatus)
                End If
            Else
                bFirstInst = True
                Return Nothing
            End If

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

        Return oHtData

    End Function

    ''' <summary>
    ''' Builds a DataSet with one row per category/feature pair, holding Total, Used and Available
    ''' counts for display. Before it reads anything, it rewrites every LicenseUsage Used value and
    ''' signature through ReCalculateUsage. GetRegistration (or an import) must have set _uidRegKey
    ''' first, or this throws.
    ''' </summary>
    Public Function LoadLicenseUsage() As DataSet
        Dim oDsData As New DataSet
        Dim oReader As IDataReader = Nothing
        Dim DBAccess As DBAccess = Nothing
        Dim oHtTotal As New Hashtable
        Dim iTotal, iUsed, iFeature As Integer
        Dim sCode As String = String.Empty
        Dim strSelect As New StringBuilder

        ' Precondition: _uidRegKey must already be filled, because every per-feature decryption
        ' key below is built from it.
        If _uidRegKey.ToString.Length = 0 Then
            Throw New Exception("Albezo Is not registered")
        End If

        Try
            DBAccess = New DBAccess()
            'Re-Calculate Usage to ensure nothing tampered with in the database
            ReCalculateUsage()
            'Get the license info from database
            oReader = DBAccess.ExecuteReader("SELECT Code, ResourceCount FROM ResourceCountPerFeature", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
            'Set the Table key as Feature code  and the value as the Resource Count
            While oReader.Read
                ' Maps each feature code to its live resource count. These counts, not the
                ' LicenseUsage Used column, become the Used figure below. A code repeated in the
                ' view would make Hashtable.Add throw.
                oHtTotal.Add(oReader.GetString(0), oReader.GetValue(1).ToString)
            End While

            ' The first SELECT lists features under their report categories. The UNION adds the
            ' GUL and BUL features as categories of their own. Total, Used and Available start as
            ' 0 placeholders, filled in the loop. TmpTotal carries the encrypted
            ' LicenseUsage.Total, or NULL when the feature has no usage row.
            With strSelect
                .Append("SELECT C.Code AS CategoryCode, F.Code AS FeatureCode, CD.Name AS FeatureCategory, FD.Name AS Feature, ")
                .Append("0 AS Total, 0 AS Used, 0 AS Available, L.Total AS TmpTotal FROM Category C  WITH (NOLOCK) ")
                .Append("INNER JOIN CategoryDescription CD  WITH (NOLOCK) ON C.Code = CD.CategoryCode ")
                .Append("INNER JOIN CategoryFeature CF  WITH (NOLOCK) ON CD.CategoryCode = CF.CategoryCode ")
                .Append("INNER JOIN Feature F  WITH (NOLOCK) ON CF.FeatureCode = F.Code ")
                .Append("INNER JOIN FeatureDescription FD  WITH (NOLOCK) ON F.Code = FD.FeatureCode ")
                .Append("LEFT OUTER JOIN LicenseUsage L  WITH (NOLOCK) ON FD.FeatureCode = L.FeatureCode ")
                .Append("WHERE C.ReportCategory = 0 UNION ")
                .Append("SELECT F.Code AS CategoryCode, F.Code AS FeatureCode, FD.Name AS FeatureCategory, FD.Name AS Feature, ")
                .Append("0 AS Total, 0 AS Used, 0 AS Available, L.Total AS TmpTotal FROM Feature F  WITH (NOLOCK) ")
                .Append("INNER JOIN FeatureDescription FD  WITH (NOLOCK) ON F.Code = FD.FeatureCode ")
                .Append("LEFT OUTER JOIN LicenseUsage L  WITH (NOLOCK) ON FD.FeatureCode = L.FeatureCode ")
                .Append("WHERE F.Code IN ('GUL', 'BUL') ORDER BY FeatureCategory, CategoryCode, Feature")
            End With

            oDsData = DBAccess.ExecuteDataSet(strSelect.ToString, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
            If oDsData.Tables(0).Rows.Count > 0 Then
                ' One Crypto instance is reused for all rows, re-keyed per row because each
                ' feature's Total is encrypted under its own key.
                _cSecurity = New Crypto
                'Load all feature code with Tatal License and Usage
                For iFeature = 0 To oDsData.Tables(0).Rows.Count - 1
                    With oDsData.Tables(0).Rows(iFeature)
                        sCode = .Item("FeatureCode")
                        'Set the Key for the CPCrypto object for this feature
                        _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sCode)
                        ' The counters are reset for each row, so a feature with no usage row
                        ' shows Total 0 and a feature absent from the view shows Used 0.
                        iTotal = 0
                        iUsed = 0

                        'If the resource count for the current feature exists in the Hashtable get the used count
                        If Not oHtTotal.Item(sCode) Is Nothing Then
                            ' The Hashtable holds the count as a string, and late-bound conversion
                            ' turns it into the Integer.
                            iUsed = oHtTotal.Item(sCode)
                        End If

                        If Not .Item("TmpTotal") Is DBNull.Value Then
                            ' The decrypted string is converted to Integer implicitly. A value
                            ' that is not numeric throws and is rethrown by the Catch below.
                            iTotal = _cSecurity.Decrypt(.Item("TmpTotal"))
                        End If
                        'update the values in the datatset
                        .Item("Total") = iTotal
                        .Item("Used") = iUsed
                        ' Available is not clamped. A Total of 10 with 12 used resources shows
                        ' Available -2.
                        .Item("Available") = iTotal - iUsed
                    End With
                Next
            End If

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

        Return oDsData

    End Function

    ''' <summary>
    ''' Imports a license file from the stream for the given user and returns a CP_IMPORT_STATUS
    ''' value as Integer. The steps run in this order: load the current registration, decrypt and
    ''' validate the file, insert or update the Registration row, re-sign user links on a first
    ''' install, then add each feature block to the history and usage tables. The writes go through
    ''' one DBAccess transaction. It is committed after the last block and rolled back on any
    ''' failure result or exception.
    ''' </summary>
    Public Function ImportLicense(ByVal fFileStream As Stream, ByVal CPUserId As String) As Integer

        Dim sFileInfo As String = String.Empty
        Dim sKey As String = String.Empty
        Dim sCode As String = String.Empty
        Dim iRetVal, iIndex, iEndIndex, iCount As Integer
        Dim DBAccess As DBAccess = Nothing

        sKey = Nothing
        iCount = 0

        'If there is an exception during Insert/Update,
        'The installer calls the rollback tran function


        Try
            'Get the Registration Info and Check if the file has been tampered with.
            'Throw Exception, if the file has been tampered with.
            If CPUserId Is Nothing OrElse CPUserId.Length = 0 Then
                ' Returns before anything is read or written when no user id is given.
                Return CP_IMPORT_STATUS.INVALID_USER
            End If
            _uidUserId = CPUserId

            ' GetRegistration must run first. It sets _uidRegKey, strPilotStatus,
            ' sCurrentVersionInfo and bFirstInst, which ValidateFile and the branches below
            ' compare against. Its return value is not needed here.
            GetRegistration()

            ' DecryptLicenseFile closes the stream and returns an empty string on any error.
            ' ValidateFile turns the empty string into INVALID_FILE.
            sFileInfo = DecryptLicenseFile(fFileStream)
            ' Besides checking the file, ValidateFile fills sRegisteredTo, sVersionInfo,
            ' sInvalidateFile, sPilotImplementation and sPilotEndDate. In pilot cases it empties
            ' the license tables and sets bFirstInst, all before this method's own transaction
            ' begins.
            iRetVal = ValidateFile(sFileInfo)

            If iRetVal > CP_IMPORT_STATUS.IMPORT_SUCCESS Then
                Return iRetVal
            End If

            DBAccess = New DBAccess
            _cSecurity = New Crypto
            ' The Crypto instance is keyed with the upper-cased registration key. Register,
            ' UpdateRegister and ReInitUsers use this instance as it is left here.
            _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper)

            'Insert the registration table
            If (sPilotImplementation.CompareTo("") = 0 Or sPilotImplementation.CompareTo("N") = 0) And (bFirstInst = False) Then
                ' An existing non-pilot registration is updated in place. A pilot file, or a first
                ' install (including one created by truncation), inserts a new Registration row
                ' instead.
                UpdateRegister(DBAccess, sFileInfo)
            Else
                Register(DBAccess, sFileInfo)

            End If
            ' On a first install every user, role and resource link is re-initialised and
            ' re-signed inside the same transaction, before any license counts are added.
            If bFirstInst Then
                'if this is the very first key import then there is no need to execute the below functions as the current user will be the 
                'only user in the system also there are no linkages as this is the first import.
                'reinitialise all user with license = 0 and remove all entries for non workgroup members
                ReInitUsers(DBAccess)
                UpdateRoleSignatures(DBAccess)
                UpdateResFeatureSignatures(DBAccess)
                UpdateResRoleSignatures(DBAccess)
            ElseIf sInvalidateFile.CompareTo("Y") = 0 Then
                ' Check if import is trying to import an older version
                If InvalidateVersion() = CP_IMPORT_STATUS.INVALID_FILE Then
                    ' The Finally block still disposes the Crypto instance and releases the
                    ' connection. This Return does not call CommitTran or RollbackTran itself.
                    Return CP_IMPORT_STATUS.INVALID_FILE
                End If
            End If
            'Get the licensing info and import into database.

            iIndex = sFileInfo.IndexOf("//License Key Information")

            ' Without the key section marker no feature blocks can be found, so the exception path
            ' rolls back the registration write made above.
            If iIndex = -1 Then
                Throw New Exception("Invalid File")
            End If
            ' Keeps the text from one character before the marker onward. The loop below only
            ' searches forward from this point.
            sFileInfo = sFileInfo.Substring(iIndex - 1)

            ' Each pass handles one feature block and ends by cutting the text after the ";" that
            ' ends LICENSE_COUNT. For example, a block
            ' "FEATURE_CODE=GUL;LICENSE_KEY=<guid>;LICENSE_COUNT=5;" yields sCode "GUL", the GUID
            ' as sKey, and iCount 5. The next pass then starts right after that block's last ";".
            While sFileInfo.Length > 0
                sKey = Nothing
                sCode = Nothing
                iIndex = 0
                iEndIndex = 0
                iCount = 0
                'get the Feature Code
                iIndex = InStr(1, sFileInfo, FEATURECODE, CompareMethod.Text)
                If iIndex > 0 Then
                    iIndex = sFileInfo.IndexOf("=", iIndex)
                    iEndIndex = sFileInfo.IndexOf(";", iIndex)
                    sCode = sFileInfo.Substring(iIndex + 1, iEndIndex - iIndex - 1)
                End If

                'Get the license key
                iIndex = 0
                iEndIndex = 0
                iIndex = InStr(1, sFileInfo, LICENSEKEY, CompareMethod.Text)
                If iIndex > 0 Then
                    iIndex = sFileInfo.IndexOf("=", iIndex)
                    iEndIndex = sFileInfo.IndexOf(";", iIndex)
                    sKey = sFileInfo.Substring(iIndex + 1, iEndIndex - iIndex - 1)
                End If

                'Get the license count
                iIndex = 0
                iEndIndex = 0
                iIndex = InStr(1, sFileInfo, LICENSECOUNT, CompareMethod.Text)
                If iIndex > 0 Then
                    iIndex = sFileInfo.IndexOf("=", iIndex)
                    iEndIndex = sFileInfo.IndexOf(";", iIndex)
                    ' The value text is converted to Integer implicitly. Non-numeric text throws,
                    ' and the Catch rolls the whole import back.
                    iCount = sFileInfo.Substring(iIndex + 1, iEndIndex - iIndex - 1)
                    sFileInfo = sFileInfo.Substring(iEndIndex + 1)
                End If

                ' A block with no LICENSE_KEY leaves sKey Nothing, and reading its Length throws
                ' into the rollback path. Blocks with a count of 0 are skipped without error.
                If sKey.Length > 0 AndAlso iCount > 0 Then
                    ' AddLicense rejects a key already in LicenseImportHistory with
                    ' LICENSE_EXISTS. Any failure rolls back the entire import, including blocks
                    ' already applied, not just this block.
                    iRetVal = AddLicense(DBAccess, sCode, sKey, iCount)
                    If iRetVal > CP_IMPORT_STATUS.IMPORT_SUCCESS Then
                        DBAccess.RollbackTran()
                        Return iRetVal
                    End If
                    ' UpdateUsage creates the feature's usage row or adds iCount to its Total. A
                    ' signature mismatch on the stored row also aborts and rolls back the whole
                    ' import.
                    iRetVal = UpdateUsage(DBAccess, sCode, sKey, iCount)
                    If iRetVal > CP_IMPORT_STATUS.IMPORT_SUCCESS Then
                        DBAccess.RollbackTran()
                        Return iRetVal
                    End If
                End If

            End While
            ' The Registration, history and usage writes made through ExecuteWithTran on this
            ' DBAccess are committed together here, only after every block has been applied.
            DBAccess.CommitTran()
            Return CP_IMPORT_STATUS.IMPORT_SUCCESS

        Catch oExp As Exception
            If Not DBAccess Is Nothing Then
                ' Any exception after the connection was created rolls back before rethrowing.
                ' Work done earlier by TruncateLicenceTable was committed separately and is not
                ' undone by this rollback.
                DBAccess.RollbackTran()
            End If
            Throw New Exception(oExp.Message, oExp)
        Finally
            ' The shared Crypto instance is disposed after every import. The methods that use it
            ' outside an import create a new instance first.
            If Not _cSecurity Is Nothing Then
                _cSecurity.Dispose()
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
        End Try

    End Function

#Region "DBFunctions"

#Region "DB Functions to Import License"

    ''' <summary>
    ''' Inserts the Registration row from the values ValidateFile parsed. The placeholders are
    ''' positional "?" marks, so the parameters must be added in the column order of the INSERT. The
    ''' version, restrict flag, pilot flag and pilot end date are encrypted with _cSecurity as
    ''' ImportLicense keyed it. Those are the values GetRegistration and CheckPilotExpired later
    ''' decrypt.
    ''' </summary>
    Private Function Register(ByRef oDbAccess As DBAccess, ByVal sRegInfo As String) As Boolean
        Dim sSql As String = String.Empty
        Dim alParams As New ArrayList
        Try
            'The registration Info needs to be imported
            sSql = "INSERT INTO Registration(RegistrationKey, RegisteredTo, LicenseVersion, RestrictImport, PilotImplementation, PilotExpiresOn, UpdatedOn, UpdatedBy) Values (?, ?, ?, ?, ?, ?, ?, ?)"

            ' New Guid accepts the braced form that ValidateFile builds on a first install, and
            ' the plain form GetCPGuid gives. Text that is not a GUID throws.
            alParams.Add(New CPDBParameter("@RegistrationKey", DbType.Guid, New System.Guid(_uidRegKey.ToUpper)))
            alParams.Add(New CPDBParameter("@RegisteredTo", DbType.String, sRegisteredTo))
            alParams.Add(New CPDBParameter("@LicenseVersion", DbType.String, _cSecurity.Encrypt(sVersionInfo)))
            alParams.Add(New CPDBParameter("@RestrictImport", DbType.String, _cSecurity.Encrypt(sInvalidateFile)))
            alParams.Add(New CPDBParameter("@PilotImplementation", DbType.String, _cSecurity.Encrypt(sPilotImplementation)))
            alParams.Add(New CPDBParameter("@PilotExpiresOn", DbType.String, _cSecurity.Encrypt(sPilotEndDate)))
            ' UpdatedOn takes the application server's clock (Now), not the database server's.
            alParams.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
            alParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(_uidUserId.ToUpper)))

            oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)
            Return True
        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            alParams = Nothing
        End Try
    End Function

    'This function is used to update the license and license version info to the Registration table of the current instance.
    Private Function UpdateRegister(ByRef oDbAccess As DBAccess, ByVal sRegInfo As String) As Boolean

        Dim sSql As String = String.Empty
        Dim alParams As New ArrayList

        Try
            'Request update of LicenseVersion, RestrictImport, PilotImplementation, PilotExpiresOn for this registrationkey
            sSql = "UPDATE Registration SET LicenseVersion = ?, RestrictImport = ?, PilotImplementation = ?, PilotExpiresOn = ?, UpdatedOn = ?, UpdatedBy = ? WHERE RegistrationKey = ? "
            ' The parameters follow the order of the "?" marks: the four encrypted values,
            ' UpdatedOn, UpdatedBy, and finally RegistrationKey for the WHERE clause. RegisteredTo
            ' is not changed by an update.
            alParams.Add(New CPDBParameter("@LicenseVersion", DbType.String, _cSecurity.Encrypt(sVersionInfo)))
            alParams.Add(New CPDBParameter("@RestrictImport", DbType.String, _cSecurity.Encrypt(sInvalidateFile)))
            alParams.Add(New CPDBParameter("@PilotImplementation", DbType.String, _cSecurity.Encrypt(sPilotImplementation)))
            alParams.Add(New CPDBParameter("@PilotExpiresOn", DbType.String, _cSecurity.Encrypt(sPilotEndDate)))
            alParams.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
            alParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(_uidUserId.ToUpper)))
            alParams.Add(New CPDBParameter("@RegistrationKey", DbType.Guid, New System.Guid(_uidRegKey)))
            oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)
            Return True
        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            alParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records one imported license key. The history lookup runs on a separate DBAccess of its own,
    ''' while the insert goes through the caller's transaction on oDbAccess. It returns
    ''' IMPORT_SUCCESS after logging a new key, or LICENSE_EXISTS when the key is already in the
    ''' history. lCount is stored as LicenseCount.
    ''' </summary>
    Private Function AddLicense(ByRef oDbAccess As DBAccess, ByVal sCode As String, ByVal sKey As String, ByVal lCount As Integer) As Integer

        Dim DBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim sWhere As String = String.Empty
        Dim iCount As Integer = 0

        Try
            DBAccess = New DBAccess
            'Check if license has been imported already
            'This will happen only if the file has been tampered with
            sSql = "SELECT LicenseKey FROM LicenseImportHistory WHERE LicenseKey = ?"
            ' sKey must be GUID text. Otherwise New Guid throws, and ImportLicense rolls the
            ' import back.
            alParams.Add(New CPDBParameter("@LicenseKey", DbType.Guid, New System.Guid(sKey)))
            If DBAccess.ExecuteScalar(sSql, alParams, CommandType.Text, 0) Is Nothing Then

                'This license does not exist, so log it in the database
                alParams.Clear()
                sSql = "INSERT INTO LicenseImportHistory(LicenseKey, FeatureCode, LicenseCount, ImportedOn, ImportedBy) VALUES(?,?,?,?,?)"
                alParams.Add(New CPDBParameter("@LicenseKey", DbType.Guid, New System.Guid(sKey)))
                alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
                alParams.Add(New CPDBParameter("@LicenseCount", DbType.Int32, lCount))
                alParams.Add(New CPDBParameter("@ImportedOn", DbType.DateTime, Now))
                alParams.Add(New CPDBParameter("@ImportedBy", DbType.Guid, New System.Guid(_uidUserId)))

                ' Written through the caller's DBAccess, so the history row commits or rolls back
                ' with the rest of the import.
                oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)
                iCount = CP_IMPORT_STATUS.IMPORT_SUCCESS
            Else
                iCount = CP_IMPORT_STATUS.LICENSE_EXISTS
            End If

            Return iCount

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            alParams = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds an imported key and its count to a feature's LicenseUsage row. A missing row is
    ''' inserted with Total set to the imported count and Used set to the current user count. An
    ''' existing row has its signature checked first, then gets the added Total and the appended key
    ''' list. It returns SIGNATURE_MISMATCH, LICENSE_EXISTS or IMPORT_SUCCESS, and writes only
    ''' through the caller's transaction.
    ''' </summary>
    Private Function UpdateUsage(ByRef oDbAccess As DBAccess, ByVal FeatureCode As String, ByVal sKey As String, ByVal iAddCount As Integer) As Integer

        Dim DBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim oDsData As New DataSet
        Dim sUsedCount As String = String.Empty
        Dim iTotal, lLicenseCount, iRows As Integer
        Dim oKeyStr As String = String.Empty
        Dim sKeyValue As String = String.Empty


        Try
            DBAccess = New DBAccess
            'Retrieve the license Total, Used, Keys, Signature from the database for the feature


            _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + FeatureCode)
            ' Counts the resources currently licensed for this feature. On a new row this count
            ' becomes the stored Used value and part of the signature.
            lLicenseCount = GetUserCount(FeatureCode)

            sSql = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
            alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, FeatureCode))
            oDsData = DBAccess.ExecuteDataSet(sSql, alParams, CommandType.Text, MissingSchemaAction.Add, 0)

            'Get the total count
            iRows = oDsData.Tables(0).Rows.Count

            If iRows = 0 Then
                'no rows exist so add total as license key count for that feature.
                sKeyValue = String.Empty

                ' The signature text is registration key, feature code, total, used and key list,
                ' joined with "|". With code GUL, an added count of 5, 3 current users and key K,
                ' it signs "<regkey>|GUL|5|3|K;". The readers rebuild the same sequence to
                ' compare.
                sKeyValue = _cSecurity.GenerateSignature(_uidRegKey + "|" + FeatureCode.ToString + "|" + iAddCount.ToString + "|" + lLicenseCount.ToString + "|" + sKey.Trim + ";")

                alParams.Clear()
                ' Total, Used and Keys are stored encrypted under the per-feature key set above.
                ' The signature is stored as generated.
                sSql = "INSERT INTO LicenseUsage(FeatureCode, Total, Used, Keys, Signature) VALUES(?,?,?,?,?)"
                alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, FeatureCode))
                alParams.Add(New CPDBParameter("@Total", DbType.String, _cSecurity.Encrypt(iAddCount.ToString)))
                alParams.Add(New CPDBParameter("@Used", DbType.String, _cSecurity.Encrypt(lLicenseCount.ToString)))
                alParams.Add(New CPDBParameter("@Keys", DbType.String, _cSecurity.Encrypt(sKey.Trim + ";")))
                alParams.Add(New CPDBParameter("@Signature", DbType.String, sKeyValue))

                oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)

            Else
                'Rows exist, update the total count as the sum of current and iKey
                'first check the signature for the table entry and if changed throw Exception
                If (_cSecurity.GenerateSignature(_uidRegKey + "|" + FeatureCode.ToString + "|" + _cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Total")) + "|" + _cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Used")) + "|" + _cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Keys"))).CompareTo(CStr(oDsData.Tables(0).Rows(0).Item("Signature"))) <> 0) Then
                    ' A stored Total, Used or Keys value that no longer matches its signature
                    ' stops the import before the row is changed.
                    Return CP_IMPORT_STATUS.SIGNATURE_MISMATCH
                Else
                    'Signature didn't change. So nothing is tampered.
                    'Get the License Key list and check if the current license being imported is already part of the list  
                    'If yes, then throw exception "The License Key has already been imported"
                    oKeyStr = _cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Keys"))
                    If oKeyStr.IndexOf(CStr(oDsData.Tables(0).Rows(0).Item("Keys"))) > 0 Then
                        'The License key has already been imported.Throw expection
                        Return CP_IMPORT_STATUS.LICENSE_EXISTS
                    Else
                        'Update the LicenseUsage table with the new total after summing it and update the Key list with the current one being imported.                       
                        alParams.Clear()
                        sSql = "UPDATE LicenseUsage SET Total = ?, Signature = ?, Keys = ? WHERE FeatureCode = ?"
                        ' The new Total is the stored Total plus the imported count. A row at 10
                        ' that imports 5 becomes 15.
                        iTotal = iAddCount + CInt(_cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Total")))

                        alParams.Add(New CPDBParameter("@Total", DbType.String, _cSecurity.Encrypt(iTotal.ToString)))
                        oKeyStr = _cSecurity.Decrypt(oDsData.Tables(0).Rows(0).Item("Keys"))
                        ' Each key is appended with a ";" terminator, so the list grows as
                        ' "K1;K2;" over successive imports.
                        oKeyStr += sKey.Trim + ";"

                        alParams.Add(New CPDBParameter("@Signature", DbType.String, _cSecurity.GenerateSignature(_uidRegKey + "|" + FeatureCode.ToString + "|" + iTotal.ToString + "|" + lLicenseCount.ToString + "|" + oKeyStr)))
                        alParams.Add(New CPDBParameter("@Keys", DbType.String, _cSecurity.Encrypt(oKeyStr)))
                        alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, FeatureCode))
                        oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)

                        alParams.Clear()
                        ' Any import that changes an existing usage row also stamps the
                        ' Registration row with the importing user and time, inside the same
                        ' transaction.
                        sSql = "UPDATE Registration SET UpdatedOn = ?, UpdatedBy = ? WHERE RegistrationKey = ?"
                        alParams.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
                        alParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New System.Guid(_uidUserId)))
                        alParams.Add(New CPDBParameter("@RegistrationKey", DbType.Guid, New System.Guid(_uidRegKey)))
                        oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)
                    End If

                End If

            End If
            Return CP_IMPORT_STATUS.IMPORT_SUCCESS

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oDsData Is Nothing Then
                oDsData.Dispose()
                oDsData = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            alParams = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Rewrites the Used value and signature of every LicenseUsage row from live data. Total and
    ''' Keys are kept as stored and re-signed, and the old signature is not checked first. Each row
    ''' is written on its own through ExecuteNonQuery rather than in a transaction. LoadLicenseUsage
    ''' calls this before building its report.
    ''' </summary>
    Private Function ReCalculateUsage() As Boolean
        Dim DBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim oDsData As New DataSet
        Dim iIndex, iUsedCount, iRowCount As Integer
        Dim sFeatureCode As String = String.Empty
        Dim oKey As String = String.Empty
        Dim sSign As String = String.Empty

        ' Assigning to the function name sets the return value to False in case the body exits
        ' without a Return. The success path returns True explicitly.
        ReCalculateUsage = False
        Try

            DBAccess = New DBAccess
            'Get the usage details for each feature from the LicenseUsage table.
            'Update the total used count in LicenseUsage table. 
            oDsData = DBAccess.ExecuteDataSet("SELECT * FROM LicenseUsage  WITH (NOLOCK)", Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
            _cSecurity = New Crypto

            'Run a query to get the used count for each feature and update the Used column. 
            For iIndex = 0 To oDsData.Tables(0).Rows.Count - 1
                iRowCount = 0
                iUsedCount = 0
                sFeatureCode = oDsData.Tables(0).Rows(iIndex).Item("FeatureCode")
                ' Each row is encrypted under its own key, the upper-cased registration key plus
                ' "|" plus the feature code, so the instance is re-keyed before every decryption.
                _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sFeatureCode)
                iRowCount = _cSecurity.Decrypt(oDsData.Tables(0).Rows(iIndex).Item("Total"))
                ' The GUL feature is counted from enabled guest access rows. Every other feature
                ' is counted from licensed users through GetUserCount.
                If sFeatureCode.CompareTo("GUL") = 0 Then
                    iUsedCount = GetGuestCount()
                Else
                    iUsedCount = GetUserCount(sFeatureCode)
                End If

                alParams.Clear()
                sSql = "UPDATE LicenseUsage SET Used = ?, Signature = ?  WHERE FeatureCode = ?"
                alParams.Add(New CPDBParameter("@Used", DbType.String, _cSecurity.Encrypt(iUsedCount.ToString)))
                sSign = Nothing
                oKey = _cSecurity.Decrypt(oDsData.Tables(0).Rows(iIndex).Item("Keys"))
                ' The signature is rebuilt from the kept Total and Keys and the new Used count, so
                ' the row passes the checks in ModifyUsage and GetCounts afterwards.
                sSign = _cSecurity.GenerateSignature(_uidRegKey + "|" + sFeatureCode.ToString + "|" + iRowCount.ToString + "|" + iUsedCount.ToString + "|" + oKey)
                alParams.Add(New CPDBParameter("@Signature", DbType.String, sSign))
                alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))
                DBAccess.ExecuteNonQuery(sSql, alParams, CommandType.Text, 0)

            Next
            Return True

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oDsData Is Nothing Then
                oDsData.Dispose()
                oDsData = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            alParams = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts the distinct resources that hold the feature, directly through ResourceFeature or
    ''' through a role in RoleFeature. Only resources that are not deleted, are licensed, have type
    ''' 'E' and are current workgroup members count. UNION removes duplicates: a resource granted
    ''' the feature both directly and through a role counts once. So A direct, A through a role and
    ''' B through a role gives 2.
    ''' </summary>
    Private Function GetUserCount(ByVal sFeatureCode As String) As Integer
        Dim DBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim oDsData As New DataSet
        Dim iIndex As Integer = 0

        Try
            DBAccess = New DBAccess
            'Get a list of all Resources/roles not deleted and licensed linked to this feature.
            sSql = "SELECT r.ResourceId FROM Resources r  WITH (NOLOCK), ResourceFeature rf  WITH (NOLOCK), Feature f  WITH (NOLOCK) WHERE r.ResourceId = rf.Resourceid AND rf.FeatureCode = f.Code AND f.Code = ? AND r.Deleted = 0 AND r.Licensed = 1 AND r.ResourceType = 'E' AND r.ResourceId IN (SELECT ResourceId FROM WorkgroupMember WHERE Historical = 0) UNION SELECT r.ResourceId FROM Role ro  WITH (NOLOCK), RoleFeature rf  WITH (NOLOCK), Feature f  WITH (NOLOCK), ResourceRole rr  WITH (NOLOCK), Resources r  WITH (NOLOCK) WHERE ro.RoleId = rr.RoleId AND rr.RoleId = rf.RoleId AND  rr.ResourceId = r.ResourceId AND rf.FeatureCode = f.Code AND f.Code = ? AND r.Deleted = 0 AND r.Licensed = 1 AND r.ResourceType = 'E' AND r.ResourceId IN (SELECT ResourceId FROM WorkgroupMember WHERE Historical = 0)"
            ' The same feature code is bound twice because the query has one "?" in each half of
            ' the UNION.
            alParams.Add(New CPDBParameter("@Code", DbType.String, sFeatureCode))
            alParams.Add(New CPDBParameter("@Code2", DbType.String, sFeatureCode))
            oDsData = DBAccess.ExecuteDataSet(sSql, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
            Return oDsData.Tables(0).Rows.Count

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oDsData Is Nothing Then
                oDsData.Dispose()
                oDsData = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            alParams = Nothing
        End Try
    End Function

    Private Function GetGuestCount() As Integer
        Dim oDBAccess As DBAccess = Nothing
        Try
            oDBAccess = New DBAccess

            ' COUNT(*) comes back as an object, and late binding converts it to the Integer return
            ' value.
            Return oDBAccess.ExecuteScalar("SELECT COUNT(*) FROM GuestAccess  WITH (NOLOCK) WHERE Enabled = 1", Nothing, CommandType.Text, 0)

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Resets user licensing on a first install. It first reads the licensed, non-deleted current
    ''' workgroup members on a separate connection, so the list reflects the state before the
    ''' cleanup. It then runs the cleanup batch in the caller's transaction. Finally it gives each
    ''' listed resource License 0 and a fresh signature made with _cSecurity.
    ''' </summary>
    Private Function ReInitUsers(ByRef oDbAccess As DBAccess) As Boolean

        Dim oQueryAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim oDsData As New DataSet
        Dim iIndex, iRows As Integer
        Dim sResourceId As String = String.Empty

        Try
            'Re-initialize the Users
            oQueryAccess = New DBAccess

            sSql = "SELECT r.ResourceId, r.License FROM Resources r INNER JOIN WorkgroupMember wm ON r.ResourceId = wm.ResourceId WHERE r.Licensed = 1 AND r.Deleted = 0 AND wm.Historical = 0 "
            oDsData = oQueryAccess.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            'Remove all records from Resource Role, User Feature that are not in WorkgroupMember (WGM)
            sSql = "-- Excute the following in one transaction" + vbCrLf + _
                   "UPDATE Resources SET License = 0, Signature = NULL  WHERE ResourceId NOT IN (SELECT ResourceId FROM WorkgroupMember WHERE Historical = 0);" + vbCrLf + _
                   "DELETE FROM ResourceRole WHERE ResourceId NOT IN (SELECT DISTINCT ResourceId FROM WorkgroupMember where Historical = 0);" + vbCrLf + _
                   "DELETE FROM ResourceRole WHERE ResourceId NOT IN (Select ResourceId FROM Resources WHERE Deleted = 0);" + vbCrLf + _
                  "DELETE FROM ResourceFeature WHERE ResourceId NOT IN (SELECT DISTINCT ResourceId FROM WorkgroupMember where Historical = 0);" + vbCrLf + _
                   "DELETE FROM ResourceFeature WHERE ResourceId NOT IN (SELECT ResourceId FROM Resources WHERE Deleted = 0)"
            ' The batch clears license and signature for non-members, then deletes ResourceRole
            ' and ResourceFeature links for resources that are no longer current workgroup members
            ' or are deleted. It runs as a single command inside the import transaction.
            oDbAccess.ExecuteWithTran(sSql, Nothing, CommandType.Text, 0)

            sSql = "UPDATE Resources SET License = 0, Licensed = 1, Signature = ? WHERE ResourceId = ?"

            For iIndex = 0 To oDsData.Tables(0).Rows.Count - 1
                alParams.Clear()
                ' The signature text is the upper-cased registration key, the upper-cased resource
                ' id and "0", joined with "|". The 0 matches the License value written in the same
                ' statement.
                sResourceId = DBAccess.GetCPGuid(oDsData.Tables(0).Rows(iIndex).Item("ResourceId"))
                'Add the signature for the resoruce and update the Resource table
                alParams.Add(New CPDBParameter("@Signature", DbType.String, _cSecurity.GenerateSignature(_uidRegKey.ToString.ToUpper + "|" + sResourceId.ToString.ToUpper + "|0")))
                alParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sResourceId)))
                oDbAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)
            Next

            'Since the usage is being updated, the resource cache needs to be cleared.
            CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.Resource, True)


            Return True
        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp)
        Finally
            If Not oDsData Is Nothing Then
                oDsData.Dispose()
                oDsData = Nothing
            End If
            If Not oQueryAccess Is Nothing Then
                oQueryAccess.ReleaseObjects()
                oQueryAccess = Nothing
            End If
            alParams = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the license stream line by line. Each line is decrypted on its own under a fixed
    ''' literal key, and the results are concatenated with no separator. Any failure yields an empty
    ''' string instead of an exception. The stream is always closed, including the one the caller
    ''' passed in.
    ''' </summary>
    Private Function DecryptLicenseFile(ByVal fFileStream As Stream) As String

        Dim fInstance As StreamReader = Nothing
        Dim cSecurity As Crypto
        Dim sEncryptedInfo As String = String.Empty
        Dim sbData As StringBuilder = New StringBuilder

        Try
            cSecurity = New Crypto
            cSecurity.GenerateKey("ALBEZOLICENSE")
            fInstance = New StreamReader(fFileStream)        'Open file to be read using fstream

            ' Peek returns -1 at the end of the stream, which ends the loop.
            While (fInstance.Peek() > 0)
                sbData.Append(cSecurity.Decrypt(fInstance.ReadLine()))
            End While
            sEncryptedInfo = sbData.ToString()

        Catch ex As Exception
            sEncryptedInfo = String.Empty
        Finally
            If (Not fInstance Is Nothing) Then
                fInstance.Close()
            End If
            If (Not fFileStream Is Nothing) Then
                fFileStream.Close()
            End If
            fInstance = Nothing
            cSecurity = Nothing
            sbData = Nothing
        End Try
        Return sEncryptedInfo

    End Function

    ''' <summary>
    ''' Parses the header entries of the decrypted text into the registration fields and checks them
    ''' against the current instance. It returns a CP_IMPORT_STATUS value and maps every exception
    ''' to INVALID_FILE. Each entry is read as the text between the "=" after its name and the next
    ''' ";". In pilot cases the method empties the license tables before returning success.
    ''' </summary>
    Private Function ValidateFile(ByVal sFileInfo As String) As Integer
        Dim iRetVal, iNextIndex As Integer

        iRetVal = 0
        iNextIndex = 0

        Try
            ' Or evaluates both sides. With Nothing, reading Length throws, and the Catch still
            ' returns INVALID_FILE, the same result as for an empty string.
            If sFileInfo Is Nothing Or sFileInfo.Length = 0 Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If
            'Get the File version
            'Get the Index
            iRetVal = sFileInfo.IndexOf("REGISTRATION_KEY")
            If iRetVal = -1 Then
                Return CP_IMPORT_STATUS.INVALID_REGKEY
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            'Reg Key will be in the form 9D1F51B5-2EFB-41f7-A3A3-5B353DF322F2
            'Need to convert any of the characters to uppercase/lowercase.
            sRegistrationKey = "{" + sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1) + "}"

            'Check if the current registration key matches the one in the license file.
            iRetVal = 0
            iNextIndex = 0
            iRetVal = sFileInfo.IndexOf("REGISTERED_TO")
            ' When the name is absent, IndexOf gives -1. The next IndexOf with a start of -1 then
            ' throws, and the Catch returns INVALID_FILE.
            If iRetVal = 0 Then
                Return CP_IMPORT_STATUS.INVALID_REG_INFO
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            sRegisteredTo = sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1)

            If bFirstInst = False Then
                ' An existing registration accepts only a file issued for the same key, compared
                ' without regard to case.
                If sRegistrationKey.ToUpper.CompareTo(_uidRegKey.ToString.ToUpper) <> 0 Then
                    Return CP_IMPORT_STATUS.REG_MISMATCH
                End If
            Else
                ' On a first install the file's key becomes the instance key. It is used for every
                ' encryption key and GUID parameter in the rest of the import.
                _uidRegKey = sRegistrationKey.ToUpper
            End If

            'get the License Version
            iRetVal = 0
            iNextIndex = 0
            iRetVal = sFileInfo.IndexOf("LICENSE_FILE_VERSION")
            If iRetVal = 0 Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            'Check the current License version with the version in the license file
            sVersionInfo = sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1)

            'Get the InvalidateFile Info
            iRetVal = 0
            iNextIndex = 0
            iRetVal = sFileInfo.IndexOf("INVALIDATE_PREVIOUS_LICENSE_FILES")
            If iRetVal = 0 Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            sInvalidateFile = sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1)

            'Get the Pilot implementation value
            iRetVal = 0
            iNextIndex = 0
            iRetVal = sFileInfo.IndexOf("PILOT_IMPLEMENTATION")
            If iRetVal = 0 Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            sPilotImplementation = sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1)

            'Get the Pilot end date
            iRetVal = 0
            iNextIndex = 0
            iRetVal = sFileInfo.IndexOf("PILOT_EXPIRES_ON")
            If iRetVal = 0 Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If
            iRetVal = sFileInfo.IndexOf("=", iRetVal)
            iNextIndex = sFileInfo.IndexOf(";", iRetVal)
            sPilotEndDate = sFileInfo.Substring(iRetVal + 1, iNextIndex - iRetVal - 1)

            ' A pilot file is rejected if its end date has passed. It is also rejected when the
            ' instance is currently registered as non-pilot and this is not a first install.
            ' Otherwise the license tables are emptied, so the pilot license replaces everything
            ' stored.
            If sPilotImplementation.CompareTo("Y") = 0 Then
                If CheckPilotExpired(sPilotEndDate) = True Then
                    Return CP_IMPORT_STATUS.PILOT_EXPIRED
                End If
                If (strPilotStatus.CompareTo("N") = 0 Or strPilotStatus.CompareTo("") = 0) And Not bFirstInst Then
                    Return CP_IMPORT_STATUS.INVLAID_IMPORT_PILOT_TO_NONPILOT
                Else
                    ' TruncateLicenceTable commits its deletes at once in its own transaction and
                    ' sets bFirstInst. The rest of the import then takes the first-install path,
                    ' and a later failure cannot bring the deleted rows back.
                    TruncateLicenceTable()
                End If

            ElseIf strPilotStatus.CompareTo("Y") = 0 Then
                'If the current instance pilot status is "Y" then the truncate the License tables.
                TruncateLicenceTable()
            End If

            'All validations check passed.
            'Move the license info into database
            Return CP_IMPORT_STATUS.IMPORT_SUCCESS

        Catch oExp As Exception
            ' Any parsing exception, such as a missing "=" or ";", becomes INVALID_FILE rather
            ' than propagating.
            Return CP_IMPORT_STATUS.INVALID_FILE
        End Try
    End Function

    ''' <summary>
    ''' Compares the file's license version with the stored one after removing the dots, so "2.1.1"
    ''' becomes 211. Only an exact match passes; any difference, higher or lower, returns
    ''' INVALID_FILE. An empty version string leaves its value at 0. Text that is not numeric after
    ''' the dots are removed makes CInt throw, which also returns INVALID_FILE.
    ''' </summary>
    Private Function InvalidateVersion() As CP_IMPORT_STATUS
        ' the invalidate flag is Y so check if we are trying to import an older version
        Dim iCurrentVersion, iNewVersion As Integer


        Try
            ' convert version from str to int
            ' 2.1.1 -> 211

            ' check for empty versions
            If sVersionInfo.Length > 0 Then
                iNewVersion = CInt(sVersionInfo.Replace(".", String.Empty))
            End If
            If sCurrentVersionInfo.Length > 0 Then
                iCurrentVersion = CInt(sCurrentVersionInfo.Replace(".", String.Empty))
            End If

            ' check versions
            If iCurrentVersion <> iNewVersion Then
                Return CP_IMPORT_STATUS.INVALID_FILE
            End If

            ' all checks pass
            Return CP_IMPORT_STATUS.IMPORT_SUCCESS

        Catch oExp As Exception
            Return CP_IMPORT_STATUS.INVALID_FILE
        End Try

    End Function

    ''' <summary>
    ''' Adds lCount to or subtracts it from a feature's Used value and re-signs the row, writing
    ''' outside any transaction. The stored signature is verified first, and a mismatch returns
    ''' SIGNATURE_MISMATCH without writing. With no usage row, a decrease returns IMPORT_SUCCESS and
    ''' an increase returns the initial -1.
    ''' </summary>
    Public Function ModifyUsage(ByVal sCode As String, ByVal lCount As Integer, ByVal bIncrease As Boolean) As Integer

        Dim oDBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim sSignature As String = String.Empty
        Dim iSign As String = String.Empty
        Dim iTotal As Integer = 0
        Dim iUsed As Integer = 0
        Dim oDs As New DataSet
        Dim sKey As String = String.Empty
        ' Stays -1 only when the feature has no usage row and bIncrease is True.
        Dim iRetVal As Integer = -1

        Try
            oDBAccess = New DBAccess

            'Get the License Key and Signature from the license file, and then get the license Total and Usage count.

            GetRegistration()

            'Get a list of all Resources/roles not deleted and licensed.
            sSql = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
            alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
            oDs = oDBAccess.ExecuteDataSet(sSql, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
            If oDs.Tables(0).Rows.Count > 0 Then
                _cSecurity = New Crypto
                'Generate signature  and check with the one in the table the License usage count has not been tampered with.
                _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sCode)
                ' Total and Used are decrypted strings converted implicitly to Integer. Keys stays
                ' a string because it is only signed again.
                iTotal = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Total"))
                iUsed = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Used"))
                sKey = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Keys"))
                sSignature = oDs.Tables(0).Rows(0).Item("Signature")
                iSign = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + iUsed.ToString + "|" + sKey)
                ' The row is trusted only if re-signing the decrypted values reproduces the stored
                ' signature exactly.
                If sSignature.CompareTo(iSign) <> 0 Then
                    iRetVal = CP_IMPORT_STATUS.SIGNATURE_MISMATCH
                Else
                    Dim iNewUsage As Integer
                    'Modify the Current usage count by adding/reducing the passed in value depending on the action
                    If bIncrease Then
                        ' The new value is not bounded by Total or by zero. Used 7 with lCount 2
                        ' becomes 9 on an increase and 5 on a decrease.
                        iNewUsage = iUsed + lCount
                    Else
                        iNewUsage = iUsed - lCount
                    End If
                    sSignature = Nothing
                    alParams.Clear()
                    sSql = "Update LicenseUsage SET Used = ?, Signature = ? WHERE FeatureCode = ?"

                    alParams.Add(New CPDBParameter("@Used", DbType.String, _cSecurity.Encrypt(iNewUsage.ToString)))
                    ' Total and Keys are signed unchanged, with the new Used value, in the same
                    ' field order UpdateUsage uses.
                    sSignature = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + iNewUsage.ToString + "|" + sKey)
                    alParams.Add(New CPDBParameter("@Signature", DbType.String, sSignature))
                    alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
                    oDBAccess.ExecuteNonQuery(sSql, alParams, CommandType.Text, 0)
                    iRetVal = CP_IMPORT_STATUS.IMPORT_SUCCESS
                End If
            Else
                If bIncrease = False Then                   'if lic file is reduced then ignore
                    iRetVal = CP_IMPORT_STATUS.IMPORT_SUCCESS
                End If

            End If

            Return iRetVal

        Catch oExp As Exception
            ' The new exception takes oExp.InnerException, not oExp, as its inner exception, so a
            ' failure raised directly in this method ends up with Nothing as inner. The later
            ' methods that wrap this way behave the same.
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            oDs = Nothing
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            alParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same check and adjustment as the three-argument ModifyUsage. The difference is that the read
    ''' uses a DBAccess of its own while the UPDATE goes through the caller's transaction on
    ''' oDBAccess. When the feature has no usage row, execution falls off the end of the function.
    ''' For an Integer function that yields 0, which equals IMPORT_SUCCESS.
    ''' </summary>
    Public Function ModifyUsage(ByVal sCode As String, ByVal lCount As Integer, ByVal bIncrease As Boolean, ByVal oDBAccess As DBAccess) As Integer

        Dim oQueryAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim sSignature As String = String.Empty
        Dim iSign As String = String.Empty
        Dim iTotal As Integer = 0
        Dim iUsed As Integer = 0
        Dim oDs As New DataSet
        Dim sKey As String = String.Empty

        Try
            oQueryAccess = New DBAccess

            'Get the License Key and Signature from the license file, and then get the license Total and Usage count.

            GetRegistration()

            'Get a list of all Resources/roles not deleted and licensed.
            sSql = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
            alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
            oDs = oQueryAccess.ExecuteDataSet(sSql, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
            If oDs.Tables(0).Rows.Count > 0 Then
                _cSecurity = New Crypto
                'Generate signature  and check with the one in the table the License usage count has not been tampered with.
                _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sCode)
                iTotal = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Total"))
                iUsed = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Used"))
                sKey = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Keys"))
                sSignature = oDs.Tables(0).Rows(0).Item("Signature")
                iSign = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + iUsed.ToString + "|" + sKey)
                If sSignature.CompareTo(iSign) <> 0 Then
                    Return CP_IMPORT_STATUS.SIGNATURE_MISMATCH
                End If
                'Modify the Current usage count by adding/reducing the passed in value depending on the action
                If bIncrease Then
                    iUsed = iUsed + lCount
                Else
                    iUsed = iUsed - lCount
                End If
                sSignature = Nothing
                alParams.Clear()
                sSql = "Update LicenseUsage SET Used = ?, Signature = ? WHERE FeatureCode = ?"

                alParams.Add(New CPDBParameter("@Used", DbType.String, _cSecurity.Encrypt(iUsed.ToString)))
                sSignature = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + iUsed.ToString + "|" + sKey)
                alParams.Add(New CPDBParameter("@Signature", DbType.String, sSignature))
                alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))

                ' Written through the caller's DBAccess, so the new Used value commits or rolls
                ' back with the caller's work.
                oDBAccess.ExecuteWithTran(sSql, alParams, CommandType.Text, 0)

                Return CP_IMPORT_STATUS.IMPORT_SUCCESS
            End If

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            oDs = Nothing
            If Not oQueryAccess Is Nothing Then
                oQueryAccess.ReleaseObjects()
                oQueryAccess = Nothing
            End If
            alParams = Nothing
        End Try
    End Function

    Public Function MaxUsage(ByVal sCode As String) As Integer
        ' MaxUsage returns -1 when Used has reached Total. Otherwise it returns the value
        ' GetCounts leaves for the bMax case.
        Return GetCounts(sCode, True)
    End Function

    Public Function GetLicensesAvailable(ByVal sCode As String) As Integer
        ' GetLicensesAvailable returns Total minus Used, or -1 when nothing is left or the feature
        ' has no usage row.
        Return GetCounts(sCode, False)
    End Function

    Public Function TT_GetLicensesAvailable(ByVal sCode As String) As LicenseInfo
        Return TT_GetCounts(sCode, False)
    End Function

    ''' <summary>
    ''' Reads one feature's usage row, verifies its signature, and turns Total and Used into a
    ''' single number. A mismatch returns SIGNATURE_MISMATCH. GetRegistration runs first so the
    ''' decryption key can be built from the registration key.
    ''' </summary>
    Private Function GetCounts(ByVal sCode As String, ByVal bMax As Boolean) As Integer
        Dim oDBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql, sSign, sSignature As String
        Dim oRead As IDataReader = Nothing
        Dim iChkSign As String = String.Empty
        Dim iTotal, iUsed, iReturn As Integer
        Dim sKey As String = String.Empty

        Try
            GetRegistration()
            oDBAccess = New DBAccess
            'Get the usage details and see if the Signature has been tampered with. If yes then throw an Exception.
            'Generate the signature for the Feature code and license count and check against the one in the update file.
            sSql = "SELECT Total, Used, Signature, Keys FROM LicenseUsage WHERE FeatureCode = ?"
            alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
            oRead = oDBAccess.ExecuteReader(sSql, alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
            If oRead.Read Then
                _cSecurity = New Crypto
                _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sCode)
                iTotal = _cSecurity.Decrypt((oRead.GetString(0)))
                iUsed = _cSecurity.Decrypt((oRead.GetString(1)))
                sSignature = oRead.GetString(2)
                sKey = _cSecurity.Decrypt((oRead.GetString(3)))
                ' The signature is rebuilt from the upper-cased registration key, the code, the
                ' decrypted Total and Used, and the key list, then compared with the stored text.
                sSign = _cSecurity.GenerateSignature(_uidRegKey.ToString.ToUpper + "|" + sCode + "|" + iTotal.ToString + "|" + iUsed.ToString + "|" + sKey)
                If sSignature.CompareTo(sSign) <> 0 Then
                    iReturn = CP_IMPORT_STATUS.SIGNATURE_MISMATCH
                Else
                    If bMax Then
                        If iUsed >= iTotal Then
                            iReturn = -1
                        End If
                    Else
                        ' Total 10 with 4 used returns 6. Total 10 with 10 or more used returns
                        ' -1.
                        If iUsed >= iTotal Then
                            iReturn = -1
                        Else
                            iReturn = iTotal - iUsed
                        End If
                    End If
                End If
            Else
                ' A feature with no LicenseUsage row is reported as -1, the same as having no
                ' licenses left.
                iReturn = -1
            End If
            Return iReturn

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            If Not oRead Is Nothing Then
                oRead.Close()
                oRead.Dispose()
                oRead = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            alParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a feature's Total and Used from the CPTransport database into a LicenseInfo. The
    ''' signature is not checked. With no usage row it returns the LicenseInfo as New created it.
    ''' The registration key comes from GetRegistration on the default connection, and that key
    ''' decrypts the transport database's row.
    ''' </summary>
    Private Function TT_GetCounts(ByVal sCode As String, ByVal bMax As Boolean) As LicenseInfo
        Dim licInfo As New LicenseInfo
        Try
            Dim sSql As String = String.Empty

            GetRegistration()

            Using oDBAccess As New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")
                Dim alParams As New ArrayList
                'Get the usage details and see if the Signature has been tampered with. If yes then throw an Exception.
                'Generate the signature for the Feature code and license count and check against the one in the update file.
                sSql = "SELECT Total, Used, Signature, Keys FROM LicenseUsage WITH (NOLOCK) WHERE FeatureCode = ?"
                alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
                Using oRead = oDBAccess.ExecuteReader(sSql, alParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    ' Only the reference is cleared. The command has already been built with the
                    ' parameter by this point.
                    alParams = Nothing
                    If oRead.Read Then
                        _cSecurity = New Crypto
                        _cSecurity.GenerateKey(_uidRegKey.ToString.ToUpper + "|" + sCode)

                        licInfo.FeatureCode = sCode
                        ' The decrypted strings are assigned to the LicenseInfo members and
                        ' converted to their declared types.
                        licInfo.Total = _cSecurity.Decrypt((oRead.GetString(0)))
                        licInfo.Used = _cSecurity.Decrypt((oRead.GetString(1)))
                    End If
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
        Return licInfo
    End Function

    ''' <summary>
    ''' Re-signs every RoleFeature row inside the caller's transaction, stamping the importing user
    ''' and the database server time. Each signature covers role GUID "|" feature code and is made
    ''' with a Crypto instance of this method's own, on which no GenerateKey is called. The resource
    ''' cache is cleared when at least one row was re-signed.
    ''' </summary>
    Private Function UpdateRoleSignatures(ByRef oDbAccess As DBAccess) As Boolean
        Dim _cCrypto As New Crypto
        Dim oDataSet As New DataSet
        Dim DBAccess As DBAccess = Nothing
        Dim oAlist As New ArrayList
        Dim sSql As String = String.Empty
        Dim dRow As DataRow
        Dim sSignature As String = String.Empty
        Dim sCPGuid As String = String.Empty
        Dim sFeatureCode As String = String.Empty

        Try
            DBAccess = New DBAccess
            sSql = "SELECT RoleId, FeatureCode FROM RoleFeature  WITH (NOLOCK)"
            oDataSet = DBAccess.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            sSql = "UPDATE RoleFeature Set Signature = ?,UpdatedOn = GETDATE(),UpdatedBy = ? WHERE RoleId = ? AND FeatureCode = ?"
            For Each dRow In oDataSet.Tables(0).Rows
                sCPGuid = DBAccess.GetCPGuid(dRow("RoleId"))
                sFeatureCode = dRow("FeatureCode")
                sSignature = _cCrypto.GenerateSignature(sCPGuid + "|" + sFeatureCode)
                oAlist.Add(New CPDBParameter("@Signature ", DbType.String, sSignature))
                oAlist.Add(New CPDBParameter("@UpdatedBy ", DbType.Guid, New Guid(_uidUserId)))
                oAlist.Add(New CPDBParameter("@RoleId ", DbType.Guid, New Guid(sCPGuid)))
                oAlist.Add(New CPDBParameter("@FeatureCode ", DbType.String, dRow("FeatureCode")))
                oDbAccess.ExecuteWithTran(sSql, oAlist, CommandType.Text, 0)
                oAlist.Clear()
            Next
            'Clear the Resource cache if any role signatures are being updated to ensure no states reside in cache object.
            If oDataSet.Tables(0).Rows.Count > 0 Then
                CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.Resource, True)
            End If

            Return True
        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            If Not oDataSet Is Nothing Then
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            _cCrypto.Dispose()
            oAlist = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Re-signs every ResourceRole row inside the caller's transaction with resource GUID "|" role
    ''' GUID. It uses a Crypto instance of its own without calling GenerateKey, and clears the
    ''' resource cache region when any row was processed.
    ''' </summary>
    Private Function UpdateResRoleSignatures(ByRef oDbAccess As DBAccess) As Boolean
        Dim oCrypto As New Crypto
        Dim oDSet As New DataSet
        Dim oQueryAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim oSql, sSign, oFC, oRole As String

        Try
            oQueryAccess = New DBAccess

            oSql = "SELECT ResourceId, RoleId FROM ResourceRole  WITH (NOLOCK)"
            oDSet = oQueryAccess.ExecuteDataSet(oSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            oSql = "UPDATE ResourceRole Set Signature = ? WHERE ResourceId = ? AND RoleId = ?"

            For Each dRow As DataRow In oDSet.Tables(0).Rows
                oRole = DBAccess.GetCPGuid(dRow("RoleId"))
                oFC = DBAccess.GetCPGuid(dRow("ResourceId"))
                sSign = oCrypto.GenerateSignature(oFC + "|" + oRole)

                alParams.Add(New CPDBParameter("@Signature ", DbType.String, sSign))
                alParams.Add(New CPDBParameter("@ResourceId ", DbType.Guid, New Guid(oFC)))
                alParams.Add(New CPDBParameter("@RoleId ", DbType.Guid, New Guid(oRole)))
                oDbAccess.ExecuteWithTran(oSql, alParams, CommandType.Text, 0)
                alParams.Clear()
            Next
            'Clear the Resource cache if any resoruce-role signatures are being updated to ensure no states reside in cache object.
            If oDSet.Tables(0).Rows.Count > 0 Then
                CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.Resource, True)
            End If

            Return True
        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            If Not oDSet Is Nothing Then
                oDSet.Dispose()
                oDSet = Nothing
            End If
            If Not oQueryAccess Is Nothing Then
                oQueryAccess.ReleaseObjects()
                oQueryAccess = Nothing
            End If
            oCrypto.Dispose()
            alParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Re-signs every ResourceFeature row inside the caller's transaction with resource GUID "|"
    ''' feature code. Instead of clearing the whole resource cache region, it removes only the cache
    ''' entries of the resources it touched.
    ''' </summary>
    Private Function UpdateResFeatureSignatures(ByRef oDbAccess As DBAccess) As Boolean
        Dim oCrypto As New Crypto
        Dim oDSet As New DataSet
        Dim oQueryAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim oSql, sSign, oFC, oRole As String
        Dim sResources As New Dictionary(Of String, Boolean)

        Try
            oQueryAccess = New DBAccess

            oSql = "SELECT ResourceId, FeatureCode, Signature FROM ResourceFeature  WITH (NOLOCK)"
            oDSet = oQueryAccess.ExecuteDataSet(oSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            oSql = "UPDATE ResourceFeature Set Signature = ? WHERE ResourceId = ? AND FeatureCode = ?"

            For Each dRow As DataRow In oDSet.Tables(0).Rows
                oFC = DBAccess.GetCPGuid(dRow("ResourceId"))
                oRole = dRow("FeatureCode")
                sSign = oCrypto.GenerateSignature(oFC + "|" + oRole)

                alParams.Add(New CPDBParameter("@Signature ", DbType.String, sSign))
                alParams.Add(New CPDBParameter("@ResourceId ", DbType.Guid, New Guid(oFC)))
                ' The placeholders are positional, so this third value fills the FeatureCode "?"
                ' whatever name the parameter carries.
                alParams.Add(New CPDBParameter("@RoleId ", DbType.String, oRole))
                oDbAccess.ExecuteWithTran(oSql, alParams, CommandType.Text, 0)
                alParams.Clear()

                ' New Guid(...).ToString gives the hyphenated form without braces. Upper-casing it
                ' makes the same resource produce one key, so the dictionary holds each resource
                ' once.
                Dim sKey As String = (New Guid(oFC)).ToString.ToUpper
                If sResources.ContainsKey(sKey) = False Then
                    sResources.Add(sKey, True)
                End If

            Next

            'Clear the Resource cache if any resoruce-feature signatures are being updated to ensure no states reside in cache object.
            If sResources.Any Then
                CPCache.MemCache.CacheRemove(sResources.Keys, CPCache.CacheRegion.Resource, True)
            End If

            Return True

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            If Not oDSet Is Nothing Then
                oDSet.Dispose()
                oDSet = Nothing
            End If
            If Not oQueryAccess Is Nothing Then
                oQueryAccess.ReleaseObjects()
                oQueryAccess = Nothing
            End If
            oCrypto.Dispose()
            alParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Empties Registration, LicenseUsage and LicenseImportHistory and commits immediately in its
    ''' own transaction, separate from any import transaction. Setting bFirstInst makes the calling
    ''' import register afresh and re-sign all users as on a first install.
    ''' </summary>
    Private Function TruncateLicenceTable() As Boolean
        Dim oDBAccess As DBAccess = Nothing
        Try
            oDBAccess = New DBAccess


            oDBAccess.ExecuteWithTran("delete from  Registration", Nothing, CommandType.Text, 0)
            oDBAccess.ExecuteWithTran("delete from  LicenseUsage", Nothing, CommandType.Text, 0)
            oDBAccess.ExecuteWithTran("delete from  LicenseImportHistory", Nothing, CommandType.Text, 0)

            bFirstInst = True
            oDBAccess.CommitTran()
        Catch ex As Exception
            oDBAccess.RollbackTran()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

        End Try

    End Function

#End Region

#End Region

#Region "Transport Tool Validation"

    ''' <summary>
    ''' Checks the license counts against the CPTransport database and returns the problems as
    ''' concatenated &lt;Event&gt; fragments, or an empty string when none were found. It first
    ''' confirms the connection points at a valid transport database, then runs a stored procedure
    ''' with the target database name. For each feature, a resource count above the licensed Total
    ''' produces an event; otherwise the count is written as the feature's Used value.
    ''' </summary>
    Public Function TT_ValidateLicenses(ByVal sDatabaseName As String, ByVal UserId As String) As String
        Dim strLicenseErrors As String = String.Empty
        Try
            If IsTransportTool() = False Then
                Return "<Event><Name>Validation Error</Name><Message>The License validation can only be run in the Albezo Transport Tool.</Message></Event>"
            End If

            Dim DBAccess As New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")
            Dim oLic As LicenseInfo
            Dim alParams As New ArrayList

            Try
                Dim strQuery As String = String.Empty

                strQuery = "TT_GetResourceTablesFromTarget"
                alParams.Add(New CPDBParameter("@dbName", DbType.String, sDatabaseName))
                ' Runs the TT_GetResourceTablesFromTarget stored procedure with the target
                ' database name before the per-feature counts are read.
                DBAccess.ExecuteNonQuery(strQuery, alParams, CommandType.StoredProcedure, 0)
                alParams.Clear()
                alParams = Nothing

                strQuery = "SELECT      isNull(fd.Name,'') FeatureName, " & _
                           "rcpf.Code, " & _
                           "rcpf.ResourceCount " & _
                           "FROM       ResourceCountPerFeature rcpf            LEFT OUTER JOIN FeatureDescription fd (NOLOCK) ON rcpf.Code = fd.FeatureCode " & _
                           "ORDER BY   rcpf.Code"

                Using DSLicenses As DataSet = DBAccess.ExecuteDataSet(strQuery, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

                    ' Loop through licenses commited to the DB
                    If Not DSLicenses Is Nothing Then
                        ' The rows are processed only when the result has at least two of them.
                        If DSLicenses.Tables(0).Rows.Count > 1 Then
                            Dim Row As Integer = 0
                            For Row = 0 To DSLicenses.Tables(0).Rows.Count - 1
                                ' TT_GetLicensesAvailable returns the decrypted Total and Used
                                ' from the transport database. A feature with no usage row gives
                                ' the Total of a freshly created LicenseInfo.
                                oLic = TT_GetLicensesAvailable(DSLicenses.Tables(0).Rows(Row)("Code").ToString)

                                ' Does the db count exceed the new license count
                                If CInt(DSLicenses.Tables(0).Rows(Row)("ResourceCount")) > oLic.Total Then
                                    ' The shortfall is the resource count minus the licensed
                                    ' Total. A count of 12 against a Total of 10 reports "Licenses
                                    ' Required: 2".
                                    strLicenseErrors += "<Event><Name>Feature: " + DSLicenses.Tables(0).Rows(Row)("FeatureName").ToString() & _
                                        "</Name><Message>Total Licenses: " & oLic.Total & ",  Licenses Used After Import: " & DSLicenses.Tables(0).Rows(Row)("ResourceCount").ToString() & _
                                        ", Licenses Required: " & (CLng(DSLicenses.Tables(0).Rows(Row)("ResourceCount")) - oLic.Total).ToString() & "</Message></Event>"
                                Else
                                    ' TT_ModifyUsage writes the count as the new Used value rather
                                    ' than adding it, whatever the True passed for bIncrease.
                                    TT_ModifyUsage(DSLicenses.Tables(0).Rows(Row)("Code").ToString, CInt(DSLicenses.Tables(0).Rows(Row)("ResourceCount")), True)
                                End If


                            Next


                        End If
                    End If
                End Using

            Finally
                If Not DBAccess Is Nothing Then
                    DBAccess.Dispose()
                End If
            End Try

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try


        Return strLicenseErrors

    End Function

    Private Function IsTransportTool() As Boolean
        Dim oDB As New DBAccess
        Dim alParams As New ArrayList
        Dim objReturn As New Hashtable
        Dim strQuery As String = String.Empty
        Dim sValid As Boolean = False

        Try
            'Creates necessary SP
            If TT_CreateValidationSP() Then
                ' An output bit parameter of size 1, which the procedure sets to 1 or 0 and
                ' ExecuteSPWithOutputValue returns in its Hashtable.
                alParams.Add(New CPDBParameter("@Valid", DbType.Boolean, ParameterDirection.Output, 1))

                'Open connection to the transport database, execute the SP and get the ID
                oDB = New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")

                objReturn = oDB.ExecuteSPWithOutputValue("TT_BuildSQLQuery", alParams, CommandType.StoredProcedure, 0)
                sValid = CBool(objReturn("@Valid"))
                alParams.Clear()
            Else
                sValid = False
            End If

            'Drops the procedure
            strQuery = "drop procedure dbo.TT_BuildSQLQuery"
            ' The temporary procedure is dropped after use, so each call recreates it through
            ' TT_CreateValidationSP.
            oDB.ExecuteNonQuery(strQuery, Nothing, CommandType.Text, 0)

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
            alParams = Nothing
        End Try

        Return sValid

    End Function

    Private Function TT_CreateValidationSP() As Boolean
        Dim oDB As New DBAccess
        Dim sValid As Boolean = False

        Try
            'This is to determine the valid transport database, if any objects do not exist in the db return error.
            oDB = New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")
            ' The drop runs as a separate batch because CREATE PROCEDURE must be the first
            ' statement of its own batch.
            Dim strCreateProcedure As String = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_BuildSQLQuery]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "drop procedure dbo.TT_BuildSQLQuery "
            strCreateProcedure += "End "

            oDB.ExecuteNonQuery(strCreateProcedure, Nothing, CommandType.Text, 0)

            strCreateProcedure = "CREATE PROCEDURE dbo.TT_BuildSQLQuery ( @Valid bit output ) WITH ENCRYPTION AS "
            strCreateProcedure += "SET NOCOUNT ON "
            strCreateProcedure += "SET @Valid = 1 "
            strCreateProcedure += "DECLARE @dbName sysname "
            strCreateProcedure += "SELECT @dbName = db_name() "
            ' The first check compares the current database name with the literal 'CPTransport',
            ' so a connection to any other database is invalid even if it holds all the objects.
            strCreateProcedure += "if @dbName <> 'CPTransport' "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            'Check the transport procedures

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_BuildSQLQuery]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_BuildStagingTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_DistributeRawTableMappings]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetConflictsOnSelectedTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetJoinStatement]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetPostImportReport]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetResourceTablesFromTarget]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetSelectItems]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0"
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetUpdateItems]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetValidationReport]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_GetWhereClause]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_ImportSelectedTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_LoadStagingTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_PurgeStagingTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_SystemManagerValidation]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_UpdateLicensing]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_UpdateVersionHistory]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_ValidateSelectedTables]') and OBJECTPROPERTY(id, N'IsProcedure') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "
            'Check the transport tables

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_Categories]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_Elements]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_ExportHistory]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_RawMappings]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_SelectedTables]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_TableAssociations]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_TableNames]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[TT_Version]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)"
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            '''''''''''''''''''''
            'CP tables not allowed
            '''''''''''''''''''''

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Time]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Expense]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Invoice]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Customer]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Tasks]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Project]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "

            strCreateProcedure += "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[Engagement]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) "
            strCreateProcedure += "begin "
            strCreateProcedure += "SET @Valid = 0 "
            strCreateProcedure += "Return "
            strCreateProcedure += "End "


            ' The procedure text is assembled by concatenation, so every fragment needs its own
            ' trailing space to keep the keywords apart.
            strCreateProcedure += "SET NOCOUNT OFF "

            ' Creating the procedure only defines it. IsTransportTool executes it afterwards to
            ' get the result.
            oDB.ExecuteNonQuery(strCreateProcedure, Nothing, CommandType.Text, 0)

            sValid = True
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Released in Finally, so the transport connection is cleaned up even when the CREATE
            ' fails.
            oDB.ReleaseObjects()
        End Try
        Return sValid

    End Function

    ''' <summary>
    ''' Sets a feature's Used value in the CPTransport database to lCount, after verifying the
    ''' stored signature, and re-signs the row outside any transaction. It returns
    ''' SIGNATURE_MISMATCH or IMPORT_SUCCESS. With no usage row, iReturn keeps its default of 0,
    ''' which equals IMPORT_SUCCESS.
    ''' </summary>
    Public Function TT_ModifyUsage(ByVal sCode As String, ByVal lCount As Integer, ByVal bIncrease As Boolean) As Integer

        Dim oDBAccess As DBAccess = Nothing
        Dim alParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim sSignature As String = String.Empty
        Dim iSign As String = String.Empty
        Dim iTotal As Integer = 0
        Dim iUsed As Integer = 0
        Dim oDs As New DataSet
        Dim sKey As String = String.Empty
        Dim iReturn As Integer


        Try
            oDBAccess = New DBAccess(ConfigurationManager.AppSettings("CPTransport"), "SqlClient")
            'Get the License Key and Signature from the license file, and then get the license Total and Usage count.
            If Not String.IsNullOrWhiteSpace(_uidRegKey) Then
                ' TT_GetRegistration runs only when _uidRegKey is already non-blank. In the
                ' TT_ValidateLicenses flow, TT_GetCounts has already run GetRegistration, so the
                ' key is set and this call reloads it from the transport database.
                TT_GetRegistration()
            End If

            'Get a list of all Resources/roles not deleted and licensed.
            sSql = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
            alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
            oDs = oDBAccess.ExecuteDataSet(sSql, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
            If oDs.Tables(0).Rows.Count > 0 Then
                _cSecurity = New Crypto
                'Generate signature  and check with the one in the table the License usage count has not been tampered with.
                _cSecurity.GenerateKey(_uidRegKey.ToUpper + "|" + sCode)
                iTotal = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Total"))
                iUsed = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Used"))
                sKey = _cSecurity.Decrypt(oDs.Tables(0).Rows(0).Item("Keys"))
                sSignature = oDs.Tables(0).Rows(0).Item("Signature")
                iSign = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + iUsed.ToString + "|" + sKey)
                If sSignature.CompareTo(iSign) <> 0 Then
                    iReturn = CP_IMPORT_STATUS.SIGNATURE_MISMATCH
                Else
                    'Set the Current usage count to the passed in value
                    alParams.Clear()
                    sSql = "Update LicenseUsage SET Used = ?, Signature = ? WHERE FeatureCode = ?"

                    ' The count replaces Used outright. With Total 10 and lCount 8, Used becomes 8
                    ' and the row is signed as "<regkey>|code|10|8|<keys>".
                    alParams.Add(New CPDBParameter("@Used", DbType.String, _cSecurity.Encrypt(lCount.ToString)))
                    sSignature = _cSecurity.GenerateSignature(_uidRegKey + "|" + sCode + "|" + iTotal.ToString + "|" + lCount.ToString + "|" + sKey)
                    alParams.Add(New CPDBParameter("@Signature", DbType.String, sSignature))
                    alParams.Add(New CPDBParameter("@FeatureCode", DbType.String, sCode))
                    oDBAccess.ExecuteNonQuery(sSql, alParams, CommandType.Text, 0)
                    iReturn = CP_IMPORT_STATUS.IMPORT_SUCCESS
                End If
            End If

            Return iReturn

        Catch oExp As Exception
            Throw New Exception(oExp.Message, oExp.InnerException)
        Finally
            oDs = Nothing
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            alParams = Nothing
        End Try
    End Function

#End Region

End Class
#End Region
