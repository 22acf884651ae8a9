' Validates a request before it is saved and loads request-related data, combining field-format
' checks, database lookups, metadata and user-defined-field validation, and workflow validation.
' ValidateMe is the main entry point: it runs the format checks first, then asks the database
' through ValidateType and ValidateProject, then checks the related ids, and only when nothing has
' failed does it run ValidateMetadata and the lookup's UDF validation. Every method clones the
' shared mCPEx into a local exception, records errors and log lines on that clone, and in its
' Finally block copies them back into mCPEx and disposes the clone. Callers therefore read the
' outcome from both the return value and mCPEx. Most database helpers open a DBAccess on the
' shared connection mCPCon and release it in Finally.
Imports Albezo.CommonServices.DataAccess
Imports System.Collections.Generic
Imports Albezo.WorkflowEx.META.Metadata
Imports Albezo.Workflow.COMAPI
Imports System.Text
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.Web

Partial Public Class ApiRequest
    Inherits APIBase
    Implements IRequestBase
#Region "Member Variables"
#End Region

#Region "Friend and Private Methods"
    ''' <summary>
    ''' Checks that the request type is offered for the engagement by reading the rows of
    ''' FT_GetAvailRequestType. It returns ERR_SUCCESS only when a row's first column equals
    ''' sReqType. It returns -25 when there is no connection, and otherwise keeps the preset -411.
    ''' An engagement id that is not a GUID makes New Guid throw; the Catch records the error and
    ''' -411 is returned.
    ''' </summary>
    Private Function ValidateType(sEngagementId As String, sReqType As String) As Integer
        Dim lRetVal As Integer = -411
        Dim oFrame As New StackFrame
        Dim oDA As DBAccess = Nothing
        Dim myArray As ArrayList = New ArrayList
        Dim MyReader = New Object()
        Dim oMyEx As ApiException = mCPEx.Clone

        Try
            oMyEx.SetSource(oFrame)
            oFrame = Nothing
            If mCPCon.Connected = False Then
                lRetVal = -25
                oMyEx.SetError(-25, "No Connection to the database", True, "")
                Exit Try
            End If
            oDA = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            myArray.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sEngagementId)))
            ' CloseConnection ties the connection's lifetime to the reader, so disposing the
            ' reader in Finally also closes the connection.
            MyReader = oDA.ExecuteReader("SELECT * FROM dbo.FT_GetAvailRequestType(?, 0)", myArray, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While MyReader.Read()
                ' Reading stops at the first match. For example, if the rows hold types A, B and C
                ' and sReqType is B, the loop ends on the second row.
                If MyReader.Item(0) = sReqType Then

                    lRetVal = ERR_SUCCESS
                    Exit While
                End If
            End While

        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            myArray = Nothing
            ' MyReader is declared as Object and starts as a plain placeholder object. It is
            ' disposed only when ExecuteReader actually replaced it with a disposable reader,
            ' which does not happen on the no-connection path.
            If TypeOf MyReader Is IDisposable Then
                MyReader.Dispose()
            End If
            If oDA IsNot Nothing Then
                oDA.ReleaseObjects()
            End If
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' Runs metadata rules for the request and returns their log entries; an empty collection means
    ''' no rule failed. For Add, the current values are validated with no originals. For Update, the
    ''' stored request is loaded into a separate ApiRequest on the same connection, and its
    ''' variables are passed as the originals so the rules can compare old and new values. For any
    ''' other action, the empty collection is returned.
    ''' </summary>
    Private Function ValidateMetadata() As CPLogs
        Dim oMyEx As ApiException = mCPEx.Clone
        Dim oFrame As New StackFrame
        Dim oLogs As New CPLogs
        Dim oReq As ApiRequest
        Try
            oMyEx.SetSource(oFrame)
            oFrame = Nothing
            oMyEx.SetLogs(CPLogLevelType.Summary, "validateMetadata", "")
            _oMetaData.CPConnection = mCPCon
            If _Action = CPObjectAction.Add Then
                oLogs = _oMetaData.Validate(CPEntity.Request, mCPVars, BypassMetadataCheck, _Action, "", Nothing, "")
            End If
            If _Action = CPObjectAction.Update Then
                ' Get the original request
                oReq = New ApiRequest
                oReq.CPConnection = mCPCon
                ' If the original request cannot be loaded, no rule runs and the empty log
                ' collection comes back, which ValidateMe reads as no metadata errors.
                If oReq.GetById(RequestId) = ERR_SUCCESS Then
                    oLogs = _oMetaData.Validate(CPEntity.Request, mCPVars, BypassMetadataCheck, _Action, RequestId, oReq.mCPVars, "")
                End If
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            oMyEx.WriteLogs(False)
            oMyEx.Dispose()
            oReq = Nothing
        End Try
        Return oLogs
    End Function

    ''' <summary>
    ''' Runs the pre-save checks in a fixed order and stops at the first failure with Exit Try. The
    ''' error number goes to oMyEx, and through Finally to mCPEx. Cheap text-format checks run
    ''' first, then database checks on type and project, then the required and optional id checks.
    ''' The metadata and UDF validation runs last, because it costs the most.
    ''' </summary>
    Private Function ValidateMe() As Boolean
        Dim oFrame As New StackFrame
        Dim lReturn As Boolean = True
        Dim oMyEx As ApiException = mCPEx.Clone
        Dim lErr As Integer = ERR_SUCCESS
        Try
            oMyEx.SetSource(oFrame)
            oFrame = Nothing
            oMyEx.SetLogs(CPLogLevelType.Summary, "Initial Data Validation", "")
            ' Check DataRequired
            If Len(Trim(DateRequired)) > 0 Then
                If IsDate(Trim(DateRequired)) = False Then
                    oMyEx.SetError(-390, "", False, "")
                    lErr = -390
                    lReturn = False
                    Exit Try
                End If
            End If
            'Check EstimatedHours 
            If Len(Trim(EstimatedHours)) > 0 And lReturn = True Then
                If IsNumeric(Trim(EstimatedHours)) = False Then
                    oMyEx.SetError(-391, "", False, "")
                    lErr = -391
                    lReturn = False
                    Exit Try
                End If
            End If
            ' Check ServicesCost
            If Len(Trim(ServicesCost)) > 0 And lReturn = True Then
                If IsNumeric(Trim(ServicesCost)) = False Then
                    oMyEx.SetError(-392, "", False, "")
                    lErr = -392
                    lReturn = False
                    Exit Try
                End If
            End If
            'Check ExpenseCost
            If Len(Trim(ExpenseCost)) > 0 And lReturn = True Then
                If IsNumeric(Trim(ExpenseCost)) = False Then
                    oMyEx.SetError(-393, "", False, "")
                    lErr = -393
                    lReturn = False
                    Exit Try
                End If
            End If
            ' Check ProductCost
            If Len(Trim(ProductCost)) > 0 And lReturn = True Then
                If IsNumeric(Trim(ProductCost)) = False Then
                    oMyEx.SetError(-394, "", False, "")
                    lErr = -394
                    lReturn = False
                    Exit Try
                End If
            End If

            ' When we create a child req... Fail
            If ParentRequest IsNot Nothing AndAlso RequestId = ParentRequest.Id And Len(RequestId) > 0 And lReturn = True Then
                ' The one allowed equality is both ids being _NULLGUID. For example, RequestId X
                ' with ParentRequest.Id X gives -396, but _NULLGUID on both sides passes.
                If Not (RequestId = _NULLGUID And ParentRequest.Id = _NULLGUID) Then
                    oMyEx.SetError(-396, "", False, "")
                    lErr = -396
                    lReturn = False
                    Exit Try
                End If
            End If

            ' EngagementId and RequestType
            lErr = ValidateType(Engagement.Id, RequestType.Id)
            If lErr <> ERR_SUCCESS Then
                oMyEx.SetError(lErr, "", False, "")
                lReturn = False
                Exit Try
            End If

            ' Logic to check ProjectId.
            If Project Is Nothing = False Then
                If Project.Id.Length > 0 Then
                    lErr = ValidateProject(Me.Engagement.Id, Me.Project.Id)
                    If lErr <> ERR_SUCCESS Then
                        If lErr = -14 Then
                            oMyEx.SetError(lErr, "Invalid Project.Id", False, "")
                        Else
                            oMyEx.SetError(lErr, "", False, "")
                        End If
                        lReturn = False
                        Exit Try
                    End If
                End If
            End If

            ' Check Description
            If Description Is Nothing OrElse Description.Length = 0 Then
                lErr = -1229
                oMyEx.SetError(lErr, "Invalid or missing Description.", False, "")
                lReturn = False
                Exit Try
            End If


            ' Assignment
            If Not Assignment Is Nothing AndAlso (Assignment.Id.Length > 0 AndAlso Not IsValidId(Assignment.Id, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid AssignmentId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' Category
            If Not Category Is Nothing AndAlso (Category.Id.Length > 0 And Not IsValidId(Category.Id, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid CategoryId", False, "")
                lReturn = False
                Exit Try
            End If

            ' SubCategory
            If Not SubCategory Is Nothing AndAlso (SubCategory.Id.Length > 0 And Not IsValidId(SubCategory.Id, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid SubCategoryId", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check CustomerId 
            If Customer Is Nothing OrElse Not IsValidId(Customer.Id, True) Then
                lErr = -281
                oMyEx.SetError(lErr, "Invalid or missing CustomerId", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check EngagementId
            If Engagement Is Nothing OrElse Not IsValidId(Engagement.Id, True) Then
                lErr = -61
                oMyEx.SetError(lErr, "Invalid or missing EngagementId", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check HelpdeskId
            If HelpDesk Is Nothing OrElse Not IsValidId(HelpDesk.Id, True) Then
                lErr = -1225
                oMyEx.SetError(lErr, "Invalid or missing HelpdeskId.", False, "")
                lReturn = False
                Exit Try
            End If


            ' Check InitiatorId
            If Initiator Is Nothing OrElse Not IsValidId(Initiator.Id, True) Then
                lErr = -1226
                oMyEx.SetError(lErr, "Invalid or missing InitiatorId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' ParentRequest
            If ParentRequest IsNot Nothing AndAlso (ParentRequest.Id.Length > 0 And Not IsValidId(ParentRequest.Id, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid ParentRequestId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check PriorityId
            If Priority Is Nothing OrElse (Priority.Id.Length > 0 And Not IsValidId(Priority.Id, True)) Then
                lErr = -1227
                oMyEx.SetError(lErr, "Invalid or missing PriorityId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check ProductId
            If Product Is Nothing OrElse Not IsValidId(Product.Id, True) Then
                lErr = -1228
                oMyEx.SetError(lErr, "Invalid or missing ProductId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' Check Project
            If Not Project Is Nothing AndAlso (Project.Id.Length > 0 And Not IsValidId(Project.Id, True)) Then
                oMyEx.SetError(lErr, "", False, "")
                lReturn = False
                Exit Try
            End If

            ' RequestId
            If Not RequestId Is Nothing AndAlso (RequestId.Length > 0 And Not IsValidId(RequestId, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid RequestId.", False, "")
                lReturn = False
                Exit Try
            End If

            ' ResponsibleId
            If Not Responsible Is Nothing AndAlso (Responsible.Id.Length > 0 AndAlso Not IsValidId(Responsible.Id, True)) Then
                lErr = -14
                oMyEx.SetError(lErr, "Invalid ResponsibleId.", False, "")
                lReturn = False
                Exit Try
            End If


            ' Metadata and UDF checks run only when no earlier error was recorded and the caller
            ' has not set BypassMetadataCheck to YES.
            If Not oMyEx.HasError And Not BypassMetadataCheck = CPMetadataCheck.YES Then
                ' Perform Metadata validation
                Dim octmplogs As CPLogs = Me.ValidateMetadata
                ' Each metadata log entry is copied into the exception so every failed rule is
                ' visible, and the batch is then reported under the single error -89.
                If octmplogs.Count > 0 Then
                    Dim i As Integer
                    For i = 0 To octmplogs.Count - 1
                        oMyEx.AddLog(octmplogs.Item(i))
                    Next
                    oMyEx.SetError(-89, String.Empty, False, "")
                    lReturn = False
                    Exit Try
                End If

                'Perform UDF validation
                _oLookup.CPConnection = mCPCon
                ' For an Add there is no stored request yet, so an empty id is passed. Otherwise
                ' the UDF XML is checked against the existing RequestId together with the request
                ' type.
                lErr = _oLookup.ValidateUDF(CPEntity.Request, sxmlUDF, IIf(_Action = CPObjectAction.Add, String.Empty, RequestId), RequestType.Id, BypassMetadataCheck)
                If lErr <> ERR_SUCCESS Then
                    oMyEx.SetError(lErr, "UDF validation error", True, "")
                End If
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
        End Try
        Return lReturn
    End Function
    ''' <summary>
    ''' Loads one request row with its customer and engagement names. The row is looked up by id
    ''' when sRequestId is given, and by request number otherwise. It also sets _Action to View.
    ''' When the connection is down or the query fails, an empty DataSet is returned and any
    ''' exception is recorded in mCPEx.
    ''' </summary>
    Private Function GetAllRequestData(ByVal sRequestId As String, ByVal sReqNumber As String) As DataSet
        Dim oFrame As New StackFrame
        Dim dsResult As DataSet = New DataSet
        Dim oDA As DBAccess = Nothing
        Dim myArray As ArrayList
        Dim oMyEx As ApiException = mCPEx.Clone
        ' The statement deliberately ends with "Where R." so that either "RequestId = ?" or
        ' "RequestNum = ?" can be appended. The constant PublicComment column is returned as 0 for
        ' every row.
        Dim sSql As String = "Select R.*, 0 PublicComment, C.Name CustomerName, E.Name EngagementName " &
                             "From Request R WITH (NOLOCK) INNER JOIN Customer C WITH (NOLOCK) ON " &
                             "R.CustomerId=C.CustomerId INNER JOIN Engagement E WITH (NOLOCK) ON " &
                             "R.EngagementId=E.EngagementId Where R."


        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing
            _Action = CPObjectAction.View
            If (mCPCon.Connected) Then
                ' A non-empty sRequestId takes precedence; sReqNumber is used only when the id is
                ' empty. A non-GUID id throws in New Guid and ends in the Catch.
                If (sRequestId <> String.Empty) Then
                    sSql = sSql & "RequestId = ?"
                    myArray = New ArrayList
                    myArray.Add(New CPDBParameter("@Requestid", DbType.Guid, New Guid(sRequestId)))
                    oDA = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    dsResult = oDA.ExecuteDataSet(sSql, myArray, CommandType.Text, MissingSchemaAction.Add, 0)
                Else
                    sSql = sSql & "RequestNum = ?"
                    myArray = New ArrayList
                    myArray.Add(New CPDBParameter("@RequestNum", DbType.String, sReqNumber))
                    oDA = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    dsResult = oDA.ExecuteDataSet(sSql, myArray, CommandType.Text, MissingSchemaAction.Add, 0)
                End If

            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            If Not oDA Is Nothing Then
                oDA.ReleaseObjects()
            End If
            myArray = Nothing
        End Try
        Return dsResult
    End Function

    ''' <summary>
    ''' Returns the code and description of every opportunity type not flagged deleted. It sets
    ''' _Action to View and records -25 when there is no connection. An empty DataSet is returned
    ''' when the connection is down or the query fails.
    ''' </summary>
    Private Function GetOpportunityCategories() As DataSet

        Dim oFrame As New StackFrame
        Dim dsResult As DataSet = New DataSet
        Dim oDA As DBAccess = Nothing
        Dim oMyEx As ApiException = mCPEx.Clone
        Dim sSql As String = "SELECT Code, Description " &
                             "FROM OpportunityType WITH (NOLOCK)" &
                             " WHERE Deleted=0"

        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing
            _Action = CPObjectAction.View
            If (mCPCon.Connected) Then
                oDA = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                dsResult = oDA.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
            Else
                oMyEx.SetError(-25, "No connection to the database.", True, "")
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            If Not oDA Is Nothing Then
                oDA.ReleaseObjects()
            End If
        End Try
        Return dsResult
    End Function

    ''' <summary>
    ''' Runs the workflow engine's validation for the given action on this request and turns its
    ''' numeric result into an API error code. ERR_SUCCESS is returned when validation passes or
    ''' ByPassWorkflow is set. The workflow object receives Me, so it can read the request's current
    ''' fields.
    ''' </summary>
    Private Function ValidateWorkFlow(iAction As Integer) As Integer
        Dim oWF As WorkflowAPI
        Dim lRetWF As Long = 0

        Dim oFrame As New StackFrame
        Dim oMyEx As ApiException = mCPEx.Clone
        Dim lErr As Integer = -9
        Try
            oMyEx.SetSource(oFrame)
            oFrame = Nothing
            oMyEx.SetLogs(CPLogLevelType.Detail, CStr(iAction), "iAction : ")
            If ByPassWorkflow = False Then
                oWF = New WorkflowAPI(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut.ToString)
                If iAction = CPObjectAction.Update Then
                    ' On Update, the workflow values captured earlier in _dsOrigWorkflow are
                    ' supplied so the engine can judge the transition from the old values.
                    oWF.OrigWorkflowFieldValues = _dsOrigWorkflow
                End If
                lRetWF = oWF.ValidateWorkflow(iAction, "Request", RequestId, mCPCon.AlbezoUserId, Me)
                ' On Delete, the engine's original field values are kept in _dsOrigWorkflow after
                ' validation.
                If iAction = CPObjectAction.Delete Then
                    _dsOrigWorkflow = oWF.OrigWorkflowFieldValues
                End If
                ' The result is a bit pattern, as the binary comments show: 0 is success, 1 gives
                ' -90, 3 gives -91 and 5 gives -8. Any other value, for example 7, falls to Case
                ' Else and gets -9.
                Select Case lRetWF
                    Case 0 '000 No issue and does not go on to post processing
                        lErr = ERR_SUCCESS
                        oMyEx.SetLogs(CPLogLevelType.Summary, "Successful workflow validation", "")
                        Exit Try
                    Case 1 '001 In State Def Validation
                        lErr = -90
                        oMyEx.SetError(-90, "Workflow validation error in workflow state definition", False, "")
                        Exit Try
                    Case 3 '011
                        lErr = -91
                        oMyEx.SetError(-91, "Workflow validation error no transition allowed", False, "")
                        Exit Try
                    Case 5 '101
                        lErr = -8
                        oMyEx.SetError(-8, "Connection error in Workflow validation process", False, "")
                        Exit Try
                    Case Else
                        lErr = -9
                End Select

                ' Reached only from Case Else, because every other case leaves with Exit Try; this
                ' records the generic -9 workflow error.
                oMyEx.SetError(-9, "Workflow validation error", False, "")
            Else
                ' With the workflow bypassed, no WorkflowAPI is created and validation counts as
                ' passed.
                lErr = ERR_SUCCESS
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            oWF = Nothing
        End Try
        Return lErr
    End Function

    ''' <summary>
    ''' Reports whether the current assignment may receive this request. The assignment is read as a
    ''' resource when ResourceOrQueue is True and as a queue otherwise. The query runs through
    ''' _oLookup, and the method returns True only when it yields at least one row. Any exception
    ''' leaves the result False.
    ''' </summary>
    Private Function isAssigneeAccessible() As Boolean

        Dim oMyEx As ApiException = mCPEx.Clone,
            oFrame As New StackFrame,
            dsResult As DataSet = New DataSet,
            myArray As ArrayList = New ArrayList, bReturn As Boolean = False, sSql As New StringBuilder

        Try
            _oLookup.CPConnection = mCPCon
            If ResourceOrQueue = True Then

                ' A resource qualifies through either branch of the union. It must have feature
                ' MRQ directly or through one of its roles, be a non-deleted resource of type E
                ' with a current workgroup membership, and have F_IsReqAvail return 2 for this
                ' helpdesk and project.
                With sSql
                    .Append("select r.resourceid as Id from resources r WITH (NOLOCK) ,workgroupmember w WITH (NOLOCK) , ResourceFeature rf  WITH (NOLOCK) ")
                    .Append("where w.resourceId=r.resourceId and w.historical=0 and r.deleted=0 and r.ResourceType is not null and r.ResourceType='E' ")
                    .Append("and r.ResourceId = rf.ResourceId and rf.FeatureCode is not null and rf.FeatureCode = 'MRQ' ")
                    .Append("and dbo.F_IsReqAvail(r.resourceid, null, @HelpDeskId, @ProjectId, 3)=2 and r.resourceid = @AssigneeId ")
                    .Append(" union ")
                    .Append("select r1.resourceid as Id from resources r1 WITH (NOLOCK) ,workgroupmember w1 WITH (NOLOCK) , ResourceRole rr1 WITH (NOLOCK), RoleFeature rf1  WITH (NOLOCK) ")
                    .Append("where w1.resourceId=r1.resourceId and w1.historical=0 and r1.deleted=0 and r1.ResourceType is not null and r1.ResourceType='E' ")
                    .Append("and r1.ResourceId = rr1.ResourceId and rr1.RoleId = rf1.RoleId and rf1.FeatureCode is not null and rf1.FeatureCode = 'MRQ' ")
                    .Append("and dbo.F_IsReqAvail(r1.resourceid, null, @HelpDeskId, @ProjectId, 3)=2 and r1.resourceid = @AssigneeId ")

                    myArray.Add(New CPDBParameter("@HelpDeskId", DbType.Guid, COMUtility.String2Guid(HelpDesk.Id, False)))

                    ' A project of _NULLGUID is sent as a database null rather than as a GUID
                    ' value.
                    If String.Compare(Project.Id, _NULLGUID, True) = 0 Then
                        myArray.Add(New CPDBParameter("@ProjectId", DbType.Guid, DBNull.Value))
                    Else
                        myArray.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(Project.Id, False)))
                    End If
                    myArray.Add(New CPDBParameter("@AssigneeId", DbType.Guid, COMUtility.String2Guid(Assignment.Id, False)))
                End With
            Else
                With sSql
                    ' This query uses positional placeholders, so the three parameters must be
                    ' added in the order the question marks appear: current user, helpdesk, queue.
                    .Append("select q.QueueId As Id from queue q where dbo.F_IsReqAvail(?, null, ?, q.queueid, 2)>0 and q.deleted = 0 and q.queueid = ? ")

                    myArray.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(mCPCon.AlbezoUserId, False)))
                    myArray.Add(New CPDBParameter("@HelpDeskId", DbType.Guid, COMUtility.String2Guid(HelpDesk.Id, False)))
                    myArray.Add(New CPDBParameter("@QueueId", DbType.Guid, COMUtility.String2Guid(Assignment.Id, False)))
                End With
            End If


            dsResult = _oLookup.executeDataSet(sSql.ToString, myArray, CommandType.Text)

            ' Any returned row means access; a missing table or zero rows means no access.
            If dsResult IsNot Nothing AndAlso dsResult.Tables.Count > 0 AndAlso dsResult.Tables(0).Rows.Count > 0 Then
                bReturn = True
            Else
                bReturn = False
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            If dsResult IsNot Nothing Then
                dsResult.Dispose()
                dsResult = Nothing
            End If
        End Try

        Return bReturn


    End Function

    ''' <summary>
    ''' Confirms that the project belongs to the engagement by looking for a Project row with both
    ''' ids. It returns ERR_SUCCESS when found, -14 for a malformed project id, -25 when
    ''' disconnected, and otherwise -1233.
    ''' </summary>
    Private Function ValidateProject(sEngagementId As String, sProjectId As String) As Integer
        Dim lRetVal As Integer = -1233
        Dim oFrame As New StackFrame
        Dim oMyEx As ApiException = mCPEx.Clone
        Dim oDA As DBAccess = Nothing
        Dim oDs As New DataSet
        Dim myArray As ArrayList = New ArrayList
        Dim sSql As String = String.Empty
        Try
            oMyEx.SetSource(oFrame)
            oFrame = Nothing
            If mCPCon.Connected = False Then
                lRetVal = -25
                oMyEx.SetError(-25, "No Connection to the database", True, "")
            End If
            ' The id format check reads the Project property rather than sProjectId. ValidateMe
            ' passes Me.Project.Id, so both hold the same value on that path.
            If Not IsValidId(Project.Id, False) = True Then
                lRetVal = -14
                Exit Try
            End If
            oDA = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            myArray.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sEngagementId)))
            myArray.Add(New CPDBParameter("@P2", DbType.Guid, New Guid(sProjectId)))

            sSql = "SELECT * FROM Project WITH (NOLOCK) WHERE EngagementId = ? and ProjectId = ? "
            oDs = oDA.ExecuteDataSet(sSql, myArray, CommandType.Text, MissingSchemaAction.Add, 0)
            ' The preset -1233 is replaced only when at least one matching row comes back.
            If oDs IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0 Then
                lRetVal = ERR_SUCCESS
            End If
        Catch ex As Exception
            oMyEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oMyEx, False)
            mCPEx.WriteLogs(False)
            oMyEx.Dispose()
            myArray = Nothing
            If Not oDA Is Nothing Then
                oDA.ReleaseObjects()
            End If
        End Try
        Return lRetVal
    End Function
#End Region
End Class
