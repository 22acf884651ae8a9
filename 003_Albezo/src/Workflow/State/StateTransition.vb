' Manages workflow state transitions and their related rows in the database: creating, reading,
' updating and soft-deleting transitions, checking for duplicates, and saving per-transition
' participant access from an XML document. Callers fill the public structStateTransition
' structure, then call a public method that checks the 'WFA' feature for a resource id and hands
' off to a private WF* method that builds parameterised SQL and runs it through DBAccess. Update
' and full delete run several statements on one DBAccess, so these statements commit or roll back
' together. Update must recode process steps before the transition row changes, because the
' original codes are read from the stored row. The read-only properties query the database on
' every read, keyed by structStateTransition.Transitionid.
Imports System
Imports System.Data
Imports System.Text
Imports System.Xml

Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.Serialization
Imports Albezo.Core

Namespace Workflow.State

	''' <summary>
	''' Instances are stateful: values that one call writes into structStateTransition, for example
	''' through ExistTransition or GetStateTransition, are what the next call on the same instance
	''' reads.
	''' </summary>
	Public Class StateTransition
		''' <summary>
		''' Query settings that GetList passes to CommonUIComponents.GetComboBoxList. The
		''' constructor resets them to empty values with an AnsiString parameter type.
		''' </summary>
		Public structDropDownList As New CommonUIComponents.DropDownList
		''' <summary>
		''' Shared input and output for the instance methods. ResourceId is both the id checked for
		''' the 'WFA' feature and the id written to CreatedBy/UpdatedBy, and Transitionid keys every
		''' lookup.
		''' </summary>
		Public structStateTransition As StateTransitionInfo

