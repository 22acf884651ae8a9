' Runs workflow rules for Request, Project and Opportunity entity objects handed in from the UI.
' It picks the state value a save should carry, then starts or cancels workflow processes. Each
' public entry point first loads the caller's resource id and the constructor's connection
' settings into a shared token and into the Dialogs filter and Process instance helpers. It then
' builds a filter DataSet from the in-memory entity, compares it with the entity's stored values
' to decide whether a reset applies, and lets the filter helper evaluate both into XML whose
' Results nodes name the candidate states. Action, objEntity, WFFieldValue, strWFField, iProcess
' and the oOrigWrkFlow cache are fields shared across calls, so CheckStateDefinition and
' FindResetFlag rely on ValidateWorkflow or GetAvailableStates having set them first. Entity
' members are read and written late-bound through Object, so the entity must expose the members
' named for its type.
Option Explicit On

Imports Albezo.DataAccess.Base
Imports System.Web.UI
Imports System.Xml
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.CodeDom
Imports Albezo.Workflow.Filters
Imports Albezo.Workflow.Invocations
Imports Albezo.Workflow.Instances
Imports Albezo.CommonServices
Namespace Workflow.COMAPI
	Public Class WorkflowAPI
	''' <summary>
	''' Passed to every filter and instance helper call; each public entry point refills its id,
	''' resource and type before use, and the private methods assume that has already happened.
	''' </summary>
	Protected obToken As New Albezo.Core.SecurityToken
	Protected objEntity As Object = New Object()
	''' <summary>
	''' Action code from the last ValidateWorkflow or GetAvailableStates call (1 new, 2 editing, 3
	''' delete, 5 state, per the parameter docs); CreateDataSetForFilters and CreateDataSetForSave
	''' branch on it.
	''' </summary>
	Protected Action As Byte
	''' <summary>
	''' The entity's current workflow-field value, read in ValidateWorkflow; CreateDataSetForSave
	''' matches it against result codes, and ValidateWorkflow overwrites it with the value finally
	''' chosen.
	''' </summary>
	Protected WFFieldValue As String = String.Empty
	Protected oFilters As New Filters.Dialogs
	Protected oInstance As New Instances.Process
	''' <summary>
	''' Name of the workflow's own field, set by CreateDataSetForFilters; FindResetFlag skips that
	''' filter, so CreateDataSetForFilters must run before FindResetFlag.
	''' </summary>
	Protected strWFField As String = String.Empty
	''' <summary>
	''' Process value of the result chosen by the last CreateDataSetForSave call; callers read it
	''' right after that call to decide whether to keep the original status.
	''' </summary>
	Protected iProcess As Integer = 0
	Protected msProvider As String = String.Empty
	Protected msConnectionString As String = String.Empty
	Protected msCommandTimeout As String = String.Empty
	''' <summary>
	''' Original filter values stored for the entity. A DataSet with no tables means not loaded yet,
	''' and the editing path of ValidateWorkflow replaces it with an empty one once used, so the
	''' next edit loads again.
	''' </summary>
	Protected oOrigWrkFlow As New DataSet
	''' <summary>
	''' Lets a caller supply or read the original filter values; when it holds tables,
	''' CheckStateDefinition and editing validation use it instead of asking the filter helper.
	''' </summary>
	Public Property OrigWorkflowFieldValues() As DataSet
		Get
			Return oOrigWrkFlow
		End Get
		Set(ByVal value As DataSet)
			oOrigWrkFlow = value
		End Set
	End Property
	''' <summary>
	''' Only stores the settings; they are pushed into the helpers on each public call, not here.
	''' </summary>
	Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal sCommandTimeout As String)
    msProvider = sProvider
    msConnectionString = sConnectionString
    msCommandTimeout = sCommandTimeout
	End Sub
	''' <summary>
	''' This method returns the available states for Request, Project and Opportunity Entities
	''' </summary>
	''' <param name="iAction">1-New,2-Editing,3-Delete,5-State</param>
	''' <param name="sEntity"></param>Name of Entity
	''' <param name="sEntityId"></param>Entityid
	''' <param name="sResourceId"></param>Login user Id
	''' <param name="EntityObj"></param>Entity object from UI Org/New/Editing
	''' <returns>DataSet with the Code and Description of the available states</returns>
	''' <remarks></remarks>
	Public Function GetAvailableStates(ByVal iAction As Byte, ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String, ByRef EntityObj As Object) As DataSet
	Dim ods As New DataSet
	Try
		' The helpers are shared fields, so token and helper settings are refilled on every call
		' before the private overload uses them.
		obToken.TokenId = Guid.Empty.ToString
		obToken.ResourceId = sResourceId
            obToken.Type = CStr(0)
		Action = iAction
		objEntity = EntityObj
		oFilters.sConnString = msConnectionString
		oInstance.sConnString = msConnectionString
		oFilters.sProviderString = msProvider
		oInstance.sProviderString = msProvider
		oFilters.iCommandTimeOut = msCommandTimeout
		oInstance.iCommandTimeOut = msCommandTimeout
		' Action and objEntity are stored, but the private overload reads neither; it works only
		' from the entity's stored values.
		ods = GetAvailableStates(sEntity, sEntityId, sResourceId)
	Catch ex As Exception
		Throw New Exception("GetAvailableStates() -- " & ex.Message, ex)
	End Try
	Return ods
	End Function
	''' <summary>
	''' This method use to check the status(New/Org) value for corresponding state of entity
	''' </summary>
	''' <param name="sEntity"></param>entity type
	''' <param name="sEntityId"></param>entity Id
	''' <param name="sResourceId"></param>user id
	''' <returns>0-matched current state with selected state
	'''1-no workflow state found
	'''3-mismatched current state with selected state</returns>
	''' <remarks>CheckStateDefinition() should be called after ValidateWorkflow()</remarks>
	Public Function CheckStateDefinition(ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String) As Long
		' Sets neither the token nor the helper settings, relying on an earlier ValidateWorkflow
		' (which calls this for action 5) to have done so; it only writes the chosen value into
		' the entity and, unlike ValidateWorkflow, starts no workflow.
		Dim ods As New DataSet
		Dim sNewState As String = String.Empty
		Dim sOrgState As String = String.Empty
		Dim xmlFields As New XmlDocument
		Dim sXml As String = String.Empty
		Dim sSaveValue As String = String.Empty
		Dim bResetFlag As Boolean = False
		Dim OrigWorkflowFieldValues As New DataSet
		Dim dt As New DataTable
		Dim ods3 As New DataSet
		Try
			' Original values are loaded once: the filter helper is given an empty filter table
			' and its returned DataSet is cached; FindResetFlag later reads the first table of it.
			If oOrigWrkFlow.Tables.Count = 0 Then
				dt = MakeDataTableForFilters()
				OrigWorkflowFieldValues.Tables.Add(dt)
				OrigWorkflowFieldValues = oFilters.GetMissingWorkflowFiltersValues(obToken, sEntity, sEntityId, sResourceId, OrigWorkflowFieldValues)
				oOrigWrkFlow = OrigWorkflowFieldValues
			Else
				OrigWorkflowFieldValues = oOrigWrkFlow
			End If
			Dim OldDs As New DataSet()
			' The current state is column 1 of the entity's current-process rows; the loop keeps
			' the last row's value, and it stays empty when no row comes back.
			OldDs = oFilters.GetEntityCurrentProcess(obToken, sEntityId)
			If OldDs.Tables.Count > 0 Then
				For Each r As DataRow In OldDs.Tables(0).Rows
					sOrgState = r.Item(1).ToString
				Next
			End If
			OldDs.Dispose()
			OldDs = Nothing
			' With no current process, the original state is the WFStateDefinitionID of the first
			' Results node from evaluating the original values without reset.
			If sOrgState.Length = 0 Then
				sXml = oFilters.GetNewWorkflowFieldItems(obToken, OrigWorkflowFieldValues, False, sOrgState)
				xmlFields.LoadXml(sXml)
				If xmlFields.SelectNodes("//Results").Count > 0 Then
					sOrgState = xmlFields.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
				End If
			End If
			' New values are read from the in-memory entity (which also sets strWFField),
			' completed by the helper, then compared with the originals to decide whether a
			' changed filter forces a reset.
			ods = CreateDataSetForFilters(sEntity, sEntityId, sResourceId)
			ods = oFilters.GetMissingWorkflowFiltersValues(obToken, sEntity, sEntityId, sResourceId, ods)
			bResetFlag = FindResetFlag(ods, OrigWorkflowFieldValues)
			OrigWorkflowFieldValues.Dispose()
			OrigWorkflowFieldValues = Nothing
			sXml = String.Empty
			sXml = oFilters.GetNewWorkflowFieldItems(obToken, ods, bResetFlag, sOrgState)
			xmlFields.LoadXml(sXml)
			If xmlFields.SelectNodes("//Results").Count > 0 Then
				sNewState = xmlFields.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
				' Landing on the same state definition as before means nothing moved, so no reset
				' is applied even if a filter changed.
				If sOrgState = sNewState Then
					bResetFlag = False
				End If
				If sNewState = "" Then Return 1 'No workflow exists or workflow deleted
				ods3 = CreateDataSetForSave(sEntity, sEntityId, sXml, sOrgState, bResetFlag)
				' CreateDataSetForSave returns either no table (no matching result, giving 3) or
				' one table with exactly one row, so Rows(0) is the chosen result.
				If ods3.Tables.Count > 0 Then
					sSaveValue = ods3.Tables(0).Rows(0).Item("value")
					' When the chosen result's Process is 1 and no reset applies, the entity keeps
					' its current status from orgvalue instead of the result's value.
					If iProcess = 1 And bResetFlag = False Then
						sSaveValue = ods3.Tables(0).Rows(0).Item("orgvalue")
					End If
					' Each entity type keeps its workflow field in a different member; any other
					' sEntity leaves the entity untouched but still returns 0.
					If sEntity.ToUpper = "REQUEST" Then
						objEntity.Status = sSaveValue
					ElseIf sEntity.ToUpper = "PROJECT" Then
						objEntity.ProposedPhase = sSaveValue
					ElseIf sEntity.ToUpper = "OPPORTUNITY" Then
						objEntity.Status.Id = sSaveValue
					End If
					Return 0
				Else
					Return 3
				End If
			Else
				Return 1
			End If
		Catch ex As Exception
			Throw New Exception("CheckStateDefinition() -- " & ex.Message, ex)
		Finally
			If Not ods Is Nothing Then
				ods.Dispose()
				ods = Nothing
			End If
			If Not xmlFields Is Nothing Then
				xmlFields = Nothing
			End If
		End Try
	End Function
	''' <summary>
	''' This method use to validate Workflow for Request,project and Opportunity Entities
	''' </summary>
	''' <param name="iAction">1-New,2-Editing,3-Delete,5-State</param>
	''' <param name="sEntity"></param>Name of Entity
	''' <param name="sEntityId"></param>Entityid
	''' <param name="sResourceId"></param>Login user Id
	''' <param name="EntityObj"></param>Entity object from UI Org/New/Editing
	''' <returns>0-WF disabled or processed
	'''1-no workflow state found
	'''3-no matching state to save</returns>
	''' <remarks></remarks>
	Public Function ValidateWorkflow(ByVal iAction As Byte, ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String, ByRef EntityObj As Object) As Long
		' Any action code other than 1, 2, 3 or 5 does no work and returns the function's default
		' of 0.
		Dim ods As New DataSet
		Dim OrigWorkflowFieldValues As New DataSet()
		Dim sNewState As String = String.Empty
		Dim sOrgState As String = String.Empty
		Dim xmlFields As New XmlDocument
		Dim sXml As String = String.Empty
		Dim bResetFlag As Boolean = False
		Try
			obToken.TokenId = Guid.Empty.ToString
			obToken.ResourceId = sResourceId
            obToken.Type = CStr(0)
			Action = iAction
			objEntity = EntityObj
			oFilters.sConnString = msConnectionString
			oInstance.sConnString = msConnectionString
			oFilters.sProviderString = msProvider
			oInstance.sProviderString = msProvider
			oFilters.iCommandTimeOut = msCommandTimeout
			oInstance.iCommandTimeOut = msCommandTimeout
			' A disabled workflow returns before the entity is read, so nothing on the entity
			' changes.
			If oFilters.CheckWorkflowEnabled(obToken, sEntity) = 0 Then
				Return 0 ' disabled
			End If
			' WFFieldValue takes the value currently on the entity; CreateDataSetForSave later
			' looks for a result whose Code matches it.
			If sEntity.ToUpper = "REQUEST" Then
				WFFieldValue = objEntity.Status
			ElseIf sEntity.ToUpper = "PROJECT" Then
				WFFieldValue = objEntity.ProposedPhase
			ElseIf sEntity.ToUpper = "OPPORTUNITY" Then
				WFFieldValue = objEntity.Status.Id
			End If
			' State checks hand over to CheckStateDefinition, which uses the token, settings,
			' Action and WFFieldValue set just above.
			If iAction = 5 Then
			    Return CheckStateDefinition(sEntity, sEntityId, sResourceId)
			End If
			If Action = 3 Then
				DeleteWorkflow(sEntityId, sResourceId)
				ValidateWorkflow = 0
			ElseIf Action = 1 Or Action = 2 Then
				If Action = 1 Then
					ods = CreateDataSetForFilters(sEntity, Guid.Empty.ToString, sResourceId)
				Else
					ods = CreateDataSetForFilters(sEntity, sEntityId, sResourceId)
				End If
				' Org
				If Action = 2 Then
					' Editing repeats the original-value and original-state steps of
					' CheckStateDefinition; new entities skip them, so their original state stays
					' empty and no reset is considered.
					Dim OrigWorkflowFieldValues1 As New DataSet
					If oOrigWrkFlow Is Nothing OrElse oOrigWrkFlow.Tables.Count = 0 Then
						Dim dt As New DataTable
						dt = MakeDataTableForFilters()
						OrigWorkflowFieldValues1.Tables.Add(dt)
						OrigWorkflowFieldValues1 = oFilters.GetMissingWorkflowFiltersValues(obToken, sEntity, sEntityId, sResourceId, OrigWorkflowFieldValues1)
						oOrigWrkFlow = OrigWorkflowFieldValues1
					Else
						OrigWorkflowFieldValues1 = oOrigWrkFlow
					End If
					Dim OldDs As New DataSet
					OldDs = oFilters.GetEntityCurrentProcess(obToken, sEntityId)
					If OldDs.Tables.Count > 0 Then
						For Each r As DataRow In OldDs.Tables(0).Rows
							sOrgState = r.Item(1).ToString
						Next
					End If
					OldDs.Dispose()
					OldDs = Nothing
					If sOrgState.Length = 0 Then
						sXml = oFilters.GetNewWorkflowFieldItems(obToken, OrigWorkflowFieldValues1, False, sOrgState)
						xmlFields.LoadXml(sXml)
						If xmlFields.SelectNodes("//Results").Count > 0 Then
							sOrgState = xmlFields.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
						End If
					End If
					' Only edits pass the new filter set through GetMissingWorkflowFiltersValues
					' with the real entity id; new entities are evaluated on the values read from
					' the object.
					ods = oFilters.GetMissingWorkflowFiltersValues(obToken, sEntity, sEntityId, sResourceId, ods)
					bResetFlag = FindResetFlag(ods, OrigWorkflowFieldValues1)
					OrigWorkflowFieldValues1.Dispose()
					OrigWorkflowFieldValues1 = Nothing
					' Cleared after use so the next edit loads the stored values again rather than
					' comparing against these.
					oOrigWrkFlow = New DataSet
				End If
				sXml = String.Empty
				sXml = oFilters.GetNewWorkflowFieldItems(obToken, ods, bResetFlag, sOrgState)
				xmlFields.LoadXml(sXml)
				If xmlFields.SelectNodes("//Results").Count > 0 Then
					sNewState = xmlFields.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
				End If
				If sOrgState = sNewState Then
					bResetFlag = False
				End If
				' A missing Results node leaves sNewState empty, so it also ends here with 1.
				If sNewState = "" Then
					ValidateWorkflow = 1 'No workflow exists or workflow deleted
				Else
					OrigWorkflowFieldValues = CreateDataSetForSave(sEntity, sEntityId, sXml, sOrgState, bResetFlag)
					If OrigWorkflowFieldValues.Tables.Count > 0 Then
						WFFieldValue = OrigWorkflowFieldValues.Tables(0).Rows(0).Item("value")
						' Keeping orgvalue applies only to edits; a new entity always takes the
						' result's value.
						If Action = 2 And iProcess = 1 And bResetFlag = False Then
							WFFieldValue = OrigWorkflowFieldValues.Tables(0).Rows(0).Item("orgvalue")
						End If
						If sEntity.ToUpper = "REQUEST" Then
							objEntity.Status = WFFieldValue
						ElseIf sEntity.ToUpper = "PROJECT" Then
							objEntity.ProposedPhase = WFFieldValue
						ElseIf sEntity.ToUpper = "OPPORTUNITY" Then
							objEntity.Status.Id = WFFieldValue
						End If
						' The save table used to set the entity is then handed to the instance
						' helper to create the workflow; the entity object has already been
						' updated before this call.
						oInstance.CreateWorkFlow(obToken, OrigWorkflowFieldValues, "0", True)
						ValidateWorkflow = 0
					Else
						ValidateWorkflow = 3
					End If
				End If
			End If
			Return ValidateWorkflow
		Catch ex As Exception
			Throw New Exception("ValidateWorkflow() -- " & ex.Message, ex)
		Finally
			If Not OrigWorkflowFieldValues Is Nothing Then
				OrigWorkflowFieldValues.Dispose()
				OrigWorkflowFieldValues = Nothing
			End If
			If Not ods Is Nothing Then
				ods.Dispose()
				ods = Nothing
			End If
			If Not xmlFields Is Nothing Then
				xmlFields = Nothing
			End If
		End Try
	End Function
	''' <summary>
	''' This method use to see this workflow enabled/disabled for this enity
	'''  </summary>
	''' <param name="sEntity"></param>Name of entity
	''' <returns>0-Disabled
	'''1-Enabled</returns>
	''' <remarks></remarks>
	Public Function IsWorkflowEnabled(ByVal sEntity As String, ByVal sResourceId As String) As Integer
		' Only the connection string is pushed to the filter helper here; provider and timeout
		' keep whatever an earlier call set, or their initial values.
		Try
			obToken.TokenId = Guid.Empty.ToString
			obToken.ResourceId = sResourceId
            obToken.Type = CStr(0)
			oFilters.sConnString = msConnectionString
			IsWorkflowEnabled = oFilters.CheckWorkflowEnabled(obToken, sEntity)
		Catch ex As Exception
			' Rethrown without a method-name prefix, unlike the other methods.
			Throw New Exception(ex.Message, ex)
		End Try
	End Function
	''' <summary>
	''' Called from ValidateWorkflow for action 3 after the token is set.
	''' </summary>
	Private Sub DeleteWorkflow(ByVal sEntityId As String, ByVal sResourceId As String)
		Dim workflowsrunning As New ArrayList
		Try
			workflowsrunning = oInstance.CheckWFProcessRunning(obToken, sEntityId)
			If workflowsrunning.Count > 0 Then
				Dim i As Integer
				' The For bound is fixed at the starting count and each pass cancels and removes
				' the first entry, so every listed process is cancelled once, in list order.
				For i = 0 To workflowsrunning.Count - 1
					oInstance.Cancel(obToken, workflowsrunning(0))
					workflowsrunning.Remove(workflowsrunning(0))
				Next
			End If
		Catch ex As Exception
			Throw New Exception("DeleteWorkflow() -- " & ex.Message, ex.InnerException)
		Finally
			workflowsrunning = Nothing
		End Try
	End Sub

	''' <summary>
	''' Picks one Results node from the evaluation XML and turns it into a one-row save table; it
	''' returns a DataSet with no tables when there are no results or when an unreset edit or state
	''' check finds no code matching WFFieldValue.
	''' </summary>
	Private Function CreateDataSetForSave(ByVal sEntity As String, ByVal sEntityId As String, ByVal sXml As String, ByVal sOrgStateDef As String, ByVal bReset As Boolean) As DataSet
		Dim ods As New DataSet
		Dim oTable As New DataTable
		Dim oRow As DataRow
		Dim xmlParser As New Xml.XmlDocument
		Dim xmlResults As Xml.XmlNodeList = Nothing
		Dim i As Integer = 0
		Dim bMatchfound As Boolean = False
		Try
			xmlParser.LoadXml(sXml)
			' Without the scan below (new entity, or a reset), the first result, i = 0, is taken.
			If xmlParser.SelectNodes("//Results").Count > 0 Then
				bMatchfound = True
				xmlResults = xmlParser.SelectNodes("//Results")
				If (Action = 2 Or Action = 5) And bReset = False Then
					Do While i < xmlResults.Count
						bMatchfound = False
						' Codes are compared ignoring case and braces: a WFFieldValue of "{abc}"
						' matches a Code of "ABC".
						If WFFieldValue.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty) = xmlResults.Item(i).SelectSingleNode("Code").InnerText.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty) Then
							bMatchfound = True
							Exit Do
						ElseIf WFFieldValue.ToUpper.ToString = String.Empty AndAlso Action = 5 Then
							bMatchfound = True
							Exit Do
						End If
						i += 1
					Loop
				End If
			End If
			oTable = MakeDataTableForSave()
			If bMatchfound Then
				oRow = oTable.NewRow
				' Sets the shared iProcess that callers read after this returns.
				iProcess = xmlResults.Item(i).SelectSingleNode("Process").InnerText
				oRow("entity") = sEntity
				oRow("entityid") = sEntityId
				oRow("statedefid") = xmlResults.Item(i).SelectSingleNode("WFStateDefinitionID").InnerText
				oRow("field") = xmlResults.Item(i).SelectSingleNode("Field").InnerText
                ' A result that is the initial state, has Process 0, and whose ToGoState and
                ' Transition both differ from the literal GUID strings tested here saves its
                ' ToGoState; every other result saves its own Code.
                If xmlResults.Item(i).SelectSingleNode("InitialState").InnerText = "true" And xmlResults.Item(i).SelectSingleNode("Process").InnerText = 0 And xmlResults.Item(i).SelectSingleNode("ToGoState").InnerText <> "{00000000-0000-0000-0000-000000000000}" And xmlResults.Item(i).SelectSingleNode("Transition").InnerText <> "00000000-0000-0000-0000-000000000000" Then
                    oRow("value") = xmlResults.Item(i).SelectSingleNode("ToGoState").InnerText
                Else
                    oRow("value") = xmlResults.Item(i).SelectSingleNode("Code").InnerText
                End If
				' orgvalue keeps the CurrentStatus text so callers can restore it when Process is
				' 1; transitionid is not set and takes its empty default.
				oRow("orgvalue") = xmlResults.Item(i).SelectSingleNode("CurrentStatus").InnerText
				oRow("orgstate") = sOrgStateDef
				oRow("reset") = bReset
				oTable.Rows.Add(oRow)
                ods.Tables.Add(oTable.Copy)
			End If
			Return ods
		Catch ex As Exception
			Throw New Exception("CreateDataSetForSave() -- " & ex.Message, ex.InnerException)
		Finally
			If Not ods Is Nothing Then
				ods.Dispose()
				ods = Nothing
			End If
			If Not xmlParser Is Nothing Then
				xmlParser = Nothing
			End If
		End Try

	End Function
	''' <summary>
	''' Schema of the save row: entity and entityid are required, and transitionid is required but
	''' defaults to an empty string, so rows that never set it still pass the constraint.
	''' </summary>
	Private Function MakeDataTableForSave() As DataTable
		Dim oTable As DataTable
		Dim oColumn As DataColumn
		oTable = New DataTable("workflowfilter")
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = False
		oColumn.ColumnName = "entity"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = False
		oColumn.ColumnName = "entityid"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "statedefid"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "field"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "value"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "orgvalue"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "orgstate"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.Boolean")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "reset"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = False
		oColumn.DefaultValue = String.Empty
		oColumn.ColumnName = "transitionid"
		oTable.Columns.Add(oColumn)
		Return oTable

	End Function
	''' <summary>
	''' Creates the DataTable for Filters
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function MakeDataTableForFilters() As DataTable
		' Filter rows carry the workflow field name (state), the entity, one filter name and its
		' value; resource is typed as Guid while callers pass the resource id as text.
		Dim oTable As DataTable
		Dim oColumn As DataColumn
		oTable = New DataTable("workflowfilter")
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = False
		oColumn.ColumnName = "state"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = False
		oColumn.ColumnName = "entity"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "filter"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "value"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.Guid")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "resource"
		oTable.Columns.Add(oColumn)
		oColumn = New DataColumn
		oColumn.DataType = Type.GetType("System.String")
		oColumn.AllowDBNull = True
		oColumn.ColumnName = "entityid"
		oTable.Columns.Add(oColumn)
		Return oTable
	End Function
	''' <summary>
	''' Builds one filter row per workflow filter of the entity type, with values read from
	''' objEntity, and records the workflow field name in strWFField.
	''' </summary>
	Private Function CreateDataSetForFilters(ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String) As DataSet
		Dim ods As New DataSet
		Dim oTable As New DataTable
		Dim items As String = String.Empty
		Dim sArrFileds As String()
		Dim oRow As DataRow
		Dim sCurStateFields As String()
		Dim i As Integer = 0
		Try
			' Only the first comma-separated item of GetFieldObjID is kept, so sCurStateFields(0)
			' below is that same name.
			strWFField = oFilters.GetFieldObjID(obToken, sEntity).Split(","c)(0)
			sArrFileds = oFilters.GetWorkflowFilters(obToken, sEntity).Split(","c)
			sCurStateFields = strWFField.Split(","c)
			oTable = MakeDataTableForFilters()
			' For example, with GetFieldObjID "Status,X", filters "Category,Status", a Request and
			' action 1, the rows are (Category, objEntity.Category.Id) and (Status, ""), both with
			' state "Status".
			Do While i < sArrFileds.Length
				oRow = oTable.NewRow
				oRow.Item("state") = sCurStateFields(0)
				oRow.Item("entity") = sEntity
				oRow.Item("entityid") = sEntityId
				oRow.Item("filter") = sArrFileds(i)
				'Setting New/Org flags
				If sArrFileds(i) = sCurStateFields(0) And (Action = 1 Or Action = 5) Then
					oRow.Item("value") = ""
				Else
					oRow.Item("value") = GetEntityPropertyValue(sArrFileds(i), sEntity)
				End If
				oRow.Item("resource") = sResourceId
				oTable.Rows.Add(oRow)
				i = i + 1
			Loop
			ods.Tables.Add(oTable.Copy)
			Return ods
		Catch ex As Exception
			Throw New Exception("CreateDataSetForFilters() -- " & ex.Message, ex.InnerException)
		Finally
			If Not ods Is Nothing Then
				ods.Dispose()
				ods = Nothing
			End If
		End Try
	End Function
	''' <summary>
	''' Maps a filter name, compared upper-cased, to a late-bound member of objEntity for its entity
	''' type and returns it as text; unlisted names are looked up as user-defined fields, and a
	''' Nothing objEntity or an entity type outside the three yields an empty string.
	''' </summary>
	Private Function GetEntityPropertyValue(PropertyName As String, sEntity As String) As String
		Dim oEntityClass As Object

		GetEntityPropertyValue = ""
		If Not objEntity Is Nothing Then
			If sEntity.ToUpper = "REQUEST" Then
				oEntityClass = objEntity
				Select Case UCase(PropertyName)
					Case UCase("Assignment") : GetEntityPropertyValue = CStr(oEntityClass.Assignment.Id)
					Case UCase("Category") : GetEntityPropertyValue = CStr(oEntityClass.Category.Id)
					Case UCase("Customer") : GetEntityPropertyValue = CStr(oEntityClass.Customer.Id)
					Case UCase("Engagement") : GetEntityPropertyValue = CStr(oEntityClass.Engagement.Id)
					Case UCase("Initiator") : GetEntityPropertyValue = CStr(oEntityClass.Initiator.Id)
					Case UCase("Product") : GetEntityPropertyValue = CStr(oEntityClass.Product.Id)
					Case UCase("Project") : GetEntityPropertyValue = CStr(oEntityClass.Project.Id)
					Case UCase("RequestPriority") : GetEntityPropertyValue = CStr(oEntityClass.Priority.Id)
					Case UCase("Responsible") : GetEntityPropertyValue = CStr(oEntityClass.Responsible.Id)
					' Request Status is read directly, as ValidateWorkflow reads it, while most
					' other filters read an Id.
					Case UCase("Status") : GetEntityPropertyValue = CStr(oEntityClass.Status)
					Case UCase("Subcategory") : GetEntityPropertyValue = CStr(oEntityClass.SubCategory.Id)
					Case UCase("Supportdesk") : GetEntityPropertyValue = CStr(oEntityClass.HelpDesk.Id)
					Case UCase("Type") : GetEntityPropertyValue = CStr(oEntityClass.RequestType.Id)
					Case Else
						GetEntityPropertyValue = FindUDFs(PropertyName)
				End Select
				oEntityClass = Nothing
			ElseIf sEntity.ToUpper = "PROJECT" Then
				oEntityClass = objEntity
				Select Case UCase(PropertyName)
					Case UCase("BillingContact") : GetEntityPropertyValue = CStr(oEntityClass.BillingContact.id)
					Case UCase("Customer") : GetEntityPropertyValue = CStr(oEntityClass.Customer.id)
					Case UCase("CPProjectType") : GetEntityPropertyValue = CStr(oEntityClass.CPProjectType.id)
					Case UCase("Currency") : GetEntityPropertyValue = CStr(oEntityClass.Currency)
					Case UCase("Engagement") : GetEntityPropertyValue = CStr(oEntityClass.Engagement.Id)
					' Filter names and member names differ in places: Status reads ProjectStatus
					' and ProjTimeApp reads SecondLevelApprover.
					Case UCase("Status") : GetEntityPropertyValue = CStr(oEntityClass.ProjectStatus)
					Case UCase("DefWorkCat") : GetEntityPropertyValue = CStr(oEntityClass.WorkCodeCategory.id)
					Case UCase("DefWorkCode") : GetEntityPropertyValue = CStr(oEntityClass.WorkCode.id)
					Case UCase("DefWorkGrp") : GetEntityPropertyValue = CStr(oEntityClass.WorkLocationGroup.id)
					Case UCase("DefWorkLoc") : GetEntityPropertyValue = CStr(oEntityClass.WorkLocation.id)
					Case UCase("ProjectContact") : GetEntityPropertyValue = CStr(oEntityClass.ProjectContact.Id)
					Case UCase("ProjTimeApp") : GetEntityPropertyValue = CStr(oEntityClass.SecondLevelApprover.Id)
					Case UCase("ProposedPhase") : GetEntityPropertyValue = CStr(oEntityClass.ProposedPhase)
					Case UCase("SecondProjTimeApp") : GetEntityPropertyValue = CStr(oEntityClass.AltSecondLevelApprover.id)
					Case UCase("Type") : GetEntityPropertyValue = CStr(oEntityClass.ProjectType)
					Case UCase("WorkPerffor") : GetEntityPropertyValue = CStr(oEntityClass.WorkPerformedFor.id)
					Case Else
						GetEntityPropertyValue = FindUDFs(PropertyName)
				End Select
				oEntityClass = Nothing
			ElseIf sEntity.ToUpper = "OPPORTUNITY" Then
				oEntityClass = objEntity
				Select Case UCase(PropertyName)
					Case UCase("AwardedTo") : GetEntityPropertyValue = CStr(oEntityClass.AwardedToCompetitor.Id)
					Case UCase("BillingOffice") : GetEntityPropertyValue = CStr(oEntityClass.BillingOffice.Id)
					' Source reads the entity's Campain member, spelled as the entity exposes it.
					Case UCase("Source") : GetEntityPropertyValue = CStr(oEntityClass.Campain.Id)
					Case UCase("CostCenter") : GetEntityPropertyValue = CStr(oEntityClass.CostCenter.Id)
					Case UCase("Customer") : GetEntityPropertyValue = CStr(oEntityClass.Customer.Id)
					Case UCase("FPBillingOffice") : GetEntityPropertyValue = CStr(oEntityClass.FPBillingOffice.Id)
					Case UCase("Priority") : GetEntityPropertyValue = CStr(oEntityClass.OpportunityPriority.Id)
					Case UCase("Type") : GetEntityPropertyValue = CStr(oEntityClass.OpportunityType.Id)
					Case UCase("Contact") : GetEntityPropertyValue = CStr(oEntityClass.PrimaryContact.Id)
					Case UCase("System") : GetEntityPropertyValue = CStr(oEntityClass.Product.Id)
					Case UCase("RequestId") : GetEntityPropertyValue = CStr(oEntityClass.Request.Id)
					Case UCase("SalesRep") : GetEntityPropertyValue = CStr(oEntityClass.SalesRep.Id)
					Case UCase("StaffingWorkgroupId") : GetEntityPropertyValue = CStr(oEntityClass.StaffingWorkgroup.Id)
					Case UCase("Status") : GetEntityPropertyValue = CStr(oEntityClass.Status.Id)
					Case UCase("BillingType") : GetEntityPropertyValue = CStr(oEntityClass.BillingType.Id)
					Case UCase("Currency") : GetEntityPropertyValue = CStr(oEntityClass.OpportunityCurrency.Id)
					Case Else
						GetEntityPropertyValue = FindUDFs(PropertyName)
				End Select
				oEntityClass = Nothing
			End If
		End If

		Return GetEntityPropertyValue
	End Function
	''' <summary>
	''' Reads the selected value of a user-defined field from the entity's sxmlUDF XML: the cpcode
	''' whose name equals PropertyName, then its codeitem with selected='1', returning that item's
	''' value attribute, or an empty string when the XML is empty or either node is missing.
	''' </summary>
	Private Function FindUDFs(PropertyName As String) As String
		Dim xmlUDF As New XmlDocument
		Try
			FindUDFs = ""
			If objEntity.sxmlUDF.ToString.Length > 0 Then
				xmlUDF.LoadXml(objEntity.sxmlUDF)
				If Not xmlUDF Is Nothing Then
					' For example, cpcode name="Region" holding codeitem selected="1" value="R1"
					' gives "R1" for PropertyName "Region".
					Dim fields As Xml.XmlNode = xmlUDF.SelectSingleNode("//fields/fielditem/cpcode[@name='" & PropertyName & "']")
					If Not fields Is Nothing Then
						Dim fielditem As Xml.XmlNode = fields.SelectSingleNode("codeitem[@selected='1']")
						If Not fielditem Is Nothing Then
							FindUDFs = fielditem.Attributes.GetNamedItem("value").Value
						End If
					End If
				End If
			End If
			Return FindUDFs
		Catch ex As Exception
			Throw New Exception("FindUDFs() -- " & ex.Message, ex.InnerException)
		Finally
			If Not xmlUDF Is Nothing Then
				xmlUDF = Nothing
			End If
		End Try

	End Function
	''' <summary>
	''' Decides whether changed filter values should reset the workflow: each new filter row is
	''' paired with the original row of the same name, the workflow field itself is skipped, and for
	''' a changed value the helper's reset setting for that filter is used; the loop stops at the
	''' first filter that asks for a reset.
	''' </summary>
	Public Function FindResetFlag(oDS As DataSet, oDBDataSet As DataSet) As Boolean
		Dim oDR As DataRow = Nothing
		Dim drSQL As DataRow()
		Dim sFilter As String = String.Empty
		Dim sValue As String = String.Empty
		Dim bReturn As Boolean = False
		Try
			For Each oDR In oDS.Tables(0).Rows
				sFilter = CStr(oDR("filter"))
				sValue = CStr(oDR("value"))
				' Both DataSets must have a first table with filter and value columns; filters
				' absent from the originals are ignored.
				drSQL = oDBDataSet.Tables(0).Select(" filter = '" & sFilter & "' ")
				If drSQL.Length > 0 And sFilter.ToUpper <> strWFField.ToUpper Then
					' A value counts as changed, ignoring case, when the original is not contained
					' in the new value, or when the original is empty: new "X" against "Y" is
					' changed, new "ABC" against "B" is not, and new "ABC" against "" is changed
					' because InStr returns 1 for an empty search string.
					If (InStr(sValue.ToUpper, drSQL(0).Item("value").ToString.ToUpper) = 0 And _
						sValue.ToUpper <> drSQL(0).Item("value").ToString.ToUpper) Or _
						(InStr(sValue.ToUpper, drSQL(0).Item("value").ToString.ToUpper) = 1 And _
						drSQL(0).Item("value").ToString.Length = 0) Then
						' The entity passed to the reset lookup comes from the original row.
						bReturn = CBool(oFilters.GetWorkflowFiltersResetFlag(obToken, CStr(drSQL(0)("entity")), sFilter))
					End If
				End If
				If bReturn Then
					Exit For
				End If
			Next
			Return bReturn
		Catch ex As Exception
			Throw New Exception("FindResetFlag() -- " & ex.Message, ex.InnerException)
		Finally
			If oDR IsNot Nothing Then
				oDR = Nothing
			End If
		End Try
	End Function
	''' <summary>
	''' Lists the states a user may pick: the codes of the Results nodes from evaluating the
	''' entity's stored filter values, looked up with their descriptions in RequestStatus for every
	''' entity type and sorted by Description; with no entity id or no results, every non-deleted
	''' status is returned.
	''' </summary>
	Private Function GetAvailableStates(ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String) As DataSet
		Dim oDSCreateFilterDSuccess As New DataSet
		Dim oTblFilters As New DataTable
		Dim xmlFields As New XmlDocument
		Dim strxmlFields As String = String.Empty
		Dim xmlNodesInState As XmlNodeList
		Dim i As Integer = 0
		Dim statesList As New ArrayList
		Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
		Dim oParams As New ArrayList()
		Dim sValues As String = String.Empty
		Dim statesStr As String = String.Empty
		Dim oDS As New DataSet
		Try
			' An empty connection string uses DBAccess's default constructor, otherwise the
			' constructor's connection string and provider.
			If String.Compare(msConnectionString, String.Empty) = 0 Then
				oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess()
			Else
				oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
			End If
			If sEntityId.Length > 0 Then

				'workflow parameters 
				oTblFilters = MakeDataTableForFilters()
				oDSCreateFilterDSuccess.Tables.Add(oTblFilters)
				oDSCreateFilterDSuccess = oFilters.GetMissingWorkflowFiltersValues(obToken, sEntity, sEntityId, sResourceId, oDSCreateFilterDSuccess)
				' The loaded originals are also cached in oOrigWrkFlow for later edit checks.
				oOrigWrkFlow = oDSCreateFilterDSuccess
				Dim oldWF As New DataSet
				oldWF = oFilters.GetEntityCurrentProcess(obToken, sEntityId)
				For Each r As DataRow In oldWF.Tables(0).Rows
					sValues = r.Item(1).ToString
				Next
				oldWF.Dispose()
				oldWF = Nothing
				' Evaluated without reset against the current process state (last row, column 1),
				' or an empty state when the entity has none.
				strxmlFields = oFilters.GetNewWorkflowFieldItems(obToken, oDSCreateFilterDSuccess, False, sValues)
				xmlFields.LoadXml(strxmlFields)
				If Not xmlFields Is Nothing Then
					xmlNodesInState = xmlFields.SelectNodes("//Results")
					Do While i < xmlNodesInState.Count
						statesList.Add(xmlNodesInState.Item(i).SelectSingleNode("Code").InnerText.ToUpper)
						' Each code goes into statesList and into parameter @p0, @p1 and so on in
						' the same order, so parameter i carries code i; both use the upper-cased
						' code.
						oParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@p" & i, DbType.String, xmlNodesInState.Item(i).SelectSingleNode("Code").InnerText.ToUpper))
						i = i + 1
					Loop
				End If
					If statesList.Count > 0 Then
						statesStr = "Select Code,Description from RequestStatus where code in (" & Albezo.CommonServices.DataAccess.CPProviderFactory.BuildParameters(statesList) & ") and deleted=0 order by Description"
					oDS = oDBAccess.ExecuteDataSet(statesStr, oParams, CommandType.Text, MissingSchemaAction.Add, msCommandTimeout)
					Else
						statesStr = "Select Code,Description from RequestStatus where deleted=0 order by Description"
					oDS = oDBAccess.ExecuteDataSet(statesStr, Nothing, CommandType.Text, MissingSchemaAction.Add, msCommandTimeout)
					End If
			Else
					statesStr = "Select Code,Description from RequestStatus where deleted=0 order by Description"
				oDS = oDBAccess.ExecuteDataSet(statesStr, Nothing, CommandType.Text, MissingSchemaAction.Add, msCommandTimeout)
			End If
		Catch ex As Exception
			Throw New Exception("GetAvailableStates() -- " & ex.Message, ex)
		Finally
			If Not oDSCreateFilterDSuccess Is Nothing Then
				oDSCreateFilterDSuccess.Dispose()
				oDSCreateFilterDSuccess = Nothing
			End If
			If Not xmlFields Is Nothing Then
				xmlFields = Nothing
			End If
			If Not oDBAccess Is Nothing Then
				' Released in Finally, so the data access object is let go even when the query
				' throws.
				oDBAccess.ReleaseObjects()
				oDBAccess = Nothing
			End If
		End Try
		Return oDS
	End Function
	End Class
End Namespace
