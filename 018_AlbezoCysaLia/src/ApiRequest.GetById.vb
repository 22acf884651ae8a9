' Loads, updates, deletes, checks for and lists request records, moving data between this API
' object's properties and either a RequestEntity business object or direct stored-procedure and
' SQL calls. RequestId is the shared target: each method that takes an optional id falls back to
' it when the id is blank. GetById fills the properties and sxmlUDF, and Update later writes those
' same properties and UDF XML back over the stored record, so they normally come from a prior
' load. Errors and logs collect in mCPEx and are written in each method's Finally block. Integer
' results are 0 on success and otherwise an ApiErrors code.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.BusinessServices.Request
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.BO
Imports Csla

Partial Public Class ApiRequest
	Inherits Albezo.CysaLia.APIBase
	Implements Albezo.Base.BusinessBase.IRequestBase

	' used for { } text on various GUID string returns

	Public Function Delete(Optional ByVal sId As String = "") As Integer Implements Albezo.Base.BusinessBase.IRequestBase.Delete
		' Starts as BadObjErr, so a path that sets no other code reports a bad object; every
		' successful branch below sets 0 explicitly.
		Dim iRtn As Integer = ApiErrors.BadObjErr
		Dim oSource As New StackFrame
		Dim oDs As DataSet = New DataSet
		Dim oSqlDb As Albezo.CommonServices.DataAccess.DBAccess = Nothing
		Dim alParameters As ArrayList
		Dim sSql As String
		Dim sRequestId As String = _NULLGUID

		Call mCPEx.SetSource(oSource)
		oSource = Nothing

		Call mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Information, sId, "sId:")

		' An explicit id wins, so a different request can be deleted without reloading this
		' object; the object's own RequestId is used only when none is passed.
		If sId.Length > 0 Then
			sRequestId = sId
		Else
			sRequestId = RequestId
		End If

		_Action = CPObjectAction.Delete
		Try
			If COMUtility.IsValidId(sRequestId) = False Then
				Call mCPEx.SetError(ApiErrors.UDFRefErr, "sId")
				iRtn = ApiErrors.UDFRefErr
				Return iRtn
			End If
			If (Not mCPCon.Connected) Then
				iRtn = ApiErrors.NoConnection
				Call mCPEx.SetError(ApiErrors.NoConnection, "No connection to the database", True)
			End If

			' A missing row is treated as already deleted and returns 0, so calling Delete twice
			' on the same id succeeds both times.
			If Exists(sRequestId) Then
				Dim sUserId As String = String.Empty
				sUserId = mCPCon.AlbezoUserId
				' UpdatedBy is filled from the login only when the connection has no valid user
				' id; otherwise it is left as it is.
				If (COMUtility.IsValidId(sUserId)) = False Then
					UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.LoginId, Today)
				End If

				'Set Updated on property.
				mCPVars.SetProperty("UpdatedOn", DbType.Date, Today.Date)

				oSqlDb = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
				alParameters = New ArrayList

				sSql = "CheckInvoicedRequestTime"

				alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ReqId", System.Data.DbType.Guid, New Guid(sRequestId)))

				' Any row in the first result table means recorded time on this request has been
				' invoiced, which blocks the delete before the budget check runs.
				oDs = oSqlDb.ExecuteDataSet(sSql, alParameters, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
				alParameters.Clear()
				If oDs.Tables.Count > 0 Then
					If oDs.Tables(0).Rows.Count > 0 Then
						iRtn = ApiErrors.RequestInvoiced
						Call mCPEx.SetError(ApiErrors.RequestInvoiced, "Request cannot be deleted")
						' Jumps to the label at the end of the Try block, so the Finally block
						' still writes logs and releases the dataset and database objects.
						GoTo out
					End If
				End If

				sSql = "CheckIsRequestInBudget"

				alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(sRequestId), ParameterDirection.Input))
				alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RetCode", System.Data.DbType.Int32, 0, ParameterDirection.Output))

				' The procedure's @RetCode output becomes the result: 0 lets the delete go ahead,
				' and any other value is returned as is, for example a RetCode of 1 makes Delete
				' return 1 after logging the budget error.
				iRtn = CInt(oSqlDb.ExecuteSPWithOutputValue(sSql, alParameters, CommandType.StoredProcedure, 0).Item("@RetCode"))

				If iRtn = 0 Then
					sSql = "DeleteRequestById"
					alParameters.Clear()
					alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ReqId", System.Data.DbType.Guid, New Guid(sRequestId)))

					' ExecuteNonQuery gives the affected row count, so 1 deleted row becomes 0
					' (success) and 0 rows becomes BadObjErr.
					iRtn = oSqlDb.ExecuteNonQuery(sSql, alParameters, CommandType.StoredProcedure, 0)
					If iRtn > 0 Then
						iRtn = 0
						' Deleted is set only when the removed row is the one this object holds,
						' so deleting some other id leaves this object's state untouched.
						If sRequestId = RequestId Then
							Deleted = True
						End If
						Call mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, "Request " & sRequestId & " successfully deleted.")
					Else
						iRtn = ApiErrors.BadObjErr
					End If
				Else
					Call mCPEx.SetError(ApiErrors.UDFProErr, "Cannot delete Request: " & RequestNumber & " due to references in one or more Budgets.", True)
				End If
				' This runs only after a successful delete, and its result replaces iRtn as the
				' return value.
				If iRtn = 0 Then
					iRtn = ValidateWorkFlow(3)
					If iRtn <> 0 Then
						Call mCPEx.SetError(iRtn, "Error cancelling workflow for Request:" & RequestNumber, True)
					End If
				End If
			Else
				Call mCPEx.SetWarnings("RequestId not found, already deleted.")
				Deleted = True
				iRtn = 0
			End If

