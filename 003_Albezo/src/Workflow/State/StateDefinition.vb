' Copies, imports, exports and edits workflow state definitions, with most public members handing
' off to WF-prefixed helpers and the UI list members reading the shared structDropDownList. The
' copy path fills a DataSet with the current definition and gives every copied row a new GUID,
' rewriting child-table references in memory. It then inserts the tables inside one transaction in
' a fixed parent-to-child order, copying each row into a schema read from the destination table.
' structStateDefinition is the shared state: ResourceId stamps CreatedBy/UpdatedBy and scopes
' export and import, and StateDefinitionId points at the copy once it has been inserted.
' CopyDefinition and ImportDefinition open the base connection before their helpers run and close
' it in Finally.
Imports Albezo.CommonServices
Imports Csla
Imports Dapper
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.Enumerations


Namespace Workflow.State
	Partial Public Class StateDefinition
		Inherits Albezo.Core.BusinessBase


#Region " Global Member Variables "
		''' <summary>
		''' Shared list descriptor that the parameterless GetList and both GetFilterFields overloads
		''' pass to a CommonUIComponents instance; whatever filled it last decides what those
		''' properties return.
		''' </summary>
		Public structDropDownList As New CommonUIComponents.DropDownList
		''' <summary>
		''' Current definition state; Entity is written through the Entity property, ResourceId is
		''' used as the creator/updater stamp and as the owner for export and import, and
		''' StateDefinitionId is replaced by WFCopyDefinition.
		''' </summary>
		Public structStateDefinition As StateDefinition_struct
		Public strFieldValueQuery As String
#End Region

#Region " Constructor "
		''' <summary>
		''' Resets structDropDownList at construction so the list properties never read it before
		''' ResetDropDownList has run.
		''' </summary>
		Public Sub New()
			Call ResetDropDownList()
		End Sub
#End Region

#Region " Drop Down List Calling Function "

		''' <summary>
		''' Overload that builds its list straight from the given query and first element through
		''' GetComboBoxListOld, without touching structDropDownList.
		''' </summary>
		Public ReadOnly Property GetList(ByVal sQuery As String, ByVal sFirstElement As String) As System.Collections.ArrayList
			Get
				Return GetComboBoxListOld(sQuery, sFirstElement)
			End Get
		End Property

		''' <summary>
		''' Returns whatever structDropDownList currently holds, so the caller must have configured
		''' it beforehand.
		''' </summary>
		Public ReadOnly Property GetList() As System.Collections.ICollection
			Get
				Dim oDropDown As New CommonUIComponents
				Return oDropDown(structDropDownList)
			End Get
		End Property

		Public ReadOnly Property GetFilterFields(ByVal sEntity As String, ByVal sFilterFieldId As String) As System.Collections.ICollection
			Get
				Dim oDropDown As New CommonUIComponents
				' GetFullList runs before the indexer so the descriptor passed on reflects the
				' requested entity and filter field.
				Me.GetFullList(sEntity, sFilterFieldId)
				Return oDropDown(structDropDownList)
			End Get
		End Property

		Public ReadOnly Property GetFilterFields(ByVal sEntity As String, ByVal sFilterFieldId As String, ByVal sFilterFieldList As String) As System.Collections.ICollection
			Get
				Dim oDropDown As New CommonUIComponents
				' Same flow as the two-argument overload, but SetFilterFieldList also receives the
				' caller's field list before the descriptor is read.
				Me.SetFilterFieldList(sEntity, sFilterFieldId, sFilterFieldList)
				Return oDropDown(structDropDownList)
			End Get
		End Property

		Public ReadOnly Property GetStateDefinitionByEntity(ByVal slangId As String) As System.Data.DataSet
			Get
				Return GetStateDefinitionByEntityHelper(slangId)
			End Get
		End Property

		''' <summary>
		''' Write-only setter; the entity is kept only in structStateDefinition for the helpers that
		''' read it.
		''' </summary>
		Public WriteOnly Property Entity() As String
			Set(ByVal Value As String)
				structStateDefinition.Entity = Value
			End Set
		End Property

		Public ReadOnly Property GetFilters(ByVal slangId As String) As String
			Get
				Return GetFiltersHelper(slangId)
			End Get
		End Property

		'Return an XML string that can be used to display values in a Layout Control
		Public ReadOnly Property GetXMLForLayoutControl(ByVal sStateList As String) As String
			Get
				Return GetXMLForLayoutControlHelper(sStateList)
			End Get
		End Property

		Public ReadOnly Property WorkflowStateDefinitionName() As String
			Get
				Return GetWorkflowStateDefinitionName()
			End Get
		End Property

		Public ReadOnly Property IsActive() As Boolean
			Get
				Return GetIsActive()
			End Get
		End Property

		Public ReadOnly Property IsEditable() As Boolean
			Get
				Return GetIsEditable()
			End Get
		End Property

		Public ReadOnly Property GetGroupId(ByVal Entity As String, ByVal WorkflowFieldId As String, ByVal FilterText As String, ByVal Active As Boolean) As String
			Get
				Return GetGroupIdbyCompareFilter(Entity, WorkflowFieldId, FilterText, Active)
			End Get
		End Property

		Public ReadOnly Property GetStateEntity(ByVal strStateDefID As String) As String
			Get
				Return GetStateDefinitionEntity(strStateDefID)
			End Get
		End Property

		Public ReadOnly Property GetStateField(ByVal strStateDefID As String) As String
			Get
				Return GetStateDefinitionField(strStateDefID)
			End Get
		End Property
