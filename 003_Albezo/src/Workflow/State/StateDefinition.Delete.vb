' Soft-deletes a workflow state definition and every row reachable from it, and matches a caller's
' filter criteria against the filters stored for existing state definitions to choose a group id.
' WFDeleteStateDefinition builds nested IN-subqueries that widen step by step: from the state's
' steps, to the transitions touching them, to the process definitions on those transitions, to
' their process steps. It then runs one UPDATE per dependent table inside a single transaction.
' GetFilterInfo and GetFilterCriteriaByStatedefinitionId both produce "field|value||field|value"
' text, one from a criteria string and one from the database, so GetGroupIdbyCompareFilter can
' compare them as strings. Each method opens and releases its own DBAccess.
#Region "Namespace(s)"

Imports System.Data
Imports System.Text
Imports Albezo.Core
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.Utility.StringUtilities
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Translation
Imports Albezo.CommonServices.Security
Imports Albezo.CommonServices
Imports Albezo.CommonServices.MemCache.Utility
Imports System.Web.Caching
Imports Albezo.Attachment.Components
Imports Albezo.CommonServices.Enumerations
Imports Csla
Imports Csla.Validation

#End Region

Namespace Workflow.State

    Partial Public Class StateDefinition
        Inherits BusinessBase

#Region "Method(s)"

        ''' <summary>
        ''' Delete a state definition, that includes mark the state definition object and the relative data as deleted 
        ''' </summary>
        ''' <returns>Boolean</returns>
        Private Function WFDeleteStateDefinition() As Boolean
            'Create a db instance
            Dim db As New DBAccess
            ' lstParameter is rebuilt before each statement. The SQL uses unnamed ? marks, so
            ' entries are added in the order the marks appear in the final text, whatever name
            ' each entry carries.
            Dim lstParameter As ArrayList = Nothing
            Dim sSQL As New StringBuilder
            ' Each fragment wraps the previous one. sAdditionalSQL1 holds one ? mark, and
            ' sAdditionalSQL2, sAdditionalSQL3 and sAdditionalSQL5 each hold two, which sets how
            ' many state id parameters a statement using them needs.
            Dim sAdditionalSQL1 As New StringBuilder
            Dim sAdditionalSQL2 As New StringBuilder
            Dim sAdditionalSQL3 As New StringBuilder
            Dim sAdditionalSQL5 As New StringBuilder

            ' All statements below run on the one db object through ExecuteWithTran, and only the
            ' CommitTran after the last statement commits them.
            Try

                'Step 1: Create a string
                sAdditionalSQL1.Append("(SELECT StateStepId FROM WorkflowStateStep WHERE WorkflowStateDefinitionId=?) ")

                ' Finds transitions that leave or enter any step of this state. If step A has T1
                ' (A to X) and step B has T2 (Y to B), the set is {T1, T2}; a transition from A to
                ' B is found by both halves but listed once by UNION. Embedding sAdditionalSQL1
                ' twice puts two ? marks here.
                sAdditionalSQL2.Append("(SELECT TransitionId FROM WorkflowStateTransition WHERE FromStateId IN ")
                sAdditionalSQL2.Append(sAdditionalSQL1.ToString + " UNION ")
                sAdditionalSQL2.Append("SELECT TransitionId FROM WorkflowStateTransition WHERE ToStateId IN ")
                sAdditionalSQL2.Append(sAdditionalSQL1.ToString + ") ")

                ' Process definitions attached to any of those transitions; it only wraps
                ' sAdditionalSQL2, so it still carries exactly two ? marks.
                sAdditionalSQL3.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition WHERE TransitionId IN ")
                sAdditionalSQL3.Append(sAdditionalSQL2.ToString + ") ")

                ' Process steps belonging to those process definitions, the widest level of the
                ' chain: state, steps, transitions, process definitions, process steps.
                sAdditionalSQL5.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId IN ")
                sAdditionalSQL5.Append(sAdditionalSQL3.ToString + ") ")

                ' Marks the state definition row itself. Its two ? marks take UpdatedBy first and
                ' then the state id.
                sSQL.Append("UPDATE WorkflowStateDefinition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE WorkflowStateDefinitionId=?")

                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                ' No subquery in this method filters on Deleted. Marking parent rows first
                ' therefore does not shrink the sets that later statements select, and the
                ' statements could run in another order with the same result.
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                ' Replacing the builder's whole current text with an empty string clears it, so it
                ' can be reused for the next statement.
                sSQL.Replace(sSQL.ToString, String.Empty)
                ' UpdatedBy plus the single ? mark of sAdditionalSQL1 gives two parameters.
                sSQL.Append("UPDATE WorkflowStateStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE StateStepId IN ")
                sSQL.Append(sAdditionalSQL1.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Entity access rows are keyed by the same step ids as the steps themselves.
                sSQL.Append("UPDATE WorkflowStateEntityAccess SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE StateStepId IN ")
                sSQL.Append(sAdditionalSQL1.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' These are the rows GetFilterCriteriaByStatedefinitionId and
                ' GetGroupIdbyCompareFilter read with deleted=0. Once this commits, the state no
                ' longer appears as a candidate in GetGroupIdbyCompareFilter.
                sSQL.Append("UPDATE WorkflowStateEntityFilter SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE WorkflowStateDefinitionId=?")
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' UpdatedBy, then the state id twice for the two ? marks inside sAdditionalSQL2,
                ' making three parameters.
                sSQL.Append("UPDATE WorkflowStateTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE TransitionId IN ")
                sSQL.Append(sAdditionalSQL2.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                sSQL.Append("UPDATE WorkflowStateTransitionAccess SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE TransitionId IN ")
                sSQL.Append(sAdditionalSQL2.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Auto-transition settings hang off the same transition set and take the same
                ' three parameters.
                sSQL.Append("UPDATE WorkflowAutoTransitionConfig SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE TransitionId IN ")
                sSQL.Append(sAdditionalSQL2.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Marks the process definitions that sAdditionalSQL3 selects. Later statements
                ' still find them because that subquery ignores Deleted.
                sSQL.Append("UPDATE WorkflowProcessDefinition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE TransitionId IN ")
                sSQL.Append(sAdditionalSQL2.ToString)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                sSQL.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                        "WHERE WFProcessId IN ")
                ' Appending the StringBuilder adds its current text, the same as appending its
                ' ToString as the other statements do.
                sSQL.Append(sAdditionalSQL3)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' The join and split decision statements set no UpdatedBy or UpdatedOn. Only the
                ' two state id values for the marks in sAdditionalSQL5 are passed.
                sSQL.Append("UPDATE WorkflowProcessJoinDecision SET Deleted=1 " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                sSQL.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Marks the layout row whose ShapeId equals the state definition id. The first ?
                ' takes UpdatedBy and the second takes the state id.
                sSQL.Append("UPDATE WorkflowShapeLayout SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE ShapeId=?")
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Layout rows whose DefinitionId is one of the process definitions found through
                ' sAdditionalSQL3.
                sSQL.Append("UPDATE WorkflowShapeLayout SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE DefinitionId IN ")
                sSQL.Append(sAdditionalSQL3)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Escalations and notifications are keyed by process step, so both take UpdatedBy
                ' plus the two state id values.
                sSQL.Append("UPDATE WorkflowProcessEscalation SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                sSQL.Append("UPDATE WorkflowProcessNotification SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Step transitions leaving the affected process steps. Those entering them are
                ' marked at the end of the method, so both ends are covered.
                sSQL.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE FromStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Action step and survey rows have no audit columns set here, so only the two
                ' state id values are passed.
                sSQL.Append("UPDATE WorkflowProcessActionStep SET Deleted=1 " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                sSQL.Append("UPDATE WorkflowProcessStepSurvey SET Deleted=1 " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Phases are reached one level further, through the config rows of the affected
                ' process steps. The closing parenthesis appended after sAdditionalSQL5 ends this
                ' extra subquery, and the statement still needs two parameters.
                sSQL.Append("UPDATE WorkflowProcessStepPrjPhase SET Deleted=1 " &
                            "WHERE ProcessStepPrjConfigId IN ")
                sSQL.Append("(SELECT ProcessStepPrjConfigId FROM WorkflowProcessStepPrjConfig WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                sSQL.Append(")")
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Config rows are marked after their phases. Because the phase subquery ignores
                ' Deleted, either order would select the same rows.
                sSQL.Append("UPDATE WorkflowProcessStepPrjConfig SET Deleted=1 " &
                            "WHERE ProcessStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                sSQL.Replace(sSQL.ToString, String.Empty)
                ' Step transitions whose target is one of the affected process steps.
                sSQL.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() " &
                            "WHERE ToStepId IN ")
                sSQL.Append(sAdditionalSQL5)
                lstParameter = New ArrayList
                lstParameter.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, GetGUID(structStateDefinition.ResourceId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                lstParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId2", DbType.Guid, GetGUID(structStateDefinition.StateDefinitionId)))
                db.ExecuteWithTran(sSQL.ToString, lstParameter, CommandType.Text, 0)

                'Step 8: Commit the transation
                db.CommitTran()
                ' Assigning the function name sets the return value. Since the Catch block always
                ' throws, the function either returns True or raises an exception.
                WFDeleteStateDefinition = True

            Catch ex As System.Exception

                'Roll back the transaction if error 
                db.RollbackTran()

                ' Callers receive a plain System.Exception carrying the original message and the
                ' original exception's InnerException.
                Throw New System.Exception(ex.Message, ex.InnerException)

            Finally

                'Release the dbobject
                If db IsNot Nothing Then
                    ' Runs on success and failure alike, after the commit or the rollback.
                    db.ReleaseObjects()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Turns a criteria string of "||"-separated records, each with at least three "|" parts,
        ''' into sorted "part0|part2" pairs. For example, "B|x|2||A|y|1" becomes "A|1||B|2".
        ''' </summary>
        Private Function GetFilterInfo(ByVal sFilterCriteria As String) As String
            Dim ii As Integer
            Dim i As Integer
            Dim uiObj As New CommonUIComponents
            Dim sFilter As String = String.Empty
            Dim lstCriteria As New ArrayList
            Dim lstRec As New ArrayList
            Try

                ' Splits the criteria into one entry per "||"-separated record.
                lstCriteria = uiObj.ExtractField(sFilterCriteria, "||")

                ' Sorting makes the result independent of the caller's record order. Because each
                ' record starts with its field, this effectively orders by field, as the ORDER BY
                ' FilterField query does on the database side.
                lstCriteria.Sort()
                i = lstCriteria.Count - 1

                ' Skips everything when the list is empty or its first entry is empty. The default
                ' sort places an empty string first, so one empty record anywhere yields an empty
                ' result.
                If i > -1 AndAlso lstCriteria(0).ToString.Length > 0 Then
                    For ii = 0 To i
                        ' The middle part of each record is dropped. A record with fewer than
                        ' three parts makes lstRec(2) fail, and that error is rethrown by the
                        ' Catch block.
                        lstRec = uiObj.ExtractField(lstCriteria(ii), "|")
                        sFilter = sFilter + lstRec(0) + "|" + lstRec(2) + "||"
                    Next
                End If

                ' Removes the trailing "||" left by the loop; an empty result stays empty.
                If Len(sFilter) >= 2 Then
                    sFilter = Left(sFilter, Len(sFilter) - 2)
                End If

                Return sFilter.ToString.Trim

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Function

        ''' <summary>
        ''' Builds the same "field|value||field|value" text from a state definition's stored
        ''' filters, so it can be compared with GetFilterInfo's output.
        ''' </summary>
        Private Function GetFilterCriteriaByStatedefinitionId(ByVal WorkflowStateDefinitionId As String) As String
            Dim sFilterCriteria As String = String.Empty
            Dim db As New DBAccess
            Dim lstParam As New ArrayList
            Dim rd As IDataReader = Nothing
            Dim sb As New StringBuilder

            Try


                ' Skips soft-deleted filter rows and orders by FilterField so the pairs come out
                ' in a stable field order. NOLOCK reads without waiting for row locks.
                sFilterCriteria = "SELECT  FilterField, FilterFieldValue " &
                         "FROM WorkflowStateEntityFilter  WITH (NOLOCK) " &
                         "WHERE WorkflowStateDefinitionId=?" &
                         "  and deleted=0 order by FilterField"
                lstParam.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, GetGUID(WorkflowStateDefinitionId)))

                ' With CloseConnection, closing the reader also closes its connection.
                rd = db.ExecuteReader(sFilterCriteria, lstParam, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' The first row is written without a separator and every later row is prefixed
                ' with "||", so nothing trails. With no rows the result is an empty string.
                If rd.Read Then
                    sb.Append(rd.GetString(0) + "|" + rd.GetString(1))
                    While rd.Read
                        sb.Append("||" + rd.GetString(0) + "|" + rd.GetString(1))
                    End While

                End If
                Return sb.ToString
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                ' The reader is closed before the db object is released, on both success and
                ' failure.
                If rd IsNot Nothing Then
                    rd.Close()
                    rd.Dispose()
                End If

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Looks for an existing state definition of the same entity and workflow field whose
        ''' stored filters equal FilterCriteria, and returns its group id. When none matches, it
        ''' returns a fresh random Guid. When a match exists and Active is True, the states of that
        ''' group are first passed to UpdateWorkflowstateToInactiveByGroup.
        ''' </summary>
        Private Function GetGroupIdbyCompareFilter(ByVal Entity As String, ByVal WorkflowFieldId As String, ByVal FilterCriteria As String, ByVal Active As Boolean) As String
            Dim TmpFilterCriteria As String = String.Empty
            Dim GroupId As String = String.Empty
            Dim sSQL As String = String.Empty
            Dim db As New DBAccess
            Dim lstParam As New ArrayList
            Dim rd As IDataReader = Nothing
            Dim sb As New StringBuilder
            Dim lGroupId As String = String.Empty

            ' Both sides of the later comparison are uppercased, so filters that differ only in
            ' letter case still match. GetFilterInfo runs here, before the Try block, so its
            ' errors reach the caller directly.
            If FilterCriteria.Trim.Length > 0 Then
                TmpFilterCriteria = GetFilterInfo(FilterCriteria).ToUpper
            End If
            Try
                If FilterCriteria.Trim.Length > 0 Then
                    ' Candidates are distinct non-deleted state definitions of this entity that
                    ' also have a non-deleted filter row on the given workflow field.
                    sSQL = " select distinct a.WorkflowStateDefinitionId ,b.groupid " &
                        "from WorkflowStateEntityFilter a " &
                        "join workflowstatedefinition b  on a.WorkflowStateDefinitionId = b.workflowstatedefinitionid " &
                        "where a.deleted=0 and b.deleted=0 and a.workflowfield = ?  and  b.entity =? "

                    lstParam.Add(New CPDBParameter("@workflowfield", DbType.String, WorkflowFieldId))
                    lstParam.Add(New CPDBParameter("@entity", DbType.String, Entity))

                    rd = db.ExecuteReader(sSQL, lstParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    While rd.Read
                        ' Each candidate's complete filter text is rebuilt, covering all its
                        ' fields and not only WorkflowFieldId, and compared with the caller's. A
                        ' match needs the same pairs in the same order, and the first match ends
                        ' the loop. Every call opens its own DBAccess while rd is still open.
                        If GetFilterCriteriaByStatedefinitionId(rd.GetGuid(0).ToString).ToUpper.CompareTo(TmpFilterCriteria) = 0 Then
                            lGroupId = rd.GetGuid(1).ToString
                            Exit While
                        End If
                    End While
                Else
                    ' With blank criteria no query runs, and the default Guid's text is used as
                    ' the group id.
                    Dim aGuid As New Guid()
                    lGroupId = aGuid.ToString
                End If

                ' Only a found or default group id triggers the optional deactivation. When no
                ' candidate matched, lGroupId is still blank, and the method returns a new Guid
                ' without deactivating anything.
                If lGroupId.Trim.Length > 0 Then
                    If Active Then
                        UpdateWorkflowstateToInactiveByGroup(lGroupId, Entity, WorkflowFieldId)
                    End If
                    Return lGroupId
                Else
                    Return Guid.NewGuid().ToString
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)

            Finally
                If rd IsNot Nothing Then
                    rd.Close()
                    rd.Dispose()
                End If

                If Not db Is Nothing Then
                    db.ReleaseObjects()
                End If
            End Try

        End Function

#End Region


    End Class

End Namespace