out:
		Catch ex As Exception
			' Any exception here replaces whatever code was set earlier, including the budget
			' RetCode or a workflow result.
			iRtn = ApiErrors.GeneralError
			Call mCPEx.SetError(ApiErrors.GeneralError, "")
			Call mCPEx.CopyError(ex)
		Finally
			Call mCPEx.WriteLogs()
			alParameters = Nothing
			If Not oDs Is Nothing Then
				oDs.Dispose()
			End If

			If Not (oSqlDb Is Nothing) Then
				oSqlDb.ReleaseObjects()
			End If
		End Try
		Return iRtn
	End Function

	Public Function Exists(Optional ByVal sId As String = "") As Boolean Implements Albezo.Base.BusinessBase.IRequestBase.Exists
		Dim oLookup As ApiLookup
		Dim oSource As New StackFrame

		Dim oParams As New ArrayList

		Try
			Call mCPEx.SetSource(oSource)

			' A GUID string is 36 characters, or 38 when wrapped in braces, so any other length,
			' including the empty default, returns False without touching the database.
			If sId = String.Empty Or (sId.Length <> 38 And sId.Length <> 36) Then
				Exists = False
				Exit Function
			End If

			' Passes only once the format check succeeds; a 36 or 38 character string that is
			' still not a valid id records RequestRefErr as well as returning False.
			If COMUtility.IsValidId(sId, True) Then
				oLookup = _oLookup
				oLookup.CPConnection = mCPCon

				oParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(sId)))
				' The ? placeholder is filled from the @RequestId parameter added just above, and
				' the shared lookup is given the current connection before each use.
				Exists = oLookup.exists("Select Count(RequestNum) From Request WITH (NOLOCK) Where RequestId = ?", oParams)
			Else
				Exists = False
				Call mCPEx.SetError(ApiErrors.RequestRefErr, "Invalid or missing parameter.", True)
			End If

		Catch ex As Exception
			Call mCPEx.CopyError(ex)
			Exists = False
		Finally
			Call mCPEx.WriteLogs
		End Try

	End Function

	Public Function GetById(Optional ByVal sId As String = "") As Integer Implements Albezo.Base.BusinessBase.IRequestBase.GetById
		' Errors are recorded on a clone for the duration of the load and copied back into mCPEx
		' only in the Finally block, then the clone writes its own logs.
		Dim oLocalException As ApiException = mCPEx.Clone

		Call oLocalException.SetSource(New StackFrame)
		' Stays GeneralError unless the whole load finishes, so any exception other than a missing
		' record returns GeneralError.
		Dim iRtn As Integer = ApiErrors.GeneralError

		Try

			' A non-blank sId replaces RequestId before loading, so the object is rebound to that
			' request.
			If Trim(sId).Length > 0 Then
				RequestId = sId
			End If

			Call mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Information, RequestId, "RequestId:")

			'Check Request Id is a valid guid
			If Not COMUtility.IsValidId(RequestId) Then
				iRtn = ApiErrors.RequestRefErr
				Call oLocalException.SetError(iRtn, "RequestId:", True)
			End If

			InitializeGlobalContext()

			If Not validateConnection() Then
				iRtn = ApiErrors.NoDataConnection
				Call mCPEx.SetError(iRtn, , True)
			End If

			' RequestEntity.GetRequest reports a missing record as a DataPortalException wrapping
			' RecordNotFoundException, which the first Catch turns into RequestRefErr.
			Dim oRequest As RequestEntity = RequestEntity.GetRequest(New Guid(RequestId), True)

			'populate Assignment first so it can CheckIfResource later
			ResourceOrQueue = IIf(COMUtility.IsValidId(oRequest.ResourceId.Id.ToString()), True, False)

			If ResourceOrQueue Then
				Assignment = New Albezo.CommonServices.DataTypes.Identity(oRequest.ResourceId.Id.ToString(), oRequest.ResourceId.Name, oRequest.ResourceId.AlternateName)
			Else
				Assignment = New Albezo.CommonServices.DataTypes.Identity(oRequest.QueueId.Id.ToString(), oRequest.QueueId.Name)
			End If

			' Each optional reference is assigned only when present; when it is null the matching
			' property keeps whatever value it already had.
			If COMUtility.DBNull2Nothing(oRequest.RequestCategory) IsNot Nothing Then
				Category = New Albezo.CommonServices.DataTypes.Identity(oRequest.RequestCategory.Id.ToString(), oRequest.RequestCategory.Name)
			End If

			Cause = oRequest.Cause

			CreatedBy = New Albezo.CommonServices.DataTypes.Signature(oRequest.CreatedBy.Id.ToString(), oRequest.CreatedBy.Name, oRequest.CreatedBy.AlternateName, oRequest.CreatedOn.Date)

			If COMUtility.DBNull2Nothing(oRequest.CustomerId) IsNot Nothing Then
				Customer = New Albezo.CommonServices.DataTypes.Identity(oRequest.CustomerId.Id.ToString(), oRequest.CustomerId.Name, oRequest.CustomerId.AlternateName)
			End If

			DateRequired = oRequest.DateRequired
			Deleted = False

			Description = oRequest.Description
			Details = oRequest.Details

			If COMUtility.DBNull2Nothing(oRequest.EngagementId) IsNot Nothing Then
				Engagement = New Albezo.CommonServices.DataTypes.Identity(oRequest.EngagementId.Id.ToString(), oRequest.EngagementId.Name, oRequest.EngagementId.AlternateName)
			End If
			' Null numeric amounts are loaded as 0 rather than left unset; EstimatedHours,
			' ExpenseCost, ProductCost and ServicesCost all follow this rule.
			EstimatedHours = IIf(COMUtility.DBNull2Nothing(oRequest.EstimatedHours) Is Nothing, 0, oRequest.EstimatedHours)
			ExpenseCost = IIf(COMUtility.DBNull2Nothing(oRequest.ExpenseCost) Is Nothing, 0, oRequest.ExpenseCost)
			If COMUtility.DBNull2Nothing(oRequest.HelpDeskId) IsNot Nothing Then
				HelpDesk = New Albezo.CommonServices.DataTypes.Identity(oRequest.HelpDeskId.Id.ToString(), oRequest.HelpDeskId.Name)
			End If

			History = getHistory(oRequest.History)

			If COMUtility.DBNull2Nothing(oRequest.Initiator) IsNot Nothing Then
				Initiator = New Albezo.CommonServices.DataTypes.Identity(oRequest.Initiator.Id.ToString(), oRequest.Initiator.Name, oRequest.Initiator.AlternateName)
			End If

			If COMUtility.DBNull2Nothing(oRequest.ParentRequestId) IsNot Nothing Then
				ParentRequest = New Albezo.CommonServices.DataTypes.Identity(oRequest.ParentRequestId.Id.ToString(), oRequest.ParentRequestId.Name)
			End If

			If COMUtility.DBNull2Nothing(oRequest.RequestPriority) IsNot Nothing Then
				Priority = New Albezo.CommonServices.DataTypes.Identity(oRequest.RequestPriority.Id.ToString(), oRequest.RequestPriority.Name)
			End If

			If COMUtility.DBNull2Nothing(oRequest.Product) IsNot Nothing Then
				Product = New Albezo.CommonServices.DataTypes.Identity(oRequest.Product.Id.ToString(), oRequest.Product.Name)
			End If

			ProductCost = IIf(COMUtility.DBNull2Nothing(oRequest.ProductCost) Is Nothing, 0, oRequest.ProductCost)

			If COMUtility.DBNull2Nothing(oRequest.ProjectId) IsNot Nothing Then
				Project = New Albezo.CommonServices.DataTypes.Identity(oRequest.ProjectId.Id.ToString(), oRequest.ProjectId.Name, oRequest.ProjectId.AlternateName)
			End If

			PublicComment = oRequest.IsClientPortalPublicCommentsExists

			If COMUtility.DBNull2Nothing(oRequest.Quantity) IsNot Nothing Then
				Quantity = oRequest.Quantity
			End If

			ReferenceNumber = oRequest.ReferenceNumber

			If Trim(sId).Length > 0 Then RequestId = sId
			RequestNumber = oRequest.RequestNum

			If COMUtility.DBNull2Nothing(oRequest.RequestType) IsNot Nothing Then
				RequestType = New Albezo.CommonServices.DataTypes.Identity(oRequest.RequestType.Id.ToString(), oRequest.RequestType.Name)
			End If

			If COMUtility.DBNull2Nothing(oRequest.Responsible) IsNot Nothing Then
				Responsible = New Albezo.CommonServices.DataTypes.Identity(oRequest.Responsible.Id.ToString(), oRequest.Responsible.Name, oRequest.Responsible.AlternateName)
			End If

			ServicesCost = IIf(COMUtility.DBNull2Nothing(oRequest.ServicesCost) Is Nothing, 0, oRequest.ServicesCost)

			Solution = oRequest.Solution
			' Status holds only the status code's Id as a string, not its name, and Update later
			' sends it back through Empty2CodeField.
			Status = oRequest.RequestStatus.Id.ToString()

			If COMUtility.DBNull2Nothing(oRequest.RequestSubCategory) IsNot Nothing Then
				SubCategory = New Albezo.CommonServices.DataTypes.Identity(oRequest.RequestSubCategory.Id.ToString(), oRequest.RequestSubCategory.Name)
			End If

			Suspend = oRequest.Suspend

			CreatedTimeZone = oRequest.CreatedTimezone

			If COMUtility.DBNull2Nothing(oRequest.UpdatedBy) IsNot Nothing Then
				UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(oRequest.UpdatedBy.Id.ToString(), oRequest.UpdatedBy.Name, oRequest.UpdatedBy.AlternateName, oRequest.UpdatedOn.Date)
			End If

			' ActionDate is refreshed from UpdatedOn only when UpdatedBy names a real person,
			' meaning a non-empty id that is not the null GUID.
			If UpdatedBy.ActionPerson.Id <> String.Empty And UpdatedBy.ActionPerson.Id <> _NULLGUID Then
				UpdatedBy.ActionDate = oRequest.UpdatedOn.Date
			End If

			'Retrieve the UDF values
			If (RequestType.Id.Length > 0) And (RequestType.Id.Length < 4) Then
				_oLookup.CPConnection = mCPCon
				' The returned UDF XML is kept in sxmlUDF, which Update saves back only when it is
				' non-empty.
				sxmlUDF = _oLookup.GetUDF(CPEntity.Request, CPUDFReturnType.Internal, RequestId, RequestType.Id, mCPCon.AlbezoUserId)
			Else
				Call mCPEx.SetWarnings("Cannot retrieve UDF fields as no Request type specified or incorrect type specified for Request: " & RequestId)
			End If

			'Start populate the request demand
			_oRequestDemand.CPConnection = mCPCon
			' The demand XML built here is what Update compares against the blank template before
			' saving.
			RequestDemand = getRequestDemand(oRequest.Demands)
			'End populate the request demand

			'Set the default metadata check.
			Me.BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.None

			_bCurrDataLoaded = True
			iRtn = 0
		Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
			iRtn = ApiErrors.RequestRefErr
			Call oLocalException.SetError(ApiErrors.RequestRefErr, ex.BusinessException.Message)
		Catch ex As Csla.DataPortalException
			Call oLocalException.CopyError(ex)
		Catch ex As Exception
			Call oLocalException.CopyError(ex)
		Finally
			Call mCPEx.CopyError(oLocalException)
			Call oLocalException.WriteLogs
			oLocalException = Nothing

		End Try
		GetById = iRtn
	End Function

	Public Function Update() As Integer Implements Albezo.Base.BusinessBase.IRequestBase.Update
		Dim iRtn As Integer = ApiErrors.BadObjErr

		'Call the Initialize Context method to make sure the Albezo and Message Logs are called
		Try

			Dim oSource As New StackFrame
			' The global context is initialised before anything else so that the logs written
			' below go to the right place.
			Call InitializeGlobalContext()

			Call mCPEx.SetSource(oSource)
			oSource = Nothing

			_Action = CPObjectAction.Save

			If mCPCon.Connected Then
				_oLookup.CPConnection = mCPCon
				_Action = CPObjectAction.Save

				If COMUtility.IsValidId(RequestId) = False Then
					iRtn = ApiErrors.RequestRefErr
					Call mCPEx.SetError(iRtn, "Invalid or missing RequestId, Update cancelled.")
					GoTo out
				End If

				' A locked request is rejected before any validation or save, and the message
				' reads the locker's name from _resourceName.
				If IsLocked(RequestId) Then
					Call mCPEx.SetError(ApiErrors.ReqEditErr, String.Format("Request: {0} is locked by {1}, call to update has failed.", RequestNumber, _resourceName))
					iRtn = ApiErrors.ReqEditErr
					GoTo out
				End If

				If Not ValidateMe() Then
					Call mCPEx.SetError(ApiErrors.PSDataErr, "Failed validation in Request data, check logs for details", True)
				End If

				' Recomputes whether Assignment is a resource or a queue from its id, since it may
				' have been changed after GetById set ResourceOrQueue.
				If (Assignment.Id.Length <> 0) And (COMUtility.IsValidId(Assignment.Id) = True) Then
					ResourceOrQueue = CheckIfResource(Assignment.Id)
				End If
				' The status is captured before workflow validation so it can be restored after
				' the save, as the comment further down explains.
				Dim sStatus As String = Status
				' The code from this workflow check is only logged here; the returned value is
				' later overwritten by the outcome of the demand check or the save.
				iRtn = ValidateWorkFlow(5)
				If iRtn <> 0 Then
					Call mCPEx.SetError(iRtn, "Error in Workflow validation.", True)
				End If

				' When demand data is required, an empty RequestDemand stops the update with
				' BoEqErr; when it is not required, the update always continues.
				If (RequestDemandNecessary AndAlso RequestDemand <> "") Or RequestDemandNecessary = False Then
					'Load a RequestEntity object with data for modification
					Dim oBudReq As RequestEntity = RequestEntity.GetRequest(New Guid(RequestId), True)
					'Reassign the object variables as BO uses them for save.

					If ResourceOrQueue Then
						If Not (oBudReq.ResourceId Is Nothing) AndAlso Not (Assignment Is Nothing) Then
							If Not (oBudReq.ResourceId.Id Is Nothing) Then
								' Changing the assignee to a different resource than the stored
								' one is allowed only when isAssigneeAccessible passes, otherwise
								' WorkerOrQueueAccess is recorded.
								If Not oBudReq.ResourceId.Id.Value.Equals(New Guid(Assignment.Id)) AndAlso isAssigneeAccessible() = False Then
									Call mCPEx.SetError(ApiErrors.WorkerOrQueueAccess, "[Assignment:" & Assignment.Id & "]", True)
								End If
							End If
						End If
					Else
						If Not (oBudReq.QueueId Is Nothing) AndAlso Not (Assignment Is Nothing) Then
							If Not (oBudReq.QueueId.Id Is Nothing) Then
								If Not oBudReq.QueueId.Id.Value.Equals(New Guid(Assignment.Id)) AndAlso isAssigneeAccessible() = False Then
									Call mCPEx.SetError(ApiErrors.WorkerOrQueueAccess, "[Assignment:" & Assignment.Id & "]", True)
								End If
							End If
						End If
					End If

					With oBudReq
						.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
						.HelpDeskId = COMUtility.Empty2IdentityField(HelpDesk.Id)
						.Product = COMUtility.Empty2IdentityField(Product.Id)
						.RequestType = COMUtility.Empty2CodeField(RequestType.Id)
						.RequestPriority = COMUtility.Empty2IdentityField(Priority.Id)
						.RequestStatus = COMUtility.Empty2CodeField(Status)
						.HistoryCommentOnClientPortal = PublicComment
						.HistoryComment = HistoryUpdate
						' An empty project id is sent as _NULLGUID rather than as an empty string.
						.ProjectId = COMUtility.Empty2IdentityField(IIf(Project.Id = "", _NULLGUID, Project.Id))
						' Exactly one of QueueId and ResourceId gets Assignment.Id and the other
						' gets an empty value, so the stored request never keeps both.
						.QueueId = COMUtility.Empty2IdentityFieldNullable(IIf(ResourceOrQueue, "", Assignment.Id))
						.ResourceId = COMUtility.Empty2IdentityFieldNullable(IIf(ResourceOrQueue, Assignment.Id, ""))
						.RequestCategory = COMUtility.Empty2IdentityFieldNullable(Category.Id)
						.Description = Description
						.RequestSubCategory = COMUtility.Empty2IdentityFieldNullable(SubCategory.Id)
						.DateRequired = CType(DateRequired, SmartDate)
						.Cause = Cause
						.Details = Details
						.Solution = Solution
						.KBId = Guid.Empty
						' A quantity of 0 is saved as null, while any other value such as 5 is
						' saved as the Short? value 5.
						If Quantity = 0 Then
							.Quantity = Nothing
						Else
							.Quantity = CType(Quantity, Short?)
						End If
						' The Boolean Suspend flag is stored as the number 1 or 0.
						If Suspend Then
							.Suspend = 1
						Else
							.Suspend = 0
						End If
						.ParentRequestId = COMUtility.Empty2IdentityFieldNullable(ParentRequest.Id)
						.Responsible = COMUtility.Empty2IdentityField(Responsible.Id)
						.ReferenceNumber = ReferenceNumber

						.EstimatedHours = EstimatedHours
						.ServicesCost = ServicesCost
						.ExpenseCost = ExpenseCost
						.ProductCost = ProductCost
						' Both sides go through XElement.Parse(...).ToString(), so formatting
						' differences do not matter. A demand matching this blank template is
						' saved as "", meaning no demand rows. RequestDemand must be
						' well-formed XML unless empty, otherwise Parse throws into the outer Catch.
						Dim emptyRequestDemandXML As String = System.Xml.Linq.XElement.Parse("<root><r status=''><RequestDemandId/><rid/><resourcename/><resourcealternatename/><wid/><workgroupname/><workgroupalternatename/><fid/><functionname/><durationchange/><sdate/><edate/><hrs/><softbooked/><updateavailability/><showontimesheet/></r><checkall><softbooked/><updateavailability/><showontimesheet/></checkall></root>").ToString()
						If RequestDemand = "" OrElse emptyRequestDemandXML.Equals(System.Xml.Linq.XElement.Parse(RequestDemand).ToString()) Then
							.DemandsXML = ""
						Else
							.DemandsXML = RequestDemand
						End If
						.ExternalClient = True
					End With
					' Save runs only when the entity reports it is savable; a save exception is
					' caught here so the broader error path below still runs.
					If oBudReq.IsSavable Then
						Try
							oBudReq.Save()
							iRtn = 0
						Catch keyEx As Exception
							iRtn = ApiErrors.OBGenericErr
							Call mCPEx.CopyError(keyEx)
						End Try
					Else
						iRtn = ApiErrors.OBGenericErr
						Dim strBuilder As New StringBuilder()
						' Each broken rule is written on its own line in the error text, giving
						' one line per failed rule.
						For Each brokenRule As Csla.Rules.BrokenRule In oBudReq.GetAllBrokenRules()
							strBuilder.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
							strBuilder.AppendLine()
						Next
						Call mCPEx.SetError(ApiErrors.OBGenericErr, strBuilder.ToString())
					End If
					' Any save failure, whatever its earlier code, is reported as OBGenericErr.
					If iRtn <> 0 Then
						iRtn = ApiErrors.OBGenericErr
						Call mCPEx.SetError(iRtn, "Update to Request failed", True)
					Else
						_oLookup.CPConnection = mCPCon
						' UDF data is saved only when GetById loaded some, so an update without a
						' prior load skips UDF saving.
						If Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then
							iRtn = SaveUDF()
							If iRtn <> 0 Then
								Call mCPEx.SetError(ApiErrors.UDFSaveErr, "Error updating UDF data for request " & RequestNumber, True)
							End If
						End If
						If iRtn = 0 Then
							If Status <> sStatus Then
								'This is to satisfy the workflow validation as Hist.status is checked for change and return status for BOTH SP that inserts history and stored proc that returns status from history
								Me.Status = sStatus
							End If
							' The result of this final workflow step becomes the value Update
							' returns on the success path.
							iRtn = ValidateWorkFlow(2)
						End If
					End If
				Else
					iRtn = ApiErrors.BoEqErr
					Call mCPEx.SetError(ApiErrors.BoEqErr, "Cannot update request as Request demand data is required", True)
				End If
			Else
				iRtn = ApiErrors.NoConnection
				Call mCPEx.SetError(ApiErrors.NoConnection, "No connection to the database", True)
			End If
