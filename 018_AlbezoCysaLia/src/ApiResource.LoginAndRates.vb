' Provides reading of workgroup members, a check on whether a resource can be unassigned,
' full-name building through a database function, and saving of login info and rates. The public
' methods clone the shared error object mCPEx into a local oExc, do their work inside Try, then in
' Finally merge oExc back into mCPEx and write logs. Because of this, callers get a numeric code
' or a result as the return value, and the detailed error text sits on mCPEx. UpdateLoginInfo
' calls GetWebPassword to fill the password field before saving. UpdateRates saves rates either
' from an XML string or from the rates already held in _ApiResourceRates.
Imports System.Text
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Resource
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.DataAccess
Imports System.Xml.Serialization
Imports System.Reflection
Imports Albezo.BusinessServices.vb

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IResourceBase

#Region "Declarations"
#End Region

#Region "Methods and Functions"

#Region "Get Methods"

    ''' <summary> 
    ''' Returns a dataset with all resources in a workgroup.  If no workgroup is specified then the resource's workgroup is used. 
    ''' </summary> 
    ''' <param name="sWorkgroupId"> String, the id of the workgroup
    ''' </param>
    ''' <param name="sWorkgroupName"> String, the name of the workgroup
    ''' </param>
    Public Function GetAllByWorkgroup(Optional ByVal sWorkgroupId As String = "", Optional ByVal sWorkgroupName As String = "") As DataSet

        ' Starting with an empty DataSet means the caller gets an empty set, not Nothing, when no
        ' query runs: no connection, no workgroup resolved, or an exception before the query.
        Dim dsResult As DataSet = New DataSet
        Dim sSqlStmt As String
        Dim sessParams As ArrayList = New ArrayList

        ' The clone keeps this call's errors separate until Finally copies them into mCPEx, so the
        ' instance reports the outcome of the most recent call.
        Dim oExc As ApiException = Me.mCPEx.Clone
        Dim oLookup As ApiLookup = New ApiLookup

        Try
            oExc.SetSource(New System.Diagnostics.StackFrame)
            Me._Action = Albezo.Base.BusinessBase.CPObjectAction.cpRead

            ' Without a connection no query runs, error -25 is recorded, and the empty dsResult is
            ' returned.
            If Me.mCPCon.Connected Then
                oLookup.CPConnection = Me.mCPCon

                ' Workgroup resolution: an empty id with either an empty name or the current
                ' Workgroup.Name falls back to the current Workgroup.Id. For example, calling with
                ' no arguments lists the members of this resource's own workgroup.
                If sWorkgroupId.Length = 0 Then
                    If sWorkgroupName.Length = 0 Or sWorkgroupName = Workgroup.Name Then
                        sWorkgroupId = Workgroup.Id
                    Else
                        ' A different name is looked up by joining on Workgroup.Name. This result
                        ' set also carries WorkgroupId, which the id-based query below does not
                        ' return.
                        sessParams.Add(New CPDBParameter("@Name", DbType.String, sWorkgroupName, ParameterDirection.Input))

                        ' The "?" markers are positional, so the order of sessParams must match
                        ' them. The parameter label is not used to bind the value.
                        sSqlStmt = "Select w.WorkgroupId, wm.ResourceId, r.Name ResourceName from workgroupmember wm WITH (NOLOCK)  " &
                        "INNER JOIN Resources r WITH (NOLOCK)  ON wm.ResourceId = r.ResourceId " &
                        "INNER JOIN Workgroup w WITH (NOLOCK)  ON wm.WorkgroupId = w.WorkgroupId " &
                        "WHERE wm.historical = 0 and w.Name = ?"

                        dsResult = oLookup.executeDataSet(sSqlStmt, sessParams, CommandType.Text)
                    End If
                End If

                ' On the name path sWorkgroupId stays empty, so execution reaches the Else branch
                ' here.
                If sWorkgroupId.Length > 0 Then
                    ' A non-GUID id makes New Guid throw. The Catch records the exception and the
                    ' method returns whatever dsResult held at that point.
                    sessParams.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(CStr(IIf(sWorkgroupId = String.Empty, _NULLGUID, sWorkgroupId))), ParameterDirection.Input))

                    ' historical = 0 limits the list to current members, not past ones.
                    sSqlStmt = "Select wm.ResourceId, r.Name as ResourceName from workgroupmember wm WITH (NOLOCK)  " &
                    "INNER JOIN Resources r WITH (NOLOCK)  ON wm.ResourceId = r.ResourceId where wm.historical = 0 and wm.workgroupid = ?"

                    dsResult = oLookup.executeDataSet(sSqlStmt, sessParams, CommandType.Text)
                Else
                    ' Recorded as a warning, not an error, so the empty DataSet is returned with a
                    ' lower severity.
                    oExc.SetWarnings(-7, "No Workgroup specified.")
                End If

            Else
                oExc.SetError(-25, "No database connection", True, "")
            End If

        Catch ex As Exception
            oExc.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oExc, False)
            Me.mCPEx.WriteLogs(False)
            oExc.Dispose()

            sessParams = Nothing
            ' oLookup is disposed even when the query throws, because this runs in Finally.
            oLookup.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary> 
    ''' Evaluates if a resource can be unassigned
    ''' </summary> 
    ''' <param name="sResourceId"> String, The Resource Id
    ''' </param>
    ''' <returns>Integer, Value based upon success or error. 0 Successful execution. 
    ''' If a errNo Value other then zero is returned then an error was caught and the ErrorNumber and description are raised.
    ''' </returns>
    Public Function CanUnassign(sResourceId As String, dEffDate As Date) As Integer

        ' 0 means the resource may be unassigned. A negative value names the reason it cannot, and
        ' the matching text, if any, is placed on mCPEx.
        Dim iReturn As Integer = 0
        Dim oExc As ApiException = Me.mCPEx.Clone
        Dim sMesg As String = String.Empty

        Try
            oExc.SetSource(New StackFrame)
            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpDebug, sResourceId & ", " & dEffDate, "Input parameters to Resource.CanUnassign")

            InitializeGlobalContext()

            ' A failed connection check records the error, but there is no Exit Try, so the checks
            ' below still run.
            If Not validateConnection() Then
                iReturn = CPERR_CONNECTION_NOT_VALID
                oExc.SetError(iReturn, "", True, "")
            End If

            ' Both the resource id and the date must pass before any command runs. Otherwise -7 is
            ' returned.
            If COMUtility.IsValidId(sResourceId, False) And IsDate(dEffDate) Then ' check the validity of the GUIDs
                ' 'check if the user is already unassigned
                If Not ResourceCommand.CheckIfUserUnassigned(New Guid(sResourceId)).Found Then
                    ' check if the user can be unassigned
                    Dim oUnassignCommand = ResourceUnassignCommand.CheckIfCanUnassign(New Guid(sResourceId), New Csla.SmartDate(dEffDate))
                    ' Three known refusals each return -1237 with their own message. Any other
                    ' non-CanUnassign output falls through to the approver checks below.
                    If oUnassignCommand.CanUnassignOutput <> ResourceUnassignCommand.CanUnassignResult.CanUnassign Then
                        If oUnassignCommand.CanUnassignOutput = ResourceUnassignCommand.CanUnassignResult.UnassignError1 Then
                            iReturn = -1237
                            sMesg = "Resource cannot be unassigned on " & dEffDate & " due to an existing unassignment or transfer on " & oUnassignCommand.UnassignDateOutput.Text & ". Please specify another date."
                            oExc.SetError(iReturn, sMesg, False, "")
                            Exit Try
                        ElseIf oUnassignCommand.CanUnassignOutput = ResourceUnassignCommand.CanUnassignResult.UnassignError2 Then
                            iReturn = -1237
                            ' Decides between the termination-date message and the
                            ' inactive-or-deleted message, depending on whether the command
                            ' returned a usable date.
                            If IsDate(oUnassignCommand.UnassignDateOutput) Then
                                sMesg = "There is already a termination date specified for the " & oUnassignCommand.UnassignDateOutput.Text & ". Another termination date cannot be entered for this resource."
                            Else
                                sMesg = "The resource may be inactive or may have been deleted."
                            End If
                            oExc.SetError(iReturn, sMesg, False, "")
                            Exit Try
                        ElseIf oUnassignCommand.CanUnassignOutput = ResourceUnassignCommand.CanUnassignResult.UnassignError4 Then
                            iReturn = -1237
                            sMesg = "The resource cannot be unassigned on the specified date. Please select another effective date."
                            oExc.SetError(iReturn, sMesg, False, "")
                            Exit Try
                        End If
                    End If

                    ' check for cyclic relationships
                    oUnassignCommand = ResourceUnassignCommand.CheckIfApprover(New Guid(sResourceId))

                    ' Only the first true role sets the code, so the order of this chain sets
                    ' priority. For example, a resource that is both PrjManager and SalesRep gets
                    ' -116, not -138.
                    If oUnassignCommand.NonPrjTimeApprover Then
                        iReturn = -1203
                    ElseIf oUnassignCommand.NonPrjAltTimeApprover Then
                        iReturn = -1204
                    ElseIf oUnassignCommand.BoSeclvlApprover Then
                        iReturn = -133
                    ElseIf oUnassignCommand.ThresholdExpApproverId Then
                        iReturn = -145
                    ElseIf oUnassignCommand.PrjManager Then
                        iReturn = -116
                    ElseIf oUnassignCommand.EngTimeApprover Then
                        iReturn = -134
                    ElseIf oUnassignCommand.EngAltTimeApprover Then
                        iReturn = -136
                    ElseIf oUnassignCommand.EngManager Then
                        iReturn = -130
                    ElseIf oUnassignCommand.ResTimeApprover Then
                        iReturn = -1201
                    ElseIf oUnassignCommand.ResExpApprover Then
                        iReturn = -1202
                    ElseIf oUnassignCommand.EngExpApprover Then
                        iReturn = -135
                    ElseIf oUnassignCommand.EngAltExpApprover Then
                        iReturn = -137
                    ElseIf oUnassignCommand.PrjTimeApprover Then
                        iReturn = -117
                    ElseIf oUnassignCommand.PrjAltTimeApprover Then
                        iReturn = -118
                    ElseIf oUnassignCommand.InvSeclvlApprover Then
                        iReturn = -132
                    ElseIf oUnassignCommand.SalesRep Then
                        iReturn = -138
                    ElseIf oUnassignCommand.HelpDeskMgr Then
                        iReturn = -146
                    ElseIf oUnassignCommand.ReportsTo Then
                        iReturn = -1230
                    ElseIf oUnassignCommand.IpimetricAssign Then
                        iReturn = -1205
                    Else
                        iReturn = 0
                    End If

                    ' Both branches leave the Try. A nonzero code is recorded with an empty
                    ' message, so the number itself identifies the blocking role.
                    If iReturn = 0 Then
                        Exit Try
                    Else
                        oExc.SetError(iReturn, "", False, "")
                        Exit Try
                    End If
                Else
                    ' Reached when CheckIfUserUnassigned finds the resource already unassigned.
                    iReturn = -1237
                    oExc.SetError(iReturn, "The Resource could not be unassigned.", False, "")
                    Exit Try
                End If
            Else
                iReturn = -7
                oExc.SetError(iReturn, "Error: Private function ApiResource.CanUnassign", True, "")
                Exit Try
            End If
        Catch ex As Exception
            oExc.CopyError(ex, True)
            ' -9 marks an unexpected exception, apart from the checked codes above.
            iReturn = -9
        Finally
            ' Here the logs are written from oExc before it is merged into mCPEx.
            ' GetAllByWorkgroup does the reverse and writes from mCPEx.
            oExc.WriteLogs(False)
            Me.mCPEx.CopyError(oExc, False)
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Builds the name in the database with dbo.F_GetFullName. The result stays empty when all
    ''' three parts are empty after normalising, when there is no connection, or when the call
    ''' throws.
    ''' </summary>
    Public Function GetFullName(ByVal sFirstName As String, ByVal sMiddleName As String, ByVal slastName As String) As String
        GetFullName = String.Empty
        Dim oCPDB As DBAccess = Nothing
        Dim oParams As ArrayList = New ArrayList
        Dim sSqlStmt As String
        Dim oExc As ApiException = Me.mCPEx.Clone
        Dim sFName As String = String.Empty
        Dim sMName As String = String.Empty
        Dim sLName As String = String.Empty

        Try
            oExc.SetSource(New StackFrame)
            Me._Action = Albezo.Base.BusinessBase.CPObjectAction.cpRead

            ' Each part passes through Empty2DataTypeMini with ReturnEmptyString. Only the lengths
            ' of these results decide whether the database is queried.
            sFName = COMUtility.Empty2DataTypeMini(sFirstName, DbType.String, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString
            sMName = COMUtility.Empty2DataTypeMini(sMiddleName, DbType.String, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString
            sLName = COMUtility.Empty2DataTypeMini(slastName, DbType.String, COMUtility.CPEmptyGuidType.ReturnEmptyString).ToString

            If sFName.Length > 0 Or sMName.Length > 0 Or sLName.Length > 0 Then
                If Me.mCPCon.Connected Then
                    ' A separate DBAccess is opened from the connection string. Finally releases
                    ' it only if it was created.
                    oCPDB = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
                    sSqlStmt = "SELECT dbo.F_GetFullName(?, ?, ?) FullName"
                    oParams.Add(New CPDBParameter("@P1", DbType.String, sFName, ParameterDirection.Input))
                    oParams.Add(New CPDBParameter("@P2", DbType.String, sMName, ParameterDirection.Input))
                    oParams.Add(New CPDBParameter("@P3", DbType.String, sLName, ParameterDirection.Input))
                    ' @P1 to @P3 bind in order to the three "?" markers, as first, middle and last
                    ' name.
                    GetFullName = oCPDB.ExecuteScalar(sSqlStmt, oParams, CommandType.Text, 0)
                Else
                    oExc.SetError(-25, "No Connection to database.", True, "")
                End If
            End If
        Catch ex As Exception
            oExc.CopyError(ex, True)
        Finally
            oExc.WriteLogs(False)
            Me.mCPEx.CopyError(oExc, False)
            oParams = Nothing
            If Not oCPDB Is Nothing Then
                oCPDB.ReleaseObjects()
            End If

            oParams = Nothing
        End Try
    End Function

#End Region

#Region "Update Methods"

    ''' <summary>
    ''' Used by UpdateLoginInfo to decide what goes into WebPassword before a save. It returns a
    ''' fixed placeholder when a password is already stored, and an empty string otherwise or on
    ''' error.
    ''' </summary>
    Private Function GetWebPassword(sResourceId As String) As String

        Dim oExc As ApiException = Me.mCPEx.Clone

        GetWebPassword = String.Empty

        Try
            oExc.SetSource(New StackFrame)
            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpDebug, sResourceId, "sResourceId:")

            ' A malformed id makes New Guid throw. The Catch records it and the function returns
            ' an empty string.
            Dim rp = BusinessServices.Resource.ResourceCommand.CheckIfPasswordEmpty(New Guid(sResourceId))

            ' Found = False from CheckIfPasswordEmpty means the stored password is not empty.
            If rp.Found = False Then
                ' There is a valid web password in the database. Set the password to a string of characters to bypass business rule for minimum password length
                GetWebPassword = "ZzZzZzZzZzZzZzZz"
            End If

        Catch ex As Exception
            oExc.CopyError(ex, True)
        Finally
            oExc.WriteLogs(False)
            oExc.CopyError(oExc, False)
        End Try
    End Function

    Public Function UpdateLoginInfo( _
                   ByVal sId As String, Optional _
                   ByVal sNtLogin As String = "") As Integer

        Dim oExc As ApiException = Me.mCPEx.Clone
        ' Keeps -9 if an exception occurs before any later assignment.
        Dim iReturn As Integer = -9 'setup for generic unknown error
        Dim sTmpNtLogin As String = String.Empty
        Dim sb As System.Text.StringBuilder
        Dim brok As Csla.Rules.BrokenRule

        Try
            oExc.SetSource(New StackFrame)
            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpDebug, sId, "sId:")
            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpDebug, sNtLogin, "sNtLogin:")
            Me._Action = Albezo.Base.BusinessBase.CPObjectAction.cpUpdate

            InitializeGlobalContext()

            ' This failure is written straight to mCPEx, not to oExc, and processing continues.
            If Not validateConnection() Then
                iReturn = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(iReturn, "", True, "")
            End If
            '* Changes to ResourceID, PWD, Login

            sTmpNtLogin = sNtLogin

            ' A blank or null-GUID id targets this instance's own resource. The login is the given
            ' sNtLogin or, if that is empty, NTUserId.
            If sId = String.Empty Or sId = _NULLGUID Then
                sId = ResourceId
                If sNtLogin = String.Empty Then
                    sTmpNtLogin = NTUserId
                Else
                    sTmpNtLogin = sNtLogin
                End If
            Else
                ' When sId names this instance's resource, NTUserId replaces any passed login. For
                ' example, passing ResourceId with sNtLogin "x" saves NTUserId, not "x".
                If String.Compare(COMUtility.ValidatedId(sId, False, False), COMUtility.ValidatedId(ResourceId, False, False)) = 0 Then
                    sTmpNtLogin = NTUserId
                End If
            End If

            ' An invalid id records -7, but processing goes on. A malformed value then makes New
            ' Guid in the GetResource call throw, which the outer Catch records while iReturn
            ' keeps -7.
            If Not COMUtility.IsValidId(sId, True) Then
                iReturn = -7
                oExc.SetError(iReturn, "The resource id is missing or not correct", True, "")
            End If

            ' The resource is loaded, then given the login, the password value from
            ' GetWebPassword, and ExternalClient = True before the savability check.
            _oResource = BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sId), False)
            _oResource.NTLoginID = sTmpNtLogin
            _oResource.WebPassword = GetWebPassword(sId)

            _oResource.ExternalClient = True

            If _oResource.IsSavable Then
                Try
                    ' Save returns a new object, so it is assigned back. A failing save returns -1
                    ' and records the error on mCPEx.
                    _oResource = _oResource.Save()
                    iReturn = 0
                Catch ex As Exception
                    iReturn = -1
                    mCPEx.CopyError(ex, True)
                End Try
            Else
                ' When the entity cannot be saved, every broken rule is joined, one per line, into
                ' a single error message with code -1.
                iReturn = -1
                sb = New StringBuilder
                For Each brok In _oResource.GetAllBrokenRules()
                    sb.AppendFormat("RuleName: {0} Description: {1}", brok.RuleName, brok.Description)
                    sb.AppendLine()
                Next
                oExc.SetError(-1, sb.ToString(), False, "")
            End If

        Catch ex As Exception
            oExc.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oExc, False)
            oExc.WriteLogs(False)
            oExc.Dispose()

            ' Clearing the field stops a later call from reusing this resource object.
            _oResource = Nothing
        End Try

        UpdateLoginInfo = iReturn

    End Function

    ''' <summary>
    ''' Saves rates from sRateXML when it is given, or else from the in-memory _ApiResourceRates. It
    ''' returns the code of the last rate processed, 0 when there are no rates, or -9 on an early
    ''' exception.
    ''' </summary>
    Public Function UpdateRates(Optional ByVal sRateXML As String = "") As Integer

        Dim oExc As ApiException = Me.mCPEx.Clone
        Dim iReturn As Integer = -9
        Dim iRateCount As Integer = 0
        Dim rate As ApiResourceRate

        Dim xDoc As New System.Xml.XmlDocument
        Dim xNode As System.Xml.XmlNode
        Dim xList As System.Xml.XmlNodeList

        Dim rateEnumerator As IEnumerator
        Try
            oExc.SetSource(New StackFrame)

            oExc.LogPath = oExc.LogPath

            _Action = Albezo.Base.BusinessBase.CPObjectAction.cpUpdate

            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpDebug, "sRateXML", "Parameters sRateXML:")

            'no xml provided so look for the rate collection within this instance of resource
            If sRateXML.Length > 0 Then
                ' With no resolver, LoadXml does not fetch external entities or DTDs named in the
                ' XML.
                xDoc.XmlResolver = Nothing
                xDoc.LoadXml(sRateXML)

                ' Each child of the resourcerates element becomes one rate. If that element is
                ' missing, SelectSingleNode returns Nothing and the ChildNodes access throws into
                ' the Catch.
                xList = xDoc.SelectSingleNode("//resourcerates").ChildNodes

                Dim chNode As System.Xml.XmlNodeList

                For Each xNode In xList
                    chNode = xNode.ChildNodes
                    rate = New ApiResourceRate
                    rate.CPConnection = mCPCon

                    ' Every rate built from XML shares the current _oResource.
                    rate.SetCOMResource(_oResource)

                    ' Update runs only when parsing returns 0. A failure is recorded with the
                    ' zero-based rate index, and the loop continues. For example, with three rates
                    ' where the second fails and the third succeeds, the method returns 0 but the
                    ' second rate's error stays recorded.
                    iReturn = rate.SetPropertiesByXML(xNode.OuterXml, True)
                    If iReturn = 0 Then iReturn = rate.Update()
                    If iReturn <> 0 Then
                        oExc.SetError(iReturn, "Failed to update rate " & iRateCount, False, "")
                        oExc.WriteLogs(False)
                    End If
                    iRateCount = iRateCount + 1
                Next

                oExc.SetLogs(Base.UIBase.CPLogLevelType.cpInfo, "Completed update of resource rates", "Rate update Status")

            Else

                ' Without XML, the rates already collected on this instance are saved.
                If _ApiResourceRates.Count > 0 Then
                    Dim sPrevResourceRateId As String = String.Empty
                    rateEnumerator = _ApiResourceRates.Values.GetEnumerator
                    While rateEnumerator.MoveNext
                        rate = CType(rateEnumerator.Current, ApiResourceRate)
                        ' The id is captured before Update so that the messages refer to the rate
                        ' as it was before saving.
                        sPrevResourceRateId = rate.ResourceRateId

                        'Set resource with ID and Name only
                        If rate.Resource.Id = String.Empty Then
                            rate.Resource = New Albezo.CommonServices.DataTypes.Identity(ResourceId, Name)
                        End If

                        rate.CPConnection = mCPCon

                        iReturn = rate.Update()

                        ' Codes below -150 count as critical. 0 is logged as a save. Any other
                        ' code is recorded as a skipped rate, and the loop goes on.
                        If iReturn < -150 Then 'Critical error
                            oExc.SetError(iReturn, IIf(sPrevResourceRateId.Length > 0, "Error updating Rate: " & sPrevResourceRateId, "Error saving new rate info"), False, "")
                        ElseIf iReturn = 0 Then
                            ' An id that contains "new", ignoring case, is logged as a new rate
                            ' instead of by its id.
                            oExc.SetLogs(Base.UIBase.CPLogLevelType.cpInfo, IIf(InStr(sPrevResourceRateId, "new", CompareMethod.Text) = 0, "Saved Resource Rate " & sPrevResourceRateId, "Saved new resource rate"), "Save Rates")
                        Else
                            oExc.SetError(iReturn, "Error in saving resource rate, check logs for details. This rate will be skipped: " & rate.ResourceRateId, False, "") 'Not a critical error
                        End If
                    End While

                Else
                    ' no rates to update so exit with success 0
                    oExc.SetLogs(Base.UIBase.CPLogLevelType.cpWarning, "No rate data to update.", "")
                    ' An empty collection with no XML counts as success.
                    iReturn = 0
                End If
            End If

        Catch ex As Exception
            oExc.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oExc, False)
            mCPEx.WriteLogs(False)

            oExc.Dispose()
            ' These references are cleared in Finally, so the cleanup runs on both the success
            ' path and the error path.
            rate = Nothing
            xDoc = Nothing
            xNode = Nothing
            xList = Nothing
        End Try
        UpdateRates = iReturn
    End Function
#End Region

#End Region

End Class
