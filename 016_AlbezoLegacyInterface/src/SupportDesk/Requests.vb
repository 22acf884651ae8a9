' Updates support-desk request rows and drives their approval routing through ADO commands run by
' the inherited MainExecute helpers. UpdateRequest reads the current row, writes the update,
' relinks the request's project, then records a change trace and a history entry, all under one
' TransactionHelper. ApproveRequest and RejectRequest advance or discard routing slips, and SaveKM
' creates a KM request whose routing slips come from CheckWorkflow and CreateRoutingSlip. Every
' command gets its parameters as arrays of {name, ADO type, direction, size, value}, and methods
' report failure through return values (False, Nothing, -1 or an error number) after
' RaiseErrorToEventLog.
Imports Albezo.LegacyInterface.Shared
Imports System.Runtime.InteropServices

Namespace SupportDesk
	''' <summary>
	''' Exposed to COM with an automatically generated dual interface, so clients can create it by
	''' its ProgId and call its public functions late-bound. Those functions take loosely typed
	''' Object parameters and report errors through their return values instead of raising them.
	''' </summary>
	<ClassInterface(ClassInterfaceType.AutoDual)> _
	<ComVisible(True)> _
	<Guid("b76eba04-31d7-4adc-b898-6d7e9a08d7a3")> _
	<ProgId("CPSupportDesk.Requests")> _
	Public Class Requests
		Inherits Executor

		Private Const SQL_VALUE As String = " VALUES("
		Private Const msOBJECT_NAME As String = "Albezo.SupportDesk.Requests"

#Region "Implementation of SupportDesk.Requests"
		''' <summary>
		''' Returns True once the request row, its project link, trace and history are all written.
		''' It returns False when RequestId matches no row, when the trace or history step reports a
		''' failure, or on any raised error. It returns Nothing when vParameters is empty. Each
		''' vParameters entry is indexed by DataStruct, and the code expects entry 0 to carry the
		''' resource assignment and entry 1 the queue.
		''' </summary>
		Public Function UpdateRequest(ByVal oDBConnection As Object, _
		 ByVal LanguageId As Object, ByVal LanguageCode As Object, _
		 ByVal RequestId As String, _
		 ByVal SupportDeskId As String, ByVal ProductId As Object, _
		 ByVal RequestType As String, _
		 ByVal AssignedTo As String, ByVal UpdatedById As String, _
		 ByVal RequestPriority As Object, ByVal RequestStatus As Object, _
		 ByVal bAvailable2Portal As Object, _
		 ByVal HistoryText As Object, ByVal ProjectId As Object, ByVal sHistoryId As String, ByVal sTimeStamp As Date, ByVal bProcess As String, ByVal ParamArray vParameters() As Object) As Object

			' The helper receives the value msConnectionString has before the replacement a few
			' lines below, together with the caller's connection object.
			Dim oTxnHelper As New TransactionHelper( _
			 oDBConnection:=oDBConnection, _
			 sEncryptedConnectionString:=msConnectionString)
			' The coercion runs before On Error is set, so a value that cannot convert to Boolean
			' raises straight to the caller instead of reaching L1.
			bAvailable2Portal = CBool(bAvailable2Portal)
			Dim sSQL As String
			Dim vValues As Object
			Dim oPrevRst As ADODB.Recordset
			Dim lIndex As Integer
			Dim newApprover As String
            Dim newMode As String
            Dim oldApprover As String
			Dim vSuspend As Boolean
			Dim newSuspend As Boolean
			Dim vParameterValues As Object

            newApprover = String.Empty
            oldApprover = String.Empty
            newMode = String.Empty
            Dim vResourceId As Object = Nothing
            Dim vQueueId As Object = Nothing

            Dim queIx As Integer
            Dim resIx As Integer

            On Error GoTo L1
			' A non-empty connection argument is stored in msConnectionString, which every later
			' MainExecute call on this object reads.
			If IsNotEmpty(oDBConnection) Then
				msConnectionString = CStr(oDBConnection)
			End If
			' With no extra columns nothing is read or written, and the function returns Nothing,
			' which is neither True nor False.
			If UBound(vParameters) = -1 Then
				Exit Function
			End If
			' The current values are read before anything changes. They supply the old side of the
			' trace, the previous assignment, the stored Suspend flag and the customer and
			' engagement ids used for history.
			sSQL = "SELECT Initiator, CustomerId, EngagementId, RequestType, RequestStatus, " & _
			 "RequestPriority, ResourceId, QueueId, HelpDeskId, Suspend, Product, RequestId " & _
			 "FROM Request  WITH (NOLOCK) WHERE RequestId = ?"

			vValues = New Object(0) {}

            vValues(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(RequestId)}

            '(uses MainExecute because already in a Txn)
            oTxnHelper.StartTransactionIfNotStarted()
            oPrevRst = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
            ' The recordset is detached from its connection, but its fields are still read much
            ' later for UpdateTrace and InsertRequestHistory. It is closed only at L0 or L1.
            oPrevRst.ActiveConnection = Nothing

            ' An unknown request id returns False and falls through to L0, which completes the
            ' still-open transaction without any write having been made.
            If oPrevRst.EOF Then
                UpdateRequest = False
            Else
                ' The SET clause has six fixed placeholders, then one per extra column, then the
                ' key. For entries ResourceId, QueueId and Suspend it ends "UpdatedOn = getDate(),
                ' [ResourceId] = ?,[QueueId] = ?,[Suspend] = ? WHERE RequestId = ?". Only the last
                ' column omits the trailing comma.
                sSQL = "UPDATE Request " & _
                 "SET RequestType = ?, " & _
                 "RequestPriority = ?, RequestStatus = ?, HelpDeskId = ?, " & _
                 "Product = ?, UpdatedBy = ?, UpdatedOn = getDate(), "
                For lIndex = 0 To UBound(vParameters)
                    If UBound(vParameters) = lIndex Then
                        sSQL = sSQL & QuoteColumnName(vParameters(lIndex)(DataStruct.fField)) & " = ?"
                    Else
                        sSQL = sSQL & QuoteColumnName(vParameters(lIndex)(DataStruct.fField)) & " = ?,"
                    End If
                Next lIndex
                sSQL = sSQL & " WHERE RequestId = ?"

                ' Values pass through VB2SQLString before binding. Parameters are positional, so
                ' the order of the vValues entries below must match the placeholder order above.
                RequestPriority = VB2SQLString(RequestPriority)
                RequestType = CStr(VB2SQLString(RequestType))
                RequestStatus = VB2SQLString(RequestStatus)
                SupportDeskId = CStr(VB2SQLString(SupportDeskId))
                ProductId = VB2SQLString(ProductId)
                UpdatedById = CStr(VB2SQLString(UpdatedById))

                ' Slots 0 to 5 match the six fixed placeholders in order. The extra columns start
                ' at slot 6, and RequestId is appended last for the WHERE clause.
                vValues = New Object(5) {}

                ' Don't forget to increment lIndex for your new values !!!
                vValues(0) = New Object() {"RequestType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, RequestType}
                vValues(1) = New Object() {"RequestPriority", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestPriority}
                vValues(2) = New Object() {"RequestStatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, RequestStatus}
                vValues(3) = New Object() {"HelpDeskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, SupportDeskId}
                vValues(4) = New Object() {"ProductId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ProductId}
                vValues(5) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, UpdatedById}

				' Scans the extra columns by field name. Suspend supplies the new flag for the
				' trace. The positions of ResourceId and QueueId are kept so their bound values
				' can be replaced later, and a column that is absent leaves its index at 0.
				For lIndex = 0 To UBound(vParameters)
                    If vParameters(lIndex)(DataStruct.fField) = "Suspend" Then
                        vSuspend = vParameters(lIndex)(DataStruct.fData)
                    End If
                    If vParameters(lIndex)(DataStruct.fField) = "ResourceId" Then
                        vResourceId = VB2SQLString(vParameters(lIndex)(DataStruct.fData))
                        resIx = lIndex
                    End If
                    If vParameters(lIndex)(DataStruct.fField) = "QueueId" Then
                        vQueueId = VB2SQLString(vParameters(lIndex)(DataStruct.fData))
                        queIx = lIndex
                    End If
                Next

				' The converted entries are copied to slot 6 + i, the same order in which their
				' column placeholders were written. With three entries, lIndex is 2, the array
				' grows to nine slots and slots 6 to 8 are filled.
				vParameterValues = ASPParmTOADOParm(vParameters)
				lIndex = UBound(vParameterValues)
				If lIndex >= 0 Then
					ReDim Preserve vValues(6 + lIndex)
					For lIndex = 0 To UBound(vParameterValues)
						vValues(6 + lIndex) = vParameterValues(lIndex)
					Next
				End If

                ' The previous assignment prefers the stored resource, then the stored queue, and
                ' otherwise becomes the literal "not assigned". This lets UpdateTrace compare it
                ' as text with the new assignment.
                If IsNotEmpty(oPrevRst.Fields.Item("ResourceId").Value) Then
                    oldApprover = oPrevRst.Fields.Item("ResourceId").Value
                ElseIf IsNotEmpty(oPrevRst.Fields.Item("QueueId").Value) Then
                    oldApprover = oPrevRst.Fields.Item("QueueId").Value
                Else
                    oldApprover = "not assigned"
                End If

                ' Despite its name, newSuspend holds the stored value and is passed as OldSuspend.
                ' A null column counts as not suspended.
                If IsDBNull(oPrevRst.Fields.Item("Suspend").Value) Then
                    newSuspend = False
                Else
                    newSuspend = oPrevRst.Fields.Item("Suspend").Value
                End If

                ' The new mode is "ass" when entry 0 has data and "que" when only entry 1 does;
                ' otherwise it is "none" with "not assigned". When the request was unassigned and
                ' stays so, both sides read "not assigned" and UpdateTrace writes no assignment
                ' line.
                If IsNotEmpty(vParameters(0)(DataStruct.fData)) Then
                    newMode = "ass"
                    newApprover = vParameters(0)(DataStruct.fData)
                ElseIf IsNotEmpty(vParameters(1)(DataStruct.fData)) Then
                    newMode = "que"
                    newApprover = vParameters(1)(DataStruct.fData)
                Else
                    newMode = "none"

                    newApprover = "not assigned"
                End If

                If vQueueId Is Nothing OrElse vQueueId.ToString.Trim = String.Empty Then
                    If vResourceId Is Nothing AndAlso vResourceId.ToString.Trim = String.Empty Then
                        RaiseErrorToEventLog(True)
                        UpdateRequest = False
                        GoTo L0
                    End If
                End If

                Dim vLastSubscript As Integer
                    'Expand array to include RequestId
                        vLastSubscript = UBound(vValues)
                        ' RequestId takes the final slot because the WHERE placeholder is the last
                        ' "?" in the statement.
                        ReDim Preserve vValues(vLastSubscript + 1)

                        vValues(vLastSubscript + 1) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, _
                         ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(RequestId)}

                        ''`WHEN UPDATE REQUEST IS Cancelled clear ResourceId field
                        If UCase(RequestStatus) = "CLO" Or (UCase(RequestStatus) = "CAN" And bProcess = "0") Then
                            ' For a closed request, or a cancelled one when bProcess is "0", the
                            ' values bound to the ResourceId and QueueId columns become DBNull, so
                            ' the UPDATE clears both assignments. Each index is offset by 6
                            ' because the extra columns follow the six fixed parameters, so a
                            ' column missing from vParameters makes slot 6 the one replaced.
                            vValues(6 + resIx) = New Object() {"lResourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, DBNull.Value}
                            vValues(6 + queIx) = New Object() {"lResourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, DBNull.Value}
                        End If

                    oTxnHelper.StartTransactionIfNotStarted()
                    ' The UPDATE runs before the entity, trace and history steps, inside the same
                    ' oTxnHelper. Raised errors reach L1, which aborts. A failure returned as a
                    ' value (a numeric trace or a history result above 0) aborts and goes through L0.
                    MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

                    'Work-around for lack of assignAll code
                    Dim userSql As String = String.Empty

                    Dim oRs1 As ADODB.Recordset
                    Dim strProjectName As String = String.Empty
                    Dim strProjectId As String = String.Empty
                    ' This flag becomes bProjChg for UpdateTrace. It is set when the project link
                    ' is removed, when the project id differs from the linked one, or when a
                    ' project is linked for the first time.
                    Dim blnToCreateReqEntity As Boolean = False
                    Dim strProjectSelectSQL As String = String.Empty


                    ' The request's project link is the RequestEntity row with type "P" and action
                    ' "R". Its EntityId is compared with the ProjectId argument.
                    userSql = "Select EntityId from RequestEntity  WITH (NOLOCK) where Requestid =? and RequestEntitytype=? and action=? "

                    oTxnHelper.StartTransactionIfNotStarted()

                    oRs1 = MainExecute(oTxnHelper, msConnectionString, True, userSql, _
                                      New Object() {New Object() { _
                                                        New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, RequestId}, _
                                                        New Object() {"type", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "P"}, _
                                                        New Object() {"Action", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "R"}}})

                    ' Three outcomes follow. An existing link with no ProjectId is a removal, and
                    ' a differing ProjectId is a change whose new name is fetched. No link with a
                    ' ProjectId is a first link, also with the name fetched.
                    If Not oRs1.EOF Then
                        strProjectId = CStr(oRs1.Fields.Item("EntityId").Value)

                        If IsDBNull(ProjectId) OrElse Len(ProjectId) = 0 Then ''Should never be in here, because SupportDesk FLYO always sends a project
                            'Remove proj entity from requestentity 
                            blnToCreateReqEntity = True
                        Else
                            If ProjectId <> strProjectId Then
                                blnToCreateReqEntity = True

                                strProjectSelectSQL = "Select Name from Project WITH (NOLOCK)  where ProjectId = ?"

                                oTxnHelper.StartTransactionIfNotStarted()

                                ' The lookup recordset is closed before oRs1 is reused for the
                                ' project-name query, and whichever recordset it holds last is
                                ' closed after the branches.
                                oRs1.Close()
                                oRs1 = MainExecute(oTxnHelper, msConnectionString, True, strProjectSelectSQL, _
                                                 New Object() {New Object() {New Object() {"Projectid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ProjectId}}})

                                If Not oRs1.EOF Then
                                    strProjectName = CStr(oRs1.Fields.Item("Name").Value)
                                End If

                            End If
                        End If
                    Else
                        'Insert a proj entity into requestentity if the proj is not there
                        If IsNotEmpty(ProjectId) Then ''Mostly this incident creation point
                            blnToCreateReqEntity = True

                            strProjectSelectSQL = "Select Name from Project WITH (NOLOCK)  where ProjectId = ?"

                            oTxnHelper.StartTransactionIfNotStarted()

                            oRs1.Close()
                            oRs1 = MainExecute(oTxnHelper, msConnectionString, True, strProjectSelectSQL, _
                                             New Object() {New Object() {New Object() {"Projectid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ProjectId}}})

                            If Not oRs1.EOF Then
                                strProjectName = CStr(oRs1.Fields.Item("Name").Value)
                            End If


                        End If
                    End If


                    oRs1.Close()

                    ' The link is always deleted and then re-added below when a ProjectId is
                    ' present. An unchanged project is therefore rewritten, and a removed one
                    ' simply ends with no link.
                    userSql = "Delete from RequestEntity where Requestid = ? and RequestEntitytype = ? and action = ? "

                    oTxnHelper.StartTransactionIfNotStarted()

                    MainExecute(oTxnHelper, msConnectionString, True, userSql, _
                                      New Object() {New Object() { _
                                                        New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, RequestId}, _
                                                        New Object() {"type", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "P"}, _
                                                        New Object() {"Action", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "R"}}})


                    'Per Workaround, run AddRequestEntity for the path of least resistance
                    ' pass param Project if to create out of the above 
                    ' then pass the parameter of projectname and createdonDate(for the activity log)

                    If IsNotEmpty(ProjectId) Then ''Mostly this incident creation point

                        oTxnHelper.StartTransactionIfNotStarted()

                        ' The new link is written through the AddRequestEntity stored procedure,
                        ' with the same type and action values the lookup and delete use.
                        MainExecuteSP(oTxnHelper, msConnectionString, True, "AddRequestEntity", _
                                    New Object() {New Object() { _
                                                        New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, RequestId}, _
                                                        New Object() {"type", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "P"}, _
                                                        New Object() {"Entity", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ProjectId}, _
                                                        New Object() {"Action", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "R"}}})
                    End If


                    'Record the action in the change log

                    oTxnHelper.StartTransactionIfNotStarted()

                    ' UpdateTrace returns the trace text on success and a numeric error code on
                    ' failure. That is why the result is tested with IsNumeric rather than against
                    ' a particular value.
                    vValues = UpdateTrace(
                     txHelper:=oTxnHelper,
                     vLanguageId:=LanguageId, vLanguageCode:=LanguageCode, _
                     RequestId:=RequestId, _
                     CustomerId:=CStr(oPrevRst.Fields.Item("CustomerId").Value), _
                     EngagementId:=CStr(oPrevRst.Fields.Item("EngagementId").Value), _
                     OldStatus:=oPrevRst.Fields.Item("RequestStatus").Value, CurStatus:=RequestStatus, _
                     PrevPriority:=oPrevRst.Fields.Item("RequestPriority").Value, CurPriority:=RequestPriority, _
                     PrevInitId:=CStr(oPrevRst.Fields.Item("Initiator").Value), CurInitId:=UpdatedById, _
                     OldRequestType:=CStr(oPrevRst.Fields.Item("RequestType").Value), CurRequestType:=RequestType, _
                     AssignmentType:=newMode, _
                     OldAssignmentId:=oldApprover, _
                     CurAssignmentId:=newApprover, _
                       OldHelpDeskId:=CStr(oPrevRst.Fields.Item("HelpDeskId").Value), CurHelpDeskId:=SupportDeskId, _
                     OldSuspend:=newSuspend, CurSuspend:=vSuspend, _
                     bProjChg:=blnToCreateReqEntity, _
                     ProjName:=strProjectName)

                    If IsNumeric(vValues) Then
                        oTxnHelper.AbortTransactionIfActive()
                        UpdateRequest = False
                    Else
                        ' Insert a Request History
                        oTxnHelper.StartTransactionIfNotStarted()
                        ' The trace text becomes the history Trace and HistoryText the Details
                        ' column. The result is 0 on success, Nothing when both texts are empty,
                        ' or an error number, so only a value above 0 aborts.
                        vValues = InsertRequestHistory(oTxnHelper, RequestId, _
                         CStr(oPrevRst.Fields.Item("CustomerId").Value), _
                         CStr(oPrevRst.Fields.Item("EngagementId").Value), vValues, _
                         bAvailable2Portal, HistoryText, _
                         UpdatedById, RequestStatus, sHistoryId, sTimeStamp)
                        If vValues > 0 Then
                            oTxnHelper.AbortTransactionIfActive()
                            UpdateRequest = False
                        Else
                            UpdateRequest = True
                        End If
                    End If
            End If
L0:
			' Every exit after the parameter check passes through here, including the aborted
			' paths, so completion is requested even when an abort has already run.
			oTxnHelper.CompleteTransactionIfActive()
			If oPrevRst IsNot Nothing Then oPrevRst.Close()
			oPrevRst = Nothing
            Exit Function
L1:
            ' The recordset may be open, closed or never assigned when an error is raised,
            ' depending on how far the function got.
            If oPrevRst IsNot Nothing Then
                If oPrevRst.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oPrevRst.Close()
                End If
                oPrevRst = Nothing
            End If
            oTxnHelper.AbortTransactionIfActive()
			UpdateRequest = False
			RaiseErrorToEventLog(True)
			GoTo L0
		End Function

		''' <summary>
		''' Inserts a KMRequest row under a new id with the status, attachment, one column per
		''' vParameters entry and the creator, then returns that id. It returns Nothing on any
		''' failure, and also when vParameters is empty. Unless the status is "clo", a matching
		''' workflow changes the stored status to "pen" and its rows become routing slips keyed by
		''' the new id.
		''' </summary>
		Public Function SaveKM(ByVal KMItemCreator As Object, _
			 ByVal CreatedById As Object, ByVal AttachmentId As Object, _
			 ByVal RequestStatus As Object, _
			 ByVal WorkflowType As Object, _
			 ByVal ParamArray vParameters() As Object) As Object
			'clone of the saveRequest Function
			'we are only inserting into kmRequest and routingslip table
			Dim oTxnHelper As New TransactionHelper( _
			 oDBConnection:="", _
			 sEncryptedConnectionString:=msConnectionString)
			Dim oPrevRst As ADODB.Recordset = Nothing
			Dim sSQL As String
			Dim sSupportDeskId As String = String.Empty
			Dim sCustomerId As String = String.Empty
			Dim sEngagementId As String = String.Empty
			Dim sProductId As String = String.Empty
			Dim vValues As Object = Nothing
			Dim vParameterValues As Object = Nothing
			Dim newStatus As String = RequestStatus

			On Error GoTo L1
			If UBound(vParameters) = -1 Then
				Exit Function
			End If
			' The test is case-sensitive against "clo". CheckWorkflow takes RequestStatus ByRef,
			' so this local copy becomes "pen" when a workflow is found, and that is the status
			' inserted below.
			If RequestStatus <> "clo" Then
				oPrevRst = CheckWorkflow(WorkflowType, RequestStatus, sSupportDeskId)
			End If

			' The column list starts with three fixed columns, adds one bracketed column per
			' entry, and ends with CreatedOn and CreatedBy. With two entries the values read
			' "?,?,?,?,?, GetDate(), ?", which is six placeholders for six bound values.
			sSQL = "INSERT INTO KMRequest(KMRequestId, RequestStatus, AttachmentId, "
			Dim lSub1 As Integer
			Dim sValues As String = "?,?,?,"
			For lSub1 = 0 To UBound(vParameters)
				sSQL = sSQL & QuoteColumnName(vParameters(lSub1)(DataStruct.fField)) & ","
				sValues = sValues & "?,"
			Next lSub1

			sSQL = sSQL & "CreatedOn, CreatedBy) VALUES(" & sValues & " GetDate(), ?)"

			' The same id is the KMRequest key, the return value and the RoutingSlipId of every
			' slip CreateRoutingSlip writes.
			Dim KMRequestId As String = GetUniqueId()
			vValues = New Object(2) {}
			vValues(0) = New Object() {"KMRequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, KMRequestId}
			vValues(1) = New Object() {"RequestStatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, VB2SQLString(RequestStatus)}
			vValues(2) = New Object() {"AttachmentId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(AttachmentId)}

			vParameterValues = ASPParmTOADOParm(vParameters)
			Dim lParmIndex As Integer = UBound(vParameterValues)
			' Two entries give lParmIndex 1, so the array grows to slots 0 to 5: three fixed, two
			' converted, and CreatedBy last to match the final placeholder.
			ReDim Preserve vValues(3 + lParmIndex + 1)
			For lSub1 = 0 To lParmIndex
				vValues(3 + lSub1) = vParameterValues(lSub1)
			Next lSub1
			vValues(3 + lParmIndex + 1) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CreatedById}
			MainExecute(oTxnHelper.StartTransactionIfNotStarted(), msConnectionString, True, sSQL, vValues)
			'Insert Times into RoutingSlip table
			If Not oPrevRst Is Nothing Then
				If Not oPrevRst.EOF Then
					' CreateRoutingSlip returns 0 when at least one slip was written, -1 when none
					' was, or an error number. Any non-zero result aborts this helper's
					' transaction and returns Nothing instead of the id.
					If CreateRoutingSlip(oPrevRst, KMRequestId, sCustomerId, sEngagementId, sSupportDeskId, sProductId, KMItemCreator, WorkflowType, DBNull.Value) <> 0 Then
						SaveKM = Nothing
						oTxnHelper.AbortTransactionIfActive()
						GoTo L0
					End If
				End If
			End If
			SaveKM = KMRequestId
L0:
			oTxnHelper.CompleteTransactionIfActive()
			If oPrevRst IsNot Nothing AndAlso oPrevRst.State = ADODB.ObjectStateEnum.adStateOpen Then oPrevRst.Close()
			oPrevRst = Nothing
			Exit Function
L1:
			If Not oPrevRst Is Nothing Then
				If oPrevRst.State = ADODB.ObjectStateEnum.adStateOpen Then oPrevRst.Close()
				oPrevRst = Nothing
			End If
			SaveKM = Nothing
			oTxnHelper.AbortTransactionIfActive()
			RaiseErrorToEventLog(True)
			GoTo L0
		End Function
#End Region

#Region "Private Functions"
		''' <summary>
		''' Wraps a column name in brackets and doubles any closing bracket, so "a]b" becomes
		''' "[a]]b]". This keeps caller-supplied names inside one identifier.
		''' </summary>
		Private Shared Function QuoteColumnName(ByVal vName As Object) As String
			Return "[" & CStr(vName).Replace("]", "]]") & "]"
		End Function

		''' <summary>
		''' Returns the workflow rows for a workflow type, ordered so that shorter Dependent values
		''' come first. It tries rows bound to the help desk first and falls back to rows whose
		''' HelpDeskId is null. When any row exists it sets the caller's RequestStatus to "pen". On
		''' error it returns Nothing.
		''' </summary>
		Private Function CheckWorkflow(ByVal RequestType As Object, ByRef RequestStatus As Object, ByVal SupportDeskId As Object) As ADODB.Recordset
			Dim rst As ADODB.Recordset
			Dim sSQL As String
			Dim vParameters As Object
			On Error GoTo L0

			sSQL = "SELECT Sequence, ParticipantType, ParticipantId, " & _
			 "ParticipantCode, Dependent " & _
			 "FROM Workflow  WITH (NOLOCK) WHERE WorkflowType = ? " & _
			 "and HelpDeskId = ? " & _
			 "ORDER BY len(Dependent), Dependent"
			vParameters = New Object(1) {}
			vParameters(0) = New Object() {"workflowType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, VB2SQLString(RequestType)}
			vParameters(1) = New Object() {"helpdeskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(SupportDeskId)}

			rst = MainExecute(msConnectionString, msConnectionString, True, sSQL, vParameters)
			' The fallback runs only when the help-desk-specific query reports no rows, so a help
			' desk's own workflow always takes precedence over the shared one.
			If rst.RecordCount = 0 Then
				'Null Workflow (RequestType)
				sSQL = "SELECT Sequence, ParticipantType, ParticipantId, " & _
				 "ParticipantCode, Dependent " & _
				 "FROM Workflow WITH (NOLOCK)  " & _
				 "WHERE WorkflowType = ? " & _
				 "and HelpDeskId is Null " & _
				 "ORDER BY len(Dependent), Dependent"
				vParameters = New Object(0) {}
				vParameters(0) = New Object() {"workflowType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, VB2SQLString(RequestType)}

				rst = MainExecute(msConnectionString, msConnectionString, True, sSQL, vParameters)
			End If
			' The recordset is returned open and positioned on its first row, which is how
			' CreateRoutingSlip expects to consume it.
			If Not rst.EOF Then
				RequestStatus = "pen"
			End If
			CheckWorkflow = rst
			Exit Function
L0:
			If Not rst Is Nothing Then
				If rst.State = ADODB.ObjectStateEnum.adStateOpen Then
					rst.Close()
				End If
				rst = Nothing
			End If
            RaiseErrorToEventLog(True)
			CheckWorkflow = Nothing
			Exit Function
		End Function

		''' <summary>
		''' Resolves a participant code to one resource id. It returns the first column of the first
		''' row, Nothing when no row matches or the code is not recognised, and Err.Number when a
		''' query fails.
		''' </summary>
		Private Function FindParticipantId( _
		ByVal oDBConnection As Object, ByVal ParticipantCode As String, _
		 ByVal CustomerId As String, ByVal EngagementId As Object, _
		 ByVal ProductId As Object, ByVal SupportDeskId As Object, _
		 ByVal InitiatorId As Object, _
		 ByVal ProjectId As Object) As Object

			Dim aParams(0) As Object
			Dim rst As ADODB.Recordset = Nothing
			Dim sSQL As String = String.Empty

			On Error GoTo L23
			' Each case joins WorkgroupMember with Historical = 0, so only a current member is
			' returned. "2LA" follows ReportsTo twice, from the resource to its manager and then
			' to that manager's ReportsTo. An unmatched code leaves sSQL empty and runs no query.
			Select Case ParticipantCode
				Case "AM"
					sSQL = "SELECT c.AccountManagerId FROM Customer c  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON c.AccountManagerId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE c.CustomerId = ? AND c.Deleted = 0"
					aParams(0) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CustomerId}
				Case "EM"
					sSQL = "SELECT e.BillingManagerId FROM Engagement e  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON e.BillingManagerId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE e.EngagementId = ? AND e.Deleted = 0"
					aParams(0) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, EngagementId}
				Case "PM"
					sSQL = "SELECT p.ProductManager FROM Product p  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON p.ProductManager = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE p.ProductId = ? AND p.Deleted = 0"
					aParams(0) = New Object() {"ProductId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ProductId}
				Case "HDM"
					sSQL = "SELECT h.HelpDeskMgr FROM HelpDesk h  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON h.HelpDeskMgr = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE h.HelpDeskId = ? AND h.Deleted = 0"
					aParams(0) = New Object() {"HelpDeskId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, SupportDeskId}
				Case "EA"
					sSQL = "SELECT ra.ExpenseApproverId FROM ResourceApproval ra  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON ra.ExpenseApproverId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE ra.ResourceId = ?"
					aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, InitiatorId}
				Case "TA"
					sSQL = "SELECT ra.TimeApproverId FROM ResourceApproval ra  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON ra.TimeApproverId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE ra.ResourceId = ?"
					aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, InitiatorId}
				Case "EEA"
					sSQL = "SELECT e.ExpenseApproverId FROM Engagement e  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON e.ExpenseApproverId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE e.EngagementId = ? AND e.Deleted = 0"
					aParams(0) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, EngagementId}
				Case "CKM"
					sSQL = "SELECT km.CreatedBy FROM KMAttachment km  WITH (NOLOCK) " & _
						   "JOIN WorkgroupMember wm  WITH (NOLOCK) ON km.CreatedBy = wm.ResourceId AND wm.Historical = 0 " & _
						   "WHERE km.CreatedBy = ?"
					aParams(0) = New Object() {"AttachmentId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, InitiatorId}
				Case "PJM"
					sSQL = "SELECT mm.ResourceID FROM ManageMember mm  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON mm.ResourceId = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE mm.ProjectId = ?"
					aParams(0) = New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ProjectId}
				Case "1LA"
					sSQL = "SELECT r.ReportsTo FROM Resources r  WITH (NOLOCK) " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON r.ReportsTo = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE r.ResourceID = ?"
					aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, InitiatorId}
				Case "2LA"
					sSQL = "SELECT r2.ReportsTo FROM Resources r1  WITH (NOLOCK) " & _
					 "JOIN Resources r2  WITH (NOLOCK) on r1.ReportsTo = r2.ResourceId " & _
					 "JOIN WorkgroupMember wm  WITH (NOLOCK) ON r2.ReportsTo = wm.ResourceId AND wm.Historical = 0 " & _
					 "WHERE r1.ResourceID = ?"
					aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, InitiatorId}
			End Select
			If Len(sSQL) > 0 Then
				' oDBConnection here is whatever CreateRoutingSlip passes from
				' StartTransactionIfNotStarted, so the lookup runs alongside that helper's writes.
				rst = MainExecute(oDBConnection, msConnectionString, True, sSQL, aParams)
				If Not rst.EOF Then
					FindParticipantId = rst.Fields(0).Value
				End If
				rst.Close()
			End If
			rst = Nothing
			Exit Function

L23:
			If Not rst Is Nothing Then
				If rst.State = ADODB.ObjectStateEnum.adStateOpen Then
					rst.Close()
				End If
				rst = Nothing
			End If
			' The numeric error code is what CreateRoutingSlip's IsNumeric test rejects, so a
			' failed lookup produces no slip instead of stopping the loop.
			FindParticipantId = Err.Number
			rst = Nothing
		End Function

		''' <summary>
		''' Rebuilds the routing slips for a request from a workflow recordset. It deletes the
		''' existing slips, then walks the rows, resolves each participant and inserts one pending
		''' slip per distinct participant. It returns 0 when at least one slip was written, -1 when
		''' none was, or an error number.
		''' </summary>
		Private Function CreateRoutingSlip(ByVal mRst As ADODB.Recordset, _
		ByVal RequestId As Object, ByVal CustomerId As Object, ByVal EngagementId As Object, _
		ByVal SupportDeskId As Object, ByVal ProductId As Object, _
		ByVal Initiator As Object, ByVal RequestType As Object, ByVal ProjectId As Object) As Object

			Dim oTxnHelper As New TransactionHelper( _
			 oDBConnection:="", _
			 sEncryptedConnectionString:=msConnectionString)
            Dim sSQL As String
			Dim vValues As Object = Nothing
			Dim bAvailable As Boolean
			Dim sStatus As String
			Dim vSubmitter As Object = Nothing
			Dim bFirstAvailable As Object = Nothing
            Dim DepDictionary As Object = Nothing
			Dim vSubmitterDictionary As Object = Nothing

			' The dictionary records each participant already given a slip, so the same person is
			' inserted only once even when several workflow rows resolve to them.
			vSubmitterDictionary = CreateObject("caprock.dictionary")
			bFirstAvailable = True
            ' Seeded from the first row before On Error is set. An empty recordset therefore
            ' raises to the caller here instead of reaching L1.
            DepDictionary = Trim(mRst.Fields.Item("Dependent").Value)
            On Error GoTo L1
            ''''Delete all the previously inserted routingslips for this request and then insert again
            'the latest routingslips
            sSQL = "Delete RoutingSlip where RoutingSlipId = ?"
            vValues = New Object(0) {}
            vValues(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestId}
            MainExecute(oTxnHelper.StartTransactionIfNotStarted(), msConnectionString, True, sSQL, vValues)

            Dim tmpRst As ADODB.Recordset

            While Not mRst.EOF
                ' An unrecognised participant type leaves vSubmitter as it was for the previous
                ' row. The checks below always reject that value, because it was either added
                ' already or refused already.
                Select Case UCase(mRst.Fields.Item("ParticipantType").Value)
                    Case "SDR"
                        'Need to get the SDR id
                        vSubmitter = FindParticipantId(oTxnHelper.StartTransactionIfNotStarted(), mRst.Fields.Item("ParticipantCode").Value, _
                         CustomerId, EngagementId, ProductId, SupportDeskId, Initiator, ProjectId)

                    Case "UDR"
                        vSubmitter = mRst.Fields.Item("ParticipantId").Value

                    ' A fixed resource id gets a slip only while it is a current workgroup member;
                    ' otherwise it is replaced by DBNull and skipped.
                    Case "RES"
                        'Validate that the resource is current
                        sSQL = "SELECT 1 FROM WorkgroupMember  WITH (NOLOCK) " & _
                         "WHERE Historical = 0x0 " & _
                         "AND ResourceId = ?"
                        vValues = New Object(0) {}
                        vValues(0) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(mRst.Fields.Item("ParticipantId").Value)}

                        tmpRst = MainExecute(oTxnHelper.StartTransactionIfNotStarted(), msConnectionString, True, sSQL, vValues)
                        If Not tmpRst.EOF Then
                            vSubmitter = mRst.Fields.Item("ParticipantId").Value
                            tmpRst.Close()
                        Else
                            vSubmitter = DBNull.Value
                            tmpRst.Close()
                        End If
                End Select
                bAvailable = False
                ' The row is skipped when the participant is missing, null, numeric (the error
                ' code from FindParticipantId), the one excluded id literal, or already in the
                ' dictionary.
                If Not (IsNothing(vSubmitter) OrElse IsDBNull(vSubmitter) OrElse IsNumeric(vSubmitter) OrElse vSubmitter = "{00000000-0000-0000-0000-000000000000}") AndAlso Not vSubmitterDictionary.Exists(vSubmitter.ToString) Then
                    vSubmitterDictionary.Add(vSubmitter.ToString, vSubmitter.ToString)
                    ' A slip is available when no slip has been written yet or when its Dependent
                    ' matches the first written slip's group. With rows ordered A, A, B, both A
                    ' slips are available and B waits until ApproveRequest opens it.
                    If Not (DepDictionary <> Trim(mRst.Fields.Item("Dependent").Value) And Not bFirstAvailable) Then
                        bAvailable = True
                        bFirstAvailable = False
                        DepDictionary = Trim(mRst.Fields.Item("Dependent").Value)
                    End If
                    sStatus = "pen"
                    ' Create a new routing slip record
                    sSQL = "INSERT INTO RoutingSlip " & _
                     "(RoutingSlipId, WorkflowType, Sequence, " & _
                     "ParticipantId, AvailableForApproval, " & _
                     "ApprovalStatus, ApprovalStatusDate, " & _
                     "Dependent) " & _
                     "values (?,?,?,?,?,?,?,?)"
                    ' Every slip starts as "pen" with no status date. Sequence and Dependent are
                    ' copied from the workflow row, and the request id fills RoutingSlipId.
                    vValues = New Object(7) {}
                    vValues(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestId}
                    vValues(1) = New Object() {"WorkflowType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, VB2SQLString(RequestType)}
                    vValues(2) = New Object() {"Sequence", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, mRst.Fields.Item("Sequence").Value}
                    vValues(3) = New Object() {"ParticipantId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(CStr(vSubmitter))}
                    vValues(4) = New Object() {"AvailableForApproval", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, 1, bAvailable}
                    vValues(5) = New Object() {"ApprovalStatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sStatus}
                    vValues(6) = New Object() {"ApprovalStatusDate", ADODB.DataTypeEnum.adDBDate, ADODB.ParameterDirectionEnum.adParamInput, 8, DBNull.Value}
                    vValues(7) = New Object() {"Dependent", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 100, VB2SQLString(mRst.Fields.Item("Dependent").Value)}

                    MainExecute(oTxnHelper.StartTransactionIfNotStarted(), msConnectionString, True, sSQL, vValues)
                End If
                mRst.MoveNext()
            End While

            ' bFirstAvailable is still True only when no slip was inserted, which the caller reads
            ' through the -1 result as a failure.
            If bFirstAvailable Then
                CreateRoutingSlip = -1
            Else
                CreateRoutingSlip = 0
            End If

L0:
            oTxnHelper.CompleteTransactionIfActive()
            Exit Function

L1:
            ' tmpRst is assigned only for "RES" rows, so it may still be Nothing when an error is
            ' raised.
            If Not tmpRst Is Nothing Then
                If tmpRst.State = ADODB.ObjectStateEnum.adStateOpen Then
                    tmpRst.Close()
                End If
                tmpRst = Nothing
            End If

            oTxnHelper.AbortTransactionIfActive()
            RaiseErrorToEventLog(True)
            CreateRoutingSlip = Err.Number
            GoTo L0
        End Function

		''' <summary>
		''' Writes one RequestHistory row and returns 0. It returns Nothing without writing when
		''' both texts are empty, and Err.Number on failure. HistoryDate carries the text stored in
		''' the Details column, and all writes go through the caller's txHelper.
		''' </summary>
		Private Function InsertRequestHistory(ByVal txHelper As TransactionHelper, _
		 ByVal RequestId As String, ByVal CustomerId As String, _
		 ByVal EngagementId As String, ByVal TraceMsg As String, _
		 ByVal bAvailable2Portal As Object, ByVal HistoryDate As Object, _
		 ByVal ResourceId As String, ByVal RequestStatus As Object, _
		 Optional ByVal sHistoryId As String = "", Optional ByVal sTimeStamp As Date = #12:00:00 AM#) As Object
			bAvailable2Portal = CBool(bAvailable2Portal)
			Dim sSQL As String = String.Empty
			Dim aParams(9) As Object
			Dim sRequestHistoryId As String

			On Error GoTo L0
			' History does not accept empty string
			If Not IsNotEmpty(TraceMsg) AndAlso Not IsNotEmpty(HistoryDate) Then
				Return Nothing
			End If
			' A supplied id is reused so that callers can know the history key in advance;
			' otherwise a new unique id is generated.
			If IsDBNull(sHistoryId) Or Len(sHistoryId) = 0 Then
				sRequestHistoryId = GetUniqueId()
			Else
				sRequestHistoryId = sHistoryId
			End If
			' The optional default equals Date.MinValue, so an omitted timestamp becomes the
			' current local time.
			If sTimeStamp = Date.MinValue Then
				sTimeStamp = Now
			End If
			sSQL = "INSERT INTO RequestHistory " & _
			 "(RequestId, CustomerId, EngagementId, " & _
			 "RequestHistoryId, Trace, PublicComment, Details, " & _
			 "CreatedOn, CreatedBy, Status) " & _
			 "VALUES (?,?,?,?,?,?,?,?,?, ?)"
			' Null details are sent as an empty string so that Len gives a valid parameter size.
			If IsDBNull(HistoryDate) Or IsNothing(HistoryDate) Then
				HistoryDate = ""

			End If

            aParams(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestId}
            aParams(1) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CustomerId}
            aParams(2) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, EngagementId}
            aParams(3) = New Object() {"RequestHistoryId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, sRequestHistoryId}
            aParams(4) = New Object() {"Trace", VariantType.String, ADODB.ParameterDirectionEnum.adParamInput, Len(TraceMsg), TraceMsg}
            ' The portal flag is stored as 1 or 0 according to the Boolean coerced at the top of
            ' the function.
            aParams(5) = New Object() {"PublicComment", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, IIf(bAvailable2Portal, 1, 0)}
            aParams(6) = New Object() {"Details", VariantType.String, ADODB.ParameterDirectionEnum.adParamInput, Len(HistoryDate), HistoryDate}
            aParams(7) = New Object() {"CreatedOn", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, sTimeStamp}
            aParams(8) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ResourceId}
            aParams(9) = New Object() {"Status", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, RequestStatus}

            txHelper.StartTransactionIfNotStarted()
            MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
            Return 0
L0:
            RaiseErrorToEventLog(True)
            Return Err.Number
        End Function

		''' <summary>
		''' Ensures a RequestAssignment row exists for the request and resource. It returns 0 after
		''' inserting one, 1 when one already existed, and Err.Number on failure. Callers treat only
		''' values above 1 as errors.
		''' </summary>
		Private Function UpdateRequestAssignment(ByVal txHelper As TransactionHelper, ByVal RequestId As String, ByVal CustomerId As String, ByVal EngagementId As String, ByVal ResourceId As String) As Object
			Dim sSQL As String = String.Empty
			Dim aParams As Object = Nothing
			Dim rsRequestAssignment As ADODB.Recordset = Nothing
			On Error GoTo L0

			sSQL = "SELECT ResourceAssignmentId from RequestAssignment " & _
			 "WITH (NOLOCK) WHERE RequestId = ? AND ResourceAssignmentId = ?"
			aParams = New Object(1) {}

			aParams(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestId}
			aParams(1) = New Object() {"ResourceAssignmentId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ResourceId}

			rsRequestAssignment = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
			If rsRequestAssignment.EOF Then
				rsRequestAssignment.Close()
				sSQL = "INSERT INTO RequestAssignment" & _
				 "(RequestId, CustomerId, EngagementId, ResourceAssignmentId, ResourceId, CreatedBy, CreatedOn) values (?,?,?,?,?,?,getDate())"

				aParams = New Object(5) {}

				aParams(0) = New Object() {"RequestId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, RequestId}
				aParams(1) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CustomerId}
				aParams(2) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, EngagementId}
				' The same id fills ResourceAssignmentId, ResourceId and CreatedBy, matching the
				' existence check, which looks the row up by ResourceAssignmentId.
				aParams(3) = New Object() {"ResourceAssignmentId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ResourceId}
				aParams(4) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ResourceId}
				aParams(5) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, ResourceId}

				MainExecute(txHelper, msConnectionString, True, sSQL, aParams)

				UpdateRequestAssignment = 0
			Else
				rsRequestAssignment.Close()
				UpdateRequestAssignment = 1
			End If
			rsRequestAssignment.ActiveConnection = Nothing
			rsRequestAssignment = Nothing
			Exit Function
L0:
			If Not rsRequestAssignment Is Nothing Then
				If rsRequestAssignment.State = ADODB.ObjectStateEnum.adStateOpen Then rsRequestAssignment.Close()
				rsRequestAssignment = Nothing
			End If

            RaiseErrorToEventLog(True)
            Return Err.Number

        End Function

		''' <summary>
		''' Builds the creation trace: creator name, then type, status and priority when present,
		''' then the assignment. Each item is a label, "|2||", a value and "|1||". It returns the
		''' text, or Err.Number when a later query fails.
		''' </summary>
		Private Function GenerateNewTrace(ByVal txHelper As TransactionHelper, ByVal vLanguageId As Object, ByVal LanguageCode As Object, ByVal RequestId As String, ByVal CustomerId As String, ByVal EngagementId As String, ByVal CurStatus As String, ByVal CurAssignmentType As String, ByVal CurAssignmentId As String, ByVal CurPriority As String, ByVal CurInitId As String, ByVal CreatedById As String, ByVal CurRequestType As String) As Object

			Dim sSQL As String
			Dim rs As ADODB.Recordset
			Dim aParams(0) As Object

			Dim sTrace As String
			Dim sValue As String
			Dim sNewValue As String
			Dim oStrings As Object
			Dim oStrs As GetString
			Dim vRC As Object

			' Two handlers split the work. A failure to load the localized labels goes to L2,
			' which builds English fallbacks and resumes after the GetStrings call. Failures after
			' that go to L1.
			On Error GoTo L2
			oStrs = New GetString
			oStrings = oStrs.GetStrings(vLanguageId, LanguageCode, _
			 "64466", "64467", "64468", "64469", "64473", "91284", "91516")
			On Error GoTo L1
			sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0x0"
			aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CreatedById}
			txHelper.StartTransactionIfNotStarted()
			rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)

			' The creator is looked up as an active resource first, then as a contact. When
			' neither matches, the localized "91516" text is used.
			If Not rs.EOF Then
				sValue = rs.Fields.Item("Name").Value
				rs.Close()
			Else
				sSQL = "Select Name FROM Contact  WITH (NOLOCK) where ContactId = ?"
				aParams(0) = New Object() {"ContactId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CreatedById}
				txHelper.StartTransactionIfNotStarted()
				rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
				If Not rs.EOF Then
					sValue = rs.Fields.Item("Name").Value
				Else
					sValue = oStrings.Item("91516")
				End If

				rs.Close()
			End If

			' For a creator named N this starts the trace as "<Created by label>|2||N|1||", and
			' each optional item is appended in the same shape.
			sTrace = oStrings.Item("64466") & "|2||" & sValue & "|1||"


			If IsNotEmpty(CurRequestType) Then
				sTrace = sTrace & oStrings.Item("91284") & "|2||" & GetDescription("RequestType", CurRequestType) & "|1||"
			End If

			If IsNotEmpty(CurStatus) Then
				sTrace = sTrace & oStrings.Item("64467") & "|2||" & GetDescription("RequestStatus", CurStatus) & "|1||"
			End If

			If IsNotEmpty(CurPriority) Then
				sTrace = sTrace & oStrings.Item("64468") & "|2||" & GetDescription("RequestPriority", CurPriority) & "|1||"
			End If


			If CurAssignmentType = "ass" Then
				sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ?"
				aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurAssignmentId}
				txHelper.StartTransactionIfNotStarted()
				rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
				If Not rs.EOF Then
					sNewValue = oStrings.Item("64469") & "|2||" & rs.Fields.Item("Name").Value
				Else
					sNewValue = oStrings.Item("64469") & "|2||" & oStrings.Item("64473")
				End If
				rs.Close()

				sTrace = sTrace & sNewValue & "|1||"
				vRC = UpdateRequestAssignment(txHelper, RequestId, CustomerId, EngagementId, CurInitId)

				' 0 (inserted) and 1 (already present) both continue; only a larger value, an
				' error number, replaces the trace as the result.
				If vRC > 1 Then
					GenerateNewTrace = vRC
					Exit Function
				End If
			ElseIf CurAssignmentType = "que" Then
				sSQL = "SELECT QueueName FROM Queue WITH (NOLOCK) " & _
				 " where QueueId = ? AND Deleted = 0x0"
				aParams(0) = New Object() {"QueueId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurAssignmentId}
				txHelper.StartTransactionIfNotStarted()
				rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
				If Not rs.EOF Then
					sNewValue = oStrings.Item("64469") & "|2||" & rs.Fields.Item("QueueName").Value
				Else
					sNewValue = oStrings.Item("64469") & "|2||" & oStrings.Item("64473")
				End If
				rs.Close()

				sTrace = sTrace & sNewValue & "|1||"
			Else
				sTrace = sTrace & oStrings.Item("64469") & "|2||" & oStrings.Item("64473") & "|1||"
			End If


' Reached by falling through after a successful build, so the finished trace becomes the return
' value.
L0:
			GenerateNewTrace = sTrace
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
				rs = Nothing
			End If
			oStrs = Nothing
			oStrings = Nothing
			Exit Function

L1:
			RaiseErrorToEventLog(True)
			GenerateNewTrace = Err.Number
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
				rs = Nothing
			End If
			oStrs = Nothing
			oStrings = Nothing
			Exit Function
L2:

			' Resume Next continues with the statement after the failed GetStrings assignment,
			' which is the switch to L1. The function then runs with these English labels.
			oStrings = CreateObject("caprock.dictionary")
			oStrings.Add("64466", "Created by:")
			oStrings.Add("64467", "Initial Status:")
			oStrings.Add("64468", "Initial Priority:")
			oStrings.Add("64469", "Initial Assignment:")
			oStrings.Add("64473", "No Assignment")
			oStrings.Add("91284", "Initial Type:")
			Resume Next


		End Function

        ''' <summary>
        ''' Builds the update trace from only the fields that changed, then prefixes the updater's
        ''' name and any project change. It returns the text, or Err.Number on failure.
        ''' UpdateRequest tells the two apart with IsNumeric.
        ''' </summary>
        Private Function UpdateTrace(ByVal txHelper As TransactionHelper, _
          ByVal vLanguageId As Object, ByVal vLanguageCode As Object, _
          ByVal RequestId As String, ByVal CustomerId As String, _
          ByVal EngagementId As String, ByVal OldStatus As Object, _
          ByVal CurStatus As Object, _
          ByVal PrevPriority As Object, ByVal CurPriority As Object, _
          ByVal PrevInitId As String, ByVal CurInitId As String, _
          ByVal OldRequestType As String, ByVal CurRequestType As String, _
          ByVal AssignmentType As String, ByVal OldAssignmentId As String, _
          ByVal CurAssignmentId As String, _
          ByVal OldHelpDeskId As String, ByVal CurHelpDeskId As String, _
          ByVal OldSuspend As Object, ByVal CurSuspend As Object, ByVal bProjChg As Object, ByVal ProjName As String) As Object

            Dim sSQL As String
            Dim rs As ADODB.Recordset = Nothing
            Dim sTrace As String = String.Empty
            Dim sNewValue As String = String.Empty
            Dim oStrings As Object
            Dim oStrs As GetString
            Dim vRC As Object = Nothing
            Dim aParams As Object = Nothing
            Dim strSuspend As String = String.Empty
            Dim strProjectChgText As String = String.Empty

            On Error GoTo L1


            oStrs = New GetString
            oStrings = oStrs.GetStrings(vLanguageId, vLanguageCode, _
               "64471", "64472", "64473", "64474", "64475", "91285", "92475", "92476", "97632", "97633", "97425", "97643")


            On Error GoTo L0


            ' The project text is prepared here but placed after the updater header at the end.
            ' With no project name, the "97643" label stands in for it.
            If bProjChg Then
                If Len(ProjName) > 0 Then
                    strProjectChgText = oStrings.Item("97425") & "|2||" & ProjName
                Else
                    strProjectChgText = oStrings.Item("97425") & "|2||" & oStrings.Item("97643")
                End If
            End If

            ' Each comparison adds a line only when old and new differ. A change from status "new"
            ' to "clo" adds "<Status Changed label>|2||<description of clo>|1||".
            If CurRequestType <> OldRequestType Then
                sTrace = sTrace & oStrings.Item("91285") & "|2||" & GetDescription("RequestType", CurRequestType) & "|1||"
            End If

            If CurStatus <> OldStatus Then
                sTrace = sTrace & oStrings.Item("64471") & "|2||" & GetDescription("RequestStatus", CurStatus) & "|1||"
            End If

            If CurPriority <> PrevPriority Then
                sTrace = sTrace & oStrings.Item("64472") & "|2||" & GetDescription("RequestPriority", CurPriority) & "|1||"
            End If

            If CurHelpDeskId <> OldHelpDeskId Then
                sTrace = sTrace & oStrings.Item("92475") & "|2||" & GetDescription("HelpDesk", CurHelpDeskId, "HelpDeskId") & "|1||"
            End If

            ' The label is chosen from the new flag, but it is written only when the old and new
            ' flags differ.
            If CurSuspend Then
                strSuspend = oStrings.Item("97632")
            Else
                strSuspend = oStrings.Item("97633")
            End If

            If OldSuspend <> CurSuspend Then
                sTrace = sTrace & oStrings.Item("92476") & "|2||" & strSuspend & "|1||"
            End If

            ' The assignment line is written only when the old and new assignment texts differ.
            ' For "ass" it shows the resource name and makes sure a RequestAssignment row exists.
            ' For "que" it shows the queue name, and for any other mode it shows the no-assignment
            ' label.
            If (OldAssignmentId <> CurAssignmentId) Then
                If AssignmentType = "ass" Then
                    sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ?"
                    aParams = New Object(0) {}
                    aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurAssignmentId}
                    txHelper.StartTransactionIfNotStarted()

                    rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
                    If Not rs.EOF Then
                        sNewValue = rs.Fields.Item("Name").Value
                    Else
                        sNewValue = oStrings.Item("64473")
                    End If
                    rs.Close()

                    txHelper.StartTransactionIfNotStarted()
                    vRC = UpdateRequestAssignment(txHelper, RequestId, CustomerId, EngagementId, CurAssignmentId)

                    ' Only an error number above 1 stops the trace. It is returned as the result,
                    ' so UpdateRequest sees a numeric value and aborts.
                    If vRC > 1 Then
                        UpdateTrace = vRC
                        Exit Function
                    End If
                    sTrace = sTrace & oStrings.Item("64474") & "|2||" & sNewValue & "|1||"
                ElseIf AssignmentType = "que" Then
                    sSQL = "SELECT QueueName FROM Queue WITH (NOLOCK) where QueueId = ? AND Deleted = 0x0"
                    aParams = New Object(0) {}
                    aParams(0) = New Object() {"QueueId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurAssignmentId}
                    rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)

                    If Not rs.EOF Then
                        sNewValue = rs.Fields.Item("QueueName").Value
                    Else
                        sNewValue = oStrings.Item("64473")
                    End If
                    rs.Close()

                    sTrace = sTrace & oStrings.Item("64474") & "|2||" & sNewValue & "|1||"
                Else
                    sNewValue = oStrings.Item("64473")
                    sTrace = sTrace & oStrings.Item("64474") & "|2||" & sNewValue & "|1||"
                End If
            End If

            ' Len is never negative, so this block runs on every pass that reaches it. The trace
            ' always starts with the updater line.
            If (Len(sTrace) >= 0) Then
                ' The UNION reads the updater from Resources or from Contact and takes the first
                ' row's Name. When neither table has the id, reading Name raises, and L0 returns
                ' the error number.
                sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? UNION ALL Select Name, ' ' AS AlternateName FROM Contact where ContactId = ?"
                aParams = New Object(1) {}
                aParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurInitId}
                aParams(1) = New Object() {"ContactId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, CurInitId}

                rs = MainExecute(txHelper, msConnectionString, True, sSQL, aParams)
                sNewValue = rs.Fields.Item("Name").Value

                If Len(strProjectChgText) > 0 Then
                    ' The final order is updater, project change, then field lines, for example
                    ' "<Updated by>|2||N|1||<Project changed>|2||P|1||<Status Changed>|2||D|1||".
                    sTrace = oStrings.Item("64475") & "|2||" & sNewValue & "|1||" & strProjectChgText & "|1||" & sTrace
                Else
                    sTrace = oStrings.Item("64475") & "|2||" & sNewValue & "|1||" & sTrace
                End If

                rs.Close()
            End If

            UpdateTrace = sTrace
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            oStrs = Nothing
            oStrings = Nothing
            Exit Function

L0:
            RaiseErrorToEventLog(True)
            UpdateTrace = Err.Number
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            oStrs = Nothing
            oStrings = Nothing
            Exit Function

L1:
            ' English fallback labels used when GetStrings fails. Resume Next continues at the
            ' switch to the L0 handler.
            oStrings = CreateObject("caprock.dictionary")
            oStrings.Add("64471", "Status Changed to:")
            oStrings.Add("64472", "Priority changed to:")
            oStrings.Add("64473", "No Assignment")
            oStrings.Add("64474", "Assignment changed to:")
            oStrings.Add("64475", "Updated by:")
            oStrings.Add("91285", "Type Changed to:")
            oStrings.Add("92475", "Support Desk Changed to:")
            oStrings.Add("92476", "Suspended Changed to:")
            oStrings.Add("97632", "True")
            oStrings.Add("97633", "False")
            oStrings.Add("97425", "Project changed to:")
            oStrings.Add("97643", "No project")
            Resume Next


        End Function

		''' <summary>
		''' Returns the Description for a code from the named table, "N/A" when no row matches, or
		''' Nothing on error. TableName and FieldName are placed into the SQL text, and only Code is
		''' bound.
		''' </summary>
		Private Function GetDescription(ByVal TableName As String, ByVal Code As String, Optional ByVal FieldName As String = "") As String

			Dim sSQL As String
			Dim rs As ADODB.Recordset
            Dim aParams(0) As Object

            On Error GoTo L0

            If Len(FieldName) = 0 Then
                sSQL = "Select Description FROM " & TableName & "  WITH (NOLOCK) " & _
              "WHERE Code = ?"
            Else
            sSQL = "Select Description FROM " & TableName & "  WITH (NOLOCK) " & _
             "WHERE " & FieldName & " = ?"
            End If

            ' A code of up to three characters, such as "clo", binds as varchar(3). Anything
            ' longer, such as a help desk id, binds as a GUID.
            If Len(Code) <= 3 Then
                aParams(0) = New Object() {"Code", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, Code}
            Else
                aParams(0) = New Object() {"Code", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, Code}
            End If

			rs = MainExecute(msConnectionString, msConnectionString, True, sSQL, aParams)
			If Not rs.EOF Then
				GetDescription = rs.Fields.Item("Description").Value
			Else
				GetDescription = "N/A"
			End If
			rs.Close()
			rs = Nothing
			Exit Function
L0:
			RaiseErrorToEventLog(True)
			GetDescription = Nothing
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
				rs = Nothing
			End If
		End Function
#End Region

#Region "Workflow Methods"
		''' <summary>
		''' Records one participant's approval of a request, or of a KM request when pKMId is given.
		''' For a plain request it may first reassign it. It then either opens the next dependent
		''' group of routing slips or, when none is pending, finishes the workflow. Finally it marks
		''' the current group approved. It returns 0, or -1 on error.
		''' </summary>
		Public Function ApproveRequest(ByVal pLanguageId As Object, ByVal pLanguageCode As Object, _
			 ByVal pRequestId As Object, ByVal pResourceId As Object, _
			 ByVal pParticipantId As Object, ByVal pDependent As Object, _
			 ByVal pAssignment As Object, ByVal pAssignmentType As Object, _
			 ByVal pKMId As Object) As Integer
			Dim oTxnHelper As New TransactionHelper( _
			 oDBConnection:="", _
			 sEncryptedConnectionString:=msConnectionString)
			Dim vCustomerId As Object = Nothing
			Dim vEngagementId As Object = Nothing
			Dim vCurAssignment As Object = Nothing
			Dim vValues As Object = Nothing
			Dim rst1 As ADODB.Recordset
			Dim rst2 As ADODB.Recordset
			Dim sSQL As String = String.Empty
			Dim sTrace As String = String.Empty
			Dim sDetails As String = String.Empty
			Dim sApprover As String = String.Empty
			Dim vTokens As Object = Nothing
			Dim sMode As String = String.Empty
			Dim sNewStatus As String = String.Empty
			On Error GoTo L0

			ApproveRequest = 0
			Dim oStr As New GetString
			vTokens = oStr.GetStrings(pLanguageId, pLanguageCode, _
			 "64473", "64474", "62766")
			' The reassignment and history steps apply only to plain requests; a KM approval skips
			' straight to the routing slips.
			If Len(pKMId) = 0 Then
				'Get the resource
				sSQL = "SELECT ISNULL(r.ResourceId,r.QueueId) Assignment, r.ResourceId resAssign, " & _
				 "r.QueueId queAssign, r.CustomerId, r.EngagementId, res.Name " & _
				 "FROM Request r WITH (NOLOCK) , Resources res WITH (NOLOCK)  " & _
				 "WHERE RequestId = ? AND res.ResourceId = ?"
				vValues = New Object(1) {}
				vValues(0) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
				vValues(1) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pResourceId}

				oTxnHelper.StartTransactionIfNotStarted()
				rst1 = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
				' The current assignment is the resource when set, otherwise the queue. sMode
				' records which one it was, so a later final status can follow it.
				If Not rst1.EOF Then
					vCurAssignment = rst1.Fields.Item("Assignment").Value
					vCustomerId = rst1.Fields.Item("CustomerId").Value
					vEngagementId = rst1.Fields.Item("EngagementId").Value
					sApprover = rst1.Fields.Item("Name").Value
					If Not IsDBNull(rst1.Fields.Item("resAssign").Value) Then
						sMode = "R"
					ElseIf Not IsDBNull(rst1.Fields.Item("queAssign").Value) Then
						sMode = "Q"
					Else
						sMode = ""
					End If
				End If
				rst1.Close()
				rst1 = Nothing
				' A request with no current assignment compares as an empty string, so any
				' non-empty pAssignment counts as a change.
				If If(IsDBNull(vCurAssignment), "", vCurAssignment) <> pAssignment Then
					' Assignment type "1" assigns a resource and clears the queue, "2" assigns a
					' queue and clears the resource, and anything else clears both. The update
					' runs only when the named resource or queue exists.
					If pAssignmentType = "1" Then
						sMode = "R"
						sSQL = "SELECT Name FROM Resources  WITH (NOLOCK) WHERE ResourceId=?"
						vValues = New Object(0) {}
						vValues(0) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pAssignment}

						oTxnHelper.StartTransactionIfNotStarted()
						rst1 = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
						If Not rst1.EOF Then
							sDetails = rst1.Fields.Item("Name").Value
							sSQL = "Update Request Set Resourceid = ?, Queueid = null where requestid = ?"
							vValues = New Object(1) {}
							vValues(0) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pAssignment}
							vValues(1) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pRequestId}

							oTxnHelper.StartTransactionIfNotStarted()
							MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
						End If
						rst1.Close()
						rst1 = Nothing
					ElseIf pAssignmentType = "2" Then
						sMode = "Q"
						sSQL = "SELECT QueueName From Queue WITH (NOLOCK) Where QueueId = ?"
						vValues = New Object(0) {}
						vValues(0) = New Object() {"queueid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pAssignment}

						oTxnHelper.StartTransactionIfNotStarted()
						rst1 = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
						If Not rst1.EOF Then
							sDetails = rst1.Fields.Item("QueueName").Value
							sSQL = "Update Request Set Queueid = ?, Resourceid = null where requestid = ?"
							vValues = New Object(1) {}
							vValues(0) = New Object() {"queueid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pAssignment}
							vValues(1) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pRequestId}

							oTxnHelper.StartTransactionIfNotStarted()
							MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
						End If
						rst1.Close()
						rst1 = Nothing
					Else
						sMode = ""
						sDetails = vTokens.Item("64473")
						sSQL = "Update Request Set Queueid = null, Resourceid = null where requestid = ?"
						vValues = New Object(0) {}
						vValues(0) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pRequestId}
						oTxnHelper.StartTransactionIfNotStarted()
						MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
					End If
					' The details become "<Assignment changed label>|2|| <name>|1||" and are
					' appended to the approval trace below.
					sDetails = vTokens.Item("64474") & "|2|| " & sDetails & "|1||"
				End If
			End If

			' This looks for pending slips of the request in any other dependent group. The
			' ordering puts the shortest Dependent first, so the first row names the next group to
			' open.
			sSQL = "SELECT RoutingSlipId, Dependent, AvailableForApproval " & _
			 "FROM RoutingSlip WITH (NOLOCK) " & _
			 "WHERE RoutingSlipId=? AND Dependent<>? AND UPPER(ApprovalStatus) = 'PEN' " & _
			 "ORDER BY LEN(Dependent), Dependent"
			vValues = New Object(1) {}
            vValues(0) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
            vValues(1) = New Object() {"dependent", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(pDependent), pDependent}
			oTxnHelper.StartTransactionIfNotStarted()
			rst2 = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
			If Not rst2.EOF Then
				' When that next group is not yet available, all of its slips are opened at once.
				' The request stays pending because further approvals are still needed.
				If CShort(rst2.Fields.Item("AvailableForApproval").Value) = 0 Then
					sSQL = "UPDATE RoutingSlip " & _
					 "SET AvailableForApproval=1 " & _
					 "WHERE RoutingSlipId=? " & _
					 "AND Dependent=?"
					vValues = New Object(1) {}
					vValues(0) = New Object() {"routingslipid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, rst2.Fields.Item("RoutingSlipId").Value}
					vValues(1) = New Object() {"dependent", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(rst2.Fields.Item("Dependent").Value), rst2.Fields.Item("Dependent").Value}
					rst2.Close()

					oTxnHelper.StartTransactionIfNotStarted()
					MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
				End If

				' The history entry keeps the status "pen", because the workflow is not finished
				' while other groups are pending.
				If Len(pKMId) = 0 Then
					' Now add history in Request History
					sTrace = vTokens.Item("62766") & "|2||" & sApprover & "|1||" & sDetails
					oTxnHelper.StartTransactionIfNotStarted()
					InsertRequestHistory(txHelper:=oTxnHelper, RequestId:=pRequestId, _
					  CustomerId:=vCustomerId, EngagementId:=vEngagementId, _
					  TraceMsg:=sTrace, bAvailable2Portal:=False, HistoryDate:=Now, _
					  ResourceId:=pResourceId, RequestStatus:="pen")
				End If
			Else
				' No more workflow - if the user who did that approval was an
				' assignee, then interpret that as an assignment at the same
				' time as an approval.
				If sMode = "R" Then
					' With no group left, an assigned request becomes "ass" or "que" by its
					' assignment. An unassigned one becomes "new", and a KM request becomes "app".
					sNewStatus = "ass"
				ElseIf sMode = "Q" Then
					sNewStatus = "que"
				Else
					If Len(pKMId) = 0 Then
						sNewStatus = "new"
					Else
						sNewStatus = "app"
					End If
				End If
				If Len(pKMId) = 0 Then
					sSQL = "UPDATE Request " & _
					    "SET RequestStatus=? " & _
					    "WHERE RequestId=?"
					vValues = New Object(1) {}
					vValues(0) = New Object() {"requeststatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sNewStatus}
					vValues(1) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
				Else
					' For a KM request, the approval grants the approver access through
					' KMAvailableTo and then updates KMRequest. Here pRequestId is the KM request
					' id.
					sSQL = "Insert into KMAvailableTo(AttachmentId,AvailableTo,KMAvailableToType) values(?,?,?)"
					vValues = New Object(2) {}
					vValues(0) = New Object() {"AttachmentId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pKMId}
					vValues(1) = New Object() {"approverid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pAssignment}
					vValues(2) = New Object() {"kmrequestid", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "KMA"}
                    oTxnHelper.StartTransactionIfNotStarted()
                    MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

                    ' The three-slot vValues is refilled for this statement, which runs through
                    ' the shared MainExecute call just below.
                    sSQL = "UPDATE KMRequest SET RequestStatus=?, Approver=? WHERE KMRequestId=?"
                    vValues(0) = New Object() {"requeststatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sNewStatus}
                    vValues(1) = New Object() {"approverid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pResourceId}
                    vValues(2) = New Object() {"kmrequestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}


                End If

                oTxnHelper.StartTransactionIfNotStarted()
                MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

                If Len(pKMId) = 0 Then
                    ' Now add history in Request History
                    sTrace = vTokens.Item("62766") & "|2||" & sApprover & "|1||" & sDetails
                    oTxnHelper.StartTransactionIfNotStarted()
                    InsertRequestHistory(txHelper:=oTxnHelper, RequestId:=pRequestId, _
                     CustomerId:=vCustomerId, EngagementId:=vEngagementId, _
                     TraceMsg:=sTrace, bAvailable2Portal:=False, HistoryDate:=Now, _
                     ResourceId:=pResourceId, RequestStatus:=sNewStatus)
                End If
            End If

            ' rst2 may already be closed from the branch that opened the next group, so its state
            ' is checked first.
            If rst2.State = ADODB.ObjectStateEnum.adStateOpen Then rst2.Close()

            ' If the user is a participant for a dependent, use the dependent
            sSQL = "UPDATE RoutingSlip " & _
             "SET AvailableForApproval=0, ApprovalStatus='A', ApprovalStatusDate=getdate(), " & _
                "ApproverId=? WHERE RoutingSlipId=? AND Dependent=? AND ParticipantId=?"
            ' The approver's own slip in the current group is marked approved with the approver
            ' recorded.
            vValues = New Object(3) {}
            vValues(0) = New Object() {"approverid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pResourceId}
            vValues(1) = New Object() {"routingslipid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
            vValues(2) = New Object() {"dependent", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(pDependent), pDependent}
            vValues(3) = New Object() {"participantid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pParticipantId}
            oTxnHelper.StartTransactionIfNotStarted()
            MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)


            'Resets the request routingslip to avaiable for approval=0
            'if the user is a participant on a dependent mode = ass let Assignment take care of it
            sSQL = "UPDATE RoutingSlip " & _
              "SET AvailableForApproval=0, ApprovalStatus='A', ApprovalStatusDate=getdate() " & _
                    "WHERE RoutingSlipId=? AND Dependent=? AND ApprovalStatus='pen'"
            ' The remaining pending slips in the same group are then closed too, so one approval
            ' completes the whole group.
            vValues = New Object(1) {}
            vValues(0) = New Object() {"routingslipid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
            vValues(1) = New Object() {"dependent", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(pDependent), pDependent}
            oTxnHelper.StartTransactionIfNotStarted()
            MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

            ' Reached only when every step succeeded; any raised error goes to L0 and rolls back.
            oTxnHelper.CompleteTransactionIfActive()
            Exit Function


L0:
            If rst1 IsNot Nothing Then
                If rst1.State = ADODB.ObjectStateEnum.adStateOpen Then rst1.Close()
                rst1 = Nothing
            End If

            If rst2 IsNot Nothing Then
                If rst2.State = ADODB.ObjectStateEnum.adStateOpen Then rst2.Close()
                rst2 = Nothing
            End If
            oTxnHelper.AbortTransactionIfActive()
			ApproveRequest = -1
			RaiseErrorToEventLog(True)
			Exit Function
		End Function

		''' <summary>
		''' Rejects a request or, when pKM is True, a KM request. It records the rejection and then
		''' deletes every routing slip for the id. It returns 0, or -1 on error, which rolls back
		''' the transaction.
		''' </summary>
		Public Function RejectRequest(ByVal pLanguageId As Object, ByVal pLanguageCode As Object, _
			 ByVal pRequestId As Object, ByVal pResourceId As Object, _
			 ByVal pReason As Object, ByVal pKM As Boolean) As Integer
			Dim oTxnHelper As New TransactionHelper( _
			 oDBConnection:="", _
			 sEncryptedConnectionString:=msConnectionString)
			Dim vCustomerId As Object = Nothing
			Dim vEngagementId As Object = Nothing
			Dim vValues As Object = Nothing
			Dim rst As ADODB.Recordset
			Dim sSQL As String = String.Empty
			Dim sTrace As String = String.Empty
			Dim vTokens As Object = Nothing
			Dim sApprover As String = String.Empty
			On Error GoTo L0

			RejectRequest = 0
			Dim oStr As New GetString
			vTokens = oStr.GetStrings(pLanguageId, pLanguageCode, "62125")
			' A plain request moves to status "rej", and a history entry names the rejecting
			' resource, with pReason stored as its details.
			If Not pKM Then

                ''Reject the request
                ''Insert into the requesthistory to notify the creator the request has been rejected
                sSQL = "SELECT r.CustomerId, r.EngagementId, res.Name " & _
                 "FROM Request r WITH (NOLOCK) , Resources res WITH (NOLOCK)  " & _
                 "WHERE RequestId = ? AND res.ResourceId = ?"
                vValues = New Object(1) {}
                vValues(0) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
                vValues(1) = New Object() {"resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pResourceId}
                oTxnHelper.StartTransactionIfNotStarted()
                rst = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
                If Not rst.EOF Then
                    vCustomerId = rst.Fields.Item("CustomerId").Value
                    vEngagementId = rst.Fields.Item("EngagementId").Value
                    sApprover = rst.Fields.Item("Name").Value
                End If
                rst.Close()
                rst = Nothing

                ' The update runs even when the lookup above found no row. In that case the
                ' customer, engagement and approver name passed to the history stay empty.
                sSQL = "UPDATE Request SET RequestStatus = 'rej' " & _
                 "WHERE RequestId=?"
                vValues = New Object(0) {}
                vValues(0) = New Object() {"requestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}

                oTxnHelper.StartTransactionIfNotStarted()
                MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

                ' Log the RequestStatus change in the History table
                sTrace = vTokens.Item("62125") & "|2||" & sApprover & "|1||"
                oTxnHelper.StartTransactionIfNotStarted()
                InsertRequestHistory(txHelper:=oTxnHelper, RequestId:=pRequestId, _
                 CustomerId:=vCustomerId, EngagementId:=vEngagementId, _
                 TraceMsg:=sTrace, bAvailable2Portal:=False, HistoryDate:=pReason, _
                 ResourceId:=pResourceId, RequestStatus:="rej")
            Else
                'Reject the KM
                sSQL = "UPDATE KMRequest SET RequestStatus = 'rej', Approver=?, RejectReason=? WHERE KMRequestId=?"
                ' A KM request records the approver and the reason directly on KMRequest instead
                ' of writing history.
                vValues = New Object(2) {}
                vValues(0) = New Object() {"approverid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pResourceId}
                vValues(1) = New Object() {"reason", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(pReason), pReason}
                vValues(2) = New Object() {"kmrequestid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}
                oTxnHelper.StartTransactionIfNotStarted()
                MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)
            End If

            ' Delete all items from the routing slip
            sSQL = "DELETE RoutingSlip WHERE RoutingSlipId=?"
            ' All slips are removed whichever branch ran, so a rejected item has no pending
            ' approvals left.
            vValues = New Object(0) {}
            vValues(0) = New Object() {"routingslipid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, pRequestId}

            oTxnHelper.StartTransactionIfNotStarted()
            MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

            oTxnHelper.CompleteTransactionIfActive()
            Exit Function

L0:
            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            oTxnHelper.AbortTransactionIfActive()
            RejectRequest = -1
            RaiseErrorToEventLog(True)
            Exit Function

        End Function

        ''' <summary>
        ''' Returns the Boolean from the F_CheckTimeEntryStatus scalar function for the given type,
        ''' status and resource. It returns False when the function returns no row or when any step
        ''' fails.
        ''' </summary>
        Public Function CheckTimeEntryStatus(ByVal oDBConnection As Object, ByVal sRequestType As String, ByVal sRequestStatus As String, ByVal sResourceId As String) As Boolean
            Dim oTxnHelper As New TransactionHelper(oDBConnection, msConnectionString)
            Dim vValues As Object = Nothing
            Dim rst As ADODB.Recordset
            Dim sSQL As String = String.Empty

            On Error GoTo L0

            CheckTimeEntryStatus = False

            sSQL = "SELECT dbo.[F_CheckTimeEntryStatus](?, ?, ?)"
            vValues = New Object(2) {}
            vValues(0) = New Object() {"@RequestType", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sRequestType), sRequestType}
            vValues(1) = New Object() {"@RequestStatus", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sRequestStatus), sRequestStatus}
            vValues(2) = New Object() {"@ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, DBNull.Value, VB2SQLString(sResourceId)}

            oTxnHelper.StartTransactionIfNotStarted()
            rst = MainExecute(oTxnHelper, msConnectionString, True, sSQL, vValues)

            If Not rst.EOF Then
                CheckTimeEntryStatus = rst.Fields.Item(0).Value
            End If

            ' The transaction is completed before the recordset is closed; the result has already
            ' been copied out.
            oTxnHelper.CompleteTransactionIfActive()

            rst.Close()
            rst = Nothing
            Exit Function

L0:
            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            oTxnHelper.AbortTransactionIfActive()
            CheckTimeEntryStatus = False
            RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' Returns False for DBNull, for Nothing and for an empty string, and True for anything
        ''' else. Whitespace such as " " counts as not empty. A non-string value is converted to
        ''' text first, so 0 becomes "0" and returns True.
        ''' </summary>
        Friend Shared Function IsNotEmpty(ByVal inObj As Object) As Boolean
            Dim strValue As String

            If IsDBNull(inObj) Then Return False
            strValue = inObj
            If String.IsNullOrEmpty(strValue) Then
                Return False
            End If
            Return True

        End Function

#End Region

#Region "Enumerations"
        ''' <summary>
        ''' Positions within each vParameters entry: field name at 0, data type at 1, length at 2
        ''' and data at 3. This differs from the {name, type, direction, size, value} layout used
        ''' for ADO parameters.
        ''' </summary>
        Private Enum DataStruct
            fField
            fDataType
            fDataLength
            fData
        End Enum
#End Region
    End Class
End Namespace
