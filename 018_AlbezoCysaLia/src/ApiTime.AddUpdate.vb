Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports Albezo.CysaLia.COMUtility
Imports Albezo.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Security
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Utils
Imports Albezo.CommonServices.ValueConversions
Imports Albezo.Base.UIBase
Imports Albezo.Base.Controls
Imports Albezo.Base.BusinessBase

Partial Public Class ApiTime
	Inherits APIEntityBase
	Implements ITimeBase

	''' ****************************************************************
	''' Name	:	GetTimeCodes
	''' 
	''' Purpose	:	This function is used to get time codes
	''' 
	''' Inputs	:	
	''' sGlobalWorkgroupId	The global workgroup id.
	''' sWorkgroupId    	The workgroup id.
	''' sCodeType       	The type of code.
	''' 
	''' Returns	:	A dataset contains the time codes.
	''' 
	''' ****************************************************************
	'''     
	Public Function GetTimeCodes(ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String, ByVal sCodeType As String) As DataSet
		Dim mEx As ApiException = mCPEx.Clone
		mEx.SetSource(New System.Diagnostics.StackFrame)

		Dim dao As DBAccess = Nothing
		Dim oParam As ArrayList = New ArrayList
		Dim iRet As Short = 0
		Dim ds As New DataSet
		GetTimeCodes = Nothing

		Try
			' And, not AndAlso, is used, so all three checks are always evaluated.
			If Not (IsValidId(sGlobalWorkgroupId, False) _
				And IsValidId(sWorkgroupId, False) _
				And Len(sCodeType) <> 0) _
			Then
				iRet = -7
				mEx.SetError(iRet, "Parameters are missing or incorrect", True, "")
			End If

			validateConnection()

			dao = New DBAccess(mCPCon.ConnectionString, "SqlClient")

			oParam.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.String, sGlobalWorkgroupId, ParameterDirection.Input))
			oParam.Add(New CPDBParameter("@WorkgroupId", DbType.String, sWorkgroupId, ParameterDirection.Input))
			' Only CODE1, CODE2 and CODE3, in any letter case, add @CodeType. Any other non-empty
			' value passes the check above but sends no @CodeType parameter.
			Select Case UCase(sCodeType)
				Case "CODE1"
					oParam.Add(New CPDBParameter("@CodeType", DbType.String, "TimeCode1", ParameterDirection.Input))
				Case "CODE2"
					oParam.Add(New CPDBParameter("@CodeType", DbType.String, "TimeCode2", ParameterDirection.Input))
				Case "CODE3"
					oParam.Add(New CPDBParameter("@CodeType", DbType.String, "TimeCode3", ParameterDirection.Input))
			End Select

			ds = dao.ExecuteDataSet("FindCodeDetail", oParam, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

			' A nonzero row count converts to True. An empty result sets -10 and returns Nothing.
			If (ds.Tables(0).Rows.Count) Then
				GetTimeCodes = ds
			Else
				iRet = -10
				mEx.SetError(iRet, "The records are not found", False, "")
				GetTimeCodes = Nothing
			End If

		Catch ex As Exception
			mEx.CopyError(ex, True)
			' Any exception makes the function return Nothing.
			GetTimeCodes = Nothing
		Finally
			' The local error state is copied into the shared mCPEx before the logs are written.
			mCPEx.CopyError(mEx, False)
			mCPEx.WriteLogs(False)
			mEx.Dispose()
			If Not dao Is Nothing Then
				dao.ReleaseObjects()
			End If
			oParam = Nothing
		End Try

	End Function

	''' ****************************************************************
	''' Name	:	Add
	''' 
	''' Purpose	:	Add a new Time record to the database.
	''' 
	''' Inputs	:	
	''' sId		: The TimeId.
	''' 
	''' Returns	:	Integer.
	''' 0 : Successful
	''' < 0: an error occurred. See the mapping table for detail.
	''' 
	''' ****************************************************************
	'''     
	Public Overrides Function Add(Optional ByRef sId As String = "") As Integer Implements ITimeBase.Add
		Dim bkRule As Global.Csla.Rules.BrokenRule
		Dim refresult As String = String.Empty
		Dim iRet1 As Integer = -9

		Dim mEx As ApiException = mCPEx.Clone
		mEx.SetSource(New System.Diagnostics.StackFrame)
		mEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, sId, "[sId]:")

		mAction = CPObjectAction.Add

		' -9 stays the result unless a later step assigns another code.
		Add = -9

		Try
			' Initializes global properties in context (CPConnection, ClientCulture, CPExceptions, ...)
			InitializeGlobalContext()

			' Multi-company support: Validate db connection
			If Not validateConnection() Then
				iRet1 = -25
				mEx.SetError(iRet1, "", True, "")
			End If

			' Assign a new Guid to TimeId if no id is supplied.
			If Len(sId) > 0 Then
				If Not IsValidId(sId, False) Then
					mEx.SetError(-7, "[sId]", True, "")
				End If

				TimeId = sId

				' A supplied id that is already stored is refused, so duplicates are not inserted.
				If (Exists()) Then
					mEx.SetError(-7, "The TimeId already exists.", True, "")
				End If
			Else
				' With no id supplied, a new Guid string becomes the TimeId.
				TimeId = Guid2String(Guid.NewGuid)
			End If

			' A missing signature, or one whose person id is invalid, is replaced with one for the
			' current user.
			If _CreatedBy Is Nothing OrElse Not IsValidId(_CreatedBy.ActionPerson.Id, False) Then
				_CreatedBy = New Signature(mCPCon.AlbezoUserId)
			End If

			' ActionDate is reset to today's date even when the caller's signature is kept.
			_CreatedBy.ActionDate = Today()

			' default the resource to the current user
			If Trim(Resource.Id).Length = 0 Then
				Resource.Id = mCPCon.AlbezoUserId
			End If

			If Not ValidateMe(Nothing) Then
				mEx.SetError(-9, "Validation failed.", True, "")
			End If

			_oTime = BusinessServices.Timesheet.TimeEntity.NewTime()
			PopulateTimeEntity()

			If _oTime.IsSavable() Then
				Try
					_oTime.Save()

					' Verify whether the record is saved to database.
					If Not Exists() Then
						mEx.SetError(-9, "Invalid data. The record was not created.", True, "")
					Else
						iRet1 = 0
						mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Success, "Successfully saved new time.", "")
					End If

				Catch ex As Exception
					' An exception from Save returns iRet1 as it stood before the save, which is
					' -9 unless the connection check changed it.
					Add = iRet1
					sId = ""
					mEx.CopyError(ex, True)
				End Try
			Else
				sId = ""

				' -531 is returned if no broken rule is listed. Each rule overwrites iRet1, so the
				' code from the last rule is the one returned.
				iRet1 = -531
				For Each bkRule In _oTime.GetAllBrokenRules()
					iRet1 = GetApiErrorCode(bkRule.RuleName, bkRule.Description, refresult)
					' A code of -1 logs the rule's own description. Any other code logs the text
					' returned through refresult.
					If iRet1 = -1 Then
						mEx.SetError(iRet1, bkRule.Description, False, "")
					Else
						mEx.SetError(iRet1, refresult, False, "")
					End If
				Next
			End If

			Add = iRet1
		Catch ex As Exception
			Add = iRet1
			TimeId = ""
			sId = ""
			mEx.CopyError(ex, True)
		Finally
			' The ByRef sId receives TimeId only after a successful add, when it holds the new
			' or supplied id. After a failure it keeps the empty string set above.
			If iRet1 = 0 Then
				sId = TimeId
			End If
			mCPEx.CopyError(mEx, False)
			mEx.WriteLogs(False)
			mEx = Nothing
		End Try
	End Function

	''' ****************************************************************
	''' Name	:	Update
	''' 
	''' Purpose	:	Update a record.
	''' 
	''' Inputs	:	None
	''' 
	''' Returns	:	Integer.
	''' 0 : Successful
	''' < 0 : an error occurred. See the mapping table for detail.
	''' 
	''' ****************************************************************
	'''     
	Public Overrides Function Update() As Integer Implements ITimeBase.Update
		Dim bkRule As Global.Csla.Rules.BrokenRule
		Dim refresult As String = String.Empty
		Dim mEx As ApiException = mCPEx.Clone
		mEx.SetSource(New System.Diagnostics.StackFrame)
		Dim source As New System.Diagnostics.StackFrame
		Dim iRet As Integer = -9
		Dim tTimeSheet As BusinessServices.Timesheet.TimesheetEntity



		Try
			mCPEx.SetSource(source)
			source = Nothing

			_Action = CPObjectAction.Edit

			InitializeGlobalContext()

			If Not validateConnection() Then
				iRet = -25
				mEx.SetError(iRet, "", True, "")
			End If

			If Not IsValidId(TimeId, True) Then
				iRet = -7
				mEx.SetError(iRet, "[TimeId]", True, "")
			End If

			' A separate instance loads the stored record for ValidateMe, so this object's pending
			' field values are not overwritten by the read.
			Dim oTimeCheck As ApiTime = New ApiTime
			oTimeCheck.CPConnection = mCPCon
			oTimeCheck.CPClientCulture = mClientCulture
			iRet = oTimeCheck.GetById(TimeId)

			If iRet <> 0 Then
				mEx.SetError(iRet, "Retrieve existing object failed.", True, "")
			End If

			If Not ValidateMe(oTimeCheck) Then
				mEx.SetError(-14, "Validation failed.", True, "")
			End If

			' The lookup covers the whole calendar day of TimeDate for this resource and TimeId.
			' For example, a TimeDate at 14:30 searches from 00:00:00 to 23:59:59 of that same
			' day.
			tTimeSheet = BusinessServices.Timesheet.TimesheetEntity.GetTimesheet(New Guid(Me.Resource.Id), Me.TimeDate.Date, Me.TimeDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59), New Guid(Me.TimeId), True, True)
			Dim oTimeEntities As BusinessServices.Timesheet.TimeEntityList
			oTimeEntities = tTimeSheet.Times()

			' A nonzero Count converts to True. Only the first matching entry is edited.
			If oTimeEntities.Count Then
				_oTime = oTimeEntities(0)
			Else
				mEx.SetError(-10, "The time entity cannot be found.", True, "")
			End If

			With _oTime

				' When all four hour fields are zero, the update acts as a delete. An entry
				' already referenced by an invoice is kept and saved with InvoiceStatus 3 instead
				' of being removed.
				If Me.RegularHours = CDec(0) And Me.OvertimeHours = CDec(0) And Me.AdjustedRegularHours = CDec(0) And Me.AdjustedOvertimeHours = CDec(0) Then

					'before deleting check for invoicing reference
					If BusinessServices.Timesheet.TimesheetCommand.AllowDeleteTime(.TimeId).Found = False Then

						' This path passes False to DeleteTime, while Delete passes True.
						iRet = BusinessServices.Timesheet.TimesheetEntity.DeleteTime(.TimeId, False)

					Else
						'time was included in an invoice
						_oTime.InvoiceStatus = 3
						PopulateTimeEntity()
						If .IsSavable() Then
							Try
								tTimeSheet.Save()
								' These follow-up calls run only after tTimeSheet.Save returns
								' without error. An exception skips them and sets iRet to -9.
								BusinessServices.Timesheet.TimesheetCommand.UpdateTime(.TimeId, .BookedByID.Value)
								BusinessServices.Timesheet.TimesheetCommand.DeleteTaskAssignmentForOpenTaskTime(.TaskId.Id.Value, New Guid(mCPCon.AlbezoUserId), .ResourceID.Value)
								iRet = 0
							Catch ex As Exception
								iRet = -9
								Update = iRet
								mEx.CopyError(ex, True)
							End Try
						Else
							iRet = -1
							For Each bkRule In _oTime.GetAllBrokenRules()
								iRet = GetApiErrorCode(bkRule.RuleName, bkRule.Description, refresult)
								If iRet = -1 Then
									mEx.SetError(iRet, bkRule.Description, False, "")
								Else
									mEx.SetError(iRet, refresult, False, "")
								End If
							Next
						End If
					End If

				Else
					PopulateTimeEntity()

					If .IsSavable() Then
						Try
							tTimeSheet.Save()
							iRet = 0
						Catch ex As Exception
							iRet = -9
							Update = iRet
							mEx.CopyError(ex, True)
						End Try
					Else
						iRet = -1
						For Each bkRule In _oTime.GetAllBrokenRules()
							iRet = GetApiErrorCode(bkRule.RuleName, bkRule.Description, refresult)
							If iRet = -1 Then
								mEx.SetError(iRet, bkRule.Description, False, "")
							Else
								mEx.SetError(iRet, refresult, False, "")
							End If
						Next
					End If
				End If
			End With

		Catch ex As Exception
			Update = iRet
			mEx.CopyError(ex, True)
		Finally
			mCPEx.CopyError(mEx, False)
			mEx.WriteLogs(False)
			mEx = Nothing
		End Try

		' The final assignment decides the return value, so the result is always iRet, even after
		' the catch block runs.
		Update = iRet

	End Function

	''' ****************************************************************
	''' Name	:	Delete
	''' 
	''' Purpose	:	Delete a Time record from the database.
	''' 
	''' Inputs	:	sId The TimeId
	''' 
	''' Returns	:	0 : Successful
	''' < 0: an error occurred. See the mapping table for detail.
	''' 
	''' ****************************************************************
	'''     
	Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer Implements ITimeBase.Delete
		Dim mEx As ApiException = mCPEx.Clone
		mEx.SetSource(New System.Diagnostics.StackFrame)
		Dim source As New System.Diagnostics.StackFrame
		Dim iRet As Integer = -9

		Try
			mCPEx.SetSource(source)
			source = Nothing
			mEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, TimeId, "TimeId:")
			InitializeGlobalContext()

			' Assign input values
			If Len(sId) > 0 Then
				' With no argument, the TimeId already set on the object is deleted.
				TimeId = sId
			End If

			' Validate the input parameter
			If Not IsValidId(TimeId, False) Then
				Delete = -7
				iRet = -7
				mEx.SetError(-7, "[TimeId]:" & TimeId, True, "")
			End If


			iRet = BusinessServices.Timesheet.TimeEntity.DeleteTime(New Guid(TimeId), True)

		Catch ex As Exception
			Delete = iRet
			mEx.CopyError(ex, True)
		Finally
			mCPEx.CopyError(mEx, False)
			mEx.WriteLogs(False)
			mEx = Nothing
		End Try

		' The final assignment decides the return value, so the result is always iRet.
		Delete = iRet

	End Function

	''' ****************************************************************
	''' Name	:	Exists
	''' 
	''' Purpose	:	Does the transaction record exist?
	''' 
	''' Inputs	:	sId The Time Id of the transaction
	''' 
	''' Returns	:	True If it exists | False Otherwise
	''' 
	''' ****************************************************************
	Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean Implements ITimeBase.Exists
		Dim mEx As ApiException = mCPEx.Clone
		mEx.SetSource(New System.Diagnostics.StackFrame)
		Dim sSql As String

		Try
			' An empty argument falls back to this object's TimeId.
			If Len(sId) = 0 Then
				sId = TimeId
			End If
			mEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, sId, "[sId]:")

			If Not IsValidId(sId, True) Then
				mEx.SetError(-7, "[sId]", True, "")
			End If

			validateConnection()

			' NOLOCK reads without shared locks, so rows that are not yet committed can count as
			' existing.
			sSql = "SELECT 1 FROM Time WITH (NOLOCK) WHERE TimeId=?"

			Dim oParam As ArrayList = New ArrayList
			oParam.Add(New CPDBParameter("@TimeId", DbType.Guid, String2Guid(sId, False)))

			Dim oLookup As New ApiLookup()
			oLookup.CPConnection = mCPCon

			Exists = oLookup.exists(sSql, oParam)
			mEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Result, CStr(Exists), "")
			oParam = Nothing
		Catch ex As Exception
			Exists = False
			mEx.CopyError(ex, True)

		Finally
			mCPEx.CopyError(mEx, False)
			mEx.WriteLogs(False)
			mEx = Nothing
		End Try

	End Function

	''' ****************************************************************
	''' Name	:	GetList
	''' 
	''' Purpose	:	Retrieves a list of time records
	''' 
	''' Inputs	:	iRetRows	Optional. The number of rows to be returned.
	''' 
	''' Returns	:	Dataset | Nothing
	''' 
	''' ****************************************************************
	Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet Implements ITimeBase.GetList
		Dim source As New System.Diagnostics.StackFrame

		Dim ds As New DataSet
		Dim oParam As ArrayList = New ArrayList
		Dim oLookup As New ApiLookup()

		Try
			mCPEx.SetSource(source)
			source = Nothing
			_Action = CPObjectAction.Read

			InitializeGlobalContext()

			' Multi-company support: Validate db connection.
			validateConnection()

			' Guid.Empty as TimeID together with the logged-in user's id lists that user's
			' entries. iRetRows is passed unchanged, including the default -1.
			oParam.Add(New CPDBParameter("@TimeID", DbType.Guid, System.Guid.Empty))
			oParam.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(mCPCon.LoginUser.UserId)))
			oParam.Add(New CPDBParameter("@iMaxRecord", DbType.Int16, iRetRows))
			oLookup.CPConnection = mCPCon
			ds = oLookup.executeDataSet("GetTimeById", oParam, CommandType.StoredProcedure)

		Catch ex As Exception
			' On failure the error is logged, and the empty DataSet created above is returned
			' rather than Nothing.
			mCPEx.CopyError(ex, True)
		Finally
			mCPEx.WriteLogs(False)
			oParam = Nothing
		End Try

		Return ds
	End Function

	Public Function GetXMLStructure() As String Implements ITimeBase.GetXMLStructure
		GetXMLStructure = _TimeXMLTemplate
	End Function

End Class