#End Region

		Public Function DeleteStateDefinition() As Boolean
			Try
				Return WFDeleteStateDefinition()
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' The connection is opened here because WFCopyDefinition begins its transaction on
		''' Me.oConnection; Finally closes it whether the copy commits or fails.
		''' </summary>
		Public Sub CopyDefinition()
			Try
				MyBase.CreateConnection()
				WFCopyDefinition()
			Catch ex As Exception
				Throw ex
			Finally
				MyBase.CloseConnection()
			End Try
		End Sub

		Public Sub CreateStateDefinition()
			Try
				WFCreateStateDefinition()
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Sub SaveStateDefinition()
			Try
				WFSaveStateDefinition()
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Sub SaveWorkflowFilter(ByVal sFilterCriteria As String)
			Try
				WFSaveWorkflowFilter(sFilterCriteria)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Sub GetStateDefinition()
			WFGetStateDefinition()
		End Sub

		''' <summary>
		''' Both arguments are tested before any feature check, so a null token raises
		''' ArgumentException and oToken.ResourceId is never read.
		''' </summary>
		Public Sub SaveLayoutShapes(ByVal oToken As Core.SecurityToken, ByVal oXMLDoc As Xml.XmlDocument)
			If oToken Is Nothing Or oXMLDoc Is Nothing Then
				Throw New ArgumentException
			End If
			' The feature check runs before WFSaveLayoutShapes, so a resource without the "WFA"
			' feature saves nothing and gets a plain Exception.
			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New Exception("Albezo.Workflow.State.StateDefinition.SaveLayoutShapes() - User Does not have required feature!")
			End If
			Try
				WFSaveLayoutShapes(oXMLDoc)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Function GetFilterOBS(ByVal sEntity As String, ByVal sField As String) As String
			Try
				Return WFGetFilterOBS(sEntity, sField)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		Public Function SortFilterCriteriaList(ByVal sFilterCriteriaList As String) As String
			Return WFSortFilterCriteriaList(sFilterCriteriaList)
		End Function

		Public Function InsertParentFilter(ByVal sEntity As String, ByVal sFilterCriteriaList As String, ByVal sLangId As String) As String
			Try
				Return WFInsertParentFilter(sEntity, sFilterCriteriaList, sLangId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function


#Region "Export and Import Functions"

		''' <summary>
		''' Export is scoped by structStateDefinition.ResourceId, which must be set before this
		''' call.
		''' </summary>
		Public Function ExportDefinition(ByVal sEntityID As String) As DataSet
			Try
				Return WFExport(sEntityID, structStateDefinition.ResourceId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Opens the connection for WFImport, just as CopyDefinition does for the copy, and always
		''' closes it in Finally.
		''' </summary>
		Public Sub ImportDefinition(ByVal thisDataSet As DataSet)
			Try
				MyBase.CreateConnection()
				WFImport(thisDataSet, structStateDefinition.ResourceId)
			Catch ex As Exception
				Throw ex
			Finally
				MyBase.CloseConnection()
			End Try
		End Sub

		Public Sub DeleteImportReference(ByVal strImportedID As String)
			Try
				RemoveImport(strImportedID)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Function GetStateList(ByVal oToken As Core.SecurityToken, ByVal strStateDefID As String) As DataSet
			' A null token or an id equal to String.Empty raises ArgumentException before the
			' feature check or any data access.
			If oToken Is Nothing Or String.Compare(strStateDefID, String.Empty) = 0 Then
				Throw New ArgumentException
			End If
			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New Exception("Albezo.Workflow.State.StateDefinition.GetStateList() - User Does not have required feature!")
			End If
			Try
				Return WFGetStateList(strStateDefID)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		Public Function GetLayoutElmentNum(ByVal oToken As Core.SecurityToken, ByVal strStateDefID As String) As Integer
			' Same argument and feature guard as GetStateList, applied before the layout element
			' count is read.
			If oToken Is Nothing Or String.Compare(strStateDefID, String.Empty) = 0 Then
				Throw New ArgumentException
			End If
			If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
				Throw New Exception("Albezo.Workflow.State.StateDefinition.GetLayoutElmentNum() - User Does not have required feature!")
			End If
			Try
				Return WFGetLayoutElmentNum(strStateDefID)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		Public Sub MapStateDefinitionImport(ByVal oMapState As DataSet, ByVal oMissingState As DataSet, ByVal strImportID As String)
			Try
				MapImportStates(oMapState, oMissingState, strImportID)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		Public Sub UpdateImportXMLTable(ByVal strImportID As String, ByVal strData As String, Optional ByVal strSchema As String = "")
			Try
				UpdateImportXML(strImportID, strData, strSchema)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

#End Region

#Region "Copy State Definition"
		''' <summary>
		''' Duplicates the current definition: FillDataSet loads it, WFChangeDefinitionID rekeys it
		''' in memory, and WFInsertDefinitionToDB writes it in one transaction.
		''' </summary>
		Private Sub WFCopyDefinition()
			' Create Datasets to hold export/import schema  
			Dim oExportSchemaDataSet As New DataSet
			Dim oImportSchemaDataSet As New DataSet
			Dim oTableData As New DataTable

			' This GUID becomes the copy's definition id and is passed to ChangeId_StateDefinition
			' through WFChangeDefinitionID.
			Dim sGetNewID As String = Guid.NewGuid.ToString
			Dim oTrans As IDbTransaction = Nothing
			Try
				oExportSchemaDataSet = FillDataSet()
				WFChangeDefinitionID(oExportSchemaDataSet, sGetNewID)
				' The transaction starts only after the in-memory rekeying, so if FillDataSet or
				' rekeying fails oTrans is still Nothing and no rollback is attempted.
				oTrans = Me.oConnection.BeginTransaction()
				WFInsertDefinitionToDB(oExportSchemaDataSet, oTrans)
				' After the inserts succeed, the object points at the new copy rather than the
				' source definition.
				Me.structStateDefinition.StateDefinitionId = sGetNewID
				oTrans.Commit()
			Catch ex As Exception
				If oTrans IsNot Nothing Then
					oTrans.Rollback()
				End If
				' Rethrows with the caught message and inner exception after rolling back any open
				' transaction.
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not oExportSchemaDataSet Is Nothing Then
					oExportSchemaDataSet.Dispose()
				End If
				If Not oImportSchemaDataSet Is Nothing Then
					oImportSchemaDataSet.Dispose()
				End If
			End Try
		End Sub

		''' <summary>
		''' Order matters: a parent's ChangeId call rewrites child references through UpdateField
		''' while the child still holds the old ids. For example, ChangeId_StateTransition updates
		''' TransitionId in WorkflowStateTransitionAccess, WorkflowAutoTransitionConfig and
		''' WorkflowProcessDefinition before those tables are rekeyed. Likewise,
		''' ChangeId_WorkflowProcessDefinition rewrites WorkflowProcessStep.WFProcessId before
		''' ChangeId_WorkflowProcessStep runs.
		''' </summary>
		Private Sub WFChangeDefinitionID(ByVal oDataSet As DataSet, ByVal sNewDefinitionId As String)
			ChangeId_StateDefinition(oDataSet, sNewDefinitionId)
			ChangeId_StateStep(oDataSet)
			ChangeId_StateAccess(oDataSet)
			ChangeId_StateTransition(oDataSet)
			ChangeId_StateTransitionAccess(oDataSet)
			ChangeId_AutoTransition(oDataSet)
			ChangeId_WorkflowProcessDefinition(oDataSet)
			ChangeId_WorkflowProcessStep(oDataSet)
			ChangeId_WorkflowProcessStepTransition(oDataSet)
			ChangeId_WorkflowProcessSplitDecision(oDataSet)
			ChangeId_WorkflowProcessNotification(oDataSet)
			ChangeId_WorkflowProcessEscalation(oDataSet)
			ChangeId_WorkflowProcessStepPrjConfig(oDataSet)
			ChangeId_WorkflowProcessStepPrjPhase(oDataSet)
			ChangeId_KMAttachment(oDataSet)
		End Sub

#End Region

#Region "Insert State Definition to the DB"
		''' <summary>
		''' Fixed insert order with WorkflowStateDefinition first and the KM tables last; parents
		''' such as WorkflowProcessDefinition and WorkflowProcessStep come before the tables that
		''' hold their ids.
		''' </summary>
		Private Sub WFInsertDefinitionToDB(ByVal oDataSet As DataSet, ByVal oTrans As IDbTransaction)
			Dim oOrderedTableList As New System.Collections.ArrayList

			With oOrderedTableList
				.Add("WorkflowStateDefinition")
				.Add("WorkflowStateEntityFilter")
				.Add("WorkflowStateStep")
				.Add("WorkflowStateEntityAccess")
				.Add("WorkflowStateTransition")
				.Add("WorkflowAutoTransitionConfig")
				.Add("WorkflowStateTransitionAccess")
				.Add("WorkflowProcessDefinition")
				.Add("WorkflowProcessStep")
				.Add("WorkflowProcessStepTransition")
				.Add("WorkflowProcessEscalation")
				.Add("WorkflowProcessNotification")
				.Add("WorkflowShapeLayout")
				.Add("WorkflowProcessJoinDecision")
				.Add("WorkflowProcessSplitDecision")
				.Add("WorkflowProcessActionStep")
				.Add("WorkflowProcessStepSurvey")
				.Add("WorkflowProcessStepPrjConfig")
				.Add("WorkflowProcessStepPrjPhase")
				.Add("KMAttachment")
				.Add("KMAvailableTo")
				.Add("KMAllowEditTo")
			End With

			' Tables absent from the dataset are skipped, so a partial dataset inserts only what
			' it contains, still in list order.
			For index As Integer = 0 To oOrderedTableList.Count - 1
				If oDataSet.Tables.Contains(CType(oOrderedTableList(index), String)) Then
					InsertToDb(oDataSet, oTrans, CType(oOrderedTableList(index), String))
				End If
			Next
		End Sub

		''' <summary>
		''' Inserts one dataset table by reading the destination schema with a one-row SELECT over
		''' the dataset's columns. It copies each source row into that schema, converting values to
		''' the destination column types, and lets the adapter insert the new rows inside the
		''' caller's transaction.
		''' </summary>
		Private Sub InsertToDb(ByVal oDataSet As DataSet, ByVal oTrans As IDbTransaction, ByVal sTableName As String)
			Dim oDBCmd As IDbCommand = Nothing
			Dim oDBAdapter As IDataAdapter = Nothing
			Dim oCb As Object
			Dim oActualSchemaDS As New DataSet
			Dim oNewRow As DataRow
			Dim oActualSchemaTable As New DataTable
			Dim oSourceTable As New DataTable
			Dim oIgnoreFieldList As New ArrayList
			Dim oRowSource As DataRow
			Dim sSqlString As String = String.Empty

			Try

				'Build the actual schema from the .CPF file
				sSqlString = "SELECT TOP 1 " & BuildDestinationTable(oDataSet.Tables(sTableName)) & " FROM " & sTableName

				oDBCmd = oDataProvider.CreateCommand(sSqlString, oConnection)
				oDBCmd.Transaction = oTrans

				oDBAdapter = oDataProvider.CreateDataAdapter(oDBCmd)
				' AddWithKey brings the destination primary-key information into the fetched
				' schema, which the command builder needs to generate commands for Update.
				oDBAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
				' The builder is held only so the adapter can generate the INSERT statements used
				' by Update.
				oCb = oDataProvider.CreateCommandBuilder(oDBAdapter)
				oDBAdapter.Fill(oActualSchemaDS)

				oSourceTable = oDataSet.Tables(sTableName)
				oActualSchemaTable = oActualSchemaDS.Tables(0)
				' Clearing drops the sampled row without marking it deleted, so Update sends only
				' the rows added below.
				oActualSchemaDS.Tables(0).Clear()
				Dim iNumColumns As Integer = 0
				' An empty source table leads to no Update call and no database write for that
				' table.
				If oSourceTable.Rows.Count > 0 Then
					iNumColumns = oSourceTable.Rows(0).ItemArray.Length - 1
					For Each oRowSource In oSourceTable.Rows
						oNewRow = oActualSchemaTable.NewRow
						For Each oColumn As DataColumn In oActualSchemaTable.Columns
							Dim sColName As String = oColumn.ColumnName
							' ProcessStatusFlag is an in-memory marker set by the ChangeId
							' routines and is never copied to the destination.
							If String.Compare(sColName, "ProcessStatusFlag") <> 0 Then
								Dim sTypeRowSource As String = oRowSource(sColName).GetType.FullName
								Dim sTypeRowDestination As String = oActualSchemaTable.Columns(sColName).DataType.FullName
								If sTypeRowSource IsNot sTypeRowDestination Then
									' Conversion is chosen by destination type. Guid columns go
									' through GetGUID from the string value, Byte[] columns are
									' Base64-decoded, and Decimal columns go through
									' CPUsEnDecimalStringToDecimal. Other types are copied as they
									' are, and DBNull passes through unchanged for Guid and
									' Decimal.
									Select Case sTypeRowDestination
										Case "System.Guid"
											If sTypeRowSource = "System.DBNull" Then
												oNewRow.Item(sColName) = oRowSource(sColName)
											Else
												'added condition for Null values in import string SC-41305
												oNewRow.Item(sColName) = GetGUID(CType(oRowSource(sColName), String))
											End If
										Case "System.Byte[]"
											If String.Compare("System.String", "System.Byte[]") = 1 And sTypeRowSource <> "System.DBNull" Then
												oNewRow.Item(sColName) = Convert.FromBase64String(CType(oRowSource(sColName), String))
											Else
												oNewRow.Item(sColName) = oRowSource(sColName)
											End If
										Case "System.Decimal"
											If sTypeRowSource = "System.DBNull" Then
												oNewRow.Item(sColName) = oRowSource(sColName)
											Else
												oNewRow.Item(sColName) = CPUsEnDecimalStringToDecimal(CType(oRowSource(sColName), String))
											End If
										Case Else
											oNewRow.Item(sColName) = oRowSource(sColName)
									End Select
								Else
									oNewRow.Item(sColName) = oRowSource(sColName)
								End If
							End If
						Next
						oActualSchemaTable.Rows.Add(oNewRow)
					Next

					'Update the actual source data with the correct code fields
					oDBAdapter.Update(oActualSchemaDS)
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try
		End Sub

		''' <summary>
		''' Builds a bracketed, comma-separated column list for the SELECT, leaving out
		''' ProcessStatusFlag and doubling any "]" inside a name. For example, columns Name,
		''' ProcessStatusFlag, Id produce "[Name],[Id]": index 0 adds "[Name]", index 1 is skipped
		''' entirely, and index 2 adds ",[Id]".
		''' </summary>
		Private Function BuildDestinationTable(ByVal oSource As DataTable) As String
			Dim iCounterColumn As Integer
			Dim oSQL As New System.Text.StringBuilder

			For iCounterColumn = 0 To oSource.Columns.Count - 1
				If iCounterColumn > 0 And String.Compare(oSource.Columns(iCounterColumn).ColumnName, "ProcessStatusFlag") <> 0 Then
					oSQL.Append(",")
				End If
				If String.Compare(oSource.Columns(iCounterColumn).ColumnName, "ProcessStatusFlag") <> 0 Then
					oSQL.Append("[" & oSource.Columns(iCounterColumn).ColumnName.Replace("]", "]]") & "]")
				End If
			Next
			Return oSQL.ToString
		End Function

#End Region

#Region "Change ID's Related to the Workflow Process Step Transition Table"

		''' <summary>
		''' Gives every process step transition row its own new TransitionId with no references to
		''' rewrite, because earlier calls have already mapped FromStepId and ToStepId.
		''' </summary>
		Private Sub ChangeId_WorkflowProcessStepTransition(ByVal oDataSet As DataSet)
			Dim oRow As DataRow
			Dim oSourceTable As New DataTable
			Dim sNewId As String = String.Empty

			Try
				'Check to see if the Table exists
				If oDataSet.Tables.Contains("WorkflowProcessStepTransition") Then
					oSourceTable = oDataSet.Tables("WorkflowProcessStepTransition")
					For Each oRow In oSourceTable.Rows
						sNewId = Guid.NewGuid.ToString
						oRow.Item("ProcessStatusFlag") = 1
						oRow.Item("TransitionId") = GetGUID(sNewId)
						' UpdatedBy and UpdatedOn are stamped only when both columns exist, since
						' an exported table may lack them.
						If oSourceTable.Columns.Contains("UpdatedBy") And oSourceTable.Columns.Contains("UpdatedOn") Then
							oRow.Item("UpdatedBy") = GetGUID(structStateDefinition.ResourceId)
							oRow.Item("UpdatedOn") = Date.Now
						End If
					Next
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try

		End Sub

#End Region

#Region "Change ID's Related to the Workflow Process Step Table"

		''' <summary>
		''' Rekeys every process step and rewrites the listed columns in other tables that hold that
		''' step's old ProcessStepId.
		''' </summary>
		Private Sub ChangeId_WorkflowProcessStep(ByVal oDataSet As DataSet)
			Dim oRow As DataRow
			Dim oSourceTable As New DataTable
			Dim sNewId As String = String.Empty
			Dim iCounter As Integer
			' Each entry is table, column and a flag given to UpdateField as a Boolean; an entry
			' whose table is missing from the dataset is skipped at run time.
			Dim sFieldList(,) As String = {{"WorkflowProcessStepTransition", "FromStepId", CStr(False)} _
					, {"WorkflowProcessStepTransition", "ToStepId", CStr(False)} _
					, {"WorkflowShapeLayout", "ShapeId", CStr(True)} _
					, {"WorkflowProcessEscalation", "ProcessStepId", CStr(False)} _
					, {"WorkflowProcessJoinDecision", "ProcessStepId", CStr(True)} _
					, {"WorkflowProcessSplitDecision", "ProcessStepId", CStr(False)} _
					, {"WorkflowProcessSplitDecision", "NextStepId", CStr(False)} _
					, {"WorkflowProcessNotification", "ProcessStepId", CStr(False)} _
					, {"WorkflowProcessStep", "PreviousStepId", CStr(False)} _
					, {"WorkflowProcessStep", "PreviousStepId", CStr(False)} _
					, {"WorkflowProcessEscalation", "PreviousStepId", CStr(False)} _
					, {"WorkflowProcessNotification", "ProcessStepId", CStr(False)} _
					, {"WorkflowProcessActionStep", "ProcessStepId", CStr(True)} _
					, {"WorkflowProcessStepSurvey", "ProcessStepId", CStr(True)} _
					, {"WorkflowProcessStepPrjConfig", "ProcessStepId", CStr(False)} _
				, {"KMAttachment", "ReferenceId", CStr(False)} _
					}

			Try
				'Check to see if the Table exists
				If oDataSet.Tables.Contains("WorkflowProcessStep") Then
					oSourceTable = oDataSet.Tables("WorkflowProcessStep")
					For Each oRow In oSourceTable.Rows
						' One new GUID per step row, shared by all references rewritten for that
						' row.
						sNewId = Guid.NewGuid.ToString
						For iCounter = 0 To sFieldList.GetLength(0) - 1
							'Check to see if the Table exists
							If oDataSet.Tables.Contains(sFieldList(iCounter, 0)) Then
								' References are rewritten while oRow still carries the old
								' ProcessStepId; once the key is replaced below, the old value is
								' no longer available for matching.
								UpdateField(oRow.Item("ProcessStepId").ToString, sNewId, sFieldList(iCounter, 1), oDataSet.Tables(sFieldList(iCounter, 0)), CBool(sFieldList(iCounter, 2)))
							End If
						Next
						oRow.Item("ProcessStatusFlag") = 1
						oRow.Item("ProcessStepId") = GetGUID(sNewId)
						' CreatedBy and CreatedOn are always set for copied steps, while the
						' Updated columns depend on both being present.
						oRow.Item("CreatedBy") = GetGUID(structStateDefinition.ResourceId)
						oRow.Item("CreatedOn") = Date.Now

						If oSourceTable.Columns.Contains("UpdatedBy") And oSourceTable.Columns.Contains("UpdatedOn") Then
							oRow.Item("UpdatedBy") = GetGUID(structStateDefinition.ResourceId)
							oRow.Item("UpdatedOn") = Date.Now
						End If
					Next
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try

		End Sub
#End Region

#Region "Change ID's Related to the Workflow Process Definition Table"

		''' <summary>
		''' Rekeys every process definition row and first moves WorkflowShapeLayout.DefinitionId and
		''' WorkflowProcessStep.WFProcessId from the old id to the new one.
		''' </summary>
		Private Sub ChangeId_WorkflowProcessDefinition(ByVal oDataSet As DataSet)
			Dim oRow As DataRow
			Dim oSourceTable As New DataTable
			Dim sNewId As String = String.Empty
			Dim iCounter As Integer
			Dim sFieldList(,) As String = {{"WorkflowShapeLayout", "DefinitionId", CStr(False)} _
					, {"WorkflowProcessStep", "WFProcessId", CStr(False)} _
					}

			Try
				'Check to see if the Table exists
				If oDataSet.Tables.Contains("WorkflowProcessDefinition") Then
					oSourceTable = oDataSet.Tables("WorkflowProcessDefinition")
					For Each oRow In oSourceTable.Rows
						sNewId = Guid.NewGuid.ToString
						For iCounter = 0 To sFieldList.GetLength(0) - 1
							'Check to see if the Table exists
							If oDataSet.Tables.Contains(sFieldList(iCounter, 0)) Then
								' The old WorkflowProcessDefinitionId is read as a string here,
								' before it is overwritten a few lines below.
								UpdateField(oRow.Item("WorkflowProcessDefinitionId").ToString, sNewId, sFieldList(iCounter, 1), oDataSet.Tables(sFieldList(iCounter, 0)), CBool(sFieldList(iCounter, 2)))
							End If
						Next
						oRow.Item("ProcessStatusFlag") = 1
						oRow.Item("WorkflowProcessDefinitionId") = GetGUID(sNewId)
						oRow.Item("CreatedBy") = GetGUID(structStateDefinition.ResourceId)
						oRow.Item("CreatedOn") = Date.Now

						If oSourceTable.Columns.Contains("UpdatedBy") And oSourceTable.Columns.Contains("UpdatedOn") Then
							oRow.Item("UpdatedBy") = GetGUID(structStateDefinition.ResourceId)
							oRow.Item("UpdatedOn") = Date.Now
						End If
					Next

				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try

		End Sub
#End Region

#Region "Change ID's Related to the Auto Transition Table"

		''' <summary>
		''' Gives each auto-transition row a new AutoTransitionId and stamps creator and time; its
		''' TransitionId was already remapped by ChangeId_StateTransition.
		''' </summary>
		Private Sub ChangeId_AutoTransition(ByVal oDataSet As DataSet)
			Dim oRow As DataRow
			Dim oSourceTable As New DataTable
			Dim sNewId As String = String.Empty

			Try
				'Check to see if the Table exists
				If oDataSet.Tables.Contains("WorkflowAutoTransitionConfig") Then
					oSourceTable = oDataSet.Tables("WorkflowAutoTransitionConfig")

					For Each oRow In oSourceTable.Rows
						sNewId = Guid.NewGuid.ToString
						oRow.Item("ProcessStatusFlag") = 1
						oRow.Item("AutoTransitionId") = GetGUID(sNewId)
						If oSourceTable.Columns.Contains("UpdatedBy") And oSourceTable.Columns.Contains("UpdatedOn") Then
							oRow.Item("UpdatedBy") = GetGUID(structStateDefinition.ResourceId)
							oRow.Item("UpdatedOn") = Date.Now
						End If
						oRow.Item("CreatedBy") = GetGUID(structStateDefinition.ResourceId)
						oRow.Item("CreatedOn") = Date.Now
					Next
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try

		End Sub

#End Region

#Region "Change ID's Related to the Workflow Transition Access Table"

		''' <summary>
		''' Rekeys each state transition, first pointing the access, process definition and
		''' auto-transition rows that reference it at the new id.
		''' </summary>
		Private Sub ChangeId_StateTransition(ByVal oDataSet As DataSet)
			Dim oRow As DataRow
			Dim oSourceTable As New DataTable
			Dim sNewId As String = String.Empty
			Dim iCounter As Integer
			Dim sFieldList(,) As String = {{"WorkflowStateTransitionAccess", "TransitionId", CStr(True)} _
					, {"WorkflowProcessDefinition", "TransitionId", CStr(False)} _
					, {"WorkflowAutoTransitionConfig", "TransitionId", CStr(True)} _
					}

			Try
				'Check to see if the Table exists
				If oDataSet.Tables.Contains("WorkflowStateTransition") Then
					oSourceTable = oDataSet.Tables("WorkflowStateTransition")
					For Each oRow In oSourceTable.Rows
						sNewId = Guid.NewGuid.ToString
						For iCounter = 0 To sFieldList.GetLength(0) - 1
							'Check to see if the Table exists
							If oDataSet.Tables.Contains(sFieldList(iCounter, 0)) Then
								' The old TransitionId is matched in each dependent table before
								' this row's own key is replaced.
								UpdateField(oRow.Item("TransitionId").ToString, sNewId, sFieldList(iCounter, 1), oDataSet.Tables(sFieldList(iCounter, 0)), CBool(sFieldList(iCounter, 2)))
							End If
						Next
						oRow.Item("ProcessStatusFlag") = 1
						oRow.Item("TransitionId") = GetGUID(sNewId)
						If oSourceTable.Columns.Contains("UpdatedBy") And oSourceTable.Columns.Contains("UpdatedOn") Then
							oRow.Item("UpdatedBy") = GetGUID(structStateDefinition.ResourceId)
							oRow.Item("UpdatedOn") = Date.Now
						End If
					Next
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try

		End Sub

#End Region

	End Class
End Namespace
