Option Explicit On

Imports System.Data
Imports System.Xml
Imports System.Text
Imports System.Web
Imports Csla
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess.SqlServer
Imports System.Collections.Generic
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Core


Namespace Workflow.Filters

    Partial Public Class Dialogs


#Region "Declarations"

        Private Structure EntityInfo

            Dim TableKey As String
            Dim TableName As String
            Dim ColumnName As String

            Dim WFField As String
        End Structure

        Private Enum Entity
            [None] = 0 'Default
            Request = 1
            PlanningRequest = 2
            Opportunity = 3
        End Enum

#End Region

#Region "Workflow - Save"
        ''' <summary>
        ''' Works out the workflow state for a new or changed entity and returns the save data as
        ''' XML. This data tells the save whether the workflow must restart.
        ''' </summary>
        Private Function ValidateWorkflowForEntity(ByVal oToken As SecurityToken, ByVal iAction As Integer, ByVal sEntity As String, ByVal sEntityId As String, ByVal oDataSet As DataSet) As String
            Dim oFilterDataSet As New DataSet
            Dim sWorkFlowStateDefID As String = String.Empty
            Dim sWorkFlowStateDefIDinDB As String = String.Empty
            Dim oXMLDoc As New System.Xml.XmlDocument
            Dim sWorkFlowItemsXML As String = String.Empty
            Dim bResetFilters As Boolean = False

            'Get ResourceID from Token
            Dim sResourceId As String = oToken.ResourceId

            Try
                ' Action 1 is a new entity and 2 a changed one. Any other value leaves the
                ' workflow XML empty when the save set is built.
                If iAction = 1 Then  'New Entity created

                    'Set the TempWorkflowFilterID
                    oFilterDataSet = CreateDataSetForFilters(sEntity, Guid.Empty.ToString, sResourceId, oDataSet)

                    'Look Up ProcessType & WorkFlowState, Create the XML to return to the Propeties window
                    sWorkFlowItemsXML = WorkflowFieldItems(oFilterDataSet, bResetFilters, sWorkFlowStateDefID)
                ElseIf iAction = 2 Then   'Existing Entity Modified

                    Dim oDBDataset As New DataSet
                    Dim oMockTable As New DataTable
                    ' Gives the database set a filter-shaped table at index 0, because
                    ' FindResetFlag reads Tables(0) of it.
                    oMockTable = MakeDataTableForFilters()
                    oDBDataset.Tables.Add(oMockTable)

                    'Creates DataSet for the database (WorkflowEntityFilters)
                    oDBDataset = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, oDBDataset)

                    'Creates DataSet from the Properties Dialog (xml data)
                    oFilterDataSet = CreateDataSetForFilters(sEntity, sEntityId, sResourceId, oDataSet)
                    oFilterDataSet = FindMissingWorkflowFiltersValues(sEntity, sEntityId, sResourceId, oFilterDataSet)

                    'See if a Reset is needed from the dataset returned from the Properties Dialog (xml data)
                    bResetFilters = FindResetFlag(oFilterDataSet, oDBDataset)

                    'Get the orginal State
                    Dim oData As New DataSet
                    oData = EntityWorkflowProcess(sEntityId)
                    ' If several rows come back, the last one wins; with no rows the state stays
                    ' empty and the fallback below runs.
                    For Each oRow As DataRow In oData.Tables(0).Rows
                        sWorkFlowStateDefID = oRow.Item(1).ToString
                    Next
                    oData.Dispose()

                    oData = Nothing

                    'Get Original Process Type
                    If sWorkFlowStateDefID = "" Then
                        'No State Definition was found; meaning incorrect or empty values are in the Enitity's fields
                        'Look for the inital state by setting bResetFilters to False
                        sWorkFlowItemsXML = WorkflowFieldItems(oDBDataset, False, sWorkFlowStateDefID)
                        ' Only the first Results node's WFStateDefinitionID is taken as the
                        ' original state.
                        oXMLDoc.LoadXml(sWorkFlowItemsXML)
                        If oXMLDoc.SelectNodes("//Results").Count > 0 Then
                            sWorkFlowStateDefID = oXMLDoc.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
                        End If
                    End If
                    'clean the data out here
                    oDBDataset.Dispose()
                    oDBDataset = Nothing
                    sWorkFlowItemsXML = String.Empty 'Clean

                    'Look up ProcessType & WorkeFlowState, Create the XML to return to the Propeties window
                    sWorkFlowItemsXML = WorkflowFieldItems(oFilterDataSet, bResetFilters, sWorkFlowStateDefID)
                    oXMLDoc.LoadXml(sWorkFlowItemsXML)
                    If oXMLDoc.SelectNodes("//Results").Count > 0 Then
                        sWorkFlowStateDefIDinDB = oXMLDoc.SelectNodes("//Results").Item(0).SelectSingleNode("WFStateDefinitionID").InnerText
                    End If

                    'If the Status remains the Same, No reset is need. It handles initial creation as well as modification
                    If sWorkFlowStateDefID = sWorkFlowStateDefIDinDB Then
                        bResetFilters = False
                    End If
                End If

                'Create the DataSet for Saving. This is more or less telling the Save if a reset is needed
                oDataSet = CreateDataSetForSave(iAction, sEntity, sEntityId, sWorkFlowItemsXML, sWorkFlowStateDefID, bResetFilters)

                ' GetXml runs before the Finally block disposes oDataSet.
                Return oDataSet.GetXml()

            Catch ex As Exception
                ' The method name is added to the message and the original exception is kept as
                ' the inner one.
                Throw New Exception("ValidateWorkflow() -- " & ex.Message, ex)
            Finally
                If (oDataSet IsNot Nothing) Then
                    oDataSet.Dispose()
                    oDataSet = Nothing
                End If
                If (oFilterDataSet IsNot Nothing) Then
                    oFilterDataSet.Dispose()
                    oFilterDataSet = Nothing
                End If
                If oXMLDoc IsNot Nothing Then
                    oXMLDoc = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Builds one filter row for each workflow filter field that has a non-empty value in the
        ''' incoming data. The fields come from cpmetadata and the active state definitions.
        ''' </summary>
        Private Function CreateDataSetForFilters(ByVal sEntity As String, ByVal sEntityId As String, ByVal sResourceId As String, ByVal oDS As DataSet) As DataSet
            Dim oReturnDataSet As New DataSet
            Dim oWorkFlowFilterTable As New DataTable
            Dim oWorkFlowFilterRow As DataRow
            Dim aWorkFlowFields As String()
            Dim sQuery As New System.Text.StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim dFilterValue As String = String.Empty

            ' Will use this to clean up database objects very quickly
            Dim oDB As DBAccess = Nothing

            Try

                'CONSTRUCT A DBAccess OBJECT FOR YOU
                If (String.Compare(sConnString, String.Empty) = 0) Then

                    oDB = New DBAccess()

                Else

                    oDB = New DBAccess(sConnString, sProviderString)

                End If

                oWorkFlowFilterTable = MakeDataTableForFilters()
                'Get Workflow Fields (Process Type,Work Flow State)
                aWorkFlowFields = (WorkflowFieldObjID(sEntity).Split(CChar(",")))(0).Split(CChar(","))
                Dim sSQL As New System.Text.StringBuilder
                sSQL.Append("SELECT FilterList.Field, FilterList.ColumnName FROM ")
                sSQL.Append(" (SELECT field, ColumnName FROM cpmetadata  WITH (NOLOCK) WHERE FieldFormat = 1 AND Entity = ? AND hidden = 0 ")
                ' A Request also takes Opportunity fields whose names start with "code" as filter
                ' candidates.
                If (String.Compare(sEntity, "Request") = 0) Then
                    sSQL.Append(" UNION ")
                    sSQL.Append(" SELECT field, ColumnName FROM cpmetadata  WITH (NOLOCK) WHERE FieldFormat = 1 AND Entity = 'Opportunity' AND hidden = 0 and field like 'code%' ")
                End If
                sSQL.Append(") FilterList WHERE FilterList.field IN ( ")
                sSQL.Append("SELECT distinct wef.FilterField FROM WorkflowStateDefinition wd  WITH (NOLOCK) ")
                sSQL.Append("INNER JOIN WorkflowStateEntityFilter wef  WITH (NOLOCK) ON wef.WorkflowStateDefinitionID=wd.WorkflowStateDefinitionID ")
                sSQL.Append("WHERE wd.Entity=? and wd.Active=1 and wd.Deleted=0 ")
                sSQL.Append("UNION ")
                sSQL.Append("SELECT field FROM cpmetadata  WITH (NOLOCK) WHERE Entity=? and AllowWF=1) ")
                sSQL.Append("order by FilterList.field ")

                sQuery.Append(sSQL.ToString)
                sSQL = Nothing

                ' Instantiate an array list to store the parameters
                Dim alparams As New ArrayList

                ' The query has three ? placeholders, filled by position in this order: the filter
                ' list, the active state definitions and the AllowWF fields; the parameter names
                ' play no part.
                alparams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))

                alparams.Add(New CPDBParameter("@Entity2", DbType.String, sEntity))

                alparams.Add(New CPDBParameter("@Entity3", DbType.String, sEntity))


                'READ IN ALL FIELDS FOR WORKFLOW ENABLED FIELD
                oReader = oDB.ExecuteReader(sQuery.ToString, alparams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                alparams.Clear()
                Do While (oReader.Read)

                    dFilterValue = String.Empty

                    'Look the field up by its name first, then by its column name
                    If oDS.Tables.Item(0).Columns(oReader.Item(0)) IsNot Nothing Then
                        dFilterValue = CStr(oDS.Tables.Item(0).Rows.Item(0).Item(oReader.Item(0)))
                    ElseIf oDS.Tables.Item(0).Columns(oReader.Item(1)) IsNot Nothing Then
                        dFilterValue = CStr(oDS.Tables.Item(0).Rows.Item(0).Item(oReader.Item(1)))
                    End If

                    ' An empty value adds no filter row, so a cleared field is missing from the
                    ' set rather than stored as an empty value.
                    If dFilterValue <> String.Empty Then
                        oWorkFlowFilterRow = oWorkFlowFilterTable.NewRow
                        oWorkFlowFilterRow.Item("state") = aWorkFlowFields(0)
                        oWorkFlowFilterRow.Item("entity") = sEntity
                        oWorkFlowFilterRow.Item("entityid") = sEntityId
                        oWorkFlowFilterRow.Item("filter") = oReader.Item(0)
                        oWorkFlowFilterRow.Item("value") = dFilterValue
                        oWorkFlowFilterRow.Item("resource") = sResourceId
                        oWorkFlowFilterTable.Rows.Add(oWorkFlowFilterRow)

                    End If
                Loop

                oReturnDataSet.Tables.Add(oWorkFlowFilterTable.Copy)
                Return oReturnDataSet


            Catch ex As Exception
                Throw New Exception("CreateDataSetForFilters() -- " & ex.Message, ex.InnerException)
            Finally
                ' This disposes the DataSet the caller passed in, so the caller must not read it
                ' after this call.
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
                If oReader IsNot Nothing Then
                    If Not oReader.IsClosed Then
                        oReader.Close()
                    End If
                    Call oReader.Dispose()
                    oReader = Nothing
                End If

                If (oDB IsNot Nothing) Then
                    oDB.ReleaseObjects()
                    oDB = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Builds the single save row from the workflow XML. This row holds the new state value,
        ''' the original value and state, and the reset flag.
        ''' </summary>
        Private Function CreateDataSetForSave(ByVal iAction As Integer, ByVal sEntity As String, ByVal sEntityId As String, ByVal sXml As String, ByVal sOrgStateDef As String, ByVal bReset As Boolean) As DataSet
            Dim oReturnDataSet As New DataSet
            Dim oWorkFlowFilterTable As New DataTable
            Dim oWorkFlowFilterRow As DataRow
            Dim oWorkFlowXmlDoc As New System.Xml.XmlDocument
            Dim oNodeList As XmlNodeList = Nothing
            Dim iCounter As Integer = 0
            Dim bFound As Boolean = False
            Dim iProcessType As Integer = 0
            Dim sDBStatus As String = String.Empty

            Try
                'Load the XML Doc
                oWorkFlowXmlDoc.LoadXml(sXml)
                If oWorkFlowXmlDoc.SelectNodes("//Results").Count > 0 Then
                    bFound = True
                    oNodeList = oWorkFlowXmlDoc.SelectNodes("//Results")

                    'if it's an existing entity that was modifed, get the current status for the entity. This new status's reset flag should prevail
                    'Otherwise, new status's reset flag will override whatever was saved in DB from the current status
                    If iAction = 2 And bReset = False Then
                        sDBStatus = CurrentStatus(sEntity, sEntityId)
                        Do While (iCounter < oNodeList.Count)
                            bFound = False 'Search for the state by setting bFound to False since we are searching for the state in the xml
                            ' The current status is matched to a Results node by Code without
                            ' case; iCounter stays on the match and is used below. If nothing
                            ' matches, no row is written and an empty DataSet is returned.
                            If sDBStatus.ToUpper = oNodeList.Item(iCounter).SelectSingleNode("Code").InnerText.ToUpper Then
                                bFound = True
                                Exit Do
                            End If
                            iCounter += 1
                        Loop
                    End If
                End If
                'Make the DataTable
                oWorkFlowFilterTable = MakeDataTableForSave()

                ' For a new entity, or when a reset was found, bFound stays True from the node
                ' count, so the first Results node (iCounter = 0) is used.
                If bFound Then
                    'Make the DataRow

                    oWorkFlowFilterRow = oWorkFlowFilterTable.NewRow

                    ' Process must be numeric, or CInt throws.
                    iProcessType = CInt(oNodeList.Item(iCounter).SelectSingleNode("Process").InnerText)
                    oWorkFlowFilterRow.Item("entity") = sEntity
                    oWorkFlowFilterRow.Item("entityid") = sEntityId
                    oWorkFlowFilterRow.Item("statedefid") = oNodeList.Item(iCounter).SelectSingleNode("WFStateDefinitionID").InnerText
                    oWorkFlowFilterRow.Item("field") = oNodeList.Item(iCounter).SelectSingleNode("Field").InnerText
                    'If only one Inital state and the current state is the Initial State then replace State ID with the Target/ToGoState ID
                    If oNodeList.Item(iCounter).SelectSingleNode("InitialState").InnerText = "true" And iProcessType = 0 And oNodeList.Item(iCounter).SelectSingleNode("ToGoState").InnerText <> "{00000000-0000-0000-0000-000000000000}" And oNodeList.Item(iCounter).SelectSingleNode("Transition").InnerText <> "00000000-0000-0000-0000-000000000000" Then
                        oWorkFlowFilterRow.Item("value") = oNodeList.Item(iCounter).SelectSingleNode("ToGoState").InnerText
                    Else
                        oWorkFlowFilterRow.Item("value") = oNodeList.Item(iCounter).SelectSingleNode("Code").InnerText
                    End If

                    oWorkFlowFilterRow.Item("orgvalue") = oNodeList.Item(iCounter).SelectSingleNode("CurrentStatus").InnerText
                    oWorkFlowFilterRow.Item("orgstate") = sOrgStateDef
                    oWorkFlowFilterRow.Item("reset") = bReset

                    oWorkFlowFilterTable.Rows.Add(oWorkFlowFilterRow)
                    oReturnDataSet.Tables.Add(oWorkFlowFilterTable.Copy)
                End If
                Return oReturnDataSet

            Catch ex As Exception
                Throw New Exception("CreateDataSetForSave() -- " & ex.Message, ex.InnerException)
            Finally
                If (oReturnDataSet IsNot Nothing) Then
                    oReturnDataSet.Dispose()
                    oReturnDataSet = Nothing
                End If
                If (oWorkFlowXmlDoc IsNot Nothing) Then
                    oWorkFlowXmlDoc = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Returns True as soon as any changed filter is one that WorkflowFiltersReset marks as
        ''' resetting. Filters with no saved row are skipped.
        ''' </summary>
        Public Function FindResetFlag(ByVal oDS As DataSet, ByVal oDBDataSet As DataSet) As Boolean
            Dim oRow As DataRow = Nothing
            Dim sFilterName As String = String.Empty
            Dim dFilterValue As String = String.Empty
            Dim sResults As DataRow()
            Dim bResetFlag As Boolean = False

            Try

                For Each oRow In oDS.Tables(0).Rows
                    sFilterName = CStr(oRow.Item("filter"))
                    dFilterValue = CStr(oRow.Item("value"))

                    'Look up the row in the database dataset based on filter name
                    sResults = oDBDataSet.Tables(0).Select(" filter = '" & sFilterName & "' ")

                    If sResults.Length > 0 Then
                        'See if the value coming in the from Properties window is a diferent value it is in the database

                        'If the new value contains the old (first part) and it is the same as the old this is a false condition. It is Not a reset

                        'Tests for Multi Choice List Machning States against single values(of a saved value)
                        If (((InStr(dFilterValue.ToUpper, sResults(0).Item("value").ToString.ToUpper)) = 0 And (dFilterValue.ToUpper <> sResults(0).Item("value").ToString.ToUpper)) Or _
                            ((InStr(dFilterValue.ToUpper, sResults(0).Item("value").ToString.ToUpper)) = 1 And (sResults(0).Item("value").ToString.Length = 0))) Then

                            bResetFlag = CBool(WorkflowFiltersReset(CType(sResults(0).Item("entity"), String), sFilterName))

                        End If

                        ' One resetting filter is enough; the rest are not checked.
                        If bResetFlag = True Then
                            Exit For
                        End If

                    End If
                Next
                Return bResetFlag

            Catch ex As Exception
                Throw New Exception("FindResetFlag() -- " & ex.Message, ex.InnerException)
            Finally
                If oRow IsNot Nothing Then
                    oRow = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Removes every WorkflowTrigger row for the entity. A failure is written to the event log
        ''' and not thrown back, so the caller carries on.
        ''' </summary>
        Private Sub DeletedAffectedRecordFromWorkflowTrigger(ByVal sEntityId As String)
            Dim sSQL As String = String.Empty
            Dim alParams As New ArrayList
            Dim oDB As DBAccess = Nothing

            sSQL = "DELETE FROM WorkflowTrigger WHERE EntityId=@EntityId"

            Try
                If (String.Compare(sConnString, String.Empty) = 0) Then

                    oDB = New DBAccess()

                Else

                    oDB = New DBAccess(sConnString, sProviderString)

                End If

                'GET THE PARAMETER ARRAY
                alParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))

                Call oDB.ExecuteNonQuery(sSQL, alParams, System.Data.CommandType.Text, 0)

            Catch ex As Exception
                Utility.RaiseErrorToEventLog(COL_TOTEXTVALUE, EventLogEntryType.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the entity's workflow through a Process object that uses this class's connection
        ''' settings. Errors are logged and not thrown back.
        ''' </summary>
        Private Sub CancelEntityProcessWF(ByVal oToken As SecurityToken, ByVal sEntityId As String, ByVal sResourceID As String)
            Dim oWFDialog As New Albezo.Workflow.Instances.Process
            oWFDialog.sProviderString = sProviderString
            oWFDialog.sConnString = sConnString
            Try
                oWFDialog.DeleteEntityWorkflow(oToken, sEntityId, sResourceID)
            Catch ex As Exception
                Utility.RaiseErrorToEventLog(COL_TOTEXTVALUE, EventLogEntryType.Error, ex)
            End Try
        End Sub
#End Region


    End Class

End Namespace
