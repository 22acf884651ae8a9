Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.IO
Imports Albezo.Workflow.Shapes
Imports Albezo.Workflow.Conditions
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations

Namespace Workflow.Instance

    Partial Public Class ProcessStep
#Region "Local Variables"

#End Region

#Region "Private methods"
        ''' <summary>
        ''' MarkStepsAsSkipped method is used to change the step status to 'SKP' (skipped)
        ''' </summary>
        ''' <param name="asStepInstanceId">
        ''' arraylist consists of ProcesssStepInstanceIds of the steps to be updated
        ''' </param>
        ''' <Remarks>
        ''' If step instance is already completed or active then this method will not perform effective update
        ''' This condition always holds false since the method is called for those steps following the path which is
        ''' not active or completed
        ''' </Remarks>
        Private Sub MarkStepsAsSkipped(ByVal asStepInstanceId As ArrayList)
            Dim objDBAccess As DBAccess = Nothing
            Dim strBuilder As StringBuilder = New StringBuilder
            Dim oParameters As ArrayList = New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' An empty list would produce an empty IN () list, so nothing runs. Only rows with
                ' Completed=0 or Active=1 are updated, so a step that is completed and inactive
                ' keeps its status. UpdatedOn takes the database server's clock.
                If asStepInstanceId.Count > 0 Then
                    'skip the step if it is not completed and not active
                    strBuilder.Append("UPDATE WorkflowProcessStepInstance SET StepStatus='SKP', UpdatedOn=GetDate() WHERE (Completed=0 or Active=1) and ProcessStepInstanceId IN (")
                    ' The placeholder text and the bound values both come from asStepInstanceId,
                    ' and each value is bound as DbType.Guid.
                    strBuilder.Append((Albezo.CommonServices.DataAccess.CPProviderFactory.BuildParameters(asStepInstanceId)) + ")")
                    oParameters = CPProviderFactory.AppendParameters(asStepInstanceId, DbType.Guid, "")

                    objDBAccess.ExecuteNonQuery(strBuilder.ToString(), oParameters, CommandType.Text, iCommandTimeOut)
                    oParameters.Clear()
                End If

            Catch ex As Exception
                Throw ex
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' MarkStepsAsCompleted sets the Active flag to false which signifies that the step is completed
        ''' </summary>
        ''' <param name="asStepInstanceId">
        ''' arraylist consists of ProcesssStepInstanceIds of the steps to be updated
        ''' </param>
        ''' <Remarks></Remarks>
        Private Sub MarkStepsAsCompleted(ByVal asStepInstanceId As ArrayList)
            Dim objDBAccess As DBAccess = Nothing
            Dim strBuilder As StringBuilder = New StringBuilder
            Dim oParameters As ArrayList = New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' An empty list runs nothing. Unlike the other two updates, this one leaves
                ' StepStatus and UpdatedOn as they are; only rows with Completed=0 or Active=1
                ' change.
                If asStepInstanceId.Count > 0 Then

                    'Complete the step if it is not completed and active

                    strBuilder.Append("UPDATE WorkflowProcessStepInstance SET Active=0, Completed=1 WHERE (Completed=0 or Active=1) and ProcessStepInstanceId IN(")
                    strBuilder.Append((Albezo.CommonServices.DataAccess.CPProviderFactory.BuildParameters(asStepInstanceId)) + ")")
                    oParameters = CPProviderFactory.AppendParameters(asStepInstanceId, DbType.Guid, "")

                    objDBAccess.ExecuteNonQuery(strBuilder.ToString(), oParameters, CommandType.Text, iCommandTimeOut)
                    oParameters.Clear()
                End If

            Catch ex As Exception
                Throw ex
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' This is used to make all the remaining steps complete if Endshape is invoked. This sets the Active flag
        ''' to false and Completed flag to true for all the not equals to 
        ''' complete with Endshape
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub WFMarkAllComplete()
            Dim sQuery As New StringBuilder
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                ' Steps are closed before the process row is flagged. If this first update throws,
                ' WorkflowProcessInstance is not touched.
                sQuery.Append("UPDATE WorkflowProcessStepInstance SET Active=0, Completed=1, UpdatedOn=GetDate() WHERE (Completed=0 or Active=1) and WFProcessId=?")
                oParameters.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessInstanceId)))
                objDBAccess.ExecuteNonQuery(sQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()
                ' Empties the builder so the second statement is not appended to the first.
                sQuery.Replace(sQuery.ToString, String.Empty)
                sQuery.Append("UPDATE WorkflowProcessInstance SET Completed=1 WHERE WFProcessId=?")
                ' The parameter list was cleared after the first statement, so the same id is
                ' added again.
                oParameters.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessInstanceId)))
                objDBAccess.ExecuteNonQuery(sQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()
            Catch objExp As Exception
                Throw objExp
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Gets the next steps ProcessId and  adds it
        ''' to the arraylist
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub WFGetNextSteps()
            Dim objDBAccess As DBAccess = Nothing
            Dim sQuery As New StringBuilder
            Dim oParameters As New ArrayList
            Dim reader As IDataReader = Nothing
            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' Reads the outgoing transitions of StepId. WITH (NOLOCK) reads without shared
                ' locks, so rows from uncommitted transactions can appear.
                sQuery.Append("SELECT ToStepId FROM WorkflowStepTransitionInstance  WITH (NOLOCK) Where FromStepId=?")
                oParameters.Add(New CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(structProcessStepInstance.StepId)))
                ' With CloseConnection, closing the reader also closes its connection. Finally
                ' closes the reader before releasing DBAccess.
                reader = objDBAccess.ExecuteReader(sQuery.ToString, oParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                oParameters.Clear()
                While reader.Read

                    ' Appends without clearing NextStepIds, so a second call for the same step
                    ' adds the same ids again unless ClearStruct_ProcessStepInstance ran in
                    ' between.
                    structProcessStepInstance.NextStepIds.Add(reader.GetValue(0).ToString)
                End While

            Catch objException As Exception
                ' Rethrown as a plain Exception carrying only the message and inner exception, so
                ' callers cannot catch the original exception type. The other methods here do the
                ' same.
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader.Dispose()
                    reader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns the previous stepid for
        ''' specific process step Instance Id
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub GetPreviousSteps(ByVal sStepInstanceId As String)
            Dim sQuery As New StringBuilder
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim reader As IDataReader = Nothing
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' sStepInstanceId is matched against ToStepId, so the result is the steps with a
                ' transition into it.
                sQuery.Append("SELECT FromStepId FROM WorkflowStepTransitionInstance  WITH (NOLOCK) Where ToStepId=?")
                oParameters.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                reader = objDBAccess.ExecuteReader(sQuery.ToString, oParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                oParameters.Clear()
                ' Replaces the list on every call, whereas WFGetNextSteps appends. When there are
                ' no rows the list is left empty.
                structProcessStepInstance.PreviousStepIds = New ArrayList
                While reader.Read
                    structProcessStepInstance.PreviousStepIds.Add(reader.GetValue(0).ToString)
                End While
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not reader Is Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader.Dispose()
                    reader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Clears the global ProcessStepInstance structure
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ClearStruct_ProcessStepInstance()
            ' The lists get new ArrayList instances rather than being cleared, so a list a caller
            ' still holds keeps its old contents.
            With structProcessStepInstance
                .StepId = String.Empty
                .StepCompleted = False
                .ProcessInstanceId = String.Empty
                .ProcessDefinitionTemplateId = String.Empty
                .NextStepPathIds = New ArrayList
                .NextStepIds = New ArrayList
                .PreviousStepIds = New ArrayList
                .RemainingStepIds = New ArrayList
                .StoredProcedureReturnValue = String.Empty
                .bAutoApprove = False
                .AutoApprove = New ArrayList
                .VoteValue = 0
            End With
        End Sub

        ''' <summary>
        ''' Gets contact id of the email address contact to be used for appending as dynamic
        ''' Survey
        ''' </summary>
        ''' <param name="sEmailAddress">
        ''' dynamic email address entered as per user's choice while building integration
        ''' </param>
        ''' <param name="oDS">
        ''' DataSet which includes user names with their respective contactids.
        ''' </param>
        ''' <returns>
        ''' returns valid contact Id of the user if exists in database for 
        ''' respective email address
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Function GetSurveyContact(ByVal sEmailAddress As String, ByVal oDS As DataSet) As String
            Dim strQuery As New StringBuilder
            Dim objContactId As Object
            Dim drNewRows() As DataRow
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim sContactId As String = String.Empty
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' The supplied DataSet is checked first, and a match there returns without
                ' querying the database. That Return still passes through Finally, which releases
                ' DBAccess.
                If (Not oDS Is Nothing) AndAlso (oDS.Tables.Count > 0) Then
                    ' Single quotes are doubled because the address sits inside a quoted literal
                    ' in the DataTable.Select filter. Only the first matching row is used, and its
                    ' second column must hold the contact id. A Nothing address throws here, or at
                    ' ToUpper when no DataSet is given.
                    drNewRows = oDS.Tables(0).Select("EmailAddress='" & sEmailAddress.Replace("'", "''") & "'")
                    If (drNewRows.Length > 0) Then
                        Return drNewRows(0).Item(1).ToString()
                    End If
                End If
                'check whether the email address exists in the database. If so pick  contactId
                strQuery.Append("Select top 1 ContactId From SurveyContact Where UPPER(EmailAddress)=? and deleted=0x0 order by reftype")
                ' Uppercasing both sides makes the match ignore case. deleted=0x0 excludes deleted
                ' contacts, and when several remain, the one with the lowest reftype is returned.
                oParameters.Add(New CPDBParameter("@EmailAddress", DbType.String, sEmailAddress.ToUpper))
                objContactId = objDBAccess.ExecuteScalar(strQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()

                ' No matching contact gives an empty string.
                If Not objContactId Is Nothing Then
                    sContactId = objContactId.ToString()
                End If
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return sContactId
        End Function

        ''' <summary>
        ''' Determines whether the step is Active
        ''' </summary>
        ''' <param name="sProcessStepInstanceId"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' A step is assumed to be active if the state has not been changed with respect
        ''' to it. In any case we need to check the state of the step associated with 
        ''' current response. If that state is a 'COMPLETED' state then no need to update, as 
        ''' of because that step has aleady been completed with a previous sibling that is equals to
        ''' current response.
        ''' </remarks>
        Private Function WFIsStepActive(ByVal sProcessStepInstanceId As String) As Boolean
            Dim strQuery As String = String.Empty
            Dim objActive As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim bActive As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' Auto-approve and system-actioned shapes count as active without a query, and
                ' sProcessStepInstanceId is then ignored. oCurrentShape must be set before this
                ' call, or the NullReferenceException is rethrown as a plain Exception.
                If oCurrentShape.IsAutoApprove Or oCurrentShape.ShapeActionType = ShapeBase.ShapeType.SYSTEM_ACTIONED Then
                    bActive = True
                Else
                    strQuery = "SELECT Active FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?"
                    oParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                    objActive = objDBAccess.ExecuteScalar(strQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                    oParameters.Clear()

                    ' A missing step row counts as inactive.
                    If Not objActive Is Nothing Then
                        bActive = CBool(objActive)
                    End If
                End If
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bActive
        End Function

        ''' <summary>
        ''' Determines whether the step is previously completed
        ''' </summary>
        ''' <param name="sProcessStepInstanceId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsLoopBack(ByVal sProcessStepInstanceId As String) As Boolean
            Dim strQuery As String = String.Empty
            Dim objLoop As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim bLoop As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' True only for a step that is completed and has a non-empty StepStatus. A NULL
                ' status also fails the != test, and no row gives False.
                strQuery = "SELECT 1 FROM WorkflowProcessStepInstance WHERE ProcessStepInstanceId=? and StepStatus!='' and Completed=0x1"
                oParameters.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                objLoop = objDBAccess.ExecuteScalar(strQuery, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()

                If Not objLoop Is Nothing Then
                    bLoop = CBool(objLoop)
                End If
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bLoop
        End Function

        ''' <summary>
        ''' This determines whether the Target step is already completed or not
        ''' </summary>
        ''' <param name="sAncestorStepInstanceId">
        ''' completed. 
        ''' </param>
        ''' <param name="sTargetStepInstanceId">
        ''' either completed or active.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks>
        ''' It constructs the transitions sequence for the target step until it reaches the
        ''' root.Recursive call is made based on the status of the step to determine whether to
        ''' skip the step or not.The calls are returned the status of the Ancestor is encountered 
        ''' between ancestors of target step.
        ''' </remarks>
        Private Function IsAncestor(ByVal sAncestorStepInstanceId As String, ByVal sTargetStepInstanceId As String, ByVal asSteps As ArrayList) As Boolean
            ' Searches backward from sTargetStepInstanceId through predecessors that are not yet
            ' completed, looking for sAncestorStepInstanceId. asSteps is the calling level's path
            ' and is only read. asConnectedSteps and asPathTargetNode are shared by all levels and
            ' written to, so both must hold ArrayLists before the first call. Each recursion level
            ' keeps its own DBAccess until it returns.
            Dim strQuery As StringBuilder = New StringBuilder()
            Dim oParameters As ArrayList = New ArrayList
            Dim oAncestorsList As ArrayList = New ArrayList
            Dim drRow As DataRow
            Dim dsAncestors As DataSet = New DataSet
            Dim bAncestorFound As Boolean = False

            Dim objDBAccess As DBAccess = Nothing
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ''Check if there are any Ancestors for current node
                strQuery.Append(" SELECT wsti.FromStepId FROM WorkflowStepTransitionInstance wsti (NOLOCK) ")
                ' The join drops completed predecessors, so the search never passes through a
                ' finished step.
                strQuery.Append(" INNER JOIN WorkflowProcessStepInstance wpsi (NOLOCK) ON wpsi.ProcessStepInstanceID=wsti.FromStepId ")
                strQuery.Append(" WHERE wsti.ToStepID=? and wpsi.Completed=0 ")
                oParameters.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(sTargetStepInstanceId)))
                dsAncestors = objDBAccess.ExecuteDataSet(strQuery.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oParameters.Clear()
                If dsAncestors.Tables(0).Rows.Count > 0 Then
                    If asSteps.Count > 0 Then
                        ' The working list is the caller's path plus the row under test. It is
                        ' rebuilt after every row, so siblings are checked only against the path,
                        ' not against each other.
                        oAncestorsList.AddRange(asSteps)
                    End If
                    For Each drRow In dsAncestors.Tables(0).Rows
                        'Prevent infinite loop by skipping rows
                        ' already in the list of ancestors.
                        If oAncestorsList.IndexOf(drRow.Item(0).ToString) < 0 Then
                            oAncestorsList.Add(drRow.Item(0).ToString)
                            ' The comparison ignores case, so Guid text in upper or lower case
                            ' still matches.
                            If (String.Compare(drRow.Item(0).ToString(), sAncestorStepInstanceId, True) = 0) Then
                                ' Worked example: for transitions A→B→C, IsAncestor(A, C, …) adds
                                ' A here while checking B. The outer call then adds C as it
                                ' unwinds, so asPathTargetNode ends as [A, C].
                                asPathTargetNode.Add(drRow.Item(0).ToString)
                                bAncestorFound = True
                                Exit For
                            Else
                                ' A step already in asConnectedSteps was searched before without
                                ' reaching the ancestor, so it is not searched again.
                                If asConnectedSteps.IndexOf(drRow.Item(0).ToString) < 0 Then
                                    ''Check if any of the current ancestors is descendant of target node
                                    bAncestorFound = IsAncestor(sAncestorStepInstanceId, drRow.Item(0).ToString, oAncestorsList)
                                    If bAncestorFound Then
                                        asPathTargetNode.Add(sTargetStepInstanceId)
                                        Exit For
                                    Else
                                        ' IsAncestor only ever adds to this list, so a dead branch
                                        ' found here stays skipped for later rows and later calls.
                                        asConnectedSteps.Add(drRow.Item(0).ToString)
                                    End If
                                Else
                                    If asPathTargetNode.IndexOf(drRow.Item(0).ToString) > 0 Then
                                        bAncestorFound = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Else
                            'there is a loop and ancestor is identified in above loop
                            If asPathTargetNode.IndexOf(drRow.Item(0).ToString) > 0 Then
                                bAncestorFound = True
                                Exit For
                            End If
                        End If
                        oAncestorsList.Clear()
                        If asSteps.Count > 0 Then
                            oAncestorsList.AddRange(asSteps)
                        End If
                    Next
                Else
                    ' A step with no incomplete predecessors cannot lead to the ancestor and is
                    ' recorded as such.
                    asConnectedSteps.Add(sTargetStepInstanceId)
                End If
                oAncestorsList.Clear()
                If asSteps.Count < 0 Then
                    If bAncestorFound Then
                        asPathTargetNode.Add(sTargetStepInstanceId)
                    End If
                End If
                Return bAncestorFound
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not dsAncestors Is Nothing Then
                    dsAncestors.Clear()
                    dsAncestors.Dispose()
                    dsAncestors = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Recursively called to verify if current node is child of upstream stewps.
        ''' This also check loops in the steps to determine infinite loop condition.
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">
        ''' Id of the step Instance for the pending response/activity
        ''' </param>
        ''' <param name="sCurrentProcessStepId">
        ''' Id of node already processed for children
        ''' </param>
        ''' <param name="asSteps">
        ''' ArrayList to append all the ancestor steps if loop is identified to aid in
        ''' skipping these steps
        ''' </param>
        ''' <remarks>
        ''' Steps that occur in any of the condition except infinite loop will continue to zombie status for any action on it.
        ''' </remarks>
        Private Function GetDescendants(ByVal sProcessStepInstanceId As String, ByVal sCurrentProcessStepId As String, ByVal asSteps As ArrayList) As AncestorType
            ' The query reads the steps that lead into sCurrentProcessStepId, so the walk goes
            ' backward along transitions. Its effect is on
            ' structProcessStepInstance.RemainingStepIds. That list gains every incomplete step
            ' reached this way; the walk stops at completed steps, at sProcessStepInstanceId and
            ' at steps already in the list.
            Dim strQuery As StringBuilder = New StringBuilder()
            Dim oParameters As ArrayList = New ArrayList
            Dim oChildList As ArrayList = New ArrayList
            Dim drRow As DataRow
            Dim dsChildren As DataSet = New DataSet
            Dim enumAncestor As AncestorType
            Dim objDBAccess As DBAccess = Nothing
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                'Check if there are any descendants for current node
                strQuery.Append("SELECT wsti.FromStepId,  wpsi.Active, wpsi.Completed FROM WorkflowStepTransitionInstance wsti  WITH (NOLOCK) ")
                strQuery.Append("JOIN WorkflowProcessStepInstance wpsi  WITH (NOLOCK)	ON  wpsi.ProcessStepInstanceId=wsti.FromStepId  ")
                strQuery.Append(" Where wsti.ToStepId =?")
                oParameters.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(sCurrentProcessStepId)))
                dsChildren = objDBAccess.ExecuteDataSet(strQuery.ToString, oParameters, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oParameters.Clear()
                enumAncestor = AncestorType.COND_NONE
                If asSteps.Count > 0 Then
                    oChildList.AddRange(asSteps)
                End If
                ' Reaching the pending step again, or a step already in RemainingStepIds, means
                ' the walk has come round a loop, and the row is not followed.
                For Each drRow In dsChildren.Tables(0).Rows
                    'Check for infinite loops
                    If String.Compare(sProcessStepInstanceId, drRow.Item(0).ToString) = 0 Or structProcessStepInstance.RemainingStepIds.IndexOf(drRow.Item(0).ToString) > -1 Then
                        ''The input row is already processed
                        enumAncestor = AncestorType.COND_INFINITELOOP
                    Else
                        ' oChildList is the caller's path plus rows added at this level, so a step
                        ' on it is not followed a second time.
                        If oChildList.IndexOf(drRow.Item(0).ToString) > -1 Then
                            ''duplicate row from multiple instances don't need to process again
                        Else
                            ''Only rows that are not completed are processed further
                            If Not CBool(drRow.Item(2)) Then
                                ' Added before the recursive call so that, if the walk comes back
                                ' to this step, the loop check sees it.
                                structProcessStepInstance.RemainingStepIds.Add(drRow.Item(0).ToString)
                                oChildList.Add(drRow.Item(0).ToString)
                                Dim enumChild As AncestorType = GetDescendants(sProcessStepInstanceId, drRow.Item(0).ToString, oChildList)
                                If enumAncestor <> AncestorType.COND_INFINITELOOP Then
                                    enumAncestor = enumChild
                                End If
                                If enumAncestor = AncestorType.COND_INFINITELOOP Then
                                    structProcessStepInstance.RemainingStepIds.Remove(drRow.Item(0).ToString)
                                End If
                            End If
                        End If
                    End If
                    If enumAncestor <> AncestorType.COND_INFINITELOOP Then
                        enumAncestor = AncestorType.COND_NONE
                    End If
                    ' Reset to the caller's path before the next row.
                    oChildList.Clear()
                    If asSteps.Count > 0 Then
                        oChildList.AddRange(asSteps)
                    End If
                Next
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not dsChildren Is Nothing Then
                    dsChildren.Clear()
                    dsChildren.Dispose()
                    dsChildren = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return enumAncestor
        End Function

        ''' <summary>
        ''' Returns the TransitionId between the  given step instances
        ''' </summary>
        ''' <param name="sFromId"></param>
        ''' <param name="sToId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetTransitionId(ByVal sFromId As String, ByVal sToId As String) As String
            Dim strQuery As StringBuilder = New StringBuilder()
            Dim objTransitionId As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim sTransitionID As String = String.Empty
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' No transition between the two steps gives an empty string.
                strQuery.Append("SELECT TransitionId FROM WorkflowStepTransitionInstance  WITH (NOLOCK) WHERE FromStepId=? AND ToStepId=?")
                oParameters.Add(New CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(sFromId)))
                oParameters.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(sToId)))
                objTransitionId = objDBAccess.ExecuteScalar(strQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()
                If Not objTransitionId Is Nothing Then
                    sTransitionID = objTransitionId.ToString()
                End If
            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return sTransitionID
        End Function

        ''' <summary>
        ''' Gets the default status of  step
        ''' </summary>
        ''' <param name="sProcessStepInstanceId">
        ''' Id of the step for which default status to be retrieved
        ''' </param>
        ''' <returns>Default Status</returns>
        ''' <remarks></remarks>
        Private Function GetStepDefaultStatus(ByVal sProcessStepInstanceId As String) As String
            Dim strQuery As New StringBuilder
            Dim objDefaultstatus As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim sStepDefaultstatus As String = String.Empty
            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' Looks up the state flagged DefaultStatus for the step's StepType. A missing
                ' step, or a type with no default state, gives an empty string.
                strQuery.Append("Select CODE FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE DefaultStatus=0x1 and SHAPECODE=")
                strQuery.Append("(SELECT StepType FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceID=?)")
                oParameters.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                objDefaultstatus = objDBAccess.ExecuteScalar(strQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()
                If Not objDefaultstatus Is Nothing Then
                    sStepDefaultstatus = objDefaultstatus.ToString()
                End If

            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return sStepDefaultstatus
        End Function

        ''' <summary>
        ''' This determines whether the Process is completed
        ''' </summary>
        ''' <param name="sProcessDefinitionId">
        ''' Determine whether the corresponding process is completed
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsProcessComplete(ByVal sProcessDefinitionId As String) As Boolean
            Dim objEndLoop As Object
            Dim strQuery As New StringBuilder
            Dim objDBAccess As DBAccess = Nothing
            Dim oParameters As New ArrayList
            Dim bCompleted As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' The id is matched against WFProcessId, the column WFMarkAllComplete sets from
                ' ProcessInstanceId. Append returns the same builder, so the assignment does not
                ' change it. A missing process counts as not complete.
                strQuery = strQuery.Append("SELECT Completed FROM WorkflowProcessInstance  WITH (NOLOCK) WHERE WFProcessId=?")
                oParameters.Add(New CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(sProcessDefinitionId)))
                objEndLoop = objDBAccess.ExecuteScalar(strQuery.ToString, oParameters, CommandType.Text, iCommandTimeOut)
                oParameters.Clear()

                If Not objEndLoop Is Nothing Then
                    bCompleted = CBool(objEndLoop)
                End If

            Catch objException As Exception
                Throw New Exception(objException.Message, objException.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

            End Try
            Return bCompleted

        End Function


#End Region

    End Class

End Namespace