out:
		Catch Ex As Exception
			' A code already set before the exception is kept, and only a 0 is replaced by
			' GeneralError, so an exception cannot be reported as success.
			If iRtn = 0 Then iRtn = ApiErrors.GeneralError
			Call mCPEx.CopyError(Ex)
		Finally
			Call mCPEx.WriteLogs()
		End Try
		Update = iRtn
	End Function

	Public Function GetList(Optional ByVal iRetRows As Int16 = -1) As System.Data.DataSet Implements Albezo.Base.BusinessBase.IRequestBase.GetList
		Dim oSource As New StackFrame
		Dim oDs As DataSet = New DataSet
		Dim oSqlDb As Albezo.CommonServices.DataAccess.DBAccess = Nothing
		Dim sSql As String

		Try

			Call mCPEx.SetSource(oSource)
			oSource = Nothing

			' Load is recorded as the current action even though nothing is loaded into this
			' object's properties.
			_Action = CPObjectAction.Load

			If mCPCon.Connected Then
				' A negative row count, including the default -1, adds no TOP clause and returns
				' all rows, while 10 gives "TOP 10" and 0 gives no rows but still the columns.
				sSql = "SELECT " & IIf(iRetRows >= 0, " TOP " & iRetRows.ToString(), String.Empty) & _
						" RequestId, EngagementId,RequestNum RequestNumber, RequestType, RequestStatus FROM Request WITH (NOLOCK) Order By RequestNum"

				oSqlDb = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")

				' The query has no parameters, so Nothing is passed for the parameter list; the
				' RequestNum column comes back under the alias RequestNumber.
				oDs = oSqlDb.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
			Else
				Call mCPEx.SetError(ApiErrors.NoConnection, "No connection to the database", True)
			End If
		Catch Ex As Exception
			Call mCPEx.CopyError(Ex)
		Finally
			Call mCPEx.WriteLogs()
			' Only the data access objects are released here; the dataset is returned to the
			' caller undisposed and is empty when there is no connection or an error occurs.
			If Not (oSqlDb Is Nothing) Then
				oSqlDb.ReleaseObjects()
			End If
		End Try
		Return oDs
	End Function

End Class
