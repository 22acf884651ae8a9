Imports Albezo.BusinessServices.Publishers
Imports Albezo.BusinessServices.ResourceScheduling
Imports Albezo.CommonServices.CPUtilities
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Framework

Namespace Task
	Partial Public Class Task

		''' <summary>
		''' This function allows the addition of a new task.
		''' </summary>
		''' <returns>Long</returns>
		Public Function AddTask(ByVal sTaskId As String, ByVal sSessionRequestId As String) As Long
			Dim o As DBAccess = Nothing
			Try
				' msConnectionString must not be Nothing. A value longer than one character
				' selects the explicit connection; otherwise the default DBAccess is used.
				If msConnectionString.Length > 1 Then
					o = New DBAccess(msConnectionString, msProvider)
				Else
					o = New DBAccess()
				End If
				Me.Add(sTaskId, o)
				' Work defaults, request link, products, UDFs and dependencies are written only
				' for a valid id list.
				If ValidateGuidList(sTaskId) Then
					oWorkLocations.AddTaskWorkDefaults(sTaskId, o)
					If Not RequestId = "" Then
						AddRequestEntity(sTaskId, o)
					End If
					If T_AssociateProductsChanged Then
						SaveProductAssociate(sTaskId, T_AssociateProducts, o)
					End If
					If Not T_UDFXml = "" Then
						' Elements still tagged with the NULLID element id are rebound to this
						' task before the UDF save, so this must run after Add and before
						' UpdateUDF.
						T_UDFXml = T_UDFXml.Replace("elementid=""" & NULLID & """", "elementid=""" & sTaskId & """")
						Me.UpdateUDF(sTaskId, CreatedBy, o)
					End If
					' sSessionRequestId must not be Nothing. Dependencies are saved only when the
					' flag is set and the id is non-empty.
					If T_UpdateTaskDependency AndAlso sSessionRequestId.Length <> 0 Then
						SaveTaskDependency(sSessionRequestId, CreatedBy, "TSK", o)
					End If
				End If

				' This is the only commit, so a failure in any earlier step, including Add, rolls
				' back the whole task.
				o.CommitTran()
			Catch ex As Exception
				' o is still Nothing if the DBAccess constructor failed. The rollback error is
				' swallowed so the original message is what gets rethrown.
				Try
					o.RollbackTran()
				Catch exc As Exception
				End Try
				' Only the message is carried forward, prefixed with the method name.
				Throw New Exception("Albezo.Task.AddTask -> " & ex.Message)

			Finally
				If Not o Is Nothing Then
					o.ReleaseObjects()
					o = Nothing

				End If
			End Try
			' Success always returns 1; failures surface only as exceptions.
			Return 1
		End Function

		''' <summary>
		''' This method allows modification of the information for a task.
		''' </summary>
		''' <returns>Long</returns>
		Public Function UpdateTask(ByVal sTaskId As String, ByVal sSessionRequestId As String, Optional ByVal sLangId As String = "E", Optional ByVal oldRequestId As String = "") As Long
			Dim o As DBAccess = Nothing
			Dim lErrNum As Long = 0
			Dim sTranslationTableValue As String = String.Empty

			' An invalid id returns 0 without opening a connection.
			If Not ValidateGuidList(sTaskId) Then
				Return lErrNum
			End If

			Try
				If msConnectionString.Length > 1 Then
					o = New DBAccess(msConnectionString, msProvider)
				Else
					o = New DBAccess
				End If

				' A zero in either difference makes GetDateDiff recompute both from the stored
				' task.
				If T_PlannedStartDiff = 0 Or T_PlannedfinishDiff = 0 Then
					GetDateDiff(sTaskId, o)
				End If


				If lErrNum >= 0 Then
					If T_ClearHistory Then
						' History is cleared before Update and before new history is written
						' below, so the row written further down is kept.
						lErrNum = ClearTaskHistory(sTaskId, o)
					End If
					lErrNum = Update(sTaskId, o)
					' A nonzero result counts as True, so the dependent saves run only when Update
					' returns nonzero.
					If lErrNum Then
						' A request id links the task. If it is now empty and an old one was
						' given, the old link is removed instead.
						If Not RequestId = "" Then
							lErrNum = AddRequestEntity(sTaskId, o)
						Else
							If Not oldRequestId = "" Then
								lErrNum = DeleteRequestEntity(sTaskId, oldRequestId, o)
							End If
						End If
						' Work defaults are saved only when all four ids are set, updating an
						' existing row or adding one.
						If (oWorkLocations.WorkLocationGroupID <> "" And oWorkLocations.WorkLocationID <> "" And oWorkLocations.WorkCodeCategoryID <> "" And oWorkLocations.WorkCodeID <> "") Then
							If CheckExistWorkDefault(sTaskId, o) Then
								lErrNum = oWorkLocations.UpdateTaskWorkDefaults(sTaskId, o)
							Else
								lErrNum = oWorkLocations.AddTaskWorkDefaults(sTaskId, o)
							End If
						End If
						If T_AssociateProductsChanged Then
							lErrNum = SaveProductAssociate(sTaskId, T_AssociateProducts, o)
						End If
						If Not T_UDFXml = "" Then
							lErrNum = Me.UpdateUDF(sTaskId, UpdatedBy, o)
						End If
						If T_WriteHistory Then
							lErrNum = Me.InsertTaskHistory(sTaskId, o)
						End If
						If T_UpdateTaskDependency AndAlso sSessionRequestId.Length <> 0 Then
							lErrNum = SaveTaskDependency(sSessionRequestId, UpdatedBy, "TSK", o)
						End If
					End If
				End If
				o.CommitTran()
			Catch ex As Exception
				Try
					o.RollbackTran()
				Catch exc As Exception
				End Try
				Throw New Exception("Albezo.Task.UpdateTask -> " & ex.Message)

			Finally
				If Not o Is Nothing Then
					o.ReleaseObjects()
					o = Nothing
				End If
			End Try
			' This holds the result of the last step that ran; earlier results are overwritten.
			Return lErrNum
		End Function

		''' <summary>
		'''     This function deletes the specified task from the system.
		''' </summary>
		''' <param name="projectId">
		'''     The ProjectId identifying the project
		'''     that owns the task that is to be deleted.
		''' </param>
		''' <param name="taskId">
		'''     The ID of the task to be deleted.
		''' </param>
		''' <param name="updatedBy">
		'''     The id of the resource that is logged in.
		''' </param>
		''' <param name="wbs">
		'''     The WBS of the task that is to be deleted.
		''' </param>
		''' <param name="processId">
		'''     The process id for the transaction
		''' </param>
		''' <returns>
		''' <para>
		''' A return value of 0 indicates that no error occurred and the task
		''' was successfully removed from the system.
		''' </para>
		''' <para>
		''' A return value of 3 indicates that a lock timeout occurred either on
		''' the <see cref="Albezo.Plan.PlanTask">PlanTask</see> record
		''' (for the task to be deleted) or on the <see cref="Albezo.Project.Project">Project</see>
		''' record (for the project owning the task).
		''' </para>
		''' <para>
		''' A return value of 4 indicates that the task could not be deleted as it has
		''' an associated, existing <see cref="Albezo.Request.Request">Request</see>
		''' associated with it.
		''' </para>
		''' </returns>
		Public Function DeleteTask(projectId As String, taskId As String, updatedBy As String, wbs As String, sessionId As Guid, Optional ByVal processId As String = "") As Long
			Dim demandChanges As New List(Of DemandChange)()
			Dim splitDemandChanges As New List(Of DemandChange)()

			' validate taskid
			If Not ValidateGuidList(taskId) Then
				' An invalid id returns 0 without opening a connection.
				Return 0
			End If

			' The procedure needs a GUID process id, so one is generated when the caller gives
			' none.
			If processId = "" Then
				processId = System.Guid.NewGuid().ToString
			End If

			' updatedBy must be a GUID string. This conversion is outside the Try, so a bad value
			' throws an unwrapped FormatException.
			Dim resId As Guid = New Guid(updatedBy)

			' Using disposes the DBAccess, so no ReleaseObjects call is needed here.
			Using dbAccess As DBAccess = If(msConnectionString.Length > 1, New DBAccess(msConnectionString, msProvider), New DBAccess())
				Dim errorNumber As Long
				' Product associations are cleared with an empty list before the lock check. This
				' happens inside the same transaction, so a later failure rolls it back.
				Try
					' Delete all the product assignment in the given task
					errorNumber = SaveProductAssociate(taskId, "", dbAccess)

					' if the record is locked, return value accordingly
					If IsRecordLocked(taskId, updatedBy, dbAccess).Length Then
						' 4 skips the delete procedure entirely. The lock check only tests for a
						' non-empty result.
						errorNumber = 4
					End If

					If errorNumber <> 4 Then
						' delete the requested task and its children (other tables) as well
						Using reader As IDataReader = dbAccess.ExecuteReader(
							"DeleteTask",
							New ArrayList From {
								New CPDBParameter("@ProjectId", DbType.Guid, New Guid(projectId)),
								New CPDBParameter("@WBS", DbType.String, wbs),
								New CPDBParameter("@UpdatedBy", DbType.Guid, resId),
								New CPDBParameter("@TaskId", DbType.Guid, New Guid(taskId)),
								New CPDBParameter("@ProcessId", DbType.Guid, New Guid(processId))
							},
							CommandType.StoredProcedure,
							CommandBehavior.Default,
							miCommandTimeout)

							If reader.Read() Then
								' The first result set's single value replaces the code from
								' SaveProductAssociate, so a 3 or 0 from the procedure is what
								' gets returned.
								errorNumber = reader.GetInt32(0)
							End If
							If reader.NextResult() Then
								While reader.Read()
									' The second result set lists the demand ids removed with the
									' task.
									demandChanges.Add(New DemandChange(ChangeType.Deleted, reader.GetGuid(0)))
								End While
							End If
							If reader.NextResult() Then
								While reader.Read()
									' The third result set holds split demands: a true flag in
									' column 1 means the demand was removed, false means it was
									' changed. They are published separately as TaskWithSplits.
									splitDemandChanges.Add(New DemandChange(If(reader.GetBoolean(1), ChangeType.Deleted, ChangeType.Updated), reader.GetGuid(0)))
								End While
							End If
						End Using

					End If


					' The commit comes before publishing, so subscribers only hear about deletions
					' that were saved. When the lock check set 4, this still commits the cleared
					' product associations and publishes empty lists.
					dbAccess.CommitTran()
					' Add publishing of demand changes after transaction is committed

					DemandChangePublisher.PublishDemandChanges(resId, sessionId, System.Web.HttpContext.Current?.Request.Url, demandChanges, DemandType.Task)
					' Outside a web request HttpContext.Current is Nothing, so a Nothing URL is
					' passed instead of failing.
					DemandChangePublisher.PublishDemandChanges(resId, sessionId, System.Web.HttpContext.Current?.Request.Url, splitDemandChanges, DemandType.TaskWithSplits)

				Catch e As Exception
					Try
						dbAccess.RollbackTran()
					Catch ex2 As Exception
					End Try
					Throw New Exception("Albezo.Task.DeleteTask -> " & e.Message)

				End Try

				' 0 means deleted, 3 a lock timeout from the procedure, 4 a lock found by
				' IsRecordLocked.
				Return errorNumber
			End Using

		End Function

		''' <summary>
		''' This method is used to populate the information of a project.
		''' </summary>
		''' <returns>Hashtable of project information</returns>
		''' <remarks>
		''' This information will be used for the project a task is added to.
		''' </remarks>
		Public Function PopulateProjects(ByVal projectId As String) As Hashtable
			Dim paramArList As New ArrayList
			Dim oHashTable As New Hashtable
			' validate projectid
			If Not ValidateGuidList(projectId) Then
				' An invalid id gives an empty Hashtable.
				Return oHashTable
			End If

			Try
				Dim sSql As String
				' This always uses the default connection, whatever msConnectionString holds.
				Using o As New DBAccess()
					' Left joins keep the project when it has no fiscal office, giving NULL start
					' and end dates. GROUP BY collapses the joined fiscal periods into the
					' earliest start and latest finish of the office's non-deleted periods.
					sSql = "SELECT DISTINCT P.CustomerId, P.EngagementId, P.ProjectId, P.Name Name, isnull(P.AlternateName,'') AlternateName, P.ProjectType, P.Billable ProjectBillable," & _
											" P.PlannedStart, P.PlannedFinish, E.Billable EngagementBillable, E.BillingType, E.DefaultBillingRole, E.BillingOfficeId," & _
											" E.ForceFixedfeeSelection, E.AllowProjectOveride, PFO.FPBillingOfficeId," & _
											" Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate," & _
										   " P.IncludePlannedInRollup," & _
										   " (SELECT dbo.[F_GetCurFPStartDate](@ProjectId, getdate())) CurFPStartDate," & _
										   " p.RestrictTaskPlannedDates AS RestrictTimePlannedDates, p.RestrictTaskPlannedEfforts AS RestrictTimePlannedEfforts, p.RestrictTaskAssignmentPlannedDates, p.RestrictTaskAssignmentPlannedEfforts, p.ServiceSchedulerEnabled " & _
										   "FROM Project P  WITH (NOLOCK) " & _
										   "INNER JOIN Engagement E  WITH (NOLOCK) ON P.EngagementId = E.EngagementID " & _
										   "LEFT OUTER JOIN ProjectFiscalOffice PFO  WITH (NOLOCK) ON P.ProjectId = PFO.ProjectId " & _
										   "LEFT OUTER JOIN BillingOffice BO  WITH (NOLOCK) ON PFO.FPBillingOfficeId = BO.BillingOfficeId " & _
										   "LEFT OUTER JOIN FiscalYear FY  WITH (NOLOCK) ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0 " & _
										   "LEFT OUTER JOIN FiscalPeriod FP  WITH (NOLOCK) ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0 " & _
										   "WHERE P.ProjectId = @ProjectId AND P.Deleted = 0 " & _
										   "GROUP BY P.CustomerId, P.EngagementId, P.ProjectId, P.Name, P.AlternateName, P.ProjectType, P.Billable, " & _
										   "P.PlannedStart, P.PlannedFinish, E.Billable, E.BillingType, E.DefaultBillingRole, E.BillingOfficeId, " & _
										   "E.ForceFixedfeeSelection, E.AllowProjectOveride, PFO.FPBillingOfficeId, P.IncludePlannedInRollup, " & _
										   "p.RestrictTaskPlannedDates, p.RestrictTaskPlannedEfforts, p.RestrictTaskAssignmentPlannedDates, p.RestrictTaskAssignmentPlannedEfforts, " & _
										   "p.ServiceSchedulerEnabled  ORDER BY Name, AlternateName"
					paramArList.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(projectId)))

					' Process reader returned here
					Using reader As IDataReader = o.ExecuteReader(sSql, paramArList, CommandType.Text, CommandBehavior.CloseConnection, Me.miCommandTimeout)
						While reader.Read()
							SetProjectArr(reader, oHashTable)
						End While
					End Using
				End Using

			Catch exp As Exception
				Throw New Exception("Albezo.Task.PopulateProjects -> " & exp.Message)
			Finally
				paramArList.Clear()
			End Try
			Return oHashTable

		End Function

		''' <summary>
		''' This method is used to populate the project information of a task.
		''' </summary>
		''' <returns>The task with its project information.</returns>
		Public Function PopulateTaskProject(ByVal sTaskId As String, ByVal sResourceId As String) As Task
			Dim o As DBAccess = Nothing
			Dim paramArList As New ArrayList
			Dim dr As IDataReader = Nothing
			Dim oTask As Task

			' validate taskid
			If Not ValidateGuidList(sTaskId) Then
				' An invalid id gives an empty Task with no database access.
				Return New Task
			End If

			Try
				If msConnectionString.Length > 1 Then
					o = New DBAccess(msConnectionString, msProvider)
					' The returned task inherits this instance's connection settings.
					oTask = New Task(msProvider, msConnectionString, miCommandTimeout)
				Else
					o = New DBAccess
					oTask = New Task
				End If

				paramArList.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper())))
				paramArList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper())))

				dr = o.ExecuteReader("PopulateTaskProjectInfo", paramArList,
												   CommandType.StoredProcedure, CommandBehavior.CloseConnection, Me.miCommandTimeout)

				' When no row comes back, TaskId stays unset but engagement products and
				' GetAutoTask still run on the empty task.
				If dr.Read Then
					oTask.TaskId = sTaskId.ToUpper()
					AssignTask(dr, oTask)
				End If
				dr.Close()
				paramArList.Clear()

				' Populate Engagement Products
				Me.AssignEngagementProducts(oTask, o)

				' Auto create task if needed
				GetAutoTask(oTask)

			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateTaskProject -> " & ex.Message)
			Finally
				If Not dr Is Nothing Then
					dr.Close()
					dr.Dispose()
					dr = Nothing
				End If
				If Not o Is Nothing Then
					o.ReleaseObjects()
					o = Nothing
				End If
			End Try
			Return oTask
		End Function

		''' <summary>
		''' This method is used to populate a web list containing projects.
		''' </summary>
		''' <returns>DataSet of projects</returns>
		''' <remarks>
		''' This list will be used to show projects availble to add a task to.
		''' </remarks>
		Public Function PopulateProjectList(ByVal sResourceId As String, Optional ByVal sProjectId As String = "", Optional ByVal sAction As String = "") As DataSet
			Dim o As DBAccess = Nothing
			Dim paramArList As ArrayList = Nothing
			Dim sSql As String = String.Empty
			Dim sConvertedMspWhereClause As String

			Dim ds As New DataSet
			Try
				If msConnectionString.Length > 1 Then
					o = New DBAccess(msConnectionString, msProvider)
				Else
					o = New DBAccess
				End If

				' A given project id is returned without membership or MSP filtering.
				If Not sProjectId = "" Then
					sSql = "SELECT DISTINCT P.ProjectId, P.Name Name, isnull(P.AlternateName,'') AlternateName,  P.Billable, E.BillingType, E.ForceFixedfeeSelection, E.Billable, E.AllowProjectOveride,  " & _
						"P.CustomerId, P.EngagementId," & _
						"CAST(CASE WHEN [dbo].[F_GetRMManagerWorkgroupId]('" & NULLID & "',P.ProjectId,'PRJ') = '" & NULLID & "' THEN 0 ELSE 1 END AS BIT) AS IsRSWorkFlow," & _
						"[dbo].[F_AllowSoftBooking](P.ProjectId,'PRJ') IsAllowSoftBooked," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','PRJ') IsPrjLevelRestrict," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','TSK') IsTaskLevelRestrict," & _
						"E.BillingOfficeId,P.ServiceSchedulerEnabled " & _
						" FROM Project P  WITH (NOLOCK)" & _
						" INNER JOIN Engagement E  WITH (NOLOCK) ON P.EngagementId = E.EngagementId " & _
						" WHERE P.Deleted = 0 AND P.ProjectId =? ORDER BY Name, AlternateName"
					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId.ToUpper()), ParameterDirection.Input))
					Me.ExecuteToDataset(sSql, paramArList, ds, "")
				Else
					' exclude converted MSP projects
					sConvertedMspWhereClause = " AND P.MSP_ProjectId IS NULL "

					' The UNION merges projects the resource manages and those it co-manages where
					' CoMgrAddNewTask = 1, dropping duplicates. IsRSWorkFlow is 1 when the
					' workgroup function returns anything other than NULLID.
					sSql = "SELECT DISTINCT P.ProjectId, P.Name Name, isnull(P.AlternateName,'') AlternateName,  P.Billable, E.BillingType, E.ForceFixedfeeSelection, E.Billable, E.AllowProjectOveride,  P.CustomerId, P.EngagementId," & _
						"CAST(CASE WHEN [dbo].[F_GetRMManagerWorkgroupId]('" & NULLID & "',P.ProjectId,'PRJ') = '" & NULLID & "' THEN 0 ELSE 1 END AS BIT) AS IsRSWorkFlow," & _
						"[dbo].[F_AllowSoftBooking](P.ProjectId,'PRJ') IsAllowSoftBooked," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','PRJ') IsPrjLevelRestrict," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','TSK') IsTaskLevelRestrict," & _
						"E.BillingOfficeId,P.ServiceSchedulerEnabled " & _
						" FROM Project P  WITH (NOLOCK)" & _
						" INNER JOIN ManageMember MM  WITH (NOLOCK) ON P.ProjectId = MM.ProjectId " & _
						" AND MM.ResourceId = ? " & _
						" INNER JOIN Engagement E  WITH (NOLOCK) ON P.EngagementId = E.EngagementId " & _
						" WHERE P.Deleted = 0 " & sConvertedMspWhereClause & " UNION " & _
						" SELECT DISTINCT P.ProjectId, P.Name Name, isnull(P.AlternateName,'') AlternateName,  P.Billable, E.BillingType, E.ForceFixedfeeSelection, E.Billable, E.AllowProjectOveride,  P.CustomerId, P.EngagementId," & _
						"CAST(CASE WHEN [dbo].[F_GetRMManagerWorkgroupId]('" & NULLID & "',P.ProjectId,'PRJ') = '" & NULLID & "' THEN 0 ELSE 1 END AS BIT) AS IsRSWorkFlow," & _
						"[dbo].[F_AllowSoftBooking](P.ProjectId,'PRJ') IsAllowSoftBooked," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','PRJ') IsPrjLevelRestrict," & _
						"[dbo].[F_IsAllowLevelResourceRequest](P.ProjectId,'PRJ','TSK') IsTaskLevelRestrict," & _
						"E.BillingOfficeId,P.ServiceSchedulerEnabled " & _
						" FROM Project P  WITH (NOLOCK)" & _
						" INNER JOIN CoManageMember CM  WITH (NOLOCK) ON P.ProjectId = CM.ProjectId AND P.CoMgrAddNewTask = 1 " & _
						" AND CM.ResourceId = ?  " & _
					  " INNER JOIN Engagement E  WITH (NOLOCK) ON P.EngagementId = E.EngagementId " & _
						" WHERE P.Deleted = 0 " & sConvertedMspWhereClause & " ORDER BY Name, AlternateName"

					paramArList = New ArrayList
					' Placeholders are '?', so parameters bind by position. The first fills the
					' ManageMember half and the second the CoManageMember half.
					paramArList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId.ToUpper()), ParameterDirection.Input))
					paramArList.Add(New CPDBParameter("@ResourceId1", DbType.Guid, New Guid(sResourceId.ToUpper()), ParameterDirection.Input))
					Me.ExecuteToDataset(sSql, paramArList, ds, "")
				End If

			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateProjectList -> " & ex.Message)
			Finally
				If Not paramArList Is Nothing Then
					paramArList.Clear()
					paramArList = Nothing
				End If
				If Not o Is Nothing Then
					o.ReleaseObjects()
				End If
			End Try
			Return ds
		End Function

		''' <summary>
		''' This method is used to populate Request Project Information.
		''' </summary>
		''' <param name="sRequestId">RequestId to be populated.</param>
		''' <returns>DataSet containing Request Project Information.</returns>
		Public Function PopulateReqProjectInfo(ByVal sRequestId As String) As DataSet
			Dim paramArList As ArrayList = Nothing
			Dim sSql As String = String.Empty
			Dim ds As New DataSet

			Try
				sSql = "SELECT R.Description, R.Details, R.RequestNum, RE.EntityId " & _
										" FROM Request R  WITH (NOLOCK),RequestEntity RE  WITH (NOLOCK) " & _
										" WHERE R.Requestid = RE.RequestId and RE.requestentitytype = 'P' and RE.Action = 'R' and R.RequestId=?"

				paramArList = New ArrayList
				paramArList.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId.ToUpper()), ParameterDirection.Input))
				Me.ExecuteToDataset(sSql, paramArList, ds, "")

				' This is the fallback when the request has no project entity row. Reset drops the
				' empty table so the result is still Tables(0), with a NULL EntityId.
				If ds.Tables(0).Rows.Count = 0 Then
					ds.Reset()
					sSql = "SELECT R.Description, R.Details, R.RequestNum, NULL EntityId" & _
										" FROM Request R  WITH (NOLOCK) where R.RequestId=?"

					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId.ToUpper()), ParameterDirection.Input))
					Me.ExecuteToDataset(sSql, paramArList, ds, "")
				End If

			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateReqProjectInfo -> " & ex.Message)
			Finally
				If Not paramArList Is Nothing Then
					paramArList.Clear()
					paramArList = Nothing
				End If
			End Try
			Return ds
		End Function

		''' <summary>
		''' This method is used to populate the task phases available to a resource.
		''' </summary>
		''' <returns>DataSet of task phases.</returns>
		Public Function PopulateTaskPhase(ByVal sResourceId As String) As DataSet
			Dim paramArList As ArrayList = Nothing
			Dim GlobalWorkgroupId As String = Nothing
			Dim WorkgroupId As String = Nothing
			Dim ds As New DataSet
			Try
				GetWGIds(sResourceId, GlobalWorkgroupId, WorkgroupId)
				' Both workgroup ids are required. Otherwise the DataSet is returned with no
				' tables, so callers must check Tables.Count.
				If GlobalWorkgroupId IsNot Nothing And WorkgroupId IsNot Nothing Then
					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@tablename", DbType.String, "ProjectPhase", ParameterDirection.Input))
					paramArList.Add(New CPDBParameter("@globalworkgroupid", DbType.Guid, New Guid(GlobalWorkgroupId.ToUpper()), ParameterDirection.Input))
					paramArList.Add(New CPDBParameter("@workgroupid", DbType.Guid, New Guid(WorkgroupId.ToUpper()), ParameterDirection.Input))

					Me.ExecuteSPToDataset("FindLookupCode", paramArList, ds, "")
				End If
			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateTaskPhase -> " & ex.Message)
			Finally
				If Not paramArList Is Nothing Then
					paramArList.Clear()
					paramArList = Nothing
				End If
			End Try
			Return ds
		End Function

		''' <summary>
		''' This method is used to populate a web list containing fixed fee title.
		''' </summary>
		''' <param name="sEngagementId">EngagementId to be used.</param>
		''' <param name="sFixedFeeId">Fixed Fee Id of the selected fixedfee title, or NULL if no fixedfee title has been selected yet.</param>
		''' <returns>DataSet of fixed fee schedules</returns>
		Public Function PopulateFixedFee(ByVal sEngagementId As String, ByVal sFixedFeeId As String) As DataSet
			Dim paramArList As ArrayList = Nothing
			Dim sSql As String = String.Empty
			Dim ds As New DataSet

			Try
				' Len treats Nothing as 0. With no selection, only linkable, non-deleted schedules
				' are listed.
				If Len(sFixedFeeId) = 0 Or sFixedFeeId = NULLID Then
					sSql = "SELECT FixedFeeID, left(isnull(Deliverable,''),20) Deliverable, " & _
					 " isnull(BillingDate,'')  BillingDate, isnull(BillingAmount,0) BillingAmount " & _
						 " FROM FixedFeeSchedule  WITH (NOLOCK)" & _
						" WHERE EngagementId= ? and Deleted=0 and AllowTaskLink=1 " & _
					" ORDER BY Deliverable, BillingDate, BillingAmount"

					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(sEngagementId.ToUpper()), ParameterDirection.Input))
				Else
					' The second half adds the selected schedule even if it is deleted or no
					' longer linkable, so the current choice still shows. Deliverable is cut to 20
					' characters.
					sSql = "SELECT FixedFeeID, left(isnull(Deliverable,''),20) Deliverable, " & _
						 " isnull(BillingDate,'')  BillingDate, isnull(BillingAmount,0) BillingAmount " & _
						 " FROM FixedFeeSchedule  WITH (NOLOCK)" & _
						 " WHERE EngagementId= ? and Deleted=0 and AllowTaskLink=1 " & _
						 " UNION " & _
						 "SELECT FixedFeeID, left(isnull(Deliverable,''),20) Deliverable," & _
						 " isnull(BillingDate,'')  BillingDate, isnull(BillingAmount,0) BillingAmount " & _
						 " FROM FixedFeeSchedule  WITH (NOLOCK)" & _
						 " WHERE FixedFeeId = ?" & _
						 " ORDER BY Deliverable, BillingDate, BillingAmount"

					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(sEngagementId.ToUpper()), ParameterDirection.Input))
					paramArList.Add(New CPDBParameter("@FixedFeeId", DbType.Guid, New Guid(sFixedFeeId.ToUpper()), ParameterDirection.Input))
				End If

				Me.ExecuteToDataset(sSql, paramArList, ds, "")

			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateFixedFee -> " & ex.Message)
			Finally
				If Not paramArList Is Nothing Then
					paramArList.Clear()
					paramArList = Nothing
				End If
			End Try
			Return ds
		End Function

		''' <summary>
		'''     This method is used to populate a web list containing the functions
		'''     that can be assigned to a task.
		''' </summary>
		''' <param name="sResourceId">
		'''     The ResourceId of the resource for which the function list will be displayed.
		'''     If specified, functions assigned to that resource are listed first; otherwise,
		'''     all functions will be listed.
		''' </param>
		''' <returns>
		'''     A dataset representing the functions to be displayed with each assigned function's
		'''     name and functionid.
		''' </returns>
		Public Function PopulateFunctions(Optional ByVal sResourceId As String = "") As DataSet
			Dim paramArList As ArrayList = Nothing
			Dim sSql As String = String.Empty
			Dim ds As New DataSet

			Try
				If sResourceId = "" Then
					sSql = "SELECT f.FunctionId, f.Name Name, 0 ResF " & _
							"FROM FunctionDescription f   WITH (NOLOCK) " & _
							" WHERE f.Deleted=0 " & _
							"ORDER BY ResF, Name"

				Else
					' ResF is 0 for functions assigned to the resource and 1 for the rest, so
					' ORDER BY ResF lists assigned functions first.
					sSql = "SELECT f.FunctionId, f.Name Name, 0 ResF " & _
						"FROM FunctionDescription f   WITH (NOLOCK) " & _
						" WHERE f.Deleted=0 AND f.FunctionId IN " & _
						"(SELECT rf.FunctionId FROM ResourceFunction rf  WITH (NOLOCK) WHERE rf.ResourceId=?) " & _
						" UNION " & _
						" SELECT f.FunctionId, f.Name Name, 1 ResF " & _
						"FROM FunctionDescription f  WITH (NOLOCK) " & _
						" WHERE f.Deleted=0 AND f.FunctionId NOT IN " & _
						"(SELECT rf.FunctionId FROM ResourceFunction rf  WITH (NOLOCK) WHERE rf.ResourceId=?) " & _
						"ORDER BY ResF, Name"

				End If

				If sResourceId <> "" Then

					paramArList = New ArrayList
					paramArList.Add(New CPDBParameter("@ResId1", DbType.Guid, New Guid(sResourceId.ToUpper()), ParameterDirection.Input))
					paramArList.Add(New CPDBParameter("@ResId2", DbType.Guid, New Guid(sResourceId.ToUpper()), ParameterDirection.Input))
				End If

				' With no resource id, paramArList stays Nothing and the query has no
				' placeholders.
				Me.ExecuteToDataset(sSql, paramArList, ds, "")
			Catch ex As Exception
				Throw New Exception("Albezo.Task.PopulateFunctions -> " & ex.Message)
			Finally
				If Not paramArList Is Nothing Then
					paramArList.Clear()
					paramArList = Nothing
				End If

			End Try

			Return ds

		End Function

	End Class
End Namespace
