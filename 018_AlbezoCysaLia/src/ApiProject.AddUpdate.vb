' Implements creation, update, deletion, existence checks, loading and listing for projects,
' working through the ProjectEntity business object and direct SQL against the Project table. Each
' public method clones the shared mCPEx holder into a local objEx, records parameters, warnings
' and errors there, and in Finally copies them back into mCPEx and writes the logs. Callers should
' therefore read both the returned code and mCPEx. Add and Update share one path: initialize
' context, validate the connection, check existence, stamp the signature, assign fields out to the
' entity, save, then save UDFs and run workflow unless it is bypassed.
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices
Imports Albezo.Base.UIBase

Partial Public Class ApiProject
    Inherits APIEntityBase

    Private _NewProjectSBPercentageTotal As Decimal = 0D
    Private _bUpdateSplitBillOverrides As Boolean = True

    ''' <summary>
    ''' Maps a switch setting to a CPMetadataCheck value. In numeric mode "1" gives
    ''' BypassAndSuppress, "2" gives BypassChecksOnly, and anything else (for example "0" or "")
    ''' gives CheckAll. In text mode the value's ToString is compared against the enum member names,
    ''' and any unmatched text falls back to CheckAll. CStr of Nothing yields an empty string, but a
    ''' Nothing value in text mode throws on ToString.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassAndSuppress
                Case "2"
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassChecksOnly
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
            End Select
        Else
            Select Case oSwitchSetting.ToString()
                Case Albezo.Base.UIBase.CPMetadataCheck.BypassAndSuppress.ToString
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassAndSuppress
                Case "BypassChecksOnly"
                    Return Albezo.Base.UIBase.CPMetadataCheck.BypassChecksOnly
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
            End Select
        End If
    End Function


    ''' <summary>
    ''' Writes value into the ByRef target and returns that same value, so an assignment can be used
    ''' inside an expression.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function


    'VersionStart
    Private Function GetProjectId(ByVal projName As String, ByVal udfField As String, ByVal udfValue As String) As String
        ' Resolves a project id by UDF text through GetIdByUDFText, or else by exact project name.
        ' On any failure it returns an empty string and the error is merged into mCPEx in Finally.
        Dim objEx As ApiException = mCPEx.Clone()
        Dim oConnector As DBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim arParams As System.Collections.ArrayList = New System.Collections.ArrayList()
        Dim objReader As New DataSet
        Dim sId As String = String.Empty
        Dim sSql As String = String.Empty

        Try
            objEx.SetSource(New System.Diagnostics.StackFrame())
            _Action = Base.BusinessBase.CPObjectAction.Unknown
            objEx.SetLogs(CPLogLevelType.ParameterInfo, projName, "name: ")
            objEx.SetLogs(CPLogLevelType.ParameterInfo, udfField, "udfField: ")
            objEx.SetLogs(CPLogLevelType.ParameterInfo, udfValue, "udfValue: ")

            ' When both inputs are blank, error -7 is recorded and the method still carries on to
            ' the connection check.
            If Len(projName) = 0 AndAlso Len(udfField) = 0 Then
                objEx.SetError(-7, String.Empty, True, "")
            End If

            validateConnection()

            ' A UDF field takes priority over the name. When udfField is given, projName is
            ' ignored and sSql stays empty, so no name query runs.
            If Len(udfField) > 0 Then
                If Len(udfValue) > 0 Then
                    sId = GetIdByUDFText(udfField, udfValue)
                    ' GetIdByUDFText reports failure through mCPEx rather than its return value,
                    ' so the error is copied into objEx and the id is discarded.
                    If mCPEx.HasError Then
                        sId = String.Empty
                        objEx.CopyError(mCPEx, True)
                    End If

                Else
                    sId = String.Empty
                    objEx.SetError(-7, "The UDF text is required.", True, "")
                End If
            Else
                If Len(projName) > 0 Then
                    ' The ? placeholder is positional and is bound to the single @Name parameter.
                    ' Deleted = 0x0 excludes soft-deleted rows.
                    sSql = "SELECT ProjectId FROM Project WITH (NOLOCK) WHERE Name = ? AND Deleted = 0x0"
                    arParams.Add(New CPDBParameter("@Name", DbType.String, projName))
                End If
            End If

            If Len(sSql) > 0 Then
                objReader = oConnector.ExecuteDataSet(sSql, arParams, CommandType.Text, MissingSchemaAction.Add, 0)

                If Not objReader Is Nothing AndAlso objReader.Tables.Count > 0 Then
                    ' Only exactly one matching row yields an id. Zero rows record -10, and more
                    ' than one row (two projects sharing the name) records -11.
                    If objReader.Tables(0).Rows.Count = 0 Then
                        sId = String.Empty
                        objEx.SetError(-10, "The project cannot be found.", True, "")
                    ElseIf objReader.Tables(0).Rows.Count = 1 Then
                        sId = objReader.Tables(0).Rows(0).Item(0).ToString
                    ElseIf objReader.Tables(0).Rows.Count > 1 Then
                        sId = String.Empty
                        objEx.SetError(-11, "Name is required.", True, "")
                    Else
                        sId = String.Empty
                        objEx.SetError(-7, String.Empty, True, "")
                    End If
                Else
                    sId = String.Empty
                    objEx.SetError(-7, String.Empty, True, "")
                End If
            End If

        Catch ex As System.Exception
            sId = String.Empty
            objEx.CopyError(ex, False)
        Finally
            ' Runs on success and failure alike, so the caller always finds this call's errors in
            ' mCPEx.
            mCPEx.CopyError(objEx, False)
            mCPEx.WriteLogs(False)

            objEx = Nothing

            If Not oConnector Is Nothing Then
                oConnector = Nothing
            End If

            If Not objReader Is Nothing Then
                objReader = Nothing
            End If

            arParams = Nothing
        End Try

        Return sId
    End Function

    ''' <summary>
    ''' Every method clones mCPEx, so the holder is created here before initial() runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    'VersionEnd
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())
        objEx.SetLogs(CPLogLevelType.ParameterInfo, sId, "sId:")

        ' Starts at -1 and is later overwritten by the results of interSaveUDF or
        ' validateWorkflow, or by an exception number. A value of 0 means both steps succeeded.
        Dim iRet As Integer = -1
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        mAction = Base.BusinessBase.CPObjectAction.Add
        Dim iErrNum As Integer = 0
        Dim oProject As BusinessServices.Project.ProjectEntity

        Try
            InitializeGlobalContext()

            ' A caller-supplied id is checked with IsValidId but is assigned even if the check
            ' records an error. A blank id gets a fresh GUID converted with Guid2String.
            If Len(sId) > 0 Then
                If Not COMUtility.IsValidId(sId, False) Then
                    objEx.SetError(-7, "[sId]", True, "")
                End If
                ProjectId = sId
            Else
                ProjectId = COMUtility.Guid2String(System.Guid.NewGuid())
            End If
            ' New Guid throws a FormatException on an unparseable ProjectId, and the outer Catch
            ' turns that into the return code.
            oProject = BusinessServices.Project.ProjectEntity.NewProject(New System.Guid(ProjectId))
            oProject.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
            validateConnection()

            ' Exists("") checks the current ProjectId against rows that are not deleted, so an id
            ' already in use records an error.
            If Exists("") Then
                objEx.SetError(-7, "The ProjectId is already existed.", True, "")
            End If

            ' A signature without a valid person id falls back to the connection's user. Today
            ' sets the date with no time part.
            If Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _CreatedBy.ActionDate = Today

            ' Add passes mode "A" with no project id. Update passes "U" together with the existing
            ' ProjectId.
            UserDefinedProjectId = GetAutoNumber("A", UserDefinedProjectId, "")

            ' While workflow is active, a proposed phase cannot be set at creation. It is cleared,
            ' and the dropped value is kept in a warning.
            If Not BypassWorkflow AndAlso Len(ProposedPhase) > 0 Then
                objEx.SetWarnings("ProposedPhase [" & ProposedPhase & "] has been removed for Workflow requirement during the creation.")
                ProposedPhase = String.Empty
            End If

            ' Annotates the UDF XML with actions, using mCPEx, before interSaveUDF consumes it
            ' after the entity save.
            If sxmlUDF <> String.Empty Then
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)
            End If

            If Not validateMe() Then
                objEx.SetError(-9, "Validation failed.", True, "")
            End If

            ' "OUT" copies this object's fields onto the entity. GetById uses "IN" for the reverse
            ' direction.
            assignValues(oProject, "OUT")
            oProject.IgnoreProduct = True  'BR20536 - Ignore product fields.
            ' sId is cleared here so the caller only receives an id once the entity save succeeds
            ' (see the assignment after Save).
            sId = String.Empty
            oProject.ExternalClient = True

            If oProject.IsSavable Then
                ' Add project object and it's collection
                Try
                    oProject.Save()
                    ' UDFs are saved after the entity. If they fail, the project row stays
                    ' inserted and the UDF error code becomes the return value.
                    iRet = interSaveUDF("", False)
                    If iRet <> 0 Then
                        iErrNum = iRet
                        objEx.SetLogs(CPLogLevelType.UserLogWarning, "Project for Project [" & Name & "] has been inserted, but save UDF failed.", "")
                        objEx.SetError(iErrNum, "Save UDF failed.", True, "")
                    End If

                    sId = ProjectId

                    ' A workflow failure is recorded, but sId still holds the new id because the
                    ' project already exists.
                    If Not _BypassWorkflow Then
                        iRet = validateWorkflow(Base.BusinessBase.CPObjectAction.Add)
                        If iRet <> 0 Then
                            iErrNum = iRet
                            objEx.SetError(iErrNum, "Add Workflow failed.", False, "")
                        Else
                            objEx.SetLogs(CPLogLevelType.OtherInfo, sId, "Add Project for Project [" & Name & "] successfully, new ProjectId:")
                        End If
                    End If
                Catch ex As System.Exception
                    objEx.CopyError(ex, True)
                    ' Any exception from save, UDF or workflow returns objEx.Number as the result.
                    iRet = objEx.Number
                End Try
            Else
                ' The return is -9, while the recorded error is -12. Its text has one line per
                ' broken rule, for example "RuleName: X Description: Y".
                iRet = -9

                For Each oRule As Csla.Rules.BrokenRule In oProject.GetAllBrokenRules()
                    sb.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sb.AppendLine()
                Next
                objEx.SetError(-12, sb.ToString(), False, "")
            End If

            oProject = Nothing

        Catch ex As System.Exception
            sId = String.Empty
            objEx.CopyError(ex, False)
            iRet = objEx.Number
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()
        End Try

        Return iRet
    End Function

    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())

        Dim iRet As Integer = -1

        ' A non-empty sId replaces ProjectId. A blank sId deletes the project currently loaded in
        ' this object.
        If Len(sId) > 0 Then ProjectId = sId

        objEx.SetLogs(CPLogLevelType.ParameterInfo, ProjectId, "ProjectId:")

        Try
            InitializeGlobalContext()

            If Not COMUtility.IsValidId(ProjectId, False) Then
                objEx.SetError(-7, "ProjectId", True, "")
            End If
            validateConnection()

            ' A missing project returns -10, and Exit Try jumps straight to Finally.
            If Not Exists("") Then
                iRet = -10
                objEx.SetError(-10, "The Project does not exist.", False, "")
                Exit Try
            End If

            If Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            ' Loads the existing entity by GUID. The entity has to be fetched before Delete can
            ' mark it.
            Dim oProject As BusinessServices.Project.ProjectEntity = BusinessServices.Project.ProjectEntity.GetProject(New System.Guid(ProjectId), True)

            Try
                oProject.Delete()

                ' Save runs only when Delete actually marked the entity. Otherwise iRet stays -1.
                If oProject.IsDeleted Then
                    oProject.Save()
                    iRet = 0
                End If
            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is GeneralException
                iRet = -1
                Dim iEx As Integer = -1

                Select Case ex.BusinessException.Message
                    Case "1"
                        iEx = -1600
                    Case "2"
                        iEx = -1601
                    Case "3"
                        iEx = -1602
                    Case "4"
                        iEx = -1603
                    Case "5"
                        iEx = -1604
                    Case "6"
                        iEx = -1605
                    Case "7"
                        iEx = -1606
                    Case Else
                        iEx = -1
                End Select
                objEx.SetError(iEx, String.Empty, True, "")
            Catch ex As System.Exception
                iRet = -1
                objEx.CopyError(ex, True)
            End Try

            ' Workflow and UDF cleanup run only after the deletion was saved.
            If iRet = 0 Then
                If Not _BypassWorkflow Then
                    iRet = validateWorkflow(Base.BusinessBase.CPObjectAction.Delete)
                    If iRet <> 0 Then
                        objEx.SetError(iRet, "Delete Workflow failed.", True, "")
                    End If
                End If

                ' The return code comes from deleteUDF, so a workflow failure remains recorded
                ' only in objEx.
                iRet = deleteUDF()
                If iRet = 0 Then
                    ' The object is marked deleted only when the UDF cleanup returns 0.
                    _Deleted = True
                Else
                    objEx.SetError(iRet, "Delete UDF failed.", False, "")
                End If
            End If

            objEx.SetLogs(CPLogLevelType.OtherInfo, iRet, "")
            oProject = Nothing

        Catch ex As System.Exception
            iRet = -1
            objEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()
        End Try

        Return iRet
    End Function

    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            ' A blank sId checks the current ProjectId instead.
            If Len(sId) = 0 Then
                sId = ProjectId
            End If
            objEx.SetLogs(CPLogLevelType.ParameterInfo, sId, "sId:")

            If Not COMUtility.IsValidId(sId, False) Then
                objEx.SetError(-7, "[sId]", True, "")
            End If

            validateConnection()

            Dim sSql As String = "SELECT 1 FROM Project WITH (NOLOCK) WHERE Deleted=0 AND ProjectId=?"

            Dim pList As ArrayList = New ArrayList
            ' The id is passed as a Guid parameter. ApiLookup.exists reports whether the query
            ' returns any row.
            pList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(sId, False)))

            Dim lk As ApiLookup = New ApiLookup
            lk.CPConnection = mCPCon

            Exists = lk.exists(sSql, pList)
            objEx.SetLogs(CPLogLevelType.OtherInfo, Exists, "")
            pList = Nothing
            lk.Dispose()

        Catch ex As System.Exception
            ' Any exception counts as not existing. Add, Delete, GetById and Update all depend on
            ' this result.
            Exists = False
            objEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Checks whether the project already has a location pair (sType "l") or a work code pair (any
    ''' other sType).
    ''' </summary>
    Public Function ProjectTaxationExists(ByVal sType As String) As Boolean
        Dim sSql As New StringBuilder(500)
        Dim pList As New ArrayList
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            If Not COMUtility.IsValidId(ProjectId, False) Then
                objEx.SetError(-7, "ProjectId", True, "")
            End If

            validateConnection()

            ' The ? placeholders are positional, so ProjectId must be added first, followed by
            ' @Id1 and @Id2 in the same order as the WHERE clause.
            pList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(ProjectId, False)))

            If sType = "l" Then
                With sSql
                    ' TOP 1 1 stops at the first match, because only existence matters.
                    .Append("SELECT TOP 1 1")
                    .Append(" FROM   projectlocations ")
                    .Append(" WHERE  projectid = ? ")
                    .Append("        AND worklocationgroupid = ? ")
                    .Append("        AND worklocationid = ? ")
                End With
                ' Reads the ids from the current WorkLocationGroup and WorkLocation properties, so
                ' these must be set before the call.
                pList.Add(New CPDBParameter("@Id1", DbType.Guid, COMUtility.String2Guid(WorkLocationGroup.Id, False)))
                pList.Add(New CPDBParameter("@Id2", DbType.Guid, COMUtility.String2Guid(WorkLocation.Id, False)))
            Else
                With sSql
                    .Append("SELECT TOP 1 1")
                    .Append(" FROM   projectworkcodes ")
                    .Append(" WHERE  projectid = ? ")
                    .Append("        AND workcodecategoryid = ? ")
                    .Append("        AND workcodeid = ? ")
                End With
                ' Reads the ids from the current WorkCodeCategory and WorkCode properties, so
                ' these must be set before the call.
                pList.Add(New CPDBParameter("@Id1", DbType.Guid, COMUtility.String2Guid(WorkCodeCategory.Id, False)))
                pList.Add(New CPDBParameter("@Id2", DbType.Guid, COMUtility.String2Guid(WorkCode.Id, False)))
            End If

            Dim lk As New ApiLookup With {.CPConnection = mCPCon}

            ProjectTaxationExists = lk.exists(sSql.ToString, pList)

            objEx.SetLogs(CPLogLevelType.OtherInfo, Exists(""), "")
            pList = Nothing
            lk.Dispose()

        Catch ex As System.Exception
            ' Any exception reports that no taxation row exists.
            ProjectTaxationExists = False
            objEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()

        End Try
    End Function

    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())

        ' A non-empty sId replaces ProjectId, and the parameter is logged straight into mCPEx.
        If Len(sId) > 0 Then ProjectId = sId
        mCPEx.SetLogs(CPLogLevelType.ParameterInfo, ProjectId, "ProjectId:")

        Try
            InitializeGlobalContext()

            If Not COMUtility.IsValidId(ProjectId, False) Then
                objEx.SetError(-7, "sId:", True, "")
            End If
            validateConnection()


            ' A missing project returns -10. Otherwise the function's return stays at its Integer
            ' default of 0 unless a later step sets it.
            If Not Exists("") Then
                GetById = -10
                objEx.SetError(-10, "The Project does not exist.", False, "")
                Exit Try
            End If

            Dim oProjComponent As BusinessServices.Project.ProjectEntity = BusinessServices.Project.ProjectEntity.GetProject(New System.Guid(ProjectId), True)

            ' "IN" copies the entity's fields into this object, the reverse of Add and Update.
            assignValues(oProjComponent, "IN")
            Dim sId_savedefault As String
            sId_savedefault = ProjectId
            ProjectId = sId_savedefault
            ' GetUDF signals failure through mCPEx.HasError. In that case -77 is returned even
            ' though the project fields were already loaded.
            GetUDF(CPUDFReturnType.GetDefinedData)

            If mCPEx.HasError Then
                objEx.SetLogs(CPLogLevelType.UserLogInfo, "Get UDF failed.", "")
                GetById = -77
                objEx.SetError(-77, "", False, "")
            Else
                objEx.SetLogs(CPLogLevelType.UserLogInfo, "Get Project successfully.", "")
            End If
            oProjComponent = Nothing
        Catch ex As System.Exception
            ' Any exception returns -9, with the exception message as the error text.
            GetById = -9
            objEx.SetError(-9, ex.Message, True, "")
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()
        End Try
    End Function

    Public Overrides Function Update() As Integer
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())
        mAction = Base.BusinessBase.CPObjectAction.Update

        ' Defaults to 0, so the success path that skips workflow returns 0 from interSaveUDF.
        Dim iRet As Integer
        Dim sb As New System.Text.StringBuilder

        Try
            InitializeGlobalContext()
            validateConnection()

            If Not Exists("") Then
                iRet = -10
                objEx.SetError(-10, "The Project does not exist.", False, "")
                Exit Try
            End If

            If Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            ' Mode "U" with the existing ProjectId, matching the "A" call in Add.
            UserDefinedProjectId = GetAutoNumber("U", UserDefinedProjectId, ProjectId)

            ' Check the parameters
            If Not validateMe() Then
                objEx.SetError(-9, "Validation failed.", True, "")
            End If

            ' The stored entity is loaded first and then overlaid by assignValues, so values not
            ' carried by this object come from the database copy.
            Dim oProject As BusinessServices.Project.ProjectEntity = BusinessServices.Project.ProjectEntity.GetProject(New System.Guid(ProjectId), True)

            oProject.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

            assignValues(oProject, "OUT")

            oProject.IgnoreProduct = True  'BR20536 - Ignore product fields.
            oProject.ExternalClient = True

            ' And evaluates both flags. Split billings are rebuilt only for a billable project on
            ' an engagement with split billing. Otherwise warning -880 is recorded and saving
            ' continues.
            If oProject.EngagementSplitBilling And oProject.Billable Then
                PopulateProjectSplitBillings(oProject)
            Else
                objEx.SetWarnings(-880, String.Empty)
            End If

            ' A save failure for UDFs, like Add, leaves the entity saved and returns the UDF code.
            If oProject.IsSavable Then
                Try
                    oProject.Save()
                    iRet = interSaveUDF("", False)
                    If iRet <> 0 Then
                        objEx.SetLogs(CPLogLevelType.UserLogWarning, "Project has been updated, but save UDF failed.", "")
                        objEx.SetError(iRet, "Save UDF failed.", True, "")
                    End If

                    If Not _BypassWorkflow Then
                        ' we are updating, so there is no phase change, put the phase back to the orignal that we read from the DB
                        If _origProposedPhase <> ProposedPhase Then
                            ProposedPhase = _origProposedPhase
                        End If

                        ' A workflow failure is only logged as a warning. iRet still carries the
                        ' workflow code back to the caller.
                        iRet = validateWorkflow(Base.BusinessBase.CPObjectAction.Update)
                        If iRet <> 0 Then
                            objEx.SetLogs(CPLogLevelType.UserLogWarning, "Project has been updated, but Update Workflow failed.", "")
                        Else
                            objEx.SetLogs(CPLogLevelType.UserLogInfo, "Update Project success.", "")

                        End If
                    End If
                Catch ex As System.Exception
                    objEx.CopyError(ex, True)
                    iRet = objEx.Number
                End Try
            Else
                ' Returns -9 and records -12 with the broken-rule list, the same as Add.
                iRet = -9

                For Each oRule As Csla.Rules.BrokenRule In oProject.GetAllBrokenRules()
                    sb.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sb.AppendLine()
                Next
                objEx.SetError(-12, sb.ToString(), False, "")
            End If

            oProject = Nothing

        Catch ex As System.Exception
            ' Unexpected exceptions return objEx.Number.
            objEx.CopyError(ex, False)
            iRet = objEx.Number
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()
        End Try

        Return iRet
    End Function

    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        Dim objEx As ApiException = mCPEx.Clone()
        objEx.SetSource(New System.Diagnostics.StackFrame())
        objEx.SetLogs(CPLogLevelType.ParameterInfo, iRetRows, "iRetRows:")

        GetList = Nothing

        Try
            Dim spName As String

            ' Any value from 0 up adds TOP n, so 0 yields an empty table and the default -1
            ' returns every non-deleted project. Results are ordered by name.
            If iRetRows > -1 Then
                spName = "SELECT TOP " & iRetRows & " CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId FROM Project WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name"
            Else
                spName = "SELECT CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId FROM Project WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name"
            End If

            validateConnection()

            Dim oLookup As ApiLookup = New ApiLookup
            oLookup.CPConnection = mCPCon

            GetList = oLookup.executeDataSet(spName, Nothing, CommandType.Text)
            ' Errors raised inside the lookup are pulled into objEx, and the result is set to
            ' Nothing so that no partial data is returned.
            If oLookup.CPException.HasError Then
                objEx.CopyError(oLookup.CPException, False)
                GetList = Nothing
            End If
            oLookup = Nothing
        Catch ex As System.Exception
            GetList = Nothing
            objEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(objEx, False)
            objEx.WriteLogs(False)
            objEx.Dispose()
        End Try
    End Function
End Class
