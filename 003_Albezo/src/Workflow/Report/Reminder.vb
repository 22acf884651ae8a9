Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.Report
	Public Class Reminder

		''' <summary>
		''' Get reminder for a resource based on the security token.
		''' </summary>
		''' <param name="oToken">A security token.</param>
		''' <param name="strEntity">The Entity of the reminder of a resource.</param>
		''' <param name="strResourceId">The recource to get reminder for.</param>
		''' <returns>A data set containing reminder information.</returns>
		''' <remarks></remarks>
		Public Function GetWorkflowReminder(ByVal oToken As SecurityToken, ByVal strEntity As String, ByVal strResourceId As String) As DataSet
			If strEntity Is Nothing Or strResourceId Is Nothing Then Throw New ArgumentException
			Try
				Return WFGetWorkflowReminder(strEntity, strResourceId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Get entity display name.
		''' </summary>
		''' <param name="oToken">A security token.</param>
		''' <param name="strEntityId">The entity id to get its display name.</param>
		''' <param name="strLookup">Database lookup query string.</param>
		''' <returns>A data set containing result.</returns>
		''' <remarks></remarks>
		Public Function GetEntityDisplayName(ByVal oToken As SecurityToken, ByVal strEntityId As String, ByVal strLookup As String) As DataSet
			If strEntityId Is Nothing Or strLookup Is Nothing Then Throw New ArgumentException
			Try
				Return WFGetEntityDisplayNameDs(strEntityId, strLookup)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Get items created by a resource based on the security token.
		''' </summary>
		''' <param name="token">A security token.</param>
		''' <param name="entity">The entity name to get item.</param>
		''' <param name="entityId">The id to get item.</param>
		''' <returns>A data set containing result.</returns>
		''' <remarks></remarks>
		Public Function GetRelatedWorkflowSteps(ByVal token As SecurityToken, ByVal entity As String, ByVal entityId As String) As DataSet
			If entity Is Nothing OrElse entityId Is Nothing Then Throw New ArgumentException
			Try
				Return WFGetRelatedWorkflowSteps(token, entity, entityId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Retrieve the workflow reminder for a resource.
		''' </summary>
		''' <param name="strEntity">The Entity to get reminder.</param>
		''' <param name="strResourceId">The resource to get reminder.</param>
		''' <returns>A data set containing workflow reminder information.</returns>
		''' <remarks></remarks>
		Private Function WFGetWorkflowReminder(ByVal strEntity As String, ByVal strResourceId As String) As DataSet
			Dim oDataAccess As DBAccess = New DBAccess
			Dim oDBParams As New ArrayList
			Dim dsWorkflowReminder As New DataSet
			Dim sSql As String
			Try
				sSql = "GetWorkflowReminder"
				oDBParams.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
				oDBParams.Add(New CPDBParameter("@ResId", DbType.Guid, (New SqlTypes.SqlGuid(strResourceId).Value)))
				dsWorkflowReminder = oDataAccess.ExecuteDataSet(sSql, oDBParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
				Return dsWorkflowReminder.Copy
			Catch ex As Exception
				' rethrow exception to DCT layer
				Throw New Exception(ex.Message, ex)
			Finally
				If Not dsWorkflowReminder Is Nothing Then
					dsWorkflowReminder.Dispose()
					dsWorkflowReminder = Nothing
				End If
				If Not oDataAccess Is Nothing Then
					oDataAccess.ReleaseObjects()
					oDataAccess = Nothing
				End If
				If Not oDBParams Is Nothing Then oDBParams = Nothing
				If sSql IsNot Nothing Then sSql = Nothing
			End Try
		End Function

		''' <summary>
		''' Retrieve the workflow steps for a resource.
		''' </summary>
		''' <param name="token">The security token.</param>
		''' <param name="entity">The entity name.</param>
		''' <param name="entityId">The entity Id.</param>
		''' <returns>A data set containing items created by the resource.</returns>
		''' <remarks></remarks>
		Private Function WFGetRelatedWorkflowSteps(ByVal token As SecurityToken, ByVal entity As String, ByVal entityId As String) As DataSet
			Dim dbParams As New ArrayList
			Dim ds As New DataSet
			Try
				Using dba As New DBAccess
					With dbParams
						.Add(New CPDBParameter("@ResourceId", DbType.String, token.ResourceId))
						.Add(New CPDBParameter("@Entity", DbType.String, entity))
						.Add(New CPDBParameter("@EntityId", DbType.String, entityId))
					End With
					ds = dba.ExecuteDataSet("GetRelatedWorkflowSteps", dbParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
					Return ds.Copy
				End Using
			Catch ex As Exception
				' Rethrow exception to DCT layer
				Throw New Exception(ex.Message, ex)
			Finally
				If Not ds Is Nothing Then
					ds.Dispose()
					ds = Nothing
				End If
				If Not dbParams Is Nothing Then
					dbParams = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Retrieve the display name of an entity.
		''' </summary>
		''' <param name="strEntityId">The entity ID to lookup.</param>
		''' <param name="strLookup">The lookup query.</param>
		''' <returns>A data set containging result.</returns>
		''' <remarks></remarks>
		Private Function WFGetEntityDisplayNameDs(ByVal strEntityId As String, ByVal strLookup As String) As DataSet
			Dim oDataAccess As DBAccess = New DBAccess
			Dim oDBParams As New ArrayList
			Dim dsLookUp As New DataSet
			Try
				oDBParams.Add(New CPDBParameter("@EntityId", DbType.Guid, (New SqlTypes.SqlGuid(strEntityId).Value)))
				dsLookUp = oDataAccess.ExecuteDataSet(strLookup & "?", oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
				Return dsLookUp.Copy
			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				If Not dsLookUp Is Nothing Then
					dsLookUp.Dispose()
					dsLookUp = Nothing
				End If
				If Not oDataAccess Is Nothing Then
					oDataAccess.ReleaseObjects()
					oDataAccess = Nothing
				End If
				If Not oDBParams Is Nothing Then oDBParams = Nothing
			End Try
		End Function

	End Class
End Namespace
