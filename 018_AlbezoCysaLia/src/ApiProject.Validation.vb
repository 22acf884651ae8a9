' Validation and save helpers for the API project object, run against the shared connection mCPCon
' and the shared error object mCPEx. setMetadataFields registers each property in mCPVars;
' validateMetadata later passes that registry to the metadata validator. validateMe is the central
' check: it runs the field rules first, then the metadata, UDF and workflow checks. Each helper
' works on a clone of mCPEx and copies any errors back into mCPEx, so the caller sees them there.
' validateWorkflow(5) captures the original workflow values in _dsOrigWorkflow, and later calls
' with action 1 or 2 reuse them.
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Project
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.BOS
Imports Albezo.CommonServices.CSLABO
Imports Albezo.CommonServices.Shared.CommandObjects
Imports Csla.Core
Imports Albezo.Base.UIBase

Partial Public Class ApiProject

    Inherits APIEntityBase

    Implements Base.BusinessBase.IProjectBase
    Implements Base.BusinessBase.IProjectWorkCodeLocation

#Region "..Safe constructor space.."

#End Region

#Region "..Public Property space.."

#End Region

#Region "..Public Method space.."

#End Region

#Region "..Private Method space.."
    ''' <summary>
    ''' Each SetMetadata call pairs a property name with a second name, an XML tag and a DbType, so
    ''' the names can differ. For example, property Name maps to "Name" and tag "ProjectName", and
    ''' Description maps to "Comments". The first argument is the key that is later read back
    ''' through mCPVars, as validateMe does with "StatusFrequency" and "PlannedHours", so renaming
    ''' it here breaks those lookups.
    ''' </summary>
    Private Sub setMetadataFields()

        With mCPVars


            .SetMetadata("AllowExpenseOveride", "AllowExpOver", "AllowExpenseOveride", DbType.Boolean)
            .SetMetadata("AllowExpenseLocOverride", "AllowLocOver", "AllowExpenseLocOverride", DbType.Boolean)
            .SetMetadata("AllowNonProjectLocations", "AllowNonLoc", "AllowNonProjectLocations", DbType.Boolean)
            .SetMetadata("AllowTransfer", "AllowTransfer", "AllowTransfer", DbType.Boolean)
            .SetMetadata("AlternateName", "AlternateName", "AlternateName", DbType.String)
            .SetMetadata("AvailToGuest", "AvailToGuest", "AvailToGuest", DbType.Boolean)
            .SetMetadata("Billable", "Billable", "Billable", DbType.Boolean)
            .SetMetadata("BillingContact", "BillingContact", "BillingContact", DbType.Object)
            .SetMetadata("CoMgrAddNewTask", "CoMgrAddNewTask", "CoMgrAddNewTask", DbType.Boolean)
            .SetMetadata("CoMgrAssignSumTask", "CoMgrAssignSumTask", "CoMgrAssignSumTask", DbType.Boolean)
            .SetMetadata("CoMgrDeleteTask", "CoMgrDeleteTask", "CoMgrDeleteTask", DbType.Boolean)
            .SetMetadata("Description", "Comments", "Description", DbType.String)
            .SetMetadata("CPProjectType", "CPProjectType", "CPProjectType", DbType.String)
            .SetMetadata("Currency", "Currency", "Currency", DbType.String)
            .SetMetadata("Customer", "Customer", "Customer", DbType.Object)
            .SetMetadata("WorkCodeCategory", "DefWorkCat", "WorkCodeCategory", DbType.Object)
            .SetMetadata("WorkCode", "DefWorkCode", "WorkCode", DbType.Object)
            .SetMetadata("WorkLocationGroup", "DefWorkGrp", "WorkLocationGroup", DbType.Object)
            .SetMetadata("WorkLocation", "DefWorkLoc", "WorkLocation", DbType.Object)
            .SetMetadata("Engagement", "Engagement", "Engagement", DbType.Object)
            .SetMetadata("ExpenseBudget", "ExpBudget", "ExpenseBudget", DbType.Decimal)
            .SetMetadata("FirstStatus", "FirstStatus", "FirstStatus", DbType.DateTime)
            .SetMetadata("LabourBudget", "LabourBudget", "LabourBudget", DbType.Decimal)
            .SetMetadata("Name", "Name", "ProjectName", DbType.String)
            .SetMetadata("OtherExpenseBudget", "OtherBudget", "OtherExpenseBudget", DbType.Decimal)
            .SetMetadata("PlannedFinish", "PlannedFinish", "PlannedFinish", DbType.DateTime)
            .SetMetadata("PlannedHours", "PlannedHours", "PlannedHours", DbType.Double)
            .SetMetadata("PlannedStart", "PlannedStart", "PlannedStart", DbType.DateTime)
            .SetMetadata("ProjectContact", "ProjectContact", "ProjectContact", DbType.Object)
            .SetMetadata("ProjectId", "ProjectId", "ProjectId", DbType.Guid)
            .SetMetadata("SecondLevelApprover", "ProjTimeApp", "SecondLevelApprover", DbType.Object)
            .SetMetadata("ProposedPhase", "ProposedPhase", "ProposedPhase", DbType.String)
            .SetMetadata("AltSecondLevelApprover", "SecondProjTimeApp", "AltSecondLevelApprover", DbType.Object)
            .SetMetadata("ProjectStatus", "Status", "ProjectStatus", DbType.String)
            .SetMetadata("StatusFrequency", "StatusFreq", "StatusFrequency", DbType.Int16)
            .SetMetadata("SumMgrAddNewTask", "SumMgrAddNewTask", "SumMgrAddNewTask", DbType.Boolean)
            .SetMetadata("SumMgrDeleteTask", "SumMgrDeleteTask", "SumMgrDeleteTask", DbType.Boolean)
            .SetMetadata("SumMgrEditTask", "SumMgrEditTask", "SumMgrEditTask", DbType.Boolean)
            .SetMetadata("ProjectType", "Type", "ProjectType", DbType.String)
            .SetMetadata("ProjectValue", "Value", "ProjectValue", DbType.Decimal)
            .SetMetadata("WorkPerformedFor", "WorkPerffor", "WorkPerformedFor", DbType.Object)
            .SetMetadata("AllowCreateSubProject", "AllowCreateSubProject", "AllowCreateSubProject", DbType.Boolean)
            .SetMetadata("DisplaySubProject", "DisplaySubProject", "DisplaySubProject", DbType.Boolean)
            .SetMetadata("IncludePlannedInRollup", "IncludePlannedInRollup", "IncludePlannedInRollup", DbType.Boolean)
            .SetMetadata("InheritProjectManager", "InheritProjectManager", "InheritProjectManager", DbType.Boolean)
            .SetMetadata("ProjectBillingOfficeId", "FPBillingOffice", "ProjectBillingOfficeId", DbType.Guid)

            ' SetXMLTag entries register only a tag and a type, with no second name, unlike the
            ' SetMetadata entries above.
            .SetXMLTag("SecondLevelApproval", "SecondLevelApproval", DbType.Boolean)
            .SetXMLTag("UserDefinedProjectId", "UserDefinedProjectId", DbType.String)
            .SetXMLTag("AllLocations", "AllLocations", DbType.Boolean)
            .SetXMLTag("AllWorkCodes", "AllWorkCodes", DbType.Boolean)

        End With

    End Sub

    ''' <summary>
    ''' Returns a project number. With sType "A" it takes the next user id for "PRJ" and falls back
    ''' to UserDefinedProjectId when that id is empty. With any other sType, it returns the entered
    ''' number when auto numbering is off. Otherwise it reads the stored UserDefinedProjectId for
    ''' ProjectId. For example, if sType is "U", numbering is on and the stored row holds "P-100",
    ''' the result is "P-100". A missing row, a null value, a null DataSet or an exception all leave
    ''' the result empty.
    ''' </summary>
    Private Function GetAutoNumber(ByVal sType As String, ByVal UserDefinedProjectId As String, Optional ByVal ProjectId As String = "") As String

        ' Errors are gathered on a local clone and copied back into mCPEx only in the Finally
        ' block, so the caller's error object gets just this call's failure.
        Dim mLogException As ApiException = mCPEx.Clone
        mLogException.SetSource(New StackFrame)
        Dim oLookup As New ApiLookup()
        GetAutoNumber = String.Empty
        Dim ds As DataSet
        Try
            If sType = "A" Then
                GetAutoNumber = GetDescriptionCommand.GetNextUserID("PRJ").Description()
                If GetAutoNumber = String.Empty Then
                    GetAutoNumber = UserDefinedProjectId
                End If
            Else
                ' If auto numbering is off, set the number to entered number
                If Albezo.CommonServices.Shared.CommandObjects.CheckCommand.GetAutoNumberingOption("PRJ").ReturnValue = 0 Then
                    ' This Return still runs the Finally block below, so the lookup object and the
                    ' clone are disposed on this path too.
                    Return UserDefinedProjectId
                End If

                oLookup.CPConnection = mCPCon

                ' Doubling each apostrophe keeps ProjectId inside the quoted literal of the filter
                ' text; for example, a'b becomes a''b.
                ds = oLookup.GetLookupFields("Project", "UserDefinedProjectId", String.Empty, String.Empty, "ProjectId='" & Replace(ProjectId, "'", "''") & "'")
                If Not ds Is Nothing Then
                    ' Both tests are needed: a table with no rows would fail on Rows(0), and a
                    ' DBNull value would fail the CType to String.
                    If ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0).Item("UserDefinedProjectId") IsNot DBNull.Value Then
                        GetAutoNumber = CType(ds.Tables(0).Rows(0).Item("UserDefinedProjectId"), String)
                    Else
                        GetAutoNumber = String.Empty
                    End If
                Else
                    GetAutoNumber = String.Empty
                End If

                If Not ds Is Nothing Then ds.Dispose()

            End If
        Catch ex As Exception
            mLogException.CopyError(ex, True)

        Finally

            ' Errors are copied into mCPEx with False and written to the log here, whether the
            ' method returned early or ran to the end.
            If mLogException.HasError Then
                mCPEx.CopyError(mLogException, False)
                mLogException.WriteLogs(False)
            End If
            ds = Nothing
            oLookup.Dispose()
            mLogException.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the AllowProjectOveride and Billable fields of one engagement, with the same
    ''' apostrophe doubling on the id as GetAutoNumber. The result stays Nothing when the lookup
    ''' throws, and the exception is recorded in mCPEx.
    ''' </summary>
    Private Function GetEngBillableFields(ByVal EngagementId As String) As DataSet

        Dim mLogException As ApiException = mCPEx.Clone
        mLogException.SetSource(New StackFrame)

        Dim oLookup As New ApiLookup()
        GetEngBillableFields = Nothing
        Try
            oLookup.CPConnection = mCPCon
            Dim ds As DataSet = oLookup.GetLookupFields("Engagement", "AllowProjectOveride", "Billable", String.Empty, "EngagementId='" & Replace(EngagementId, "'", "''") & "'")
            GetEngBillableFields = ds
            ds.Dispose()

        Catch ex As Exception
            mLogException.CopyError(ex, True)

        Finally
            If mLogException.HasError Then
                mCPEx.CopyError(mLogException, False)
                mLogException.WriteLogs(False)
            End If
            oLookup.Dispose()
            mLogException.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the Enabled flag from the first WorkflowEntity row whose Entity is 'Project'. If there
    ''' is no row or the value is DBNull, the indexing or the cast throws. The Catch then records
    ''' the error in mCPEx, and the result stays False, so workflow checks are skipped.
    ''' </summary>
    Private Function IsWorkFlowEnabled() As Boolean

        Dim mLogException As ApiException = mCPEx.Clone
        mLogException.SetSource(New StackFrame)

        Dim oLookup As New ApiLookup()
        IsWorkFlowEnabled = False
        Try
            oLookup.CPConnection = mCPCon
            Dim ds As DataSet = oLookup.GetLookupFields("WorkflowEntity", "Enabled", String.Empty, String.Empty, "Entity='Project'")
            IsWorkFlowEnabled = CType(ds.Tables(0).Rows(0).Item("Enabled"), Boolean)

            ds.Dispose()

        Catch ex As Exception
            mLogException.CopyError(ex, True)
        Finally
            If mLogException.HasError Then
                mCPEx.CopyError(mLogException, False)
                mLogException.WriteLogs(False)
            End If
            oLookup.Dispose()
            mLogException.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The Boolean result only shows whether an exception escaped the checks. It is True once the
    ''' checks run to the end, and False only when the Catch is reached. Rule failures are recorded
    ''' with SetError on the local clone and written to the log in Finally.
    ''' </summary>
    Private Function validateMe() As Boolean

        Dim mLogException As ApiException = mCPEx.Clone
        mLogException.SetSource(New StackFrame)

        Try

            ' A valid ProjectId is required for every action except create, because a new project
            ' has no id yet.
            If Not COMUtility.IsValidId(ProjectId, False) AndAlso mAction <> Base.BusinessBase.CPObjectAction.ObjectCreate Then
                mLogException.SetError(-421, String.Empty, True, "")
            End If

            If Len(Name) = 0 Then mLogException.SetError(-422, String.Empty, True, "")

            ' An empty Name records both -422 above and this error, because validateName also
            ' returns False for a zero-length name.
            If validateName() = False Then
                mLogException.SetError(-439, String.Empty, True, "")
            End If

            ' The Then branch is empty on purpose: the error is set only in the Else, that is,
            ' when the reference is Nothing or its Id fails IsValidId. The same pattern repeats
            ' for Customer, Engagement and the four default work references below.
            If Not ProjectManager Is Nothing AndAlso COMUtility.IsValidId(ProjectManager.Id, False) Then
            Else
                mLogException.SetError(-426, String.Empty, True, "")
            End If

            If Not Customer Is Nothing AndAlso COMUtility.IsValidId(Customer.Id, False) Then
            Else
                mLogException.SetError(-60, String.Empty, True, "")
            End If

            If Not Engagement Is Nothing AndAlso COMUtility.IsValidId(Engagement.Id, False) Then
            Else
                mLogException.SetError(-61, String.Empty, True, "")
            End If

            If Not WorkCodeCategory Is Nothing AndAlso COMUtility.IsValidId(WorkCodeCategory.Id, False) Then
            Else
                mLogException.SetError(-1100, String.Empty, True, "")
            End If

            If Not WorkCode Is Nothing AndAlso COMUtility.IsValidId(WorkCode.Id, False) Then
            Else
                mLogException.SetError(-1101, String.Empty, True, "")
            End If

            If Not WorkLocationGroup Is Nothing AndAlso COMUtility.IsValidId(WorkLocationGroup.Id, False) Then
            Else
                mLogException.SetError(-1102, String.Empty, True, "")
            End If

            If Not WorkLocation Is Nothing AndAlso COMUtility.IsValidId(WorkLocation.Id, False) Then
            Else
                mLogException.SetError(-1103, String.Empty, True, "")
            End If

            If Len(ProjectType) = 0 Then mLogException.SetError(-432, String.Empty, True, "")
            If Len(ProjectStatus) = 0 Then mLogException.SetError(-433, String.Empty, True, "")

            'further validation for project status
            If (mCPVars("StatusFrequency").ValueAssigned = False OrElse StatusFrequency = 0) Then mLogException.SetError(-434, String.Empty, True, "")

            If Len(Currency) = 0 Then mLogException.SetError(-428, String.Empty, True, "")

            ' Empty2Nothing with ReturnNothing turns a date it treats as empty into Nothing, and
            ' the Is Nothing test then reports the date as missing. The same applies to
            ' PlannedFinish.
            If COMUtility.Empty2Nothing(PlannedStart, DbType.DateTime, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then mLogException.SetError(-425, String.Empty, True, "")
            If COMUtility.Empty2Nothing(PlannedFinish, DbType.DateTime, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then mLogException.SetError(-423, String.Empty, True, "")

            ' The limit applies only when PlannedHours was assigned. The operator is And, not
            ' AndAlso, so both sides are evaluated. For example, an assigned value of 10000000
            ' exceeds 9999999.999 and records the error.
            If (mCPVars("PlannedHours").ValueAssigned) And (PlannedHours > 9999999.999#) Then mLogException.SetError(-424, String.Empty, True, "")


            'Frist Status date is a required field
            If (mAction = Base.BusinessBase.CPObjectAction.ObjectCreate) Then
                ' On create, an unset FirstStatus (Date.MinValue) is replaced by today plus one
                ' day. A warning is added, which also causes the logs to be written in Finally.
                If FirstStatus = Date.MinValue Then
                    FirstStatus = DateAdd(DateInterval.Day, 1.0#, Date.Today)
                    mLogException.SetWarnings("warning: FirstStatus can not be empty. default value set to Today + 1")
                End If
            End If


            ' Fails when WorkPerformedFor is missing, or when it has the same Id as Customer; the
            ' two must name different parties.
            If WorkPerformedFor Is Nothing OrElse (Not WorkPerformedFor Is Nothing AndAlso WorkPerformedFor.Id = Customer.Id) Then mLogException.SetError(-264, String.Empty, True, "")

            'metadata validation
            If BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BypassCheck Then
                ' Skipped only in BypassCheck mode. Every returned log entry is copied onto the
                ' clone, and then one summary error carries the count; for example, three entries
                ' give "3 items failed.".
                Dim objCPLogs As CPLogs = validateMetadata()
                Dim counter As Short
                If objCPLogs.Count > 0 Then
                    For counter = 0 To CShort(objCPLogs.Count - 1)
                        mLogException.AddLog(objCPLogs(counter))
                    Next
                    mLogException.SetError(-89, CStr(objCPLogs.Count) & " items failed.", True, "")
                End If
            End If

            'UDF validation
            Dim iRet As Integer = validateUDF()
            ' The nonzero UDF return code is used directly as the error code.
            If iRet <> 0 Then
                mLogException.SetError(iRet, "Validate UDF failed.", True, "")
            End If

            'call workflow API to validate workflow
            If IsWorkFlowEnabled() Then
                ' When workflow is active and not bypassed, create and update differ. On create, a
                ' supplied ProposedPhase is an error, because the workflow's default phase is
                ' used. On update, a phase is required, and an empty string or either of the two
                ' GUID literals listed is rejected.
                If _BypassWorkflow = False Then
                    If mAction = Base.BusinessBase.CPObjectAction.ObjectCreate Then
                        '// ProposePhase is optional during create, it should use default proposed phase associate with workflow.
                        If (Not ProposedPhase Is Nothing AndAlso ProposedPhase.Length > 0) Then
                            mLogException.SetError(-438, String.Empty, True, "")
                        End If
                    ElseIf mAction = Base.BusinessBase.CPObjectAction.ObjectUpdate Then
                        If ProposedPhase Is Nothing OrElse ProposedPhase.Length = 0 OrElse ProposedPhase = "00000000-0000-0000-0000-000000000000" OrElse ProposedPhase = "{00000000-0000-0000-0000-000000000000}" Then
                            mLogException.SetError(-427, String.Empty, True, "")
                        End If
                    End If

                    ' The phase is saved in _origProposedPhase before validateWorkflow(5) runs,
                    ' and that call also captures the original workflow field values.
                    _origProposedPhase = ProposedPhase

                    iRet = validateWorkflow(5)
                    If iRet <> 0 Then
                        mLogException.SetError(iRet, "Validate Workflow failed.", True, "")
                    End If
                Else
                    ' When workflow is bypassed, a phase is still required, and this test applies
                    ' to every action, not just update.
                    If ProposedPhase Is Nothing OrElse ProposedPhase.Length = 0 OrElse ProposedPhase = "00000000-0000-0000-0000-000000000000" OrElse ProposedPhase = "{00000000-0000-0000-0000-000000000000}" Then
                        mLogException.SetError(-427, String.Empty, True, "")
                    End If
                End If
            End If


            validateMe = True
        Catch ex As Exception
            validateMe = False
            mLogException.CopyError(ex, True)
        Finally
            ' Logs are written when there are errors or warnings, so the FirstStatus default
            ' warning is logged even when all checks pass.
            If ((mLogException.HasError Or mLogException.Warnings.Count > 0)) Then mLogException.WriteLogs(False)
        End Try
        mLogException.Dispose()
    End Function

    ''' <summary>
    ''' On create, it validates mCPVars on its own. On update, it loads the stored project with
    ''' GetById and passes that copy's mCPVars as the existing values, so the validator can compare
    ''' old and new values. If the load fails, an error is logged and an empty CPLogs is returned.
    ''' For any other action, the result is an empty CPLogs, and because retval keeps its default of
    ''' 0, the success message is logged.
    ''' </summary>
    Private Function validateMetadata() As CPLogs

        Dim retval As Integer
        Dim mLogException As ApiException = mCPEx.Clone
        mLogException.SetSource(New StackFrame)

        validateMetadata = New CPLogs()
        Dim mProject As ApiProject
        Dim mApiMetadata As New ApiMetadata()
        mApiMetadata.CPConnection = mCPCon

        Try

            If mAction = Base.BusinessBase.CPObjectAction.ObjectCreate Then
                validateMetadata = mApiMetadata.Validate(Albezo.CommonServices.Enumerations.CPEntity.Project, mCPVars, BypassMetadataCheck, mAction, String.Empty, Nothing, String.Empty)
            ElseIf mAction = Base.BusinessBase.CPObjectAction.ObjectUpdate Then

                mProject = New ApiProject()
                mProject.CPConnection = mCPCon
                retval = mProject.GetById(ProjectId)
                If retval = 0 Then
                    validateMetadata = mApiMetadata.Validate(Albezo.CommonServices.Enumerations.CPEntity.Project, mCPVars, BypassMetadataCheck, mAction, ProjectId, mProject.mCPVars, String.Empty)
                Else
                    mLogException.SetLogs(CPLogLevelType.CPLogLevelError, "Retrieve existing object failed.", "")
                End If
            End If

            ' The summary log is written only when the stored project was loaded, or when no load
            ' was needed.
            If retval = 0 Then
                If validateMetadata.Count = 0 Then
                    mLogException.SetLogs(CPLogLevelType.CPLogLevelInfo, "Validate Metadata successfully.", "")
                Else
                    mLogException.SetLogs(CPLogLevelType.CPLogLevelInfo, validateMetadata.Count, "Total not valid fields:")
                End If
            End If


        Catch ex As Exception
            mLogException.CopyError(ex, False)
        Finally
            mProject = Nothing
            mApiMetadata = Nothing
            If mLogException.HasError Then mCPEx.CopyError(mLogException, True)
            mLogException.WriteLogs(False)
            mLogException.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when Name is non-null, non-empty and contains none of 14 characters: ' | #
    ''' ? &amp; " ~ / \ % * &lt; &gt; and colon. For example, "Alpha/Beta" returns False, and "Alpha
    ''' Beta" returns True.
    ''' </summary>
    Private Function validateName() As Boolean


        Dim result As Boolean = False

        If (Not Name Is Nothing) AndAlso (Not Len(Name) = 0) AndAlso _
            (Not Name.IndexOf("'") > -1) AndAlso (Not Name.IndexOf("|") > -1) AndAlso _
            (Not Name.IndexOf("#") > -1) AndAlso (Not Name.IndexOf("?") > -1) AndAlso _
            (Not Name.IndexOf("&") > -1) AndAlso (Not Name.IndexOf("""") > -1) AndAlso _
            (Not Name.IndexOf("~") > -1) AndAlso (Not Name.IndexOf("/") > -1) AndAlso _
            (Not Name.IndexOf("\") > -1) AndAlso (Not Name.IndexOf("%") > -1) AndAlso _
            (Not Name.IndexOf("*") > -1) AndAlso (Not Name.IndexOf("<") > -1) AndAlso _
            (Not Name.IndexOf(">") > -1) AndAlso (Not Name.IndexOf(":") > -1) Then
            result = True
        End If

        Return result
    End Function
    ''' <summary>
    ''' Starts at -80, so an exception before Validate returns leaves -80. Otherwise it returns
    ''' ApiUDF.Validate's code for the XML held in _sxmlUDF, checked under the current metadata
    ''' mode.
    ''' </summary>
    Private Function validateUDF() As Integer
        Dim oCpEx As ApiException = mCPEx.Clone
        oCpEx.SetSource(New System.Diagnostics.StackFrame)

        validateUDF = -80
        Try

            Dim o As New ApiUDF
            o.Entity = Albezo.CommonServices.Enumerations.CPEntity.Project
            o.EntityId = ProjectId
            o.CPConnection = mCPCon
            o.sxmlUDF = _sxmlUDF
            o.MetadataCheck = BypassMetadataCheck

            validateUDF = o.Validate()
            o.Dispose()
        Catch ex As Exception
            oCpEx.CopyError(ex, True)
        End Try
        oCpEx.Dispose()
    End Function
    ''' <summary>
    ''' Builds the workflow API from the connection's provider string, connection string and
    ''' timeout, and maps its result to an error code: 0 stays 0, 1 becomes -90, 3 becomes -91, and
    ''' any other value becomes -9. For example, a result of 2 returns -9. When _BypassWorkflow is
    ''' set, nothing is called and the result is 0.
    ''' </summary>
    Private Function validateWorkflow(ByVal iAction As Byte) As Integer

        Dim oCpEx As ApiException = mCPEx.Clone
        oCpEx.SetSource(New StackFrame)

        oCpEx.SetLogs(Base.UIBase.CPLogLevelType.CPLogLevelDebug, iAction, "Action:")
        validateWorkflow = 0
        Try
            If _BypassWorkflow = False Then
                oCpEx.SetLogs(Base.UIBase.CPLogLevelType.CPLogLevelVerbose, "Call Workflow object to validate.", "")

                Dim oWordflowAPI As New Albezo.Workflow.COMAPI.WorkflowAPI(mCPCon.ServerSettings.ProviderString, _
                mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)

                ' Actions 1 and 2 receive the original values that an earlier call with action 5
                ' stored in _dsOrigWorkflow; without that call, the field holds whatever it last
                ' held.
                If iAction = 1 Or iAction = 2 Then
                    oWordflowAPI.OrigWorkflowFieldValues = _dsOrigWorkflow
                End If

                validateWorkflow = oWordflowAPI.ValidateWorkflow(iAction, "Project", ProjectId, mCPCon.AlbezoUserId, Me)

                ' get orig workflow fieldvalues
                If iAction = 5 Then
                    _dsOrigWorkflow = oWordflowAPI.OrigWorkflowFieldValues
                End If
                oCpEx.SetLogs(Base.UIBase.CPLogLevelType.CPLogLevelVerbose, validateWorkflow, "Validate Workflow returns:")

                Select Case validateWorkflow

                    Case 0
                        validateWorkflow = 0

                    Case 1

                        validateWorkflow = -90

                    Case 3

                        validateWorkflow = -91

                    Case Else

                        validateWorkflow = -9
                End Select

                If validateWorkflow <> 0 Then oCpEx.SetError(validateWorkflow, "Validate Workflow failed.", False, "")
            End If

        Catch ex As Exception
            oCpEx.CopyError(ex, True)

        End Try
        ' Errors are copied into mCPEx, but the logs are written on every call, including
        ' successful ones.
        If (oCpEx.HasError()) Then mCPEx.CopyError(oCpEx, False)
        oCpEx.WriteLogs(False)
        oCpEx.Dispose()
    End Function

    ''' <summary>
    ''' When sUDF is empty, it falls back to _sxmlUDF, the XML that validateUDF checked. Note that
    ''' the string is assigned to sxmlUDFFields, not sxmlUDF as in validateUDF. It returns
    ''' ApiUDF.Save's code, or -1 on exception.
    ''' </summary>
    Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bValidate As Boolean = False) As Integer

        Dim oCpEx As ApiException = mCPEx.Clone
        oCpEx.SetSource(New StackFrame)
        Try
            oCpEx.SetLogs(CPLogLevelType.CPLogLevelDebug, sUDF, "sUDF:")

            oCpEx.SetLogs(CPLogLevelType.CPLogLevelDebug, bValidate, "bValidate:")


            If sUDF = String.Empty Then
                'the string was not set, so use the ones set in validateUDF
                sUDF = _sxmlUDF
            End If
            oCpEx.SetLogs(CPLogLevelType.CPLogLevelVerbose, sUDF, "UDF string for Save:")

            Dim o As New ApiUDF
            o.Entity = Albezo.CommonServices.Enumerations.CPEntity.Project
            o.EntityId = ProjectId
            o.CPConnection = mCPCon
            o.sxmlUDFFields = sUDF
            interSaveUDF = o.Save(bValidate)

            o.Dispose()


        Catch ex As Exception
            oCpEx.CopyError(ex, False)
            interSaveUDF = -1

        Finally
            If oCpEx.HasError Then mCPEx.CopyError(oCpEx, False)
            oCpEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the Entity property rather than a fixed project entity, and returns -1 on exception.
    ''' Unlike the other helpers, it copies the clone into mCPEx without first checking HasError.
    ''' </summary>
    Private Function deleteUDF() As Integer

        Dim oCpEx As ApiException = mCPEx.Clone
        oCpEx.SetSource(New StackFrame)
        Try
            Dim o As New ApiUDF
            o.Entity = Entity
            o.EntityId = ProjectId
            o.CPConnection = mCPCon
            deleteUDF = o.Delete("")
            o.Dispose()
        Catch ex As Exception
            oCpEx.CopyError(ex, False)
            deleteUDF = -1

        Finally
            mCPEx.CopyError(oCpEx, False)
            oCpEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs only when _bUpdateSplitBillOverrides is set, and copies each override into
    ''' mProject.SplitBillOverrides. An override with no split engagement id creates a new item
    ''' keyed by Guid.Empty, owned by _UpdatedBy.ActionPerson. Any other override looks up its
    ''' existing item. Each item that is kept adds its split engagement id to SplitBillList, which
    ''' is then passed to RemoveProSplitBillings.
    ''' </summary>
    Private Sub PopulateProjectSplitBillings(ByRef mProject As Albezo.BusinessServices.Project.ProjectEntity)

        Dim mSplitBill As ProjectSplitBillOverrideEntity

        Dim mbillingContact As String = String.Empty
        Dim msplitCustomer As String = String.Empty
        Dim mengagementId As String = String.Empty


        Dim mSplitEngagementId As String = String.Empty

        Dim SplitBillList As MobileList(Of Guid) = New MobileList(Of Guid)()
        Dim bolNewSplit As Boolean = False
        Dim mStackFrame As New StackFrame
        Dim mCPlog As ApiException = mCPEx.Clone


        mCPlog.SetSource(mStackFrame)
        mStackFrame = Nothing
        If _bUpdateSplitBillOverrides Then

            If Not ProjectSplitBillOverrides Is Nothing AndAlso ProjectSplitBillOverrides.Count > 0 Then
                For Each oProjSplitBillOver In ProjectSplitBillOverrides

                    mSplitBill = Nothing
                    ' Customer.Id is held in mbillingContact and Project.Id in msplitCustomer, and
                    ' they are passed in that order to getSplitEngagementId.
                    mbillingContact = oProjSplitBillOver.Customer.Id.ToString
                    msplitCustomer = oProjSplitBillOver.Project.Id.ToString()


                    ' Uses And, so both lengths are checked. The split engagement id is looked up
                    ' only when both ids are non-empty; otherwise the value already on the
                    ' override is used.
                    If mbillingContact.Length > 0 And msplitCustomer.Length > 0 Then
                        oProjSplitBillOver.CPConnection = mCPCon
                        mengagementId = oProjSplitBillOver.getSplitEngagementId(msplitCustomer, mbillingContact)
                        oProjSplitBillOver.SplitEngagementId = mengagementId
                    End If

                    If (oProjSplitBillOver.SplitEngagementId Is Nothing) OrElse (oProjSplitBillOver.SplitEngagementId.Length = 0) Then
                        mSplitEngagementId = Guid.Empty.ToString
                        mSplitBill = mProject.SplitBillOverrides.NewItem(New Guid(mSplitEngagementId))

                        mSplitBill.CreatedBy = New IdentityField(Of Guid)(New Guid(_UpdatedBy.ActionPerson.Id))
                        bolNewSplit = True
                    Else
                        mSplitEngagementId = oProjSplitBillOver.SplitEngagementId
                        ' FindItem can return Nothing, and in that case the If below skips the
                        ' override, so it is neither updated nor added to SplitBillList.
                        mSplitBill = mProject.SplitBillOverrides.FindItem(New Guid(mSplitEngagementId))
                    End If


                    If Not mSplitBill Is Nothing Then

                        mSplitBill.ExternalClient = True
                        mProject.ExternalClient = True




                        ' Metadata checks on the split item are bypassed, and both the item and
                        ' the project are flagged as external client.
                        Call mSplitBill.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)

                        If Not String.IsNullOrEmpty(oProjSplitBillOver.Project.Id) Then mSplitBill.ProjectId = New Guid(oProjSplitBillOver.Project.Id)

                        If Not String.IsNullOrEmpty(oProjSplitBillOver.Customer.Id) Then mSplitBill.CustomerId = New IdentityField(Of Guid)(New Guid(oProjSplitBillOver.Customer.Id))
                        If Not String.IsNullOrEmpty(oProjSplitBillOver.MainContact.Id) Then mSplitBill.MainContactId = New IdentityField(Of Guid)(New Guid(oProjSplitBillOver.MainContact.Id))
                        ' Decimal.MinValue means no percentage was supplied, so the item keeps its
                        ' current percentage.
                        If Not oProjSplitBillOver.Percentage = Decimal.MinValue Then mSplitBill.Percentage = oProjSplitBillOver.Percentage

                        ' Only a newly created item gets its split engagement id from the
                        ' project's engagement. The flag is then reset so the next override starts
                        ' clear.
                        If bolNewSplit Then
                            Call SetSplitEngagementId(mProject.EngagementId.Id, mSplitBill)
                            bolNewSplit = False
                        End If

                        ' The id is passed through ValidatedId before the Guid is built, and the
                        ' Guid then goes into the list handed to RemoveProSplitBillings.
                        SplitBillList.Add(New Guid(COMUtility.ValidatedId(mSplitBill.SplitEngagementId.ToString(), True, False)))

                    End If
                Next oProjSplitBillOver
                ' On update, RemoveProSplitBillings receives the list of ids that were kept, and
                ' the list is cleared afterwards.
                If mAction = Base.BusinessBase.CPObjectAction.ObjectUpdate Then
                    If Not mProject.SplitBillOverrides Is Nothing Then RemoveProSplitBillings(SplitBillList, mProject.SplitBillOverrides)
                    SplitBillList.Clear()
                End If
            Else
                ' When no overrides are supplied, RemoveProSplitBillings receives the empty list.
                If Not mProject.SplitBillOverrides Is Nothing Then RemoveProSplitBillings(SplitBillList, mProject.SplitBillOverrides)
            End If

            ' The logs are written only inside the _bUpdateSplitBillOverrides branch; when the
            ' flag is off, the method does nothing.
            mCPlog.WriteLogs(False)
            mCPlog = Nothing
        End If
    End Sub


#End Region

#Region "..Event Handler space.."

#End Region

#Region "..utility function space.."

#End Region

End Class