#Region " Consruction "

		''' <summary>
		''' Both structures start from known defaults. GUID fields hold the empty GUID's string form
		''' rather than an empty string, so Transitionid has non-zero length until a caller blanks
		''' it.
		''' </summary>
		Public Sub New()
			'Reset structure fields
			Call ResetDropDownList()
			Call ResetStateTransition()
		End Sub

#End Region

#Region " Method Calling Input Variables by Properities "

		''' <summary>
		''' Builds a new combo-box list on each read from the current structDropDownList settings,
		''' so Query and the related fields must be set before reading.
		''' </summary>
		Public ReadOnly Property GetList() As ICollection
			Get
				Return (New CommonUIComponents).GetComboBoxList(structDropDownList)
			End Get
		End Property

		''' <summary>
		''' This property and the three below run a fresh query on each read, against non-deleted
		''' rows for structStateTransition.Transitionid. Each returns an empty string when the
		''' result is Nothing.
		''' </summary>
		Public ReadOnly Property TransitionName() As String
			Get
				Return GetTransitionName()
			End Get
		End Property

		Public ReadOnly Property TransitionDescription() As String
			Get
				Return GetTransitionDescription()
			End Get
		End Property

		Public ReadOnly Property TransitionFromState() As String
			Get
				Return GetTransitionFromState()
			End Get
		End Property

		Public ReadOnly Property TransitionToState() As String
			Get
				Return GetTransitionToState()
			End Get
		End Property

		'DeleteTransition, delete a Transition
		Public Function DeleteTransition() As Boolean
			' The feature check uses structStateTransition.ResourceId, so set ResourceId and
			' Transitionid before calling. On success WFDeleteTransition returns True; a failure
			' is rethrown after its rollback.
			If CPFeatures.CheckFeature(structStateTransition.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.DeleteTransition() - User Does not have required feature!")
			End If

			Try
				Return WFDeleteTransition()
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' The caller must supply Transitionid; the insert does not generate one.
		''' </summary>
		Public Sub CreateStateTransition()
			If CPFeatures.CheckFeature(structStateTransition.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.CreateStateTransition() - User Does not have required feature!")
			End If

			Try
				Call WFCreateStateTransition()
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Sub UpdateStateTransition()
			If CPFeatures.CheckFeature(structStateTransition.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.UpdateStateTransition() - User Does not have required feature!")
			End If

			' One DBAccess is shared by both steps, so the code changes and the transition row
			' update commit together or roll back together.
			Dim oDbAccess As New DBAccess

			Try
				' Order matters. WFChangeStateCode reads the stored from/to state codes through
				' GetTransitionStateCode, so it must run before WFUpdateStateTransition writes the
				' new FromStateId and ToStateId.
				Call WFChangeStateCode(oDbAccess)
				Call WFUpdateStateTransition(oDbAccess)
				oDbAccess.CommitTran()
			Catch ex As Exception
				oDbAccess.RollbackTran()
				Throw ex
			Finally
				' ReleaseObjects runs after either the commit or the rollback.
				If oDbAccess IsNot Nothing Then oDbAccess.ReleaseObjects()
			End Try
		End Sub

		''' <summary>
		''' Loads Name, Description, the from/to state ids and StateDefinitionID into
		''' structStateTransition. ResourceId is reset to the empty GUID string during the load, so
		''' set it again before any later call that checks features or writes audit ids.
		''' </summary>
		Public Sub GetStateTransition()
			If CPFeatures.CheckFeature(structStateTransition.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.GetStateTransition() - User Does not have required feature!")
			End If

			Try
				Call WFGetStateTransition()
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		''' <summary>
		''' Soft-deletes only the WorkflowStateTransition row; DeleteTransition also marks the
		''' related access, process and step rows. Inputs come from the arguments, not from
		''' structStateTransition, and the feature check uses the token's ResourceId.
		''' </summary>
		Public Sub DeleteStateTransition(oToken As SecurityToken, Transitionid As String, Resourceid As String)
			' A missing token or a missing resource id raises ArgumentException before any
			' database work.
			If oToken Is Nothing Or Resourceid Is Nothing Then
				Throw New ArgumentException
			End If

			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.DeleteStateTransition() - User Does not have required feature!")
			End If

			Try
				Call WFDeleteStateTransition(Transitionid, Resourceid)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		''' <summary>
		''' Marks every access row of the given transition as deleted and stamps Resourceid as the
		''' updater.
		''' </summary>
		Public Sub DeleteWorkflowStateTransitionAccess(oToken As SecurityToken, Transitionid As String, Resourceid As String)
			If oToken Is Nothing Or Transitionid Is Nothing Then
				Throw New ArgumentException
			End If

			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.DeleteWorkflowStateTransitionAccess() - User Does not have required feature!")
			End If

			Try
				Call WFDeleteWorkflowStateTransitionAccess(Transitionid, Resourceid)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		''' <summary>
		''' Applies a batch of participant access changes described by sXml to one transition. All
		''' four arguments are required, and the feature check uses the token's ResourceId.
		''' </summary>
		Public Sub WorkflowStateTransitionAccess(oToken As SecurityToken, sXml As String, sTransitionId As String, sResourceId As String)
			If oToken Is Nothing Or sXml Is Nothing Or sTransitionId Is Nothing Or sResourceId Is Nothing Then
				Throw New ArgumentException
			End If

			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.State.StateTransition.WorkflowStateTransitionAccess() - User Does not have required feature!")
			End If

			Try
				Call WFWorkflowStateTransitionAccess(sXml, sTransitionId, sResourceId)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		''' <summary>
		''' Writes the three ids into structStateTransition before the check, so they stay there for
		''' later calls on this instance. Returns True when another non-deleted transition already
		''' links the same from and to states.
		''' </summary>
		Public Function ExistTransition(sTransitionId As String, sFromStateId As String, sToStateId As String) As Boolean
			If CPFeatures.CheckFeature(structStateTransition.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.UpdateStepTransition() - User Does not have required feature!")
			End If

			Try
				With structStateTransition
					.Transitionid = sTransitionId
					.FromStateId = sFromStateId
					.ToStateId = sToStateId
				End With

				Return WFExistTransition()
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Returns the Name of a WorkflowStateStep, or an empty string when the id matches no row.
		''' </summary>
		Public Function GetStateName(oToken As SecurityToken, sStateStepId As String) As String
			If oToken Is Nothing Then
				Throw New ArgumentException
			End If

			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.UpdateStepTransition() - User Does not have required feature!")
			End If

			Try
				Return WFGetStateName(sStateStepId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

#End Region

#Region " Private structures of Input Properties "

		''' <summary>
		''' Clears the drop-down settings: ParameterDataType defaults to AnsiString, IsParameterList
		''' to False and Count to zero.
		''' </summary>
		Private Sub ResetDropDownList()
			With structDropDownList
				.Query = String.Empty
				.Parameter = String.Empty
				.ParameterValue = String.Empty
				.ParameterDataType = DbType.AnsiString
				.FirstElement = String.Empty
				.DataTextField = String.Empty
				.DataValueField = String.Empty
				.IsParameterList = False
				.Count = 0
			End With
		End Sub

		''' <summary>
		''' Every id field, including ResourceId, becomes the empty GUID string; Name and
		''' Description become empty strings.
		''' </summary>
		Private Sub ResetStateTransition()
			With structStateTransition
				.Transitionid = System.Guid.Empty.ToString
				.Name = String.Empty
				.Description = String.Empty
				.FromStateId = System.Guid.Empty.ToString
				.ToStateId = System.Guid.Empty.ToString
				.ResourceId = System.Guid.Empty.ToString
				.StateDefinitionID = System.Guid.Empty.ToString
			End With
		End Sub

#End Region

#Region " Private Methods "

		''' <summary>
		''' Inserts one transition row with ShapeCode 'TRA', Deleted 0 and CreatedOn from the
		''' database clock. The ? placeholders carry no names, so the six parameters fill them in
		''' list order, and that order must match the column list.
		''' </summary>
		Private Sub WFCreateStateTransition()
			Dim sSql As String = String.Empty
			Dim oDBAccess As New DBAccess
			Dim alParameters As New ArrayList

			Try
				sSql = "INSERT INTO workflowstatetransition (TransitionId, FromStateId,ToStateId,Name,Description, ShapeCode, CreatedBy, CreatedOn, Deleted) VALUES (?,?,?,?,?,'TRA',?, GetDate(),0)"

				With structStateTransition
					alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
					alParameters.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(.FromStateId)))
					alParameters.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(.ToStateId)))
					alParameters.Add(New CPDBParameter("@Name", DbType.String, .Name))
					alParameters.Add(New CPDBParameter("@Description", DbType.String, .Description))
					alParameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
				End With

				' Runs on its own DBAccess, which Finally releases whether or not the insert
				' succeeds.
				oDBAccess.ExecuteNonQuery(sSql, alParameters, CommandType.Text, 0)
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDBAccess IsNot Nothing Then
					oDBAccess.ReleaseObjects()
				End If
			End Try
		End Sub

		''' <summary>
		''' Updates the name, description, both state ids and the audit fields on the caller's open
		''' transaction. It neither commits nor releases oDbAccess; UpdateStateTransition does both.
		''' </summary>
		Private Sub WFUpdateStateTransition(ByRef oDbAccess As DBAccess)
			Dim sSql As String = String.Empty
			Dim oParams As ArrayList = Nothing

			Try
				sSql = "update workflowstatetransition set Name=?,Description=?, FromStateId=?,ToStateId=?, UpdatedBy=?, UpdatedOn=getdate() where TransitionId = ? "

				With structStateTransition
					oParams = New ArrayList()
					oParams.Add(New CPDBParameter("@Name", DbType.String, .Name))
					oParams.Add(New CPDBParameter("@Description", DbType.String, .Description))
					oParams.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(.FromStateId)))
					oParams.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(.ToStateId)))
					oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
					oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
				End With

				oDbAccess.ExecuteWithTran(sSql, oParams, CommandType.Text, 0)
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			End Try
		End Sub

		''' <summary>
		''' Keeps process steps in line with a changed transition: when the from-state or to-state
		''' code differs from the stored one, it recodes matching 'STP' steps of the transition's
		''' process definition to the new code and the new state's name. Example: stored from-code
		''' 'A' and new from-code 'B' give one run with NewCode 'B', OldCode 'A' and FirstStep=1. If
		''' the to-codes also differ, a second run reuses the same batch with FirstStep=0 and the
		''' to-codes.
		''' </summary>
		Private Sub WFChangeStateCode(ByRef oDbAccess As DBAccess)
			Dim oSql As New StringBuilder
			Dim oParams As ArrayList = Nothing
			Dim sOriginalProcessCode As String = String.Empty
			Dim sOriginalToProcessCode As String = String.Empty
			Dim sNewProcessCode As String = String.Empty

			Try
				With structStateTransition
					' The stored codes are read before any write on oDbAccess.
					' GetTransitionStateCode keys its lookup on structStateTransition.Transitionid
					' and opens its own connection.
					sOriginalProcessCode = GetTransitionStateCode(.Transitionid)
					sOriginalToProcessCode = GetTransitionStateCode(.Transitionid, True)

					'Update First Step Code
					oSql.Append("Declare @Name AS  NVARCHAR(255) ")
					' The three ? placeholders are filled in order by the transition id, the new
					' code and the old code, so each parameter list below must keep that order
					' whatever the parameters are named.
					oSql.Append("Declare @TransitionId AS UNIQUEIDENTIFIER ")
					oSql.Append("Declare @NewCode AS VARCHAR(38) ")
					oSql.Append("Declare @OldCode AS VARCHAR(38) ")
					oSql.Append("SET @TransitionId=? ")
					oSql.Append("SET @NewCode=? ")
					oSql.Append("SET @OldCode=? ")
					' @Name comes from the state step with the new code inside the state
					' definition of the transition's non-deleted process definition. If no step
					' matches, @Name stays NULL from its declaration and the steps' Name is set to
					' NULL.
					oSql.Append("SELECT @Name=Name FROM WorkflowStateStep WHERE Code=@NewCode AND ")
					oSql.Append("WorkflowStateDefinitionId=(SELECT WorkflowStateDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId=@TransitionId ")
					oSql.Append("AND Deleted=0) ")
					' Only steps of type 'STP' whose current Code equals the old code change. The
					' FirstStep filter appended below decides whether the start step or the other
					' steps are touched.
					oSql.Append("UPDATE WorkflowProcessStep SET Code=@NewCode, Name=@Name WHERE StepType='STP' AND ProcessStepId ")
					oSql.Append("IN(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId= ")
					oSql.Append("( SELECT WorkflowProcessDefinitionId  FROM WorkflowProcessDefinition WHERE TransitionId=@TransitionId) AND Code=@OldCode) ")

					sNewProcessCode = GetStateCode(.FromStateId)
					' The comparison ignores case: 'draft' against 'DRAFT' counts as unchanged and
					' skips the update.
					If String.Compare(sOriginalProcessCode, sNewProcessCode, True) <> 0 Then
						oSql.Append("AND FirstStep=1 ")

						oParams = New ArrayList()
						oParams.Add(New CPDBParameter("@TransitionId1", DbType.Guid, Utility.GetGUID(.Transitionid)))
						oParams.Add(New CPDBParameter("@NewCode1", DbType.String, sNewProcessCode))
						oParams.Add(New CPDBParameter("@OrigFromCode", DbType.String, sOriginalProcessCode))

						' Auto-transition configuration is retired only when at least one start
						' step was actually recoded.
						If oDbAccess.ExecuteWithTran(oSql.ToString, oParams, CommandType.Text, 0) > 0 Then
							Call RemoveAutoTransitionConfiguration(.Transitionid, oDbAccess)
						End If
					End If

					sNewProcessCode = GetStateCode(.ToStateId)
					If String.Compare(sOriginalToProcessCode, sNewProcessCode, True) <> 0 Then
						' Reuses the same batch text, swapping the start-step filter appended in
						' the from-state branch for one that selects non-start steps.
						oSql.Replace("FirstStep=1", "FirstStep=0")

						oParams = New ArrayList()
						oParams.Add(New CPDBParameter("@TransitionId2", DbType.Guid, Utility.GetGUID(.Transitionid)))
						oParams.Add(New CPDBParameter("@NewCode2", DbType.String, sNewProcessCode))
						oParams.Add(New CPDBParameter("@OrigtoCode", DbType.String, sOriginalToProcessCode))

						oDbAccess.ExecuteWithTran(oSql.ToString, oParams, CommandType.Text, 0)
					End If
				End With
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			End Try
		End Sub

		''' <summary>
		''' Soft-deletes the transition's auto-transition configuration rows on the caller's
		''' transaction, after the start step's code has changed.
		''' </summary>
		Private Sub RemoveAutoTransitionConfiguration(sTransitionId As String, ByRef oDbAccess As DBAccess)
			Dim oSql As New StringBuilder()
			Dim oParams As New ArrayList

			Try
				'Remove correlated AutoTransitionConfiguration if Start Step is changed
				oSql.Append("UPDATE WorkflowAutoTransitionConfig SET Deleted=1 WHERE TransitionId=? ")

				' Runs on the caller's DBAccess, so this change commits or rolls back with the
				' step recoding.
				oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))
				oDbAccess.ExecuteWithTran(oSql.ToString, oParams, CommandType.Text, 0)
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			End Try
		End Sub

		''' <summary>
		''' Looks up a state step's Code on its own connection. An unknown id yields an empty
		''' string, which compares unequal to any non-empty stored code.
		''' </summary>
		Private Function GetStateCode(sStateStepId As String) As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim oSql As New StringBuilder

			Try
				oSql.Append("SELECT Code FROM WorkflowStateStep WHERE StateStepId=? ")
				alParameters.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateStepId)))

				Dim oResult As Object = oDbAccess.ExecuteScalar(oSql.ToString, alParameters, CommandType.Text, 0)
				If oResult IsNot Nothing Then
					Return oResult.ToString
				End If

				Return String.Empty
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		''' <summary>
		''' bGetToStateCode picks which end of the stored transition to read: False, the default,
		''' returns the from-state step's Code and True returns the to-state step's Code. A missing
		''' transition or step gives an empty string.
		''' </summary>
		Private Function GetTransitionStateCode(sTransitionId As String, Optional bGetToStateCode As Boolean = False) As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim oSql As New StringBuilder

			Try
				If Not bGetToStateCode Then ' Get FromStateCode
					oSql.Append("SELECT Code FROM WorkflowStateStep WHERE StateStepId=( ")
					oSql.Append("SELECT FromStateId FROM WorkflowStateTransition WHERE TransitionId=?)")
				Else ' Get ToStateCode
					oSql.Append("SELECT Code FROM WorkflowStateStep WHERE StateStepId=( ")
					oSql.Append("SELECT ToStateId FROM WorkflowStateTransition WHERE TransitionId=?)")
				End If

				' The id bound to the single placeholder is structStateTransition.Transitionid.
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))

				Dim oCode As Object = oDbAccess.ExecuteScalar(oSql.ToString, alParameters, CommandType.Text, 0)
				If oCode IsNot Nothing Then
					Return oCode.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		'Private WFGetStateTransition of StateTransition, gets the state transition information
		Private Sub WFGetStateTransition()
			' Clears every loaded field except Transitionid first, so a missing row leaves
			' defaults rather than data from an earlier load. ResourceId is cleared as well.
			With structStateTransition
				.Name = String.Empty
				.Description = String.Empty
				.FromStateId = System.Guid.Empty.ToString
				.ToStateId = System.Guid.Empty.ToString
				.ResourceId = System.Guid.Empty.ToString
				.StateDefinitionID = System.Guid.Empty.ToString
			End With

			' A blank id skips the query. A non-blank id that is not a GUID string makes the New
			' Guid call below throw, and the Catch rewraps that exception.
			If structStateTransition.Transitionid.Length = 0 Then
				Return
			End If

			Dim alParameters As New ArrayList
			Dim sSql As New StringBuilder(316)

			sSql.Append(" SELECT	wst.Name ")
			sSql.Append(" 		, wst.[Description] ")
			sSql.Append(" 		, wst.FromStateId ")
			sSql.Append(" 		, wst.ToStateId ")
			sSql.Append(" 		, wss.WorkflowStateDefinitionId ")
			sSql.Append(" From	WorkflowStateTransition wst WITH (NOLOCK) ")
			' The inner join takes StateDefinitionID from the from-state's step, so a transition
			' whose from-state step is missing returns no row.
			sSql.Append(" 		INNER JOIN WorkflowStateStep wss WITH (NOLOCK) ON wst.FromStateId = wss.StateStepId ")
			sSql.Append(" WHERE	wst.Deleted = 0x0 ")
			sSql.Append(" 		AND wst.Transitionid = @Transitionid ")


			Try
				Using oDBAccess = New DBAccess()
					'----------------------------
					'Get the State instance data.
					'----------------------------
					alParameters.Add(New CPDBParameter("@Transitionid", DbType.Guid, New Guid(structStateTransition.Transitionid)))

					' CloseConnection closes the connection when End Using disposes the reader.
					Using dataReader As IDataReader = oDBAccess.ExecuteReader(sSql.ToString(), alParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
						alParameters.Clear()

						' At most one row is read, and its columns are taken by position in SELECT
						' order: Name, Description, FromStateId, ToStateId,
						' WorkflowStateDefinitionId.
						If (dataReader.Read()) Then
							'Assign the return values.
							structStateTransition.Name = dataReader.GetString(0)
							structStateTransition.Description = dataReader.GetString(1)
							structStateTransition.FromStateId = dataReader.GetGuid(2).ToString()
							structStateTransition.ToStateId = dataReader.GetGuid(3).ToString()
							structStateTransition.StateDefinitionID = dataReader.GetGuid(4).ToString()
						End If
					End Using
				End Using
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			End Try
		End Sub

		''' <summary>
		''' A single statement on its own connection, which Finally releases.
		''' </summary>
		Private Sub WFDeleteStateTransition(Transitionid As String, Resourceid As String)
			Dim sSql As String = String.Empty
			Dim oDBAccess As New DBAccess
			Dim oParams As New ArrayList

			Try
				sSql = "update workflowstatetransition set deleted =1,updatedon=getdate(),updatedby= ? WHERE Transitionid =?  "
				oParams.Add(New CPDBParameter("@updatedby", DbType.Guid, Utility.GetGUID(Resourceid)))
				oParams.Add(New CPDBParameter("@Transitionid", DbType.Guid, Utility.GetGUID(Transitionid)))

				oDBAccess.ExecuteNonQuery(sSql, oParams, CommandType.Text, 0)
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDBAccess IsNot Nothing Then
					oDBAccess.ReleaseObjects()
				End If
			End Try
		End Sub

		''' <summary>
		''' Each access row of the transition is flagged deleted, not removed; zero matching rows is
		''' not an error.
		''' </summary>
		Private Sub WFDeleteWorkflowStateTransitionAccess(Transitionid As String, Resourceid As String)
			Dim sSql As String = String.Empty
			Dim oDBAccess As New DBAccess
			Dim oParams As New ArrayList

			Try
				sSql = "update WorkflowStateTransitionAccess set deleted =1, updatedon=getdate(),updatedby= ? WHERE Transitionid =?  "
				oParams.Add(New CPDBParameter("@updatedby", DbType.Guid, Utility.GetGUID(Resourceid)))
				oParams.Add(New CPDBParameter("@Transitionid", DbType.Guid, Utility.GetGUID(Transitionid)))

				oDBAccess.ExecuteNonQuery(sSql, oParams, CommandType.Text, 0)
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDBAccess IsNot Nothing Then
					oDBAccess.ReleaseObjects()
				End If
			End Try
		End Sub

		''' <summary>
		''' Reads table1 elements from sXml in three passes. New rows (deleted='0' with an empty
		''' WorkflowStateTransAccessId) are inserted with a server-generated id, existing rows
		''' (deleted='0' with an id) are updated, and rows with deleted='1' and an id are
		''' soft-deleted. A row with deleted='1' and an empty id matches no pass. Each statement
		''' runs on its own on the shared DBAccess.
		''' </summary>
		Private Sub WFWorkflowStateTransitionAccess(sXml As String, sTransitionId As String, sResourceId As String)
			Dim sSql As String = String.Empty
			Dim objXmlDoc As New XmlDocument
			Dim oDbAccess As New DBAccess
			Dim oParams As ArrayList = Nothing
			Dim iAffectedRows As Integer

			Try
				' LoadXml throws on malformed input before any row is written.
				objXmlDoc.LoadXml(sXml)

				sSql = "INSERT INTO WorkflowStateTransitionAccess (WorkflowStateTransAccessId,Transitionid, ParticipantType, Participantcode, Participantid,createdon ,createdby,deleted) VALUES (newid(),?, ?, ?,?, getdate(),?,0)"
				For Each objNode As XmlNode In objXmlDoc.SelectNodes("//table1[@deleted='0' and WorkflowStateTransAccessId='']")
					Dim sPtType As String
					' The upper-cased type is used only in the comparisons below; the stored
					' ParticipantType keeps the original text.
					sPtType = objNode.SelectSingleNode("ParticipantType").InnerText.ToUpper

					oParams = New ArrayList()
					oParams.Add(New CPDBParameter("@Transitionid", DbType.Guid, Utility.GetGUID(sTransitionId)))
					oParams.Add(New CPDBParameter("@ParticipantType", DbType.String, objNode.SelectSingleNode("ParticipantType").InnerText))
					' IIf evaluates both branches, so every table1 row needs a ParticipantId
					' element even when its type does not use it. Type 'SDR' stores the
					' upper-cased ParticipantId text as ParticipantCode; RES, UDR, WGP and GGP
					' store it as a GUID in ParticipantId; any other type gets an empty code and
					' the empty GUID. Example: type 'sdr' with ParticipantId 'x1' gives code 'X1'
					' and ParticipantId Guid.Empty.
					oParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(sPtType = "SDR", objNode.SelectSingleNode("ParticipantId").InnerText.ToUpper, String.Empty)))
					oParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf(sPtType = "RES" Or sPtType = "UDR" Or sPtType = "WGP" Or sPtType = "GGP", Utility.GetGUID(objNode.SelectSingleNode("ParticipantId").InnerText), System.Guid.Empty)))
					oParams.Add(New CPDBParameter("@createdby", DbType.Guid, Utility.GetGUID(sResourceId)))
					iAffectedRows = oDbAccess.ExecuteScalar(sSql, oParams, CommandType.Text, 0)
				Next objNode

				sSql = "UPDATE WorkflowStateTransitionAccess SET ParticipantType=?,ParticipantCode=?,ParticipantId=?,updatedon=getdate() ,updatedby=?  WHERE WorkflowStateTransAccessId =?"
				' Existing rows are addressed only by their own WorkflowStateTransAccessId, and
				' the same type rules as the insert pass decide the code and id columns.
				For Each objNode As XmlNode In objXmlDoc.SelectNodes("//table1[@deleted='0' and WorkflowStateTransAccessId!='']")
					Dim sPtType As String
					sPtType = objNode.SelectSingleNode("ParticipantType").InnerText.ToUpper

					oParams = New ArrayList()
					oParams.Add(New CPDBParameter("@ParticipantType", DbType.String, objNode.SelectSingleNode("ParticipantType").InnerText))
					oParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, IIf(sPtType = "SDR", objNode.SelectSingleNode("ParticipantId").InnerText.ToUpper, String.Empty)))
					oParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, IIf(sPtType = "RES" Or sPtType = "UDR" Or sPtType = "WGP" Or sPtType = "GGP", Utility.GetGUID(objNode.SelectSingleNode("ParticipantId").InnerText), System.Guid.Empty)))
					oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
					oParams.Add(New CPDBParameter("@WorkflowStateTransAccessId", DbType.Guid, Utility.GetGUID(objNode.SelectSingleNode("WorkflowStateTransAccessId").InnerText)))
					iAffectedRows = oDbAccess.ExecuteScalar(sSql, oParams, CommandType.Text, 0)
				Next objNode

				sSql = " update WorkflowStateTransitionAccess  set deleted =1 ,updatedon=getdate() ,updatedby =? WHERE WorkflowStateTransAccessId =? "
				' Soft-deletes rows with deleted='1'. The row id comes from the element and the
				' updater from sResourceId.
				For Each objNode As XmlNode In objXmlDoc.SelectNodes("//table1[@deleted='1' and WorkflowStateTransAccessId!='']")
					oParams = New ArrayList()
					oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
					oParams.Add(New CPDBParameter("@WorkflowStateTransAccessId", DbType.Guid, Utility.GetGUID(objNode.SelectSingleNode("WorkflowStateTransAccessId").InnerText)))
					iAffectedRows = oDbAccess.ExecuteScalar(sSql, oParams, CommandType.Text, 0)
				Next objNode
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Sub

		''' <summary>
		''' Reads with NOLOCK on its own connection; a missing step returns an empty string.
		''' </summary>
		Private Function WFGetStateName(sStateStepId As String) As String
			Dim sSql As New StringBuilder
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList

			Try
				sSql.Append("SELECT Name FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId=?")
				alParameters.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateStepId)))

				Dim oResult As Object = oDbAccess.ExecuteScalar(sSql.ToString, alParameters, CommandType.Text, 0)
				If oResult IsNot Nothing Then
					Return oResult.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		''' <summary>
		''' Excludes the current Transitionid, so editing a transition does not collide with itself.
		''' With the constructor's empty GUID as the id, every non-deleted transition between the
		''' two states counts. Any returned row gives True.
		''' </summary>
		Private Function WFExistTransition() As Boolean
			Dim sSql As New StringBuilder
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList

			Try
				sSql.Append("SELECT 1 FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId!=? ")
				sSql.Append("AND FromStateId=? ")
				sSql.Append("AND ToStateId=? AND Deleted=0")

				With structStateTransition
					alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
					alParameters.Add(New CPDBParameter("@FromStateId", DbType.Guid, Utility.GetGUID(.FromStateId)))
					alParameters.Add(New CPDBParameter("@ToStateId", DbType.Guid, Utility.GetGUID(.ToStateId)))
				End With

				Dim oResult As Object = oDbAccess.ExecuteScalar(sSql.ToString, alParameters, CommandType.Text, 0)
				If oResult IsNot Nothing Then
					Return True
				End If

				Return False
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		''' <summary>
		''' The ExecuteScalar result is assigned straight to a String, and a Nothing result gives an
		''' empty string.
		''' </summary>
		Private Function GetTransitionName() As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim vTransitionName As String = String.Empty
			Dim sSql As String = String.Empty

			Try
				sSql = "SELECT Name FROM WorkflowStateTransition  WITH (NOLOCK) WHERE Deleted=0 and TransitionId=?"
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))

				vTransitionName = oDbAccess.ExecuteScalar(sSql, alParameters, CommandType.Text, 0)
				If vTransitionName IsNot Nothing Then
					Return vTransitionName.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		Private Function GetTransitionDescription() As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim vTransitionDESC As String = String.Empty
			Dim sSql As String = String.Empty

			Try
				sSql = "SELECT Description FROM WorkflowStateTransition  WITH (NOLOCK) WHERE Deleted=0 and TransitionId=?"
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))

				vTransitionDESC = oDbAccess.ExecuteScalar(sSql, alParameters, CommandType.Text, 0)
				If vTransitionDESC IsNot Nothing Then
					Return vTransitionDESC.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		''' <summary>
		''' The cast returns the GUID as text, so the property yields a string id; like the other
		''' lookups it reads only non-deleted rows.
		''' </summary>
		Private Function GetTransitionFromState() As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim vTransitionFromStateid As String = String.Empty
			Dim sSql As String = String.Empty

			Try
				sSql = "SELECT cast(FromStateId as varchar(38)) FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=? and Deleted=0 "
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))

				vTransitionFromStateid = oDbAccess.ExecuteScalar(sSql, alParameters, CommandType.Text, 0)
				If vTransitionFromStateid IsNot Nothing Then
					Return vTransitionFromStateid.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		Private Function GetTransitionToState() As String
			Dim oDbAccess As New DBAccess
			Dim alParameters As New ArrayList
			Dim vTransitionToStateId As String = String.Empty
			Dim sSql As String = String.Empty

			Try
				sSql = " SELECT cast(ToStateId as varchar(38)) FROM WorkflowStateTransition  WITH (NOLOCK) WHERE Deleted=0 and TransitionId=? "
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))

				vTransitionToStateId = oDbAccess.ExecuteScalar(sSql, alParameters, CommandType.Text, 0)
				If vTransitionToStateId IsNot Nothing Then
					Return vTransitionToStateId.ToString
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

		''' <summary>
		''' Soft-deletes the transition and everything linked to it on one DBAccess, then commits;
		''' any failure rolls the whole set back. Child rows are found through subqueries from the
		''' transition to its process definitions and their steps. These subqueries do not filter on
		''' Deleted, so marking WorkflowProcessDefinition and WorkflowProcessStep deleted early does
		''' not hide rows that later statements need.
		''' </summary>
		Private Function WFDeleteTransition() As Boolean
			Dim oDbAccess As New DBAccess
			Dim alParameters As ArrayList = Nothing
			Dim oSql As New StringBuilder, oSubSql As New StringBuilder, oSubSql1 As New StringBuilder
			Dim oSubSql_ProcessDefId As New StringBuilder, oSubSql_ProcessStepId As New StringBuilder


			Try
				' Delete Transition with Actions and Step/Decision Location information
				oSubSql_ProcessDefId.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId=?) ")
				' oSubSql_ProcessStepId embeds oSubSql_ProcessDefId, so each statement using
				' either has exactly one ? for the transition id. The lists below therefore hold
				' just TransitionId, or UpdatedBy then TransitionId when the statement also sets
				' UpdatedBy.
				oSubSql_ProcessStepId.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId IN ")
				oSubSql_ProcessStepId.Append(oSubSql_ProcessDefId.ToString() + ") ")

				oSql.Append("UPDATE WorkflowStateTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() Where TransitionId=?")
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				' Replacing the whole text with an empty string clears the builder for the next
				' statement.
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowStateTransitionAccess SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId=? ")
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowAutoTransitionConfig SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId=? ")
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessDefinition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId=? ")
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE WFProcessId IN ")
				oSql.Append(oSubSql_ProcessDefId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				' Join, split, action and survey rows get no audit columns here, so only Deleted
				' is set and the list holds the transition id alone.
				oSql.Append("UPDATE WorkflowProcessJoinDecision SET Deleted=1 WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessActionStep SET Deleted=1 WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessStepSurvey SET Deleted=1 WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				' Unlike the other tables, shape layout rows for the process definitions are
				' removed rather than flagged.
				oSql.Append("DELETE WorkflowShapeLayout WHERE DefinitionId IN ")
				oSql.Append(oSubSql_ProcessDefId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessEscalation SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessNotification SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				' Phases are reached through their step configurations, which the next statement
				' flags. The subquery does not filter on Deleted, so the order of these two
				' statements does not change which rows match.
				oSql.Append("UPDATE WorkflowProcessStepPrjPhase SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepPrjConfigId IN ")
				oSql.Append("(SELECT ProcessStepPrjConfigId FROM WorkflowProcessStepPrjConfig WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				oSql.Append(")")
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				oSql.Append("UPDATE WorkflowProcessStepPrjConfig SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				' Step transitions are retired from both ends: this statement covers those leaving
				' the transition's steps and the next covers those arriving at them.
				oSql.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE FromStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)
				oSql.Replace(oSql.ToString, String.Empty)

				' Delete Correlated Source Step
				oSql.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ToStepId IN ")
				oSql.Append(oSubSql_ProcessStepId)
				alParameters = New ArrayList()
				alParameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structStateTransition.ResourceId)))
				alParameters.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(structStateTransition.Transitionid)))
				oDbAccess.ExecuteWithTran(oSql.ToString, alParameters, CommandType.Text, 0)

				' The commit comes only after every statement succeeds, so a True result means the
				' whole set was written.
				oDbAccess.CommitTran()
				Return True
			Catch ex As Exception
				oDbAccess.RollbackTran()
				Throw New System.Exception(ex.Message, ex.InnerException)
			Finally
				If oDbAccess IsNot Nothing Then
					oDbAccess.ReleaseObjects()
				End If
			End Try
		End Function

#End Region

		''' <summary>
		''' Plain value type holding a transition's ids as GUID text plus its name and description.
		''' The class field is a Structure, so the With blocks change that field in place.
		''' </summary>
		Public Structure StateTransitionInfo
			Public Transitionid As String
			Public Name As String
			Public Description As String
			Public FromStateId As String
			Public ToStateId As String
			''' <summary>
			''' Id checked for the 'WFA' feature and written as creator or updater.
			''' </summary>
			Public ResourceId As String
			''' <summary>
			''' Set only by WFGetStateTransition, from the state definition of the from-state's
			''' step.
			''' </summary>
			Public StateDefinitionID As String
		End Structure

	End Class

End Namespace
